-- Stand-in for the promotion's database ganasganas (part 001), for the TDS stand-in.
drop schema if exists ganasganas cascade;
create schema ganasganas;
set search_path to ganasganas;

-- One row per participant; a DPI takes part once.
create table participante (
    participante serial primary key,
    dpi varchar(20) not null unique,
    nombre varchar(100) not null,
    telefono varchar(20),
    correo varchar(100),
    fecha timestamp not null default localtimestamp
);

-- Registers a participant and gives its number in o_participante; return status 1 when the DPI
-- is already registered.
create function sp_registra_participante(i_dpi varchar default null, i_nombre varchar default null,
    i_telefono varchar default null, i_correo varchar default null, out o_participante integer, out return_status integer)
language plpgsql as $$
begin
    if exists (select 1 from ganasganas.participante where dpi = i_dpi) then
        return_status := 1;
        return;
    end if;
    insert into ganasganas.participante (dpi, nombre, telefono, correo)
    values (i_dpi, i_nombre, nullif(i_telefono, ''), nullif(i_correo, ''))
    returning participante into o_participante;
    return_status := 0;
end $$;
