-- Invoicing database (gestao) read by the SAF-T export: every table and column the program's
-- queries name. Dates the code compares as 'yyyy-MM-dd' text, reads with GetString, joins
-- (DATAST + ' ' + HORAST) or converts with CONVERT(DateTime, x, 120) are text columns
-- ('yyyy-MM-dd' or 'yyyy-MM-dd HH:mm:ss'). Plain T-SQL, no data.

CREATE TABLE Config (
    ID INT,
    Empresa NVARCHAR(100),
    NIF NVARCHAR(20),
    Versao NVARCHAR(30),
    MoradaEmpresa NVARCHAR(100),
    CodPostalEmpresa NVARCHAR(60)
);

CREATE TABLE ConfigBig (
    FieldCFG NVARCHAR(20),
    ValueCFG NVARCHAR(4000)
);

CREATE TABLE ConfigParam (
    FieldCFG NVARCHAR(20),
    ValueCFG NVARCHAR(255)
);

CREATE TABLE TipoDocumento (
    IdTipoDoc INT,
    CodTipoDoc NVARCHAR(10),
    DesTipoDoc NVARCHAR(60),
    DestTipoDoc INT,
    TipoCCDoc INT,
    TipoDoc INT,
    SAFTTipoDoc INT,
    SerieTipoDoc NVARCHAR(10),
    UseSaftDoc INT
);

CREATE TABLE Documento (
    IdDocumento INT,
    IdTipoDoc INT,
    IdEntidade INT,
    NumDocumento INT,
    TxtNumDocumento NVARCHAR(30),
    DataEmiDocumento NVARCHAR(10),
    DataDisp1Documento NVARCHAR(10),
    TotDoc DECIMAL(18,4),
    TotIva DECIMAL(18,4),
    InsertDate DATETIME,
    DataCarga NVARCHAR(19),
    DataDescarga NVARCHAR(19),
    LocalCarga NVARCHAR(100),
    LocalDescarga NVARCHAR(100),
    Facturado INT,
    NomeCliente NVARCHAR(100),
    MoradaCliente NVARCHAR(100),
    LocalidadeCliente NVARCHAR(50),
    CPostalCliente NVARCHAR(20),
    NContribuinteCliente NVARCHAR(20),
    SAFT_Assinatura NVARCHAR(400),
    SAFT_VersaoRSA NVARCHAR(40),
    SAFT_TxtNo NVARCHAR(60),
    ControloUser NVARCHAR(30),
    ATCUD NVARCHAR(70),
    ExpDocSAFT INT,
    CodIIvaDocumento NVARCHAR(10)
);

CREATE TABLE LinhaDocumento (
    IdDocumento INT,
    NumLinhaDoc INT,
    IdProduto INT,
    IdDocOrigem INT,
    DesProduto NVARCHAR(200),
    QuantLinhaDoc DECIMAL(18,4),
    UnidLinhaDoc NVARCHAR(10),
    LiquidoLinhaDoc DECIMAL(18,4),
    IvaLinhaDoc DECIMAL(9,2),
    CodIIvaLinhaDoc NVARCHAR(10)
);

CREATE TABLE Produto (
    IdProduto INT,
    RefProduto NVARCHAR(30),
    DescProduto NVARCHAR(200),
    IdFamilia INT,
    CodBarraProduto NVARCHAR(30),
    SAFTProduto INT
);

CREATE TABLE Familia (
    IdFamilia INT,
    DescFamilia NVARCHAR(60)
);

CREATE TABLE TipoIva (
    PercTipoIva DECIMAL(9,2),
    RegiaoIVA INT
);

CREATE TABLE TipoIvaIsencao (
    CodIIva NVARCHAR(10),
    CodATIIva NVARCHAR(10),
    DescIIva NVARCHAR(200),
    TipoIseIVA INT
);

CREATE TABLE DocumentoInfo (
    IdDoc INT,
    TpDoc INT,
    TpInfoDoc INT,
    OpInfoDoc INT,
    ObsInfoDoc NVARCHAR(200)
);

