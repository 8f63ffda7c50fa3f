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

-- ---------------------------------------------------------------------------------------------
-- Deposit of a US remittance into a local account (part 007, wsTALLETRADepCtaRM): the web
-- service's log, the remitters' web users, the accounts it credits, the deposits, and the
-- unique-code counters.
-- ---------------------------------------------------------------------------------------------

-- The web service's log: one row a request (xml_ent), with its reply (xml_sal) once stored.
create table rm_bitacora_cws (
    id serial primary key, metodo varchar(60), id_remesa varchar(40), xml_ent text, xml_sal text,
    fecha_ent timestamp not null default localtimestamp, fecha_sal timestamp
);

-- i_op 'INS' (i_sub_op 'IC') logs a request and gives its id in o_id; 'MOD' (i_sub_op 'MA') stores
-- the reply i_xml_sal on row i_id. Return status 1 when the op is unknown or row i_id does not exist.
create function sp_rm_gestiona_cws(
    i_op varchar default null, i_sub_op varchar default null, i_metodo_vhr varchar default null, i_xml_ent varchar default null,
    i_id_remesa varchar default null, i_xml_sal varchar default null, i_id integer default null,
    out o_id integer, out return_status integer)
language plpgsql as $$
begin
    return_status := 0;
    if upper(trim(i_op)) = 'INS' then
        insert into cob_remesas.rm_bitacora_cws (metodo, id_remesa, xml_ent)
        values (trim(i_metodo_vhr), trim(i_id_remesa), i_xml_ent)
        returning id into o_id;
    elsif upper(trim(i_op)) = 'MOD' then
        update cob_remesas.rm_bitacora_cws set xml_sal = i_xml_sal, fecha_sal = localtimestamp where id = i_id;
        if found then o_id := i_id; else return_status := 1; end if;
    else
        return_status := 1;
    end if;
end $$;

-- The remitters' web users (estado A active, I inactive): remesador is the agent id of the request.
create table rm_usuario_ws (
    remesador integer not null, usuario varchar(30) not null, clave varchar(30) not null, nombre varchar(60) not null,
    estado char(1) not null default 'A', primary key (remesador, usuario)
);
insert into rm_usuario_ws values
    (101, 'remesadorus', 'Rm#2026us', 'REMESADORA MULTIMARCA USA', 'A'),
    (101, 'remesadorbaja', 'Rm#2026bj', 'REMESADORA MULTIMARCA USA (BAJA)', 'I');

-- The local accounts a remittance can be deposited into (estado A active, I inactive; moneda GTQ or
-- USD). 3020011223 is the same savings account as in cob_ahorros.ah_cuenta.
create table rm_cuenta_deposito (
    cuenta varchar(20) primary key, cliente integer not null, nombre varchar(100) not null, identificacion varchar(20) not null,
    tipo varchar(10) not null, moneda varchar(3) not null, estado char(1) not null, saldo numeric(14,2) not null default 0
);
insert into rm_cuenta_deposito values
    ('3020011223', 70450, 'SOFIA ISABEL MORALES', '2456789010101', 'AHORRO', 'GTQ', 'A', 1200.00),
    ('3020044556', 70461, 'MARVIN OTONIEL CHOC', '1987654320901', 'AHORRO', 'GTQ', 'A', 350.00),
    ('1010077889', 70475, 'LUCIA FERNANDA GIRON', '3012456780108', 'MONETARIA', 'GTQ', 'A', 5000.00),
    ('3020055667', 70482, 'JORGE LUIS CASTILLO', '2233445560101', 'AHORRO', 'GTQ', 'I', 0.00),
    ('3040022334', 70490, 'ANA GABRIELA RUIZ', '2678901230101', 'AHORRO', 'USD', 'A', 800.00);

