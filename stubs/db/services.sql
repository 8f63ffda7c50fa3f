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

-- The partner bank DrameVan: its accounts with their movements, and the other operations the bank's
-- tellers send it.
drop schema if exists dramevan cascade;
create schema dramevan;
create table dramevan.cuenta (numero varchar(10) primary key, nombre varchar(60) not null, saldo numeric(12,2) not null);
create table dramevan.movimiento (id serial primary key, numero varchar(10) not null, fecha date not null, mnemonico varchar(10) not null, monto numeric(12,2) not null, tipo char(1) not null, saldo numeric(12,2) not null);
create table dramevan.operacion (id serial primary key, codigo varchar(4) not null, numero varchar(10) not null, total numeric(12,2), agencia varchar(4), fecha timestamp not null default localtimestamp);
insert into dramevan.cuenta values ('1200345678', 'AGROEXPORTADORA SANTA ROSA', 18250.00);
insert into dramevan.movimiento (numero, fecha, mnemonico, monto, tipo, saldo) values
    ('1200345678', '2026-12-01', 'DEP', 5000.00, 'C', 21000.00), ('1200345678', '2026-12-04', 'CHQ', 1750.00, 'D', 19250.00),
    ('1200345678', '2026-12-09', 'TRF', 1000.00, 'D', 18250.00);

-- The social-security institute's employer receipts (LORLETIX payment service), and the payments
-- requested (S), confirmed (C) and annulled (A) on them; offline payments carry the name given.
drop schema if exists lorletix_ws cascade;
create schema lorletix_ws;
create table lorletix_ws.recibo (
    codigo varchar(10) not null, numero varchar(20) not null, patrono varchar(80) not null, monto numeric(12,2) not null,
    vencimiento varchar(10) not null, firma varchar(40) not null, pagado boolean not null default false, primary key (codigo, numero)
);
create table lorletix_ws.operacion (
    id serial primary key, no_transaccion varchar(20) not null, codigo varchar(10) not null, numero varchar(20) not null, patrono varchar(80),
    monto numeric(12,2) not null, efectivo numeric(12,2), cheques_p numeric(12,2), cheques_e numeric(12,2), agencia varchar(6), usuario varchar(4),
    offline boolean not null, estado char(1) not null default 'S', marca_caja varchar(20), fecha timestamp
);
insert into lorletix_ws.recibo values ('RP', '2026110045', 'FINCA EL PARAISO S.A.', 3480.25, '31122026', 'A1B2C3D4E5');

