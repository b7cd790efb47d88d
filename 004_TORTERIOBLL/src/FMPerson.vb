' Reads and writes person records across several tables: the main person table, a burial variant
' of it, an extension table and a burial add-on table, plus lookups into the user, firm and
' phone-directory tables. Every method is shared and takes a TORTERIODataSource, which runs the
' SQL and builds the parameters. Most save methods first check whether a row exists and then
' choose an insert or an update statement with the same parameter set. Several helpers derive the
' next free PNR from the highest existing one. QuoteIdentifier brackets any table or column name
' that callers supply before it is put into SQL text.
#Region "Imports"

Imports TORTERIO.XMLStructure
Imports TORTERIO.PlugInLib

#End Region

Partial Public Class FMPerson


#Region "PerstypeConsts"

	''' <summary>
	''' Default table names; PNRs2Names and the callers of GetPersonen and GetMitarbeitertypen pass
	''' these or other table names in.
	''' </summary>
	Public Const TABLE_FMS_PERSON As String = "T_FMS_PERSON"
	Public Const TABLE_TYP_PERSON As String = "T_FMS_PERSON_TYP"

	''' <summary>
	''' Person-type codes tested in GetPersonen (firm and contact-person lookup), GetNextPNR,
	''' InsertPerson and GetMitarbeitertypen, where ids 11000 and 11500 are written out as the same
	''' values as the two virtual constants.
	''' </summary>
	Public Const PerstypeFirmenPerson As Integer = 10005
	Public Const PerstypeFirmenAnsprPerson As Integer = 10010
	Public Const PerstypeVirtuellePerson As Integer = 11000
	Public Const PerstypeVirtuellePersonAutomAnlage As Integer = 11500
	Public Const PerstypeExtMieter As Integer = 15000

#End Region

	Public Shared Sub SaveBestattungPerson(ds As TORTERIODataSource, PersonRow As DataRow)
		Dim SQLSTRING As String = ""
		Dim Params As New List(Of Common.DbParameter)
		If IsDBNull(PersonRow("ID")) Then
			SQLSTRING = "INSERT INTO [TORTERIO_DOX].[OT_BEST_PERSON_ZUSATZ] (PNR, PersType, Email1, Email2, Weblink, Geschaeftlich1, Geschaeftlich2, Privat1, Privat2, Fax, Mobil, Vorwahl,"
			SQLSTRING += vbCrLf & "HauptNr, Klappe, Land, Bundesland, Anmerkungen, Quelle, Namenstafel,Sterbedatum,BEST_ART,BEST_SUBART,Bestattungsdatum,Vulgo,Aufgeloest,aufgeloest_dat, urnedaheim, bestatter)"
			SQLSTRING += vbCrLf & "Values (@pnr, @ptype, @email1, @email2, @link, @gesch1, @gesch2, @pr1, @pr2, @fax, @mob, @vor, @hpt, @klappe, @land, @bland, @anm, @quelle, @tafel,@stdat,@bestart,@bestsubart,@bestdat,@vulgo,@aufgel,@aufdat, @urnedaheim, @bestatter)"
		Else
			SQLSTRING = "UPDATE [TORTERIO_DOX].[OT_BEST_PERSON_ZUSATZ] SET PNR=@pnr, PersType=@ptype, Email1=@email1, Email2=@email2, Weblink=@link, Geschaeftlich1=@gesch1,"
			SQLSTRING += vbCrLf & "Geschaeftlich2=@gesch2, Privat1=@pr1, Privat2=@pr2, Fax=@fax, Mobil=@mob, Vorwahl=@vor, HauptNr=@hpt, Klappe=@Klappe, Land=@land,"
			SQLSTRING += vbCrLf & "Bundesland=@bland, Anmerkungen=@anm, Quelle=@quelle, Namenstafel=@tafel,Sterbedatum=@stdat,BEST_ART=@bestart,BEST_SUBART=@bestsubart,Bestattungsdatum=@bestdat,Vulgo=@vulgo,Aufgeloest=@aufgel,aufgeloest_dat=@aufdat, urnedaheim=@urnedaheim, bestatter=@bestatter WHERE ID=@id"
		End If
		Params.Add(ds.GetNewParameter("@id", PersonRow("ID")))
		Params.Add(ds.GetNewParameter("@pnr", PersonRow("PNR")))
		Params.Add(ds.GetNewParameter("@ptype", PersonRow("PersType")))
		Params.Add(ds.GetNewParameter("@email1", PersonRow("Email1")))
		Params.Add(ds.GetNewParameter("@email2", PersonRow("Email2")))
		Params.Add(ds.GetNewParameter("@link", PersonRow("Weblink")))
		Params.Add(ds.GetNewParameter("@gesch1", PersonRow("Geschaeftlich1")))
		Params.Add(ds.GetNewParameter("@gesch2", PersonRow("Geschaeftlich2")))
		Params.Add(ds.GetNewParameter("@pr1", PersonRow("Privat1")))
		Params.Add(ds.GetNewParameter("@pr2", PersonRow("Privat2")))
		Params.Add(ds.GetNewParameter("@fax", PersonRow("Fax")))
		Params.Add(ds.GetNewParameter("@mob", PersonRow("Mobil")))
		Params.Add(ds.GetNewParameter("@vor", PersonRow("Vorwahl")))
		Params.Add(ds.GetNewParameter("@hpt", PersonRow("HauptNr")))
		Params.Add(ds.GetNewParameter("@klappe", PersonRow("Klappe")))
		Params.Add(ds.GetNewParameter("@land", PersonRow("Land")))
		Params.Add(ds.GetNewParameter("@bland", PersonRow("Bundesland")))
		Params.Add(ds.GetNewParameter("@anm", PersonRow("Anmerkungen")))
		' A DBNull Quelle is sent as an empty string, while every other column passes its DBNull
		' through unchanged.
		Params.Add(ds.GetNewParameter("@quelle", IIf(IsDBNull(PersonRow("Quelle")), "", PersonRow("Quelle"))))
		Params.Add(ds.GetNewParameter("@tafel", PersonRow("Namenstafel")))
		Params.Add(ds.GetNewParameter("@stdat", PersonRow("Sterbedatum")))
		Params.Add(ds.GetNewParameter("@bestart", PersonRow("BEST_ART")))
		Params.Add(ds.GetNewParameter("@bestsubart", PersonRow("BEST_SUBART")))
		Params.Add(ds.GetNewParameter("@bestdat", PersonRow("Bestattungsdatum")))
		Params.Add(ds.GetNewParameter("@vulgo", PersonRow("Vulgo")))
		Params.Add(ds.GetNewParameter("@aufgel", PersonRow("Aufgeloest")))
		Params.Add(ds.GetNewParameter("@aufdat", PersonRow("aufgeloest_dat")))
		Params.Add(ds.GetNewParameter("@urnedaheim", PersonRow("urnedaheim")))
		Params.Add(ds.GetNewParameter("@bestatter", PersonRow("bestatter")))
		ds.ExcecuteNonQuery(SQLSTRING, Params.ToArray)
		' After an insert the new key is read back as the largest ID in the table and written into
		' the row, so a second save of the same row goes down the UPDATE branch.
		If IsDBNull(PersonRow("ID")) Then
			PersonRow("ID") = ds.GetValue("Select max(ID) from [TORTERIO_DOX].[OT_BEST_PERSON_ZUSATZ]")
		End If
	End Sub

	Public Shared Sub DeletePerson(ds As XMLStructure.TORTERIODataSource, PNR As String)
		' Removes every add-on row with this PNR; a Nothing PNR is sent as an empty string and so
		' matches only rows whose PNR is empty.
		ds.ExcecuteNonQuery("DELETE FROM [TORTERIO_DOX].[OT_BEST_PERSON_ZUSATZ] WHERE PNR=@pnr", New Common.DbParameter() {ds.GetNewParameter("@pnr", If(PNR, String.Empty))})
	End Sub

	''' <summary>
	''' Looks the key up first as a person PNR and then, if no row is found, as a firm AutoId. The
	''' IsFirma column ('0' from the person query, '1' from the firm query) tells the caller which
	''' table answered, and the firm name is returned as Ident.
	''' </summary>
	Public Shared Function GetPersonByPNRSchl(ds As XMLStructure.TORTERIODataSource, PNR As String) As DataTable

		Dim tTable As DataTable = GetPersonByPNR(ds, PNR)
		' A Nothing table or a table with zero rows both fall through to the firm lookup.
		If (Not tTable Is Nothing) AndAlso tTable.Rows.Count > 0 Then
			Return tTable

		End If

		Dim SQLSTRING = "select *, firma as Ident, '1' as IsFirma from T_FIRMENVERWALTUNG where AutoId = @autoid"

		Dim Ergtable As DataTable = ds.RunQuery(SQLSTRING, New Common.DbParameter() {ds.GetNewParameter("@autoid", If(PNR, String.Empty))})
		Return Ergtable
	End Function


	''' <summary>
	''' Returns every person row for the PNR, across all DVERNR values, with a constant IsFirma of
	''' '0'.
	''' </summary>
	Public Shared Function GetPersonByPNR(ds As XMLStructure.TORTERIODataSource, PNR As String) As DataTable
		Dim SQLSTRING = "SELECT *, '0' as IsFirma FROM t_fms_Person WHERE PNR=@pnr"
		Dim Ergtable As DataTable = ds.RunQuery(SQLSTRING, New Common.DbParameter() {ds.GetNewParameter("@pnr", If(PNR, String.Empty))})
		Return Ergtable
	End Function

	''' <summary>
	''' Returns True when no person matching either the GUID or the PNR has an empty or
	''' not-yet-passed AUSDAT and PENSDT, that is, when the query yields Nothing.
	''' </summary>
	Private Shared Function GetPersonAbgelaufenInternal(ds As TORTERIODataSource, pnr As String, userGuid As Guid?) As Boolean

		Dim strSql =
