-- Stand-in for the SQL Server database of vault requests (sqlBovedas), for the TDS stand-in.
drop schema if exists bovedas cascade;
create schema bovedas;
set search_path to bovedas;

-- Users who may open a vault, with the key each gets once security processes the request.
create table cen_usuarios (usuario varchar(30) not null, agencia varchar(10) not null, clave varchar(10) not null, primary key (usuario, agencia));
insert into cen_usuarios values ('jperez', '1', '4711'), ('mlopez', '1', '0815'), ('agarcia', '2', '2468');

-- Vault locks and whether each is open.
create table cen_chapas (codigo varchar(20) primary key, agencia varchar(10) not null, estado varchar(10) not null);
insert into cen_chapas values ('CH-1-A', '1', 'ABIERTA'), ('CH-1-B', '1', 'CERRADA');

create table cen_solicitudes (
    id serial primary key,
    fecha timestamp, hora timestamp,
    agencia varchar(10) not null, cajero varchar(30) not null, operacion varchar(10) not null,
    estado varchar(10) not null, usuario1 varchar(30), usuario2 varchar(30), codigocierre varchar(20),
    proceso char(1) not null, clave1 varchar(10), clave2 varchar(10)
);
-- A request that security has already processed.
insert into cen_solicitudes (id, fecha, hora, agencia, cajero, operacion, estado, usuario1, usuario2, proceso, clave1, clave2)
values (7001, current_date, localtimestamp, '1', '1044', '305', 'PROCESADA', 'jperez', 'mlopez', 'A', '4711', '0815');
alter sequence cen_solicitudes_id_seq restart with 7002;

-- Records an opening ('A') or closing ('C') request; answers its number, or a negative error code.
create function sp_censolicitudes(
    i_fecha timestamp, i_hora timestamp, i_agencia varchar, i_cajero varchar, i_operacion varchar, i_estado varchar,
    i_proceso char(1), i_usuario1 varchar default null, i_usuario2 varchar default null, i_codigocierre varchar default null)
returns table (resultado integer) language plpgsql as $$
declare
    lock cen_chapas;
begin
    if exists (select 1 from cen_solicitudes where agencia = i_agencia and cajero = i_cajero and proceso = i_proceso and estado = 'PENDIENTE') then
        resultado := case i_proceso when 'A' then -152536 else -152535 end;
        return next;
        return;
    end if;
    if i_proceso = 'A' then
        if (select count(*) from cen_usuarios where agencia = i_agencia and usuario in (i_usuario1, i_usuario2)) < 2 then
            resultado := -152540;
            return next;
            return;
        end if;
    else
        select * into lock from cen_chapas where codigo = i_codigocierre and agencia = i_agencia;
        if not found then
            resultado := -152550;
            return next;
            return;
        elsif lock.estado = 'CERRADA' then
            resultado := -152570;
            return next;
            return;
        end if;
    end if;
    insert into cen_solicitudes (fecha, hora, agencia, cajero, operacion, estado, usuario1, usuario2, codigocierre, proceso)
    values (i_fecha, i_hora, i_agencia, i_cajero, i_operacion, i_estado, i_usuario1, i_usuario2, i_codigocierre, i_proceso)
    returning id into resultado;
    return next;
end $$;

-- The users and keys of a processed request of the agency; no row while it is not processed.
create function psp_recuperacodigo(solicitud integer, agencia varchar)
returns table (id integer, usuario1 varchar, clave1 varchar, usuario2 varchar, clave2 varchar, estado varchar, secuencia integer)
language sql as $$
    select s.id, s.usuario1, s.clave1, s.usuario2, s.clave2, s.estado, s.id
      from cen_solicitudes s
     where s.id = solicitud and s.agencia = psp_recuperacodigo.agencia and s.estado = 'PROCESADA'
$$;
