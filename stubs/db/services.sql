-- Data of the counterparties' service stand-ins (stubs/services), one schema a service.

-- The services that keep jTeller accounts (Ledger in stubs/services/Common.vb): cuenta and pago.
do $$
declare s text;
begin
    foreach s in array array['esb', 'tigo', 'pagotercero', 'sfn', 'syvodex', 'lorletix', 'ualdezo', 'calladex', 'procesatran', 'qualalia', 'delegacion'] loop
        execute format('drop schema if exists %I cascade; create schema %I', s, s);
        execute format('create table %I.cuenta (clave varchar(30) primary key, nombre varchar(60) not null, saldo numeric(12,2) not null)', s);
        execute format('create table %I.pago (id serial primary key, clave varchar(30) not null, monto numeric(12,2) not null, estado char(1) not null default ''A'',
                        codigo varchar(10), agencia varchar(10), cajero varchar(30), fecha timestamp not null default localtimestamp)', s);
    end loop;
end $$;

-- ESB: cards of the teller bus, and the accounts its broker (DrameRix) answers for.
insert into esb.cuenta values ('4111222233334444', 'MIRIAM LETICIA OCHOA', 3250.75);
create table esb.cuenta_banco (numero varchar(20) primary key, nombre varchar(60) not null, saldo numeric(12,2) not null);
insert into esb.cuenta_banco values ('3010045678', 'JORGE ALBERTO RAMIREZ CASTILLO', 15420.30);

-- Tigo postpaid lines.
insert into tigo.cuenta values ('55123456', 'COMERCIAL LA ESPERANZA', 412.50), ('12345678', 'TIGO CORPORATIVO SERVICIOS', 980.00);

-- Tigo prepaid lines and their top-ups.
create table tigo.prepago (telefono varchar(8) primary key, saldo numeric(12,2) not null);
insert into tigo.prepago values ('40112233', 5.00);
create table tigo.recarga (id serial primary key, telefono varchar(8) not null, monto numeric(12,2) not null, agencia varchar(10), cajero varchar(30), fecha timestamp not null default localtimestamp);

-- Billers that take payments with a jTeller document.
insert into syvodex.cuenta values ('SYV-310', 'TRANSPORTES EL QUETZAL', 730.00);
insert into lorletix.cuenta values ('F-2026-4410', 'CONSTRUCTORA LOS ALTOS (PATRONO 55120)', 6120.00);
insert into ualdezo.cuenta values ('2045517', 'HECTOR MANUEL SICAN', 238.40);
insert into calladex.cuenta values ('CLX-88', 'ELENA BEATRIZ CORADO', 199.99);
insert into procesatran.cuenta values ('5412750012345678', 'FERNANDO JOSE ARANA', 1540.00);
insert into qualalia.cuenta values ('7700123', 'ASOCIACION AGRICOLA SAN MARCOS', 3300.00);
insert into delegacion.cuenta values ('DS-900', 'CLUB DEPORTIVO LOS PINOS', 850.00);

-- Third-party payments by card holder.
insert into pagotercero.cuenta values ('CN-1001', 'ESTUARDO PINEDA', 1500.00);

-- Tax payment instructions of the national financial system.
insert into sfn.cuenta values ('SFN-2026-0001', 'DISTRIBUIDORA EL PORVENIR', 8450.00);

-- Single-insurance policies: ramo(3) subramo(2) oficina(3) poliza(10) modulo(2).
drop schema if exists su cascade;
create schema su;
create table su.poliza (clave varchar(20) primary key, nombre varchar(60) not null);
insert into su.poliza values ('00102005000000012301', 'RODRIGO ANTONIO FUENTES');

-- Supply market credit lines.
drop schema if exists abastos cascade;
create schema abastos;
create table abastos.linea_credito (cuenta varchar(10) primary key, nombre varchar(60) not null, moneda integer not null,
    saldo numeric(12,2) not null, interes numeric(12,2) not null, mora numeric(12,2) not null, otros numeric(12,2) not null);