"select pnr from T_FMS_Person
where (PERS_UID = @puid or PNR=@pnr)
and (ISNULL(AUSDAT,'') = '' OR dbo.FromX8Date_DDMMYYYY(AUSDAT) >= @checkdate )
and (ISNULL(PENSDT,'') = '' OR dbo.FromX8Date_DDMMYYYY(PENSDT) >= @checkdate )"

		Dim params As New List(Of Common.DbParameter)
		' In VB a Nothing string compares equal to String.Empty, so both Nothing and "" are sent
		' as DBNull; PNR=NULL then matches no row under standard SQL null comparison, which leaves
		' only PERS_UID to match.
		params.Add(ds.GetNewParameter("pnr", If(pnr = String.Empty, DBNull.Value, pnr)))
		' The overload that passes only a PNR leaves the GUID empty, so PERS_UID=NULL matches
		' nothing and the PNR alone decides.
		params.Add(ds.GetNewParameter("puid", If(userGuid.HasValue, userGuid, DBNull.Value)))
		' The current local time is the cut-off; a leave or pension date equal to or later than it
		' still counts as active.
		params.Add(ds.GetNewParameter("checkdate", Now))

		Dim result = ds.GetValue(strSql, params.ToArray)

		Return result Is Nothing

	End Function

	''' <summary>
	''' Entry point by user GUID; the PNR argument is Nothing and is turned into DBNull inside.
	''' </summary>
	Public Shared Function GetPersonAbgelaufen(ds As TORTERIODataSource, userGuid As Guid) As Boolean
		Return GetPersonAbgelaufenInternal(ds, Nothing, userGuid)
	End Function
	Public Shared Function GetPersonAbgelaufen(ds As TORTERIODataSource, pnr As String) As Boolean
		Return GetPersonAbgelaufenInternal(ds, pnr, Nothing)
	End Function

	''' <summary>
	''' Maps an IXUSER id to the PNR stored for that user, returned as whatever GetValue yields for
	''' the single cell.
	''' </summary>
	Public Shared Function GetPersonByID(ds As XMLStructure.TORTERIODataSource, ID As Integer) As String
		Dim SQLSTRING = "SELECT PNR FROM IXUSER WHERE ID = @id"
		Return ds.GetValue(SQLSTRING, New Common.DbParameter() {ds.GetNewParameter("@id", ID)})
	End Function


	''' <summary>
	''' Same as the one-argument lookup but limited to one DVERNR; Nothing values for either
	''' argument are sent as empty strings.
	''' </summary>
	Public Shared Function GetPersonByPNR(ds As XMLStructure.TORTERIODataSource, PNR As String, dvernr As String) As DataTable
		Dim SQLSTRING = "SELECT *, '0' as IsFirma FROM t_fms_Person WHERE PNR=@pnr and dvernr=@dvernr"
		Dim Ergtable As DataTable = ds.RunQuery(SQLSTRING, New Common.DbParameter() {ds.GetNewParameter("@pnr", If(PNR, String.Empty)), ds.GetNewParameter("@dvernr", If(dvernr, String.Empty))})
		Return Ergtable
	End Function


	''' <summary>
	''' Reads the burial copy of the person table, which SaveBestattungFMSPerson and
	''' DeleteBestattungFMSPerson also use.
	''' </summary>
	Public Shared Function GetBestattungPersonByPNR(ds As XMLStructure.TORTERIODataSource, PNR As String) As DataTable
		Dim SQLSTRING = "SELECT * FROM t_fms_Person_bestattung WHERE PNR=@pnr"
		Return ds.RunQuery(SQLSTRING, New Common.DbParameter() {ds.GetNewParameter("@pnr", If(PNR, String.Empty))})
	End Function

	''' <summary>
	'''     Auslesen der um erweiterte Daten berein
	''' </summary>
	''' <param name="ds"></param>
	''' <param name="PNR"></param>
	''' <returns></returns>
	Public Shared Function GetPersonErweitertByPNR(ds As TORTERIODataSource, PNR As String) As DataRow

		' The id is padded with five zeros and cut to its last seven characters on both sides, so
		' id 12 and PNR "0000012" both become "0000012" and match. Only the first matching row is
		' returned; errors are logged and give Nothing.
		Try
			Dim SQLSTRING As String =
					"SELECT * FROM T_telvz_vwMitarbeiterErw WHERE Right('00000' + convert(nvarchar(20),id),7) = Right('00000' + convert(nvarchar(20),@pnr),7)"
			Dim ergtable As DataTable = ds.RunQuery(SQLSTRING, New Common.DbParameter() {ds.GetNewParameter("@pnr", If(PNR, String.Empty))})
			If ergtable.Rows.Count > 0 Then
				Return ergtable.Rows(0)
			Else
				Return Nothing
			End If
		Catch ex As Exception
			LogHandler.ShowError(GetType(FMPerson), "Fehler beim Auslesen aus der T_telvz_vwMitarbeiterErw" & vbNewLine & ex.Message, ex)
			Return Nothing
		End Try
	End Function


	''' <summary>
	'''     PNR to Names (deault table T_FMS_Person)
	''' </summary>
	''' <param name="ds"></param>
	''' <param name="pnrs"></param>
	''' <param name="seperator"></param>
	Public Shared Function PNRs2Names(ds As TORTERIODataSource, pnrs As String, Optional seperator As String = ";") As String
		' Uses the main person table and the three-character output separator set in the next
		' overload.
		Return PNRs2Names(ds, pnrs, seperator, FMPerson.TABLE_FMS_PERSON)
	End Function

	''' <summary>
	'''     PNR to Names
	''' </summary>
	''' <param name="ds"></param>
	''' <param name="pnrs"></param>
	''' <param name="seperator"></param>
	''' <param name="tableName">Sortierung in Datentabelle 
	''' 1. IDENT
	''' 2. VNAM !
	''' 3. FNAM
	''' 4. DSTNRZK
	''' 	</param>
	Public Shared Function PNRs2Names(ds As TORTERIODataSource, pnrs As String, seperator As String, tableName As String) As String
		' The output separator defaults to " , " here.
		Return PNRs2Names(ds, pnrs, seperator, tableName, " , ")
	End Function

	''' <summary>
	''' Turns a separator-joined list of PNRs into one string of "IDENT (DSTNRZK)" entries, each
	''' followed by outputSeperator before the final trim. Any failure, a Nothing data source or an
	''' empty input gives an empty string.
	''' </summary>
	Public Shared Function PNRs2Names(ds As TORTERIODataSource, pnrs As String, seperator As String, tableName As String, outputSeperator As String) As String

		If (Not ds Is Nothing) Then
			If (Not pnrs = String.Empty) Then
				Dim conStateOld As ConnectionState
				Try
					'Testen ob Connection offen ist
					conStateOld = ds.Connection.State

					'Wenn Connection geschlossen ist öffen
					If (Not conStateOld = ConnectionState.Open) Then
						ds.OpenConnection()
					End If

					' A separator is appended when missing so that the Substring below can always
					' strip exactly one trailing separator. Example: "1;2" becomes "1;2;", is cut
					' back to "1;2" and splits into "1" and "2".
					If (Not pnrs.EndsWith(seperator)) Then
						pnrs &= seperator
					End If
					Dim nameStr As New Text.StringBuilder
					' StringSplitOptions.None keeps empty entries, so "1;;2" sends an empty PNR as
					' one of the parameters.
					Dim pnrValues As String() = pnrs.Substring(0, pnrs.Length - seperator.Length).Split(New String() {seperator}, StringSplitOptions.None)
					Dim pnrParams As New List(Of Common.DbParameter)
					Dim pnrNames As New List(Of String)
					' Each PNR gets its own numbered parameter (@pnr0, @pnr1, ...), and these
					' names are joined into the IN list, so the values never become SQL text.
					For i As Integer = 0 To pnrValues.Length - 1
						pnrNames.Add("@pnr" & i)
						pnrParams.Add(ds.GetNewParameter("@pnr" & i, pnrValues(i)))
					Next
					' IDENTT combines the trimmed IDENT with the trimmed DSTNRZK in parentheses,
					' and NULL parts become empty, e.g. "Name (Unit)". DISTINCT runs over all
					' selected columns, so one PNR can still yield several rows.
					Dim NamenTable As DataTable = ds.RunQuery("SELECT DISTINCT Case when IDENT is NULL then '' else RTrim(convert(nvarchar(1000),IDENT)) end + ' (' + case when DSTNRZK is NULL then '' else RTrim(convert(nvarchar(1000),DSTNRZK)) end + ')' as IDENTT,PNR,VNAM,FNAM,convert(nvarchar(1000),DSTNRZK) as DSTNRZK FROM " & QuoteIdentifier(tableName) & " WHERE PNR IN (" & String.Join(",", pnrNames) & ")", pnrParams.ToArray)
					' The hashtable keeps only the first row seen per PNR, so each person is
					' listed once even when the query returns more rows for that PNR.
					Dim tHash As New Hashtable
					For Each pnrRow As DataRow In NamenTable.Rows
						If (Not tHash.ContainsKey(pnrRow("PNR"))) Then
							nameStr.Append(pnrRow("IDENTT"))
							nameStr.Append(outputSeperator)
							tHash.Add(pnrRow("PNR"), String.Empty)
						End If
					Next
					NamenTable.Dispose()

					'Nur wen die Connection beim aufrufen zu ist die Verbindung wieder schliessen
					If (conStateOld = ConnectionState.Closed) Then
						ds.CloseConnection()
					End If

					Dim Names As String = nameStr.ToString()
					If (Not Names = String.Empty) Then
						' The last two characters of the collected text are dropped; with no
						' matching rows the builder stays empty and the method falls through to
						' the empty result.
						Return Names.Substring(0, Names.Length - 2)
					End If
				Catch ex As Exception
					Return String.Empty
				End Try
			End If
		End If

		Return String.Empty
	End Function

	''' <summary>
	''' Brackets each dot-separated part of a name: surrounding spaces and brackets are stripped and
	''' any inner ']' is doubled. Example: "dbo.T_FMS_PERSON" and "[dbo].[T_FMS_PERSON]" both become
	''' "[dbo].[T_FMS_PERSON]".
	''' </summary>
	Private Shared Function QuoteIdentifier(name As String) As String
		Dim parts As String() = name.Split("."c)
		For i As Integer = 0 To parts.Length - 1
			parts(i) = "[" & parts(i).Trim().TrimStart("["c).TrimEnd("]"c).Replace("]", "]]") & "]"
		Next
		Return String.Join(".", parts)
	End Function

	''' <summary>
	''' Returns the extension (Klappe) from the phone-directory table for a PNR; trailing semicolons
	''' are trimmed from the PNR first, so a one-entry list like "0000012;" also works.
	''' </summary>
	Public Shared Function SelectKlappeFromPNR(ds As TORTERIODataSource, PNR As String) As String
		Dim SQLSTRING As String = "SELECT Klappe FROM T_telvz_vwMitarbeiterErw WHERE Id=@pnr"
		Dim Res As Object = ds.GetValue(SQLSTRING, New Common.DbParameter() {ds.GetNewParameter("@pnr", PNR.TrimEnd(";"))})
		' Concatenating with "" turns a Nothing result into an empty string, so callers always get
		' a String.
		Return "" & Res & ""
	End Function

	''' <summary>
	''' Like the overload above, but with HauptNrBez set it returns the main-number label and the
	''' extension joined by a space, through SQL concat.
	''' </summary>
	Public Shared Function SelectKlappeFromPNR(ds As TORTERIODataSource, PNR As String, Optional HauptNrBez As Boolean = False) As String
		Dim SQLSTRING As String = "SELECT " & vbNewLine
		If HauptNrBez = True Then
			SQLSTRING &= " concat( HauptNrBez, ' ',Klappe)"
		Else
			SQLSTRING &= " Klappe "

		End If
		SQLSTRING &= " FROM T_telvz_vwMitarbeiterErw WHERE Id=@pnr"
		Dim Res As Object = ds.GetValue(SQLSTRING, New Common.DbParameter() {ds.GetNewParameter("@pnr", PNR.TrimEnd(";"))})
		Return "" & Res & ""
	End Function

	''' <summary>
	''' Counts person rows with this PNR across all DVERNR values and returns the test count &gt; 0,
	''' boxed as Object.
	''' </summary>
	Public Shared Function FMSPersonExists(ds As XMLStructure.TORTERIODataSource, PNR As String) As Object
		Dim SQLSTRING = "SELECT COUNT(PNR) FROM T_FMS_PERSON WHERE PNR=@pnr"
		Dim Res = ds.GetValue(SQLSTRING, New Common.DbParameter() {ds.GetNewParameter("@pnr", PNR)})
		Return Res > 0
	End Function

	''' <summary>
	''' True when at least one person row has exactly this surname, first name and type. The type is
	''' an Integer, so putting it into the SQL text can only yield digits.
	''' </summary>
	Public Shared Function FMSPersonExists(ds As XMLStructure.TORTERIODataSource, FNam As String, VNam As String, Perstype As Integer) As Boolean
		Dim SQLSTRING = "SELECT PNR FROM T_FMS_PERSON" & vbNewLine
		SQLSTRING &= "where Fnam=@fnam" & vbNewLine
		SQLSTRING &= "and Vnam=@vnam" & vbNewLine
		SQLSTRING &= "and perstype='" & Perstype & "'" & vbNewLine
		Dim Ergtable As DataTable = ds.RunQuery(SQLSTRING, New Common.DbParameter() {ds.GetNewParameter("@fnam", If(FNam, String.Empty)), ds.GetNewParameter("@vnam", If(VNam, String.Empty))})
		If Ergtable.Rows.Count = 0 Then
			Return False
		End If
		Return True
	End Function

	''' <summary>
	''' Same count test as FMSPersonExists, but against the burial copy of the person table;
	''' SaveBestattungFMSPerson uses it to pick insert or update.
	''' </summary>
	Public Shared Function BestattungFMSPersonExists(ds As XMLStructure.TORTERIODataSource, PNR As String) As Object
		Dim SQLSTRING = "SELECT COUNT(PNR) FROM T_FMS_PERSON_Bestattung WHERE PNR=@pnr"
		Dim Res = ds.GetValue(SQLSTRING, New Common.DbParameter() {ds.GetNewParameter("@pnr", PNR)})
		Return Res > 0
	End Function


	''' <summary>
	''' Builds the next PNR for a one-character prefix: the largest remainder after the prefix, plus
	''' one, padded to six digits. Example: prefix "E" with "E000041" as the maximum gives
	''' "E000042"; with no rows the result is DBNull, NV is 0 and the PNR is "E000001".
	''' </summary>
	Public Shared Function GetNextPNR(ds As TORTERIODataSource, Prefix As String) As String
		' Max over strings compares them as text, so the result follows numeric order only while
		' all remainders have the same length.
		Dim SQLSTRING = "select Max(RIGHT(pnr,len(pnr)-1)) from T_FMS_Person where LEFT(pnr,1)=@prefix"
		Dim Res = ds.GetValue(SQLSTRING, New Common.DbParameter() {ds.GetNewParameter("@prefix", If(Prefix, String.Empty))})
		Dim NV As Integer = IIf(IsDBNull(Res), 0, Res)
		Dim NewPNR As String = Prefix & Microsoft.VisualBasic.Right("000000" & (NV + 1).ToString, 6)
		Return NewPNR
	End Function

	''' <summary>
	''' Same as GetNextPNR(prefix) on the burial table, but only PNRs exactly seven characters long
	''' are looked at, so longer or shorter keys do not affect the maximum.
	''' </summary>
	Public Shared Function GetBestattungNextPNR(ds As TORTERIODataSource, Prefix As String) As String
		Dim SQLSTRING = "select Max(RIGHT(pnr,len(pnr)-1)) from T_FMS_Person_Bestattung where len(pnr) = 7 and LEFT(pnr,1)=@prefix"
		Dim Res = ds.GetValue(SQLSTRING, New Common.DbParameter() {ds.GetNewParameter("@prefix", If(Prefix, String.Empty))})
		Dim NV As Integer = IIf(IsDBNull(Res), 0, Res)
		Dim NewPNR As String = Prefix & Microsoft.VisualBasic.Right("000000" & (NV + 1).ToString, 6)
		Return NewPNR
	End Function


	''' <summary>
	''' Writes a full person row using the insert or update SQL stored in the resources, chosen by
	''' whether any row with this PNR exists. Parameter names must match those used in both resource
	''' statements.
	''' </summary>
	Public Shared Sub SaveFMSPerson(ds As XMLStructure.TORTERIODataSource, FMSPerson As DataRow)
		Dim SQLSTRING As String = ""

		If FMSPersonExists(ds, FMSPerson("PNR")) Then
			SQLSTRING = My.Resources.BLL.sqlFMSUpdate
		Else
			SQLSTRING = My.Resources.BLL.sqlFMSInsert
		End If

		Dim Params As New List(Of Common.DbParameter)

		Params.Add(ds.GetNewParameter("@PNR", FMSPerson("PNR")))
		Params.Add(ds.GetNewParameter("@DVERNR", FMSPerson("DVERNR")))
		Params.Add(ds.GetNewParameter("@VONDAT", FMSPerson("VONDAT")))
		Params.Add(ds.GetNewParameter("@IDENT", FMSPerson("IDENT")))
		Params.Add(ds.GetNewParameter("@FNAM", FMSPerson("FNAM")))
		Params.Add(ds.GetNewParameter("@VNAM", FMSPerson("VNAM")))
		Params.Add(ds.GetNewParameter("@AKGRK", FMSPerson("AKGRK")))
		Params.Add(ds.GetNewParameter("@AKGRL", FMSPerson("AKGRL")))
		Params.Add(ds.GetNewParameter("@ATITK", FMSPerson("ATITK")))
		Params.Add(ds.GetNewParameter("@ATITL", FMSPerson("ATITL")))
		' A non-empty birth date keeps only its first ten characters, so a value printed as a date
		' followed by a time is cut to the date part; a missing or empty value is sent as DBNull.
		If (Not IsDBNull(FMSPerson("GEBDAT")) AndAlso Not FMSPerson("GEBDAT").ToString() = String.Empty) Then
			Params.Add(ds.GetNewParameter("@GEBDAT", FMSPerson("GEBDAT").ToString().Substring(0, 10)))
		Else
			Params.Add(ds.GetNewParameter("@GEBDAT", DBNull.Value))
		End If


		Params.Add(ds.GetNewParameter("@GESCHL", FMSPerson("GESCHL")))
		Params.Add(ds.GetNewParameter("@AKTPEN", FMSPerson("AKTPEN")))
		Params.Add(ds.GetNewParameter("@BEXALSK", FMSPerson("BEXALSK")))
		Params.Add(ds.GetNewParameter("@BEXALSL", FMSPerson("BEXALSL")))
		Params.Add(ds.GetNewParameter("@DSTNR", FMSPerson("DSTNR")))
		Params.Add(ds.GetNewParameter("@DSTNRK", FMSPerson("DSTNRK")))
		Params.Add(ds.GetNewParameter("@ORGBEZ", FMSPerson("ORGBEZ")))
		Params.Add(ds.GetNewParameter("@PLZ", FMSPerson("PLZ")))
		Params.Add(ds.GetNewParameter("@ORT", FMSPerson("ORT")))
		Params.Add(ds.GetNewParameter("@STR", FMSPerson("Str")))
		Params.Add(ds.GetNewParameter("@DSTNRZ", FMSPerson("DSTNRZ")))
		Params.Add(ds.GetNewParameter("@DSTNRZK", FMSPerson("DSTNRZK")))
		Params.Add(ds.GetNewParameter("@ORGBEZZ", FMSPerson("ORGBEZZ")))
		Params.Add(ds.GetNewParameter("@PLZ2", FMSPerson("PLZ2")))
		Params.Add(ds.GetNewParameter("@ORT2", FMSPerson("ORT2")))
		Params.Add(ds.GetNewParameter("@STR2", FMSPerson("STR2")))
		Params.Add(ds.GetNewParameter("@BEXAUSM", FMSPerson("BEXAUSM")))
		Params.Add(ds.GetNewParameter("@BEXARTK", FMSPerson("BEXARTK")))
		Params.Add(ds.GetNewParameter("@DVERWG", FMSPerson("DVERWG")))
		Params.Add(ds.GetNewParameter("@DPOABWE", FMSPerson("DPOABWE")))
		Params.Add(ds.GetNewParameter("@ABWVON", FMSPerson("ABWVON")))
		Params.Add(ds.GetNewParameter("@ABWBIS", FMSPerson("ABWBIS")))
		Params.Add(ds.GetNewParameter("@EINDAT", FMSPerson("EINDAT")))
		Params.Add(ds.GetNewParameter("@AUSDAT", FMSPerson("AUSDAT")))
		Params.Add(ds.GetNewParameter("@PENSDT", FMSPerson("PENSDT")))
		Params.Add(ds.GetNewParameter("@PKR", FMSPerson("PKR")))
		Params.Add(ds.GetNewParameter("@PKRK", FMSPerson("PKRK")))
		Params.Add(ds.GetNewParameter("@DZWK", FMSPerson("DZWK")))
		Params.Add(ds.GetNewParameter("@DORT", FMSPerson("DORT")))
		Params.Add(ds.GetNewParameter("@AKGR2K", FMSPerson("AKGR2K")))
		Params.Add(ds.GetNewParameter("@AKGR2L", FMSPerson("AKGR2L")))
		Params.Add(ds.GetNewParameter("@BTITK", FMSPerson("BTITK")))
		Params.Add(ds.GetNewParameter("@BTITL", FMSPerson("BTITL")))
		Params.Add(ds.GetNewParameter("@FTITK", FMSPerson("FTITK")))
		Params.Add(ds.GetNewParameter("@FTITL", FMSPerson("FTITL")))
		Params.Add(ds.GetNewParameter("@PERSTYPE", FMSPerson("PERSTYPE")))

		' Runs the chosen statement once; errors are not caught here.
		ds.ExcecuteNonQuery(SQLSTRING, Params.ToArray)
	End Sub

	Public Shared Sub DeleteFMSPerson(ds As XMLStructure.TORTERIODataSource, PNR As String)
		' Deletes every DVERNR of the PNR; the two-argument function overload further down limits
		' the delete to one DVERNR.
		ds.ExcecuteNonQuery("DELETE FROM T_FMS_Person WHERE PNR=@pnr", New Common.DbParameter() {ds.GetNewParameter("@pnr", If(PNR, String.Empty))})
	End Sub

	''' <summary>
	''' Inserts or updates a main person row from import-style fields, then creates a
	''' phone-directory row if none exists yet. Messages and the add and update counters are
	''' accumulated in the ByRef arguments, so one caller can run it for many people and report
	''' totals. Any error is logged and returns False.
	''' </summary>
	Public Shared Function SaveUpdateFMSPerson(ds As TORTERIODataSource,
									 pnr As String, Vnam As String, Fnam As String,
									 AKGRK As String, AKGRL As String, Dort As String,
									 OE_Kurz As String, OE_Lang As String, Zimmernr As String,
									 Telnr As String, Email As String, ByRef TMeldung As String,
									 ByRef tCntAdd As Integer, ByRef tCntUpdate As Integer) As Boolean
		Try
			Dim pDataTable As DataTable = FMPerson.GetPersonByPNR(ds, pnr)

			Dim FMSPersonHdMan As New InsertUpateManager(ds, "t_fms_person")
			FMSPersonHdMan.AddDataParameter("vnam", Vnam)
			FMSPersonHdMan.AddDataParameter("fnam", Fnam)
			' IDENT is built as first name, a space, then surname.
			FMSPersonHdMan.AddDataParameter("ident", Vnam & " " & Fnam)
			FMSPersonHdMan.AddDataParameter("akgrk", AKGRK)
			FMSPersonHdMan.AddDataParameter("akgrl", AKGRL)
			FMSPersonHdMan.AddDataParameter("dort", Dort)
			' The short org-unit code goes into both DSTNRZ and DSTNR, and the long one into both
			' DSTNRZK and DSTNRK.
			FMSPersonHdMan.AddDataParameter("dstnrz", OE_Kurz)
			FMSPersonHdMan.AddDataParameter("dstnr", OE_Kurz)
			FMSPersonHdMan.AddDataParameter("dstnrzk", OE_Lang)
			FMSPersonHdMan.AddDataParameter("dstnrk", OE_Lang)
			FMSPersonHdMan.AddDataParameter("PersType", 10)


			' A PNR with no row at all is inserted with DVERNR 1; otherwise every row with that
			' PNR is updated, whatever its DVERNR.
			If pDataTable.Rows.Count = 0 Then
				FMSPersonHdMan.AddDataParameter("dvernr", 1)
				FMSPersonHdMan.AddDataParameter("pnr", pnr)
				FMSPersonHdMan.PerformInsert()
				TMeldung &= "Person hinzugefügt (" & Vnam & " " & Fnam & ", PNR=" & pnr & ")" & vbNewLine
				tCntAdd += 1
			Else
				FMSPersonHdMan.AddWhereParameter("pnr", pnr)
				FMSPersonHdMan.PerformUpdate()
				TMeldung &= "Personendaten geändert (" & Vnam & " " & Fnam & ", PNR=" & pnr & ")" & vbNewLine
				tCntUpdate += 1
			End If


			'telefonnummer updaten
			Dim PersonErw As DataRow = FMPerson.GetPersonErweitertByPNR(ds, pnr)
			' An existing phone-directory row is left untouched; only a missing one is created
			' here.
			If PersonErw Is Nothing Then
				Dim FMSPersonHdManErw As New InsertUpateManager(ds, "T_telvz_vwMitarbeiterErw")
				FMSPersonHdManErw.AddDataParameter("id", pnr)
				Dim Hauptnrbez = "05 5555"
				Dim Klappe = ""
				If (Not Telnr Is Nothing) Then
					' Each of four fixed prefix forms is removed from the phone number, so the
					' value stored as Klappe is whatever text remains after those prefixes are
					' taken out.
					Klappe = Telnr.ToString().Replace("05 5555 ", "").Replace("+43 (0)5 5555 - ", "").Replace("+43 5 5555 ", "").Replace("055555", "")
				End If

				FMSPersonHdManErw.AddDataParameter("hauptnrbez", Hauptnrbez)
				FMSPersonHdManErw.AddDataParameter("klappe", Klappe)
				FMSPersonHdManErw.AddDataParameter("email", Email)
				FMSPersonHdManErw.AddDataParameter("AbteilungsID", 1) 'Standardmässig "01" für keine Abteilung!
				FMSPersonHdManErw.AddDataParameter("zimmer", Zimmernr)
				FMSPersonHdManErw.PerformInsert()
			End If
			Return True
		Catch ex As Exception
			LogHandler.ShowError(GetType(FMPerson), "Fehler beim Speichern der Person " & vbNewLine & ex.Message, ex)
			Return False
		End Try
	End Function

	''' <summary>
	'''     Minimale und eingeschränkte Anlage einer Person
	''' </summary>
	''' <param name="ds"></param>
	''' <param name="PNR"></param>
	''' <param name="Vorname"></param>
	''' <param name="Nachname"></param>
	''' <param name="Devnr"></param>
	''' <returns></returns>
	Public Shared Function InsertPerson(ds As TORTERIODataSource, PNR As String, Vorname As String, Nachname As String,
			Devnr As String, ChkExtern As Boolean, Mitarbeitertyp As Integer) As Boolean
		' Passes the first name as Kategorie, so VNAM receives the first name in this overload.
		Return InsertPerson(ds, PNR, Vorname, Nachname, Devnr, ChkExtern, Mitarbeitertyp, Vorname)
	End Function


	''' <summary>
	''' Creates a person row with only the key fields set from the arguments. Every other column is
	''' given a type-dependent default read from the table schema, so new columns added to the table
	''' are still filled. Errors are logged and give False.
	''' </summary>
	Public Shared Function InsertPerson(ds As TORTERIODataSource, PNR As String, Vorname As String, Nachname As String,
			Devnr As String, ChkExtern As Boolean, Mitarbeitertyp As Integer, Kategorie As String) As Boolean

		Try
			Dim FMSPersonHdMan As New InsertUpateManager(ds, TABLE_FMS_PERSON)
			FMSPersonHdMan.AddDataParameter("pnr", PNR)
			' VNAM receives Kategorie rather than Vorname, while IDENT is built from surname and
			' Vorname.
			FMSPersonHdMan.AddDataParameter("VNam", Kategorie)
			FMSPersonHdMan.AddDataParameter("FNAm", Nachname)
			FMSPersonHdMan.AddDataParameter("DVERNR", Devnr)
			FMSPersonHdMan.AddDataParameter("ident", Nachname & " " & Vorname)
			FMSPersonHdMan.AddDataParameter("VONDAT", Now.ToString("dd.MM.yyyy"))

			' The WHERE 1=2 condition returns no rows but still returns the column list, which the
			' loop below uses.
			Dim sql = "select * from t_fms_person where 1=2"
			Dim pDataTable As DataTable = ds.RunQuery(sql)
			For Each col As DataColumn In pDataTable.Columns
				' Columns already set above, plus PERS_UID, are skipped so that no column is added
				' twice and PERS_UID is left to the table.
				If col.ColumnName.ToLower = "pnr" OrElse col.ColumnName.ToLower = "vnam" OrElse col.ColumnName.ToLower = "fnam" OrElse col.ColumnName.ToLower = "dvernr" OrElse col.ColumnName.ToLower = "vondat" OrElse col.ColumnName.ToLower = "ident" OrElse col.ColumnName.ToLower = "pers_uid" Then
					Continue For
				End If

				' For internal people the type is 11000 or 11500 when one of the virtual constants
				' is passed, otherwise 10; for external people the given Mitarbeitertyp is stored
				' as it is. These column names are matched without ToLower, unlike the skip list
				' above.
				If col.ColumnName = "PersType" Then
					If ChkExtern = False Then
						If Mitarbeitertyp = PerstypeVirtuellePerson Then
							FMSPersonHdMan.AddDataParameter(col.ColumnName, "11000")
						ElseIf Mitarbeitertyp = PerstypeVirtuellePersonAutomAnlage Then
							FMSPersonHdMan.AddDataParameter(col.ColumnName, "11500")
						Else
							FMSPersonHdMan.AddDataParameter(col.ColumnName, "10")
						End If
					Else
						FMSPersonHdMan.AddDataParameter(col.ColumnName, Mitarbeitertyp)
					End If
				ElseIf col.ColumnName = "BEXAUSM" Then
					If ChkExtern = False Then
						FMSPersonHdMan.AddDataParameter(col.ColumnName, "10")
					Else
						FMSPersonHdMan.AddDataParameter(col.ColumnName, "0")
					End If
				ElseIf col.ColumnName = "MANDANT_ID" Then
					' The current user's mandant is stored, or DBNull when the user has none.
					FMSPersonHdMan.AddDataParameter(col.ColumnName, If(PlugInManager.Instance.SecurityProvider.CurrentUser.MandantId.HasValue, PlugInManager.Instance.SecurityProvider.CurrentUser.MandantId, DBNull.Value))
				Else
					' Every remaining string column gets four spaces, and columns of other types
					' are left out of the insert.
					If col.DataType = GetType(String) Then
						FMSPersonHdMan.AddDataParameter(col.ColumnName, "    ")
					End If

				End If
			Next

			FMSPersonHdMan.PerformInsert()

			Return True

		Catch ex As Exception
			LogHandler.ShowError(GetType(FMPerson), "Fehler beim Einfügen " & ex.Message, ex)
			Return False
		End Try
	End Function

	''' <summary>
	'''     Ident updaten
	''' </summary>
	''' <param name="ds"></param>
	''' <param name="PNR"></param>
	''' <param name="Vorname"></param>
	''' <param name="Nachname"></param>
	''' <param name="Devnr"></param>
	Public Shared Function UpdatePersonIdent(ds As TORTERIODataSource, PNR As String, Vorname As String, Nachname As String,
		Devnr As String) As Boolean
		' Rewrites IDENT as surname, a space, then first name, for the single PNR and DVERNR pair;
		' errors are logged and give False.
		Try
			Dim FMSPersonHdMan As New InsertUpateManager(ds, TABLE_FMS_PERSON)
			FMSPersonHdMan.AddWhereParameter("pnr", PNR)
			FMSPersonHdMan.AddWhereParameter("DVERNR", Devnr)
			FMSPersonHdMan.AddDataParameter("ident", Nachname & " " & Vorname)
			FMSPersonHdMan.PerformUpdate()
			Return True
		Catch ex As Exception
			LogHandler.ShowError(GetType(FMPerson), "Fehler beim Updaten von Ident " & ex.Message, ex)
			Return False
		End Try
	End Function

	Public Shared Function GetZuweisungenPers(m_ds As TORTERIODataSource, tListOfPNR As List(Of String)) As DataTable

		' Passes straight through to FMPersonZuweisungen.
		Return FMPersonZuweisungen.GetZuweisungenPers(m_ds, tListOfPNR)

	End Function

	''' <summary>
	'''     PNR für die nächste Person ermittlen
	''' </summary>
	''' <param name="ds">die DataSource</param>
	''' <param name="ChkExtern">handelt es sich um eine Extern-PNR</param>
	''' <returns></returns>
	Public Shared Function GetNextPNR(ds As TORTERIODataSource, ChkExtern As Boolean, Perstype As Integer) As String
		' Finds the highest all-digit PNR in the person table, adds one and pads the result to
		' seven digits. Example: "0001234" gives "0001235". With no match the result is "7000001"
		' for the two virtual types and "0000001" for all others; on error a message box is shown
		' and Nothing is returned.
		Try
			Dim SQLSTRING As String = ""
			SQLSTRING &= "select " & vbNewLine
			SQLSTRING &= "top 1 pnr as maxpnr" & vbNewLine
			SQLSTRING &= "from t_fms_person " & vbNewLine
			SQLSTRING &= "where " & vbNewLine
			SQLSTRING &= "Len(" & vbNewLine
			' Removing every digit and testing for length 0 keeps only PNRs made of digits alone,
			' so prefixed keys such as those from GetNextPNR(prefix) are ignored.
			SQLSTRING &= "       replace(replace(replace(replace(replace(replace(replace(replace(replace(replace(pnr" & vbNewLine
			SQLSTRING &= "       ,'0',''),'1',''),'2',''),'3',''),'4',''),'5',''),'6',''),'7',''),'8',''),'9','')" & vbNewLine
			SQLSTRING &= ")=0" & vbNewLine
			' Internal people (PersType 10) skip PNRs starting with '9'. The ElseIf is only
			' reached when ChkExtern is True, so there it restricts both virtual types to PNRs
			' starting with '7'.
			If ChkExtern = False Then
				SQLSTRING &= " and LEFT(pnr,1) <> '9'" & vbNewLine
				SQLSTRING &= "and PersType=10" & vbNewLine
			ElseIf ChkExtern = True And Perstype = PerstypeVirtuellePerson Or Perstype = PerstypeVirtuellePersonAutomAnlage Then
				SQLSTRING &= "and left(pnr,1) = '7'" & vbNewLine
			End If

			' Types of 10000 and above are left out, except the two virtual types.
			SQLSTRING &= vbTab & "and (PersType <10000 or perstype =" & PerstypeVirtuellePerson & " or perstype=" & PerstypeVirtuellePersonAutomAnlage & ")" & vbNewLine

			SQLSTRING &= "and pnr <> '9999999'" & vbNewLine
			SQLSTRING &= "order by pnr desc" & vbNewLine

			Dim Res = ds.GetValue(SQLSTRING, "maxpnr")
			If IsDBNull(Res) Or Res Is Nothing Then
				If Perstype = PerstypeVirtuellePerson Or Perstype = PerstypeVirtuellePersonAutomAnlage Then
					Return ("7000001")
				Else
					Return ("0000001")
				End If
			End If
			' Res comes back as a digit string; the + 1 converts it to a number, and the
			' seven-zero pad with Right restores the leading zeros.
			Return (Right("0000000" & (Res + 1), 7))
		Catch ex As Exception
			MsgBox("Fehler beim Auslesen der nächsten PNR " & ex.Message, MsgBoxStyle.Critical)
			Return (Nothing)
		End Try
	End Function


	''' <summary>
	''' Saves a row in the burial person table by reusing the main resource SQL with the table name
	''' replaced. The insert also loses its MANDANT_ID column and parameter, so the statement
	''' matches the parameters built below, which include no mandant.
	''' </summary>
	Public Shared Sub SaveBestattungFMSPerson(ds As TORTERIODataSource, FMSPerson As DataRow)
		Dim SQLSTRING As String = ""

		If BestattungFMSPersonExists(ds, FMSPerson("PNR")) Then
			' String.Replace is case-sensitive, so the resource text must contain the table name
			' exactly as "T_FMS_Person" for the swap to take effect.
			SQLSTRING = My.Resources.BLL.sqlFMSUpdate.Replace("T_FMS_Person", "T_FMS_Person_Bestattung")
		Else
			SQLSTRING = My.Resources.BLL.sqlFMSInsert.Replace("T_FMS_Person", "T_FMS_Person_Bestattung")
			SQLSTRING = SQLSTRING.Replace(",[MANDANT_ID]", "").Replace(",@MANDANT_ID", "")
		End If

		Dim Params As New List(Of Common.DbParameter)

		Params.Add(ds.GetNewParameter("@PNR", FMSPerson("PNR")))
		Params.Add(ds.GetNewParameter("@DVERNR", FMSPerson("DVERNR")))
		Params.Add(ds.GetNewParameter("@VONDAT", FMSPerson("VONDAT")))
		Params.Add(ds.GetNewParameter("@IDENT", FMSPerson("IDENT")))
		Params.Add(ds.GetNewParameter("@FNAM", FMSPerson("FNAM")))
		Params.Add(ds.GetNewParameter("@VNAM", FMSPerson("VNAM")))
		Params.Add(ds.GetNewParameter("@AKGRK", FMSPerson("AKGRK")))
		Params.Add(ds.GetNewParameter("@AKGRL", FMSPerson("AKGRL")))
		Params.Add(ds.GetNewParameter("@ATITK", FMSPerson("ATITK")))
		Params.Add(ds.GetNewParameter("@ATITL", FMSPerson("ATITL")))
		' Unlike SaveFMSPerson, GEBDAT is passed as it is, without cutting it to ten characters.
		Params.Add(ds.GetNewParameter("@GEBDAT", FMSPerson("GEBDAT")))
		Params.Add(ds.GetNewParameter("@GESCHL", FMSPerson("GESCHL")))
		Params.Add(ds.GetNewParameter("@AKTPEN", FMSPerson("AKTPEN")))
		Params.Add(ds.GetNewParameter("@BEXALSK", FMSPerson("BEXALSK")))
		Params.Add(ds.GetNewParameter("@BEXALSL", FMSPerson("BEXALSL")))
		Params.Add(ds.GetNewParameter("@DSTNR", FMSPerson("DSTNR")))
		Params.Add(ds.GetNewParameter("@DSTNRK", FMSPerson("DSTNRK")))
		Params.Add(ds.GetNewParameter("@ORGBEZ", FMSPerson("ORGBEZ")))
		Params.Add(ds.GetNewParameter("@PLZ", FMSPerson("PLZ")))
		Params.Add(ds.GetNewParameter("@ORT", FMSPerson("ORT")))
		Params.Add(ds.GetNewParameter("@STR", FMSPerson("Str")))
		Params.Add(ds.GetNewParameter("@DSTNRZ", FMSPerson("DSTNRZ")))
		Params.Add(ds.GetNewParameter("@DSTNRZK", FMSPerson("DSTNRZK")))
		Params.Add(ds.GetNewParameter("@ORGBEZZ", FMSPerson("ORGBEZZ")))
		Params.Add(ds.GetNewParameter("@PLZ2", FMSPerson("PLZ2")))
		Params.Add(ds.GetNewParameter("@ORT2", FMSPerson("ORT2")))
		Params.Add(ds.GetNewParameter("@STR2", FMSPerson("STR2")))
		Params.Add(ds.GetNewParameter("@BEXAUSM", FMSPerson("BEXAUSM")))
		Params.Add(ds.GetNewParameter("@BEXARTK", FMSPerson("BEXARTK")))
		Params.Add(ds.GetNewParameter("@DVERWG", FMSPerson("DVERWG")))
		Params.Add(ds.GetNewParameter("@DPOABWE", FMSPerson("DPOABWE")))
		Params.Add(ds.GetNewParameter("@ABWVON", FMSPerson("ABWVON")))
		Params.Add(ds.GetNewParameter("@ABWBIS", FMSPerson("ABWBIS")))
		Params.Add(ds.GetNewParameter("@EINDAT", FMSPerson("EINDAT")))
		Params.Add(ds.GetNewParameter("@AUSDAT", FMSPerson("AUSDAT")))
		Params.Add(ds.GetNewParameter("@PENSDT", FMSPerson("PENSDT")))
		Params.Add(ds.GetNewParameter("@PKR", FMSPerson("PKR")))
		Params.Add(ds.GetNewParameter("@PKRK", FMSPerson("PKRK")))
		Params.Add(ds.GetNewParameter("@DZWK", FMSPerson("DZWK")))
		Params.Add(ds.GetNewParameter("@DORT", FMSPerson("DORT")))
		Params.Add(ds.GetNewParameter("@AKGR2K", FMSPerson("AKGR2K")))
		Params.Add(ds.GetNewParameter("@AKGR2L", FMSPerson("AKGR2L")))
		Params.Add(ds.GetNewParameter("@BTITK", FMSPerson("BTITK")))
		Params.Add(ds.GetNewParameter("@BTITL", FMSPerson("BTITL")))
		Params.Add(ds.GetNewParameter("@FTITK", FMSPerson("FTITK")))
		Params.Add(ds.GetNewParameter("@FTITL", FMSPerson("FTITL")))
		' Only the last three characters of the type are stored, e.g. 10005 becomes "005".
		Params.Add(ds.GetNewParameter("@PERSTYPE", Right(FMSPerson("PERSTYPE"), 3)))

		ds.ExcecuteNonQuery(SQLSTRING, Params.ToArray)
	End Sub

	Public Shared Sub DeleteBestattungFMSPerson(ds As XMLStructure.TORTERIODataSource, PNR As String)
		ds.ExcecuteNonQuery("DELETE FROM T_FMS_Person_bestattung WHERE PNR=@pnr", New Common.DbParameter() {ds.GetNewParameter("@pnr", If(PNR, String.Empty))})
	End Sub

	''' <summary>
	''' Deletes one PNR and DVERNR pair and reports success as True, or logs the error and returns
	''' False.
	''' </summary>
	Public Shared Function DeleteFMSPerson(ds As TORTERIODataSource, PNR As String, DverNr As String) As Boolean
		Try
			ds.ExcecuteNonQuery("DELETE FROM T_FMS_Person WHERE PNR=@pnr and dvernr=@dvernr", New Common.DbParameter() {ds.GetNewParameter("@pnr", If(PNR, String.Empty)), ds.GetNewParameter("@dvernr", If(DverNr, String.Empty))})
			Return True
		Catch ex As Exception
			LogHandler.ShowError(GetType(FMPerson), "Fehler beim Löschen einer Person " & ex.Message, ex)
			Return False
		End Try
	End Function


	''' <summary>
	''' Resolves a PNR to a display name through two database functions. If GetValue returns
	''' Nothing, ToString throws, the empty Catch swallows it, and the function then returns its
	''' default value Nothing.
	''' </summary>
	Private Shared Function GetNamebyPNR(ds As TORTERIODataSource, pnr As String) As String
		Try
			Dim sqlString As String = "Select dbo.PnrsToNames(dbo.ResolvePNRs(PNR, ';'), ';', ',', '') from T_FMS_Person where PNR =@pnr"

			Dim result As String = ds.GetValue(sqlString, New Common.DbParameter() {ds.GetNewParameter("@pnr", If(pnr, String.Empty))}).ToString()

			If result IsNot Nothing AndAlso result <> "" Then
				Return result
			Else
				Return ""
			End If


		Catch ex As Exception
		End Try
	End Function

	''' <summary>
	'''     Personen mit Firmen- und Liegenschaftsdaten auslesen
	''' </summary>
	''' <param name="ds"></param>
	''' <param name="ShowInaktive">Auch inaktive Personen anzeigen</param>
	''' <param name="Abteilung">nach Abteilung filtern</param>
	''' <param name="Perstype">nach Anstellungstyp filtern. Kann auch keine Auswahl sein.</param>
	''' <param name="ShowVirtuellePersonen">Virtuelle Personen anzeigen?</param>
	''' <param name="mandantId">Wenn nicht bekannt, einfach nicht übergeben oder Nothing.</param>
	''' <returns></returns>
	Public Shared Function GetPersonen(ds As TORTERIODataSource,
					ShowInaktive As Boolean,
					Abteilung As String,
					Perstype As Integer,
					ShowVirtuellePersonen As Boolean,
					mandantId As Integer?, tableNamePers As String, tableNameTyp As String) As DataTable

		' Builds a person list with each person's property data: one query loads all firms and
		' contact persons into a lookup, a second loads persons with the requested filters, and
		' the two are joined in memory through the DZWK field. Errors are logged and give Nothing.
		Try
			Dim SqlString As String = ""
			' Firms and contact persons come from one UNION ALL; IsFirma (1 or 0) tells which id
			' column, FirmenAutoid or AnsprechAutoid, is the key of each row.
			SqlString &= "select autoid as FirmenAutoid,'' as AnsprechAutoid,convert(nvarchar(max),firma.LIEGID) as liegid," & vbNewLine
			SqlString &= "	isnull(lieg.Wirtschaftskoerper,'') as wirtschaftskoerper,Firma,'' as Ansprechpartner,'Fi' as Unterscheidung, convert(bit,1) as IsFirma " & vbNewLine
			SqlString &= "	from T_FIRMENVERWALTUNG firma" & vbNewLine
			SqlString &= "	left join t_liegenschaft lieg on lieg.liegid = firma.liegid " & vbNewLine
			SqlString &= "	union all " & vbNewLine
			SqlString &= " select ansprech.FirmenID,ansprech.autoid,convert(nvarchar(max),firma.LIEGID) as liegid," & vbNewLine
			SqlString &= "	isnull(lieg.Wirtschaftskoerper,''),firma.Firma,ansprech.ansprechperson,'An', convert(bit,0) as IsFirma from  T_FIRMENVERWALTUNG_ANSPRECHPARTNER ansprech " & vbNewLine
			SqlString &= "	left join T_FIRMENVERWALTUNG firma on ansprech.firmenid=firma.AutoId" & vbNewLine
			SqlString &= "	left join t_liegenschaft lieg on lieg.liegid = firma.liegid " & vbNewLine

			Dim firmenandsprechtable As DataTable = ds.RunQuery(SqlString)

			Dim params As New List(Of Common.DbParameter)
			Dim sql2 As String = ""
			sql2 &= "select rtrim(pers.ident) as ident,pers.PNR,pers.PNRExtern as ExtPNR,pers.DSTNRZK,pers.AUSDAT,pers.pensdt,pers.dzwk,pers.perstype,pers.dort" & vbNewLine
			' liegid and wirtschaftskoerper start out as empty placeholder columns and are filled
			' in from the firm lookup below.
			sql2 &= ",perstyp.Bezeichnung as Perstypbezeichnung,convert(nvarchar(max),'') as liegid,'' as wirtschaftskoerper" & vbNewLine
			sql2 &= ",case " & vbNewLine
			' Style 104 parses dd.mm.yyyy text. A person is flagged inaktiv when AUSDAT, or
			' failing that PENSDT, lies before today.
			sql2 &= "when len(AUSDAT) > 0  AND convert(date,pers.AUSDAT,104) <  convert(date,GETDATE(),104)  then 1" & vbNewLine
			sql2 &= "	else " & vbNewLine
			sql2 &= "case when len(pensdt) > 0 AND convert(date,pers.pensdt,104) <  convert(date,GETDATE(),104) then 1  else 0 end" & vbNewLine
			sql2 &= "	end as inaktiv, MANDANT_ID," & vbNewLine
			sql2 &= "FNAM + ' ' + VNAM as sortIdent" & vbNewLine
			sql2 &= "from " & QuoteIdentifier(tableNamePers) & " pers" & vbNewLine
			sql2 &= "left join " & QuoteIdentifier(tableNameTyp) & " perstyp on perstyp.ID = pers.PersType" & vbNewLine
			sql2 &= "where 1=1" & vbNewLine
			' The filter keeps only dates after today, so a date equal to today is filtered out
			' here even though the inaktiv flag above still shows 0 for it.
			If (ShowInaktive = False) Then
				sql2 &= "AND (rtrim(ISNULL(pers.ausdat,'')) = '' OR convert(date,pers.AUSDAT,104) > convert(date,GETDATE(),104))" & vbNewLine
				sql2 &= "AND (rtrim(ISNULL(pers.pensdt,'')) = '' OR convert(date,pers.pensdt,104) > convert(date,GETDATE(),104))" & vbNewLine
			End If
			' The literal placeholder text means no department filter; any other value, Nothing
			' included, is matched against DSTNRZK as a parameter.
			If (Abteilung <> "Bitte wählen...") Then
				sql2 &= "and dstnrzk = @abteilung" & vbNewLine
				params.Add(ds.GetNewParameter("@abteilung", If(Abteilung, String.Empty)))
			End If

			' A positive type selects that type alone; otherwise the two virtual types are
			' excluded unless ShowVirtuellePersonen is True.
			If (Perstype > 0) Then
				sql2 &= "and perstype=" & Perstype & vbNewLine
			Else
				If (ShowVirtuellePersonen = False) Then
					sql2 &= "and PersType not in ('" & PerstypeVirtuellePerson & "','" & PerstypeVirtuellePersonAutomAnlage & "')" & vbNewLine
				End If
			End If

			' ISNULL lets rows without a mandant pass as well. Example: with mandantId 3, NULL
			' becomes 3 and 3=3 holds.
			If mandantId.HasValue Then
				sql2 &= " and ISNULL(MANDANT_ID," & mandantId & ")=" & mandantId
			End If
			sql2 &= "order by sortIdent" & vbNewLine

			Dim PersonInfoTable As DataTable = ds.RunQuery(sql2, params.ToArray)

			' Dictionary.Add throws on a repeated key, which ends in the Catch and a Nothing
			' result.
			Dim tHashFirma As New System.Collections.Generic.Dictionary(Of Integer, DataRow)
			Dim tHashAnsp As New System.Collections.Generic.Dictionary(Of Integer, DataRow)
			For Each ro As DataRow In firmenandsprechtable.Rows
				If CBool(ro("IsFirma")) Then
					tHashFirma.Add(CInt(ro("FirmenAutoid")), ro)
				Else
					tHashAnsp.Add(CInt(ro("AnsprechAutoid")), ro)
				End If
			Next

			For Each Personrow As DataRow In PersonInfoTable.Rows

				' Only people with a DZWK are linked; its text is parsed as an integer, and text
				' that is not a number leaves tFoundedPosi at 0.
				If (Not CStr(Personrow("dzwk").ToString().Trim()) = String.Empty) Then
					Dim tType = Personrow("perstype")
					Dim tRow As DataRow = Nothing
					Dim tFoundedPosi As Integer = -1
					Integer.TryParse(Personrow("dzwk").ToString(), tFoundedPosi)

					' Type FirmenPerson looks DZWK up among firm AutoIds, and type
					' FirmenAnsprPerson looks it up among contact-person AutoIds. Example: type
					' 10005 with DZWK "42" takes the property data of firm 42.
					If (tType = FMPerson.PerstypeFirmenPerson) Then
						If (tHashFirma.ContainsKey(tFoundedPosi)) Then
							tRow = tHashFirma(tFoundedPosi)
						End If
					ElseIf (tType = FMPerson.PerstypeFirmenAnsprPerson) Then
						If (tHashAnsp.ContainsKey(tFoundedPosi)) Then
							tRow = tHashAnsp(tFoundedPosi)
						End If
					End If
					If (Not tRow Is Nothing) Then
						Personrow("liegid") = tRow("liegid")
						Personrow("wirtschaftskoerper") = tRow("wirtschaftskoerper")
					End If

				End If
			Next

			Return PersonInfoTable
		Catch ex As Exception
			LogHandler.ShowError(GetType(FMPerson), "Fehler beim Auslesen der Personen2 " & vbNewLine & ex.Message, ex)
		End Try
		Return Nothing
	End Function


	''' <summary>
	''' Returns every person with its extension and phone-directory columns side by side; the left
	''' joins keep people that have neither.
	''' </summary>
	Public Shared Function GetPersonenWithDetails(ds As TORTERIODataSource) As DataTable

		Dim strSql =
			"SELECT *
						FROM t_fms_person pers
						LEFT JOIN T_FMS_PERSON_EXTENDED ext ON ext.pnr = pers.pnr
						LEFT JOIN T_telvz_vwMitarbeiterErw erw ON erw.id = pers.PNR
						"
		Return ds.RunQuery(strSql)
	End Function

	''' <summary>
	'''     Mitarbeitertypen auslesen
	''' </summary>
	''' <param name="ds"></param>
	''' <param name="ShowAlleTypen">auch Firmentypen zurückgeben?</param>
	''' <returns></returns>
	Public Shared Function GetMitarbeitertypen(ds As TORTERIODataSource, ShowAlleTypen As Boolean, ShowVirtuelleTyp As Boolean, tableNameTyp As String) As DataTable
		' Without ShowAlleTypen only ids below 10000 are returned, plus 11000 and 11500 when
		' ShowVirtuelleTyp is True. Errors are logged and give Nothing.
		Try
			Dim SQLSTRING = " select * from " & QuoteIdentifier(tableNameTyp)
			If ShowAlleTypen = False Then
				SQLSTRING &= " where id < 10000"
				If ShowVirtuelleTyp = True Then
					SQLSTRING &= " or id = 11000"
					SQLSTRING &= " or id = 11500"
				End If
			End If
			Dim Ergtable As DataTable = ds.RunQuery(SQLSTRING)
			Return Ergtable
		Catch ex As Exception
			LogHandler.ShowError(GetType(FMPerson), "Fehler beim Auslesen der Mitarbeitertypen " & ex.Message, ex)
			Return Nothing
		End Try
	End Function

	Public Shared Function GetNextFreeExtPNR(tCmd As Common.DbCommand) As String
		' Takes the highest PNR among types 11 to 9999 through the caller's command, whose
		' connection and transaction stay with the caller.
		tCmd.CommandText = "SELECT PNR FROM T_FMS_PERSON WHERE PERSTYPE > 10 and PersType < 10000 ORDER BY PNR DESC"

		' Appending "" turns a Nothing or DBNull scalar into an empty string, which then selects
		' the start value.
		Dim tNeuePnr As String = tCmd.ExecuteScalar() & ""
		If Not tNeuePnr = String.Empty Then
			' Val reads leading digits, so "9000005" becomes "9000006"; the result is not padded.
			tNeuePnr = CStr(Val(tNeuePnr) + 1)
		Else
			tNeuePnr = "9000001"
		End If
		Return tNeuePnr

	End Function

	''' <summary>
	'''     für DropDowns##
	''' </summary>
	''' <param name="column"></param>
	''' <returns></returns>
	Public Shared Function GetDistinctComboBoxSQL(column As String) As String
		' Returns, without running it, SQL for the distinct non-empty trimmed values of one person
		' column, limited to the current mandant when the user has one. Example: "ORT" gives
		' SELECT DISTINCT RTrim([ORT]) AS [ORT] ... ORDER BY [ORT].
		Dim tMandantId = PlugInManager.Instance.SecurityProvider.CurrentUser.MandantId

		' Rows without a mandant pass through ISNULL, as in GetPersonen.
		Dim sMandantId = If(tMandantId.HasValue, " and isnull(MANDANT_ID," & tMandantId.Value & ") = " & tMandantId.Value, "")

		Dim quotedColumn As String = QuoteIdentifier(column)

		Return "SELECT DISTINCT RTrim(" & quotedColumn & ") AS " & quotedColumn & " FROM T_FMS_PERSON where len(" & quotedColumn &
			   ") >0 " & sMandantId & " ORDER BY " & quotedColumn
	End Function

	''' <summary>
	''' Returns each distinct PNR in ascending text order, or an empty list.
	''' </summary>
	Public Shared Function GetPNRs(ds As TORTERIODataSource) As List(Of String)

		Dim pnrList As New List(Of String)
		Dim sqlString = "SELECT distinct PNR FROM T_FMS_Person
order by PNR"

		Dim pnrTable As DataTable = ds.RunQuery(sqlString)
		' With a Nothing table the ?. yields Nothing, the comparison is then not True, and the
		' loop is skipped.
		If pnrTable?.Rows.Count > 0 Then
			For Each tRow As Object In pnrTable.Rows
				pnrList.Add(tRow("PNR").ToString)
			Next
		End If
		Return pnrList
	End Function


	''' <summary>
	''' Reads the person row and, when the table has a MANDANT_ID column, returns the matching
	''' mandant name; otherwise it returns Nothing.
	''' </summary>
	Public Shared Function GetMandantName(ds As TORTERIODataSource, pnr As String) As String
		Dim sqlPNR = "Select * from T_FMS_Person where pnr = @pnr"
		Dim pnrTable As DataTable = ds.RunQuery(sqlPNR, New Common.DbParameter() {ds.GetNewParameter("@pnr", If(pnr, String.Empty))})
		Dim dataRow As DataRow = If(pnrTable IsNot Nothing AndAlso pnrTable.Rows.Count > 0, pnrTable.Rows(0), Nothing)

		If dataRow.Table.Columns.Contains("MANDANT_ID") Then
			sqlPNR = "Select Mandant_Name from T_FM_MANDANT WHERE MANDANT_ID = @mandantid"

			Return ds.GetValue(sqlPNR, New Common.DbParameter() {ds.GetNewParameter("@mandantid", dataRow.Item("MANDANT_ID"))})
		Else
			Return Nothing
		End If
	End Function

	''' <summary>
	''' Inserts or updates the phone-directory row of a PNR, adding only the arguments that are not
	''' empty. On update, empty arguments leave the stored values unchanged; on insert, those
	''' columns are simply not written. A Nothing argument compares equal to String.Empty in VB and
	''' is skipped the same way.
	''' </summary>
	Public Shared Sub UpdateFMSPersonErweitert(ds As TORTERIODataSource, PNR As String, Vorname As String, Nachname As String,
			email As String, hauptnrbez As String, klappe As String,
			Handy As String, fax As String, zimmer As String, AbtID As String)

		Dim updateMan As New InsertUpateManager(ds, "T_telvz_vwMitarbeiterErw")

		If Not Vorname = String.Empty Then
			updateMan.AddDataParameter("vorname", Vorname)
		End If

		If Not Nachname = String.Empty Then
			updateMan.AddDataParameter("nachname", Nachname)
		End If

		If Not email = String.Empty Then
			updateMan.AddDataParameter("email", email)
		End If

		If Not hauptnrbez = String.Empty Then
			updateMan.AddDataParameter("hauptnrbez", hauptnrbez)
		End If

		If Not klappe = String.Empty Then
			updateMan.AddDataParameter("klappe", klappe)
		End If

		If Not fax = String.Empty Then
			updateMan.AddDataParameter("fax", fax)
		End If

		If Not zimmer = String.Empty Then
			updateMan.AddDataParameter("zimmer", zimmer)
		End If

		If Not Handy = String.Empty Then
			updateMan.AddDataParameter("handy", Handy)
		End If

		''Query erstellen
		If GetPersonErweitertByPNR(ds, Microsoft.VisualBasic.Right("00000" & PNR, 7)) Is Nothing Then
			If Not AbtID = String.Empty Then
				updateMan.AddDataParameter("abteilungsid", AbtID)
			Else
				' On insert the department is always written, as an empty string when none is
				' given.
				updateMan.AddDataParameter("abteilungsid", "") '20160519 Änderung für AbtRecht bei der prop. Änderungen einer Person
			End If

			updateMan.AddDataParameter("id", Microsoft.VisualBasic.Right("00000" & PNR, 7))

			updateMan.PerformInsert()
		Else
			' On update the department is changed only when a value is given.
			If Not AbtID = String.Empty Then
				updateMan.AddDataParameter("abteilungsid", AbtID)
			End If
			updateMan.AddWhereParameter("id", Microsoft.VisualBasic.Right("00000" & PNR, 7))

			updateMan.PerformUpdate()
		End If
	End Sub

	''' <summary>
	''' Pads to seven digits with leading zeros, e.g. "123" becomes "0000123"; longer input keeps
	''' its last seven characters.
	''' </summary>
	Public Shared Function PadPNR(pnr As String) As String
		Return Microsoft.VisualBasic.Right("0000000" & pnr, 7)
	End Function

	''' <summary>
	'''     Auslesen der erweiterte Daten
	''' </summary>
	''' <param name="ds"></param>
	''' <param name="pnr"></param>
	''' <param name="dvernr">Patch O64: Dienstverhältnis für Bereich Straßenbetrieb eingebaut</param>
	''' <returns></returns>
	Public Shared Function SelectPersonExtendedData(ds As TORTERIODataSource, pnr As String, dvernr As String) As DataRow

		' Returns the first extension row for the PNR and DVERNR pair, or Nothing.
		Dim dt As DataTable = ds.RunQuery("select * from T_FMS_PERSON_EXTENDED where pnr=@pnr and dvernr=@dvernr", New Common.DbParameter() {ds.GetNewParameter("@pnr", pnr), ds.GetNewParameter("@dvernr", dvernr)})
		If Not dt Is Nothing AndAlso dt.Rows.Count > 0 Then
			Return dt.Rows(0)
		Else
			Return Nothing
		End If
	End Function

	Public Shared Function GetUserNameFromID(ds As TORTERIODataSource, id As Integer) As String
		' Id 0 is answered with "Admin" without any query.
		If id = 0 Then Return "Admin"
		Dim result = ds.GetValue("select [user] from ixuser where id = @id",
								 New Common.DbParameter() {ds.GetNewParameter("@id", id)})

		' Formatting through String.Format turns Nothing, and DBNull, into an empty string, so
		' both give "".
		If String.Format("{0}", result) = String.Empty Then Return ""

		' Text after the first backslash is returned: "ABC\xyz" gives "xyz". Without a backslash
		' IndexOf is -1, the start index is 0 and the whole name is returned.
		Return result.Substring(result.IndexOf("\") + 1)
	End Function

	Public Shared Function GetUserPersonNameFromID(ds As TORTERIODataSource, id As Integer) As String
		' Same id-0 and empty handling as GetUserNameFromID, but the Name column is returned
		' unchanged.
		If id = 0 Then Return "Admin"
		Dim result = ds.GetValue("select [Name] from ixuser where id = @id",
								 New Common.DbParameter() {ds.GetNewParameter("@id", id)})

		If String.Format("{0}", result) = String.Empty Then Return ""

		Return result

	End Function

	Public Shared Function UpdatePersonAusDat(ds As TORTERIODataSource, pnr As String, dvernr As String, ausdat As DateTime) As Boolean
		' The date is stored as dd.MM.yyyy text, the same layout that GetPersonen parses with
		' style 104. The method always returns True; database errors are not caught.
		Dim strausdat = ausdat.ToString("dd.MM.yyyy")
		ds.ExcecuteNonQuery("update t_fms_person set AUSDAT=@ausdat where pnr=@pnr and dvernr=@dvernr",
							New Common.DbParameter() {ds.GetNewParameter("@ausdat", strausdat),
													  ds.GetNewParameter("@pnr", pnr),
													  ds.GetNewParameter("@dvernr", dvernr)})
		Return True
	End Function
	''' <summary>
	'''     Auslesen der Benutzer-ID über die E-Mail Adresse
	''' </summary>
	''' <param name="ds"></param>
	''' <param name="email"></param>
	''' <returns></returns>
	Public Shared Function GetUIDFromEMail(ds As TORTERIODataSource, email As String) As Object
		' The user's own e-mail takes precedence and the directory e-mail is used only when it is
		' NULL; the first matching id is returned.
		Dim sqlString As String = "SELECT ixu.id FROM ixuser ixu " & "LEFT JOIN T_telvz_vwMitarbeiterErw telv ON telv.Id = ixu.PNR " & "WHERE coalesce(ixu.Email, telv.email) = @mail"
		Dim uidResult As Object = ds.GetValue(sqlString, New Common.DbParameter() {ds.GetNewParameter("mail", email)})
		Return uidResult
	End Function

	''' <summary>
	'''     Returns PNR with a given EMail-Address.
	''' </summary>
	''' <param name="ds"></param>
	''' <param name="email">The email adress.</param>
	''' <returns></returns>
	Public Shared Function GetPNRFromMail(ds As TORTERIODataSource, email As String) As Object
		' Both e-mail sources are combined with UNION, which removes duplicate pairs, and the
		' first matching PNR or directory id is returned.
		Dim sqlString As String = "SELECT pnr FROM (select pnr, email from ixuser ixu union select id, email from T_telvz_vwMitarbeiterErw ) a WHERE email = @mail"
		Dim pnrResult As Object = ds.GetValue(sqlString, New Common.DbParameter() {ds.GetNewParameter("mail", email)})
		Return pnrResult
	End Function

	''' <summary>
	''' Returns the PNR of the first person whose PERS_UID matches the GUID, or Nothing when none
	''' does.
	''' </summary>
	Public Shared Function GetPNRFromGuid(ds As TORTERIODataSource, userGuid As Guid) As String

		Dim strSql = "select PNR from T_FMS_Person where PERS_UID = @puid"

		Dim dt As DataTable = ds.RunQuery(strSql, ds.GetNewParameter("puid", userGuid))
		If Not dt Is Nothing AndAlso dt.Rows.Count > 0 Then
			Return dt.Rows(0)("PNR")
		Else
			Return Nothing
		End If

	End Function


End Class
