-- Funktionen und Prozeduren, die TORTERIO.BLL im SQL aufruft (T-SQL, SQL Server). Nach db/schema.sql ausführen.
-- Was jede tun muss, steht im Kommentar darüber. Die SQLite-Vertretung (stubs/SqlServerStandIn) führt diese Datei nicht
-- aus: sie braucht dieselben Funktionen in .NET (siehe db/README.md, Abschnitt Funktionen).

-- spSplitString(@string, @delimiter): Tabelle mit einer Spalte pnr, je Teil der Liste eine Zeile (leere Teile entfallen).
CREATE FUNCTION [dbo].[spSplitString] (@string NVARCHAR(MAX), @delimiter NVARCHAR(10))
RETURNS @result TABLE (pnr NVARCHAR(MAX))
AS
BEGIN
	DECLARE @pos INT
	DECLARE @part NVARCHAR(MAX)
	SET @string = ISNULL(@string, '')
	WHILE LEN(@string) > 0
	BEGIN
		SET @pos = CHARINDEX(@delimiter, @string)
		IF @pos = 0
		BEGIN
			SET @part = @string
			SET @string = ''
		END
		ELSE
		BEGIN
			SET @part = LEFT(@string, @pos - 1)
			SET @string = SUBSTRING(@string, @pos + LEN(@delimiter), LEN(@string))
		END
		IF LEN(@part) > 0 INSERT INTO @result (pnr) VALUES (@part)
	END
	RETURN
END
GO
-- FromX14Date(@x): Datum aus 'yyyyMMddHHmmss' (X14-Datum der Wartungsinstanzen), sonst NULL.
CREATE FUNCTION [dbo].[FromX14Date] (@x NVARCHAR(14))
RETURNS DATETIME
AS
BEGIN
	IF @x IS NULL OR LEN(@x) < 8 RETURN NULL
	SET @x = LEFT(@x + '000000', 14)
	RETURN CONVERT(DATETIME, STUFF(STUFF(STUFF(SUBSTRING(@x, 1, 8) + ' ' + SUBSTRING(@x, 9, 6), 16, 0, ':'), 14, 0, ':'), 9, 0, ''), 112)
END
GO
-- tox14Date(@d): 'yyyyMMddHHmmss' aus einem Datum.
CREATE FUNCTION [dbo].[tox14Date] (@d DATETIME)
RETURNS NVARCHAR(14)
AS
BEGIN
	RETURN CONVERT(NVARCHAR(8), @d, 112) + REPLACE(CONVERT(NVARCHAR(8), @d, 108), ':', '')
END
GO
-- FromX8Date_DDMMYYYY(@x): Datum aus 'ddMMyyyy' oder 'dd.MM.yyyy' (Personendaten), sonst NULL.
CREATE FUNCTION [dbo].[FromX8Date_DDMMYYYY] (@x NVARCHAR(10))
RETURNS DATETIME
AS
BEGIN
	SET @x = REPLACE(@x, '.', '')
	IF @x IS NULL OR LEN(@x) <> 8 RETURN NULL
	RETURN CONVERT(DATETIME, SUBSTRING(@x, 5, 4) + SUBSTRING(@x, 3, 2) + SUBSTRING(@x, 1, 2), 112)
END
GO
-- fnGetFileName(@path, @separator): der Teil nach dem letzten Trennzeichen (Dateiname eines Pfads).
CREATE FUNCTION [dbo].[fnGetFileName] (@path NVARCHAR(MAX), @separator NVARCHAR(1))
RETURNS NVARCHAR(MAX)
AS
BEGIN
	IF @path IS NULL OR CHARINDEX(@separator, @path) = 0 RETURN @path
	RETURN RIGHT(@path, CHARINDEX(@separator, REVERSE(@path)) - 1)
END
GO
-- GetXmlValue(@xml, @name): Text des ersten Elements @name im XML (z.B. OT_TICKETS.Ticket), sonst NULL.
CREATE FUNCTION [dbo].[GetXmlValue] (@xml NVARCHAR(MAX), @name NVARCHAR(255))
RETURNS NVARCHAR(MAX)
AS
BEGIN
	DECLARE @x XML = TRY_CONVERT(XML, @xml)
	RETURN @x.value('(//*[local-name()=sql:variable("@name")]/text())[1]', 'nvarchar(max)')
