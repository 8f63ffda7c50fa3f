-- Stand-in for the Sybase database of tax payments taken by the bank (sybaseBancaSAT).
drop schema if exists banca_sat cascade;
create schema banca_sat;
set search_path to banca_sat;

create table sat_pagos (
    id serial primary key, nocontrato varchar(30), nitcontrato varchar(30), noformulario varchar(30), placa varchar(10), nitdeclaracion varchar(20),
    xmlrespuesta varchar(255), impuesto numeric(12,2), intereses numeric(12,2), mora numeric(12,2), multa numeric(12,2), total numeric(12,2),
    tipoformulario varchar(4), periodo varchar(40), tipoplaca varchar(3), xmlmessage varchar(255), ofentrega smallint, usrvianet varchar(30),
    anhoalzaauto varchar(4), identificadorauto varchar(10), digitoverificadorauto varchar(2), nomcont varchar(60), calcomania varchar(30),
    estado char(1) not null default 'P', fechahorainsercionregistro timestamp not null default localtimestamp
);

-- Records a tax payment; amounts that are not numbers are kept empty.
create function insertapagosat(
    nocontrato varchar, nitcontrato varchar, noformulario varchar, noplaca varchar, nitdecla varchar, xmlrespuesta varchar,
    impuesto varchar, intereses varchar, mora varchar, multa varchar, total varchar, tipoformulario varchar, periodo varchar, tipoplaca varchar,
    xmlmessage varchar, archivoasiste varchar, fhenvio varchar, fhrespuesta varchar, ofentrega smallint, usrvianet varchar, rmip varchar,
    tipo8209 smallint, anhoalzaauto varchar, identificadorauto varchar, digitoverificadorauto varchar, i_periododesde varchar, i_periodohasta varchar,
    nomcont varchar, notransaccion varchar) returns integer
language plpgsql as $$
declare
    amount constant text := '^-?[0-9]+(\.[0-9]+)?$';
begin
    insert into sat_pagos (nocontrato, nitcontrato, noformulario, placa, nitdeclaracion, xmlrespuesta, impuesto, intereses, mora, multa, total,
        tipoformulario, periodo, tipoplaca, xmlmessage, ofentrega, usrvianet, anhoalzaauto, identificadorauto, digitoverificadorauto, nomcont, calcomania)
    values (nocontrato, nitcontrato, noformulario, noplaca, nitdecla, xmlrespuesta,
        case when impuesto ~ amount then impuesto::numeric end, case when intereses ~ amount then intereses::numeric end,
        case when mora ~ amount then mora::numeric end, case when multa ~ amount then multa::numeric end, case when total ~ amount then total::numeric end,
        tipoformulario, periodo, tipoplaca, xmlmessage, ofentrega, usrvianet, anhoalzaauto, identificadorauto, digitoverificadorauto, nomcont,
        coalesce(nullif(notransaccion, ''), noformulario));
    return 0;
end $$;
