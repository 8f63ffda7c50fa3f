-- Stand-in for the insurer's Oracle package PR_COBRO_BANCO (ConexionASE): a package is a schema, its
-- procedures the functions consulta, cobrar and extorno (nerror 0 done, -1 refused with the reason in
-- cstsfact). Its collection notices (avisos de cobro) by policy, and the receipts of their payments,
-- which the insurer's payment page (stubs/services/SegurosDaldevio.vb) records here too.
drop schema if exists pr_cobro_banco cascade;
create schema pr_cobro_banco;
set search_path to pr_cobro_banco;

create table poliza (
    codprod varchar(10) not null, numpol varchar(20) not null, numcert varchar(10) not null default '0',
    contratante varchar(110) not null, moneda varchar(2) not null,          -- 'Q' or 'US' (as the pages report it)
    primary key (codprod, numpol, numcert));
create table factura (                                                       -- collection notices (aviso de cobro)
    idefact numeric(14) primary key, codprod varchar(10), numpol varchar(20), numcert varchar(10),
    codmoneda varchar(3) not null,                                           -- 'Q' or '$' (as code 934/1934 sends it)
    nombre varchar(110) not null, numcuota varchar(4) not null, fecvenc date not null,
    numdoc numeric(14) not null, monto numeric(14,2) not null,
    estado varchar(3) not null default 'PEN');                               -- PEN, PAG
create table cobro (                                                         -- receipts; numreling = NoReferencia = SECUENCIA
    numreling bigserial primary key, idefact numeric(14) not null references factura,
    moneda varchar(3), efectivo numeric(14,2), valorchq numeric(14,2), numchq bigint, codbanco varchar(6),
    codcaja varchar(6), codcajero varchar(15), valor numeric(14,2), nombre varchar(20),
    estado varchar(3) not null default 'ACT', fecha timestamp not null default now());   -- ACT, EXT
alter sequence cobro_numreling_seq restart with 700001;

insert into poliza values
  ('AUTO', 'A100', '1', 'Juan Perez Lopez', 'Q'),
  ('VIDA', 'V200', '0', 'Ana Peña Ávila', 'US');
insert into factura values
  (1001, 'AUTO', 'A100', '1', 'Q', 'JUAN PEREZ LOPEZ DE LA CRUZ', '3', date '2026-12-31', 55001, 1500.50, 'PEN'),
  (2001, 'VIDA', 'V200', '0', '$', 'ANA GOMEZ RUIZ', '12', date '2026-11-30', 55002, 250.75, 'PEN'),
  (1002, 'AUTO', 'A100', '1', 'Q', 'JUAN PEREZ LOPEZ', '4', date '2027-01-31', 55003, 1500.50, 'PAG');

create function consulta(nidefact numeric, ccodmoneda varchar,
    out nnombre varchar, out cnumcuota varchar, out dfecvencfact timestamp, out nnumdoc numeric,
    out nmtofactlocal numeric, out cstsfact varchar, out nerror numeric)
language plpgsql set search_path = pr_cobro_banco, public as $$
declare f factura;
begin
    select * into f from factura where idefact = nidefact;
    if not found then cstsfact := 'AVISO DE COBRO NO EXISTE'; nerror := -1; return; end if;
    if f.codmoneda <> ccodmoneda then cstsfact := 'MONEDA NO CORRESPONDE'; nerror := -1; return; end if;
    if f.estado <> 'PEN' then cstsfact := 'AVISO DE COBRO YA PAGADO'; nerror := -1; return; end if;
    nnombre := f.nombre; cnumcuota := f.numcuota; dfecvencfact := f.fecvenc; nnumdoc := f.numdoc;
    nmtofactlocal := f.monto; cstsfact := 'PENDIENTE'; nerror := 0;
end $$;

create function cobrar(nidefact numeric, cmoneda varchar, nefectivo numeric, nvalorchqob numeric,
    nnumchqob bigint, ccodbanco varchar, ccodcaja varchar, ccodcajero varchar, nvalor numeric, cnombre varchar,
    out nnumreling bigint, out nerror numeric, out cstsfact varchar)
language plpgsql set search_path = pr_cobro_banco, public as $$
declare f factura;
begin
    select * into f from factura where idefact = nidefact for update;
    if not found then cstsfact := 'AVISO DE COBRO NO EXISTE'; nerror := -1; return; end if;
    if f.estado <> 'PEN' then cstsfact := 'AVISO DE COBRO YA PAGADO'; nerror := -1; return; end if;
    if replace(cmoneda, 'US', '$') <> f.codmoneda then cstsfact := 'MONEDA NO CORRESPONDE'; nerror := -1; return; end if;
    if coalesce(nefectivo,0) + coalesce(nvalorchqob,0) <> f.monto or coalesce(nvalor, f.monto) <> f.monto then
        cstsfact := 'MONTO NO CORRESPONDE'; nerror := -1; return; end if;
    insert into cobro(idefact, moneda, efectivo, valorchq, numchq, codbanco, codcaja, codcajero, valor, nombre)
        values (nidefact, cmoneda, nefectivo, nvalorchqob, nnumchqob, ccodbanco, ccodcaja, ccodcajero, nvalor, left(cnombre, 20))
        returning numreling into nnumreling;
    update factura set estado = 'PAG' where idefact = nidefact;
    cstsfact := 'PAGADO'; nerror := 0;
end $$;

create function extorno(nnumreling bigint, out nerror numeric, out cstsfact varchar)
language plpgsql set search_path = pr_cobro_banco, public as $$
declare c cobro;
begin
    select * into c from cobro where cobro.numreling = extorno.nnumreling for update;
    if not found then cstsfact := 'RECIBO NO EXISTE'; nerror := -1; return; end if;
    if c.estado <> 'ACT' then cstsfact := 'RECIBO YA EXTORNADO'; nerror := -1; return; end if;
    update cobro set estado = 'EXT' where cobro.numreling = extorno.nnumreling;
    update factura set estado = 'PEN' where idefact = c.idefact;
    cstsfact := 'EXTORNADO'; nerror := 0;
end $$;
