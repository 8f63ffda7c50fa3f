-- Stand-in for the SQL Server database sqlServerCLARO: the bank's log of DeclaraGuate tax forms
-- taken at its tills (estado 20 consulted, 0 paid, -2 refused, -99 failed) and its sequences.
drop schema if exists claro cascade;
create schema claro;
set search_path to claro;

create table secuencial (servicio varchar(10) primary key, ultimo integer not null);
insert into secuencial values ('DG', 0);
create function getsecuencial(servicio varchar) returns table (secuencial integer)
language sql as $$
    update claro.secuencial s set ultimo = s.ultimo + 1 where s.servicio = $1 returning s.ultimo
$$;

create table dgcontroltransacciones_v2 (
    secuencial integer primary key, agencia integer, cajero integer, estado integer not null, fecha timestamp,
    noformulario varchar(20), nocontingencia varchar(20), mensaje_envio_consulta text, noplan integer, fechamaximarecep varchar(10),
    monto numeric(14,2), cuentaaacreditar integer, mensaje_respuesta_consulta text, fechaenvio timestamp, horaenvio timestamp,
    mensaje_envio_pago text, notransaccion varchar(30), fecharespuesta timestamp, horarespuesta timestamp, mensaje_respuesta_pago text
);

-- The last consult of a form at a branch that was not paid here, with what the authority answered.
create function psp_buscatransacciondg_v2(noformulario varchar, nocontingencia varchar, agencia integer)
returns table (fechamaximarecep varchar, monto numeric, noplan integer, cuentaaacreditar integer)
language sql as $$
    select t.fechamaximarecep, t.monto, t.noplan, t.cuentaaacreditar from claro.dgcontroltransacciones_v2 t
    where t.noformulario = $1 and t.nocontingencia = $2 and t.agencia = $3 and t.noplan is not null and t.estado <> 0
    order by t.secuencial desc limit 1
$$;

-- How many times the bank has paid a form.
create function psp_validatransacciondg(noformulario varchar, nocontingencia varchar, agencia integer) returns table (cantidad integer)
language sql as $$
    select count(*)::integer from claro.dgcontroltransacciones_v2 t where t.noformulario = $1 and t.nocontingencia = $2 and t.estado = 0
$$;

-- The consults of Claro prepaid lines and what Claro answered.
create table bv_bitacora_claro (
    fecha_consulta timestamp, hora_consulta timestamp, mensaje_consulta varchar(100), agencia integer, cajero integer, numero_telefono varchar(20),
    mensaje_respuesta text, fecha_respuesta timestamp, hora_respuesta timestamp, id serial primary key
);
