-- Tables read and written by CRGerenciadorEmpresas (PostgreSQL). Safe to apply again.
CREATE TABLE IF NOT EXISTS EMPRESA (
    empCodEmpresa    varchar(3) PRIMARY KEY,
    empRazaoSocial   varchar,
    empNomeFantasia  varchar,
    empTipoEmpresa   varchar,
    empCodEmpresaMae varchar(3),
    empNroLicenca    integer,
    empNroEstacoes   integer,
    empTipoLicenca   integer
);

CREATE TABLE IF NOT EXISTS EMPRESA_LOGOTIPO (
    CodEmpresa varchar(3) PRIMARY KEY,
    Imagem     bytea
);

CREATE TABLE IF NOT EXISTS EMPRESA_DESCRITOR (
    dcrCodEmpresa      varchar(3) PRIMARY KEY,
    dcrCodEmpLotac     varchar(3),
    dcrCodEmpCCusto    varchar(3),
    dcrCodEmpCargo     varchar(3),
    dcrCodEmpTabSal    varchar(3),
    dcrCodEmpCurso     varchar(3),
    dcrCodEmpPrest     varchar(3),
    dcrCodEmpPlnContbl varchar(3),
    dcrCodEmpRubrica   varchar(3),
    dcrCodEmpTpFolha   varchar(3),
    dcrCodEmpHorar     varchar(3),
    dcrCodEmpBenef     varchar(3),
    dcrCodEmpEquip     varchar(3),
    dcrCodEmpExMed     varchar(3)
);

CREATE TABLE IF NOT EXISTS PARAMETRO_INSTALACAO (
    parInsNroSequencial integer PRIMARY KEY,
    parInsConteudoParam varchar
);
