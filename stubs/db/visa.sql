-- Stand-in for the card database on SqlVISA (SQL Server), for the TDS stand-in: what the jobs read.
drop schema if exists visa cascade;
create schema visa;
set search_path to visa;

-- Card BINs that code 801 accepts.
create table jteller801 (bin varchar(6) primary key);
insert into jteller801 values ('451234'), ('455511'), ('540123');

-- Licence check of the card jobs: no licence is held here, so it always answers 0.
create function fc_getlicensecount(license varchar) returns integer language sql as $$ select 0 $$;
