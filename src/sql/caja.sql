-- The user's local cash table (SQLite, <home setting>/<user name>/caja.s3db) that Form1.tmpCaja uploads.
create table if not exists tmp_dinero (operacion text, concepto text, capital numeric, interes numeric,
  almacenaje numeric, int_mor numeric, alm_mor numeric, penalizacion numeric, comision numeric, iva numeric,
  usuario text, fecha date, hora text, contrato text, prenda text, referencia text, tipo text, red text);
