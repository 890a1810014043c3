-- Schema of the ThemenManagement database as far as this library uses it: the tables with the
-- columns the data classes read, and every stored procedure they call. T-SQL for SQL Server;
-- the SQL Server stand-in in stubs/SqlServer loads the same file. Batches end with GO.

CREATE TABLE Kommunikation (
    KommunikationNr int NOT NULL PRIMARY KEY,
    ThemaNr int,
    Bezeichnung varchar(255),
    aktiv bit,
    erstellt_am datetime,
    mutiert_am datetime,
    mutierer int
)
GO

CREATE TABLE Zielgruppe (
    ZielgruppeNr int NOT NULL PRIMARY KEY,
    Bezeichnung varchar(255),
    Beschreibung varchar(255),
    aktiv bit,
    erstellt_am datetime,
    mutiert_am datetime,
    mutierer int
)
GO

CREATE TABLE KommunikationAuspraegung_Zielgruppe (
    KommAuspraegungZielgruppeNr int NOT NULL PRIMARY KEY,
    Kommunikationauspraegungnr int,
    Zielgruppenr int,
    aktiv bit,
    erstellt_am datetime,
    mutiert_am datetime,
    mutierer int
)
GO

CREATE TABLE KommunkationAuspraegung (
    KommunikationAuspraegungNr int NOT NULL PRIMARY KEY,
    KommunikationNr int,
    Bezeichnung varchar(255),
    Beschreibung varchar(255),
    Dokument image,
    RTFText varchar(max),
    aktiv bit,
    erstellt_am datetime,
    mutiert_am datetime,
    mutierer int
)
GO

CREATE TABLE Mitarbeiter (
    Mitarbeiternr int NOT NULL PRIMARY KEY,
    Name varchar(255),
    Vorname varchar(255),
    Tgnummer varchar(50)
)
GO

-- One row per key name; Wert is the number handed out last.
CREATE TABLE MyKey_Tabelle (
    KeyName varchar(255) NOT NULL PRIMARY KEY,
    Wert int NOT NULL
)
GO

-- Free text of one key and type, kept for the topic ThemaNr.
CREATE TABLE Freitext (
    Keyvalue int NOT NULL,
    Typ int NOT NULL,
    ThemaNr int,
    Text varchar(4096),
    PRIMARY KEY (Keyvalue, Typ)
)
GO

-- Development entries of a topic; rows with the same ThemaEntwicklungnr are one entry and its
-- later changes.
CREATE TABLE ThemaEntwicklung (
    ThemaEntwicklungnr int NOT NULL,
    ThemaNr int NOT NULL,
    Bezeichnung varchar(255),
    mutiert_am datetime NOT NULL,
    mutierer int,
    PRIMARY KEY (ThemaEntwicklungnr, mutiert_am)
)
GO

CREATE PROCEDURE dbo.pr_Kommunikation_Insert
    @iKommunikationNr int,
    @iThemaNr int,
    @sBezeichnung varchar(255),
    @baktiv bit,
    @daerstellt_am datetime,
    @damutiert_am datetime,
    @imutierer int,
    @iErrorCode int OUTPUT
AS
BEGIN
    INSERT INTO Kommunikation (KommunikationNr, ThemaNr, Bezeichnung, aktiv, erstellt_am, mutiert_am, mutierer)
    VALUES (@iKommunikationNr, @iThemaNr, @sBezeichnung, @baktiv, @daerstellt_am, @damutiert_am, @imutierer);
    SET @iErrorCode = @@ERROR;
END
GO

CREATE PROCEDURE dbo.pr_Kommunikation_Update
    @iKommunikationNr int,
    @iThemaNr int,
    @sBezeichnung varchar(255),
    @baktiv bit,
    @daerstellt_am datetime,
    @damutiert_am datetime,
    @imutierer int,
    @iErrorCode int OUTPUT
AS
BEGIN
    UPDATE Kommunikation
    SET ThemaNr = @iThemaNr,
        Bezeichnung = @sBezeichnung,
        aktiv = @baktiv,
        erstellt_am = @daerstellt_am,
        mutiert_am = @damutiert_am,
        mutierer = @imutierer
    WHERE KommunikationNr = @iKommunikationNr;
    SET @iErrorCode = @@ERROR;
END
GO

CREATE PROCEDURE dbo.pr_Kommunikation_Delete
    @iKommunikationNr int,
    @iErrorCode int OUTPUT
AS
BEGIN
    DELETE FROM Kommunikation WHERE KommunikationNr = @iKommunikationNr;
    SET @iErrorCode = @@ERROR;
END
GO

CREATE PROCEDURE dbo.pr_Kommunikation_SelectOne
    @iKommunikationNr int,
    @iErrorCode int OUTPUT
