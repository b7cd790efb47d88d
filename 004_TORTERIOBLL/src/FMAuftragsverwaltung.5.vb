' Reads the per-area configuration stored in ATV_Bereich_Assign, ATV_Columns, ATV_Bereich_Columns,
' ATV_Bereich_Filter and ATV_Status, and returns it as DataTables, lists or strings for the
' order-management code and its web functions. Most lookups are keyed by a Bereich ID plus a
' TypeName such as 'Column', a 'Sub…Column' or 'Position…Column' level, or 'ValidateColumn'.
' GetBereichColumnsWeb takes the plain column query and merges the current user's saved web list
' view into it (position, width, sort). The two filter web functions read and rewrite the user's
' stored filters through LoadFilter and SaveFilter. The status helpers split ATV_Status into open
' and closed states.
Imports System.ComponentModel
Imports System.Net.Mime.MediaTypeNames
Imports System.Windows.Forms.VisualStyles.VisualStyleElement.Rebar
Imports TORTERIO.BLL.WebApiBase
Imports TORTERIO.XMLStructure
Imports TORTERIO.XMLStructure.DbTypes
Imports TORTERIO.XMLStructure.Serialization.Auftragsverwaltung
Imports PMRuntime.ClientInterface
Imports Secure.Interface
Imports Xceed.Words.NET

Partial Public Class FMAuftragsverwaltung


