-- Stand-in for the Sybase database cob_atm (debit cards), for the TDS stand-in.
drop schema if exists cob_atm cascade;
create schema cob_atm;
set search_path to cob_atm;

create table atm_tarjeta (
    codigo varchar(20) primary key,
    nombre_tarjeta varchar(40) not null,
    fecha_expira timestamp not null,
    cuenta varchar(20) not null,
    nombre_cuenta varchar(60) not null,
    moneda smallint not null,
    producto smallint not null
);
insert into atm_tarjeta values
    ('5899001122334455', 'JORGE RAMIREZ', timestamp '2028-06-30', '3010045678', 'JORGE ALBERTO RAMIREZ CASTILLO', 0, 4);

-- Consult ('C') of the account behind a debit card; return status 1 and o_cerror when the card
-- is unknown.
create function sp_atm_tarjeta_caja(
    i_correlativo bigint, i_fecha timestamp, i_codigo varchar, i_agencia smallint, i_cajero varchar, i_modo char(1),
    out o_nombre_tarjeta varchar, out o_fecha_expira timestamp, out o_moneda smallint, out o_producto smallint,
    out o_cuenta varchar, out o_nombre_cuenta varchar, out o_cerror varchar, out return_status integer)
language plpgsql as $$
declare
    t atm_tarjeta;
begin
    select * into t from atm_tarjeta where codigo = trim(i_codigo);
    if not found then
        o_cerror := 'TARJETA ' || trim(i_codigo) || ' NO EXISTE';
        return_status := 1;
        return;
    end if;
    o_nombre_tarjeta := t.nombre_tarjeta;
    o_fecha_expira := t.fecha_expira;
    o_moneda := t.moneda;
    o_producto := t.producto;
    o_cuenta := t.cuenta;
    o_nombre_cuenta := t.nombre_cuenta;
    return_status := 0;
end $$;
