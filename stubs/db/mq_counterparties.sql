-- Data of the counterparties that answer the bank's queues (stubs/MqCounterparties), one schema each.

-- The electricity company EEGSA: its bills by correlativo (and meter), the reconnection charges,
-- and the payments the bank sends (estado A applied, R reversed).
drop schema if exists eegsa_mq cascade;
create schema eegsa_mq;
create table eegsa_mq.factura (
    factura bigint primary key, correlativo bigint not null, contador varchar(10) not null, fecha date not null, nombre varchar(35) not null,
    direccion varchar(40) not null, saldo_anterior numeric(13,2) not null, cargos_mes numeric(13,2) not null, saldo numeric(13,2) not null,
    reconexion boolean not null default false
);
create table eegsa_mq.pago (id serial primary key, factura bigint not null, monto numeric(13,2) not null, estado char(1) not null default 'A', fecha timestamp not null default localtimestamp);
insert into eegsa_mq.factura values
    (12345678, 1234567, 'C001234567', '2026-12-01', 'JUAN CARLOS PEREZ MORALES', '5 AVENIDA 10-20 ZONA 1', 100.50, 50.25, 150.75, false),
    (765432, 1234567, 'C001234567', '2026-12-10', 'JUAN CARLOS PEREZ MORALES', '5 AVENIDA 10-20 ZONA 1', 0, 125.00, 125.00, true);

-- Telefónica: prepaid lines with their balance, bills of lines and accounts, and what is paid on them.
drop schema if exists telefonica_mq cascade;
create schema telefonica_mq;
create table telefonica_mq.linea (telefono varchar(8) primary key, nombre varchar(30) not null, prepago boolean not null, saldo numeric(12,2) not null default 0);
create table telefonica_mq.factura (
    numero bigint primary key, telefono varchar(8) not null, cuenta varchar(10), correlativo varchar(10), monto numeric(12,2) not null, vencimiento date not null,
    pagada boolean not null default false
);
create table telefonica_mq.recarga (autorizacion serial primary key, telefono varchar(8) not null, secuencia bigint not null, monto numeric(12,2) not null, estado char(1) not null default 'A');
alter sequence telefonica_mq.recarga_autorizacion_seq restart 400001;
insert into telefonica_mq.linea values ('55551234', 'ANDREA LUCIA TOC', true, 12.50), ('22501122', 'CONSTRUCTORA EL ALTIPLANO', false, 0);
insert into telefonica_mq.factura values (1201, '22501122', '7700123', '2026120001', 345.80, '2027-01-05', false);

-- Claro/Jalleria: prepaid lines with their balance, postpaid and residential lines with their bills,
-- the top-ups (by reference) and the bills paid.
drop schema if exists claro_mq cascade;
create schema claro_mq;
create table claro_mq.linea (telefono varchar(10) primary key, nombre varchar(30) not null, tipo varchar(4) not null, saldo numeric(12,2) not null default 0);
create table claro_mq.factura (numero bigint primary key, telefono varchar(10) not null, fecha date not null, monto numeric(12,2) not null, pagada boolean not null default false);
create table claro_mq.recarga (referencia serial primary key, telefono varchar(10) not null, monto numeric(12,2) not null, estado char(1) not null default 'A');
alter sequence claro_mq.recarga_referencia_seq restart 81000001;
insert into claro_mq.linea values ('55123456', 'PREPAGO', 'PRE', 8.00), ('22334455', 'DISTRIBUIDORA LA CEIBA', 'POST', 0), ('24445566', 'ROSA MARIA IXCOY', 'RES', 0);
insert into claro_mq.factura values (1234567, '22334455', '2026-12-10', 150.75, false), (1234599, '24445566', '2026-12-08', 89.90, false);
