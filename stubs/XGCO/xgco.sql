-- Stand-in for the ERP's own tables: only the columns that the ERP stand-in and GcHlpDb read or
-- write.

create table if not exists artigos (
    numero integer,
    codigo varchar(30) primary key,
    nome varchar(80) default '',
    unidade varchar(10) default 'UN',
    unidadev varchar(10) default '',
    unemb varchar(10) default '',
    factemb double precision default 1,
    untrans varchar(10) default '',
    facttra double precision default 1,
    preco double precision default 0,
    iva double precision default 23,
    desconto double precision default 0,
    armazem varchar(10) default '',
    codbarra varchar(50) default '',
    grupo varchar(10) default '',
    familia varchar(10) default '',
    subfamil varchar(10) default '',
    codpauta varchar(20) default '',
    custoteo double precision default 0,
    activo boolean default true,
    lotes boolean default false
);

create table if not exists codbarras (
    codbarras varchar(50) not null,
    artigo varchar(30) not null
);

-- The references by which suppliers know the articles.
create table if not exists refsfornecedor (
    fornecedor varchar(30) not null,
    referencia varchar(50) not null,
    artigo varchar(30) not null
);

-- Bills of materials: the components of a composed article and their quantity per unit.
create table if not exists composicoes (
    artigo varchar(30) not null,
    componente varchar(30) not null,
    quantidade double precision not null
);

create table if not exists stocks (
    artigo varchar(30) not null,
    armazem varchar(10) not null,
    quantidade double precision not null default 0,
    primary key (artigo, armazem)
);

create table if not exists lotes (
    artigo varchar(30) not null,
    codlote varchar(30) not null,
    vosslote varchar(30) not null default '',
    armazem varchar(10) not null,
    dataentrada date not null,
    quantidade double precision not null default 0
);

create table if not exists clientes (
    numero integer,
    codigo varchar(30) primary key,
    nome varchar(100) default '',
    nome2 varchar(100) default '',
    ncontrib varchar(20) default '',
    telef varchar(30) default '',
    morada varchar(150) default '',
    local varchar(100) default '',
    cdpostal varchar(20) default '',
    pais varchar(50) default '',
    contacto varchar(100) default '',
    fax varchar(30) default '',
    email varchar(100) default '',
    telex varchar(30) default '',
    nib varchar(30) default '',
    sufct varchar(30) default '',
    vendedor varchar(30) default '',
    desccomp double precision default 0,
    regiva varchar(10) default ''
);

create table if not exists fornecedores (
    numero integer,
    codigo varchar(30) primary key,
    nome varchar(100) default '',
    nome2 varchar(100) default '',
    ncontrib varchar(20) default '',
    telef varchar(30) default '',
    morada varchar(150) default '',
    local varchar(100) default '',
    cdpostal varchar(20) default '',
    pais varchar(50) default '',
    contacto varchar(100) default '',
    fax varchar(30) default '',
    email varchar(100) default '',
    telex varchar(30) default '',
    nib varchar(30) default '',
    sufct varchar(30) default '',
    desccom double precision default 0,
    regiva varchar(10) default ''
);

-- Document types: a credit note gets a reference and a reason; EMISSAO1 is the print model and
-- TPFSTC the stock movement (2 takes stock out).
create table if not exists tiposdoc (
    codigo varchar(10) primary key,
    notacredito boolean not null default false,
    emissao1 varchar(50),
    tpfstc integer
);

-- Series: ORIGEM '1' marks a certified series.
create table if not exists series (
    tipodoc varchar(10) not null,
    serie integer not null,
    origem varchar(1) not null default '0',
    primary key (tipodoc, serie)
);

