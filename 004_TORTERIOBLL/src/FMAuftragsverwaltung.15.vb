' Saves web edits to an existing order (Auftrag), either through the generic order mask or as a
' sub-order or position, and returns a dictionary with "success" and "error" keys to the web
' caller. Both functions load the order row through GetBereichFromAuftrag, change that DataRow in
' memory and persist it with SaveAuftrag under the current user's ID. The mask save writes only
' the columns that the mask's controls allow. It then derives StatusNum from the area (Bereich)
' and can refuse to close while sub-orders or positions are still open. The sub-order save takes a
' fixed set of field names and refuses rows that belong to the area's template order. Option
' Strict Off is relied on throughout, for the late-bound DataRow comparisons and the ByRef Object
' TryParse targets.
Option Strict Off

Imports System.Globalization
Imports Secure.Interface
Imports TORTERIO.BLL.WebApiBase
Imports TORTERIO.XMLStructure

Partial Public Class FMAuftragsverwaltung

#Region "Maskenfunktion"

    ''' <summary>
    ''' Builds the row from the mask controls configured for this order, so the fields a caller may
    ''' change depend on that mask and not on the keys it sends.
    ''' </summary>
    <WebFunction("auftrag", securityFuncName:="IsAllowedAuftragsMaske", requestType:=WebFunction.RequestTypes.edit)>
    Public Shared Function SaveAuftragFromMaske(ds As TORTERIODataSource,
                                                security As SecurityProviderBase,
                                                close As Boolean,
                                                content As Dictionary(Of String, Object),
                                                <SecurableAuftragID>
                                                auftragid As Integer) As Dictionary(Of String, Object)

        ' The result starts as a failure with a generic message. Every early return keeps success
        ' False, and only a save without an exception sets it to True.
        Dim ret = New Dictionary(Of String, Object)
        ' The inherited policy is used only by the closed-order check below.
        Dim secPolicyMaske As ISecurityPolicy = security.GetInheritedSecPolicy(ProvidedName)
        ret.Add("success", False)
        ret.Add("error", "Fehler beim Speichern des Auftrags")

        ' Ids of zero or less are refused at once, because this path can only update an existing
        ' row.
        If auftragid <= 0 Then
            ret("error") = "Aufträge können im Web noch nicht erstellt werden, sie können nur geupdated werden"
            Return ret
        End If

        Dim aufRow As DataRow = Nothing
        ' aufRow is set only through this call. A Nothing afterwards means no order row was found,
        ' which is handled below.
        Dim bereich As Integer = GetBereichFromAuftrag(ds, auftragid, -1, aufRow)
        Dim isSeperatBereich As Boolean = False

        If aufRow Is Nothing Then
            ret("error") = "Aufträge können im Web noch nicht erstellt werden, sie können nur geupdated werden"
            Return ret
        End If

        'Jira 2874 Und nur generische Maske kann nur bearbeitet werden, wenn Auftrag noch NICHT abgeschlossen ist
        If IsClosedState(ds, aufRow("StatusNum")) AndAlso (secPolicyMaske Is Nothing OrElse secPolicyMaske.GroupLevel > 200) Then
            ' A closed order may still be edited only when a policy exists with GroupLevel at most
            ' 200. A level of 150 passes, while 250 or a missing policy returns this error.
            ret("success") = False
            ret("error") = "Der Auftrag wurde bereits geschlossen und kann nicht mehr geändert werden."
            Return ret
        End If

        ' Without a mask, maskControls stays Nothing and the loop below runs over an empty table.
        ' No field is written then, but the status logic and the save still run.
        Dim mask = FMWebLayer.GetMaskForAuftrag(ds, auftragid)
        Dim maskControls As DataTable = Nothing
        If mask IsNot Nothing Then
            maskControls = FMWebLayer.GetMaskControls(ds, mask("MASK_ID"))
        End If

        ' Non-position rows that have no Bereich get the value resolved above before any field is
        ' written.
        If Not aufRow("IsPos") AndAlso IsDBNull(aufRow("Bereich")) Then
            aufRow("Bereich") = bereich
        End If

        For Each dr As DataRow In If(maskControls?.Rows, New DataTable().Rows)
            ' DATA_FIELD can name several columns separated by semicolons and is lowercased, so
            ' content keys must be lower case to match. For example, "Bemerkung;TechBemerkung" is
            ' looked up as "bemerkung" and "techbemerkung".
            Dim fieldnames As String() = dr("DATA_FIELD").ToString().ToLower().Split(";"c)
            Dim ro = dr("READONLY")
            ' Read-only controls are skipped entirely. A DBNull READONLY value counts as writable.
            If IsDBNull(ro) OrElse Not ro Then
                For Each fn In fieldnames
                    If Not String.IsNullOrWhiteSpace(fn) Then
                        If content.ContainsKey(fn) Then
                            If aufRow.Table.Columns(fn) IsNot Nothing Then
                                Dim col As DataColumn = aufRow.Table.Columns(fn)
                                Dim writeValue As Object = Nothing
                                Dim writeOk As Boolean = False
                                ' Whitespace into a nullable column stores DBNull. For a
                                ' non-nullable column, whitespace falls through to type parsing.
                                ' For an Integer column it fails, is logged and leaves the old
                                ' value.
                                If col.AllowDBNull AndAlso String.IsNullOrWhiteSpace(content(fn)) Then
                                    'NULL is allowed an empty string should save a null value
                                    writeOk = True
                                    writeValue = DBNull.Value
                                Else
                                    ' Conversion is chosen by the column's type. Types not listed
                                    ' here leave writeOk False, so such columns are silently not
                                    ' written.
                                    Select Case col.DataType
                                        Case GetType(Integer)
                                            ' With Option Strict Off, the parsed value is copied
                                            ' back into the Object writeValue. Integer parsing
                                            ' uses the current culture.
                                            If Integer.TryParse(content(fn), writeValue) Then
                                                writeOk = True
                                            Else
                                                LogHandler.LogError(GetType(FMAuftragsverwaltung), "Fehler beim speichen des Auftrags im Web, " & fn & ": '" & content(fn) & "' ist kein Integer")
                                            End If
                                        Case GetType(Double)
                                            ' Double parsing uses the invariant culture, so "12.5"
                                            ' always means twelve and a half, whatever the server
                                            ' culture.
                                            If Double.TryParse(content(fn), NumberStyles.Float, CultureInfo.InvariantCulture, writeValue) Then
                                                writeOk = True
                                            Else
                                                LogHandler.LogError(GetType(FMAuftragsverwaltung), "Fehler beim speichen des Auftrags im Web, " & fn & ": '" & content(fn) & "' ist kein Double")
                                            End If
                                        Case GetType(Boolean)
                                            If Boolean.TryParse(content(fn), writeValue) Then
                                                writeOk = True
                                            Else
                                                LogHandler.LogError(GetType(FMAuftragsverwaltung), "Fehler beim speichen des Auftrags im Web, " & fn & ": '" & content(fn) & "' ist kein Boolean")
                                            End If
                                        Case GetType(DateTime)
                                            ' The culture-dependent parse is tried first. The
                                            ' compact digit forms below are used only if it fails.
                                            If DateTime.TryParse(content(fn), writeValue) Then
                                                writeOk = True
                                            Else
                                                Dim valueTemp As Object = content(fn)
                                                Dim dateTemp As Object = Nothing
                                                If TypeOf valueTemp Is String Then
                                                    Dim sTemp As String = valueTemp
                                                    ' Fourteen or more characters are read as four
                                                    ' digits of year, then two each of month, day, hour,
                                                    ' minute and second. Anything after position 14 is
                                                    ' ignored.
                                                    If sTemp.Length >= 14 Then
                                                        ' Out-of-range parts throw inside this Try, leave
                                                        ' dateTemp as Nothing and end in the log message
                                                        ' below.
                                                        Try
                                                            dateTemp = New DateTime(sTemp.Substring(0, 4), sTemp.Substring(4, 2), sTemp.Substring(6, 2), sTemp.Substring(8, 2), sTemp.Substring(10, 2), sTemp.Substring(12, 2))
                                                        Catch ex As Exception

                                                        End Try
                                                    ElseIf sTemp.Length >= 8 Then
                                                        ' The eight-character form reads year, month and day
                                                        ' only, so the time is midnight.
                                                        dateTemp = New DateTime(sTemp.Substring(0, 4), sTemp.Substring(4, 2), sTemp.Substring(6, 2))
                                                    End If
                                                End If
                                                If dateTemp IsNot Nothing Then
                                                    writeValue = dateTemp
                                                    writeOk = True
                                                Else
                                                    LogHandler.LogError(GetType(FMAuftragsverwaltung), "Fehler beim speichen des Auftrags im Web, " & fn & ": '" & content(fn) & "' ist kein DateTime")
                                                End If

                                            End If
                                        Case GetType(String)
                                            ' Strings are stored unchanged, without trimming or
                                            ' length checks.
                                            writeValue = content(fn)
                                            writeOk = True
                                    End Select
                                End If

                                ' Only converted values are written. A failed field keeps its
                                ' previous value and does not stop the save.
                                If writeOk Then
                                    aufRow(col) = writeValue
                                End If
                            End If
                        End If
                    End If
                Next
            End If
        Next

        'Get Bereich -> Statusnum
        'JIRA-2224 es gibt eine Abhace von #EPB_Metall_relevant# die den Bereich betrift wes halb hier auch die neuberechnung der StatusNum gemacht werden muss, sprich der Status muss nach dem Bereich wechsel neu berechnet werden
        If Not isSeperatBereich Then
            ' This runs after the mask fields, so for these areas it overrides any StatusNum
            ' written from the mask. Area 6000 changes status only when closing (to 6020). Areas 5
            ' and 6 always get 220 on close or 215 otherwise. Other areas keep whatever status the
            ' row now holds.
            If bereich = 6000 Then
                'kein Status im Unterbereich
                If close Then
                    aufRow("StatusNum") = 6020 '"Technische Prüfung abgeschlossen
                End If
            ElseIf bereich = 5 OrElse bereich = 6 Then
                If close Then
                    aufRow("StatusNum") = 220 '"abgeschlossen"
                Else
                    aufRow("StatusNum") = 215 'Im Arbeitsvorrat
                End If
            End If
        End If

        ' This check runs only when the resulting status is a closed state, Bereich is set and
        ' CheckSubStatusBeforeClose returns True for the area.
        If Not IsDBNull(aufRow("StatusNum")) AndAlso IsClosedState(ds, aufRow("StatusNum")) AndAlso Not IsDBNull(aufRow("Bereich")) AndAlso
            CheckSubStatusBeforeClose(ds, aufRow("Bereich")) Then 'generell ist das Check implementiert aber über Setup-Param Checksubauftrag aktiviert
            'Check Substatus when closing. Each Subauftrag has to have a LastEntry
            Dim aufTable As DataTable = GetAuftraege(ds, aufRow("ID").ToString, False, Nothing, Nothing, False, aufRow("Bereich"))
            ' A sub-order with status 70, 999 or any closed state is accepted. The first one with
            ' another status aborts before SaveAuftrag is reached.
            If aufTable IsNot Nothing AndAlso aufTable.Rows.Count > 0 Then
                For Each subauftrag In aufTable.Rows
                    If subauftrag("StatusNum") <> 70 AndAlso
                        subauftrag("StatusNum") <> 999 AndAlso
                        Not IsClosedState(ds, subauftrag("StatusNum")) Then
                        ret("error") = "Der Auftrag darf nur abgeschlossen werden, wenn alle Subaufträge nicht abgeschlossen sind."
                        Return ret
                    End If
                Next
            End If
        End If
        'positionen checken
        If Not IsDBNull(aufRow("StatusNum")) AndAlso IsClosedState(ds, aufRow("StatusNum")) AndAlso Not IsDBNull(aufRow("Bereich")) AndAlso
            CheckPosStatusBeforeClose(ds, aufRow("Bereich")) Then 'generell ist das Check implementiert aber über Setup-Param Checksubauftrag aktiviert
            'Check Positionsstatus when closing
            Dim aufTable As DataTable = GetAuftraege(ds, aufRow("ID").ToString, True, Nothing, Nothing, False, -1)
            ' Positions are loaded with the position flag True and area -1. Each position is then
            ' tested with the same 70/999/closed rule as the sub-orders.
            If aufTable IsNot Nothing AndAlso aufTable.Rows.Count > 0 Then
                For Each pos In aufTable.Rows
                    If pos("StatusNum") <> 70 AndAlso
                        pos("StatusNum") <> 999 AndAlso
                        Not IsClosedState(ds, pos("StatusNum")) Then
                        ret("error") = "Der Auftrag darf nur abgeschlossen werden, wenn alle Positionen nicht abgeschlossen sind."
                        Return ret
                    End If
                Next
            End If
        End If
        Try
            ' Exceptions from the save are logged, and the caller gets the generic error still
            ' held in ret.
            Dim res As Integer = SaveAuftrag(ds, aufRow, security.CurrentUser.ID)
            ret("success") = True
            ret("error") = ""
            Return ret
        Catch ex As Exception
            LogHandler.LogError(GetType(FMAuftragsverwaltung), "Fehler beim Speichern des Auftrags", ex)
            Return ret
        End Try

    End Function

    ''' <summary>
    ''' Unlike the mask save, this reads a fixed list of content keys and writes each one that is
    ''' present. It also sets no StatusNum from the area.
    ''' </summary>
    <WebFunction("auftrag", securityFuncName:="IsAllowedSubAuftrag", requestType:=WebFunction.RequestTypes.edit)>
    Public Shared Function SaveBASubAuftragOrPosition(ds As TORTERIODataSource,
                                                      security As SecurityProviderBase,
                                                      content As Dictionary(Of String, Object),
                                                      <SecurableAuftragID>
                                                      auftragid As Integer) As Dictionary(Of String, Object)
        'kopie von SaveAuftragFromMaske
        Dim ret = New Dictionary(Of String, Object)
        ret.Add("success", False)
        ret.Add("error", "Fehler beim Speichern des Auftrags")

        ' Ids of zero or less are refused before any lookup.
        If auftragid <= 0 Then
            ret("error") = "Auftrag nicht vorhanden"
            Return ret
        End If

        Dim aufRow As DataRow = Nothing
        Dim bereich As Integer = GetBereichFromAuftrag(ds, auftragid, -1, aufRow)

        If aufRow Is Nothing Then
            ret("error") = "Aufträge können im Web noch nicht erstellt werden, sie können nur geupdated werden"
            Return ret
        End If
        ' The first row of the area's template orders is the template that the checks below
        ' compare against.
        Dim at As DataTable = FMAuftragsverwaltung.GetTemplateAuftraege(ds, bereich)
        Dim parentOfAuftragRow As Object = Nothing
        ' The parent row is loaded only so that the grandparent's ParentID can be compared with
        ' the template too.
        If Not IsDBNull(aufRow("ParentID")) Then parentOfAuftragRow = FMAuftragsverwaltung.GetAuftragFromID(ds, aufRow("ParentID"))
        ' If at is Nothing, the null-conditional chain yields Nothing. The If then treats this as
        ' False and skips the template checks.
        If at?.Rows?.Count > 0 Then
            Dim isTemplate As Boolean = False
            ' The row counts as part of the template when the order itself, its parent or its
            ' grandparent has the template's ID. For example, with template ID 10, a row whose
            ' ParentID is 10 is refused.
            If aufRow("ID") = at.Rows(0)("ID") Then
                isTemplate = True
            End If
            If Not IsDBNull(aufRow("ParentID")) AndAlso aufRow("ParentID") = at.Rows(0)("ID") Then
                isTemplate = True
            End If
            If Not IsNothing(parentOfAuftragRow) AndAlso Not IsDBNull(parentOfAuftragRow("ParentID")) AndAlso parentOfAuftragRow("ParentID") = at.Rows(0)("ID") Then
                isTemplate = True
            End If
            If isTemplate = True Then
                ret("success") = False
                ret("error") = "Subauftrag von Templates können nicht gespeichert werden"
                Return ret
            End If
        End If

        If content.ContainsKey("zeitgesch") Then
            Dim d As Double
            ' An absent key leaves zeitgesch unchanged, while a present but unparseable value
            ' clears it to DBNull. This parse uses the current culture, unlike kostengesch below.
            If Double.TryParse(content("zeitgesch"), d) Then
                aufRow("zeitgesch") = d
            Else
                aufRow("zeitgesch") = DBNull.Value 'evt. überschreiben
            End If
        End If

        If content.ContainsKey("endedatum") Then
            Dim d As DateTime
            ' endedatum follows the same rule: an absent key keeps the value and an unparseable
            ' one stores DBNull.
            If DateTime.TryParse(content("endedatum"), d) Then
                aufRow("endedatum") = d
            Else
                aufRow("endedatum") = DBNull.Value 'evt. überschreiben
            End If
        End If

        ' The text fields are stored exactly as sent, with no conversion.
        If content.ContainsKey("bemerkung") Then
            aufRow("bemerkung") = content("bemerkung")
        End If
        If content.ContainsKey("bearbeiter") Then
            aufRow("bearbeiter") = content("bearbeiter")
        End If
        If content.ContainsKey("techbemerkung") Then
            aufRow("techbemerkung") = content("techbemerkung")
        End If

        If content.ContainsKey("kostengesch") Then
            ' A value that is already a Double is stored directly. Otherwise it is parsed with the
            ' invariant culture and NumberStyles.Number, so "1,234.50" becomes 1234.5.
            If TypeOf content("kostengesch") Is Double Then
                aufRow("kostengesch") = content("kostengesch")
            Else
                Dim d As Double
                If Double.TryParse(content("kostengesch"), NumberStyles.Number, CultureInfo.InvariantCulture, d) Then
                    aufRow("kostengesch") = d
                Else
                    aufRow("kostengesch") = DBNull.Value 'evt. überschreiben
                End If
            End If
        End If

        If content.ContainsKey("gentyp") Then
            ' Integers are handled the same way. NumberStyles.Number accepts group separators, so
            ' "1,000" gives 1000, while "1.5" fails and stores DBNull.
            If TypeOf content("gentyp") Is Integer Then
                aufRow("gentyp") = content("gentyp")
            Else
                Dim d As Integer
                If Integer.TryParse(content("gentyp"), NumberStyles.Number, CultureInfo.InvariantCulture, d) Then
                    aufRow("gentyp") = d
                Else
                    aufRow("gentyp") = DBNull.Value 'evt. überschreiben
                End If
            End If
        End If

        If content.ContainsKey("standort") Then
            aufRow("standort") = content("standort")
        End If

        ' Only positions, or orders whose number ends in ".2" after trailing spaces are trimmed
        ' (such as "4711.2 "), are marked IAntrag and may take a status from the content. For all
        ' other rows, a "statusnum" key is ignored.
        If aufRow("IsPos") OrElse aufRow("Auftragsnummer").ToString.TrimEnd.EndsWith(".2") Then
            aufRow("IAntrag") = True
            If content.ContainsKey("statusnum") Then
                aufRow("statusnum") = content("statusnum")
            End If
        End If

        Try
            ' As in the mask save, an exception is logged and the generic error is returned with
            ' success False.
            Dim res As Integer = SaveAuftrag(ds, aufRow, security.CurrentUser.ID)
            ret("success") = True
            ret("error") = ""
            Return ret
        Catch ex As Exception
            LogHandler.LogError(GetType(FMAuftragsverwaltung), "Fehler beim Speichern des Auftrags", ex)
            Return ret
        End Try
    End Function

#End Region


End Class
