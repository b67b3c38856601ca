-- ZenraVia database schema (T-SQL): tables, views and stored procedures, batches separated by GO.
-- -1 stands for "none" in foreign-key columns, so there are no foreign-key constraints.

-- Articles (only what the code reads)
CREATE TABLE Articolo (
    IDArt INT IDENTITY(1,1) NOT NULL PRIMARY KEY,
    Codice NVARCHAR(20) NOT NULL DEFAULT (''),
    Descrizione NVARCHAR(100) NOT NULL DEFAULT (''),
    IDCategoria INT NOT NULL DEFAULT (-1),
    IDRepartoCassa INT NOT NULL DEFAULT (-1),
    CodStato INT NOT NULL DEFAULT (0)
)
GO
CREATE TABLE Articolo_PuntoVendita_Contatori (
    IDArt INT NOT NULL,
    IDPV INT NOT NULL,
    QtaGiacenza DECIMAL(18,3) NOT NULL DEFAULT (0),
    CONSTRAINT PK_Articolo_PuntoVendita_Contatori PRIMARY KEY (IDArt, IDPV)
)
GO
CREATE VIEW viewArticolo_PuntoVendita_Contatori AS
SELECT IDArt, IDPV, QtaGiacenza FROM Articolo_PuntoVendita_Contatori
GO

-- Categories
CREATE TABLE Categoria (
    IDCategoria INT IDENTITY(1,1) NOT NULL PRIMARY KEY,
    Codice NVARCHAR(20) NOT NULL DEFAULT (''),
    Descrizione NVARCHAR(100) NOT NULL DEFAULT (''),
    Nota NVARCHAR(MAX) NULL,
    TimeStampCol ROWVERSION
)
GO
CREATE VIEW viewCategoria AS
SELECT IDCategoria, Codice, Descrizione, Nota, TimeStampCol FROM Categoria
GO
CREATE PROCEDURE uspInsCategoria
    @Codice NVARCHAR(20), @Descrizione NVARCHAR(100), @Nota NVARCHAR(MAX),
    @TimeStampCol BINARY(8) OUTPUT, @IDCategoria INT OUTPUT
AS
BEGIN
    INSERT INTO Categoria (Codice, Descrizione, Nota) VALUES (@Codice, @Descrizione, @Nota);
    SET @IDCategoria = SCOPE_IDENTITY();
    SELECT @TimeStampCol = TimeStampCol FROM Categoria WHERE IDCategoria = @IDCategoria;
END
GO
CREATE PROCEDURE uspUpdCategoria
    @IDCategoria INT, @Codice NVARCHAR(20), @Descrizione NVARCHAR(100), @Nota NVARCHAR(MAX),
    @OriginalTimeStampCol BINARY(8), @TimeStampCol BINARY(8) OUTPUT
AS
BEGIN
    UPDATE Categoria SET Codice = @Codice, Descrizione = @Descrizione, Nota = @Nota
    WHERE IDCategoria = @IDCategoria AND TimeStampCol = @OriginalTimeStampCol;
    IF @@ROWCOUNT = 0 RAISERROR('Categoria changed or deleted by another user.', 16, 1);
    SELECT @TimeStampCol = TimeStampCol FROM Categoria WHERE IDCategoria = @IDCategoria;
END
GO
CREATE PROCEDURE uspDelCategoria @IDCategoria INT, @TimeStampCol BINARY(8)
AS
BEGIN
    DELETE FROM Categoria WHERE IDCategoria = @IDCategoria AND TimeStampCol = @TimeStampCol;
    IF @@ROWCOUNT = 0 RAISERROR('Categoria changed or deleted by another user.', 16, 1);
END
GO

-- Product classification and departments

CREATE TABLE Classe (
    IDClasse INT IDENTITY(1,1) NOT NULL PRIMARY KEY,
    IDCategoria INT NOT NULL DEFAULT (-1),
    Codice NVARCHAR(20) NOT NULL DEFAULT (''),
    Descrizione NVARCHAR(100) NOT NULL DEFAULT (''),
    Nota NVARCHAR(MAX) NULL,
    IDRepartoCassa INT NOT NULL DEFAULT (-1),
    TimeStampCol ROWVERSION
)
GO
CREATE VIEW viewClasse AS
SELECT Classe.IDClasse, Classe.IDCategoria, Classe.Codice, Classe.Descrizione, Classe.Nota, Classe.IDRepartoCassa, Classe.TimeStampCol,
    Categoria.Codice AS CodCategoria
FROM Classe LEFT JOIN Categoria ON Categoria.IDCategoria = Classe.IDCategoria
GO
CREATE PROCEDURE uspInsClasse
    @IDCategoria INT, @Codice NVARCHAR(20), @Descrizione NVARCHAR(100), @Nota NVARCHAR(MAX), @IDRepartoCassa INT,
    @TimeStampCol BINARY(8) OUTPUT, @IDClasse INT OUTPUT
AS
BEGIN
    INSERT INTO Classe (IDCategoria, Codice, Descrizione, Nota, IDRepartoCassa) VALUES (@IDCategoria, @Codice, @Descrizione, @Nota, @IDRepartoCassa);
    SET @IDClasse = SCOPE_IDENTITY();
    SELECT @TimeStampCol = TimeStampCol FROM Classe WHERE IDClasse = @IDClasse;
END
GO
CREATE PROCEDURE uspUpdClasse
    @IDClasse INT, @IDCategoria INT, @Codice NVARCHAR(20), @Descrizione NVARCHAR(100), @Nota NVARCHAR(MAX), @IDRepartoCassa INT,
    @OriginalTimeStampCol BINARY(8), @TimeStampCol BINARY(8) OUTPUT
AS
BEGIN
    UPDATE Classe SET IDCategoria = @IDCategoria, Codice = @Codice, Descrizione = @Descrizione, Nota = @Nota, IDRepartoCassa = @IDRepartoCassa
    WHERE IDClasse = @IDClasse AND TimeStampCol = @OriginalTimeStampCol;
    IF @@ROWCOUNT = 0 RAISERROR('Classe changed or deleted by another user.', 16, 1);
    SELECT @TimeStampCol = TimeStampCol FROM Classe WHERE IDClasse = @IDClasse;
END
GO
CREATE PROCEDURE uspDelClasse @IDClasse INT, @TimeStampCol BINARY(8)
AS
BEGIN
    DELETE FROM Classe WHERE IDClasse = @IDClasse AND TimeStampCol = @TimeStampCol;
    IF @@ROWCOUNT = 0 RAISERROR('Classe changed or deleted by another user.', 16, 1);
END
GO
CREATE TABLE SottoClasse (
    IDSottoClasse INT IDENTITY(1,1) NOT NULL PRIMARY KEY,
    IDClasse INT NOT NULL DEFAULT (-1),
    Codice NVARCHAR(20) NOT NULL DEFAULT (''),
    Descrizione NVARCHAR(100) NOT NULL DEFAULT (''),
    Nota NVARCHAR(MAX) NULL,
    TimeStampCol ROWVERSION
)
GO
CREATE VIEW viewSottoClasse AS
SELECT SottoClasse.IDSottoClasse, SottoClasse.IDClasse, SottoClasse.Codice, SottoClasse.Descrizione, SottoClasse.Nota, SottoClasse.TimeStampCol,
    Classe.Codice AS CodClasse, Categoria.Codice AS CodCategoria
FROM SottoClasse LEFT JOIN Classe ON Classe.IDClasse = SottoClasse.IDClasse
    LEFT JOIN Categoria ON Categoria.IDCategoria = Classe.IDCategoria
GO
CREATE PROCEDURE uspInsSottoClasse
    @IDClasse INT, @Codice NVARCHAR(20), @Descrizione NVARCHAR(100), @Nota NVARCHAR(MAX),
    @TimeStampCol BINARY(8) OUTPUT, @IDSottoClasse INT OUTPUT
AS
BEGIN
    INSERT INTO SottoClasse (IDClasse, Codice, Descrizione, Nota) VALUES (@IDClasse, @Codice, @Descrizione, @Nota);
    SET @IDSottoClasse = SCOPE_IDENTITY();
    SELECT @TimeStampCol = TimeStampCol FROM SottoClasse WHERE IDSottoClasse = @IDSottoClasse;
END
GO
CREATE PROCEDURE uspUpdSottoClasse
    @IDSottoClasse INT, @IDClasse INT, @Codice NVARCHAR(20), @Descrizione NVARCHAR(100), @Nota NVARCHAR(MAX),
    @OriginalTimeStampCol BINARY(8), @TimeStampCol BINARY(8) OUTPUT
AS
BEGIN
    UPDATE SottoClasse SET IDClasse = @IDClasse, Codice = @Codice, Descrizione = @Descrizione, Nota = @Nota
    WHERE IDSottoClasse = @IDSottoClasse AND TimeStampCol = @OriginalTimeStampCol;
    IF @@ROWCOUNT = 0 RAISERROR('SottoClasse changed or deleted by another user.', 16, 1);
    SELECT @TimeStampCol = TimeStampCol FROM SottoClasse WHERE IDSottoClasse = @IDSottoClasse;
END
GO
CREATE PROCEDURE uspDelSottoClasse @IDSottoClasse INT, @TimeStampCol BINARY(8)
AS
BEGIN
    DELETE FROM SottoClasse WHERE IDSottoClasse = @IDSottoClasse AND TimeStampCol = @TimeStampCol;
    IF @@ROWCOUNT = 0 RAISERROR('SottoClasse changed or deleted by another user.', 16, 1);
END
GO
CREATE TABLE GruppoArticoli (
    IDGruppoArt INT IDENTITY(1,1) NOT NULL PRIMARY KEY,
    Codice NVARCHAR(20) NOT NULL DEFAULT (''),
    Descrizione NVARCHAR(100) NOT NULL DEFAULT (''),
    TimeStampCol ROWVERSION
)
GO
CREATE PROCEDURE uspInsGruppoArt
    @Codice NVARCHAR(20), @Descrizione NVARCHAR(100),
    @TimeStampCol BINARY(8) OUTPUT, @IDGruppoArt INT OUTPUT
AS
BEGIN
    INSERT INTO GruppoArticoli (Codice, Descrizione) VALUES (@Codice, @Descrizione);
    SET @IDGruppoArt = SCOPE_IDENTITY();
    SELECT @TimeStampCol = TimeStampCol FROM GruppoArticoli WHERE IDGruppoArt = @IDGruppoArt;
END
GO
CREATE PROCEDURE uspUpdGruppoArt
    @IDGruppoArt INT, @Codice NVARCHAR(20), @Descrizione NVARCHAR(100),
    @OriginalTimeStampCol BINARY(8), @TimeStampCol BINARY(8) OUTPUT
AS
BEGIN
    UPDATE GruppoArticoli SET Codice = @Codice, Descrizione = @Descrizione
    WHERE IDGruppoArt = @IDGruppoArt AND TimeStampCol = @OriginalTimeStampCol;
    IF @@ROWCOUNT = 0 RAISERROR('GruppoArticoli changed or deleted by another user.', 16, 1);
    SELECT @TimeStampCol = TimeStampCol FROM GruppoArticoli WHERE IDGruppoArt = @IDGruppoArt;
END
GO
CREATE PROCEDURE uspDelGruppoArt @IDGruppoArt INT, @TimeStampCol BINARY(8)
AS
BEGIN
    DELETE FROM GruppoArticoli WHERE IDGruppoArt = @IDGruppoArt AND TimeStampCol = @TimeStampCol;
    IF @@ROWCOUNT = 0 RAISERROR('GruppoArticoli changed or deleted by another user.', 16, 1);
END
GO
CREATE TABLE Provenienza (
    IDProvenienza INT IDENTITY(1,1) NOT NULL PRIMARY KEY,
    Codice NVARCHAR(20) NOT NULL DEFAULT (''),
    Descrizione NVARCHAR(100) NOT NULL DEFAULT (''),
    TimeStampCol ROWVERSION
)
GO
CREATE PROCEDURE uspInsProvenienza
    @Codice NVARCHAR(20), @Descrizione NVARCHAR(100),
    @TimeStampCol BINARY(8) OUTPUT, @IDProvenienza INT OUTPUT
AS
BEGIN
    INSERT INTO Provenienza (Codice, Descrizione) VALUES (@Codice, @Descrizione);
    SET @IDProvenienza = SCOPE_IDENTITY();
    SELECT @TimeStampCol = TimeStampCol FROM Provenienza WHERE IDProvenienza = @IDProvenienza;
END
GO
CREATE PROCEDURE uspUpdProvenienza
    @IDProvenienza INT, @Codice NVARCHAR(20), @Descrizione NVARCHAR(100),
    @OriginalTimeStampCol BINARY(8), @TimeStampCol BINARY(8) OUTPUT
AS
BEGIN
    UPDATE Provenienza SET Codice = @Codice, Descrizione = @Descrizione
    WHERE IDProvenienza = @IDProvenienza AND TimeStampCol = @OriginalTimeStampCol;
    IF @@ROWCOUNT = 0 RAISERROR('Provenienza changed or deleted by another user.', 16, 1);
    SELECT @TimeStampCol = TimeStampCol FROM Provenienza WHERE IDProvenienza = @IDProvenienza;
END
GO
CREATE PROCEDURE uspDelProvenienza @IDProvenienza INT, @TimeStampCol BINARY(8)
AS
BEGIN
    DELETE FROM Provenienza WHERE IDProvenienza = @IDProvenienza AND TimeStampCol = @TimeStampCol;
    IF @@ROWCOUNT = 0 RAISERROR('Provenienza changed or deleted by another user.', 16, 1);
END
GO
CREATE TABLE Composizione (
    IDComposizione INT IDENTITY(1,1) NOT NULL PRIMARY KEY,
    Codice NVARCHAR(20) NOT NULL DEFAULT (''),
    Descrizione NVARCHAR(100) NOT NULL DEFAULT (''),
    TimeStampCol ROWVERSION
)
GO
CREATE PROCEDURE uspInsComposizione
    @Codice NVARCHAR(20), @Descrizione NVARCHAR(100),
    @TimeStampCol BINARY(8) OUTPUT, @IDComposizione INT OUTPUT
AS
BEGIN
    INSERT INTO Composizione (Codice, Descrizione) VALUES (@Codice, @Descrizione);
    SET @IDComposizione = SCOPE_IDENTITY();
    SELECT @TimeStampCol = TimeStampCol FROM Composizione WHERE IDComposizione = @IDComposizione;
END
GO
CREATE PROCEDURE uspUpdComposizione
    @IDComposizione INT, @Codice NVARCHAR(20), @Descrizione NVARCHAR(100),
    @OriginalTimeStampCol BINARY(8), @TimeStampCol BINARY(8) OUTPUT
AS
BEGIN
    UPDATE Composizione SET Codice = @Codice, Descrizione = @Descrizione
    WHERE IDComposizione = @IDComposizione AND TimeStampCol = @OriginalTimeStampCol;
    IF @@ROWCOUNT = 0 RAISERROR('Composizione changed or deleted by another user.', 16, 1);
    SELECT @TimeStampCol = TimeStampCol FROM Composizione WHERE IDComposizione = @IDComposizione;
END
GO
CREATE PROCEDURE uspDelComposizione @IDComposizione INT, @TimeStampCol BINARY(8)
AS
BEGIN
    DELETE FROM Composizione WHERE IDComposizione = @IDComposizione AND TimeStampCol = @TimeStampCol;
    IF @@ROWCOUNT = 0 RAISERROR('Composizione changed or deleted by another user.', 16, 1);
END
GO
CREATE TABLE UnitaMisura (
    IDUnitaMisura INT IDENTITY(1,1) NOT NULL PRIMARY KEY,
    Codice NVARCHAR(20) NOT NULL DEFAULT (''),
    Descrizione NVARCHAR(100) NOT NULL DEFAULT (''),
    Sigla NVARCHAR(10) NOT NULL DEFAULT (''),
    SiglaUMRif NVARCHAR(10) NOT NULL DEFAULT (''),
    CoefConvUMRif DECIMAL(18,6) NOT NULL DEFAULT (1),
    FLImballo BIT NOT NULL DEFAULT (0),
    FLUMVendCorpo BIT NOT NULL DEFAULT (0),
    FLUMVendPeso BIT NOT NULL DEFAULT (0),
    FLUMVendLun BIT NOT NULL DEFAULT (0),
    FLUMVendVol BIT NOT NULL DEFAULT (0),
    FLQuantitaRichiesta BIT NOT NULL DEFAULT (0),
    FLQtaMisuraRichiesta BIT NOT NULL DEFAULT (0),
    FLDefault BIT NOT NULL DEFAULT (0),
    Ordinamento INT NOT NULL DEFAULT (0),
    TimeStampCol ROWVERSION
)
GO
CREATE TABLE BancoBilancia (
    IDBancoBilancia INT IDENTITY(1,1) NOT NULL PRIMARY KEY,
    Numero TINYINT NOT NULL DEFAULT (0),
    Descrizione NVARCHAR(100) NOT NULL DEFAULT (''),
    PrefissoEANSingleTicket NVARCHAR(20) NOT NULL DEFAULT (''),
    Nota NVARCHAR(MAX) NULL,
    TimeStampCol ROWVERSION
)
GO
CREATE PROCEDURE uspInsBancoBilancia
    @Numero TINYINT, @Descrizione NVARCHAR(100), @PrefissoEANSingleTicket NVARCHAR(20), @Nota NVARCHAR(MAX),
    @TimeStampCol BINARY(8) OUTPUT, @IDBancoBilancia INT OUTPUT
AS
BEGIN
    INSERT INTO BancoBilancia (Numero, Descrizione, PrefissoEANSingleTicket, Nota) VALUES (@Numero, @Descrizione, @PrefissoEANSingleTicket, @Nota);
    SET @IDBancoBilancia = SCOPE_IDENTITY();
    SELECT @TimeStampCol = TimeStampCol FROM BancoBilancia WHERE IDBancoBilancia = @IDBancoBilancia;
END
GO
CREATE PROCEDURE uspUpdBancoBilancia
    @IDBancoBilancia INT, @Numero TINYINT, @Descrizione NVARCHAR(100), @PrefissoEANSingleTicket NVARCHAR(20), @Nota NVARCHAR(MAX),
    @OriginalTimeStampCol BINARY(8), @TimeStampCol BINARY(8) OUTPUT
AS
BEGIN
    UPDATE BancoBilancia SET Numero = @Numero, Descrizione = @Descrizione, PrefissoEANSingleTicket = @PrefissoEANSingleTicket, Nota = @Nota
    WHERE IDBancoBilancia = @IDBancoBilancia AND TimeStampCol = @OriginalTimeStampCol;
    IF @@ROWCOUNT = 0 RAISERROR('BancoBilancia changed or deleted by another user.', 16, 1);
    SELECT @TimeStampCol = TimeStampCol FROM BancoBilancia WHERE IDBancoBilancia = @IDBancoBilancia;
END
GO
CREATE PROCEDURE uspDelBancoBilancia @IDBancoBilancia INT, @TimeStampCol BINARY(8)
AS
BEGIN
    DELETE FROM BancoBilancia WHERE IDBancoBilancia = @IDBancoBilancia AND TimeStampCol = @TimeStampCol;
    IF @@ROWCOUNT = 0 RAISERROR('BancoBilancia changed or deleted by another user.', 16, 1);
END
GO
CREATE TABLE RepartiCassa (
    IDRepartoCassa INT IDENTITY(1,1) NOT NULL PRIMARY KEY,
    Codice NVARCHAR(20) NOT NULL DEFAULT (''),
    Descrizione NVARCHAR(100) NOT NULL DEFAULT (''),
    AliquotaIVA DECIMAL(5,2) NOT NULL DEFAULT (0),
    PercMargine DECIMAL(9,4) NOT NULL DEFAULT (0),
    FLTabacchi BIT NOT NULL DEFAULT (0),
    IDBancoBilancia INT NOT NULL DEFAULT (-1),
    FLDefault BIT NOT NULL DEFAULT (0),
    CodiceCassa NVARCHAR(20) NOT NULL DEFAULT (''),
    TimeStampCol ROWVERSION
)
GO
CREATE VIEW viewRepartiCassa AS
SELECT RepartiCassa.IDRepartoCassa, RepartiCassa.Codice, RepartiCassa.Descrizione, RepartiCassa.AliquotaIVA, RepartiCassa.PercMargine,
    RepartiCassa.FLTabacchi, RepartiCassa.IDBancoBilancia, RepartiCassa.FLDefault, RepartiCassa.CodiceCassa, RepartiCassa.TimeStampCol,
    BancoBilancia.Descrizione AS DescrBancoBilancia
FROM RepartiCassa LEFT JOIN BancoBilancia ON BancoBilancia.IDBancoBilancia = RepartiCassa.IDBancoBilancia
GO
CREATE PROCEDURE uspInsRepartoCassa
    @Codice NVARCHAR(20), @Descrizione NVARCHAR(100), @AliquotaIVA DECIMAL(5,2), @PercMargine DECIMAL(9,4), @FLTabacchi BIT, @IDBancoBilancia INT,
    @TimeStampCol BINARY(8) OUTPUT, @IDRepartoCassa INT OUTPUT
AS
BEGIN
    INSERT INTO RepartiCassa (Codice, Descrizione, AliquotaIVA, PercMargine, FLTabacchi, IDBancoBilancia) VALUES (@Codice, @Descrizione, @AliquotaIVA, @PercMargine, @FLTabacchi, @IDBancoBilancia);
    SET @IDRepartoCassa = SCOPE_IDENTITY();
    SELECT @TimeStampCol = TimeStampCol FROM RepartiCassa WHERE IDRepartoCassa = @IDRepartoCassa;
END
GO
CREATE PROCEDURE uspUpdRepartoCassa
    @IDRepartoCassa INT, @Codice NVARCHAR(20), @Descrizione NVARCHAR(100), @AliquotaIVA DECIMAL(5,2), @PercMargine DECIMAL(9,4), @FLTabacchi BIT, @IDBancoBilancia INT,
    @OriginalTimeStampCol BINARY(8), @TimeStampCol BINARY(8) OUTPUT
AS
BEGIN
    UPDATE RepartiCassa SET Codice = @Codice, Descrizione = @Descrizione, AliquotaIVA = @AliquotaIVA, PercMargine = @PercMargine, FLTabacchi = @FLTabacchi, IDBancoBilancia = @IDBancoBilancia
    WHERE IDRepartoCassa = @IDRepartoCassa AND TimeStampCol = @OriginalTimeStampCol;
    IF @@ROWCOUNT = 0 RAISERROR('RepartiCassa changed or deleted by another user.', 16, 1);
    SELECT @TimeStampCol = TimeStampCol FROM RepartiCassa WHERE IDRepartoCassa = @IDRepartoCassa;
END
GO
CREATE PROCEDURE uspDelRepartoCassa @IDRepartoCassa INT, @TimeStampCol BINARY(8)
AS
BEGIN
    DELETE FROM RepartiCassa WHERE IDRepartoCassa = @IDRepartoCassa AND TimeStampCol = @TimeStampCol;
    IF @@ROWCOUNT = 0 RAISERROR('RepartiCassa changed or deleted by another user.', 16, 1);
END
GO
CREATE TABLE RepartoStatSede (
    IDRepStatSede INT IDENTITY(1,1) NOT NULL PRIMARY KEY,
    Codice NVARCHAR(20) NOT NULL DEFAULT (''),
    Descrizione NVARCHAR(100) NOT NULL DEFAULT (''),
    TimeStampCol ROWVERSION
)
GO
CREATE VIEW viewRepartoStatSede AS
SELECT IDRepStatSede, Codice, Descrizione, TimeStampCol FROM RepartoStatSede
GO
CREATE PROCEDURE uspInsRepStatSede
    @Codice NVARCHAR(20), @Descrizione NVARCHAR(100),
    @TimeStampCol BINARY(8) OUTPUT, @IDRepStatSede INT OUTPUT
AS
BEGIN
    INSERT INTO RepartoStatSede (Codice, Descrizione) VALUES (@Codice, @Descrizione);
    SET @IDRepStatSede = SCOPE_IDENTITY();
    SELECT @TimeStampCol = TimeStampCol FROM RepartoStatSede WHERE IDRepStatSede = @IDRepStatSede;
END
GO
CREATE PROCEDURE uspUpdRepStatSede
    @IDRepStatSede INT, @Codice NVARCHAR(20), @Descrizione NVARCHAR(100),
    @OriginalTimeStampCol BINARY(8), @TimeStampCol BINARY(8) OUTPUT
AS
BEGIN
    UPDATE RepartoStatSede SET Codice = @Codice, Descrizione = @Descrizione
    WHERE IDRepStatSede = @IDRepStatSede AND TimeStampCol = @OriginalTimeStampCol;
    IF @@ROWCOUNT = 0 RAISERROR('RepartoStatSede changed or deleted by another user.', 16, 1);
    SELECT @TimeStampCol = TimeStampCol FROM RepartoStatSede WHERE IDRepStatSede = @IDRepStatSede;
END
GO
CREATE PROCEDURE uspDelRepStatSede @IDRepStatSede INT, @TimeStampCol BINARY(8)
AS
BEGIN
    DELETE FROM RepartoStatSede WHERE IDRepStatSede = @IDRepStatSede AND TimeStampCol = @TimeStampCol;
    IF @@ROWCOUNT = 0 RAISERROR('RepartoStatSede changed or deleted by another user.', 16, 1);
END
GO
CREATE TABLE RepartoStatPV (
    IDRepStatPV BIGINT IDENTITY(1,1) NOT NULL PRIMARY KEY,
    IDPV INT NOT NULL DEFAULT (-1),
    IDRepStatSede INT NOT NULL DEFAULT (-1),
    Codice NVARCHAR(20) NOT NULL DEFAULT (''),
    Descrizione NVARCHAR(100) NOT NULL DEFAULT (''),
    TimeStampCol ROWVERSION
)
GO
CREATE PROCEDURE uspInsRepStatPV
    @IDPV INT, @IDRepStatSede INT, @Codice NVARCHAR(20), @Descrizione NVARCHAR(100),
    @TimeStampCol BINARY(8) OUTPUT, @IDRepStatPV BIGINT OUTPUT
