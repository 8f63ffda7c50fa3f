-- Stand-in for the Sybase database cob_ahorros (savings accounts), for the TDS stand-in.
drop schema if exists cob_ahorros cascade;
create schema cob_ahorros;
set search_path to cob_ahorros;

create table ah_cuenta (
    producto integer not null,
    cta_banco varchar(20) not null,
    cliente integer not null,
    nombre varchar(200) not null,
    estado char(1) not null,
    nit varchar(25),
    primary key (producto, cta_banco)
);
insert into ah_cuenta values (3, '3020011223', 70450, 'SOFIA ISABEL MORALES', 'A', '4455667-1');

-- Today's US-dollar rate.
create table cb_tasa (moneda integer primary key, tasa numeric(19,4) not null);
insert into cb_tasa values (1, 7.7500);

-- US-dollar cash operations ('N' by account, 'C' by the card in i_cta_banco): the account's client
-- and the amount at today's rate; return status 1 when the account or dollar card is unknown or no
-- dollars were given.
create function sp_monto_maximo_dolares(
    s_date varchar, i_opcion char(1), t_trn integer, i_efectivod double precision default 0,
    i_producto integer default null, i_cta_banco varchar default null,
    out o_cliente integer, out o_nombre_cliente varchar, out o_estado char(1), out o_tasa numeric, out o_valor numeric,
    out o_nit varchar, out return_status integer)
language plpgsql as $$
declare
    c ah_cuenta;
begin
    if coalesce(i_efectivod, 0) <= 0 then
        return_status := 1;
        return;
    end if;
    if i_opcion = 'C' then
        if not exists (select 1 from visa.tarjeta t where t.numero = i_cta_banco and t.organizacion = 194) then
            return_status := 1;
            return;
        end if;
    elsif i_cta_banco is not null then
        select * into c from ah_cuenta where producto = i_producto and cta_banco = i_cta_banco;
        if not found then
            return_status := 1;
            return;
        end if;
        o_cliente := c.cliente;
        o_nombre_cliente := c.nombre;
        o_estado := c.estado;
        o_nit := c.nit;
    end if;
    select tasa into o_tasa from cb_tasa where moneda = 1;
    o_valor := round(i_efectivod::numeric * o_tasa, 2);
    return_status := 0;
end $$;

-- Passbooks: the balance and control number printed last, and the movements not yet printed.
create table ah_libreta (cuenta varchar(20) primary key, num_libreta integer not null, nctrl integer not null, saldo_libreta numeric(12,2) not null);
insert into ah_libreta values ('3020011223', 3, 15, 1200.00), ('3020099887', 1, 2, 50.00);

create table ah_movimiento (
    secuencial serial primary key,
    cuenta varchar(20) not null,
    fecha date not null,
    tipo char(1) not null,
    monto numeric(12,2) not null,
    impreso boolean not null default false
);
insert into ah_movimiento (cuenta, fecha, tipo, monto) values
    ('3020011223', current_date, 'C', 500.00), ('3020011223', current_date, 'C', 250.00), ('3020011223', current_date, 'D', 100.00);

-- Passbook update (code 22): consult ('C') or post ('P') the movements not yet printed, as a
-- credit line and a debit line; o_mensaje says why it can't.
create function sp_ah_actualiza_ws(
    i_cuenta varchar, i_nctrl integer, i_saldo_libreta double precision, i_num_libreta integer, i_operacion char(1),
    out o_mensaje varchar, out o_credito varchar, out o_debito varchar, out o_mcredito varchar, out o_mdebito varchar,
    out return_status integer)
language plpgsql as $$
declare
    l ah_libreta;
    credits numeric;
    debits numeric;
begin
    return_status := 1;
    select * into l from ah_libreta where cuenta = i_cuenta;
    if not found then
        o_mensaje := 'CUENTA NO EXISTE';
    elsif l.num_libreta <> i_num_libreta then
        o_mensaje := 'LIBRETA NO CORRESPONDE A LA CUENTA';
    elsif l.nctrl <> i_nctrl then
        o_mensaje := 'NUMERO DE CONTROL NO CORRESPONDE';
    elsif l.saldo_libreta <> round(i_saldo_libreta::numeric, 2) then
        o_mensaje := 'SALDO DE LIBRETA NO CORRESPONDE';
    elsif not exists (select 1 from ah_movimiento where cuenta = i_cuenta and not impreso) then
        o_mensaje := 'NO HAY MOVIMIENTOS PENDIENTES';
    else
        select coalesce(sum(monto) filter (where tipo = 'C'), 0), coalesce(sum(monto) filter (where tipo = 'D'), 0)
          into credits, debits from ah_movimiento where cuenta = i_cuenta and not impreso;
        o_credito := to_char(current_date, 'DD/MM/YY') || ' CREDITOS';
        o_mcredito := to_char(credits, 'FM999,999,990.00');
        o_debito := to_char(current_date, 'DD/MM/YY') || ' DEBITOS';
        o_mdebito := to_char(debits, 'FM999,999,990.00');
        if i_operacion = 'P' then
            update ah_movimiento set impreso = true where cuenta = i_cuenta and not impreso;
            update ah_libreta set saldo_libreta = saldo_libreta + credits - debits, nctrl = nctrl + 1 where cuenta = i_cuenta;
        end if;
        return_status := 0;
    end if;
end $$;

-- The movements of partner-bank (DrameVan) accounts, as its last consult gave them.
create table ah_posteos_dramevan (
    pc_cta_banco varchar(10) not null, pc_moneda smallint not null, pc_mnemonico varchar(10), pc_monto numeric(12,2), pc_saldo numeric(12,2),
    pc_fecha varchar(10), pc_oficina smallint, pc_usuario varchar(4), pc_signo varchar(2), pc_tipo_posteo char(1) not null, pc_banco smallint,
    pc_correlativo integer not null
);
