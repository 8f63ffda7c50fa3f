-- Stand-in for the Sybase database of the bank's branches (sybaseBrinoTiaInformacionOficina).
drop schema if exists cobis cascade;
create schema cobis;
create table cobis.cl_oficina (of_oficina smallint primary key, of_nombre varchar(60) not null);
insert into cobis.cl_oficina values (1, 'AGENCIA CENTRAL ZONA 1'), (16, 'AGENCIA MIRAFLORES'), (207, 'AGENCIA SAN LUCAS');
