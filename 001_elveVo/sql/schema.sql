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

-- Caltavo: the locations, the stock per article, lots, location, roll and warehouse, and the
-- location movements of the documents made from the count files.
create table if not exists caltavo_localizacoes (
    local varchar(20) primary key,
    armazem varchar(10) not null default ''
);

create table if not exists caltavo_local_exist (
    artigo varchar(30) not null,
    nossolote varchar(30) not null default '',
    vossolote varchar(30) not null default '',
    local varchar(20) not null default '',
    rolo varchar(20) not null default '',
    armazem varchar(10) not null default '',
    quantidade double precision not null default 0,
    primary key (artigo, nossolote, vossolote, local, rolo, armazem)
);

create table if not exists caltavo_local_movim (
    id serial primary key,
    tpdoc varchar(10) not null,
    serie integer not null,
    nnumdoc bigint not null,
    ano integer not null,
    numlinha integer not null,
    artigo varchar(30) not null,
    nossolote varchar(30) not null default '',
    vossolote varchar(30) not null default '',
    local varchar(20) not null default '',
    rolo varchar(20) not null default '',
    quantidade double precision not null default 0,
    datahora timestamp not null default now()
);

-- Daltanor: extensions of the documents made from the order sheets: the header's CONTRAMARCA,
-- and for each line the order line (date, type, number, line) it came from.
create table if not exists daltanor_cab_ext (
    tpdoc varchar(10) not null,
    serie integer not null,
    nnumdoc bigint not null,
    ano integer not null,
    contramarca varchar(50) not null default '',
    primary key (tpdoc, serie, nnumdoc, ano)
);

create table if not exists daltanor_lin_ext (
    tpdoc varchar(10) not null,
    serie integer not null,
    nnumdoc bigint not null,
    ano integer not null,
    numlinha integer not null,
    dataorigem date,
    tipodocorigem varchar(10),
    numdocorigem varchar(20),
    numlinhaorigem varchar(10),
    contramarca varchar(50),
    primary key (tpdoc, serie, nnumdoc, ano, numlinha)
);

-- Tellelio: the shop documents imported, with the ERP document made from each
-- (GcHlpDb.TellelioCriarHistoricoDocumentos creates it too when missing).
create table if not exists tellelio_historico (
    tipo varchar(10) not null,
    serie integer not null,
    numero integer not null,
    estado integer not null,
    dttipo varchar(10),
    dtserie integer,
    dtano integer,
    dtnumero bigint,
    datahora timestamp not null default now(),
    primary key (tipo, serie, numero)
);
