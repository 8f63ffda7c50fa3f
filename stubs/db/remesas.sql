-- Stand-in for the SQL Server database of remittances (sqlServerRemesas): remittances paid at the
-- bank's branches and agents, the payer data of Western Union remittances, and the life and
-- emigrant insurance sold with them (payment and certificate).
drop schema if exists remesas cascade;
create schema remesas;
set search_path to remesas;

create table rm_branch (branchno integer primary key, shortname varchar(30) not null, delagro smallint not null default 0);
create table rm_customers (
    custid integer primary key, aliascustid varchar(20), firstname varchar(40) not null, lastname varchar(40) not null,
    homeph bigint, address varchar(120)
);
create table rm_beneficiaries (
    benefid integer primary key, aliasbenefid varchar(20), nombres varchar(40) not null, apellidos varchar(40) not null,
    direccion varchar(120), municipio varchar(40), departamento varchar(40), telcasa bigint, birthday timestamp
);
create table rm_remitances (
    remitid integer primary key, remitidext varchar(20), branchno integer not null references rm_branch, custid integer not null references rm_customers,
    benefid integer not null references rm_beneficiaries, status char(1) not null, paidto varchar(80), paidid varchar(30),
    amount numeric(12,2), createdt timestamp not null default localtimestamp
);
-- The bank's employees who sell the insurance.
create table rm_empleado (codigo varchar(10) primary key, nombre varchar(80) not null);

-- Payer data of a Western Union remittance (estado P: paid, E: reversed).
create table rm_rem_wu (
    numero_remesa varchar(20) not null, estado char(1) not null, agencia integer, cajero varchar(4),
    nombre_cliente varchar(80), telefono_cliente bigint, direccion_cliente varchar(120),
    nombres_beneficiario varchar(40), apellidos_beneficiario varchar(40), fec_nac_beneficiario timestamp, telefono_beneficiario bigint,
    direccion_beneficiario varchar(120), cedula_beneficiario varchar(30), municipio_beneficiario varchar(40), departamento_beneficiario varchar(40),
    fecha timestamp not null default localtimestamp
);
-- Insurance paid for a remittance (estado A: active, R: reversed), and its certificate.
create table rm_cert_pago (
    secuencia serial primary key, remitid varchar(20) not null, agencia integer, planid integer, pmtid integer, empleado varchar(10),
    tellerid varchar(10), valor numeric(12,2), agente varchar(4), estado char(1) not null default 'A', fecha timestamp not null default localtimestamp
);
create table rm_certificado (
    certno varchar(20) primary key, agencia integer, planid integer, pmtid integer, empleado varchar(10), usuario varchar(4), nombreempl varchar(80),
    tellerid varchar(10), fechanac date, telefonos varchar(20), nombrefac varchar(80), nit varchar(20), direccion varchar(120), cedula varchar(30),
    benef1 varchar(80), parentezco1 varchar(30), porcent1 integer, remitid varchar(20), fecha timestamp not null default localtimestamp
);

-- Employee (type E) or remittance beneficiary and employee (type 2); codigo 0 is not found, with the message as nombre.
create function sp_seguros_consulta_remesa_empleado(searchtype varchar, remitidext varchar, employeeid varchar, branch varchar)
returns table (codigo integer, nombre varchar, beneficiario varchar)
language plpgsql as $$
declare
    w_empleado varchar;
    w_beneficiario varchar;
begin
    if searchtype = '2' then
        select rtrim(b.nombres) || ' ' || rtrim(b.apellidos) into w_beneficiario
        from rm_remitances r join rm_beneficiaries b on b.benefid = r.benefid
        where r.remitidext = sp_seguros_consulta_remesa_empleado.remitidext and r.branchno::varchar = branch;
        if w_beneficiario is null then
            return query select 0, 'REMESA NO EXISTE'::varchar, null::varchar;
            return;
        end if;
    end if;
    select e.nombre into w_empleado from rm_empleado e where e.codigo = employeeid;
    if w_empleado is null then
        return query select 0, 'EMPLEADO NO EXISTE'::varchar, null::varchar;
    else
        return query select 1, w_empleado, w_beneficiario;
    end if;
end $$;

-- Pays (i_reversion N) or reverses (S) the insurance of a remittance.
create function rm_cert_pmt(
    i_agencia integer, i_planid integer, i_pmtid integer, i_empleado varchar, i_remitid varchar, i_tellerid varchar, i_valor numeric,
    i_reversion char(1), i_agente varchar, out o_mensaje varchar, out o_secuencia varchar, out return_status integer)
language plpgsql as $$
declare
    w_secuencia integer;
begin
    select secuencia into w_secuencia from rm_cert_pago where remitid = i_remitid and estado = 'A';
    if i_reversion = 'S' then
        if w_secuencia is null then
            return_status := 3; o_mensaje := 'NO EXISTE PAGO DE SEGURO'; return;
        end if;
        update rm_cert_pago set estado = 'R' where secuencia = w_secuencia;
    else
        if w_secuencia is not null then
            return_status := 1; o_mensaje := 'SEGURO YA PAGADO'; return;
        end if;
        if not exists (select 1 from rm_empleado where codigo = i_empleado) then
            return_status := 2; o_mensaje := 'EMPLEADO NO EXISTE'; return;
        end if;
        insert into rm_cert_pago (remitid, agencia, planid, pmtid, empleado, tellerid, valor, agente)
        values (i_remitid, i_agencia, i_planid, i_pmtid, i_empleado, i_tellerid, i_valor, i_agente)
        returning secuencia into w_secuencia;
    end if;
    o_secuencia := w_secuencia::varchar;
    o_mensaje := '';
    return_status := 0;
