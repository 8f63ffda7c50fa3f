-- Stand-in for the SQL Server database sqlEEGSA: the electricity bills that EEGSA refused for their
-- amount or number, kept so that the next payment of the bill goes as a free payment (pago libre).
drop schema if exists eegsa cascade;
create schema eegsa;
set search_path to eegsa;

create table pago_libre (
    id serial primary key, factura varchar(12) not null, correlativo varchar(10), parametros varchar(255) not null, agencia integer, cajero integer,
    usado boolean not null default false, fecha timestamp not null default localtimestamp
);

-- Mode C: whether the bill goes free ("1;" and the data kept) or not ("0;"); I keeps the data of a
-- refused bill; P marks its free payment as done.
create function psp_controleegsapagolibre(i_factura varchar, i_correlativo varchar, i_agencia integer, i_cajero integer, i_parametros varchar, i_modo varchar,
    inout o_mensaje varchar, out return_status integer)
language plpgsql as $$
declare
    w_parametros varchar;
begin
    return_status := 0;
    o_mensaje := '0;';
    if i_modo = 'C' then
        select parametros into w_parametros from pago_libre where factura = i_factura and not usado order by id desc limit 1;
        if w_parametros is not null then o_mensaje := '1;' || w_parametros; end if;
    elsif i_modo = 'I' then
        insert into pago_libre (factura, correlativo, parametros, agencia, cajero) values (i_factura, i_correlativo, i_parametros, i_agencia, i_cajero);
    elsif i_modo = 'P' then
        update pago_libre set usado = true where factura = i_factura and not usado;
    end if;
end $$;
