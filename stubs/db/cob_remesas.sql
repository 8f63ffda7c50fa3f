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
