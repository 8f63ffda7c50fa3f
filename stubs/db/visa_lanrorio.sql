-- Stand-in for the SQL Server database SqlVISALanrorio: payments taken at the tills on Lanrorio VISA
-- cards and loans (estado A paid, R reversed), by document (T card or P loan, and the deposit slip).
drop schema if exists visa_lanrorio cascade;
create schema visa_lanrorio;
set search_path to visa_lanrorio;

create table pago_visa (
    id serial primary key, moneda integer not null, medio integer not null, tarjeta varchar(20) not null, documento varchar(40) not null,
    agencia integer not null, usuario varchar(10) not null, efectivo numeric(14,2) not null, cheque_p numeric(14,2) not null,
    cheque_l numeric(14,2) not null, cheque_e numeric(14,2) not null, estado char(1) not null, noauto varchar(12) not null,
    fecha timestamp not null default localtimestamp
);

create function sp_pagovisa(imoneda integer, imedio integer, itarjeta varchar, idocumento varchar, iagencia integer, iusuario varchar,
    iefectivo numeric, ichequep numeric, ichequel numeric, ichequee numeric, iestado varchar, inoauto varchar, out return_status integer)
language plpgsql as $$
begin
    insert into pago_visa (moneda, medio, tarjeta, documento, agencia, usuario, efectivo, cheque_p, cheque_l, cheque_e, estado, noauto)
    values (imoneda, imedio, itarjeta, idocumento, iagencia, iusuario, iefectivo, ichequep, ichequel, ichequee, iestado, inoauto);
    return_status := 0;
end $$;

-- Reverses the last payment of that document, card, currency and total; 1 when there is none.
create function sp_revpagovisa(idocumento varchar, imonto numeric, itarjeta varchar, imoneda integer, out return_status integer)
language plpgsql as $$
begin
    update pago_visa set estado = 'R'
     where id = (select id from pago_visa where documento = idocumento and tarjeta = itarjeta and moneda = imoneda and estado = 'A'
                 and efectivo + cheque_p + cheque_l + cheque_e = imonto order by id desc limit 1);
    return_status := case when found then 0 else 1 end;
end $$;