-- Remittances deposited into accounts (estado P paid): one row a remittance id, whichever the account.
create table rm_deposito_cuenta (
    secuencia serial primary key, id_remesa varchar(40) not null unique, remesador integer, usuario varchar(30), canal varchar(30),
    cajero varchar(30), filial varchar(30), agente integer, pais_origen varchar(3), cuenta varchar(20) not null, moneda varchar(3),
    monto numeric(19,4) not null, doc_ident varchar(30), nombre_cliente varchar(100), tipo_cta varchar(20), monto_origen numeric(19,4),
    tasa_cambio numeric(19,4), remitente varchar(100), ciudad_origen varchar(60), estado_origen varchar(60), moneda_origen varchar(3),
    ciudad_destino varchar(60), estado_destino varchar(60), p_nombre_rem varchar(40), s_nombre_rem varchar(40), p_apellido_rem varchar(40),
    s_apellido_rem varchar(40), apellido_casado varchar(40), secuencial varchar(20), estado char(1) not null default 'P',
    fecha timestamp not null default localtimestamp
);
-- Paid earlier this month: USD 9,500.00 of BD_WU's monthly USD 10,000.00 on 3020044556.
insert into rm_deposito_cuenta (id_remesa, remesador, usuario, canal, cajero, filial, agente, pais_origen, cuenta, moneda, monto,
    doc_ident, nombre_cliente, tipo_cta, monto_origen, tasa_cambio, remitente, ciudad_origen, estado_origen, moneda_origen,
    ciudad_destino, estado_destino, p_nombre_rem, s_nombre_rem, p_apellido_rem, s_apellido_rem, apellido_casado, secuencial)
values ('US-2026-000090', 101, 'remesadorus', 'WEB', 'CAJ01', 'LA-01', 101, 'USA', '3020044556', 'GTQ', 73625.00,
    '1987654320901', 'MARVIN OTONIEL CHOC', 'AHORRO', 9500.00, 7.7500, '', 'LOS ANGELES', 'CA', 'USD',
    'COBAN', 'ALTA VERAPAZ', 'PEDRO', '', 'CHOC', 'CAAL', '', '00000');

-- The remittance deposit's operations, each one result set:
--   'A' user check (i_usuario, i_pass, i_remesador): remesador, usuario, nombre; a row when the active user
--       of that remitter has that password.
--   'B' account (i_cuenta): cuenta, nombre, Estado, moneda, tipo; no row when it does not exist.
--   'F' account holder (i_cuenta, i_id_remesa): cliente, identificacion, nombre; the identification document
--       of the account's holder, which the deposit stores and answers with.
--   'C' pay: codigo, mensaje, referencia. codigo '0' deposited (referencia is the deposit's secuencia and the
--       account is credited i_monto); '1' remittance already paid, '2' no account, '3' account inactive,
--       '4' account in USD, '5' amount not above 0, '6' no remittance id.
create function sp_rm_dep_cta(
    i_operacion char(1) default null, i_usuario varchar default null, i_pass varchar default null, i_remesador integer default null,
    i_cuenta varchar default null, i_id_remesa varchar default null, i_canal varchar default null, i_cajero varchar default null,
    i_filial varchar default null, i_agente integer default null, i_pais_origen varchar default null, i_monto numeric default null,
    i_doc_ident varchar default null, i_nombre_cliente varchar default null, i_tipo_cta varchar default null,
    i_monto_origen numeric default null, i_tasa_cambio numeric default null, i_remitente varchar default null,
    i_ciudad_origen varchar default null, i_estado_origen varchar default null, i_moneda_origen varchar default null,
    i_ciudad_destino varchar default null, i_estado_destino varchar default null, i_p_nombre_rem varchar default null,
    i_s_nombre_rem varchar default null, i_p_apellido_rem varchar default null, i_s_apellido_rem varchar default null,
    i_apellido_casado varchar default null, i_secuencialO varchar default null)
returns setof refcursor
language plpgsql as $$
declare
    c refcursor;
    a cob_remesas.rm_cuenta_deposito;
    w_codigo varchar := '0';
    w_mensaje varchar := 'TRANSACCION EXITOSA';
    w_referencia integer;
