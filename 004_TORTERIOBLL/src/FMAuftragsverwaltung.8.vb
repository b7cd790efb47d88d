' Static helpers for the order-management tables, each taking a TORTERIODataSource and keeping no
' state between calls. They cover filter lookup with fallbacks, saving statuses, categories and
' area assignments, position templates and their catalogs, header counts, a per-user sub-order
' display flag, and records of sent order mails. Writes go either through InsertUpateManager,
' where data and where parameters are collected and then PerformInsert or PerformUpdate is called,
' or through parameterised SQL passed to RunQuery or ExcecuteNonQuery. For mails,
' SelectAuftrageToMail picks orders with no sent record and InsertAtvMailSend records a send. The
' UpdateAtvMailSend methods set answer flags, and DeleteAtvMailSend removes an order's records so
' the order can be selected again.
Option Strict Off
Option Explicit On

Imports System.Data.Common
Imports Microsoft.VisualBasic
Imports Microsoft.VisualBasic.ApplicationServices
Imports Microsoft.VisualBasic.CompilerServices
Imports System.Collections.Generic
Imports System.Linq
Imports TORTERIO.XMLStructure

Partial Public Class FMAuftragsverwaltung

#Region "Filter"

    ''' <summary>
    ''' Returns the first non-empty result of four lookups, from most to least specific: this user
    ''' in this area, then UserID 0 in this area, then this user with a NULL area, then UserID 0
    ''' with a NULL area. For example, user 5 in area 3 with no own rows gets the UserID 0 rows of
    ''' area 3. The last query is returned whatever it yields, so the result can be empty.
    ''' </summary>
    Public Shared Function LoadFilter(ByVal ds As TORTERIODataSource, UserID As Integer, BereichID As Integer, IsWeb As Boolean) As DataTable
        Dim sql As String
        Dim dt As DataTable

        sql = "SELECT * FROM ATV_Filter WHERE UserID = @uid and BereichID = @bid AND IsWeb = @isWeb"
        dt = ds.RunQuery(sql, {
                            ds.GetNewParameter("@uid", UserID),
                            ds.GetNewParameter("@bid", BereichID),
                            ds.GetNewParameter("@isWeb", IsWeb)})

        If (Not dt Is Nothing AndAlso dt.Rows.Count > 0) Then
            Return dt
        Else
            ' Same area-specific SQL, with UserID 0 as the shared default set.
            dt = ds.RunQuery(sql, {
                            ds.GetNewParameter("@uid", 0),
                            ds.GetNewParameter("@bid", BereichID),
                            ds.GetNewParameter("@isWeb", IsWeb)})

            If (Not dt Is Nothing AndAlso dt.Rows.Count > 0) Then
                Return dt
            Else
                ' From here the area parameter is dropped, because the SQL tests BereichID for
                ' NULL.
                sql = "SELECT * FROM ATV_Filter WHERE UserID = @uid and BereichID is NULL AND IsWeb = @isWeb"
                dt = ds.RunQuery(sql, {
                                ds.GetNewParameter("@uid", UserID),
                                ds.GetNewParameter("@isWeb", IsWeb)})
                If (Not dt Is Nothing AndAlso dt.Rows.Count > 0) Then
                    Return dt
                Else
                    Return ds.RunQuery(sql, {
                                ds.GetNewParameter("@uid", 0),
                                ds.GetNewParameter("@isWeb", IsWeb)})
                End If
            End If
        End If

    End Function

    ''' <summary>
    ''' Works like the overload above, but the first two lookups also match the [Column] value. The
    ''' two NULL-area fallbacks ignore the column, so they can return filters for every column.
    ''' </summary>
    Public Shared Function LoadFilter(ByVal ds As TORTERIODataSource, userID As Integer, bereichID As Integer, column As String, isWeb As Boolean) As DataTable
        Dim sql As String
        Dim dt As DataTable

        sql = "SELECT * FROM ATV_Filter WHERE UserID = @uid and BereichID = @bid and [Column]=@colname AND IsWeb = @isWeb"
        dt = ds.RunQuery(sql, {
                         ds.GetNewParameter("@uid", userID),
                         ds.GetNewParameter("@bid", bereichID),
                         ds.GetNewParameter("@colname", column),
                         ds.GetNewParameter("@isWeb", isWeb)})
        If (Not dt Is Nothing AndAlso dt.Rows.Count > 0) Then
            Return dt
        Else
            dt = ds.RunQuery(sql, {
                             ds.GetNewParameter("@uid", 0),
                             ds.GetNewParameter("@bid", bereichID),
                             ds.GetNewParameter("@colname", column),
                             ds.GetNewParameter("@isWeb", isWeb)})
            If (Not dt Is Nothing AndAlso dt.Rows.Count > 0) Then
                Return dt
            Else
                ' Unlike the first two stages, the fallback SQL has no [Column] condition.
                sql = "SELECT * FROM ATV_Filter WHERE UserID = @uid and BereichID is NULL AND IsWeb = @isWeb"
                dt = ds.RunQuery(sql, {
                             ds.GetNewParameter("@uid", userID),
                             ds.GetNewParameter("@isWeb", isWeb)})
                If (Not dt Is Nothing AndAlso dt.Rows.Count > 0) Then
                    Return dt
                Else
                    Return ds.RunQuery(sql, {
                             ds.GetNewParameter("@uid", 0),
                             ds.GetNewParameter("@isWeb", isWeb)})
                End If
            End If
        End If
    End Function

