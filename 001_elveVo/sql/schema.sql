-- Tables that only this project defines, in the ERP database.

create table if not exists sys_log (
    id serial primary key,
    datahora timestamp not null default now(),
    origem varchar(100),
    utilizador varchar(50),
    tipo varchar(20),
    texto text
);

-- Readings that the mobile terminals leave, one row per read line; a batch is one terminal and
-- sync time. estadoimportacao is the batch's import state (0 pending, 1 in process, 2 done).
create table if not exists leituras (
    id serial primary key,
    terminal varchar(20) not null,
    datasync timestamp not null,
    estadoimportacao integer not null default 0,
    estado integer,
    numerolinha integer,
    ordenaca integer,
    tipomov varchar(1) not null,
    tpterc integer not null,
    terceiro varchar(30) not null,
    armazem varchar(10),
    artigo varchar(30),
    descricao varchar(200),
    quantidade double precision,
    precounitario double precision,
    desclin double precision,
    desclintxt varchar(50),
    desccab double precision,
    tplinha integer,
    unidade varchar(10),
    nossolote varchar(30),
    vossolote varchar(30),
    datavalidade date,
    numeroserie varchar(50),
    unembalagem varchar(10),
    untransporte varchar(10),
    factoremb double precision,
    factortrp double precision,
    stockarm double precision,
    ctrlstock integer,
    artoudesc integer,
    artassoc varchar(30),
    docorigtipo varchar(10),
    docorigserie integer,
    docorignumero integer,
    docorigano integer,
    dest_tpdoc varchar(10),
    dest_serie integer,
    dest_sector varchar(20),
    dest_finaliza varchar(1),
    dest_geractb varchar(1),
    dest_imprime varchar(1)
);
