-- Stand-in for the Sybase database cob_remesas, for the TDS stand-in: what the jobs read.
drop schema if exists cob_remesas cascade;
create schema cob_remesas;
set search_path to cob_remesas;

-- Cable subscribers (code 973).
create table cc_cablevp (
    srv_correlativo integer primary key,
    srv_nombre varchar(40),
    srv_apellidos varchar(40),
    srv_direccion varchar(60),
    srv_zona varchar(20),
    srv_municipio varchar(30),
    srv_cobro varchar(10),
    srv_saldo numeric(12,2) not null
);
insert into cc_cablevp values
    (1001, 'Ana Lucia', 'Perez Gomez', '5a avenida 10-20', 'zona 1', 'Mixco', '11/2026', 185.50),
    (1002, null, null, null, null, null, null, 0);

-- Deposit promotions (the wheel, codes 2, 20, 28 and 1002, 1020, 1028).
create table pr_promocion (
    pr_promocion serial primary key,
    pr_nombre varchar(20) not null,
    pr_moneda integer not null,
    pr_producto integer not null,
    pr_fecha_ini date not null,
    pr_fecha_fin date not null,
    pr_monto_minimo numeric(12,2) not null,
    pr_monto_oportunidad numeric(12,2) not null
);
insert into pr_promocion (pr_nombre, pr_moneda, pr_producto, pr_fecha_ini, pr_fecha_fin, pr_monto_minimo, pr_monto_oportunidad) values
    ('RUEDA DE LA SUERTE', 0, 3, date '2020-01-01', date '2099-12-31', 500, 500),
    ('RUEDA DE LA SUERTE', 0, 4, date '2020-01-01', date '2099-12-31', 1000, 1000),
    ('RUEDA DOLARES', 1, 3, date '2020-01-01', date '2099-12-31', 100, 100);

-- Accounts that take part.
create table pr_cuenta (cuenta varchar(10) not null, producto integer not null, moneda integer not null, primary key (cuenta, producto, moneda));
insert into pr_cuenta values ('0001002003', 3, 0), ('0001002003', 3, 1), ('0004005006', 4, 0);

create table pr_participacion (
    pa_secuencia serial primary key,
    pa_promocion integer not null,
    pa_cuenta varchar(10) not null,
    pa_total numeric(12,2) not null,
    pa_oportunidades integer not null,
    pa_user varchar(30),
    pa_ofi integer,
    pa_fecha timestamp not null default localtimestamp,
    pa_estado char(1) not null default 'V'
);

-- Registers a deposit's chances in the promotion in force (or reverses them, i_corr = 'S').
create function sp_promocion_vigente(
    i_promocion integer, i_moneda integer, i_producto integer, i_cuenta varchar, i_efectivo numeric, i_propios numeric,
    i_locales numeric, i_total numeric, i_user varchar, i_ofi integer, i_turno integer, i_secuencia integer, i_corr char(1),
    out o_secuencia integer, out o_mensaje varchar, out o_mensaje2 varchar, out return_status integer)
language plpgsql as $$
declare
    p pr_promocion;
    chances integer;
begin
    return_status := 0;
    if i_corr = 'S' then
        update pr_participacion set pa_estado = 'R' where pa_secuencia = i_secuencia and pa_cuenta = i_cuenta and pa_estado = 'V';
        if found then
            o_secuencia := i_secuencia;
            o_mensaje := 'PARTICIPACION REVERSADA';
        else
            o_secuencia := 0;
            o_mensaje := 'NO EXISTE PARTICIPACION';
        end if;
        o_mensaje2 := '';
        return;
    end if;
    if not exists (select 1 from pr_cuenta where cuenta = i_cuenta and producto = i_producto and moneda = i_moneda) then
        raise exception '[sp_promocion_vigente]  CUENTA NO EXISTE';
    end if;
    select * into p from pr_promocion
     where (i_promocion = 0 or pr_promocion = i_promocion) and pr_moneda = i_moneda and pr_producto = i_producto
       and current_date between pr_fecha_ini and pr_fecha_fin
     order by pr_promocion limit 1;
    if not found then
        o_secuencia := 0;
        o_mensaje := 'NO HAY PROMOCION VIGENTE';
        o_mensaje2 := '';
    elsif i_total < p.pr_monto_minimo then
        o_secuencia := 0;
        o_mensaje := 'MONTO NO PARTICIPA EN ' || p.pr_nombre;
        o_mensaje2 := 'MONTO MINIMO: ' || p.pr_monto_minimo;
    else
        chances := floor(i_total / p.pr_monto_oportunidad);
        insert into pr_participacion (pa_promocion, pa_cuenta, pa_total, pa_oportunidades, pa_user, pa_ofi)
        values (p.pr_promocion, i_cuenta, i_total, chances, i_user, i_ofi)
        returning pa_secuencia into o_secuencia;
        o_mensaje := 'PARTICIPA EN ' || p.pr_nombre;
        o_mensaje2 := 'OPORTUNIDADES: ' || chances;
    end if;
