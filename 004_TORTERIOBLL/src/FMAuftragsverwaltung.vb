' Provides shared data-access helpers for orders in ATV_Auftrag and their assignment rows in
' ATV_Auftrag_Zuw, all run through a TORTERIODataSource. The main path is GetAuftraege. Its
' shorter overloads fill in default arguments. The full overload either calls the stored procedure
' spGetAuftraege_Extended or builds the SQL text itself. It then deduplicates, formats and
' enriches each returned row. GetPositions reuses GetAuftraege with positions switched on and adds
' user names and document counts per row.
Imports TORTERIO.XMLStructure
Imports TORTERIO.Classes
Imports TORTERIO.XMLStructure.DOX
Imports TORTERIO.Mail
Imports System.Xml.Serialization
Imports System.ComponentModel
Imports TORTERIO.Interfaces.PE
Imports System.Security.Cryptography
Imports System.Windows.Threading
Imports TORTERIO.Windows.Interfaces
Imports System.Data.Common
Imports RKVView_BLL.WebAPI.DataContracts
Imports System.Net.Http
Imports Newtonsoft.Json

Partial Public Class FMAuftragsverwaltung
    Public Const ProvidedName As String = "Auftragsverwaltung"
    Public Const WebListenPrefix As String = "Listenansicht_Web_"
    Public Const MultiAssign As String = "MultiAssign"
    Public Const BAVorlageAuftragID As Integer = 179304
    ''' <summary>
    ''' Negative sentinel years cannot collide with real year numbers. GetAlleJahre inserts them at
    ''' the top of the year list so a filter can mean "relative to today".
    ''' </summary>
    Public Const JahrFilterCurrentYear As Integer = -1
    Public Const JahrFilterLastYear As Integer = -2
    Public Const EMPTY_LIEG As String = "EMPTY_LIEG"


    ''' <summary>
    ''' Declared Shared, so its content is common to every caller for the lifetime of the process.
    ''' </summary>
    Private Shared m_VirtPersCache As Dictionary(Of String, HashSet(Of String))
    Private Shared BereichAssignSettingsCach As Dictionary(Of String, Boolean)

    Public Const WebAnsicht_Liste As String = "Liste"
    Public Const WebAnsicht_Kalender As String = "Kalender"
    Private Const PNRVerrechnung As String = "7500454"

    Public Shared ReadOnly Property DocumentsExtraCatIds As Integer() = {2001}
    Public Shared ReadOnly Property DocumentsExtraWordIds As Integer() = {1, 3}

    ''' <summary>
    ''' Declared without an As clause, so it returns Object, namely whatever GetValue yields for the
    ''' selected HID.
    ''' </summary>
    Public Shared Function GetAssignedHID(ds As TORTERIODataSource, AuftragID As Integer)
        Return ds.GetValue("SELECT HID FROM ATV_Auftrag_Zuw WHERE AuftragID=" & AuftragID)
    End Function

    Public Shared Function GetMangelUidFromAuftrag(ds As TORTERIODataSource, AuftragID As Integer) As String
        Dim sql As String = "SELECT [VALUE] FROM ATV_Auftrag_Zuw WHERE [KEY] = 'MANGEL_UID' AND [AuftragID] = " & AuftragID
        Return ds.GetValue(sql)
    End Function
    Public Shared Function GetTemplateAtvMtAssigns(ds As TORTERIODataSource) As DataTable
        ' LEFT(hid, charindex('@',hid)-1) keeps only the part of HID before the first '@', so
        ' 'ABC@1' yields 'ABC'.
        Dim sql As String = "select AuftragID, [VALUE] as ASSIGN_UID, LEFT(hid,charindex('@',hid)-1) as HID  from ATV_Auftrag_Zuw where [KEY]='MTASSIGNUID'"
        Return ds.RunQuery(sql)
    End Function

    ''' <summary>
    ''' prüft ob ein Auftrag bereits zu einem bestimmten Massnahmenträger erstellt wurde.
    ''' </summary>
    Public Shared Function IsAuftragCreatedForMT(ds As TORTERIODataSource, MTID As Integer) As Boolean
        ' Counts only assignment rows keyed 'MTID' whose VALUE equals the given MTID.
        Dim sql As String = "SELECT Count(*) FROM ATV_Auftrag_Zuw WHERE [KEY] = 'MTID' AND [VALUE] = " & MTID
        Dim count = ds.GetValue(sql)
        ' The Object count from GetValue is compared late-bound, so any count of one or more
        ' returns True.
        Return count > 0
    End Function




    Public Shared Function GetAuftragIDFromAuftragsnummer(ds As TORTERIODataSource, Auftragsnummer As String) As Integer
        Dim sql As String = "select ID from atv_auftrag where auftragsnummer = @atvnr"
        Return ds.GetValue(sql, ds.GetNewParameter("atvnr", Auftragsnummer))
    End Function

    Public Shared Function GetAlleJahre(ds As TORTERIODataSource, bereichId As Integer) As DataTable
        ' The condition "bereich = id or 0 >= id" makes a bereichId of zero or less return the
        ' years of all areas. Empty or NULL years are excluded.
        Dim sql As String = "select distinct AUFTRAGSNUMMER_JAHR as Jahr, AUFTRAGSNUMMER_JAHR Display from ATV_Auftrag where ISNULL(AUFTRAGSNUMMER_JAHR,'')<>'' and (bereich = " & bereichId & " or 0 >= " & bereichId & ") order by Jahr desc"
        Dim dt = ds.RunQuery(sql)
        If Not dt Is Nothing Then
            ' Both sentinel rows are inserted at index 0. The current-year row is inserted second,
            ' so the final order is "aktuelles Jahr", "Vorjahr", then the real years descending.
            Dim newRow = dt.NewRow()
            newRow.Item("Jahr") = JahrFilterLastYear
            newRow.Item("Display") = "Vorjahr"
            dt.Rows.InsertAt(newRow, 0)

            Dim newRow2 = dt.NewRow()
            newRow2.Item("Jahr") = JahrFilterCurrentYear
            newRow2.Item("Display") = "aktuelles Jahr"
            dt.Rows.InsertAt(newRow2, 0)
        End If

        Return dt
    End Function

    ''' <summary>
    ''' Selects all Auftragspositions for the given ParentIDs<br />
    ''' will add column doccount (default 0) to datatable containing number of documents for the order
    ''' </summary>
    Public Shared Function GetPositions(ds As TORTERIODataSource, ParentIDs As String) As DataTable
        ' Fetches the positions through GetAuftraege with GetPositions True, no assignment filter
        ' and BereichID 0, which skips the area restriction.
        Dim dt As DataTable = GetAuftraege(ds, ParentIDs, True, String.Empty, String.Empty, False, 0)
        ' The default of 0 leaves doccount at 0 for every row the loop below does not fill.
        dt.Columns.Add("doccount", GetType(Integer))
        dt.Columns("doccount").DefaultValue = 0
        dt.Columns.Add("ParentAuftragsnummer", GetType(String))

        If dt?.Rows?.Count > 0 Then

            dt.Columns.Add("CHUID_Name")
            For Each row In dt.Rows

                ' Only rows with a positive CHUID get a user name, a parent order number and a
                ' document count. All other rows keep their defaults.
                If row("CHUID") > 0 Then
                    Dim sqlQuery As String = "select [Name] from ixUser where ID = @uid"
                    Dim lastSave = ds.GetValue(sqlQuery, ds.GetNewParameter("@uid", row("CHUID")))
                    If Not IsDBNull(lastSave) AndAlso Not IsNothing(lastSave) Then
                        row("CHUID_Name") = lastSave
                    Else
                        row("CHUID_Name") = ""
                    End If

                    row("ParentAuftragsnummer") = GetAuftragsNummerFromID(ds, row("parentid"))
                    ' The document key is "<parent order number>_<position ID>". For example,
                    ' parent 4711 and position 12 give "4711_12".
                    row("doccount") = GetDocumentCount(ds, $"{row("ParentAuftragsnummer")}_{row("ID")}", row("ID"))
                End If
            Next
            ' Commits the filled-in values so the rows do not appear as pending modifications to
            ' callers.
            dt.AcceptChanges()
        End If
        Return dt
    End Function

    Public Shared Function SelectAuftraegeForAssignment(ds As TORTERIODataSource, BereichID As Integer) As DataTable
        Dim sql As String
        ' The LEFT JOIN combined with "zuw.ID is NULL" keeps only orders of the area that have no
        ' assignment row at all. IsSelected starts at 0 for every row.
        sql = "SELECT CONVERT(bit,0) as IsSelected,* FROM ATV_Auftrag as atv LEFT JOIN ATV_Auftrag_Zuw as zuw on atv.ID = zuw.AuftragID WHERE atv.Bereich = " & BereichID & " AND zuw.ID is NULL"
        Return ds.RunQuery(sql)
    End Function

    ''' <summary>
    ''' Selects all Auftraege for a given ParentID
    ''' </summary>
    Public Shared Function GetAuftraege(ds As TORTERIODataSource, ParentIDs As String, GetPositions As Boolean, AssignID As String, AssignIDType As String, SelectAll As Boolean, BereichID As Integer) As DataTable
        ' Delegates to the next overload with IncludeSubAuftraege set to False.
        Return GetAuftraege(ds, ParentIDs, GetPositions, AssignID, AssignIDType, SelectAll, BereichID, False)
    End Function

    Public Shared Function GetAuftraege(ds As TORTERIODataSource, ParentIDs As String, GetPositions As Boolean, AssignID As String, AssignIDType As String, SelectAll As Boolean, BereichID As Integer, IncludeSubAuftraege As Boolean) As DataTable
        ' Delegates to the full overload with no SQL filter, no count mode, GroupLvl -1, no sort
        ' date, no reserved orders and no row limit.
        Return GetAuftraege(ds, ParentIDs, GetPositions, AssignID, AssignIDType, SelectAll, BereichID, IncludeSubAuftraege, String.Empty, False, -1, False, False, 0)
    End Function


    Public Shared Function GetAuftraege(ds As TORTERIODataSource, ParentIDs As String, GetPositions As Boolean, AssignID As String, AssignIDType As String, SelectAll As Boolean, BereichID As Integer, IncludeSubAuftraege As Boolean, SQLFilter As String, Optional countForStartPage As Boolean = False, Optional GroupLvl As Integer = -1, Optional getSortDate As Boolean = False, Optional selectReservierte As Boolean = False, Optional maxRowCount As Integer = 0) As DataTable
        ' When a SQLFilter is given, the procedure lookup is skipped and spExists stays empty.
        ' This forces the built-SQL path, because the procedure call passes no filter parameter.
        Dim spExists As String = If(SQLFilter <> String.Empty, String.Empty, ds.GetValue("select name from sys.procedures where name='spGetAuftraege_Extended'"))
        Dim dt As DataTable

        ' The procedure is also bypassed in count mode, so that the result is the single Count(*)
        ' value produced by the built SQL.
        If spExists <> String.Empty AndAlso Not countForStartPage Then
            Dim Parameters As New List(Of DbParameter)
            Parameters.Add(ds.GetNewParameter("@ParentIDs", ParentIDs))
            Parameters.Add(ds.GetNewParameter("@GetPositions", GetPositions))
            Parameters.Add(ds.GetNewParameter("@AssignID", If(AssignID <> String.Empty, AssignID, String.Empty)))
            Parameters.Add(ds.GetNewParameter("@AssignIDType", If(AssignIDType <> String.Empty, AssignIDType, String.Empty)))
            Parameters.Add(ds.GetNewParameter("@SelectAll", SelectAll))
            Parameters.Add(ds.GetNewParameter("@BereichID", BereichID))
            Parameters.Add(ds.GetNewParameter("@IncludeSubAuftraege", IncludeSubAuftraege))
            dt = ds.ExcecuteProcedureQuery("spGetAuftraege_Extended", Parameters.ToArray)
        Else
            Dim bereichColumns As DataTable = GetBereichColumns(ds, BereichID)

            ' Defaults to True when the area has no configured columns. Otherwise it is True only
            ' if some column name starts with "mt" in any letter case. It decides whether the
            ' maintenance joins and MT_Wartungsintervall are added to the SQL.
            Dim tMTColumnsExists As Boolean = True
            If bereichColumns.Rows.Count > 0 Then
                tMTColumnsExists = bereichColumns.Rows.
                    Cast(Of Object).
                    Select(Function(dr) DirectCast(dr, DataRow)).
                    Where(Function(dr) dr("ColumnName").ToString.ToLower.StartsWith("mt")).
                    Select(Function(dr) dr).Count > 0

            End If

            ' The SQL builder variant is chosen by whether the table ATV_Auftrag_Zuw_Typed exists
            ' in the database.
            Dim newZuwTableExists As String = ds.GetValue("select name from sys.tables where name='ATV_Auftrag_Zuw_Typed'")
            Dim sql As String
            If newZuwTableExists <> String.Empty Then
                sql = GetAuftraegeBuildSQL_NewZuwTable(ds, countForStartPage, tMTColumnsExists, getSortDate, IncludeSubAuftraege, GetPositions, ParentIDs, BereichID, AssignIDType, AssignID, SQLFilter, SelectAll, selectReservierte)
            Else
                'do the sql work old fashioned way
                sql = GetAuftraegeBuildSQL_CurrentZuwTable(countForStartPage, tMTColumnsExists, getSortDate, IncludeSubAuftraege, GetPositions, ParentIDs, BereichID, AssignIDType, AssignID, SQLFilter, SelectAll, selectReservierte)
            End If

            ' Replaces the builder's @topexpression placeholder. For example, maxRowCount 50 turns
            ' it into "SELECT top 50 auftrag.*", and 0 removes it.
            If maxRowCount > 0 Then
                sql = sql.Replace("@topexpression", "top " & maxRowCount)
            Else
                sql = sql.Replace("@topexpression", "")
            End If

            If GetPositions Then
                ' Positions are sorted by the order number left-padded with zeros to ten
                ' characters. This makes "9" ("0000000009") sort before "10" ("0000000010").
                sql &= vbCrLf & "ORDER BY RIGHT('0000000000' + LTRIM(RTRIM(Auftragsnummer)),10)"
            Else
                sql &= vbCrLf & "ORDER BY ID desc"
            End If

            ' The @bereichid parameter is always passed, even when the SQL text does not reference
            ' it.
            dt = ds.RunQuery(sql, ds.GetNewParameter("@bereichid", BereichID))
        End If

        ' In count mode dt holds only the count and is returned without post-processing.
        If Not countForStartPage Then

            ExtendATVTableColumns(dt)
            Dim auftragDic As New Dictionary(Of Integer, DataRow)
            Dim pnrNameConverter As New PNRNameConverter(ds)
            Dim raumConverter As New RaumIDToStandortConverter(ds)
            Dim katConverter As New KategorieConverter(ds)
            For Each row As DataRow In dt.Rows
                ' The joins can yield several rows for the same order ID. The first row is kept
                ' and later ones are deleted. If the table has an _AssignedHID column, the kept
                ' row is marked MultiAssign.
                If auftragDic.ContainsKey(row("ID")) Then
                    'erkennung von massnahmen-ismassnahme-aufträgen die an mehrere mts kopiert wurden
                    If dt.Columns.Contains("_AssignedHID") Then
                        auftragDic(row("ID"))("_AssignedHID") = FMAuftragsverwaltung.MultiAssign
                    End If

                    ' Delete only marks a loaded row as deleted, so the For Each over Rows can
                    ' continue. The final AcceptChanges then removes these rows.
                    row.Delete()
                Else
                    auftragDic.Add(row("ID"), row)
                    FormatAuftragRow(row, pnrNameConverter, raumConverter, katConverter)
                End If
            Next

            ' The enrichment steps run after deduplication, so they see one row per order.
            ConcatPersonsFromSubAuftraege(ds, dt, pnrNameConverter)
            ResolveVirtualPersonsFromAuftraege(ds, dt)
            ApplyEscalationLevel(ds, dt)

            ' The non-null rule and the default of 10 apply to rows added to the table later.
            dt.Columns("StatusNum").AllowDBNull = False
            dt.Columns("StatusNum").DefaultValue = 10
            dt.AcceptChanges()

        End If
        Return dt
    End Function

    ''' <summary>
    ''' Wraps the order query in an outer SELECT so that SQLFilter can refer to computed aliases
    ''' such as Jahr, SortDate or AnlageFullName.
    ''' </summary>
    Private Shared Function GetAuftraegeBuildSQL_CurrentZuwTable(countForStartPage As Boolean, tMTColumnsExists As Boolean, getSortDate As Boolean, includeSubAuftraege As Boolean, getPositions As Boolean, ParentIDs As String, bereichId As Integer, AssignIDType As String, AssignID As String, SQLFilter As String, SelectAll As Boolean, selectReservierte As Boolean) As String
        Dim sql As String = ""
        If countForStartPage Then
            sql &= "SELECT Count(*) FROM (" & vbCrLf
        Else
            'have at least one element with all columns of auftrag
            sql &= "SELECT * FROM (" & vbCrLf
        End If


        sql &= "SELECT @topexpression auftrag.*,stat.StatusText,stat.ClosedState,stat.PrintedState,SubOrders.HasSubOrders,agtel.AuftraggeberTel,aufwand.Typ,aufwand.Wert,aufwand.EinheitID,aufwand.Tarif,aufwand.Kosten,aufwand.WertVorgabe, Auftragsnummer_Jahr as Jahr, Auftragsnummer_NUMMER as Nummer,'Rechnungszuweisung' as Rechnungszuweisung, convert(bit,case when ISNULL(auftrag.ParentID,-1) <> -1 AND auftrag.IsPos = 0 then 1 else 0 end) as IsSubAuftrag " & vbCrLf
        ' For collective orders (IsSammelAuftrag = 1), AnlageFullName is the type name. Otherwise
        ' it is the two-line element name resolved from the assigned HID.
        sql &= ",zuw.HID as [_AssignedHID], case when auftrag.IsSammelAuftrag = 1 then t.NAME else TORTERIO_DOX.GetFullElementName2Line(zuw.HID,' - ',0) end as AnlageFullName" & vbCrLf
        sql &= ",p.NAME as AnlageName, p.SERIALNR2 as AnlageNummer"

        If tMTColumnsExists Then
            sql &= ",convert(nvarchar,def.INTERVALL) + 'x' + itype.INTERVALLNAME as [MT_Wartungsintervall]" & vbCrLf
        End If

        ' SortDate takes the first non-NULL value of erledigungsdatum, Wiedervorlagedatum,
        ' Endedatum and Beginndatum.
        If getSortDate Then sql &= ",(ISNULL(erledigungsdatum,ISNULL(Wiedervorlagedatum,isnull(Endedatum,Beginndatum)))) as SortDate" & vbCrLf

        sql &= ",be.Name as BereichName,ISNULL(doccnt.Anzahl,0) as DocCount,zuwProj.[VALUE] as [_AssignedProjectID]" & vbCrLf

        sql &= ",lig.Objekttyp" & vbCrLf

        sql &= "FROM " & vbCrLf
        sql &= "(" & vbCrLf
        sql &= "Select * from ATV_auftrag" & vbCrLf
        sql &= "where 1=1" & vbCrLf

        ' The ParentID restriction applies unless sub-orders are requested for non-positions. A
        ' ParentIDs value of "0" or empty gives top-level orders only.
        If Not includeSubAuftraege OrElse getPositions Then
            sql &= If(ParentIDs <> "0" AndAlso ParentIDs <> String.Empty, "AND ParentID IN (" & ToIdList(ParentIDs) & ")", "AND ParentID is NULL") & vbCrLf
        End If

        ' Positions are selected with IsPos<>0 and orders with IsPos=0.
        sql &= "AND IsPos" & If(getPositions, "<>", "=") & "0" & vbCrLf
        If bereichId > 0 Then sql &= "AND Bereich = @bereichid" & vbCrLf

        ' StatusNum 700 is always excluded. StatusNum 999 is excluded unless selectReservierte is
        ' True.
        sql &= " AND StatusNum <> 700 " & If(selectReservierte, "", " AND StatusNum <> 999 ") & vbCrLf

        sql &= ") AS auftrag" & vbCrLf
        sql &= "LEFT JOIN ATV_Aufwand AS aufwand ON auftrag.ID=aufwand.AuftragID" & vbCrLf

        sql &= "LEFT JOIN ATV_Status as stat on stat.StatusNum=auftrag.StatusNum" & vbCrLf

        ' Yields one row per parent that has at least one non-position child, so HasSubOrders is 1
        ' for those parents and NULL for all others.
        sql &= "LEFT JOIN (" & vbCrLf
        sql &= vbTab & vbTab & "select ParentID,CONVERT(bit,1) as HasSubOrders from ATV_Auftrag " & vbCrLf
        sql &= vbTab & vbTab & "where Not ParentID Is null And IsPos = 0 " & If(bereichId = 0, "", "and Bereich = @bereichid") & vbCrLf
        sql &= vbTab & vbTab & "group by ParentID" & vbCrLf
        sql &= ") as SubOrders on auftrag.id = suborders.parentid" & vbCrLf

        sql &= "LEFT JOIN" & vbCrLf
        sql &= "(" & vbCrLf
        sql &= "select id as telvz_pnr,max(HauptNrBez + ' ' + Klappe) as AuftraggeberTel from T_telvz_vwMitarbeiterErw" & vbCrLf
        sql &= "group by id" & vbCrLf
        ' Auftraggeber is matched after stripping ';' and surrounding spaces. MAX keeps a single
        ' phone entry per person.
        sql &= ") as agtel on rtrim(ltrim(replace(auftrag.Auftraggeber,';',''))) = agtel.telvz_pnr" & vbCrLf
        sql &= "left join (" & vbCrLf
        sql &= "       select zuw.AuftragID,zuw.HID,zuw.RKV_ID, ins.id,ins.ASSIGN_UID from ATV_Auftrag_Zuw zuw" & vbCrLf
        sql &= "       left join TORTERIO_DOX.OT_MT_INSTANCES ins on zuw.[VALUE]= CONVERT(nvarchar(100),ins.ID)" & vbCrLf
        ' Only assignment rows keyed MTID or with a non-empty HID are joined. Several such rows
        ' per order cause the duplicates removed in GetAuftraege.
        sql &= "       where (zuw.[KEY] = 'MTID' or ISNULL(zuw.HID,'') <> '')" & vbCrLf
        sql &= ") as zuw on auftrag.ID = zuw.AuftragID" & vbCrLf
        sql &= "left join ATV_Auftrag_Zuw zuwProj on auftrag.ID = zuwProj.AuftragID and zuwProj.[KEY] = 'Projekt'" & vbCrLf

        If tMTColumnsExists Then
            'join with left so a delindex-problem doesnt break this query
            sql &= "Left Join TORTERIO_DOX.OT_MT_ASSIGN As ins_asg On zuw.ASSIGN_UID = ins_asg.ASSIGN_UID" & vbCrLf
            sql &= "Left Join TORTERIO_DOX.OT_MT_DEFINITIONS def on ins_asg.DEF_UID = def.DEF_UID" & vbCrLf
            sql &= "Left Join TORTERIO_DOX.OT_MT_INTERVALLTYPES itype On def.INTERVALL_TYPE_ID = itype.ID" & vbCrLf
        End If
        sql &= "left join torterio_dox.PIDX as p on zuw.HID = p.HID" & vbCrLf
        sql &= "left join TORTERIO_dox.TYPES as t on p.TYPE_UID = t.TYPE_UID" & vbCrLf
        sql &= "left join ATV_Bereich as be on be.ID = Bereich" & vbCrLf

        ' Counts category-2001 documents linked either by the order number or, with WID 3, by the
        ' position ID. UNION ALL keeps matches from both links in the count.
        sql &= "left join (" & vbCrLf
        sql &= "select ID,count(id) Anzahl from" & vbCrLf
        sql &= "(" & vbCrLf
        sql &= "select atv.id from ATV_Auftrag atv" & vbCrLf
        sql &= "inner join T_DOC_EXT doc on doc.CategoryID=2001 and atv.Auftragsnummer = doc.RKV_ID" & vbCrLf
        sql &= "union all" & vbCrLf
        sql &= "select atv.id from ATV_Auftrag atv" & vbCrLf
        sql &= "inner join T_DOC_EXT docpos on docpos.CategoryID = 2001 and docpos.WID = 3 and convert(nvarchar(10),atv.ID) = docpos.RKV_ID" & vbCrLf
        sql &= ") as xx" & vbCrLf
        sql &= "group by id" & vbCrLf
        sql &= ") doccnt on auftrag.id = doccnt.id" & vbCrLf

        'Objekttyp (Haus oder Gebäude)
        sql &= "Left Join T_LIEGENSCHAFT As lig On left(auftrag.Standort,6) = lig.liegid" & vbCrLf

        sql &= "WHERE 1=1" & vbCrLf
        ' Filters only when both the type and the ID are given. SelectAll uses a prefix match, so
        ' "A1" also matches "A12". Quotes in AssignID are doubled and the column name is
        ' bracket-quoted.
        If AssignIDType <> String.Empty AndAlso AssignID <> String.Empty Then
            If SelectAll Then
                sql &= "And zuw." & QuoteIdentifier(AssignIDType) & " Like '" & AssignID.Replace("'", "''") & "%'" & vbCrLf
            Else
                sql &= "AND zuw." & QuoteIdentifier(AssignIDType) & "='" & AssignID.Replace("'", "''") & "'" & vbCrLf
            End If
        End If
        sql &= ") as x " & vbCrLf
        sql &= "WHERE 1=1" & vbCrLf
        ' The filter text is appended unchanged to the outer WHERE, so it may use the inner
        ' query's aliases.
        If SQLFilter <> String.Empty Then sql &= "AND " & SQLFilter & vbCrLf

        Return sql
    End Function

    ''' <summary>
    ''' Splits on commas, trims, drops empty entries and re-formats each entry as a Long in
    ''' invariant culture. For example, " 3, ,17" becomes "3,17". A non-numeric or out-of-range
    ''' entry throws.
    ''' </summary>
    Private Shared Function ToIdList(ids As String) As String
        Return String.Join(",", ids.Split(","c).
            Select(Function(s) s.Trim()).
            Where(Function(s) s <> String.Empty).
            Select(Function(s) Long.Parse(s, Globalization.NumberStyles.Integer, Globalization.CultureInfo.InvariantCulture).ToString(Globalization.CultureInfo.InvariantCulture)))
    End Function

    ''' <summary>
    ''' Wraps the trimmed name in brackets and doubles any ']'. For example, "a]b" becomes "[a]]b]".
    ''' </summary>
    Private Shared Function QuoteIdentifier(name As String) As String
        Return "[" & name.Trim().Replace("]", "]]") & "]"
    End Function
End Class
