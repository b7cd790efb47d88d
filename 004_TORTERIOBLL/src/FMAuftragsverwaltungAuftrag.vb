Imports TORTERIO.XMLStructure

''' <summary>
''' Reading, saving and copying single orders (ATV_Auftrag with its effort row in ATV_Aufwand).
''' </summary>
Partial Public Class FMAuftragsverwaltung

    Private Const AuftragRowSql As String = "SELECT auftrag.*, aufwand.Typ, aufwand.Wert, aufwand.EinheitID, aufwand.Tarif, aufwand.Kosten" & vbCrLf &
                                            "FROM ATV_Auftrag AS auftrag LEFT JOIN ATV_Aufwand AS aufwand ON aufwand.AuftragID = auftrag.ID" & vbCrLf

    ''' <summary>
    ''' The order or position with this ID and its effort values, as SaveAuftrag takes it;
    ''' Nothing when there is none.
    ''' </summary>
    Public Shared Function GetAuftragFromID(ds As TORTERIODataSource, id As Integer) As DataRowView
        Dim dt = ds.RunQuery(AuftragRowSql & "WHERE auftrag.ID=@id", ds.GetNewParameter("@id", id))
        Return If(dt?.Rows.Count > 0, dt.DefaultView(0), Nothing)
    End Function

    Public Shared Function GetAuftragFromAuftragsnummer(ds As TORTERIODataSource, auftragsnummer As String) As DataRowView
        Dim dt = ds.RunQuery(AuftragRowSql & "WHERE auftrag.Auftragsnummer=@nr", ds.GetNewParameter("@nr", If(auftragsnummer, "")))
        Return If(dt?.Rows.Count > 0, dt.DefaultView(0), Nothing)
    End Function

    ''' <summary>
    ''' The number of the order; "" when there is none.
    ''' </summary>
    Public Shared Function GetAuftragsNummerFromID(ds As TORTERIODataSource, id As Object) As String
        If id Is Nothing OrElse IsDBNull(id) Then Return ""
        Dim nr = ds.GetValue("SELECT Auftragsnummer FROM ATV_Auftrag WHERE ID=@id", ds.GetNewParameter("@id", id))
        Return If(nr Is Nothing OrElse IsDBNull(nr), "", nr.ToString)
    End Function

    ''' <summary>
    ''' The top-level order above a sub-order or position (Q_Auftrag_Childs.GrandParentId); the ID
    ''' itself for a top-level order.
    ''' </summary>
    Public Shared Function GetAuftragGrandParentId(ds As TORTERIODataSource, auftragId As Integer) As Integer
        Dim id = ds.GetValue("SELECT GrandParentId FROM Q_Auftrag_Childs WHERE ID=@id", ds.GetNewParameter("@id", auftragId))
        Return If(id Is Nothing OrElse IsDBNull(id), auftragId, CInt(id))
    End Function

    ''' <summary>
    ''' The area of the order, or of its top-level order when it has none itself; Nothing when the
    ''' order is unknown.
    ''' </summary>
    Public Shared Function GetBereichIdFromAuftragID(ds As TORTERIODataSource, auftragId As Integer) As Integer?
        Dim bereich = GetBereichFromAuftrag(ds, auftragId, -1)
        Return If(bereich = -1, CType(Nothing, Integer?), bereich)
    End Function

    ''' <summary>
    ''' Saves the order or position (SaveAuftragInternal with its workflow events) and returns its
    ''' ID.
    ''' </summary>
    Public Shared Function SaveAuftrag(ds As TORTERIODataSource, auftrag As DataRow, uid As Integer) As Integer
        Return SaveAuftragInternal(ds, auftrag, uid, False)
    End Function

    ''' <summary>
    ''' Creates a position below the order parentId (with its effort row) and returns its ID.
    ''' </summary>
    Public Shared Function InsertPosition(ds As TORTERIODataSource, auftragsnummer As String, kurztitel As String, bemerkung As String, langtitel As String, bearbeiter As String,
                                          statusNum As Integer, statusBem As String, uid As Integer, beginndatum As Date?, typ As String, einheitID As String, wert As Double?, parentId As Integer) As Integer
        Dim dt = ds.RunQuery(AuftragRowSql & "WHERE 1=0")
        Dim pos = dt.NewRow
        pos("Auftragsnummer") = auftragsnummer
        pos("Kurztitel") = kurztitel
        pos("Langtitel") = langtitel
        pos("Bemerkung") = bemerkung
        pos("Bearbeiter") = bearbeiter
        pos("StatusNum") = statusNum
        pos("StatusBem") = statusBem
        pos("Beginndatum") = If(beginndatum, DBNull.Value)
        pos("IsPos") = True
        pos("ParentID") = parentId
        If Not String.IsNullOrEmpty(typ) Then pos("Typ") = typ
        If Not String.IsNullOrEmpty(einheitID) Then pos("EinheitID") = einheitID
        pos("Wert") = If(wert, DBNull.Value)
        dt.Rows.Add(pos)
        Dim id = SaveAuftrag(ds, pos, uid)
        If Not AuftragHasAufwand(ds, id) Then
            Dim aufwand As New InsertUpateManager(ds, "ATV_Aufwand")
            aufwand.AddDataParameter("AuftragID", id)
            aufwand.PerformInsert()
        End If
        Return id
    End Function

    ''' <summary>
    ''' Sets a sub-order of a reset procurement request back to the status of the matching
    ''' sub-order of the template.
    ''' </summary>
    Public Shared Sub ChangeStatusSubauftrag(ds As TORTERIODataSource, security As Secure.Interface.SecurityProviderBase, subAuftragId As Integer, vorlageSubAuftragId As Integer)
        Dim subRow = GetAuftragFromID(ds, subAuftragId)?.Row
        Dim vorlage = GetAuftragFromID(ds, vorlageSubAuftragId)?.Row
        If subRow Is Nothing OrElse vorlage Is Nothing Then Return
        subRow("StatusNum") = vorlage("StatusNum")
        SaveAuftrag(ds, subRow, security.CurrentUser.ID)
    End Sub

    ''' <summary>
    ''' Marks the orders deleted that the user may not see (as the order list does). The table needs
    ''' the columns ID, StatusNum, CHUID, CRUID and Standort; the caller accepts the changes.
    ''' </summary>
    Public Shared Sub FilterAuftraegeForUser(ds As TORTERIODataSource, dt As DataTable, security As Secure.Interface.SecurityProviderBase, doxInfraContainer As Secure.Interface.IDoxInfrastructureContainer)
        If dt Is Nothing OrElse dt.Rows.Count = 0 Then Return
        If security.GetInheritedSecPolicy(ProvidedName).GroupLevel < 200 Then Return
        Dim ids = String.Join(";", dt.Rows.Cast(Of DataRow).Select(Function(r) r("ID").ToString).Distinct) & ";"
        Dim assigned = SelectIsPNRAssignedInAuftragOrChildsPreCache(ds, ids)
        If assigned Is Nothing Then assigned = New Dictionary(Of Integer, HashSet(Of String))
        For Each dr As DataRow In dt.Rows
            If Not IsAllowedAuftragInternal(ds, security, dr, assigned) Then dr.Delete()
        Next
    End Sub

    Private Shared ReadOnly PersonColumns As String() = {"AUFTRAGGEBER", "BEARBEITER", "AUSFUEHRENDE"}

    ''' <summary>
    ''' Fills AUFTRAGGEBER_SUBPNR, BEARBEITER_SUBPNR and AUSFUEHRENDE_SUBPNR of each order with the
    ''' persons (";"-separated PNRs) of its sub-orders.
    ''' </summary>
    Private Shared Sub ConcatPersonsFromSubAuftraege(ds As TORTERIODataSource, dt As DataTable, pnrNameConverter As PNRNameConverter)
        Dim rows = dt.Rows.Cast(Of DataRow).Where(Function(r) r.RowState <> DataRowState.Deleted AndAlso Not CBool(FMCommon.CheckDBNull(r("IsPos"), False))).ToList
        If rows.Count = 0 Then Return
        Dim subs = ds.RunQuery("SELECT ParentID, Auftraggeber, Bearbeiter, Ausfuehrende FROM ATV_Auftrag WHERE IsPos = 0 AND ParentID IN (SELECT PNR FROM dbo.spSplitString(@ids, ';'))",
                               ds.GetNewParameter("@ids", String.Join(";", rows.Select(Function(r) r("ID").ToString))))
        If subs Is Nothing OrElse subs.Rows.Count = 0 Then Return
        Dim byParent = subs.Rows.Cast(Of DataRow).ToLookup(Function(s) CInt(s("ParentID")))
        For Each row In rows
            Dim children = byParent(CInt(row("ID")))
            If Not children.Any Then Continue For
            For Each col In PersonColumns
                row(col & "_SUBPNR") = String.Join(";", children.SelectMany(Function(c) c(col).ToString.Split({";"c}, StringSplitOptions.RemoveEmptyEntries)).Distinct)
            Next
        Next
    End Sub

    ''' <summary>
    ''' Fills the *_VIRTRESPNR columns with the real persons behind the virtual persons
    ''' (FMCommon.ResolvePnrs) of Auftraggeber, Bearbeiter and Ausfuehrende.
    ''' </summary>
    Private Shared Sub ResolveVirtualPersonsFromAuftraege(ds As TORTERIODataSource, dt As DataTable)
        Dim resolved As New Dictionary(Of String, String)
        For Each row As DataRow In dt.Rows
            If row.RowState = DataRowState.Deleted Then Continue For
            For Each col In PersonColumns
                Dim pnrs = row(col).ToString
                If pnrs.Trim(";"c, " "c) = "" Then Continue For
                If Not resolved.ContainsKey(pnrs) Then
                    resolved.Add(pnrs, FMCommon.ResolvePnrs(ds, pnrs))
                End If
                row(col & "_VIRTRESPNR") = resolved(pnrs)
            Next
        Next
    End Sub

    ''' <summary>
    ''' An order with its sub-orders and positions, read from Q_Auftrag_Childs, for copying.
    ''' </summary>
    Public Class AuftragChild
        Public ReadOnly Property ChildAuftraege As New List(Of AuftragChild)
        ''' <summary>
        ''' The ID of the order; after CopyAuftragToDB the ID of its copy.
        ''' </summary>
        Public Property AuftragID As Integer
        Private m_IsPos As Boolean

        Public Sub New(table As DataTable, id As Integer)
            AuftragID = id
            Dim own = table.Select("ID = " & id)
            If own.Length > 0 Then m_IsPos = CBool(FMCommon.CheckDBNull(own(0)("IsPos"), False))
            For Each child In table.Select("ParentID = " & id, "ID")
                ChildAuftraege.Add(New AuftragChild(table, CInt(child("ID"))))
            Next
        End Sub

        ''' <summary>
        ''' Stores a copy of the order and, below it, copies of its children. The copies get new
        ''' numbers, the status statusnum and the given dates; the excluded columns stay empty and
        ''' the title of the top copy gets the suffix.
        ''' </summary>
        Public Shared Sub CopyAuftragToDB(ds As TORTERIODataSource, statusnum As Integer, node As AuftragChild, startDatum As Date?, endDatum As Date?,
                                          excludedColumns As List(Of String), uid As Integer, suffix As String)
            CopyAuftragToDB(ds, statusnum, node, startDatum, endDatum, excludedColumns, uid, suffix, Nothing)
        End Sub

        Private Shared Sub CopyAuftragToDB(ds As TORTERIODataSource, statusnum As Integer, node As AuftragChild, startDatum As Date?, endDatum As Date?,
                                           excludedColumns As List(Of String), uid As Integer, suffix As String, newParentId As Integer?)
            Dim row = GetAuftragFromID(ds, node.AuftragID).Row
            If newParentId.HasValue Then row("ParentID") = newParentId.Value
            Dim parentId As Integer? = If(IsDBNull(row("ParentID")), Nothing, CInt(row("ParentID")))
            row("ID") = DBNull.Value
            row("Auftragsnummer") = If(node.m_IsPos, NextPosNr(ds, parentId.GetValueOrDefault), NextAuftragsNr(ds, parentId))
            row("StatusNum") = statusnum
            If Not node.m_IsPos Then
                row("Beginndatum") = If(startDatum, DBNull.Value)
                row("Endedatum") = If(endDatum, DBNull.Value)
                row("Erledigungsdatum") = DBNull.Value
            End If
            If Not newParentId.HasValue AndAlso Not String.IsNullOrEmpty(suffix) Then row("Kurztitel") = row("Kurztitel").ToString & suffix
            If excludedColumns IsNot Nothing Then
                For Each col In excludedColumns
                    If row.Table.Columns.Contains(col) Then row(col) = DBNull.Value
                Next
            End If
            node.AuftragID = SaveAuftrag(ds, row, uid)
            For Each child In node.ChildAuftraege
                CopyAuftragToDB(ds, statusnum, child, startDatum, endDatum, excludedColumns, uid, suffix, node.AuftragID)
            Next
        End Sub
    End Class

    ''' <summary>
    ''' Marks open orders whose end date (Endedatum) is reached: due today gives an orange note,
    ''' a past end date a red one with the days of delay (STATUS_DELAY_TEXT/STATUS_DELAY_COLOR).
    ''' Orders in a closed state (ATV_Status.ClosedState) and orders without end date get none.
    ''' </summary>
    Private Shared Sub ApplyEscalationLevel(ds As TORTERIODataSource, auftraege As DataRow())
        Dim closed As New HashSet(Of Integer)
        Dim states = ds.RunQuery("SELECT StatusNum FROM ATV_Status WHERE ClosedState=1")
        If states IsNot Nothing Then
            For Each st As DataRow In states.Rows
                If Not IsDBNull(st("StatusNum")) Then closed.Add(CInt(st("StatusNum")))
            Next
        End If
        For Each row As DataRow In auftraege
            If IsDBNull(row("Endedatum")) OrElse (Not IsDBNull(row("StatusNum")) AndAlso closed.Contains(CInt(row("StatusNum")))) Then Continue For
            Dim tage = (Date.Today - CDate(row("Endedatum")).Date).Days
            If tage = 0 Then
                row("STATUS_DELAY_TEXT") = "heute fällig"
                row("STATUS_DELAY_COLOR") = "#FFA500"
            ElseIf tage > 0 Then
                row("STATUS_DELAY_TEXT") = "überfällig seit " & tage & If(tage = 1, " Tag", " Tagen")
                row("STATUS_DELAY_COLOR") = "#FF0000"
            End If
        Next
    End Sub

End Class
