-- PostgreSQL tables posted to by both programs: create them in senet (console) and dorronor (form).
-- Strings arrive as text parameters, so the columns that receive them are text.
create table dinero (
  id serial primary key,
  cargo numeric(12,2),
  abono numeric(12,2),
  usuario text,
  fecha text,
  concepto text,
  operacion text,
  contrato integer,
  prenda integer,
  referencia text,
  hora time(0),
  doc text
);

create table cuentas (
  cuenta text,
  fecha text,
  hora text,
  tipo text,
  doc text,
  importe numeric(12,2)
);

create table contratos (
  contrato integer primary key,
  estatus text
);