#End Region

#Region "Status Edit"

    ''' <summary>
    ''' Upserts an ATV_Status row. A missing StatusNum is first filled from GetNewStatusNum and
    ''' written back into the caller's DataRow, so the caller sees the assigned number after the
    ''' call.
    ''' </summary>
    Public Shared Sub SaveStatus(ByVal ds As TORTERIODataSource, ByVal status As DataRow)
        If (status("StatusNum") Is DBNull.Value) Then
            status("StatusNum") = GetNewStatusNum(ds)
            ' A zero from GetNewStatusNum means no number could be read, so saving stops here.
            If (status("StatusNum") = 0) Then
                Throw New Exception("Fehler beim auslesen der neuen Statusnummer!")
            End If
        End If

        Dim im As New InsertUpateManager(ds,
            "ATV_Status")
        im.AddDataParameter("StatusText", status("StatusText"))
        im.AddDataParameter("ClosedState", status("ClosedState"))
        im.AddDataParameter("PrintedState", status("PrintedState"))
        im.AddDataParameter("Color", status("Color"))
        im.AddDataParameter("IsClosedTechnically", status("IsClosedTechnically"))
        im.AddDataParameter("IsClosedBusiness", status("IsClosedBusiness"))
        im.AddDataParameter("IsTemplate", status("IsTemplate"))

        ' A non-empty text from GetStatusByNum counts as an existing status, which is updated by
        ' StatusNum. Otherwise a row is inserted with StatusNum as a data column.
        If (GetStatusByNum(ds,
            CInt(status("StatusNum"))) <> String.Empty) Then
            im.AddWhereParameter("StatusNum", status("StatusNum"))
            Call im.PerformUpdate()
        Else
            im.AddDataParameter("StatusNum", status("StatusNum"))
            Call im.PerformInsert()

        End If
    End Sub

    ''' <summary>
    ''' Applies the checkbox-style rows of bereiche, which need "id" and "assigned" columns, to
    ''' ATV_Bereich_Assign for one key, key type and type name. Each assigned row is inserted only
    ''' if missing, so repeated saves add no duplicates. Each unassigned row is deleted.
    ''' </summary>
    Public Shared Sub SaveBereichAssign(ByVal ds As TORTERIODataSource, ByVal ID As String, ByVal bereiche As DataTable, ByVal typeName As String, ByVal assignedKeyType As String)
        For Each row As DataRow In bereiche.Rows
            Dim sql As String
            Dim params As List(Of DbParameter)
            ' A fresh parameter list is built for every row, because each row runs its own
            ' command.
            params = New List(Of DbParameter)
            params.Add(ds.GetNewParameter("@typename", typeName))
            params.Add(ds.GetNewParameter("@assignedKeyType", assignedKeyType))
            params.Add(ds.GetNewParameter("@assignedKey", ID))
            params.Add(ds.GetNewParameter("@bereichid", row("id")))
            ' CBool needs a value it can convert, so a DBNull in "assigned" raises an
            ' InvalidCastException.
            If CBool(row("assigned")) Then
                sql = "IF NOT EXISTS (
								SELECT AssignedKey
								FROM ATV_Bereich_Assign
								WHERE AssignedKeyType = @assignedKeyType
									AND BereichId = @bereichid
									AND AssignedKey = @assignedkey
									AND TypeName = @typename
								)
						BEGIN
							INSERT INTO atv_bereich_assign (
								TypeName,
								AssignedKeyType,
								AssignedKey,
								BereichId
								)
							VALUES (
								@typename,
								@assignedKeyType,
								@assignedKey,
								@bereichid
								)
						END"
            Else
                sql = "DELETE FROM atv_bereich_assign
									WHERE AssignedKeyType = @assignedKeyType
									AND BereichId = @bereichid
									AND AssignedKey = @assignedkey
									AND TypeName = @typename"
            End If
            ds.RunQuery(sql, params.ToArray)
        Next
    End Sub

#End Region

