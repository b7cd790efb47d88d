' Stores, reads and changes version records in T_FM_VERSION, together with the data rows tied to
' them and the relations between versions in T_FM_VERSION_RELATION. Each version belongs to an
' area (Ber_ID) and to a position key (RKV_ID). Most methods record the connection state before
' opening and close the connection only if it was not already open, so a caller that holds an open
' connection keeps it. CopyVersion reads the source rows, begins a transaction, creates each copy
' through NewVersion and then duplicates the area's dependent rows. DeleteVersion and
' RestoreVersion set and clear InactiveDate instead of removing rows. AddVersionRelation walks the
' relation graph through CheckVersionIntegrity before it inserts anything.
Imports TORTERIO.XMLStructure
Imports System.Data.Common
Imports System.Globalization
Imports TORTERIO.BLL.WebApiBase

''' <summary>
''' All members are Shared and take the data source as an argument, so the class holds no state of
''' its own apart from the Static table inside CheckVersionIntegrity.
''' </summary>
Public Class FMVersionLayer
    ''' <summary>
    ''' Values match the BER_ID column. GetBerIdFromVersionID casts the stored integer to this enum,
    ''' and CopyVersion and VersionContainsData branch on it. A stored value outside 1–6, or the 0
    ''' produced when no row is found, still casts but matches no Case.
    ''' </summary>
    Public Enum FMVersionRangesEnum
        Grobbelegung = 1
        Detailbelegung = 2
        Flaechenmanagement = 3
        Kostenstellenmanagement = 4
        Reinigungsmanagement = 5
        Parkplatzmanagement = 6
    End Enum
    ''' <summary>
    ''' CheckVersionIntegrity yields OK or Recursive. AddVersionRelation adds InternalError when the
    ''' insert fails.
    ''' </summary>
    Public Enum VersionRelationErrorEnum
        OK = 0
        Recursive = 1
        Broken = 2
        InternalError = 3
    End Enum
    ''' <summary>
    ''' An empty filter makes the overload below return every area row.
    ''' </summary>
    Public Shared Function GetVersionRanges(ds As TORTERIODataSource) As DataTable
        Return GetVersionRanges(ds, String.Empty)
    End Function
    Private Shared Function BuildIdListParameters(ds As TORTERIODataSource, ids As String, prefix As String, sqlParams As List(Of DbParameter)) As String
        Dim names As New List(Of String)
        For Each part As String In ids.Split(","c)
            Dim value As String = part.Trim()
            If value = String.Empty Then Continue For
            ' The number comes from the shared list's current count, not from a local index. Two
            ' calls on the same list, as in GetVersionRealtionsDestinations, therefore never
            ' produce the same parameter name.
            Dim name As String = prefix & sqlParams.Count.ToString(CultureInfo.InvariantCulture)
            sqlParams.Add(ds.GetNewParameter(name, Integer.Parse(value, NumberStyles.Integer, CultureInfo.InvariantCulture)))
            names.Add("@" & name)
        Next
        Return String.Join(",", names)
    End Function
    ''' <summary>
    ''' BerIds is a comma list of area IDs, and an empty string returns all areas. Any exception,
    ''' including a parse error in the list, is caught, and Nothing is returned.
    ''' </summary>
    Public Shared Function GetVersionRanges(ds As TORTERIODataSource, BerIds As String) As DataTable
        Dim dt As DataTable = Nothing
        Dim CurrentState As ConnectionState
        Try
            ' The state is captured before opening so that the Finally block closes only a
            ' connection this method opened itself.
            CurrentState = ds.Connection.State
            ds.OpenConnection()
            If BerIds = String.Empty Then
                dt = ds.RunQuery("SELECT * FROM T_FM_VERSION_BEREICH")
            Else
                Dim sqlParams As New List(Of DbParameter)
                Dim inList As String = BuildIdListParameters(ds, BerIds, "berid", sqlParams)
                dt = ds.RunQuery("SELECT * FROM T_FM_VERSION_BEREICH WHERE ID IN(" & inList & ")", sqlParams.ToArray())
            End If
        Catch ex As Exception
        Finally
            If CurrentState <> ConnectionState.Open Then
                ds.CloseConnection()
            End If
        End Try
        Return dt
    End Function
    ''' <summary>
    ''' Returns every version of one area ordered by version number, deleted ones included, or
    ''' Nothing on error.
    ''' </summary>
    Public Shared Function GetVersionsByBerId(ds As TORTERIODataSource, BerId As Integer) As DataTable
        Dim dt As DataTable = Nothing
        Dim currentstate As ConnectionState
        Try
            currentstate = ds.Connection.State
            ds.OpenConnection()
            dt = ds.RunQuery("SELECT * FROM T_FM_VERSION WHERE Ber_ID=" & BerId & " ORDER BY [VERSION]")
        Catch ex As Exception
        Finally
            If currentstate <> ConnectionState.Open Then
                ds.CloseConnection()
            End If
        End Try
        Return dt
    End Function
    Public Shared Function GetVersionsRKVIds(ds As TORTERIODataSource, BerId As Integer) As DataTable
        'sqlVersionRKVIDs
        Dim dt As DataTable = Nothing
        Dim currentstate As ConnectionState
        Try
            currentstate = ds.Connection.State
            ds.OpenConnection()
            ' The resource query text gets the area number substituted textually for "@berid"; it
            ' is not sent as a parameter.
            dt = ds.RunQuery(My.Resources.sqlVersionRKVIDs.Replace("@berid", BerId))
        Catch ex As Exception
        Finally
            If currentstate <> ConnectionState.Open Then
                ds.CloseConnection()
            End If
        End Try
        Return dt
    End Function
    ''' <summary>
    ''' The attribute publishes the method under "version" as a Post request. It matches by prefix:
    ''' Left(RKV_ID, len(RKVId)) = RKVId. For example, RKVId "ABC123" matches "ABC123" and
    ''' "ABC12345". It adds versionstext with a "(Bestand)" suffix and an inactive 0/1 flag. Errors
    ''' are logged and Nothing is returned, including the NullReferenceException from RKVId.Length
    ''' when RKVId is Nothing.
    ''' </summary>
    <WebFunction("version", requestType:=WebFunction.RequestTypes.Post)>
    Public Shared Function GetVersionsByBerIdAndRKVId(ds As TORTERIODataSource, BerId As Integer, RKVId As String, Optional GetDeletedVersions As Boolean = False) As DataTable
        Dim dt As DataTable = Nothing
        Dim currentstate As ConnectionState
        Try
            currentstate = ds.Connection.State
            ds.OpenConnection()
            Dim sql As String = "
				SELECT *,
				case when Bestand = 1 then Name + '(Bestand)' else name end as versionstext,
				case when [InactiveDate] is NULL then 0 else 1 end [inactive] 
				From T_FM_VERSION 
				 Where Ber_ID = @berid And Left(RKV_ID, @length) = @rkvid"
            ' Deleted versions are those whose InactiveDate was set by DeleteVersion. They are
            ' hidden unless the caller asks for them.
            If Not GetDeletedVersions Then
                sql &= " and InactiveDate is null "
            End If

            ' The ORDER BY is appended last so it follows the optional InactiveDate filter.
            sql &= " ORDER BY [VERSION]"

            Dim sqlParams As DbParameter() = {
                ds.GetNewParameter("berid", BerId),
                ds.GetNewParameter("length", RKVId.Length),
                ds.GetNewParameter("rkvid", RKVId)
            }
            dt = ds.RunQuery(sql, sqlParams)
        Catch ex As Exception
            LogHandler.LogError(GetType(FMVersionLayer), $"Fehler beim Laden der Versionen: {ex}")
        Finally
            If currentstate <> ConnectionState.Open Then
                ds.CloseConnection()
            End If
        End Try
        Return dt
    End Function
    ''' <summary>
    ''' Wraps GetVersionsByBerIdAndRKVId and turns each row into an FMVersion, passing columns by
    ''' position. The computed versionstext and inactive columns and InactiveDate are not passed on.
    ''' </summary>
    <WebFunction("version", requestType:=WebFunction.RequestTypes.Post)>
    Public Shared Function GetVersionsAsFMVersion(ds As TORTERIODataSource, BerId As Integer, RKVId As String, Optional GetDeletedVersions As Boolean = False) As List(Of FMVersion)
        Dim data As DataTable = GetVersionsByBerIdAndRKVId(ds, BerId, RKVId, GetDeletedVersions)
        Dim result As New List(Of FMVersion)

        For Each version In data.Rows
            result.Add(New FMVersion(version("ID"), version("Version"), version("Name"), version("Beschreibung"), version("BER_ID"), version("RKV_ID"), version("RKV_Len"), version("Bestand"), version("CRUID"), version("CRDAT"), version("CHUID"), version("CHDAT")))
        Next

        Return result
    End Function
    ''' <summary>
    ''' Returns the versions under a position prefix whose Bestand is nonzero. This covers both the
    ''' -1 that NewVersion writes for a first version and the 1 that BestandVersion writes. Single
    ''' quotes in RKVId are doubled before it is placed in the literal, and any error yields
    ''' Nothing.
    ''' </summary>
    Public Shared Function GetVersionBestandByBerIdAndRKVId(ds As TORTERIODataSource, BerId As Integer, RKVId As String) As DataTable
        Dim dt As DataTable = Nothing
        Dim currentstate As ConnectionState
        Dim sql As String
        Try
            currentstate = ds.Connection.State
            ds.OpenConnection()
            sql = "SELECT *, case when Bestand = 1 then Name + '(Bestand)' else name end as versionstext" & vbNewLine
            sql &= " FROM T_FM_VERSION WHERE Ber_ID=" & BerId & " AND Left(RKV_ID," & RKVId.Length & ") ='" & Replace(RKVId, "'", "''") & "'" & vbNewLine
            sql &= "and bestand <> 0" & vbNewLine
            sql &= "ORDER BY [VERSION]"
            dt = ds.RunQuery(sql)
        Catch ex As Exception
        Finally
            If currentstate <> ConnectionState.Open Then
                ds.CloseConnection()
            End If
        End Try
        Return dt
    End Function

    ''' <summary>
    ''' Returns one row per active (Version, Name, Bestand, first six characters of RKV_ID) group in
    ''' one area whose six-character prefix equals liegid. Three correlated subqueries build comma
    ''' lists of the group's IDs, its RKV_IDs and "RKV_ID__id" pairs. Example: two rows with IDs 5
    ''' and 8 give VERSION_IDS "5,8". Unlike the other readers, it does not capture or restore the
    ''' connection state.
    ''' </summary>
    Public Shared Function GetCombinedVersionsByLieg(ds As TORTERIODataSource, BerId As Integer, liegid As String) As DataTable
        Dim combiVersion As DataTable = Nothing

        ' Each FOR XML PATH('') subquery yields ",a,b", and STUFF(…, 1, 1, '') removes that first
        ' comma.
        Dim sql As String = "select [Version],[Name],Bestand,left(v.rkv_id,6) as LIEG_ID,
