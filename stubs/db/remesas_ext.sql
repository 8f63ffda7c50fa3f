-- Stand-in for the SQL Server database Remesas_ext: the bank's single-customer register (Cliente Unico).
drop schema if exists remesas_ext cascade;
create schema remesas_ext;
set search_path to remesas_ext;

create table rm_cliente_unico (
    codigo varchar(12) primary key, nombre1 varchar(20) not null, nombre2 varchar(20) not null default '', apellido1 varchar(20) not null,
    apellido2 varchar(20) not null default '', apellidoc varchar(20) not null default '', fecha_nacimiento date not null,
    nacionalidad varchar(50) not null default '', tipo_docto char(3) not null, numero_orden varchar(3) not null default '0',
    numero_docto varchar(20) not null default '0', dpi varchar(15) not null default '0', pasaporte varchar(20) not null default '',
    lugar_emision varchar(50) not null default '', direccion varchar(100) not null default '', telefonos varchar(50) not null default '',
    municipio varchar(4) not null default '', cliente_lantano integer not null default 0, usuario varchar(50), agencia integer,
    fecha timestamp not null default localtimestamp
);
create sequence rm_cliente_unico_seq start 1000002;

-- The code plus wsRm.CalculaDigito's check digit (ValidaK False: 10 gives 1, 11 gives 0).
create function fn_cliente_unico(body text) returns varchar language plpgsql immutable as $$
declare s integer := 0; n integer := length(body); r integer;
begin
    for i in 1..n loop s := s + substr(body, i, 1)::integer * (n - i + 2); end loop;
    r := 11 - (s % 11);
    return body || case r when 10 then '1' when 11 then '0' else r::text end;
end $$;

-- Finds a client by code, or (no code) by the document of i_tipo_docto; o_resultado 1 found, 0 not.
create function sp_valida_cliente_unico(
    i_cliente_unico varchar default null, i_fecha_nacimiento varchar default null, i_tipo_docto varchar default null,
    i_numero_orden varchar default null, i_numero_docto varchar default null, i_dpi varchar default null, i_pasaporte varchar default null,
    out o_dpi varchar, out o_pasaporte varchar, out o_resultado integer, out o_nombre_cliente varchar, out o_direccion varchar,
    out o_telefonos varchar, out o_cliente_unico varchar, out o_lugar_emision varchar, out o_nombre1 varchar, out o_nombre2 varchar,
    out o_apellido1 varchar, out o_apellido2 varchar, out o_apellidoc varchar, out o_municipio varchar, out o_nacionalidad varchar,
    out o_cliente_lantano integer, out o_numero_docto varchar, out o_tipo_docto varchar, out o_numero_orden varchar,
    out o_fecha_nacimiento timestamp)
language plpgsql as $$
declare
    c rm_cliente_unico%rowtype;
begin
    if nullif(trim(i_cliente_unico), '') is not null then
        select * into c from rm_cliente_unico where codigo = trim(i_cliente_unico);
    elsif trim(i_tipo_docto) = 'DPI' then
        select * into c from rm_cliente_unico where dpi = trim(i_dpi) and dpi <> '0';
    elsif trim(i_tipo_docto) = 'PAS' then
        select * into c from rm_cliente_unico where pasaporte = trim(i_pasaporte) and pasaporte <> '';
    else
        select * into c from rm_cliente_unico where numero_orden = trim(i_numero_orden) and numero_docto = trim(i_numero_docto);
    end if;
    if c.codigo is null then o_resultado := 0; return; end if;
    o_resultado := 1;
    o_cliente_unico := c.codigo; o_nombre_cliente := trim(c.nombre1 || ' ' || c.nombre2) || ' ' || trim(c.apellido1 || ' ' || c.apellido2);
    o_direccion := c.direccion; o_telefonos := c.telefonos; o_lugar_emision := c.lugar_emision;
    o_nombre1 := c.nombre1; o_nombre2 := c.nombre2; o_apellido1 := c.apellido1; o_apellido2 := c.apellido2; o_apellidoc := c.apellidoc;
    o_municipio := c.municipio; o_nacionalidad := c.nacionalidad; o_cliente_lantano := c.cliente_lantano;
    o_numero_docto := c.numero_docto; o_tipo_docto := c.tipo_docto; o_numero_orden := c.numero_orden;
    o_dpi := c.dpi; o_pasaporte := c.pasaporte; o_fecha_nacimiento := c.fecha_nacimiento;
