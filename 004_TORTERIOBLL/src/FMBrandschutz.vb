' Reads fire-protection data for a LiegID from the data source. The responsible persons come from
' t_objekt, and the appointments come from t_fm_termine. GetTermineByBrandAutoIDKorrekteTexte then
' relabels those appointments with group headings, sort keys and short texts for display. A
' configuration flag decides whether the Brandschutzbuch is handled per object. Defects (Mangel)
' are reported to the PM runtime as a named event with a PMMangel payload, and their assigned
' order is closed by a direct status update. The read methods catch every error, show it in a
' message box and return an empty string or Nothing instead of throwing.
Imports TORTERIO.XMLStructure
Imports System.Data.Common

Public Class FMBrandschutz

    Public Const ProvidedName As String = "Brandschutz"
    Public Const ProvidedNameBrandschutzbuch As String = "BrandschutzBuch"

    ''' <summary>
    ''' Returns the distinct brand_beauf values for the LiegID, narrowed to one object when ObjID is
    ''' given. A Nothing LiegID is sent as an empty string.
    ''' </summary>
    Public Shared Function GetBsb(ds As TORTERIODataSource, LiegID As String, ObjID As String) As String
        Try
            Dim sql As String = ""
            Dim param As New List(Of DbParameter)
            param.Add(ds.GetNewParameter("@liegid", If(LiegID, "")))
            ' VB compares a String with Nothing as if it were an empty string, so both Nothing and
            ' "" take the LiegID-only query and no @objid parameter is added.
            If ObjID = Nothing Then
                sql &= "select distinct brand_beauf as bsb from t_objekt where liegid=@liegid" & vbNewLine
            Else
                sql &= "select distinct brand_beauf as bsb from t_objekt where liegid=@liegid and objid=@objid" & vbNewLine
                param.Add(ds.GetNewParameter("@objid", ObjID))
            End If
            Dim dt As DataTable = ds.RunQuery(sql, param.ToArray())
            Dim retVal As String = ""
            ' Every distinct value is appended with no separator, so two rows "A" and "B" come
            ' back as "AB". When there are no rows, the result is an empty string.
            For Each row As DataRow In dt.Rows
                retVal = retVal & row("bsb")
            Next
            Return retVal
        Catch ex As Exception
            ' Any failure in building or running the query ends here: the message is shown to the
            ' user and the caller gets an empty string.
            MsgBox("Fehler beim Auslesen der Brandschutzbeauftragten " & ex.Message, MsgBoxStyle.Critical)
            Return ""
        End Try
    End Function

    ''' <summary>
    ''' Works like GetBsb, but reads BRAND_VERTRET for the whole LiegID with no object filter. The
    ''' distinct values are likewise joined without a separator.
    ''' </summary>
    Public Shared Function GetBsbSTV(ds As TORTERIODataSource, LiegID As String) As String
        Try

            Dim sql As String = ""
            sql &= "select distinct BRAND_VERTRET as bsb from t_objekt where liegid=@liegid" & vbNewLine
            ' The parameter array is built inline because there is only one parameter. A Nothing
            ' LiegID becomes an empty string, as in GetBsb.
            Dim dt As DataTable = ds.RunQuery(sql, New DbParameter() {ds.GetNewParameter("@liegid", If(LiegID, ""))})
            Dim retVal As String = ""
            For Each row As DataRow In dt.Rows
                retVal = retVal & row("bsb")
            Next
            Return retVal
        Catch ex As Exception
            MsgBox("Fehler beim Auslesen " & ex.Message, MsgBoxStyle.Critical)
            Return ""
        End Try
    End Function

    ''' <summary>
    ''' Selection if the Brandschtzbuch is Object dependent
    ''' It is possible to handle differently
    ''' </summary>
    Public Shared Function isBSBObjectDependent() As Boolean
        ' The two property keys differ only in writing the umlaut as "ae" or as "ä". Both default
        ' to False when the key is unset.
        Dim DependentWithS As Boolean = TORTERIO.Properties.PropertyService.Get(Of Boolean)("RKVView.Brandschutzmanagement.BrandschutzbuchObjektabhaengig", False)
        Dim DependentWithOutS As Boolean = TORTERIO.Properties.PropertyService.Get(Of Boolean)("RKVView.Brandschutzmanagement.BrandschutzbuchObjektabhängig", False)
        ' The result is True as soon as either key is set to True.
        Return (DependentWithS Or DependentWithOutS)
    End Function

    ''' <summary>
    ''' Loads the Brandschutz appointments whose zuid equals BrandAutoID and whose zuidtext starts
    ''' with the first six characters of LiegID, ordered by terbeschreibung. The constant columns
    ''' sort (100), Obergruppe (empty) and dokumente ("Dokumente") give each row slots that
    ''' GetTermineByBrandAutoIDKorrekteTexte fills in per row.
    ''' </summary>
    Public Shared Function GetTermineByBrandAutoID(ds As TORTERIODataSource, BrandAutoID As Integer, LiegID As String) As DataTable
        Try
            Dim sql As String = "select terbeschreibung as beschreibung,datum1 as letzte,erledigungsdt as naechste, erinnerungsdt as erinnerung," & vbNewLine
            sql &= "intervall1, einheit1,100 as sort,'' as Obergruppe," & vbNewLine
            sql &= "zuid,ZuIDText,TerName,'Dokumente' as dokumente" & vbNewLine
            sql &= ",terkategorie"
            sql &= " from t_fm_termine where bereich='Brandschutz' and zuid=" & BrandAutoID & vbNewLine
            sql &= " and left(zuidtext,6)=@liegid"
            sql &= " order by terbeschreibung"
            ' LiegID needs at least six characters. For example, "123456-7" matches zuidtext
            ' values starting with "123456". A shorter or Nothing value raises inside the Try,
            ' which shows the message box and returns Nothing.
            Dim dt As DataTable = ds.RunQuery(sql, New DbParameter() {ds.GetNewParameter("@liegid", LiegID.ToString.Substring(0, 6))})
            Return dt
        Catch ex As Exception
            MsgBox("Fehler beim Auslesen der Termine. " & ex.Message, MsgBoxStyle.Critical)
            Return Nothing
        End Try

    End Function

    ''' <summary>
    ''' Maps each appointment's free-text description to a display group (obergruppe), a sort key
    ''' and a short label, so that inspections and revisions of one system appear under one heading.
    ''' Matching is by exact text after leading spaces are trimmed. A description that is not listed
    ''' keeps its trimmed text, the default sort of 100 and a placeholder group.
    ''' </summary>
    Public Shared Function GetTermineByBrandAutoIDKorrekteTexte(ds As TORTERIODataSource, BrandAutoID As Integer, LiegID As String) As DataTable
        Dim dt = GetTermineByBrandAutoID(ds, BrandAutoID, LiegID)

        ' SaveBeschreibung keeps the trimmed original text, because beschreibung is replaced by
        ' the short label further down. DataRow lookup by column name ignores case when the name
        ' is unique, so "saveBeschreibung", "Beschreibung" and "obergruppe" reach the same columns
        ' as the spellings used in the query.
        dt.Columns.Add("SaveBeschreibung")

        For Each row As DataRow In dt.Rows
            ' Both columns are trimmed first so that the comparisons below also match descriptions
            ' stored with leading spaces.
            row("saveBeschreibung") = row("beschreibung").ToString.TrimStart(" "c)
            row("beschreibung") = row("beschreibung").ToString.TrimStart(" "c)
            ' Only the first matching branch runs for each row. Example: " Prüfung Notbeleuchtung"
            ' is trimmed and gets obergruppe "Elektrische Anlagen", sort 40 and the label
            ' Inspektion/Wartung "Notbeleuchtung", while SaveBeschreibung keeps "Prüfung
            ' Notbeleuchtung".
            If row("beschreibung") = "Prüfung der elektrischen Anlagen" Then
                row("obergruppe") = "Elektrische Anlagen"
                row("sort") = 10
                row("beschreibung") = "Inspektion/Wartung"
            ElseIf row("beschreibung") = "Prüfung der Fluchtwegorientierungsbeleuchtung" Then
                row("obergruppe") = "Elektrische Anlagen"
                row("sort") = 20
                row("beschreibung") = "Inspektion/Wartung ""Fluchtwegebeleuchtung"""
            ElseIf row("beschreibung") = "Wartung der Fluchtwegorientierungsbeleuchtung" OrElse
                    row("beschreibung") = "Revision der Fluchtwegorientierungsbeleuchtung" Then
                row("obergruppe") = "Elektrische Anlagen"
                row("sort") = 30
                row("Beschreibung") = "Revision ""Fluchtwegebeleuchtung"""
            ElseIf row("beschreibung") = "Prüfung Notbeleuchtung" Then
                row("obergruppe") = "Elektrische Anlagen"
                row("sort") = 40
                row("beschreibung") = "Inspektion/Wartung ""Notbeleuchtung"""
            ElseIf row("beschreibung") = "Wartung der Notbeleuchtung" OrElse
                    row("beschreibung") = "Revision der Notbeleuchtung" Then
                row("obergruppe") = "Elektrische Anlagen"
                row("sort") = 50
                row("beschreibung") = "Revision ""Notbeleuchtung"""
            ElseIf row("beschreibung") = "Prüfung der Blitzschutzanlage" Then
                row("obergruppe") = "Baulicher Brandschutz"
                row("sort") = 70
                row("Beschreibung") = "Inspektion/Wartung ""Blitzschutzanlage"""
            ElseIf row("beschreibung") = "Prüfung der Brandmeldeanlage" OrElse
                    row("beschreibung") = "Inspektion / Wartung der Brandmeldeanlage" Then
                row("obergruppe") = "Brandmeldeanlage (BMA)"
                row("sort") = 80
                row("Beschreibung") = "Inspektion/Wartung"
            ElseIf row("beschreibung") = "Wartung der Brandmeldeanlage" OrElse
                    row("beschreibung") = "Revision der Brandmeldeanlage" Then
                row("obergruppe") = "Brandmeldeanlage (BMA)"
                row("sort") = 90
                row("Beschreibung") = "Revision"
            ElseIf row("beschreibung") = "Wartung der Schlüsselsafes" OrElse
                    row("beschreibung") = "Revision der Schlüsselsafes" Then
                row("obergruppe") = "Brandmeldeanlage (BMA)"
                row("sort") = 100
                row("beschreibung") = "Inspektion/Wartung ""Schlüsselsafes"""
            ElseIf row("beschreibung") = "Wartung der Brandschutzklappen" Then
                row("obergruppe") = "BRS-u. Brandschutzsteuerklappen"
                row("sort") = 110
                row("beschreibung") = "Inspektion/Wartung"
            ElseIf row("beschreibung") = "Revision der Brandschutzklappen" Then
                row("obergruppe") = "BRS-u. Brandschutzsteuerklappen"
                row("sort") = 110
                row("beschreibung") = "Revision"
            ElseIf row("beschreibung") = "Prüfung der Feuerlöscher" Then
                row("obergruppe") = "Feuerlöscher"
                row("sort") = 120
                row("beschreibung") = "Inspektion/Wartung"
            ElseIf row("beschreibung") = "Prüfung der Nass/Trocken Steigleitungen(jährlich)" Then
                row("obergruppe") = "Ortsfeste Löschwasseranlage"
                row("sort") = 130
                row("beschreibung") = "Inspektion/Wartung (/Jahr)"
            ElseIf row("beschreibung") = "Prüfung der Nass/Trocken Steigleitungen(alle 2 Jahre)" Then
                row("obergruppe") = "Ortsfeste Löschwasseranlage"
                row("sort") = 131
                row("beschreibung") = "Inspektion/Wartung (2 Jahre)"
            ElseIf row("beschreibung") = "Prüfung der Nass/Trocken Steigleitungen(alle 4 Jahre)" Then
                row("obergruppe") = "Ortsfeste Löschwasseranlage"
                row("sort") = 131
                row("beschreibung") = "Inspektion/Wartung (4 Jahre)"
            ElseIf row("beschreibung") = "Prüfung der Nass/Trocken Steigleitungen(alle 5 Jahre)" Then
                row("obergruppe") = "Ortsfeste Löschwasseranlage"
                row("sort") = 131
                row("beschreibung") = "Inspektion/Wartung (5 Jahre)"
            ElseIf row("beschreibung") = "Wartung der Nass/Trocken Steigleitungen" Then
                row("obergruppe") = "Ortsfeste Löschwasseranlage"
                row("sort") = 140
                row("beschreibung") = "Inspektion/Wartung"
            ElseIf row("beschreibung") = "Revision der Nass/Trocken Steigleitungen" Then
                row("obergruppe") = "Ortsfeste Löschwasseranlage"
                row("sort") = 140
                row("beschreibung") = "Revision"
            ElseIf row("beschreibung") = "Prüfung der Wandhydranten(jährlich)" Then
                row("obergruppe") = "Wandhydrant"
                row("sort") = 150
                row("Beschreibung") = "Inspektion/Wartung (/Jahr)"
            ElseIf row("beschreibung") = "Prüfung der Wandhydranten(Alle 2 Jahre)" Then
                row("obergruppe") = "Wandhydrant"
                row("sort") = 151
                row("Beschreibung") = "Inspektion/Wartung (2 Jahre)"
            ElseIf row("beschreibung") = "Prüfung der Wandhydranten(Alle 4 Jahre)" Then
                row("obergruppe") = "Wandhydrant"
                row("sort") = 151
                row("Beschreibung") = "Inspektion/Wartung (4 Jahre)"
            ElseIf row("beschreibung") = "Prüfung der Wandhydranten(Alle 5 Jahre)" Then
                row("obergruppe") = "Wandhydrant"
                row("sort") = 151
                row("Beschreibung") = "Inspektion/Wartung (5 Jahre)"
            ElseIf row("beschreibung") = "Wartung der Wandhydranten" Then
                row("obergruppe") = "Wandhydrant"
                row("sort") = 160
                row("Beschreibung") = "Inspektion/Wartung"
            ElseIf row("beschreibung") = "Revision der Wandhydranten" Then
                row("obergruppe") = "Wandhydrant"
                row("sort") = 160
                row("beschreibung") = "Revision "
            ElseIf row("beschreibung") = "Prüfung der Sprinkleranlagen" Then
                row("obergruppe") = "Sprinkleranlage"
                row("sort") = 170
                row("Beschreibung") = "Inspektion/Wartung"
            ElseIf row("beschreibung") = "Wartung der Sprinkleranlagen" OrElse
                    row("beschreibung") = "Revision der Sprinkleranlagen" Then
                row("obergruppe") = "Sprinkleranlage"
                row("sort") = 180
                row("beschreibung") = "Revision"
            ElseIf row("beschreibung") = "Prüfung der Druckbelüftung" Then
                row("obergruppe") = "Druckbelüftungsanlage (DBA)"
                row("sort") = 190
                row("Beschreibung") = "Inspektion/Wartung"
            ElseIf row("beschreibung") = "Wartung der Druckbelüftung" OrElse
                    row("beschreibung") = "Revision der Druckbelüftung" Then
                row("obergruppe") = "Druckbelüftungsanlage (DBA)"
                row("sort") = 200
                row("beschreibung") = "Revision"
            ElseIf row("beschreibung") = "Prüfung der Gaslöschanlage" Then
                row("obergruppe") = "Gaslöschanlage"
                row("sort") = 210
                row("Beschreibung") = "Inspektion/Wartung"
            ElseIf row("beschreibung") = "Wartung der Gaslöschanlage" OrElse
                    row("beschreibung") = "Revision der Gaslöschanlage" Then
                row("obergruppe") = "Gaslöschanlage"
                row("sort") = 220
                row("beschreibung") = "Revision"
            ElseIf row("beschreibung") = "Prüfung der Rauchwärmeanlage" Then
                row("obergruppe") = "Rauch- und Wärmeabzugsanlagen (RWA)"
                row("sort") = 230
                row("Beschreibung") = "Inspektion/Wartung"
            ElseIf row("beschreibung") = "Wartung der Rauchwärmeanlage" OrElse
                    row("beschreibung") = "Revision der Rauchwärmeanlage" Then
                row("obergruppe") = "Rauch- und Wärmeabzugsanlagen (RWA)"
                row("sort") = 240
                row("beschreibung") = "Revision"
            ElseIf row("beschreibung") = "Prüfung der Brandschutztore" Then
                row("obergruppe") = "Brandschutztür / Brandschutztore"
                row("sort") = 250
                row("Beschreibung") = "Inspektion/Wartung"
            ElseIf row("beschreibung") = "Prüfung der Fluchtwegstüren" Then
                row("obergruppe") = "Fluchtwegtür"
                row("sort") = 260
                row("Beschreibung") = "Inspektion/Wartung"
            ElseIf row("beschreibung") = "Prüfung der Brandrauchentlüftung (BRE)" Then
                row("obergruppe") = "Brandrauchentlüftung (BRE)"
                row("sort") = 270
                row("Beschreibung") = "Inspektion/Wartung"
            ElseIf row("beschreibung") = "Revision der Brandrauchentlüftung (BRE)" Then
                row("obergruppe") = "Brandrauchentlüftung (BRE)"
                row("sort") = 270
                row("Beschreibung") = "Revision"
            ElseIf row("beschreibung") = "Prüfung der Stiegenhausentrauchung" Then
                row("obergruppe") = "Rauchabzug Treppenhaus"
                row("sort") = 280
                row("Beschreibung") = "Inspektion/Wartung"
            ElseIf row("beschreibung") = "Inspektion/Wartung der Brandfallsteuerung" Then
                row("obergruppe") = "Brandfallsteuerung"
                row("sort") = 290
                row("beschreibung") = "Inspektion/Wartung"
            ElseIf row("beschreibung") = "Revision der Brandfallsteuerung" Then
                row("obergruppe") = "Brandfallsteuerung"
                row("sort") = 270
                row("beschreibung") = "Revision"
            ElseIf row("beschreibung") = "Inspektion/Wartung der Brandrauchverdünnungsanlage (BRV)" Then
                row("obergruppe") = "Brandrauchverdünnungsanlage (BRV)"
                row("sort") = 270
                row("Beschreibung") = "Inspektion/Wartung"
            ElseIf row("beschreibung") = "Revision der Brandrauchverdünnungsanlage (BRV)" Then
                row("obergruppe") = "Brandrauchverdünnungsanlage (BRV)"
                row("sort") = 270
                row("beschreibung") = "Revision"
            ElseIf row("beschreibung") = "Inspektion/Wartung der Feststellanlage BRS-u. Rauchabschlüsse" Then
                row("obergruppe") = "Feststellanlage BRS-u. Rauchabschlüsse"
                row("sort") = 270
                row("Beschreibung") = "Inspektion/Wartung"
            ElseIf row("beschreibung") = "Inspektion/Wartung der Objektfunkanlage" Then
                row("obergruppe") = "Objektfunkanlage"
                row("sort") = 270
                row("Beschreibung") = "Inspektion/Wartung"
            ElseIf row("beschreibung") = "Revision der Objektfunkanlage" Then
                row("obergruppe") = "Objektfunkanlage"
                row("sort") = 270
                row("Beschreibung") = "Revision"
            ElseIf row("beschreibung") = "Inspektion/Wartung der Rauchableitungsanlage (RAA)" Then
                row("obergruppe") = "Rauchableitungsanlage (RAA)"
                row("sort") = 270
                row("Beschreibung") = "Inspektion/Wartung"
            ElseIf row("beschreibung") = "Revision der Rauchableitungsanlage (RAA)" Then
                row("obergruppe") = "Rauchableitungsanlage (RAA)"
                row("sort") = 270
                row("Beschreibung") = "Revision"
            Else
                row("obergruppe") = "Keine passende Obergruppe vorhanden"
            End If

        Next

        Return dt
    End Function


    ''' <summary>
    ''' Reports a newly created defect to the PM runtime. The event goes to the
    ''' "Brandschutzmanagement" area under the name mangelType plus "Created"; for example,
    ''' mangelType "X" gives "XCreated".
    ''' </summary>
    Public Shared Sub CreateMangelCreatedPMEvent(ds As TORTERIODataSource, mangelID As Integer, mangelType As String, userID As Integer)
        Dim pmInfo As New PMMangel With {
            .ID = mangelID,
            .UserID = userID,
            .MangelType = mangelType
        }

        ' The PMMangel payload carries only ID, UserID and MangelType. Beschreibung and RundgangID
        ' stay at their default values.
        TORTERIO.PM.Runtime.ClientInterface.PMClient.CreateEvent(ds, "Brandschutzmanagement", String.Format("{0}Created", mangelType), "1", pmInfo, userID)
    End Sub
    ''' <summary>
    ''' Closes the order assigned to a defect by setting its statusnum to 10050.
    ''' </summary>
    Public Shared Sub CloseMangelAuftrag(ds As TORTERIODataSource, mangelID As Integer, mangelType As String)
        Dim AuftragIDBrm As Integer? = TORTERIO.BLL.FMAuftragsverwaltung.GetAssignedAuftragID(ds, mangelType, mangelID)
        ' When GetAssignedAuftragID finds no order for this defect type and id, nothing is
        ' written.
        If AuftragIDBrm.HasValue Then
            Dim sql As String = "update atv_auftrag set statusnum = 10050 where id = @id"
            ds.RunQuery(sql, New DbParameter() {ds.GetNewParameter("id", AuftragIDBrm)})
        End If
    End Sub
    ''' <summary>
    ''' Payload that CreateMangelCreatedPMEvent sends with defect events. The Serializable attribute
    ''' lets instances go through .NET serialization.
    ''' </summary>
    <Serializable>
    Public Class PMMangel
        Public Property ID As Integer
        Public Property Beschreibung As String
        Public Property RundgangID As Integer
        Public Property UserID As Integer
        Public Property MangelType As String
    End Class
End Class