insert into abastos.linea_credito values ('0000070501', 'ABARROTERIA SAN JOSE', 0, 25000.00, 450.00, 50.00, 0);
create table abastos.pago (id serial primary key, cuenta varchar(10) not null, mora numeric(12,2), interes numeric(12,2), capital numeric(12,2), fecha timestamp not null default localtimestamp);

-- Remittance rates by destination country.
drop schema if exists wu cascade;
create schema wu;
create table wu.tarifa (pais varchar(3) primary key, moneda varchar(3) not null, tasa numeric(12,4) not null, comision_fija numeric(12,2) not null, comision_pct numeric(5,2) not null);
insert into wu.tarifa values ('MX', 'MXN', 17.2500, 5.00, 1.50), ('SV', 'USD', 1.0000, 4.00, 1.00);
-- Money transfers: sent (E) and paid out (P).
create table wu.envio (mtcn bigserial primary key, remitente varchar(60), beneficiario varchar(60), pais varchar(3) not null, monto numeric(12,2) not null,
    comision numeric(12,2) not null, estado char(1) not null default 'E', enviado timestamp not null default localtimestamp, pagado timestamp);
alter sequence wu.envio_mtcn_seq restart with 8700000001;
insert into wu.envio (remitente, beneficiario, pais, monto, comision) values ('JOHN MILLER', 'ROSARIO CHUB', 'GT', 300.00, 9.00);

-- The city's traffic fines (remissions) service of Meltario, reached through WSTalvatix.
drop schema if exists meltario cascade;
create schema meltario;
create table meltario.remision (serie char(1) not null, numero varchar(20) not null, tipo_placa varchar(3) not null, placa varchar(10) not null,
    infractor varchar(60) not null, fecha date not null, monto numeric(12,2) not null, primary key (serie, numero));
insert into meltario.remision values
    ('A', '100201', 'P', '123ABC', 'CARLOS LOPEZ', date '2026-10-02', 250.00),
    ('A', '100202', 'P', '123ABC', 'CARLOS LOPEZ', date '2026-11-15', 150.00),
    ('B', '300400', 'M', '0M987', 'ANA RUIZ', date '2026-09-20', 400.00);

-- The Citi card service: cards and the payments applied to them.
drop schema if exists brinotia_ws cascade;
create schema brinotia_ws;
create table brinotia_ws.tarjeta (numero varchar(20) primary key, nombre varchar(60) not null, saldo numeric(12,2) not null);
insert into brinotia_ws.tarjeta values ('5491880012345678', 'PATRICIA ELENA CASTRO', 2750.00);
create table brinotia_ws.transaccion (referencia varchar(40) primary key, plastico varchar(20) not null, monto numeric(12,2) not null,
    estado char(1) not null default 'A', autorizacion serial, fecha timestamp not null default localtimestamp);

-- The tax authority's vehicles: sticker debts (4019, 8209) and new plates (4015), and its till marks.
drop schema if exists sat_ws cascade;
create schema sat_ws;
create table sat_ws.vehiculo (nit varchar(20) not null, tipo_placa varchar(3) not null, placa varchar(10) not null, nombre varchar(60) not null,
    periodo varchar(40) not null, impuesto numeric(12,2) not null, intereses numeric(12,2) not null, mora numeric(12,2) not null, multa numeric(12,2) not null,
    alza varchar(4) not null, identificador varchar(10) not null, verificador varchar(2) not null, primary key (nit, tipo_placa, placa));
insert into sat_ws.vehiculo values ('1234567-8', '1', '456DEF', 'LUIS FERNANDO MEJIA', '2026', 450.00, 12.50, 7.50, 0, '2026', 'A1B2C3', '7');
create table sat_ws.placa_nueva (anio_alza varchar(4) not null, identificador varchar(10) not null, verificador varchar(2) not null, nit varchar(20) not null,
    nombre varchar(60) not null, placa varchar(10) not null, impuesto numeric(12,2) not null, mora numeric(12,2) not null, interes numeric(12,2) not null);
insert into sat_ws.placa_nueva values ('2026', 'NV7788', '3', '7654321-0', 'MARIA DEL CARMEN SOLIS', 'P900XYZ', 600.00, 0, 0);
create sequence sat_ws.marca_caja start 500001;