AS
BEGIN
    SELECT * FROM Kommunikation WHERE KommunikationNr = @iKommunikationNr;
    SET @iErrorCode = @@ERROR;
END
GO

CREATE PROCEDURE dbo.pr_Kommunikation_SelectAll
    @iErrorCode int OUTPUT
AS
BEGIN
    SELECT * FROM Kommunikation ORDER BY KommunikationNr;
    SET @iErrorCode = @@ERROR;
END
GO

CREATE PROCEDURE dbo.pr_Zielgruppe_Insert
    @iZielgruppeNr int,
    @sBezeichnung varchar(255),
    @sBeschreibung varchar(255),
    @baktiv bit,
    @daerstellt_am datetime,
    @damutiert_am datetime,
    @imutierer int,
    @iErrorCode int OUTPUT
AS
BEGIN
    INSERT INTO Zielgruppe (ZielgruppeNr, Bezeichnung, Beschreibung, aktiv, erstellt_am, mutiert_am, mutierer)
    VALUES (@iZielgruppeNr, @sBezeichnung, @sBeschreibung, @baktiv, @daerstellt_am, @damutiert_am, @imutierer);
    SET @iErrorCode = @@ERROR;
END
GO

CREATE PROCEDURE dbo.pr_Zielgruppe_Update
    @iZielgruppeNr int,
    @sBezeichnung varchar(255),
    @sBeschreibung varchar(255),
    @baktiv bit,
    @daerstellt_am datetime,
    @damutiert_am datetime,
    @imutierer int,
    @iErrorCode int OUTPUT
AS
BEGIN
    UPDATE Zielgruppe
    SET Bezeichnung = @sBezeichnung,
        Beschreibung = @sBeschreibung,
        aktiv = @baktiv,
        erstellt_am = @daerstellt_am,
        mutiert_am = @damutiert_am,
        mutierer = @imutierer
    WHERE ZielgruppeNr = @iZielgruppeNr;
    SET @iErrorCode = @@ERROR;
END
GO

CREATE PROCEDURE dbo.pr_Zielgruppe_Delete
    @iZielgruppeNr int,
    @iErrorCode int OUTPUT
AS
BEGIN
    DELETE FROM Zielgruppe WHERE ZielgruppeNr = @iZielgruppeNr;
    SET @iErrorCode = @@ERROR;
END
GO

CREATE PROCEDURE dbo.pr_Zielgruppe_SelectOne
    @iZielgruppeNr int,
    @iErrorCode int OUTPUT
AS
BEGIN
    SELECT * FROM Zielgruppe WHERE ZielgruppeNr = @iZielgruppeNr;
    SET @iErrorCode = @@ERROR;
END
GO

CREATE PROCEDURE dbo.pr_Zielgruppe_SelectAll
    @iErrorCode int OUTPUT
AS
BEGIN
    SELECT * FROM Zielgruppe ORDER BY ZielgruppeNr;
    SET @iErrorCode = @@ERROR;
END
GO

CREATE PROCEDURE dbo.pr_KommunikationAuspraegung_Zielgruppe_Insert
    @iKommAuspraegungZielgruppeNr int,
    @iKommunikationauspraegungnr int,
    @iZielgruppenr int,
    @baktiv bit,
    @daerstellt_am datetime,
    @damutiert_am datetime,
    @imutierer int,
    @iErrorCode int OUTPUT
AS
BEGIN
    INSERT INTO KommunikationAuspraegung_Zielgruppe (KommAuspraegungZielgruppeNr, Kommunikationauspraegungnr, Zielgruppenr, aktiv, erstellt_am, mutiert_am, mutierer)
    VALUES (@iKommAuspraegungZielgruppeNr, @iKommunikationauspraegungnr, @iZielgruppenr, @baktiv, @daerstellt_am, @damutiert_am, @imutierer);
    SET @iErrorCode = @@ERROR;
END
GO

CREATE PROCEDURE dbo.pr_KommunikationAuspraegung_Zielgruppe_Update
    @iKommAuspraegungZielgruppeNr int,
    @iKommunikationauspraegungnr int,
    @iZielgruppenr int,
    @baktiv bit,
    @daerstellt_am datetime,
    @damutiert_am datetime,
    @imutierer int,
    @iErrorCode int OUTPUT
AS
BEGIN
    UPDATE KommunikationAuspraegung_Zielgruppe
    SET Kommunikationauspraegungnr = @iKommunikationauspraegungnr,
        Zielgruppenr = @iZielgruppenr,
        aktiv = @baktiv,
        erstellt_am = @daerstellt_am,
        mutiert_am = @damutiert_am,
        mutierer = @imutierer
    WHERE KommAuspraegungZielgruppeNr = @iKommAuspraegungZielgruppeNr;
    SET @iErrorCode = @@ERROR;
