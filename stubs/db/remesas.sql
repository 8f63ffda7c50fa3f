-- Stand-in for the SQL Server database of remittances (sqlServerRemesas): remittances paid at the
-- bank's branches and agents, the payer data of Western Union remittances, and the life and
-- emigrant insurance sold with them (payment and certificate).
drop schema if exists remesas cascade;
create schema remesas;
set search_path to remesas;

create table rm_branch (branchno integer primary key, shortname varchar(30) not null, delagro smallint not null default 0);
create table rm_customers (
    custid integer primary key, aliascustid varchar(20), firstname varchar(40) not null, lastname varchar(40) not null,
    homeph bigint, address varchar(120), middlename varchar(40), userid smallint
);
create table rm_beneficiaries (
    benefid integer primary key, aliasbenefid varchar(20), nombres varchar(40) not null, apellidos varchar(40) not null,
    direccion varchar(120), municipio varchar(40), departamento varchar(40), telcasa bigint, birthday timestamp,
    ciudad varchar(40), pais varchar(40), userid smallint
);
-- remitid is text: wsRm compares it with the same untyped parameter as remitidext (REMITIDEXT = @s OR REMITID = @s).
-- Added columns must not be named like the unqualified columns of wsSegurosRem's join (municipio, departamento, address, homeph).
create table rm_remitances (
    remitid varchar(20) primary key, remitidext varchar(20), branchno integer not null references rm_branch, custid integer not null references rm_customers,
    benefid integer not null references rm_beneficiaries, status char(1) not null, paidto varchar(80), paidid varchar(30),
    amount numeric(12,2), createdt timestamp not null default localtimestamp,
    destcurrid smallint not null default 2, rateexchange numeric(19,4) not null default 0, paidamount numeric(19,4), message varchar(240),
    userid smallint, drawerno smallint, origcurrid smallint, boleta varchar(30), municipalidad varchar(50), sexo smallint,
    cliente_unico varchar(12), parentesco varchar(30), fecha_nac timestamp, paid_userid smallint, paid_branchno integer, paid_dt timestamp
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

-- ---- W10/W11 (wsRm): remittance payout and the single-customer register
create sequence rm_remitid_seq start 9001;
create sequence rm_custid_seq start 100;
create sequence rm_benefid_seq start 100;

create table rm_cause (cause integer not null, currency smallint not null, description varchar(60) not null, primary key (cause, currency));
create table rm_branch_cause (branchno integer not null references rm_branch, cause integer not null, primary key (branchno, cause));
create table rm_municipios (id_municipio varchar(4) primary key, id_departamento varchar(3) not null, nombre varchar(50) not null);
create table rm_sorteo (remesa varchar(20) not null, no_inicial integer not null, no_final integer not null, estado char(1) not null);
create table rm_ins_cert_pmt (remitid varchar(20) not null, planid integer, pmtid integer, valor numeric(12,2));

-- Pay (t_corr N) or reverse (S) a remittance found by REMITIDEXT (what QN12 carries after the consult) or REMITID.
create function sp_update_rm_remitances(
    i_remitid varchar, i_userid varchar default null, i_branchno varchar default null, i_boleta varchar default null,
    i_benefnombre varchar default null, i_identificacion varchar default null, i_municipalidad varchar default null,
    i_sexo varchar default null, i_cliente_unico varchar default null, i_parentesco varchar default null,
    i_fecha_nac varchar default null, i_valor numeric default null, t_corr varchar default 'N', i_moneda varchar default null,
    out return_status integer)
language plpgsql as $$
declare
    r rm_remitances%rowtype;
begin
    select * into r from rm_remitances where remitidext = trim(i_remitid) or remitid = trim(i_remitid) limit 1;
    if not found then return_status := 208052; return; end if;
    if t_corr = 'S' then
        if r.status <> 'R' then return_status := 208061; return; end if;
        if exists (select 1 from rm_ins_cert_pmt where remitid = r.remitid) then return_status := 208062; return; end if;
        update rm_remitances set status = 'A', paidto = null, paidid = null, boleta = null, paid_dt = null where remitid = r.remitid;
    else
        if r.status <> 'A' then return_status := 208051; return; end if;
        if coalesce(nullif(trim(i_moneda), ''), '0')::integer <> r.destcurrid then return_status := 208060; return; end if;
        if i_valor is distinct from r.paidamount then return_status := 208053; return; end if;
        update rm_remitances set status = 'R', paidto = i_benefnombre, paidid = i_identificacion, boleta = i_boleta,
            municipalidad = i_municipalidad, sexo = nullif(trim(i_sexo), '')::smallint, cliente_unico = trim(i_cliente_unico),
            parentesco = i_parentesco, fecha_nac = to_timestamp(nullif(i_fecha_nac, '00/00/0000'), 'MM/DD/YYYY'),
            paid_userid = nullif(trim(i_userid), '')::smallint, paid_branchno = nullif(trim(i_branchno), '')::integer, paid_dt = localtimestamp
        where remitid = r.remitid;
    end if;
    return_status := 0;
end $$;

-- wsRm keeps the RETURN value of these two as the new CUSTID / BENEFID (wsRm.vb:1459, 1482), so they return the id.
create function sp_rm_customers(
    i_custid integer default null, i_branchno integer default null, i_firstname varchar default '', i_middlename varchar default '',
    i_lastname varchar default '', i_homephone varchar default '', i_workphone varchar default '', i_address varchar default '',
    i_city varchar default '', i_state varchar default '', i_zip varchar default '', i_userid integer default null,
    i_id varchar default '', i_idtype integer default 0, i_lastbenef integer default 0, i_aliascustid varchar default null,
    i_email varchar default '', i_opcion varchar default 'I', i_modo integer default 0, i_gender varchar default '',
    i_birthday timestamp default null, out return_status integer)
language plpgsql as $$
begin
    -- i_custid arrives as 11 (the DbType enum) when i_opcion is I; it is ignored then.
    return_status := nextval('rm_custid_seq');
    insert into rm_customers (custid, aliascustid, firstname, middlename, lastname, homeph, address, userid)
    values (return_status, nullif(trim(i_aliascustid), ''), coalesce(i_firstname, ''), i_middlename, coalesce(i_lastname, ''),
            nullif(regexp_replace(coalesce(i_homephone, ''), '[^0-9]', '', 'g'), '')::bigint, nullif(trim(i_address), ''), i_userid);
end $$;

create function sp_rm_beneficiaries(
    i_benefid integer default null, i_branchno integer default null, i_nombres varchar default '', i_apellidos varchar default '',
    i_direccion varchar default '', i_telcasa varchar default '', i_teloficina varchar default '', i_ciudad varchar default '',
    i_municipio varchar default '', i_departamento varchar default '', i_pais varchar default '', i_id_pais integer default 0,
    i_zona integer default 0, i_codigopostal varchar default '', i_clientebanker integer default 0, i_aliasbenefid varchar default null,
    i_userid integer default null, i_opcion varchar default 'I', i_modo integer default 0, out return_status integer)
language plpgsql as $$
begin
    return_status := nextval('rm_benefid_seq');
    insert into rm_beneficiaries (benefid, aliasbenefid, nombres, apellidos, direccion, municipio, departamento, telcasa, ciudad, pais, userid)
    values (return_status, nullif(trim(i_aliasbenefid), ''), coalesce(i_nombres, ''), coalesce(i_apellidos, ''), i_direccion, i_municipio,
            i_departamento, nullif(regexp_replace(coalesce(i_telcasa, ''), '[^0-9]', '', 'g'), '')::bigint, i_ciudad, i_pais, i_userid);
end $$;

create function sp_insert_rm_remitances(
    i_custid integer, i_benefid integer, i_userid integer default null, i_branchno integer default null, i_drawerno integer default null,
    i_origcurrid integer default null, i_destcurrid integer default 2, i_amount numeric default 0, i_chargeamt numeric default 0,
    i_totalamount numeric default 0, i_rateexchange numeric default 0, i_paidamount numeric default 0, i_charge varchar default null,
    i_transferacctno varchar default null, i_transferaccttype varchar default null, i_ratetype varchar default null,
    i_remitidext varchar default null, i_message varchar default null, i_originfilename varchar default null,
    i_cash_received numeric default 0, i_change numeric default 0, i_country integer default 0, i_agent integer default 0,
    i_officerid integer default 0, i_check_received numeric default 0, i_remitidext2 varchar default null,
    out o_remitid varchar, out return_status integer)
language plpgsql as $$
begin
    o_remitid := nextval('rm_remitid_seq')::varchar;
    insert into rm_remitances (remitid, remitidext, branchno, custid, benefid, status, amount, destcurrid, rateexchange, paidamount,
        message, userid, drawerno, origcurrid)
    values (o_remitid, trim(i_remitidext), i_branchno, i_custid, i_benefid, 'A', i_amount, i_destcurrid, i_rateexchange, i_paidamount,
        nullif(trim(i_message), ''), i_userid, i_drawerno, i_origcurrid);
    return_status := 0;
end $$;

insert into rm_branch values (1, 'Central', 0), (1301, 'Red de remesas', 0);
insert into rm_cause values (1, 2, 'ESTADOS UNIDOS'), (2, 1, 'ESTADOS UNIDOS DLS');
insert into rm_branch_cause values (1, 1), (1, 2), (5, 1), (13, 1), (1301, 1), (1301, 2);
insert into rm_municipios values ('0101', 'A01', 'GUATEMALA'), ('0108', 'A01', 'MIXCO'), ('0901', 'I09', 'QUETZALTENANGO'), ('1201', 'L12', 'SAN MARCOS');
insert into rm_customers (custid, aliascustid, firstname, lastname) values (2, 'C0002', 'JOSE', 'PEREZ');
insert into rm_beneficiaries (benefid, aliasbenefid, nombres, apellidos) values (3, 'B0003', 'MARIA JOSE', 'LOPEZ');
insert into rm_remitances (remitid, remitidext, branchno, custid, benefid, status, amount, destcurrid, rateexchange, paidamount, message) values
    ('8001', '1000000001', 1, 2, 3, 'A', 100.00, 2, 7.7500, 775.00, 'FELIZ CUMPLEANOS MAMA, CON CARINO DE TU HIJO'),
    ('8002', '1000000002', 1, 2, 3, 'A', 150.00, 1, 0, 150.00, 'PARA LOS GASTOS'),
    ('8003', '1000000003', 1, 2, 3, 'R', 50.00, 2, 7.7500, 387.50, null),
    ('8004', '5000000099', 1301, 2, 3, 'R', 0, 2, 0, 500.00, null);