AS
BEGIN
    INSERT INTO RepartoStatPV (IDPV, IDRepStatSede, Codice, Descrizione) VALUES (@IDPV, @IDRepStatSede, @Codice, @Descrizione);
    SET @IDRepStatPV = SCOPE_IDENTITY();
    SELECT @TimeStampCol = TimeStampCol FROM RepartoStatPV WHERE IDRepStatPV = @IDRepStatPV;
END
GO
CREATE PROCEDURE uspUpdRepStatPV
    @IDRepStatPV BIGINT, @IDPV INT, @IDRepStatSede INT, @Codice NVARCHAR(20), @Descrizione NVARCHAR(100),
    @OriginalTimeStampCol BINARY(8), @TimeStampCol BINARY(8) OUTPUT
AS
BEGIN
    UPDATE RepartoStatPV SET IDPV = @IDPV, IDRepStatSede = @IDRepStatSede, Codice = @Codice, Descrizione = @Descrizione
    WHERE IDRepStatPV = @IDRepStatPV AND TimeStampCol = @OriginalTimeStampCol;
    IF @@ROWCOUNT = 0 RAISERROR('RepartoStatPV changed or deleted by another user.', 16, 1);
    SELECT @TimeStampCol = TimeStampCol FROM RepartoStatPV WHERE IDRepStatPV = @IDRepStatPV;
END
GO
CREATE PROCEDURE uspDelRepStatPV @IDRepStatPV BIGINT, @TimeStampCol BINARY(8)
AS
BEGIN
    DELETE FROM RepartoStatPV WHERE IDRepStatPV = @IDRepStatPV AND TimeStampCol = @TimeStampCol;
    IF @@ROWCOUNT = 0 RAISERROR('RepartoStatPV changed or deleted by another user.', 16, 1);
END
GO
CREATE TABLE CircuitoCashless (
    IDCircuitoCashless INT IDENTITY(1,1) NOT NULL PRIMARY KEY,
    Codice NVARCHAR(20) NOT NULL DEFAULT (''),
    Descrizione NVARCHAR(100) NOT NULL DEFAULT ('')
)
GO

-- Suppliers, manufacturers, invoiced customers, payments, stores, cash registers, HoReCa, production, Excel import

CREATE TABLE Nazione (
    IDNazione INT IDENTITY(1,1) NOT NULL PRIMARY KEY,
    Sigla NVARCHAR(2) NOT NULL DEFAULT (''),
    Descrizione NVARCHAR(100) NOT NULL DEFAULT ('')
)
GO
INSERT INTO Nazione (Sigla, Descrizione) VALUES ('IT', 'Italia')
GO
CREATE TABLE AliquotaIVA (
    IDAliquotaIVA INT IDENTITY(1,1) NOT NULL PRIMARY KEY,
    Codice NVARCHAR(20) NOT NULL DEFAULT (''),
    Descrizione NVARCHAR(100) NOT NULL DEFAULT (''),
    Aliquota DECIMAL(5,2) NOT NULL DEFAULT (0)
)
GO
CREATE TABLE ContoCorrente (
    IDContoCorrente INT IDENTITY(1,1) NOT NULL PRIMARY KEY,
    Descrizione NVARCHAR(100) NOT NULL DEFAULT (''),
    IBAN NVARCHAR(34) NOT NULL DEFAULT ('')
)
GO
CREATE TABLE Fornitore (
    IDFornitore INT IDENTITY(1,1) NOT NULL PRIMARY KEY,
    CodPriorita TINYINT NOT NULL DEFAULT (0),
    Descrizione NVARCHAR(100) NOT NULL DEFAULT (''),
    RagioneSociale NVARCHAR(100) NOT NULL DEFAULT (''),
    Codice NVARCHAR(20) NOT NULL DEFAULT (''),
    Indirizzo NVARCHAR(100) NULL,
    Citta NVARCHAR(100) NULL,
    CAP NVARCHAR(100) NULL,
    IndirizzoMail NVARCHAR(100) NULL,
    Telefono1 NVARCHAR(100) NULL,
    Telefono2 NVARCHAR(100) NULL,
    PartitaIVA NVARCHAR(20) NULL,
    CodiceFiscale NVARCHAR(20) NULL,
    CodTipoFileAnag INT NOT NULL DEFAULT (0),
    CodTipoFileDoc INT NOT NULL DEFAULT (0),
    CodTipoFileOrdini SMALLINT NOT NULL DEFAULT (0),
    PathFileAnag NVARCHAR(100) NULL,
    PathFileDoc NVARCHAR(100) NULL,
    PathFileOrdini NVARCHAR(100) NULL,
    FileAnag NVARCHAR(100) NULL,
    FileDoc NVARCHAR(100) NULL,
    FileOrdini NVARCHAR(100) NULL,
    DataImportAnag DATETIME NOT NULL DEFAULT ('19000101'),
    IDUnitaMisuraAcq INT NOT NULL DEFAULT (-1),
    FLPrezziCartone BIT NOT NULL DEFAULT (0),
    FLVarArtInfo VARBINARY(MAX) NULL,
    IDSchemaPagForn INT NOT NULL DEFAULT (-1),
    Referente1_Nominativo NVARCHAR(100) NULL,
    Referente1_Titolo NVARCHAR(100) NULL,
    Referente1_NumTelUff NVARCHAR(100) NULL,
    Referente1_NumTelCell NVARCHAR(100) NULL,
    Referente1_NumTelFax NVARCHAR(100) NULL,
    Referente1_IndEMail NVARCHAR(100) NULL,
    Referente2_Nominativo NVARCHAR(100) NULL,
    Referente2_Titolo NVARCHAR(100) NULL,
    Referente2_NumTelUff NVARCHAR(100) NULL,
    Referente2_NumTelCell NVARCHAR(100) NULL,
    Referente2_NumTelFax NVARCHAR(100) NULL,
    Referente2_IndEMail NVARCHAR(100) NULL,
    Referente3_Nominativo NVARCHAR(100) NULL,
    Referente3_Titolo NVARCHAR(100) NULL,
    Referente3_NumTelUff NVARCHAR(100) NULL,
    Referente3_NumTelCell NVARCHAR(100) NULL,
    Referente3_NumTelFax NVARCHAR(100) NULL,
    Referente3_IndEMail NVARCHAR(100) NULL,
    Referente4_Nominativo NVARCHAR(100) NULL,
    Referente4_Titolo NVARCHAR(100) NULL,
    Referente4_NumTelUff NVARCHAR(100) NULL,
    Referente4_NumTelCell NVARCHAR(100) NULL,
    Referente4_NumTelFax NVARCHAR(100) NULL,
    Referente4_IndEMail NVARCHAR(100) NULL,
    Referente5_Nominativo NVARCHAR(100) NULL,
    Referente5_Titolo NVARCHAR(100) NULL,
    Referente5_NumTelUff NVARCHAR(100) NULL,
    Referente5_NumTelCell NVARCHAR(100) NULL,
    Referente5_NumTelFax NVARCHAR(100) NULL,
    Referente5_IndEMail NVARCHAR(100) NULL,
    Nota NVARCHAR(MAX) NULL,
    FLCeDi BIT NOT NULL DEFAULT (0),
    FLDocAcqNumAuto BIT NOT NULL DEFAULT (0),
    FLDocAcqDataMovMerceNow BIT NOT NULL DEFAULT (0),
    TimeStampCol ROWVERSION
)
GO
CREATE TABLE Fornitore_Depositi (
    IDDepositoForn INT IDENTITY(1,1) NOT NULL PRIMARY KEY,
    IDFornitore INT NOT NULL DEFAULT (-1),
    Descrizione NVARCHAR(100) NOT NULL DEFAULT (''),
    Codice NVARCHAR(20) NOT NULL DEFAULT (''),
    IDReparti NVARCHAR(500) NOT NULL DEFAULT (''),
    Nota NVARCHAR(MAX) NULL,
    TimeStampCol ROWVERSION
)
GO
CREATE TABLE Fornitore_PuntoVendita (
    IDPVForn BIGINT IDENTITY(1,1) NOT NULL PRIMARY KEY,
    IDFornitore INT NOT NULL DEFAULT (-1),
    IDPV INT NOT NULL DEFAULT (-1),
    CodIDMercato NVARCHAR(20) NOT NULL DEFAULT (''),
    GiorniConsegna INT NOT NULL DEFAULT (0),
    DocAcqCostoAggPerc DECIMAL(9,4) NOT NULL DEFAULT (0),
    DocAcqCostoAggVal DECIMAL(19,4) NOT NULL DEFAULT (0),
    DocAcqScontoPerc DECIMAL(9,4) NOT NULL DEFAULT (0),
    DocAcqScontoVal DECIMAL(19,4) NOT NULL DEFAULT (0),
    DocAcqSpeseTrasportoPerc DECIMAL(9,4) NOT NULL DEFAULT (0),
    DocAcqSpeseTrasportoVal DECIMAL(19,4) NOT NULL DEFAULT (0),
    FLOrdinePezzi BIT NOT NULL DEFAULT (0),
    CodTipoTrasmOrdine INT NOT NULL DEFAULT (0),
    Ordini_IndirizzoMail NVARCHAR(255) NULL,
    Ordini_FTPCheckUploadSize BIT NOT NULL DEFAULT (1),
    Ordini_FTPNumRetry TINYINT NOT NULL DEFAULT (3),
    Ordini_FTPOverwrite BIT NOT NULL DEFAULT (1),
    Ordini_FTPPassive BIT NOT NULL DEFAULT (1),
    Ordini_FTPServerAddress NVARCHAR(255) NULL,
    Ordini_FTPServerRoot NVARCHAR(255) NULL,
    Ordini_FTPUserName NVARCHAR(255) NULL,
    Ordini_FTPUserPwd NVARCHAR(255) NULL,
    Ordini_FTPTimeOut SMALLINT NOT NULL DEFAULT (60),
    OrdiniMF_PercCorrettiva DECIMAL(9,4) NOT NULL DEFAULT (0),
    TimeStampCol ROWVERSION
)
GO
CREATE TABLE Produttore (
    IDProduttore INT IDENTITY(1,1) NOT NULL PRIMARY KEY,
    Codice NVARCHAR(20) NOT NULL DEFAULT (''),
    Descrizione NVARCHAR(100) NOT NULL DEFAULT (''),
    PartitaIVA NVARCHAR(20) NULL,
    Indirizzo NVARCHAR(100) NULL,
    Citta NVARCHAR(100) NULL,
    CAP NVARCHAR(100) NULL,
    Referente1_Nominativo NVARCHAR(100) NULL,
    Referente1_Titolo NVARCHAR(100) NULL,
    Referente1_NumTelUff NVARCHAR(100) NULL,
    Referente1_NumTelCell NVARCHAR(100) NULL,
    Referente1_NumTelFax NVARCHAR(100) NULL,
    Referente1_IndEMail NVARCHAR(100) NULL,
    Referente2_Nominativo NVARCHAR(100) NULL,
    Referente2_Titolo NVARCHAR(100) NULL,
    Referente2_NumTelUff NVARCHAR(100) NULL,
    Referente2_NumTelCell NVARCHAR(100) NULL,
    Referente2_NumTelFax NVARCHAR(100) NULL,
    Referente2_IndEMail NVARCHAR(100) NULL,
    Referente3_Nominativo NVARCHAR(100) NULL,
    Referente3_Titolo NVARCHAR(100) NULL,
    Referente3_NumTelUff NVARCHAR(100) NULL,
    Referente3_NumTelCell NVARCHAR(100) NULL,
    Referente3_NumTelFax NVARCHAR(100) NULL,
    Referente3_IndEMail NVARCHAR(100) NULL,
    Referente4_Nominativo NVARCHAR(100) NULL,
    Referente4_Titolo NVARCHAR(100) NULL,
    Referente4_NumTelUff NVARCHAR(100) NULL,
    Referente4_NumTelCell NVARCHAR(100) NULL,
    Referente4_NumTelFax NVARCHAR(100) NULL,
    Referente4_IndEMail NVARCHAR(100) NULL,
    Referente5_Nominativo NVARCHAR(100) NULL,
    Referente5_Titolo NVARCHAR(100) NULL,
    Referente5_NumTelUff NVARCHAR(100) NULL,
    Referente5_NumTelCell NVARCHAR(100) NULL,
    Referente5_NumTelFax NVARCHAR(100) NULL,
    Referente5_IndEMail NVARCHAR(100) NULL,
    PathImmagine NVARCHAR(260) NULL,
    FLImgToEComm BIT NOT NULL DEFAULT (0),
    Nota NVARCHAR(MAX) NULL,
    TimeStampCol ROWVERSION
)
GO
CREATE TABLE ClienteFatturazione (
    IDClienteFatt INT IDENTITY(1,1) NOT NULL PRIMARY KEY,
    Codice NVARCHAR(20) NOT NULL DEFAULT (''),
    RagioneSociale NVARCHAR(100) NOT NULL DEFAULT (''),
    Cognome NVARCHAR(100) NULL,
    Indirizzo NVARCHAR(100) NULL,
    Citta NVARCHAR(100) NULL,
    Provincia NVARCHAR(100) NULL,
    CAP NVARCHAR(100) NULL,
    IDNazione INT NOT NULL DEFAULT (-1),
    PartitaIVA NVARCHAR(100) NULL,
    CodiceFiscale NVARCHAR(100) NULL,
    Telefono NVARCHAR(100) NULL,
    IndirizzoEMail NVARCHAR(100) NULL,
    Nota NVARCHAR(MAX) NULL,
    IDSchemaPagClienteFatt INT NOT NULL DEFAULT (-1),
    IDClusterPrezzi INT NOT NULL DEFAULT (-1),
    CodPrezzo SMALLINT NOT NULL DEFAULT (1),
    FLSoloOrdini BIT NOT NULL DEFAULT (0),
    FLExportListinoArt BIT NOT NULL DEFAULT (0),
    FLExportDocVend BIT NOT NULL DEFAULT (0),
    FatturaPA_CodTipo SMALLINT NOT NULL DEFAULT (1),
    FatturaPA_IDNazione INT NOT NULL DEFAULT (-1),
    FatturaPA_Codice NVARCHAR(7) NOT NULL DEFAULT ('0000000'),
    FatturaPA_CodEsigibilitaIVA INT NOT NULL DEFAULT (0),
    FatturaPA_IndirizzoPEC NVARCHAR(255) NULL,
    FLEsportato BIT NOT NULL DEFAULT (0),
    TimeStampCol ROWVERSION
)
GO
CREATE TABLE ClienteFatturazione_Destinazioni (
    IDClienteFattDest INT IDENTITY(1,1) NOT NULL PRIMARY KEY,
    IDClienteFatt INT NOT NULL DEFAULT (-1),
    Codice NVARCHAR(20) NOT NULL DEFAULT (''),
    Citta NVARCHAR(100) NULL,
    CAP NVARCHAR(10) NULL,
    SiglaProv NVARCHAR(5) NULL,
    Indirizzo NVARCHAR(200) NULL,
    Nota NVARCHAR(MAX) NULL,
    TimeStampCol ROWVERSION
)
GO
CREATE TABLE ClienteFatturazione_SchemaPagamento (
    IDSchemaPagClienteFatt INT IDENTITY(1,1) NOT NULL PRIMARY KEY,
    Codice NVARCHAR(20) NOT NULL DEFAULT (''),
    CodTipoPagamento SMALLINT NOT NULL DEFAULT (-1),
    Descrizione NVARCHAR(100) NULL,
    FLDefault BIT NOT NULL DEFAULT (0),
    FLDefaultEComm BIT NOT NULL DEFAULT (0),
    Nota NVARCHAR(MAX) NULL,
    TimeStampCol ROWVERSION
)
GO
CREATE TABLE Fornitore_SchemaPagamenti (
    IDSchemaPagForn INT IDENTITY(1,1) NOT NULL PRIMARY KEY,
    Codice NVARCHAR(20) NOT NULL DEFAULT (''),
    Descrizione NVARCHAR(100) NOT NULL DEFAULT (''),
    CodTipoPagamento SMALLINT NOT NULL DEFAULT (-1),
    FLDefault BIT NOT NULL DEFAULT (0),
    Nota NVARCHAR(MAX) NULL,
    TimeStampCol ROWVERSION
)
GO
CREATE TABLE ClienteFatturazione_SchemaPagamento_Rata (
    IDSchemaPagClienteFattRata INT IDENTITY(1,1) NOT NULL PRIMARY KEY,
    IDSchemaPagClienteFatt INT NOT NULL DEFAULT (-1),
    Giorni SMALLINT NOT NULL DEFAULT (0),
    Percentuale DECIMAL(9,4) NOT NULL DEFAULT (0),
    FLFineMese BIT NOT NULL DEFAULT (0),
    CostoAggVal DECIMAL(19,4) NOT NULL DEFAULT (0),
    CostoAggPerc DECIMAL(9,4) NOT NULL DEFAULT (0),
    TimeStampCol ROWVERSION
)
GO
CREATE TABLE Fornitore_SchemaPagamenti_Rata (
    IDSchemaPagFornRata INT IDENTITY(1,1) NOT NULL PRIMARY KEY,
    IDSchemaPagForn INT NOT NULL DEFAULT (-1),
    Giorni SMALLINT NOT NULL DEFAULT (0),
    Percentuale DECIMAL(9,4) NOT NULL DEFAULT (0),
    FLFineMese BIT NOT NULL DEFAULT (0),
    CostoAggVal DECIMAL(19,4) NOT NULL DEFAULT (0),
    CostoAggPerc DECIMAL(9,4) NOT NULL DEFAULT (0),
    TimeStampCol ROWVERSION
)
GO
CREATE TABLE ClienteFatturazione_ScadenzarioPagamenti (
    IDScadenzaPagClienteFatt BIGINT IDENTITY(1,1) NOT NULL PRIMARY KEY,
    IDClienteFatt INT NOT NULL DEFAULT (-1),
    IDPV INT NOT NULL DEFAULT (-1),
    IDSchemaPagClienteFattRata INT NOT NULL DEFAULT (-1),
    IDDoc BIGINT NOT NULL DEFAULT (-1),
    FLDocRifat BIT NOT NULL DEFAULT (0),
    Data DATETIME NOT NULL,
    Importo DECIMAL(19,4) NOT NULL DEFAULT (0),
    Nota NVARCHAR(MAX) NULL,
    TimeStampCol ROWVERSION
)
GO
CREATE TABLE ClienteFatturazione_Pagamenti (
    IDPagamentoClienteFatt BIGINT IDENTITY(1,1) NOT NULL PRIMARY KEY,
    IDClienteFatt INT NOT NULL DEFAULT (-1),
    CodTipo SMALLINT NOT NULL DEFAULT (-1),
    Data DATETIME NOT NULL,
    IDContoCorrente INT NOT NULL DEFAULT (-1),
    NumeroAssegno NVARCHAR(50) NULL,
    CROBonifico NVARCHAR(50) NULL,
    DataValuta DATETIME NOT NULL,
    InfoAggiuntive NVARCHAR(255) NULL,
    Nota NVARCHAR(MAX) NULL,
    TimeStampCol ROWVERSION
)
GO
CREATE TABLE ClienteFatturazione_PagamentiScadenze (
    IDPagamentoScadenzaClienteFatt BIGINT IDENTITY(1,1) NOT NULL PRIMARY KEY,
    IDPagamentoClienteFatt BIGINT NOT NULL,
    IDScadenzaPagClienteFatt BIGINT NOT NULL,
    Importo DECIMAL(19,4) NOT NULL DEFAULT (0),
    TimeStampCol ROWVERSION
)
GO
CREATE TABLE Fornitore_ScadenzarioPagamenti (
    IDScadenzaPagForn BIGINT IDENTITY(1,1) NOT NULL PRIMARY KEY,
    IDFornitore INT NOT NULL DEFAULT (-1),
    IDPV INT NOT NULL DEFAULT (-1),
    IDSchemaPagFornRata INT NOT NULL DEFAULT (-1),
    IDDoc BIGINT NOT NULL DEFAULT (-1),
    FLDocRifat BIT NOT NULL DEFAULT (0),
    Data DATETIME NOT NULL,
    Importo DECIMAL(19,4) NOT NULL DEFAULT (0),
    Nota NVARCHAR(MAX) NULL,
    TimeStampCol ROWVERSION
)
GO
CREATE TABLE Fornitore_Pagamenti (
    IDPagamentoForn BIGINT IDENTITY(1,1) NOT NULL PRIMARY KEY,
    IDFornitore INT NOT NULL DEFAULT (-1),
    CodTipo SMALLINT NOT NULL DEFAULT (-1),
    Data DATETIME NOT NULL,
    IDContoCorrente INT NOT NULL DEFAULT (-1),
    NumeroAssegno NVARCHAR(50) NULL,
    CROBonifico NVARCHAR(50) NULL,
    DataValuta DATETIME NOT NULL,
    InfoAggiuntive NVARCHAR(255) NULL,
    Nota NVARCHAR(MAX) NULL,
    TimeStampCol ROWVERSION
)
GO
CREATE TABLE Fornitore_PagamentiScadenze (
    IDPagamentoScadenzaForn BIGINT IDENTITY(1,1) NOT NULL PRIMARY KEY,
    IDPagamentoForn BIGINT NOT NULL,
    IDScadenzaPagForn BIGINT NOT NULL,
    Importo DECIMAL(19,4) NOT NULL DEFAULT (0),
    TimeStampCol ROWVERSION
)
GO
CREATE TABLE PuntoVendita (
    IDPV INT IDENTITY(1,1) NOT NULL PRIMARY KEY,
    IDClusterPrezzi INT NULL,
    Codice NVARCHAR(20) NOT NULL DEFAULT (''),
    CodChiusuraSettimanale INT NOT NULL DEFAULT (0),
    RagioneSociale1 NVARCHAR(100) NOT NULL DEFAULT (''),
    IndirizzoSede NVARCHAR(100) NULL,
    CAPSede NVARCHAR(10) NULL,
    CittaSede NVARCHAR(100) NULL,
    ProvinciaSede NVARCHAR(5) NULL,
    IDNazioneSede INT NOT NULL DEFAULT (-1),
    PartitaIVA NVARCHAR(20) NULL,
    CodiceFiscale NVARCHAR(20) NULL,
    CAPAttivita NVARCHAR(10) NULL,
    IndirizzoAttivita NVARCHAR(100) NULL,
    ProvinciaAttivita NVARCHAR(5) NULL,
    CittaAttivita NVARCHAR(100) NULL,
    IDNazioneAttivita INT NOT NULL DEFAULT (-1),
    Descrizione NVARCHAR(100) NOT NULL DEFAULT (''),
    TPVariazioniCodVersione INT NOT NULL DEFAULT (0),
    CodModelloCasse SMALLINT NOT NULL DEFAULT (3),
    CodModelloBilance SMALLINT NOT NULL DEFAULT (0),
    CodModelloEtichette SMALLINT NOT NULL DEFAULT (0),
    IndirizzoEMail NVARCHAR(255) NULL,
    FLMagEsterno BIT NOT NULL DEFAULT (0),
    FLDeposito BIT NOT NULL DEFAULT (0),
    ECommDataInvioVariazioni DATETIME NOT NULL DEFAULT ('19000101'),
    ECommDataRicezioneOrdini DATETIME NOT NULL DEFAULT ('19000101'),
    FatturaPA_FLAbilitaExport BIT NOT NULL DEFAULT (0),
    FatturaPA_IDNazione INT NOT NULL DEFAULT (-1),
    FatturaPA_Codice NVARCHAR(7) NOT NULL DEFAULT (''),
    FatturaPA_CodRegimeFiscale INT NOT NULL DEFAULT (0),
    RagioneSociale2 NVARCHAR(100) NULL,
    DataAttivazione DATETIME NOT NULL DEFAULT ('19000101'),
    DataDisattivazione DATETIME NOT NULL DEFAULT ('20501231'),
    FLCorrispettiviVentilazioneIVA BIT NOT NULL DEFAULT (0),
    FLAbilitaInsDocVend BIT NOT NULL DEFAULT (0),
    FatturaPA_ProgressivoInvio INT NOT NULL DEFAULT (0),
    UltimaDataImportDocVend DATETIME NOT NULL DEFAULT ('19000101'),
    TimeStampCol ROWVERSION
)
GO
CREATE TABLE ClusterPrezzi (
    IDClusterPrezzi INT IDENTITY(1,1) NOT NULL PRIMARY KEY,
    Codice NVARCHAR(20) NOT NULL DEFAULT (''),
    Descrizione NVARCHAR(100) NOT NULL DEFAULT (''),
    FLDefault BIT NOT NULL DEFAULT (0),
    TimeStampCol ROWVERSION
)
GO
CREATE TABLE Etichetta_Layout (
    IDLayoutEtichetta INT IDENTITY(1,1) NOT NULL PRIMARY KEY,
    Codice NVARCHAR(20) NOT NULL DEFAULT (''),
    CodTipo INT NOT NULL DEFAULT (0),
    Descrizione NVARCHAR(100) NOT NULL DEFAULT (''),
    FileLayout NVARCHAR(260) NULL,
    FLDefault BIT NOT NULL DEFAULT (0),
    TimeStampCol ROWVERSION
)
GO
CREATE TABLE RegistratoreCassa (
    IDRegCassa INT IDENTITY(1,1) NOT NULL PRIMARY KEY,
    IDPV INT NOT NULL DEFAULT (-1),
    Codice NVARCHAR(20) NOT NULL DEFAULT (''),
    Descrizione NVARCHAR(100) NOT NULL DEFAULT (''),
    CodModelloPrinter INT NOT NULL DEFAULT (1),
    CodSottoModelloPrinter SMALLINT NOT NULL DEFAULT (-1),
    FP_ComPort NVARCHAR(20) NULL,
    FP_BaudRate INT NOT NULL DEFAULT (9600),
    FP_DataBits TINYINT NOT NULL DEFAULT (8),
    FP_Parity TINYINT NOT NULL DEFAULT (0),
    FP_StopBits TINYINT NOT NULL DEFAULT (1),
    FP_NumTransOnStart BIT NOT NULL DEFAULT (0),
    TPTouch_PathCartellaDati NVARCHAR(260) NULL,
    TPTouch_RemoteCmdAddress NVARCHAR(100) NULL,
    TPTouch_RemoteCmdPort INT NOT NULL DEFAULT (0),
    FP_DeviceName NVARCHAR(100) NULL,
    TimeStampCol ROWVERSION
)
GO
CREATE TABLE RegistratoreCassa_Operatore (
    IDOperatoreRegCassa INT IDENTITY(1,1) NOT NULL PRIMARY KEY,
    IDPV INT NOT NULL DEFAULT (-1),
    FLAbilitato BIT NOT NULL DEFAULT (1),
    Codice NVARCHAR(10) NOT NULL DEFAULT (''),
    Password NVARCHAR(200) NULL,
    Descrizione NVARCHAR(100) NOT NULL DEFAULT (''),
    CodAbilitazioni BIGINT NOT NULL DEFAULT (0),
    CodRapporti BIGINT NOT NULL DEFAULT (0),
    PrelievoMax DECIMAL(12,2) NOT NULL DEFAULT (0),
    PrelievoMin DECIMAL(12,2) NOT NULL DEFAULT (0),
    VersamentoMax DECIMAL(12,2) NOT NULL DEFAULT (0),
    VersamentoMin DECIMAL(12,2) NOT NULL DEFAULT (0),
    ResoMax DECIMAL(12,2) NOT NULL DEFAULT (0),
    ResoMin DECIMAL(12,2) NOT NULL DEFAULT (0),
    Nota NVARCHAR(MAX) NULL,
    TimeStampCol ROWVERSION
)
GO
CREATE TABLE RegistratoreCassa_Tender (
    IDTenderRegCassa INT IDENTITY(1,1) NOT NULL PRIMARY KEY,
    IDPV INT NOT NULL DEFAULT (-1),
    Codice NVARCHAR(20) NOT NULL DEFAULT (''),
    Descrizione NVARCHAR(100) NOT NULL DEFAULT (''),
    FLContanti BIT NOT NULL DEFAULT (0),
    Nota NVARCHAR(MAX) NULL,
    TimeStampCol ROWVERSION
)
GO
CREATE TABLE RegistratoreCassa_EOD (
    IDRegCassaEOD BIGINT IDENTITY(1,1) NOT NULL PRIMARY KEY,
    IDRegCassa INT NOT NULL DEFAULT (-1),
    NumChiusura INT NOT NULL DEFAULT (0),
    Data DATETIME NOT NULL,
    Corrispettivo DECIMAL(19,4) NOT NULL DEFAULT (0),
    Progressivo DECIMAL(19,4) NOT NULL DEFAULT (0),
    ValAnnulli DECIMAL(19,4) NOT NULL DEFAULT (0),
    ValResi DECIMAL(19,4) NOT NULL DEFAULT (0),
    ValSconti DECIMAL(19,4) NOT NULL DEFAULT (0),
    NumTransAbortite SMALLINT NOT NULL DEFAULT (0),
    ValTransAbortite DECIMAL(19,4) NOT NULL DEFAULT (0),
    CodStatoTrasm SMALLINT NOT NULL DEFAULT (0),
    IDTrasm BIGINT NOT NULL DEFAULT (-1),
    FLEsportato BIT NOT NULL DEFAULT (0),
    TimeStampCol ROWVERSION
)
GO
CREATE TABLE RegistratoreCassa_RiepilogoIVA (
    IDRegCassaRiepilogoIVA BIGINT IDENTITY(1,1) NOT NULL PRIMARY KEY,
    IDRegCassaEOD BIGINT NOT NULL,
    Aliquota DECIMAL(5,2) NOT NULL DEFAULT (0),
    Imponibile DECIMAL(19,4) NOT NULL DEFAULT (0),
    Imposta DECIMAL(19,4) NOT NULL DEFAULT (0),
    Totale DECIMAL(19,4) NOT NULL DEFAULT (0),
    FLEsportato BIT NOT NULL DEFAULT (0),
    TimeStampCol ROWVERSION
)
GO
CREATE TABLE InfoCtrlIncasso (
    IDInfoCtrlIncasso BIGINT IDENTITY(1,1) NOT NULL PRIMARY KEY,
    IDPV INT NOT NULL DEFAULT (-1),
    IDRegCassa INT NOT NULL DEFAULT (-1),
    Data DATETIME NOT NULL,
    Corrispettivo DECIMAL(19,4) NOT NULL DEFAULT (0),
    VersamentiBanca DECIMAL(19,4) NOT NULL DEFAULT (0),
    UsciteCassa DECIMAL(19,4) NOT NULL DEFAULT (0),
    FLInfoVerificate BIT NOT NULL DEFAULT (0),
    LogModifiche NVARCHAR(MAX) NULL,
    Nota NVARCHAR(MAX) NULL,
    TimeStampCol ROWVERSION
)
GO
CREATE TABLE InfoCtrlIncasso_AliquotaIVA (
    IDInfoCtrlIncasso BIGINT NOT NULL,
    Aliquota DECIMAL(5,2) NOT NULL,
    Importo DECIMAL(19,4) NOT NULL DEFAULT (0),
    Nota NVARCHAR(MAX) NULL,
    TimeStampCol ROWVERSION,
    CONSTRAINT PK_InfoCtrlIncasso_AliquotaIVA PRIMARY KEY (IDInfoCtrlIncasso, Aliquota)
)
GO
CREATE TABLE InfoCtrlIncasso_CricuitoCashless (
    IDInfoCtrlIncasso BIGINT NOT NULL,
    IDCircuitoCassless INT NOT NULL,
    Importo DECIMAL(19,4) NOT NULL DEFAULT (0),
    Nota NVARCHAR(MAX) NULL,
    TimeStampCol ROWVERSION,
    CONSTRAINT PK_InfoCtrlIncasso_CricuitoCashless PRIMARY KEY (IDInfoCtrlIncasso, IDCircuitoCassless)
)
GO
CREATE TABLE PuntoVendita_Calendario (
    IDPV INT NOT NULL,
    Data DATETIME NOT NULL,
    FLGiornoChiusura BIT NOT NULL DEFAULT (0),
    FLDCPresente BIT NOT NULL DEFAULT (0),
    FLDCInfoIVAPresenti BIT NOT NULL DEFAULT (0),
    FLDCImportato BIT NULL,
    CodStato TINYINT NOT NULL DEFAULT (0),
    CONSTRAINT PK_PuntoVendita_Calendario PRIMARY KEY (IDPV, Data)
)
GO
CREATE TABLE HoReCa_Reparto (
    IDHoReCaReparto INT IDENTITY(1,1) NOT NULL PRIMARY KEY,
    IDPV INT NOT NULL DEFAULT (-1),
    Codice NVARCHAR(20) NOT NULL DEFAULT (''),
    Descrizione NVARCHAR(100) NOT NULL DEFAULT (''),
    FLLotterie BIT NOT NULL DEFAULT (0),
    FLBanco BIT NOT NULL DEFAULT (0),
    FLTavoli BIT NOT NULL DEFAULT (0),
    FLProfiloTerm1 BIT NOT NULL DEFAULT (0),
    FLProfiloTerm2 BIT NOT NULL DEFAULT (0),
    FLProfiloTerm3 BIT NOT NULL DEFAULT (0),
    IDAliquotaIVAVendita INT NOT NULL DEFAULT (-1),
    IDAliquotaIVAMescita INT NOT NULL DEFAULT (-1),
    TastoCodDimensione SMALLINT NOT NULL DEFAULT (2),
    TastoColoreSfondo INT NOT NULL DEFAULT (16777215),
    TastoColoreCarattere INT NOT NULL DEFAULT (0),
    TastoFontFLPredefinito BIT NOT NULL DEFAULT (1),
    TastoFontSize TINYINT NOT NULL DEFAULT (8),
    TastoFontName NVARCHAR(50) NOT NULL DEFAULT ('Arial'),
    TastoFontFLGrassetto BIT NOT NULL DEFAULT (1),
    TimeStampCol ROWVERSION
)
GO
CREATE TABLE HoReCa_CentroPreparazione (
    IDHoReCaCentroPrep INT IDENTITY(1,1) NOT NULL PRIMARY KEY,
    IDPV INT NOT NULL DEFAULT (-1),
    Codice NVARCHAR(20) NOT NULL DEFAULT (''),
    Descrizione NVARCHAR(100) NOT NULL DEFAULT (''),
    TimeStampCol ROWVERSION
)
GO
CREATE TABLE MagazzinoProduzione (
    IDMagProd INT IDENTITY(1,1) NOT NULL PRIMARY KEY,
    IDPV INT NOT NULL DEFAULT (-1),
    Codice NVARCHAR(20) NOT NULL DEFAULT (''),
    Descrizione NVARCHAR(100) NOT NULL DEFAULT (''),
    TimeStampCol ROWVERSION
)
GO
CREATE TABLE OperatoreProduzione (
    IDOperatoreProd INT IDENTITY(1,1) NOT NULL PRIMARY KEY,
    IDPV INT NOT NULL DEFAULT (-1),
    Codice NVARCHAR(20) NOT NULL DEFAULT (''),
    Descrizione NVARCHAR(100) NOT NULL DEFAULT (''),
    CostoOrario DECIMAL(19,4) NOT NULL DEFAULT (0),
    FLAttivo BIT NOT NULL DEFAULT (1),
    TimeStampCol ROWVERSION
)
GO
CREATE TABLE RepartoProduzione (
    IDRepProd INT IDENTITY(1,1) NOT NULL PRIMARY KEY,
    IDPV INT NOT NULL DEFAULT (-1),
    Codice NVARCHAR(20) NOT NULL DEFAULT (''),
    Descrizione NVARCHAR(100) NOT NULL DEFAULT (''),
    TimeStampCol ROWVERSION
)
GO
CREATE TABLE ComponenteDistintaBase (
    IDCompDistintaBase INT IDENTITY(1,1) NOT NULL PRIMARY KEY,
    CodTipo SMALLINT NOT NULL DEFAULT (1),
    Codice NVARCHAR(20) NOT NULL DEFAULT (''),
    Descrizione NVARCHAR(100) NOT NULL DEFAULT (''),
    CodTipoUtilizzo INT NOT NULL DEFAULT (1),
    PercScarto DECIMAL(9,4) NOT NULL DEFAULT (0),
    TimeStampCol ROWVERSION
)
GO
CREATE TABLE ComponenteMagazzinoProduzione_DiffInv (
    IDDiffInv INT IDENTITY(1,1) NOT NULL PRIMARY KEY,
    IDCompDistintaBase INT NOT NULL,
    IDMagProd INT NOT NULL,
    IDUnitaMisura INT NOT NULL DEFAULT (-1),
    Data DATETIME NOT NULL,
    QtaDiffInv DECIMAL(18,3) NOT NULL DEFAULT (0)
)
GO
CREATE TABLE ImpExcelTestata (
    IDImpExcelTestata INT IDENTITY(1,1) NOT NULL PRIMARY KEY,
    CodTipo SMALLINT NOT NULL DEFAULT (0),
    Descrizione NVARCHAR(100) NOT NULL DEFAULT (''),
    FullFileName NVARCHAR(260) NULL,
    FLRigaTestata BIT NOT NULL DEFAULT (0),
    OffSetRighe SMALLINT NOT NULL DEFAULT (0),
    NomeFoglio NVARCHAR(100) NULL,
    IDClusterPrezzi INT NOT NULL DEFAULT (-1),
    IDFornitore INT NOT NULL DEFAULT (-1),
    IDReparto INT NOT NULL DEFAULT (-1),
    IDCategoria INT NOT NULL DEFAULT (-1),
    IDClasse INT NOT NULL DEFAULT (-1),
    IDAliquotaIVA INT NOT NULL DEFAULT (-1),
    IDUnitaMisuraAcq INT NOT NULL DEFAULT (-1),
    FLSelFile BIT NOT NULL DEFAULT (0),
    FLAzzeraOrdinabilita BIT NOT NULL DEFAULT (0),
    FLChiediDateValidita BIT NOT NULL DEFAULT (0),
    FLImportaDescArtForn BIT NOT NULL DEFAULT (0),
    FLUsaPrimoFoglio BIT NOT NULL DEFAULT (0),
    FLUsaDescrArtForn BIT NOT NULL DEFAULT (0),
    FLUsaUnitaMisuraConf BIT NOT NULL DEFAULT (0),
    FLUsaUnitaMisuraAcq BIT NOT NULL DEFAULT (0),
    FLUsaAlberoMerceologico BIT NOT NULL DEFAULT (0),
    FLUsaPrezzoVendConsigliato BIT NOT NULL DEFAULT (0),
    FLSpostaCodiciCassa BIT NOT NULL DEFAULT (0),
    FLSpostaCodiciArtForn BIT NOT NULL DEFAULT (0),
    DecArrotondamento TINYINT NOT NULL DEFAULT (3),
    Nota NVARCHAR(MAX) NULL,
    TimeStampCol ROWVERSION
)
GO
CREATE TABLE ImpExcelMapColonna (
    IDImpExcelTestata INT NOT NULL,
    CodColonna NVARCHAR(10) NOT NULL,
    NomeColonna NVARCHAR(100) NULL,
    NumColonna SMALLINT NOT NULL DEFAULT (0),
    CodInfoAnagExcel NVARCHAR(3) NOT NULL DEFAULT (''),
    TimeStampCol ROWVERSION,
    CONSTRAINT PK_ImpExcelMapColonna PRIMARY KEY (IDImpExcelTestata, CodColonna)
)
GO
CREATE TABLE ImpExcelAnagInfo (
    Codice NVARCHAR(3) NOT NULL,
    CodTipo SMALLINT NOT NULL,
    Descrizione NVARCHAR(100) NOT NULL DEFAULT (''),
    InfoAggiuntive NVARCHAR(255) NULL,
    GridIndex INT NOT NULL DEFAULT (0),
    GridColWidth INT NOT NULL DEFAULT (0),
    FLObbligatoria BIT NOT NULL DEFAULT (0),
    FLNumerico BIT NOT NULL DEFAULT (0),
    FLNumericoPositivo BIT NOT NULL DEFAULT (0),
    Enumerato NVARCHAR(255) NULL,
    CONSTRAINT PK_ImpExcelAnagInfo PRIMARY KEY (CodTipo, Codice)
)
GO
CREATE VIEW viewFornitore_PuntoVendita AS
SELECT fp.*, f.Codice AS CodForn, f.Descrizione AS DescrForn, f.CodPriorita AS CodPrioritaForn, f.CodTipoFileOrdini, f.PathFileOrdini, f.FileOrdini,
    pv.Codice AS CodPV, pv.Descrizione AS DescrPV,
    CASE fp.CodTipoTrasmOrdine WHEN 0 THEN 'Solo esportazione' WHEN 1 THEN 'E-mail' WHEN 2 THEN 'FTP' ELSE '' END AS DescrTipoTrasmOrdine