END
GO

CREATE PROCEDURE dbo.pr_KommunikationAuspraegung_Zielgruppe_Delete
    @iKommAuspraegungZielgruppeNr int,
    @iErrorCode int OUTPUT
AS
BEGIN
    DELETE FROM KommunikationAuspraegung_Zielgruppe WHERE KommAuspraegungZielgruppeNr = @iKommAuspraegungZielgruppeNr;
    SET @iErrorCode = @@ERROR;
END
GO

CREATE PROCEDURE dbo.pr_KommunikationAuspraegung_Zielgruppe_SelectOne
    @iKommAuspraegungZielgruppeNr int,
    @iErrorCode int OUTPUT
AS
BEGIN
    SELECT * FROM KommunikationAuspraegung_Zielgruppe WHERE KommAuspraegungZielgruppeNr = @iKommAuspraegungZielgruppeNr;
    SET @iErrorCode = @@ERROR;
END
GO

CREATE PROCEDURE dbo.pr_KommunikationAuspraegung_Zielgruppe_SelectAll
    @iErrorCode int OUTPUT
AS
BEGIN
    SELECT * FROM KommunikationAuspraegung_Zielgruppe ORDER BY KommAuspraegungZielgruppeNr;
    SET @iErrorCode = @@ERROR;
END
GO

CREATE PROCEDURE dbo.pr_KommunkationAuspraegung_Insert
    @iKommunikationAuspraegungNr int,
    @iKommunikationNr int,
    @sBezeichnung varchar(255),
    @sBeschreibung varchar(255),
    @blobDokument image,
    @sRTFText varchar(max),
    @baktiv bit,
    @daerstellt_am datetime,
    @damutiert_am datetime,
    @imutierer int,
    @iErrorCode int OUTPUT
AS
BEGIN
    INSERT INTO KommunkationAuspraegung (KommunikationAuspraegungNr, KommunikationNr, Bezeichnung, Beschreibung, Dokument, RTFText, aktiv, erstellt_am, mutiert_am, mutierer)
    VALUES (@iKommunikationAuspraegungNr, @iKommunikationNr, @sBezeichnung, @sBeschreibung, @blobDokument, @sRTFText, @baktiv, @daerstellt_am, @damutiert_am, @imutierer);
    SET @iErrorCode = @@ERROR;
END
GO

CREATE PROCEDURE dbo.pr_KommunkationAuspraegung_Update
    @iKommunikationAuspraegungNr int,
    @iKommunikationNr int,
    @sBezeichnung varchar(255),
    @sBeschreibung varchar(255),
    @blobDokument image,
    @sRTFText varchar(max),
    @baktiv bit,
    @daerstellt_am datetime,
    @damutiert_am datetime,
    @imutierer int,
    @iErrorCode int OUTPUT
AS
BEGIN
    UPDATE KommunkationAuspraegung
    SET KommunikationNr = @iKommunikationNr,
        Bezeichnung = @sBezeichnung,
        Beschreibung = @sBeschreibung,
        Dokument = @blobDokument,
        RTFText = @sRTFText,
        aktiv = @baktiv,
        erstellt_am = @daerstellt_am,
        mutiert_am = @damutiert_am,
        mutierer = @imutierer
    WHERE KommunikationAuspraegungNr = @iKommunikationAuspraegungNr;
    SET @iErrorCode = @@ERROR;
END
GO

CREATE PROCEDURE dbo.pr_KommunkationAuspraegung_Delete
    @iKommunikationAuspraegungNr int,
    @iErrorCode int OUTPUT
AS
BEGIN
    DELETE FROM KommunkationAuspraegung WHERE KommunikationAuspraegungNr = @iKommunikationAuspraegungNr;
    SET @iErrorCode = @@ERROR;
END
GO

CREATE PROCEDURE dbo.pr_KommunkationAuspraegung_SelectOne
    @iKommunikationAuspraegungNr int,
    @iErrorCode int OUTPUT
AS
BEGIN
    SELECT * FROM KommunkationAuspraegung WHERE KommunikationAuspraegungNr = @iKommunikationAuspraegungNr;
    SET @iErrorCode = @@ERROR;
END
GO

CREATE PROCEDURE dbo.pr_KommunkationAuspraegung_SelectAll
    @iErrorCode int OUTPUT
AS
BEGIN
    SELECT * FROM KommunkationAuspraegung ORDER BY KommunikationAuspraegungNr;
    SET @iErrorCode = @@ERROR;
END
GO

CREATE PROCEDURE dbo.pr_Mitarbeiter_SelectOne
    @iMitarbeiternr int,
    @iErrorCode int OUTPUT
AS
BEGIN
    SELECT * FROM Mitarbeiter WHERE Mitarbeiternr = @iMitarbeiternr;
    SET @iErrorCode = @@ERROR;
