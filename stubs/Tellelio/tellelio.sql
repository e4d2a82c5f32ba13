-- Stand-in for the shop system's database (Tellelio), an outside server: only the tables and
-- columns that GcHlpDb's Tellelio functions read.

-- Documents of the shops: type (FA invoice, NC credit note, ...), series, number, date, the
-- customer (C...) or supplier code, and the line and header discounts.
create table if not exists documentos (
    tipo varchar(10) not null,
    serie integer not null,
    numero integer not null,
    data timestamp not null,
    cliente varchar(30) not null,
    desconto_linhas double precision not null default 0,
    desconto_cab double precision not null default 0,
    primary key (tipo, serie, numero)
);

create table if not exists linhas (
    tipo varchar(10) not null,
    serie integer not null,
    numero integer not null,
    linha integer not null,
    ref varchar(30),
    ref_fabricante varchar(30),
    descritivo varchar(100),
    cor varchar(30),
    estacao varchar(30),
    coleccao varchar(30),
    pr_unit double precision,
    quant double precision,
    txiva double precision,
    codintrastat varchar(20),
    primary key (tipo, serie, numero, linha)
);

-- The shops' customers and suppliers.
create table if not exists terceiros (
    codigo varchar(30) primary key,
    nome varchar(100),
    telefone varchar(30),
    fax varchar(30),
    morada varchar(150),
    email varchar(100),
    n_contribuinte varchar(20),
    localidade varchar(100),
    codigopostal varchar(20),
    telemovel varchar(30),
    nib varchar(30)
);

-- The samples of every season: the manufacturer's reference of each shop reference.
create table if not exists amostrastodasestacoes (
    ref varchar(30) primary key,
    ref_fabricante varchar(30)
);
