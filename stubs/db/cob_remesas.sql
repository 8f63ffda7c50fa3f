-- Stand-in for the Sybase database cob_remesas, for the TDS stand-in: what the jobs read.
drop schema if exists cob_remesas cascade;
create schema cob_remesas;
set search_path to cob_remesas;

-- Cable subscribers (code 973).
create table cc_cablevp (
    srv_correlativo integer primary key,
    srv_nombre varchar(40),
    srv_apellidos varchar(40),
    srv_direccion varchar(60),
    srv_zona varchar(20),
    srv_municipio varchar(30),
    srv_cobro varchar(10),
    srv_saldo numeric(12,2) not null
);
insert into cc_cablevp values
    (1001, 'Ana Lucia', 'Perez Gomez', '5a avenida 10-20', 'zona 1', 'Mixco', '11/2026', 185.50),
    (1002, null, null, null, null, null, null, 0);