end $$;

-- Receivables of billers the bank collects for (code 993 and the consults after it).
create table cc_colegiobelga (cb_unico varchar(20) primary key, cb_codfamilia varchar(10) not null, cb_mes integer not null, cb_pago numeric(12,2) not null);
insert into cc_colegiobelga values ('B-1001', 'FAM0042', 3, 1250.00);

create table cc_cronopios (cc_documento varchar(20) primary key, cc_cod_familia varchar(10) not null, cc_mes integer not null, cc_monto numeric(12,2) not null);
insert into cc_cronopios values ('C-2001', 'CRO0007', 11, 980.50);

create table cc_cosmetica_global (cg_codigo varchar(20) primary key, cg_nombre varchar(60) not null);
insert into cc_cosmetica_global values ('CG-77', 'BEATRIZ ADRIANA SOTO');

create table cc_colegio_ena (ce_codigo varchar(20) primary key, ce_nombre varchar(60) not null, ce_grado varchar(30) not null);
insert into cc_colegio_ena values ('ENA-15', 'DIEGO FERNANDO CRUZ', 'TERCERO BASICO');

create table cc_seguros_roble (srv_requerimiento varchar(20) primary key, srv_nombre varchar(60) not null, srv_poliza varchar(20), srv_valor numeric(12,4) not null);
insert into cc_seguros_roble values ('REQ-500', 'ALBA LUZ MEJIA', 'POL-9911', 325.5000);

-- Students of the schools whose fees are collected, one table a school.
create table cc_alumnos_vidafeliz (codigo integer primary key, nombres varchar(60), grado varchar(30), ultimo_mes varchar(20), saldo numeric(12,2));
insert into cc_alumnos_vidafeliz values (501, 'ANA SOFIA LOPEZ', 'PRIMERO PRIMARIA', 'OCTUBRE', 450.00);
create function sp_consulta_unavidafeliz(codigo integer)
returns table (nombres varchar, grado varchar, ultimomes varchar, saldopagar numeric) language sql as $$
    select a.nombres, a.grado, a.ultimo_mes, a.saldo from cc_alumnos_vidafeliz a where a.codigo = sp_consulta_unavidafeliz.codigo
$$;

create table cc_carreracoban (codigo_ipu varchar(20) primary key, nombres varchar(60), ipu varchar(20), saldo numeric(12,2));
insert into cc_carreracoban values ('IPU-88', 'CARLOS ENRIQUE TZUL', 'IPU2026', 300.00);
create function sp_consulta_carreracoban(codigo varchar)
returns table (nombres varchar, codigoipu varchar, ipu varchar, saldopagar numeric) language sql as $$
    select c.nombres, c.codigo_ipu, c.ipu, c.saldo from cc_carreracoban c where c.codigo_ipu = codigo
$$;

create table cc_alumnos_bressani (codigo varchar(20) primary key, nombres varchar(40), apellidos varchar(40), grado varchar(20), seccion varchar(5), ultimo_mes varchar(20), saldo numeric(12,2));
insert into cc_alumnos_bressani values ('BR-310', 'MARIA JOSE', 'HERRERA PAIZ', 'QUINTO', 'B', 'SEPTIEMBRE', 615.00);
create function sp_consulta_alumnos(codigo varchar)
returns table (nombres varchar, apellidos varchar, grado varchar, seccion varchar, ultimomes varchar, saldopagar numeric) language sql as $$
    select a.nombres, a.apellidos, a.grado, a.seccion, a.ultimo_mes, a.saldo from cc_alumnos_bressani a where a.codigo = sp_consulta_alumnos.codigo
$$;

create table cc_turismoaviacion (codigo varchar(20) primary key, nombres varchar(60), grado varchar(40), mes varchar(20), curso numeric(12,2), gira numeric(12,2), mora numeric(12,2));
insert into cc_turismoaviacion values ('TA-12', 'KEVIN ESTUARDO RAMOS', 'PILOTO COMERCIAL', 'NOVIEMBRE', 900.00, 150.00, 25.00);
create function sp_consulta_turismoaviacion(codigo varchar)
returns table (nombres varchar, grado varchar, mes varchar, curso numeric, gira numeric, mora numeric, total numeric) language sql as $$
    select t.nombres, t.grado, t.mes, t.curso, t.gira, t.mora, t.curso + t.gira + t.mora from cc_turismoaviacion t where t.codigo = sp_consulta_turismoaviacion.codigo