END
GO
-- ResolvePNRs(@pnrs, @delimiter): die Liste der PNR, in der jede virtuelle Person (T_FMS_PERSON_VIRTUELLE.RefPNR) durch
-- die Liste der ihr zugewiesenen realen Personen (ZuwPNR) ersetzt ist; jede PNR endet mit @delimiter.
CREATE FUNCTION [dbo].[ResolvePNRs] (@pnrs NVARCHAR(MAX), @delimiter NVARCHAR(10))
RETURNS NVARCHAR(MAX)
AS
BEGIN
	DECLARE @result NVARCHAR(MAX) = ''
	SELECT @result = @result + CASE WHEN v.RefPNR IS NULL THEN s.pnr + @delimiter
		WHEN ISNULL(v.ZuwPNR, '') = '' THEN ''
		WHEN RIGHT(v.ZuwPNR, 1) = @delimiter THEN v.ZuwPNR ELSE v.ZuwPNR + @delimiter END
	FROM [dbo].[spSplitString](@pnrs, @delimiter) s
	LEFT JOIN [dbo].[T_FMS_PERSON_VIRTUELLE] v ON v.RefPNR = s.pnr
	RETURN @result
END
GO
-- PnrsToEmails(@pnrs, @separator): die E-Mail-Adressen der Personen der ';'-Liste (aktive ixUser, sonst
-- T_telvz_vwMitarbeiterErw, wie FMCommon.GetEmailFromPNR), mit @separator verbunden.
CREATE FUNCTION [dbo].[PnrsToEmails] (@pnrs NVARCHAR(MAX), @separator NVARCHAR(10))
RETURNS NVARCHAR(MAX)
AS
BEGIN
	DECLARE @result NVARCHAR(MAX)
	SELECT @result = ISNULL(@result + @separator, '') + m.Email FROM (
		SELECT DISTINCT COALESCE(u.Email, t.Email) AS Email
		FROM [dbo].[spSplitString](@pnrs, ';') s
		LEFT JOIN [dbo].[ixUser] u ON u.PNR = s.pnr AND u.Status = 10
		LEFT JOIN [dbo].[T_telvz_vwMitarbeiterErw] t ON t.Id = s.pnr
	) m WHERE ISNULL(m.Email, '') <> ''
	RETURN ISNULL(@result, '')
END
GO
-- PnrsToNames(@pnrs, @delimiter, @prefix, @suffix): "Nachname Vorname" je PNR der Liste, mit ', ' verbunden, je Name
-- zwischen @prefix und @suffix.
CREATE FUNCTION [dbo].[PnrsToNames] (@pnrs NVARCHAR(MAX), @delimiter NVARCHAR(10), @prefix NVARCHAR(50), @suffix NVARCHAR(50))
RETURNS NVARCHAR(MAX)
AS
BEGIN
	DECLARE @result NVARCHAR(MAX)
	SELECT @result = ISNULL(@result + ', ', '') + ISNULL(@prefix, '') + LTRIM(ISNULL(p.FNAM, '') + ' ' + ISNULL(p.VNAM, '')) + ISNULL(@suffix, '')
	FROM [dbo].[spSplitString](@pnrs, @delimiter) s INNER JOIN [dbo].[T_FMS_PERSON] p ON p.PNR = s.pnr
	RETURN ISNULL(@result, '')
END
GO
-- ResolveVirtFirmaId(@firmaId, @datum, @assignId): die Firma, die die virtuelle Firma @firmaId an @datum vertritt
-- (T_FIRMENVERWALTUNG_VIRT_ZUW_SCHL: Zeitraum DATE_FROM..DATE_TO der virtuellen Firma FIRMA_ID; T_FIRMENVERWALTUNG_VIRT_ZUW
-- ohne ANSPR_ID: die zugewiesene Firma ZUW_ID), sonst @firmaId.
CREATE FUNCTION [dbo].[ResolveVirtFirmaId] (@firmaId INT, @datum DATETIME, @assignId INT)
RETURNS INT
AS
BEGIN
	DECLARE @result INT
	SELECT TOP 1 @result = z.ZUW_ID FROM [dbo].[T_FIRMENVERWALTUNG_VIRT_ZUW_SCHL] s
	INNER JOIN [dbo].[T_FIRMENVERWALTUNG_VIRT_ZUW] z ON z.ASSIGN_ID = s.ASSIGN_ID AND z.ANSPR_ID IS NULL
	WHERE s.FIRMA_ID = @firmaId AND (@assignId IS NULL OR s.ASSIGN_ID = @assignId)
	AND (s.DATE_FROM IS NULL OR s.DATE_FROM <= @datum) AND (s.DATE_TO IS NULL OR s.DATE_TO >= @datum)
	RETURN ISNULL(@result, @firmaId)