#Region "Spaltenkonfiguration"

    ''' <summary>
    ''' The TypeName is sent as a query parameter, while the integer Bereich ID is concatenated into
    ''' the SQL. An empty string is returned when no row matches; when several rows match, the first
    ''' row the database returns is used.
    ''' </summary>
    Public Shared Function GetBereichAssignSettingDisplayname(ByVal ds As TORTERIO.XMLStructure.TORTERIODataSource, ByVal SettingName As String, ByVal Bereich As Integer) As String
        Dim Command As String = "SELECT displayname FROM ATV_Bereich_Assign WHERE TypeName=@typename AND BereichId=" & Bereich

        Dim Result As DataTable = ds.RunQuery(Command, ds.GetNewParameter("@typename", SettingName))

        If Result.Rows.Count = 0 Then
            Return ""
        Else
            Return Result.Rows(0)("DisplayName")
        End If

    End Function


    ''' <summary>
    ''' Returns every ATV_Bereich_Columns row of the Bereich ordered by Sort, with no TypeName
    ''' filter.
    ''' </summary>
    Shared Function GetBereichSpecialColumns(ds As TORTERIODataSource, BerID As Integer) As DataTable

        Dim Result = ds.RunQuery("SELECT * FROM ATV_Bereich_Columns WHERE BereichId=" & BerID & " ORDER BY Sort")

        Return Result

    End Function


    ''' <summary>
    ''' Web entry point, checked through IsAllowedBereich against the parameter marked
    ''' SecurableBereichID. It takes the 'Column' assignments from GetBereichColumns and adds
    ''' PositionIndex, ColumnWidth, sorted and sortOrder from the current user's list view, which is
    ''' stored under the key WebListenPrefix &amp; BerID.
    ''' </summary>
    <WebFunction("auftrag", securityFuncName:="IsAllowedBereich")>
    Shared Function GetBereichColumnsWeb(ds As TORTERIODataSource, security As SecurityProviderBase, <SecurableBereichID> BerID As Integer) As DataTable
        Dim result = GetBereichColumns(ds, BerID)
        ' When result is Nothing, the null-conditional comparison yields Nothing, which the If
        ' treats as false. A null or empty table is therefore returned untouched, without the
        ' extra columns.
        If result?.Rows?.Count > 0 Then
            Dim listAnsicht = FMWPFLayer.LoadListenansicht(ds, ProvidedName, WebListenPrefix & BerID, security.CurrentUser.ID)
            result.Columns.Add("PositionIndex", GetType(Integer))

            ' in DisplayName (Atv_Columns.Columnname) konnte null stehen
            For Each row In result.Rows
                If (IsDBNull(row("DisplayName")) OrElse IsNothing(row("DisplayName"))) OrElse (String.IsNullOrWhiteSpace(row("DisplayName").ToString)) Then
                    row("DisplayName") = row("ColumnName")
                End If
            Next

            ' Every list-view row with Key "Index" for the same column name writes the position.
            ' If several such rows exist, the last one wins. Columns with no Index entry keep
            ' DBNull in PositionIndex.
            For Each row In result.Rows
                For Each lRow In listAnsicht.Rows
                    If lRow("Key") = "Index" And lRow("SpaltenName") = row("ColumnName") Then
                        row("PositionIndex") = lRow("Value")
                    End If
                Next
            Next

            'add columns ColumnWidth, sorted and sortOrder
            If Not result.Columns.Contains("ColumnWidth") Then
                ' These three columns are only added when the query did not already return them,
                ' so Columns.Add cannot fail on a duplicate name.
                result.Columns.Add("ColumnWidth", GetType(Integer))
            End If
            If Not result.Columns.Contains("sorted") Then
                result.Columns.Add("sorted", GetType(Boolean))
            End If
            If Not result.Columns.Contains("sortOrder") Then
                result.Columns.Add("sortOrder", GetType(String))
            End If

            ' sort is indexed by "Spaltenname" and "Value" below, so it describes a single sorted
            ' column. Only rows whose ColumnName equals that name get sorted = True and the stored
            ' sort direction.
            Dim sort = FMWPFLayer.GetSortListenAnsicht(ds, ProvidedName, WebListenPrefix & BerID, security.CurrentUser.ID)

            For Each row In result.Rows
                'DisplayName (Atv_Columns.Columnname) konnte null stehen
                'In diesem Fall DisplayName auf Spaltennamen setzen
                If (IsDBNull(row("DisplayName")) OrElse IsNothing(row("DisplayName"))) OrElse (String.IsNullOrWhiteSpace(row("DisplayName").ToString)) Then
                    row("DisplayName") = row("ColumnName")
                End If

                ' Each "Width" entry whose Spaltenname matches the column is copied into
                ' ColumnWidth. The last matching entry wins, and unmatched columns keep DBNull.
                If listAnsicht?.Rows.Count > 0 Then
                    For Each rowlistAnsicht In listAnsicht.Rows
                        If rowlistAnsicht("Key") = "Width" AndAlso rowlistAnsicht("Spaltenname") = row("ColumnName") Then
                            row("ColumnWidth") = rowlistAnsicht("Value")
                        End If
                    Next
                End If
                If sort IsNot Nothing Then
                    If row("ColumnName") = sort("Spaltenname") Then
                        'is sorted
                        row("sorted") = True
                        row("sortOrder") = sort("Value")
                    End If
                End If
            Next
            ' Marks all edited rows as unchanged, so the caller receives the enriched table
            ' without pending row states.
            result.AcceptChanges()
        End If
        Return result
    End Function


    'Methode liest die Filterparameter aus der Listenansicht (Listenansicht wurde vom Client mit dem Parebiehct  "Listenansicht_Web_" & BerID, gespeichert )
    'und gibt die Filter zurück
    <WebFunction("auftrag", securityFuncName:="IsAllowedBereich")>
    Shared Function GetFiltersWeb(ds As TORTERIODataSource, security As SecurityProviderBase, <SecurableBereichID> BerID As Integer)
        ' The result dictionary has a single key, "atvFilters", which holds the user's stored
        ' filter table for this Bereich.
        Dim result As New Dictionary(Of String, Object)
        'Load filter
        Dim Filters As DataTable = LoadFilter(ds, security.CurrentUser.ID, BerID, True)

        ' Every semicolon is removed from Ausfuehrende values before they reach the client. For
        ' example, a stored value ";12;" is returned as "12".
        For Each row In Filters.Rows
            If row("Column") = "Ausfuehrende" Then
                row("Value") = row("Value").ToString.Replace(";", "")
            End If
        Next
        result.Add("atvFilters", Filters)
        Return result
    End Function


    'Methode überprüft für jede Filterspalte, welche Einträge nicht in der Liste vorhanden sind und speichert diese an die Datenbank
    'Dies gibt die Möglichkeit, dass der Client die Listenansicht exportiert und über WebServices den Export zum Client schickt. Des weiteren wird somit
    'erreicht, dass die Filter auch dann Greifen, wenn Listenansicht und Filtereinstellungen nicht deckungsgleich sind.
    <WebFunction("auftrag", securityFuncName:="IsAllowedBereich")>
    Shared Function SaveFiltersWeb(ds As TORTERIODataSource, security As SecurityProviderBase, <SecurableBereichID> BerID As Integer,
                                        ausfuehrende As List(Of String), status As List(Of Integer), jahre As List(Of Integer),
                                        liegIds As List(Of String), kategorien As List(Of String))

        'Load bestehende Filter
        Dim atvFilters As DataTable = LoadFilter(ds, security.CurrentUser.ID, BerID, True)

        'Filterstrings erstellen
        Dim strStatus = ";" & String.Join(";", status) & ";"
        ' Like the status string above, each list is joined with ';' and wrapped in ';'. For
        ' example, status {1, 4} becomes ";1;4;", so Contains(";1;") matches whole entries only
        ' and never the "1" inside "14".
        Dim strJahre = ";" & String.Join(";", jahre) & ";"
        Dim strLiegIds = ";" & String.Join(";", liegIds) & ";"
        Dim strAusfuehrende = ";" & String.Join(";", ausfuehrende) & ";"
        Dim strKategorien = ";" & String.Join(";", kategorien) & ";"

        'überprüfen, welche Filter schon in der DB stehen und welche noch nicht. Filter in die DB speichern, falls noch nicht gespeichert
        If atvFilters?.Rows.Count > 0 Then
            ' A stored filter that is checked but missing from the submitted list for its column
            ' is saved again as unchecked. For example, a checked StatusNum 3 with status {1, 4}
            ' is written back with False.
            For Each row In atvFilters.Rows
                'Status
                If row("Column") = "StatusNum" AndAlso row("Checked") = True AndAlso Not strStatus.Contains(";" & row("Value") & ";") Then
                    SaveFilter(ds, "StatusNum", security.CurrentUser.ID, row("Value"), False, BerID, True)
                End If
                'Jahre
                If row("Column") = "AUFTRAGSNUMMER_JAHR" AndAlso row("Checked") = True AndAlso Not strJahre.Contains(";" & row("Value") & ";") Then
                    SaveFilter(ds, "AUFTRAGSNUMMER_JAHR", security.CurrentUser.ID, row("Value"), False, BerID, True)
                End If
                'STandorte
                If row("Column") = "Standort" AndAlso row("Checked") = True AndAlso Not strLiegIds.Contains(";" & row("Value") & ";") Then
                    SaveFilter(ds, "Standort", security.CurrentUser.ID, row("Value"), False, BerID, True)
                End If
                'Ausführende
                If row("Column") = "Ausfuehrende" AndAlso row("Checked") = True AndAlso Not strAusfuehrende.Contains(";" & row("Value") & ";") Then
                    SaveFilter(ds, "Ausfuehrende", security.CurrentUser.ID, row("Value"), False, BerID, True)
                End If
                'Kategorien
                If row("Column") = "Kategorien" AndAlso row("Checked") = True AndAlso Not strKategorien.Contains(";" & row("Value") & ";") Then
                    SaveFilter(ds, "Kategorien", security.CurrentUser.ID, row("Value"), False, BerID, True)
                End If
            Next
        End If

        ' Every submitted value is then passed to SaveFilter as checked, whether or not a row
        ' already existed for it. With an empty list, nothing is saved as checked, and the loop
        ' above has already unchecked every checked entry of that column.
        For Each stat In status
            SaveFilter(ds, "StatusNum", security.CurrentUser.ID, stat, True, BerID, True)
        Next
        For Each jahr In jahre
            SaveFilter(ds, "AUFTRAGSNUMMER_JAHR", security.CurrentUser.ID, jahr, True, BerID, True)
        Next
        For Each ais In liegIds
            SaveFilter(ds, "Standort", security.CurrentUser.ID, ais, True, BerID, True)
        Next
        For Each aus In ausfuehrende
            SaveFilter(ds, "Ausfuehrende", security.CurrentUser.ID, aus, True, BerID, True)
        Next
        For Each kat In kategorien
            SaveFilter(ds, "Kategorien", security.CurrentUser.ID, kat, True, BerID, True)
        Next
    End Function

    ''' <summary>
    ''' Joins the Bereich's 'Column' assignments with ATV_Columns on AssignedKey = ID and orders
    ''' them by Sort. The SELECT * result carries the fields of both tables, and
    ''' GetBereichColumnsWeb reads DisplayName and ColumnName from it.
    ''' </summary>
    Shared Function GetBereichColumns(ds As TORTERIODataSource, BerID As Integer) As DataTable

        Dim Command As String = "SELECT * FROM ATV_Bereich_Assign as asg" & vbNewLine
        Command &= "INNER JOIN ATV_Columns as col on asg.AssignedKey = col.ID" & vbNewLine
        Command &= "WHERE TypeName='Column' AND AssignedKeyType='ID' AND BereichId=" & BerID & " ORDER BY Sort"

        Dim Result = ds.RunQuery(Command)

        Return Result

    End Function

    ''' <summary>
    ''' Same join, but the TypeName is built as "Sub" &amp; Level &amp; "Column". For example, Level
    ''' "2" selects 'Sub2Column', and the default empty Level selects 'SubColumn'.
    ''' </summary>
    Shared Function GetBereichSubColumns(ds As TORTERIODataSource, BerID As Integer, Optional Level As String = "") As DataTable

        Dim Command As String = "SELECT * FROM ATV_Bereich_Assign as asg" & vbNewLine
        Command &= "INNER JOIN ATV_Columns as col on asg.AssignedKey = col.ID" & vbNewLine
        Command &= "WHERE TypeName=@typename AND AssignedKeyType='ID' AND BereichId=" & BerID & " ORDER BY Sort"

        Dim Result = ds.RunQuery(Command, ds.GetNewParameter("@typename", "Sub" & Level & "Column"))

        Return Result

    End Function

    ''' <summary>
    ''' Position variant of the same join: Level "1" selects 'Position1Column', and an empty Level
    ''' selects 'PositionColumn'.
    ''' </summary>
    Shared Function GetBereichPositionColumns(ds As TORTERIODataSource, BerID As Integer, Optional Level As String = "") As DataTable

        Dim Command As String = "SELECT * FROM ATV_Bereich_Assign as asg" & vbNewLine
        Command &= "INNER JOIN ATV_Columns as col on asg.AssignedKey = col.ID" & vbNewLine
        Command &= "WHERE TypeName=@typename AND AssignedKeyType='ID' AND BereichId=" & BerID & " ORDER BY Sort"

        Dim Result = ds.RunQuery(Command, ds.GetNewParameter("@typename", "Position" & Level & "Column"))

        Return Result

    End Function

    ''' <summary>
    ''' Returns only 'Column' assignments flagged FilterColumn = 1, ordered by FilterSort. A NULL
    ''' DBRoundtrip is returned as 0 through ISNULL.
    ''' </summary>
    Public Shared Function GetBereichColumnsFilter(ds As TORTERIODataSource, BerID As Integer) As DataTable

        Dim Command As String = "SELECT asg.Displayname,col.ColumnName,asg.FilterSort,ISNULL(asg.DBRoundtrip,0) as DBRoundtrip FROM ATV_Bereich_Assign as asg" & vbNewLine
        Command &= "INNER JOIN ATV_Columns as col on asg.AssignedKey = col.ID" & vbNewLine
        Command &= "WHERE TypeName='Column' AND AssignedKeyType='ID' AND BereichId=" & BerID & " AND FilterColumn = 1 ORDER BY FilterSort"

        Dim Result = ds.RunQuery(Command)

        Return Result
    End Function

    ''' <summary>
    ''' The TypeName is 'ValidateColumn' for level 0 and 'SubValidateColumn' plus the level
    ''' otherwise, so level 2 gives 'SubValidateColumn2'. RKV_KEY is matched against ";statusNum;":
    ''' status 5 matches ";3;5;" but not ";15;", and a NULL RKV_KEY applies to every status.
    ''' </summary>
    Public Shared Function GetBereichAssignValidateColumns(ds As TORTERIODataSource, BerID As Integer, subauftragLevel As Integer, statusNum As Integer) As List(Of ValidateableColumn)
        Dim cmd As String = $"SELECT AssignedKey, Displayname FROM ATV_Bereich_Assign as asg{vbNewLine}"
        cmd &= $"WHERE TypeName='{If(subauftragLevel = 0, "ValidateColumn", "SubValidateColumn" & subauftragLevel)}' {vbNewLine}"
        cmd &= $"AND AssignedKeyType = 'Name' AND BereichId = {BerID} AND (RKV_KEY like '%;{statusNum};%' or RKV_KEY is NULL) ORDER BY Sort"

        Dim table As DataTable = ds.RunQuery(cmd)
        If table IsNot Nothing AndAlso table.Rows.Count > 0 Then
            Dim result As New List(Of ValidateableColumn)

            For Each row As DataRow In table.Rows
                'Hier werden die Werte ein Devider gesplittet, die Standart (;) ist
                Dim disp As List(Of String) = row("Displayname").ToString.Split(";")?.ToList

                result.Add(New ValidateableColumn() With {
                           .Name = row("AssignedKey").ToString,
                           .NullValues = disp
                })
            Next

            Return result
        End If
        ' Nothing is returned instead of an empty list when no row matches, so callers have to
        ' test for Nothing.
        Return Nothing
    End Function

    ''' <summary>
    ''' Runs the same ValidateColumn/RKV_KEY selection as GetBereichAssignValidateColumns but
    ''' returns only the AssignedKey names. It also returns Nothing when no row matches.
    ''' </summary>
    Public Shared Function GetBereichAssignValidatePosColumns(ds As TORTERIODataSource, BerID As Integer, subauftragLevel As Integer, statusNum As Integer) As List(Of String)
        Dim cmd As String = $"SELECT * FROM ATV_Bereich_Assign as asg{vbNewLine}"
        cmd &= $"WHERE TypeName='{If(subauftragLevel = 0, "ValidateColumn", "SubValidateColumn" & subauftragLevel)}' {vbNewLine}"
        cmd &= $"AND AssignedKeyType = 'Name' AND BereichId = {BerID} AND (RKV_KEY like '%;{statusNum};%' or RKV_KEY is NULL) ORDER BY Sort"

        Dim table As DataTable = ds.RunQuery(cmd)
        If table IsNot Nothing AndAlso table.Rows.Count > 0 Then
            Dim result As New List(Of String)

            For Each row As DataRow In table.Rows
                result.Add(row("AssignedKey").ToString)
            Next

            Return result
        End If
        Return Nothing
    End Function

    Shared Function DoFilter()
        Return Nothing
    End Function

    ''' <summary>
    ''' Returns one row for each ATV_Bereich with its id, name and a bit named assigned. The bit is
    ''' 1 when the given ID appears as an AssignedKey of that Bereich with the given key type and
    ''' type name. All three values are passed as parameters.
    ''' </summary>
    Shared Function GetAssignmentBereiche(ds As TORTERIODataSource, ID As String, typeName As String, assignedKeyType As String)
        Dim result = ds.RunQuery("SELECT id,
									name,
									cast(CASE 
										WHEN @id IN (
												SELECT AssignedKey
												FROM atv_bereich_assign
												WHERE BereichId = ATV_Bereich.id
													AND AssignedKeyType = @assignedKeyType
													AND TypeName = @typename
												)
											THEN '1'
										ELSE '0'
										END as bit) AS assigned
								FROM ATV_Bereich
								",
                               ds.GetNewParameter("@id", ID),
                               ds.GetNewParameter("@assignedKeyType", assignedKeyType),
                               ds.GetNewParameter("@typename", typeName)
                               )
        Return result
    End Function

    Shared Function GetAssignedColumns(ds As TORTERIODataSource, bereichID As Integer) As DataTable
        ' Lists the Bereich's 'Column' assignments together with all ATV_Columns fields. The
        ' assignment's display name is exposed as BDisplayName. The LEFT JOIN combined with col.ID
        ' IS NOT NULL drops assignments that have no matching column. CopyExclude is 1 when the
        ' same key also has a 'CopyExclude' assignment with key type 'ID' in this Bereich.
        Dim command = "SELECT col.*, bas.ID AS asID, bas.BereichId, bas.Displayname AS BDisplayName, bas.FilterColumn, bas.Sort, bas.FilterSort, (
							SELECT CAST(CASE 
										WHEN EXISTS (
												SELECT *
												FROM ATV_Bereich_Assign
												WHERE AssignedKey = bas.AssignedKey
													AND BereichId = @bereichid
													AND TypeName = 'CopyExclude'
													AND AssignedKeyType = 'ID'
												)
											THEN 1
										ELSE 0
										END AS BIT)
							) AS CopyExclude
					FROM ATV_Bereich_Assign AS bas
					LEFT JOIN ATV_Columns AS col ON bas.AssignedKey = col.ID
					WHERE col.ID IS NOT NULL
						AND bas.BereichId = @bereichid
						AND bas.TypeName = @typename
					ORDER BY bas.Sort"

        Dim result = ds.RunQuery(command, ds.GetNewParameter("@bereichid", bereichID), ds.GetNewParameter("@typename", "Column"))
        Return result
    End Function

    ''' <summary>
    ''' Returns every assignment row of the given TypeName for the Bereich, unfiltered and unsorted.
    ''' The caller interprets the columns.
    ''' </summary>
    Shared Function GetSetDefaultValues(ds As TORTERIODataSource, TypeName As String, BerID As Integer) As DataTable
        Dim Command As String = "select * from ATV_Bereich_Assign where TypeName = @typename and BereichId = " & BerID
        Dim Result = ds.RunQuery(Command, ds.GetNewParameter("@typename", TypeName))
        Return Result
    End Function