FROM Fornitore_PuntoVendita fp LEFT JOIN Fornitore f ON f.IDFornitore = fp.IDFornitore LEFT JOIN PuntoVendita pv ON pv.IDPV = fp.IDPV
GO
CREATE VIEW viewClienteFatturazione_Destinazioni AS
SELECT d.*, CONCAT(d.CAP, ' ', d.Citta, ' (', d.SiglaProv, ')') AS Localita,
    CONCAT(d.Indirizzo, ' - ', d.CAP, ' ', d.Citta, ' (', d.SiglaProv, ')') AS IndirizzoCompleto
FROM ClienteFatturazione_Destinazioni d
GO
CREATE VIEW viewClienteFatturazione_SchemaPagamento AS
SELECT s.*, CASE s.CodTipoPagamento WHEN 1 THEN 'Contanti' WHEN 2 THEN 'RiBa' WHEN 3 THEN 'Assegno' WHEN 4 THEN 'Bonifico' WHEN 5 THEN 'RID' ELSE '' END AS DescrTipoPagamento FROM ClienteFatturazione_SchemaPagamento s
GO
CREATE VIEW viewFornitore_SchemaPagamenti AS
SELECT s.*, CASE s.CodTipoPagamento WHEN 1 THEN 'Contanti' WHEN 2 THEN 'RiBa' WHEN 3 THEN 'Assegno' WHEN 4 THEN 'Bonifico' WHEN 5 THEN 'RID' ELSE '' END AS DescrTipoPagamento FROM Fornitore_SchemaPagamenti s
GO
CREATE VIEW viewClienteFatturazione_SchemaPagamento_Rata AS
SELECT r.* FROM ClienteFatturazione_SchemaPagamento_Rata r
GO
CREATE VIEW viewFornitore_SchemaPagamenti_Rata AS
SELECT r.* FROM Fornitore_SchemaPagamenti_Rata r
GO
CREATE VIEW viewClienteFatturazione_ScadenzarioPagamenti AS
SELECT s.*, CASE sp.CodTipoPagamento WHEN 1 THEN 'Contanti' WHEN 2 THEN 'RiBa' WHEN 3 THEN 'Assegno' WHEN 4 THEN 'Bonifico' WHEN 5 THEN 'RID' ELSE '' END AS DescrTipoPagamento, pv.Codice AS CodPV, pv.Descrizione AS DescrPV, pt.RagioneSociale AS DescrClienteFatt, pt.Codice AS CodClienteFatt,
    ISNULL((SELECT SUM(ps.Importo) FROM ClienteFatturazione_PagamentiScadenze ps WHERE ps.IDScadenzaPagClienteFatt = s.IDScadenzaPagClienteFatt), 0) AS ImportoPagato,
    s.Importo - ISNULL((SELECT SUM(ps.Importo) FROM ClienteFatturazione_PagamentiScadenze ps WHERE ps.IDScadenzaPagClienteFatt = s.IDScadenzaPagClienteFatt), 0) AS ImportoPagare,
    CASE WHEN s.Importo - ISNULL((SELECT SUM(ps.Importo) FROM ClienteFatturazione_PagamentiScadenze ps WHERE ps.IDScadenzaPagClienteFatt = s.IDScadenzaPagClienteFatt), 0) <= 0 THEN 1 ELSE 0 END AS FLPagata
FROM ClienteFatturazione_ScadenzarioPagamenti s LEFT JOIN ClienteFatturazione_SchemaPagamento_Rata r ON r.IDSchemaPagClienteFattRata = s.IDSchemaPagClienteFattRata LEFT JOIN ClienteFatturazione_SchemaPagamento sp ON sp.IDSchemaPagClienteFatt = r.IDSchemaPagClienteFatt
    LEFT JOIN PuntoVendita pv ON pv.IDPV = s.IDPV LEFT JOIN ClienteFatturazione pt ON pt.IDClienteFatt = s.IDClienteFatt
GO
CREATE VIEW viewClienteFatturazione_ScadenzarioPagamenti_Testata AS
SELECT IDClienteFatt, Data, DescrTipoPagamento, SUM(Importo) AS Importo, SUM(ImportoPagato) AS ImportoPagato, SUM(ImportoPagare) AS ImportoPagare, MIN(FLPagata) AS FLPagata
FROM viewClienteFatturazione_ScadenzarioPagamenti GROUP BY IDClienteFatt, Data, DescrTipoPagamento
GO
CREATE VIEW viewClienteFatturazione_Pagamenti AS
SELECT p.*, CASE p.CodTipo WHEN 1 THEN 'Contanti' WHEN 2 THEN 'RiBa' WHEN 3 THEN 'Assegno' WHEN 4 THEN 'Bonifico' WHEN 5 THEN 'RID' ELSE '' END AS DescrTipo, cc.Descrizione AS DescrContoCorrente, pt.Codice AS CodClienteFatt, pt.RagioneSociale AS RagioneSociale,
    ISNULL((SELECT SUM(ps.Importo) FROM ClienteFatturazione_PagamentiScadenze ps WHERE ps.IDPagamentoClienteFatt = p.IDPagamentoClienteFatt), 0) AS Importo,
    (SELECT STRING_AGG(CAST(ps.IDScadenzaPagClienteFatt AS NVARCHAR(20)), ',') FROM ClienteFatturazione_PagamentiScadenze ps WHERE ps.IDPagamentoClienteFatt = p.IDPagamentoClienteFatt) AS IDsScadenzePagamento
FROM ClienteFatturazione_Pagamenti p LEFT JOIN ContoCorrente cc ON cc.IDContoCorrente = p.IDContoCorrente LEFT JOIN ClienteFatturazione pt ON pt.IDClienteFatt = p.IDClienteFatt
GO
CREATE VIEW viewClienteFatturazione_PagamentiScadenze AS
SELECT ps.*, s.Data AS DataScadenza, s.Importo AS ImportoScadenza, s.IDPV, pv.Descrizione AS DescrPV
FROM ClienteFatturazione_PagamentiScadenze ps LEFT JOIN ClienteFatturazione_ScadenzarioPagamenti s ON s.IDScadenzaPagClienteFatt = ps.IDScadenzaPagClienteFatt LEFT JOIN PuntoVendita pv ON pv.IDPV = s.IDPV
GO
CREATE VIEW viewFornitore_ScadenzarioPagamenti AS
SELECT s.*, CASE sp.CodTipoPagamento WHEN 1 THEN 'Contanti' WHEN 2 THEN 'RiBa' WHEN 3 THEN 'Assegno' WHEN 4 THEN 'Bonifico' WHEN 5 THEN 'RID' ELSE '' END AS DescrTipoPagamento, pv.Codice AS CodPV, pv.Descrizione AS DescrPV, pt.Descrizione AS DescrFornitore, pt.Codice AS CodForn,
    ISNULL((SELECT SUM(ps.Importo) FROM Fornitore_PagamentiScadenze ps WHERE ps.IDScadenzaPagForn = s.IDScadenzaPagForn), 0) AS ImportoPagato,
    s.Importo - ISNULL((SELECT SUM(ps.Importo) FROM Fornitore_PagamentiScadenze ps WHERE ps.IDScadenzaPagForn = s.IDScadenzaPagForn), 0) AS ImportoPagare,
    CASE WHEN s.Importo - ISNULL((SELECT SUM(ps.Importo) FROM Fornitore_PagamentiScadenze ps WHERE ps.IDScadenzaPagForn = s.IDScadenzaPagForn), 0) <= 0 THEN 1 ELSE 0 END AS FLPagata
FROM Fornitore_ScadenzarioPagamenti s LEFT JOIN Fornitore_SchemaPagamenti_Rata r ON r.IDSchemaPagFornRata = s.IDSchemaPagFornRata LEFT JOIN Fornitore_SchemaPagamenti sp ON sp.IDSchemaPagForn = r.IDSchemaPagForn
    LEFT JOIN PuntoVendita pv ON pv.IDPV = s.IDPV LEFT JOIN Fornitore pt ON pt.IDFornitore = s.IDFornitore
GO
CREATE VIEW viewFornitore_ScadenzarioPagamenti_Testata AS
SELECT IDFornitore, Data, DescrTipoPagamento, SUM(Importo) AS Importo, SUM(ImportoPagato) AS ImportoPagato, SUM(ImportoPagare) AS ImportoPagare, MIN(FLPagata) AS FLPagata
FROM viewFornitore_ScadenzarioPagamenti GROUP BY IDFornitore, Data, DescrTipoPagamento
GO
CREATE VIEW viewFornitore_Pagamenti AS
SELECT p.*, CASE p.CodTipo WHEN 1 THEN 'Contanti' WHEN 2 THEN 'RiBa' WHEN 3 THEN 'Assegno' WHEN 4 THEN 'Bonifico' WHEN 5 THEN 'RID' ELSE '' END AS DescrTipo, cc.Descrizione AS DescrContoCorrente, pt.Codice AS CodForn, pt.Descrizione AS DescrForn,
    ISNULL((SELECT SUM(ps.Importo) FROM Fornitore_PagamentiScadenze ps WHERE ps.IDPagamentoForn = p.IDPagamentoForn), 0) AS Importo,
    (SELECT STRING_AGG(CAST(ps.IDScadenzaPagForn AS NVARCHAR(20)), ',') FROM Fornitore_PagamentiScadenze ps WHERE ps.IDPagamentoForn = p.IDPagamentoForn) AS IDsScadenzePagamento
FROM Fornitore_Pagamenti p LEFT JOIN ContoCorrente cc ON cc.IDContoCorrente = p.IDContoCorrente LEFT JOIN Fornitore pt ON pt.IDFornitore = p.IDFornitore
GO
CREATE VIEW viewFornitore_PagamentiScadenze AS
SELECT ps.*, s.Data AS DataScadenza, s.Importo AS ImportoScadenza, s.IDPV, pv.Descrizione AS DescrPV
FROM Fornitore_PagamentiScadenze ps LEFT JOIN Fornitore_ScadenzarioPagamenti s ON s.IDScadenzaPagForn = ps.IDScadenzaPagForn LEFT JOIN PuntoVendita pv ON pv.IDPV = s.IDPV
GO
CREATE VIEW viewFornitore AS
SELECT f.*, CASE WHEN EXISTS (SELECT 1 FROM viewFornitore_ScadenzarioPagamenti s WHERE s.IDFornitore = f.IDFornitore AND s.FLPagata = 0) THEN 1 ELSE 0 END AS FLScadenzePagamentoAperte
FROM Fornitore f
GO
CREATE VIEW viewClienteFatturazione AS
SELECT c.*, n.Sigla AS SiglaNazione, nf.Sigla AS FatturaPA_SiglaNazione, RTRIM(CONCAT(c.RagioneSociale, ' ', c.Cognome)) AS Nominativo,
    CASE WHEN EXISTS (SELECT 1 FROM viewClienteFatturazione_ScadenzarioPagamenti s WHERE s.IDClienteFatt = c.IDClienteFatt AND s.FLPagata = 0) THEN 1 ELSE 0 END AS FLScadenzePagamentoAperte
