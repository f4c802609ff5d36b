-- SQLite table of the local till file <home>/<USER in capitals>/caja.s3db.
-- fecha is yyyy-MM-dd and hora HH:mm:ss; the amounts are REAL so that they add up as numbers.
create table tmp_dinero (
  id integer primary key,
  operacion text,
  referencia text,
  fecha text,
  hora text,
  concepto text,
  contrato integer default 0,
  prenda integer default 0,
  capital real default 0,
  interes real default 0,
  almacenaje real default 0,
  int_mor real default 0,
  alm_mor real default 0,
  comision real default 0,
  penalizacion real default 0,
  iva real default 0,
  red real default 0
);
