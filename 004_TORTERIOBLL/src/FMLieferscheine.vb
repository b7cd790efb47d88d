' Serves the "lieferscheine" web API group. It reads and writes Lieferschein headers (T_LF), their
' positions (T_LF_BES), customers and per-user settings. The caller's "LSUserID" config property
' links the login to a row in T_LF_USER. From that row GetUserPrefix builds a two-letter prefix,
' which GetNewScheinNr and GetLastOrt use to scope Schein numbers to that user. SaveLieferschein
' writes the header first, creating a number when none is given, and then inserts, updates or
' deletes each position under that number. GetLfvUniverse and GetLfvUniverseKunde put header and
' position tables into a DataSet and attach each header's matching position rows as an array
' column.
Imports TORTERIO.XMLStructure
Imports Secure.Interface
Imports Newtonsoft.Json.Linq

Public Class FMLieferscheine

  ''' <summary>
  ''' Table names for the DataSets built below; ProvidedName, "Positionen" and "Lieferscheine_" are
  ''' assigned there as literals with the same text as these constants.
  ''' </summary>
  Public Structure LfvUniTableNames
    Public Const Lieferscheine As String = "Lieferscheine"
    Public Const Positionen As String = "Positionen"
    Public Const Lieferscheine_ As String = "Lieferscheine_"
  End Structure

  ''' <summary>
  ''' Name given to the header table in the DataSets returned by GetLfvUniverse and
  ''' GetLfvUniverseKunde.
  ''' </summary>
  Public Const ProvidedName As String = "Lieferscheine"

    <WebApiBase.WebFunction("lieferscheine")>
    Public Shared Function GetLieferscheine(ds As TORTERIODataSource, security As SecurityProviderBase) As DataTable

        ' LSUserID is written by SetUser and holds a T_LF_USER id; when it is empty or whitespace,
        ' nothing is queried and the method returns Nothing.
        Dim userid As String = FMWebLayer.GetUserConfigProperty(ds, security.CurrentUser.ID, "LSUserID", "")

        If Not String.IsNullOrWhiteSpace(userid) Then

            ' The user's row stores an SQL text in T_USER_SQL, and that text becomes the list
            ' query for this user.
            Dim sql As String = "select [T_USER_SQL] as sql from [dbo].[T_LF_USER] where [T_USER_ID] = @UserID"
            Dim result As DataTable = ds.RunQuery(sql, ds.GetNewParameter("@UserID", userid))

            If result?.Rows?.Count > 0 Then

                ' Only the text before the first semicolon is kept, so a single statement runs and
                ' the order clause below attaches to it; "select a;select b" becomes "select a".
                sql = result.Rows(0)("sql").split(";")(0)

            End If

            ' Newest first: by date, then by Schein number within a day. Dates are stored as
            ' "yyyy.MM.dd" text, so text order equals date order.
            sql &= "   order by [T_LF_Datum] desc, [T_LF_ScheinNR] desc"

            result = ds.RunQuery(sql)

            If result?.Rows?.Count > 0 Then

                ' Adds a typed Date column beside the text date; "yyyy.MM.dd" splits on dots into
                ' year, month and day, in that order, for the Date constructor.
                result.Columns.Add("Datum", GetType(Date))
                For Each row In result.Rows
                    Dim parts() = row("T_LF_Datum").ToString().Split(".")
                    ' Rows whose text has fewer than three dot-separated parts keep DBNull in
                    ' Datum; a part that is not numeric makes CInt throw.
                    If parts.Length >= 3 Then
                        Dim newDate As Date = New Date(CInt(parts(0)), CInt(parts(1)), CInt(parts(2)))
                        row("Datum") = newDate
                    End If
                Next

                ' An empty result gives Nothing rather than an empty table, and callers must
                ' handle both.
                Return result

            End If

        End If

        Return Nothing

    End Function


    <WebApiBase.WebFunction("lieferscheine")>
    Public Shared Function GetAllKunden(ds As TORTERIODataSource, security As SecurityProviderBase) As DataTable


      ' DISTINCT applies to the name and e-mail pair, so a name stored with two different e-mails
      ' appears twice.
      Dim sql As String = "select distinct T_KUNDEN_Bez,t_email  from [dbo].[T_LF_Kunden] ORDER BY T_KUNDEN_Bez ASC"

      Dim result As DataTable = ds.RunQuery(sql)

      Return result

    End Function

    <WebApiBase.WebFunction("lieferscheine")>
    Public Shared Function GetSuggestionKunden(ds As TORTERIODataSource, security As SecurityProviderBase) As DataTable

        ' The user mapping only gates the call; the query below is not filtered by user.
        Dim userid As String = FMWebLayer.GetUserConfigProperty(ds, security.CurrentUser.ID, "LSUserID", "")

        If Not String.IsNullOrWhiteSpace(userid) Then

            ' Ranks customer names by how many headers use them, with ties broken by the latest
            ' stored date; the second column has no alias.
            Dim sql As String = "select T_LF_Kunde, max(T_LF_Datum) from T_LF group by T_LF_Kunde order by count(*) desc, max(T_LF_Datum) desc"
            Dim result As DataTable = ds.RunQuery(sql)

            If result?.Rows?.Count > 0 Then

                Return result

            End If

        End If

        Return Nothing

    End Function

    <WebApiBase.WebFunction("lieferscheine")>
    Public Shared Function GetSuggestionOrt(ds As TORTERIODataSource, security As SecurityProviderBase) As DataTable
        ' Same gate as GetSuggestionKunden: without an LSUserID value, Nothing is returned.
        Dim userid As String = FMWebLayer.GetUserConfigProperty(ds, security.CurrentUser.ID, "LSUserID", "")

        If Not String.IsNullOrWhiteSpace(userid) Then

            ' Same ranking as GetSuggestionKunden, applied to places.
            Dim sql As String = "select T_LF_Ort, max(T_LF_Datum) from T_LF group by T_LF_Ort order by count(*) desc, max(T_LF_Datum) desc"
            Dim result As DataTable = ds.RunQuery(sql)

            If result?.Rows?.Count > 0 Then

                Return result

            End If

        End If

        Return Nothing
    End Function


  <WebApiBase.WebFunction("lieferscheine")>
  Public Shared Function GetLSAdmin(ds As TORTERIODataSource, security As SecurityProviderBase) As Boolean
		' An unset LSIsAdmin property counts as False.
		Return FMWebLayer.GetUserConfigBoolean(ds, security.CurrentUser.ID, "LSIsAdmin", False)
	End Function


  <WebApiBase.WebFunction("lieferscheine")>
  Public Shared Function GetBeschreibungen(ds As TORTERIODataSource, t_lf_scheinnr As String) As DataTable


    ' Positions of one Schein, ordered by position number; Nothing when it has none.
    Dim sql As String = "SELECT * FROM [dbo].[T_LF_BES] as bes WHERE bes.[t_lf_scheinnr] = @t_lf_scheinnr ORDER BY bes.[T_LF_BES_PosNR]"
    Dim result As DataTable = ds.RunQuery(sql, ds.GetNewParameter("@t_lf_scheinnr", t_lf_scheinnr))

    If result?.Rows?.Count > 0 Then

      Return result

    End If

    Return Nothing

  End Function


  <WebApiBase.WebFunction("lieferscheine", requestType:=WebApiBase.WebFunction.RequestTypes.Post)>
	Public Shared Sub SaveLieferschein(ds As TORTERIODataSource, security As SecurityProviderBase, scheinnr As String, kunde As String, kundennr As String, ort As String, datum As DateTime, auftragvon As String, rnr As String, angebotNr As String, Grund As String, Verrechenbar As Boolean, WebReportNr As String, Kontrolle As Boolean, Kontrolle_Grund As String, positionen As Dictionary(Of String, Object))

		' The posted dictionary must hold "data" as a JSON array. Each element is an object with
		' t_lf_bes_beschreibung, t_lf_bes_anzahl, t_lf_bes_einheit and t_lf_bes_servicenr, plus
		' t_lf_bes_id for rows already stored.
		Dim positionen_json As JArray = positionen("data")

		Dim BesBeschreibung As String = ""

		' A blank invoice number is saved as a single dot.
		If String.IsNullOrWhiteSpace(rnr) Then

			rnr = "."

		End If

    'saving the Lieferschein
    Dim mng_T_LF As New InsertUpateManager(ds, "T_LF")
    ' The manager collects column and value pairs; where-pairs added later and the choice of
    ' PerformInsert or PerformUpdate decide the statement.
    mng_T_LF.AddDataParameter("T_LF_Kunde", kunde)
    mng_T_LF.AddDataParameter("T_LF_KundenNR", kundennr)
    mng_T_LF.AddDataParameter("T_LF_Ort", ort)
    ' Stored as text in "yyyy.MM.dd" form, the format that GetLieferscheine splits and that the
    ' text date sorts and BETWEEN filters depend on.
    mng_T_LF.AddDataParameter("T_LF_Datum", datum.ToString("yyyy.MM.dd"))
    mng_T_LF.AddDataParameter("T_LF_AuftragVon", auftragvon)
    mng_T_LF.AddDataParameter("T_LF_RNr", rnr)
    mng_T_LF.AddDataParameter("T_LF_AngebotNr", angebotNr)
    mng_T_LF.AddDataParameter("T_LF_Grund", Grund)
    mng_T_LF.AddDataParameter("T_LF_Verrechnet", Verrechenbar)
    mng_T_LF.AddDataParameter("T_LF_WepReportNr", WebReportNr)
    mng_T_LF.AddDataParameter("T_LF_KONTROLLE", Kontrolle)
    mng_T_LF.AddDataParameter("T_LF_KONTROLLE_GRUND", Kontrolle_Grund)

    ' The header keeps a copy of the first non-blank position description in array order, or an
    ' empty string if all are blank.
    For i As Integer = 0 To positionen_json.Count - 1

			If Not String.IsNullOrWhiteSpace(positionen_json(i)("t_lf_bes_beschreibung")) Then

				BesBeschreibung = positionen_json(i)("t_lf_bes_beschreibung").ToString()
				Exit For

			End If

		Next

		mng_T_LF.AddDataParameter("T_LF_BES_BESCHREIBUNG", BesBeschreibung)

		' A blank scheinnr means a new header: a number is drawn from GetNewScheinNr and inserted.
		' Otherwise the given number is the update key, and the number itself stays unchanged.
		If String.IsNullOrWhiteSpace(scheinnr) Then

			scheinnr = GetNewScheinNr(ds, security)

			mng_T_LF.AddDataParameter("T_LF_ScheinNR", scheinnr)
			mng_T_LF.PerformInsert()

		Else

			mng_T_LF.AddWhereParameter("T_LF_ScheinNR", scheinnr)
			mng_T_LF.PerformUpdate()

		End If

		' Positions are written after the header so they can take the final scheinnr. PosNR is
		' array index + 1, so blank entries leave gaps; with three entries and the second blank,
		' the saved rows get 1 and 3.
		For i As Integer = 0 To positionen_json.Count - 1

      'if any valid data is included, save the position
			If Not String.IsNullOrWhiteSpace(positionen_json(i)("t_lf_bes_beschreibung")) Then

				Dim mng As New InsertUpateManager(ds, "T_LF_BES")

				mng.AddDataParameter("T_LF_ScheinNR", scheinnr)
				mng.AddDataParameter("T_LF_BES_PosNR", i + 1)
				' Every position with a description must carry the anzahl, einheit and servicenr
				' keys; a missing key returns Nothing and ToString then throws.
				mng.AddDataParameter("T_LF_BES_Anzahl", positionen_json(i)("t_lf_bes_anzahl").ToString())
				mng.AddDataParameter("T_LF_BES_Einheit", positionen_json(i)("t_lf_bes_einheit").ToString())
				mng.AddDataParameter("T_LF_BES_Beschreibung", positionen_json(i)("t_lf_bes_beschreibung").ToString())
        mng.AddDataParameter("T_LF_BES_ServiceNR", positionen_json(i)("t_lf_bes_servicenr").ToString())

        ' No t_lf_bes_id key means a new row is inserted. Otherwise the id is parsed as an integer
        ' and used as the update key, and non-numeric text makes Integer.Parse throw.
        If positionen_json(i)("t_lf_bes_id") Is Nothing Then

					mng.PerformInsert()

				Else

					mng.AddWhereParameter("T_LF_BES_ID", Integer.Parse(positionen_json(i)("t_lf_bes_id").ToString()))
					mng.PerformUpdate()

				End If

				'if the fields are left empty, the position is deleted
			Else

				' A blank description with an id deletes the stored row; a blank description
				' without an id is skipped.
				If positionen_json(i)("t_lf_bes_id") IsNot Nothing Then

					ds.ExcecuteNonQuery("DELETE FROM T_LF_BES WHERE T_LF_BES_ID = @besid", ds.GetNewParameter("@besid", Integer.Parse(positionen_json(i)("t_lf_bes_id").ToString())))

				End If

			End If

		Next

	End Sub
  <WebApiBase.WebFunction("lieferscheine", requestType:=WebApiBase.WebFunction.RequestTypes.Post)>
  Public Shared Sub SaveKundenInformation(ds As TORTERIODataSource, security As SecurityProviderBase, KundenData As Dictionary(Of String, Object))

    ' Each element of the "data" array needs t_email and t_kunden_bez; only updates are issued,
    ' keyed by the customer name.
    Dim Kunden_data_json As Newtonsoft.Json.Linq.JArray = KundenData("data")

    For i As Integer = 0 To Kunden_data_json.Count - 1

      Dim KundenUpdateManager As InsertUpateManager = New InsertUpateManager(ds, "T_LF_KUNDEN")
      KundenUpdateManager.AddDataParameter("T_Email", Kunden_data_json(i)("t_email").ToString)
      KundenUpdateManager.AddWhereParameter("t_kunden_bez", Kunden_data_json(i)("t_kunden_bez").ToString)
      KundenUpdateManager.PerformUpdate()

    Next

  End Sub
  <WebApiBase.WebFunction("lieferscheine", requestType:=WebApiBase.WebFunction.RequestTypes.Post)>
	Public Shared Sub UpdateRechnungsNr(ds As TORTERIODataSource, t_lf_scheinnr As String, t_lf_rnr As String)

		' Changes only the invoice number of one header; blank values are not replaced by "."
		' here, unlike in SaveLieferschein.
		Dim mng As New InsertUpateManager(ds, "T_LF")

		mng.AddDataParameter("T_LF_RNr", t_lf_rnr)
		mng.AddWhereParameter("T_LF_ScheinNR", t_lf_scheinnr)
		mng.PerformUpdate()

	End Sub

	<WebApiBase.WebFunction("lieferscheine", requestType:=WebApiBase.WebFunction.RequestTypes.Post)>
	Public Shared Sub UpdateKunde(ds As TORTERIODataSource, t_lf_scheinnr As String, t_lf_kunde As String)

		' Changes only the customer name of one header, keyed by Schein number.
		Dim mng As New InsertUpateManager(ds, "T_LF")

		mng.AddDataParameter("T_LF_Kunde", t_lf_kunde)
		mng.AddWhereParameter("T_LF_ScheinNR", t_lf_scheinnr)
		mng.PerformUpdate()

	End Sub

  <WebApiBase.WebFunction("lieferscheine")>
  Public Shared Function GetNewScheinNr(ds As TORTERIODataSource, security As SecurityProviderBase) As String

    ' Numbers are prefix plus counter. SQL substring is 1-based, so characters 3 to 6 are the four
    ' digits after a two-letter prefix; the highest "AB1041" yields "1041", and "AB1042" is
    ' returned.
    Dim prefix As String = GetUserPrefix(ds, security)

    ' MAX compares text, so the highest number is found by text order among numbers starting with
    ' the prefix.
    Dim sql As String = "SELECT substring(max([T_LF_ScheinNR]), 3, 4) as scheinnr FROM [dbo].[T_LF] " &
        " where [T_LF_ScheinNR] like @prefix+'%'"
    Dim result As DataTable = ds.RunQuery(sql, ds.GetNewParameter("@prefix", prefix))

    If result?.Rows?.Count > 0 Then

      Dim currFirstRow As DataRow = result.Rows(0)
      Dim scheinnr As Integer = -1

      ' If no number matches, MAX is NULL, ToString gives an empty string, TryParse fails, and
      ' numbering starts at prefix & 1000.
      If Integer.TryParse(currFirstRow("scheinnr").ToString(), scheinnr) Then

        scheinnr = scheinnr + 1

        Return prefix & scheinnr

      End If

    End If

    Return prefix & 1000

  End Function


	<WebApiBase.WebFunction("lieferscheine")>
	Public Shared Function GetLastOrt(ds As TORTERIODataSource, security As SecurityProviderBase) As String

		Dim prefix As String = GetUserPrefix(ds, security)

		' Place of this user's most recent header, found by the stored text date; an empty string
		' when the user has none.
		Dim sql As String = "SELECT top 1 t_lf_ort FROM [dbo].[T_LF] " &
				" where [T_LF_ScheinNR] like @prefix+'%' order by T_LF_Datum desc"
		Dim result As DataTable = ds.RunQuery(sql, ds.GetNewParameter("@prefix", prefix))

		If result?.Rows?.Count > 0 Then

			Return result.Rows(0)("t_lf_ort").ToString()

		End If

		Return ""

	End Function

	<WebApiBase.WebFunction("lieferscheine", requestType:=WebApiBase.WebFunction.RequestTypes.Post)>
	Public Shared Function SetUser(ds As TORTERIODataSource, security As SecurityProviderBase, user As Integer) As Boolean

		' Only positive ids are stored, as text in LSUserID; otherwise the method returns False
		' without writing.
		If user > 0 Then

			Return FMWebLayer.SetUserConfigProperty(ds, security.CurrentUser.ID, "LSUserID", CStr(user))

		End If

		Return False

	End Function

	<WebApiBase.WebFunction("lieferscheine")>
	Public Shared Function GetUserPrefix(ds As TORTERIODataSource, security As SecurityProviderBase) As String

		' Returns an empty prefix when the property is missing or not an integer, or when no user
		' row matches.
		Dim userid As String = FMWebLayer.GetUserConfigProperty(ds, security.CurrentUser.ID, "LSUserID", "")
		Dim prefix As String = ""

		If Not String.IsNullOrWhiteSpace(userid) AndAlso Integer.TryParse(userid, 0) Then

			' The prefix is the first letter of T_USER_Name followed by the first letter of
			' T_USER_Vorname; names starting with X and Y give "XY".
			Dim sql As String = "SELECT [T_USER_ID] as id,  substring([T_USER_Name], 1, 1) + substring([T_USER_Vorname], 1, 1) as prefix " & vbCrLf
			sql &= "FROM [dbo].[T_LF_USER] WHERE [T_USER_ID] = @id "

			Dim result As DataTable = ds.RunQuery(sql, ds.GetNewParameter("@id", userid))

			If result?.Rows?.Count > 0 Then

				prefix = result.Rows(0)("prefix")

			End If

		End If

		Return prefix

	End Function

	<WebApiBase.WebFunction("lieferscheine")>
	Public Shared Function GetUsers(ds As TORTERIODataSource, security As SecurityProviderBase) As DataTable


		' Returns every column of every user row, without a filter.
		Dim sql As String = "SELECT * FROM [dbo].[T_LF_USER]"

		Return ds.RunQuery(sql)

	End Function

  ''' <summary>
  ''' Gets the universe information for the lfv header
  ''' </summary>
  ''' <param name="ds"></param>
  ''' <param name="scheinnr"></param>
  ''' <returns></returns>

  Public Shared Function GetLfvUniverseData(ds As TORTERIODataSource, ByVal scheinnr As String, ByVal fromDatum As String, ByVal toDatum As String) As DataTable

    ' Parameters are collected in a list because the date bounds are added only when both are
    ' given.
    Dim params As New List(Of Common.DbParameter)


    ' Header columns get lfv_txt_ aliases; GetLfvUniverse matches positions to headers through
    ' lfv_txt_T_LF_ScheinNR.
    Dim sql As String = "SELECT lfv.T_LF_ScheinNR as [lfv_txt_T_LF_ScheinNR] " + vbCrLf
    sql += " ,lfv.T_LF_Kunde as [lfv_txt_T_LF_Kunde] " + vbCrLf
    sql += " ,lfv.T_LF_KundenNR as [lfv_txt_T_LF_KundenNR] " + vbCrLf
    sql += " ,lfv.T_LF_Ort as [lfv_txt_T_LF_Ort] " + vbCrLf
    sql += " ,lfv.T_LF_Datum as [lfv_txt_T_LF_Datum] " + vbCrLf
    sql += " ,lfv.T_LF_AuftragVon as [lfv_txt_T_LF_AuftragVon] " + vbCrLf
    sql += " ,lfv.T_LF_RNr as [lfv_txt_T_LF_RNr] " + vbCrLf
    sql += " ,lfv.T_LF_AngebotNr as [lfv_txt_T_LF_AngebotNr] " + vbCrLf
    sql += " ,lfv.T_LF_BES_BESCHREIBUNG as [lfv_txt_T_LF_BES_BESCHREIBUNG] " + vbCrLf
    sql += " ,lfv.T_LF_Grund as [lfv_txt_T_LF_Wieso_nicht_Verrechenbar] " + vbCrLf
    sql += " ,lfv.T_LF_Verrechnet as [lfv_txt_T_LF_Ist_Verrechenbar] " + vbCrLf
    sql += " From dbo.T_LF as lfv " + vbCrLf
    ' A prefix match: a full number also matches longer numbers that start with it, and an empty
    ' scheinnr matches every header.
    sql += " WHERE lfv.T_LF_ScheinNR Like @scheinnr+'%' " + vbCrLf

    ' The date filter applies only when both bounds are non-Nothing. It compares stored text, so
    ' the bounds must use "yyyy.MM.dd" to cut correctly, and BETWEEN includes both ends.
    If fromDatum IsNot Nothing AndAlso toDatum IsNot Nothing Then
      sql += " and lfv.T_LF_Datum between @fromDatum and @toDatum"
      params.Add(ds.GetNewParameter("@fromDatum", fromDatum))
      params.Add(ds.GetNewParameter("@toDatum", toDatum))
    End If

    params.Add(ds.GetNewParameter("@scheinnr", scheinnr))

    ' Runs with a 600-second timeout.
    Return ds.RunQueryTimeOut(sql, 600, params.ToArray)

  End Function

  Public Shared Function GetLfpUniverseData(ds As TORTERIODataSource, ByVal scheinnr As String) As DataTable

    Dim params As New List(Of Common.DbParameter)

    ' Positions use an equality test on scheinnr, unlike the header's LIKE, so a prefix returns
    ' headers for several Scheine but positions only for an exact number.
    Dim sql As String = "SELECT lfp.T_LF_BES_ID as lfp_num_T_LF_BES_ID  " + vbCrLf
    sql += " ,lfp.T_LF_ScheinNR as lfp_txt_T_LF_ScheinNR  " + vbCrLf
    sql += " ,lfp.T_LF_BES_PosNR as lfp_txt_T_LF_BES_PosNR " + vbCrLf
    sql += " ,lfp.T_LF_BES_Anzahl as Anzahl " + vbCrLf
    sql += " ,lfp.T_LF_BES_Einheit as Einheit " + vbCrLf
    sql += " ,lfp.T_LF_BES_Beschreibung as Beschreibung " + vbCrLf
    sql += " ,lfp.T_LF_BES_ServiceNR as lfp_txt_T_LF_BES_ServiceNR " + vbCrLf
    sql += " FROM dbo.T_LF_BES as lfp  " + vbCrLf
    sql += " WHERE lfp.T_LF_ScheinNR = @scheinnr"

    params.Add(ds.GetNewParameter("@scheinnr", scheinnr))

    Return ds.RunQueryTimeOut(sql, 600, params.ToArray)

  End Function

  ''' <summary>
  ''' Returns the Lieferschein Header and the Lieferschein Position in a data Set
  ''' </summary>
  ''' <param name="ds"></param>
  ''' <param name="scheinnr"></param>
  ''' <param name="isWord"></param>
  ''' <param name="fromDatum"></param>
  ''' <param name="toDatum"></param>
  ''' <returns></returns>
  <WebApiBase.WebFunction("lieferscheine")>
  Public Shared Function GetLfvUniverse(ds As TORTERIODataSource, scheinnr As String, isWord As Boolean, Optional fromDatum As String = Nothing, Optional toDatum As String = Nothing) As DataSet

    ' When isWord is True, the positions table is not added to the DataSet; positions reach the
    ' caller only through the array column on each header.
    Dim returnData As New DataSet("LFV")

    Dim tab_lfv As DataTable = GetLfvUniverseData(ds, scheinnr, fromDatum, toDatum)
    Dim tab_lfp As DataTable = GetLfpUniverseData(ds, scheinnr)


    'potential location for multi language support
    If tab_lfv IsNot Nothing Then

      tab_lfv.TableName = ProvidedName

      returnData.Tables.Add(tab_lfv)

    End If


    If tab_lfp IsNot Nothing AndAlso Not isWord Then

      tab_lfp.TableName = "Positionen"

      returnData.Tables.Add(tab_lfp)

    End If

    ' The condition reduces to: not isWord, or a header table with at least one row.
    If (isWord AndAlso tab_lfv?.Rows.Count > 0) OrElse Not isWord Then

      If tab_lfp?.Rows.Count > 0 Then

        ' Each header row gets the DataRow array of its positions from DataTable.Select. Single
        ' quotes are doubled to escape the filter literal, so O'1 becomes 'O''1'.
        tab_lfv.Columns.Add("lfv_tab_Positionen", GetType(DataRow()))

        For Each row In tab_lfv.Rows
          row("lfv_tab_Positionen") = tab_lfp.Select("lfp_txt_T_LF_ScheinNR = '" & row("lfv_txt_T_LF_ScheinNR").ToString().Replace("'", "''") & "'")
        Next

      End If

    End If

    Return returnData


  End Function

  ''' <summary>
  ''' Returns the Lieferschein Headers for the given Schein numbers
  ''' </summary>
  ''' <param name="ds"></param>
  ''' <param name="scheinnr"></param>
  ''' <param name="fromDatum"></param>
  ''' <param name="toDatum"></param>
  ''' <returns></returns>
  Public Shared Function GetLfvUniverseDataKunde(ds As TORTERIODataSource, ByVal scheinnr As List(Of String), Optional fromDatum As String = Nothing, Optional toDatum As String = Nothing) As DataTable

    Dim params As New List(Of Common.DbParameter)

    ' Same header columns as GetLfvUniverseData, selected by exact numbers from a list instead of
    ' a prefix.
    Dim sql As String = "SELECT lfv.[T_LF_ScheinNR] as lfv_txt_T_LF_ScheinNR  " + vbCrLf
    sql += " ,lfv.[T_LF_Kunde] as lfv_txt_T_LF_Kunde  " + vbCrLf
    sql += " ,lfv.[T_LF_KundenNR] as lfv_txt_T_LF_KundenNR  " + vbCrLf
    sql += " ,lfv.[T_LF_Ort] as lfv_txt_T_LF_Ort  " + vbCrLf
    sql += " ,lfv.[T_LF_Datum] as lfv_txt_T_LF_Datum  " + vbCrLf
    sql += " ,lfv.[T_LF_AuftragVon] as lfv_txt_T_LF_AuftragVon  " + vbCrLf
    sql += " ,lfv.[T_LF_RNr] as lfv_txt_T_LF_RNr  " + vbCrLf
    sql += " ,lfv.T_LF_AngebotNr as [lfv_txt_T_LF_AngebotNr] " + vbCrLf
    sql += " ,lfv.[T_LF_BES_BESCHREIBUNG] as lfv_txt_T_LF_BES_BESCHREIBUNG  " + vbCrLf
    sql += " ,lfv.T_LF_Grund as [lfv_txt_T_LF_Wieso_nicht_Verrechenbar] " + vbCrLf
    sql += " ,lfv.T_LF_Verrechnet as [lfv_txt_T_LF_Ist_Verrechenbar] " + vbCrLf
    sql += " FROM [dbo].[T_LF] as lfv   " + vbCrLf
    sql += " WHERE "

    ' Builds a chain of OR equality tests with numbered parameters; two numbers give "= @scheinnr0
    ' or = @scheinnr1".
    For iScheinnr As Integer = 0 To scheinnr.Count - 1
      sql += " lfv.[T_LF_ScheinNR] = @scheinnr" & iScheinnr & " "
      params.Add(ds.GetNewParameter("@scheinnr" & iScheinnr, scheinnr(iScheinnr)))

      If iScheinnr < scheinnr.Count - 1 Then
        sql += " or "
      End If

    Next


    If fromDatum IsNot Nothing AndAlso toDatum IsNot Nothing Then
      sql += " and lfv.T_LF_Datum between @fromDatum and @toDatum"
      params.Add(ds.GetNewParameter("@fromDatum", fromDatum))
      params.Add(ds.GetNewParameter("@toDatum", toDatum))
    End If

    ' Oldest first, by stored text date and then by Schein number.
    sql += " order by lfv.[T_LF_Datum] asc, lfv.[T_LF_ScheinNR] asc"

    Return ds.RunQueryTimeOut(sql, 600, params.ToArray)

  End Function


  Public Shared Function GetLfpUniverseDataKunde(ds As TORTERIODataSource, ByVal scheinnr As List(Of String), Optional fromDatum As String = Nothing, Optional toDatum As String = Nothing) As DataTable

    Dim params As New List(Of Common.DbParameter)

    Dim sql As String = "SELECT bes.[T_LF_ScheinNR] as lfp_txt_T_LF_ScheinNR   " + vbCrLf
    sql += " ,lf.[T_LF_Kunde] as lfv_txt_T_LF_Kunde  " + vbCrLf
    sql += " ,lf.[T_LF_Ort] as lfv_txt_T_LF_Ort  " + vbCrLf
    sql += " ,lf.T_LF_Datum as lfp_txt_T_LF_Datum  " + vbCrLf
    sql += " ,lf.[T_LF_AuftragVon] as lfv_txt_T_LF_AuftragVon  " + vbCrLf
    sql += " ,lf.T_LF_AngebotNr as [lfv_txt_T_LF_AngebotNr] " + vbCrLf
    sql += " ,lf.[T_LF_RNr] as lfv_txt_T_LF_RNr  " + vbCrLf
    sql += " ,bes.[T_LF_BES_PosNR] as lfp_txt_T_LF_BES_PosNR  " + vbCrLf
    ' Anzahl is cast to float except for the marker texts 'No-Quantity' and 'Return', which give
    ' NULL; any other non-numeric text makes the cast fail.
    sql += " ,(case when bes.[T_LF_BES_Anzahl] not in ('No-Quantity', 'Return') then CAST(bes.[T_LF_BES_Anzahl] as float) end) as Anzahl" + vbCrLf
    sql += " ,bes.[T_LF_BES_Einheit] as lfp_txt_T_LF_BES_Einheit  " + vbCrLf
    sql += " ,bes.[T_LF_BES_Beschreibung] as lfp_txt_T_LF_BES_Beschreibung  " + vbCrLf
    ' This line starts with "--" and vbCrLf ends it, so SQL treats it as a line comment and
    ' ServiceNR is not selected.
    sql += " --,bes.[T_LF_BES_ServiceNR] as lfp_txt_T_LF_BES_ServiceNR  " + vbCrLf
    sql += " ,lf.T_LF_Grund as [Wieso_nicht_Verrechenbar] " + vbCrLf
    sql += " ,lf.T_LF_Verrechnet as [lfv_txt_T_LF_Ist_Verrechenbar] " + vbCrLf
    sql += " FROM [dbo].[T_LF_BES] as bes  " + vbCrLf
    ' The left join copies header fields, including the billable flag, into every position row.
    sql += " left join [dbo].[T_LF] lf on lf.T_LF_ScheinNR = bes.T_LF_ScheinNR  " + vbCrLf
    sql += " where "

    For iScheinnr As Integer = 0 To scheinnr.Count - 1

      sql += " bes.[T_LF_ScheinNR] = @scheinnr" & iScheinnr & " "
      params.Add(ds.GetNewParameter("@scheinnr" & iScheinnr, scheinnr(iScheinnr)))

      If iScheinnr < scheinnr.Count - 1 Then
        sql += " or "
      End If

    Next



    If fromDatum IsNot Nothing AndAlso toDatum IsNot Nothing Then
      sql += " and lf.[T_LF_Datum] between @fromDatum and @toDatum"
      params.Add(ds.GetNewParameter("@fromDatum", fromDatum))
      params.Add(ds.GetNewParameter("@toDatum", toDatum))
    End If

    sql += " order by lf.T_LF_Datum asc, bes.[T_LF_ScheinNR] asc,  bes.[T_LF_BES_PosNR] asc"


    Return ds.RunQueryTimeOut(sql, 600, params.ToArray)

  End Function


  ''' <summary>
  ''' Returns the Lieferschein Header and the Lieferschein Position in a data Set
  ''' </summary>
  ''' <param name="ds"></param>
  ''' <param name="scheinnr"></param>
  ''' <param name="isWord"></param>
  ''' <param name="fromDatum"></param>
  ''' <param name="toDatum"></param>
  ''' <returns></returns>
  <WebApiBase.WebFunction("lieferscheine")>
	Public Shared Function GetLfvUniverseKunde(ds As TORTERIODataSource, scheinnr As List(Of String), isWord As Boolean, Optional fromDatum As String = Nothing, Optional toDatum As String = Nothing) As DataSet

    Dim returnData As New DataSet("LFV")

    ' The position table carries the header fields and billable flag per row, which the steps
    ' below use.
    Dim tab_lfv As DataTable = GetLfvUniverseDataKunde(ds, scheinnr)
    Dim tab_lfp As DataTable = GetLfpUniverseDataKunde(ds, scheinnr)

    ' Counts position rows whose billable flag is False or NULL.
    Dim NumOfNo = 0

		'potential location for multi language support
		If tab_lfv IsNot Nothing Then

      tab_lfv.TableName = ProvidedName

			returnData.Tables.Add(tab_lfv)

		End If


		' Positions go under "Lieferscheine_" here, not "Positionen".
		If tab_lfp IsNot Nothing AndAlso Not isWord Then

      tab_lfp.TableName = "Lieferscheine_"

      returnData.Tables.Add(tab_lfp)

    End If
    If (isWord AndAlso tab_lfv?.Rows.Count > 0) OrElse Not isWord Then

      If tab_lfp?.Rows.Count > 0 Then

        tab_lfv.Columns.Add("lfv_tab_Positionen", GetType(DataRow()))

        For Each row In tab_lfv.Rows
          row("lfv_tab_Positionen") = tab_lfp.Select("lfp_txt_T_LF_ScheinNR = '" & row("lfv_txt_T_LF_ScheinNR").ToString().Replace("'", "''") & "'")
        Next

      End If

    End If

    ' Lf_Positions refers to the same table object as tab_lfp, so changes made through it show in
    ' the DataSet.
    Dim Lf_Positions As DataTable = tab_lfp
    If Lf_Positions?.Rows.Count > 0 Then
      For Each row In Lf_Positions.Rows
        ' A NULL flag is set to False first, so it is counted and later shown as "Nein".
        If IsDBNull(row("lfv_txt_T_LF_Ist_Verrechenbar")) Then
          row("lfv_txt_T_LF_Ist_Verrechenbar") = False
        End If
        If row("lfv_txt_T_LF_Ist_Verrechenbar") = False Then
          NumOfNo += 1
        End If
      Next
    End If

    ' When any position is not billable, Insgesamt_Anzahl becomes the tenth column (ordinal 9).
    ' Every quantity is copied into it, and Anzahl is zeroed on non-billable rows; rows of 3
    ' billable and 2 not billable give Anzahl 3 and 0, Insgesamt_Anzahl 3 and 2.
    If NumOfNo > 0 Then
      tab_lfp.Columns.Add("Insgesamt_Anzahl", GetType(Double))
      tab_lfp.Columns("Insgesamt_Anzahl").SetOrdinal(9)

      If Lf_Positions?.Rows.Count > 0 Then
        For Each row In Lf_Positions.Rows
          If Not IsDBNull(row("lfv_txt_T_LF_Ist_Verrechenbar")) Then
            If row("lfv_txt_T_LF_Ist_Verrechenbar") = True Then
              row("Insgesamt_Anzahl") = row("Anzahl")
            Else
              row("Insgesamt_Anzahl") = row("Anzahl")
              row("Anzahl") = 0
            End If
          End If
        Next
      End If
    End If

    ' Adds a "JA"/"Nein" text column from the boolean flag on both tables; headers with a NULL
    ' flag keep DBNull.
    tab_lfv.Columns.Add("Verrechenbar", GetType(String))
    tab_lfp.Columns.Add("Verrechenbar", GetType(String))
    For Each row In tab_lfv.Rows
      If Not IsDBNull(row("lfv_txt_T_LF_Ist_Verrechenbar")) Then
        If row("lfv_txt_T_LF_Ist_Verrechenbar") = True Then
          row("Verrechenbar") = "JA"
        Else
          row("Verrechenbar") = "Nein"

        End If
      End If
    Next

    If Lf_Positions?.Rows.Count > 0 Then
      For Each row In Lf_Positions.Rows
        If Not IsDBNull(row("lfv_txt_T_LF_Ist_Verrechenbar")) Then
          If row("lfv_txt_T_LF_Ist_Verrechenbar") = True Then
            row("Verrechenbar") = "JA"
          Else
            row("Verrechenbar") = "Nein"

          End If
        End If
      Next
    End If

    ' The boolean flag is removed only after every step above has read it, so any new use of it
    ' must come before this line.
    tab_lfv.Columns.Remove("lfv_txt_T_LF_Ist_Verrechenbar")
    tab_lfp.Columns.Remove("lfv_txt_T_LF_Ist_Verrechenbar")
    Return returnData

    End Function

End Class