$$;

-- Property installments of the AltaMira developments (361-367): consult ('C') lists the pending ones.
create table cc_altamira_cuota (
    sa_codigo varchar(20) not null, sa_causa varchar(5) not null, sa_nombre varchar(60) not null,
    sa_reconexion integer not null, sa_estatus integer not null,
    sa_fecha_cuota varchar(6) not null, sa_concepto varchar(30) not null, sa_valor numeric(12,2) not null, sa_pagada boolean not null default false
);
insert into cc_altamira_cuota (sa_codigo, sa_causa, sa_nombre, sa_reconexion, sa_estatus, sa_fecha_cuota, sa_concepto, sa_valor) values
    ('A-12', '397', 'FAMILIA RECINOS ORTIZ', 0, 1, '102026', 'CUOTA MANTENIMIENTO', 300.00),
    ('A-12', '397', 'FAMILIA RECINOS ORTIZ', 0, 1, '112026', 'CUOTA MANTENIMIENTO', 300.00),
    ('A-12', '397', 'FAMILIA RECINOS ORTIZ', 0, 1, '122026', 'CUOTA MANTENIMIENTO', 320.00);
create function sp_pagos_altamira(operacion char(1), causa varchar, inmueble varchar, cuotas integer)
returns table (sa_codigo varchar, sa_nombre varchar, reconexion integer, sa_estatus_del_cliente integer, cuotas bigint,
               sa_valor numeric, sa_fecha_cuota varchar, sa_concepto varchar) language sql as $$
    select c.sa_codigo, c.sa_nombre, c.sa_reconexion, c.sa_estatus,
           count(*) over (), c.sa_valor, c.sa_fecha_cuota, c.sa_concepto
      from cc_altamira_cuota c
     where operacion = 'C' and c.sa_causa = causa and c.sa_codigo = inmueble and not c.sa_pagada
     order by right(c.sa_fecha_cuota, 4), left(c.sa_fecha_cuota, 2)
$$;

-- Log of the fine consults of code 998.
create table bv_consulta_multa (tipo integer, placa varchar(20), fecha varchar(10), fecha_hora timestamp, agencia integer, cajero integer, encontrado integer, valor numeric(12,2), ind char(1));

-- DeclaraGuate forms the tellers' own system has recorded as paid, and how many there are of one.
create table bv_pagos_declaraguate (formulario varchar(20) not null, contingencia varchar(20) not null, agencia integer not null, marca_caja varchar(30) not null);
create function spvalidapagodg(noformulario varchar, nocontingencia varchar, agencia integer) returns table (cantidad integer)
language sql as $$
    select count(*)::integer from cob_remesas.bv_pagos_declaraguate p where p.formulario = $1 and p.contingencia = $2
$$;

-- Electricity bills (EEGSA) paid at the tills: estado 20 sent, 10 accepted, 5 refused, -20/-10 reversal
-- sent/accepted, 0 reversal refused, 99 queue failed, 77 answered on a retry.
create table bv_pagos_eegsa (
    secuencial integer primary key, correlativo numeric(10,0), contador varchar(10), no_factura numeric(12,0), fecha_factura varchar(10), nombre varchar(35),
    direccion varchar(40), saldo_anterior numeric(13,2), cargos_mes numeric(13,2), saldo numeric(13,2), tipo_documento smallint, agencia integer, cajero integer,
    fecha_consulta timestamp, fecha_pago timestamp, efectivo numeric(13,2), cheques_banco numeric(13,2), cheques_otros_bancos numeric(13,2), exencion_iva numeric(13,2),
    no_exencion varchar(15), no_cheque numeric(12,0), total_operacion numeric(13,2), estado integer not null, pago_libre smallint, fecha_envio_pago timestamp,
    mensaje_envio_pago varchar(255), fecha_respuesta_pago timestamp, mensaje_respuesta_pago varchar(1000), fecha_envio_reversa timestamp,
    mensaje_envio_reversa varchar(255), fecha_respuesta_reversa timestamp, mensaje_respuesta_reversa varchar(1000), producto integer, fecha_pago_formateado varchar(20)
);

-- Telefónica top-ups (tipo_pago 1) and bills (2) paid at the tills, with the same estados.
create table bv_pagos_telefonica (
    secuencial numeric(18,0) primary key, agencia integer not null, cajero integer not null, fecha_consulta timestamp, fecha_pago timestamp,
    no_autorizacion numeric(18,0), no_referencia numeric(18,0), telefono varchar(20), no_cuenta varchar(20), no_factura varchar(20), saldo numeric(14,2),
    tipo_pago integer, efectivo numeric(14,2), cheques_banco numeric(14,2), cheques_otros_bancos numeric(14,2), total_operacion numeric(14,2),
    estado integer not null, pago_libre integer, fecha_envio_pago timestamp, mensaje_envio_pago varchar(255), fecha_respuesta_pago timestamp,
    mensaje_respuesta_pago varchar(1000), fecha_envio_reversa timestamp, mensaje_envio_reversa varchar(255), fecha_respuesta_reversa timestamp,
    mensaje_respuesta_reversa varchar(1000)
);