FROM ClienteFatturazione c LEFT JOIN Nazione n ON n.IDNazione = c.IDNazione LEFT JOIN Nazione nf ON nf.IDNazione = c.FatturaPA_IDNazione
GO
CREATE VIEW viewPuntoVendita AS
SELECT pv.IDPV, ISNULL(pv.IDClusterPrezzi, -1) AS IDClusterPrezzi, pv.Codice, pv.CodChiusuraSettimanale, pv.Descrizione, pv.RagioneSociale1, pv.RagioneSociale2,
    pv.IndirizzoSede, pv.CAPSede, pv.CittaSede, pv.ProvinciaSede, pv.IDNazioneSede, pv.PartitaIVA, pv.CodiceFiscale, pv.CAPAttivita, pv.IndirizzoAttivita,
    pv.ProvinciaAttivita, pv.CittaAttivita, pv.IDNazioneAttivita, pv.TPVariazioniCodVersione, pv.CodModelloCasse, pv.CodModelloBilance, pv.CodModelloEtichette,
    pv.DataAttivazione, pv.DataDisattivazione, pv.IndirizzoEMail, pv.FLMagEsterno, pv.FLDeposito, pv.ECommDataInvioVariazioni, pv.ECommDataRicezioneOrdini,
    pv.FatturaPA_FLAbilitaExport, pv.FatturaPA_IDNazione, pv.FatturaPA_Codice, pv.FatturaPA_CodRegimeFiscale, pv.FatturaPA_ProgressivoInvio,
    pv.FLCorrispettiviVentilazioneIVA, pv.TimeStampCol,
    CASE pv.CodModelloCasse WHEN 1 THEN 'NetPos' WHEN 2 THEN 'Orange' WHEN 3 THEN 'System' WHEN 4 THEN 'Wincor UGalaxy' WHEN 5 THEN 'CavalieriDelTAU' WHEN 6 THEN 'IlConto'
        WHEN 7 THEN 'SystemSQLite' WHEN 997 THEN 'TPPosWS' WHEN 998 THEN 'TPTouch' WHEN 999 THEN 'TPVariazioni' ELSE '' END AS DescrModelloCasse,
    CASE pv.CodModelloBilance WHEN 0 THEN 'Nessuno' WHEN 1 THEN 'Mettler WinShop' WHEN 2 THEN 'Omega' WHEN 3 THEN 'Bizerba WinSWGX' WHEN 4 THEN 'Zenith' ELSE '' END AS DescrModelloBilance,
    cp.Descrizione AS DescrClusterPrezzi, ns.Sigla AS SiglaNazioneSede, nf.Sigla AS FatturaPA_SiglaNazione
FROM PuntoVendita pv LEFT JOIN ClusterPrezzi cp ON cp.IDClusterPrezzi = pv.IDClusterPrezzi
    LEFT JOIN Nazione ns ON ns.IDNazione = pv.IDNazioneSede LEFT JOIN Nazione nf ON nf.IDNazione = pv.FatturaPA_IDNazione
GO
CREATE VIEW viewEtichetta_Layout AS
SELECT l.*, CASE WHEN l.CodTipo < 10 THEN 'Cartacea' ELSE 'Elettronica' END AS DescrTipo FROM Etichetta_Layout l
GO
CREATE VIEW viewRegistratoreCassa AS
SELECT rc.*, pv.Codice AS CodPV, pv.Descrizione AS DescrPV, ISNULL(pv.IDClusterPrezzi, -1) AS IDClusterPrezzi,
    CASE rc.CodModelloPrinter WHEN 0 THEN 'Nessuno' WHEN 1 THEN 'DitronZip' WHEN 2 THEN 'CustomTike' WHEN 3 THEN 'RCH MultiDrive' WHEN 4 THEN 'FASY XONXOF'
        WHEN 5 THEN 'CustomSE' WHEN 9999 THEN 'Virtuale' ELSE '' END AS DescrModelloPrinter
FROM RegistratoreCassa rc LEFT JOIN PuntoVendita pv ON pv.IDPV = rc.IDPV
GO
CREATE VIEW viewRegistratoreCassa_Operatore AS
SELECT o.*, pv.Codice AS CodPV, pv.Descrizione AS DescrPV FROM RegistratoreCassa_Operatore o LEFT JOIN PuntoVendita pv ON pv.IDPV = o.IDPV
GO
CREATE VIEW viewRegistratoreCassa_EOD AS
SELECT e.*, rc.IDPV, pv.Codice AS CodPV, rc.Codice AS CodRegCassa,
    CASE e.CodStatoTrasm WHEN 1 THEN 'Trasmesso' WHEN 2 THEN 'Non trasmesso' WHEN 3 THEN 'Trasmesso senza risposta' ELSE '' END AS DescrStatoTrasm
FROM RegistratoreCassa_EOD e LEFT JOIN RegistratoreCassa rc ON rc.IDRegCassa = e.IDRegCassa LEFT JOIN PuntoVendita pv ON pv.IDPV = rc.IDPV
GO
CREATE VIEW viewRegistratoreCassa_RiepilogoIVA AS
SELECT r.*, rc.IDPV, pv.Codice AS CodPV, rc.Codice AS CodRegCassa, e.NumChiusura, e.Data
FROM RegistratoreCassa_RiepilogoIVA r LEFT JOIN RegistratoreCassa_EOD e ON e.IDRegCassaEOD = r.IDRegCassaEOD
    LEFT JOIN RegistratoreCassa rc ON rc.IDRegCassa = e.IDRegCassa LEFT JOIN PuntoVendita pv ON pv.IDPV = rc.IDPV
GO
CREATE VIEW viewInfoCtrlIncasso AS
SELECT i.*, pv.Codice AS CodPV, pv.Descrizione AS DescrPV, rc.Codice AS CodRegCassa, rc.Descrizione AS DescrRegCassa
FROM InfoCtrlIncasso i LEFT JOIN PuntoVendita pv ON pv.IDPV = i.IDPV LEFT JOIN RegistratoreCassa rc ON rc.IDRegCassa = i.IDRegCassa
GO
CREATE VIEW viewInfoCtrlIncasso_AliquotaIVA AS
SELECT a.*, i.Data FROM InfoCtrlIncasso_AliquotaIVA a LEFT JOIN InfoCtrlIncasso i ON i.IDInfoCtrlIncasso = a.IDInfoCtrlIncasso
GO
CREATE VIEW viewInfoCtrlIncasso_CricuitoCashless AS
SELECT c.*, cc.Descrizione AS DescrCircuitoCashless
FROM InfoCtrlIncasso_CricuitoCashless c LEFT JOIN CircuitoCashless cc ON cc.IDCircuitoCashless = c.IDCircuitoCassless
GO
CREATE VIEW viewHoReCa_Reparto AS
SELECT h.*, av.Codice AS CodAliquotaIVAVendita, av.Aliquota AS AliquotaIVAVendita, am.Codice AS CodAliquotaIVAMescita, am.Aliquota AS AliquotaIVAMescita,
    pv.Codice AS CodPV, pv.Descrizione AS DescrPV
FROM HoReCa_Reparto h LEFT JOIN AliquotaIVA av ON av.IDAliquotaIVA = h.IDAliquotaIVAVendita LEFT JOIN AliquotaIVA am ON am.IDAliquotaIVA = h.IDAliquotaIVAMescita
    LEFT JOIN PuntoVendita pv ON pv.IDPV = h.IDPV
GO
CREATE VIEW viewHoReCa_CentroPreparazione AS
SELECT c.*, pv.Codice AS CodPV, pv.Descrizione AS DescrPV FROM HoReCa_CentroPreparazione c LEFT JOIN PuntoVendita pv ON pv.IDPV = c.IDPV
GO
CREATE VIEW viewMagazzinoProduzione AS
SELECT m.*, pv.Codice AS CodPV, pv.Descrizione AS DescrPV FROM MagazzinoProduzione m LEFT JOIN PuntoVendita pv ON pv.IDPV = m.IDPV
GO
CREATE VIEW viewOperatoreProduzione AS
SELECT o.*, pv.Codice AS CodPV, pv.Descrizione AS DescrPV FROM OperatoreProduzione o LEFT JOIN PuntoVendita pv ON pv.IDPV = o.IDPV
GO
CREATE VIEW viewRepartoProduzione AS
SELECT r.*, pv.Codice AS CodPV, pv.Descrizione AS DescrPV FROM RepartoProduzione r LEFT JOIN PuntoVendita pv ON pv.IDPV = r.IDPV
GO
CREATE VIEW viewComponenteDistintaBase AS
SELECT c.*, CASE c.CodTipo WHEN 1 THEN 'Materia prima' WHEN 2 THEN 'Costo di produzione' ELSE '' END AS DescrTipo,
    CASE c.CodTipoUtilizzo WHEN 1 THEN 'Corpo' WHEN 2 THEN 'Misura Peso' WHEN 3 THEN 'Misura Lunghezza' WHEN 4 THEN 'Misura Volume' ELSE '' END AS DescrTipoUtilizzo,
    CASE WHEN EXISTS (SELECT 1 FROM ComponenteMagazzinoProduzione_DiffInv d WHERE d.IDCompDistintaBase = c.IDCompDistintaBase) THEN 1 ELSE 0 END AS FLUtilizzato
FROM ComponenteDistintaBase c
GO
CREATE VIEW viewImpExcelTestata AS
SELECT t.*, CASE t.CodTipo WHEN 1 THEN 'Articoli fornitore' WHEN 2 THEN 'Documenti di magazzino' ELSE '' END AS DescrTipo,
    cp.Codice AS CodClusterPrezzi, f.Codice AS CodForn, rc.Codice AS CodRepCassa, cat.Codice AS CodCategoria, cl.Codice AS CodClasse,
    um.Sigla AS SiglaUMAcq, ISNULL(a.Aliquota, -1) AS AliquotaIVA
FROM ImpExcelTestata t LEFT JOIN ClusterPrezzi cp ON cp.IDClusterPrezzi = t.IDClusterPrezzi LEFT JOIN Fornitore f ON f.IDFornitore = t.IDFornitore
    LEFT JOIN RepartiCassa rc ON rc.IDRepartoCassa = t.IDReparto LEFT JOIN Categoria cat ON cat.IDCategoria = t.IDCategoria
    LEFT JOIN Classe cl ON cl.IDClasse = t.IDClasse LEFT JOIN UnitaMisura um ON um.IDUnitaMisura = t.IDUnitaMisuraAcq
    LEFT JOIN AliquotaIVA a ON a.IDAliquotaIVA = t.IDAliquotaIVA
GO
CREATE PROCEDURE uspInsFornitore
    @CodPriorita TINYINT, @Descrizione NVARCHAR(100), @RagioneSociale NVARCHAR(100), @Codice NVARCHAR(20), @Indirizzo NVARCHAR(100), @Citta NVARCHAR(100), @CAP NVARCHAR(100), @IndirizzoMail NVARCHAR(100), @Telefono1 NVARCHAR(100), @Telefono2 NVARCHAR(100), @PartitaIVA NVARCHAR(20), @CodiceFiscale NVARCHAR(20), @CodTipoFileAnag INT, @CodTipoFileDoc INT, @CodTipoFileOrdini SMALLINT, @PathFileAnag NVARCHAR(100), @PathFileDoc NVARCHAR(100), @PathFileOrdini NVARCHAR(100), @FileAnag NVARCHAR(100), @FileDoc NVARCHAR(100), @FileOrdini NVARCHAR(100), @DataImportAnag DATETIME, @IDUnitaMisuraAcq INT, @FLPrezziCartone BIT, @FLVarArtInfo VARBINARY(MAX), @IDSchemaPagForn INT, @Referente1_Nominativo NVARCHAR(100), @Referente1_Titolo NVARCHAR(100), @Referente1_NumTelUff NVARCHAR(100), @Referente1_NumTelCell NVARCHAR(100), @Referente1_NumTelFax NVARCHAR(100), @Referente1_IndEMail NVARCHAR(100), @Referente2_Nominativo NVARCHAR(100), @Referente2_Titolo NVARCHAR(100), @Referente2_NumTelUff NVARCHAR(100), @Referente2_NumTelCell NVARCHAR(100), @Referente2_NumTelFax NVARCHAR(100), @Referente2_IndEMail NVARCHAR(100), @Referente3_Nominativo NVARCHAR(100), @Referente3_Titolo NVARCHAR(100), @Referente3_NumTelUff NVARCHAR(100), @Referente3_NumTelCell NVARCHAR(100), @Referente3_NumTelFax NVARCHAR(100), @Referente3_IndEMail NVARCHAR(100), @Referente4_Nominativo NVARCHAR(100), @Referente4_Titolo NVARCHAR(100), @Referente4_NumTelUff NVARCHAR(100), @Referente4_NumTelCell NVARCHAR(100), @Referente4_NumTelFax NVARCHAR(100), @Referente4_IndEMail NVARCHAR(100), @Referente5_Nominativo NVARCHAR(100), @Referente5_Titolo NVARCHAR(100), @Referente5_NumTelUff NVARCHAR(100), @Referente5_NumTelCell NVARCHAR(100), @Referente5_NumTelFax NVARCHAR(100), @Referente5_IndEMail NVARCHAR(100), @Nota NVARCHAR(MAX), @FLCeDi BIT, @FLDocAcqNumAuto BIT, @FLDocAcqDataMovMerceNow BIT,
    @TimeStampCol BINARY(8) OUTPUT, @IDFornitore INT OUTPUT
AS
BEGIN
    INSERT INTO Fornitore (CodPriorita, Descrizione, RagioneSociale, Codice, Indirizzo, Citta, CAP, IndirizzoMail, Telefono1, Telefono2, PartitaIVA, CodiceFiscale, CodTipoFileAnag, CodTipoFileDoc, CodTipoFileOrdini, PathFileAnag, PathFileDoc, PathFileOrdini, FileAnag, FileDoc, FileOrdini, DataImportAnag, IDUnitaMisuraAcq, FLPrezziCartone, FLVarArtInfo, IDSchemaPagForn, Referente1_Nominativo, Referente1_Titolo, Referente1_NumTelUff, Referente1_NumTelCell, Referente1_NumTelFax, Referente1_IndEMail, Referente2_Nominativo, Referente2_Titolo, Referente2_NumTelUff, Referente2_NumTelCell, Referente2_NumTelFax, Referente2_IndEMail, Referente3_Nominativo, Referente3_Titolo, Referente3_NumTelUff, Referente3_NumTelCell, Referente3_NumTelFax, Referente3_IndEMail, Referente4_Nominativo, Referente4_Titolo, Referente4_NumTelUff, Referente4_NumTelCell, Referente4_NumTelFax, Referente4_IndEMail, Referente5_Nominativo, Referente5_Titolo, Referente5_NumTelUff, Referente5_NumTelCell, Referente5_NumTelFax, Referente5_IndEMail, Nota, FLCeDi, FLDocAcqNumAuto, FLDocAcqDataMovMerceNow) VALUES (@CodPriorita, @Descrizione, @RagioneSociale, @Codice, @Indirizzo, @Citta, @CAP, @IndirizzoMail, @Telefono1, @Telefono2, @PartitaIVA, @CodiceFiscale, @CodTipoFileAnag, @CodTipoFileDoc, @CodTipoFileOrdini, @PathFileAnag, @PathFileDoc, @PathFileOrdini, @FileAnag, @FileDoc, @FileOrdini, @DataImportAnag, @IDUnitaMisuraAcq, @FLPrezziCartone, @FLVarArtInfo, @IDSchemaPagForn, @Referente1_Nominativo, @Referente1_Titolo, @Referente1_NumTelUff, @Referente1_NumTelCell, @Referente1_NumTelFax, @Referente1_IndEMail, @Referente2_Nominativo, @Referente2_Titolo, @Referente2_NumTelUff, @Referente2_NumTelCell, @Referente2_NumTelFax, @Referente2_IndEMail, @Referente3_Nominativo, @Referente3_Titolo, @Referente3_NumTelUff, @Referente3_NumTelCell, @Referente3_NumTelFax, @Referente3_IndEMail, @Referente4_Nominativo, @Referente4_Titolo, @Referente4_NumTelUff, @Referente4_NumTelCell, @Referente4_NumTelFax, @Referente4_IndEMail, @Referente5_Nominativo, @Referente5_Titolo, @Referente5_NumTelUff, @Referente5_NumTelCell, @Referente5_NumTelFax, @Referente5_IndEMail, @Nota, @FLCeDi, @FLDocAcqNumAuto, @FLDocAcqDataMovMerceNow);
    SET @IDFornitore = SCOPE_IDENTITY();
    SELECT @TimeStampCol = TimeStampCol FROM Fornitore WHERE IDFornitore = @IDFornitore;
END
GO
CREATE PROCEDURE uspUpdFornitore
    @IDFornitore INT, @CodPriorita TINYINT, @Descrizione NVARCHAR(100), @RagioneSociale NVARCHAR(100), @Codice NVARCHAR(20), @Indirizzo NVARCHAR(100), @Citta NVARCHAR(100), @CAP NVARCHAR(100), @IndirizzoMail NVARCHAR(100), @Telefono1 NVARCHAR(100), @Telefono2 NVARCHAR(100), @PartitaIVA NVARCHAR(20), @CodiceFiscale NVARCHAR(20), @CodTipoFileAnag INT, @CodTipoFileDoc INT, @CodTipoFileOrdini SMALLINT, @PathFileAnag NVARCHAR(100), @PathFileDoc NVARCHAR(100), @PathFileOrdini NVARCHAR(100), @FileAnag NVARCHAR(100), @FileDoc NVARCHAR(100), @FileOrdini NVARCHAR(100), @DataImportAnag DATETIME, @IDUnitaMisuraAcq INT, @FLPrezziCartone BIT, @FLVarArtInfo VARBINARY(MAX), @IDSchemaPagForn INT, @Referente1_Nominativo NVARCHAR(100), @Referente1_Titolo NVARCHAR(100), @Referente1_NumTelUff NVARCHAR(100), @Referente1_NumTelCell NVARCHAR(100), @Referente1_NumTelFax NVARCHAR(100), @Referente1_IndEMail NVARCHAR(100), @Referente2_Nominativo NVARCHAR(100), @Referente2_Titolo NVARCHAR(100), @Referente2_NumTelUff NVARCHAR(100), @Referente2_NumTelCell NVARCHAR(100), @Referente2_NumTelFax NVARCHAR(100), @Referente2_IndEMail NVARCHAR(100), @Referente3_Nominativo NVARCHAR(100), @Referente3_Titolo NVARCHAR(100), @Referente3_NumTelUff NVARCHAR(100), @Referente3_NumTelCell NVARCHAR(100), @Referente3_NumTelFax NVARCHAR(100), @Referente3_IndEMail NVARCHAR(100), @Referente4_Nominativo NVARCHAR(100), @Referente4_Titolo NVARCHAR(100), @Referente4_NumTelUff NVARCHAR(100), @Referente4_NumTelCell NVARCHAR(100), @Referente4_NumTelFax NVARCHAR(100), @Referente4_IndEMail NVARCHAR(100), @Referente5_Nominativo NVARCHAR(100), @Referente5_Titolo NVARCHAR(100), @Referente5_NumTelUff NVARCHAR(100), @Referente5_NumTelCell NVARCHAR(100), @Referente5_NumTelFax NVARCHAR(100), @Referente5_IndEMail NVARCHAR(100), @Nota NVARCHAR(MAX), @FLCeDi BIT, @FLDocAcqNumAuto BIT, @FLDocAcqDataMovMerceNow BIT,
    @OriginalTimeStampCol BINARY(8), @TimeStampCol BINARY(8) OUTPUT
AS
BEGIN
    UPDATE Fornitore SET CodPriorita = @CodPriorita, Descrizione = @Descrizione, RagioneSociale = @RagioneSociale, Codice = @Codice, Indirizzo = @Indirizzo, Citta = @Citta, CAP = @CAP, IndirizzoMail = @IndirizzoMail, Telefono1 = @Telefono1, Telefono2 = @Telefono2, PartitaIVA = @PartitaIVA, CodiceFiscale = @CodiceFiscale, CodTipoFileAnag = @CodTipoFileAnag, CodTipoFileDoc = @CodTipoFileDoc, CodTipoFileOrdini = @CodTipoFileOrdini, PathFileAnag = @PathFileAnag, PathFileDoc = @PathFileDoc, PathFileOrdini = @PathFileOrdini, FileAnag = @FileAnag, FileDoc = @FileDoc, FileOrdini = @FileOrdini, DataImportAnag = @DataImportAnag, IDUnitaMisuraAcq = @IDUnitaMisuraAcq, FLPrezziCartone = @FLPrezziCartone, FLVarArtInfo = @FLVarArtInfo, IDSchemaPagForn = @IDSchemaPagForn, Referente1_Nominativo = @Referente1_Nominativo, Referente1_Titolo = @Referente1_Titolo, Referente1_NumTelUff = @Referente1_NumTelUff, Referente1_NumTelCell = @Referente1_NumTelCell, Referente1_NumTelFax = @Referente1_NumTelFax, Referente1_IndEMail = @Referente1_IndEMail, Referente2_Nominativo = @Referente2_Nominativo, Referente2_Titolo = @Referente2_Titolo, Referente2_NumTelUff = @Referente2_NumTelUff, Referente2_NumTelCell = @Referente2_NumTelCell, Referente2_NumTelFax = @Referente2_NumTelFax, Referente2_IndEMail = @Referente2_IndEMail, Referente3_Nominativo = @Referente3_Nominativo, Referente3_Titolo = @Referente3_Titolo, Referente3_NumTelUff = @Referente3_NumTelUff, Referente3_NumTelCell = @Referente3_NumTelCell, Referente3_NumTelFax = @Referente3_NumTelFax, Referente3_IndEMail = @Referente3_IndEMail, Referente4_Nominativo = @Referente4_Nominativo, Referente4_Titolo = @Referente4_Titolo, Referente4_NumTelUff = @Referente4_NumTelUff, Referente4_NumTelCell = @Referente4_NumTelCell, Referente4_NumTelFax = @Referente4_NumTelFax, Referente4_IndEMail = @Referente4_IndEMail, Referente5_Nominativo = @Referente5_Nominativo, Referente5_Titolo = @Referente5_Titolo, Referente5_NumTelUff = @Referente5_NumTelUff, Referente5_NumTelCell = @Referente5_NumTelCell, Referente5_NumTelFax = @Referente5_NumTelFax, Referente5_IndEMail = @Referente5_IndEMail, Nota = @Nota, FLCeDi = @FLCeDi, FLDocAcqNumAuto = @FLDocAcqNumAuto, FLDocAcqDataMovMerceNow = @FLDocAcqDataMovMerceNow
    WHERE IDFornitore = @IDFornitore AND TimeStampCol = @OriginalTimeStampCol;
    IF @@ROWCOUNT = 0 RAISERROR('Fornitore changed or deleted by another user.', 16, 1);
    SELECT @TimeStampCol = TimeStampCol FROM Fornitore WHERE IDFornitore = @IDFornitore;
END
GO
CREATE PROCEDURE uspDelFornitore @IDFornitore INT, @TimeStampCol BINARY(8)
AS
BEGIN
    DELETE FROM Fornitore WHERE IDFornitore = @IDFornitore AND TimeStampCol = @TimeStampCol;
    IF @@ROWCOUNT = 0 RAISERROR('Fornitore changed or deleted by another user.', 16, 1);
END
GO
CREATE PROCEDURE uspInsDepositoForn
    @IDFornitore INT, @Descrizione NVARCHAR(100), @Codice NVARCHAR(20), @IDReparti NVARCHAR(500), @Nota NVARCHAR(MAX),
    @TimeStampCol BINARY(8) OUTPUT, @IDDepositoForn INT OUTPUT
AS
BEGIN
    INSERT INTO Fornitore_Depositi (IDFornitore, Descrizione, Codice, IDReparti, Nota) VALUES (@IDFornitore, @Descrizione, @Codice, @IDReparti, @Nota);
    SET @IDDepositoForn = SCOPE_IDENTITY();
    SELECT @TimeStampCol = TimeStampCol FROM Fornitore_Depositi WHERE IDDepositoForn = @IDDepositoForn;
END
GO
CREATE PROCEDURE uspUpdDepositoForn
    @IDDepositoForn INT, @IDFornitore INT, @Descrizione NVARCHAR(100), @Codice NVARCHAR(20), @IDReparti NVARCHAR(500), @Nota NVARCHAR(MAX),
    @OriginalTimeStampCol BINARY(8), @TimeStampCol BINARY(8) OUTPUT
AS
BEGIN
    UPDATE Fornitore_Depositi SET IDFornitore = @IDFornitore, Descrizione = @Descrizione, Codice = @Codice, IDReparti = @IDReparti, Nota = @Nota
    WHERE IDDepositoForn = @IDDepositoForn AND TimeStampCol = @OriginalTimeStampCol;
    IF @@ROWCOUNT = 0 RAISERROR('Fornitore_Depositi changed or deleted by another user.', 16, 1);
    SELECT @TimeStampCol = TimeStampCol FROM Fornitore_Depositi WHERE IDDepositoForn = @IDDepositoForn;
END
GO
CREATE PROCEDURE uspDelDepositoForn @IDDepositoForn INT, @TimeStampCol BINARY(8)
AS
BEGIN
    DELETE FROM Fornitore_Depositi WHERE IDDepositoForn = @IDDepositoForn AND TimeStampCol = @TimeStampCol;
    IF @@ROWCOUNT = 0 RAISERROR('Fornitore_Depositi changed or deleted by another user.', 16, 1);
