' Data access for the event history of properties (LIEGID) and their objects (OBJID) in
' T_OBJEKT_HISTORIE, plus the selection lists for property, object, event text and project.
' SelectObjHistorie joins each history row to object, property and project names and filters by
' any mix of id, liegId and objID. The lookup queries supply the choices, and the insert, update
' and delete methods write single rows back. Errors are logged through LogHandler.ShowError and
' become Nothing or False, which is the only sign of failure a caller gets.
Imports TORTERIO.XMLStructure
Imports TORTERIO.XMLStructure.XMLAbstract
Public Class FMObjektHistorieLayer


    Private Const ProvidedName As String = "Objektmanagement"


    ''' <summary>
    ''' Default values mean no filter: id -1, liegId Nothing and objID Nothing. VB's &lt;&gt;
    ''' Nothing treats an empty string like Nothing, so "" also turns the liegId and objID filters
    ''' off.
    ''' </summary>
    Public Shared Function SelectObjHistorie(ByVal ds As TORTERIODataSource, Optional id As Integer = -1, Optional liegId As String = Nothing, Optional objID As String = Nothing) As DataTable
        Try
            Dim sSQL As String
            Dim params As New List(Of Common.DbParameter)
            ' The combined label has the form "name (LIEGID-OBJID)". It replaces the property's
            ' own Wirtschaftskoerper column in the result.
            sSQL = "select his.*, obj.BEZ, lig.Objekttyp, lig.Wirtschaftskoerper + ' (' + his.LIEGID + '-' + his.OBJID + ')' Wirtschaftskoerper, prj.Projektname,"
            ' Sort takes IM unless its length is zero, in which case it takes BIS. A NULL IM gives
            ' a NULL Sort, because len(NULL) = 0 is not true.
            sSQL = sSQL & vbNewLine & " case when len(im) = 0 then BIS else IM end Sort,"
            ' OBJID "000" is the entry SelectObjHistorieObjId labels as all objects, so such rows
            ' are marked LIG and all others OBJ.
            sSQL = sSQL & vbNewLine & "case when his.OBJID = '000' then 'LIG' else 'OBJ' end IsObjekt"
            sSQL = sSQL & " from T_OBJEKT_HISTORIE his"
            sSQL = sSQL & vbNewLine & " left join T_OBJEKT obj on his.LIEGID = obj.LIEGID and his.OBJID = obj.OBJID"
            sSQL = sSQL & vbNewLine & " left join T_LIEGENSCHAFT lig on his.LIEGID = lig.LIEGID"
            sSQL = sSQL & vbNewLine & " left join T_BAUP_PROJEKTDATEN prj on his.PROJEKTNUMMER = prj.Projektnr"
            ' The always-true condition lets every optional filter below be appended with a
            ' leading "and".
            sSQL = sSQL & vbNewLine & "where 1 = 1"

            If id <> -1 Then
                sSQL = sSQL & vbNewLine & " and his.ID = " & id
            End If
            If liegId <> Nothing Then
                sSQL = sSQL & vbNewLine & " and his.LIEGID = @liegId"
                params.Add(ds.GetNewParameter("@liegId", liegId))
            End If
            If objID <> Nothing Then
                sSQL = sSQL & vbNewLine & " and his.OBJID = @objId"
                params.Add(ds.GetNewParameter("@objId", objID))
            End If
            sSQL = sSQL & vbNewLine & "order by Sort desc"

            Dim dt = ds.RunQuery(sSQL, params.ToArray)
            Return dt
        Catch ex As Exception
            LogHandler.ShowError(GetType(FMObjektHistorieLayer), "Fehler beim Auslesen der Objekt- Historie " & ex.Message, ex)
        End Try
        ' Reached only after a logged exception, since the Try block returns on success.
        Return Nothing
    End Function

    Public Shared Function SelectObjHistorieLiegId(ByVal ds As TORTERIODataSource) As DataTable
        Try
            Dim sSQL As String
            ' Label format is "Wirtschaftskoerper - LIEGID", with properties sorted by name.
            sSQL = "select  LIEGID,  Wirtschaftskoerper + ' - ' + LIEGID ANZEIGE"
            sSQL = sSQL & vbNewLine & " from T_LIEGENSCHAFT lieg"
            sSQL = sSQL & vbNewLine & " order by Wirtschaftskoerper"

            Dim dt = ds.RunQuery(sSQL)
            Return dt
        Catch ex As Exception
            LogHandler.ShowError(GetType(FMObjektHistorieLayer), "Fehler beim Auslesen der Objekt- Historie " & ex.Message, ex)
        End Try
        Return Nothing
    End Function

    Public Shared Function SelectObjHistorieObjId(ByVal ds As TORTERIODataSource, liegId As String) As DataTable
        Try
            Dim sSQL As String
            sSQL = "select  OBJID,  BEZ + ' - ' + OBJID ANZEIGE"
            sSQL = sSQL & vbNewLine & " from T_OBJEKT obj"
            sSQL = sSQL & vbNewLine & "where LIEGID = @liegId"
            sSQL = sSQL & vbNewLine & "union"
            ' A fixed "000" row is added so the list can offer the whole property even when it has
            ' no objects. A Nothing liegId is bound as "".
            sSQL = sSQL & vbNewLine & " select '000','000 - Alle Objekte'"
            sSQL = sSQL & vbNewLine & " order by ANZEIGE"

            Dim dt = ds.RunQuery(sSQL, {ds.GetNewParameter("@liegId", If(liegId, ""))})
            Return dt
        Catch ex As Exception
            LogHandler.ShowError(GetType(FMObjektHistorieLayer), "Fehler beim Auslesen der Objekt- Historie " & ex.Message, ex)
        End Try
        Return Nothing
    End Function

    Public Shared Function SelectObjHistorieDistEreignis(ByVal ds As TORTERIODataSource) As DataTable
        Try
            Dim sSQL As String
            sSQL = "select DISTINCT EREIGNIS"
            sSQL = sSQL & vbNewLine & " from T_OBJEKT_HISTORIE hist"
            sSQL = sSQL & vbNewLine & " order by EREIGNIS"

            Dim dt = ds.RunQuery(sSQL)
            Return dt
        Catch ex As Exception
            LogHandler.ShowError(GetType(FMObjektHistorieLayer), "Fehler beim Auslesen der Objekt- Historie " & ex.Message, ex)
        End Try
        Return Nothing
    End Function

    Public Shared Function SelectObjProjeNr(ByVal ds As TORTERIODataSource, liegId As String) As DataTable
        Try
            Dim sSQL As String
            sSQL = "select Projektnr, Projektnr + ' - ' + Projektname ANZEIGE"
            sSQL = sSQL & vbNewLine & " from T_BAUP_PROJEKTDATEN"
            sSQL = sSQL & vbNewLine & "where RKV_ID = @liegId"
            sSQL = sSQL & vbNewLine & "union"
            ' A fixed "0" row stands for no project, so a history entry can be saved without one.
            sSQL = sSQL & vbNewLine & "select '0','Kein Projekt'"
            sSQL = sSQL & vbNewLine & " order by Projektnr"

            Dim dt = ds.RunQuery(sSQL, {ds.GetNewParameter("@liegId", If(liegId, ""))})
            Return dt
        Catch ex As Exception
            LogHandler.ShowError(GetType(FMObjektHistorieLayer), "Fehler beim Auslesen der Objekt- Historie " & ex.Message, ex)
        End Try
        Return Nothing
    End Function

    Public Shared Function DeleteObjHistorie(ByVal ds As TORTERIODataSource, id As Integer) As Boolean

        Dim erfolg As Boolean = False
        Try
            Dim sSQL As String
            sSQL = "delete "
            sSQL = sSQL & vbNewLine & " from T_OBJEKT_HISTORIE"
            sSQL = sSQL & vbNewLine & " where ID = " & id

            ' The value ExcecuteNonQuery returns is converted to Boolean. erfolg stays False when
            ' an exception was logged.
            erfolg = ds.ExcecuteNonQuery(sSQL)
        Catch ex As Exception
            LogHandler.ShowError(GetType(FMObjektHistorieLayer), "Fehler beim Löschen der Objekt- Historie " & ex.Message, ex)
        End Try
        Return erfolg
    End Function

    Public Shared Function UpdateObjHistorie(ByVal ds As TORTERIODataSource, liegId As String, objID As String, im As String, bis As String, ereignis As String, projektNr As String, id As Integer) As Boolean

        Dim erfolg As Boolean = False
        Try
            Dim sSQL As String = "UPDATE T_OBJEKT_HISTORIE Set LIEGID=@ligid, OBJID=@objid, IM=@im, BIS=@bis, EREIGNIS=@erei, PROJEKTNUMMER=@prnr WHERE ID=@id"

            ' Builds a command on ds.Connection instead of calling ExcecuteNonQuery. Success means
            ' at least one row changed, so an id with no matching row returns False. IM and BIS
            ' are bound as strings.
            Dim cmd As System.Data.IDbCommand = ds.Connection.CreateCommand()
            cmd.Parameters.Clear()
            cmd.Parameters.Add(ds.GetNewParameter("@ligid", liegId))
            cmd.Parameters.Add(ds.GetNewParameter("@objid", objID))
            cmd.Parameters.Add(ds.GetNewParameter("@im", im))
            cmd.Parameters.Add(ds.GetNewParameter("@bis", bis))
            cmd.Parameters.Add(ds.GetNewParameter("@erei", ereignis))
            cmd.Parameters.Add(ds.GetNewParameter("@prnr", projektNr))
            cmd.Parameters.Add(ds.GetNewParameter("@id", id))
            cmd.CommandText = sSQL

            erfolg = (cmd.ExecuteNonQuery() <> 0)

        Catch ex As Exception
            LogHandler.ShowError(GetType(FMObjektHistorieLayer), "Fehler beim Update der Objekt- Historie " & ex.Message, ex)
        End Try
        Return erfolg
    End Function

    Public Shared Function InsertObjHistorie(ByVal ds As TORTERIODataSource, liegId As String, objID As String, im As String, bis As String, ereignis As String, projektNr As String) As Boolean

        Dim erfolg As Boolean = False
        Try
            Dim sSQL As String = "INSERT INTO T_OBJEKT_HISTORIE (LIEGID, OBJID, IM, BIS, EREIGNIS, PROJEKTNUMMER) values(@ligid, @objid, @im, @bis, @erei, @prnr)"

            ' Uses the same direct-command approach as UpdateObjHistorie. ID is not in the column
            ' list, and only success is returned, not the new row's ID.
            Dim cmd As System.Data.IDbCommand = ds.Connection.CreateCommand()
            cmd.Parameters.Clear()
            cmd.Parameters.Add(ds.GetNewParameter("@ligid", liegId))
            cmd.Parameters.Add(ds.GetNewParameter("@objid", objID))
            cmd.Parameters.Add(ds.GetNewParameter("@im", im))
            cmd.Parameters.Add(ds.GetNewParameter("@bis", bis))
            cmd.Parameters.Add(ds.GetNewParameter("@erei", ereignis))
            cmd.Parameters.Add(ds.GetNewParameter("@prnr", projektNr))

            cmd.CommandText = sSQL
            erfolg = (cmd.ExecuteNonQuery() <> 0)

        Catch ex As Exception
            LogHandler.ShowError(GetType(FMObjektHistorieLayer), "Fehler beim Hinzufügen der Objekt- Historie " & ex.Message, ex)
        End Try
        Return erfolg
    End Function

End Class