#End Region

#Region "Filter"

    ''' <summary>
    ''' Returns the Bereich's filter text, or an empty string when GetValue finds no row.
    ''' </summary>
    Shared Function GetBereichFilter(ds As TORTERIODataSource, BerID As Integer) As String

        Dim Filter = ds.GetValue("SELECT Filter FROM ATV_Bereich_Filter WHERE BereichId=" & BerID)

        If Filter Is Nothing Then
            Return String.Empty
        Else
            Return Filter
        End If

    End Function

#End Region

#Region "Status"

    ''' <summary>
    ''' Returns all statuses, with no filter.
    ''' </summary>
    Shared Function GetStatus(ds As TORTERIODataSource) As DataTable
        Return ds.RunQuery("SELECT * FROM ATV_Status")

    End Function

    ''' <summary>
    ''' A status counts as open only when all three closed flags are 0. Because of SQL NULL
    ''' comparison, a row with a NULL flag matches neither this query nor GetAbgeschlosseneStatus.
    ''' </summary>
    Shared Function GetNotAbgeschlosseneStatus(ds As TORTERIODataSource) As DataTable
        Dim cmd As String = "select * from atv_status where ClosedState = 0 and IsClosedTechnically = 0 and IsClosedBusiness = 0"
        Return ds.RunQuery(cmd)
    End Function

    ''' <summary>
    ''' A status counts as closed when any of the three flags is 1.
    ''' </summary>
    Shared Function GetAbgeschlosseneStatus(ds As TORTERIODataSource) As DataTable
        Dim cmd As String = "select * from atv_status where ClosedState = 1 or IsClosedTechnically = 1 or IsClosedBusiness = 1"
        Return ds.RunQuery(cmd)
    End Function

    <WebFunction("auftrag")>
    Shared Function GetStatusseForAuftrag(ds As TORTERIODataSource, auftragId As Integer) As DataTable
        ' GetBereichFromAuftrag is given -1 as its fallback, so any value above -1 means a Bereich
        ' was found. The statuses then come from the GetStatus overload that takes the Bereich ID;
        ' otherwise Nothing is returned.
        Dim bereichId = GetBereichFromAuftrag(ds, auftragId, -1, Nothing)
        If bereichId > -1 Then
            Return GetStatus(ds, bereichId, False)
        End If
        Return Nothing
    End Function

#End Region

End Class
