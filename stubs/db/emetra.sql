-- Stand-in for the SQL Server database of the city's traffic fines (sqlServerEmetra).
drop schema if exists emetra cascade;
create schema emetra;
create table emetra.muniremisiones (tipoplaca varchar(3) not null, noplaca varchar(10) not null, montototal numeric(12,2) not null, estado char(1) not null);
insert into emetra.muniremisiones values ('P', '123ABC', 750.00, 'A'), ('C', '555XYZ', 300.00, 'X');