END
GO
CREATE PROCEDURE uspInsFornPV
    @IDFornitore INT, @IDPV INT, @CodIDMercato NVARCHAR(20), @GiorniConsegna INT, @DocAcqCostoAggPerc DECIMAL(9,4), @DocAcqCostoAggVal DECIMAL(19,4), @DocAcqScontoPerc DECIMAL(9,4), @DocAcqScontoVal DECIMAL(19,4), @DocAcqSpeseTrasportoPerc DECIMAL(9,4), @DocAcqSpeseTrasportoVal DECIMAL(19,4), @FLOrdinePezzi BIT, @CodTipoTrasmOrdine INT, @Ordini_IndirizzoMail NVARCHAR(255), @Ordini_FTPCheckUploadSize BIT, @Ordini_FTPNumRetry TINYINT, @Ordini_FTPOverwrite BIT, @Ordini_FTPPassive BIT, @Ordini_FTPServerAddress NVARCHAR(255), @Ordini_FTPServerRoot NVARCHAR(255), @Ordini_FTPUserName NVARCHAR(255), @Ordini_FTPUserPwd NVARCHAR(255), @Ordini_FTPTimeOut SMALLINT,
    @TimeStampCol BINARY(8) OUTPUT, @IDPVForn BIGINT OUTPUT
AS
BEGIN
    INSERT INTO Fornitore_PuntoVendita (IDFornitore, IDPV, CodIDMercato, GiorniConsegna, DocAcqCostoAggPerc, DocAcqCostoAggVal, DocAcqScontoPerc, DocAcqScontoVal, DocAcqSpeseTrasportoPerc, DocAcqSpeseTrasportoVal, FLOrdinePezzi, CodTipoTrasmOrdine, Ordini_IndirizzoMail, Ordini_FTPCheckUploadSize, Ordini_FTPNumRetry, Ordini_FTPOverwrite, Ordini_FTPPassive, Ordini_FTPServerAddress, Ordini_FTPServerRoot, Ordini_FTPUserName, Ordini_FTPUserPwd, Ordini_FTPTimeOut) VALUES (@IDFornitore, @IDPV, @CodIDMercato, @GiorniConsegna, @DocAcqCostoAggPerc, @DocAcqCostoAggVal, @DocAcqScontoPerc, @DocAcqScontoVal, @DocAcqSpeseTrasportoPerc, @DocAcqSpeseTrasportoVal, @FLOrdinePezzi, @CodTipoTrasmOrdine, @Ordini_IndirizzoMail, @Ordini_FTPCheckUploadSize, @Ordini_FTPNumRetry, @Ordini_FTPOverwrite, @Ordini_FTPPassive, @Ordini_FTPServerAddress, @Ordini_FTPServerRoot, @Ordini_FTPUserName, @Ordini_FTPUserPwd, @Ordini_FTPTimeOut);
    SET @IDPVForn = SCOPE_IDENTITY();
    SELECT @TimeStampCol = TimeStampCol FROM Fornitore_PuntoVendita WHERE IDPVForn = @IDPVForn;
END
GO
CREATE PROCEDURE uspUpdFornPV
    @IDPVForn BIGINT, @IDFornitore INT, @IDPV INT, @CodIDMercato NVARCHAR(20), @GiorniConsegna INT, @DocAcqCostoAggPerc DECIMAL(9,4), @DocAcqCostoAggVal DECIMAL(19,4), @DocAcqScontoPerc DECIMAL(9,4), @DocAcqScontoVal DECIMAL(19,4), @DocAcqSpeseTrasportoPerc DECIMAL(9,4), @DocAcqSpeseTrasportoVal DECIMAL(19,4), @FLOrdinePezzi BIT, @CodTipoTrasmOrdine INT, @Ordini_IndirizzoMail NVARCHAR(255), @Ordini_FTPCheckUploadSize BIT, @Ordini_FTPNumRetry TINYINT, @Ordini_FTPOverwrite BIT, @Ordini_FTPPassive BIT, @Ordini_FTPServerAddress NVARCHAR(255), @Ordini_FTPServerRoot NVARCHAR(255), @Ordini_FTPUserName NVARCHAR(255), @Ordini_FTPUserPwd NVARCHAR(255), @Ordini_FTPTimeOut SMALLINT,
    @OriginalTimeStampCol BINARY(8), @TimeStampCol BINARY(8) OUTPUT
AS
BEGIN
    UPDATE Fornitore_PuntoVendita SET IDFornitore = @IDFornitore, IDPV = @IDPV, CodIDMercato = @CodIDMercato, GiorniConsegna = @GiorniConsegna, DocAcqCostoAggPerc = @DocAcqCostoAggPerc, DocAcqCostoAggVal = @DocAcqCostoAggVal, DocAcqScontoPerc = @DocAcqScontoPerc, DocAcqScontoVal = @DocAcqScontoVal, DocAcqSpeseTrasportoPerc = @DocAcqSpeseTrasportoPerc, DocAcqSpeseTrasportoVal = @DocAcqSpeseTrasportoVal, FLOrdinePezzi = @FLOrdinePezzi, CodTipoTrasmOrdine = @CodTipoTrasmOrdine, Ordini_IndirizzoMail = @Ordini_IndirizzoMail, Ordini_FTPCheckUploadSize = @Ordini_FTPCheckUploadSize, Ordini_FTPNumRetry = @Ordini_FTPNumRetry, Ordini_FTPOverwrite = @Ordini_FTPOverwrite, Ordini_FTPPassive = @Ordini_FTPPassive, Ordini_FTPServerAddress = @Ordini_FTPServerAddress, Ordini_FTPServerRoot = @Ordini_FTPServerRoot, Ordini_FTPUserName = @Ordini_FTPUserName, Ordini_FTPUserPwd = @Ordini_FTPUserPwd, Ordini_FTPTimeOut = @Ordini_FTPTimeOut
    WHERE IDPVForn = @IDPVForn AND TimeStampCol = @OriginalTimeStampCol;
    IF @@ROWCOUNT = 0 RAISERROR('Fornitore_PuntoVendita changed or deleted by another user.', 16, 1);
    SELECT @TimeStampCol = TimeStampCol FROM Fornitore_PuntoVendita WHERE IDPVForn = @IDPVForn;
END
GO
CREATE PROCEDURE uspDelFornPV @IDPVForn BIGINT, @TimeStampCol BINARY(8)
AS
BEGIN
    DELETE FROM Fornitore_PuntoVendita WHERE IDPVForn = @IDPVForn AND TimeStampCol = @TimeStampCol;
    IF @@ROWCOUNT = 0 RAISERROR('Fornitore_PuntoVendita changed or deleted by another user.', 16, 1);
END
GO
CREATE PROCEDURE uspInsProduttore
    @Codice NVARCHAR(20), @Descrizione NVARCHAR(100), @PartitaIVA NVARCHAR(20), @Indirizzo NVARCHAR(100), @Citta NVARCHAR(100), @CAP NVARCHAR(100), @Referente1_Nominativo NVARCHAR(100), @Referente1_Titolo NVARCHAR(100), @Referente1_NumTelUff NVARCHAR(100), @Referente1_NumTelCell NVARCHAR(100), @Referente1_NumTelFax NVARCHAR(100), @Referente1_IndEMail NVARCHAR(100), @Referente2_Nominativo NVARCHAR(100), @Referente2_Titolo NVARCHAR(100), @Referente2_NumTelUff NVARCHAR(100), @Referente2_NumTelCell NVARCHAR(100), @Referente2_NumTelFax NVARCHAR(100), @Referente2_IndEMail NVARCHAR(100), @Referente3_Nominativo NVARCHAR(100), @Referente3_Titolo NVARCHAR(100), @Referente3_NumTelUff NVARCHAR(100), @Referente3_NumTelCell NVARCHAR(100), @Referente3_NumTelFax NVARCHAR(100), @Referente3_IndEMail NVARCHAR(100), @Referente4_Nominativo NVARCHAR(100), @Referente4_Titolo NVARCHAR(100), @Referente4_NumTelUff NVARCHAR(100), @Referente4_NumTelCell NVARCHAR(100), @Referente4_NumTelFax NVARCHAR(100), @Referente4_IndEMail NVARCHAR(100), @Referente5_Nominativo NVARCHAR(100), @Referente5_Titolo NVARCHAR(100), @Referente5_NumTelUff NVARCHAR(100), @Referente5_NumTelCell NVARCHAR(100), @Referente5_NumTelFax NVARCHAR(100), @Referente5_IndEMail NVARCHAR(100), @PathImmagine NVARCHAR(260), @FLImgToEComm BIT, @Nota NVARCHAR(MAX),
    @TimeStampCol BINARY(8) OUTPUT, @IDProduttore INT OUTPUT
AS
BEGIN
    INSERT INTO Produttore (Codice, Descrizione, PartitaIVA, Indirizzo, Citta, CAP, Referente1_Nominativo, Referente1_Titolo, Referente1_NumTelUff, Referente1_NumTelCell, Referente1_NumTelFax, Referente1_IndEMail, Referente2_Nominativo, Referente2_Titolo, Referente2_NumTelUff, Referente2_NumTelCell, Referente2_NumTelFax, Referente2_IndEMail, Referente3_Nominativo, Referente3_Titolo, Referente3_NumTelUff, Referente3_NumTelCell, Referente3_NumTelFax, Referente3_IndEMail, Referente4_Nominativo, Referente4_Titolo, Referente4_NumTelUff, Referente4_NumTelCell, Referente4_NumTelFax, Referente4_IndEMail, Referente5_Nominativo, Referente5_Titolo, Referente5_NumTelUff, Referente5_NumTelCell, Referente5_NumTelFax, Referente5_IndEMail, PathImmagine, FLImgToEComm, Nota) VALUES (@Codice, @Descrizione, @PartitaIVA, @Indirizzo, @Citta, @CAP, @Referente1_Nominativo, @Referente1_Titolo, @Referente1_NumTelUff, @Referente1_NumTelCell, @Referente1_NumTelFax, @Referente1_IndEMail, @Referente2_Nominativo, @Referente2_Titolo, @Referente2_NumTelUff, @Referente2_NumTelCell, @Referente2_NumTelFax, @Referente2_IndEMail, @Referente3_Nominativo, @Referente3_Titolo, @Referente3_NumTelUff, @Referente3_NumTelCell, @Referente3_NumTelFax, @Referente3_IndEMail, @Referente4_Nominativo, @Referente4_Titolo, @Referente4_NumTelUff, @Referente4_NumTelCell, @Referente4_NumTelFax, @Referente4_IndEMail, @Referente5_Nominativo, @Referente5_Titolo, @Referente5_NumTelUff, @Referente5_NumTelCell, @Referente5_NumTelFax, @Referente5_IndEMail, @PathImmagine, @FLImgToEComm, @Nota);
    SET @IDProduttore = SCOPE_IDENTITY();
    SELECT @TimeStampCol = TimeStampCol FROM Produttore WHERE IDProduttore = @IDProduttore;
END
GO
CREATE PROCEDURE uspUpdProduttore
    @IDProduttore INT, @Codice NVARCHAR(20), @Descrizione NVARCHAR(100), @PartitaIVA NVARCHAR(20), @Indirizzo NVARCHAR(100), @Citta NVARCHAR(100), @CAP NVARCHAR(100), @Referente1_Nominativo NVARCHAR(100), @Referente1_Titolo NVARCHAR(100), @Referente1_NumTelUff NVARCHAR(100), @Referente1_NumTelCell NVARCHAR(100), @Referente1_NumTelFax NVARCHAR(100), @Referente1_IndEMail NVARCHAR(100), @Referente2_Nominativo NVARCHAR(100), @Referente2_Titolo NVARCHAR(100), @Referente2_NumTelUff NVARCHAR(100), @Referente2_NumTelCell NVARCHAR(100), @Referente2_NumTelFax NVARCHAR(100), @Referente2_IndEMail NVARCHAR(100), @Referente3_Nominativo NVARCHAR(100), @Referente3_Titolo NVARCHAR(100), @Referente3_NumTelUff NVARCHAR(100), @Referente3_NumTelCell NVARCHAR(100), @Referente3_NumTelFax NVARCHAR(100), @Referente3_IndEMail NVARCHAR(100), @Referente4_Nominativo NVARCHAR(100), @Referente4_Titolo NVARCHAR(100), @Referente4_NumTelUff NVARCHAR(100), @Referente4_NumTelCell NVARCHAR(100), @Referente4_NumTelFax NVARCHAR(100), @Referente4_IndEMail NVARCHAR(100), @Referente5_Nominativo NVARCHAR(100), @Referente5_Titolo NVARCHAR(100), @Referente5_NumTelUff NVARCHAR(100), @Referente5_NumTelCell NVARCHAR(100), @Referente5_NumTelFax NVARCHAR(100), @Referente5_IndEMail NVARCHAR(100), @PathImmagine NVARCHAR(260), @FLImgToEComm BIT, @Nota NVARCHAR(MAX),
    @OriginalTimeStampCol BINARY(8), @TimeStampCol BINARY(8) OUTPUT
AS
BEGIN
    UPDATE Produttore SET Codice = @Codice, Descrizione = @Descrizione, PartitaIVA = @PartitaIVA, Indirizzo = @Indirizzo, Citta = @Citta, CAP = @CAP, Referente1_Nominativo = @Referente1_Nominativo, Referente1_Titolo = @Referente1_Titolo, Referente1_NumTelUff = @Referente1_NumTelUff, Referente1_NumTelCell = @Referente1_NumTelCell, Referente1_NumTelFax = @Referente1_NumTelFax, Referente1_IndEMail = @Referente1_IndEMail, Referente2_Nominativo = @Referente2_Nominativo, Referente2_Titolo = @Referente2_Titolo, Referente2_NumTelUff = @Referente2_NumTelUff, Referente2_NumTelCell = @Referente2_NumTelCell, Referente2_NumTelFax = @Referente2_NumTelFax, Referente2_IndEMail = @Referente2_IndEMail, Referente3_Nominativo = @Referente3_Nominativo, Referente3_Titolo = @Referente3_Titolo, Referente3_NumTelUff = @Referente3_NumTelUff, Referente3_NumTelCell = @Referente3_NumTelCell, Referente3_NumTelFax = @Referente3_NumTelFax, Referente3_IndEMail = @Referente3_IndEMail, Referente4_Nominativo = @Referente4_Nominativo, Referente4_Titolo = @Referente4_Titolo, Referente4_NumTelUff = @Referente4_NumTelUff, Referente4_NumTelCell = @Referente4_NumTelCell, Referente4_NumTelFax = @Referente4_NumTelFax, Referente4_IndEMail = @Referente4_IndEMail, Referente5_Nominativo = @Referente5_Nominativo, Referente5_Titolo = @Referente5_Titolo, Referente5_NumTelUff = @Referente5_NumTelUff, Referente5_NumTelCell = @Referente5_NumTelCell, Referente5_NumTelFax = @Referente5_NumTelFax, Referente5_IndEMail = @Referente5_IndEMail, PathImmagine = @PathImmagine, FLImgToEComm = @FLImgToEComm, Nota = @Nota
    WHERE IDProduttore = @IDProduttore AND TimeStampCol = @OriginalTimeStampCol;
    IF @@ROWCOUNT = 0 RAISERROR('Produttore changed or deleted by another user.', 16, 1);
    SELECT @TimeStampCol = TimeStampCol FROM Produttore WHERE IDProduttore = @IDProduttore;
END
GO
CREATE PROCEDURE uspDelProduttore @IDProduttore INT, @TimeStampCol BINARY(8)
AS
BEGIN
    DELETE FROM Produttore WHERE IDProduttore = @IDProduttore AND TimeStampCol = @TimeStampCol;
    IF @@ROWCOUNT = 0 RAISERROR('Produttore changed or deleted by another user.', 16, 1);
END
GO
CREATE PROCEDURE uspInsClienteFatt
    @Codice NVARCHAR(20), @RagioneSociale NVARCHAR(100), @Cognome NVARCHAR(100), @Indirizzo NVARCHAR(100), @Citta NVARCHAR(100), @Provincia NVARCHAR(100), @CAP NVARCHAR(100), @IDNazione INT, @PartitaIVA NVARCHAR(100), @CodiceFiscale NVARCHAR(100), @Telefono NVARCHAR(100), @IndirizzoEMail NVARCHAR(100), @Nota NVARCHAR(MAX), @IDSchemaPagClienteFatt INT, @IDClusterPrezzi INT, @CodPrezzo SMALLINT, @FLSoloOrdini BIT, @FLExportListinoArt BIT, @FLExportDocVend BIT, @FatturaPA_CodTipo SMALLINT, @FatturaPA_IDNazione INT, @FatturaPA_Codice NVARCHAR(7), @FatturaPA_CodEsigibilitaIVA INT, @FatturaPA_IndirizzoPEC NVARCHAR(255),
    @TimeStampCol BINARY(8) OUTPUT, @IDClienteFatt INT OUTPUT
AS
BEGIN
    INSERT INTO ClienteFatturazione (Codice, RagioneSociale, Cognome, Indirizzo, Citta, Provincia, CAP, IDNazione, PartitaIVA, CodiceFiscale, Telefono, IndirizzoEMail, Nota, IDSchemaPagClienteFatt, IDClusterPrezzi, CodPrezzo, FLSoloOrdini, FLExportListinoArt, FLExportDocVend, FatturaPA_CodTipo, FatturaPA_IDNazione, FatturaPA_Codice, FatturaPA_CodEsigibilitaIVA, FatturaPA_IndirizzoPEC) VALUES (@Codice, @RagioneSociale, @Cognome, @Indirizzo, @Citta, @Provincia, @CAP, @IDNazione, @PartitaIVA, @CodiceFiscale, @Telefono, @IndirizzoEMail, @Nota, @IDSchemaPagClienteFatt, @IDClusterPrezzi, @CodPrezzo, @FLSoloOrdini, @FLExportListinoArt, @FLExportDocVend, @FatturaPA_CodTipo, @FatturaPA_IDNazione, @FatturaPA_Codice, @FatturaPA_CodEsigibilitaIVA, @FatturaPA_IndirizzoPEC);
    SET @IDClienteFatt = SCOPE_IDENTITY();
    SELECT @TimeStampCol = TimeStampCol FROM ClienteFatturazione WHERE IDClienteFatt = @IDClienteFatt;
END
GO
CREATE PROCEDURE uspUpdClienteFatt
    @IDClienteFatt INT, @Codice NVARCHAR(20), @RagioneSociale NVARCHAR(100), @Cognome NVARCHAR(100), @Indirizzo NVARCHAR(100), @Citta NVARCHAR(100), @Provincia NVARCHAR(100), @CAP NVARCHAR(100), @IDNazione INT, @PartitaIVA NVARCHAR(100), @CodiceFiscale NVARCHAR(100), @Telefono NVARCHAR(100), @IndirizzoEMail NVARCHAR(100), @Nota NVARCHAR(MAX), @IDSchemaPagClienteFatt INT, @IDClusterPrezzi INT, @CodPrezzo SMALLINT, @FLSoloOrdini BIT, @FLExportListinoArt BIT, @FLExportDocVend BIT, @FatturaPA_CodTipo SMALLINT, @FatturaPA_IDNazione INT, @FatturaPA_Codice NVARCHAR(7), @FatturaPA_CodEsigibilitaIVA INT, @FatturaPA_IndirizzoPEC NVARCHAR(255),
    @OriginalTimeStampCol BINARY(8), @TimeStampCol BINARY(8) OUTPUT
AS
BEGIN
    UPDATE ClienteFatturazione SET Codice = @Codice, RagioneSociale = @RagioneSociale, Cognome = @Cognome, Indirizzo = @Indirizzo, Citta = @Citta, Provincia = @Provincia, CAP = @CAP, IDNazione = @IDNazione, PartitaIVA = @PartitaIVA, CodiceFiscale = @CodiceFiscale, Telefono = @Telefono, IndirizzoEMail = @IndirizzoEMail, Nota = @Nota, IDSchemaPagClienteFatt = @IDSchemaPagClienteFatt, IDClusterPrezzi = @IDClusterPrezzi, CodPrezzo = @CodPrezzo, FLSoloOrdini = @FLSoloOrdini, FLExportListinoArt = @FLExportListinoArt, FLExportDocVend = @FLExportDocVend, FatturaPA_CodTipo = @FatturaPA_CodTipo, FatturaPA_IDNazione = @FatturaPA_IDNazione, FatturaPA_Codice = @FatturaPA_Codice, FatturaPA_CodEsigibilitaIVA = @FatturaPA_CodEsigibilitaIVA, FatturaPA_IndirizzoPEC = @FatturaPA_IndirizzoPEC
    WHERE IDClienteFatt = @IDClienteFatt AND TimeStampCol = @OriginalTimeStampCol;
    IF @@ROWCOUNT = 0 RAISERROR('ClienteFatturazione changed or deleted by another user.', 16, 1);
    SELECT @TimeStampCol = TimeStampCol FROM ClienteFatturazione WHERE IDClienteFatt = @IDClienteFatt;
END
GO
CREATE PROCEDURE uspDelClienteFatt @IDClienteFatt INT, @TimeStampCol BINARY(8)
AS
BEGIN
    DELETE FROM ClienteFatturazione WHERE IDClienteFatt = @IDClienteFatt AND TimeStampCol = @TimeStampCol;
    IF @@ROWCOUNT = 0 RAISERROR('ClienteFatturazione changed or deleted by another user.', 16, 1);
END
GO
CREATE PROCEDURE uspInsClienteFattDestinazione
    @IDClienteFatt INT, @Codice NVARCHAR(20), @Citta NVARCHAR(100), @CAP NVARCHAR(10), @SiglaProv NVARCHAR(5), @Indirizzo NVARCHAR(200), @Nota NVARCHAR(MAX),
    @TimeStampCol BINARY(8) OUTPUT, @IDClienteFattDest INT OUTPUT
AS
BEGIN
    INSERT INTO ClienteFatturazione_Destinazioni (IDClienteFatt, Codice, Citta, CAP, SiglaProv, Indirizzo, Nota) VALUES (@IDClienteFatt, @Codice, @Citta, @CAP, @SiglaProv, @Indirizzo, @Nota);
    SET @IDClienteFattDest = SCOPE_IDENTITY();
    SELECT @TimeStampCol = TimeStampCol FROM ClienteFatturazione_Destinazioni WHERE IDClienteFattDest = @IDClienteFattDest;
END
GO
CREATE PROCEDURE uspUpdClienteFattDestinazione
    @IDClienteFattDest INT, @IDClienteFatt INT, @Codice NVARCHAR(20), @Citta NVARCHAR(100), @CAP NVARCHAR(10), @SiglaProv NVARCHAR(5), @Indirizzo NVARCHAR(200), @Nota NVARCHAR(MAX),
    @OriginalTimeStampCol BINARY(8), @TimeStampCol BINARY(8) OUTPUT
AS
BEGIN
    UPDATE ClienteFatturazione_Destinazioni SET IDClienteFatt = @IDClienteFatt, Codice = @Codice, Citta = @Citta, CAP = @CAP, SiglaProv = @SiglaProv, Indirizzo = @Indirizzo, Nota = @Nota
    WHERE IDClienteFattDest = @IDClienteFattDest AND TimeStampCol = @OriginalTimeStampCol;
    IF @@ROWCOUNT = 0 RAISERROR('ClienteFatturazione_Destinazioni changed or deleted by another user.', 16, 1);
    SELECT @TimeStampCol = TimeStampCol FROM ClienteFatturazione_Destinazioni WHERE IDClienteFattDest = @IDClienteFattDest;
END
GO
CREATE PROCEDURE uspDelClienteFattDestinazione @IDClienteFattDest INT, @TimeStampCol BINARY(8)
AS
BEGIN
    DELETE FROM ClienteFatturazione_Destinazioni WHERE IDClienteFattDest = @IDClienteFattDest AND TimeStampCol = @TimeStampCol;
    IF @@ROWCOUNT = 0 RAISERROR('ClienteFatturazione_Destinazioni changed or deleted by another user.', 16, 1);
END
GO
CREATE PROCEDURE uspInsSchemaPagClienteFatt
    @Codice NVARCHAR(20), @CodTipoPagamento SMALLINT, @Descrizione NVARCHAR(100), @FLDefault BIT, @FLDefaultEComm BIT, @Nota NVARCHAR(MAX),
    @TimeStampCol BINARY(8) OUTPUT, @IDSchemaPagClienteFatt INT OUTPUT
AS
BEGIN
    INSERT INTO ClienteFatturazione_SchemaPagamento (Codice, CodTipoPagamento, Descrizione, FLDefault, FLDefaultEComm, Nota) VALUES (@Codice, @CodTipoPagamento, @Descrizione, @FLDefault, @FLDefaultEComm, @Nota);
    SET @IDSchemaPagClienteFatt = SCOPE_IDENTITY();
    SELECT @TimeStampCol = TimeStampCol FROM ClienteFatturazione_SchemaPagamento WHERE IDSchemaPagClienteFatt = @IDSchemaPagClienteFatt;
END
GO
CREATE PROCEDURE uspUpdSchemaPagClienteFatt
    @IDSchemaPagClienteFatt INT, @Codice NVARCHAR(20), @CodTipoPagamento SMALLINT, @Descrizione NVARCHAR(100), @FLDefault BIT, @FLDefaultEComm BIT, @Nota NVARCHAR(MAX),
    @OriginalTimeStampCol BINARY(8), @TimeStampCol BINARY(8) OUTPUT
AS
BEGIN
    UPDATE ClienteFatturazione_SchemaPagamento SET Codice = @Codice, CodTipoPagamento = @CodTipoPagamento, Descrizione = @Descrizione, FLDefault = @FLDefault, FLDefaultEComm = @FLDefaultEComm, Nota = @Nota
    WHERE IDSchemaPagClienteFatt = @IDSchemaPagClienteFatt AND TimeStampCol = @OriginalTimeStampCol;
    IF @@ROWCOUNT = 0 RAISERROR('ClienteFatturazione_SchemaPagamento changed or deleted by another user.', 16, 1);
    SELECT @TimeStampCol = TimeStampCol FROM ClienteFatturazione_SchemaPagamento WHERE IDSchemaPagClienteFatt = @IDSchemaPagClienteFatt;
