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
