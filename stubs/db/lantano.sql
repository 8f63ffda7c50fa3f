-- Stand-in for the Sybase database lantano (Lanrorio accounts, cards and loans), for the TDS stand-in.
drop schema if exists lantano cascade;
create schema lantano;
set search_path to lantano;

-- Migrated Lanrorio accounts (codes 901-903, 1901-1903).
create table mig_cuentas_lanrorio (
    mba_cuenta varchar(10) not null,
    mba_producto integer not null,
    mba_moneda integer not null,
    mba_nombre varchar(60),
    mba_cedula varchar(20),
    mba_saldo_dispo numeric(12,2) not null,
    mba_monto_retirado numeric(12,2) not null,
    primary key (mba_cuenta, mba_producto, mba_moneda)
);
insert into mig_cuentas_lanrorio values
    ('0000456789', 3, 0, 'PEDRO ANTONIO CHAVEZ & ASOCIADOS', 'A-1 123456', 2500.00, 400.00),
    ('0000456790', 3, 0, 'LUCIA MEDRANO', 'A-1 654321', 300.00, 300.00);

-- Migrated Lanrorio loans, and the collection agencies some are assigned to.
create table mig_casa_cobranza (codigo varchar(10) primary key, nombre varchar(40) not null, telefono varchar(20) not null);
insert into mig_casa_cobranza values ('CC01', 'COBROS RAPIDOS S.A.', '2222-3333');

create table mig_ptmos_lanrorio (
    pba_prestamo varchar(10) not null,
    pba_moneda varchar(10) not null,
    pba_nombre varchar(60) not null,
    pba_valor_cancelacion numeric(12,2) not null,
    pba_asignado_casa_cobranza char(1) not null,
    pba_codigo_casa_cobranza varchar(10),
    primary key (pba_prestamo, pba_moneda)
);
insert into mig_ptmos_lanrorio values
    ('0000077001', 'QUETZAL', 'ROSA MARIA ESTRADA', 15230.45, 'S', 'CC01'),
    ('0000077002', 'QUETZAL', 'ERICK DANIEL SOLIS', 980.00, 'N', null),
    ('0000077003', 'DOLAR', 'ANA LUCIA BARRIOS', 1200.00, 'N', null);

-- Six lines that describe a loan and where it is paid (code 904, 1904).
-- Lanrorio VISA cards (codes 817, 1817): balance in quetzales and in dollars.
create table mig_tarj_lanrorio2 (
    tba_numero_plastico varchar(16) primary key, tba_nombre_completo varchar(60) not null,
    tba_saldo_actual_q numeric(12,2), tba_saldo_actual_d numeric(12,2)
);
insert into mig_tarj_lanrorio2 values ('4000123412341234', 'JUAN CARLOS PEREZ LOPEZ', 1500.00, 250.00);

create function sp_casa_cobrows(
    i_moneda integer, i_prestamo varchar,
    out o_mensaje1 varchar, out o_mensaje2 varchar, out o_mensaje3 varchar, out o_mensaje4 varchar,
    out o_mensaje5 varchar, out o_mensaje6 varchar, out return_status integer)
language plpgsql as $$
declare
    p mig_ptmos_lanrorio;
    c mig_casa_cobranza;
    t mig_tarj_lanrorio2;
begin
    select * into p from mig_ptmos_lanrorio
     where pba_prestamo = i_prestamo and pba_moneda = case i_moneda when 1 then 'DOLAR' else 'QUETZAL' end;
    if not found then
        -- A card is never with a collection agency.
        select * into t from mig_tarj_lanrorio2 where tba_numero_plastico = i_prestamo;
        if not found then
            raise exception '[sp_casa_cobrows]  No existe el prestamo %', i_prestamo;
        end if;
        o_mensaje1 := 'TARJETA: ' || t.tba_numero_plastico;
        o_mensaje2 := left(t.tba_nombre_completo, 40);
        o_mensaje3 := ''; o_mensaje4 := ''; o_mensaje5 := ''; o_mensaje6 := '';
        return_status := 0;
        return;
    end if;
    o_mensaje1 := 'PRESTAMO: ' || p.pba_prestamo;
    o_mensaje2 := left(p.pba_nombre, 40);
    o_mensaje3 := 'SALDO CANCELACION: ' || to_char(p.pba_valor_cancelacion, 'FM999,999,990.00');
    if p.pba_asignado_casa_cobranza = 'S' then
        select * into c from mig_casa_cobranza where codigo = p.pba_codigo_casa_cobranza;
        o_mensaje4 := 'ASIGNADO A CASA DE COBRO';
        o_mensaje5 := left(c.nombre, 40);
        o_mensaje6 := 'TELEFONO: ' || c.telefono;
    else
        o_mensaje4 := 'SIN CASA DE COBRO';
        o_mensaje5 := '';
        o_mensaje6 := '';
    end if;
    return_status := 0;
end $$;

-- Loans and the client data complementing them (codes 106, 360 consult; 110 enter).
create table ca_prestamo (prestamo varchar(20) primary key, cliente varchar(60) not null, estado varchar(10) not null);
insert into ca_prestamo values ('PR-5001', 'MARTA ELENA GIRON', 'VIGENTE'), ('PR-5002', 'OSCAR RENE PAZ', 'VIGENTE');

create table ca_complemento (
    prestamo varchar(20) primary key references ca_prestamo,
    nombre varchar(60), cedula varchar(20), nit varchar(20), direccion_1 varchar(120), direccion_2 varchar(120),
    telefono_1 varchar(20), telefono_2 varchar(20), telefono_3 varchar(20), telefono_4 varchar(20),
    login varchar(30), extendida varchar(40), fecha timestamp not null default localtimestamp
);
insert into ca_complemento (prestamo, nombre, cedula, nit, login) values ('PR-5001', 'MARTA ELENA GIRON', 'A-1 998877', '1234567-8', '1044');

