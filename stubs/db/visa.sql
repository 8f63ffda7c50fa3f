-- Stand-in for the card database on SqlVISA (SQL Server), for the TDS stand-in: what the jobs read.
drop schema if exists visa cascade;
create schema visa;
set search_path to visa;

-- Card BINs that code 801 accepts.
create table jteller801 (bin varchar(6) primary key);
insert into jteller801 values ('451234'), ('455511'), ('540123');

-- Licence check of the card jobs: no licence is held here, so it always answers 0.
create function fc_getlicensecount(license varchar) returns integer language sql as $$ select 0 $$;

-- Extra-financing granted on cards: days since it was authorized, which early payments by cheques
-- of other banks must let pass (three or more).
create table extrafinanciamiento (tarjeta varchar(16) not null, noautoriza varchar(12) not null, fecha date not null, primary key (tarjeta, noautoriza));
insert into extrafinanciamiento values ('4552100012345678', '778899', current_date - 30), ('4552100087654321', '112233', current_date - 1);
create function sp_validafechapagoanticipado(tarjeta varchar, noautoriza varchar) returns table (dias integer)
language sql as $$
    select coalesce((select current_date - e.fecha from extrafinanciamiento e where e.tarjeta = $1 and e.noautoriza = $2), 0)
$$;

-- VISA cards by organization (94 quetzales, 194 dollars): holder "LAST/FIRST", statuses (W legal, C
-- cancelled), minimum payment, balances, identity document, cycle, the series of the card's
-- statement, and the capital owed on instalments (cards of brand 2).
create table tarjeta (
    numero varchar(16) not null, organizacion integer not null, nombre varchar(60) not null, estado1 char(1) not null, estado2 char(1) not null,
    pago_minimo numeric(14,2) not null, saldo_actual numeric(14,2) not null, saldo_anterior numeric(14,2) not null, pago_contado numeric(14,2) not null,
    tipo_documento varchar(10) not null, no_documento varchar(20) not null, ciclo varchar(2) not null, serie varchar(20),
    saldo_capital numeric(14,2) not null default 0, monto_autorizado numeric(14,2) not null default 0, cuota numeric(14,2) not null default 0,
    primary key (numero, organizacion)
);
insert into tarjeta values
    ('4552100012345678', 94, 'PEREZ LOPEZ/JUAN CARLOS', 'A', 'A', 150.25, 1250.50, 1100.00, 1250.50, 'CEDULA', 'A-1 123456', '15', 'S-884422', 0, 0, 0),
    ('4552100012345678', 194, 'PEREZ LOPEZ/JUAN CARLOS', 'A', 'A', 25.00, 180.00, 160.00, 180.00, 'CEDULA', 'A-1 123456', '15', null, 0, 0, 0),
    ('5401230099887766', 94, 'GARCIA/MARTA', 'W', 'A', 300.00, 9800.00, 9500.00, 9800.00, 'CEDULA', 'A-1 654321', '05', null, 0, 0, 0);

-- Each movement the tills send: preauthorizations (P), payments (estado A online, D offline, T timed
-- out, N refused), cash advances (R) and extra-financings (E), with R in reversado once reversed.
create table movimiento (
    id serial primary key, clase char(1) not null, moneda integer not null, medio integer, tarjeta varchar(16) not null, documento varchar(60) not null,
    agencia integer, usuario varchar(10), monto numeric(14,2) not null, estado char(1) not null, noauto varchar(12), codigo_agencia varchar(20),
    plazo integer, correlativo integer, atributos varchar(10), promocion varchar(20), reversado boolean not null default false,
    fecha timestamp not null default localtimestamp
);

create function sp_getinfotarjeta(tarjeta varchar, orga integer)
returns table (nombre varchar, estado1 char, estado2 char, pago_minimo numeric, saldo_actual numeric, tipo_documento varchar, no_documento varchar,
    ciclo varchar, c8 varchar, c9 varchar, c10 varchar, c11 varchar, c12 varchar, c13 varchar, saldo_anterior numeric)
language sql as $$
    select t.nombre, t.estado1, t.estado2, t.pago_minimo, t.saldo_actual, t.tipo_documento, t.no_documento, t.ciclo, '', '', '', '', '', '', t.saldo_anterior
    from visa.tarjeta t where '000' || t.numero = $1 and t.organizacion = $2
$$;

create function psp_consultacuentaserie(noserie varchar)
returns table (organizacion varchar, pago_minimo numeric, pago_contado numeric, saldo_actual numeric, cuenta varchar, nombre_1 varchar)
language sql as $$
    select t.organizacion::varchar, t.pago_minimo, t.pago_contado, t.saldo_actual, t.numero, t.nombre from visa.tarjeta t where t.serie = $1
