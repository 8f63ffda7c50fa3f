-- The database that ConexionBDDMQ names, where MQ.MQSERIES (part 006) keeps its queues: the
-- numbering of each service's messages, and each request ('REQ') and reply ('RESP') under
-- (servicio, id). The counterparties' stand-in (stubs/MqCounterparties) answers the requests.
drop schema if exists mq cascade;
create schema mq;
set search_path to mq;

create table mq_secuencial (servicio varchar(20) primary key, ultimo integer not null);
insert into mq_secuencial values ('EEGSA', 0), ('CONS_EEGSA', 500000), ('TELEFONICA', 0), ('JALLERIA', 0);

create table mq_mensaje (
    numero serial primary key, servicio varchar(20) not null, id varchar(30) not null, tipo varchar(4) not null,
    mensaje varchar(1000) not null, fecha timestamp not null default localtimestamp
);
create index on mq_mensaje (servicio, id);
