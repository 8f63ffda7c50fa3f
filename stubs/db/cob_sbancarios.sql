-- Stand-in for the Sybase database cob_sbancarios (cashier's checks), for the TDS stand-in.
drop schema if exists cob_sbancarios cascade;
create schema cob_sbancarios;
set search_path to cob_sbancarios;

create table sb_oficina (of_oficina smallint primary key, of_ciudad varchar(40));
insert into sb_oficina values (1, 'GUATEMALA'), (2, null);

create table sb_funcionario (fu_login varchar(30) primary key, fu_oficina smallint not null);
insert into sb_funcionario values ('1044', 1), ('2044', 2), ('3044', 1);

-- Blank cashier's check forms held by each teller, by currency: the next one is fo_siguiente.
create table sb_formas (
    fo_login varchar(30) not null,
    fo_moneda smallint not null,
    fo_serie varchar(25) not null,
    fo_siguiente integer not null,
    fo_ultimo integer not null,
    primary key (fo_login, fo_moneda)
);
insert into sb_formas values ('1044', 0, 'CQ-A', 1501, 1600), ('1044', 1, 'CD-A', 301, 350), ('2044', 0, 'CQ-B', 10, 50), ('3044', 0, 'CQ-C', 51, 50);

create table sb_producto (pr_tipo smallint primary key, pr_descripcion varchar(30) not null);
insert into sb_producto values (3, 'AHORROS'), (4, 'MONETARIOS');

create table sb_cuenta (
    cu_tipo smallint not null,
    cu_cuenta varchar(20) not null,
    cu_cod_cliente integer not null,
    cu_nombre varchar(40) not null,
    primary key (cu_tipo, cu_cuenta)
);
insert into sb_cuenta values (4, '3010045678', 70112, 'JORGE ALBERTO RAMIREZ CASTILLO');

-- Commissions by currency: the check's, its payment's, and the one for a requester who is not a client.
create table sb_comision (co_moneda smallint primary key, co_comision numeric(19,4), co_comision_pago numeric(19,4), co_comision_cliente_externo numeric(19,4));
insert into sb_comision values (0, 15, 5, 25), (1, 2, 1, 4);

-- The next free cashier's check of the teller, with the data printed on it.
create function sp_busca_cheque_cliente(
    i_user varchar, i_ofi smallint, i_moneda smallint, i_tipo_cuenta smallint, i_valorchq numeric, i_cuenta varchar default null,
    out o_ii_serie varchar, out o_ii_cheque integer, out o_nombre varchar, out o_cod_cliente integer, out o_nom_ciudad varchar,
    out o_fecha varchar, out o_comision numeric, out o_comision_pago numeric, out o_comision_cliente_externo numeric,
    out return_status integer)
language plpgsql as $$
declare
    f sb_formas;
    c sb_cuenta;
    k sb_comision;
begin
    if coalesce(i_valorchq, 0) <= 0 then
        raise exception '[sp_busca_cheque_cliente]  Valor debe ser mayor a cero';
    end if;
    if not exists (select 1 from sb_funcionario where fu_login = i_user) then
        raise exception '[sp_busca_cheque_cliente]  No existe usuario';
    end if;
    if not exists (select 1 from sb_producto where pr_tipo = i_tipo_cuenta) then
        raise exception '[sp_busca_cheque_cliente]  No existe producto';
    end if;
    if i_cuenta is not null then
        select * into c from sb_cuenta where cu_tipo = i_tipo_cuenta and cu_cuenta = i_cuenta;
        if not found then
            raise exception '[sp_busca_cheque_cliente]  CUENTA NO EXISTE';
        end if;
    end if;
    select of_ciudad into o_nom_ciudad from sb_oficina where of_oficina = i_ofi;
    if o_nom_ciudad is null then
        raise exception '[sp_busca_cheque_cliente]  NO EXISTE DESCRIPCION PARA ESTA CIUDAD';
    end if;
    select * into f from sb_formas where fo_login = i_user and fo_moneda = i_moneda and fo_siguiente <= fo_ultimo;
    if not found then
        raise exception '[sp_busca_cheque_cliente]  EL FUNCIONARIO NO POSEE FORMAS DISPONIBLES';
    end if;
    select * into k from sb_comision where co_moneda = i_moneda;
    o_ii_serie := f.fo_serie;
    o_ii_cheque := f.fo_siguiente;
    o_nombre := coalesce(c.cu_nombre, ' ');
    o_cod_cliente := coalesce(c.cu_cod_cliente, 0);
    o_fecha := to_char(localtimestamp, 'DD/MM/YYYY');
    o_comision := k.co_comision;
    o_comision_pago := k.co_comision_pago;
    o_comision_cliente_externo := case when i_cuenta is null then k.co_comision_cliente_externo else 0 end;
    return_status := 0;
end $$;
