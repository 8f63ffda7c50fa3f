-- Data of the card issuer's client library stand-in (stubs/ClienteTrjOcci): the issuer's cards with
-- their balances in quetzales and dollars, and the payments it authorized (estado A, R reversed).
drop schema if exists occidente_ws cascade;
create schema occidente_ws;
set search_path to occidente_ws;

create table tarjeta (
    numero varchar(16) primary key, nombre varchar(60) not null, saldo_q numeric(12,2) not null, pago_min_q numeric(12,2) not null,
    saldo_d numeric(12,2) not null, pago_min_d numeric(12,2) not null, bloqueada boolean not null default false
);
create table pago (
    autorizacion serial primary key, tarjeta varchar(16) not null, moneda integer not null, monto numeric(12,2) not null, agencia varchar(6),
    boleta varchar(30), estado char(1) not null default 'A', fecha timestamp not null default localtimestamp
);
alter sequence pago_autorizacion_seq restart 4501;
insert into tarjeta values ('4111111111111111', 'JUAN PEREZ LOPEZ', 1234.50, 150.00, -15.00, 0.00, false);
