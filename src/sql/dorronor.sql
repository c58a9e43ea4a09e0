-- Tables of the PostgreSQL database dorronor that Form1.tmpCaja writes.
create table if not exists prendario_precios (sucursal text, fecha date, tipo text, sugerido numeric, maximo numeric);
create table if not exists tmp_caja (operacion text, concepto text, capital numeric, interes numeric,
  almacenaje numeric, int_mor numeric, alm_mor numeric, penalizacion numeric, comision numeric, iva numeric,
  usuario text, fecha date, hora text, contrato text, prenda text, referencia text, tipo text, red text);
