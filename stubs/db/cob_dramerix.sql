-- Stand-in for the Sybase database cob_dramerix (billers collected through DrameRix), for the TDS
-- stand-in. Each consult answers NULL outputs for a key it does not know.
drop schema if exists cob_dramerix cascade;
create schema cob_dramerix;
set search_path to cob_dramerix;

create table bn_serviciosinnovadores (codigo varchar(20) primary key, nombres varchar(100), operador varchar(80), saldo_anterior numeric(12,2), cargos_mes numeric(12,2));
insert into bn_serviciosinnovadores values ('U-3003', 'INVERSIONES EL CEDRO', 'TIGO', 120.00, 85.50);
create function sp_bn_cons_serviciosinnovadores(i_codigousuario varchar,
    out o_nombres varchar, out o_operador varchar, out o_saldoanterior varchar, out o_cargosmes varchar, out o_total_pagar numeric)
language sql as $$
    select nombres, operador, saldo_anterior::varchar, cargos_mes::varchar, saldo_anterior + cargos_mes from bn_serviciosinnovadores where codigo = i_codigousuario
$$;

create table bn_clublamontania (accionista varchar(30) primary key, empresa varchar(150), total numeric(12,2));
insert into bn_clublamontania values ('ACC-19', 'DISTRIBUIDORA LA MONTANA DE OCCIDENTE SOCIEDAD ANONIMA', 560.00);
create function sp_bn_cons_clublamontania(i_accionista varchar, out o_nombre_empresa varchar, out o_total_pagar numeric)
language sql as $$ select empresa, total from bn_clublamontania where accionista = i_accionista $$;

-- Loans of the two San Miguel lenders.
create table bn_prestamo (lender varchar(20) not null, prestamo varchar(30) not null, nombres varchar(100), total numeric(12,2), primary key (lender, prestamo));
insert into bn_prestamo values ('FINANCIERA', 'FSM-700', 'JULIO CESAR AJANEL', 1875.25), ('ARRENDAMIENTOS', 'ASM-800', 'GLORIA PATZAN', 2200.00);
create function sp_bn_cons_finacierasanmiguel(i_noprestamo varchar, out o_nombres varchar, out o_total_pagar numeric)
language sql as $$ select nombres, total from bn_prestamo where lender = 'FINANCIERA' and prestamo = i_noprestamo $$;
create function sp_bn_cons_arrendamientossanmiguel(i_noprestamo varchar, out o_nombres varchar, out o_total_pagar numeric)
language sql as $$ select nombres, total from bn_prestamo where lender = 'ARRENDAMIENTOS' and prestamo = i_noprestamo $$;

-- Colegio Montano: other services (418) and tuition (419) by family.
create table bn_colegiomontano (codfamilia varchar(20) not null, operacion varchar(3) not null, nombres varchar(100), total numeric(12,2), primary key (codfamilia, operacion));
insert into bn_colegiomontano values ('MON-5', '418', 'FAMILIA BARRIOS', 150.00), ('MON-5', '419', 'FAMILIA BARRIOS', 1100.00);
create function sp_bn_cons_colegiomontano(i_codfamilia varchar, i_codoperacion varchar, out o_nombres varchar, out o_total_pagar numeric)
language sql as $$ select nombres, total from bn_colegiomontano where codfamilia = i_codfamilia and operacion = i_codoperacion $$;

create table bn_colegiomixtoimperial (codalumno varchar(30) primary key, nombres varchar(100), jornada varchar(20), grado varchar(20), seccion varchar(5), carrera varchar(40), mes varchar(20), total numeric(12,2));
insert into bn_colegiomixtoimperial values ('IMP-44', 'LUIS PEDRO AGUILAR', 'MATUTINA', 'CUARTO', 'A', 'BACHILLERATO', 'NOVIEMBRE', 475.00);
create function sp_bn_cons_colegiomixtoimperial(i_codalumno varchar,
    out o_nombres varchar, out o_jornada varchar, out o_grado varchar, out o_seccion varchar, out o_carreranivel varchar, out o_mes varchar, out o_total_pagar numeric)
language sql as $$ select nombres, jornada, grado, seccion, carrera, mes, total from bn_colegiomixtoimperial where codalumno = i_codalumno $$;

-- Credicorp: the next installment of the credit on a property.
create table bn_credicorp (inmueble varchar(20) primary key, codcredito integer, nocredito varchar(20), nombre varchar(100), nocuota integer, valor numeric(12,2), vence date, concepto varchar(100));
insert into bn_credicorp values ('INM-3', 9001, 'CR-2024-15', 'ROBERTO ALVARADO', 14, 2350.00, date '2026-12-31', 'CUOTA CAPITAL E INTERESES');
create function sp_bn_cons_credicorp(i_codinmueble varchar,
    out o_nocuota integer, out o_valorcuota numeric, out o_codcredito integer, out o_nocredito varchar, out o_fechavencimiento varchar,
    out o_nombrecliente varchar, out o_concepto varchar)
language sql as $$
    select nocuota, valor, codcredito, nocredito, to_char(vence, 'DD/MM/YYYY'), nombre, concepto from bn_credicorp where inmueble = i_codinmueble
$$;

-- Parques y Siempre contracts: cancer plan (S) and Parkland (P), in quetzales (0) or dollars (1).
create table bn_parques (contrato varchar(20) not null, tipo varchar(1) not null, moneda varchar(1) not null, dpi varchar(20), nombre varchar(100), valor numeric(12,2), primary key (contrato, tipo, moneda));
insert into bn_parques values ('PK-100', 'P', '0', '2598 44771 0101', 'HILDA MARROQUIN', 410.00), ('CA-200', 'S', '1', '1780 55123 0101', 'JOSE MIGUEL ORELLANA', 35.00);
create function sp_bn_cons_parques_siempre(i_contrato varchar, i_tipoconsulta varchar, i_moneda varchar, out o_dpi varchar, out o_valor numeric, out o_nombre varchar)
language sql as $$ select dpi, valor, nombre from bn_parques where contrato = i_contrato and tipo = i_tipoconsulta and moneda = i_moneda $$;

create table bn_hidrosoluciones (codigo varchar(20) primary key, nombre varchar(100), direccion varchar(100), cuota_anterior numeric(12,2), cuota_mes numeric(12,2));
insert into bn_hidrosoluciones values ('H-61', 'CONDOMINIO LAS PALMAS', '12 calle 3-40 zona 14', 95.00, 110.00);
create function sp_pagos_hidrosoluciones_dramerix(i_codigo varchar, i_tipo varchar,
    out o_nombre varchar, out o_direccion varchar, out o_cuota_anterior numeric, out o_cuota_del_mes numeric, out o_total_a_pagar numeric)
language sql as $$
    select nombre, direccion, cuota_anterior, cuota_mes, cuota_anterior + cuota_mes from bn_hidrosoluciones where codigo = i_codigo and i_tipo = 'C'
$$;