$$;

create function sp_saldocapital(tarjeta varchar) returns table (saldo_capital numeric, monto_autorizado numeric, cuota numeric)
language sql as $$ select t.saldo_capital, t.monto_autorizado, t.cuota from visa.tarjeta t where t.numero = $1 and t.organizacion = 94 $$;

-- A preauthorization is recorded for a card the organization holds (0); 1 otherwise.
create function sp_preaautorizapagovisa(imoneda varchar, imedio integer, itarjeta varchar, idocumento varchar, iagencia integer, iusuario varchar,
    iefectivo numeric, ichequep numeric, ichequel numeric, ichequee numeric, iestado varchar, inoauto varchar, out return_status integer)
language plpgsql as $$
begin
    if not exists (select 1 from tarjeta where numero = itarjeta and organizacion = imoneda::integer) then
        return_status := 1; return;
    end if;
    insert into movimiento (clase, moneda, medio, tarjeta, documento, agencia, usuario, monto, estado, noauto)
    values ('P', imoneda::integer, imedio, itarjeta, idocumento, iagencia, iusuario, iefectivo + ichequep + ichequel + ichequee, iestado, inoauto);
    return_status := 0;
end $$;

create function sp_pagovisa(imoneda integer, imedio integer, itarjeta varchar, idocumento varchar, iagencia integer, iusuario varchar,
    iefectivo numeric, ichequep numeric, ichequel numeric, ichequee numeric, iestado varchar, inoauto varchar, out return_status integer)
language plpgsql as $$
begin
    insert into movimiento (clase, moneda, medio, tarjeta, documento, agencia, usuario, monto, estado, noauto)
    values ('A', imoneda, imedio, itarjeta, idocumento, iagencia, iusuario, iefectivo + ichequep + ichequel + ichequee, iestado, inoauto);
    return_status := 0;
end $$;

-- Reverses the last unreversed movement of a class, document, card, currency and amount: 0, or 1 when there is none.
create function reversa(i_clase char, i_documento varchar, i_monto numeric, i_tarjeta varchar, i_moneda integer) returns integer
language plpgsql as $$
begin
    update movimiento set reversado = true
     where id = (select id from movimiento where clase = i_clase and documento = i_documento and tarjeta = i_tarjeta and moneda = i_moneda
                 and (i_monto is null or monto = i_monto) and not reversado order by id desc limit 1);
    return case when found then 0 else 1 end;
end $$;

create function sp_revpagovisa(idocumento varchar, imonto numeric, itarjeta varchar, imoneda integer, out return_status integer)
language sql as $$ select visa.reversa('A', $1, $2, $3, $4) $$;

-- The estado of a payment the authorizer received.
create function sp_getestadopagorecibido(tarjeta varchar, moneda integer, documento varchar, monto numeric) returns table (estado char)
language sql as $$
    select m.estado from visa.movimiento m where m.clase = 'A' and m.tarjeta = $1 and m.moneda = $2 and m.documento = $3 and m.monto = $4 and not m.reversado
    order by m.id desc limit 1
$$;

-- The balance less the payments taken offline and sent again.
create function psp_nuevosaldopagosreenviados(tarjeta varchar, organizacion integer, out saldo numeric, out return_status integer)
language sql as $$
    select t.saldo_actual - coalesce((select sum(m.monto) from visa.movimiento m where m.clase = 'A' and m.tarjeta = t.numero and m.moneda = t.organizacion
        and m.estado in ('D', 'T') and not m.reversado), 0), 0
    from visa.tarjeta t where t.numero = $1 and t.organizacion = $2
$$;

-- The codes with which an agency may pay cash advances, and up to what amount.
create table codigo_retiro (codigo varchar(20) primary key, tarjeta varchar(16) not null, agencia integer not null, monto_maximo numeric(14,2) not null);
insert into codigo_retiro values ('RA-1001', '4552100012345678', 1, 2000.00);
create function psp_validacodigoretiroagencia(moneda varchar, tarjeta varchar, agencia integer, cajero varchar, monto_retiro numeric, codigo varchar, out return_status integer)
language sql as $$
    select case when exists (select 1 from visa.codigo_retiro c where c.codigo = $6 and c.tarjeta = $2 and c.agencia = $3 and c.monto_maximo >= $5) then 0 else 1 end
$$;

create function sp_retirovisa(imoneda integer, imedio integer, itarjeta varchar, idocumento varchar, iagencia integer, iusuario varchar, imonto numeric,
    iestado varchar, inoauto varchar, inocodigoautagencia varchar, out return_status integer)
