' Reads and writes order data for the order administration: links between orders and RKV_ID, HID
' or typed keys, edit layouts, per-area switches in ATV_Bereich_Assign, categories, reserved order
' numbers, positions and per-user filters. Every member is Shared and holds no state; each builds
' SQL text, binds values through ds.GetNewParameter and runs it with RunQuery, GetValue or
' ExcecuteNonQuery on the given TORTERIODataSource. The ATV_Bereich_Assign lookups turn an empty
' or zero argument into an IS NULL test and add a parameter only for the other arguments, so the
' SQL text and the parameter list have to change together. GetNextAuftrag alone opens a
' transaction: it takes the next number, inserts a reserved order, commits and then reads the new
' row back by its number.
Imports System.Xaml
Imports System.Windows
Imports TORTERIO.XMLStructure
Imports System.Windows.Controls
Imports System.Windows.Documents
Imports System.Windows.Markup
Imports System.Net.Mail

Partial Public Class FMAuftragsverwaltung

#Region "Zuweisungen"
    ''' <summary>
    ''' Adds one link row between order ID and RKV_ID, but only if that pair has no row yet. Key and
    ''' Value are not part of this check, so a second call with the same RKV_ID and a different Key
    ''' inserts nothing. HID is written as an empty string, and Nothing arguments are stored as
    ''' empty strings.
    ''' </summary>
    Public Shared Sub AssignRKVID(ds As TORTERIODataSource, ID As Integer, RKVID As String, Optional Key As String = "", Optional Value As String = "")
        Dim sql As String = "SELECT ID FROM ATV_Auftrag_Zuw WHERE AuftragID = " & ID & " AND RKV_ID = @rkvid"
        Dim dtTest = ds.RunQuery(sql, {ds.GetNewParameter("@rkvid", If(RKVID, String.Empty))})
        ' A Nothing result counts the same as an empty one, so the insert also runs when the
        ' lookup yields no table.
        If dtTest Is Nothing OrElse dtTest.Rows.Count = 0 Then
            ds.ExcecuteNonQuery("INSERT INTO ATV_Auftrag_Zuw (AuftragID,HID,RKV_ID,[KEY],VALUE) VALUES (" & ID & ",'',@rkvid,@key,@value)",
                                {ds.GetNewParameter("@rkvid", If(RKVID, String.Empty)),
                                 ds.GetNewParameter("@key", If(Key, String.Empty)),
                                 ds.GetNewParameter("@value", If(Value, String.Empty))})
        End If

    End Sub

    ''' <summary>
    ''' Routes the call by the type text, which must be exactly "RKV_ID" or "HID". Any other value
    ''' does nothing and raises no error.
    ''' </summary>
    Public Shared Sub Assign(ds As TORTERIODataSource, ATID As Integer, AssignID As String, AssignIDType As String, Optional Key As String = "", Optional Value As String = "")
        If AssignIDType = "RKV_ID" Then
            AssignRKVID(ds, ATID, AssignID, Key, Value)
        ElseIf AssignIDType = "HID" Then
            AssignHID(ds, ATID, AssignID, Key, Value)
        End If
    End Sub

    ''' <summary>
    ''' Returns every link row of one order, whatever its kind.
    ''' </summary>
    Public Shared Function GetAssigns(ds As TORTERIODataSource, AuftragID As Integer) As DataTable
        Return ds.RunQuery("SELECT * FROM ATV_Auftrag_Zuw WHERE AuftragID=" & AuftragID)
    End Function

    Public Shared Function GetAssigns(ds As TORTERIODataSource, hid As String, rkvId As String) As DataTable

        ' When an argument is empty it is bound as DBNull, and that OR branch then never matches.
        ' For example, hid "" with rkvId "R1" matches only RKV_ID = 'R1'. When both are empty, no
        ' rows come back. In VB, Nothing <> String.Empty is False, so Nothing is treated like an
        ' empty string.
        Dim sql As String = "SELECT * FROM ATV_Auftrag_Zuw WHERE (HID=@hid and not @hid is null) OR (RKV_ID=@rkvid and not @rkvid is null)"
        Return ds.RunQuery(sql,
                           ds.GetNewParameter("@hid", If(hid <> String.Empty, hid, DBNull.Value)),
                           ds.GetNewParameter("@rkvid", If(rkvId <> String.Empty, rkvId, DBNull.Value)))
    End Function

    Public Shared Function GetAssignedAuftrag(ds As TORTERIODataSource, MTID As Integer) As DataTable
        ' The MTID is compared as text against the VALUE column, so MTID 42 matches only rows
        ' whose Value is exactly '42' and whose KEY is 'MTID'.
        Dim s As String = "SELECT * FROM ATV_Auftrag_Zuw WHERE [KEY]='MTID' AND Value='" & MTID & "'"
        Return ds.RunQuery(s)
    End Function

    ''' <summary>
    ''' All three values must match exactly. A NULL hid in the table is never matched, not even by
    ''' an empty argument.
    ''' </summary>
    Public Shared Function GetAssignedAuftrag(ds As TORTERIODataSource, key As String, value As String, hid As String) As DataTable
        Dim s As String = "SELECT * FROM ATV_Auftrag_Zuw WHERE [KEY]=@key AND Value=@value and hid=@hid"
        Dim params As Common.DbParameter() = {
            ds.GetNewParameter("@key", key),
            ds.GetNewParameter("@value", value),
            ds.GetNewParameter("@hid", hid)
        }
        Return ds.RunQuery(s, params)
    End Function

    ''' <summary>
    ''' Looks in the typed link table, using the column chosen for keytype. For example,
    ''' "MANGEL_UID" searches ASSIGN_VALUE_UID and "MTID" searches ASSIGN_VALUE_INT. A keytype
    ''' without a column throws NotImplementedException from GetATVZuweisungTypedValueColumn before
    ''' any query runs.
    ''' </summary>
    Public Shared Function GetAssignedAuftragID(ds As TORTERIODataSource, keytype As String, value As Object) As Integer?

        Dim valueColumn As String = GetATVZuweisungTypedValueColumn(keytype)
        Dim s As String = $"select auftragid from ATV_Auftrag_Zuw_Typed where {valueColumn} = @value"
        Dim result = ds.GetValue(s,
                                 ds.GetNewParameter("value", value))
        ' Returns Nothing when no order holds that value, as judged by FMCommon.IsSomething.
        ' Otherwise the boxed auftragid is unboxed to Integer?.
        If Not FMCommon.IsSomething(result) Then Return Nothing
        Return DirectCast(result, Integer?)

    End Function

    ''' <summary>
    ''' Maps a key type to the typed value column, and that column name is inserted straight into
    ''' the SQL text. Only the fixed names below can come back. MTID and both Brandschutz types use
    ''' the integer column, and MANGEL_UID uses the UID column. MTASSIGNUID and every other key type
    ''' throw.
    ''' </summary>
    Public Shared Function GetATVZuweisungTypedValueColumn(keytype As String) As String
        Dim UidValueColumn As String = "ASSIGN_VALUE_UID"
        Dim IntValueColumn As String = "ASSIGN_VALUE_INT"
        Dim StrValueColumn As String = "ASSIGN_VALUE_STR"
        Select Case keytype
            Case "MTID"
                Return IntValueColumn
            Case "MANGEL_UID"
                Return UidValueColumn
            Case "MTASSIGNUID"
                Throw New NotImplementedException()
            Case "Brandschutzrundgangmangel",
                 "Brandschutzeigenkontrollmangel"
                Return IntValueColumn
            Case Else
                Throw New NotImplementedException()
        End Select
    End Function

    ''' <summary>
    ''' Deletes an HID link of an order only when KEY and VALUE match too. ISNULL maps stored NULLs
    ''' to '', so a call with the default empty Key and Value removes rows whose KEY and VALUE are
    ''' NULL or empty. Rows that carry a key are kept.
    ''' </summary>
    Public Shared Sub DeleteAssignedHID(ds As TORTERIODataSource, ID As Integer, HID As String, Optional KeyOption As String = "", Optional Value As String = "")
        Dim params As New List(Of Common.DbParameter)
        params.Add(ds.GetNewParameter("@atvid", ID))
        params.Add(ds.GetNewParameter("@hid", HID))
        params.Add(ds.GetNewParameter("@key", KeyOption))
        params.Add(ds.GetNewParameter("@value", Value))
        ds.ExcecuteNonQuery("DELETE FROM ATV_AUFTRAG_Zuw WHERE AuftragID=@atvid And HID=@hid And ISNULL([KEY],'')=@key and ISNULL([VALUE],'')=@value", params.ToArray)
    End Sub
