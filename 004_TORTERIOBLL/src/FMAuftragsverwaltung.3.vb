' Saves one order row into ATV_Auftrag, inserting when its ID is null and updating otherwise, and
' returns the order's ID. Change stamps are set on the row first, and every column is queued as a
' parameter on an InsertUpateManager. Before the write, a query reads the stored values so the
' code can tell which scheduling fields changed; it must run before the write, or it would compare
' against the new values. After the write the method maintains the HID assignment, the ATV_Aufwand
' row and the process events raised through PMClient, all keyed by the order ID.
Imports System.Data.SqlClient
Imports TORTERIO.BLL.PM.Parameters
Imports TORTERIO.XMLStructure.AdminSingle
Imports TORTERIO.PM
Imports TORTERIO.PM.Runtime.ClientInterface
Imports System.Data.Common
Imports TORTERIO.BLL.Extensions

Partial Public Class FMAuftragsverwaltung

	''' <summary>
	''' Needs a row with at least ID, IsPos, Bereich, StatusNum and the parameter columns below. For
	''' a new order the returned ID is read after the insert. ignorePM suppresses only the
	''' non-position events; position orders still raise theirs when the parent's area asks for it.
	''' </summary>
	Protected Shared Function SaveAuftragInternal(ByVal ds As TORTERIO.XMLStructure.TORTERIODataSource, ByVal Auftrag As DataRow, ByVal UID As Integer, ByVal ignorePM As Boolean) As Integer

		Dim ins As String
		Dim AuftragID As Integer

		Dim newauftrag As Boolean = False

		' Only updates get a where parameter (ID), so the manager's PerformInsert and
		' PerformUpdate below share the same data parameters.
		Dim iupMan As New InsertUpateManager(ds, "ATV_Auftrag")
		' The stamps are written into the caller's row, and the chdat parameter later reads CHDAT
		' back from it, so the stored value and the row match.
		Auftrag("CHDAT") = Now
		Auftrag("CHUID") = UID
		' Auftragsnummer, cruid and crdat are added only for inserts, so an update never rewrites
		' the order number or the creation stamp. AuftragID stays 0 here until the insert has run.
		If Auftrag("ID") Is DBNull.Value Then
			newauftrag = True
			iupMan.AddDataParameter("Auftragsnummer", Auftrag("Auftragsnummer"))
			iupMan.AddDataParameter("cruid", UID)
			iupMan.AddDataParameter("crdat", System.DateTime.Now)
		Else
			iupMan.AddWhereParameter("ID", Auftrag("ID"))
			AuftragID = CInt(Auftrag("ID"))
		End If
		' Trimming is written back into the row, so the caller also sees the trimmed titles.
		If Not IsDBNull(Auftrag("Kurztitel")) Then Auftrag("Kurztitel") = Auftrag("Kurztitel").ToString.Trim
		If Not IsDBNull(Auftrag("Langtitel")) Then Auftrag("Langtitel") = Auftrag("Langtitel").ToString.Trim
		iupMan.AddDataParameter("Kurztitel", Auftrag("Kurztitel"))
		iupMan.AddDataParameter("Langtitel", Auftrag("Langtitel"))
		iupMan.AddDataParameter("Bemerkung", Auftrag("Bemerkung"))
		iupMan.AddDataParameter("Auftraggeber", Auftrag("Auftraggeber"))
		iupMan.AddDataParameter("Bearbeiter", Auftrag("Bearbeiter"))
		iupMan.AddDataParameter("Beginndatum", Auftrag("Beginndatum"))

		' Closing dates are handled only for non-position orders; for a position, Erledigungsdatum
		' is not among the parameters at all.
		If CBool(Auftrag("IsPos")) = False Then

			' Endedatum is set to now only when the status is a closed state, no end date exists
			' and the area setting SetEndDateOnClose is on. The same flag is then reused for
			' SetDateOnClose and Erledigungsdatum.
			Dim alteVerwPraxis As Boolean = Not IsDBNull(Auftrag("StatusNum")) AndAlso IsClosedState(ds, Auftrag("StatusNum")) AndAlso IsDBNull(Auftrag("Endedatum")) AndAlso GetBereichAssignSetting(ds, "SetEndDateOnClose", CInt(Auftrag("Bereich")))

			If alteVerwPraxis Then
				Auftrag("Endedatum") = Now
			End If

			alteVerwPraxis = Not IsDBNull(Auftrag("StatusNum")) AndAlso IsClosedState(ds, Auftrag("StatusNum")) AndAlso IsDBNull(Auftrag("Erledigungsdatum")) AndAlso GetBereichAssignSetting(ds, "SetDateOnClose", CInt(Auftrag("Bereich")))

            If alteVerwPraxis Then
                Auftrag("Erledigungsdatum") = Now
            End If
            ' A completion date whose time part is exactly midnight gets the current time of day
            ' added, e.g. a date entered without a time and saved at 14:30 is stored with 14:30.
            ' Only the parameter changes; the row keeps midnight.
            If (Not IsDBNull(Auftrag("Erledigungsdatum"))) AndAlso CDate(Auftrag("Erledigungsdatum")).TimeOfDay = TimeSpan.Zero Then
                iupMan.AddDataParameter("Erledigungsdatum", CDate(Auftrag("Erledigungsdatum")).Add(Now.TimeOfDay))
            Else
                iupMan.AddDataParameter("Erledigungsdatum", Auftrag("Erledigungsdatum"))
            End If
        End If

		iupMan.AddDataParameter("Endedatum", Auftrag("Endedatum"))


		iupMan.AddDataParameter("StatusNum", Auftrag("StatusNum"))
		iupMan.AddDataParameter("StatusBem", Auftrag("StatusBem"))


		iupMan.AddDataParameter("GenPfl", Auftrag("GenPfl"))
		iupMan.AddDataParameter("ParentID", Auftrag("ParentID"))
		iupMan.AddDataParameter("IsPos", Auftrag("IsPos"))
		iupMan.AddDataParameter("Kategorie", Auftrag("Kategorie"))
		iupMan.AddDataParameter("OKategorie", Auftrag("OKategorie"))
		iupMan.AddDataParameter("chuid", UID)
		iupMan.AddDataParameter("chdat", Auftrag("CHDAT"))

		iupMan.AddDataParameter("Dienststelle", Auftrag("Dienststelle"))
		iupMan.AddDataParameter("Kostenstelle", Auftrag("Kostenstelle"))
		iupMan.AddDataParameter("Standort", Auftrag("Standort"))
		iupMan.AddDataParameter("NummerIntern", Auftrag("NummerIntern"))
		iupMan.AddDataParameter("Genehmigungspflicht", Auftrag("Genehmigungspflicht"))
		iupMan.AddDataParameter("DION", Auftrag("DION"))
		iupMan.AddDataParameter("IAntrag", Auftrag("IAntrag"))
		iupMan.AddDataParameter("gendat", Auftrag("gendat"))
		iupMan.AddDataParameter("Antragnr", Auftrag("Antragnr"))
		iupMan.AddDataParameter("GenTyp", Auftrag("GenTyp"))
		iupMan.AddDataParameter("Firma", Auftrag("Firma"))
		iupMan.AddDataParameter("FirmaAnsprechId", Auftrag("FirmaAnsprechId"))
		iupMan.AddDataParameter("FirmaPostId", Auftrag("FirmaPostId"))
		iupMan.AddDataParameter("Prioritaet", Auftrag("Prioritaet"))
		iupMan.AddDataParameter("Bereich", Auftrag("Bereich"))
		iupMan.AddDataParameter("Wiedervorlagedatum", Auftrag("Wiedervorlagedatum"))
		iupMan.AddDataParameter("Anlage", Auftrag("Anlage"))
		iupMan.AddDataParameter("AddRooms", Auftrag("AddRooms"))
		iupMan.AddDataParameter("Schadensfeststeller", Auftrag("Schadensfeststeller"))
		iupMan.AddDataParameter("TechBemerkung", Auftrag("TechBemerkung"))
		' A null IsPrinted is stored as False.
		iupMan.AddDataParameter("IsPrinted", If(IsDBNull(Auftrag("IsPrinted")), False, Auftrag("IsPrinted")))
		iupMan.AddDataParameter("InterneVerrechnung", Auftrag("InterneVerrechnung"))
		iupMan.AddDataParameter("Ausfuehrende", Auftrag("Ausfuehrende"))
		iupMan.AddDataParameter("VergabeTyp", Auftrag("VergabeTyp"))
		iupMan.AddDataParameter("Projekt", Auftrag("Projekt"))
		iupMan.AddDataParameter("ZeitGesch", Auftrag("ZeitGesch"))
		iupMan.AddDataParameter("KostenGesch", Auftrag("KostenGesch"))
		iupMan.AddDataParameter("Anweisungen", Auftrag("Anweisungen"))
		iupMan.AddDataParameter("GewaehrEnde", Auftrag("GewaehrEnde"))
		iupMan.AddDataParameter("FolgeAuftrag", Auftrag("FolgeAuftrag"))
		iupMan.AddDataParameter("Organisationseinheit", Auftrag("Organisationseinheit"))
		iupMan.AddDataParameter("Vertragsleistung", Auftrag("Vertragsleistung"))
		iupMan.AddDataParameter("MaxVergabe", Auftrag("MaxVergabe"))
		iupMan.AddDataParameter("Meldedatum", Auftrag("Meldedatum"))
		iupMan.AddDataParameter("EditID", Auftrag("EditID"))
		iupMan.AddDataParameter("Zahlung", Auftrag("Zahlung"))
		iupMan.AddDataParameter("Reserven", Auftrag("Reserven"))
		iupMan.AddDataParameter("Aufwand", Auftrag("Aufwand"))
		iupMan.AddDataParameter("AnwaltGegner", Auftrag("AnwaltGegner"))
		iupMan.AddDataParameter("Erstgericht", Auftrag("Erstgericht"))
		iupMan.AddDataParameter("Klagsentscheidung", Auftrag("Klagsentscheidung"))
		iupMan.AddDataParameter("Berufungsgericht", Auftrag("Berufungsgericht"))
		iupMan.AddDataParameter("Entscheidungsbegruendung", Auftrag("Entscheidungsbegruendung"))
		iupMan.AddDataParameter("Geschaedigter", Auftrag("Geschaedigter"))
		iupMan.AddDataParameter("Schadensnummer", Auftrag("Schadensnummer"))
		iupMan.AddDataParameter("SonstKosten", Auftrag("SonstKosten"))
		iupMan.AddDataParameter("AnwaltNOE", Auftrag("AnwaltNOE"))
		iupMan.AddDataParameter("KlagsentscheidungBerufung", Auftrag("KlagsentscheidungBerufung"))
		iupMan.AddDataParameter("EntscheidungsbegruendungBerufung", Auftrag("EntscheidungsbegruendungBerufung"))
		iupMan.AddDataParameter("Schlagwoerter", Auftrag("Schlagwoerter"))
		iupMan.AddDataParameter("IsSentToExternal", Auftrag("IsSentToExternal"))
		iupMan.AddDataParameter("ErinnerungsdatumAusfuehrende", Auftrag("ErinnerungsdatumAusfuehrende"))

		' Stays 0 for new orders; 0 later means that no status-change event is raised.
		Dim oldStatusNum As Integer = 0

        If Not IsDBNull(Auftrag("ID")) Then oldStatusNum = GetOldStatusNum(ds, Auftrag("ID"))

        ' Each flag compares the stored column, with null mapped to '' by ISNULL, against the
        ' incoming value. The previous Ausfuehrende and Endedatum are returned for the change
        ' event. For a new order @id is 0, so no row is expected and the snapshot stays Nothing,
        ' which the later checks treat as changed.
        Dim query As String = "
			select convert(bit,case when ISNULL(Ausfuehrende,'') <> @ausf then 1 else 0 end) as Ausfuehrende_Changed,
			convert(bit, case When ISNULL(Beginndatum,'') <> @beginn then 1 else 0 end) as Beginndatum_Changed,
			convert(bit,case when ISNULL(Endedatum,'') <> @ende then 1 else 0 end) as Endedatum_Changed,
			convert(bit,case when ISNULL(ErinnerungsdatumAusfuehrende,'') <> @ErinnerungsdatumAusfuehrende then 1 else 0 end) as ErinnerungsdatumAusfuehrende_Changed,
			ausfuehrende as Ausfuehrende_Previous,
			endedatum as EndeDatum_Previous
			From ATV_Auftrag Where ID = @id
"
        Dim queryparameters As DbParameter() = {
            ds.GetNewParameter("@ausf", Auftrag("Ausfuehrende").ToString),
            ds.GetNewParameter("@beginn", Auftrag("Beginndatum")),
            ds.GetNewParameter("@ende", Auftrag("Endedatum")),
            ds.GetNewParameter("@id", AuftragID),
            ds.GetNewParameter("@ErinnerungsdatumAusfuehrende", Auftrag("ErinnerungsdatumAusfuehrende"))
        }

        Dim dt As DataTable = ds.RunQuery(query, queryparameters)

        Dim prevqueryresult As DataRow = Nothing
        If dt IsNot Nothing AndAlso dt.Rows.Count > 0 Then
            prevqueryresult = dt.Rows(0)
        End If

		' The new ID is taken as the highest ID in ATV_Auftrag after the insert.
		If newauftrag = True Then
			iupMan.PerformInsert()
			AuftragID = ds.GetValue("Select max(id) From atv_auftrag")
		Else
			iupMan.PerformUpdate()
		End If
		' An assignment row is written only when an _AssignedHID column exists, is non-empty, is
		' not MultiAssign and the order is not flagged IsSammelAuftrag.
		If Auftrag.Table.Columns.Contains("_AssignedHID") AndAlso Auftrag("_AssignedHID").ToString <> String.Empty AndAlso Auftrag("_AssignedHID") <> MultiAssign AndAlso (IsDBNull(Auftrag("IsSammelAuftrag")) OrElse Not Auftrag("IsSammelAuftrag")) Then
			' nicht unbedingt so sinnvoll ...
			' Schlage einfach die zusätzliche Spalte "IsSammelAuftrag" vor, welche beim Sammelauftragnehmer auf True gesetzt wird 
			' (Sammelauftrag = kein "richtiger" Auftrag aus Sicht der Durchführung, sondern ein Platzhalter für die Hierarchie, über den die Nebenaufträge erzeugt werden ...)
			ins = "Select ID From ATV_Auftrag_Zuw Where AuftragID = " & AuftragID & " And HID = @hid"
			Dim tbl As DataTable = ds.RunQuery(ins, New DbParameter() {ds.GetNewParameter("@hid", Auftrag("_AssignedHID").ToString)})
			' Nothing happens when a row with this AuftragID and HID already exists. Otherwise the
			' order gets a new row if it has none, or its existing rows for this AuftragID are
			' updated to the new HID, so the order does not collect further HID rows.
			If tbl Is Nothing OrElse tbl.Rows.Count = 0 Then
				ins = "SELECT MAX(ID) FROM ATV_Auftrag_Zuw WHERE AuftragID = " & AuftragID
				Dim wirknr As Object = ds.GetValue(ins)
				Dim zuwMan As New InsertUpateManager(ds, "ATV_Auftrag_Zuw")
				zuwMan.AddDataParameter("HID", Auftrag("_AssignedHID").ToString)
				If IsDBNull(wirknr) Then
					zuwMan.AddDataParameter("AuftragID", AuftragID)
					zuwMan.PerformInsert()
				Else
					zuwMan.AddWhereParameter("AuftragID", AuftragID)
					zuwMan.PerformUpdate()
				End If
			End If
		End If

		' Only new orders are passed to Assign. An HID takes precedence over RKV_ID, and with
		' neither the order is not assigned here.
		If newauftrag Then
			If (Auftrag.Table.Columns.Contains("_AssignedHID")) AndAlso (Auftrag("_AssignedHID").ToString <> String.Empty) Then
				Assign(ds, AuftragID, CStr(Auftrag("_AssignedHID")), "HID", "", "")
            ElseIf (Auftrag.Table.Columns.Contains("RKV_ID")) AndAlso (Auftrag("RKV_ID").ToString <> String.Empty) Then
                Assign(ds, AuftragID, CStr(Auftrag("RKV_ID")), "RKV_ID", "", "")
            End If
		End If


		' Effort values come from optional columns on the same row. Only present, non-null values
		' are copied, so columns that are all null write nothing.
		Dim aufwandcols() As String = {"Typ", "Wert", "EinheitID", "Tarif", "Kosten"}

		If aufwandcols.Any(Function(col) Auftrag.Table.Columns.Contains(col)) Then
			Dim iup As New InsertUpateManager(ds, "ATV_Aufwand")
			For Each col In aufwandcols
				If Auftrag.Table.Columns.Contains(col) Then
					Dim val As Object = Auftrag(col)
					If Not val Is Nothing AndAlso Not IsDBNull(val) Then
						iup.AddDataParameter(col, val)
					End If
				End If
			Next
			If iup.DataParameters.Count > 0 Then
				' Upsert keyed by AuftragID: update when an effort row exists, else insert with
				' AuftragID added as data.
				If AuftragHasAufwand(ds, AuftragID) Then
					iup.AddWhereParameter("AuftragID", AuftragID)
					iup.PerformUpdate()
				Else
					iup.AddDataParameter("AuftragID", AuftragID)
					iup.PerformInsert()
				End If
			End If

		End If


		' A position uses the parent's Bereich, so ParentID must name an existing order.
		' AuftragSaved is raised on the AuftragsverwaltungPos_ process only when the parent area's
		' PosPMSaved setting is on.
		If CBool(Auftrag("IsPos")) = True Then
			Dim PosPMSaved As Boolean = False
			Dim ParentRow As DataRowView = GetAuftragFromID(ds, CInt(Auftrag("ParentID")))
			PosPMSaved = GetBereichAssignSetting(ds, "PosPMSaved", CInt(ParentRow("Bereich")))
			If PosPMSaved = True Then
				Dim pmProcName As String = "AuftragsverwaltungPos_" & ParentRow("Bereich")
				PMClient.CreateEventAbortExsisting(ds, pmProcName, "AuftragSaved", AuftragID, , UID)
			End If
		Else
			' AuftragSaved is raised on every save. The events below depend on what changed.
			If Not ignorePM Then
				Dim pmProcName As String = "Auftragsverwaltung_" & Auftrag("Bereich")
                Dim beginn As System.Nullable(Of DateTime)
                Dim ende As System.Nullable(Of DateTime)

                Dim isClosedactive As Object = IsClosedState(ds, Auftrag("StatusNum"))

                If Not IsDBNull(Auftrag("Beginndatum")) Then
                    beginn = CDate(Auftrag("Beginndatum"))
                End If
                If Not IsDBNull(Auftrag("Endedatum")) Then
                    ende = CDate(Auftrag("Endedatum"))
                End If
                PMClient.CreateEventAbortExsisting(ds, pmProcName, "AuftragSaved", AuftragID, , UID)
                ' NewAuftrag fires for a new order or when the stored status 999 is left.
                ' oldStatusNum becomes -1, so the check at the status step also fires
                ' StatusChanged, e.g. old 999 and new 10 yields NewAuftrag and then StatusChanged.
                If newauftrag OrElse (oldStatusNum = 999 AndAlso Auftrag("StatusNum") <> 999) Then
					oldStatusNum = -1
                    Dim atrg As New Auftrag(AuftragID, Auftrag("Auftragsnummer").ToString, Auftrag("Kurztitel").ToString, Auftrag("Auftraggeber").ToString, Auftrag("Bearbeiter").ToString, beginn, ende, CInt(Auftrag("StatusNum")), Auftrag("Bemerkung").ToString)
                    PMClient.CreateEventAbortExsisting(ds, pmProcName, "NewAuftrag", AuftragID, atrg, UID)
                End If

                ' AusfuehrendeChanged needs an executing party, a begin and an end date, one of
                ' those three changed (or no snapshot), and a status that is not closed. If any of
                ' the three values is missing, the event is aborted instead. When all are present
                ' but unchanged, or the status is closed, this step does nothing. Exceptions here
                ' are swallowed so the remaining events still run.
                Try
                    If (Not Auftrag("Ausfuehrende").ToString = String.Empty) AndAlso beginn.HasValue AndAlso ende.HasValue _
                        AndAlso (prevqueryresult Is Nothing OrElse prevqueryresult("Ausfuehrende_Changed") OrElse prevqueryresult("Beginndatum_Changed") OrElse prevqueryresult("Endedatum_Changed")) _
                        AndAlso Not isClosedactive Then
                        Dim prevende As String
                        ' The previous end date is passed on as a string in the ToX14String
                        ' format.
                        prevende = FMCommon.CheckDBNull(Of Date?)(prevqueryresult("Endedatum_Previous")).ToX14String
                        Dim atrg As New Auftrag(AuftragID, Auftrag("Auftragsnummer").ToString, Auftrag("Kurztitel").ToString, Auftrag("Auftraggeber").ToString, Auftrag("Bearbeiter").ToString, beginn, ende, CInt(Auftrag("StatusNum")), Auftrag("Bemerkung").ToString) With {
                            .PreviousAusfuehrende = prevqueryresult("Ausfuehrende_Previous").ToString,
                            .PreviousEndeDatum = prevende
                        }

                        PMClient.CreateEventAbortExsisting(ds, pmProcName, "AusfuehrendeChanged", AuftragID, atrg, UID)
                    ElseIf (Auftrag("Ausfuehrende").ToString = String.Empty OrElse Not beginn.HasValue) OrElse Not ende.HasValue Then
                        PMClient.AbortEvent(ds, pmProcName, "AusfuehrendeChanged", AuftragID)
                    End If
                Catch ex As Exception

                End Try

                ' Raised only when the status differs from the stored one and oldStatusNum is not
                ' 0, which excludes rows whose stored status could not be read as nonzero.
                If oldStatusNum <> Auftrag("StatusNum") AndAlso oldStatusNum <> 0 Then
                    Dim atrg As New Auftrag(AuftragID, Auftrag("Auftragsnummer").ToString, Auftrag("Kurztitel").ToString, Auftrag("Auftraggeber").ToString, Auftrag("Bearbeiter").ToString, beginn, ende, CInt(Auftrag("StatusNum")), Auftrag("Bemerkung").ToString)
                    PMClient.CreateEventAbortExsisting(ds, pmProcName, "StatusChanged", AuftragID, atrg, UID)
                    ' Closing raises Closed and drops pending follow-up and executing-party
                    ' events. WiederDat lives under ProvidedName, not the area process. Reopening
                    ' aborts Closed.
                    If isClosedactive Then
                        PMClient.CreateEventAbortExsisting(ds, pmProcName, "Closed", AuftragID, atrg, UID)
                        PMClient.AbortEvent(ds, ProvidedName, "WiederDat", AuftragID)
                        PMClient.AbortEvent(ds, pmProcName, "AusfuehrendeChanged", AuftragID)

                    Else
                        PMClient.AbortEvent(ds, pmProcName, "Closed", AuftragID)
                    End If
				End If
				' A follow-up appointment needs both a date and a handler. A future date creates a
				' Termin sent to the handler's e-mail. A date that is not in the future leaves any
				' existing WiederDat event untouched, while a missing date or handler aborts it.
				If Not IsDBNull(Auftrag("Wiedervorlagedatum")) AndAlso Not IsDBNull(Auftrag("Bearbeiter")) Then
					Dim wv As Date
					wv = Auftrag("Wiedervorlagedatum")
					If wv > Now Then
						Dim t As New Termin("", "Datum der Wiedervorlage", ProvidedName, "WiederDat", AuftragID, Auftrag("Standort").ToString, FMCommon.ToX14DateNulled(wv)) With {
							.Beschreibung = "Datum der Wiedervorlage " & Auftrag("Auftragsnummer").ToString,
							.ErledigungsDT = FMCommon.ToX14DateNulled(wv),
							.Email1 = FMCommon.GetEmailFromPNR(ds, Auftrag("Bearbeiter"))
						}
						FMTerminLayer.HandleTerminEvent(ds, t, UID)
					End If
				Else
					PMClient.AbortEvent(ds, ProvidedName, "WiederDat", AuftragID)
				End If

				' Re-evaluated only when the reminder date or the executing party changed, or no
				' snapshot exists. With both set, ErinnerungAusfuehrende is raised; otherwise it
				' is aborted.
				If prevqueryresult Is Nothing OrElse CType(prevqueryresult("ErinnerungsdatumAusfuehrende_Changed"), Boolean) OrElse CType(prevqueryresult("Ausfuehrende_Changed"), Boolean) Then
					If FMCommon.IsSomething(Auftrag("Ausfuehrende")) AndAlso FMCommon.IsSomething(Auftrag("ErinnerungsdatumAusfuehrende")) Then
                        Dim atrg As New Auftrag(AuftragID, Auftrag("Auftragsnummer").ToString, Auftrag("Kurztitel").ToString, Auftrag("Auftraggeber").ToString, Auftrag("Bearbeiter").ToString, beginn, ende, CInt(Auftrag("StatusNum")), Auftrag("Bemerkung").ToString) With {
                                .Ausfuehrende = CStr(Auftrag("Ausfuehrende")),
                                .ErinnerungsdatumAusfuehrende = FMCommon.ToX14DateNulled(CDate(Auftrag("ErinnerungsdatumAusfuehrende")))
                            }
                        PMClient.CreateEventAbortExsisting(ds, pmProcName, "ErinnerungAusfuehrende", AuftragID, atrg, UID)
                    Else
						PMClient.AbortEvent(ds, pmProcName, "ErinnerungAusfuehrende", AuftragID)
					End If
                End If
            End If
		End If

        ' For updates this is the incoming ID; for inserts it is the ID read after PerformInsert.
        Return AuftragID

    End Function


End Class