#Region "Kategorie"

    ''' <summary>
    ''' Next status number is the current maximum plus 10; with a maximum of 40 the result is 50.
    ''' MAX yields a single row, so the 0 result comes only when RunQuery returns Nothing.
    ''' </summary>
    Public Shared Function GetNewStatusNum(ByVal ds As TORTERIODataSource) As Integer
        Dim sql As String
        Dim dt As DataTable

        sql = "SELECT MAX(StatusNum) from ATV_Status"

        dt = ds.RunQuery(sql)
        If (Not dt Is Nothing) Then
            If (dt.Rows.Count > 0) Then
                Return CInt(dt.Rows(0)(0) + 10)
            End If
        End If
        Return 0
    End Function

    ''' <summary>
    ''' Only updates an existing category identified by katID; no row is inserted.
    ''' </summary>
    Public Shared Sub SaveKategorie(ByVal ds As TORTERIODataSource, ByVal katID As Integer?, ByVal katName As String, ByVal katIsPos As Boolean, ByVal katSort As String, ByVal katColor As String, ByVal IsOKategorie As Boolean, ByVal OKategorie As Integer)
        Dim im As New InsertUpateManager(ds,
            "ATV_KATEGORIE")
        im.AddDataParameter("Kategorie", katName)
        im.AddDataParameter("Sort", katSort)
        im.AddDataParameter("IsPos", katIsPos)
        im.AddDataParameter("Color", katColor)
        im.AddDataParameter("IsOKategorie", IsOKategorie)
        ' An OKategorie of 0 is stored as NULL. CObj gives the If a common Object type, since
        ' DBNull and Integer share no other type.
        im.AddDataParameter("OKategorie", If(OKategorie = 0, DBNull.Value, CObj(OKategorie)))
        im.AddWhereParameter("ID", katID)
        im.PerformUpdate()
    End Sub

#End Region

#Region "Template"

    ''' <summary>
    ''' Renames the catalog whose KATALOG_UID is tempID and clears NAME_KURZ and NUMMER to NULL.
    ''' </summary>
    Public Shared Sub SaveKatalog(ByVal ds As TORTERIODataSource, tempID As Guid, text1 As String)
        Dim im As New InsertUpateManager(ds,
            "ATV_Pos_Template_Katalog")
        Dim katid = ds.GetNewParameter("@katid", tempID)

        im.AddDataParameter("Name", text1)
        im.AddDataParameter("NAME_KURZ", DBNull.Value)
        im.AddDataParameter("NUMMER", DBNull.Value)
        im.AddWhereParameter("KATALOG_UID", tempID)
        im.PerformUpdate()
    End Sub

    ''' <summary>
    ''' Inserts a catalog with the given UID and name. Any exception from the insert is caught and
    ''' logged at debug level only, so the caller sees no error either way.
    ''' </summary>
    Public Shared Sub InsertNewKatalog(ByVal ds As TORTERIODataSource, tempID As Guid, text1 As String)
        Dim im As New InsertUpateManager(ds,
            "ATV_Pos_Template_Katalog")
        im.AddDataParameter("katalog_UID", tempID)
        im.AddDataParameter("Name", text1)
        im.AddDataParameter("NAME_KURZ", DBNull.Value)
        im.AddDataParameter("NUMMER", DBNull.Value)
        Try
            Call im.PerformInsert()
        Catch ex As Exception
            LogHandler.LogDebug(ex.GetType(), "Element existiert schon")
        End Try

    End Sub

    ''' <summary>
    ''' Writes every column of the row's table to the same-named ATV_Pos_Template column.
    ''' TEMPLATE_POS_UID is the exception: it becomes the WHERE key, so the key itself is never
    ''' changed.
    ''' </summary>
    Public Shared Sub UpdateTemplate(ByVal ds As TORTERIODataSource, ByVal row As DataRow)
        Dim im As New InsertUpateManager(ds,
            "ATV_Pos_Template")

        For Each c As DataColumn In row.Table.Columns
            If (c.ColumnName = "TEMPLATE_POS_UID") Then
                im.AddWhereParameter(c.ColumnName, row(c))
            Else
                im.AddDataParameter(c.ColumnName, row(c))
            End If

        Next

        im.PerformUpdate()
    End Sub

    ''' <summary>
    ''' Overwrites every field of the template whose TEMPLATE_POS_UID is tempID. Nothing
    ''' position-number strings become empty strings, while the text fields are passed as given.
    ''' </summary>
    Public Shared Sub SaveTemplate(ByVal ds As TORTERIODataSource, tempID As Guid, OVorlage As Guid,
                    pos0 As String, pos1 As String, pos2 As String,
                    pos3 As String, pos4 As String, posGes As String, text1 As String, text2 As String, text3 As String,
                    text4 As String, text5 As String, text6 As String, typId As Integer, wert As Double, einheitID As Integer, tarif As Double,
                    kosten As Double, wertVorgabe As Double, kostenstelle As Double)

        Dim im As New InsertUpateManager(ds,
            "ATV_Pos_Template")

        im.AddDataParameter("KATALOG_UID", OVorlage)
        im.AddDataParameter("POS_NR_EB0", If(pos0, ""))
        im.AddDataParameter("POS_NR_EB1", If(pos1, ""))
        im.AddDataParameter("POS_NR_EB2", If(pos2, ""))
        im.AddDataParameter("POS_NR_EB3", If(pos3, ""))
        im.AddDataParameter("POS_NR_EB4", If(pos4, ""))
        im.AddDataParameter("POS_NR_GES", If(posGes, ""))
        im.AddDataParameter("Text1", text1)
        im.AddDataParameter("Text2", text2)
        im.AddDataParameter("Text3", text3)
        im.AddDataParameter("Text4", text4)
        im.AddDataParameter("Text5", text5)
        im.AddDataParameter("Text6", text6)
        im.AddDataParameter("AUFWAND_TYPID", typId)
        im.AddDataParameter("AUFWAND_WERT", wert)
        im.AddDataParameter("AUFWAND_EINHEITID", einheitID)
        im.AddDataParameter("AUFWAND_TARIF", tarif)
        im.AddDataParameter("AUFWAND_KOSTEN", kosten)
        im.AddDataParameter("AUFWAND_WERT_VORGABE", wertVorgabe)
        im.AddDataParameter("KOSTEN_ID", kostenstelle)

        im.AddWhereParameter("TEMPLATE_POS_UID", tempID)
        im.PerformUpdate()
    End Sub

    Public Shared Sub DeleteTemplate(ds As TORTERIODataSource, templateID As Guid)
        Dim sql As String
        sql = "delete from atv_pos_template where TEMPLATE_POS_UID = @id"

        ds.RunQuery(sql, {ds.GetNewParameter("id", templateID)})

    End Sub

    ''' <summary>
    ''' Inserts the row with every column of its table, the key included, so column names must match
    ''' ATV_Pos_Template.
    ''' </summary>
    Public Shared Sub InsertNewTemplate(ByVal ds As TORTERIODataSource, ByVal row As DataRow)
        Dim im As New InsertUpateManager(ds,
            "ATV_Pos_Template")

        For Each c As DataColumn In row.Table.Columns
            im.AddDataParameter(c.ColumnName, row(c))
        Next

        im.PerformInsert()
    End Sub

    ''' <summary>
    ''' Inserts a template under the caller-supplied key tempID, with the same field mapping and
    ''' Nothing-to-empty-string handling as SaveTemplate.
    ''' </summary>
    Public Shared Sub InsertNewTemplate(ByVal ds As TORTERIODataSource, tempID As Guid, OVorlage As Guid, pos0 As String,
                                        pos1 As String, pos2 As String, pos3 As String, pos4 As String, posGes As String,
                                        text1 As String, text2 As String, text3 As String, text4 As String, text5 As String,
                                        text6 As String, typId As Integer, wert As Double, einheitID As Integer, tarif As Double,
                                        kosten As Double, wertVorgabe As Double, kostenstelle As String)

        Dim im As New InsertUpateManager(ds,
            "ATV_Pos_Template")

        im.AddDataParameter("TEMPLATE_POS_UID", tempID)
        im.AddDataParameter("KATALOG_UID", OVorlage)
        im.AddDataParameter("POS_NR_EB0", If(pos0, ""))
        im.AddDataParameter("POS_NR_EB1", If(pos1, ""))
        im.AddDataParameter("POS_NR_EB2", If(pos2, ""))
        im.AddDataParameter("POS_NR_EB3", If(pos3, ""))
        im.AddDataParameter("POS_NR_EB4", If(pos4, ""))
        im.AddDataParameter("POS_NR_GES", If(posGes, ""))
        im.AddDataParameter("Text1", text1)
        im.AddDataParameter("Text2", text2)
        im.AddDataParameter("Text3", text3)
        im.AddDataParameter("Text4", text4)
        im.AddDataParameter("Text5", text5)
        im.AddDataParameter("Text6", text6)
        im.AddDataParameter("AUFWAND_TYPID", typId)
        im.AddDataParameter("AUFWAND_WERT", wert)
        im.AddDataParameter("AUFWAND_EINHEITID", einheitID)
        im.AddDataParameter("AUFWAND_TARIF", tarif)
        im.AddDataParameter("AUFWAND_KOSTEN", kosten)
        im.AddDataParameter("AUFWAND_WERT_VORGABE", wertVorgabe)
        im.AddDataParameter("KOSTEN_ID", kostenstelle)

        im.PerformInsert()
    End Sub


#End Region
    ''' <summary>
    ''' Builds a summary line such as "Aufträge: Offen - 4 Geschlossen - 2 Gelöscht - 1" from three
    ''' counts of top-level orders (parentid NULL) linked to the given HID.
    ''' </summary>
    Public Shared Function GetHeaderTextForATVTab(ds As TORTERIODataSource, HID As String, ShowAllElements As Boolean) As String

        Dim sql As String
        Dim dr As DataTable
        Dim whereHID As String

        ' With ShowAllElements the HID is a prefix match. For example "A1" also matches "A12" and
        ' "A1.5", so child entries are included.
        If (ShowAllElements) Then
            whereHID = "zuw.HID like @hid + '%'"
        Else
            whereHID = "zuw.HID = @hid"
        End If

        ' Counts use distinct order IDs because the join to ATV_Auftrag_Zuw yields one row per
        ' assignment, and an order with two assignments would otherwise be counted twice.
        sql = vbNewLine & "select count(distinct auftrag.ID) as Anzahl, 'Offen' as Stat, 10 as SORT  " & vbNewLine
        sql = sql & "from ATV_Auftrag as auftrag  " & vbNewLine
        sql = sql & "inner join ATV_Auftrag_Zuw as zuw on auftrag.ID = zuw.AuftragID " & vbNewLine
        sql = sql & "inner join ATV_Status as stat on auftrag.StatusNum = stat.StatusNum " & vbNewLine
        ' Open means a status with ClosedState 0 other than 70, the number the third part counts
        ' under the "Gelöscht" label.
        sql = sql & "where " & whereHID & " and auftrag.StatusNum<>70 and stat.ClosedState=0 AND auftrag.parentid is null  " & vbNewLine
        sql = sql & vbNewLine
        sql = sql & "union all" & vbNewLine
        sql = sql & vbNewLine
        sql = sql & "select count(distinct auftrag.ID) as Anzahl, 'Geschlossen' as Stat,20 " & vbNewLine
        sql = sql & "from ATV_Auftrag as auftrag" & vbNewLine
        sql = sql & "inner join ATV_Auftrag_Zuw as zuw on auftrag.ID = zuw.AuftragID" & vbNewLine
        sql = sql & "inner join ATV_Status as stat on auftrag.StatusNum = stat.StatusNum" & vbNewLine
        ' The closed part filters only on ClosedState 1 and applies no StatusNum condition.
        sql = sql & "where " & whereHID & " and auftrag.parentid is null and stat.ClosedState=1" & vbNewLine
        sql = sql & vbNewLine
        sql = sql & "union all" & vbNewLine
        sql = sql & vbNewLine
        sql = sql & "select count(distinct auftrag.ID) as Anzahl, 'Gelöscht' as Stat,30" & vbNewLine

        sql = sql & "from ATV_Auftrag as auftrag" & vbNewLine
        sql = sql & "inner join ATV_Auftrag_Zuw as zuw on auftrag.ID = zuw.AuftragID" & vbNewLine
        sql = sql & "inner join ATV_Status as stat on auftrag.StatusNum = stat.StatusNum" & vbNewLine
        sql = sql & "where " & whereHID & " and auftrag.StatusNum=70 AND auftrag.parentid is null" & vbNewLine
        sql = sql & " " & vbNewLine
        ' Only the first SELECT names the SORT column. UNION ALL takes its column names from that
        ' part, so the ORDER BY sorts by the literals 10, 20 and 30.
        sql = sql & "order by SORT" & vbNewLine
        dr = ds.RunQuery(sql, {
                            ds.GetNewParameter("@hid", HID)
                            })
        Dim text As String
        text = "Aufträge:"
        ' Each returned row adds " Stat - Anzahl" to the text in SORT order.
        For Each row As DataRow In dr.Rows
            text = text & " " & row("Stat").ToString & " - " & row("Anzahl").ToString
        Next
        Return text

    End Function

    ''' <summary>
    ''' Stores the flag as the presence of a 'ShowSubAuftraege' row in ATV_Bereich_Assign. Deleting
    ''' first and inserting only for True leaves at most one such row per user and area.
    ''' </summary>
    Public Shared Sub SaveShowSubAuftraegeState(ds As TORTERIODataSource, BereichID As Integer, UserID As Integer, State As Boolean)
        Dim sql As String
        sql = "DELETE FROM ATV_Bereich_Assign WHERE TypeName = 'ShowSubAuftraege' AND AssignedKeyType = 'UserID' AND AssignedKey = @uid AND BereichId = @berid"
        ds.ExcecuteNonQuery(sql, {ds.GetNewParameter("@uid", UserID),
                                  ds.GetNewParameter("@berid", BereichID)})
        If (State) Then
            sql = "INSERT INTO ATV_Bereich_Assign (TypeName,AssignedKeyType,AssignedKey,BereichId) VALUES ('ShowSubAuftraege','UserID',@uid,@berid)"
            ds.ExcecuteNonQuery(sql, {ds.GetNewParameter("@uid", UserID),
                                      ds.GetNewParameter("@berid", BereichID)})
        End If
    End Sub

    ''' <summary>
    ''' True exactly when the marker row written by SaveShowSubAuftraegeState exists.
    ''' </summary>
    Public Shared Function LoadShowSubAuftraegeState(ds As TORTERIODataSource, BereichID As Integer, UserID As Integer) As Boolean
        Dim sql As String
        Dim dt As DataTable
        sql = "SELECT * FROM ATV_Bereich_Assign WHERE TypeName = 'ShowSubAuftraege' AND AssignedKeyType = 'UserID' AND AssignedKey = @uid AND BereichId = @berid"
        dt = ds.RunQuery(sql, {ds.GetNewParameter("@uid", UserID),
                               ds.GetNewParameter("@berid", BereichID)})
        Return dt IsNot Nothing AndAlso dt.Rows.Count > 0
    End Function

    ''-----------------------------------------Mail-Senden--------------------------------------
    Public Shared Function SelectAuftrageToMail(ds As TORTERIODataSource, bereichId As Integer, includeBearbeiterAndAusfuehrende As Boolean, ignoreSammelSubAtv As Boolean) As DataTable

        ' The AssignedKey values of the area's 'SendMailState' assignments give the status numbers
        ' to mail for. With none, an open-status rule is used instead.
        Dim dtSendMailStates As DataTable = GetBereichAssign(ds, "SendMailState", "StatusNum", bereichId)
        Dim states = String.Empty
        Dim params As New List(Of DbParameter)
        params.Add(ds.GetNewParameter("@bereichid", bereichId))
        If (dtSendMailStates IsNot Nothing AndAlso dtSendMailStates.Rows.Count > 0) Then

            ' Each key gets its own parameter. For keys 20 and 30 the names are @state0 and
            ' @state1, giving "IN (@state0,@state1)", so no value text enters the SQL string.
            Dim keys = dtSendMailStates.Rows.Cast(Of Object).[Select](Function(dr) DirectCast(dr, DataRow)) _
                .Select(Function(dr) dr("AssignedKey").ToString()).ToArray()
            Dim names As New List(Of String)
            For i As Integer = 0 To keys.Length - 1
                names.Add("@state" & i)
                params.Add(ds.GetNewParameter("@state" & i, keys(i)))
            Next
            states = String.Join(",", names)
        End If
        Dim sql = ""
        ''----------ohne Subauftrag
        sql = sql & "select atv.CRDAT, id," & vbNewLine
        ' The "--#" line is an SQL comment. Its trailing vbNewLine ends it, and without that
        ' newline the rest of the statement would be commented out.
        sql = sql & "--# wenn kein Postfach dann Ausführende wenn diese leer dann bearbeiter" & vbNewLine
        ' Email is the contact's address when the joined contact has KennzMailversand 10.
        ' Otherwise, if the flag is set, it is the addresses of the executors, or of the editor
        ' when no executors are set, resolved through the two database functions. Otherwise it is
        ' an empty string.
        sql = sql & "ISNULL(firma_post.Email," & vbNewLine
        If includeBearbeiterAndAusfuehrende Then
            sql = sql & vbTab & "dbo.PnrsToEmails(" + vbNewLine
            sql = sql & vbTab & vbTab & "dbo.ResolvePNRs(" & vbNewLine
            sql = sql & vbTab & vbTab & vbTab & "case when isnull(atv.Ausfuehrende,'')='' then isnull(atv.Bearbeiter,'') else atv.Ausfuehrende end" + vbNewLine
            sql = sql & vbTab & vbTab & ",';')" + vbNewLine
            sql = sql & vbTab & ",';') " & vbNewLine

        Else
            sql = sql & vbTab & "'' " & vbNewLine
        End If
        sql = sql & ") Email" & vbNewLine
        sql = sql & "from ATV_Auftrag As atv" & vbNewLine
        sql = sql & "inner join ATV_STatus As atvstate On atv.StatusNum = atvstate.StatusNum" & vbNewLine
        sql = sql & "left join T_FIRMENVERWALTUNG_ANSPRECHPARTNER As firma_post On atv.FirmaPostId = firma_post.AutoID and firma_post.KennzMailversand=10" & vbNewLine
        sql = sql & "left join T_PM_ATV_MAIL As atvmail On atv.ID = atvmail.atvid" & vbNewLine
        sql = sql & "where" & vbNewLine
        ' In this part the status condition has no trailing And, because the next line begins with
        ' And. The sub-order part below puts the And at the end instead, so edits must keep each
        ' part's joins paired.
        If states <> String.Empty Then
            sql = sql & $"atvstate.statusnum In ({states})" & vbNewLine
        Else
            sql = sql & "atvstate.statusnum <> 70 And atvstate.ClosedState = 0 And atvstate.IsClosedBusiness = 0 And atvstate.IsClosedTechnically = 0" & vbNewLine
        End If
        sql = sql & "And atv.ParentID Is null And atv.bereich=@bereichid And atv.IsPos = 0 And atvmail.sendDate Is null And" & vbNewLine
        ' The row must have a mailable contact or, when includeBearbeiterAndAusfuehrende is True,
        ' a non-empty executor or editor field.
        sql = sql & "(firma_post.KennzMailversand=10" & If(includeBearbeiterAndAusfuehrende, " Or ISNULL(atv.Ausfuehrende,'') <> '' or ISNULL(atv.Bearbeiter,'') <> ''" & vbNewLine, "") + ")" & vbNewLine
        sql = sql & "union all" & vbNewLine

        ''------------mit Subauftrag
        sql = sql & "Select atv.CRDAT,atv.id," & vbNewLine
        sql = sql & "--# wenn kein Postfach dann Ausführende wenn diese leer dann bearbeiter" & vbNewLine
        sql = sql & "ISNULL(firma_post.Email," & vbNewLine
        If includeBearbeiterAndAusfuehrende Then
            sql = sql & vbTab & "dbo.PnrsToEmails(" + vbNewLine
            sql = sql & vbTab & vbTab & "dbo.ResolvePNRs(" & vbNewLine
            sql = sql & vbTab & vbTab & vbTab & "case when isnull(atv.Ausfuehrende,'')='' then isnull(atv.Bearbeiter,'') else atv.Ausfuehrende end" + vbNewLine
            sql = sql & vbTab & vbTab & ",';')" + vbNewLine
            sql = sql & vbTab & ",';') " & vbNewLine

        Else
            sql = sql & vbTab & "'' " & vbNewLine
        End If
        sql = sql & ") Email" & vbNewLine
        sql = sql & "from ATV_Auftrag As atv" & vbNewLine
        sql = sql & "inner join ATV_Auftrag atvpar On atv.ParentID = atvpar.ID" & vbNewLine
        sql = sql & "inner join ATV_STatus As atvstate On atv.StatusNum = atvstate.StatusNum" & vbNewLine
        sql = sql & "inner join ATV_STatus As atvstatepar On atvpar.StatusNum = atvstatepar.StatusNum" & vbNewLine
        sql = sql & "left join T_FIRMENVERWALTUNG_ANSPRECHPARTNER As firma_post On atv.FirmaPostId = firma_post.AutoID and firma_post.KennzMailversand=10" & vbNewLine
        sql = sql & "left join T_PM_ATV_MAIL As atvmail On atv.ID = atvmail.atvid" & vbNewLine
        sql = sql & "where" & vbNewLine
        If states <> String.Empty Then
            sql = sql & $"atvstate.statusnum In ({states}) And" & vbNewLine
        Else
            sql = sql & "atvstate.statusnum <> 70 And atvstate.ClosedState = 0 And atvstate.IsClosedBusiness = 0 And atvstate.IsClosedTechnically = 0 And" & vbNewLine
        End If
        ' The parent's status must always be open in the default sense, even when area-specific
        ' states are configured for the sub-order itself.
        sql = sql & "atvstatepar.statusnum <> 70 And atvstatepar.ClosedState = 0 And atvstatepar.IsClosedBusiness = 0 And atvstatepar.IsClosedTechnically = 0 " & vbNewLine
        sql = sql & "And Not atv.ParentID Is null And atv.bereich=@bereichid And atv.IsPos = 0 And atvmail.sendDate Is null And" & vbNewLine
        sql = sql & "(firma_post.KennzMailversand=10" & If(includeBearbeiterAndAusfuehrende, " Or ISNULL(atv.Ausfuehrende,'') <> '' or ISNULL(atv.Bearbeiter,'') <> ''" & vbNewLine, "") + ")" & vbNewLine
        If ignoreSammelSubAtv Then
            sql = sql & "And isnull(atvpar.IsSammelAuftrag,0) = 0" + vbNewLine
        End If
        ' The ORDER BY follows the second part but sorts the whole union by creation date.
        sql = sql & "order by atv.CRDAT" & vbNewLine
        Return ds.RunQuery(sql, params.ToArray())
    End Function

    ''' <summary>
    ''' Lists the area's orders in the resend status together with their mail records. The left join
    ''' gives one row per T_PM_ATV_MAIL record, and atvmail.atvid is NULL for an order never mailed.
    ''' </summary>
    Public Shared Function SelectAuftrageToMailReSend(ds As TORTERIODataSource, bereichId As Integer, resendStatusNum As Integer) As DataTable
        Dim sql = ""
        sql = sql & "Select atv.id,atvmail.atvid  from ATV_Auftrag As atv" & vbNewLine
        sql = sql & "left join T_PM_ATV_MAIL As atvmail On atv.ID = atvmail.atvid" & vbNewLine
        sql = sql & "where " & vbNewLine
        sql = sql & "atv.statusnum = @resendstate " & vbNewLine
        sql = sql & "And atv.bereich=@bereichid And atv.IsPos = 0 " & vbNewLine
        Return ds.RunQuery(sql, {
                                ds.GetNewParameter("@bereichid", bereichId),
                                ds.GetNewParameter("@resendstate", resendStatusNum)
                        })
    End Function

    ''' <summary>
    ''' Records a send without answer tracking. AnswerId, IsAnswered and IsAccepted are not set, so
    ''' GetUnAnsweredATV and GetUnAcceptedATV treat these rows as open when those columns are NULL.
    ''' </summary>
    Public Shared Sub InsertAtvMailSend(ds As TORTERIODataSource, atvId As Integer, sendDate As Date, mailId As Integer)
        Dim im As New InsertUpateManager(ds,
            "T_PM_ATV_MAIL")
        im.AddDataParameter("atvId", atvId)
        im.AddDataParameter("sendDate", sendDate)
        im.AddDataParameter("mailid", mailId)
        Call im.PerformInsert()
    End Sub

    ''' <summary>
    ''' Records a send with an answer token. Both flags start as False until the UpdateAtvMailSend
    ''' methods set them.
    ''' </summary>
    Public Shared Sub InsertAtvMailSend(ds As TORTERIODataSource, atvId As Integer, sendDate As Date, mailId As Integer, answerId As Guid)
        Dim im As New InsertUpateManager(ds,
            "T_PM_ATV_MAIL")
        im.AddDataParameter("atvId", atvId)
        im.AddDataParameter("sendDate", sendDate)
        im.AddDataParameter("mailid", mailId)
        im.AddDataParameter("AnswerId", answerId)
        im.AddDataParameter("IsAnswered", False)
        im.AddDataParameter("IsAccepted", False)

        Call im.PerformInsert()
    End Sub

    ''' <summary>
    ''' Updates every mail record carrying this AnswerId.
    ''' </summary>
    Public Shared Sub UpdateAtvMailSendIsAnswered(ds As TORTERIODataSource, answerId As Guid, isAnswered As Boolean)
        Dim im As New InsertUpateManager(ds,
            "T_PM_ATV_MAIL")
        im.AddDataParameter("IsAnswered", isAnswered)
        im.AddWhereParameter("AnswerId", answerId)

        Call im.PerformUpdate()
    End Sub

    ''' <summary>
    ''' Updates every mail record carrying this AnswerId; IsAnswered is left untouched.
    ''' </summary>
    Public Shared Sub UpdateAtvMailSendIsAccepted(ds As TORTERIODataSource, answerId As Guid, isAccepted As Boolean)
        Dim im As New InsertUpateManager(ds,
            "T_PM_ATV_MAIL")
        im.AddDataParameter("IsAccepted", isAccepted)
        im.AddWhereParameter("AnswerId", answerId)

        Call im.PerformUpdate()
    End Sub

    ''' <summary>
    ''' Removes all mail records of the order. This also removes the sendDate that kept it out of
    ''' SelectAuftrageToMail, so the order can be selected again.
    ''' </summary>
    Public Shared Sub DeleteAtvMailSend(ds As TORTERIODataSource, atvId As Integer)

        Dim sql = "delete from T_PM_ATV_MAIL where AtvId=@id"
        ds.ExcecuteNonQuery(sql, {ds.GetNewParameter("@id", atvId)})

    End Sub

    Public Shared Function GetUnAnsweredATV(ds As TORTERIODataSource) As DataTable
        Dim sql As String
        ' ISNULL treats a NULL IsAnswered as not answered.
        sql = "Select * FROM T_PM_ATV_MAIL WHERE ISNULL(IsAnswered,0)=0"

        Return ds.RunQuery(sql)
    End Function

    Public Shared Function GetUnAcceptedATV(ds As TORTERIODataSource) As DataTable
        Dim sql As String
        ' Matches only records that are neither answered nor accepted, with NULL counted as False
        ' for both flags.
        sql = "Select * FROM T_PM_ATV_MAIL WHERE ISNULL(IsAnswered,0)=0 And ISNULL(IsAccepted,0)=0"

        Return ds.RunQuery(sql)
    End Function

    Public Shared Function GetAuftragAndPositionsForSelection(ds As TORTERIODataSource) As DataTable
        ' Delegates to the two-argument overload with False.
        Return GetAuftragAndPositionsForSelection(ds, False)
    End Function

End Class