END
GO
-- ResolveVirtFirmaName(@firmaId, @datum, @zusatz): Name der Firma @firmaId; ist ihr als virtueller Firma an @datum eine
-- Firma zugewiesen (T_FIRMENVERWALTUNG_VIRT_ZUW.ZUW_ID im Zeitraum aus T_FIRMENVERWALTUNG_VIRT_ZUW_SCHL), folgt
-- " (@zusatz Name der zugewiesenen)".
CREATE FUNCTION [dbo].[ResolveVirtFirmaName] (@firmaId INT, @datum DATETIME, @zusatz NVARCHAR(50))
RETURNS NVARCHAR(MAX)
AS
BEGIN
	DECLARE @zugew NVARCHAR(MAX)
	SELECT TOP 1 @zugew = f.Firma FROM [dbo].[T_FIRMENVERWALTUNG_VIRT_ZUW] z
	INNER JOIN [dbo].[T_FIRMENVERWALTUNG_VIRT_ZUW_SCHL] s ON s.ASSIGN_ID = z.ASSIGN_ID
	INNER JOIN [dbo].[T_FIRMENVERWALTUNG] f ON f.AutoId = z.ZUW_ID
	WHERE z.FIRMA_ID = @firmaId AND z.ANSPR_ID IS NULL
	AND (s.DATE_FROM IS NULL OR s.DATE_FROM <= @datum) AND (s.DATE_TO IS NULL OR s.DATE_TO >= @datum)
	RETURN (SELECT Firma FROM [dbo].[T_FIRMENVERWALTUNG] WHERE AutoId = @firmaId) + ISNULL(' (' + @zusatz + ' ' + @zugew + ')', '')
END
GO
-- ResolveVirtFirmaAnsprName(@ansprId, @datum, @zusatz): Name des Ansprechpartners @ansprId; ist ihm als Ansprechpartner
-- einer virtuellen Firma an @datum ein Ansprechpartner zugewiesen (T_FIRMENVERWALTUNG_VIRT_ZUW: ANSPR_ID, ZUW_ID), folgt
-- " (@zusatz Name des zugewiesenen)".
CREATE FUNCTION [dbo].[ResolveVirtFirmaAnsprName] (@ansprId INT, @datum DATETIME, @zusatz NVARCHAR(50))
RETURNS NVARCHAR(MAX)
AS
BEGIN
	DECLARE @zugew NVARCHAR(MAX)
	SELECT TOP 1 @zugew = a.Ansprechperson FROM [dbo].[T_FIRMENVERWALTUNG_VIRT_ZUW] z
	INNER JOIN [dbo].[T_FIRMENVERWALTUNG_VIRT_ZUW_SCHL] s ON s.ASSIGN_ID = z.ASSIGN_ID
	INNER JOIN [dbo].[T_FIRMENVERWALTUNG_ANSPRECHPARTNER] a ON a.AutoID = z.ZUW_ID
	WHERE z.ANSPR_ID = @ansprId
	AND (s.DATE_FROM IS NULL OR s.DATE_FROM <= @datum) AND (s.DATE_TO IS NULL OR s.DATE_TO >= @datum)
	RETURN (SELECT Ansprechperson FROM [dbo].[T_FIRMENVERWALTUNG_ANSPRECHPARTNER] WHERE AutoID = @ansprId) + ISNULL(' (' + @zusatz + ' ' + @zugew + ')', '')
