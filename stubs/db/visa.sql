-- Stand-in for the card database on SqlVISA (SQL Server), for the TDS stand-in: what the jobs read.
drop schema if exists visa cascade;
create schema visa;
set search_path to visa;

-- Card BINs that code 801 accepts.
create table jteller801 (bin varchar(6) primary key);
insert into jteller801 values ('451234'), ('455511'), ('540123');

-- Licence check of the card jobs: no licence is held here, so it always answers 0.
create function fc_getlicensecount(license varchar) returns integer language sql as $$ select 0 $$;

-- Extra-financing granted on cards: days since it was authorized, which early payments by cheques
-- of other banks must let pass (three or more).
create table extrafinanciamiento (tarjeta varchar(16) not null, noautoriza varchar(12) not null, fecha date not null, primary key (tarjeta, noautoriza));
insert into extrafinanciamiento values ('4552100012345678', '778899', current_date - 30), ('4552100087654321', '112233', current_date - 1);
create function sp_validafechapagoanticipado(tarjeta varchar, noautoriza varchar) returns table (dias integer)
language sql as $$
    select coalesce((select current_date - e.fecha from extrafinanciamiento e where e.tarjeta = $1 and e.noautoriza = $2), 0)
$$;
