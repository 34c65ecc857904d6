-- The ERP tables that ConsultaSunat writes, in their plainest form.
create table if not exists clipro (
  codigo int not null auto_increment primary key,
  cia int not null,
  tipdoc int,
  codgru int,
  nrodoc varchar(20) not null,
  razsoc varchar(200),
  direcc varchar(300),
  tipreg int,
  codpai int,
  razcom varchar(200),
  telefo varchar(100),
  fecconsul datetime,
  estsunat varchar(60),
  condsunat varchar(60),
  unique key (cia, nrodoc)
);

create table if not exists SNT_HISTORICO_CONDICION (
  CIA int not null,
  CODIGO int not null,
  RUC varchar(20) not null,
  CORREL int not null,
  CONDICION varchar(60),
  FECINI date,
  FECFIN date,
  primary key (CIA, CODIGO, RUC, CORREL)
);