-- Commercial documents: header, lines, lot and serial-number movements of the lines.
create table if not exists gc_cab (
    tpdoc varchar(10) not null,
    serie integer not null,
    nnumdoc bigint not null,
    ano integer not null,
    data date not null,
    sector varchar(20) not null default '',
    tipoterceiro integer not null default 0,
    terceiro varchar(30) not null default '',
    ncontrib varchar(20) not null default '',
    vendedor varchar(30) not null default '',
    regiva varchar(10) not null default '',
    moeda varchar(5) not null default '',
    tipopreco integer not null default 0,
    ivaincluido integer not null default 0,
    descontocab double precision not null default 0,
    vossonodoc varchar(50) not null default '',
    processo varchar(50) not null default '',
    observacoes text not null default '',
    cpdescarga varchar(20) not null default '',
    moradadescarga varchar(150) not null default '',
    localdescarga varchar(100) not null default '',
    paisdescarga varchar(50) not null default '',
    ondecobrar varchar(50) not null default '',
    ondeentregardoc varchar(50) not null default '',
    ondeenviardoc varchar(50) not null default '',
    datacarga varchar(10) not null default '',
    horacarga varchar(5) not null default '',
    matricula varchar(20) not null default '',
    matriculareboque varchar(20) not null default '',
    meiodetransporte varchar(50) not null default '',
    modoexpedicao varchar(50) not null default '',
    docrefnumbercodeoriginal varchar(50) not null default '',
    docrefnumberoriginal varchar(50) not null default '',
    feglnempresa varchar(50) not null default '',
    feiddepterceiro varchar(50) not null default '',
    fetpdocoutro varchar(50) not null default '',
    dtprestacao varchar(10) not null default '',
    referencia varchar(100) not null default '',
    motivo varchar(100) not null default '',
    origem integer not null default 0,
    finalizado boolean not null default false,
    convertido integer not null default 0,
    totaldoc double precision not null default 0,
    primary key (tpdoc, serie, nnumdoc, ano)
);

create table if not exists gc_lin (
    tpdocum varchar(10) not null,
    serie integer not null,
    nnumdoc bigint not null,
    ano integer not null,
    numlinha integer not null,
    tipolinha integer not null default 0,
    artigo varchar(30) not null default '',
    descr varchar(200) not null default '',
    armazem varchar(10) not null default '',
    unidade varchar(10) not null default '',
    quant double precision not null default 0,
    qtdorig double precision not null default 0,
    prunit double precision not null default 0,
    txdesc double precision not null default 0,
    desconto varchar(50) not null default '',
    iva double precision not null default 0,
    factor double precision not null default 1,
    vendedor varchar(30) not null default '',
    motivoisencao varchar(10) not null default '',
    ordoc varchar(10) not null default '',
    orserie integer not null default 0,
    ornum bigint not null default 0,
    orano integer not null default 0,
    linhaoriginal integer not null default 0,
    primary key (tpdocum, serie, nnumdoc, ano, numlinha)
);

create table if not exists gc_lin_lotes (
    tpdocum varchar(10) not null,
    serie integer not null,
    nnumdoc bigint not null,
    ano integer not null,
    numlinha integer not null,
    artigo varchar(30) not null,
    codlote varchar(30) not null,
    vosslote varchar(30) not null default '',
    armazem varchar(10) not null default '',
    dataentrada varchar(10) not null default '',
    fornecedor varchar(30) not null default '',
    datavalidade varchar(10) not null default '',
    quantidade double precision not null default 0
);

create table if not exists gc_lin_numseries (
    tpdocum varchar(10) not null,
    serie integer not null,
    nnumdoc bigint not null,
    ano integer not null,
    numlinha integer not null,
    artigo varchar(30) not null,
    armazem varchar(10) not null default '',
    noserie varchar(50) not null,
    tipolinha integer not null default 0
);

-- Header free fields of commercial documents.
create table if not exists gc_cab_cplivres (
    tipodoc varchar(10) not null,
    serie integer not null,
    ndoc bigint not null,
    ano integer not null,
    cl01 varchar(100),
    cl02 varchar(100),
    primary key (tipodoc, serie, ndoc, ano)
);

-- Accounting entries made from commercial documents.
create table if not exists contabilidade (
    id serial primary key,
    tpdoc varchar(10) not null,
    serie integer not null,
    nnumdoc bigint not null,
    ano integer not null,
    data date not null,
    terceiro varchar(30) not null default '',
    valor double precision not null default 0
);