end $$;

-- Inserts (i_modo I) the certificate and returns it.
create function rm_cert_proc(
    i_modo char(1), i_agencia integer, i_planid integer, i_pmtid integer, i_empleado varchar, i_usuario varchar, i_nombreempl varchar,
    i_tellerid varchar, i_certno varchar, i_nombre1 varchar, i_nombre2 varchar, i_apellido1 varchar, i_apellido2 varchar, i_fechanac varchar,
    i_telefonos varchar, i_nombrefac varchar, i_nit varchar, i_direccion varchar, i_cedula varchar, i_benef1 varchar, i_parentezco1 varchar,
    i_porcent1 integer, i_suma numeric, i_custid integer, i_benefid integer, i_remitid varchar, i_medio integer)
returns setof rm_certificado
language plpgsql as $$
begin
    if i_modo <> 'I' then
        raise exception 'MODO % NO VALIDO', i_modo;
    end if;
    if exists (select 1 from rm_certificado where certno = i_certno) then
        raise exception 'CERTIFICADO % YA EXISTE', i_certno;
    end if;
    return query insert into rm_certificado (certno, agencia, planid, pmtid, empleado, usuario, nombreempl, tellerid, fechanac, telefonos,
        nombrefac, nit, direccion, cedula, benef1, parentezco1, porcent1, remitid)
    values (i_certno, i_agencia, i_planid, i_pmtid, i_empleado, i_usuario, i_nombreempl, i_tellerid, to_date(i_fechanac, 'MM/DD/YYYY'), i_telefonos,
        i_nombrefac, i_nit, i_direccion, i_cedula, i_benef1, i_parentezco1, i_porcent1, i_remitid)
    returning *;
end $$;

-- Registers (i_modo P) or reverses (R) the payer data of a Western Union remittance: 0 done,
-- -1 already paid, -2 not registered, -3 its insurance is still paid.
create function sp_datospagoremesawu(
    i_numero_remesa varchar, i_agencia integer, i_cajero varchar, i_nombre_cliente varchar, i_telefono_cliente varchar, i_direccion_cliente varchar,
    i_nombres_beneficiario varchar, i_apellidos_beneficiario varchar, i_fec_nac_beneficiario varchar, i_telefono_beneficiario varchar,
    i_direccion_beneficiario varchar, i_cedula_beneficiario varchar, i_municipio_beneficiario varchar, i_departamento_beneficiario varchar,
    i_modo char(1), out return_status integer)
language plpgsql as $$
begin
    if i_modo = 'R' then
        if exists (select 1 from rm_cert_pago where remitid = i_numero_remesa and estado = 'A') then
            return_status := -3; return;
        end if;
        update rm_rem_wu set estado = 'E' where numero_remesa = i_numero_remesa and estado = 'P';
        return_status := case when found then 0 else -2 end;
        return;
    end if;
    if exists (select 1 from rm_rem_wu where numero_remesa = i_numero_remesa and estado = 'P') then
        return_status := -1; return;
    end if;
    insert into rm_rem_wu (numero_remesa, estado, agencia, cajero, nombre_cliente, telefono_cliente, direccion_cliente, nombres_beneficiario,
        apellidos_beneficiario, fec_nac_beneficiario, telefono_beneficiario, direccion_beneficiario, cedula_beneficiario, municipio_beneficiario,
        departamento_beneficiario)
    values (i_numero_remesa, 'P', i_agencia, i_cajero, i_nombre_cliente, nullif(regexp_replace(i_telefono_cliente, '[^0-9]', '', 'g'), '')::bigint,
        i_direccion_cliente, i_nombres_beneficiario, i_apellidos_beneficiario, to_date(i_fec_nac_beneficiario, 'MM/DD/YYYY'),
        nullif(regexp_replace(i_telefono_beneficiario, '[^0-9]', '', 'g'), '')::bigint, i_direccion_beneficiario, i_cedula_beneficiario,
        i_municipio_beneficiario, i_departamento_beneficiario);
    return_status := 0;
exception when others then
    return_status := -2;
end $$;

insert into rm_branch values (5, 'Quetzaltenango', 0), (12, 'Agro Central', 1), (13, 'Agro Norte', 1);
insert into rm_customers values (1, 'C0001', 'MARTA', 'ALVARADO', 3235550101, '1200 S MAIN ST LOS ANGELES CA');
insert into rm_beneficiaries values
    (1, 'B0001', 'PEDRO', 'ALVARADO', 'ALDEA EL ROSARIO', 'SAN PEDRO SACATEPEQUEZ', 'SAN MARCOS', 55501234, '1985-07-20'),
    (2, 'B0002', 'ANA LUCIA', 'ALVARADO', 'CANTON CENTRAL', 'COBAN', 'ALTA VERAPAZ', 55507777, '2012-02-14');
insert into rm_remitances (remitid, remitidext, branchno, custid, benefid, status, paidto, paidid, amount) values
    (7001, '7001', 5, 1, 1, 'R', 'PEDRO ALVARADO', '1987654320901', 2500.00),
    (7002, '7002', 13, 1, 2, 'R', 'ANA LUCIA ALVARADO', '2011122230101', 800.00);
insert into rm_empleado values ('E100', 'JUAN CARLOS PEÑA GÓMEZ'), ('E200', 'LUISA FERNANDA MORALES');
