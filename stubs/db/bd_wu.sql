-- Stand-in for the SQL Server database BD_WU (limits of the multi-brand remittances), for the TDS stand-in.
drop schema if exists bd_wu cascade;
create schema bd_wu;
set search_path to bd_wu;

-- The limit of an operation per country: what one account may receive in a calendar month, in the
-- limit's currency. pais_remesa is how cob_remesas's deposits name that country.
create table wu_limite_pais (
    operacion varchar(2) not null, pais varchar(2) not null, pais_remesa varchar(3) not null, moneda varchar(3) not null,
    limite_mensual numeric(14,2) not null, primary key (operacion, pais)
);
-- PD: deposit of a remittance into an account (part 007), amounts in USD of origin.
insert into wu_limite_pais values ('PD', 'US', 'USA', 'USD', 10000.00);

-- One result set: codigo '-1' and a message when the account's deposits from i_pais this month (the
-- remittances deposited in cob_remesas.rm_deposito_cuenta, by their amount of origin) plus i_monto would
-- exceed the limit; else '0' and ''. An operation or country without a limit has none.
create function sp_limites_multimarca(i_operacion varchar default 'PD', i_no_cta varchar default null, i_monto numeric default 0,
    i_pais varchar default 'US')
returns table (codigo varchar, mensaje varchar)
language plpgsql as $$
declare
    l bd_wu.wu_limite_pais;
    w_acumulado numeric;
begin
    select * into l from bd_wu.wu_limite_pais p where p.operacion = upper(trim(i_operacion)) and p.pais = upper(trim(i_pais));
    if not found then
        return query select '0'::varchar, ''::varchar;
        return;
    end if;
    select coalesce(sum(d.monto_origen), 0) into w_acumulado from cob_remesas.rm_deposito_cuenta d
     where d.cuenta = trim(i_no_cta) and d.pais_origen = l.pais_remesa and d.estado = 'P'
       and d.fecha >= date_trunc('month', localtimestamp);
    if w_acumulado + coalesce(i_monto, 0) > l.limite_mensual then
        return query select '-1'::varchar,
            ('EXCEDE EL LIMITE MENSUAL DE ' || l.moneda || ' ' || to_char(l.limite_mensual, 'FM999999990.00') ||
             ' DE LA CUENTA ' || trim(i_no_cta) || ' (ACUMULADO ' || to_char(w_acumulado, 'FM999999990.00') || ')')::varchar;
    else
        return query select '0'::varchar, ''::varchar;
    end if;
end $$;
