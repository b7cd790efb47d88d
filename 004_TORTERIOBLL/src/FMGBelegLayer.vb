' Manages which departments occupy which rooms in a given version by building SQL text and passing
' it to the data source object for queries, single-value lookups and non-query commands.
' Departments are stored per object, so a department picked in one object is first mapped by name
' to its counterpart in the room's object (GetRealAbtId, CheckAbteilung) before occupancy rows are
' checked or written. String values are quoted with doubled apostrophes before being put into the
' SQL text. Integer ids and versions are put in as they are.
Imports System.Collections.Generic
Imports TORTERIO.XMLStructure

Public Class FMGBelegLayer

    ''' <summary>
    ''' Returns one row per occupancy of the listed rooms in the version, with the department's long
    ''' and short name. Any exception yields Nothing instead of a table, so callers must test for
    ''' it.
    ''' </summary>
    Public Shared Function SelectBelegInfos(ByVal ds As TORTERIODataSource, ByVal RKVIds As String, ByVal Version As Integer) As DataTable
        Try
            Dim s As String = "SELECT T_FM_BELEGFLAECHE.RKV_ID,FMABT.NAME,FMABT.NAME_KURZ,T_FM_BELEGFLAECHE.BELEG_ID from T_FM_BELEGFLAECHE" & vbCrLf
            s = s & "INNER JOIN T_FM_ABTEILUNG AS FMABT ON T_FM_BELEGFLAECHE.BELEG_ID=FMABT.ID" & vbCrLf
            s = s & "WHERE T_FM_BELEGFLAECHE.RKV_ID in (" & QuoteIdList(RKVIds) & ") AND T_FM_BELEGFLAECHE.VERS_ID=" & Version
            Return ds.RunQuery(s)
        Catch ex As Exception
            Return Nothing
        End Try
    End Function

    ''' <summary>
    ''' Turns a comma list into quoted SQL literals and accepts ids given bare or already quoted.
    ''' Example: " 'A''B', C ,, " gives "'A''B','C'"; empty pieces are dropped. Input with no ids
    ''' gives an empty string.
    ''' </summary>
    Private Shared Function QuoteIdList(ByVal Ids As String) As String
        Dim Parts As New List(Of String)
        For Each Part As String In Ids.Split(","c)
            Dim Id As String = Part.Trim()
            If Id = String.Empty Then Continue For
            If Id.Length >= 2 AndAlso Id.StartsWith("'") AndAlso Id.EndsWith("'") Then Id = Id.Substring(1, Id.Length - 2).Replace("''", "'")
            Parts.Add("'" & Id.Replace("'", "''") & "'")
        Next
        Return String.Join(",", Parts)
    End Function

    Public Shared Function IsRoomAttached(ByVal ds As TORTERIODataSource, ByVal RKVId As String, ByVal AbtId As Integer, ByVal Version As Integer) As Integer
        ' The first ten characters of RKVId are taken as the object id, so Substring throws if
        ' RKVId is shorter. A department with no unique counterpart there maps to -1.
        Dim RealAbtId As Integer = GetRealAbtId(ds, AbtId, RKVId.Substring(0, 10))
        Dim ReturnValue As Object = ds.GetValue("SELECT ROW_ID FROM T_FM_BELEGFLAECHE WHERE RKV_ID='" & RKVId.Replace("'", "''") & "' AND BELEG_ID=" & RealAbtId & " AND VERS_ID=" & Version)
        ' The lookup result is converted to Integer on return, so a found ROW_ID comes back as a
        ' number and absence as -1.
        If ReturnValue Is Nothing Then ReturnValue = -1
        Return ReturnValue
    End Function

    'Ist das Raum bereits mit Belegquadratmeter im gleichen Objekt vorhanden (dann ist es egal, ziehen wir aufgrund der Abteilung aus der selben Objekt)
    Public Shared Function IsRoomAttached(ByVal ds As TORTERIODataSource, ByVal RKVId As String, ByVal Version As Integer) As Integer
        Dim ReturnValue As Object = ds.GetValue("SELECT ROW_ID FROM T_FM_BELEGFLAECHE WHERE RKV_ID='" & RKVId.Replace("'", "''") & "' AND VERS_ID=" & Version)
        If ReturnValue Is Nothing Then ReturnValue = -1
        Return ReturnValue
    End Function

    Public Shared Function GetAbtInfos(ByVal ds As TORTERIODataSource, ByVal AbtId As Integer) As DataTable
        Return ds.RunQuery("SELECT * FROM T_FM_ABTEILUNG WHERE ID=" & AbtId)
    End Function

    Public Shared Function GetAbtInfos(ByVal ds As TORTERIODataSource, ByVal RKVId As String, ByVal Version As Integer) As DataTable
        Dim s As String = "SELECT * FROM T_FM_BELEGFLAECHE" & vbCrLf
        s = s & "INNER JOIN T_FM_ABTEILUNG ON T_FM_BELEGFLAECHE.BELEG_ID=T_FM_ABTEILUNG.ID" & vbCrLf
        s = s & " WHERE T_FM_BELEGFLAECHE.RKV_ID='" & RKVId.Replace("'", "''") & "' AND T_FM_BELEGFLAECHE.VERS_ID=" & Version
        Return ds.RunQuery(s)
    End Function

    ''' <summary>
    ''' Maps a department to the one with the same name in ObjId. Zero or several name matches both
    ''' give -1. A missing name compares equal to String.Empty in VB, so no second query runs.
    ''' </summary>
    Public Shared Function GetRealAbtId(ByVal ds As TORTERIODataSource, ByVal CurrentAbtId As Integer, ByVal ObjId As String) As Integer
        Dim AbtName As String = ds.GetValue("SELECT NAME FROM T_FM_ABTEILUNG WHERE ID=" & CurrentAbtId)
        If AbtName <> String.Empty Then
            Dim dt As DataTable = ds.RunQuery("SELECT * FROM T_FM_ABTEILUNG WHERE NAME='" & AbtName.Replace("'", "''") & "' AND RKV_ID='" & ObjId.Replace("'", "''") & "'")
            If dt.Rows.Count = 1 Then Return dt.Rows(0)("ID")
        End If
        Return -1
    End Function

    Public Shared Sub AttachRoom(ByVal ds As TORTERIODataSource, ByVal RKVId As String, ByVal AbtId As Integer, ByVal Version As Integer, ByVal UID As Integer)
        Dim Insert As String = "INSERT INTO T_FM_BELEGFLAECHE (RKV_ID,GEWERK_ID,BER_ID,BELEG_ID,VERS_ID,CRUID,CRDAT,CHUID,CHDAT) VALUES "
        ' Gewerk and Ber ids are fixed constants. Creator and changer are both UID, and both
        ' timestamps come from the server's GetDate().
        Insert = Insert & "('" & RKVId.Replace("'", "''") & "',49,1," & AbtId & "," & Version & "," & UID & ",GetDate()," & UID & ",GetDate())"
        ds.ExcecuteNonQuery(Insert)
    End Sub

    Public Shared Sub DeleteRoom(ByVal ds As TORTERIODataSource, ByVal RKVId As String, ByVal AbtId As Integer, ByVal Version As String)
        ' Version is quoted here as text, unlike the integer comparisons elsewhere. This overload
        ' removes only the row for one department.
        ds.ExcecuteNonQuery("DELETE FROM T_FM_BELEGFLAECHE WHERE VERS_ID='" & Version.Replace("'", "''") & "' AND RKV_ID='" & RKVId.Replace("'", "''") & "' AND BELEG_ID=" & AbtId)
    End Sub

    Public Shared Sub DeleteRoom(ByVal ds As TORTERIODataSource, ByVal RKVId As String, ByVal Version As String)
        ' Removes every department's occupancy of the room in that version.
        ds.ExcecuteNonQuery("DELETE FROM T_FM_BELEGFLAECHE WHERE VERS_ID='" & Version.Replace("'", "''") & "' AND RKV_ID='" & RKVId.Replace("'", "''") & "'")
    End Sub

    Public Shared Function CheckAbteilung(ByVal ds As TORTERIODataSource, ByVal ObjId As String, ByVal CurrentObjId As String, ByVal AbtName As String, ByVal AbtId As Integer, ByVal UID As Integer) As Integer
        Try
            Dim AbtName2 As String = ds.GetValue("SELECT NAME FROM T_FM_ABTEILUNG WHERE ID=" & AbtId)
            ' Matches the object by the first ten characters of RKV_ID, whereas GetRealAbtId
            ' compares RKV_ID exactly.
            Dim dt As DataTable = ds.RunQuery("SELECT * FROM T_FM_ABTEILUNG WHERE left(RKV_ID,10)='" & ObjId.Replace("'", "''") & "' AND NAME='" & AbtName2.Replace("'", "''") & "'")
            If dt.Rows.Count = 0 Then
                If MsgBox("Die Abteilung ist in dem Objekt des Raumes nicht vorhanden! Wollen Sie die Abteilung anlegen?", vbQuestion + vbYesNo, "Abteilung anlegen...") = MsgBoxResult.Yes Then
                    Dim Insert As String = "INSERT INTO T_FM_ABTEILUNG (GRP_ID,RKV_ID,NAME,NAME_KURZ,NAME_LANG,KOPF,FILTER_DSTNRK,FILTER_DSTNRZK,Direktion,CRUID,CRDAT,CHUID,CHDAT) "
                    ' Copies the source department's row into ObjId and keeps its names and
                    ' filters but sets new audit fields.
                    Insert = Insert & "SELECT GRP_ID,'" & ObjId.Replace("'", "''") & "' AS RKV_ID,NAME,NAME_KURZ,NAME_LANG,KOPF,FILTER_DSTNRK,FILTER_DSTNRZK,Direktion," & UID & ",GetDate()," & UID & ",GetDate() FROM T_FM_ABTEILUNG WHERE ID=" & AbtId
                    ds.ExcecuteNonQuery(Insert)
                    ' The new ID is taken as the highest ID now stored under ObjId.
                    Insert = "SELECT MAX(ID) FROM T_FM_ABTEILUNG WHERE RKV_ID='" & ObjId.Replace("'", "''") & "'"
                    Return ds.GetValue(Insert)
                Else
                    Return -1
                End If
            Else
                Return dt.Rows(0)("ID")
            End If
        Catch ex As Exception
            ' -1 covers a declined prompt and any exception alike, so callers cannot tell them
            ' apart.
            Return -1
        End Try
    End Function

End Class