CREATE TABLE DocumentoSAFT (
    IdDoc INT,
    TpDoc INT,
    SerieDoc NVARCHAR(10),
    SiglaDoc NVARCHAR(5),
    NumDoc NVARCHAR(20)
);

CREATE TABLE INFOBASE (
    IDST INT,
    IDREFST INT,
    LOCALST INT,
    ESTADOST INT,
    DESCST NVARCHAR(200),
    DATAST NVARCHAR(10),
    HORAST NVARCHAR(8)
);

CREATE TABLE Cliente (
    IdEntidade INT,
    NomeEntidade NVARCHAR(100),
    MoraEntidade NVARCHAR(100),
    LocaEntidade NVARCHAR(50),
    CPostalEntidade NVARCHAR(20),
    NCTREntidade NVARCHAR(20),
    IdPais INT,
    NacionalidadeEntidade INT,
    SaftExp INT
);

CREATE TABLE Fornecedor (
    IdEntidade INT,
    NomeEntidade NVARCHAR(100),
    MoraEntidade NVARCHAR(100),
    LocaEntidade NVARCHAR(50),
    CPostalEntidade NVARCHAR(20),
    NCTREntidade NVARCHAR(20),
    IdPais INT,
    NacionalidadeEntidade INT
);

CREATE TABLE Paises (
    IdPais INT,
    CodPais NVARCHAR(10),
    ISOPais NVARCHAR(5)
);

CREATE TABLE CCorrente (
    IdCC INT,
    IdTipoDocCC INT,
    IdEntidade INT,
    IdDocumento INT,
    NumDocCC INT,
    TxtNumDocCC NVARCHAR(30),
    DatEmiDocCC NVARCHAR(10),
    SituacaoCC INT,
    ValorCreCC DECIMAL(18,4),
    ValorRetidoCC DECIMAL(18,4),
    IdTipoRetencaoCC INT,
    InsertDate DATETIME,
    NomeEntidade NVARCHAR(100),
    MoraEntidade NVARCHAR(100),
    LocaEntidade NVARCHAR(50),
    CPostalEntidade NVARCHAR(20),
    NCTREntidade NVARCHAR(20),
    CodPaisCC NVARCHAR(10),
    Registo NVARCHAR(30),
    SAFT_TxtNo NVARCHAR(60),
    ATCUD NVARCHAR(70),
    ExpDocSAFT INT
);

CREATE TABLE LiquidaCC (
    IdLiqCC INT,
    IdCCliquidador INT,
    IdCCLiquidado INT,
    TipoLiqCC INT,
    ValorLiqCC DECIMAL(18,4),
    CreDescLiqCC DECIMAL(18,4)
);

CREATE TABLE TipoLinhaCC (
    IdTipoCC INT,
    SimReterTipoCC INT,
    ObsTipoCC NVARCHAR(100)
);

CREATE TABLE MOVIMENTOCONTAB (
    IDMOVCC INT,
    IdTipoMovInterno INT,
    dtMovConta NVARCHAR(19),
    DebMovConta DECIMAL(18,4),
    CreMovConta DECIMAL(18,4)
);

CREATE TABLE TIPOPAGAMENTO (
    idTipoPagamento INT,
    TpMeioPagamento INT
);

CREATE TABLE SAFTEnvioAT (
    IdEnvioAT INT IDENTITY(1,1),
    ECodeEnvio NVARCHAR(20),
    DtHrEnvio NVARCHAR(19),
    NIFEnvio NVARCHAR(20),
    AnoEnvio NVARCHAR(4),
    MesEnvio NVARCHAR(2),
    IdATEnvio NVARCHAR(60),
    FileEnvio NVARCHAR(400),
    NumFTsEnvio INT,
    TotDebEnvio DECIMAL(18,4),
    TotCreEnvio DECIMAL(18,4),
    MsgEnvio NVARCHAR(4000)
);

CREATE TABLE SAFTExportacao (
    IdExportacao INT IDENTITY(1,1),
    AnoExportacao INT,
    MesExportacao INT,
    DtHrExportacao NVARCHAR(19)
);