-- Claro/Jalleria prepaid top-ups (tipo_pago 1), postpaid (2) and residential (3) bills paid at the tills.
create table bv_pagos_jalleria (
    secuencial numeric(18,0) primary key, telefono varchar(20), tipo_pago smallint, fecha_pago timestamp, agencia integer, cajero integer,
    efectivo numeric(14,2), cheques_banco numeric(14,2), cheques_otros_bancos numeric(14,2), total_operacion numeric(14,2), estado integer not null,
    fecha_envio_pago timestamp, mensaje_envio_pago varchar(1000), fecha_respuesta_pago timestamp, mensaje_respuesta_pago varchar(100),
    fecha_envio_reversa timestamp, mensaje_envio_reversa varchar(1000), fecha_respuesta_reversa timestamp, mensaje_respuesta_reversa text
);
-- The number ranges of Claro's prepaid lines.
create table bv_rangos_claro_prepago (numero_inicio varchar(8) not null, numero_fin varchar(8) not null);
insert into bv_rangos_claro_prepago values ('55000000', '55999999');

-- Checks a top-up sold through the electronic channels: a phone takes at most five a day.
create function psp_valida_recargas(i_modo integer default 2, i_telefono varchar default null, i_monto double precision default null, i_cuenta varchar default null,
    i_login varchar default null, out o_retorno integer, out o_mensaje varchar)
language sql as $$
    select case when count(*) >= 5 then 1 else 0 end, case when count(*) >= 5 then 'EL TELEFONO ' || $2 || ' YA TIENE CINCO RECARGAS HOY' else '' end
    from cob_remesas.bv_pagos_telefonica p where p.telefono = $2 and p.tipo_pago = 1 and p.estado = 10 and p.fecha_pago >= current_date
$$;
create function psp_valida_recargas_claro(i_modo integer default 2, i_telefono varchar default null, i_monto double precision default null, i_cuenta varchar default null,
    i_login varchar default null, out o_retorno integer, out o_mensaje varchar)
language sql as $$
    select case when count(*) >= 5 then 1 else 0 end, case when count(*) >= 5 then 'EL TELEFONO ' || $2 || ' YA TIENE CINCO RECARGAS HOY' else '' end
    from cob_remesas.bv_pagos_jalleria p where p.telefono = $2 and p.tipo_pago = 1 and p.estado = 10 and p.fecha_pago >= current_date
$$;

-- Service sequences: sp_actualiza_sec_servicio gives the next number of a service as its return status.
create table bv_secuencial_servicio (servicio varchar(30) primary key, ultimo integer not null);
insert into bv_secuencial_servicio values ('TARJ OCCIDENTE', 0);
create function sp_actualiza_sec_servicio(i_servicio varchar, out return_status integer)
language plpgsql as $$
begin
    update cob_remesas.bv_secuencial_servicio set ultimo = ultimo + 1 where servicio = i_servicio returning ultimo into return_status;
    if not found then
        insert into cob_remesas.bv_secuencial_servicio values (i_servicio, 1);
        return_status := 1;
    end if;
end $$;

-- Tarjeta Occidente payments at the tills (codes 818, 1818): estado 20 sent, 10 accepted (tipo_pago 0
-- online, 1 offline), -2 refused, -20 reversal sent, -10 reversed, 0 reversal refused.
create table bv_pagos_tarjeta_occidente (
    secuencial integer primary key, tarjeta varchar(20) not null, nombre varchar(100), no_boleta varchar(30), saldoq numeric(14,2), saldod numeric(14,2),
    pagomq numeric(14,2), pagomd numeric(14,2), agencia integer not null, cajero integer not null, fecha_pago timestamp, moneda_pago integer not null,
    efectivo numeric(14,2), cheques_banco numeric(14,2), cheques_otros_bancos numeric(14,2), cheques_exterior numeric(14,2), total_operacion numeric(14,2),
    estado integer not null, tipo_pago smallint, fecha_envio_pago timestamp, mensaje_envio_pago varchar(255), fecha_respuesta_pago timestamp,
    no_autorizacion varchar(20), mensaje_respuesta_pago varchar(1000), fecha_envio_reversa timestamp, mensaje_envio_reversa varchar(255),
    fecha_respuesta_reversa timestamp, mensaje_respuesta_reversa varchar(1000)
);
