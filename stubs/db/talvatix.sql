-- Stand-in for the Sybase database where the bank records the Talvatix fines it collects (SybaseTalvatix).
drop schema if exists talvatix cascade;
create schema talvatix;
set search_path to talvatix;

create table pago_remision (
    id serial primary key, id_consulta varchar(40), serie char(1) not null, remision varchar(20) not null,
    tipo_pago varchar(2) not null, medio char(1) not null, placa varchar(10), tipo_placa varchar(3),
    monto numeric(12,2) not null, agencia integer not null, usuario varchar(30) not null, fecha timestamp not null default localtimestamp
);

-- One fine paid (PL: by the data the teller keys in; PR: as the city service gives it).
create function spemx_insertaremision(
    i_cserieremision char(1), i_ctipodepago varchar, i_vremision varchar, i_cmediodepago char(1), i_cplaca varchar, i_vtipodeplaca varchar,
    i_mmonto numeric, i_agencia_pago integer, i_vusuario varchar, out o_did_consulta numeric, out o_vmsg varchar, out return_status integer)
language plpgsql as $$
begin
    if exists (select 1 from pago_remision where serie = i_cserieremision and remision = i_vremision) then
        return_status := 1;
        o_vmsg := 'La remision ' || i_cserieremision || '-' || i_vremision || ' ya fue pagada';
        return;
    end if;
    insert into pago_remision (serie, remision, tipo_pago, medio, placa, tipo_placa, monto, agencia, usuario)
    values (i_cserieremision, i_vremision, i_ctipodepago, i_cmediodepago, i_cplaca, i_vtipodeplaca, i_mmonto, i_agencia_pago, i_vusuario)
    returning id into o_did_consulta;
    o_vmsg := '';
    return_status := 0;
end $$;

-- Each fine of a vehicle paid together (PV), grouped by i_cid_consulta.
create function spemx_insertaremisiones(
    i_cid_consulta varchar, i_cserieremision char(1), i_vremision varchar, i_cmediodepago char(1), i_cplaca varchar, i_vtipodeplaca varchar,
    i_mmonto numeric, i_agencia_pago integer, i_vusuario varchar, out o_did_consulta numeric, out o_vmsg varchar, out return_status integer)
language plpgsql as $$
begin
    select r.o_did_consulta, r.o_vmsg, r.return_status into o_did_consulta, o_vmsg, return_status
    from talvatix.spemx_insertaremision(i_cserieremision, 'PV', i_vremision, i_cmediodepago, i_cplaca, i_vtipodeplaca, i_mmonto, i_agencia_pago, i_vusuario) r;
    update pago_remision set id_consulta = i_cid_consulta where id = o_did_consulta;
end $$;