END
GO
CREATE PROCEDURE uspDelSchemaPagClienteFatt @IDSchemaPagClienteFatt INT, @TimeStampCol BINARY(8)
AS
BEGIN
    DELETE FROM ClienteFatturazione_SchemaPagamento WHERE IDSchemaPagClienteFatt = @IDSchemaPagClienteFatt AND TimeStampCol = @TimeStampCol;
    IF @@ROWCOUNT = 0 RAISERROR('ClienteFatturazione_SchemaPagamento changed or deleted by another user.', 16, 1);
END
GO
CREATE PROCEDURE uspInsSchemaPagForn
    @Codice NVARCHAR(20), @Descrizione NVARCHAR(100), @CodTipoPagamento SMALLINT, @FLDefault BIT, @Nota NVARCHAR(MAX),
    @TimeStampCol BINARY(8) OUTPUT, @IDSchemaPagForn INT OUTPUT
AS
BEGIN
    INSERT INTO Fornitore_SchemaPagamenti (Codice, Descrizione, CodTipoPagamento, FLDefault, Nota) VALUES (@Codice, @Descrizione, @CodTipoPagamento, @FLDefault, @Nota);
    SET @IDSchemaPagForn = SCOPE_IDENTITY();
    SELECT @TimeStampCol = TimeStampCol FROM Fornitore_SchemaPagamenti WHERE IDSchemaPagForn = @IDSchemaPagForn;
END
GO
CREATE PROCEDURE uspUpdSchemaPagForn
    @IDSchemaPagForn INT, @Codice NVARCHAR(20), @Descrizione NVARCHAR(100), @CodTipoPagamento SMALLINT, @FLDefault BIT, @Nota NVARCHAR(MAX),
    @OriginalTimeStampCol BINARY(8), @TimeStampCol BINARY(8) OUTPUT
AS
BEGIN
    UPDATE Fornitore_SchemaPagamenti SET Codice = @Codice, Descrizione = @Descrizione, CodTipoPagamento = @CodTipoPagamento, FLDefault = @FLDefault, Nota = @Nota
    WHERE IDSchemaPagForn = @IDSchemaPagForn AND TimeStampCol = @OriginalTimeStampCol;
    IF @@ROWCOUNT = 0 RAISERROR('Fornitore_SchemaPagamenti changed or deleted by another user.', 16, 1);
    SELECT @TimeStampCol = TimeStampCol FROM Fornitore_SchemaPagamenti WHERE IDSchemaPagForn = @IDSchemaPagForn;
END
GO
CREATE PROCEDURE uspDelSchemaPagForn @IDSchemaPagForn INT, @TimeStampCol BINARY(8)
AS
BEGIN
    DELETE FROM Fornitore_SchemaPagamenti WHERE IDSchemaPagForn = @IDSchemaPagForn AND TimeStampCol = @TimeStampCol;
    IF @@ROWCOUNT = 0 RAISERROR('Fornitore_SchemaPagamenti changed or deleted by another user.', 16, 1);
END
GO
CREATE PROCEDURE uspInsSchemaPagRataClienteFatt
    @IDSchemaPagClienteFatt INT, @Giorni SMALLINT, @Percentuale DECIMAL(9,4), @FLFineMese BIT, @CostoAggVal DECIMAL(19,4), @CostoAggPerc DECIMAL(9,4),
    @TimeStampCol BINARY(8) OUTPUT, @IDSchemaPagClienteFattRata INT OUTPUT
AS
BEGIN
    INSERT INTO ClienteFatturazione_SchemaPagamento_Rata (IDSchemaPagClienteFatt, Giorni, Percentuale, FLFineMese, CostoAggVal, CostoAggPerc) VALUES (@IDSchemaPagClienteFatt, @Giorni, @Percentuale, @FLFineMese, @CostoAggVal, @CostoAggPerc);
    SET @IDSchemaPagClienteFattRata = SCOPE_IDENTITY();
    SELECT @TimeStampCol = TimeStampCol FROM ClienteFatturazione_SchemaPagamento_Rata WHERE IDSchemaPagClienteFattRata = @IDSchemaPagClienteFattRata;
END
GO
CREATE PROCEDURE uspUpdSchemaPagRataClienteFatt
    @IDSchemaPagClienteFattRata INT, @IDSchemaPagClienteFatt INT, @Giorni SMALLINT, @Percentuale DECIMAL(9,4), @FLFineMese BIT, @CostoAggVal DECIMAL(19,4), @CostoAggPerc DECIMAL(9,4),
    @OriginalTimeStampCol BINARY(8), @TimeStampCol BINARY(8) OUTPUT
AS
BEGIN
    UPDATE ClienteFatturazione_SchemaPagamento_Rata SET IDSchemaPagClienteFatt = @IDSchemaPagClienteFatt, Giorni = @Giorni, Percentuale = @Percentuale, FLFineMese = @FLFineMese, CostoAggVal = @CostoAggVal, CostoAggPerc = @CostoAggPerc
    WHERE IDSchemaPagClienteFattRata = @IDSchemaPagClienteFattRata AND TimeStampCol = @OriginalTimeStampCol;
    IF @@ROWCOUNT = 0 RAISERROR('ClienteFatturazione_SchemaPagamento_Rata changed or deleted by another user.', 16, 1);
    SELECT @TimeStampCol = TimeStampCol FROM ClienteFatturazione_SchemaPagamento_Rata WHERE IDSchemaPagClienteFattRata = @IDSchemaPagClienteFattRata;
END
GO
CREATE PROCEDURE uspDelSchemaPagRataClienteFatt @IDSchemaPagClienteFattRata INT, @TimeStampCol BINARY(8)
AS
BEGIN
    DELETE FROM ClienteFatturazione_SchemaPagamento_Rata WHERE IDSchemaPagClienteFattRata = @IDSchemaPagClienteFattRata AND TimeStampCol = @TimeStampCol;
    IF @@ROWCOUNT = 0 RAISERROR('ClienteFatturazione_SchemaPagamento_Rata changed or deleted by another user.', 16, 1);
END
GO
CREATE PROCEDURE uspInsSchemaPagRataForn
    @IDSchemaPagForn INT, @Giorni SMALLINT, @Percentuale DECIMAL(9,4), @FLFineMese BIT, @CostoAggVal DECIMAL(19,4), @CostoAggPerc DECIMAL(9,4),
    @TimeStampCol BINARY(8) OUTPUT, @IDSchemaPagFornRata INT OUTPUT
AS
BEGIN
    INSERT INTO Fornitore_SchemaPagamenti_Rata (IDSchemaPagForn, Giorni, Percentuale, FLFineMese, CostoAggVal, CostoAggPerc) VALUES (@IDSchemaPagForn, @Giorni, @Percentuale, @FLFineMese, @CostoAggVal, @CostoAggPerc);
    SET @IDSchemaPagFornRata = SCOPE_IDENTITY();
    SELECT @TimeStampCol = TimeStampCol FROM Fornitore_SchemaPagamenti_Rata WHERE IDSchemaPagFornRata = @IDSchemaPagFornRata;
END
GO
CREATE PROCEDURE uspUpdSchemaPagRataForn
    @IDSchemaPagFornRata INT, @IDSchemaPagForn INT, @Giorni SMALLINT, @Percentuale DECIMAL(9,4), @FLFineMese BIT, @CostoAggVal DECIMAL(19,4), @CostoAggPerc DECIMAL(9,4),
    @OriginalTimeStampCol BINARY(8), @TimeStampCol BINARY(8) OUTPUT
AS
BEGIN
    UPDATE Fornitore_SchemaPagamenti_Rata SET IDSchemaPagForn = @IDSchemaPagForn, Giorni = @Giorni, Percentuale = @Percentuale, FLFineMese = @FLFineMese, CostoAggVal = @CostoAggVal, CostoAggPerc = @CostoAggPerc
    WHERE IDSchemaPagFornRata = @IDSchemaPagFornRata AND TimeStampCol = @OriginalTimeStampCol;
    IF @@ROWCOUNT = 0 RAISERROR('Fornitore_SchemaPagamenti_Rata changed or deleted by another user.', 16, 1);
    SELECT @TimeStampCol = TimeStampCol FROM Fornitore_SchemaPagamenti_Rata WHERE IDSchemaPagFornRata = @IDSchemaPagFornRata;
END
GO
CREATE PROCEDURE uspDelSchemaPagRataForn @IDSchemaPagFornRata INT, @TimeStampCol BINARY(8)
AS
BEGIN
    DELETE FROM Fornitore_SchemaPagamenti_Rata WHERE IDSchemaPagFornRata = @IDSchemaPagFornRata AND TimeStampCol = @TimeStampCol;
    IF @@ROWCOUNT = 0 RAISERROR('Fornitore_SchemaPagamenti_Rata changed or deleted by another user.', 16, 1);
END
GO
CREATE PROCEDURE uspInsPagamentoClienteFatt
    @IDClienteFatt INT, @CodTipo SMALLINT, @Data DATETIME, @IDContoCorrente INT, @NumeroAssegno NVARCHAR(50), @CROBonifico NVARCHAR(50), @DataValuta DATETIME, @InfoAggiuntive NVARCHAR(255), @Nota NVARCHAR(MAX),
    @TimeStampCol BINARY(8) OUTPUT, @IDPagamentoClienteFatt BIGINT OUTPUT
AS
BEGIN
    INSERT INTO ClienteFatturazione_Pagamenti (IDClienteFatt, CodTipo, Data, IDContoCorrente, NumeroAssegno, CROBonifico, DataValuta, InfoAggiuntive, Nota) VALUES (@IDClienteFatt, @CodTipo, @Data, @IDContoCorrente, @NumeroAssegno, @CROBonifico, @DataValuta, @InfoAggiuntive, @Nota);
    SET @IDPagamentoClienteFatt = SCOPE_IDENTITY();
    SELECT @TimeStampCol = TimeStampCol FROM ClienteFatturazione_Pagamenti WHERE IDPagamentoClienteFatt = @IDPagamentoClienteFatt;
END
GO
CREATE PROCEDURE uspUpdPagamentoClienteFatt
    @IDPagamentoClienteFatt BIGINT, @IDClienteFatt INT, @CodTipo SMALLINT, @Data DATETIME, @IDContoCorrente INT, @NumeroAssegno NVARCHAR(50), @CROBonifico NVARCHAR(50), @DataValuta DATETIME, @InfoAggiuntive NVARCHAR(255), @Nota NVARCHAR(MAX),
    @OriginalTimeStampCol BINARY(8), @TimeStampCol BINARY(8) OUTPUT
AS
BEGIN
    UPDATE ClienteFatturazione_Pagamenti SET IDClienteFatt = @IDClienteFatt, CodTipo = @CodTipo, Data = @Data, IDContoCorrente = @IDContoCorrente, NumeroAssegno = @NumeroAssegno, CROBonifico = @CROBonifico, DataValuta = @DataValuta, InfoAggiuntive = @InfoAggiuntive, Nota = @Nota
    WHERE IDPagamentoClienteFatt = @IDPagamentoClienteFatt AND TimeStampCol = @OriginalTimeStampCol;
    IF @@ROWCOUNT = 0 RAISERROR('ClienteFatturazione_Pagamenti changed or deleted by another user.', 16, 1);
    SELECT @TimeStampCol = TimeStampCol FROM ClienteFatturazione_Pagamenti WHERE IDPagamentoClienteFatt = @IDPagamentoClienteFatt;
END
GO
CREATE PROCEDURE uspDelPagamentoClienteFatt @IDPagamentoClienteFatt BIGINT, @TimeStampCol BINARY(8)
AS
BEGIN
    DELETE FROM ClienteFatturazione_Pagamenti WHERE IDPagamentoClienteFatt = @IDPagamentoClienteFatt AND TimeStampCol = @TimeStampCol;
    IF @@ROWCOUNT = 0 RAISERROR('ClienteFatturazione_Pagamenti changed or deleted by another user.', 16, 1);
END
GO
CREATE PROCEDURE uspInsPagamentoScadenzaClienteFatt
    @IDPagamentoClienteFatt BIGINT, @IDScadenzaPagClienteFatt BIGINT, @Importo DECIMAL(19,4),
    @TimeStampCol BINARY(8) OUTPUT, @IDPagamentoScadenzaClienteFatt BIGINT OUTPUT
AS
BEGIN
    INSERT INTO ClienteFatturazione_PagamentiScadenze (IDPagamentoClienteFatt, IDScadenzaPagClienteFatt, Importo) VALUES (@IDPagamentoClienteFatt, @IDScadenzaPagClienteFatt, @Importo);
    SET @IDPagamentoScadenzaClienteFatt = SCOPE_IDENTITY();
    SELECT @TimeStampCol = TimeStampCol FROM ClienteFatturazione_PagamentiScadenze WHERE IDPagamentoScadenzaClienteFatt = @IDPagamentoScadenzaClienteFatt;
END
GO
CREATE PROCEDURE uspUpdPagamentoScadenzaClienteFatt
    @IDPagamentoScadenzaClienteFatt BIGINT, @IDPagamentoClienteFatt BIGINT, @IDScadenzaPagClienteFatt BIGINT, @Importo DECIMAL(19,4),
    @OriginalTimeStampCol BINARY(8), @TimeStampCol BINARY(8) OUTPUT
AS
BEGIN
    UPDATE ClienteFatturazione_PagamentiScadenze SET IDPagamentoClienteFatt = @IDPagamentoClienteFatt, IDScadenzaPagClienteFatt = @IDScadenzaPagClienteFatt, Importo = @Importo
    WHERE IDPagamentoScadenzaClienteFatt = @IDPagamentoScadenzaClienteFatt AND TimeStampCol = @OriginalTimeStampCol;
    IF @@ROWCOUNT = 0 RAISERROR('ClienteFatturazione_PagamentiScadenze changed or deleted by another user.', 16, 1);
    SELECT @TimeStampCol = TimeStampCol FROM ClienteFatturazione_PagamentiScadenze WHERE IDPagamentoScadenzaClienteFatt = @IDPagamentoScadenzaClienteFatt;
END
GO
CREATE PROCEDURE uspDelPagamentoScadenzaClienteFatt @IDPagamentoScadenzaClienteFatt BIGINT, @TimeStampCol BINARY(8)
AS
BEGIN
    DELETE FROM ClienteFatturazione_PagamentiScadenze WHERE IDPagamentoScadenzaClienteFatt = @IDPagamentoScadenzaClienteFatt AND TimeStampCol = @TimeStampCol;
    IF @@ROWCOUNT = 0 RAISERROR('ClienteFatturazione_PagamentiScadenze changed or deleted by another user.', 16, 1);
END
GO
CREATE PROCEDURE uspGetElencoScadenzePagamentoClienteFattAggregato @IDsScadenzePagClienteFatt NVARCHAR(MAX)
AS
BEGIN
    SELECT IDClienteFatt, Data, DescrTipoPagamento, SUM(Importo) AS Importo, SUM(ImportoPagato) AS ImportoPagato, SUM(ImportoPagare) AS ImportoPagare,
        MIN(IDScadenzaPagClienteFatt) AS IDScadenzaPagClienteFatt
    FROM viewClienteFatturazione_ScadenzarioPagamenti
    WHERE CONCAT(',', @IDsScadenzePagClienteFatt, ',') LIKE CONCAT('%,', IDScadenzaPagClienteFatt, ',%')
    GROUP BY IDClienteFatt, Data, DescrTipoPagamento
    ORDER BY IDClienteFatt, Data;
END
GO
CREATE PROCEDURE uspInsPagamentoForn
    @IDFornitore INT, @CodTipo SMALLINT, @Data DATETIME, @IDContoCorrente INT, @NumeroAssegno NVARCHAR(50), @CROBonifico NVARCHAR(50), @DataValuta DATETIME, @InfoAggiuntive NVARCHAR(255), @Nota NVARCHAR(MAX),
    @TimeStampCol BINARY(8) OUTPUT, @IDPagamentoForn BIGINT OUTPUT
AS
BEGIN
    INSERT INTO Fornitore_Pagamenti (IDFornitore, CodTipo, Data, IDContoCorrente, NumeroAssegno, CROBonifico, DataValuta, InfoAggiuntive, Nota) VALUES (@IDFornitore, @CodTipo, @Data, @IDContoCorrente, @NumeroAssegno, @CROBonifico, @DataValuta, @InfoAggiuntive, @Nota);
    SET @IDPagamentoForn = SCOPE_IDENTITY();
    SELECT @TimeStampCol = TimeStampCol FROM Fornitore_Pagamenti WHERE IDPagamentoForn = @IDPagamentoForn;
END
GO
CREATE PROCEDURE uspUpdPagamentoForn
    @IDPagamentoForn BIGINT, @IDFornitore INT, @CodTipo SMALLINT, @Data DATETIME, @IDContoCorrente INT, @NumeroAssegno NVARCHAR(50), @CROBonifico NVARCHAR(50), @DataValuta DATETIME, @InfoAggiuntive NVARCHAR(255), @Nota NVARCHAR(MAX),
    @OriginalTimeStampCol BINARY(8), @TimeStampCol BINARY(8) OUTPUT
AS
BEGIN
    UPDATE Fornitore_Pagamenti SET IDFornitore = @IDFornitore, CodTipo = @CodTipo, Data = @Data, IDContoCorrente = @IDContoCorrente, NumeroAssegno = @NumeroAssegno, CROBonifico = @CROBonifico, DataValuta = @DataValuta, InfoAggiuntive = @InfoAggiuntive, Nota = @Nota
    WHERE IDPagamentoForn = @IDPagamentoForn AND TimeStampCol = @OriginalTimeStampCol;
    IF @@ROWCOUNT = 0 RAISERROR('Fornitore_Pagamenti changed or deleted by another user.', 16, 1);
    SELECT @TimeStampCol = TimeStampCol FROM Fornitore_Pagamenti WHERE IDPagamentoForn = @IDPagamentoForn;
END
GO
CREATE PROCEDURE uspDelPagamentoForn @IDPagamentoForn BIGINT, @TimeStampCol BINARY(8)
AS
BEGIN
    DELETE FROM Fornitore_Pagamenti WHERE IDPagamentoForn = @IDPagamentoForn AND TimeStampCol = @TimeStampCol;
    IF @@ROWCOUNT = 0 RAISERROR('Fornitore_Pagamenti changed or deleted by another user.', 16, 1);
END
GO
CREATE PROCEDURE uspInsPagamentoScadenzaFornitore
    @IDPagamentoForn BIGINT, @IDScadenzaPagForn BIGINT, @Importo DECIMAL(19,4),
    @TimeStampCol BINARY(8) OUTPUT, @IDPagamentoScadenzaForn BIGINT OUTPUT
AS
BEGIN
    INSERT INTO Fornitore_PagamentiScadenze (IDPagamentoForn, IDScadenzaPagForn, Importo) VALUES (@IDPagamentoForn, @IDScadenzaPagForn, @Importo);
    SET @IDPagamentoScadenzaForn = SCOPE_IDENTITY();
    SELECT @TimeStampCol = TimeStampCol FROM Fornitore_PagamentiScadenze WHERE IDPagamentoScadenzaForn = @IDPagamentoScadenzaForn;
END
GO
CREATE PROCEDURE uspUpdPagamentoScadenzaFornitore
    @IDPagamentoScadenzaForn BIGINT, @IDPagamentoForn BIGINT, @IDScadenzaPagForn BIGINT, @Importo DECIMAL(19,4),
    @OriginalTimeStampCol BINARY(8), @TimeStampCol BINARY(8) OUTPUT
AS
BEGIN
    UPDATE Fornitore_PagamentiScadenze SET IDPagamentoForn = @IDPagamentoForn, IDScadenzaPagForn = @IDScadenzaPagForn, Importo = @Importo
    WHERE IDPagamentoScadenzaForn = @IDPagamentoScadenzaForn AND TimeStampCol = @OriginalTimeStampCol;
    IF @@ROWCOUNT = 0 RAISERROR('Fornitore_PagamentiScadenze changed or deleted by another user.', 16, 1);
    SELECT @TimeStampCol = TimeStampCol FROM Fornitore_PagamentiScadenze WHERE IDPagamentoScadenzaForn = @IDPagamentoScadenzaForn;
END
GO
CREATE PROCEDURE uspDelPagamentoScadenzaFornitore @IDPagamentoScadenzaForn BIGINT, @TimeStampCol BINARY(8)
AS
BEGIN
    DELETE FROM Fornitore_PagamentiScadenze WHERE IDPagamentoScadenzaForn = @IDPagamentoScadenzaForn AND TimeStampCol = @TimeStampCol;
    IF @@ROWCOUNT = 0 RAISERROR('Fornitore_PagamentiScadenze changed or deleted by another user.', 16, 1);
END
GO
CREATE PROCEDURE uspGetElencoScadenzePagamentoFornAggregato @IDsScadenzePagForn NVARCHAR(MAX)
AS
BEGIN
    SELECT IDFornitore, Data, DescrTipoPagamento, SUM(Importo) AS Importo, SUM(ImportoPagato) AS ImportoPagato, SUM(ImportoPagare) AS ImportoPagare,
        MIN(IDScadenzaPagForn) AS IDScadenzaPagForn
    FROM viewFornitore_ScadenzarioPagamenti
    WHERE CONCAT(',', @IDsScadenzePagForn, ',') LIKE CONCAT('%,', IDScadenzaPagForn, ',%')
    GROUP BY IDFornitore, Data, DescrTipoPagamento
    ORDER BY IDFornitore, Data;
END
GO
CREATE PROCEDURE uspInsPuntoVendita
    @IDClusterPrezzi INT, @Codice NVARCHAR(20), @CodChiusuraSettimanale INT, @RagioneSociale1 NVARCHAR(100), @IndirizzoSede NVARCHAR(100), @CAPSede NVARCHAR(10), @CittaSede NVARCHAR(100), @ProvinciaSede NVARCHAR(5), @IDNazioneSede INT, @PartitaIVA NVARCHAR(20), @CodiceFiscale NVARCHAR(20), @CAPAttivita NVARCHAR(10), @IndirizzoAttivita NVARCHAR(100), @ProvinciaAttivita NVARCHAR(5), @CittaAttivita NVARCHAR(100), @IDNazioneAttivita INT, @Descrizione NVARCHAR(100), @TPVariazioniCodVersione INT, @CodModelloCasse SMALLINT, @CodModelloBilance SMALLINT, @CodModelloEtichette SMALLINT, @IndirizzoEMail NVARCHAR(255), @FLMagEsterno BIT, @FLDeposito BIT, @ECommDataInvioVariazioni DATETIME, @ECommDataRicezioneOrdini DATETIME, @FatturaPA_FLAbilitaExport BIT, @FatturaPA_IDNazione INT, @FatturaPA_Codice NVARCHAR(7), @FatturaPA_CodRegimeFiscale INT, @RagioneSociale2 NVARCHAR(100), @DataAttivazione DATETIME, @DataDisattivazione DATETIME, @FLCorrispettiviVentilazioneIVA BIT,
    @TimeStampCol BINARY(8) OUTPUT, @IDPV INT OUTPUT
AS
BEGIN
    INSERT INTO PuntoVendita (IDClusterPrezzi, Codice, CodChiusuraSettimanale, RagioneSociale1, IndirizzoSede, CAPSede, CittaSede, ProvinciaSede, IDNazioneSede, PartitaIVA, CodiceFiscale, CAPAttivita, IndirizzoAttivita, ProvinciaAttivita, CittaAttivita, IDNazioneAttivita, Descrizione, TPVariazioniCodVersione, CodModelloCasse, CodModelloBilance, CodModelloEtichette, IndirizzoEMail, FLMagEsterno, FLDeposito, ECommDataInvioVariazioni, ECommDataRicezioneOrdini, FatturaPA_FLAbilitaExport, FatturaPA_IDNazione, FatturaPA_Codice, FatturaPA_CodRegimeFiscale, RagioneSociale2, DataAttivazione, DataDisattivazione, FLCorrispettiviVentilazioneIVA) VALUES (@IDClusterPrezzi, @Codice, @CodChiusuraSettimanale, @RagioneSociale1, @IndirizzoSede, @CAPSede, @CittaSede, @ProvinciaSede, @IDNazioneSede, @PartitaIVA, @CodiceFiscale, @CAPAttivita, @IndirizzoAttivita, @ProvinciaAttivita, @CittaAttivita, @IDNazioneAttivita, @Descrizione, @TPVariazioniCodVersione, @CodModelloCasse, @CodModelloBilance, @CodModelloEtichette, @IndirizzoEMail, @FLMagEsterno, @FLDeposito, @ECommDataInvioVariazioni, @ECommDataRicezioneOrdini, @FatturaPA_FLAbilitaExport, @FatturaPA_IDNazione, @FatturaPA_Codice, @FatturaPA_CodRegimeFiscale, @RagioneSociale2, @DataAttivazione, @DataDisattivazione, @FLCorrispettiviVentilazioneIVA);
    SET @IDPV = SCOPE_IDENTITY();
    SELECT @TimeStampCol = TimeStampCol FROM PuntoVendita WHERE IDPV = @IDPV;
