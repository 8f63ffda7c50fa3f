-- Stand-in for the SQL Server database of Senecasa's traffic fines (sqlServerSenecasa); amounts in cents.
drop schema if exists senecasa cascade;
create schema senecasa;
create table senecasa.bv_multas_senecasa (tipoplaca char(3) not null, noplaca char(10) not null, montoinfracciones integer not null);
insert into senecasa.bv_multas_senecasa values ('P', '123ABC', 12550), ('P', '000777', 4000);
