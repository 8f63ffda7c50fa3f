-- Stand-in for the Sybase database of FHA loans (sybaseFHA), for the TDS stand-in.
drop schema if exists cob_cartera cascade;
create schema cob_cartera;
set search_path to cob_cartera;

create table fha_prestamo (
    numero varchar(20) primary key,
    moneda smallint not null,
    nombre varchar(40) not null,
    capital numeric(12,2) not null,
    interes numeric(12,2) not null,
    recargo_mora numeric(12,2) not null,
    gastos numeric(12,2) not null,
    otros numeric(12,2) not null,
    cuota integer not null,
    saldo numeric(12,2) not null,
    fecha_pago date not null
);
insert into fha_prestamo values
    ('FHA-2001', 0, 'Carlos Mendez Ruiz', 1250.00, 310.25, 15.00, 12.50, 0, 37, 84500.00, date '2026-12-31'),
    ('FHA-3001', 1, 'Maria Soto Lima', 300.00, 75.10, 0, 5.00, 0, 12, 21000.00, date '2026-12-31');

-- Consult ('C') of what a loan owes: the amounts due and the balance, as text.
create function sp_pagfhali(
    i_banco varchar, i_no_agencia integer, i_cajero varchar, i_efectivo numeric, i_ssn_branch integer,
    i_cheques_propios numeric, i_cheques_ajenos numeric, i_cheques_exterior numeric, i_total_pago numeric,
    i_fecha_cancelacion varchar, i_supervisor varchar, i_reversion varchar, i_operacion char(1), i_moneda smallint,
    out o_capital varchar, out o_interes varchar, out o_recargo_mora varchar, out o_gastos varchar,
    out o_otros varchar, out o_nombre varchar, out o_total_pago varchar, out o_saldo varchar,
    out o_cuota varchar, out o_fechas varchar, out return_status integer)
language plpgsql as $$
declare
    p fha_prestamo;
begin
    select * into p from fha_prestamo where numero = trim(i_banco) and moneda = i_moneda;
    if not found then
        raise exception '[sp_pagfhali]  No Existe el prestamo';
    end if;
    o_capital := p.capital;
    o_interes := p.interes;
    o_recargo_mora := p.recargo_mora;
    o_gastos := p.gastos;
    o_otros := p.otros;
    o_nombre := p.nombre;
    o_total_pago := p.capital + p.interes + p.recargo_mora + p.gastos + p.otros;
    o_saldo := p.saldo;
    o_cuota := p.cuota;
    o_fechas := 'Vence: ' || to_char(p.fecha_pago, 'DD/MM/YYYY');
    return_status := 0;
end $$;
