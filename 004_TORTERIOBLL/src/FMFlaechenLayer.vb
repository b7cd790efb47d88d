' Serves the floor-area management web endpoints: it reads norms, usage categories and usages, and
' reads or writes per-room usage assignments (T_FM_BELEGFLAECHE) and per-version component text
' and rental status (T_FM_FLMAN_ZUSATZ). Each writing endpoint first reads the version's Bestand
' flag. It then checks, for each room, the write right of the Bestand or Planung provider for the
' project formed by the first 14 characters of the room ID, and only then calls shared helpers
' such as SetFL, DeleteFL, SaveBauteilZusatz or SaveMietflaechen. The reading endpoints for
' several selected rooms compare every row with the first one and collapse differing values into a
' "***MB***" marker plus flags for the client. Room ID lists reach SQL as one comma-joined string
' that dbo.spSplitString splits back into rows.
Imports System.Data.Common
Imports TORTERIO.BLL.WebApiBase
Imports TORTERIO.XMLStructure

Public Class FMFlaechenLayer
	''' <summary>
	''' Provider names passed to the security provider to look up policies. Within this class only
	''' ProvNameBestand and ProvNamePlanung are read, in the write-right checks.
	''' </summary>
	Public Const ProvidedName As String = "Flaechenmanagement"
	Public Const ProvNameVersVW As String = "Flaechenmanagement_Versionsverwaltung"
	Public Const ProvNameBestand As String = "Flaechenmanagement_Bestand"
	Public Const ProvNamePlanung As String = "Flaechenmanagement_Planung"
	Public Const ProvNameVersionsvergleich As String = "Flaechenmanagement_Versionsvergleich"
	''' <summary>
	''' Web entry point that ignores the security argument and delegates to the plain GetNormen
	''' overload, which returns all norms sorted by text.
	''' </summary>
	<WebFunction("flaechenmanagement", requestType:=WebFunction.RequestTypes.GET)>
	Public Overloads Shared Function GetNormen(ds As TORTERIODataSource, security As Secure.Interface.SecurityProviderBase) As DataTable
		Return GetNormen(ds)
	End Function
	''' <summary>
	''' The integer norm ID is converted to a string because GetNutzungskategorien binds the norm as
	''' a string parameter.
	''' </summary>
	<WebFunction("flaechenmanagement", requestType:=WebFunction.RequestTypes.GET)>
	Public Overloads Shared Function GetNutzungsKat(ds As TORTERIODataSource, security As Secure.Interface.SecurityProviderBase, NutzKatNorm As Integer) As DataTable
		Return GetNutzungskategorien(ds, NutzKatNorm.ToString)
	End Function
	''' <summary>
	''' Saves rental status and comment for every listed room in one transaction. If any room lacks
	''' the write right, an exception is thrown, so rows already saved for earlier rooms in the list
	''' are rolled back and the caller gets False.
	''' </summary>
	<WebFunction("flaechenmanagement", requestType:=WebFunction.RequestTypes.GET)>
	Public Overloads Shared Function SetMietFlaeche(ds As TORTERIODataSource, security As Secure.Interface.SecurityProviderBase, RKVId As List(Of String), MietStatusVonCheckBox As String, Kommentar As String, Version As Integer) As Boolean
		' The Bestand flag decides which provider's write right counts below. It is read before
		' the transaction starts.
		Dim IsBestandVersion = ds.GetValue("select Bestand from T_FM_VERSION where ID= " & Version)
		ds.BeginTransaction()
		Try
			For Each r In RKVId
				Dim projekt = r.Substring(0, 14)
				Dim BestandSecPolicy = security.GetInheritedSecPolicyProjectDependend(ProvNameBestand, projekt)
				Dim PlanungSecPolicy = security.GetInheritedSecPolicyProjectDependend(ProvNamePlanung, projekt)

				' A Bestand version needs the Bestand write right and any other version needs the
				' Planung write right. For example, a user with only the Planung right gets False
				' here when the version has Bestand = 1.
				Dim RechtVorhanden = (BestandSecPolicy.AllowWrite And IsBestandVersion) Or
									 (PlanungSecPolicy.AllowWrite And Not IsBestandVersion)

				If RechtVorhanden Then
					' The comment flag is always True here, so the comment column is overwritten
					' even when the client sends an empty comment.
					SaveMietflaechen(ds, r, True, Kommentar, MietStatusVonCheckBox, Version, security.CurrentUser.ID)
				Else
					Throw New Exception("Keine Rechte " & r)
				End If
			Next
			ds.CommitTransaction()
		Catch ex As Exception
			LogHandler.LogError(GetType(FMFlaechenLayer), "Fehler beim Speichern der Mietfl?chen.", ex)
			ds.RollbackTransaction()
			Return False
		End Try

		Return True

	End Function
	''' <summary>
	''' Summarises the rental data of the selected rooms for one dialog. The returned dictionary
	''' holds either the shared value or a mixed marker and flags when the rooms differ.
	''' </summary>
	<WebFunction("flaechenmanagement", requestType:=WebFunction.RequestTypes.GET)>
	Public Overloads Shared Function GetMietFlaeche(ds As TORTERIODataSource, security As Secure.Interface.SecurityProviderBase, RKVId As List(Of String), Version As Integer)
		Dim dt As DataTable = SelectMietflaechen(ds, RKVId, Version, security.CurrentUser.ID)

		Dim MultipleTexte = False
		Dim MultipleZuweisungen = False
		Dim CheckedUnterschiedlich = False
		Dim CheckText = ""
		Dim ZusatzText = ""
		Dim Zuweiser = ""
		Dim MietUser = ""
		Dim MietDate = ""
		' The first row serves as the reference. Each later row that differs switches the matching
		' value to a marker and sets its flag.
		If dt.Rows.Count > 0 Then ' Es gibt bereits Datens?tze 
			ZusatzText = dt.Rows.Item(0)("VERMIETET_KOMMENTAR").ToString()
			Zuweiser = dt.Rows.Item(0)("CHUID").ToString()
			MietDate = dt.Rows.Item(0)("CHDAT").ToString()
			CheckText = dt.Rows.Item(0)("VERMIETET").ToString

			For Each row In dt.Rows
				If row("VERMIETET_KOMMENTAR").ToString <> ZusatzText Then
					' Once a mismatch is found, ZusatzText no longer equals the original
					' reference, so every later row also compares as different. The marker stays
					' set either way.
					ZusatzText = "***MB***"
					MultipleTexte = True
				End If

				' A different user or change date both count as different assignments, which
				' suppresses the user-name lookup below.
				If row("CHUID") <> Zuweiser Then MultipleZuweisungen = True
				If row("CHDAT") <> MietDate Then MultipleZuweisungen = True

				If row("VERMIETET") <> CheckText Then
					CheckedUnterschiedlich = True
					CheckText = "Indeterminate"
				End If

			Next
			' Die Anzahl an Rows in der DB ansich ist nicht gleich denen die vom Bautile angegeben sind
			If dt.Rows.Count <> RKVId.Count Then
				ZusatzText = "***MB***"
				Zuweiser = ""
				MietDate = ""

				CheckText = ""
				MultipleTexte = True
				MultipleZuweisungen = True
				CheckedUnterschiedlich = True
			End If

		End If

		' In VB a string compares equal to Nothing when it is empty, so the name is looked up only
		' for a single, non-empty CHUID.
		If MultipleZuweisungen = False AndAlso Zuweiser <> Nothing Then
			MietUser = ds.GetValue("select Name from ixuser where id = @id", {ds.GetNewParameter("@id", Zuweiser)}).ToString
		End If

		' Key names form the contract with the client and must not change without it.
		Dim result = New Dictionary(Of String, Object)

		result.Add("MF_Text", ZusatzText)
		result.Add("MF_CheckBoxTxt", CheckText)
		result.Add("MF_CheckBoxUnterschiedlich", CheckedUnterschiedlich)
		result.Add("MF_TextUnterschiedlich", MultipleTexte)
		result.Add("zuweisungUnterschiedlich", MultipleZuweisungen)
		result.Add("MF_Datum", MietDate)
		result.Add("MF_Name", MietUser)
		Return result

	End Function
	''' <summary>
	''' Returns the usages of a category with each text extended by its upper and lower group
	''' values. For example, text "Büro" with og 2 and ug 1 becomes "Büro (2.1)". The rows are
	''' edited in the returned table only, not written back.
	''' </summary>
	<WebFunction("flaechenmanagement", requestType:=WebFunction.RequestTypes.GET)>
	Public Overloads Shared Function GetNutzung(ds As TORTERIODataSource, security As Secure.Interface.SecurityProviderBase, FLNORM_ID As Integer, FLNUTZ_KAT As String) As DataTable
		Dim dt As DataTable = GetNutzungenZuNutzungskategorie(ds, FLNORM_ID.ToString, FLNUTZ_KAT)
		If dt.Rows.Count > 0 Then
			For Each r In dt.Rows
				r("flnutz_text") = r("flnutz_text") & " (" & r("flnorm_og") & "." & r("flnorm_ug") & ")"
			Next
		End If
		Return dt
	End Function

	''' <summary>
	''' All rooms are checked before anything is written, so a missing right aborts before the
	''' transaction opens. Despite its name, error_rechte stays True only while every room has the
	''' right.
	''' </summary>
	<WebFunction("flaechenmanagement", requestType:=WebFunction.RequestTypes.GET)>
	Public Overloads Shared Function NutzungZuweisungSpeichern(ds As TORTERIODataSource, security As Secure.Interface.SecurityProviderBase, RKVId As List(Of String), VersionId As Integer, FLNutzId As Integer) As Boolean
		Try
			Dim IsBestandVersion = ds.GetValue("select Bestand from T_FM_VERSION where ID= " & VersionId)
			Dim error_rechte = True
			Dim RKVID_ohneRechte As String = ""
			For Each r In RKVId
				Dim projekt = r.Substring(0, 14)
				Dim BestandSecPolicy = security.GetInheritedSecPolicyProjectDependend(ProvNameBestand, projekt)
				Dim PlanungSecPolicy = security.GetInheritedSecPolicyProjectDependend(ProvNamePlanung, projekt)

				Dim RechtVorhanden = (BestandSecPolicy.AllowWrite And IsBestandVersion) Or
									 (PlanungSecPolicy.AllowWrite And Not IsBestandVersion)
				If Not RechtVorhanden Then
					error_rechte = False
				End If
			Next
			' SetFL logs and swallows its own errors and returns False, which is what triggers the
			' rollback here. The list overload of SetFL has no transaction of its own.
			If error_rechte Then
				ds.BeginTransaction()
				If SetFL(ds, RKVId, VersionId, FLNutzId, security.CurrentUser.ID, False) Then
					ds.CommitTransaction()
					Return True
				Else
					ds.RollbackTransaction()
					Return False
				End If
			Else
				' Any exception, including this one, is logged and turned into False. No
				' transaction is open at this point.
				Throw New Exception("Keine Rechte " & RKVId(0))
			End If

		Catch ex As Exception
			LogHandler.LogError(GetType(FMFlaechenLayer), "Fehler beim Speichern der Nutzung.", ex)
			Return False
		End Try
	End Function

	''' <summary>
	''' Clears the usage assignment of the listed rooms. Each list entry may itself be a
	''' comma-separated group of room IDs, and every part is checked on its own.
	''' </summary>
	<WebFunction("flaechenmanagement", requestType:=WebFunction.RequestTypes.GET)>
	Public Overloads Shared Function DeleteFLZuweisung(ds As TORTERIODataSource, security As Secure.Interface.SecurityProviderBase, RKVId As List(Of String), VersionId As Integer) As Boolean
		Try
			Dim IsBestandVersion = ds.GetValue("select Bestand from T_FM_VERSION where ID= " & VersionId)
			Dim error_rechte = True
			Dim RKVID_ohneRechte As String = ""
			For Each r In RKVId
				For Each teil In r.Split({","c}, StringSplitOptions.RemoveEmptyEntries)
					Dim projekt = teil.Substring(0, 14)
					Dim BestandSecPolicy = security.GetInheritedSecPolicyProjectDependend(ProvNameBestand, projekt)
					Dim PlanungSecPolicy = security.GetInheritedSecPolicyProjectDependend(ProvNamePlanung, projekt)

					Dim RechtVorhanden = (BestandSecPolicy.AllowWrite And IsBestandVersion) Or
										 (PlanungSecPolicy.AllowWrite And Not IsBestandVersion)
					If Not RechtVorhanden Then
						error_rechte = False
						RKVID_ohneRechte = teil
						' Stops at the first part without the right and keeps it for the error
						' message. The outer loop exits right after.
						Exit For
					End If
				Next
				If Not error_rechte Then Exit For
			Next
			If error_rechte Then
				' DeleteFL runs as one UPDATE statement, so no explicit transaction is opened. Its
				' result is not checked, and True is returned unless an exception occurs.
				DeleteFL(ds, RKVId, VersionId, security.CurrentUser.ID)
			Else
				Throw New Exception("Keine Rechte " & RKVID_ohneRechte)
			End If
		Catch ex As Exception
			LogHandler.LogError(GetType(FMFlaechenLayer), "Fehler beim löschen der Nutzung.", ex)
			Return False
		End Try
		Return True

	End Function


	''' <summary>
	''' Returns the Bestand versions (Bestand = 1, BER_ID 3) for the first 6 characters of the given
	''' room ID. A shorter ID makes Substring throw.
	''' </summary>
	<WebFunction("flaechenmanagement", requestType:=WebFunction.RequestTypes.GET)>
	Public Overloads Shared Function GetFLVersion(ds As TORTERIODataSource, security As Secure.Interface.SecurityProviderBase, RKV As String) As DataTable
		Dim Sql = "select * from T_FM_VERSION where BER_ID = 3 and Bestand = 1 and RKV_ID = @rkvid"
		Return ds.RunQuery(Sql, {ds.GetNewParameter("@rkvid", RKV.Substring(0, 6))})
	End Function

	''' <summary>
	''' Summarises the component text of the selected rooms in the same way as GetMietFlaeche, with
	''' the same mixed marker, flags and row-count check.
	''' </summary>
	<WebFunction("flaechenmanagement", requestType:=WebFunction.RequestTypes.GET)>
	Public Overloads Shared Function GetAktuelleBauteil(ds As TORTERIODataSource, security As Secure.Interface.SecurityProviderBase, RKV_ID As List(Of String), VersionID As Integer)

		Dim MultipleTexte = False
		Dim MultipleZuweisungen = False
		Dim Bauteiltext = ""
		Dim Zuweiser = ""
		Dim BauteilDatum = ""
		Dim dt = GetBauteil(ds, RKV_ID, VersionID)
		' Rows are read from T_FM_FLMAN_ZUSATZ for the version, so rooms never given a component
		' or rental value there have no row.
		If dt.Rows.Count > 0 Then
			' Bauteil zeigen, falls es übereinstimmende Bauteile gibt 

			Bauteiltext = dt.Rows.Item(0)("BTTEXT").ToString
			Zuweiser = dt.Rows.Item(0)("CHUID").ToString
			BauteilDatum = dt.Rows.Item(0)("CHDAT").ToString
			For Each row In dt.Rows
				If row("BTTEXT").ToString <> Bauteiltext Then
					Bauteiltext = "***MB***"
					MultipleTexte = True
				End If
				If row("CHUID").ToString <> Zuweiser Then MultipleZuweisungen = True
				If row("CHDAT").ToString <> BauteilDatum Then MultipleZuweisungen = True
			Next

			' Die Anzahl an Rows in der DB ansich ist nicht gleich denen die vom Bautile angegeben sind
			If dt.Rows.Count <> RKV_ID.Count Then
				Bauteiltext = "***MB***"
				Zuweiser = ""
				BauteilDatum = ""
				MultipleTexte = True
				MultipleZuweisungen = True

			End If
		End If

		Dim Username = ""
		' The empty-string-equals-Nothing rule means the user name is fetched only when all rows
		' share one non-empty CHUID.
		If MultipleZuweisungen = False AndAlso Zuweiser <> Nothing Then
			Username = ds.GetValue("select Name from ixuser where id = @id", {ds.GetNewParameter("@id", Zuweiser)}).ToString
		End If

		Dim result = New Dictionary(Of String, Object)
		result.Add("bauteiltxt", Bauteiltext.ToString)
		result.Add("bauteilunterschiedlich", MultipleTexte)
		result.Add("zuweisungUnterschiedlich", MultipleZuweisungen)
		result.Add("bauteilDatum", BauteilDatum.ToString)
		result.Add("bauteilName", Username)
		Return result
	End Function

	''' <summary>
	''' Writes the same component text to every listed room in one transaction. The first room
	''' without the matching Bestand or Planung write right throws and rolls back all rooms.
	''' </summary>
	<WebFunction("flaechenmanagement", requestType:=WebFunction.RequestTypes.GET)>
	Public Overloads Shared Function SetBauteil(ds As TORTERIODataSource, security As Secure.Interface.SecurityProviderBase, RKV_IDs As List(Of String), VersionID As Integer, bauteilText As String) As Boolean
		Dim IsBestandVersion = ds.GetValue("select Bestand from T_FM_VERSION where ID= " & VersionID)
		ds.BeginTransaction()
		Try
			For Each r In RKV_IDs
				Dim projekt = r.Substring(0, 14)
				Dim BestandSecPolicy = security.GetInheritedSecPolicyProjectDependend(ProvNameBestand, projekt)
				Dim PlanungSecPolicy = security.GetInheritedSecPolicyProjectDependend(ProvNamePlanung, projekt)

				Dim RechtVorhanden = (BestandSecPolicy.AllowWrite And IsBestandVersion) Or
									 (PlanungSecPolicy.AllowWrite And Not IsBestandVersion)

				If RechtVorhanden Then
					SaveBauteilZusatz(ds, r, VersionID, bauteilText, security.CurrentUser.ID)
				Else
					Throw New Exception("Keine Rechte " & r)
				End If
			Next
			ds.CommitTransaction()
		Catch ex As Exception
			LogHandler.LogError(GetType(FMFlaechenLayer), "Fehler beim Speichern der Bauteile.", ex)
			ds.RollbackTransaction()
			Return False
		End Try
		Return True

	End Function

	''' <summary>
	''' Summarises the current usage assignment of the selected rooms for one norm. It compares
	''' usage text, change date and change user row by row in the same pattern as the other summary
	''' endpoints.
	''' </summary>
	<WebFunction("flaechenmanagement", requestType:=WebFunction.RequestTypes.GET)>
	Public Overloads Shared Function GetDerZeitigeNutzung(ds As TORTERIODataSource, security As Secure.Interface.SecurityProviderBase, RKVIds As List(Of String), VersId As Integer, NormId As Integer)
		' Builds "id1,id2," with a trailing comma for spSplitString. An empty list leaves the
		' string empty, skips the query, and returns all defaults with no mixed flags.
		Dim NewDTString As String = ""
		For Each i In RKVIds
			NewDTString += i + ","
		Next
		Dim dt As Object = Nothing
		Dim MultipleTexte = False
		Dim MultipleZuweisungen = False
		Dim NutzText = ""
		Dim NutzDatum = ""
		Dim ZUID = ""
		Dim ZUName = ""
		If NewDTString <> String.Empty Then
			' GetFLRoomList keeps rooms whose assignment has no matching usage (FLNORM_ID NULL
			' from the left join), so their FLNUTZ_TEXT reads as an empty string.
			dt = GetFLRoomList(ds, NewDTString, VersId, NormId)
		End If

		If Not dt Is Nothing Then
			If dt.Rows.Count > 0 Then ' Es gibt bereits Datens?tze
				NutzText = CStr(dt.Rows(0)("FLNUTZ_TEXT").ToString())
				NutzDatum = CStr(dt.Rows(0)("CHDAT").ToString())
				ZUID = CStr(dt.Rows(0)("CHUID").ToString())

				For Each row In dt.Rows
					If CStr(row("FLNUTZ_TEXT").ToString) <> NutzText Then
						MultipleTexte = True
						NutzText = "***MB***"
					End If
					If CStr(row("CHDAT").ToString) <> NutzDatum Then MultipleZuweisungen = True
					If CStr(row("CHUID").ToString) <> ZUID Then MultipleZuweisungen = True

				Next
				' Die Anzahl an Rows in der DB ansich ist nicht gleich denen die vom Bautile angegeben sind
				If dt.Rows.Count <> RKVIds.Count Then
					NutzText = "***MB***"
					ZUID = ""
					NutzDatum = ""

					MultipleTexte = True
					MultipleZuweisungen = True
				End If

			End If

		End If
		If MultipleZuweisungen = False AndAlso ZUID <> Nothing Then
			ZUName = ds.GetValue("select Name from ixuser where id = @id", {ds.GetNewParameter("@id", ZUID)}).ToString

		End If

		Dim result = New Dictionary(Of String, Object)

		result.Add("NutzUnterschiedlich", MultipleTexte)
		result.Add("ZuweisungUnterschiedlich", MultipleZuweisungen)
		result.Add("NutzText", NutzText)
		result.Add("NutzDatum", NutzDatum)
		result.Add("NutzUID", ZUID)
		result.Add("ZuweisungName", ZUName)

		Return result
	End Function

	''' <summary>
	''' Passes both arguments straight to GetNutzflaechen, whose first parameter is the norm ID and
	''' whose second is the room ID list.
	''' </summary>
	Public Shared Function GetAktuelleNutzung(ds As TORTERIODataSource, security As Secure.Interface.SecurityProviderBase, RKV_ID As String, VersionID As String) As DataTable

		Return GetNutzflaechen(ds, RKV_ID, VersionID)
	End Function

	''' <summary>
	''' Returns the BELEG_ID of the room's assignment row for the version, or -2 when no such row
	''' exists. Because DeleteFL writes -1 into BELEG_ID, a result of -1 means the row exists but is
	''' cleared.
	''' </summary>
	Public Overloads Shared Function IsFLAttached(ds As TORTERIODataSource, RKVID As String, VersID As Integer, DisposeCmd As Boolean) As Integer
		Dim sql As String = ""
		sql = "SELECT BELEG_ID FROM T_FM_BELEGFLAECHE WHERE BER_ID=3 AND RKV_ID=@rkvid AND VERS_ID=@versid"
		Dim dt2 As DataTable = ds.RunQuery(sql, {ds.GetNewParameter("@versid", VersID), ds.GetNewParameter("@rkvid", RKVID)})

		' The null-conditional yields Nothing for a Nothing table, which is not greater than 0, so
		' a missing table also leads to -2.
		If dt2?.Rows.Count > 0 Then
			Return dt2(0)("BELEG_ID")
		End If

		Return -2
	End Function

	''' <summary>
	''' Apostrophes are stripped from the ID list before binding. The IN list is then expanded by
	''' spSplitString, and the norm filter also accepts rows with no matching usage.
	''' </summary>
	Public Shared Function GetFLRoomList(ds As TORTERIODataSource, RKVIds As String, VersId As Integer, NormId As Integer) As DataTable
		Dim Sql = "SELECT T_FM_BELEGFLAECHE.*, T_FLNUTZ.FLNUTZ_TEXT,T_FLNUTZ.FLNUTZ_KAT FROM T_FM_BELEGFLAECHE LEFT JOIN T_FLNUTZ ON T_FM_BELEGFLAECHE.BELEG_ID=T_FLNUTZ.FLNUTZ_ID" & vbCrLf
		Sql += "WHERE RKV_ID IN ( select pnr from dbo.spSplitString(@rkvids,',') ) And (T_FLNUTZ.FLNORM_ID= @normid Or T_FLNUTZ.FLNORM_ID Is NULL) And T_FM_BELEGFLAECHE.BER_ID=3 And T_FM_BELEGFLAECHE.VERS_ID=@VersId"
		Dim dt As DataTable = Nothing
		dt = ds.RunQuery(Sql, {ds.GetNewParameter("@VersId", VersId), ds.GetNewParameter("@normid", NormId), ds.GetNewParameter("@rkvids", Replace(RKVIds, "'", ""))})
		Return dt
	End Function
	''' <summary>
	''' Upserts the usage assignment for each room in the list. There is no transaction here, so
	''' rooms written before a failing one stay written unless the caller rolls back. Exceptions are
	''' logged and reported as False.
	''' </summary>
	Public Overloads Shared Function SetFL(ds As TORTERIODataSource, RKVIds As List(Of String), VersId As Integer, FLNutzId As Integer, UID As Integer, DisposeCmd As Boolean) As Boolean

		Dim InsUp As InsertUpateManager

		Try
			For Each r In RKVIds

				Dim res = IsFLAttached(ds, r, VersId, False)

				' A fresh manager is created per room so that data and WHERE parameters from the
				' previous room do not carry over.
				InsUp = New InsertUpateManager(ds, "T_FM_BELEGFLAECHE")

				InsUp.AddDataParameter("BELEG_ID", FLNutzId)
				InsUp.AddDataParameter("CHUID", UID)
				InsUp.AddDataParameter("CHDAT", Now)
				' Any existing row, including a cleared one with -1, is updated in place. Only -2
				' (no row) leads to an insert.
				If res >= -1 Then
					InsUp.AddWhereParameter("RKV_ID", r)
					InsUp.AddWhereParameter("VERS_ID", VersId)
					InsUp.PerformUpdate()
				Else
					InsUp.AddDataParameter("RKV_ID", r)
					' A new row gets the fixed GEWERK_ID 49 and BER_ID 3 used by every query in
					' this class, plus the creation user and date.
					InsUp.AddDataParameter("GEWERK_ID", 49)
					InsUp.AddDataParameter("BER_ID", 3)
					InsUp.AddDataParameter("VERS_ID", VersId)
					InsUp.AddDataParameter("CRUID", UID)
					InsUp.AddDataParameter("CRDAT", Now)
					InsUp.PerformInsert()
				End If
			Next
		Catch ex As Exception
			LogHandler.LogError(GetType(FMFlaechenLayer), "Fehler beim Speichern der FL in SetFL Function.", ex)
			Return False
		End Try
		Return True
	End Function

	''' <summary>
	''' Transactional variant that saves each room through the list overload as a one-element list,
	''' so every room does its own existence check. The first False rolls back everything.
	''' </summary>
	Public Overloads Shared Function SetFL(ds As TORTERIODataSource, RKVIds As IEnumerable, VersId As Integer, FLNutzId As Integer, UID As Integer) As ExState
		Try
			ds.BeginTransaction()
			For Each RKVId In RKVIds
				Dim IdList = New List(Of String)
				IdList.Add(RKVId)

				If SetFL(ds, IdList, VersId, FLNutzId, UID, False) = False Then
					ds.RollbackTransaction()
					Return ExState.Undefined
				End If

			Next
			ds.CommitTransaction()
		Catch ex As Exception
			ds.RollbackTransaction()
		End Try
		Return True
	End Function
	''' <summary>
	''' Clears the assignment for all given rooms in one UPDATE by setting BELEG_ID to -1, the value
	''' IsFLAttached reports for a cleared row. Entries that already contain commas are split again
	''' by spSplitString.
	''' </summary>
	Public Overloads Shared Function DeleteFL(ds As TORTERIODataSource, RKVIds As IEnumerable, VersId As Integer, UID As Integer) As ExState
		Dim Sql As String = ""
		Dim strRkvIds As String = ""
		For Each RKVId In RKVIds
			strRkvIds += CStr(RKVId) & ","
		Next
		' The trailing comma is trimmed so the last split element is a real ID.
		strRkvIds = strRkvIds.TrimEnd(","c)
		Sql = "UPDATE T_FM_BELEGFLAECHE SET BELEG_ID=-1, CHUID=@uid ,CHDAT=GetDate() WHERE RKV_ID in ( select pnr from dbo.spSplitString(@rkvids,',') ) AND VERS_ID= @versid"
		Return ds.ExcecuteNonQuery(Sql, {ds.GetNewParameter("@uid", UID), ds.GetNewParameter("@rkvids", strRkvIds), ds.GetNewParameter("@versid", VersId)})
	End Function

	''' <summary>
	''' Replaces the component text of a room in t_fm_raum_bt by deleting first and then inserting.
	''' An empty text therefore leaves the room with no row at all.
	''' </summary>
	Public Shared Sub SaveBauteil(ds As TORTERIODataSource, RKV_ID As String, BauteilText As String)
		Dim Sql = "delete from t_fm_raum_bt where rkv_id = @rkvid"
		ds.ExcecuteNonQuery(Sql, {ds.GetNewParameter("@rkvid", RKV_ID)})

		If BauteilText <> String.Empty Then
			Dim InsUP = New InsertUpateManager(ds, "t_fm_raum_bt")
			InsUP.AddDataParameter("rkv_id", RKV_ID)
			InsUP.AddDataParameter("bauteil", BauteilText)
			InsUP.PerformInsert()
		End If
	End Sub

	''' <summary>
	''' Upserts the component text of one room and version in T_FM_FLMAN_ZUSATZ, keyed by RKV_ID and
	''' VersionID. It always refreshes the change user and date.
	''' </summary>
	Public Shared Sub SaveBauteilZusatz(ds As TORTERIODataSource, rkvid As String, version As Integer, bauteil As String, uid As Integer)
		Dim query As String = "SELECT * FROM T_FM_FLMAN_ZUSATZ WHERE VersionID = @version and RKV_ID = @rkvid"
		Dim dt As DataTable = ds.RunQuery(query, {ds.GetNewParameter("@version", version),
												  ds.GetNewParameter("@rkvid", rkvid)})

		Dim InsUp As New InsertUpateManager(ds, "T_FM_FLMAN_ZUSATZ")

		InsUp.AddDataParameter("BTTEXT", bauteil)
		InsUp.AddDataParameter("CHUID", uid)
		InsUp.AddDataParameter("CHDAT", Now)

		If dt.Rows.Count > 0 Then ' Es gibt bereits Datens?tze 
			InsUp.AddWhereParameter("RKV_ID", rkvid)
			InsUp.AddWhereParameter("VersionID", version)
			InsUp.PerformUpdate()
		Else ' Es gibt keinen Datensatz
			InsUp.AddDataParameter("RKV_ID", rkvid)
			InsUp.AddDataParameter("VersionID", version)
			' New rows start with VERMIETET "Indeterminate", the same text GetMietFlaeche uses
			' when checkbox states differ.
			InsUp.AddDataParameter("VERMIETET", "Indeterminate")
			InsUp.PerformInsert()
		End If
	End Sub

	''' <summary>
	''' Reads the T_FM_FLMAN_ZUSATZ rows of the listed rooms for one version. The list is
	''' comma-joined with apostrophes removed before spSplitString expands it.
	''' </summary>
	Public Shared Function GetBauteil(ds As TORTERIODataSource, RKV_IDs As List(Of String), VersionID As String) As DataTable
		Dim Sql = "select * from  t_fm_FLMAN_ZUSATZ where rkv_id in ( select pnr from dbo.spSplitString(@rkvids,',') ) and VERSIONID = @versionid"
		Dim dt = ds.RunQuery(Sql, {ds.GetNewParameter("@rkvids", Replace(String.Join(",", RKV_IDs), "'", "")),
								   ds.GetNewParameter("@versionid", VersionID)})
		Return dt
	End Function

	Public Overloads Shared Function GetNormen(ds As TORTERIODataSource) As DataTable
		Dim Sql = "select * from t_flnorm order by FLNORM_TEXT"
		Return ds.RunQuery(Sql)

	End Function
	''' <summary>
	''' Returns the norm text for one ID as a scalar query result.
	''' </summary>
	Public Shared Function GetNormText(ds As TORTERIODataSource, id As Integer) As String
		Dim sql = "select FLNORM_TEXT from T_FLNORM where FLNORM_ID = @id"
		Return ds.GetValue(sql, {ds.GetNewParameter("@id", id)})
	End Function

	Public Shared Function GetSQLPublishAllInfo() As String
		Dim sql = "
				
				SELECT CASE 
						WHEN T_FM_BELEGFLAECHE.BELEG_ID = - 1
							THEN 'Keine Zuweisung!'
						ELSE T_FLNUTZ.FLNUTZ_TEXT
						END AS FLNUTZ_TEXT_Kombi,
					CASE 
						WHEN T_FM_BELEGFLAECHE.BELEG_ID = - 1
							THEN 'Keine Zuweisung!'
						ELSE T_FLNUTZ.FLNUTZ_KAT
						END AS FLNUTZ_KAT_Kombi,
					T_FM_BELEGFLAECHE.RKV_ID,
					T_FM_BELEGFLAECHE.CHDAT,
					kat.FLNUTZKAT_TEXT,
					kat1.FLNUTZKAT_TEXT FLNUTZKAT_TEXT1,
					kat2.FLNUTZKAT_TEXT FLNUTZKAT_TEXT2,
					kat3.FLNUTZKAT_TEXT FLNUTZKAT_TEXT3,
					kat4.FLNUTZKAT_TEXT FLNUTZKAT_TEXT4,
					t_flnutz.flnutz_kat_eb1,
					t_flnutz.flnutz_kat_eb2,
					t_flnutz.flnutz_kat_eb3,
					t_flnutz.flnutz_kat_eb4,
					CASE 
						WHEN zusatz.vermietet IS NULL
							THEN '**ND**'
						WHEN lower(zusatz.vermietet) = 'checked'
							THEN 'Ja'
						WHEN lower(zusatz.vermietet) = 'unchecked'
							THEN 'Nein'
						ELSE '**ND**'
						END AS Mietflaeche,
					T_FM_VERSION.ID AS VERSIONID,
					T_FM_VERSION.NAME,
					T_FM_VERSION.VERSION,
					zusatz.bttext AS Bauteil,
					t_flnutz.*,
					zusatz.vermietet_kommentar
				FROM T_FM_BELEGFLAECHE
				LEFT JOIN T_FLNUTZ ON T_FM_BELEGFLAECHE.BELEG_ID = T_FLNUTZ.FLNUTZ_ID
				LEFT JOIN T_FM_VERSION ON T_FM_BELEGFLAECHE.VERS_ID = T_FM_VERSION.ID
				LEFT JOIN T_RAUM_VERMIETEN ON T_RAUM_VERMIETEN.RKV_ID = T_FM_BELEGFLAECHE.RKV_ID
				LEFT JOIN T_FM_RAUM_BT ON T_FM_BELEGFLAECHE.RKV_ID = T_FM_RAUM_BT.RKV_ID
				LEFT JOIN t_fm_flman_zusatz zusatz ON zusatz.rkv_id = T_FM_BELEGFLAECHE.RKV_ID
					AND zusatz.VERSionID = T_FM_VERSION.id
				LEFT JOIN T_FLNUTZKAT kat ON T_FLNUTZ.FLNUTZ_KAT = kat.FLNUTZKAT_ID and T_FLNUTZ.FLNORM_ID = kat.FLNUTZKAT_NORM
				LEFT JOIN T_FLNUTZKAT kat1 ON isnull(T_FLNUTZ.FLNUTZ_KAT_EB1, '') = kat1.FLNUTZKAT_ID and T_FLNUTZ.FLNORM_ID = kat1.FLNUTZKAT_NORM
				LEFT JOIN T_FLNUTZKAT kat2 ON isnull(T_FLNUTZ.FLNUTZ_KAT_EB2, '') = kat2.FLNUTZKAT_ID and T_FLNUTZ.FLNORM_ID = kat2.FLNUTZKAT_NORM
				LEFT JOIN T_FLNUTZKAT kat3 ON isnull(T_FLNUTZ.FLNUTZ_KAT_EB3, '') = kat3.FLNUTZKAT_ID and T_FLNUTZ.FLNORM_ID = kat3.FLNUTZKAT_NORM
				LEFT JOIN T_FLNUTZKAT kat4 ON isnull(T_FLNUTZ.FLNUTZ_KAT_EB4, '') = kat4.FLNUTZKAT_ID and T_FLNUTZ.FLNORM_ID = kat4.FLNUTZKAT_NORM
				WHERE @filter
					AND T_FM_BELEGFLAECHE.VERS_ID IN (@versid)
					AND T_FM_BELEGFLAECHE.BER_ID = 3
					AND T_FLNUTZ.FLNORM_ID = @flnorm
				"
		Return sql
	End Function

	''' <summary>
	''' Returns only top-level categories (no parent) of a norm. CMBTEXT joins text and ID for
	''' display, so "Wohnen" with ID "1" becomes "Wohnen (1)".
	''' </summary>
	Public Shared Function GetNutzungskategorien(ds As TORTERIODataSource, norm As String) As DataTable
		Dim Sql As String = "SELECT FLNUTZKAT_ID,FLNUTZKAT_TEXT, FLNUTZKAT_TEXT + ' (' + FLNUTZKAT_ID + ')' as CMBTEXT  FROM T_FLNUTZKAT WHERE FLNUTZKAT_NORM=@norm  and PARENT_FLNUTZKAT_ID is NULL ORDER BY FLNUTZKAT_TEXT"
		Dim dt As DataTable = ds.RunQuery(Sql, {ds.GetNewParameter("@norm", norm)})
		Return dt
	End Function

	Public Shared Function GetNutzungenZuNutzungskategorie(ds As TORTERIODataSource, norm As String, nutzkat As String) As DataTable
		Dim sql As String = ""
		' The value "-2" selects every usage of the norm regardless of category and returns only
		' three columns. @nutzkat is bound in both cases even where the SQL does not use it.
		If nutzkat = "-2" Then
			sql = "SELECT FLNUTZ_ID,FLNUTZ_TEXT,FLNUTZ_KAT FROM T_FLNUTZ WHERE FLNORM_ID=@norm ORDER BY FLNUTZ_TEXT"
		Else
			sql = "SELECT * FROM T_FLNUTZ WHERE FLNUTZ_KAT=@nutzkat AND FLNORM_ID=@norm ORDER BY FLNUTZ_TEXT"
		End If

		Return ds.RunQuery(sql, {ds.GetNewParameter("@norm", norm), ds.GetNewParameter("@nutzkat", nutzkat)})
	End Function

	''' <summary>
	''' Reads the rental rows of the listed rooms for one version. The ID list is built with a
	''' trailing comma, the same way GetDerZeitigeNutzung builds it.
	''' </summary>
	Public Shared Function SelectMietflaechen(ds As TORTERIODataSource, RKVIDs As List(Of String), version As Integer, uid As Integer) As DataTable
		Dim NewDTString As String = ""
		For Each rkv In RKVIDs
			NewDTString += rkv + ","
		Next
		Dim query As String = "SELECT * FROM T_FM_FLMAN_ZUSATZ WHERE VersionID = @version and RKV_ID in ( select PNR from dbo.spSplitString(@rkvids,',') )"
		Return ds.RunQuery(query, {ds.GetNewParameter("@version", version),
								   ds.GetNewParameter("@rkvids", NewDTString)})
	End Function

	''' <summary>
	''' Upserts the rental status of one room and version and stamps the change user and date. The
	''' comment column is written only when checksavekommentar is True, so False keeps an existing
	''' comment on update.
	''' </summary>
	Public Shared Sub SaveMietflaechen(ds As TORTERIODataSource, RKVID As String, checksavekommentar As Boolean, mietflkommentar As String, mietflstatus As String, version As Integer, uid As Integer)
		Dim query As String = "SELECT * FROM T_FM_FLMAN_ZUSATZ WHERE VersionID = @version and RKV_ID = @rkvid"
		Dim dt As DataTable = ds.RunQuery(query, {ds.GetNewParameter("@version", version),
												  ds.GetNewParameter("@rkvid", RKVID)})

		Dim InsUp As New InsertUpateManager(ds, "T_FM_FLMAN_ZUSATZ")
		InsUp.AddDataParameter("VERMIETET", mietflstatus)
		InsUp.AddDataParameter("CHUID", uid)
		InsUp.AddDataParameter("CHDAT", Now)

		If checksavekommentar Then
			InsUp.AddDataParameter("VERMIETET_KOMMENTAR", mietflkommentar)
		End If

		' The null-conditional treats a Nothing result like an empty one, which leads to an
		' insert.
		If dt?.Rows.Count > 0 Then ' Es gibt bereits Datens?tze 
			InsUp.AddWhereParameter("RKV_ID", RKVID)
			InsUp.AddWhereParameter("VersionID", version)
			InsUp.PerformUpdate()
		Else ' Es gibt keinen Datensatz
			InsUp.AddDataParameter("RKV_ID", RKVID)
			InsUp.AddDataParameter("VersionID", version)
			InsUp.PerformInsert()
		End If
	End Sub

	''' <summary>
	''' Lists every distinct rental comment across all rooms and versions, sorted, for use as
	''' choices.
	''' </summary>
	Public Shared Function LoadCBLFKommentar(ds As TORTERIODataSource) As DataTable
		Dim Query = ""
		Query = "Select Distinct VERMIETET_KOMMENTAR from T_FM_FLMAN_ZUSATZ order by VERMIETET_KOMMENTAR"
		Return ds.RunQuery(Query)
	End Function

	Public Shared Function GetVermietetKommentar(ds As TORTERIODataSource, RKVIDs As String, VersionID As Integer) As DataTable
		Dim Sql = "Select VERMIETET_KOMMENTAR FROM T_FM_FLMAN_ZUSATZ WHERE RKV_ID in ( select pnr from dbo.spSplitString(@rkvids,',') ) AND VersionID = @version"
		Dim dt = ds.RunQuery(Sql, {ds.GetNewParameter("@rkvids", Replace(RKVIDs, "'", "")), ds.GetNewParameter("@version", VersionID)})
		Return dt
	End Function
	Public Shared Function GetVermietetcheck(ds As TORTERIODataSource, rkvids As String, versionID As String) As DataTable
		Dim Sql = "Select VERMIETET FROM T_FM_FLMAN_ZUSATZ WHERE RKV_ID in ( select pnr from dbo.spSplitString(@rkvids,',') ) AND VersionID = @version"
		Dim dt = ds.RunQuery(Sql, {ds.GetNewParameter("@rkvids", Replace(rkvids, "'", "")), ds.GetNewParameter("@version", versionID)})
		Return dt
	End Function

	''' <summary>
	''' Returns one usage of a norm with the display text "Text (ID)" for each of its four category
	''' levels. A row is returned only if at least one of the first three levels resolves to a
	''' non-empty text; level 4 does not count toward this.
	''' </summary>
	Public Shared Function GetEbenen(ds As TORTERIODataSource, nutzid As Integer, norm As Integer) As DataTable
		Dim sql = "select  nutz.*,kat1.flnutzkat_text + ' (' + kat1.FLNUTZKAT_ID + ')' as kat1,kat2.FLNUTZKAT_TEXT  + ' (' + kat2.FLNUTZKAT_ID + ')' as Kat2," & vbCrLf
		sql += "kat3.FLNUTZKAT_TEXT  + ' (' + kat3.FLNUTZKAT_ID + ')' as Kat3,kat4.FLNUTZKAT_TEXT  + ' (' + kat4.FLNUTZKAT_ID + ')' as kat4" & vbCrLf
		sql += "From T_FLNUTZ nutz" & vbCrLf
		sql += "LEFT JOIN T_FLNUTZKAT kat1 ON isnull(nutz.FLNUTZ_KAT_EB1, '') = kat1.FLNUTZKAT_ID and kat1.FLNUTZKAT_NORM = nutz.FLNORM_ID" & vbCrLf
		sql += "LEFT JOIN T_FLNUTZKAT kat2 On isnull(nutz.FLNUTZ_KAT_EB2, '') = kat2.FLNUTZKAT_ID and kat2.FLNUTZKAT_NORM = nutz.FLNORM_ID" & vbCrLf
		sql += "Left Join T_FLNUTZKAT kat3 On isnull(nutz.FLNUTZ_KAT_EB3, '') = kat3.FLNUTZKAT_ID and kat3.FLNUTZKAT_NORM = nutz.FLNORM_ID" & vbCrLf
		sql += "Left Join T_FLNUTZKAT kat4 On isnull(nutz.FLNUTZ_KAT_EB4, '') = kat4.FLNUTZKAT_ID and kat4.FLNUTZKAT_NORM = nutz.FLNORM_ID" & vbCrLf
		sql += "where flnutz_id=@nutzid and flnorm_id=@norm" & vbCrLf
		sql += "and (len(kat1.FLNUTZKAT_TEXT) > 0 or  len(kat2.FLNUTZKAT_TEXT) > 0 or    len(kat3.FLNUTZKAT_TEXT) > 0 )" & vbCrLf

		Return ds.RunQuery(sql, {ds.GetNewParameter("@nutzid", nutzid), ds.GetNewParameter("@norm", norm)})
	End Function

	''' <summary>
	''' Suggests up to 10 usages that occur most often among rooms sharing a room usage
	''' (QRR_RAUM.NUTZUNG) with the given rooms, ranked by frequency. BELEG_ID in the GROUP BY
	''' equals FLNUTZ_ID through the join, so it does not split the groups further.
	''' </summary>
	Public Shared Function GetNutzflaechen(ds As TORTERIODataSource, NormID As Integer, rkvids As String) As DataTable
		Dim Sql = "select top 10 nutz.FLNUTZ_ID as NutzId, nutzkat.FLNUTZKAT_ID as NutzKatId, " & vbCrLf
		Sql += "q.NUTZUNG as Raumnutzung, nutz.FLNUTZ_TEXT as Nutzung, nutzkat.FLNUTZKAT_TEXT + ' (' + nutzkat.FLNUTZKAT_ID + ')' as NutzKat, " & vbCrLf
		Sql += "COUNT(fl.BELEG_ID) as Anzahl from T_FM_BELEGFLAECHE as fl " & vbCrLf
		Sql += "inner join QRR_RAUM as q on fl.RKV_ID=q.RKV_ID " & vbCrLf
		Sql += "inner join T_FLNUTZ as nutz on nutz.FLNUTZ_ID=fl.BELEG_ID " & vbCrLf
		Sql += "inner join T_FLNUTZKAT as nutzkat on nutzkat.FLNUTZKAT_ID=nutz.FLNUTZ_KAT " & vbCrLf
		Sql += "where fl.BER_ID = 3 and nutz.FLNORM_ID=@normid and nutzkat.FLNUTZKAT_NORM=@normid and q.NUTZUNG in (select distinct NUTZUNG from QRR_RAUM where RKV_ID in ( select pnr from dbo.spSplitString(@rkvids,',') )) " & vbCrLf
		Sql += "group by q.NUTZUNG, nutz.FLNUTZ_TEXT, nutz.FLNUTZ_ID, nutzkat.FLNUTZKAT_TEXT, nutzkat.FLNUTZKAT_ID, fl.BELEG_ID " & vbCrLf
		Sql += "order by COUNT(fl.BELEG_ID) desc, q.NUTZUNG"

		Dim dt = ds.RunQuery(Sql, {ds.GetNewParameter("@normid", NormID),
								   ds.GetNewParameter("@rkvids", Replace(rkvids, "'", ""))})
		' When no room with the same room usage has an assignment for this norm, the query is
		' repeated without the room filter. The fallback then ranks the 10 most frequent usages
		' over all rooms.
		If dt?.Rows.Count = 0 Then
			Sql = "select top 10 nutz.FLNUTZ_ID as NutzId, nutzkat.FLNUTZKAT_ID as NutzKatId, " & vbCrLf
			Sql += "q.NUTZUNG as Raumnutzung, nutz.FLNUTZ_TEXT as Nutzung, nutzkat.FLNUTZKAT_TEXT + ' (' + nutzkat.FLNUTZKAT_ID + ')' as NutzKat, " & vbCrLf
			Sql += "COUNT(fl.BELEG_ID) as Anzahl from T_FM_BELEGFLAECHE as fl " & vbCrLf
			Sql += "inner join QRR_RAUM as q on fl.RKV_ID=q.RKV_ID " & vbCrLf
			Sql += "inner join T_FLNUTZ as nutz on nutz.FLNUTZ_ID=fl.BELEG_ID " & vbCrLf
			Sql += "inner join T_FLNUTZKAT as nutzkat on nutzkat.FLNUTZKAT_ID=nutz.FLNUTZ_KAT " & vbCrLf
			Sql += "where fl.BER_ID = 3 and nutz.FLNORM_ID=@normid and nutzkat.FLNUTZKAT_NORM=@normid" & vbCrLf
			Sql += " group by q.NUTZUNG, nutz.FLNUTZ_TEXT, nutz.FLNUTZ_ID, nutzkat.FLNUTZKAT_TEXT, nutzkat.FLNUTZKAT_ID, fl.BELEG_ID " & vbCrLf
			Sql += "order by COUNT(fl.BELEG_ID) desc, q.NUTZUNG" & vbCrLf

			dt = ds.RunQuery(Sql, {ds.GetNewParameter("@normid", NormID)})
		End If
		Return dt
	End Function
End Class
