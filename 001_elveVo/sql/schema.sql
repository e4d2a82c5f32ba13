-- Tables that only this project defines, in the ERP database.

create table if not exists sys_log (
    id serial primary key,
    datahora timestamp not null default now(),
    origem varchar(100),
    utilizador varchar(50),
    tipo varchar(20),
    texto text
);