#End Region

    Public Shared Function GetEditXaml(ds As TORTERIODataSource, UserID As Integer) As String
        ' No WHERE clause is used, so the Content that comes back is whatever single value
        ' ds.GetValue takes from the whole ATV_Edit table.
        Dim sql As String = "SELECT Content FROM ATV_Edit"
        Return ds.GetValue(sql)
    End Function

    Public Shared Function GetEditXamlByID(ds As TORTERIODataSource, EditID As Integer) As String
        ' Fetches the layout content of one ATV_Edit row by its ID.
        Dim sql As String = "SELECT Content FROM ATV_Edit WHERE ID=" & EditID
        Return ds.GetValue(sql)
    End Function

    Public Shared Function GetEditXaml(ds As TORTERIODataSource, TypeName As String,
                                       AssignedKeyType As String, AssignedKey As Integer,
                                       RKVId As String, HID As String, GroupId As Integer, AppSpaceId As Integer) As String
        ' Resolves in three steps: the matching ATV_Bereich_Assign row gives BereichId,
        ' ATV_Bereich gives EditID, and ATV_Edit gives Content. Both nested selects use "=", so on
        ' SQL Server more than one matching assign row raises an error instead of picking one.
        Dim sql As String = "SELECT Content FROM ATV_Edit WHERE ID = (SELECT EditID FROM ATV_Bereich WHERE ID = ("
        sql &= "SELECT BereichId FROM ATV_Bereich_Assign WHERE TypeName=@typnam AND " &
            If(AssignedKeyType = String.Empty, "AssignedKeyType IS NULL", "AssignedKeyType=@asskeytype")
        ' AssignedKey 0 means not set and becomes IS NULL. Worked example: TypeName "T", RKVId
        ' "R1", all other arguments empty or 0 give TypeName=@typnam, AssignedKeyType IS NULL,
        ' AssignedKey IS NULL, RKV_KEY=@rkv, HID IS NULL, GroupId IS NULL, AppSpaceId IS NULL,
        ' bound with only @typnam and @rkv.
        sql &= " AND " &
            If(AssignedKey = 0, "AssignedKey IS NULL", "AssignedKey=@asskey") &
            " AND " & If(RKVId = String.Empty, "RKV_KEY IS NULL", "RKV_KEY=@rkv")
        sql &= " AND " &
            If(HID = String.Empty, "HID IS NULL", "HID=@hid") &
            " AND " & If(GroupId = 0, "GroupId IS NULL", "GroupId=@gid") &
            " AND " & If(AppSpaceId = 0, "AppSpaceId IS NULL", "AppSpaceId=@appid") & "))"

        ' Each parameter is added under the same test that put its placeholder into the SQL, so
        ' the two stay in step.
        Dim params As New List(Of Common.DbParameter)
        params.Add(ds.GetNewParameter("@typnam", TypeName))
        If AssignedKeyType <> String.Empty Then params.Add(ds.GetNewParameter("@asskeytype", AssignedKeyType))
        If AssignedKey > 0 Then params.Add(ds.GetNewParameter("@asskey", AssignedKey))
        If RKVId <> String.Empty Then params.Add(ds.GetNewParameter("@rkv", RKVId))
        If HID <> String.Empty Then params.Add(ds.GetNewParameter("@hid", HID))
        If GroupId > 0 Then params.Add(ds.GetNewParameter("@gid", GroupId))
        If AppSpaceId > 0 Then params.Add(ds.GetNewParameter("@appid", AppSpaceId))

        Return ds.GetValue(sql, params.ToArray)
    End Function

    Public Shared Function GetEditXamlFromBereich(ds As TORTERIODataSource, BereichID As Integer) As String
        ' Goes from an area straight to its edit layout through ATV_Bereich.EditID.
        Dim sql As String = "SELECT Content FROM ATV_Edit WHERE ID = (SELECT EditID FROM ATV_Bereich WHERE ID = " & BereichID & ")"
        Return ds.GetValue(sql)
    End Function

    ''' <summary>
    ''' Uses the same criteria as the filtered GetEditXaml, but AssignedKey is text. Both "0" and
    ''' the empty Guid in text form count as not set and become IS NULL. The BereichId found is
    ''' returned through CInt.
    ''' </summary>
    Public Shared Function GetBereich(ds As TORTERIODataSource, TypeName As String,
                                      AssignedKeyType As String, AssignedKey As String,
                                      RKVId As String, HID As String, GroupId As Integer, AppSpaceId As Integer) As Integer
        Dim sql As String = ""

        sql &= "SELECT BereichId FROM ATV_Bereich_Assign WHERE TypeName=@typnam AND " &
            If(AssignedKeyType = String.Empty, "AssignedKeyType IS NULL", "AssignedKeyType=@asskeytype")
        sql &= " AND " &
            If(AssignedKey = "0" Or AssignedKey = Guid.Empty.ToString(), "AssignedKey IS NULL", "AssignedKey=@asskey") &
            " AND " & If(RKVId = String.Empty, "RKV_KEY IS NULL", "RKV_KEY=@rkv")
        sql &= " AND " &
            If(HID = String.Empty, "HID IS NULL", "HID=@hid") &
            " AND " & If(GroupId = 0, "GroupId IS NULL", "GroupId=@gid") &
            " AND " & If(AppSpaceId = 0, "AppSpaceId IS NULL", "AppSpaceId=@appid")

        Dim params As New List(Of Common.DbParameter)
        params.Add(ds.GetNewParameter("@typnam", TypeName))
        If AssignedKeyType <> String.Empty Then params.Add(ds.GetNewParameter("@asskeytype", AssignedKeyType))
        If AssignedKey <> "0" AndAlso AssignedKey <> Guid.Empty.ToString() Then params.Add(ds.GetNewParameter("@asskey", AssignedKey))
        If RKVId <> String.Empty Then params.Add(ds.GetNewParameter("@rkv", RKVId))
        If HID <> String.Empty Then params.Add(ds.GetNewParameter("@hid", HID))
        If GroupId > 0 Then params.Add(ds.GetNewParameter("@gid", GroupId))
        If AppSpaceId > 0 Then params.Add(ds.GetNewParameter("@appid", AppSpaceId))

        Return CInt(ds.GetValue(sql, params.ToArray))
    End Function

    Public Shared Function GetBereichTicketAuftragMappings(ds As TORTERIODataSource, TicketType As String) As Dictionary(Of String, String)


        Dim sql As String = ""
        ' Reads the column mappings of the CreateATV assignment for one ticket type. AssignedKey
        ' holds the ticket type id, and a Nothing TicketType is sent as an empty string.
        sql &= "SELECT map.* FROM ATV_Bereich_Assign as asg" & vbNewLine
        sql &= "INNER JOIN ATV_Ticket_Mapping as map on asg.ID = map.Bereich_Assign_ID" & vbNewLine
        sql &= "WHERE asg.TypeName = 'CreateATV' AND AssignedKeyType = 'TickettypeId' AND AssignedKey = @tickettype"

        Dim tblMappings As DataTable = ds.RunQuery(sql, {ds.GetNewParameter("@tickettype", If(TicketType, String.Empty))})
        Dim dictionary As New Dictionary(Of String, String)

        ' Builds a map from order column to ticket column. When two mapping rows name the same
        ' AuftragColumn, the first one read is kept and later ones are skipped instead of
        ' throwing.
        For Each row As DataRow In tblMappings.Rows
            If Not dictionary.ContainsKey(row("AuftragColumn").ToString()) Then
                dictionary.Add(row("AuftragColumn").ToString(), row("TicketColumn").ToString())
            End If
        Next
        Return dictionary
    End Function

    Public Shared Function GetCreateAuftragStoredProcedure(ds As TORTERIODataSource, TicketType As String) As String
        ' The name of the stored procedure is kept in the Displayname column of a
        ' CreateATV_StoredProcedure assignment.
        Dim sql As String = "SELECT Displayname FROM ATV_Bereich_Assign WHERE TypeName = 'CreateATV_StoredProcedure' AND AssignedKeyType = 'TickettypeId' AND AssignedKey = @tickettype"
        Dim obj As Object = ds.GetValue(sql, {ds.GetNewParameter("@tickettype", If(TicketType, String.Empty))})
        ' Returns an empty string, not Nothing, when there is no row or the column is NULL, so
        ' callers can test for an empty string.
        If obj Is Nothing OrElse IsDBNull(obj) Then Return String.Empty
        Return CStr(obj)
    End Function

    Public Shared Function CheckSubStatusBeforeClose(ds As TORTERIODataSource, Bereich As Integer) As Boolean
        ' The switch is on when any assign row of this TypeName exists for the area. The row's
        ' other columns are not read.
        Dim sql As String = "Select * FROM ATV_Bereich_Assign WHERE TypeName='CheckSubStatusBeforeClose' AND BereichId=" & Bereich
        Dim dt = ds.RunQuery(sql)
        Return Not dt Is Nothing AndAlso dt.Rows.Count > 0
    End Function

    Public Shared Function CheckPosStatusBeforeClose(ds As TORTERIODataSource, Bereich As Integer) As Boolean
        ' Works the same way as CheckSubStatusBeforeClose, but tests the CheckPosStatusBeforeClose
        ' switch.
        Dim sql As String = "Select * FROM ATV_Bereich_Assign WHERE TypeName='CheckPosStatusBeforeClose' AND BereichId=" & Bereich
        Dim dt = ds.RunQuery(sql)
        Return Not dt Is Nothing AndAlso dt.Rows.Count > 0
    End Function

    Public Shared Function CopyValuesToSubAuftrag(ds As TORTERIODataSource, Bereich As Integer) As String
        ' Returns the AssignedKey text of the first CopyValuesToSubAuftrag row for the area. It
        ' returns Nothing, not an empty string, when the area has none.
        Dim sql As String = "SELECT * FROM ATV_Bereich_Assign WHERE TypeName='CopyValuesToSubAuftrag' AND BereichId=" & Bereich
        Dim dt As DataTable = ds.RunQuery(sql)
        If Not dt Is Nothing AndAlso dt.Rows.Count > 0 Then
            Return dt.Rows(0).Item("AssignedKey").ToString
        End If
        Return Nothing
    End Function

    Public Shared Function FillDefaultValues(ds As TORTERIODataSource, Bereich As Integer) As String
        ' Returns the AssignedKey text of the first FillDefaultValues row for the area, or Nothing
        ' when there is none.
        Dim sql As String = "SELECT * FROM ATV_Bereich_Assign WHERE TypeName='FillDefaultValues' AND BereichId=" & Bereich
        Dim dt As DataTable = ds.RunQuery(sql)
        If Not dt Is Nothing AndAlso dt.Rows.Count > 0 Then
            Return dt.Rows(0).Item("AssignedKey").ToString
        End If
        Return Nothing
    End Function

    'default values für neuen auftrag
    Public Shared Function GetDefaultValues(ds As TORTERIODataSource, UID As Integer) As DataRow
        ' Checks whether the table Q_LDAPDATA exists. The LDAP cost-center column and its join are
        ' only added when it does, because a query that names a missing table would fail.
        Dim HasLdap As Boolean = ds.GetValue("select CONVERT(bit,COUNT(TABLE_NAME)) from INFORMATION_SCHEMA.TABLES where TABLE_NAME='Q_LDAPDATA'")

        Dim sql As String = "select pers.DSTNRZK, pers.PNR, raum.RKV_ID" & vbNewLine
        If HasLdap Then sql &= ",ldap.costcenter as KOST" & vbNewLine
        sql &= "from ixUser as us" & vbNewLine
        ' Personnel numbers are compared as seven-digit text padded with zeros on the left. For
        ' example, PNR '123' becomes right('0000000123',7) = '0000123'.
        sql &= "left join T_FMS_Person as pers on pers.PNR=right('0000000'+us.PNR,7)" & vbNewLine
        sql &= "left join T_telvz_vwMitarbeiterErw as tel on Right('0000000' + convert(varchar,tel.id),7)=right('0000000' + us.pnr,7)" & vbNewLine
        sql &= "left join T_FM_BELEGPERS as bel on bel.PNR=right('0000000'+us.PNR,7)" & vbNewLine
        sql &= "left join T_FM_BELEGPERS_RAUM as raum on raum.RAUMNR=bel.RAUMNR and bel.VERSION_ID = raum.VERSION_ID" & vbNewLine
        sql &= "left join T_FM_VERSION v on bel.VERSION_ID = v.ID" & vbNewLine
        ' The LDAP row is matched when workforceid ends in the padded seven-digit number. Any
        ' prefix is accepted.
        If HasLdap Then sql &= "left join Q_LDAPDATA as ldap on ldap.workforceid like '%' + RIGHT('0000000'+us.PNR,7)" & vbNewLine
        ' The filter on v.Bestand drops every row without a matching version, even though the
        ' version table is joined with LEFT JOIN.
        sql &= "where v.Bestand <> 0 and us.id=" & UID & vbNewLine
        sql &= "order by bel.RKV_ID"
        Dim dt = ds.RunQuery(sql)
        ' Of the rows found, only the one with the smallest RKV_ID is returned. Nothing is
        ' returned when the user has no match.
        If Not dt Is Nothing AndAlso dt.Rows.Count > 0 Then
            Return dt.Rows(0)
        End If
        Return Nothing
    End Function

#Region "Auftragsnummer, Positionsnummer"

    Public Shared Function GetNextNummerIntern(ds As TORTERIODataSource, RKV_ID As String, Parameter As String) As String
        Try
            ' The database function is called only if it exists. Otherwise the batch returns no
            ' result set.
            Dim sql As String = "if not (select object_id('dbo.ATV_GetNextNummerIntern')) is null SELECT dbo.ATV_GetNextNummerIntern(@param,@rkvid)"
            Dim obj = ds.GetValue(sql, {ds.GetNewParameter("@param", If(Parameter, String.Empty)),
                                        ds.GetNewParameter("@rkvid", If(RKV_ID, String.Empty))})
            ' A missing result, and any exception caught below, both end in an empty string.
            If obj Is Nothing = False Then
                Return obj.ToString
            End If
        Catch ex As Exception

        End Try
        Return ""
    End Function

#End Region

#Region "Kategorien"
    Public Shared Sub CheckMTKategorien(ds As TORTERIODataSource)
        ' Adds every MT type name that is not yet a category, using a left join with "ID is null"
        ' to find them. Calling it again only adds names that are still missing.
        Dim sql As String = "insert into ATV_Kategorie (Kategorie)" & vbNewLine
        sql &= "select typ.TypeName from TORTERIO_DOX.OT_MT_TYPES as typ" & vbNewLine
        sql &= "left join ATV_Kategorie as kat on typ.TypeName=kat.Kategorie" & vbNewLine
        sql &= "where kat.ID is null"
        ds.ExcecuteNonQuery(sql)
    End Sub
    ''' <summary>
    ''' Returns the ID of the position category (IsPos not 0) with this name. A Nothing name is
    ''' looked up as an empty string.
    ''' </summary>
    Public Shared Function CheckPosKategorie(ds As TORTERIODataSource, Name As String) As Integer
        Dim sql As String = "SELECT Count(*) FROM ATV_Kategorie WHERE Kategorie=@name and IsPos<>0"
        Dim count As Integer = ds.GetValue(sql, {ds.GetNewParameter("@name", If(Name, String.Empty))})
        If count = 0 Then
            Dim insert As String = "INSERT INTO ATV_Kategorie (Kategorie,IsPos) VALUES ('" & Name & "',1)"
        End If
        Return CInt(ds.GetValue("SELECT ID FROM ATV_Kategorie WHERE Kategorie=@name and IsPos<>0", {ds.GetNewParameter("@name", If(Name, String.Empty))}))
    End Function

    Public Shared Function GetATVKategorieFromMTType(ds As TORTERIODataSource, Type As Integer) As Object
        ' Finds the non-position category whose name equals the TypeName of MT type ID Type. The
        ' filter on typ.ID drops unmatched rows of the LEFT JOIN, and TOP 1 takes a single ID when
        ' names repeat.
        Dim sql As String = "SELECT TOP 1 kat.ID FROM ATV_Kategorie as kat" & vbNewLine
        sql &= "LEFT JOIN TORTERIO_DOX.OT_MT_TYPES as typ on kat.Kategorie=typ.TypeName" & vbNewLine
        sql &= "WHERE typ.ID=" & Type & " AND kat.IsPos=0"
        Return ds.GetValue(sql)
    End Function

    Public Shared Function GetATVKategorieFromMTTypeName(ds As TORTERIODataSource, Type As String) As Object
        ' Works like GetATVKategorieFromMTType, but takes the type name directly. The raw value
        ' from GetValue is returned without conversion.
        Dim sql As String = "SELECT TOP 1 ID FROM ATV_Kategorie " & vbNewLine
        sql &= "WHERE Kategorie=@type AND IsPos=0"
        Return ds.GetValue(sql, {ds.GetNewParameter("@type", If(Type, String.Empty))})
    End Function
#End Region

    ''' <summary>
    ''' Reserviert den nächsten Auftrag für einen Anwerder
    ''' </summary>
    ''' <param name="ds"></param>
    ''' <returns>The created DataRow</returns>
    Public Shared Function GetNextAuftrag(ds As TORTERIODataSource) As DataRow
        ' Reserves an order with no location, internal number, user or parent by passing Nothing
        ' to the full overload.
        Return GetNextAuftrag(ds, Nothing, Nothing, Nothing)
    End Function

    ''' <summary>
    ''' Reserviert den nächsten Auftrag für einen Anwerder
    ''' </summary>
    ''' <param name="ds"></param>
    ''' <param name="rkvId"></param>
    ''' <param name="parameterNumInt"></param>
    ''' <param name="userID"></param>
    ''' <returns>The created DataRow</returns>
    Public Shared Function GetNextAuftrag(ds As TORTERIODataSource, rkvId As String, parameterNumInt As String, userID? As Integer) As DataRow
        ' Passes Nothing as the parent, so NextAuftragsNr is called without a parent order.
        Return GetNextAuftrag(ds, rkvId, parameterNumInt, userID, Nothing)
    End Function

    ''' <summary>
    ''' Reserviert den nächsten Auftrag für einen Anwerder
    ''' </summary>
    ''' <param name="ds"></param>
    ''' <param name="rkvId"></param>
    ''' <param name="parameterNumInt"></param>
    ''' <param name="userID"></param>
    ''' <param name="parentID"></param>
    ''' <returns>The created DataRow</returns>
    Public Shared Function GetNextAuftrag(ds As TORTERIODataSource, rkvId As String, parameterNumInt As String, userID? As Integer, parentID? As Integer) As DataRow

        Try
            ' The number taken from NextAuftragsNr and the insert that uses it share one
            ' transaction.
            ds.BeginTransaction()
            Dim nextNum As String = NextAuftragsNr(ds, parentID)
            ' The internal number is requested only when parameterNumInt or rkvId is not empty.
            ' Nothing counts as empty here. For example, rkvId "R1" with an empty parameter still
            ' calls GetNextNummerIntern.
            Dim nummerintern As String = If(parameterNumInt = String.Empty AndAlso rkvId = String.Empty,
                                            String.Empty,
                                            GetNextNummerIntern(ds, rkvId, parameterNumInt))
            Dim newATIM As New InsertUpateManager(ds, "ATV_Auftrag")
            newATIM.AddDataParameter("Auftragsnummer", nextNum)
            ' The short title is "Auftragsreservierung " plus the parameter when one is given.
            ' Otherwise it is "Neuer Auftrag " plus today's date in dd.MM.yyyy form.
            newATIM.AddDataParameter("Kurztitel", If(parameterNumInt <> String.Empty, $"Auftragsreservierung {parameterNumInt}", $"Neuer Auftrag {Date.Now.ToString("dd.MM.yyyy")}"))
            newATIM.AddDataParameter("CRDAT", Now)
            ' A missing user is stored as 0 in both the creator and changer columns.
            newATIM.AddDataParameter("CRUID", If(userID, 0))
            newATIM.AddDataParameter("CHDAT", Now)
            newATIM.AddDataParameter("CHUID", If(userID, 0))
            ' Status 999, together with the remark "Auftragsreservierung", marks the row as a
            ' reservation and not a normal order.
            newATIM.AddDataParameter("StatusNum", 999)
            newATIM.AddDataParameter("StatusBem", "Auftragsreservierung")
            newATIM.AddDataParameter("IsPos", 0)
            newATIM.AddDataParameter("NummerIntern", nummerintern)
            ' An empty rkvId is stored as NULL Standort instead of an empty string.
            newATIM.AddDataParameter("Standort", If(rkvId = String.Empty, DBNull.Value, rkvId))
            newATIM.PerformInsert()
            ds.CommitTransaction()

            ' The row is read back by its number only after commit. GetAuftragFromAuftragsnummer
            ' returns a row view, and its underlying DataRow is what the method returns.
            Dim orderRowView = GetAuftragFromAuftragsnummer(ds, nextNum)
            If Not orderRowView Is Nothing Then
                Return orderRowView.Row
            End If
            Return Nothing
        Catch ex As Exception
            ' On any error, an open transaction is rolled back and the error is logged, so the
            ' caller gets Nothing instead of an exception.
            If ds.HasTransaction Then ds.RollbackTransaction()
            LogHandler.LogError(GetType(FMAuftragsverwaltung), $"Fehler beim erstellen einer Auftragsreservierung", ex)
        End Try
        Return Nothing
    End Function

    Public Shared Function GetNextPos(ds As TORTERIODataSource, ATID As Integer) As DataRow
        ' Takes the next position number for order ATID and inserts a position with state 10
        ' "Offen". The ID that InsertPosition returns is then used below as an ATV_Auftrag ID.
        Dim nextNum As String = NextPosNr(ds, ATID)
        Dim AufwandID As Integer = InsertPosition(ds, nextNum, String.Empty, String.Empty, String.Empty, String.Empty, 10, "Offen", 0, Now, String.Empty, String.Empty, Nothing, ATID)
        Dim sql As String = "SELECT * FROM ATV_Auftrag as auftrag" & vbNewLine
        ' The WHERE on auftrag.ID keeps only rows where the order side matched. A position without
        ' any ATV_Aufwand row therefore gives no rows and a result of Nothing.
        sql &= "RIGHT JOIN (SELECT AuftragID, Typ, Wert, EinheitID, Tarif, Kosten FROM ATV_Aufwand) AS aufwand ON aufwand.AuftragID=auftrag.ID" & vbNewLine
        sql &= "WHERE auftrag.ID=" & AufwandID
        Dim dt = ds.RunQuery(sql)
        If Not dt Is Nothing AndAlso dt.Rows.Count > 0 Then
            Return dt.Rows(0)
        End If
        Return Nothing
    End Function

#Region "Filter"
    Public Shared Sub SaveFilter(ds As TORTERIODataSource, Column As String, UserID As Integer, Value As String, Checked As Boolean, BereichID As Integer, IsWeb As Boolean)
        ' Looks for an existing filter row that has the same column, user, value, area and web
        ' flag. Its ID decides between update and insert.
        Dim sql As String = "SELECT ID FROM ATV_Filter WHERE [Column] = @col AND UserID = @uid AND Value = @val AND BereichID = @bid AND IsWeb = @isWeb"
        Dim params As List(Of Common.DbParameter) = New List(Of Common.DbParameter)()
        params.Add(ds.GetNewParameter("@col", Column))
        params.Add(ds.GetNewParameter("@uid", UserID))
        params.Add(ds.GetNewParameter("@val", Value))
        params.Add(ds.GetNewParameter("@bid", BereichID))
        params.Add(ds.GetNewParameter("@isWeb", IsWeb))
        Dim newID As Object = ds.GetValue(sql, params.ToArray)
        ' A new parameter list is built with @chk added. Both statements are run from this one
        ' list, even though the UPDATE uses only @chk and @id.
        params = New List(Of Common.DbParameter)()
        params.Add(ds.GetNewParameter("@col", Column))
        params.Add(ds.GetNewParameter("@uid", UserID))
        params.Add(ds.GetNewParameter("@val", Value))
        params.Add(ds.GetNewParameter("@chk", Checked))
        params.Add(ds.GetNewParameter("@bid", BereichID))
        params.Add(ds.GetNewParameter("@isWeb", IsWeb))
        If Not newID Is Nothing AndAlso Not IsDBNull(newID) Then
            params.Add(ds.GetNewParameter("@id", newID))
            sql = "UPDATE ATV_Filter SET Checked = @chk WHERE ID = @id"
        Else
            sql = "INSERT INTO ATV_Filter ([Column], UserID, Value, Checked, BereichID, IsWeb) VALUES (@col, @uid, @val, @chk, @bid, @isWeb)"
        End If
        ds.ExcecuteNonQuery(sql, params.ToArray)
    End Sub

    ''' <summary>
    ''' When filterItemId is set, checking updates that row and unchecking deletes it. Without an ID
    ''' the row is always inserted, with no check for an existing row. For example, Checked False
    ''' with ID 5 removes row 5.
    ''' </summary>
    Public Shared Sub SaveFilter(ds As TORTERIODataSource, Column As String, UserID As Integer, Value As String, Checked As Boolean, BereichID As Integer, IsWeb As Boolean, filterItemId? As Integer)
        Dim params As List(Of Common.DbParameter) = New List(Of Common.DbParameter)()
        params.Add(ds.GetNewParameter("@col", Column))
        params.Add(ds.GetNewParameter("@uid", UserID))
        params.Add(ds.GetNewParameter("@val", Value))
        params.Add(ds.GetNewParameter("@chk", Checked))
        params.Add(ds.GetNewParameter("@bid", BereichID))
        params.Add(ds.GetNewParameter("@isWeb", IsWeb))

        Dim sql As String = ""
        If filterItemId.HasValue Then
            params.Add(ds.GetNewParameter("@id", filterItemId))
            If Checked Then
                sql = "UPDATE ATV_Filter SET Checked = @chk WHERE ID = @id"
            Else
                sql = "DELETE FROM ATV_Filter WHERE ID = @id"
            End If
        Else
            sql = "INSERT INTO ATV_Filter ([Column], UserID, Value, Checked, BereichID, IsWeb) VALUES (@col, @uid, @val, @chk, @bid, @isWeb)"
        End If
        ds.ExcecuteNonQuery(sql, params.ToArray)
    End Sub

    ''' <summary>
    ''' Removes every value of one filter column for this user, area and web flag in a single
    ''' statement.
    ''' </summary>
    Public Shared Sub DeleteFilter(ds As TORTERIODataSource, column As String, userID As Integer, bereichID As Integer, isWeb As Boolean)
        Dim params As List(Of Common.DbParameter) = New List(Of Common.DbParameter)()
        params.Add(ds.GetNewParameter("@col", column))
        params.Add(ds.GetNewParameter("@uid", userID))
        params.Add(ds.GetNewParameter("@bid", bereichID))
        params.Add(ds.GetNewParameter("@isWeb", isWeb))
        Dim sql As String = "DELETE FROM ATV_Filter WHERE [Column] = @col and UserID = @uid and BereichID = @bid and IsWeb = @isWeb"
        ds.ExcecuteNonQuery(sql, params.ToArray)
    End Sub
#End Region

End Class