STUFF(( SELECT ',' + lower(vsub.ID) AS [text()]
		FROM T_FM_VERSION vsub
		WHERE
		vsub.BER_ID=@berid and vsub.[name]=v.[name] and vsub.[Version]=v.[Version] and vsub.Bestand=v.Bestand and left(vsub.rkv_id,6)=left(v.rkv_id,6)
		FOR XML PATH('')
		), 1, 1, '' ) AS [VERSION_IDS],
STUFF(( SELECT ',' + vsub.RKV_ID AS [text()]
		FROM T_FM_VERSION vsub
		WHERE
		vsub.BER_ID=@berid and vsub.[name]=v.[name] and vsub.[Version]=v.[Version] and vsub.Bestand=v.Bestand and left(vsub.rkv_id,6)=left(v.rkv_id,6)
		FOR XML PATH('')
		), 1, 1, '' ) AS [RKV_IDS],
STUFF(( SELECT ',' + vsub.RKV_ID + '__' + lower(vsub.ID) AS [text()]
		FROM T_FM_VERSION vsub
		WHERE
		vsub.BER_ID=@berid and vsub.[name]=v.[name] and vsub.[Version]=v.[Version] and vsub.Bestand=v.Bestand and left(vsub.rkv_id,6)=left(v.rkv_id,6)
		FOR XML PATH('')
		), 1, 1, '' ) AS [VERSION_RKV_IDS]