END
GO

-- Counts the named key up by one (a new name starts at 1) and returns the new number as Wert.
CREATE PROCEDURE dbo.pr_MyKey_Tabelle_get_dbkey
    @sKeyName varchar(255),
    @iErrorCode int OUTPUT
AS
BEGIN
    INSERT INTO MyKey_Tabelle (KeyName, Wert)
    SELECT @sKeyName, 0
    WHERE NOT EXISTS (SELECT 1 FROM MyKey_Tabelle WHERE KeyName = @sKeyName);
    UPDATE MyKey_Tabelle SET Wert = Wert + 1 WHERE KeyName = @sKeyName;
    SELECT Wert FROM MyKey_Tabelle WHERE KeyName = @sKeyName;
    SET @iErrorCode = @@ERROR;
END
GO

-- The target groups linked to one variant.
CREATE PROCEDURE dbo.sp_get_Zielgruppen
    @KommunikationAuspraegungnr int
AS
BEGIN
    SELECT Zielgruppenr FROM KommunikationAuspraegung_Zielgruppe
    WHERE Kommunikationauspraegungnr = @KommunikationAuspraegungnr;
END
GO

-- @Zielgruppe is the group's Bezeichnung. Checked links the group unless it is linked already;
-- unchecked removes the link.
CREATE PROCEDURE dbo.sp_set_kommunikationauspraegung_zielgruppe
    @kommunikationauspraegungnr int,
    @Zielgruppe varchar(255),
    @checked int,
    @mutierer int
AS
BEGIN
    INSERT INTO KommunikationAuspraegung_Zielgruppe
        (KommAuspraegungZielgruppeNr, Kommunikationauspraegungnr, Zielgruppenr, aktiv, erstellt_am, mutiert_am, mutierer)
    SELECT (SELECT COALESCE(MAX(KommAuspraegungZielgruppeNr), 0) + 1 FROM KommunikationAuspraegung_Zielgruppe),
        @kommunikationauspraegungnr, z.ZielgruppeNr, 1, CURRENT_TIMESTAMP, CURRENT_TIMESTAMP, @mutierer
    FROM Zielgruppe z
    WHERE z.Bezeichnung = @Zielgruppe AND @checked <> 0
        AND NOT EXISTS (SELECT 1 FROM KommunikationAuspraegung_Zielgruppe kz
                        WHERE kz.Kommunikationauspraegungnr = @kommunikationauspraegungnr
                            AND kz.Zielgruppenr = z.ZielgruppeNr);
    DELETE FROM KommunikationAuspraegung_Zielgruppe
    WHERE @checked = 0 AND Kommunikationauspraegungnr = @kommunikationauspraegungnr
        AND Zielgruppenr IN (SELECT ZielgruppeNr FROM Zielgruppe WHERE Bezeichnung = @Zielgruppe);
END
GO

-- Stores the free text of one key and type, replacing an earlier one.
CREATE PROCEDURE dbo.sp_update_freitext
    @Keyvalue int,
    @text varchar(4096),
    @TYPE int,
    @Themanr int
AS
BEGIN
    DELETE FROM Freitext WHERE Keyvalue = @Keyvalue AND Typ = @TYPE;
    INSERT INTO Freitext (Keyvalue, Typ, ThemaNr, Text) VALUES (@Keyvalue, @TYPE, @Themanr, @text);
END
GO

-- The variants of one communication that hold a document.
CREATE PROCEDURE dbo.sp_get_Kommunikationauspraegung_mit_dokumenten
    @Kommunikationnr int
AS
BEGIN
    SELECT KommunikationAuspraegungNr AS Kommunikationauspraegungnr FROM KommunkationAuspraegung
    WHERE KommunikationNr = @Kommunikationnr AND Dokument IS NOT NULL
    ORDER BY KommunikationAuspraegungNr;
END
GO

-- Development entries of a topic, the rows of one ThemaEntwicklungnr together and oldest first;
-- @Order 1 sorts the entries by ascending number, any other value by descending number.
-- mutierer comes back as the employee's Tgnummer.
CREATE PROCEDURE dbo.sp_get_entwicklungseintraege
    @Themanr int,
    @Order int = 1
AS
BEGIN
    SELECT e.ThemaEntwicklungnr, e.Bezeichnung, e.mutiert_am, m.Tgnummer AS mutierer
    FROM ThemaEntwicklung e INNER JOIN Mitarbeiter m ON m.Mitarbeiternr = e.mutierer
    WHERE e.ThemaNr = @Themanr
    ORDER BY CASE WHEN @Order = 1 THEN e.ThemaEntwicklungnr ELSE -e.ThemaEntwicklungnr END, e.mutiert_am;
END
GO