END
GO
CREATE PROCEDURE uspUpdPuntoVendita
    @IDPV INT, @IDClusterPrezzi INT, @Codice NVARCHAR(20), @CodChiusuraSettimanale INT, @RagioneSociale1 NVARCHAR(100), @IndirizzoSede NVARCHAR(100), @CAPSede NVARCHAR(10), @CittaSede NVARCHAR(100), @ProvinciaSede NVARCHAR(5), @IDNazioneSede INT, @PartitaIVA NVARCHAR(20), @CodiceFiscale NVARCHAR(20), @CAPAttivita NVARCHAR(10), @IndirizzoAttivita NVARCHAR(100), @ProvinciaAttivita NVARCHAR(5), @CittaAttivita NVARCHAR(100), @IDNazioneAttivita INT, @Descrizione NVARCHAR(100), @TPVariazioniCodVersione INT, @CodModelloCasse SMALLINT, @CodModelloBilance SMALLINT, @CodModelloEtichette SMALLINT, @IndirizzoEMail NVARCHAR(255), @FLMagEsterno BIT, @FLDeposito BIT, @ECommDataInvioVariazioni DATETIME, @ECommDataRicezioneOrdini DATETIME, @FatturaPA_FLAbilitaExport BIT, @FatturaPA_IDNazione INT, @FatturaPA_Codice NVARCHAR(7), @FatturaPA_CodRegimeFiscale INT, @RagioneSociale2 NVARCHAR(100), @DataAttivazione DATETIME, @DataDisattivazione DATETIME, @FLCorrispettiviVentilazioneIVA BIT,
    @OriginalTimeStampCol BINARY(8), @TimeStampCol BINARY(8) OUTPUT
AS
BEGIN
    UPDATE PuntoVendita SET IDClusterPrezzi = @IDClusterPrezzi, Codice = @Codice, CodChiusuraSettimanale = @CodChiusuraSettimanale, RagioneSociale1 = @RagioneSociale1, IndirizzoSede = @IndirizzoSede, CAPSede = @CAPSede, CittaSede = @CittaSede, ProvinciaSede = @ProvinciaSede, IDNazioneSede = @IDNazioneSede, PartitaIVA = @PartitaIVA, CodiceFiscale = @CodiceFiscale, CAPAttivita = @CAPAttivita, IndirizzoAttivita = @IndirizzoAttivita, ProvinciaAttivita = @ProvinciaAttivita, CittaAttivita = @CittaAttivita, IDNazioneAttivita = @IDNazioneAttivita, Descrizione = @Descrizione, TPVariazioniCodVersione = @TPVariazioniCodVersione, CodModelloCasse = @CodModelloCasse, CodModelloBilance = @CodModelloBilance, CodModelloEtichette = @CodModelloEtichette, IndirizzoEMail = @IndirizzoEMail, FLMagEsterno = @FLMagEsterno, FLDeposito = @FLDeposito, ECommDataInvioVariazioni = @ECommDataInvioVariazioni, ECommDataRicezioneOrdini = @ECommDataRicezioneOrdini, FatturaPA_FLAbilitaExport = @FatturaPA_FLAbilitaExport, FatturaPA_IDNazione = @FatturaPA_IDNazione, FatturaPA_Codice = @FatturaPA_Codice, FatturaPA_CodRegimeFiscale = @FatturaPA_CodRegimeFiscale, RagioneSociale2 = @RagioneSociale2, DataAttivazione = @DataAttivazione, DataDisattivazione = @DataDisattivazione, FLCorrispettiviVentilazioneIVA = @FLCorrispettiviVentilazioneIVA
    WHERE IDPV = @IDPV AND TimeStampCol = @OriginalTimeStampCol;
    IF @@ROWCOUNT = 0 RAISERROR('PuntoVendita changed or deleted by another user.', 16, 1);
    SELECT @TimeStampCol = TimeStampCol FROM PuntoVendita WHERE IDPV = @IDPV;
END
GO
CREATE PROCEDURE uspDelPuntoVendita @IDPV INT, @TimeStampCol BINARY(8)
AS
BEGIN
    DELETE FROM PuntoVendita WHERE IDPV = @IDPV AND TimeStampCol = @TimeStampCol;
    IF @@ROWCOUNT = 0 RAISERROR('PuntoVendita changed or deleted by another user.', 16, 1);
END
GO
CREATE PROCEDURE uspInsClusterPrezzi
    @Codice NVARCHAR(20), @Descrizione NVARCHAR(100),
    @TimeStampCol BINARY(8) OUTPUT, @IDClusterPrezzi INT OUTPUT
AS
BEGIN
    INSERT INTO ClusterPrezzi (Codice, Descrizione) VALUES (@Codice, @Descrizione);
    SET @IDClusterPrezzi = SCOPE_IDENTITY();
    SELECT @TimeStampCol = TimeStampCol FROM ClusterPrezzi WHERE IDClusterPrezzi = @IDClusterPrezzi;
END
GO
CREATE PROCEDURE uspUpdClusterPrezzi
    @IDClusterPrezzi INT, @Codice NVARCHAR(20), @Descrizione NVARCHAR(100),
    @OriginalTimeStampCol BINARY(8), @TimeStampCol BINARY(8) OUTPUT
AS
BEGIN
    UPDATE ClusterPrezzi SET Codice = @Codice, Descrizione = @Descrizione
    WHERE IDClusterPrezzi = @IDClusterPrezzi AND TimeStampCol = @OriginalTimeStampCol;
    IF @@ROWCOUNT = 0 RAISERROR('ClusterPrezzi changed or deleted by another user.', 16, 1);
    SELECT @TimeStampCol = TimeStampCol FROM ClusterPrezzi WHERE IDClusterPrezzi = @IDClusterPrezzi;
END
GO
CREATE PROCEDURE uspDelClusterPrezzi @IDClusterPrezzi INT, @TimeStampCol BINARY(8)
AS
BEGIN
    DELETE FROM ClusterPrezzi WHERE IDClusterPrezzi = @IDClusterPrezzi AND TimeStampCol = @TimeStampCol;
    IF @@ROWCOUNT = 0 RAISERROR('ClusterPrezzi changed or deleted by another user.', 16, 1);
END
GO
CREATE PROCEDURE uspInsLayoutEtichetta
    @Codice NVARCHAR(20), @CodTipo INT, @Descrizione NVARCHAR(100), @FileLayout NVARCHAR(260), @FLDefault BIT,
    @TimeStampCol BINARY(8) OUTPUT, @IDLayoutEtichetta INT OUTPUT
AS
BEGIN
    INSERT INTO Etichetta_Layout (Codice, CodTipo, Descrizione, FileLayout, FLDefault) VALUES (@Codice, @CodTipo, @Descrizione, @FileLayout, @FLDefault);
    SET @IDLayoutEtichetta = SCOPE_IDENTITY();
    SELECT @TimeStampCol = TimeStampCol FROM Etichetta_Layout WHERE IDLayoutEtichetta = @IDLayoutEtichetta;
END
GO
CREATE PROCEDURE uspUpdLayoutEtichetta
    @IDLayoutEtichetta INT, @Codice NVARCHAR(20), @CodTipo INT, @Descrizione NVARCHAR(100), @FileLayout NVARCHAR(260), @FLDefault BIT,
    @OriginalTimeStampCol BINARY(8), @TimeStampCol BINARY(8) OUTPUT
AS
BEGIN
    UPDATE Etichetta_Layout SET Codice = @Codice, CodTipo = @CodTipo, Descrizione = @Descrizione, FileLayout = @FileLayout, FLDefault = @FLDefault
    WHERE IDLayoutEtichetta = @IDLayoutEtichetta AND TimeStampCol = @OriginalTimeStampCol;
    IF @@ROWCOUNT = 0 RAISERROR('Etichetta_Layout changed or deleted by another user.', 16, 1);
    SELECT @TimeStampCol = TimeStampCol FROM Etichetta_Layout WHERE IDLayoutEtichetta = @IDLayoutEtichetta;
END
GO
CREATE PROCEDURE uspDelLayoutEtichetta @IDLayoutEtichetta INT, @TimeStampCol BINARY(8)
AS
BEGIN
    DELETE FROM Etichetta_Layout WHERE IDLayoutEtichetta = @IDLayoutEtichetta AND TimeStampCol = @TimeStampCol;
    IF @@ROWCOUNT = 0 RAISERROR('Etichetta_Layout changed or deleted by another user.', 16, 1);
END
GO
CREATE PROCEDURE uspInsRegistratoreCassa
    @IDPV INT, @Codice NVARCHAR(20), @Descrizione NVARCHAR(100), @CodModelloPrinter INT, @CodSottoModelloPrinter SMALLINT, @FP_ComPort NVARCHAR(20), @FP_BaudRate INT, @FP_DataBits TINYINT, @FP_Parity TINYINT, @FP_StopBits TINYINT, @FP_NumTransOnStart BIT, @TPTouch_PathCartellaDati NVARCHAR(260), @TPTouch_RemoteCmdAddress NVARCHAR(100), @TPTouch_RemoteCmdPort INT,
    @TimeStampCol BINARY(8) OUTPUT, @IDRegCassa INT OUTPUT
AS
BEGIN
    INSERT INTO RegistratoreCassa (IDPV, Codice, Descrizione, CodModelloPrinter, CodSottoModelloPrinter, FP_ComPort, FP_BaudRate, FP_DataBits, FP_Parity, FP_StopBits, FP_NumTransOnStart, TPTouch_PathCartellaDati, TPTouch_RemoteCmdAddress, TPTouch_RemoteCmdPort) VALUES (@IDPV, @Codice, @Descrizione, @CodModelloPrinter, @CodSottoModelloPrinter, @FP_ComPort, @FP_BaudRate, @FP_DataBits, @FP_Parity, @FP_StopBits, @FP_NumTransOnStart, @TPTouch_PathCartellaDati, @TPTouch_RemoteCmdAddress, @TPTouch_RemoteCmdPort);
    SET @IDRegCassa = SCOPE_IDENTITY();
    SELECT @TimeStampCol = TimeStampCol FROM RegistratoreCassa WHERE IDRegCassa = @IDRegCassa;
END
GO
CREATE PROCEDURE uspUpdRegistratoreCassa
    @IDRegCassa INT, @IDPV INT, @Codice NVARCHAR(20), @Descrizione NVARCHAR(100), @CodModelloPrinter INT, @CodSottoModelloPrinter SMALLINT, @FP_ComPort NVARCHAR(20), @FP_BaudRate INT, @FP_DataBits TINYINT, @FP_Parity TINYINT, @FP_StopBits TINYINT, @FP_NumTransOnStart BIT, @TPTouch_PathCartellaDati NVARCHAR(260), @TPTouch_RemoteCmdAddress NVARCHAR(100), @TPTouch_RemoteCmdPort INT,
    @OriginalTimeStampCol BINARY(8), @TimeStampCol BINARY(8) OUTPUT
AS
BEGIN
    UPDATE RegistratoreCassa SET IDPV = @IDPV, Codice = @Codice, Descrizione = @Descrizione, CodModelloPrinter = @CodModelloPrinter, CodSottoModelloPrinter = @CodSottoModelloPrinter, FP_ComPort = @FP_ComPort, FP_BaudRate = @FP_BaudRate, FP_DataBits = @FP_DataBits, FP_Parity = @FP_Parity, FP_StopBits = @FP_StopBits, FP_NumTransOnStart = @FP_NumTransOnStart, TPTouch_PathCartellaDati = @TPTouch_PathCartellaDati, TPTouch_RemoteCmdAddress = @TPTouch_RemoteCmdAddress, TPTouch_RemoteCmdPort = @TPTouch_RemoteCmdPort
    WHERE IDRegCassa = @IDRegCassa AND TimeStampCol = @OriginalTimeStampCol;
    IF @@ROWCOUNT = 0 RAISERROR('RegistratoreCassa changed or deleted by another user.', 16, 1);
    SELECT @TimeStampCol = TimeStampCol FROM RegistratoreCassa WHERE IDRegCassa = @IDRegCassa;
END
GO
CREATE PROCEDURE uspDelRegistratoreCassa @IDRegCassa INT, @TimeStampCol BINARY(8)
AS
BEGIN
    DELETE FROM RegistratoreCassa WHERE IDRegCassa = @IDRegCassa AND TimeStampCol = @TimeStampCol;
    IF @@ROWCOUNT = 0 RAISERROR('RegistratoreCassa changed or deleted by another user.', 16, 1);
END
GO
CREATE PROCEDURE uspInsRegistratoreCassaOperatore
    @IDPV INT, @FLAbilitato BIT, @Codice NVARCHAR(10), @Password NVARCHAR(200), @Descrizione NVARCHAR(100), @CodAbilitazioni BIGINT, @CodRapporti BIGINT, @PrelievoMax DECIMAL(12,2), @PrelievoMin DECIMAL(12,2), @VersamentoMax DECIMAL(12,2), @VersamentoMin DECIMAL(12,2), @ResoMax DECIMAL(12,2), @ResoMin DECIMAL(12,2), @Nota NVARCHAR(MAX),
    @TimeStampCol BINARY(8) OUTPUT, @IDOperatoreRegCassa INT OUTPUT
AS
BEGIN
    INSERT INTO RegistratoreCassa_Operatore (IDPV, FLAbilitato, Codice, Password, Descrizione, CodAbilitazioni, CodRapporti, PrelievoMax, PrelievoMin, VersamentoMax, VersamentoMin, ResoMax, ResoMin, Nota) VALUES (@IDPV, @FLAbilitato, @Codice, @Password, @Descrizione, @CodAbilitazioni, @CodRapporti, @PrelievoMax, @PrelievoMin, @VersamentoMax, @VersamentoMin, @ResoMax, @ResoMin, @Nota);
    SET @IDOperatoreRegCassa = SCOPE_IDENTITY();
    SELECT @TimeStampCol = TimeStampCol FROM RegistratoreCassa_Operatore WHERE IDOperatoreRegCassa = @IDOperatoreRegCassa;
END
GO
CREATE PROCEDURE uspUpdRegistratoreCassaOperatore
    @IDOperatoreRegCassa INT, @IDPV INT, @FLAbilitato BIT, @Codice NVARCHAR(10), @Password NVARCHAR(200), @Descrizione NVARCHAR(100), @CodAbilitazioni BIGINT, @CodRapporti BIGINT, @PrelievoMax DECIMAL(12,2), @PrelievoMin DECIMAL(12,2), @VersamentoMax DECIMAL(12,2), @VersamentoMin DECIMAL(12,2), @ResoMax DECIMAL(12,2), @ResoMin DECIMAL(12,2), @Nota NVARCHAR(MAX),
    @OriginalTimeStampCol BINARY(8), @TimeStampCol BINARY(8) OUTPUT
AS
BEGIN
    UPDATE RegistratoreCassa_Operatore SET IDPV = @IDPV, FLAbilitato = @FLAbilitato, Codice = @Codice, Password = @Password, Descrizione = @Descrizione, CodAbilitazioni = @CodAbilitazioni, CodRapporti = @CodRapporti, PrelievoMax = @PrelievoMax, PrelievoMin = @PrelievoMin, VersamentoMax = @VersamentoMax, VersamentoMin = @VersamentoMin, ResoMax = @ResoMax, ResoMin = @ResoMin, Nota = @Nota
    WHERE IDOperatoreRegCassa = @IDOperatoreRegCassa AND TimeStampCol = @OriginalTimeStampCol;
    IF @@ROWCOUNT = 0 RAISERROR('RegistratoreCassa_Operatore changed or deleted by another user.', 16, 1);
    SELECT @TimeStampCol = TimeStampCol FROM RegistratoreCassa_Operatore WHERE IDOperatoreRegCassa = @IDOperatoreRegCassa;
END
GO
CREATE PROCEDURE uspDelRegistratoreCassaOperatore @IDOperatoreRegCassa INT, @TimeStampCol BINARY(8)
AS
BEGIN
    DELETE FROM RegistratoreCassa_Operatore WHERE IDOperatoreRegCassa = @IDOperatoreRegCassa AND TimeStampCol = @TimeStampCol;
    IF @@ROWCOUNT = 0 RAISERROR('RegistratoreCassa_Operatore changed or deleted by another user.', 16, 1);
END
GO
CREATE PROCEDURE uspInsRegistratoreCassaTender
    @IDPV INT, @Codice NVARCHAR(20), @Descrizione NVARCHAR(100), @FLContanti BIT, @Nota NVARCHAR(MAX),
    @TimeStampCol BINARY(8) OUTPUT, @IDTenderRegCassa INT OUTPUT
AS
BEGIN
    INSERT INTO RegistratoreCassa_Tender (IDPV, Codice, Descrizione, FLContanti, Nota) VALUES (@IDPV, @Codice, @Descrizione, @FLContanti, @Nota);
    SET @IDTenderRegCassa = SCOPE_IDENTITY();
    SELECT @TimeStampCol = TimeStampCol FROM RegistratoreCassa_Tender WHERE IDTenderRegCassa = @IDTenderRegCassa;
END
GO
CREATE PROCEDURE uspUpdRegistratoreCassaTender
    @IDTenderRegCassa INT, @IDPV INT, @Codice NVARCHAR(20), @Descrizione NVARCHAR(100), @FLContanti BIT, @Nota NVARCHAR(MAX),
    @OriginalTimeStampCol BINARY(8), @TimeStampCol BINARY(8) OUTPUT
AS
BEGIN
    UPDATE RegistratoreCassa_Tender SET IDPV = @IDPV, Codice = @Codice, Descrizione = @Descrizione, FLContanti = @FLContanti, Nota = @Nota
    WHERE IDTenderRegCassa = @IDTenderRegCassa AND TimeStampCol = @OriginalTimeStampCol;
    IF @@ROWCOUNT = 0 RAISERROR('RegistratoreCassa_Tender changed or deleted by another user.', 16, 1);
    SELECT @TimeStampCol = TimeStampCol FROM RegistratoreCassa_Tender WHERE IDTenderRegCassa = @IDTenderRegCassa;
END
GO
CREATE PROCEDURE uspDelRegistratoreCassaTender @IDTenderRegCassa INT, @TimeStampCol BINARY(8)
AS
BEGIN
    DELETE FROM RegistratoreCassa_Tender WHERE IDTenderRegCassa = @IDTenderRegCassa AND TimeStampCol = @TimeStampCol;
    IF @@ROWCOUNT = 0 RAISERROR('RegistratoreCassa_Tender changed or deleted by another user.', 16, 1);
END
GO
CREATE PROCEDURE uspInsRegCassaEOD
    @IDRegCassa INT, @NumChiusura INT, @Data DATETIME, @Corrispettivo DECIMAL(19,4), @Progressivo DECIMAL(19,4), @ValAnnulli DECIMAL(19,4), @ValResi DECIMAL(19,4), @ValSconti DECIMAL(19,4), @NumTransAbortite SMALLINT, @ValTransAbortite DECIMAL(19,4), @CodStatoTrasm SMALLINT, @IDTrasm BIGINT,
    @TimeStampCol BINARY(8) OUTPUT, @IDRegCassaEOD BIGINT OUTPUT
AS
BEGIN
    INSERT INTO RegistratoreCassa_EOD (IDRegCassa, NumChiusura, Data, Corrispettivo, Progressivo, ValAnnulli, ValResi, ValSconti, NumTransAbortite, ValTransAbortite, CodStatoTrasm, IDTrasm) VALUES (@IDRegCassa, @NumChiusura, @Data, @Corrispettivo, @Progressivo, @ValAnnulli, @ValResi, @ValSconti, @NumTransAbortite, @ValTransAbortite, @CodStatoTrasm, @IDTrasm);
    SET @IDRegCassaEOD = SCOPE_IDENTITY();
    SELECT @TimeStampCol = TimeStampCol FROM RegistratoreCassa_EOD WHERE IDRegCassaEOD = @IDRegCassaEOD;
END
GO
CREATE PROCEDURE uspUpdRegCassaEOD
    @IDRegCassaEOD BIGINT, @IDRegCassa INT, @NumChiusura INT, @Data DATETIME, @Corrispettivo DECIMAL(19,4), @Progressivo DECIMAL(19,4), @ValAnnulli DECIMAL(19,4), @ValResi DECIMAL(19,4), @ValSconti DECIMAL(19,4), @NumTransAbortite SMALLINT, @ValTransAbortite DECIMAL(19,4), @CodStatoTrasm SMALLINT, @IDTrasm BIGINT,
    @OriginalTimeStampCol BINARY(8), @TimeStampCol BINARY(8) OUTPUT
AS
BEGIN
    UPDATE RegistratoreCassa_EOD SET IDRegCassa = @IDRegCassa, NumChiusura = @NumChiusura, Data = @Data, Corrispettivo = @Corrispettivo, Progressivo = @Progressivo, ValAnnulli = @ValAnnulli, ValResi = @ValResi, ValSconti = @ValSconti, NumTransAbortite = @NumTransAbortite, ValTransAbortite = @ValTransAbortite, CodStatoTrasm = @CodStatoTrasm, IDTrasm = @IDTrasm
    WHERE IDRegCassaEOD = @IDRegCassaEOD AND TimeStampCol = @OriginalTimeStampCol;
    IF @@ROWCOUNT = 0 RAISERROR('RegistratoreCassa_EOD changed or deleted by another user.', 16, 1);
    SELECT @TimeStampCol = TimeStampCol FROM RegistratoreCassa_EOD WHERE IDRegCassaEOD = @IDRegCassaEOD;
END
GO
CREATE PROCEDURE uspInsRegCassaRiepilogoIVA
    @IDRegCassaEOD BIGINT, @Aliquota DECIMAL(5,2), @Imponibile DECIMAL(19,4), @Imposta DECIMAL(19,4), @Totale DECIMAL(19,4),
    @TimeStampCol BINARY(8) OUTPUT, @IDRegCassaRiepilogoIVA BIGINT OUTPUT
AS
BEGIN
    INSERT INTO RegistratoreCassa_RiepilogoIVA (IDRegCassaEOD, Aliquota, Imponibile, Imposta, Totale) VALUES (@IDRegCassaEOD, @Aliquota, @Imponibile, @Imposta, @Totale);
    SET @IDRegCassaRiepilogoIVA = SCOPE_IDENTITY();
    SELECT @TimeStampCol = TimeStampCol FROM RegistratoreCassa_RiepilogoIVA WHERE IDRegCassaRiepilogoIVA = @IDRegCassaRiepilogoIVA;
END
GO
CREATE PROCEDURE uspUpdRegCassaRiepilogoIVA
    @IDRegCassaRiepilogoIVA BIGINT, @IDRegCassaEOD BIGINT, @Aliquota DECIMAL(5,2), @Imponibile DECIMAL(19,4), @Imposta DECIMAL(19,4), @Totale DECIMAL(19,4),
    @OriginalTimeStampCol BINARY(8), @TimeStampCol BINARY(8) OUTPUT
AS
BEGIN
    UPDATE RegistratoreCassa_RiepilogoIVA SET IDRegCassaEOD = @IDRegCassaEOD, Aliquota = @Aliquota, Imponibile = @Imponibile, Imposta = @Imposta, Totale = @Totale
    WHERE IDRegCassaRiepilogoIVA = @IDRegCassaRiepilogoIVA AND TimeStampCol = @OriginalTimeStampCol;
    IF @@ROWCOUNT = 0 RAISERROR('RegistratoreCassa_RiepilogoIVA changed or deleted by another user.', 16, 1);
    SELECT @TimeStampCol = TimeStampCol FROM RegistratoreCassa_RiepilogoIVA WHERE IDRegCassaRiepilogoIVA = @IDRegCassaRiepilogoIVA;
END
GO
CREATE PROCEDURE uspInsInfoCtrlIncasso
    @IDPV INT, @IDRegCassa INT, @Data DATETIME, @Corrispettivo DECIMAL(19,4), @VersamentiBanca DECIMAL(19,4), @UsciteCassa DECIMAL(19,4), @FLInfoVerificatate BIT, @LogModifiche NVARCHAR(MAX), @Nota NVARCHAR(MAX),
    @TimeStampCol BINARY(8) OUTPUT, @IDInfoCtrlIncasso BIGINT OUTPUT
AS
BEGIN
    INSERT INTO InfoCtrlIncasso (IDPV, IDRegCassa, Data, Corrispettivo, VersamentiBanca, UsciteCassa, FLInfoVerificate, LogModifiche, Nota) VALUES (@IDPV, @IDRegCassa, @Data, @Corrispettivo, @VersamentiBanca, @UsciteCassa, @FLInfoVerificatate, @LogModifiche, @Nota);
    SET @IDInfoCtrlIncasso = SCOPE_IDENTITY();
    SELECT @TimeStampCol = TimeStampCol FROM InfoCtrlIncasso WHERE IDInfoCtrlIncasso = @IDInfoCtrlIncasso;
END
GO
CREATE PROCEDURE uspUpdInfoCtrlIncasso
    @IDInfoCtrlIncasso BIGINT, @IDPV INT, @IDRegCassa INT, @Data DATETIME, @Corrispettivo DECIMAL(19,4), @VersamentiBanca DECIMAL(19,4), @UsciteCassa DECIMAL(19,4), @FLInfoVerificatate BIT, @LogModifiche NVARCHAR(MAX), @Nota NVARCHAR(MAX),
    @OriginalTimeStampCol BINARY(8), @TimeStampCol BINARY(8) OUTPUT
AS
BEGIN
    UPDATE InfoCtrlIncasso SET IDPV = @IDPV, IDRegCassa = @IDRegCassa, Data = @Data, Corrispettivo = @Corrispettivo, VersamentiBanca = @VersamentiBanca, UsciteCassa = @UsciteCassa, FLInfoVerificate = @FLInfoVerificatate, LogModifiche = @LogModifiche, Nota = @Nota
    WHERE IDInfoCtrlIncasso = @IDInfoCtrlIncasso AND TimeStampCol = @OriginalTimeStampCol;
    IF @@ROWCOUNT = 0 RAISERROR('InfoCtrlIncasso changed or deleted by another user.', 16, 1);
    SELECT @TimeStampCol = TimeStampCol FROM InfoCtrlIncasso WHERE IDInfoCtrlIncasso = @IDInfoCtrlIncasso;
END
GO
CREATE PROCEDURE uspInsInfoCtrlIncasso_AliquotaIVA
    @IDInfoCtrlIncasso BIGINT, @Aliquota DECIMAL(5,2), @Importo DECIMAL(19,4), @Nota NVARCHAR(MAX),
    @TimeStampCol BINARY(8) OUTPUT