END
GO
-- RKV.IsPointInArea(@areaId, @x, @y): 1, wenn der Punkt in der Fläche RKV.T_ITEMS_AREA.ID liegt (Umriss POINTS
-- 'x y;x y;...', Strahlverfahren über die Kanten), sonst 0.
CREATE FUNCTION [RKV].[IsPointInArea] (@areaId INT, @x FLOAT, @y FLOAT)
RETURNS INT
AS
BEGIN
	DECLARE @pts NVARCHAR(MAX) = (SELECT POINTS FROM [RKV].[T_ITEMS_AREA] WHERE ID = @areaId) + ';'
	DECLARE @pos INT, @p NVARCHAR(100), @x0 FLOAT, @y0 FLOAT, @x1 FLOAT, @y1 FLOAT, @xf FLOAT, @yf FLOAT, @c INT = 0, @first BIT = 1
	WHILE LEN(@pts) > 0
	BEGIN
		SET @pos = CHARINDEX(';', @pts)
		SET @p = LTRIM(RTRIM(LEFT(@pts, @pos - 1)))
		SET @pts = SUBSTRING(@pts, @pos + 1, LEN(@pts))
		IF CHARINDEX(' ', @p) > 0
		BEGIN
			SET @x1 = CONVERT(FLOAT, LEFT(@p, CHARINDEX(' ', @p) - 1))
			SET @y1 = CONVERT(FLOAT, SUBSTRING(@p, CHARINDEX(' ', @p) + 1, 100))
			IF @first = 1 SELECT @xf = @x1, @yf = @y1, @first = 0
			ELSE IF ((@y0 > @y AND @y1 <= @y) OR (@y0 <= @y AND @y1 > @y)) AND @x < (@x1 - @x0) * (@y - @y0) / (@y1 - @y0) + @x0 SET @c = @c + 1
			SELECT @x0 = @x1, @y0 = @y1
		END
	END
	IF @first = 0 AND ((@y0 > @y AND @yf <= @y) OR (@y0 <= @y AND @yf > @y)) AND @x < (@xf - @x0) * (@y - @y0) / (@yf - @y0) + @x0 SET @c = @c + 1
	RETURN @c % 2
END
GO
-- TORTERIO_DOX.GetHIDPart(@hid, @from, @to): Teile @from..@to (0-basiert) der Element-HID (Teile mit '.' getrennt).
CREATE FUNCTION [TORTERIO_DOX].[GetHIDPart] (@hid NVARCHAR(255), @from INT, @to INT)
RETURNS NVARCHAR(255)
AS
BEGIN
	DECLARE @result NVARCHAR(255)
	DECLARE @i INT = 0
	SELECT @result = ISNULL(@result + '.', '') + s.pnr, @i = @i + 1
	FROM (SELECT pnr, ROW_NUMBER() OVER (ORDER BY (SELECT 1)) - 1 AS n FROM [dbo].[spSplitString](@hid, '.')) s
	WHERE s.n BETWEEN @from AND @to
	RETURN @result
END
GO
-- TORTERIO_DOX.GetHIDParent(@hid): die HID ohne ihren letzten Teil.
CREATE FUNCTION [TORTERIO_DOX].[GetHIDParent] (@hid NVARCHAR(255))
RETURNS NVARCHAR(255)
AS
BEGIN
	IF CHARINDEX('.', ISNULL(@hid, '')) = 0 RETURN NULL
	RETURN LEFT(@hid, LEN(@hid) - CHARINDEX('.', REVERSE(@hid)))
END
GO
-- TORTERIO_DOX.GetElementIntend(@hid): Tiefe eines Elements im Anlagenbaum (PIDX.INTEND).
CREATE FUNCTION [TORTERIO_DOX].[GetElementIntend] (@hid NVARCHAR(255))
RETURNS INT
AS
BEGIN
	RETURN (SELECT TOP 1 INTEND FROM [TORTERIO_DOX].[PIDX] WHERE HID = @hid)
END
GO
-- TORTERIO_DOX.GetFullElementName(@hid, @separator, @from): die Namen (PIDX.NAME) des Elements und seiner Eltern ab Stufe
-- @from, von oben nach unten, mit @separator verbunden.
CREATE FUNCTION [TORTERIO_DOX].[GetFullElementName] (@hid NVARCHAR(255), @separator NVARCHAR(10), @from INT)
RETURNS NVARCHAR(MAX)
AS
BEGIN
	DECLARE @result NVARCHAR(MAX)
	DECLARE @h NVARCHAR(255) = @hid
	DECLARE @n INT = LEN(@hid) - LEN(REPLACE(@hid, '.', ''))
	WHILE @h IS NOT NULL AND @n >= @from
	BEGIN
		SELECT TOP 1 @result = NAME + ISNULL(@separator + @result, '') FROM [TORTERIO_DOX].[PIDX] WHERE HID = @h
		SET @h = [TORTERIO_DOX].[GetHIDParent](@h)
		SET @n = @n - 1
	END
	RETURN @result
