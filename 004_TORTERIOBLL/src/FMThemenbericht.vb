' Saves and loads named layout data in T_FM_Themenbericht_Schema. A row is found either by Users
' and Bereich or, when an AppSpace id is given, by Users and AppSpace_UID. SaveSchema updates the
' matching row or inserts a new one. LoadSchemas returns every row whose Users text contains the
' user between semicolons, and LoadLastSchema takes the last of those rows.
Imports System.Data.Common
Imports TORTERIO.XMLStructure

Public Class FMThemenbericht
    Public Shared Sub SaveSchema(ds As TORTERIODataSource, Name As String, Data As String, Users As String, Bereich As String, AppSpaceID As Guid)
        Dim DBCount As Integer

        ' Guid.Empty means no AppSpace, so the row is looked up by Bereich instead. This same
        ' choice picks the WHERE clause of the UPDATE below.
        If AppSpaceID = Guid.Empty Then
            DBCount = ds.GetValue("SELECT COUNT(ID) FROM T_FM_Themenbericht_Schema WHERE Users = '" & Replace(Users, "'", "''") & "' AND Bereich = '" & Replace(Bereich, "'", "''") & "'")
        Else
            DBCount = ds.GetValue("SELECT COUNT(ID) FROM T_FM_Themenbericht_Schema WHERE Users = '" & Replace(Users, "'", "''") & "' AND AppSpace_UID = '" & AppSpaceID.ToString & "'")
        End If


        Dim SQL As String = ""

        ' Any existing match is overwritten, and only Data changes. Name, Bereich and AppSpace_UID
        ' keep their stored values.
        If DBCount > 0 Then
            If AppSpaceID = Guid.Empty Then
                SQL = "UPDATE T_FM_Themenbericht_Schema SET Data = @Data WHERE Users = @users AND Bereich = @ber"
            Else
                SQL = "UPDATE T_FM_Themenbericht_Schema SET Data = @Data WHERE Users = @users AND AppSpace_UID = @appid"
            End If
        Else
            SQL = "INSERT INTO T_FM_Themenbericht_Schema (Name,Data,Users,Bereich,AppSpace_UID) VALUES (@name,@data,@users,@ber,@appid)"
        End If
        ' All five parameters are passed whether the statement is the UPDATE or the INSERT.
        Dim Params As New List(Of DbParameter)
        Params.Add(ds.GetNewParameter("@name", Name))
        Params.Add(ds.GetNewParameter("@data", Data))
        Params.Add(ds.GetNewParameter("@users", Users))
        Params.Add(ds.GetNewParameter("@ber", Bereich))
        ' An empty Guid is stored as NULL.
        Params.Add(ds.GetNewParameter("@appid", IIf(AppSpaceID = Guid.Empty, DBNull.Value, AppSpaceID)))
        ds.ExcecuteNonQuery(SQL, Params.ToArray)

    End Sub

    Public Shared Function LoadSchemas(ds As TORTERIODataSource, User As String, Bereich As String, AppSpaceID As Guid) As DataTable
        Dim tbl As DataTable = Nothing
        If AppSpaceID = Guid.Empty Then
            ' Users is matched as part of a semicolon-delimited list. For example, a stored value
            ' ";u1;u2;" matches User "u2", but a list without a trailing semicolon would not match
            ' its last entry.
            tbl = ds.RunQuery("SELECT * FROM T_FM_Themenbericht_Schema WHERE Users like '%;" & Replace(User, "'", "''") & ";%' AND Bereich = '" & Replace(Bereich, "'", "''") & "'")
        Else
            tbl = ds.RunQuery("SELECT * FROM T_FM_Themenbericht_Schema WHERE Users like '%;" & Replace(User, "'", "''") & ";%' AND AppSpace_UID = '" & AppSpaceID.ToString & "'")
        End If

        Return tbl
    End Function

    ''' <summary>
    ''' There is no ORDER BY, so "last" means the last row the query happened to return. Returns
    ''' Nothing when no row matches.
    ''' </summary>
    Public Shared Function LoadLastSchema(ds As TORTERIODataSource, User As String, Bereich As String, AppSpaceID As Guid) As DataRow
        Dim tbl As DataTable = LoadSchemas(ds, User, Bereich, AppSpaceID)
        If Not tbl Is Nothing AndAlso tbl.Rows.Count > 0 Then
            Return tbl.Rows((tbl.Rows.Count - 1))
        End If
        Return Nothing
    End Function

End Class
