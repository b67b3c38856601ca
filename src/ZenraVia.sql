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
