-- Stand-in for the SQL Server database cob_bvirtual: the Claro/Jalleria lines the bank takes bills for
-- (tipo_telefono 0 a Jalleria residential line, 1 a Claro postpaid line).
drop schema if exists cob_bvirtual cascade;
create schema cob_bvirtual;
set search_path to cob_bvirtual;

create table bv_telefonos_jalleria (telefono varchar(8) primary key, tipo_telefono integer not null);
insert into bv_telefonos_jalleria values ('22334455', 1), ('24445566', 0), ('22990000', 1);