END
GO
-- TORTERIO_DOX.GetFullElementName2Line(@hid, @separator, @from): wie GetFullElementName, das Element selbst in einer
-- zweiten Zeile.
CREATE FUNCTION [TORTERIO_DOX].[GetFullElementName2Line] (@hid NVARCHAR(255), @separator NVARCHAR(10), @from INT)
RETURNS NVARCHAR(MAX)
AS
BEGIN
	DECLARE @parent NVARCHAR(MAX) = [TORTERIO_DOX].[GetFullElementName]([TORTERIO_DOX].[GetHIDParent](@hid), @separator, @from)
	DECLARE @name NVARCHAR(MAX) = (SELECT TOP 1 NAME FROM [TORTERIO_DOX].[PIDX] WHERE HID = @hid)
	RETURN ISNULL(@parent + CHAR(13) + CHAR(10), '') + ISNULL(@name, '')
END
GO
-- RKV.GetAttValue(@attributes, @name): der Wert nach @name (z.B. 'BEZEICHNUNG:') in der Attributliste eines Planelements
-- (T_ITEMS_AREA.ATTRIBUTES, Einträge mit ';' oder Zeilenumbruch getrennt).
CREATE FUNCTION [RKV].[GetAttValue] (@attributes NVARCHAR(MAX), @name NVARCHAR(255))
RETURNS NVARCHAR(MAX)
AS
BEGIN
	DECLARE @pos INT = CHARINDEX(@name, ISNULL(@attributes, ''))
	IF @pos = 0 RETURN NULL
	DECLARE @rest NVARCHAR(MAX) = SUBSTRING(@attributes, @pos + LEN(@name), LEN(@attributes))
	DECLARE @end INT = PATINDEX('%[;' + CHAR(13) + CHAR(10) + ']%', @rest)
	RETURN LTRIM(RTRIM(CASE WHEN @end = 0 THEN @rest ELSE LEFT(@rest, @end - 1) END))
END
GO
-- fn_BAUP_PROJECT_USER_GROUPS(@projectId, @userId): die Gruppen (GRROUP_UID), in denen der Benutzer dem Bauprojekt
-- zugeordnet ist (T_BAUP_PROJECT_ASSIGN, ASSIGN_TYPE 'Users'; NULL für eine Zuordnung ohne Gruppe; @projectId NULL: alle Projekte).
CREATE FUNCTION [dbo].[fn_BAUP_PROJECT_USER_GROUPS] (@projectId INT, @userId INT)
RETURNS TABLE
AS
RETURN (SELECT DISTINCT PROJECT_GROUP AS GRROUP_UID FROM [dbo].[T_BAUP_PROJECT_ASSIGN]
	WHERE ASSIGN_TYPE = 'Users' AND ASSIGN_VALUE = CONVERT(NVARCHAR(255), @userId) AND (PROJECT_ID = @projectId OR @projectId IS NULL))
GO
-- fnREPORT_DATASET_COLUMNS_DISPLAYNAMES(@lang, @fall, @root): je Spalte der Berichtsdaten ihr Name im Bericht
-- (datasource_datatype_column, wie FMAuftragsverwaltung.GetWordColumnDisplayNames) und ihr Anzeigename; die Datenbank hält
-- einen Anzeigenamen je Spalte, die Sprachen wählen daher nichts aus.
CREATE FUNCTION [dbo].[fnREPORT_DATASET_COLUMNS_DISPLAYNAMES] (@lang NVARCHAR(50), @fall NVARCHAR(50), @root NVARCHAR(50))
RETURNS TABLE
AS
RETURN (SELECT c.ID AS COLUMN_ID, c.datasource_name + '_' + c.datatype + '_' + c.column_name AS REPORT_COLUMN_NAME,
	c.display_name AS COLUMN_DISPLAY_NAME FROM [dbo].[T_REPORT_DATASET_COLUMNS] c)
GO
