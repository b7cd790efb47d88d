' Web endpoints on the "auftrag" route read and update orders, their sub-orders and positions, and
' work out write rights for a staged request workflow. Most handlers load the order row with
' GetAuftragFromID, change columns on that DataRow and persist it with SaveAuftrag under the
' current user's ID. Sub-orders are rows whose ParentID points at the order, and positions come
' from GetPositions. Write rights combine an admin test (inherited group level of at most 100)
' with CanWriteBA, which decides by the main order's status and by the people assigned on the
' sub-order or position. The reset flow must pass CanResetBeschaffungsantrag before it moves the
' order back to creation status and aligns its sub-orders with the template order.
Imports System.Data.Common
Imports TORTERIO.BLL.Documents
Imports TORTERIO.BLL.WebApiBase
Imports TORTERIO.XMLStructure
Imports Secure.Interface

Partial Public Class FMAuftragsverwaltung

    ''' <summary>
    ''' The result dictionary starts as a failure with a generic message and is switched to success
    ''' only after SaveAuftrag returns. Only keys present in content are copied. For the first five
    ''' keys a present key with a Nothing value is still written, while the later keys are skipped
    ''' when their value is Nothing.
    ''' </summary>
    <WebFunction("auftrag", securityFuncName:="IsAllowedSubAuftrag", requestType:=WebFunction.RequestTypes.POST)>
    Public Shared Function SavePositionForStandardPositions(ds As TORTERIODataSource, security As SecurityProviderBase, content As Dictionary(Of String, Object), <SecurableAuftragID> auftragid As Integer) As Dictionary(Of String, Object)

        Dim retVal As New Dictionary(Of String, Object)

        retVal.Add("success", False)
        retVal.Add("error", "Fehler beim Speichern des Auftrags")

        ' Ids of zero or below are rejected before any database lookup.
        If auftragid <= 0 Then
            retVal("error") = "Auftrag nicht vorhanden"
            Return retVal
        Else
            ' The null-conditional ?.Row yields Nothing when the lookup finds no order, so an
            ' unknown id ends with the "cannot be created on the web" message instead of an
            ' exception.
            Dim drAuftrag = GetAuftragFromID(ds, auftragid)?.Row
            If drAuftrag Is Nothing Then
                retVal("error") = "Aufträge können im Web noch nicht erstellt werden, sie können nur geupdated werden"
                Return retVal
            Else
                If content.ContainsKey("bemerkung") Then
                    drAuftrag("bemerkung") = content("bemerkung")
                End If

                If content.ContainsKey("kurztitel") Then
                    drAuftrag("kurztitel") = content("kurztitel")
                End If

                If content.ContainsKey("langtitel") Then
                    drAuftrag("langtitel") = content("langtitel")
                End If

                If content.ContainsKey("statusnum") Then
                    drAuftrag("statusnum") = content("statusnum")
                End If

                If content.ContainsKey("techbemerkung") Then
                    drAuftrag("techbemerkung") = content("techbemerkung")
                End If

                If content.ContainsKey("ausfuehrende") Then
                    If content("ausfuehrende") IsNot Nothing Then
                        drAuftrag("ausfuehrende") = content("ausfuehrende")
                    End If
                End If

                If content.ContainsKey("wert") Then
                    If content("wert") IsNot Nothing Then
                        ' The wert, EinheitID, tarif and kosten columns are added to the row's
                        ' in-memory table just before assignment, so SaveAuftrag sees them only on
                        ' this request. Columns.Add throws on a name the table already has, so the
                        ' loaded table must not contain these columns.
                        drAuftrag.Table.Columns.Add("wert")
                        drAuftrag("wert") = content("wert")
                    End If
                End If

                If content.ContainsKey("einheitid") Then
                    If content("einheitid") IsNot Nothing Then
                        drAuftrag.Table.Columns.Add("EinheitID")
                        drAuftrag("EinheitID") = content("einheitid")
                    End If
                End If

                If content.ContainsKey("tarif") Then
                    If content("tarif") IsNot Nothing Then
                        drAuftrag.Table.Columns.Add("tarif")
                        drAuftrag("tarif") = content("tarif")
                    End If
                End If

                If content.ContainsKey("kosten") Then
                    If content("kosten") IsNot Nothing Then
                        drAuftrag.Table.Columns.Add("kosten")
                        drAuftrag("kosten") = content("kosten")
                    End If
                End If

                If content.ContainsKey("kategorie") Then
                    If content("kategorie") IsNot Nothing Then
                        drAuftrag("kategorie") = content("kategorie")
                    End If
                End If


                ' Only the save is inside the Try. A failure there is logged and the initial
                ' generic error is returned, but exceptions from the column writes above reach the
                ' caller.
                Try
                    Dim id = SaveAuftrag(ds, drAuftrag, security.CurrentUser.ID)
                    retVal.Item("success") = True
                    retVal.Item("error") = ""
                    Return retVal
                Catch ex As Exception
                    LogHandler.LogError(GetType(FMAuftragsverwaltung), "Fehler beim Speichern des Auftrags", ex)
                    Return retVal
                End Try


            End If
        End If
    End Function

    ''' <summary>
    ''' There is no Try here: an unknown order returns the default failure dictionary, while an
    ''' exception from SaveAuftrag propagates.
    ''' </summary>
    <WebFunction("auftrag", securityFuncName:="IsAllowedSubAuftrag", requestType:=WebFunction.RequestTypes.POST)>
    Public Shared Function SavePosBemerkung(ds As TORTERIODataSource, security As SecurityProviderBase, bemerkung As String, <SecurableAuftragID> auftragid As Integer) As Dictionary(Of String, Object)
        Dim drAuftrag = GetAuftragFromID(ds, auftragid)?.Row

        Dim retVal As New Dictionary(Of String, Object)
        retVal.Add("success", False)
        retVal.Add("error", "Fehler beim Speichern des Auftrags")

        If drAuftrag IsNot Nothing Then
            drAuftrag("Bemerkung") = bemerkung
            Dim id = SaveAuftrag(ds, drAuftrag, security.CurrentUser.ID)
            retVal.Item("success") = True
            retVal.Item("error") = ""
            Return retVal
        Else
            Return retVal
        End If
    End Function

    <WebFunction("auftrag", securityFuncName:="IsAllowedAuftrag")>
    Public Shared Function GetAuftragPositionen(ds As TORTERIODataSource, security As SecurityProviderBase, <SecurableAuftragID> auftragid As Integer) As DataTable
        ' Access is checked through the attribute's security function, and the method only
        ' delegates.
        Return GetPositions(ds, auftragid)
    End Function

    <WebFunction("auftrag", securityFuncName:="IsAllowedAuftragsMaske")>
    Public Shared Function GetAuftragSubAuftraege(ds As TORTERIODataSource, security As SecurityProviderBase, <SecurableAuftragID> auftragid As Integer) As DataTable
        ' The filter keeps direct children only. The id is an Integer, so it concatenates cleanly,
        ' for example "ParentID = 42".
        Return FMAuftragsverwaltung.GetAuftraege(ds, auftragid, False, String.Empty, String.Empty, False, 0, True, "ParentID = " & auftragid, False, -1, False, False, 0)
    End Function

    <WebFunction("auftrag")>
    Public Shared Function GetAuftragSubAuftragByNum(ds As TORTERIODataSource, security As SecurityProviderBase, <SecurableAuftragID> auftragid As Integer, auftragsnummer As String) As DataRow
        Dim dt = FMAuftragsverwaltung.GetAuftraege(ds, auftragid, False, String.Empty, String.Empty, False, 0, False, "", False, -1, False, True, 0)
        If dt?.Rows?.Count > 0 Then
            Dim dr As DataRow = Nothing
            For Each row As DataRow In dt.Rows
                ' A sub-order matches when its number ends with a dot plus the requested suffix,
                ' and the first match wins. For example, "1234.3" matches "3", but "1234.13" does
                ' not, because the character before the 3 is not a dot.
                If row.Item("auftragsnummer").ToString.Trim.EndsWith("." & auftragsnummer.Trim) Then
                    dr = row
                    Exit For
                End If
            Next

            ' The column is added to the whole table, but only the matched row gets a value. If
            ' nothing matched, dr stays Nothing and Nothing is returned.
            dt.Columns.Add("CHUID_Name")
            ' CHUID Name anzeigen
            If (dr?.Item("CHUID") > 0) Then

                ' The user name is read with a parameterised query, and a DBNull or Nothing result
                ' is stored as an empty string.
                Dim uname = ds.GetValue("select [Name] from ixUser where ID = @uid", ds.GetNewParameter("@uid", dr.Item("CHUID")))

                If Not IsDBNull(uname) AndAlso Not IsNothing(uname) Then
                    dr("CHUID_Name") = uname
                Else
                    dr("CHUID_Name") = ""
                End If

            End If

            ' AcceptChanges marks the added name as unchanged, so the returned row carries no
            ' pending edits.
            dt.AcceptChanges()

            Return dr
        Else
            Return Nothing
        End If
    End Function

    <WebFunction("auftrag", securityFuncName:="IsAllowedAuftragsMaske")>
    Public Shared Function NewAuftragsPosition(ds As TORTERIODataSource, security As SecurityProviderBase, <SecurableAuftragID> auftragid As Integer) As DataRow
        ' Delegates to GetNextPos, which builds the next position row for the order.
        Return GetNextPos(ds, auftragid)
    End Function

    <WebFunction("auftrag", securityFuncName:="IsAllowedAuftragsMaske")>
    Public Shared Function NewSubAuftrag(ds As TORTERIODataSource, security As SecurityProviderBase, <SecurableAuftragID> auftragid As Integer) As DataRow
        ' The new row is linked to the parent, given status 10 with the text "Offen" and saved at
        ' once, so the caller receives a row that is already persisted.
        Dim newrow = FMAuftragsverwaltung.GetNextAuftrag(ds, Nothing, Nothing, Nothing, auftragid)
        If newrow IsNot Nothing Then
            newrow("ParentID") = auftragid
            newrow("StatusNum") = 10
            newrow("StatusBem") = "Offen"
            SaveAuftrag(ds, newrow, security.CurrentUser.ID)
        End If
        Return newrow
    End Function

    <WebFunction("auftrag", securityFuncName:="IsAllowedSubAuftrag", requestType:=WebFunction.RequestTypes.POST)>
    Public Shared Function DeleteSubAuftragAndDocuments(ds As TORTERIODataSource, security As SecurityProviderBase, <SecurableAuftragID> auftragid As Integer) As Boolean
        Dim drAuftrag = GetAuftragFromID(ds, auftragid)?.Row

        ' Only rows with a ParentID, that is sub-orders or positions, can be deleted here. A
        ' top-level order returns False without changes.
        If drAuftrag IsNot Nothing AndAlso Not IsDBNull(drAuftrag("ParentID")) Then

            MarkDeleted(ds, auftragid, security.CurrentUser.ID, True)

            '' Alle Dokumente der BA löschen
            Dim tdocuments As DataTable
            ' The document key depends on the row kind. A position (IsPos true) uses its id with
            ' type 3, for example key "57" and type 3. A sub-order uses its Auftragsnummer with
            ' type 1.
            Dim key As String = auftragid & ""
            Dim tr As Integer = 3
            If Not drAuftrag("IsPos") Then
                key = drAuftrag("Auftragsnummer")
                tr = 1
            End If

            ' Each found document is deleted one by one. The method still returns True when no
            ' documents exist.
            tdocuments = FMDocuments.SelectDocuments(ds, DocumentHelper.DocumentKeyType.RKV, key, 2001, tr)
            If tdocuments?.Rows?.Count > 0 Then
                For Each droc As DataRow In tdocuments.Rows
                    FMDocuments.DeleteDocument(ds, droc.Item("ID"))
                Next
            End If

            Return True
        Else
            Return False
        End If
    End Function

    ''' <summary>
    ''' Builds a map from row ID to a write flag for the main order, each sub-order and each of
    ''' their positions.
    ''' </summary>
    <WebFunction("auftrag", securityFuncName:="IsAllowedAuftragsMaske")>
    Public Shared Function GetBAWriteRechteList(ds As TORTERIODataSource, security As SecurityProviderBase, <SecurableAuftragID> auftragid As Integer) As Dictionary(Of Integer, Boolean)
        Dim drHA As DataRow = Nothing

        Dim rechte As New Dictionary(Of Integer, Boolean)
        Dim isadmin As Boolean = False
        drHA = GetAuftragFromID(ds, auftragid)?.Row
        Dim grsecpolicy As ISecurityPolicy = security.GetInheritedSecPolicy(ProvidedName)
        ' With no policy, the lifted comparison gives Nothing, which the If treats as False, so
        ' isadmin stays False.
        If grsecpolicy?.GroupLevel <= 100 Then
            isadmin = True
        End If

        If drHA IsNot Nothing Then

            rechte.Add(drHA.Item("ID"), isadmin OrElse CanWriteBA(ds, security, drHA, Nothing, Nothing))

            Dim tsub = GetAuftragSubAuftraege(ds, security, auftragid)
            For Each drSub As DataRow In tsub.Rows
                ' A sub-order starts with its own CanWriteBA result and is OR-ed with every
                ' position's flag, so it counts as writable when any of its positions is.
                Dim rr As Boolean = CanWriteBA(ds, security, drHA, drSub, Nothing)


                Dim tpos = GetPositions(ds, drSub.Item("ID"))

                For Each drPos As Object In tpos.Rows
                    Dim b As Boolean = isadmin OrElse CanWriteBA(ds, security, drHA, drSub, drPos)
                    rr = rr OrElse b
                    rechte.Add(drPos("ID"), b)
                Next
                rechte.Add(drSub.Item("ID"), rr)

            Next
        End If

        Return rechte
    End Function
    <WebFunction("auftrag")>
    Public Shared Function GetBAWriteRechteListTest(ds As TORTERIODataSource, security As SecurityProviderBase, <SecurableAuftragID> auftragid As Integer) As Dictionary(Of Integer, Boolean)
        Dim rechte As New Dictionary(Of Integer, Boolean)
        Dim isadmin As Boolean = False


        Return rechte
    End Function

    ''' <summary>
    ''' Decides write access only from the main order's status. A missing sub-order or position
    ''' counts as status 0, so the status checks that need them fail.
    ''' </summary>
    Private Shared Function CanWriteBA(ds As TORTERIODataSource, security As SecurityProviderBase, drHA As DataRow, drSub As DataRow, drPos As DataRow) As Boolean

        Dim hastoBeBearbeitet As Boolean = False

        Dim hastatus As BAStatus = drHA.Item("StatusNum")
        Dim substatus As BAStatus? = If(drSub Is Nothing, 0, CInt(drSub.Item("StatusNum")))
        Dim posstatus As BAStatus? = If(drPos Is Nothing, 0, CInt(drPos.Item("StatusNum")))

        Dim auftraggeberpnr As New HashSet(Of String)
        Dim ausführendepnr As New HashSet(Of String)

        ' Only the first entry before a semicolon is resolved to real persons. For example,
        ' "P1;P2" resolves only "P1". The position's people fill auftraggeberpnr, and the
        ' sub-order's people fill ausführendepnr.
        If drPos IsNot Nothing AndAlso Not IsDBNull(drPos.Item("Ausfuehrende")) Then
            Dim s = drPos.Item("Ausfuehrende").ToString
            If s.Contains(";") Then
                s = s.Substring(0, s.IndexOf(";"))
            End If
            FMPersonVirtuelle.GetZuweisungRealePersonen(ds, s, False, Nothing, auftraggeberpnr)
        End If

        If drSub IsNot Nothing AndAlso Not IsDBNull(drSub.Item("Ausfuehrende")) Then
            Dim s = drSub.Item("Ausfuehrende").ToString
            If s.Contains(";") Then
                s = s.Substring(0, s.IndexOf(";"))
            End If
            FMPersonVirtuelle.GetZuweisungRealePersonen(ds, s, False, Nothing, ausführendepnr)
        End If


        ' Statuses with an empty Case, and any status not listed, leave the flag False.
        Select Case hastatus
            Case BAStatus.HA_abgelehnt, BAStatus.HA_Abgeschlossen
                ' kein Rechte auf Hauptauftrag
                ' nur Admin darf was
            Case BAStatus.HA_inAuftragserstellung
                ' During creation, only the order's creator may write, and only the main order row
                ' itself, not a sub-order or position.
                hastoBeBearbeitet = drHA.Item("CRUID") = security.CurrentUser.ID AndAlso drSub Is Nothing AndAlso drPos Is Nothing
            Case BAStatus.HA_inAngebotserstellung
                If substatus = 6101 Then
                    hastoBeBearbeitet = auftraggeberpnr.Contains(security.CurrentUser.PNR)
                End If
            Case BAStatus.HA_FreigabeAngebot
                If substatus = 6401 OrElse substatus = 6405 Then
                    hastoBeBearbeitet = ausführendepnr.Contains(security.CurrentUser.PNR)
                End If
            Case BAStatus.HA_PruefungdurchAntragsteller
                ' The position number picks the person field to check: "1" checks Auftraggeber
                ' here, and "2" checks Schadensfeststeller below. The check uses String.Contains,
                ' so any substring match grants access.
                If substatus = 6201 And posstatus = 6211 Then
                    If drPos("Auftragsnummer") = "1" Then
                        hastoBeBearbeitet = drHA("Auftraggeber").ToString.Contains(security.CurrentUser.PNR)
                    End If
                End If

            Case BAStatus.HA_inKostenfreigabe
                If substatus = 6201 And posstatus = 6211 Then
                    If drPos("Auftragsnummer") = "2" Then
                        hastoBeBearbeitet = drHA("Schadensfeststeller").ToString.Contains(security.CurrentUser.PNR)
                    End If
                End If
            Case BAStatus.HA_Durchfuehrung
                If substatus = 6301 Then
                    hastoBeBearbeitet = auftraggeberpnr.Contains(security.CurrentUser.PNR)
                End If

            Case BAStatus.HA_Durchgefuehrt
                Dim verrechnungpnr As New HashSet(Of String)
                ' The billing persons are resolved on each call from PNRVerrechnung.
                FMPersonVirtuelle.GetZuweisungRealePersonen(ds, PNRVerrechnung, False, Nothing, verrechnungpnr)
                If substatus = 6301 Then
                    hastoBeBearbeitet = verrechnungpnr.Contains(security.CurrentUser.PNR)
                End If


            Case BAStatus.HA_Fakturiert
                Return False
            Case BAStatus.HA_SAPVerbucht
                Return False
        End Select

        Return hastoBeBearbeitet
    End Function

    <WebFunction("auftrag", securityFuncName:="IsAllowedAuftragsMaske")>
    Public Shared Function MarkReservedAuftragDeleted(ds As TORTERIODataSource, security As SecurityProviderBase, <SecurableAuftragID> auftragid As Integer) As Boolean
        Dim dr As DataRowView = GetAuftragFromID(ds, auftragid)
        ' Only an order still in creation status can be marked deleted here. Any other status
        ' returns False without changes.
        If dr("StatusNum") = BAStatus.HA_inAuftragserstellung Then
            MarkDeleted(ds, auftragid, security.CurrentUser.ID, False)
            Return True
        End If

        Return False
    End Function

    <WebFunction("auftrag", securityFuncName:="IsAllowedAuftragsMaske")>
    Public Shared Function GetBeschaffungsantragControlDaten(ds As TORTERIODataSource, security As SecurityProviderBase, <SecurableAuftragID> auftragid As Integer)

        ' Returns an empty dictionary when the order is unknown. Otherwise it returns the reset
        ' flag and the same group-level-100 admin flag used elsewhere.
        Dim returnValue As New Dictionary(Of String, Object)
        Dim drHA As DataRow = GetAuftragFromID(ds, auftragid)?.Row

        If drHA IsNot Nothing Then
            returnValue.Add("canReset", CanResetBeschaffungsantrag(ds, security, drHA.Item("StatusNum"), drHA.Item("Auftraggeber").ToString))
            returnValue.Add("canChangeStandort", security.GetInheritedSecPolicy(FMAuftragsverwaltung.ProvidedName).GroupLevel <= 100)
        End If


        Return returnValue

    End Function

    <WebFunction("auftrag", securityFuncName:="IsAllowedAuftragsMaske")>
    Public Shared Function ResetBeschaffungsantrag(ds As TORTERIODataSource, security As SecurityProviderBase, <SecurableAuftragID> auftragid As Integer) As Boolean
        Dim ret As Boolean
        Dim drHA As DataRow = GetAuftragFromID(ds, auftragid)?.Row

        If drHA IsNot Nothing Then
            If CanResetBeschaffungsantrag(ds, security, drHA.Item("StatusNum"), drHA.Item("Auftraggeber").ToString) Then

                ' The status goes back to creation and is saved before the sub-orders are
                ' compared, so the order is reset even if no sub-order matches a template.
                drHA.Item("StatusNum") = FMAuftragsverwaltung.BAStatus.HA_inAuftragserstellung
                SaveAuftrag(ds, drHA, security.CurrentUser.ID)

                ' check changed subauftrag / pos
                Dim tsubneu = GetAuftragSubAuftraege(ds, security, auftragid)
                Dim tsubvorlage = GetAuftragSubAuftraege(ds, security, BAVorlageAuftragID)

                If tsubneu?.Rows.Count > 0 AndAlso tsubvorlage?.Rows.Count > 0 Then
                    For Each rS As Object In tsubneu.Rows
                        Dim found As Integer = -1
                        ' The number part is the text after the first dot. For example, "4711.2"
                        ' gives "2" and matches the template's "100.2". Without a dot, IndexOf
                        ' returns -1, so the whole number is compared.
                        Dim numpart = CType(rS("Auftragsnummer").ToString, String).Substring(CType(rS("Auftragsnummer").ToString, String).IndexOf(".") + 1)

                        For Each rSv As Object In tsubvorlage.Rows
                            Dim numpartV = CType(rSv("Auftragsnummer").ToString, String).Substring(CType(rSv("Auftragsnummer").ToString, String).IndexOf(".") + 1)

                            If numpartV = numpart Then
                                found = CType(rSv("ID"), Integer)
                                Exit For
                            End If

                        Next

                        If found > 0 Then
                            ' Each matching sub-order is passed to ChangeStatusSubauftrag together
                            ' with the id of its template counterpart. Sub-orders without a
                            ' counterpart are left as they are.
                            ChangeStatusSubauftrag(ds, security, rS("ID"), found)
                        End If

                    Next
                End If

            End If

        End If

        Return ret
    End Function

    ''' <summary>
    ''' A reset is allowed for admins, or for the user whose PNR exactly equals Auftraggeber (unlike
    ''' the substring test in CanWriteBA), and only when the status is 6010, 6020, 6021, 6030 or
    ''' 6031. Those values reach the empty Case and then fall through to Return True.
    ''' </summary>
    Private Shared Function CanResetBeschaffungsantrag(ds As TORTERIODataSource, security As SecurityProviderBase, statusNum As Integer, auftraggeber As String) As Boolean

        If security.GetInheritedSecPolicy(FMAuftragsverwaltung.ProvidedName).GroupLevel <= 100 OrElse auftraggeber = security.CurrentUser.PNR Then
            Select Case statusNum
                Case 6010, 6020, 6021, 6030, 6031
                Case Else
                    Return False
            End Select

            Return True
        Else
            Return False
        End If
    End Function

End Class
