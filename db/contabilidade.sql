-- Accounting database (contabilidade) read by the SAF-T export: every table and column the
-- program's queries name. Movement and document dates are 'yyyy-MM-dd' text, as the code
-- compares them. SAFT_ENTIDADE is created by the program itself. Plain T-SQL, no data.

CREATE TABLE ConfigParam (
    CodKey INT,
    ValueKey NVARCHAR(60)
);

CREATE TABLE TipoDocumento (
    IdTipoDoc INT,
    CodTipoDoc NVARCHAR(10),
    DescTipoDoc NVARCHAR(60),
    SaftTipoDoc INT,
    SAFTMovTipoDoc INT
);

CREATE TABLE Diario (
    IdDiario INT,
    CodDiario NVARCHAR(10),
    DescDiario NVARCHAR(60)
);

CREATE TABLE Movimento (
    IdMov INT,
    IdDiario INT,
    IdTipoDoc INT,
    IdDoc INT,
    NumMov INT,
    MesMov INT,
    DataMov NVARCHAR(10),
    CodConta NVARCHAR(20),
    DescMov NVARCHAR(100),
    DebitoMov DECIMAL(18,4),
    CreditoMov DECIMAL(18,4),
    NCtrMov NVARCHAR(20),
    UserMov NVARCHAR(30),
    InsertDate DATETIME
);

CREATE TABLE Conta (
    IdConta INT,
    CodConta NVARCHAR(20),
    TipoConta INT,
    CodSupConta NVARCHAR(20),
    DescConta NVARCHAR(100),
    SAFTConta INT,
    PaisConta NVARCHAR(20),
    NCtrConta NVARCHAR(20),
    LigaConta NVARCHAR(20),
    CodeTax INT,
    DebConta0 DECIMAL(18,4), CreConta0 DECIMAL(18,4),
    DebConta1 DECIMAL(18,4), CreConta1 DECIMAL(18,4),
    DebConta2 DECIMAL(18,4), CreConta2 DECIMAL(18,4),
    DebConta3 DECIMAL(18,4), CreConta3 DECIMAL(18,4),
    DebConta4 DECIMAL(18,4), CreConta4 DECIMAL(18,4),
    DebConta5 DECIMAL(18,4), CreConta5 DECIMAL(18,4),
    DebConta6 DECIMAL(18,4), CreConta6 DECIMAL(18,4),
    DebConta7 DECIMAL(18,4), CreConta7 DECIMAL(18,4),
    DebConta8 DECIMAL(18,4), CreConta8 DECIMAL(18,4),
    DebConta9 DECIMAL(18,4), CreConta9 DECIMAL(18,4),
    DebConta10 DECIMAL(18,4), CreConta10 DECIMAL(18,4),
    DebConta11 DECIMAL(18,4), CreConta11 DECIMAL(18,4),
    DebConta12 DECIMAL(18,4), CreConta12 DECIMAL(18,4),
    DebConta13 DECIMAL(18,4), CreConta13 DECIMAL(18,4),
    DebConta14 DECIMAL(18,4), CreConta14 DECIMAL(18,4),
    DebConta15 DECIMAL(18,4), CreConta15 DECIMAL(18,4),
    DebConta16 DECIMAL(18,4), CreConta16 DECIMAL(18,4)
);

CREATE TABLE Entidade (
    IdEnt INT,
    NifEnt NVARCHAR(20),
    PaisEnt NVARCHAR(20),
    NomeEnt NVARCHAR(100),
    MoraEnt NVARCHAR(100),
    LocaEnt NVARCHAR(50),
    CPostalEnt NVARCHAR(20)
);

CREATE TABLE DocMovimento (
    IdDoc INT,
    DataEmiDoc NVARCHAR(10),
    DataMov NVARCHAR(10),
    NifEntDoc NVARCHAR(20),
    PaisEntDoc NVARCHAR(20),
    DescDoc NVARCHAR(100)
);