-- The municipality of Meltario's property tax (IUSI): properties by account and by finca, folio and
-- libro, each consult (its secuencial is the payment's document) and the payments on them.
drop schema if exists iusi cascade;
create schema iusi;
create table iusi.inmueble (
    cuenta integer primary key, nombre varchar(80) not null, direccion varchar(120) not null, finca varchar(10) not null, folio varchar(10) not null,
    libro varchar(10) not null, valor numeric(14,2) not null, cuota numeric(12,2) not null, trimestre smallint not null, anio smallint not null,
    atrasadas smallint not null, multa numeric(12,2) not null
);
create table iusi.consulta (secuencial serial primary key, cuenta integer not null, agencia varchar(6), cajero varchar(10), fecha timestamp not null default localtimestamp);
create table iusi.pago (id serial primary key, secuencial integer not null, cuenta integer not null, multa numeric(12,2) not null, total numeric(12,2) not null, estado char(1) not null default 'A');
insert into iusi.inmueble values (40512, 'ROSA AMELIA CHINCHILLA', 'CALZADA ROOSEVELT 12-40 ZONA 1, MELTARIO', '1523', '88', '412E', 385000.00, 346.50, 2, 2026, 2, 25.00);

-- The tax authority's DeclaraGuate forms: amount, plan (2 is plan C, paid by contingency number),
-- last day to receive them (yyyyMMdd), the account they credit, and the till mark once paid.
drop schema if exists declaraguate cascade;
create schema declaraguate;
create table declaraguate.formulario (
    numero varchar(20) primary key, contingencia varchar(20) not null, monto numeric(14,2) not null, plan smallint not null,
    fecha_maxima varchar(8) not null, cuenta_acreditar integer not null, marca_caja varchar(30)
);
create sequence declaraguate.marca;
insert into declaraguate.formulario values
    ('1420503987', '0', 1275.50, 1, '20271231', 0, null),
    ('1420504112', 'C-77120', 640.00, 2, '20271231', 1, null);

-- The insurer's phone policies (what each covers) and the claims on them.
drop schema if exists seguro_celular cascade;
create schema seguro_celular;
create table seguro_celular.poliza (
    celular varchar(8) primary key, nombre varchar(40) not null, apellido varchar(40) not null, fecha_nac date not null, sexo char(1) not null,
    estado varchar(10) not null, consentimiento char(1) not null, cobertura numeric(12,2) not null
);
create table seguro_celular.reclamo (
    siniestro serial primary key, celular varchar(8) not null, diagnostico varchar(100), nit varchar(20), serie varchar(10), factura varchar(20),
    monto_factura numeric(12,2), iva_cubierto boolean not null, total numeric(12,2) not null, agencia varchar(6), cajero varchar(10),
    finiquitado boolean not null default false, fecha timestamp not null default localtimestamp
);
alter sequence seguro_celular.reclamo_siniestro_seq restart 1001;
insert into seguro_celular.poliza values ('55551234', 'JUAN CARLOS', 'PEREZ LOPEZ', '1985-07-20', 'M', 'ACTIVA', 'S', 1500.00);

-- The remittance network: the machines of the banks that pay its remittances (their password, and
-- whether they must change it), and its remittances (D to pay, P paid) by identifier.
drop schema if exists remesas_red cascade;
create schema remesas_red;
create table remesas_red.maquina (machine_id varchar(20) primary key, password varchar(20) not null, cambiar boolean not null default false);
create table remesas_red.remesa (
    tx_identifier varchar(20) primary key, sender_name varchar(60) not null, beneficiary_name varchar(60) not null, address varchar(80), phone varchar(20),
    city varchar(40), municipio varchar(40), state varchar(40), country varchar(40), amount numeric(12,2) not null, currency varchar(3) not null,
    status char(1) not null default 'D', receipt varchar(20), reference varchar(20), beneficiary_id varchar(30), paid timestamp
);
create sequence remesas_red.recibo start 880001;
insert into remesas_red.maquina values ('CAJA0001', 'Pa55word1', false), ('CAJA0009', 'Cl4veCaja09', true);
insert into remesas_red.remesa (tx_identifier, sender_name, beneficiary_name, address, phone, city, municipio, state, country, amount, currency) values
    ('5000000001', 'ROBERTO CARLOS MENDEZ', 'CARLOS ENRIQUE LOPEZ GARCIA', '5 AVENIDA 10-20 ZONA 1', '55501234', 'GUATEMALA', 'GUATEMALA', 'GUATEMALA', 'GUATEMALA', 900.00, 'GTQ'),
    ('5000000002', 'ANA MARIA RUIZ', 'LUIS FERNANDO SOTO', '3 CALLE 4-5 ZONA 2', '55507777', 'MIXCO', 'MIXCO', 'GUATEMALA', 'GUATEMALA', 250.00, 'DLS'),
    ('5000000003', 'PEDRO PABLO ORTIZ', 'JUANA MARIA ORTIZ', 'ALDEA EL ROSARIO', '55509999', 'SAN MARCOS', 'SAN MARCOS', 'SAN MARCOS', 'GUATEMALA', 400.00, 'GTQ');

-- The bank's SMS/e-mail notification gateway (GestorSMS): every notification it accepted, with what
-- the sender gave (moneda and tipo_envio by enum name; tipo_envio EMAIL or SMS).
drop schema if exists gestor_sms cascade;
create schema gestor_sms;
create table gestor_sms.notificacion (
    id serial primary key, codigo_cliente varchar(30), producto varchar(40), canal varchar(10), cuenta varchar(30), moneda varchar(20),
    mensaje text not null, monto_tran varchar(20), oficina varchar(10), tipo_envio varchar(5) not null, destino varchar(200) not null,
    fecha varchar(20), secuencial varchar(30), recibido timestamp not null default localtimestamp
);