from T_FM_VERSION v
where v.BER_ID=@berid and left(v.rkv_id,6) = @liegid
and v.InactiveDate is Null
group by [Version],[Name],Bestand,left(v.rkv_id,6)
order by v.[NAME]
"

        combiVersion = ds.RunQuery(sql, {
            ds.GetNewParameter("@berid", BerId),
            ds.GetNewParameter("@liegid", liegid)
        })
        Return combiVersion
    End Function
    ''' <summary>
    ''' Reads BER_ID and casts it to the enum. Exceptions propagate to the caller.
    ''' </summary>
    Public Shared Function GetBerIdFromVersionID(ds As TORTERIODataSource, ID As Integer) As FMVersionRangesEnum
        Try
            Dim sql As String = "SELECT BER_ID FROM T_FM_VERSION WHERE ID=" & ID
            Dim ret As Integer = CInt(ds.GetValue(sql))
            Return CType(ret, FMVersionRangesEnum)
        Catch ex As Exception
            Throw ex
        End Try
    End Function
    ''' <summary>
    ''' Overwrites the caller's command text and runs on the caller's command, so the connection
    ''' must already be open. DeleteVersion, BestandVersion and VersionContainsData set new text
    ''' after this call. When no row exists, ExecuteScalar gives Nothing, CInt turns that into 0,
    ''' and 0 is not a defined enum member.
    ''' </summary>
    Public Shared Function GetBerIdFromVersionID(Cmd As DbCommand, ID As Integer) As FMVersionRangesEnum
        Cmd.CommandText = "SELECT BER_ID FROM T_FM_VERSION WHERE ID=" & ID
        Dim ret As Integer = CInt(Cmd.ExecuteScalar)
        Return CType(ret, FMVersionRangesEnum)
    End Function
    ''' <summary>
    ''' Builds a display string from the versions named in a comma list of IDs. A Bestand version
    ''' gets " (Bestand), " appended after its name. Example: rows "A" (Bestand) then "B" give "A
    ''' (Bestand), B". Any error is shown through LogHandler and produces an empty string.
    ''' </summary>
    Public Shared Function GetVersionsVersionID(ds As TORTERIODataSource, VersionID As String) As String
        Dim result As String
        Try
            Dim sql As String
            Dim dtr As DataTable

            Dim sqlParams As New List(Of DbParameter)
            sql = "select * from t_fm_version where id in (" & BuildIdListParameters(ds, VersionID, "versid", sqlParams) & ")"

            dtr = ds.RunQuery(sql, sqlParams.ToArray())
            result = ""
            If dtr.Rows.Count > 0 Then
                For Each dtro As DataRow In dtr.Rows
                    result &= dtro("name")
                    ' The column value is converted to Boolean, so any nonzero value counts as
                    ' Bestand.
                    If dtro("bestand") Then
                        result &= " (Bestand), "
                    End If
                Next

            End If
        Catch ex As Exception
            LogHandler.ShowError(GetType(FMVersionLayer), "Fehler beim Auslesen " & ex.Message, ex)
            result = ""
        End Try
        Return result
    End Function

    ''' <summary>
    ''' The next number is Max(Version)+1 among rows with the same Ber_ID and exact RKV_ID. Example:
    ''' existing versions 1 and 2 give 3 with Bestand 0. When none exist, Max returns NULL, the
    ''' number becomes 1 and Bestand -1. After the insert, the new ID is read back by Ber_ID, RKV_ID
    ''' and Version. -1 is returned if that read gives DBNull.
    ''' </summary>
    Public Shared Function NewVersion(ds As TORTERIODataSource, BerID As Integer, Name As String, Desc As String, RKV_ID As String, UID As Integer, parentId As Int32?, refId As Int32?) As Integer
        Dim sql As Object
        Dim maxId As Object
        Dim a_nullVersion As Boolean = False

        ' Text values are placed in literals with single quotes doubled, here and in the INSERT
        ' below.
        sql = "SELECT Max(Version) + 1 FROM T_FM_VERSION WHERE Ber_ID=" & BerID & " AND RKV_ID='" & Replace(RKV_ID, "'", "''") & "'"
        maxId = CType(ds.GetValue(sql), Object)
        If IsDBNull(maxId) Then
            maxId = 1
            a_nullVersion = True
        End If

        sql = "INSERT INTO T_FM_VERSION (Version,Name,Beschreibung,BER_ID,RKV_ID,RKV_Len,Bestand,CRUID,CRDAT,CHUID,CHDAT,PARENT_ID,REF_ID) VALUES ("
        ' The first version of a position is written with Bestand -1 and every later one with 0.
        sql &= maxId & ",'" & Replace(Name, "'", "''") & "','" & Replace(Desc, "'", "''") & "'," & BerID & ",'" & Replace(RKV_ID, "'", "''") & "'," & RKV_ID.Length & "," &
               IIf(a_nullVersion, -1, 0) & "," & UID & ",GetDate()," & UID & ",GetDate(),"
        ' Nullable IDs are written as their number or as a literal NULL.
        sql &= (If(parentId.HasValue, parentId.ToString(), "NULL") + "," + If(refId.HasValue, refId.ToString(), "NULL"))
        sql &= ")"
        ds.ExcecuteNonQuery(sql)
        ' The inserted row is found again through the version number computed above.
        sql = "SELECT ID FROM T_FM_VERSION WHERE Ber_ID=" & BerID & " AND RKV_ID='" & Replace(RKV_ID, "'", "''") & "' AND Version=" & maxId
        Dim newId As Object = CType(ds.GetValue(sql), Object)
        ' Without a refId, the row's REF_ID points to itself, making it the head of a group.
        ' CopyVersion passes this first ID on as refId for the remaining copies, and
        ' CopyAllVersions then finds siblings through the shared REF_ID.
        If Not refId.HasValue Then
            sql = "UPDATE T_FM_VERSION SET REF_ID=" + newId.ToString() + " WHERE ID=" + newId.ToString()
            ds.ExcecuteNonQuery(sql)
        End If
        If IsDBNull(newId) Then
            Return -1
        Else
            Return CInt(newId)
        End If
    End Function

    ''' <summary>
    ''' Uses the same numbering as NewVersion but writes through InsertUpateManager parameters. The
    ''' stored name gets the number appended: "Plan" with number 3 becomes "Plan 3". Bestand is True
    ''' only for a first version, and PARENT_ID and REF_ID are not set. On error the problem is
    ''' shown through LogHandler and the function ends without a Return, giving the Integer default
    ''' 0.
    ''' </summary>
    Public Shared Function NewVersionMitInsertUpdateManager(ds As TORTERIODataSource, BerID As Integer, Name As String, Desc As String, RKV_ID As String, UID As Integer) As Integer
        Try
            Dim sql As String = ""
            Dim maxId As Integer
            Dim aq_nullVersion As Boolean = False

            sql = "SELECT Max(Version) + 1 as maxid FROM T_FM_VERSION WHERE Ber_ID=" & BerID & " AND RKV_ID='" & Replace(RKV_ID, "'", "''") & "'"
            Dim row As DataRow = ds.GetFirstRow(sql)
            ' Both a missing row and a NULL maximum are treated as "no version yet".
            If row Is Nothing OrElse IsDBNull(row("maxid")) Then
                maxId = 1
                aq_nullVersion = True
            Else
                maxId = row("maxid")
                aq_nullVersion = False
            End If
            Dim imgr As New InsertUpateManager(ds, "T_fm_version")

            imgr.AddDataParameter("Version", maxId)
            imgr.AddDataParameter("Name", Name & " " & maxId)
            imgr.AddDataParameter("Beschreibung", Desc)
            imgr.AddDataParameter("BER_ID", BerID)
            imgr.AddDataParameter("RKV_ID", RKV_ID)
            imgr.AddDataParameter("RKV_Len", RKV_ID.Length)
            imgr.AddDataParameter("Bestand", aq_nullVersion)
            imgr.AddDataParameter("CRUID", UID)
            imgr.AddDataParameter("CRDAT", Now)
            imgr.AddDataParameter("CHUID", UID)
            imgr.AddDataParameter("CHDAT", Now)

            imgr.PerformInsert()

            sql = "SELECT ID FROM T_FM_VERSION WHERE Ber_ID=" & BerID & " AND RKV_ID='" & Replace(RKV_ID, "'", "''") & "' AND Version=" & maxId
            Dim newId As Integer = ds.GetFirstRow(sql)("id")

            Return newId
        Catch ex As Exception
            LogHandler.ShowError(GetType(FMVersionLayer), "Fehler beim Anlegen einer neuen Version " & ex.Message, ex)
        End Try
    End Function

    ''' <summary>
    ''' Clears InactiveDate for this one ID only. Unlike DeleteVersion, it does not look at REF_ID
    ''' siblings.
    ''' </summary>
    Public Shared Sub RestoreVersion(ds As TORTERIODataSource, VersionID As Integer, UID As Integer)
        Dim imgr As New InsertUpateManager(ds, "T_FM_VERSION")

        imgr.AddDataParameter("InactiveDate", Nothing)
        imgr.AddCHParameters(UID)

        imgr.AddWhereParameter("ID", VersionID)

        imgr.PerformUpdate()
    End Sub

    ''' <summary>
    ''' Marks versions as deleted by setting InactiveDate to Now. When the property
    ''' "RKVView.Version.CopyAllVersions" is True, every row sharing the version's REF_ID is marked;
    ''' otherwise only the given ID is. Errors close a connection this method opened and are
    ''' rethrown.
    ''' </summary>
    Public Shared Sub DeleteVersion(ds As TORTERIODataSource, VersionID As Integer, UID As Integer)
        Dim CurrentState As ConnectionState
        Try

            Dim CopyAllVersions As Boolean = PropertyService.Get(Of Boolean)("RKVView.Version.CopyAllVersions", False)

            Dim dt As DataTable = Nothing
            If CopyAllVersions Then
                ' The subquery finds the version's REF_ID, and the outer query returns all rows of
                ' that group.
                dt = ds.RunQuery("select ID,RKV_ID from T_FM_VERSION where REF_ID=(select REF_ID from T_FM_VERSION where id=" & VersionID & ")")
            Else
                dt = ds.RunQuery("select ID,RKV_ID from T_FM_VERSION where ID=" & VersionID)
            End If

            ' The state is captured after the lookup above, so it reflects what RunQuery left
            ' behind.
            CurrentState = ds.Connection.State

            ds.OpenConnection()
            Dim cmd As DbCommand = ds.Connection.CreateCommand
            Using cmd
                ' Reading BER_ID reuses cmd and raises an error early if the version cannot be
                ' read.
                Dim BerID As Integer = CInt(GetBerIdFromVersionID(cmd, VersionID))
                For Each dr As DataRow In dt.Rows
                    Dim strRKVId As String = dr("RKV_ID").ToString()
                    Dim intVersID As Integer = CInt(dr("ID"))

                    Dim imgr As New InsertUpateManager(ds, "T_FM_VERSION")

                    imgr.AddDataParameter("InactiveDate", Now)
                    imgr.AddCHParameters(UID)

                    imgr.AddWhereParameter("ID", intVersID)
                    imgr.PerformUpdate()

                Next
            End Using
        Catch ex As Exception
            If CurrentState <> ConnectionState.Open Then
                ds.CloseConnection()
            End If
            Throw ex
        End Try
    End Sub

    ''' <summary>
    ''' Walks the relation graph outward from RootVersId, depth first, and returns Recursive if any
    ''' version is reached twice or the walk goes past 10 levels in either direction. Positive
    ''' depths follow destinations and negative depths follow sources. Example: for
    ''' AddVersionRelation(5→9), the table starts as {9}. If 9 is already a destination of 5, or 9
    ''' is a source of 5 (so 5→9 would close a loop), Recursive is returned. A version reached along
    ''' two separate paths also counts as a repeat.
    ''' </summary>
    Private Shared Function CheckVersionIntegrity(ds As TORTERIODataSource, RootVersId As Integer, CheckVersID As Integer, Depth As Integer) As VersionRelationErrorEnum
        ' Static keeps this table between calls. It is reset only when a top-level call arrives
        ' with Depth 0, so recursive calls share one visited set.
        Static CheckRecursionRelations As Hashtable = Nothing
        If Depth = 0 Then
            CheckRecursionRelations = New Hashtable
            CheckRecursionRelations.Add(CheckVersID, Nothing)
        End If
        ' The depth limit of 10 applies in both the forward and backward directions.
        If Depth > 10 OrElse Depth < -10 Then
            Return VersionRelationErrorEnum.Recursive
        End If
        ' Only Depth 0 and forward calls follow destinations. Recursion passes Depth+1 with
        ' CheckVersID 0, so the table is not reset.
        If Depth >= 0 Then

            Dim dt As DataTable = GetVersionRealtionsDestinations(ds, RootVersId)
            If dt IsNot Nothing Then
                For Each dr As DataRow In dt.Rows
                    Dim intCheckId As Integer = CInt(dr("DEST_VERS_ID"))
                    If Not CheckRecursionRelations.ContainsKey(intCheckId) Then
                        CheckRecursionRelations.Add(intCheckId, Nothing)
                        ' The first non-OK result stops the walk and is passed straight up.
                        Dim RetVal As VersionRelationErrorEnum = CheckVersionIntegrity(ds, intCheckId, 0, Depth + 1)
                        If RetVal <> VersionRelationErrorEnum.OK Then
                            Return RetVal
                        End If
                    Else
                        Return VersionRelationErrorEnum.Recursive
                    End If
                Next
            End If
        End If
        ' Depth 0 also walks sources. Recursion with Depth-1 keeps those branches going backward
        ' only.
        If Depth <= 0 Then

            Dim dt As DataTable = GetVersionRelationsSources(ds, RootVersId)
            If dt IsNot Nothing Then
                For Each dr As DataRow In dt.Rows
                    Dim intCheckId As Integer = CInt(dr("SRC_VERS_ID"))
                    If Not CheckRecursionRelations.ContainsKey(intCheckId) Then
                        CheckRecursionRelations.Add(intCheckId, Nothing)
                        Dim RetVal As VersionRelationErrorEnum = CheckVersionIntegrity(ds, intCheckId, 0, Depth - 1)
                        If RetVal <> VersionRelationErrorEnum.OK Then
                            Return RetVal
                        End If
                    Else
                        Return VersionRelationErrorEnum.Recursive
                    End If
                Next
            End If
        End If
        Return VersionRelationErrorEnum.OK
    End Function
    ''' <summary>
    ''' Copies a version, or with CopyAllVersions every REF_ID sibling, inside one transaction. For
    ''' each source row, NewVersion creates the copy with PARENT_ID set to the source, and then the
    ''' area's dependent rows are duplicated under the new ID with UID and GetDate as audit values.
    ''' Any exception rolls the transaction back and is not rethrown.
    ''' </summary>
    Public Shared Function CopyVersion(ds As TORTERIODataSource, SrcID As Integer, Name As String, Desc As String, UID As Integer) As Integer
        Dim trans As System.Data.Common.DbTransaction = Nothing
        Try
            ' The same property as in DeleteVersion decides whether a single row or the whole
            ' REF_ID group is copied.
            Dim CopyAllVersions As Boolean = PropertyService.Get(Of Boolean)("RKVView.Version.CopyAllVersions", False)

            Dim dt As DataTable = Nothing
            If CopyAllVersions Then
                dt = ds.RunQuery("select ID,RKV_ID from T_FM_VERSION where REF_ID=(select REF_ID from T_FM_VERSION where id=" & SrcID & ")")
            Else
                dt = ds.RunQuery("select ID,RKV_ID from T_FM_VERSION where ID=" & SrcID)
            End If

            ' The source rows are read before the transaction starts. All inserts below run after
            ' it.
            trans = ds.BeginTransaction()

            ' The area of SrcID is used for every row in dt.
            Dim BerID As FMVersionRangesEnum = GetBerIdFromVersionID(ds, SrcID)
            Dim strsql As String = ""
            ' Only the first copy gets no refId and becomes its own REF_ID. The rest receive that
            ' first ID. Example: siblings 10 and 11 become 20 (REF_ID 20) and 21 (REF_ID 20).
            Dim refId As Int32? = Nothing
            For Each dr As DataRow In dt.Rows
                Dim strRKVId As String = dr("RKV_ID").ToString()
                Dim intVersID As Integer = CInt(dr("ID"))

                Dim newId As Int32 = NewVersion(ds, BerID, Name, Desc, strRKVId, UID, intVersID, refId)
                If newId > 0 Then
                    If Not refId.HasValue Then
                        refId = newId
                    End If

                    Select Case BerID
                        Case FMVersionRangesEnum.Detailbelegung
                            strsql = "INSERT INTO T_FM_BELEGPERS (Version_ID,ABT_ID,PNR,DVERNR,IDENT,APFREI,UABTEILUNG,FUNKTION,BEMERKUNG,RAUMNR,DESK,FNAM,VNAM,"
                            strsql &= "IPA_PNR,IPA_DVERNR,IPA_DSTNRK,IPA_DSTNRZK,RKV_ID,RKV_LEN,CRUID,CRDAT,CHUID,CHDAT) "
                            strsql &= "SELECT " & newId & " AS Version_ID,ABT_ID,PNR,DVERNR,IDENT,APFREI,UABTEILUNG,FUNKTION,BEMERKUNG,RAUMNR,DESK,FNAM,VNAM,"
                            strsql &= "IPA_PNR,IPA_DVERNR,IPA_DSTNRK,IPA_DSTNRZK,RKV_ID,RKV_LEN," & UID & " AS CRUID,GetDate()," & UID & " AS CHUID,GetDate() FROM T_FM_BELEGPERS WHERE VERSION_ID= " & intVersID
                            ds.ExcecuteNonQuery(strsql)

                            strsql = "INSERT INTO T_FM_BELEGPERS_RAUM (Version_ID,RaumNR,Raumtyp,RKV_ID,CRUID,CRDAT,CHUID,CHDAT) "
                            strsql &= "Select " & newId & " As Version_ID,RaumNr,Raumtyp,RKV_ID," & UID & " As CRUID,GetDate()," & UID & " As CHUID,GetDate() FROM T_FM_BELEGPERS_RAUM WHERE Version_ID=" & intVersID
                            ds.ExcecuteNonQuery(strsql)

                            ' Position rows for the version are copied by FMBelegungLayer through
                            ' the same data source.
                            FMBelegungLayer.CopyAPPositionVersion(ds, intVersID, newId)

                            'Klappenbelegung
                            Try
                                ' A failure in this insert is logged and swallowed, so the copy
                                ' continues without these rows.
                                strsql = "insert into T_FM_BELEG_APKLAPPEN_ZUWEISUNG (rkv_id,klappe,version_id,cruid,crdat,chuid,chdat) "
                                strsql &= " Select rkv_id,klappe," & newId & " As version_id," & UID & " As CRUID,GetDate()," & UID & " As CHUID,GetDate() from T_FM_BELEG_APKLAPPEN_ZUWEISUNG where version_id=" & intVersID

                                ds.ExcecuteNonQuery(strsql)

                            Catch ex As Exception
                                LogHandler.LogError(GetType(FMVersionLayer), "Fehler" & ex.Message.ToString, ex)
                            End Try

                            ' This table names its version column VersionID, not Version_ID.
                            strsql = "INSERT INTO T_FM_BELEGPERS_AP (VersionID,AP_RKV_ID,Raumnummer,Tischnummer) "
                            strsql &= "SELECT " & newId & " AS Version_ID,AP_RKV_ID,Raumnummer,Tischnummer FROM T_FM_BELEGPERS_AP WHERE VERSIONID= " & intVersID
                            ds.ExcecuteNonQuery(strsql)

                        ' Both areas store their data in T_FM_BELEGFLAECHE and t_fm_flman_zusatz,
                        ' so they share the same copy steps.
                        Case FMVersionRangesEnum.Grobbelegung, FMVersionRangesEnum.Flaechenmanagement
                            strsql = "INSERT INTO T_FM_BELEGFLAECHE (RKV_ID,GEWERK_ID,BER_ID,BELEG_ID,VERS_ID,CRUID,CRDAT,CHUID,CHDAT) "
                            strsql &= "Select RKV_ID,GEWERK_ID,BER_ID,BELEG_ID," & newId & " As VERS_ID," & UID & " As CRUID,GetDate()," & UID & " As CHUID,GetDate() FROM T_FM_BELEGFLAECHE WHERE VERS_ID=" & intVersID
                            ds.ExcecuteNonQuery(strsql)

                            ' Only the CHUID and CHDAT audit columns are filled for this table.
                            strsql = "insert into t_fm_flman_zusatz (rkv_id,bttext,vermietet,vermietet_kommentar,chuid,chdat,versionid) " & vbNewLine
                            strsql &= " Select rkv_id,bttext,vermietet,vermietet_kommentar," & UID & ",getdate()," & newId & " from t_fm_flman_zusatz where versionid=" & intVersID
                            ds.ExcecuteNonQuery(strsql)

                        Case FMVersionRangesEnum.Kostenstellenmanagement
                            strsql = "INSERT INTO T_FM_BELEGKOSTEN (VERS_ID,RKV_ID,GEWERK_ID,KOSTEN_ID,PROZENT,CRUID,CRDAT,CHUID,CHDAT) "
                            strsql &= "Select " & newId & ",RKV_ID,GEWERK_ID,KOSTEN_ID,PROZENT," & UID & " As CRUID,GetDate()," & UID & " As CHUID,GetDate() FROM T_FM_BELEGKOSTEN WHERE T_FM_BELEGKOSTEN.VERS_ID=" & intVersID
                            ds.ExcecuteNonQuery(strsql)
                        Case FMVersionRangesEnum.Reinigungsmanagement
                            strsql = "INSERT INTO T_FM_REINIGUNG "
                            strsql &= "(VERS_ID,RKV_ID,GEWERK_ID,REINKAT_ID,RAUM_REIN_INT,RAUM_REIN_INT_EINHEIT,RAUM_REIN_INTN,RAUM_REIN_INTN_EINHEIT"
                            strsql &= ",RAUM_REIN_INTN_DAUER,RAUM_REIN_INTN_DAUEREINHEIT,RAUM_REIN_INTN_BESCHREIBUNG,RAUM_REIN_AUFSCHLAG,REINBER_ID "
                            strsql &= ",CRUID,CRDAT,CHUID,CHDAT)"
                            strsql &= "Select " & newId & ",RKV_ID,GEWERK_ID,REINKAT_ID,RAUM_REIN_INT,RAUM_REIN_INT_EINHEIT,RAUM_REIN_INTN,RAUM_REIN_INTN_EINHEIT "


                            strsql &= ",RAUM_REIN_INTN_DAUER,RAUM_REIN_INTN_DAUEREINHEIT,RAUM_REIN_INTN_BESCHREIBUNG,RAUM_REIN_AUFSCHLAG,REINBER_ID "

                            strsql &= "," & UID & " As CRUID,GetDate()," & UID & " As CHUID,GetDate()"
                            strsql &= "FROM T_FM_REINIGUNG WHERE T_FM_REINIGUNG.VERS_ID=" & intVersID
                            ds.ExcecuteNonQuery(strsql)
                        Case FMVersionRangesEnum.Parkplatzmanagement

                            strsql = "INSERT INTO T_FM_PARKPLATZ (VERSION_ID,ABT_ID,PNUM,PNR,DVERNR,FNAM,VNAM,IDENT,DSTNRK,DSTNRZK,PFREI,UABTEILUNG,BEMERKUNG,RKV_ID,CRUID,CRDAT,CHUID,CHDAT,KennZ01,KennZ02,KennZ03) "
                            strsql &= "Select " & newId & ",ABT_ID,PNUM,PNR,DVERNR,FNAM,VNAM,IDENT,DSTNRK,DSTNRZK,PFREI,UABTEILUNG,BEMERKUNG,RKV_ID," & UID & ",GetDate()," & UID & ",GetDate(),KennZ01,KennZ02,KennZ03 FROM T_FM_PARKPLATZ WHERE VERSION_ID=" & intVersID
                            ds.ExcecuteNonQuery(strsql)
                            strsql = "INSERT INTO T_FM_PARKPLATZ_ZUWEISUNG "
                            strsql &= "(VERSION_ID,PNUM,TYP,BEZ,RKV_ID,GEWERK_ID,CRUID,CRDAT,CHUID,CHDAT) "
                            strsql &= "Select " & newId & ",PNUM,TYP,BEZ,RKV_ID,GEWERK_ID," & UID & ",GetDate()," & UID & ",GetDate() FROM T_FM_PARKPLATZ_ZUWEISUNG WHERE VERSION_ID=" & intVersID
                            ds.ExcecuteNonQuery(strsql)
                    End Select
                Else
                    ' NewVersion returns -1 when it cannot read the new ID. The exception sends
                    ' control to the rollback.
                    Throw New InvalidOperationException("Es konnte keine neue Version angelegt werden!")
                End If

            Next
            ' The commit runs only after every source row and all of its dependent rows have been
            ' copied.
            ds.CommitTransaction()

        Catch ex As Exception
            'sql Rollback
            If trans IsNot Nothing Then
                ds.RollbackTransaction()
            End If
        End Try


    End Function
    ''' <summary>
    ''' Rewrites Name and Beschreibung with quotes doubled and stamps CHUID/CHDAT. Errors close a
    ''' connection this method opened and are rethrown.
    ''' </summary>
    Public Shared Sub UpdateVersion(ds As TORTERIODataSource, ID As Integer, Name As String, Desc As String, UID As Integer)
        Dim CurrentState As ConnectionState
        Try
            CurrentState = ds.Connection.State
            ds.OpenConnection()
            Dim cmd As DbCommand = ds.Connection.CreateCommand
            Using cmd
                cmd.CommandText = "UPDATE T_FM_VERSION Set Name='" & Replace(Name, "'", "''") & "', Beschreibung='" & Replace(Desc, "'", "''") & "', CHUID=" & UID & ",CHDAT=GetDate() " & " WHERE ID=" & ID
                cmd.ExecuteNonQuery()
            End Using
        Catch ex As Exception
            If CurrentState <> ConnectionState.Open Then
                ds.CloseConnection()
            End If
            Throw ex
        End Try
    End Sub
    ''' <summary>
    ''' Makes version ID the Bestand of its position. It reads RKV_ID and BER_ID, starts a
    ''' transaction, finds the row with Bestand=1 for the same Ber_ID and RKV_ID, and then clears
    ''' that row and sets the chosen one, or their whole REF_ID groups under CopyAllVersions. Errors
    ''' roll back, close a connection this method opened and are rethrown.
    ''' </summary>
    Public Shared Sub BestandVersion(ds As TORTERIODataSource, ID As Integer, UID As Integer)
        Dim CurrentState As ConnectionState
        Dim trans As System.Data.Common.DbTransaction = Nothing

        Try
            Dim CopyAllVersions As Boolean = PropertyService.Get(Of Boolean)("RKVView.Version.CopyAllVersions", False)

            CurrentState = ds.Connection.State
            ds.OpenConnection()
            Dim cmd As DbCommand = ds.Connection.CreateCommand
            Using cmd
                'Position bestimmen
                cmd.CommandText = "SELECT RKV_ID FROM T_FM_VERSION WHERE ID=" & ID
                Dim strRKVID As String = cmd.ExecuteScalar

                'BerId bestimmen
                Dim BerID As Integer = CInt(GetBerIdFromVersionID(cmd, ID))

                ' The transaction is begun on the connection itself and attached to cmd, so every
                ' later command text on cmd runs inside it.
                trans = ds.Connection.BeginTransaction
                cmd.Transaction = trans

                cmd.CommandText = "SELECT ID FROM T_FM_VERSION WHERE Ber_ID=" & BerID & " AND RKV_ID='" & Replace(strRKVID, "'", "''") & "' AND Bestand=1"
                ' When no row matches, ExecuteScalar returns Nothing and CInt gives 0, which the
                ' next check treats as "no current Bestand".
                Dim BestandsID As Integer = CInt(cmd.ExecuteScalar())
                If BestandsID = 0 Then
                    Throw New InvalidOperationException("Es wurde keine Aktuelle Bestandsversion gefunden! Daten sind eventuell inkonsistent!")
                End If
                ' Choosing the current Bestand again is rejected instead of doing nothing.
                If BestandsID = ID Then
                    Throw New InvalidOperationException("Version ist bereits eine Bestandsversion!")

                End If
                'alle Bestand auf false setzen
                'ausgewählte Version auf True setzen
                If BestandsID <> ID Then
                    If (CopyAllVersions) Then
                        ' The group of the old Bestand is cleared first, then the new group is
                        ' set, within the same transaction.
                        cmd.CommandText = "UPDATE T_FM_VERSION SET Bestand=0, CHUID=" & UID & ",CHDAT=GetDate()" & " WHERE REF_ID=(select REF_ID from T_FM_VERSION where id=" & BestandsID & ")"
                        cmd.ExecuteNonQuery()
                        cmd.CommandText = "UPDATE T_FM_VERSION SET Bestand=1, CHUID=" & UID & ",CHDAT=GetDate() " & " WHERE REF_ID=(select REF_ID from T_FM_VERSION where id=" & ID & ")"
                        cmd.ExecuteNonQuery()
                    Else
                        cmd.CommandText = "UPDATE T_FM_VERSION SET Bestand=0, CHUID=" & UID & ",CHDAT=GetDate()" & " WHERE ID=" & BestandsID
                        cmd.ExecuteNonQuery()
                        cmd.CommandText = "UPDATE T_FM_VERSION SET Bestand=1, CHUID=" & UID & ",CHDAT=GetDate() " & " WHERE ID=" & ID
                        cmd.ExecuteNonQuery()
                    End If

                End If

                trans.Commit()
                trans.Dispose()

            End Using
        Catch ex As Exception
            If trans IsNot Nothing Then
                trans.Rollback()
                trans.Dispose()
            End If
            If CurrentState <> ConnectionState.Open Then
                ds.CloseConnection()
            End If
            Throw ex
        End Try
    End Sub
    ''' <summary>
    ''' Counts rows tied to the version for Detailbelegung and Grobbelegung only. Every other area
    ''' leaves the count at 0 and returns False.
    ''' </summary>
    Public Shared Function VersionContainsData(ds As TORTERIODataSource, ID As Integer) As Boolean
        Dim CurrentState As ConnectionState
        Dim intCount As Integer = 0
        Try
            CurrentState = ds.Connection.State
            ds.OpenConnection()
            Dim cmd As DbCommand = ds.Connection.CreateCommand
            Using cmd
                Dim BerID As Integer = CInt(GetBerIdFromVersionID(cmd, ID))


                Select Case BerID
                    Case FMVersionRangesEnum.Detailbelegung
                        'Amtsstellenmanagement
                        cmd.CommandText = "SELECT Count(Version_ID) FROM T_FM_BELEGPERS WHERE Version_ID=" & ID & " GROUP BY Version_ID"
                        intCount = CInt(cmd.ExecuteScalar())
                        'FunktionsManagement
                    Case FMVersionRangesEnum.Grobbelegung
                        cmd.CommandText = "SELECT Count(Vers_ID) FROM T_FM_BELEGFLAECHE WHERE Vers_ID=" & ID & " GROUP BY Vers_ID"
                        intCount = CInt(cmd.ExecuteScalar())
                    Case FMVersionRangesEnum.Flaechenmanagement

                    Case FMVersionRangesEnum.Kostenstellenmanagement

                    Case FMVersionRangesEnum.Reinigungsmanagement

                    Case FMVersionRangesEnum.Parkplatzmanagement

                End Select

            End Using
            If CurrentState <> ConnectionState.Open Then
                ds.CloseConnection()
            End If
            Return intCount > 0
        Catch ex As Exception
            If CurrentState <> ConnectionState.Open Then
                ds.CloseConnection()
            End If
            Throw ex
        End Try
    End Function
    ''' <summary>
    ''' CBool of the Bestand column. A missing row gives Nothing, which converts to False.
    ''' </summary>
    Public Shared Function IsVersionBestand(ID As Integer, ds As TORTERIODataSource) As Boolean
        Dim CurrentState As ConnectionState
        Try
            CurrentState = ds.Connection.State
            ds.OpenConnection()
            Dim cmd As DbCommand = ds.Connection.CreateCommand
            cmd.CommandText = "SELECT Bestand FROM T_FM_VERSION where ID=" & ID
            Dim isBestand As Boolean = CBool(cmd.ExecuteScalar())
            cmd.Dispose()

            If CurrentState <> ConnectionState.Open Then
                ds.CloseConnection()
            End If
            Return isBestand
        Catch ex As Exception
            If CurrentState <> ConnectionState.Open Then
                ds.CloseConnection()
            End If
            Throw ex
        End Try
    End Function

    ''' <summary>
    ''' A version counts as deleted exactly when InactiveDate is not DBNull.
    ''' </summary>
    Public Shared Function IsVersionGeloescht(ID As Integer, ds As TORTERIODataSource) As Boolean
        Dim sql As String
        Dim InactiveDate As Object
        sql = "SELECT inactiveDate FROM T_FM_VERSION where ID= @id"

        InactiveDate = CType(ds.GetValue(sql, {ds.GetNewParameter("id", ID)}), Object)
        If IsDBNull(InactiveDate) Then
            Return False
        Else
            Return True
        End If
    End Function
    ''' <summary>
    ''' Returns, typed as Object, the DataTable of rows with bestand = 1 under the RKVID prefix. On
    ''' error the problem is shown through LogHandler and Nothing is returned.
    ''' </summary>
    Public Shared Function ExitsBestandversionByRKVID(ds As TORTERIODataSource, BerID As Integer, RKVID As String) As Object
        Try
            Dim sql As String
            sql = "select * from t_fm_version  " & vbNewLine
            sql &= "WHERE Ber_ID=" & BerID & " AND Left(RKV_ID," & RKVID.Length & ") ='" & Replace(RKVID, "'", "''") & "'" & vbNewLine
            sql &= "and bestand = 1"

            Return ds.RunQuery(sql)

        Catch ex As Exception
            LogHandler.ShowError(GetType(FMVersionLayer), "Fehler beim Auslesen der Version(ob Bestand) " & vbNewLine & ex.Message, ex)
        End Try
    End Function
    ''' <summary>
    ''' Returns relations whose source is in the SrcVersions comma list, joined with the
    ''' destination's name and version and the area name. A non-empty BerIds also restricts the
    ''' destination's area.
    ''' </summary>
    Public Shared Function GetVersionRealtionsDestinations(ds As TORTERIODataSource, SrcVersions As String, BerIds As String) As DataTable
        Dim CurrentState As ConnectionState
        Dim dt As DataTable = Nothing
        Try
            CurrentState = ds.Connection.State
            ds.OpenConnection()
            Dim sql As String = "Select T_FM_VERSION_RELATION.*, FMDEST.NAME As DESTNAME, FMDEST.VERSION As DESTVERSION, FMBER.NAME As BERNAME FROM T_FM_VERSION_RELATION "
            sql &= " INNER JOIN T_FM_VERSION As FMDEST On T_FM_VERSION_RELATION.DEST_VERS_ID = FMDEST.ID"
            sql &= " INNER JOIN T_FM_VERSION_BEREICH As FMBER On FMDEST.BER_ID = FMBER.ID"
            Dim sqlParams As New List(Of DbParameter)
            sql &= " WHERE SRC_VERS_ID In (" & BuildIdListParameters(ds, SrcVersions, "srcid", sqlParams) & ")"
            ' Both ID lists share one parameter list. Example: sources "4,6" and areas "2" produce
            ' @srcid0, @srcid1 and @berid2.
            If BerIds <> String.Empty Then sql &= " And FMBER.ID In (" & BuildIdListParameters(ds, BerIds, "berid", sqlParams) & ")"
            dt = ds.RunQuery(sql, sqlParams.ToArray())
            If CurrentState <> ConnectionState.Open Then
                ds.CloseConnection()
            End If
        Catch ex As Exception
            If CurrentState <> ConnectionState.Open Then
                ds.CloseConnection()
            End If
            Throw ex
        End Try
        Return dt
    End Function
    ''' <summary>
    ''' CheckVersionIntegrity calls this overload with a single integer ID, which becomes a one-item
    ''' list.
    ''' </summary>
    Public Shared Function GetVersionRealtionsDestinations(ds As TORTERIODataSource, SrcVersions As String) As DataTable
        Return GetVersionRealtionsDestinations(ds, SrcVersions, String.Empty)
    End Function
    ''' <summary>
    ''' Mirror of the destination query: relations whose destination is in the list, with the
    ''' source's name and version.
    ''' </summary>
    Public Shared Function GetVersionRelationsSources(ds As TORTERIODataSource, DestVersions As String) As DataTable
        Dim CurrentState As ConnectionState
        Dim dt As DataTable = Nothing
        Try
            CurrentState = ds.Connection.State
            ds.OpenConnection()
            Dim sql As String = "Select T_FM_VERSION_RELATION.*, FMSRC.NAME As SRCNAME, FMSRC.VERSION As SRCVERSION, FMBER.NAME As BERNAME FROM T_FM_VERSION_RELATION "
            sql &= " INNER JOIN T_FM_VERSION As FMSRC On T_FM_VERSION_RELATION.SRC_VERS_ID = FMSRC.ID"
            sql &= " INNER JOIN T_FM_VERSION_BEREICH As FMBER On FMSRC.BER_ID = FMBER.ID"
            Dim sqlParams As New List(Of DbParameter)
            sql &= " WHERE DEST_VERS_ID In (" & BuildIdListParameters(ds, DestVersions, "destid", sqlParams) & ")"
            dt = ds.RunQuery(sql, sqlParams.ToArray())
            If CurrentState <> ConnectionState.Open Then
                ds.CloseConnection()
            End If
        Catch ex As Exception
            If CurrentState <> ConnectionState.Open Then
                ds.CloseConnection()
            End If
            Throw ex
        End Try
        Return dt
    End Function
    ''' <summary>
    ''' Runs the integrity walk first and returns its result unchanged if it is not OK. Otherwise it
    ''' inserts the relation and returns OK, or InternalError if the insert throws. DestVersId is a
    ''' String that is converted to an integer both here and in CheckVersionIntegrity. A non-numeric
    ''' value throws from the check, which sits outside the Try.
    ''' </summary>
    Public Shared Function AddVersionRelation(ds As TORTERIODataSource, SrcBerId As Integer, SrcVersId As Integer, DestBerId As Integer, DestVersId As String, UID As Integer) As VersionRelationErrorEnum
        Dim ret As VersionRelationErrorEnum
        Dim CurrentState As ConnectionState
        ret = CheckVersionIntegrity(ds, SrcVersId, DestVersId, 0)
        If ret <> VersionRelationErrorEnum.OK Then
            Return ret
        End If
        Try
            CurrentState = ds.Connection.State
            ds.OpenConnection()
            Dim strSQL As String
            strSQL = "INSERT INTO T_FM_VERSION_RELATION (SRC_BER_ID,SRC_VERS_ID,DEST_BER_ID,DEST_VERS_ID,CRUID,CRDAT)"
            strSQL &= " VALUES (" & SrcBerId & "," & SrcVersId & "," & DestBerId & "," & CInt(DestVersId) & "," & UID & ",GetDate() )"
            Dim cmd As DbCommand = ds.Connection.CreateCommand
            Using cmd
                cmd.CommandText = strSQL
                cmd.ExecuteNonQuery()
            End Using


            If CurrentState <> ConnectionState.Open Then
                ds.CloseConnection()
            End If
            Return VersionRelationErrorEnum.OK
        Catch ex As Exception
            If CurrentState <> ConnectionState.Open Then
                ds.CloseConnection()
            End If
        End Try
        Return VersionRelationErrorEnum.InternalError
    End Function
    Public Shared Sub DeleteVersionRealtion(ds As TORTERIODataSource, RelationID As Integer)
        Dim CurrentState As ConnectionState
        Try
            CurrentState = ds.Connection.State
            ds.OpenConnection()
            Dim cmd As DbCommand = ds.Connection.CreateCommand
            cmd.CommandText = "DELETE FROM T_FM_VERSION_RELATION WHERE ID=" & RelationID
            cmd.ExecuteNonQuery()
            cmd.Dispose()
            If CurrentState <> ConnectionState.Open Then
                ds.CloseConnection()
            End If

        Catch ex As Exception
            If CurrentState <> ConnectionState.Open Then
                ds.CloseConnection()
            End If
            Throw ex
        End Try
    End Sub
    ''' <summary>
    ''' Returns the relation row with the largest ID. An empty table gives DBNull, CInt throws, and
    ''' the exception is rethrown after cleanup.
    ''' </summary>
    Public Shared Function GetLastAddedRelation(ds As TORTERIODataSource) As DataRow
        Dim CurrentState As ConnectionState
        Dim MaxID As Integer
        Dim dt As DataTable
        Dim Ret As DataRow = Nothing
        Try
            CurrentState = ds.Connection.State
            ds.OpenConnection()

            Dim cmd As DbCommand = ds.Connection.CreateCommand
            cmd.CommandText = "Select Max(ID) FROM T_FM_VERSION_RELATION"
            Using cmd
                MaxID = CInt(cmd.ExecuteScalar())
                dt = ds.RunQuery("Select * FROM T_FM_VERSION_RELATION WHERE ID=" & MaxID)
                Ret = dt.Rows(0)
            End Using
            If CurrentState <> ConnectionState.Open Then
                ds.CloseConnection()
            End If
            Return Ret
        Catch ex As Exception
            If CurrentState <> ConnectionState.Open Then
                ds.CloseConnection()
            End If
            Throw ex
        End Try
    End Function

    ''' <summary>
    ''' Returns a comma list of destination version IDs related from SrcVersions into area BerId.
    ''' Example: relations to 12 and 15 give "12,15". If there are none, it falls back to the
    ''' Bestand versions among the active versions whose RKV_ID starts with the first six characters
    ''' of RKVId. An RKVId shorter than six characters makes Substring throw.
    ''' </summary>
    Public Shared Function GetRelatedVersionsOrActual(ds As TORTERIODataSource, SrcVersions As String, BerId As Integer, RKVId As String) As String
        Dim ret As String = ""
        Dim dt As DataTable = GetVersionRealtionsDestinations(ds, SrcVersions, BerId)
        If dt IsNot Nothing AndAlso dt.Rows.Count > 0 Then
            For Each dr As DataRow In dt.Rows
                ret &= dr("DEST_VERS_ID") & ","
            Next
            ' Every ID was appended with a trailing comma, so the last one is removed here.
            ret = ret.TrimEnd(","c)
        Else
            Dim dt2 As DataTable = GetVersionsByBerIdAndRKVId(ds, BerId, RKVId.Substring(0, 6))
            If dt2 IsNot Nothing AndAlso dt2.Rows.Count > 0 Then
                For Each dr As DataRow In dt2.Rows
                    ' Only rows whose Bestand compares equal to True are added.
                    If dr("BESTAND") = True Then
                        ret &= dr("ID") & ","
                    End If
                Next
                ret = ret.TrimEnd(","c)
            End If
        End If

        Return ret
    End Function
End Class