language plpgsql as $$
begin
    insert into movimiento (clase, moneda, medio, tarjeta, documento, agencia, usuario, monto, estado, noauto, codigo_agencia)
    values ('R', imoneda, imedio, itarjeta, idocumento, iagencia, iusuario, imonto, iestado, inoauto, inocodigoautagencia);
    return_status := 0;
end $$;

create function sp_revretirovisa(idocumento varchar, imonto numeric, itarjeta varchar, imoneda integer, out return_status integer)
language sql as $$ select visa.reversa('R', $1, $2, $3, $4) $$;

create function sp_retiroevisa(imoneda integer, imedio integer, itarjeta varchar, idocumento varchar, iagencia integer, iusuario varchar, iplazo integer,
    icorrelativo integer, iatributos varchar, ipromocion varchar, imonto numeric, iestado varchar, inoauto varchar, out return_status integer)
language plpgsql as $$
begin
    insert into movimiento (clase, moneda, medio, tarjeta, documento, agencia, usuario, monto, estado, noauto, plazo, correlativo, atributos, promocion)
    values ('E', imoneda, imedio, itarjeta, idocumento, iagencia, iusuario, imonto, iestado, inoauto, iplazo, icorrelativo, iatributos, ipromocion);
    return_status := 0;
end $$;

create function sp_revretiroevisa(inoreversa bigint, icorrelativo integer, idocumento varchar, itarjeta varchar, imoneda integer, out return_status integer)
language plpgsql as $$
begin
    update movimiento set reversado = true
     where id = (select id from movimiento where clase = 'E' and tarjeta = itarjeta and moneda = imoneda and correlativo = icorrelativo and not reversado
                 order by id desc limit 1);
    return_status := case when found then 0 else 1 end;
end $$;

-- The correlative of the card's last extra-financing of that term and document (0 when none).
create function psp_recuperacorrultimoextrafin2(tarjeta varchar, moneda integer, plazo integer, documento varchar, out return_status integer)
language sql as $$
    select coalesce((select m.correlativo from visa.movimiento m where m.clase = 'E' and m.estado = 'A' and m.tarjeta = $1 and m.moneda = $2
        and m.plazo = $3 and m.documento = $4 and not m.reversado order by m.id desc limit 1), 0)
$$;

-- Extra-financing rates by BIN and term, and promotions by code.
create table extra_tasa (bin varchar(6) not null, plazo integer not null, tasa double precision not null, tipo_interes smallint not null, primary key (bin, plazo));
insert into extra_tasa values ('455210', 12, 1.5, 1), ('455210', 24, 1.25, 1);
create table extra_promocion (
    codigo varchar(20) primary key, bin varchar(6) not null, tasa double precision not null, tipo_interes smallint not null, desde date not null, hasta date not null
);
insert into extra_promocion values ('CUOTAS', '455210', 0.99, 2, '2020-01-01', '2099-12-31'), ('VERANO2020', '455210', 0.5, 2, '2020-03-01', '2020-04-30');

-- Mode M: the rate of the card's BIN for the term (-1200 no rates for the BIN, -1300 none for the
-- term); mode P: the rate of a promotion (-1000 unknown code, -1100 out of its dates, -1200 not for the card).
create function sp_extra_prom_multitasa(i_tarjeta varchar, i_monto double precision default null, i_plazo integer default null, i_modo char(1) default 'M',
    i_moneda integer default 94, i_codigo_promocion varchar default null,
    out o_tasa double precision, out o_tipo_interes smallint, out o_resultado integer, out o_mensaje varchar)
language plpgsql as $$
declare
    p extra_promocion;
begin
    o_tasa := 0; o_tipo_interes := 0; o_resultado := 0; o_mensaje := '';
    if i_modo = 'P' then
        select * into p from extra_promocion where codigo = i_codigo_promocion;
        if not found then o_resultado := -1000; return; end if;
        if current_date not between p.desde and p.hasta then o_resultado := -1100; return; end if;
        if p.bin <> left(i_tarjeta, 6) then o_resultado := -1200; return; end if;
        o_tasa := p.tasa; o_tipo_interes := p.tipo_interes;
        return;
    end if;
    if not exists (select 1 from extra_tasa where bin = left(i_tarjeta, 6)) then o_resultado := -1200; return; end if;
    select tasa, tipo_interes into o_tasa, o_tipo_interes from extra_tasa where bin = left(i_tarjeta, 6) and plazo = i_plazo;
    if not found then o_resultado := -1300; o_tasa := 0; o_tipo_interes := 0; end if;
end $$;
