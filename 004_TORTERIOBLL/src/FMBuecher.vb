' Lists books and checks per-book read access, backing both internal callers and two web
' functions. SelectBuecher builds one SQL query, adding a WHERE clause for each filter argument.
' Rows the current user may not read are then removed in memory through IsBuchAllowed.
' CanAccessBuchById applies the same IsBuchAllowed rule to a single book, and GetBuchDetails
' returns one book with its current loans and loan history. Both SelectBuecher and
' CanAccessBuchById treat a policy GroupLevel of 100 or lower as unrestricted.
Imports TORTERIO.BLL.WebApiBase
Imports TORTERIO.XMLStructure
Imports Secure.Interface
Imports TORTERIO.PlugInLib
Imports System.Data.Common

Public Class FMBuecher
	''' <summary>
	''' Key under which every security policy in this class is requested, both globally and per book
	''' or library location.
	''' </summary>
	Public Const ProvidedName = "Buechermanagement"

	''' <summary>
	''' Parameter values are always bound as DbParameters; only fixed SQL fragments are
	''' concatenated. The string "Bitte wählen" is the sentinel for "no category/type filter", and
	''' an empty or whitespace liegid disables the property filter.
	''' </summary>
	Public Shared Function SelectBuecher(ds As TORTERIODataSource, security As SecurityProviderBase,
										 geloeschte As Boolean,
										 nurverliehene As Boolean,
										 nurausgebbare As Boolean,
										 filter As Integer,
										 filterVon As DateTime,
										 filterBis As DateTime,
										 Optional filterKategorie As String = "Bitte wählen",
										 Optional filterTyp As String = "Bitte wählen",
										 Optional liegid As String = "") As DataTable

		Dim params As New List(Of DbParameter)
		' raum_bez takes the door number, else the room book number, else the room id, so an empty
		' tuersnr with raumbuchnummer "R5" gives "R5". DocIDs concatenates the matching document
		' ids, each followed by ';'. STUFF with length 0 removes nothing. Standort is matched by
		' its first 6 characters against a property id and by its first 10 against property id +
		' '-' + object id.
		Dim strSQL As String = "SELECT BU.*, " & _
								"lieg.wirtschaftskoerper + ', ' + IsNull(obj.bez,'') as Objekt_Bez, " & _
								"bib.EMAIL_POST as mailto, " & vbNewLine &
								"qrr_raum.tuersnr + " & vbNewLine &
								"case when len(qrr_raum.tuersnr)=0 then qrr_raum.raumbuchnummer else '' end + " & vbNewLine &
								"case when len(qrr_raum.tuersnr + qrr_raum.raumbuchnummer)=0 then qrr_raum.rkv_id else '' end as raum_bez," & vbNewLine &
								"lieg.wirtschaftskoerper + case when obj.bez is null then '' else ', ' + obj.bez end as StandortBez" & vbNewLine &
								",bib.NAME as BibName,BU.Standort as BuRKVID,bib.LIEGID as BibRKVID,bib.rechtegruppen, " & vbNewLine &
								"STUFF((" & vbNewLine &
								vbTab & "select CONCAT(DocID, ';') from T_DOC_EXT" & vbNewLine &
								vbTab & "where CategoryID = 2085 and WID = 10 and RKV_ID = BU.InvNr" & vbNewLine &
								vbTab & "FOR XML PATH('')" & vbNewLine &
								"),1,0,'') as DocIDs," & vbNewLine &
								"ISNULL(bu.Standort,bib.liegid) as StandortReal" & vbNewLine &
								"FROM T_BU_INVENTAR AS BU" & vbNewLine &
								"left join T_BU_BIBLIOTHEK bib on BU.BIBL_ID = bib.UID" & vbNewLine &
								"left join t_liegenschaft as lieg on left(bu.standort,6)=lieg.liegid" & vbNewLine &
								"left join t_objekt as obj on left(bu.standort,10)=obj.liegid + '-' + obj.objid" & vbNewLine &
								"left join qrr_raum on bu.rkv_id=qrr_raum.rkv_id" & vbNewLine &
								"where 1=1 " & vbNewLine

		' filter picks the date column for the filterVon..filterBis range (both ends inclusive): 1
		' loan date, 2 planned return, 3 actual return. -1 and any other value add no date
		' condition, and the dates are then ignored.
		Select Case filter
			Case -1

			Case 1
				strSQL = strSQL + "and verleihdatum >= @filterVon and" & vbNewLine &
								  " verleihdatum <= @filterBis " & vbNewLine
				params.Add(ds.GetNewParameter("@filterVon", filterVon))
				params.Add(ds.GetNewParameter("@filterBis", filterBis))
			Case 2
				strSQL = strSQL + "and VorrRueckgabe >= @filterVon and" & vbNewLine &
								  " VorrRueckgabe <= @filterBis " & vbNewLine
				params.Add(ds.GetNewParameter("@filterVon", filterVon))
				params.Add(ds.GetNewParameter("@filterBis", filterBis))
			Case 3
				strSQL = strSQL + "and TatsRueckgabe >= @filterVon and" & vbNewLine &
								  " TatsRueckgabe <= @filterBis " & vbNewLine
				params.Add(ds.GetNewParameter("@filterVon", filterVon))
				params.Add(ds.GetNewParameter("@filterBis", filterBis))
		End Select


		' Skipped when the caller passes the sentinel default, so callers that omit the argument
		' get every category.
		If filterKategorie <> "Bitte wählen" Then
			strSQL = strSQL + " and kategorie = @filterKategorie " & vbNewLine
			params.Add(ds.GetNewParameter("@filterKategorie", filterKategorie))
		End If

		If filterTyp <> "Bitte wählen" Then
			strSQL = strSQL + " and typ = @filterTyp " & vbNewLine
			params.Add(ds.GetNewParameter("@filterTyp", filterTyp))
		End If

		' geloeschte switches between only deleted books and only non-deleted ones; a NULL del
		' counts as not deleted.
		If geloeschte Then
			strSQL = strSQL & "and del <> 0" & vbNewLine
		Else
			strSQL = strSQL & "and (del is null or del=0)" & vbNewLine
		End If

		'Nur verliehene Bücher hier holen wenn Haken dafür gesetzt ist.
		If nurverliehene Then
			strSQL = strSQL & "and verliehen <> 0" & vbNewLine
		End If

		'Nur ausgebbare Bücher hier holen wenn Haken dafür gesetzt ist.
		If nurausgebbare Then
			' A book is issuable while its copy count exceeds its T_BU_AUSGABE rows, e.g. anzahl 3
			' with 3 loan rows is excluded and with 2 it is kept.
			strSQL = strSQL & "and (bu.anzahl - (select count(*) from T_BU_AUSGABE aus where aus.BuchID=bu.id)) > 0" & vbNewLine
		End If

		' Without a security provider or for anonymous users, only books of libraries released
		' online are returned; these callers skip the row filter below.
		If security Is Nothing OrElse FMWebLayer.IsUserAnonymous(security) Then
			strSQL = strSQL & "and bib.ONLINE_FREIGABE = 1 " & vbNewLine
		End If

		If Not String.IsNullOrWhiteSpace(liegid) Then
			strSQL = strSQL + "and lieg.LIEGID = @liegid" & vbNewLine
			params.Add(ds.GetNewParameter("@liegid", liegid))
		End If

		strSQL = strSQL & "order by BU.Titel, BU.InvNr"

		Dim dt = ds.RunQuery(strSQL, params.ToArray)

		' Users whose policy GroupLevel is above 100 see only rows that IsBuchAllowed accepts;
		' levels of 100 or lower keep the full result.
		If security IsNot Nothing AndAlso Not FMWebLayer.IsUserAnonymous(security) Then
			Dim secpolicy = security.GetInheritedSecPolicy(ProvidedName)
			If secpolicy.GroupLevel > 100 Then

				Dim removeRows As New ArrayList
				Dim userRechteGruppen = FMCommon.GetGroupIdsByUserID(ds, security.CurrentUser.ID)

				For Each dr As DataRow In dt.Rows
					If Not IsBuchAllowed(security, secpolicy, userRechteGruppen, dr("rechtegruppen").ToString(), dr("BuRKVID").ToString(), dr("BibRKVID").ToString()) Then
						removeRows.Add(dr)
					End If
				Next

				' Rows are removed in a second pass because removing from dt.Rows inside the For
				' Each over it would invalidate the enumeration.
				For Each dr As DataRow In removeRows
					dt.Rows.Remove(dr)
				Next

			End If
		End If

		Return dt
	End Function

	''' <summary>
	''' rechtegruppen is the library's ';'-separated list of group ids, checked against the user's
	''' group ids. Only levels 500 and 600 can return True; any other level and any exception inside
	''' either branch return False.
	''' </summary>
	Public Shared Function IsBuchAllowed(security As SecurityProviderBase, buSecPolicy As ISecurityPolicy, userRechteGruppen As HashSet(Of Integer), rechtegruppen As String, buchRKVID As String, bibRKVID As String)
		Dim buSecPolicyPD As ISecurityPolicy
		Dim bibSecPolicyPD As ISecurityPolicy,
			bibgroupAllowed As Boolean = False

		If buSecPolicy.GroupLevel = 500 Then
			Try
				'Policy für das Buch und die Bibliothek kriegen
				buSecPolicyPD = security.GetInheritedSecPolicyProjectDependend(ProvidedName, buchRKVID)
				' Both the book's location and its library's location can grant read access at
				' level 500.
				bibSecPolicyPD = security.GetInheritedSecPolicyProjectDependend(ProvidedName, bibRKVID)
				'für alle Bibliotheksrechtegruppen dieses Buches
				For Each rg In rechtegruppen.Split(";")
					' Entries that are not integers, such as the empty piece after a trailing ';',
					' are skipped by TryParse.
					Dim intgroup As Integer
					'Wenn es eine Integerzahl ist
					If Integer.TryParse(rg, intgroup) Then
						'und der aktuelle User dazugehört
						If userRechteGruppen.Contains(CInt(rg)) Then bibgroupAllowed = True
					End If
				Next
				'Wenn der SecPolicy erlaubt, ODER mind. eine Bibliotheksrechtegruppe erlaubt
				If Not ((Not buSecPolicyPD.AllowRead) AndAlso
				   (Not bibSecPolicyPD.AllowRead)) OrElse
				   bibgroupAllowed Then
					' Reached when the book policy or the library policy allows read, or when the
					' user is in at least one of the library's groups.
					Return True
				End If
			Catch ex As Exception
			End Try
		ElseIf buSecPolicy.GroupLevel = 600 Then

			'mitglied: sehen alle Bücher der Bibliotheken, die sie "sehen" dürfen.

			Try
				'Policy für das Buch kriegen
				buSecPolicyPD = security.GetInheritedSecPolicyProjectDependend(ProvidedName, buchRKVID)
				'für alle Bibliotheksrechtegruppen dieses Buches
				For Each rg In rechtegruppen.Split(";")
					'und der aktuelle User dazugehört
					If userRechteGruppen.Contains(CInt(rg)) Then bibgroupAllowed = True
				Next
				'Wenn der SecPolicy erlaubt, ODER mind. eine Bibliotheksrechtegruppe erlaubt
				If buSecPolicyPD.AllowRead OrElse
				   bibgroupAllowed Then
					' At level 600 only the book's location policy or group membership counts.
					' Entries go through CInt without TryParse, so an exception ends in the Catch
					' and yields False.
					Return True
				End If
			Catch ex As Exception
			End Try

		End If

		' Reached for levels other than 500 or 600, for a denial, or after a swallowed exception.
		Return False
	End Function

	''' <summary>
	''' Passes the neutral filter values, so every non-deleted book is returned, optionally
	''' restricted to one property. The security provider still decides whether rows are narrowed by
	''' online release or by IsBuchAllowed.
	''' </summary>
	<WebFunction("buch", securityType:=WebFunction.WebSecurityType.None)>
	Public Shared Function GetBuecherFuerBibliothek(ds As TORTERIODataSource, security As SecurityProviderBase, Optional liegid As String = "") As DataTable
		Return SelectBuecher(ds, security, False, False, False, -1, Nothing, Nothing, "Bitte wählen", "Bitte wählen", liegid)
	End Function

	<WebFunction("buch", securityType:=WebFunction.WebSecurityType.None, securityFuncName:="CanAccessBuchById")>
	Public Shared Function GetBuchDetails(ds As TORTERIODataSource, <SecurableBuchID> buchid As Integer) As Dictionary(Of String, Object)
		' The result has the keys "row" (the book), "ausgabe" (current loans) and "historie" (past
		' loans).
		Dim ret As New Dictionary(Of String, Object)

		'Get buch
		Dim strSqlGetBuch As String = "select BU.*, lieg.wirtschaftskoerper + ', ' + IsNull(obj.bez,'') as Objekt_Bez,
									qrr_raum.tuersnr + 
									case when len(qrr_raum.tuersnr)=0 then qrr_raum.raumbuchnummer else '' end + 
									case when len(qrr_raum.tuersnr + qrr_raum.raumbuchnummer)=0 then qrr_raum.rkv_id else '' end as raum_bez,
									lieg.wirtschaftskoerper + case when obj.bez is null then '' else ', ' + obj.bez end as StandortBez,
									STUFF((
										select CONCAT(DocID, ';') from T_DOC_EXT
										where CategoryID = 2085 and WID = 10 and RKV_ID = BU.InvNr
										FOR XML PATH('')
									),1,0,'') as DocIDs, BibliothekName = bibl.NAME, onlinefreigabe = bibl.ONLINE_FREIGABE
								from T_BU_INVENTAR as BU
								left join t_liegenschaft as lieg on left(bu.standort,6)=lieg.liegid
								left join t_objekt as obj on left(bu.standort,10)=obj.liegid + '-' + obj.objid
								left join qrr_raum on bu.rkv_id=qrr_raum.rkv_id
								left join T_BU_BIBLIOTHEK as bibl on bibl.UID = BU.BIBL_ID
								where BU.ID = @id
"
		Dim dtBuch = ds.RunQuery(strSqlGetBuch, ds.GetNewParameter("@id", buchid))

		Dim drBuch As DataRow = Nothing
		' When no book has this id, drBuch stays Nothing and is passed on as such.
		If dtBuch?.Rows?.Count > 0 Then drBuch = dtBuch.Rows(0)

		'Ausgabe: Aktuell Ausgegebene Bücher
		Dim strSqlGetAusgabe As String =
				"select ausg.*, isnull(pers.IDENT,'Freier Text: ' + vergebenantext) as AusgegebenAn,convert(varchar, AusgabeWann, 104) as AusgegebenWannFormated" & vbNewLine &
				",convert(varchar, VorlRueckgabeDatum, 104) as VorlRueckgabeDatumFormated" & vbNewLine &
				", isnull(pers.ident,'ja') as isFreierText"
		' VergebenAnPNR is matched with its ';' characters stripped. For free-text borrowers
		' AusgegebenAn shows "Freier Text: " plus the text, and isFreierText is 'ja'; otherwise
		' isFreierText holds the person's IDENT. Style 104 formats dates as dd.mm.yyyy.
		strSqlGetAusgabe &= " from T_BU_AUSGABE ausg" & vbNewLine &
			  "left join t_fms_person pers on pers.pnr = replace(ausg.VergebenAnPNR,';','')" & vbNewLine &
			  "where buchid = @id" & vbNewLine &
			  "order by AusgabeWann desc, AusgegebenAn" & vbNewLine
		Dim dtAusgabe = ds.RunQuery(strSqlGetAusgabe, ds.GetNewParameter("@id", buchid))

		'Ausgabe: Historie
		Dim strSqlGetHist As String = "select his.* ,isnull(pers.IDENT,AnFreierText) as person,convert(varchar, AusgabeWann, 104) as AusgegebenWannFormated" & vbNewLine &
			   "from T_BU_AUSGABE_HISTORIE his" & vbNewLine &
			   "left join t_fms_person pers on pers.pnr = replace(his.AnPNR,';','')  and pers.dvernr =1 " & vbNewLine &
			   "where BuchID = @id" & vbNewLine &
			   "order by AusgabeWann desc,autoid desc"
		' History rows join only persons with dvernr 1. The newest issue date comes first, and
		' autoid breaks ties.
		Dim dtHist = ds.RunQuery(strSqlGetHist, ds.GetNewParameter("@id", buchid))

		'rückgabe zusammensetzen
		ret.Add("row", FMWebLayer.PrepareDataRow(drBuch))
		ret.Add("ausgabe", FMWebLayer.PrepareDataTable(dtAusgabe))
		ret.Add("historie", FMWebLayer.PrepareDataTable(dtHist))

		Return ret
	End Function

	''' <summary>
	''' A result of Nothing converts to an empty Integer?, which callers read through HasValue.
	''' </summary>
	Public Shared Function SelectBuchIdFromInvNr(ds As TORTERIODataSource, invNr As String) As Integer?
		Return CType(ds.GetValue("select id from T_BU_INVENTAR where InvNr = @invnr",
								  ds.GetNewParameter("@invnr", invNr)), Integer?)
	End Function

	Public Shared Function CanAccessBuchByInv(ds As TORTERIODataSource, security As ISecurityProvider, <SecurableBuchID> buchInvNr As String) As Boolean
		Dim buchid = SelectBuchIdFromInvNr(ds, buchInvNr)
		If buchid.HasValue Then
			Return CanAccessBuchById(ds, security, buchid)
		End If
		' Nothing converts to False, so an unknown inventory number denies access.
		Return Nothing
	End Function

	''' <summary>
	''' Returns True for GroupLevel 100 or lower. Otherwise the book's location, library location
	''' and library groups go through IsBuchAllowed.
	''' </summary>
	Public Shared Function CanAccessBuchById(ds As TORTERIODataSource, security As ISecurityProvider, <SecurableBuchID> buchid As Integer) As Boolean
		Dim buSecPolicy = security.GetInheritedSecPolicy(ProvidedName)
		Dim allowed As Boolean

		'Mitarbeiter und darüber: ok
		If buSecPolicy.GroupLevel <= 100 Then
			allowed = True
		Else
			'andernfalls check. ob gruppe erlaubt

			Dim userRechteGruppen = FMCommon.GetGroupIdsByUserID(ds, security.CurrentUser.ID)

			' Fetches only the three columns that IsBuchAllowed needs, named the same as in
			' SelectBuecher.
			Dim strSqlCanAccessBuchById As String = "SELECT BU.Standort as BuRKVID,bib.LIEGID as BibRKVID,bib.rechtegruppen FROM T_BU_INVENTAR AS BU" & vbNewLine &
											"left join T_BU_BIBLIOTHEK bib on BU.BIBL_ID = bib.UID" & vbNewLine &
											"where BU.ID = @id " & vbNewLine

			Dim dt = ds.RunQuery(strSqlCanAccessBuchById, ds.GetNewParameter("@id", buchid))

			If dt?.Rows?.Count > 0 Then
				Dim dr = dt.Rows(0)
				allowed = IsBuchAllowed(security, buSecPolicy, userRechteGruppen, dr("rechtegruppen").ToString(), dr("BuRKVID").ToString(), dr("BibRKVID").ToString())
			Else
				'keine Daten.. was hat denn da nicht geklappt?
				'allowed=false oder true? verneinen wir mal.
			End If
		End If

		' allowed keeps its default False when the book id matches no row.
		Return allowed
	End Function

End Class
