#!/usr/bin/env bash
# Starts PrendarioSavePrecios on this machine (as root, like setup.sh): readies the machine, sets the
# settings that the main system would have set where they are not set yet, creates an empty local
# cash database where there is none, builds the program and runs it (under Xvfb without a DISPLAY).
set -euo pipefail
cd "$(dirname "$0")"
bash setup.sh

keys="${HOME}/.mono/registry/CurrentUser/software/vb and vba program settings/prendario/keys"
mkdir -p "$keys"
[ -f "$keys/values.xml" ] || printf '<values>\n</values>\n' >"$keys/values.xml"
setting() { # name, value: stored only where the name is not set yet
  grep -qi "name=\"$1\"" "$keys/values.xml" ||
    sed -i "s|</values>|<value name=\"$1\"\ntype=\"string\">$2</value>\n</values>|" "$keys/values.xml"
}
setting porcentajeAU 80
setting porcentajeAG 70
setting server localhost
setting home "$HOME/prendario"
setting sucursal MATRIZ
setting sugerido 0.7
setting maximo 0.9

home=$(sed -n '/name="home"/I{n;s/.*>\(.*\)<.*/\1/p}' "$keys/values.xml")
caja="$home/$(whoami)/caja.s3db"
[ -f "$caja" ] || { mkdir -p "$(dirname "$caja")" && sqlite3 "$caja" <src/sql/caja.sql; }

dotnet build src -v q -nologo >/dev/null
exe=src/bin/Debug/net48/PrendarioSavePrecios.exe
if [ -n "${DISPLAY:-}" ]; then exec mono $exe; else exec xvfb-run -a mono $exe; fi