AS
BEGIN
    INSERT INTO InfoCtrlIncasso_AliquotaIVA (IDInfoCtrlIncasso, Aliquota, Importo, Nota) VALUES (@IDInfoCtrlIncasso, @Aliquota, @Importo, @Nota);
    SELECT @TimeStampCol = TimeStampCol FROM InfoCtrlIncasso_AliquotaIVA WHERE IDInfoCtrlIncasso = @IDInfoCtrlIncasso AND Aliquota = @Aliquota;
END
GO
CREATE PROCEDURE uspInsInfoCtrlIncasso_CricuitoCashless
    @IDInfoCtrlIncasso BIGINT, @IDCircuitoCassless INT, @Importo DECIMAL(19,4), @Nota NVARCHAR(MAX),
    @TimeStampCol BINARY(8) OUTPUT
AS
BEGIN
    INSERT INTO InfoCtrlIncasso_CricuitoCashless (IDInfoCtrlIncasso, IDCircuitoCassless, Importo, Nota) VALUES (@IDInfoCtrlIncasso, @IDCircuitoCassless, @Importo, @Nota);
    SELECT @TimeStampCol = TimeStampCol FROM InfoCtrlIncasso_CricuitoCashless WHERE IDInfoCtrlIncasso = @IDInfoCtrlIncasso AND IDCircuitoCassless = @IDCircuitoCassless;
END
GO
CREATE PROCEDURE uspGetCalendarioPuntoVendita @IDPV INT, @Anno INT
AS
BEGIN
    SELECT IDPV, Data, DATEPART(dd, Data) AS Giorno, FLGiornoChiusura, FLDCPresente, FLDCInfoIVAPresenti, FLDCImportato, CodStato
    FROM PuntoVendita_Calendario WHERE IDPV = @IDPV AND DATEPART(yy, Data) = @Anno ORDER BY Data;
END
GO
CREATE PROCEDURE uspInsHoReCaReparto
    @IDPV INT, @Codice NVARCHAR(20), @Descrizione NVARCHAR(100), @FLLotterie BIT, @FLBanco BIT, @FLTavoli BIT, @FLProfiloTerm1 BIT, @FLProfiloTerm2 BIT, @FLProfiloTerm3 BIT, @IDAliquotaIVAVendita INT, @IDAliquotaIVAMescita INT, @TastoCodDimensione SMALLINT, @TastoColoreSfondo INT, @TastoColoreCarattere INT, @TastoFontFLPredefinito BIT, @TastoFontSize TINYINT, @TastoFontName NVARCHAR(50), @TastoFontFLGrassetto BIT,
    @TimeStampCol BINARY(8) OUTPUT, @IDHoReCaReparto INT OUTPUT
AS
BEGIN
    INSERT INTO HoReCa_Reparto (IDPV, Codice, Descrizione, FLLotterie, FLBanco, FLTavoli, FLProfiloTerm1, FLProfiloTerm2, FLProfiloTerm3, IDAliquotaIVAVendita, IDAliquotaIVAMescita, TastoCodDimensione, TastoColoreSfondo, TastoColoreCarattere, TastoFontFLPredefinito, TastoFontSize, TastoFontName, TastoFontFLGrassetto) VALUES (@IDPV, @Codice, @Descrizione, @FLLotterie, @FLBanco, @FLTavoli, @FLProfiloTerm1, @FLProfiloTerm2, @FLProfiloTerm3, @IDAliquotaIVAVendita, @IDAliquotaIVAMescita, @TastoCodDimensione, @TastoColoreSfondo, @TastoColoreCarattere, @TastoFontFLPredefinito, @TastoFontSize, @TastoFontName, @TastoFontFLGrassetto);
    SET @IDHoReCaReparto = SCOPE_IDENTITY();
    SELECT @TimeStampCol = TimeStampCol FROM HoReCa_Reparto WHERE IDHoReCaReparto = @IDHoReCaReparto;
END
GO
CREATE PROCEDURE uspUpdHoReCaReparto
    @IDHoReCaReparto INT, @IDPV INT, @Codice NVARCHAR(20), @Descrizione NVARCHAR(100), @FLLotterie BIT, @FLBanco BIT, @FLTavoli BIT, @FLProfiloTerm1 BIT, @FLProfiloTerm2 BIT, @FLProfiloTerm3 BIT, @IDAliquotaIVAVendita INT, @IDAliquotaIVAMescita INT, @TastoCodDimensione SMALLINT, @TastoColoreSfondo INT, @TastoColoreCarattere INT, @TastoFontFLPredefinito BIT, @TastoFontSize TINYINT, @TastoFontName NVARCHAR(50), @TastoFontFLGrassetto BIT,
    @OriginalTimeStampCol BINARY(8), @TimeStampCol BINARY(8) OUTPUT
AS
BEGIN
    UPDATE HoReCa_Reparto SET IDPV = @IDPV, Codice = @Codice, Descrizione = @Descrizione, FLLotterie = @FLLotterie, FLBanco = @FLBanco, FLTavoli = @FLTavoli, FLProfiloTerm1 = @FLProfiloTerm1, FLProfiloTerm2 = @FLProfiloTerm2, FLProfiloTerm3 = @FLProfiloTerm3, IDAliquotaIVAVendita = @IDAliquotaIVAVendita, IDAliquotaIVAMescita = @IDAliquotaIVAMescita, TastoCodDimensione = @TastoCodDimensione, TastoColoreSfondo = @TastoColoreSfondo, TastoColoreCarattere = @TastoColoreCarattere, TastoFontFLPredefinito = @TastoFontFLPredefinito, TastoFontSize = @TastoFontSize, TastoFontName = @TastoFontName, TastoFontFLGrassetto = @TastoFontFLGrassetto
    WHERE IDHoReCaReparto = @IDHoReCaReparto AND TimeStampCol = @OriginalTimeStampCol;
    IF @@ROWCOUNT = 0 RAISERROR('HoReCa_Reparto changed or deleted by another user.', 16, 1);
    SELECT @TimeStampCol = TimeStampCol FROM HoReCa_Reparto WHERE IDHoReCaReparto = @IDHoReCaReparto;
END
GO
CREATE PROCEDURE uspDelHoReCaReparto @IDHoReCaReparto INT, @TimeStampCol BINARY(8)
AS
BEGIN
    DELETE FROM HoReCa_Reparto WHERE IDHoReCaReparto = @IDHoReCaReparto AND TimeStampCol = @TimeStampCol;
    IF @@ROWCOUNT = 0 RAISERROR('HoReCa_Reparto changed or deleted by another user.', 16, 1);
END
GO
CREATE PROCEDURE uspGetElencoHoReCaRepartiExport @IDPV INT
AS
BEGIN
    SELECT * FROM viewHoReCa_Reparto WHERE IDPV = @IDPV ORDER BY Codice;
END
GO
CREATE PROCEDURE uspInsHoReCaCentroPrep
    @IDPV INT, @Codice NVARCHAR(20), @Descrizione NVARCHAR(100),
    @TimeStampCol BINARY(8) OUTPUT, @IDHoReCaCentroPrep INT OUTPUT
AS
BEGIN
    INSERT INTO HoReCa_CentroPreparazione (IDPV, Codice, Descrizione) VALUES (@IDPV, @Codice, @Descrizione);
    SET @IDHoReCaCentroPrep = SCOPE_IDENTITY();
    SELECT @TimeStampCol = TimeStampCol FROM HoReCa_CentroPreparazione WHERE IDHoReCaCentroPrep = @IDHoReCaCentroPrep;
END
GO
CREATE PROCEDURE uspUpdHoReCaCentroPrep
    @IDHoReCaCentroPrep INT, @IDPV INT, @Codice NVARCHAR(20), @Descrizione NVARCHAR(100),
    @OriginalTimeStampCol BINARY(8), @TimeStampCol BINARY(8) OUTPUT
AS
BEGIN
    UPDATE HoReCa_CentroPreparazione SET IDPV = @IDPV, Codice = @Codice, Descrizione = @Descrizione
    WHERE IDHoReCaCentroPrep = @IDHoReCaCentroPrep AND TimeStampCol = @OriginalTimeStampCol;
    IF @@ROWCOUNT = 0 RAISERROR('HoReCa_CentroPreparazione changed or deleted by another user.', 16, 1);
    SELECT @TimeStampCol = TimeStampCol FROM HoReCa_CentroPreparazione WHERE IDHoReCaCentroPrep = @IDHoReCaCentroPrep;
END
GO
CREATE PROCEDURE uspDelHoReCaCentroPrep @IDHoReCaCentroPrep INT, @TimeStampCol BINARY(8)
AS
BEGIN
    DELETE FROM HoReCa_CentroPreparazione WHERE IDHoReCaCentroPrep = @IDHoReCaCentroPrep AND TimeStampCol = @TimeStampCol;
    IF @@ROWCOUNT = 0 RAISERROR('HoReCa_CentroPreparazione changed or deleted by another user.', 16, 1);
END
GO
CREATE PROCEDURE uspInsMagProd
    @IDPV INT, @Codice NVARCHAR(20), @Descrizione NVARCHAR(100),
    @TimeStampCol BINARY(8) OUTPUT, @IDMagProd INT OUTPUT
AS
BEGIN
    INSERT INTO MagazzinoProduzione (IDPV, Codice, Descrizione) VALUES (@IDPV, @Codice, @Descrizione);
    SET @IDMagProd = SCOPE_IDENTITY();
    SELECT @TimeStampCol = TimeStampCol FROM MagazzinoProduzione WHERE IDMagProd = @IDMagProd;
END
GO
CREATE PROCEDURE uspUpdMagProd
    @IDMagProd INT, @IDPV INT, @Codice NVARCHAR(20), @Descrizione NVARCHAR(100),
    @OriginalTimeStampCol BINARY(8), @TimeStampCol BINARY(8) OUTPUT
AS
BEGIN
    UPDATE MagazzinoProduzione SET IDPV = @IDPV, Codice = @Codice, Descrizione = @Descrizione
    WHERE IDMagProd = @IDMagProd AND TimeStampCol = @OriginalTimeStampCol;
    IF @@ROWCOUNT = 0 RAISERROR('MagazzinoProduzione changed or deleted by another user.', 16, 1);
    SELECT @TimeStampCol = TimeStampCol FROM MagazzinoProduzione WHERE IDMagProd = @IDMagProd;
END
GO
CREATE PROCEDURE uspDelMagProd @IDMagProd INT, @TimeStampCol BINARY(8)
AS
BEGIN
    DELETE FROM MagazzinoProduzione WHERE IDMagProd = @IDMagProd AND TimeStampCol = @TimeStampCol;
    IF @@ROWCOUNT = 0 RAISERROR('MagazzinoProduzione changed or deleted by another user.', 16, 1);
END
GO
CREATE PROCEDURE uspInsOperatoreProd
    @IDPV INT, @Codice NVARCHAR(20), @Descrizione NVARCHAR(100), @CostoOrario DECIMAL(19,4), @FLAttivo BIT,
    @TimeStampCol BINARY(8) OUTPUT, @IDOperatoreProd INT OUTPUT
AS
BEGIN
    INSERT INTO OperatoreProduzione (IDPV, Codice, Descrizione, CostoOrario, FLAttivo) VALUES (@IDPV, @Codice, @Descrizione, @CostoOrario, @FLAttivo);
    SET @IDOperatoreProd = SCOPE_IDENTITY();
    SELECT @TimeStampCol = TimeStampCol FROM OperatoreProduzione WHERE IDOperatoreProd = @IDOperatoreProd;
END
GO
CREATE PROCEDURE uspUpdOperatoreProd
    @IDOperatoreProd INT, @IDPV INT, @Codice NVARCHAR(20), @Descrizione NVARCHAR(100), @CostoOrario DECIMAL(19,4), @FLAttivo BIT,
    @OriginalTimeStampCol BINARY(8), @TimeStampCol BINARY(8) OUTPUT
AS
BEGIN
    UPDATE OperatoreProduzione SET IDPV = @IDPV, Codice = @Codice, Descrizione = @Descrizione, CostoOrario = @CostoOrario, FLAttivo = @FLAttivo
    WHERE IDOperatoreProd = @IDOperatoreProd AND TimeStampCol = @OriginalTimeStampCol;
    IF @@ROWCOUNT = 0 RAISERROR('OperatoreProduzione changed or deleted by another user.', 16, 1);
    SELECT @TimeStampCol = TimeStampCol FROM OperatoreProduzione WHERE IDOperatoreProd = @IDOperatoreProd;
END
GO
CREATE PROCEDURE uspDelOperatoreProd @IDOperatoreProd INT, @TimeStampCol BINARY(8)
AS
BEGIN
    DELETE FROM OperatoreProduzione WHERE IDOperatoreProd = @IDOperatoreProd AND TimeStampCol = @TimeStampCol;
    IF @@ROWCOUNT = 0 RAISERROR('OperatoreProduzione changed or deleted by another user.', 16, 1);
END
GO
CREATE PROCEDURE uspInsRepProd
    @IDPV INT, @Codice NVARCHAR(20), @Descrizione NVARCHAR(100),
    @TimeStampCol BINARY(8) OUTPUT, @IDRepProd INT OUTPUT
AS
BEGIN
    INSERT INTO RepartoProduzione (IDPV, Codice, Descrizione) VALUES (@IDPV, @Codice, @Descrizione);
    SET @IDRepProd = SCOPE_IDENTITY();
    SELECT @TimeStampCol = TimeStampCol FROM RepartoProduzione WHERE IDRepProd = @IDRepProd;
END
GO
CREATE PROCEDURE uspUpdRepProd
    @IDRepProd INT, @IDPV INT, @Codice NVARCHAR(20), @Descrizione NVARCHAR(100),
    @OriginalTimeStampCol BINARY(8), @TimeStampCol BINARY(8) OUTPUT
AS
BEGIN
    UPDATE RepartoProduzione SET IDPV = @IDPV, Codice = @Codice, Descrizione = @Descrizione
    WHERE IDRepProd = @IDRepProd AND TimeStampCol = @OriginalTimeStampCol;
    IF @@ROWCOUNT = 0 RAISERROR('RepartoProduzione changed or deleted by another user.', 16, 1);
    SELECT @TimeStampCol = TimeStampCol FROM RepartoProduzione WHERE IDRepProd = @IDRepProd;
END
GO
CREATE PROCEDURE uspDelRepProd @IDRepProd INT, @TimeStampCol BINARY(8)
AS
BEGIN
    DELETE FROM RepartoProduzione WHERE IDRepProd = @IDRepProd AND TimeStampCol = @TimeStampCol;
    IF @@ROWCOUNT = 0 RAISERROR('RepartoProduzione changed or deleted by another user.', 16, 1);
END
GO
CREATE PROCEDURE uspInsCompDistintaBase
    @CodTipo SMALLINT, @Codice NVARCHAR(20), @Descrizione NVARCHAR(100), @CodTipoUtilizzo INT, @PercScarto DECIMAL(9,4),
    @TimeStampCol BINARY(8) OUTPUT, @IDCompDistintaBase INT OUTPUT
AS
BEGIN
    INSERT INTO ComponenteDistintaBase (CodTipo, Codice, Descrizione, CodTipoUtilizzo, PercScarto) VALUES (@CodTipo, @Codice, @Descrizione, @CodTipoUtilizzo, @PercScarto);
    SET @IDCompDistintaBase = SCOPE_IDENTITY();
    SELECT @TimeStampCol = TimeStampCol FROM ComponenteDistintaBase WHERE IDCompDistintaBase = @IDCompDistintaBase;
END
GO
CREATE PROCEDURE uspUpdCompDistintaBase
    @IDCompDistintaBase INT, @CodTipo SMALLINT, @Codice NVARCHAR(20), @Descrizione NVARCHAR(100), @CodTipoUtilizzo INT, @PercScarto DECIMAL(9,4),
    @OriginalTimeStampCol BINARY(8), @TimeStampCol BINARY(8) OUTPUT
AS
BEGIN
    UPDATE ComponenteDistintaBase SET CodTipo = @CodTipo, Codice = @Codice, Descrizione = @Descrizione, CodTipoUtilizzo = @CodTipoUtilizzo, PercScarto = @PercScarto
    WHERE IDCompDistintaBase = @IDCompDistintaBase AND TimeStampCol = @OriginalTimeStampCol;
    IF @@ROWCOUNT = 0 RAISERROR('ComponenteDistintaBase changed or deleted by another user.', 16, 1);
    SELECT @TimeStampCol = TimeStampCol FROM ComponenteDistintaBase WHERE IDCompDistintaBase = @IDCompDistintaBase;
END
GO
CREATE PROCEDURE uspDelCompDistintaBase @IDCompDistintaBase INT, @TimeStampCol BINARY(8)
AS
BEGIN
    DELETE FROM ComponenteDistintaBase WHERE IDCompDistintaBase = @IDCompDistintaBase AND TimeStampCol = @TimeStampCol;
    IF @@ROWCOUNT = 0 RAISERROR('ComponenteDistintaBase changed or deleted by another user.', 16, 1);
END
GO
CREATE PROCEDURE uspSaveCompMagProdDiffInv
    @IDCompDistintaBase INT, @IDMagProd INT, @IDUnitaMisura INT, @Data DATETIME, @QtaDiffInv DECIMAL(18,3)
AS
BEGIN
    INSERT INTO ComponenteMagazzinoProduzione_DiffInv (IDCompDistintaBase, IDMagProd, IDUnitaMisura, Data, QtaDiffInv)
    VALUES (@IDCompDistintaBase, @IDMagProd, @IDUnitaMisura, @Data, @QtaDiffInv);
END
GO
CREATE PROCEDURE uspGetAssortimentoCompMagProd @IDMagProd INT
AS
BEGIN
    SELECT c.IDCompDistintaBase, @IDMagProd AS IDMagProd, ISNULL(MAX(d.IDUnitaMisura), -1) AS IDUnitaMisura, c.Codice, c.Descrizione, MAX(um.Sigla) AS SiglaUM,
        ISNULL(SUM(d.QtaDiffInv), 0) AS QtaGiacenza, 0 AS ValGiacenza, ISNULL(SUM(d.QtaDiffInv), 0) AS NewQtaGiacenza, 0 AS DiffQtaGiacenza
    FROM ComponenteDistintaBase c
        LEFT JOIN ComponenteMagazzinoProduzione_DiffInv d ON d.IDCompDistintaBase = c.IDCompDistintaBase AND d.IDMagProd = @IDMagProd
        LEFT JOIN UnitaMisura um ON um.IDUnitaMisura = d.IDUnitaMisura
    WHERE c.CodTipo = 1
    GROUP BY c.IDCompDistintaBase, c.Codice, c.Descrizione
    ORDER BY c.Codice;
END
GO
CREATE PROCEDURE uspInsImpExcelTestata
    @CodTipo SMALLINT, @Descrizione NVARCHAR(100), @FullFileName NVARCHAR(260), @FLRigaTestata BIT, @OffSetRighe SMALLINT, @NomeFoglio NVARCHAR(100), @IDClusterPrezzi INT, @IDFornitore INT, @IDReparto INT, @IDCategoria INT, @IDClasse INT, @IDAliquotaIVA INT, @IDUnitaMisuraAcq INT, @FLSelFile BIT, @FLAzzeraOrdinabilita BIT, @FLChiediDateValidita BIT, @FLImportaDescArtForn BIT, @FLUsaPrimoFoglio BIT, @FLUsaDescrArtForn BIT, @FLUsaUnitaMisuraConf BIT, @FLUsaUnitaMisuraAcq BIT, @FLUsaAlberoMerceologico BIT, @FLUsaPrezzoVendConsigliato BIT, @FLSpostaCodiciCassa BIT, @FLSpostaCodiciArtForn BIT, @DecArrotondamento TINYINT, @Nota NVARCHAR(MAX),
    @TimeStampCol BINARY(8) OUTPUT, @IDImpExcelTestata INT OUTPUT
AS
BEGIN
    INSERT INTO ImpExcelTestata (CodTipo, Descrizione, FullFileName, FLRigaTestata, OffSetRighe, NomeFoglio, IDClusterPrezzi, IDFornitore, IDReparto, IDCategoria, IDClasse, IDAliquotaIVA, IDUnitaMisuraAcq, FLSelFile, FLAzzeraOrdinabilita, FLChiediDateValidita, FLImportaDescArtForn, FLUsaPrimoFoglio, FLUsaDescrArtForn, FLUsaUnitaMisuraConf, FLUsaUnitaMisuraAcq, FLUsaAlberoMerceologico, FLUsaPrezzoVendConsigliato, FLSpostaCodiciCassa, FLSpostaCodiciArtForn, DecArrotondamento, Nota) VALUES (@CodTipo, @Descrizione, @FullFileName, @FLRigaTestata, @OffSetRighe, @NomeFoglio, @IDClusterPrezzi, @IDFornitore, @IDReparto, @IDCategoria, @IDClasse, @IDAliquotaIVA, @IDUnitaMisuraAcq, @FLSelFile, @FLAzzeraOrdinabilita, @FLChiediDateValidita, @FLImportaDescArtForn, @FLUsaPrimoFoglio, @FLUsaDescrArtForn, @FLUsaUnitaMisuraConf, @FLUsaUnitaMisuraAcq, @FLUsaAlberoMerceologico, @FLUsaPrezzoVendConsigliato, @FLSpostaCodiciCassa, @FLSpostaCodiciArtForn, @DecArrotondamento, @Nota);
    SET @IDImpExcelTestata = SCOPE_IDENTITY();
    SELECT @TimeStampCol = TimeStampCol FROM ImpExcelTestata WHERE IDImpExcelTestata = @IDImpExcelTestata;
END
GO
CREATE PROCEDURE uspUpdImpExcelTestata
    @IDImpExcelTestata INT, @CodTipo SMALLINT, @Descrizione NVARCHAR(100), @FullFileName NVARCHAR(260), @FLRigaTestata BIT, @OffSetRighe SMALLINT, @NomeFoglio NVARCHAR(100), @IDClusterPrezzi INT, @IDFornitore INT, @IDReparto INT, @IDCategoria INT, @IDClasse INT, @IDAliquotaIVA INT, @IDUnitaMisuraAcq INT, @FLSelFile BIT, @FLAzzeraOrdinabilita BIT, @FLChiediDateValidita BIT, @FLImportaDescArtForn BIT, @FLUsaPrimoFoglio BIT, @FLUsaDescrArtForn BIT, @FLUsaUnitaMisuraConf BIT, @FLUsaUnitaMisuraAcq BIT, @FLUsaAlberoMerceologico BIT, @FLUsaPrezzoVendConsigliato BIT, @FLSpostaCodiciCassa BIT, @FLSpostaCodiciArtForn BIT, @DecArrotondamento TINYINT, @Nota NVARCHAR(MAX),
    @OriginalTimeStampCol BINARY(8), @TimeStampCol BINARY(8) OUTPUT
AS
BEGIN
    UPDATE ImpExcelTestata SET CodTipo = @CodTipo, Descrizione = @Descrizione, FullFileName = @FullFileName, FLRigaTestata = @FLRigaTestata, OffSetRighe = @OffSetRighe, NomeFoglio = @NomeFoglio, IDClusterPrezzi = @IDClusterPrezzi, IDFornitore = @IDFornitore, IDReparto = @IDReparto, IDCategoria = @IDCategoria, IDClasse = @IDClasse, IDAliquotaIVA = @IDAliquotaIVA, IDUnitaMisuraAcq = @IDUnitaMisuraAcq, FLSelFile = @FLSelFile, FLAzzeraOrdinabilita = @FLAzzeraOrdinabilita, FLChiediDateValidita = @FLChiediDateValidita, FLImportaDescArtForn = @FLImportaDescArtForn, FLUsaPrimoFoglio = @FLUsaPrimoFoglio, FLUsaDescrArtForn = @FLUsaDescrArtForn, FLUsaUnitaMisuraConf = @FLUsaUnitaMisuraConf, FLUsaUnitaMisuraAcq = @FLUsaUnitaMisuraAcq, FLUsaAlberoMerceologico = @FLUsaAlberoMerceologico, FLUsaPrezzoVendConsigliato = @FLUsaPrezzoVendConsigliato, FLSpostaCodiciCassa = @FLSpostaCodiciCassa, FLSpostaCodiciArtForn = @FLSpostaCodiciArtForn, DecArrotondamento = @DecArrotondamento, Nota = @Nota
    WHERE IDImpExcelTestata = @IDImpExcelTestata AND TimeStampCol = @OriginalTimeStampCol;
    IF @@ROWCOUNT = 0 RAISERROR('ImpExcelTestata changed or deleted by another user.', 16, 1);
    SELECT @TimeStampCol = TimeStampCol FROM ImpExcelTestata WHERE IDImpExcelTestata = @IDImpExcelTestata;
END
GO
CREATE PROCEDURE uspDelImpExcelTestata @IDImpExcelTestata INT, @TimeStampCol BINARY(8)
AS
BEGIN
    DELETE FROM ImpExcelTestata WHERE IDImpExcelTestata = @IDImpExcelTestata AND TimeStampCol = @TimeStampCol;
    IF @@ROWCOUNT = 0 RAISERROR('ImpExcelTestata changed or deleted by another user.', 16, 1);
END
GO
CREATE PROCEDURE uspInsImpExcelMapColonna
    @IDImpExcelTestata INT, @CodColonna NVARCHAR(10), @NomeColonna NVARCHAR(100), @NumColonna SMALLINT, @CodInfoAnagExcel NVARCHAR(3),
    @TimeStampCol BINARY(8) OUTPUT
AS
BEGIN
    INSERT INTO ImpExcelMapColonna (IDImpExcelTestata, CodColonna, NomeColonna, NumColonna, CodInfoAnagExcel) VALUES (@IDImpExcelTestata, @CodColonna, @NomeColonna, @NumColonna, @CodInfoAnagExcel);
    SELECT @TimeStampCol = TimeStampCol FROM ImpExcelMapColonna WHERE IDImpExcelTestata = @IDImpExcelTestata AND CodColonna = @CodColonna;
END
GO
