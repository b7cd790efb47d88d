' Maintains position templates and their catalogs through parameterised insert and delete
' statements, and serves order data to web callers. The web functions read boolean layout
' settings, list areas enriched with mask data, and return orders filtered by status, year,
' executor, AUFTRAG_LIEGEID pattern and date range. GetAuftraegeWeb builds a filter expression
' through GetAtvFilterString, loads rows through GetAuftraege, then drops rows by permission, roll
' status and category. It then swaps priority and user ID columns for display text. Rows dropped
' along the way are committed with AcceptChanges, so callers receive only the kept rows.
Imports TORTERIO.XMLStructure
Imports System.Globalization

Partial Public Class FMAuftragsverwaltung
    
    Public Shared Sub InsertTreeItem(ByVal ds As TORTERIODataSource, ByVal tvrow As DataRow)
        Dim parameters As New List(Of Data.Common.DbParameter)
        ' The column list and the VALUES list must stay aligned: each of the fifteen columns gets
        ' exactly one value, either a parameter or a literal NULL, in the same order.
        Dim sql As String = "INSERT INTO ATV_POS_TEMPLATE (TEMPLATE_POS_UID,KATALOG_UID,POS_NR_EB0,POS_NR_EB1,POS_NR_EB2,POS_NR_EB3,POS_NR_EB4,POS_NR_GES,TEXT1,AUFWAND_TYPID,AUFWAND_WERT,AUFWAND_EINHEITID,AUFWAND_TARIF,AUFWAND_KOSTEN,AUFWAND_WERT_VORGABE) "
        sql &= "VALUES(@TEMPLATE_POS_UID,"
        parameters.Add(ds.GetNewParameter("TEMPLATE_POS_UID", tvrow.Item("TEMPLATE_POS_UID").ToString))
        sql &= "@KATALOG_UID,"
        parameters.Add(ds.GetNewParameter("KATALOG_UID", tvrow.Item("KATALOG_UID").ToString))
        sql &= "@POS_NR_EB0,"
        parameters.Add(ds.GetNewParameter("POS_NR_EB0", tvrow.Item("POS_NR_EB0").ToString))
        sql &= "@POS_NR_EB1,"
        parameters.Add(ds.GetNewParameter("POS_NR_EB1", tvrow.Item("POS_NR_EB1").ToString))
        sql &= "@POS_NR_EB2,"
        parameters.Add(ds.GetNewParameter("POS_NR_EB2", tvrow.Item("POS_NR_EB2").ToString))
        sql &= "@POS_NR_EB3,"
        parameters.Add(ds.GetNewParameter("POS_NR_EB3", tvrow.Item("POS_NR_EB3").ToString))
        sql &= "@POS_NR_EB4,"
        parameters.Add(ds.GetNewParameter("POS_NR_EB4", tvrow.Item("POS_NR_EB4").ToString))
        sql &= "@POS_NR_GES,"
        ' Dots in the overall position number are stored as hyphens, so "1.2.3" is written as
        ' "1-2-3".
        parameters.Add(ds.GetNewParameter("POS_NR_GES", tvrow.Item("POS_NR_GES").ToString.Replace(".", "-")))
        sql &= "@TEXT1"
        parameters.Add(ds.GetNewParameter("TEXT1", tvrow.Item("TEXT1").ToString))

        ' DBNull.ToString gives an empty string, so a missing or empty cost value becomes a
        ' literal NULL instead of an empty-string parameter. The same check is repeated for the
        ' five columns that follow.
        If tvrow.Item("aufwand_typid").ToString <> "" Then
            sql &= ",@AUFWAND_TYPID"
            parameters.Add(ds.GetNewParameter("AUFWAND_TYPID", tvrow.Item("aufwand_typid").ToString))
        Else
            sql &= ",NULL"
        End If
        If tvrow.Item("AUFWAND_WERT").ToString <> "" Then
            sql &= ",@AUFWAND_WERT"
            parameters.Add(ds.GetNewParameter("AUFWAND_WERT", tvrow.Item("AUFWAND_WERT").ToString))
        Else
            sql &= ",NULL"
        End If
        If tvrow.Item("AUFWAND_EINHEITID").ToString <> "" Then
            sql &= ",@AUFWAND_EINHEITID"
            parameters.Add(ds.GetNewParameter("AUFWAND_EINHEITID", tvrow.Item("AUFWAND_EINHEITID").ToString))
        Else
            sql &= ",NULL"
        End If
        If tvrow.Item("Aufwand_Tarif").ToString <> "" Then
            sql &= ",@AUFWAND_TARIF"
            parameters.Add(ds.GetNewParameter("AUFWAND_TARIF", tvrow.Item("Aufwand_Tarif").ToString))
        Else
            sql &= ",NULL"
        End If
        If tvrow.Item("AUFWAND_KOSTEN").ToString <> "" Then
            sql &= ",@AUFWAND_KOSTEN"
            parameters.Add(ds.GetNewParameter("AUFWAND_KOSTEN", tvrow.Item("AUFWAND_KOSTEN").ToString))
        Else
            sql &= ",NULL"
        End If
        If tvrow.Item("AUFWAND_WERT_VORGABE").ToString <> "" Then
            sql &= ",@AUFWAND_WERT_VORGABE"
            parameters.Add(ds.GetNewParameter("AUFWAND_WERT_VORGABE", tvrow.Item("AUFWAND_WERT_VORGABE").ToString))
        Else
            sql &= ",NULL"
        End If
        sql &= ")"
        ' By this point every branch has appended one placeholder or NULL, and the parameter array
        ' holds only the placeholders actually used.
        ds.ExcecuteNonQuery(sql, parameters.ToArray)
    End Sub

    ''' <summary>
    ''' Unwraps the view row so that both overloads share one delete path.
    ''' </summary>
    Public Shared Sub DeleteTreeKatalog(ByVal ds As TORTERIODataSource, ByVal tvrow As DataRowView)
        DeleteTreeKatalog(ds, tvrow.Row)
    End Sub

    Public Shared Sub DeleteTreeKatalog(ByVal ds As TORTERIODataSource, ByVal tvrow As DataRow)
        ' The cell is passed as an Object to a Guid parameter, so it must hold a value that
        ' converts to Guid, or the call fails.
        DeleteTemplateKatalog(ds, tvrow("KATALOG_UID"))
    End Sub

    Public Shared Sub DeleteTemplateKatalog(ByVal ds As TORTERIODataSource, ByVal id As Guid)
        ' Removes only the catalog row with the matching KATALOG_UID.
        Dim sql As String = "DELETE FROM ATV_Pos_Template_Katalog where KATALOG_UID = @id"
        ds.ExcecuteNonQuery(sql, New Data.Common.DbParameter() {ds.GetNewParameter("id", id)})
    End Sub

    Public Shared Sub DeleteTreeItem(ByVal ds As TORTERIODataSource, ByVal tvrow As DataRowView)
        DeleteTreeItem(ds, tvrow.Row)
    End Sub

    Public Shared Sub DeleteTreeItem(ByVal ds As TORTERIODataSource, ByVal tvrow As DataRow)
        Dim sql As String = "DELETE FROM ATV_POS_TEMPLATE where TEMPLATE_POS_UID = @id"
        ' Unlike the catalog delete, the key is bound here as a string rather than as a Guid.
        ds.ExcecuteNonQuery(sql, New Data.Common.DbParameter() {ds.GetNewParameter("id", tvrow("TEMPLATE_POS_UID").ToString)})
    End Sub

    Public Shared Sub AddNewMainKnot(ByVal ds As TORTERIODataSource, ByVal name As String, ByVal nameshort As String)

        Dim sql As String = ""
        Dim newid As String = Guid.NewGuid.ToString

        ' The catalog key is generated by the database through NEWID(), and NUMMER is always
        ' stored as an empty string.
        sql = "Insert into ATV_Pos_Template_Katalog(KATALOG_UID,NAME,NAME_KURZ,NUMMER) values(NEWID(),@name,@nameshort,'')"
        ' If name or nameshort is Nothing, an empty string is stored instead, so the NAME and
        ' NAME_KURZ columns never receive DBNull from this call.
        ds.ExcecuteNonQuery(sql, New Data.Common.DbParameter() {ds.GetNewParameter("name", If(name, "")), ds.GetNewParameter("nameshort", If(nameshort, ""))})

    End Sub

    Public Shared Sub GetNextNameKurz()

        Dim sql As String = ""
        sql = "Select max(NAME_KURZ) "

    End Sub

    <WebApiBase.WebFunction("auftrag")>
    Public Shared Function GetWebConfigUseResponsive(ByVal ds As TORTERIODataSource, ByVal security As Secure.Interface.SecurityProviderBase) As Object
        ' Reads the responsive-layout setting, passing False as the fallback argument.
        Return FMWebLayer.GetWebConfigBoolean(ds, "Auftrag_UseResponsiveLayout", False)
    End Function
    <WebApiBase.WebFunction("auftrag")>
    Public Shared Function GetWebConfigDisplayKategorie(ByVal ds As TORTERIODataSource, ByVal security As Secure.Interface.SecurityProviderBase) As Object
        ' Reads the category-display setting, passing True as the fallback argument.
        Return FMWebLayer.GetWebConfigBoolean(ds, "Auftrag_DisplayKategorie", True)
    End Function

    <WebApiBase.WebFunction("auftrag")>
    Public Shared Function GetBereiche(ds As TORTERIODataSource, security As Secure.Interface.SecurityProviderBase) As System.Data.DataTable
        ' Delegates to the overload that takes a user ID, using the ID of the current user.
        Dim tbl = FMAuftragsverwaltung.GetBereiche(ds, security.CurrentUser.ID)
        ' The setting is read once, and the same value is then written into every row that is
        ' kept.
        Dim OpenInNewTab = FMWebLayer.GetWebConfigBoolean(ds, "Auftrag_OpenInNewTab", False)
        tbl.Columns.Add("newatvi18nkey")
        tbl.Columns.Add("readuserscolumn")
        tbl.Columns.Add("openinnewtab", GetType(Boolean))
        For Each dr As DataRow In tbl?.Rows
            ' Rows with id 0 are never returned.
            If dr("id") = 0 Then
                dr.Delete()
            Else
                ' A row is kept only if a mask exists for its area. The mask supplies the i18n key
                ' and the read-users column name copied into the row.
                Dim atvaufgaben = FMWebLayer.GetMaskForAuftragsBereich(ds, dr("id"))
                If atvaufgaben Is Nothing Then
                    'remove atv matching not to any mask
                    dr.Delete()
                Else
                    dr("newatvi18nkey") = atvaufgaben("NEWATV_KEY").ToString
                    dr("readuserscolumn") = atvaufgaben("ReadUsersColumn").ToString
                    dr("openinnewtab") = OpenInNewTab
                End If
            End If
        Next
        ' Commits the deletions, so the returned table holds only areas that have a mask.
        tbl.AcceptChanges()
        Return tbl
    End Function

    Private Shared Function GetAtvFilterString(ByVal ausfuehrende As List(Of String), status As List(Of Integer), jahre As List(Of Integer), liegIds As List(Of String), dateFrom As String, dateTo As String) As String
        ' Each list becomes a parenthesised OR group, and the groups are joined with And. For
        ' example, statuses 1 and 2 with one year Y give "(AUFTRAG_STATUS = 1 Or AUFTRAG_STATUS =
        ' 2) And (AUFTRAG_JAHR = Y)" after the trailing " And (" is trimmed.
        Dim atvfilterstring = "("
        status.ForEach(Sub(s)
                           atvfilterstring &= "AUFTRAG_STATUS = " & s.ToString & " Or "
                       End Sub)
        ' Trims the last " Or " and opens the next group. If the list was empty, nothing is
        ' trimmed, and the following items continue inside the same opening parenthesis.
        If atvfilterstring.EndsWith(" Or ") Then
            atvfilterstring = atvfilterstring.Substring(0, atvfilterstring.Length - 4) & ") And ("
        End If
        jahre.ForEach(Sub(jahr)
                          atvfilterstring &= "AUFTRAG_JAHR = " & jahr.ToString & " OR "
                      End Sub)
        If atvfilterstring.EndsWith(" OR ") Then
            atvfilterstring = atvfilterstring.Substring(0, atvfilterstring.Length - 4) & ") And ("
        End If
        ausfuehrende.ForEach(Sub(auss)
                                 ' Single quotes are doubled so the name stays inside the SQL
                                 ' string literal. Each name matches as a substring anywhere in
                                 ' ausfuehrende.
                                 atvfilterstring &= "ausfuehrende LIKE '%" & auss.ToString.Replace("'", "''") & "%' OR "
                             End Sub)
        If atvfilterstring.EndsWith(" OR ") Then
            atvfilterstring = atvfilterstring.Substring(0, atvfilterstring.Length - 4) & ") And ("
        End If

        ' Only values made of exactly six letters or digits followed by one % are accepted, for
        ' example "AB12CD%". Any other value is skipped without error.
        Dim rgx As New Text.RegularExpressions.Regex("^[a-zA-Z0-9]{6}%$")
        liegIds.ForEach(Sub(l)
                            If rgx.IsMatch(l) Then
                                atvfilterstring &= "AUFTRAG_LIEGEID LIKE '" & l.ToString & "' OR "
                            End If
                        End Sub)
        If atvfilterstring.EndsWith(" OR ") Then
            atvfilterstring = atvfilterstring.Substring(0, atvfilterstring.Length - 4) & ") And ("
        End If

        ' Drops the dangling " And (" left after the last non-empty group. If every list was
        ' empty, the next line strips the lone "(" so the string becomes empty.
        If atvfilterstring.EndsWith(" And (") Then atvfilterstring = atvfilterstring.Substring(0, atvfilterstring.Length - 6)
        If atvfilterstring.EndsWith("(") Then atvfilterstring = atvfilterstring.Substring(0, atvfilterstring.Length - 1)

        Dim dtfrom As Nullable(Of DateTime) = Nothing
        ' ParseExact throws a FormatException unless the text matches yyyy.MM.dd exactly. An empty
        ' string means no lower bound.
        If dateFrom <> "" Then dtfrom = DateTime.ParseExact(dateFrom, "yyyy.MM.dd", CultureInfo.InvariantCulture)
        Dim dtto As Nullable(Of DateTime) = Nothing
        If dateTo <> "" Then dtto = DateTime.ParseExact(dateTo, "yyyy.MM.dd", CultureInfo.InvariantCulture)

        Dim datumsfilter As String = GetDateFilter(dtfrom, dtto)
        If datumsfilter <> "" Then
            ' The date condition is ANDed onto the existing groups in its own parentheses.
            atvfilterstring &= " AND (" & datumsfilter & ")"
            If atvfilterstring.EndsWith("(") Then atvfilterstring = atvfilterstring.Substring(0, atvfilterstring.Length - 1)
            If atvfilterstring.EndsWith(" And (") Then atvfilterstring = atvfilterstring.Substring(0, atvfilterstring.Length - 6)
        End If

        Return atvfilterstring
    End Function
    <WebApiBase.WebFunction("auftrag")>
    Public Shared Function GetAuftraegeWeb(ByVal ds As TORTERIODataSource, ByVal security As Secure.Interface.SecurityProviderBase, <WebApiBase.SecurableBereichID> Optional bereich As Integer = -1,
                                    Optional ausfuehrende As List(Of String) = Nothing,
                                    Optional status As List(Of Integer) = Nothing,
                                    Optional jahre As List(Of Integer) = Nothing,
                                    Optional liegIds As List(Of String) = Nothing,
                                    Optional dateFrom As String = "",
                                    Optional dateTo As String = "",
                                    Optional rollStatusList As List(Of String) = Nothing,
                                    Optional KategorieListIds As List(Of Integer) = Nothing,
                                    Optional includeSubAtv As Boolean = False) As Dictionary(Of String, Object)

        ' Missing lists are replaced with empty ones, so GetAtvFilterString can iterate over them
        ' without null checks.
        If status Is Nothing Then status = New List(Of Integer)
        If jahre Is Nothing Then jahre = New List(Of Integer)
        If liegIds Is Nothing Then liegIds = New List(Of String)
        If ausfuehrende Is Nothing Then ausfuehrende = New List(Of String)
        ' With no years given, the filter defaults to the current calendar year, so the year group
        ' is never empty here.
        If jahre.Count = 0 Then jahre.Add(DateTime.Now.Year)


        Dim atvfilterstring As String = GetAtvFilterString(ausfuehrende, status, jahre, liegIds, dateFrom, dateTo)

        ' The built filter string is passed on as the row filter. All other arguments are fixed
        ' for this web view, apart from bereich and includeSubAtv.
        Dim tbl As DataTable = GetAuftraege(ds, "0", False, Nothing, Nothing, True, bereich, includeSubAtv, atvfilterstring, False, -1, False, False, 0)
        Dim ret As New Dictionary(Of String, Object)
        If tbl?.Rows?.Count > 0 Then 'falls Daten gefunden wurden, die IsPNRAssigned Prüfung durchlaufen. Ausserdem die Gruppierungswerte abrufen (falls vorhanden)
            Dim sec = security.GetInheritedSecPolicy(ProvidedName)
            ' The per-row permission check runs only when the inherited policy has a GroupLevel of
            ' at least 200. Below that level, every loaded row is kept.
            If sec.GroupLevel >= 200 Then
                Dim guidString = New Text.StringBuilder
                For Each dr As DataRow In tbl.Rows
                    ' IDs are joined with a trailing semicolon, for example "a;b;", so that one
                    ' pre-cache call covers all rows.
                    guidString.Append(dr("ID").ToString & ";")
                Next
                Dim isAssignedResult = FMAuftragsverwaltung.SelectIsPNRAssignedInAuftragOrChildsPreCache(ds, guidString.ToString)
                For Each dr As DataRow In tbl.Rows
                    If Not FMAuftragsverwaltung.IsAllowedAuftragInternal(ds, security, dr, isAssignedResult) Then
                        dr.Delete()
                    End If
                Next
                ' Commits the permission deletions before the later loops read the rows again.
                tbl.AcceptChanges()

            End If
            If tbl.Columns.Contains("groupvalue") Then
                Dim groupierungen = New SortedDictionary(Of String, Integer)
                For Each obj In tbl.Rows
                    If IsDBNull(obj("groupvalue")) = False Then
                        ' groupvalue holds semicolon-separated items. Empty pieces produced by the
                        ' trailing separator are skipped, and each item is counted once for each
                        ' row that contains it.
                        For Each _groupitem In obj("groupvalue").ToString.Split(";"c)
                            If _groupitem <> String.Empty Then
                                If groupierungen.ContainsKey(_groupitem) = False Then
                                    groupierungen.Add(_groupitem, 1)
                                Else
                                    groupierungen(_groupitem) += 1
                                End If
                            End If
                        Next
                    End If
                Next
                If groupierungen.Count > 0 Then
                    'gruppierungsvariablen abfüllen
                    Dim listOfGroupItems = New List(Of Dictionary(Of String, String))
                    For Each kvp In groupierungen
                        Dim groupiert = New Dictionary(Of String, String)

                        Dim displaytext = kvp.Key
                        ' Text before the first "$" is the group name, and the rest is the display
                        ' text. For example, "Status$Offen" found in 3 rows yields groupierung
                        ' "Status", filtertext "Status$Offen" and text "Offen (3)". Items without
                        ' "$" fall into "Keine Gruppe".
                        If kvp.Key.Contains("$") Then
                            groupiert.Add("groupierung", kvp.Key.Substring(0, kvp.Key.IndexOf("$")))
                            displaytext = kvp.Key.Substring(kvp.Key.IndexOf("$") + 1)
                        Else
                            groupiert.Add("groupierung", "Keine Gruppe")
                        End If
                        groupiert.Add("filtertext", kvp.Key)
                        groupiert.Add("text", displaytext & " (" & kvp.Value.ToString & ")")
                        listOfGroupItems.Add(groupiert)
                    Next
                    ' Because the counts come from a SortedDictionary, the items are emitted in
                    ' key order.
                    ret.Add("RollStatus", listOfGroupItems)
                End If

            End If
            ' falls Statuswerte übergeben worden sind, die Daten gemäss Status filtern
            If rollStatusList?.Count > 0 Then
                Dim resultExists As Boolean = False
                For Each dr As DataRow In tbl.Rows
                    ' Rows whose groupvalue is DBNull are kept. Other rows stay only if some
                    ' requested value appears in the string immediately followed by a semicolon.
                    If Not IsDBNull(dr("groupvalue")) Then
                        Dim statusValue = dr("groupvalue").ToString
                        resultExists = False
                        For Each requestedStatus In rollStatusList
                            If statusValue.Contains(requestedStatus & ";") Then
                                resultExists = True
                                Exit For
                            End If
                        Next
                        If resultExists = False Then
                            dr.Delete()
                        End If
                    End If
                Next
                tbl.AcceptChanges()
            End If
            ' falls Kategorie übergeben worden sind, die Daten gemäss Kategorie filtern
            If KategorieListIds?.Count > 0 Then
                For Each dr As DataRow In tbl.Rows
                    Dim resultExists As Boolean = False
                    ' Unlike the roll-status filter, rows whose Kategorie is DBNull are deleted,
                    ' because resultExists stays False for them.
                    If Not IsDBNull(dr("Kategorie")) Then
                        Dim atvKategorie = dr("Kategorie")
                        For Each requestedKategorie In KategorieListIds
                            ' The comparison is late-bound on an Object, so the cell value is
                            ' converted for comparison against the integer ID.
                            If atvKategorie = requestedKategorie Then
                                resultExists = True
                                Exit For
                            End If
                        Next
                    End If
                    If resultExists = False Then
                        dr.Delete()
                    End If
                Next
                tbl.AcceptChanges()
            End If
            If tbl.Columns.Contains("prioritaet") Then
                Dim conv As New PrioritaetConverter With {.Ds = ds}
                Dim prioColumn As System.Data.DataColumn = tbl.Columns("prioritaet")
                ' Rows with a DBNull priority keep the default text "Keine Auswahl".
                Dim prioNameColumn As New System.Data.DataColumn("PrioritaetName", GetType(String)) With {.DefaultValue = "Keine Auswahl"}
                tbl.Columns.Add(prioNameColumn)
                ' Placing the new column at the old column's index keeps the column order stable
                ' once the original column is removed.
                prioNameColumn.SetOrdinal(tbl.Columns.IndexOf(prioColumn))
                For Each dr As DataRow In tbl.Rows
                    If IsDBNull(dr(prioColumn)) = False Then
                        dr(prioNameColumn.ColumnName) = conv.Convert(dr(prioColumn), GetType(String), Nothing, Globalization.CultureInfo.CurrentCulture)
                    End If
                Next
                tbl.Columns.Remove(prioColumn)
                ' After the numeric column is removed, the text column takes over the original
                ' name, so callers read display text under the same column name.
                tbl.Columns(prioNameColumn.ColumnName).ColumnName = prioColumn.ColumnName
            End If
            If tbl.Columns.Contains("CHUID") Then
                Dim chuidColumn As System.Data.DataColumn = tbl.Columns("CHUID")
                Dim chuidNameColumn As New System.Data.DataColumn("CHUID_NAME", GetType(String))
                tbl.Columns.Add(chuidNameColumn)
                chuidNameColumn.SetOrdinal(tbl.Columns.IndexOf(chuidColumn))
                For Each dr As DataRow In tbl.Rows
                    If IsDBNull(dr(chuidColumn)) = False Then
                        ' Replaces the CHUID user ID with the person name, using the same column
                        ' swap as for priority. CRUID below is handled identically.
                        dr(chuidNameColumn) = FMPerson.GetUserPersonNameFromID(ds, CInt(dr(chuidColumn)))
                    End If
                Next
                tbl.Columns.Remove(chuidColumn)
                tbl.Columns(chuidNameColumn.ColumnName).ColumnName = chuidColumn.ColumnName
            End If
            If tbl.Columns.Contains("CRUID") Then
                Dim cruidColumn As System.Data.DataColumn = tbl.Columns("CRUID")
                Dim cruidNameColumn As New System.Data.DataColumn("CRUID_NAME", GetType(String))
                tbl.Columns.Add(cruidNameColumn)
                cruidNameColumn.SetOrdinal(tbl.Columns.IndexOf(cruidColumn))
                For Each dr As DataRow In tbl.Rows
                    If IsDBNull(dr(cruidColumn)) = False Then
                        dr(cruidNameColumn) = FMPerson.GetUserPersonNameFromID(ds, CInt(dr(cruidColumn)))
                    End If
                Next
                tbl.Columns.Remove(cruidColumn)
                tbl.Columns(cruidNameColumn.ColumnName).ColumnName = cruidColumn.ColumnName
            End If

        End If

        ' The table is prepared for the web layer in every case, including when no rows were
        ' found.
        tbl = FMWebLayer.PrepareDataTable(tbl)

        ret.Add("AuftragsDaten", tbl)
        Return ret

    End Function

    <WebApiBase.WebFunction("auftrag")>
    Public Shared Function GetBereichWebListenAnsicht(ByVal ds As TORTERIODataSource, ByVal security As Secure.Interface.SecurityProviderBase, <WebApiBase.SecurableBereichID> Optional bereich As Integer = -1) As String
        ' Uses the first assigned list view for the area. If none is assigned, the default
        ' WebAnsicht_Liste is returned.
        Dim viewAssignment = GetBereichAssign(ds, "WebListenAnsicht", "WebListType", bereich)
        If viewAssignment IsNot Nothing AndAlso viewAssignment.Rows.Count > 0 Then
            Return viewAssignment.Rows(0)("AssignedKey").ToString
        Else
            Return WebAnsicht_Liste
        End If
    End Function


End Class