end $$;

-- Registers (i_modo I) or updates (A) a client: o_resultado 0 done, 1 the document already has a
-- client (its code in o_cliente_unico), 2 the code to update does not exist.
create function sp_cliente_unico(
    i_cliente_unico varchar default null, i_primer_nombre varchar default '', i_primer_apellido varchar default '',
    i_segundo_nombre varchar default '', i_segundo_apellido varchar default '', i_apellido_casada varchar default '',
    i_fecha_nacimiento varchar default null, i_nacionalidad varchar default '', i_tipo_docto varchar default null,
    i_numero_orden varchar default '0', i_numero_docto varchar default '0', i_dpi varchar default '0', i_pasaporte varchar default '',
    i_lugar_emision varchar default '', i_direccion varchar default '', i_telefonos varchar default '', i_usuario varchar default null,
    i_agencia integer default null, i_municipio varchar default '', i_modo varchar default 'I',
    out o_resultado integer, out o_cliente_unico varchar)
language plpgsql as $$
declare
    w_codigo varchar;
begin
    if i_modo = 'A' then
        update rm_cliente_unico set nombre1 = i_primer_nombre, nombre2 = i_segundo_nombre, apellido1 = i_primer_apellido,
            apellido2 = i_segundo_apellido, apellidoc = i_apellido_casada, fecha_nacimiento = to_date(i_fecha_nacimiento, 'MM/DD/YYYY'),
            nacionalidad = i_nacionalidad, tipo_docto = i_tipo_docto, numero_orden = i_numero_orden, numero_docto = i_numero_docto,
            dpi = i_dpi, pasaporte = i_pasaporte, lugar_emision = i_lugar_emision, direccion = i_direccion, telefonos = i_telefonos,
            municipio = i_municipio, usuario = i_usuario, agencia = i_agencia
        where codigo = trim(i_cliente_unico);
        o_resultado := case when found then 0 else 2 end;
        o_cliente_unico := trim(i_cliente_unico);
        return;
    end if;
    select codigo into w_codigo from rm_cliente_unico
    where (i_dpi <> '0' and dpi = i_dpi) or (i_pasaporte <> '' and pasaporte = i_pasaporte)
       or (i_tipo_docto = 'CED' and numero_orden = i_numero_orden and numero_docto = i_numero_docto)
    limit 1;
    if w_codigo is not null then o_resultado := 1; o_cliente_unico := w_codigo; return; end if;
    w_codigo := fn_cliente_unico(nextval('rm_cliente_unico_seq')::text);
    insert into rm_cliente_unico (codigo, nombre1, nombre2, apellido1, apellido2, apellidoc, fecha_nacimiento, nacionalidad, tipo_docto,
        numero_orden, numero_docto, dpi, pasaporte, lugar_emision, direccion, telefonos, municipio, usuario, agencia)
    values (w_codigo, i_primer_nombre, i_segundo_nombre, i_primer_apellido, i_segundo_apellido, i_apellido_casada,
        to_date(i_fecha_nacimiento, 'MM/DD/YYYY'), i_nacionalidad, i_tipo_docto, i_numero_orden, i_numero_docto, i_dpi, i_pasaporte,
        i_lugar_emision, i_direccion, i_telefonos, i_municipio, i_usuario, i_agencia);
    o_resultado := 0;
    o_cliente_unico := w_codigo;
end $$;

-- Client 10000011 (check digit 1), DPI 1234567890101 (municipality 0101), born 15/05/1985.
insert into rm_cliente_unico (codigo, nombre1, nombre2, apellido1, apellido2, fecha_nacimiento, nacionalidad, tipo_docto, numero_orden,
    numero_docto, dpi, lugar_emision, direccion, telefonos, municipio)
values ('10000011', 'CARLOS', 'ENRIQUE', 'LOPEZ', 'GARCIA', '1985-05-15', 'GUATEMALTECA', 'DPI', '0', '0', '1234567890101', 'GUATEMALA',
    '5 AVENIDA 10-20 ZONA 1', '55501234', '0101');
