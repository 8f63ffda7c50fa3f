-- Stand-in for the SQL Server database of Citi card payments (sqlBrinoTia).
drop schema if exists brinotia cascade;
create schema brinotia;
create table brinotia.bv_pagosbrinotia (
    idtranuno serial primary key,
    pbu_tipooperacion varchar(2), pbu_secuencia varchar(40), pbu_nombreplastico varchar(60), pbu_plastico varchar(20), pbu_moneda varchar(2),
    pbu_monto numeric(19,4), pbu_efectivoocheque varchar(1), pbu_sucursal varchar(4), pbu_cajero varchar(30), pbu_numcheque varchar(20),
    pbu_nombresucursal varchar(60), pbu_codigobancochequeajeno varchar(3), pbu_cuentacheque varchar(20), pbu_trandate varchar(30), pbu_trantime varchar(10),
    pbu_tiemporespuestauno varchar(10), pbu_respuestauno varchar(2), pbu_mensajerespuestauno varchar(500), pbu_refcajerotalletra varchar(40), pbu_numautorizacion varchar(10)
);
