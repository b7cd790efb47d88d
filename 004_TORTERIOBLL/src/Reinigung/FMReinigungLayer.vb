' Reads and writes cleaning data: cleaning areas in T_REINBER with their extras in
' T_REINBER_ZUSATZ, cleaning categories in T_REINKAT, and per-room cleaning assignments in
' T_FM_REINIGUNG keyed by version, RKV_ID and Gewerk. Every method is Shared and keeps no state.
' Each one either runs its own SQL on the passed data source or fills an InsertUpateManager, whose
' data parameters become columns and whose where parameters select rows, before calling
' PerformInsert or PerformUpdate. For assignment writes, a row ID of -1 means insert, which is the
' value GetRowID returns when no row exists. ID lists are sent as comma-joined strings and split
' in SQL by dbo.spSplitString.
Imports System.Data.Common
Imports TORTERIO.BLL.WebApiBase
Imports TORTERIO.SQL
Imports TORTERIO.XMLStructure

Namespace Reinigung
	Public Class FMReinigungLayer
		''' <summary>
		''' Returns the areas of the given object plus those stored under a key built from its first
		''' six characters and '-000'. For example, objId "123456-789" matches LIEG_ID "123456-789"
		''' or "123456-000". Results are sorted by name.
		''' </summary>
		<TORTERIO.BLL.WebApiBase.WebFunction("reinigung")>
		Public Shared Function GetReinigungsBereiche(ds As TORTERIODataSource, objId As String) As DataTable
			Return ds.RunQuery("SELECT REINBER_ID,REINBER_BEZ FROM T_REINBER WHERE LIEG_ID=@objid OR LIEG_ID= LEFT(@objid,6) + '-000' ORDER BY REINBER_BEZ", ds.GetNewParameter("@objid", objId))
		End Function
		''' <summary>
		''' Removes only the T_REINBER row. The T_REINBER_ZUSATZ row with the same ID is removed by
		''' DeleteReinigungsbereichZusatz, so removing an area completely takes both calls.
		''' </summary>
		Public Shared Sub DeleteReinigungsbereich(ds As TORTERIODataSource, berid As String)
			Dim sql = "DELETE FROM T_REINBER WHERE REINBER_ID=@reinber_id"
			ds.ExcecuteNonQuery(sql, ds.GetNewParameter("@reinber_id", berid))

		End Sub
		Public Shared Sub DeleteReinigungsbereichZusatz(ds As TORTERIODataSource, berid As String)
			Dim sql = "DELETE FROM T_REINBER_ZUSATZ WHERE REINBER_ID=@reinber_id"
			ds.ExcecuteNonQuery(sql, ds.GetNewParameter("@reinber_id", berid))

		End Sub
		''' <summary>
		''' An insert writes ID, name and LIEG_ID, so reinberid must be a new ID, such as the one
		''' GetNewReinigungsbereichID computes. An update changes only REINBER_BEZ, so an area
		''' cannot be moved to another LIEG_ID through this method.
		''' </summary>
		Public Shared Sub InsertUpdateReinigunsBereich(ds As TORTERIODataSource, isInsert As Boolean, reinberid As Integer, bezeichnung As String, liegid As String)
			Dim ium As New InsertUpateManager(ds, "T_REINBER")
			ium.AddDataParameter("REINBER_BEZ", bezeichnung)

			If isInsert Then
				ium.AddDataParameter("REINBER_ID", reinberid)
				ium.AddDataParameter("LIEG_ID", liegid)
				ium.PerformInsert()
			Else
				ium.AddWhereParameter("REINBER_ID", reinberid)
				ium.PerformUpdate()
			End If
		End Sub
		''' <summary>
		''' Company, condition and PERS_ID are written in both branches. REINBER_ID is a data column
		''' on insert and the row key on update. A True result from
		''' CheckReinigungsBereichZusatzExist corresponds to the update branch.
		''' </summary>
		Public Shared Sub InsertUpdateReinigungsBereichZusatz(ds As TORTERIODataSource, isInsert As Boolean, reinberid As Integer, firma As Integer, condition As Integer, pnr As String)
			Dim ium As New InsertUpateManager(ds, "T_REINBER_ZUSATZ")
			ium.AddDataParameter("FIRMA_ID", firma)
			ium.AddDataParameter("COND_ID", condition)
			ium.AddDataParameter("PERS_ID", pnr)
			If isInsert Then
				ium.AddDataParameter("REINBER_ID", reinberid)
				ium.PerformInsert()
			Else
				ium.AddWhereParameter("REINBER_ID", reinberid)
				ium.PerformUpdate()
			End If
		End Sub

		''' <summary>
		''' Casts the text IDs to int so the maximum is numeric, then adds one. IDs "9" and "41"
		''' give 42, whereas a text maximum would be "9". An empty table or a NULL maximum yields 1.
		''' The ID is only computed, not reserved.
		''' </summary>
		Public Shared Function GetNewReinigungsbereichID(ds As TORTERIODataSource) As Integer
			Dim reinberid As Integer = 0
			Dim sql As String = "SELECT Max(cast(reinber_id as int)) as BerID FROM T_REINBER"
			Dim dt As DataTable
			dt = ds.RunQuery(sql)
			If Not dt Is Nothing AndAlso dt.Rows.Count > 0 AndAlso Not IsDBNull(dt.Rows(0)("BerID")) Then
				reinberid = dt.Rows(0)("BerID")
			End If
			reinberid = reinberid + 1
			Return (reinberid)
		End Function
		Public Shared Function CheckReinigungsBereichZusatzExist(ds As TORTERIODataSource, berid As Integer) As Boolean
			Dim sql As String = "SELECT REINBER_ID FROM T_REINBER_ZUSATZ WHERE REINBER_ID=@reinber_id"
			Dim dt As DataTable = ds.RunQuery(sql, ds.GetNewParameter("@reinber_id", berid))
			If Not dt Is Nothing AndAlso dt.Rows.Count > 0 Then Return True
			Return False
		End Function

		''' <summary>
		''' Orders by REINKAT_DEF converted to nvarchar(300), so rows compare on at most their first
		''' 300 characters.
		''' </summary>
		<TORTERIO.BLL.WebApiBase.WebFunction("reinigung")>
		Public Shared Function GetAllReinCategories(ds As TORTERIODataSource) As DataTable
			Return ds.RunQuery("SELECT * FROM T_REINKAT order by convert(nvarchar(300),REINKAT_DEF)")
		End Function
		''' <summary>
		''' The optional Integer parameters default to 0, not Nothing. Once boxed into SaveRein's
		''' Object parameters, they pass its IsNot Nothing checks, so those columns are written as
		''' 0. Only String options left as Nothing are skipped.
		''' </summary>
		<TORTERIO.BLL.WebApiBase.WebFunction("reinigung")>
		Public Shared Sub SaveRein_WEB(ds As TORTERIODataSource, security As Secure.Interface.SecurityProviderBase,
									   VersID As String,
									   RKVIDs As Dictionary(Of String, Integer),
									   GewerkId As Integer,
									   Optional ReinKatId As Integer = Nothing,
									   Optional ReinInt As Integer = Nothing,
									   Optional ReinIntEin As String = Nothing,
									   Optional ReinIntN As Integer = Nothing,
									   Optional ReinIntNEin As String = Nothing,
									   Optional ReinIntNDauer As Integer = Nothing,
									   Optional ReinIntNDauerEin As String = Nothing,
									   Optional ReinIntNBeschr As String = Nothing,
									   Optional ReinAufschlag As Integer = Nothing,
									   Optional ReinBerId As Integer = Nothing,
										   Optional ReinVerstellung As Integer = Nothing)
			' The user ID comes from the security provider rather than from the request, and it is
			' stamped on every row written below.
			Dim UID As Integer = security.CurrentUser.ID
			' Each key is an RKV_ID and each value its ROW_ID, where -1 asks SaveRein to insert.
			' Every room in the dictionary receives the same settings.
			For Each kvp In RKVIDs
				SaveRein(ds, VersID, kvp.Key, GewerkId, UID, kvp.Value, ReinKatId, ReinInt, ReinIntEin, ReinIntN, ReinIntNEin, ReinIntNDauer, ReinIntNDauerEin, ReinIntNBeschr, ReinAufschlag, ReinBerId, ReinVerstellung)
			Next
		End Sub
		''' <summary>
		''' The optional values are typed Object so that Nothing can mean "leave this column out of
		''' the statement". On update this keeps the stored value; on insert it leaves the column to
		''' the database.
		''' </summary>
		Public Shared Sub SaveRein(ds As TORTERIODataSource, VersID As String, RKVID As String, GewerkId As Integer, UID As Integer, RowID As Integer,
								   Optional ReinKatId As Object = Nothing,
								   Optional ReinInt As Object = Nothing,
								   Optional ReinIntEin As Object = Nothing,
								   Optional ReinIntN As Object = Nothing,
								   Optional ReinIntNEin As Object = Nothing,
								   Optional ReinIntNDauer As Object = Nothing,
								   Optional ReinIntNDauerEin As Object = Nothing,
								   Optional ReinIntNBeschr As Object = Nothing,
									Optional ReinAufschlag As Object = Nothing,
								   Optional ReinBerId As Object = Nothing,
								   Optional ReinVerstellung As Object = Nothing)

			Dim ium As New InsertUpateManager(ds, "T_FM_REINIGUNG")
			ium.AddDataParameter("VERS_ID", VersID)
			ium.AddDataParameter("RKV_ID", RKVID)
			ium.AddDataParameter("GEWERK_ID", GewerkId)
			If ReinKatId IsNot Nothing Then ium.AddDataParameter("REINKAT_ID", ReinKatId)
			If ReinBerId IsNot Nothing Then ium.AddDataParameter("REINBER_ID", ReinBerId)
			If ReinInt IsNot Nothing Then ium.AddDataParameter("RAUM_REIN_INT", ReinInt)
			If ReinIntEin IsNot Nothing Then ium.AddDataParameter("RAUM_REIN_INT_EINHEIT", ReinIntEin)
			If ReinIntN IsNot Nothing Then ium.AddDataParameter("RAUM_REIN_INTN", ReinIntN)
			If ReinIntNEin IsNot Nothing Then ium.AddDataParameter("RAUM_REIN_INTN_EINHEIT", ReinIntNEin)
			If ReinIntNDauer IsNot Nothing Then ium.AddDataParameter("RAUM_REIN_INTN_DAUER", ReinIntNDauer)
			If ReinIntNDauerEin IsNot Nothing Then ium.AddDataParameter("RAUM_REIN_INTN_DAUEREINHEIT", ReinIntNDauerEin)
			If ReinIntNBeschr IsNot Nothing Then ium.AddDataParameter("RAUM_REIN_INTN_BESCHREIBUNG", ReinIntNBeschr)
			If ReinAufschlag IsNot Nothing Then ium.AddDataParameter("RAUM_REIN_AUFSCHLAG", ReinAufschlag)
			If ReinVerstellung IsNot Nothing Then ium.AddDataParameter("RAUM_REIN_VERSTELLUNGSGRAD", ReinVerstellung)

			' -1 is the same sentinel GetRowID returns when no row exists. New rows get creation
			' stamps; existing rows get change stamps and are matched by ROW_ID alone.
			If RowID = -1 Then
				ium.AddCRParameters(UID)
				ium.PerformInsert()
			Else
				ium.AddCHParameters(UID)
				ium.AddWhereParameter("ROW_ID", RowID)
				ium.PerformUpdate()
			End If
		End Sub

		''' <summary>
		''' Returns the ROW_ID of the first row found for the room and version, or -1 when none is
		''' found, so the result can be passed straight to SaveRein as RowID.
		''' </summary>
		Public Shared Function GetRowID(ds As TORTERIODataSource, VersID As Integer, RKVID As String, GewerkId As Integer) As Integer
			Dim dt = ds.RunQuery("SELECT ROW_ID FROM T_FM_REINIGUNG WHERE RKV_ID=@rkvid AND VERS_ID=@versID", ds.GetNewParameter("@rkvid", RKVID), ds.GetNewParameter("@versID", VersID))
			' If RunQuery returns Nothing, the null-conditional makes this test false, and -1 is
			' returned.
			If dt?.Rows.Count > 0 AndAlso Not IsDBNull(dt.Rows(0)("ROW_ID")) Then
				Return CInt(dt.Rows(0)("ROW_ID"))
			End If
			Return -1
		End Function


		''' <summary>
		''' Unlike SaveRein, every column is written regardless of value. Creation stamps are always
		''' added, so the update in UpdateReinRow sends them too.
		''' </summary>
		Private Shared Function GetReinRowIUM(ds As TORTERIODataSource, VersID As Integer, RKVID As String, GewerkId As Integer, ReinKatId As Integer, ReinInt As Single, ReinIntEin As String,
											  ReinIntN As String, ReinIntNEin As String, ReinIntNDauer As Single, ReinIntNDauerEin As String, ReinIntNBeschr As String, ReinAufschlag As Double,
											  ReinBerId As Object, UID As Integer, ReinVerstellung As Integer) As InsertUpateManager
			Dim ium As New InsertUpateManager(ds, "T_FM_REINIGUNG")

			ium.AddCRParameters(UID)
			ium.AddDataParameter("VERS_ID", VersID)
			ium.AddDataParameter("RKV_ID", RKVID)
			ium.AddDataParameter("GEWERK_ID", GewerkId)
			ium.AddDataParameter("REINKAT_ID", ReinKatId)
			ium.AddDataParameter("RAUM_REIN_INT", ReinInt)
			ium.AddDataParameter("RAUM_REIN_INT_EINHEIT", ReinIntEin)
			ium.AddDataParameter("RAUM_REIN_INTN", ReinIntN)
			ium.AddDataParameter("RAUM_REIN_INTN_EINHEIT", ReinIntNEin)
			ium.AddDataParameter("RAUM_REIN_INTN_DAUER", ReinIntNDauer)
			ium.AddDataParameter("RAUM_REIN_INTN_DAUEREINHEIT", ReinIntNDauerEin)
			ium.AddDataParameter("RAUM_REIN_INTN_BESCHREIBUNG", ReinIntNBeschr)
			ium.AddDataParameter("RAUM_REIN_AUFSCHLAG", ReinAufschlag)
			ium.AddDataParameter("REINBER_ID", ReinBerId)
			ium.AddDataParameter("RAUM_REIN_VERSTELLUNGSGRAD", ReinVerstellung)

			Return ium
		End Function

		''' <summary>
		''' ReinVerstellung comes before ReinBerId here but after UID in GetReinRowIUM, so argument
		''' order differs between the two. Appending "" turns ReinBerId into text, and Nothing
		''' becomes an empty string.
		''' </summary>
		Public Shared Sub InsertReinRow(ds As TORTERIODataSource, VersID As Integer, RKVID As String, GewerkId As Integer, ReinKatId As Integer, ReinInt As Single, ReinIntEin As String,
										ReinIntN As String, ReinIntNEin As String, ReinIntNDauer As Single, ReinIntNDauerEin As String, ReinIntNBeschr As String, ReinAufschlag As Double,
										ReinVerstellung As Integer, ReinBerId As Object, UID As Integer)
			Dim ium As InsertUpateManager = GetReinRowIUM(ds, VersID, RKVID, GewerkId, ReinKatId, ReinInt, ReinIntEin, ReinIntN, ReinIntNEin,
														  ReinIntNDauer, ReinIntNDauerEin, ReinIntNBeschr, ReinAufschlag, ReinBerId & "", UID, ReinVerstellung)
			ium.PerformInsert()
		End Sub

		''' <summary>
		''' ReinVorstellung is passed into the RAUM_REIN_VERSTELLUNGSGRAD slot. All columns are
		''' rewritten for the row matched by RowId.
		''' </summary>
		Public Shared Sub UpdateReinRow(ds As TORTERIODataSource, VersID As Integer, RKVID As String, GewerkId As Integer, ReinKatId As Integer, ReinInt As Single, ReinIntEin As String,
										ReinIntN As String, ReinIntNEin As String, ReinIntNDauer As Single, ReinIntNDauerEin As String, ReinIntNBeschr As String, ReinAufschlag As Double,
										ReinVorstellung As Integer, ReinBerId As Object, UID As Integer, RowId As Integer)

			Dim ium As InsertUpateManager = GetReinRowIUM(ds, VersID, RKVID, GewerkId, ReinKatId, ReinInt, ReinIntEin, ReinIntN, ReinIntNEin,
										ReinIntNDauer, ReinIntNDauerEin, ReinIntNBeschr, ReinAufschlag, ReinBerId & "", UID, ReinVorstellung)

			ium.AddWhereParameter("ROW_ID", RowId)
			ium.PerformUpdate()
		End Sub

		''' <summary>
		''' Keeps the rows rather than deleting them. It sets the category to -1 and the intervals
		''' and duration to 0, and records the change user. Every row with matching version, Gewerk
		''' and RKV_ID is affected.
		''' </summary>
		Public Shared Sub DeleteReinRow(ds As TORTERIODataSource, VersID As Integer, RKVID As String, GewerkId As Integer, UID As Integer)
			Dim ium As New InsertUpateManager(ds, "T_FM_REINIGUNG")
			ium.AddDataParameter("REINKAT_ID", -1)
			ium.AddDataParameter("RAUM_REIN_INT", 0)
			ium.AddDataParameter("RAUM_REIN_INTN", 0)
			ium.AddDataParameter("RAUM_REIN_INTN_DAUER", 0)
			ium.AddCHParameters(UID)

			ium.AddWhereParameter("VERS_ID", VersID)
			ium.AddWhereParameter("Gewerk_Id", GewerkId)
			ium.AddWhereParameter("RKV_ID", RKVID)

			ium.PerformUpdate()
		End Sub

		''' <summary>
		''' Physically deletes the rows. The IDs are joined into one parameter, for example {3, 7,
		''' 9} becomes "3,7,9", which dbo.spSplitString splits back on the server.
		''' </summary>
		<TORTERIO.BLL.WebApiBase.WebFunction("reinigung")>
		Public Shared Function ClearZuweisung(ds As TORTERIODataSource, RowIDs As List(Of Integer)) As Boolean
			Dim sql = "Delete FROM T_FM_REINIGUNG WHERE ROW_ID in (select * from dbo.spSplitString(@rowIDs, ','))"

			Return ds.ExcecuteNonQuery(sql, ds.GetNewParameter("@rowIDs", String.Join(",", RowIDs)))

		End Function

		''' <summary>
		''' NAME appends the rate only when m2ProStd is not NULL; otherwise the bracketed part is
		''' NULL and ISNULL replaces it with ''. For example, "Büro" with 250 becomes "Büro (250
		''' m2/h)", and with no rate it stays "Büro".
		''' </summary>
		<TORTERIO.BLL.WebApiBase.WebFunction("reinigung")>
		Public Shared Function GetReinCategories(ds As TORTERIODataSource) As DataTable
			Return ds.RunQuery("SELECT REINKAT_BEZ, REINKAT_BEZ + ISNULL(' (' + lower(m2ProStd) + ' m2/h)','') as NAME, REINKAT_ID,m2ProStd FROM T_REINKAT ORDER BY REINKAT_BEZ")
		End Function

		''' <summary>
		''' The rkvid argument is matched against LIEG_ID. The left join keeps areas without a
		''' T_REINBER_ZUSATZ row, leaving their company, condition and person columns NULL. An empty
		''' name is shown as a placeholder, for example "(leere Bezeichnung) (17)" for ID 17, and
		''' rows sort by that displayed text.
		''' </summary>
		<TORTERIO.BLL.WebApiBase.WebFunction("reinigung")>
		Public Shared Function GetReinBers(ds As TORTERIODataSource, rkvid As String) As DataTable
			Dim sql As String = "SELECT T_REINBER.REINBER_ID, 
				CASE WHEN T_REINBER.REINBER_BEZ IS NULL OR LEN(T_REINBER.REINBER_BEZ)=0 THEN
					'(leere Bezeichnung) (' + T_REINBER.REINBER_ID + ')'
				ELSE
					T_REINBER.REINBER_BEZ
				END AS REINBER_BEZ,
				T_REINBER.REINBER_BEZ, T_REINBER.LIEG_ID, T_REINBER_ZUSATZ.FIRMA_ID, T_REINBER_ZUSATZ.COND_ID,
				PERS_ID,
				dbo.PnrsToNames(T_REINBER_ZUSATZ.PERS_ID,';',',','')  as 'PersonZuw'
				FROM T_REINBER LEFT JOIN T_REINBER_ZUSATZ ON T_REINBER.REINBER_ID = T_REINBER_ZUSATZ.REINBER_ID
				WHERE T_REINBER.LIEG_ID=@liegid
				ORDER BY
				CASE WHEN T_REINBER.REINBER_BEZ IS NULL OR LEN(T_REINBER.REINBER_BEZ)=0 THEN
					'(leere Bezeichnung) (' + T_REINBER.REINBER_ID + ')'
				ELSE
					T_REINBER.REINBER_BEZ
				END"

			Return ds.RunQuery(sql, ds.GetNewParameter("@liegid", rkvid))
		End Function


		''' <summary>
		''' The new ID is the numeric maximum plus one, or 1 for an empty table. Only name and
		''' definition are set; the other columns are filled later through UpdateReinKat.
		''' </summary>
		Public Shared Sub InsertReinKat(ds As TORTERIODataSource, name As String, definition As String)
			Dim sql As String = "INSERT INTO T_REINKAT (REINKAT_ID,REINKAT_BEZ,REINKAT_DEF) VALUES (@id,@name,@definition)"
			Dim lastID As Object = ds.GetValue("SELECT Max(Convert(int,REINKAT_ID)) FROM T_REINKAT")
			If lastID Is Nothing OrElse IsDBNull(lastID) Then lastID = 0
			lastID = CInt(lastID) + 1

			ds.ExcecuteNonQuery(sql, ds.GetNewParameter("@id", lastID), ds.GetNewParameter("@name", name), ds.GetNewParameter("@definition", definition))

		End Sub
		''' <summary>
		''' A blank m2prostd stores DBNull and so clears the rate. Text that does not parse throws
		''' an exception with a German message naming the column, and nothing is written.
		''' </summary>
		Public Shared Sub UpdateReinKat(ds As TORTERIODataSource, id As String, bez As String, def As String, taetigkeiten As String, m2prostd As String)
			Dim ium As New InsertUpateManager(ds, "T_REINKAT")
			Dim m2prostdout As Object = Nothing
			If Not String.IsNullOrWhiteSpace(m2prostd) Then
				' The Object variable is passed to the ByRef Double parameter through Visual
				' Basic's copy-in/copy-out conversion, so it ends up holding a boxed Double.
				' Parsing follows the current culture.
				If Not Double.TryParse(m2prostd, m2prostdout) Then
					Throw New Exception("Der Wert """ & m2prostd.ToString() & """ in der Spalte ""m2/h"" konnte nicht in eine Zahl konvertiert werden.")
				End If
			Else
				m2prostdout = DBNull.Value
			End If
			ium.AddDataParameter("REINKAT_BEZ", bez)
			ium.AddDataParameter("REINKAT_DEF", def)
			ium.AddDataParameter("m2ProStd", m2prostdout)
			ium.AddDataParameter("Taetigkeiten", taetigkeiten)
			ium.AddWhereParameter("REINKAT_ID", id)
			ium.PerformUpdate()
		End Sub

		Public Shared Sub DeleteReinKat(ds As TORTERIODataSource, id As Integer)
			Dim sql As String = "DELETE FROM T_REINKAT WHERE REINKAT_ID=" & id
			ds.ExcecuteNonQuery(sql)
		End Sub

		''' <summary>
		''' GetValue yields the first matching REINKAT_ID, or Nothing when no assignment row uses
		''' the category.
		''' </summary>
		Public Shared Function IsReinKatUsed(ds As TORTERIODataSource, id As Integer) As Boolean
			Dim sql As String = "SELECT REINKAT_ID FROM T_FM_REINIGUNG WHERE REINKAT_ID=" & id
			Dim result As Object = ds.GetValue(sql)
			If result IsNot Nothing AndAlso Not IsDBNull(id) Then Return True
			Return False
		End Function

		''' <summary>
		''' The dictionary keys are not read; each row's own reinkat_id selects the record. A
		''' missing m2prostd becomes "", which UpdateReinKat stores as DBNull. A present value is
		''' converted to text and parsed back there.
		''' </summary>
		<WebFunction("reinigung", requestType:=WebFunction.RequestTypes.POST)>
		Public Shared Sub UpdateReinKatWeb(ds As TORTERIODataSource, changes As Dictionary(Of Integer, ReinKatRow))
			For Each kvp In changes
				Dim row = kvp.Value
				UpdateReinKat(ds, row.reinkat_id, row.reinkat_bez, row.reinkat_def, row.taetigkeiten, If(row.m2prostd.HasValue, row.m2prostd.Value, ""))
			Next
		End Sub

		''' <summary>
		''' Rows are selected when the first 14 characters of RKV_ID appear in gesId's list, so one
		''' entry covers every room ID that starts with it. Creation and change user names come from
		''' two separate ixUser joins.
		''' </summary>
		Public Shared Function GetPublishAllInfo(ds As TORTERIODataSource, gesId As String, versionID As String) As DataTable
			Dim sql As String = "SELECT    
				T_FM_REINIGUNG.REINBER_ID,T_FM_REINIGUNG.REINKAT_ID,T_REINKAT.REINKAT_BEZ, T_REINBER.REINBER_BEZ, 
				T_FM_REINIGUNG.RAUM_REIN_INT, T_FM_REINIGUNG.RAUM_REIN_INT_EINHEIT, T_FM_REINIGUNG.RAUM_REIN_INTN, 
				T_FM_REINIGUNG.RAUM_REIN_INTN_EINHEIT, T_FM_REINIGUNG.RAUM_REIN_INTN_DAUER, 
				T_FM_REINIGUNG.RAUM_REIN_INTN_DAUEREINHEIT, T_FM_REINIGUNG.RAUM_REIN_INTN_BESCHREIBUNG, 
				T_FM_REINIGUNG.RAUM_REIN_AUFSCHLAG, T_FM_REINIGUNG.RAUM_REIN_VERSTELLUNGSGRAD,  T_FM_REINIGUNG.RKV_ID,
				T_FM_VERSION.ID AS VersionID,T_FM_VERSION.VERSION,T_FM_VERSION.NAME,
				T_FM_REINIGUNG.CHDAT,T_FM_REINIGUNG.CHUID,chuser.Name as CHNAME,
				T_FM_REINIGUNG.CRDAT,T_FM_REINIGUNG.CRUID,cruser.Name as CRNAME
				FROM T_FM_REINIGUNG
				LEFT JOIN T_REINKAT ON T_FM_REINIGUNG.REINKAT_ID = T_REINKAT.REINKAT_ID 
				LEFT JOIN T_REINBER ON T_FM_REINIGUNG.REINBER_ID = T_REINBER.REINBER_ID
				LEFT JOIN T_FM_VERSION ON T_FM_REINIGUNG.VERS_ID=T_FM_VERSION.ID
				left join ixUser as cruser on T_FM_REINIGUNG.CRUID = cruser.Id
				left join ixUser as chuser on T_FM_REINIGUNG.CHUID = chuser.Id

				where  substring(T_FM_REINIGUNG.RKV_ID,1,14) in (select PNR from dbo.spSplitString(@gesid,',')) AND T_FM_REINIGUNG.VERS_ID=@versid"
			' gesId is first normalised by SplitIdList, which unquotes and trims entries, and then
			' rejoined with plain commas for dbo.spSplitString.
			Return ds.RunQuery(sql, ds.GetNewParameter("@gesid", String.Join(",", SplitIdList(gesId))), ds.GetNewParameter("@versid", versionID))

		End Function

		''' <summary>
		''' Splits a comma list whose entries may be wrapped in single quotes, with '' inside quotes
		''' standing for one quote. For example, "'a''b', c ,,d" gives a'b, c and d. Empty positions
		''' are skipped, and Nothing gives an empty list.
		''' </summary>
		Private Shared Function SplitIdList(list As String) As List(Of String)
			Dim values As New List(Of String)
			If list Is Nothing Then Return values
			Dim i As Integer = 0
			While i < list.Length
				Dim c As Char = list(i)
				If c = ","c OrElse Char.IsWhiteSpace(c) Then
					i += 1
					Continue While
				End If
				Dim sb As New System.Text.StringBuilder()
				' Quoted values keep their inner spaces and are not trimmed. An unterminated quote
				' takes the rest of the string.
				If c = "'"c Then
					i += 1
					While i < list.Length
						If list(i) = "'"c Then
							If i + 1 < list.Length AndAlso list(i + 1) = "'"c Then
								sb.Append("'"c)
								i += 2
								Continue While
							End If
							i += 1
							Exit While
						End If
						sb.Append(list(i))
						i += 1
					End While
					' Any text between the closing quote and the next comma is discarded.
					While i < list.Length AndAlso list(i) <> ","c
						i += 1
					End While
					values.Add(sb.ToString())
				Else
					' An unquoted entry runs to the next comma and is trimmed, so " c " becomes
					' "c".
					While i < list.Length AndAlso list(i) <> ","c
						sb.Append(list(i))
						i += 1
					End While
					values.Add(sb.ToString().Trim())
				End If
			End While
			Return values
		End Function


		''' <summary>
		''' Matches exact RKV_IDs, unlike GetPublishAllInfo's prefix match, and also filters by
		''' Gewerk. The returned ROW_ID is what ClearZuweisung and SaveRein take.
		''' </summary>
		<WebFunction("reinigung")>
		Public Shared Function GetReinigungZuweisung(ds As TORTERIODataSource, rkvIds As String(), gewerkID As Integer, versionID As Integer) As DataTable
			Dim sql As String = "SELECT T_FM_REINIGUNG.RKV_ID, T_FM_REINIGUNG.CHDAT, 
				IXUSER.NAME AS CHUSER, T_FM_REINIGUNG.RAUM_REIN_INT, T_FM_REINIGUNG.RAUM_REIN_INT_EINHEIT, 
				T_FM_REINIGUNG.RAUM_REIN_INTN, T_FM_REINIGUNG.RAUM_REIN_INTN_EINHEIT, T_FM_REINIGUNG.RAUM_REIN_INTN_DAUER, 
				T_FM_REINIGUNG.RAUM_REIN_INTN_DAUEREINHEIT, T_FM_REINIGUNG.RAUM_REIN_INTN_BESCHREIBUNG, 
				T_FM_REINIGUNG.RAUM_REIN_AUFSCHLAG,  T_FM_REINIGUNG.RAUM_REIN_VERSTELLUNGSGRAD, T_FM_REINIGUNG.REINBER_ID, T_FM_REINIGUNG.REINKAT_ID,
				T_REINKAT.REINKAT_BEZ, T_REINBER.REINBER_BEZ,
				T_FM_VERSION.ID AS VersionID,T_FM_VERSION.VERSION,T_FM_VERSION.NAME,
				T_FM_REINIGUNG.CHDAT,T_FM_REINIGUNG.CHUID,chuser.Name as CHNAME,
				T_FM_REINIGUNG.CRDAT,T_FM_REINIGUNG.CRUID,cruser.Name as CRNAME,
				T_FM_REINIGUNG.ROW_ID
				FROM 
				T_FM_REINIGUNG
				LEFT JOIN T_REINKAT ON T_FM_REINIGUNG.REINKAT_ID = T_REINKAT.REINKAT_ID 
				LEFT JOIN T_REINBER ON T_FM_REINIGUNG.REINBER_ID = T_REINBER.REINBER_ID
				LEFT JOIN IXUSER ON T_FM_REINIGUNG.CHUID = IXUSER.ID
				LEFT JOIN T_FM_VERSION ON T_FM_REINIGUNG.VERS_ID=T_FM_VERSION.ID
				left join ixUser as cruser on T_FM_REINIGUNG.CRUID = cruser.Id
				left join ixUser as chuser on T_FM_REINIGUNG.CHUID = chuser.Id

				where T_FM_REINIGUNG.RKV_ID in (select PNR from dbo.spSplitString(@rkvids,',')) AND T_FM_REINIGUNG.VERS_ID=@versid AND T_FM_REINIGUNG.GEWERK_ID=@gewerkid"

			Return ds.RunQuery(sql,
				ds.GetNewParameter("@rkvids", String.Join(",", rkvIds)),
				ds.GetNewParameter("@versid", versionID),
				ds.GetNewParameter("@gewerkid", gewerkID))
		End Function

		Public Const ProvidedName As String = "Reinigungsmanagement"
		Public Const ProvNameVersVW As String = "Reinigungsmanagement_Versionsverwaltung"
		Public Const ProvNameBestand As String = "Reinigungsmanagement_Bestand"
		Public Const ProvNamePlanung As String = "Reinigungsmanagement_Planung"

		''' <summary>
		''' Carries one edited category for UpdateReinKatWeb. m2prostd is nullable so that an empty
		''' cell can clear the stored rate.
		''' </summary>
		Public Class ReinKatRow
			Public Property reinkat_id As String
			Public Property reinkat_bez As String
			Public Property reinkat_def As String
			Public Property m2prostd As Double?
			Public Property taetigkeiten As String

		End Class

	End Class

End Namespace
