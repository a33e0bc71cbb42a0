-- Central database (Initial Catalog CPEvdelix) that CPEvdelixCliente reads and writes.
CREATE TABLE Clientes (
    CNPJ varchar(14) NOT NULL PRIMARY KEY,
    Ativo bit NOT NULL DEFAULT 1,
    FazBackup bit NOT NULL DEFAULT 0,
    Status int NULL,
    Msg varchar(2000) NULL,
    UltimoProcesso int NULL,
    DataIniBkp datetime NULL,
    DataFimBkp datetime NULL,
    TamanhoUltimoArquivo float NULL,
    UltimoPing datetime NULL,
    SyncAberto bit NULL
)
GO
-- Read with Select * by position: 3 Servidor, 4 Banco, 6 CaminhoBK, 8 HoraBK, 9 TipoBkp, 10 Data.
CREATE TABLE Config (
    Id int IDENTITY(1,1) PRIMARY KEY,
    CNPJ varchar(14) NOT NULL,
    Conexao varchar(20) NOT NULL,
    Servidor varchar(100) NULL,
    Banco varchar(100) NULL,
    CaminhoBKExterno varchar(255) NULL,
    CaminhoBK varchar(255) NULL,
    Erro bit NOT NULL DEFAULT 0,
    HoraBK varchar(8) NULL,
    TipoBkp smallint NULL,
    Data datetime NULL
)
GO
CREATE TABLE Processos (
    Id int IDENTITY(1,1) PRIMARY KEY,
    CNPJ varchar(14) NOT NULL,
    Inicio datetime NULL,
    Fim datetime NULL,
    Descricao varchar(50) NULL,
    Arquivo varchar(100) NULL,
    Conexao varchar(20) NULL,
    Tamanho float NULL
)
GO
CREATE PROCEDURE PPing @cnpj varchar(14), @SyncAberto bit
AS
UPDATE Clientes SET UltimoPing = getdate(), SyncAberto = @SyncAberto WHERE CNPJ = @cnpj
GO