create function sp_inf_complemento(
    t_trn integer, i_operacion char(1), i_prestamo varchar,
    i_nombre varchar default null, i_cedula varchar default null, i_nit varchar default null,
    i_direccion_1 varchar default null, i_direccion_2 varchar default null,
    i_telefono_1 varchar default null, i_telefono_2 varchar default null, i_telefono_3 varchar default null, i_telefono_4 varchar default null,
    i_login varchar default null, i_extendida varchar default null,
    out o_mensaje varchar, out return_status integer)
language plpgsql as $$
begin
    if not exists (select 1 from ca_prestamo where prestamo = i_prestamo) then
        raise exception '[sp_inf_complemento]  No existe el prestamo %', i_prestamo;
    end if;
    return_status := 0;
    if i_operacion = 'C' then
        if exists (select 1 from ca_complemento where prestamo = i_prestamo) then
            o_mensaje := 'PRESTAMO ' || i_prestamo || ' TIENE DATOS COMPLETOS';
        else
            o_mensaje := 'PRESTAMO ' || i_prestamo || ' SIN DATOS DEL CLIENTE';
        end if;
    elsif coalesce(trim(i_cedula), '') = '' then
        return_status := 2;
        o_mensaje := 'DEBE INGRESAR LA CEDULA';
    else
        insert into ca_complemento (prestamo, nombre, cedula, nit, direccion_1, direccion_2, telefono_1, telefono_2, telefono_3, telefono_4, login, extendida)
        values (i_prestamo, i_nombre, i_cedula, i_nit, i_direccion_1, i_direccion_2, i_telefono_1, i_telefono_2, i_telefono_3, i_telefono_4, i_login, i_extendida)
        on conflict (prestamo) do update set nombre = excluded.nombre, cedula = excluded.cedula, nit = excluded.nit,
            direccion_1 = excluded.direccion_1, direccion_2 = excluded.direccion_2, telefono_1 = excluded.telefono_1,
            telefono_2 = excluded.telefono_2, telefono_3 = excluded.telefono_3, telefono_4 = excluded.telefono_4,
            login = excluded.login, extendida = excluded.extendida, fecha = localtimestamp;
        o_mensaje := 'DATOS DEL PRESTAMO ' || i_prestamo || ' INGRESADOS';
    end if;
end $$;

-- Bank clients, searched by code (C), account (A) or names (N) for code 6001.
create table cl_ente (ente integer primary key, cuenta varchar(20), nombre1 varchar(20), nombre2 varchar(20), apellido1 varchar(20), apellido2 varchar(20), dpi varchar(20), cedula varchar(20));
insert into cl_ente values
    (81001, '3010045678', 'JORGE', 'ALBERTO', 'RAMIREZ', 'CASTILLO', '2456 78901 0101', 'A-1 445566'),
    (81002, '3020011223', 'SOFIA', 'ISABEL', 'MORALES', null, '3011 22334 0101', 'A-1 778899');
create function sp_cons_cliente_dpi(i_proceso varchar, i_ente integer default null, i_cuenta varchar default null,
    i_nombre1 varchar default null, i_nombre2 varchar default null, i_apellido1 varchar default null, i_apellido2 varchar default null)
returns table (nombre varchar, dpi varchar, cedula varchar) language sql as $$
    select concat_ws(' ', e.nombre1, e.nombre2, e.apellido1, e.apellido2)::varchar, e.dpi, e.cedula
      from cl_ente e
     where (i_proceso = 'C' and e.ente = i_ente)
        or (i_proceso = 'A' and e.cuenta = i_cuenta)
        or (i_proceso = 'N' and (i_nombre1 is null or e.nombre1 = upper(i_nombre1)) and (i_nombre2 is null or e.nombre2 = upper(i_nombre2))
                            and (i_apellido1 is null or e.apellido1 = upper(i_apellido1)) and (i_apellido2 is null or e.apellido2 = upper(i_apellido2)))
     order by e.ente
$$;

-- The desktop environment's connection table (part 004): each tag's connection string, kept in
-- Base64 as the program decodes it, by environment. A caller that names no environment gets
-- every row. Every tag points at the TDS stand-in.
create table cadenas_conexion (
    servidor varchar(20) not null,
    llave varchar(30) not null,
    valor varchar(400) not null,
    primary key (servidor, llave)
);
insert into cadenas_conexion
select 'CYVILIX', llave, replace(encode(convert_to(cadena, 'UTF8'), 'base64'), E'\n', '') from (values
    ('DES_REMESAS', 'Data Source=127.0.0.1;Port=14330;Database=cob_remesas;UID=program;PWD=program'),
    ('DES_BD_WU', 'Data Source=127.0.0.1,14330;Initial Catalog=BD_WU;User ID=program;Password=program;Connect Timeout=360;Encrypt=false'),
    ('DES_ACSEL', 'Data Source=127.0.0.1,14330;User Id=program;Password=program;Database=ACSEL'),
    ('PRD_CUMPLE', 'Data Source=127.0.0.1,14330;Initial Catalog=cob_bvirtual;User ID=program;Password=program;Connect Timeout=360;Encrypt=false')
) as t (llave, cadena);

create function sp_cadenas_conexion(t_trn integer default null, i_operacion char(2) default 'CL', i_servidor varchar default null)
returns table ("Llave" varchar, "Valor" varchar) language sql as $$
    select llave, valor from lantano.cadenas_conexion
     where i_operacion = 'CL' and servidor = coalesce(i_servidor, servidor)
     order by llave
$$;
