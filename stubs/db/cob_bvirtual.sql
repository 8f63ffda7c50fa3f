-- Stand-in for the SQL Server database cob_bvirtual: the Claro/Jalleria lines the bank takes bills for
-- (tipo_telefono 0 a Jalleria residential line, 1 a Claro postpaid line).
drop schema if exists cob_bvirtual cascade;
create schema cob_bvirtual;
set search_path to cob_bvirtual;

create table bv_telefonos_jalleria (telefono varchar(8) primary key, tipo_telefono integer not null);
insert into bv_telefonos_jalleria values ('22334455', 1), ('24445566', 0), ('22990000', 1);

-- The birthday campaign's promotion codes (part 002, the promotion page): one row a code sent to a
-- client in the month of his birthday, with the client's data (dpi, telefono, correo, nombre). estado
-- 'I' sent and not yet activated, 'A' activated (fecha_activacion set); the code is in force while
-- fecha_vigencia is today or later. Codes are matched trimmed and without regard to case. The dates
-- are relative to the day the file is loaded.
create table bv_codigo_campania (
    codigo varchar(8) primary key, dpi varchar(13) not null, telefono varchar(8) not null, correo varchar(60) not null,
    campania varchar(20) not null default 'CUMPLEANOS', estado char(1) not null default 'I' check (estado in ('I', 'A')),
    fecha_envio timestamp not null default localtimestamp, fecha_activacion timestamp, nombre_cliente varchar(80) not null,
    fecha_nacimiento date not null, fecha_vigencia date not null
);
insert into bv_codigo_campania (codigo, dpi, telefono, correo, estado, fecha_envio, fecha_activacion, nombre_cliente, fecha_nacimiento, fecha_vigencia) values
    -- in force, not yet activated (two, so that two tests can each activate one)
    ('CUM7K2PA', '2456789010101', '55124578', 'andrea.lopez@correo.example', 'I', current_date - 3, null,
        'ANDREA MARIA LOPEZ CIFUENTES', make_date(1990, extract(month from current_date)::int, 5), current_date + 30),
    ('CUM4R9XB', '3012456780108', '44871236', 'rolando.paz@correo.example', 'I', current_date - 3, null,
        'ROLANDO ESTUARDO PAZ MENDEZ', make_date(1985, extract(month from current_date)::int, 20), current_date + 30),
    -- in force, already activated
    ('CUM5T3MC', '1987654320901', '57789012', 'karla.ordonez@correo.example', 'A', current_date - 10, current_date - 2,
        'KARLA PATRICIA ORDONEZ RUIZ', make_date(1978, extract(month from current_date)::int, 1), current_date + 30),
    -- expired (its birthday month is over), never activated
    ('CUM8W6HD', '2233445560101', '42236699', 'hugo.barrios@correo.example', 'I', current_date - 70, null,
        'HUGO ALEJANDRO BARRIOS SOTO', make_date(1982, extract(month from current_date - 70)::int, 12), current_date - 40);

-- The campaign's operations on a code (i_codigo), each one result set:
--   7 exists: one row, existe '1' when the code is known, else '0'.
--   6 in force: one row, vigente '1' when the code is known and fecha_vigencia >= today, else '0'.
--   5 the code's data: codigo, dpi, telefono, correo, campania, estado, fecha_envio, fecha_activacion,
--       nombre_cliente, fecha_nacimiento, vigencia (fecha_vigencia as dd/MM/yyyy); no row when unknown.
--   3 activate: sets estado 'A' and fecha_activacion when the code is 'I'; answers codigo, estado,
--       fecha_activacion of the code it activated (no row when it activated none).
create function psp_OperacionesCampaniaNotificacion(i_operacion integer default null, i_codigo varchar default null)
returns setof refcursor
language plpgsql as $$
declare
    c refcursor;
    w_codigo varchar := upper(trim(coalesce(i_codigo, '')));
    w_activado boolean;
begin
    if i_operacion = 7 then
        open c for select case when exists (select 1 from cob_bvirtual.bv_codigo_campania b where b.codigo = w_codigo)
                               then '1' else '0' end::varchar as existe;
    elsif i_operacion = 6 then
        open c for select case when exists (select 1 from cob_bvirtual.bv_codigo_campania b
                                            where b.codigo = w_codigo and b.fecha_vigencia >= current_date)
                               then '1' else '0' end::varchar as vigente;
    elsif i_operacion = 5 then
        open c for select b.codigo, b.dpi, b.telefono, b.correo, b.campania, b.estado::varchar as estado, b.fecha_envio,
                          b.fecha_activacion, b.nombre_cliente, b.fecha_nacimiento::timestamp as fecha_nacimiento,
                          to_char(b.fecha_vigencia, 'DD/MM/YYYY')::varchar as vigencia
                     from cob_bvirtual.bv_codigo_campania b where b.codigo = w_codigo;
    elsif i_operacion = 3 then
        update cob_bvirtual.bv_codigo_campania b set estado = 'A', fecha_activacion = localtimestamp
         where b.codigo = w_codigo and b.estado = 'I';
        w_activado := found;
        open c for select b.codigo, b.estado::varchar as estado, b.fecha_activacion from cob_bvirtual.bv_codigo_campania b
                    where w_activado and b.codigo = w_codigo;
    else
        raise exception '[psp_OperacionesCampaniaNotificacion]  OPERACION % NO VALIDA', i_operacion;
    end if;
    return next c;
end $$;
