' Provides the data access for parking-space management, plus the survey forms and property
' lookups around it. Rows in T_FM_PARKPLATZ hold the people using a place and share a place number
' PNUM. T_FM_PARKPLATZ_ZUWEISUNG holds one row per place and version with its type, label and RKV
' link. Most methods record the connection state, open the data source, run one statement and
' close the connection again only if it was not open before, so a caller that opened it first
' keeps it open. String inputs are bound through AddValueParameters as positional @p0, @p1…
' parameters, while numbers are concatenated into the SQL text. Failures are mostly swallowed and
' end as Nothing, -1, 0 or a message box. The nested FM_ParkRow wraps one result row for
' DelteParkHighLevel.
Imports System.Data.Common
Imports TORTERIO.XMLStructure

Public Class FMParkplatzLayer

	''' <summary>
	''' Checks one text box value before it is saved. It shows a warning naming the field and
	''' returns False when the value is Nothing, empty or only whitespace, or when it contains an
	''' apostrophe or a hash sign. Otherwise it returns True. For example "Müller" passes, "O'Neil"
	''' is rejected and "   " is rejected.
	''' </summary>
	Public Shared Function TextboxEintrag(ByVal el As String, ByVal tbFeld As String) As Boolean
		If el Is Nothing Or Trim(el) = String.Empty Then
			MsgBox(tbFeld & " muß ausgefüllt werden!", MsgBoxStyle.Exclamation, )
			Return False
		ElseIf el.Contains("'") Or el.Contains("#") Then
			MsgBox(tbFeld & " darf keine Sonderzeichen beinhalten!", MsgBoxStyle.Exclamation, )
			Return False
		End If
		Return True
	End Function

	''' <summary>
	''' Runs a query and returns its DataTable. The declared return type is missing, so callers
	''' receive Object. An empty message string suppresses that message box. On any exception the
	''' error message is shown, the connection is closed and the empty table created at the start is
	''' returned instead of Nothing.
	''' </summary>
	Public Shared Function SelectStatement(ByVal m_datasource As TORTERIODataSource, ByVal erfolgsmeldung As String, ByVal fehlermeldung As String, ByVal tsql As String)
		Dim m_table As New DataTable
		Try
			m_datasource.OpenConnection()
			m_table = m_datasource.RunQuery(tsql)
			m_datasource.CloseConnection()
			If erfolgsmeldung.Length > 0 Then
				MsgBox(erfolgsmeldung, MsgBoxStyle.Information, )
			End If
			Return m_table
		Catch ex As Exception
			If fehlermeldung.Length > 0 Then
				MsgBox(fehlermeldung, MsgBoxStyle.Critical, )
			End If
			If Not m_datasource Is Nothing Then
				m_datasource.CloseConnection()
			End If
			Return m_table
		End Try
	End Function

	''' <summary>
	''' Runs a statement with no bound values. The empty ParamArray adds no parameters, so the SQL
	''' must carry any values as literal text.
	''' </summary>
	Public Shared Sub ExecuteStatement(ByVal m_datasource As TORTERIODataSource, ByVal erfolgsmeldung As String, ByVal fehlermeldung As String, ByVal tsql As String)
		ExecuteStatementWithValues(m_datasource, erfolgsmeldung, fehlermeldung, tsql)
	End Sub

	Private Shared Sub AddValueParameters(ByVal cmd As DbCommand, ByVal ParamArray values As String())
		For i As Integer = 0 To values.Length - 1
			Dim p As DbParameter = cmd.CreateParameter()
			p.ParameterName = "@p" & i
			p.Value = If(values(i), String.Empty)
			cmd.Parameters.Add(p)
		Next
	End Sub

	''' <summary>
	''' Runs a parameterised query and loads the whole reader into a DataTable. The state is
	''' captured before OpenConnection. When a caller already opened the connection, as the Get…
	''' wrappers below do, the Finally leaves it open and the caller's own Finally closes it.
	''' Exceptions are not caught here and reach the caller.
	''' </summary>
	Private Shared Function RunQueryWithValues(ByVal ds As TORTERIODataSource, ByVal tsql As String, ByVal ParamArray values As String()) As DataTable
		Dim OldState As ConnectionState = ds.Connection.State
		Try
			ds.OpenConnection()
			Using cmd As DbCommand = ds.Connection.CreateCommand()
				cmd.CommandText = tsql
				AddValueParameters(cmd, values)
				Dim m_table As New DataTable
				Using reader As DbDataReader = cmd.ExecuteReader()
					m_table.Load(reader)
				End Using
				Return m_table
			End Using
		Finally
			If OldState <> ConnectionState.Open Then
				ds.CloseConnection()
			End If
		End Try
	End Function

	''' <summary>
	''' Shared worker for all inserts and updates. It opens the connection, binds the values,
	''' executes the statement and shows the success message when it is non-empty. Errors are
	''' reported only by the optional message box and are not rethrown, so a caller's Catch branch
	''' is not reached by a failing statement. The Finally closes the connection whatever its
	''' earlier state was.
	''' </summary>
	Private Shared Sub ExecuteStatementWithValues(ByVal m_datasource As TORTERIODataSource, ByVal erfolgsmeldung As String, ByVal fehlermeldung As String, ByVal tsql As String, ByVal ParamArray values As String())
		Try
			m_datasource.OpenConnection()
			Dim m_com As Common.DbCommand = m_datasource.Connection.CreateCommand()
			m_com.CommandText = tsql
			AddValueParameters(m_com, values)
			m_com.ExecuteNonQuery()
			m_com.Dispose()
			If erfolgsmeldung.Length > 0 Then
				MsgBox(erfolgsmeldung, MsgBoxStyle.Information, )
			End If
			m_datasource.CloseConnection()
		Catch ex As Exception
			If fehlermeldung.Length > 0 Then
				MsgBox(fehlermeldung, MsgBoxStyle.Critical, )
			End If
		Finally
			If Not m_datasource Is Nothing Then
				m_datasource.CloseConnection()
			End If
		End Try
	End Sub

	''' <summary>
	''' Returns one more than the highest PNUM in T_FM_PARKPLATZ. For example, a maximum of 7 gives
	''' 8. An empty table gives NULL from MAX, and that case returns 1. Any exception leaves the
	''' initial -1, which CreateNewPark treats as no number available.
	''' </summary>
	Public Shared Function GetNextFreePNUM(ByVal ds As TORTERIODataSource) As Integer
		Dim RetVal As Integer = -1
		Dim OldState As ConnectionState
		Try
			OldState = ds.Connection.State
			ds.OpenConnection()
			Dim cmd As DbCommand = ds.Connection.CreateCommand()
			cmd.CommandText = "SELECT Max(PNUM)+1 AS PNUM FROM T_FM_PARKPLATZ"
			Dim Res As Object = cmd.ExecuteScalar
			If IsDBNull(Res) Then
				RetVal = 1  '1.Item
			Else
				RetVal = CInt(Res)
			End If
		Catch ex As Exception
			'Do nothing
		Finally
			If OldState <> ConnectionState.Open Then
				ds.CloseConnection
			End If
		End Try
		Return RetVal
	End Function

	''' <summary>
	''' Reports whether more than one user row shares the given place number in the version. COUNT
	''' is grouped by PNUM, so a place with no rows returns no result at all; that result is not
	''' numeric and gives False. Two rows with PNUM 5 give 2, and 2 &gt; 1 gives True. The
	''' connection is closed only on the error path, and only if it was not open before. The
	''' exception is then rethrown.
	''' </summary>
	Public Shared Function IsParkplatzSharing(ByVal ds As TORTERIODataSource, ByVal PNUM As Integer, ByVal VersId As Integer) As Boolean
		Dim retVal As Boolean = False
		Dim OldState As ConnectionState
		Try
			OldState = ds.Connection.State
			ds.OpenConnection()
			Dim cmd As DbCommand = ds.Connection.CreateCommand()
			cmd.CommandText = "SELECT COUNT(PNUM) FROM T_FM_PARKPLATZ WHERE PNUM=" & PNUM & " AND VERSION_ID=" & VersId & " GROUP BY PNUM"
			Dim Anz As Object = cmd.ExecuteScalar()
			If IsNumeric(Anz) AndAlso (Anz > 1) Then
				retVal = True
			Else
				retVal = False
			End If
		Catch ex As Exception
			If OldState <> ConnectionState.Open AndAlso Not ds Is Nothing Then
				ds.CloseConnection()
			End If
			Throw ex
		End Try
		Return retVal
	End Function

	Public Shared Function GetParkplatzeList(ByVal ds As TORTERIODataSource, VersID As Integer, AbtId As Integer) As DataTable
		Dim m_table As DataTable = Nothing
		Dim OldState As ConnectionState
		Try
			OldState = ds.Connection.State
			ds.OpenConnection()
			Dim s As String = My.Resources.sqlFMParkList()
			s = s.Replace("@versid", VersID)
			s = s.Replace("@abtid", AbtId)
			m_table = ds.RunQuery(s)

		Catch ex As Exception
			'Do Nothing
		Finally
			If OldState <> ConnectionState.Open Then
				ds.CloseConnection()
			End If
		End Try
		Return m_table
	End Function

	''' <summary>
	''' Inserts a user row with PNUM 0, PFREI 0 and an empty UABTEILUNG. PNUM 0 is the
	''' not-yet-placed case that DelteParkHighLevel deletes outright. The five trimmed arguments
	''' must not be Nothing, because Trim is called on them before any database work. PNR, DVERNR
	''' and RkvId are passed through untrimmed.
	''' </summary>
	Public Shared Sub AddParkUser(ByVal ds As TORTERIODataSource, ByVal VersID As Integer, ByVal AbtId As Integer, ByVal PNR As String, ByVal DVERNR As String, ByVal FNAM As String,
																ByVal VNAM As String, ByVal IDENT As String, ByVal DSTNRK As String, ByVal DSTNRZK As String, ByVal RkvId As String, UID As Integer)
		FNAM = FNAM.Trim()
		VNAM = VNAM.Trim()
		IDENT = IDENT.Trim()
		DSTNRK = DSTNRK.Trim()
		DSTNRZK = DSTNRZK.Trim()
		Dim strInsert As String = "INSERT INTO T_FM_PARKPLATZ (VERSION_ID,ABT_ID,PNUM,PNR,DVERNR,FNAM,VNAM,IDENT,DSTNRK,DSTNRZK,PFREI,UABTEILUNG,RKV_ID,CRUID,CRDAT,CHUID,CHDAT) VALUES ("
		' The placeholders map in argument order: @p0 PNR, @p1 DVERNR, @p2 FNAM, @p3 VNAM, @p4
		' IDENT, @p5 DSTNRK, @p6 DSTNRZK, @p7 RkvId.
		strInsert = strInsert & VersID & "," & AbtId & ",0,@p0,@p1,@p2,@p3,@p4,@p5,"
		strInsert = strInsert & "@p6,0,'',@p7," & UID & ",GetDate()," & UID & ",GetDate() )"
		ExecuteStatementWithValues(ds, "Nutzer erfolgreich hinzugefügt.", "Fehler beim hinzufügen des Nutzers", strInsert, PNR, DVERNR, FNAM, VNAM, IDENT, DSTNRK, DSTNRZK, RkvId)
	End Sub

	''' <summary>
	''' Creates a place record in T_FM_PARKPLATZ_ZUWEISUNG under the next free number. The number is
	''' taken from T_FM_PARKPLATZ, and the record gets GEWERK_ID -1 and the given type, -1 by
	''' default. The value returned is MAX(PNUM) read back from the assignment table after the
	''' insert. When GetNextFreePNUM returns -1 the If is skipped and the function returns the
	''' Integer default 0. An exception returns -1.
	''' </summary>
	Public Shared Function CreateNewPark(ByVal ds As TORTERIODataSource, ByVal VersId As Integer, UID As Integer, Optional Typ As Integer = -1) As Integer
		Try
			Dim FreeNum As Integer = GetNextFreePNUM(ds)
			If FreeNum > 0 Then
				Dim strInsert As String = "INSERT INTO T_FM_PARKPLATZ_ZUWEISUNG (VERSION_ID,PNUM,TYP,GEWERK_ID,CRUID,CRDAT,CHUID,CHDAT) VALUES ("
				strInsert = strInsert & VersId & "," & FreeNum & "," & Typ & ",-1," & UID & ",GetDate()," & UID & ",GetDate() )"
				ExecuteStatement(ds, "", "", strInsert)
				Dim ResTable As DataTable = SelectStatement(ds, "", "", "SELECT MAX(PNUM) FROM T_FM_PARKPLATZ_ZUWEISUNG")
				CreateNewPark = ResTable.Rows(0)(0)
				Exit Function
			End If
		Catch ex As Exception
			CreateNewPark = -1
		End Try
	End Function

	''' <summary>
	''' Deletes one user row by ROW_ID.
	''' </summary>
	Public Shared Function DeletePark(ByVal ds As TORTERIODataSource, RowId As Integer) As Boolean
		Try
			Dim strDelete As String = "DELETE FROM T_FM_PARKPLATZ WHERE ROW_ID=" & RowId
			ExecuteStatement(ds, "", "", strDelete)
			Return True
		Catch ex As Exception
			LogHandler.ShowError(GetType(FMParkplatzLayer), "Fehler " & vbNewLine & ex.Message(), ex)
			Return False
		End Try
	End Function

	''' <summary>
	''' Removes a user from a place so that the place keeps a row. A row with PNum 0 is not placed
	''' and is simply deleted. If other rows share the place, this row is moved to PNum 0. If it is
	''' the only row, a copy goes to PNum 0 first and the original row is then marked free. The
	''' order matters, because ParkMakeFree clears columns that the copy must still carry.
	''' </summary>
	Public Shared Function DelteParkHighLevel(ByVal ds As TORTERIODataSource, ByVal Row As FM_ParkRow, UID As Integer) As Boolean

		If Row.PNum = 0 Then
			DeletePark(ds, Row.RowId)
			Exit Function
		End If
		If IsParkplatzSharing(ds, Row.PNum, Row.VersionId) = True Then
			Move2Park(ds, Row.RowId, 0, UID)
		Else
			Copy2Park(ds, Row.RowId, 0, UID)
			ParkMakeFree(ds, Row.RowId, UID)
		End If
	End Function

	Public Shared Function Copy2Park(ByVal ds As TORTERIODataSource, SrcRowId As Integer, DestPNum As Integer, UID As Integer) As Boolean
		Try
			Dim strCopyStatement As String = "INSERT INTO T_FM_PARKPLATZ (VERSION_ID,ABT_ID,PNUM,PNR,DVERNR,FNAM,VNAM,IDENT,DSTNRK,DSTNRZK,PFREI,UABTEILUNG,BEMERKUNG,RKV_ID,CRUID,CRDAT,CHUID,CHDAT) "
			strCopyStatement = strCopyStatement & "SELECT VERSION_ID,ABT_ID,@pnum,PNR,DVERNR,FNAM,VNAM,IDENT,DSTNRK,DSTNRZK,PFREI,UABTEILUNG,BEMERKUNG,RKV_ID,@uid,GetDate(),@uid,GetDate() "
			strCopyStatement = strCopyStatement & "FROM T_FM_PARKPLATZ WHERE ROW_ID=" & SrcRowId
			strCopyStatement = strCopyStatement.Replace("@pnum", DestPNum)
			strCopyStatement = strCopyStatement.Replace("@uid", UID)
			ExecuteStatement(ds, "", "", strCopyStatement)
			Return True
		Catch ex As Exception
			LogHandler.ShowError(GetType(FMParkplatzLayer), "Fehler " & vbNewLine & ex.Message(), ex)
			Return False
		End Try
	End Function

	''' <summary>
	''' Reassigns a user row to another place number by updating its PNUM and audit columns.
	''' </summary>
	Public Shared Function Move2Park(ByVal ds As TORTERIODataSource, SrcRowId As Integer, DestPNum As Integer, UID As Integer) As Boolean
		Try
			Dim strUpdate As String = "UPDATE T_FM_PARKPLATZ SET PNUM=" & DestPNum & ", CHUID=" & UID & ",CHDAT=GetDate() WHERE ROW_ID=" & SrcRowId
			ExecuteStatement(ds, "", "", strUpdate)
			Return True
		Catch ex As Exception
			LogHandler.ShowError(GetType(FMParkplatzLayer), "Fehler " & vbNewLine & ex.Message(), ex)
			Return False
		End Try
	End Function

	''' <summary>
	''' Marks the row as a free place by setting PFREI to -1 and clearing the remark and both DSTNR
	''' columns. Names and identifiers are left in place. GetPublishAllInfo shows a fixed free-place
	''' label for any nonzero PFREI, and GetExternalsByAbtAndVersion skips such rows.
	''' </summary>
	Public Shared Function ParkMakeFree(ByVal ds As TORTERIODataSource, RowId As Integer, UID As Integer) As Boolean
		Try
			ExecuteStatement(ds, "", "", "UPDATE T_FM_PARKPLATZ SET PFREI=-1,BEMERKUNG=NULL,DSTNRK=NULL,DSTNRZK=NULL,CHUID=" & UID & ",CHDAT=GetDate() WHERE ROW_ID=" & RowId)
			Return True
		Catch ex As Exception
			LogHandler.ShowError(GetType(FMParkplatzLayer), "Fehler " & vbNewLine & ex.Message(), ex)
			Return False
		End Try
	End Function

	''' <summary>
	''' Sets the type of one place in one version. The return type is missing, so True or False
	''' comes back as Object.
	''' </summary>
	Public Shared Function ChangeParkTypFromParkplatz(ByVal ds As TORTERIODataSource, Typ As Integer, PNum As Integer, VersId As Integer, UID As Integer)
		Try
			ExecuteStatement(ds, "", "", "UPDATE T_FM_PARKPLATZ_ZUWEISUNG SET TYP=" & Typ & " WHERE PNUM=" & PNum & " AND VERSION_ID=" & VersId)
			Return True
		Catch ex As Exception
			Return False
		End Try
	End Function

	Public Shared Sub UpdateParkplatzNutzerFields(ByVal ds As TORTERIODataSource, ByVal UAbt As String, ByVal Bemerkung As String, ByVal RowId As Integer, UID As Integer,
																							 KZ As String, KZ2 As String, KZ3 As String)
		ExecuteStatementWithValues(ds, "", "", "UPDATE T_FM_PARKPLATZ SET UABTEILUNG=@p0,Bemerkung=@p1,KennZ01=@p2,KennZ02=@p3,KennZ03=@p4,CHUID=" & UID & ",CHDAT=GetDate() WHERE ROW_ID=" & RowId, UAbt, Bemerkung, KZ, KZ2, KZ3)
	End Sub

	Public Shared Sub UpdateParkplatzBezeichnung(ByVal ds As TORTERIODataSource, ByVal Bezeichnung As String, ByVal PNum As Integer, VersId As Integer, UID As Integer)
		ExecuteStatementWithValues(ds, "", "", "UPDATE T_FM_PARKPLATZ_ZUWEISUNG SET BEZ=@p0,CHUID=" & UID & ",CHDAT=GetDate() WHERE PNUM=" & PNum & " AND VERSION_ID=" & VersId, Bezeichnung)
	End Sub

	''' <summary>
	''' Moves every user row of a place in the given version to a new department. Errors are
	''' ignored.
	''' </summary>
	Public Shared Sub UpdateParkplatzAbteilung(ByVal ds As TORTERIODataSource, ByVal PNum As Integer, NewAbtId As Integer, VersId As Integer)
		Try
			ExecuteStatement(ds, "", "", "UPDATE T_FM_PARKPLATZ SET ABT_ID=" & NewAbtId & " WHERE PNUM=" & PNum & " AND VERSION_ID=" & VersId)
		Catch ex As Exception

		End Try

	End Sub

	Public Shared Function AttachPark2RKVId(ByVal ds As TORTERIODataSource, ByVal PNum As Integer, ByVal RKVId As String, ByVal GewerkId As String, UID As Integer, VersId As Integer) As Boolean
		Try
			ExecuteStatementWithValues(ds, "", "", "UPDATE T_FM_PARKPLATZ_ZUWEISUNG SET RKV_ID=@p0,Gewerk_ID=" & GewerkId & ",CHUID=" & UID & ",CHDAT=GetDate() WHERE PNUM=" & PNum & " AND VERSION_ID=" & VersId, RKVId)
		Catch ex As Exception
			Return False
		End Try
	End Function

	''' <summary>
	''' Reverses AttachPark2RKVId for one place: RKV_ID becomes NULL and Gewerk_ID goes back to -1.
	''' </summary>
	Public Shared Function DeletePark2RKVId(ByVal ds As TORTERIODataSource, ByVal PNum As Integer, UID As Integer, VersId As Integer) As Boolean
		Try
			ExecuteStatement(ds, "", "", "UPDATE T_FM_PARKPLATZ_ZUWEISUNG SET RKV_ID=NULL,Gewerk_ID=-1,CHUID=" & UID & ",CHDAT=GetDate() WHERE PNUM=" & PNum & " AND VERSION_ID=" & VersId)
		Catch ex As Exception
			Return False
		End Try
	End Function

	''' <summary>
	''' Same detachment as DeletePark2RKVId, but applied to every place in the version that carries
	''' the given RKV id.
	''' </summary>
	Public Shared Function DeleteParkByRKVId(ByVal ds As TORTERIODataSource, ByVal RkvId As String, UID As Integer, VersId As Integer) As Boolean
		Try
			ExecuteStatementWithValues(ds, "", "", "UPDATE T_FM_PARKPLATZ_ZUWEISUNG SET RKV_ID=NULL,Gewerk_ID=-1,CHUID=" & UID & ",CHDAT=GetDate() WHERE RKV_ID=@p0 AND VERSION_ID=" & VersId, RkvId)
		Catch ex As Exception
			Return False
		End Try
	End Function

	''' <summary>
	''' Only the first matching assignment row is examined. A NULL RKV_ID gives an empty string
	''' through DBNull.ToString and so counts as not attached. An error also returns False.
	''' </summary>
	Public Shared Function IsParkPlatzAttached(ByVal ds As TORTERIODataSource, PNum As Integer, VersId As Integer) As Boolean
		Try
			Dim dtPP As DataTable = ds.RunQuery("SELECT * FROM T_FM_PARKPLATZ_ZUWEISUNG WHERE PNUM=" & PNum & " AND VERSION_ID=" & VersId)
			If dtPP.Rows.Count > 0 Then
				Return (dtPP.Rows(0)("RKV_ID").ToString <> String.Empty)
			Else
				Return False
			End If
		Catch ex As Exception
			Return False
		End Try
	End Function

	''' <summary>
	''' True when at least one place in the version carries this RKV id. Query errors return False.
	''' </summary>
	Public Shared Function IsRkvIdAttached(ByVal ds As TORTERIODataSource, RkvId As String, VersId As Integer) As Boolean
		Try
			Dim dtPP As DataTable = RunQueryWithValues(ds, "SELECT * FROM T_FM_PARKPLATZ_ZUWEISUNG WHERE RKV_ID=@p0 AND VERSION_ID=" & VersId, RkvId)
			If dtPP.Rows.Count > 0 Then
				Return True
			Else
				Return False
			End If
		Catch ex As Exception
			Return False
		End Try
	End Function

	''' <summary>
	''' Removes a place completely, first its user rows and then its assignment row. There is no
	''' Catch here, so a failure in either statement reaches the caller.
	''' </summary>
	Public Shared Sub DeleteParkplatz(ByVal ds As TORTERIODataSource, ByVal versionId As Integer, ByVal pNum As Integer)

		ds.ExcecuteNonQuery("DELETE FROM T_FM_PARKPLATZ WHERE VERSION_ID=" & versionId & " AND PNUM=" & pNum)
		ds.ExcecuteNonQuery("DELETE FROM T_FM_PARKPLATZ_ZUWEISUNG WHERE VERSION_ID=" & versionId & " AND PNUM=" & pNum)

	End Sub

	''' <summary>
	''' Returns True when at least one parking row uses the type id. ExecuteScalar yields Nothing
	''' when no row matches. The result starts as True, so a failed check reports the type as in
	''' use.
	''' </summary>
	Public Shared Function IsParkplatzTypUsed(ds As TORTERIODataSource, TypId As Integer) As Boolean
		Dim res As Boolean = True
		Dim state As ConnectionState
		Try
			state = ds.Connection.State
			ds.OpenConnection()

			Dim cmd As DbCommand = ds.Connection.CreateCommand()
			cmd.CommandText = "select typid from t_fm_parkplatz where typid =" & TypId
			Using (cmd)
				res = Not cmd.ExecuteScalar() Is Nothing
			End Using

		Catch ex As Exception
		Finally
			If state <> ConnectionState.Open Then
				ds.CloseConnection()
			End If

		End Try
		Return res
	End Function

	''' <summary>
	''' Looks up type ids by label and RKV id. The connection is opened here first, so
	''' RunQueryWithValues leaves it open and this Finally closes it. Returns Nothing on error.
	''' </summary>
	Public Shared Function GetParkplatztypenIDByBezeichnungAndRkvId(ByVal ds As TORTERIODataSource, ByVal Bezeichnung As String, RkvId As String) As DataTable
		Dim m_table As DataTable = Nothing
		Dim OldState As ConnectionState
		Try
			OldState = ds.Connection.State
			ds.OpenConnection()
			Dim s As String = "Select id from t_fm_parkplatztyp where bez=@p0 and rkv_id =@p1"
			m_table = RunQueryWithValues(ds, s, Bezeichnung, RkvId)
		Catch ex As Exception
			'Do Nothing
		Finally
			If OldState <> ConnectionState.Open Then
				ds.CloseConnection()
			End If
		End Try
		Return m_table
	End Function

	Public Shared Sub AddParkplatztyp(ByVal ds As TORTERIODataSource, ByVal Bezeichnung As String, RkvId As String)
		Dim state = ds.Connection.State
		Try
			ds.OpenConnection()
			Dim cmd As DbCommand = ds.Connection.CreateCommand()
			Dim sql As String = "insert into t_fm_parkplatztyp(bez,rkv_id) values(@p0,@p1)"
			cmd.CommandText = sql
			AddValueParameters(cmd, Bezeichnung, RkvId)
			cmd.ExecuteNonQuery()
			cmd.Dispose()
			If state <> ConnectionState.Open Then
				ds.CloseConnection()
			End If
		Catch ex As Exception
			If Not ds Is Nothing Then
				If state <> ConnectionState.Open Then
					ds.CloseConnection()
				End If
			End If
		End Try
	End Sub

	Public Shared Sub UpdateParkplatztyp(ByVal ds As TORTERIODataSource, ByVal Id As Integer, ByVal Bezeichnung As String, UID As Integer)
		Dim state = ds.Connection.State
		Try
			ds.OpenConnection()
			Dim cmd As DbCommand = ds.Connection.CreateCommand()
			Dim sql As String = "update t_fm_parkplatztyp set bez=@p0 where id =" & Id
			cmd.CommandText = sql
			AddValueParameters(cmd, Bezeichnung)
			cmd.ExecuteNonQuery()
			cmd.Dispose()
			If state <> ConnectionState.Open Then
				ds.CloseConnection()
			End If
		Catch ex As Exception
			If Not ds Is Nothing Then
				If state <> ConnectionState.Open Then
					ds.CloseConnection()
				End If
			End If
		End Try
	End Sub

	''' <summary>
	''' Deletes a parking type by id with no check of its use. IsParkplatzTypUsed exists for that
	''' check.
	''' </summary>
	Public Shared Sub DeleteParkplatztyp(ByVal ds As TORTERIODataSource, ByVal Id As Integer)
		Dim state = ds.Connection.State
		Try
			ds.OpenConnection()
			Dim cmd As DbCommand = ds.Connection.CreateCommand()
			Dim sql As String = "delete from t_fm_parkplatztyp where id=" & Id
			cmd.CommandText = sql
			cmd.ExecuteNonQuery()
			cmd.Dispose()
			If state <> ConnectionState.Open Then
				ds.CloseConnection()
			End If
		Catch ex As Exception
			If Not ds Is Nothing Then
				If state <> ConnectionState.Open Then
					ds.CloseConnection()
				End If
			End If
		End Try
	End Sub


	''' <summary>
	''' RkvId is a LIKE pattern. SQL Server's SUBSTRING starting at position 0 with length 7 returns
	''' only the first six characters, so "ABCDEFGH" is listed as "ABCDEF". Rows are ordered by
	''' label. Returns Nothing on error.
	''' </summary>
	Public Shared Function GetParkplatztypenByRkvId(ByVal ds As TORTERIODataSource, ByVal RkvId As String) As DataTable
		Dim m_table As DataTable = Nothing
		Dim OldState As ConnectionState
		Try
			OldState = ds.Connection.State
			ds.OpenConnection()
			Dim s As String = String.Empty
			s = "SELECT ID,BEZ,substring(rkv_id,0,7) as RKV_ID  FROM T_FM_PARKPLATZTYP where RKV_id like @p0 order by bez"
			m_table = RunQueryWithValues(ds, s, RkvId)
		Catch ex As Exception
			'Do Nothing
		Finally
			If OldState <> ConnectionState.Open Then
				ds.CloseConnection()
			End If
		End Try
		Return m_table
	End Function

	''' <summary>
	''' The pattern "%" matches every type whose RKV_ID is not NULL.
	''' </summary>
	Public Shared Function GetParkplatztypen(ByVal ds As TORTERIODataSource) As DataTable
		Return GetParkplatztypenByRkvId(ds, "%")
	End Function

	''' <summary>
	''' Lists each distinct, non-empty sub-department used in a department and version, in
	''' alphabetical order.
	''' </summary>
	Public Shared Function GetAllUAbteilungenByAbtId(ByVal ds As TORTERIODataSource, VersID As Integer, AbtID As Integer) As DataTable
		Dim m_table As DataTable = Nothing
		Dim OldState As ConnectionState
		Try
			OldState = ds.Connection.State
			ds.OpenConnection()
			Dim s As String = "SELECT DISTINCT UABTEILUNG FROM T_FM_Parkplatz WHERE UABTEILUNG IS NOT NULL AND Len(UABTEILUNG)>0 AND ABT_ID=" & AbtID & " AND VERSION_ID=" & VersID & " ORDER BY UABTEILUNG"
			m_table = ds.RunQuery(s)
		Catch ex As Exception
			'Do Nothing
		Finally
			If OldState <> ConnectionState.Open Then
				ds.CloseConnection()
			End If
		End Try
		Return m_table
	End Function

	''' <summary>
	''' Returns occupied rows (PFREI = 0) of a department and version whose person has PERSTYPE
	''' above 10, ordered by IDENT. The person table is joined on PNR and DVERNR. The WHERE test on
	''' PERSTYPE drops rows with no matching person, because NULL &gt; 10 is not true.
	''' </summary>
	Public Shared Function GetExternalsByAbtAndVersion(ByVal ds As TORTERIODataSource, AbtId As Integer, VersionId As Integer) As DataTable
		Dim m_table As DataTable = Nothing
		Dim OldState As ConnectionState
		Try
			OldState = ds.Connection.State
			ds.OpenConnection()
			Dim s As String = "SELECT PARK.* FROM T_FM_Parkplatz AS PARK LEFT JOIN T_FMS_PERSON AS IPA ON PARK.PNR=IPA.PNR AND PARK.DVERNR=IPA.DVERNR "
			s = s & "WHERE PARK.ABT_ID = " & AbtId & " AND PARK.VERSION_ID = " & VersionId & " AND PARK.PFREI=0 AND IPA.PERSTYPE>10 ORDER BY PARK.IDENT"
			m_table = ds.RunQuery(s)
		Catch ex As Exception
			'Do Nothing
		Finally
			If OldState <> ConnectionState.Open Then
				ds.CloseConnection()
			End If
		End Try
		Return m_table
	End Function

	''' <summary>
	''' RKVIds is inserted verbatim into IN(…), so the caller must pass a ready-formatted,
	''' comma-separated and quoted list. The inner join with GROUP BY returns each department only
	''' if it has at least one parking row. A negative VersionID drops the version filter and counts
	''' rows of all versions.
	''' </summary>
	Public Shared Function GetOnlyUsedAbteilungenByRKVIds(ByVal ds As TORTERIODataSource, RKVIds As String, VersionID As Integer) As DataTable
		Dim m_table As DataTable = Nothing
		Dim OldState As ConnectionState
		Try
			OldState = ds.Connection.State
			ds.OpenConnection()
			Dim s As String
			If VersionID >= 0 Then
				s = "SELECT  [name],name_lang,name_kurz,id,Filter_dstnrk,filter_dstnrzk FROM T_FM_ABTEILUNG " &
				" inner join t_fm_parkplatz on t_fm_abteilung.id = t_fm_parkplatz.abt_id" &
				" WHERE T_FM_ABTEILUNG.RKV_ID in(" & RKVIds & ")" &
				" and t_fm_parkplatz.version_id=@versid group by [name],name_lang,name_kurz,id,Filter_dstnrk,filter_dstnrzk order by name_lang"
				s = s.Replace("@versid", VersionID)
			Else
				s = "SELECT  [name],name_lang,name_kurz,id,Filter_dstnrk,filter_dstnrzk FROM T_FM_ABTEILUNG " &
				" inner join t_fm_parkplatz on t_fm_abteilung.id = t_fm_parkplatz.abt_id" &
				" WHERE T_FM_ABTEILUNG.RKV_ID in(" & RKVIds & ") group by [name],name_lang,name_kurz,id,Filter_dstnrk,filter_dstnrzk order by name_lang"
			End If

			m_table = ds.RunQuery(s)
		Catch ex As Exception
			'Do Nothing
		Finally
			If OldState <> ConnectionState.Open Then
				ds.CloseConnection()
			End If
		End Try
		Return m_table
	End Function

	Public Shared Function GetPublishAllInfo(ByVal ds As TORTERIODataSource, ByVal gesId As Integer, versionId As Integer) As DataTable
		Dim s As String
		s = "SELECT 
			T_FM_PARKPLATZ.VERSION_ID, T_FM_VERSION.NAME AS VERSNAME, T_FM_VERSION.VERSION,
			T_FM_PARKPLATZ.ABT_ID, T_FM_ABTEILUNG.NAME_KURZ,
			T_FM_PARKPLATZ.PNUM, T_FM_PARKPLATZ_ZUWEISUNG.BEZ, 

			CASE WHEN PFREI <> 0 THEN 
				'*** FREIER PP ***' 
			--(vormals ' +  
			--	CASE WHEN T_FM_PARKPLATZ.IDENT IS NULL OR --Len(T_FM_PARKPLATZ.IDENT)=0 THEN 
			--		'N.N' 
			--	ELSE
			--		T_FM_PARKPLATZ.IDENT
			--	END + ') ***'
			ELSE
				T_FM_PARKPLATZ.IDENT
			END AS IDENT, T_FM_PARKPLATZ.PFREI, T_FM_PARKPLATZ.UABTEILUNG, T_FM_PARKPLATZ.BEMERKUNG, 
			T_FM_PARKPLATZ_ZUWEISUNG.TYP,T_FM_PARKPLATZTYP.BEZ AS TYPBEZ,T_FM_PARKPLATZ_ZUWEISUNG.RKV_ID, T_FM_PARKPLATZ_ZUWEISUNG.GEWERK_ID,  T_FM_PARKPLATZ.KennZ01,T_FM_PARKPLATZ.KennZ02,T_FM_PARKPLATZ.KennZ03,
			T_FM_PARKPLATZ.ROW_ID
			FROM T_FM_PARKPLATZ LEFT JOIN
			T_FM_PARKPLATZ_ZUWEISUNG ON T_FM_PARKPLATZ.VERSION_ID = T_FM_PARKPLATZ_ZUWEISUNG.VERSION_ID AND 
			T_FM_PARKPLATZ.PNUM = T_FM_PARKPLATZ_ZUWEISUNG.PNUM
			LEFT JOIN T_FM_VERSION ON T_FM_PARKPLATZ.VERSION_ID=T_FM_VERSION.ID
			LEFT JOIN T_FM_ABTEILUNG ON T_FM_PARKPLATZ.ABT_ID=T_FM_ABTEILUNG.ID
			LEFT JOIN T_FM_PARKPLATZTYP ON T_FM_PARKPLATZ_ZUWEISUNG.TYP=T_FM_PARKPLATZTYP.ID
			WHERE 
			T_FM_PARKPLATZ.VERSION_ID=@versid AND Left(T_FM_PARKPLATZ_ZUWEISUNG.RKV_ID,14) IN (@gesid)
			ORDER BY T_FM_PARKPLATZ.PNUM,T_FM_PARKPLATZ.IDENT"
		s = s.Replace("@gesid", gesId)
		s = s.Replace("@versid", versionId)
		Return ds.RunQuery(s)
	End Function

	''' <summary>
	''' Runs a property list query stored as an SQL resource. Returns Nothing on error.
	''' </summary>
	Public Shared Function GetAllLiegenschaften(ByVal ds As TORTERIODataSource) As DataTable
		Dim m_table As DataTable = Nothing
		Dim OldState As ConnectionState
		Try
			OldState = ds.Connection.State
			ds.OpenConnection()
			Dim s As String = My.Resources.sqlLiegList_SS()
			m_table = ds.RunQuery(s)
		Catch ex As Exception
			'Do Nothing
		Finally
			If OldState <> ConnectionState.Open Then
				ds.CloseConnection()
			End If
		End Try
		Return m_table
	End Function

	''' <summary>
	''' Lists each distinct property id from T_LIEGENSCHAFT.
	''' </summary>
	Public Shared Function GetDistinctLiegIDs(ByVal ds As TORTERIODataSource) As DataTable
		Dim m_table As DataTable = Nothing
		Dim OldState As ConnectionState
		Try
			OldState = ds.Connection.State
			ds.OpenConnection()
			Dim s As String = "SELECT DISTINCT T_LIEGENSCHAFT.Liegid FROM T_LIEGENSCHAFT"
			m_table = ds.RunQuery(s)
		Catch ex As Exception
			'Do Nothing
		Finally
			If OldState <> ConnectionState.Open Then
				ds.CloseConnection()
			End If
		End Try
		Return m_table
	End Function

	''' <summary>
	''' Len(RTrim(x + '')) &gt; 0 drops both blanks and NULLs. Under SQL Server's default null
	''' concatenation, NULL + '' stays NULL and Len(NULL) &gt; 0 is not true, while "   " trims to
	''' length 0.
	''' </summary>
	Public Shared Function GetDistinctWirtschaftskoerper(ByVal ds As TORTERIODataSource) As DataTable
		Dim m_table As DataTable = Nothing
		Dim OldState As ConnectionState
		Try
			OldState = ds.Connection.State
			ds.OpenConnection()
			Dim s As String = "	SELECT DISTINCT T_LIEGENSCHAFT.Wirtschaftskoerper FROM T_LIEGENSCHAFT WHERE Len(RTrim(T_LIEGENSCHAFT.Wirtschaftskoerper + ''))>0"
			m_table = ds.RunQuery(s)
		Catch ex As Exception
			'Do Nothing
		Finally
			If OldState <> ConnectionState.Open Then
				ds.CloseConnection()
			End If
		End Try
		Return m_table
	End Function

	''' <summary>
	''' Same blank and NULL filter as above, applied to the owner column.
	''' </summary>
	Public Shared Function GetDistinctEigentuemer(ByVal ds As TORTERIODataSource) As DataTable
		Dim m_table As DataTable = Nothing
		Dim OldState As ConnectionState
		Try
			OldState = ds.Connection.State
			ds.OpenConnection()
			Dim s As String = "	SELECT DISTINCT T_LIEGENSCHAFT.Eigentuemer FROM T_LIEGENSCHAFT WHERE Len(RTrim(T_LIEGENSCHAFT.Eigentuemer + ''))>0;"
			m_table = ds.RunQuery(s)
		Catch ex As Exception
			'Do Nothing
		Finally
			If OldState <> ConnectionState.Open Then
				ds.CloseConnection()
			End If
		End Try
		Return m_table
	End Function

	''' <summary>
	''' Builds "street postcode town" in one column. If any part is NULL the whole address is NULL
	''' and filtered out. If all parts are empty, the two separating spaces trim away to length 0
	''' and the address is filtered out too.
	''' </summary>
	Public Shared Function GetDistinctAdresse(ByVal ds As TORTERIODataSource) As DataTable
		Dim m_table As DataTable = Nothing
		Dim OldState As ConnectionState
		Try
			OldState = ds.Connection.State
			ds.OpenConnection()
			Dim s As String = "SELECT DISTINCT  t_liegenschaft.Strasse + ' ' + t_liegenschaft.PLZ + ' ' + t_liegenschaft.Ort AS adresse FROM T_LIEGENSCHAFT WHERE Len(RTrim(t_liegenschaft.Strasse + ' ' + t_liegenschaft.PLZ + ' ' + t_liegenschaft.Ort + ''))>0;"
			m_table = ds.RunQuery(s)
		Catch ex As Exception
			'Do Nothing
		Finally
			If OldState <> ConnectionState.Open Then
				ds.CloseConnection()
			End If
		End Try
		Return m_table
	End Function

	''' <summary>
	''' Same blank and NULL filter, applied to the object type column.
	''' </summary>
	Public Shared Function GetDistinctObjekttyp(ByVal ds As TORTERIODataSource) As DataTable
		Dim m_table As DataTable = Nothing
		Dim OldState As ConnectionState
		Try
			OldState = ds.Connection.State
			ds.OpenConnection()
			Dim s As String = "SELECT DISTINCT T_LIEGENSCHAFT.Objekttyp FROM T_LIEGENSCHAFT WHERE Len(RTrim(T_LIEGENSCHAFT.Objekttyp + ''))>0;"
			m_table = ds.RunQuery(s)
		Catch ex As Exception
			'Do Nothing
		Finally
			If OldState <> ConnectionState.Open Then
				ds.CloseConnection()
			End If
		End Try
		Return m_table
	End Function

	''' <summary>
	''' Returns every row of the qualities table. The survey id argument is not used in the query.
	''' </summary>
	Public Shared Function GetAllQualites(ByVal ds As TORTERIODataSource, ByVal ErhebungsID As Integer) As DataTable
		Dim m_table As DataTable = Nothing
		Dim OldState As ConnectionState
		Try
			OldState = ds.Connection.State
			ds.OpenConnection()
			Dim s As String = "Select * from t_fm_parkplatzerhebung_qualitaeten"
			m_table = ds.RunQuery(s)
		Catch ex As Exception
			'Do Nothing
		Finally
			If OldState <> ConnectionState.Open Then
				ds.CloseConnection()
			End If
		End Try
		Return m_table
	End Function

	''' <summary>
	''' Lists the fee lines of one survey, each joined to its quality name through qid. A fee line
	''' whose qid has no quality keeps NULL for qname.
	''' </summary>
	Public Shared Function GetAllQualitesByParkplatz(ByVal ds As TORTERIODataSource, ByVal ErhebungsID As Integer) As DataTable
		Dim m_table As DataTable = Nothing
		Dim OldState As ConnectionState
		Try
			OldState = ds.Connection.State
			ds.OpenConnection()
			Dim s As String = "Select a.id,qid,anzahl,kosten,beschreibung,qname,erhebungsID from t_fm_parkplatzerhebung_vergebuehrungen a "
			s = s & " left join t_fm_parkplatzerhebung_qualitaeten b on a.qid = b.id where erhebungsID =" & ErhebungsID
			m_table = ds.RunQuery(s)
		Catch ex As Exception
			'Do Nothing
		Finally
			If OldState <> ConnectionState.Open Then
				ds.CloseConnection()
			End If
		End Try
		Return m_table
	End Function

	''' <summary>
	''' ErhebungsIDs is inserted into IN(…) as text and must be a comma-separated list of ids such
	''' as "3,7,9".
	''' </summary>
	Public Shared Function GetAllQualitesByParkplatzIDs(ByVal ds As TORTERIODataSource, ByVal ErhebungsIDs As String) As DataTable
		Dim m_table As DataTable = Nothing
		Dim OldState As ConnectionState
		Try
			OldState = ds.Connection.State
			ds.OpenConnection()
			Dim s As String = "select * from T_FM_PARKPLATZERHEBUNG_VERGEBUEHRUNGEN where erhebungsID in (" & ErhebungsIDs & ") "
			m_table = ds.RunQuery(s)
		Catch ex As Exception
			'DO nothing
		Finally
			If OldState <> ConnectionState.Open Then
				ds.CloseConnection()
			End If
		End Try
		Return m_table
	End Function

	''' <summary>
	''' Returns the survey row with the given id, as a table of zero or one row.
	''' </summary>
	Public Shared Function GetAllParkplatzerhebungsdaten(ByVal ds As TORTERIODataSource, ByVal ErhebungsID As Integer) As DataTable
		Dim m_table As DataTable = Nothing
		Dim OldState As ConnectionState
		Try
			OldState = ds.Connection.State
			ds.OpenConnection()
			Dim s As String = "select * from t_fm_parkplatzerhebung where ID=" & ErhebungsID
			m_table = ds.RunQuery(s)
		Catch ex As Exception
			'DO Nothing
		Finally
			If OldState <> ConnectionState.Open Then
				ds.CloseConnection()
			End If
		End Try
		Return m_table
	End Function

	''' <summary>
	''' Same as GetAllParkplatzerhebungsdaten for a text list of ids such as "3,7,9".
	''' </summary>
	Public Shared Function GetAllParkplatzerhebungsdatenIDs(ByVal ds As TORTERIODataSource, ByVal ErhebungsIDs As String) As DataTable
		Dim m_table As DataTable = Nothing
		Dim OldState As ConnectionState
		Try
			OldState = ds.Connection.State
			ds.OpenConnection()
			Dim s As String = "select * from T_FM_PARKPLATZERHEBUNG where id in (" & ErhebungsIDs & ") "
			m_table = ds.RunQuery(s)
		Catch ex As Exception
			'DO Nothing
		Finally
			If OldState <> ConnectionState.Open Then
				ds.CloseConnection()
			End If
		End Try
		Return m_table
	End Function


	''' <summary>
	''' Returns every row of the service-unit lookup table.
	''' </summary>
	Public Shared Function GetAllDienststellen(ByVal ds As TORTERIODataSource) As DataTable
		Dim m_table As DataTable = Nothing
		Dim OldState As ConnectionState
		Try
			OldState = ds.Connection.State
			ds.OpenConnection()
			Dim s As String = "Select * from T_FM_PARKPLATZERHEBUNG_DIENTSTELLEN"
			m_table = ds.RunQuery(s)
		Catch ex As Exception
			'Do Nothing
		Finally
			If OldState <> ConnectionState.Open Then
				ds.CloseConnection()
			End If
		End Try
		Return m_table
	End Function

	Public Shared Sub UpdateParkplatzbogen(ByVal ds As TORTERIODataSource, ByVal DST_ID As Integer, ByVal VNAM As String, ByVal FNAM As String, ByVal TELNR As String, ByVal Email As String,
																												ByVal DVERNR As String, ByVal PNR As String, ByVal UID As Integer, ByVal Anmerkung As String, ByVal BogenID As Integer)
		Dim state = ds.Connection.State

		Try
			ds.OpenConnection()
			Dim cmd As DbCommand = ds.Connection.CreateCommand()
			Dim sql As String = "update t_fm_parkplatzerhebung set dst_id =" & DST_ID & ", vnam=@p0,fnam =@p1,telnr=@p2,email=@p3,dvernr=@p4,pnr=@p5,anmerkung=@p6, chuid=" & UID & ", chdat=getDate()"
			sql = sql & " where id=" & BogenID
			cmd.CommandText = sql
			AddValueParameters(cmd, VNAM, FNAM, TELNR, Email, DVERNR, PNR, Anmerkung)
			cmd.ExecuteNonQuery()
			cmd.Dispose()
			If state <> ConnectionState.Open Then
				ds.CloseConnection()
			End If
		Catch ex As Exception
			MsgBox("Es ist ein Fehler bei der Speicherung aufgetreten", MsgBoxStyle.Critical, )
			If Not ds Is Nothing Then
				If state <> ConnectionState.Open Then
					ds.CloseConnection()
				End If
			End If
		End Try
	End Sub

	Public Shared Sub UpdateParkplatzbogenDatatable(ByVal ds As TORTERIODataSource, ByVal Anzahl As Integer, ByVal Kosten As String, ByVal Beschreibung As String, ByVal UID As Integer, ByVal AutoID As Integer)
		Dim state = ds.Connection.State

		Try
			ds.OpenConnection()
			Dim cmd As DbCommand = ds.Connection.CreateCommand()
			Dim sql As String = "update t_fm_parkplatzerhebung_vergebuehrungen set anzahl=" & Anzahl & ", kosten=" & Kosten & ", beschreibung=@p0, chuid=" & UID & ",chdat=GetDate() where id=" & AutoID
			cmd.CommandText = sql
			AddValueParameters(cmd, Beschreibung)
			cmd.ExecuteNonQuery()
			cmd.Dispose()
			If state <> ConnectionState.Open Then
				ds.CloseConnection()
			End If
		Catch ex As Exception
			MsgBox("Es ist ein Fehler bei der Speicherung aufgetreten.", MsgBoxStyle.Critical, )
			If Not ds Is Nothing Then
				If state <> ConnectionState.Open Then
					ds.CloseConnection()
				End If
			End If
		End Try
	End Sub

	Public Shared Sub InsertParkplatzbogenDatatable(ByVal ds As TORTERIODataSource, ByVal ErhebungsID As Integer, ByVal QualitaetenID As Integer, ByVal Anzahl As Integer, ByVal Kosten As Integer, ByVal Beschreibung As String, ByVal UID As Integer)
		Dim state = ds.Connection.State

		Try
			ds.OpenConnection()
			Dim cmd As DbCommand = ds.Connection.CreateCommand()
			Dim sql As String = "insert into t_fm_parkplatzerhebung_vergebuehrungen(erhebungsid,qid,anzahl,kosten,beschreibung,cruid,crdat,chuid,chdat) values"
			sql = sql & "(" & ErhebungsID & "," & QualitaetenID & "," & Anzahl & "," & Kosten & ",@p0," & UID & ",GetDate()," & UID & ",GetDate())"
			cmd.CommandText = sql
			AddValueParameters(cmd, Beschreibung)
			cmd.ExecuteNonQuery()
			cmd.Dispose()
			If state <> ConnectionState.Open Then
				ds.CloseConnection()
			End If
		Catch ex As Exception
			MsgBox("Es ist ein Fehler bei der Speicherung aufgetreten.", MsgBoxStyle.Critical, )
			If Not ds Is Nothing Then
				If state <> ConnectionState.Open Then
					ds.CloseConnection()
				End If
			End If
		End Try
	End Sub

	Public Shared Function GetLiegenschaftsInfoByLiegId(ByVal ds As TORTERIODataSource, ByVal LiegID As String) As DataTable
		Dim m_table As DataTable = Nothing
		Dim OldState As ConnectionState
		Try
			OldState = ds.Connection.State
			ds.OpenConnection()
			Dim s As String = "select * from T_LIEGENSCHAFT where liegid=@p0"
			m_table = RunQueryWithValues(ds, s, LiegID)
		Catch ex As Exception
			'Do Nothing
		Finally
			If OldState <> ConnectionState.Open Then
				ds.CloseConnection()
			End If
		End Try
		Return m_table
	End Function

	Public Shared Function GetObjektInfoByLiegIDandObjektID(ByVal ds As TORTERIODataSource, ByVal LiegID As String, ByVal ObjID As String) As DataTable
		Dim m_table As DataTable = Nothing
		Dim OldState As ConnectionState
		Try
			OldState = ds.Connection.State
			ds.OpenConnection()
			Dim s As String = "select * from T_OBJEKT where liegid=@p0 AND ObjID=@p1"
			m_table = RunQueryWithValues(ds, s, LiegID, ObjID)
		Catch ex As Exception
			'Do Nothing
		Finally
			If OldState <> ConnectionState.Open Then
				ds.CloseConnection()
			End If
		End Try
		Return m_table
	End Function

	Public Shared Sub InsertParkplatzbogen(ByVal ds As TORTERIODataSource, ByVal LiegID As String, ByVal ObjID As String, ByVal DienstellenID As Integer, ByVal Vnam As String,
																				 ByVal Fnam As String, ByVal Tel As String, ByVal Email As String, ByVal PNR As String, ByVal DVNR As String, ByVal Anmerkung As String, ByVal UID As Integer)
		Dim state = ds.Connection.State

		Try
			ds.OpenConnection()
			Dim cmd As DbCommand = ds.Connection.CreateCommand()
			Dim sql As String = "insert into t_fm_parkplatzerhebung(liegid,objekt_id,dst_id,vnam,fnam,telnr,email,pnr,dvernr,cruid,crdat,chuid,chdat,anmerkung) values"
			sql = sql & "(@p0,@p1," & DienstellenID & ",@p2,@p3,@p4,@p5,@p6,@p7," & UID & ", getdate()," & UID & ",getdate(),@p8)"
			cmd.CommandText = sql
			AddValueParameters(cmd, LiegID, ObjID, Vnam, Fnam, Tel, Email, PNR, DVNR, Anmerkung)
			cmd.ExecuteNonQuery()
			cmd.Dispose()
			If state <> ConnectionState.Open Then
				ds.CloseConnection()
			End If
		Catch ex As Exception

			MsgBox("Es ist ein Fehler bei der Speicherung aufgetreten.", MsgBoxStyle.Critical, )
			If Not ds Is Nothing Then
				If state <> ConnectionState.Open Then
					ds.CloseConnection()
				End If
			End If
		End Try
	End Sub

	''' <summary>
	''' Returns the highest survey id. An empty table gives NULL from MAX. CInt on DBNull throws,
	''' and the Catch leaves id at its default 0, which is also the result of any other failure.
	''' </summary>
	Public Shared Function GetMaxIDParkplatzerhebung(ByVal ds As TORTERIODataSource) As Integer
		Dim m_table As DataTable = Nothing
		Dim id As Integer

		Dim OldState As ConnectionState
		Try
			OldState = ds.Connection.State
			ds.OpenConnection()
			Dim s As String = "select max(id) as maxid from t_fm_parkplatzerhebung"
			m_table = ds.RunQuery(s)
			Dim row As DataRow = m_table.Rows(0)
			id = CInt(row("maxid"))
		Catch ex As Exception
			'Do Nothing
		Finally
			If OldState <> ConnectionState.Open Then
				ds.CloseConnection()
			End If
		End Try
		Return id
	End Function

	''' <summary>
	''' Same insert as InsertParkplatzbogenDatatable, but Kosten arrives as text. It must be a
	''' numeric literal with a period, such as "12.50".
	''' </summary>
	Public Shared Sub InsertParkplatzbogenVergebuehrung(ByVal ds As TORTERIODataSource, ByVal ErhebungsID As Integer, ByVal QID As Integer, ByVal Anzahl As Integer, ByVal Kosten As String, ByVal Beschreibung As String, ByVal UID As Integer)
		Dim state = ds.Connection.State

		Try
			ds.OpenConnection()
			Dim cmd As DbCommand = ds.Connection.CreateCommand()
			Dim sql As String = "insert into t_fm_parkplatzerhebung_vergebuehrungen(erhebungsid,qid,anzahl,kosten,beschreibung,cruid,crdat,chuid,chdat) values "
			sql = sql & "(" & ErhebungsID & "," & QID & "," & Anzahl & "," & Kosten & ",@p0," & UID & ",GetDate()," & UID & ",GetDate())"
			cmd.CommandText = sql
			AddValueParameters(cmd, Beschreibung)
			cmd.ExecuteNonQuery()
			cmd.Dispose()
			If state <> ConnectionState.Open Then
				ds.CloseConnection()
			End If
		Catch ex As Exception
			MsgBox("Es ist ein Fehler bei der Speicherung aufgetreten.", MsgBoxStyle.Critical, )
			If Not ds Is Nothing Then
				If state <> ConnectionState.Open Then
					ds.CloseConnection()
				End If
			End If
		End Try
	End Sub

	''' <summary>
	''' Deletes one fee line by its id.
	''' </summary>
	Public Shared Sub DeleteParkplatzbogenVergebuehrung(ByVal ds As TORTERIODataSource, ByVal AutoID As Integer)
		Dim state = ds.Connection.State

		Try
			ds.OpenConnection()
			Dim cmd As DbCommand = ds.Connection.CreateCommand()
			Dim sql As String = "delete from t_fm_parkplatzerhebung_vergebuehrungen where id =" & AutoID
			cmd.CommandText = sql
			cmd.ExecuteNonQuery()
			cmd.Dispose()
			If state <> ConnectionState.Open Then
				ds.CloseConnection()
			End If
		Catch ex As Exception
			MsgBox("Es ist ein Fehler bei der Löschung aufgetreten.", MsgBoxStyle.Critical, )
			If Not ds Is Nothing Then
				If state <> ConnectionState.Open Then
					ds.CloseConnection()
				End If
			End If
		End Try
	End Sub

	''' <summary>
	''' Closes a survey by stamping end_date with the server time instead of deleting the row.
	''' </summary>
	Public Shared Sub SetEndateParkplatzerhebung(ByVal ds As TORTERIODataSource, ByVal AutoID As Integer)
		Dim state = ds.Connection.State

		Try
			ds.OpenConnection()
			Dim cmd As DbCommand = ds.Connection.CreateCommand()
			Dim sql As String = "update t_fm_parkplatzerhebung set end_date=GetDate() where id =" & AutoID
			cmd.CommandText = sql
			cmd.ExecuteNonQuery()
			cmd.Dispose()
			If state <> ConnectionState.Open Then
				ds.CloseConnection()
			End If
		Catch ex As Exception
			MsgBox("Es ist ein Fehler bei der Löschung aufgetreten.", MsgBoxStyle.Critical, )
			If Not ds Is Nothing Then
				If state <> ConnectionState.Open Then
					ds.CloseConnection()
				End If
			End If
		End Try
	End Sub

	''' <summary>
	''' AutoID is a comma-separated id list inserted into IN(…), so "3,7" closes both surveys.
	''' </summary>
	Public Shared Sub SetEndateParkplatzerhebungIDs(ByVal ds As TORTERIODataSource, ByVal AutoID As String)
		Dim state = ds.Connection.State

		Try
			ds.OpenConnection()
			Dim cmd As DbCommand = ds.Connection.CreateCommand()
			Dim sql As String = "update T_FM_PARKPLATZERHEBUNG set end_date = getdate() where id in (" & AutoID & ") "
			cmd.CommandText = sql
			cmd.ExecuteNonQuery()
			cmd.Dispose()
			If state <> ConnectionState.Open Then
				ds.CloseConnection()
			End If
		Catch ex As Exception
			MsgBox("Es ist ein Fehler bei der Löschung aufgetreten.", MsgBoxStyle.Critical, )
			If Not ds Is Nothing Then
				If state <> ConnectionState.Open Then
					ds.CloseConnection()
				End If
			End If
		End Try
	End Sub

	Public Shared Function GetCntLieIDByLiegID(ByVal ds As TORTERIODataSource, ByVal LiegID As String) As Integer
		Dim m_table As DataTable = Nothing
		Dim c As Integer
		Dim OldState As ConnectionState
		Try
			OldState = ds.Connection.State
			ds.OpenConnection()
			Dim s As String = "select count(liegid) as cntliegid from t_fm_parkplatzerhebung where liegid=@p0"
			m_table = RunQueryWithValues(ds, s, LiegID)
			Dim row As DataRow
			row = m_table.Rows(0)
			c = CInt(row("cntliegid"))
		Catch ex As Exception
			'Do Nothing
		Finally
			If OldState <> ConnectionState.Open Then
				ds.CloseConnection()
			End If
		End Try
		Return c
	End Function

	''' <summary>
	''' Wraps one DataRow and exposes its columns as typed read-only properties. Values are
	''' converted implicitly. A NULL column throws on read, except RKV_ID, which goes through
	''' ToString and returns "". RKV_Len requires an RKV_LEN column in the source table.
	''' </summary>
	Public Class FM_ParkRow

		Private m_Row As DataRow

		Public Sub New(ByVal dr As DataRow)
			m_Row = dr
		End Sub

		Public ReadOnly Property VersionId As Integer
			Get
				Return m_Row("VERSION_ID")
			End Get
		End Property
		Public ReadOnly Property AbtId As Integer
			Get
				Return m_Row("ABT_ID")
			End Get
		End Property
		Public ReadOnly Property PNR As String
			Get
				Return m_Row("PNR")
			End Get
		End Property
		Public ReadOnly Property DVERNR As String
			Get
				Return m_Row("DVERNR")
			End Get
		End Property
		Public ReadOnly Property IDENT As String
			Get
				Return m_Row("IDENT")
			End Get
		End Property
		''' <summary>
		''' A nonzero PFREI converts to True, so the -1 written by ParkMakeFree reads as free.
		''' </summary>
		Public ReadOnly Property PFrei As Boolean
			Get
				Return m_Row("PFREI")
			End Get
		End Property
		Public ReadOnly Property UAbteilung As String
			Get
				Return m_Row("UABTEILUNG")
			End Get
		End Property
		Public ReadOnly Property Bemerkung As String
			Get
				Return m_Row("BEMERKUNG")
			End Get
		End Property
		Public ReadOnly Property PNum As Integer
			Get
				Return m_Row("PNUM")
			End Get
		End Property
		Public ReadOnly Property FNAM As String
			Get
				Return m_Row("FNAM")
			End Get
		End Property
		Public ReadOnly Property VNAM As String
			Get
				Return m_Row("VNAM")
			End Get
		End Property
		Public ReadOnly Property DSTNRK As String
			Get
				Return m_Row("DSTNRK")
			End Get
		End Property
		Public ReadOnly Property DSTNRZK As String
			Get
				Return m_Row("DSTNRZK")
			End Get
		End Property

		Public ReadOnly Property RKV_ID As String
			Get
				Return m_Row("RKV_ID").ToString
			End Get
		End Property

		Public ReadOnly Property RKV_Len As Integer
			Get
				Return m_Row("RKV_LEN")
			End Get
		End Property

		Public ReadOnly Property RowId As Integer
			Get
				Return m_Row("ROW_ID")
			End Get
		End Property

		Public ReadOnly Property CRUID As Integer
			Get
				Return m_Row("CRUID")
			End Get
		End Property
		Public ReadOnly Property CRDAT As Integer
			Get
				Return m_Row("CRDAT")
			End Get
		End Property
		Public ReadOnly Property CHUID As Integer
			Get
				Return m_Row("CHUID")
			End Get
		End Property
		Public ReadOnly Property CHDAT As Integer
			Get
				Return m_Row("CHDAT")
			End Get
		End Property

		''' <summary>
		''' Gives access to the wrapped row itself, for columns that have no property here.
		''' </summary>
		Public ReadOnly Property DataRow As DataRow
			Get
				Return m_Row
			End Get
		End Property
	End Class

End Class
