-- Stand-in for the SQL Server database db_tarjetas: the least amount an extra-financing may be for
-- each term (estado V in force), in quetzales and in dollars.
drop schema if exists db_tarjetas cascade;
create schema db_tarjetas;
set search_path to db_tarjetas;

create table tar_extra_plazo_minimo (plazo integer not null, estado char(1) not null, monto_minimo_gtq numeric(14,2) not null, monto_minimo_usd numeric(14,2) not null);
insert into tar_extra_plazo_minimo values (12, 'V', 2000.00, 300.00), (24, 'V', 5000.00, 700.00), (6, 'X', 500.00, 100.00);

-- ISO 3166 alpha-3 countries: wsRm checks the first 3 characters of a passport (980 register).
create table tar_cat_pais (iso_3166_a varchar(3) primary key, nombre varchar(60) not null);
insert into tar_cat_pais values ('GTM', 'GUATEMALA'), ('USA', 'ESTADOS UNIDOS'), ('MEX', 'MEXICO'), ('SLV', 'EL SALVADOR'), ('HND', 'HONDURAS');