begin
    if i_operacion = 'A' then
        open c for select u.remesador, u.usuario, u.nombre from cob_remesas.rm_usuario_ws u
                    where u.remesador = i_remesador and u.usuario = trim(i_usuario) and u.clave = i_pass and u.estado = 'A';
    elsif i_operacion = 'B' then
        open c for select d.cuenta, d.nombre, d.estado as "Estado", d.moneda, d.tipo from cob_remesas.rm_cuenta_deposito d
                    where d.cuenta = trim(i_cuenta);
    elsif i_operacion = 'F' then
        open c for select d.cliente, d.identificacion, d.nombre from cob_remesas.rm_cuenta_deposito d
                    where d.cuenta = trim(i_cuenta);
    elsif i_operacion = 'C' then
        select * into a from cob_remesas.rm_cuenta_deposito d where d.cuenta = trim(i_cuenta) for update;
        if coalesce(trim(i_id_remesa), '') = '' then
            w_codigo := '6'; w_mensaje := 'REMESA NO VALIDA';
        elsif exists (select 1 from cob_remesas.rm_deposito_cuenta p where p.id_remesa = trim(i_id_remesa)) then
            w_codigo := '1'; w_mensaje := 'REMESA YA FUE PAGADA';
        elsif a.cuenta is null then
            w_codigo := '2'; w_mensaje := 'CUENTA NO EXISTE';
        elsif a.estado <> 'A' then
            w_codigo := '3'; w_mensaje := 'CUENTA INACTIVA';
        elsif a.moneda = 'USD' then
            w_codigo := '4'; w_mensaje := 'MONEDA DE LA CUENTA NO PERMITIDA';
        elsif coalesce(i_monto, 0) <= 0 then
            w_codigo := '5'; w_mensaje := 'MONTO NO VALIDO';
        else
            begin
                insert into cob_remesas.rm_deposito_cuenta (id_remesa, remesador, usuario, canal, cajero, filial, agente, pais_origen,
                    cuenta, moneda, monto, doc_ident, nombre_cliente, tipo_cta, monto_origen, tasa_cambio, remitente, ciudad_origen,
                    estado_origen, moneda_origen, ciudad_destino, estado_destino, p_nombre_rem, s_nombre_rem, p_apellido_rem,
                    s_apellido_rem, apellido_casado, secuencial)
                values (trim(i_id_remesa), i_remesador, i_usuario, i_canal, i_cajero, i_filial, i_agente, i_pais_origen,
                    a.cuenta, a.moneda, i_monto, i_doc_ident, i_nombre_cliente, i_tipo_cta, i_monto_origen, i_tasa_cambio, i_remitente,
                    i_ciudad_origen, i_estado_origen, i_moneda_origen, i_ciudad_destino, i_estado_destino, i_p_nombre_rem,
                    i_s_nombre_rem, i_p_apellido_rem, i_s_apellido_rem, i_apellido_casado, i_secuencialO)
                returning secuencia into w_referencia;
                update cob_remesas.rm_cuenta_deposito set saldo = saldo + round(i_monto, 2) where cuenta = a.cuenta;
            exception when unique_violation then
                w_codigo := '1'; w_mensaje := 'REMESA YA FUE PAGADA'; w_referencia := null;
            end;
        end if;
        open c for select w_codigo as codigo, w_mensaje as mensaje, w_referencia as referencia;
    else
        raise exception '[sp_rm_dep_cta]  OPERACION % NO VALIDA', i_operacion;
    end if;
    return next c;
end $$;

-- Unique codes: the next number of a service, as i_posiciones digits with leading zeros (more when it
-- has outgrown them). A service not yet known starts at 1.
create table rm_codigo_unico (servicio varchar(30) primary key, ultimo bigint not null);
insert into rm_codigo_unico values ('REMESA', 0);
create function sp_genera_codigo_unico(i_servicio varchar default 'REMESA', i_posiciones integer default 5)
returns table (codigo varchar)
language plpgsql as $$
declare
    w_ultimo bigint;
begin
    insert into cob_remesas.rm_codigo_unico as u values (trim(i_servicio), 1)
    on conflict (servicio) do update set ultimo = u.ultimo + 1
    returning u.ultimo into w_ultimo;
    codigo := case when length(w_ultimo::text) >= coalesce(i_posiciones, 0) then w_ultimo::text
                   else lpad(w_ultimo::text, i_posiciones, '0') end;
    return next;
end $$;
