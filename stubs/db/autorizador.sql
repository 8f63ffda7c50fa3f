-- Data of the card authorizer stand-in (stubs/CardAuthorizer): cards by organization (094
-- quetzales, 194 dollars) with expiry (MMYY), credit limit and balance, extra-financing limit and
-- balance and the standing it reports, and each transaction it authorized (reversada once undone).
drop schema if exists autorizador cascade;
create schema autorizador;

create table autorizador.tarjeta (
    numero varchar(16) not null, organizacion varchar(3) not null, vence varchar(4) not null, limite numeric(14,2) not null, saldo numeric(14,2) not null,
    extra_limite numeric(14,2) not null, extra_saldo numeric(14,2) not null, calificacion char(1) not null, ambs1 char(1) not null, ambs2 char(1) not null,
    embozado char(1) not null, observaciones varchar(50) not null, apellidos varchar(30) not null, nombres varchar(30) not null,
    tipo_documento char(1) not null, no_documento varchar(19) not null, primary key (numero, organizacion)
);
create table autorizador.transaccion (
    autorizacion serial primary key, tipo varchar(4) not null, tarjeta varchar(16) not null, organizacion varchar(3) not null, monto numeric(14,2) not null,
    documento varchar(40), plazo integer, correlativo integer, reversada boolean not null default false, fecha timestamp not null default localtimestamp
);
alter sequence autorizador.transaccion_autorizacion_seq restart 654001;
insert into autorizador.tarjeta values
    ('4552100012345678', '094', '0829', 15000.00, 1250.50, 10000.00, 2000.00, 'A', '1', '2', 'E', 'SIN OBSERVACIONES', 'PEREZ LOPEZ', 'JUAN CARLOS', 'C', 'A-1 123456'),
    ('4552100012345678', '194', '0829', 2000.00, 180.00, 1000.00, 0.00, 'A', '1', '2', 'E', 'SIN OBSERVACIONES', 'PEREZ LOPEZ', 'JUAN CARLOS', 'C', 'A-1 123456');
