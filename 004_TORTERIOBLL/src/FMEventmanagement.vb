' Data access for event management: courses, their appointments with individual days and timed
' sessions, and the assignments of persons or companies to them, including waiting lists, prices
' and hotel rooms. Each shared routine takes the TORTERIODataSource as a parameter and either
' builds a SQL string and runs it, or writes rows through InsertUpateManager. Text values pass
' through SqlText, and lists through SqlList, before they go into SQL. Table names pass through
' SqlTableName. Many readers catch errors, log or show them via LogHandler and return Nothing,
' while several writers report failure by message box and return False. DeleteKursByAutoid and
' DeleteTerminByAutoid refuse to delete while assignment rows still point at the course or
' appointment, and remove day rows together with the appointments.
Imports TORTERIO.XMLStructure
Imports TORTERIO.PlugInLib
Imports System.Collections.Generic
Imports System.Globalization
Imports System.Text
Imports System.Windows.Forms

Public Class FMEventmanagement
    Dim m_ds As TORTERIODataSource
    ''' <summary>
    ''' Table names reused by the insert and update helpers. T_EVM_KURS_PNR_ZUW holds one row per
    ''' person or company assigned to a course, optionally tied to an appointment through terminid,
    ''' and is the table the assignment, waiting list and hotel routines below read and write.
    ''' </summary>
    Public Const Table_KURS_PNR_ZUW As String = "T_EVM_KURS_PNR_ZUW"
    Public Const Table_TeilnehmerINfo As String = "T_EVM_Teilnehmer_Info"
    Public Const Table_Session_Time As String = "T_EVM_SESSION_TIME"
    Public Const Table_Session As String = "T_EVM_SESSION"
    ''' <summary>
    ''' Parameter für Dokumentenkategorie
    ''' </summary>
    Public Const DOC_CAT As Integer = 1767
    ''' <summary>
    ''' Word item number of the course entry; AddDocCat pairs it with the word EVENTMANAGEMENT-KURS.
    ''' </summary>
    Public Const DOC_WID_ITEM As Integer = 10
    ''' <summary>
    ''' Parameter für Dokumentenkategorie Teilnehmer
    ''' </summary>
    Public Const DOC_CAT_Teilnehmer As Integer = 1767
    ''' <summary>
    ''' DOC_CAT_Teilnehmer carries the same category number as DOC_CAT, so the two document words
    ''' can only be told apart by their item numbers, 10 and 20.
    ''' </summary>
    Public Const DOC_WID_ITEM_Teilnehmer As Integer = 20

    ''' <summary>
    ''' Anlage von Dokumentenkategorie mit Wort
    ''' </summary>
    ''' <param name="ds"></param>
    ''' <param name="ProvidedName"></param>
    Public Shared Sub AddDocCat(ds As TORTERIODataSource, ProvidedName As String)
        FMDocuments.CreateCategory(ds, DOC_CAT, ProvidedName, "EVENTMANAGEMENT-KURS", ProvidedName)
        FMDocuments.CreateWord(ds, DOC_CAT, DOC_WID_ITEM, "EVENTMANAGEMENT-KURS")
        '2020-07-23 Dokumentenkategorie Teilnehmer hinzugefügt
        FMDocuments.CreateCategory(ds, DOC_CAT, ProvidedName, "EVENTMANAGEMENT-Teilnehmer", ProvidedName)
        ' Passes DOC_CAT rather than DOC_CAT_Teilnehmer. Both equal 1767, so the participant word
        ' is created under the same category number as the course word and differs only by item 20
        ' versus 10.
        FMDocuments.CreateWord(ds, DOC_CAT, DOC_WID_ITEM_Teilnehmer, "EVENTMANAGEMENT-Teilnehmer")
    End Sub

#Region "Kurse"
    ''' <summary>
    ''' Ermittelt eine Übersicht der Kurse
    ''' </summary>
    ''' <param name="ds"></param>
    ''' <returns>Datatable Kurserververzeichnis alle</returns>
    Public Shared Function GetKurseAlle(ds As TORTERIODataSource, KursAktiv As Boolean, Optional Oeffentlich As Boolean = False) As DataTable


        Try

            '2021-07-02 Um einen Kurs zu löschen muss man wissen ob es Zuweisungen auf einen seiner Termine gibt, deshalb wird
            ' auch die ID des Ausbildungs- bzw. Schulungsverzeichnisses benötigt 
            Dim strSQL As String = " select *,autoid as kursAutoid,'Dokumente hinzufügen' as dokumente from t_evm_kurse where 1=1" & vbNewLine
            ' KursAktiv False keeps only courses whose inaktiv is 0 or null. True applies no
            ' filter and also returns inactive courses.
            If KursAktiv = False Then
                strSQL = strSQL & " and (inaktiv =0 or inaktiv is null) " & vbNewLine
            End If
            ' Oeffentlich True narrows the result to public courses. False does not filter on
            ' IsOeffentlich at all, so public courses are included either way.
            If Oeffentlich = True Then
                strSQL = strSQL & " and IsOeffentlich = 1 " & vbNewLine
            End If
            ' Sorted by the sortierung column first, then by long name within equal sort values.
            strSQL = strSQL & " order by sortierung,langbez" & vbNewLine

            Dim dtb As DataTable = ds.RunQuery(strSQL)

            Return dtb
        Catch ex As Exception
            ' Errors are logged rather than shown, and the caller receives Nothing instead of an
            ' empty table, so callers must test for Nothing.
            LogHandler.LogError(GetType(FMEventmanagement), "Fehler beim Auslesen der Kurse" & ex.Message, ex)
            Return Nothing
        End Try

    End Function

#Region "Termine"
    ''' <summary>
    ''' Ermittelt die Termine zu einem Kurs
    ''' </summary>
    ''' <param name="ds"></param>
    ''' <param name="KursId"></param>
    ''' <param name="TerminInaktiv"></param>
    ''' <param name="pastMonths">Wird Übergeben um die Monate wie viele hinzurechnet werden sollen (negativ -> aktuelles Datum - x Monate). Default -1 = es wird dieser Parameter nicht berücksichtigt</param>
    ''' <param name="ascending">Wird True übergeben, wird aufsteigend sortiert (default = absteigend sortiert)</param>
    ''' <returns></returns>
    Public Shared Function GetTermineByKursID(ds As TORTERIODataSource, KursId As Integer, TerminInaktiv As Boolean,
                                              Optional pastMonths As Integer = -1, Optional ascending As Boolean = False,
                                              Optional Oeffentlich As Boolean = False) As DataTable

        Dim strSQL As String

        Try

            strSQL = " select * from t_evm_termin" & vbNewLine
            ' KursId 0 means all courses; the 1=1 placeholder keeps the following "and" filters
            ' valid.
            If KursId = 0 Then
                strSQL = strSQL & " where 1=1" & vbNewLine
            Else
                strSQL = strSQL & " where kursid=" & KursId & vbNewLine
            End If

            ' isnull maps a missing inaktiv to 0, so appointments with no flag count as active.
            If TerminInaktiv = False Then
                strSQL = strSQL & " and isnull(inaktiv,0) = 0" & vbNewLine
            End If

            ' Any pastMonths from 0 upward applies the filter. For pastMonths = 3 the clause reads
            ' TerminVon >= DATEADD(month,-3,getdate()), which keeps appointments that start at
            ' most three months ago or later. A value of 0 keeps only those starting from now on,
            ' and the default -1 skips the filter.
            If pastMonths > -1 Then
                strSQL = String.Concat(strSQL, " and TerminVon >= DATEADD(month,-", pastMonths.ToString, ",getdate())" & vbCrLf)
            End If

            If Oeffentlich = True Then
                strSQL = strSQL & " and IsOeffentlich = 1 " & vbNewLine
            End If
            ' ascending picks asc or desc on the start date, and terminbeschreibung breaks ties in
            ' ascending order.
            strSQL = String.Concat(strSQL, " order by terminvon ", If(ascending = True, "asc", "desc"), ",terminbeschreibung" & vbNewLine)

            Dim dtb As DataTable = ds.RunQuery(strSQL)


            Return dtb
        Catch ex As Exception

            ' Unlike GetKurseAlle, this error is shown to the user; execution then reaches the
            ' final Return Nothing.
            LogHandler.ShowError(GetType(FMEventmanagement), "Fehler beim Auslesen der Termine" & ex.Message, ex)

        End Try


        Return Nothing


    End Function
    ''' <summary>
    ''' Ermittelt den Termin vom kurs der als letzes Von-Datum hat
    ''' </summary>
    ''' <param name="ds"></param>
    ''' <param name="KursID"></param>
    ''' <returns></returns>
    Public Shared Function GetLastTerminByKursID(ds As TORTERIODataSource, KursID As Integer, oeffentlich As Boolean) As DataTable

        Dim strSQL As String

        ' top 1 combined with order by terminvon desc yields the appointment with the latest start
        ' date. There is no inactive filter, so an inactive appointment can be returned. There is
        ' no Try block either, so query errors reach the caller.
        strSQL = "select top 1 * from t_evm_termin" & vbNewLine
        ' KursID 0 searches across all courses.
        If KursID = 0 Then
            strSQL = strSQL & " where 1=1" & vbNewLine
        Else
            strSQL = strSQL & " where kursid=" & KursID & vbNewLine
        End If
        If oeffentlich = True Then
            strSQL = strSQL & " and IsOeffentlich = 1 " & vbNewLine
        End If
        strSQL = strSQL & " order by terminvon desc, terminbeschreibung" & vbNewLine

        Dim dtb As DataTable = ds.RunQuery(strSQL)

        Return dtb

    End Function
    ''' <summary>
    ''' Ermittelt die Termine zu einem Kurs inkl. seiner zugeordneten Tage
    ''' </summary>
    ''' <param name="ds"></param>
    ''' <param name="KursId"></param>
    ''' <param name="TerminInaktiv"></param>
    ''' <param name="pastMonths">Wird Übergeben um die Monate wie viele hinzurechnet werden sollen (negativ -> aktuelles Datum - x Monate). Default -1 = es wird dieser Parameter nicht berücksichtigt</param>
    ''' <returns></returns>
    Public Shared Function GetTermineByKursIDTage(ds As TORTERIODataSource, KursId As Integer, TerminInaktiv As Boolean, Optional pastMonths As Integer = -1) As DataTable

        Dim strSQL As String

        ' Day columns are renamed tage_AutoID and tage_Datum so they do not clash with the
        ' appointment's own AutoID. The left join yields one row per day, and an appointment
        ' without days still appears once with null day columns.
        strSQL = "select t.*, tt.AutoID tage_AutoID, tt.Datum tage_Datum from T_EVM_TERMIN t" & vbNewLine
        ' Days are matched on both KursID and TerminID, so a day row whose KursID differs from its
        ' appointment's is not joined.
        strSQL = strSQL & "left join T_EVM_TERMIN_TAGE tt on t.KursID = tt.KursID and	t.AutoID = tt.TerminID" & vbNewLine
        If KursId = 0 Then
            strSQL = strSQL & " where 1=1" & vbNewLine
        Else
            strSQL = strSQL & " where t.kursid=" & KursId & vbNewLine
        End If

        If TerminInaktiv = False Then
            strSQL = strSQL & " and isnull(t.inaktiv,0) = 0" & vbNewLine
        End If
        ' Here the test is > 0, unlike the > -1 in GetTermineByKursID, so pastMonths = 0 applies
        ' no date filter in this method.
        If pastMonths > 0 Then
            strSQL = String.Concat(strSQL, " and t.TerminVon >= DATEADD(month,-", pastMonths.ToString, ",getdate())" & vbCrLf)
        End If

        strSQL = strSQL & " order by t.terminvon desc,t.terminbeschreibung" & vbNewLine

        Dim dtb As DataTable = ds.RunQuery(strSQL)

        Return dtb

    End Function
    ''' <summary>
    ''' Ermittel die Termine zu einem Kurs inkl. Teilnehmerzahl
    ''' </summary>
    ''' <param name="ds"></param>
    ''' <param name="KursId"></param>
    ''' <param name="TerminAktiv"></param>
    ''' <returns></returns>
    Public Shared Function GetTermineByKursID_Cnt(ds As TORTERIODataSource, KursId As Integer, TerminAktiv As Boolean) As DataTable

        Try

            ' Ids and the maximum are converted to nvarchar, and TeilnehmerAdd and docUpload are
            ' constant text columns, so the table carries display strings rather than numbers.
            Dim strSQL As String = "select convert(nvarchar(max),kurs.grpid) as Grpid,kurs.kurzbez,convert(nvarchar(max),kurs.autoid) as autoidKurs,termin.*," &
                                    "convert(nvarchar(max),termin.autoid) as autoidTermin,'Teilnehmer hinzufügen' as TeilnehmerAdd," &
                                    "'Dokumente hinzufügen' as docUpload,convert(nvarchar(max),teilnehmermax) as teilnehmermaxAnzeige " & vbNewLine
            ' Each assignment counts 1 when firmenanzahl is null and its FirmenAnzahl otherwise,
            ' and only statuses Angemeldet and Teilnehmer count. For example, two person rows plus
            ' a company row with FirmenAnzahl 5 give CntTeilnehmer 7. With no matching rows, sum
            ' returns null, not 0.
            strSQL = strSQL & "      , convert(nvarchar(max),(select sum(case when firmenanzahl IS null then 1 else FirmenAnzahl end ) from t_evm_kurs_pnr_zuw zuw where zuw.terminid=termin.autoid and (statusid=" & EnumStatusSchulung.Angemeldet & " or statusid=" & EnumStatusSchulung.Teilnehmer & "))) as CntTeilnehmer " & vbCrLf
            ' CntAngemeldete applies the same weighting but counts only status Vormerkung.
            strSQL = strSQL & "      , convert(nvarchar(max),(select sum(case when firmenanzahl IS null then 1 else FirmenAnzahl end ) from t_evm_kurs_pnr_zuw zuw where zuw.terminid=termin.autoid and (statusid=" & EnumStatusSchulung.Vormerkung & "))) as CntAngemeldete " & vbCrLf
            ' cntFreie repeats the Angemeldet/Teilnehmer sum and subtracts it from teilnehmermax:
            ' with teilnehmermax 20 and the 7 above it is 13. When no such assignments exist,
            ' subtracting null gives null rather than teilnehmermax.
            strSQL = strSQL & ", convert(nvarchar(max),teilnehmermax-(select sum(case when firmenanzahl IS null then 1 else FirmenAnzahl end ) from t_evm_kurs_pnr_zuw zuw where zuw.terminid=termin.autoid and (statusid=" & EnumStatusSchulung.Angemeldet & " or statusid=" & EnumStatusSchulung.Teilnehmer & "))) as cntFreie" & vbCrLf
            ' Although the course is left joined, the where on kurs.autoid drops appointments
            ' without a matching course, so only this one course's appointments remain.
            strSQL = strSQL & " from t_evm_termin termin left join t_evm_kurse kurs on kurs.autoid=termin.kursid where kurs.autoid=" & KursId & vbCrLf

            ' TerminAktiv False hides inactive appointments; True returns all of them.
            If TerminAktiv = False Then
                strSQL = strSQL & " and (termin.inaktiv =0 or termin.inaktiv is null) " & vbNewLine
            End If
            strSQL = strSQL & "order by  termin.terminvon desc,termin.terminbeschreibung"

            Dim dtb As DataTable = ds.RunQuery(strSQL)

            Return dtb

        Catch ex As Exception
            LogHandler.ShowError(GetType(FMEventmanagement), "Fehler beim Auslesen der Termine" & ex.Message, ex)
            Return Nothing
        End Try

    End Function
    ''' <summary>
    ''' Ermittelt einen Kurs anhand der autoid
    ''' </summary>
    ''' <param name="ds"></param>
    ''' <param name="KursAutoId"></param>
    ''' <returns></returns>
    Public Shared Function GetKursByKursAutoid(ds As TORTERIODataSource, KursAutoId As Integer) As DataRow
        Try

            ' Only the first row is used. kursAutoID repeats autoid under the same alias
            ' GetKurseAlle provides, so either result can be read with the same column name.
            Dim strSQL As String = "select *,autoid as kursAutoID from t_evm_kurse where autoid=" & KursAutoId
            Dim dr As DataRow = ds.GetFirstRow(strSQL)

            Return dr

        Catch ex As Exception
            LogHandler.ShowError(GetType(FMEventmanagement), "Fehler beim Auslesen der Kurse" & ex.Message, ex)
            Return Nothing
        End Try

    End Function
    ''' <summary>
    ''' Ermittelt die Anzahl der freien Plätze
    ''' </summary>
    ''' <param name="ds"></param>
    ''' <param name="TerminAutoId"></param>
    ''' <returns></returns>
    Public Shared Function GetTerminCnts(ds As TORTERIODataSource, TerminAutoId As Integer) As DataRow
        Try
            Dim strSQL = ""
            ' Uses the same weighting as GetTermineByKursID_Cnt, but for a single appointment and
            ' without nvarchar conversion. CntTeilnehmer, CntAngemeldete and cntFreie therefore
            ' stay numeric, and they are null when no matching assignment exists.
            strSQL = strSQL & " select TeilnehmerMax," & vbCrLf
            strSQL = strSQL & " (select sum(case when firmenanzahl IS null then 1 else FirmenAnzahl end ) from t_evm_kurs_pnr_zuw zuw where zuw.terminid=termin.autoid and (statusid=" & EnumStatusSchulung.Angemeldet & " or statusid=" & EnumStatusSchulung.Teilnehmer & ")) as CntTeilnehmer " & vbCrLf
            strSQL = strSQL & " ,(select sum(case when firmenanzahl IS null then 1 else FirmenAnzahl end ) from t_evm_kurs_pnr_zuw zuw where zuw.terminid=termin.autoid and  (statusid=" & EnumStatusSchulung.Vormerkung & ")) as CntAngemeldete " & vbCrLf
            strSQL = strSQL & " ,teilnehmermax-(select sum(case when firmenanzahl IS null then 1 else FirmenAnzahl end ) from t_evm_kurs_pnr_zuw zuw where zuw.terminid=termin.autoid and  (statusid=" & EnumStatusSchulung.Angemeldet & " or statusid=" & EnumStatusSchulung.Teilnehmer & ")) as cntFreie" & vbCrLf
            strSQL = strSQL & " from t_evm_termin  termin" & vbCrLf
            strSQL = strSQL & " where termin.AutoID=" & TerminAutoId & vbNewLine


            Dim dr As DataRow = ds.GetFirstRow(strSQL)

            Return dr
        Catch ex As Exception
            LogHandler.ShowError(GetType(FMEventmanagement), "Fehler beim Auslesen der Termine(cnts)" & ex.Message, ex)
            Return Nothing
        End Try

    End Function
    ''' <summary>
    ''' Einfügen eines Kurses
    ''' </summary>
    ''' <param name="ds"></param>
    ''' <param name="KursKurz"></param>
    ''' <param name="KursLang"></param>
    Public Shared Function InsertKurs(ds As TORTERIODataSource, KursKurz As String, KursLang As String, Grp As String, KursID As String, ByRef KursAutoID As Integer, Aktiv As Boolean, kursVerantwortlicherPNR As String, Kurspreis As Double, Kursinhalt As String, Kategorien As String) As Boolean

        Try

            Dim IM As New InsertUpateManager(ds, "T_EVM_Kurse")
            ' grpid stores group and course id joined by a colon; Grp "X" and KursID "7" become
            ' "X:7".
            IM.AddDataParameter("grpid", Grp & ":" & KursID)
            IM.AddDataParameter("kurzbez", KursKurz)
            IM.AddDataParameter("langbez", KursLang)
            ' The Aktiv argument is written straight into column inaktiv, so True here marks the
            ' course inactive for the inaktiv filter in GetKurseAlle.
            IM.AddDataParameter("inaktiv", Aktiv)
            IM.AddDataParameter("kursVerantwortlicher", kursVerantwortlicherPNR)
            IM.AddDataParameter("preis", Kurspreis)
            ' chuid and chdat record the current plug-in user and the local time of the change.
            IM.AddDataParameter("chuid", PlugInManager.Instance.SecurityProvider.CurrentUser.ID)
            IM.AddDataParameter("chdat", Now)
            IM.AddDataParameter("Kursinhalt", Kursinhalt)
            IM.AddDataParameter("Kategorien", Kategorien)
            IM.PerformInsert()

            ' The new id is taken as the highest autoid in T_EVM_Kurse after the insert and handed
            ' back through the ByRef parameter.
            KursAutoID = FMCommon.GetMaxAutoIDFromTable(ds, "T_EVM_Kurse", "autoid")


            Return True

        Catch ex As Exception

            ' Failures are reported with a plain message box and False, and KursAutoID keeps
            ' whatever value it had.
            MsgBox("Fehler beim Einfügen des Kurses " & ex.Message)
            Return False
        End Try


    End Function
    ''' <summary>
    ''' Löscht einen Kurs anhand seiner autoid
    ''' </summary>
    ''' <param name="ds"></param>
    ''' <param name="KursAutoid"></param>
    ''' <returns></returns>
    Public Shared Function DeleteKursByAutoid(ds As TORTERIODataSource, KursAutoid As Integer) As Boolean

        Try

            ' Any assignment row for the course blocks deletion, with or without an appointment.
            Dim strSQL As String = "select pnr from  T_EVM_KURS_PNR_ZUW where kursid=" & KursAutoid
            Dim dtb As DataTable = ds.RunQuery(strSQL)

            If dtb.Rows.Count = 0 Then

                ' Appointments and their day rows are removed first, then the course row.
                ' DeleteTerminByKursID reports its own errors by message box.
                DeleteTerminByKursID(ds, KursAutoid)
                ' Wenn keine Personenzuweisungen vorhanden sind, kann der Kurs gelöscht werden
                strSQL = "delete from t_evm_kurse where autoid=" & KursAutoid
                ds.ExcecuteNonQuery(strSQL)
                Return True
            Else
                ' The informational message and False tell the caller that nothing was deleted.
                MsgBox("Es sind noch Personenzuweisungen vorhanden." & vbNewLine & "Keine Löschung möglich.", MsgBoxStyle.Information)
                Return False
            End If
        Catch ex As Exception

            MsgBox("Fehler beim Löschen des Kurses " & ex.Message)
            Return False
        End Try


    End Function
    ''' <summary>
    ''' Update eines Kurses
    ''' </summary>
    ''' <param name="ds"></param>
    ''' <param name="KursAutoid"></param>
    ''' <param name="Gruppe"></param>
    ''' <param name="KursID"></param>
    ''' <param name="Kurzbez"></param>
    ''' <param name="LangBez"></param>
    ''' <param name="UID"></param>
    ''' <returns></returns>
    Public Shared Function UpdateKursByKursAutoid(ds As TORTERIODataSource, KursAutoid As Integer, Gruppe As String, KursID As String, Kurzbez As String, LangBez As String, UID As Integer, Aktiv As Boolean, kursVerantwortlicherPNR As String, Kurspreis As Double, Kursinhalt As String, Kategorien As String) As Boolean

        Try


            Dim IM As New InsertUpateManager(ds, "T_EVM_KURSE")
            ' Uses the same column mapping as InsertKurs, including the colon-joined grpid and
            ' Aktiv written to inaktiv. The change user comes from the UID argument instead of the
            ' current plug-in user.
            IM.AddDataParameter("grpid", Gruppe & ":" & KursID)
            IM.AddDataParameter("kurzbez", Kurzbez)
            IM.AddDataParameter("langbez", LangBez)
            IM.AddDataParameter("chuid", UID)
            IM.AddDataParameter("chdat", Now)
            IM.AddDataParameter("inaktiv", Aktiv)
            IM.AddDataParameter("preis", Kurspreis)
            IM.AddDataParameter("Kursinhalt", Kursinhalt)
            IM.AddDataParameter("kursVerantwortlicher", kursVerantwortlicherPNR)
            IM.AddDataParameter("Kategorien", Kategorien)

            ' The update is limited to the row whose autoid matches KursAutoid.
            IM.AddWhereParameter("autoid", KursAutoid)
            IM.PerformUpdate()


            Return True
        Catch ex As Exception

            MsgBox("Fehler beim Speichern des Kurses " & ex.Message)
            Return False
        End Try

    End Function
#End Region


#Region "Termine"

    ''' <summary>
    ''' Einfügen eines Termines
    ''' </summary>
    ''' <param name="ds"></param>
    ''' <param name="KursId"></param>
    ''' <param name="TerminBeschreibung"></param>
    ''' <param name="von"></param>
    ''' <param name="bis"></param>
    ''' <param name="Dauer"></param>
    ''' <param name="TeilnehmerMin"></param>
    ''' <param name="TeilnehmerMax"></param>
    ''' <param name="Seminarort"></param>
    ''' <param name="Zeitangabe"></param>
    ''' <returns></returns>
    Public Shared Function InsertTermin(ds As TORTERIODataSource, KursId As Integer, TerminBeschreibung As String, Von As Date, Bis As Date,
                                        Dauer As Integer, TeilnehmerMin As Integer, TeilnehmerMax As Integer, Seminarort As String, Zeitangabe As String,
                                        ByRef TerminID As String, Aktiv As Boolean, Trainer As String, Terminpreis As Double, Anmerkung As String, Kurzbeschreibung As String,
                                        AddedDates As String) As Boolean

        Try

            Dim IM As New InsertUpateManager(ds, "T_EVM_Termin")
            ' As in InsertKurs, Aktiv is stored in inaktiv as given, and chuid and chdat take the
            ' current user and local time.
            IM.AddDataParameter("kursid", KursId)
            IM.AddDataParameter("terminbeschreibung", TerminBeschreibung)
            IM.AddDataParameter("terminvon", Von)
            IM.AddDataParameter("terminbis", Bis)
            IM.AddDataParameter("dauer", Dauer)
            IM.AddDataParameter("teilnehmerMin", TeilnehmerMin)
            IM.AddDataParameter("teilnehmermax", TeilnehmerMax)
            IM.AddDataParameter("zeitangabe", Zeitangabe)
            IM.AddDataParameter("seminarort", Seminarort)
            IM.AddDataParameter("Trainer", Trainer)
            IM.AddDataParameter("inaktiv", Aktiv)
            IM.AddDataParameter("terminpreis", Terminpreis)
            IM.AddDataParameter("chuid", PlugInManager.Instance.SecurityProvider.CurrentUser.ID)
            IM.AddDataParameter("chdat", Now)
            IM.AddDataParameter("Anmerkung", Anmerkung)
            IM.AddDataParameter("Kurzbeschreibung", Kurzbeschreibung)
            IM.AddDataParameter("AddedDates", AddedDates)
            IM.PerformInsert()

            ' TerminID is a ByRef String and receives the highest autoid in T_EVM_Termin after the
            ' insert, converted to text.
            TerminID = FMCommon.GetMaxAutoIDFromTable(ds, "T_EVM_Termin", "autoid")

            Return True

        Catch ex As Exception

            MsgBox("Fehler beim Einfügen eines Termins " & ex.Message)
            Return False
        End Try


    End Function
    ''' <summary>
    ''' Löscht einen Termin, wenn keine Personen diesem Termin zugewiesen sind
    ''' </summary>
    ''' <param name="ds"></param>
    ''' <param name="TerminAutoid"></param>
    ''' <returns></returns>
    Public Shared Function DeleteTerminByAutoid(ds As TORTERIODataSource, TerminAutoid As Integer) As Boolean

        Try
            ' Any assignment row for this appointment blocks deletion. Only when none exist are
            ' the appointment and then its day rows removed.
            Dim strSQL As String = "select * from T_EVM_KURS_PNR_ZUW where terminid=" & TerminAutoid
            Dim dtb As DataTable = ds.RunQuery(strSQL)
            If dtb.Rows.Count = 0 Then
                strSQL = "delete from t_evm_termin where autoid=" & TerminAutoid
                ds.ExcecuteNonQuery(strSQL)
                ' Day rows are matched only by terminid here, whereas DeleteTerminByKursID removes
                ' them by kursid.
                strSQL = "delete from T_EVM_TERMIN_TAGE where terminid=" & TerminAutoid
                ds.ExcecuteNonQuery(strSQL)
                Return True
            Else
                MsgBox("Löschen nicht möglich!" & vbNewLine & "Es sind noch Teilnehmer zugewiesen", MsgBoxStyle.Information)
                Return False
            End If

        Catch ex As Exception

            MsgBox("Fehler beim Löschen des Termins " & ex.Message)
            Return False
        End Try


    End Function
    ''' <summary>
    ''' Löscht die Zuweisung eines Termines
    ''' </summary>
    ''' <param name="ds"></param>
    ''' <param name="KursAutoid"></param>
    ''' <returns></returns>
    Public Shared Function DeleteTerminByKursID(ds As TORTERIODataSource, KursAutoid As Integer) As Boolean

        Try
            ' Removes every appointment of the course and all day rows with that kursid. It
            ' performs no assignment check itself; DeleteKursByAutoid makes that check before
            ' calling it.
            Dim strSQL As String = "delete from t_evm_termin where kursid=" & KursAutoid
            ds.ExcecuteNonQuery(strSQL)
            strSQL = "delete from T_EVM_TERMIN_TAGE where kursid=" & KursAutoid
            ds.ExcecuteNonQuery(strSQL)
            Return True
        Catch ex As Exception

            MsgBox("Fehler beim Löschen der Termine " & ex.Message)
            Return False
        End Try


    End Function
    ''' <summary>
    ''' Update eines Termines
    ''' </summary>
    ''' <param name="ds"></param>
    ''' <param name="TerminAutoid"></param>
    ''' <param name="Terminbeschreibung"></param>
    ''' <param name="TerminVon"></param>
    ''' <param name="TerminBis"></param>
    ''' <param name="Dauer"></param>
    ''' <param name="TeilnehmerMin"></param>
    ''' <param name="TeilnehmerMax"></param>
    ''' <param name="Zeitangabe"></param>
    ''' <param name="Seminarort"></param>
    ''' <param name="UID"></param>
    ''' <returns></returns>
    Public Shared Function UpdateTerminByTerminAutoid(ds As TORTERIODataSource, TerminAutoid As Integer, Terminbeschreibung As String, TerminVon As Date, TerminBis As Date,
                                                       Dauer As Integer, TeilnehmerMin As Integer, TeilnehmerMax As Integer, Zeitangabe As String, Seminarort As String, UID As Integer, Aktiv As Boolean, Trainer As String, Terminpreis As Double,
                                                       Anmerkung As String, Kurzbeschreibung As String, AddedDates As String) As Boolean

        Try

            Dim IM As New InsertUpateManager(ds, "T_EVM_Termin")
            ' Mirrors the mapping of InsertTermin with two differences: kursid is not written, so
            ' the appointment stays with its course, and chuid comes from the UID argument.
            IM.AddDataParameter("Terminbeschreibung", Terminbeschreibung)
            IM.AddDataParameter("TerminVon", TerminVon)
            IM.AddDataParameter("TerminBis", TerminBis)
            IM.AddDataParameter("Dauer", Dauer)
            IM.AddDataParameter("TeilnehmerMin", TeilnehmerMin)
            IM.AddDataParameter("TeilnehmerMax", TeilnehmerMax)
            IM.AddDataParameter("Zeitangabe", Zeitangabe)
            IM.AddDataParameter("Seminarort", Seminarort)
            IM.AddDataParameter("inaktiv", Aktiv)
            IM.AddDataParameter("Trainer", Trainer)
            IM.AddDataParameter("terminpreis", Terminpreis)
            IM.AddDataParameter("chuid", UID)
            IM.AddDataParameter("chdat", Now)
            IM.AddDataParameter("Anmerkung", Anmerkung)
            IM.AddDataParameter("Kurzbeschreibung", Kurzbeschreibung)
            IM.AddDataParameter("AddedDates", AddedDates)
            ' Only the row with this autoid is updated; its day rows in T_EVM_TERMIN_TAGE are left
            ' as they are.
            IM.AddWhereParameter("autoid", TerminAutoid)
            IM.PerformUpdate()


            Return True
        Catch ex As Exception

            MsgBox("Fehler beim Speichern des Kurses " & ex.Message)
            Return False
        End Try

    End Function
    ''' <summary>
    ''' Ermitteln eines Termines
    ''' </summary>
    ''' <param name="ds"></param>
    ''' <param name="TerminAutoId"></param>
    ''' <returns></returns>
    Public Shared Function GetTerminByTerminAutoid(ds As TORTERIODataSource, TerminAutoId As Integer) As DataRow
        Try

            Dim strSQL As String = ""
            ' The left join keeps the appointment when its course is missing, in which case
            ' kurspreis, KursKurzbezeichnung, AutoidKurs and KursLangbezeichnung are null.
            ' CopyTermin reads its source values from this row.
            strSQL = strSQL & "select termin.*,kurs.Preis as kurspreis,kurs.kurzbez as KursKurzbezeichnung,kurs.autoid as AutoidKurs,kurs.langbez as KursLangbezeichnung " & vbCrLf
            strSQL = strSQL & "from t_evm_termin termin" & vbCrLf
            strSQL = strSQL & "left join T_EVM_KURSE kurs on termin.KursID = kurs.AutoID" & vbCrLf
            strSQL = strSQL & " where termin.autoid =" & TerminAutoId & vbNewLine

            Dim dr As DataRow = ds.GetFirstRow(strSQL)

            Return dr

        Catch ex As Exception
            LogHandler.ShowError(GetType(FMEventmanagement), "Fehler beim Auslesen der Termine" & ex.Message, ex)
            Return Nothing
        End Try

    End Function


    ''' <summary>
    ''' Kopieren eines Termins
    ''' TerminNewID kann als Parameter übergeben werden oder muss vorher auf 0 stehen
    ''' </summary>
    ''' <param name="ds"></param>
    ''' <param name="TerminAutoId"></param>
    ''' <param name="TerminNewID"></param>
    ''' <returns>Funktionsrückgabe mit true hat immer die neue Terminid</returns>
    Public Shared Function CopyTermin(ds As TORTERIODataSource, TerminAutoId As Integer, ByRef TerminNewID As Integer) As Boolean

        Try

            ' If the row cannot be read, accessing its items throws and the Catch below returns
            ' False.
            Dim dr As DataRow = GetTerminByTerminAutoid(ds, TerminAutoId)

            ' A null terminpreis becomes 0 before the insert. The text columns pass through
            ' ToString, so nulls there turn into empty strings.
            Dim terminpreis As Double = 0
            If IsDBNull(dr.Item("terminpreis")) = False Then
                terminpreis = CDbl(dr.Item("terminpreis"))
            End If

            ' The copy keeps the dates and capacity, gets " Kopie" appended to its description,
            ' and is stored with inaktiv False. TerminNewID is an Integer passed to the ByRef
            ' String parameter of InsertTermin, so the new id is converted back into it on return.
            Dim ask As Boolean = InsertTermin(ds, dr.Item("kursid"), dr.Item("terminbeschreibung").ToString & " Kopie",
                                              dr.Item("terminvon"),
                                              dr.Item("terminbis"),
                                              dr.Item("dauer"),
                                              dr.Item("teilnehmermin"),
                                              dr.Item("teilnehmermax"),
                                              CStr(dr.Item("seminarort").ToString),
                                              dr.Item("zeitangabe"),
                                              TerminNewID,
                                              False,
                                              dr.Item("trainer").ToString,
                                              terminpreis,
                                              dr.Item("Anmerkung").ToString,
                                              dr.Item("Kurzbeschreibung").ToString,
                                              dr.Item("AddedDates").ToString)

            ' Only after a successful insert are the source appointment's day rows copied one by
            ' one onto the new id. If the insert fails, the function reaches its end without
            ' Return and yields False.
            If ask = True Then

                Dim dtb As DataTable = GetDatumTerminZuw(ds, dr.Item("kursid"), TerminAutoId)

                For Each row As DataRow In dtb.Rows

                    InsertDatumTermin(ds, dr.Item("kursid"), TerminNewID, row.Item("datum"))

                Next

                Return True
            End If

        Catch ex As Exception
            LogHandler.ShowError(GetType(FMEventmanagement), "Fehler beim Auslesen der Termine" & ex.Message, ex)
            Return False
        End Try

    End Function

    ''' <summary>
    ''' Reads the AddedDates text of one appointment and returns it as stored; a database null
    ''' becomes an empty string.
    ''' </summary>
    Public Shared Function GetAddedDatesToTermin(ds As TORTERIODataSource, terminautoid As Integer) As String

        Dim strSQL As String = "Select AddedDates from T_EVM_TERMIN where AutoID = " & terminautoid

        Dim value As Object = ds.GetValue(strSQL)

        If IsDBNull(value) Then
            Return ""
        Else
            Return value.ToString
        End If

    End Function

#End Region


#End Region

#Region "Zuweisungen"
    ''' <summary>
    ''' Ermitteln aller Teilnehmer zu einem Termin
    ''' </summary>
    ''' <param name="ds"></param>
    ''' <param name="TerminAutoID"></param>
    ''' <returns></returns>
    Public Shared Function GetTeilnehmerAlle(ds As TORTERIODataSource, TerminAutoID As Integer, Optional StatusID As Integer = 0) As DataTable


        Try
            Dim strSQL = ""
            ' ident shows the trimmed person IDENT or, for rows without a person, "Firma: " plus
            ' the company name. identMitAnzahl adds the company's FirmenAnzahl in brackets. The
            ' person join only takes rows with DVERNR=1.
            strSQL = strSQL & "select zuw.*,isnull(rtrim(pers.IDENT),'Firma: ' + firma.Firma) as ident,isnull(rtrim(pers.IDENT),'Firma: ' + firma.Firma+ ' (Anzahl:'+ convert(nvarchar,zuw.FirmenAnzahl) +')') as identMitAnzahl,zuw.autoid as autoidzuw,pers.dstnrzk,zuw.firmenanzahl,'Teilnehmer hinzufügen' as TeilnehmerAdd " & vbCrLf
            strSQL = strSQL & ",statusbez,'Dokumente hinzufügen' as Dokumente,'Dokumente hinzufügen(Termin+PNR/FirmenID)' as DokumenteMitTerminID,pers.AKGRK + ' ' + pers.atitl as Titel,AKGR2K as Titel2,'Personendetails' as Details" & vbCrLf
            strSQL = strSQL & ",ter.TerminPreis,ter.AddedDates,kurs.Preis as kurspreis,firmaRechnung.Firma as Rechnungsfirma,firmaRechnung.Adresse Rechnungsadresse,firmaRechnung.PLZ,firmaRechnung.Ort,kurs.Kursinhalt,firmaRechnung.uidnummer" & vbCrLf
            ' preis falls back step by step: the assignment's personenpreis, else the
            ' appointment's terminpreis, else the course's preis, else 0. With personenpreis and
            ' terminpreis null and a course price of 250, the column shows 250.
            strSQL = strSQL & ",case when zuw.personenpreis is null " & vbCrLf
            strSQL = strSQL & "	then" & vbCrLf
            strSQL = strSQL & "		case when ter.terminpreis is null" & vbCrLf
            strSQL = strSQL & "		then" & vbCrLf
            strSQL = strSQL & "			case when kurs.preis is null" & vbCrLf
            strSQL = strSQL & "			then	" & vbCrLf
            strSQL = strSQL & "				0" & vbCrLf
            strSQL = strSQL & "			else" & vbCrLf
            strSQL = strSQL & "				kurs.preis" & vbCrLf
            strSQL = strSQL & "			end" & vbCrLf
            strSQL = strSQL & "		else" & vbCrLf
            strSQL = strSQL & "		ter.terminpreis" & vbCrLf
            strSQL = strSQL & "		end" & vbCrLf
            strSQL = strSQL & "	else" & vbCrLf
            strSQL = strSQL & "	zuw.personenpreis" & vbCrLf
            strSQL = strSQL & "	end as preis" & vbCrLf
            ' Begleitpersonen and HotelBegleitung turn the semicolon-separated PNR fields into
            ' names via dbo.PnrsToNames, and RabattEinheit joins discount and unit with a space.
            strSQL = strSQL & ",isnull(rechnungGesendet,0),pers.VNAM,pers.FNAM,pers.AKGRK,kurs.kurzbez as Kurskurz,ter.isoeffentlich, dbo.PnrsToNames(zuw.BegleitpersonPNR,';','','') as Begleitpersonen, CONCAT(Rabatt, ' ', Einheit) as RabattEinheit," & vbCrLf
            strSQL = strSQL & "dbo.PnrsToNames(zuw.HotelBegleitungPNR, ';','','') as HotelBegleitung, lieg.Wirtschaftskoerper as Unterkunft" & vbCrLf
            strSQL = strSQL & "from t_evm_kurs_pnr_zuw zuw" & vbCrLf
            strSQL = strSQL & "left join t_fms_person pers on zuw.pnr = Pers.pnr and DVERNR=1" & vbCrLf
            strSQL = strSQL & "left join T_FIRMENVERWALTUNG firma on firma.AutoId = zuw.FirmenID" & vbCrLf
            strSQL = strSQL & "left join t_evm_status on zuw.statusid = t_evm_status.autoid" & vbCrLf
            strSQL = strSQL & "left join t_evm_termin ter on ter.AutoID = zuw.TerminID" & vbCrLf
            strSQL = strSQL & "left join T_EVM_KURSe kurs on kurs.AutoID = zuw.kursid" & vbCrLf
            strSQL = strSQL & "left join T_LIEGENSCHAFT lieg on zuw.LiegId_Hotel = lieg.LIEGID" & vbCrLf
            strSQL = strSQL & "left join T_FIRMENVERWALTUNG firmaRechnung on firmaRechnung.AutoId = zuw.firmenidRechnung" & vbCrLf
            ' Only assignments of this appointment are returned, so waiting list rows with a null
            ' terminid are never included.
            strSQL = strSQL & "where terminid=" & TerminAutoID & vbNewLine

            ' StatusID 0, the default, returns every status.
            If StatusID <> 0 Then
                strSQL = strSQL & "and zuw.statusid=" & StatusID
            End If
            ' Newest receipt date first.
            strSQL = strSQL & "order by zuw.eingangsdatum desc"

            Dim dtb As DataTable = ds.RunQuery(strSQL)

            Return dtb
        Catch ex As Exception
            LogHandler.ShowError(GetType(FMEventmanagement), "Fehler beim Auslesen der Termine" & ex.Message, ex)
            Return Nothing
        End Try

    End Function

    ''' <summary>
    ''' Ermittelt die Personen für die Teilnehmerliste
    ''' </summary>
    ''' <param name="ds"></param>
    ''' <param name="TerminAutoID"></param>
    ''' <param name="pnr">Koma-separierte Liste von PNRs</param>
    ''' <returns></returns>
    Public Shared Function GetTeilnehmerFromSession(ds As TORTERIODataSource, TerminAutoID As Integer, pnr As String) As DataTable

        ' Returns one name row per assignment of the appointment whose PNR appears in the list.
        ' The list passes through SqlList, so text PNRs must be quoted as in 'a','b', and an
        ' unquoted non-numeric entry raises ArgumentException.
        Dim strSQL As String = "Select dbo.PnrsToNames(zuw.pnr, ';','','') as [Name] from T_EVM_KURS_PNR_ZUW zuw" & vbNewLine
        strSQL = strSQL & "where zuw.TerminID = " & TerminAutoID & " and zuw.PNR in (" & SqlList(pnr) & ")"

        Dim dtb As DataTable = ds.RunQuery(strSQL)

        Return dtb

    End Function
    ''' <summary>
    '''  Ermitteln aller Personen, die sich für Schulungen bereits angemeldet haben
    ''' </summary>
    ''' <param name="ds"></param>
    ''' <param name="StatusID"></param>
    ''' <returns></returns>
    Public Shared Function GetPersUebersichtAlle(ds As TORTERIODataSource, GroupLevel As Integer, Optional StatusID As Integer = 0) As DataTable

        Try
            ' distinct collapses a person assigned to several courses into one row, as long as all
            ' selected columns agree.
            Dim strSQL As String = "select distinct rtrim(ident) as ident,zuw.pnr,'Personendetails' as details,dstnrzk,rtrim(orgbez) as orgbez " & vbCrLf
            strSQL = strSQL & ",'Dokumente hinzufügen' as Dokumente" & vbCrLf
            ' From group level 500 the course owner column is added. Because it is part of the
            ' distinct, a person then appears once per different Kursverantwortlicher value.
            If GroupLevel >= 500 Then
                strSQL = strSQL & ",kurs.Kursverantwortlicher"
            End If
            strSQL = strSQL & " from T_EVM_KURS_PNR_ZUW zuw" & vbNewLine
            strSQL = strSQL & "left join t_fms_person pers on pers.pnr=zuw.pnr and dvernr=1" & vbNewLine
            strSQL = strSQL & "left join T_EVM_KURSE kurs on kurs.AutoID = zuw.KursID" & vbNewLine
            ' A StatusID of 0 lists people with any status.
            If StatusID <> 0 Then
                strSQL = strSQL & " where zuw.statusid=" & StatusID & vbNewLine
            End If
            strSQL = strSQL & "order by ident"
            Dim dtb As DataTable = ds.RunQuery(strSQL)

            Return dtb
        Catch ex As Exception
            LogHandler.ShowError(GetType(FMEventmanagement), "Fehler beim Auslesen der Personen" & ex.Message, ex)
            Return Nothing
        End Try

    End Function
    Public Shared Function GetPersInfoByPNR(ds As TORTERIODataSource, pnr As String) As DataTable


        Try

            Dim strSQL = ""
            ' Lists every assignment of one person with course, status and appointment text. The
            ' left joins keep waiting list rows whose terminid is null, with empty appointment
            ' columns.
            strSQL = strSQL & "select kurs.GrpID,kurs.Kurzbez,kurs.Langbez,Statusbez,termin.Terminbeschreibung,termin.Trainer" & vbNewLine
            strSQL = strSQL & ",kurs.AutoID as kursAutoid,termin.AutoID as terminAutoid,zuw.Autoid as zuwAutoid," & vbNewLine
            ' Dates come twice: as dd.mm.yyyy text (style 104) for display, and raw as
            ' TerminVonSort and TerminBisSort. The raw columns sort chronologically, whereas the
            ' text form would sort by day first.
            strSQL = strSQL & "convert(nvarchar,terminvon,104) as terminvon,convert(nvarchar,terminbis,104) as terminbis,terminVon as TerminVonSort,TerminBis as TerminBisSort" & vbNewLine
            strSQL = strSQL & "from T_EVM_KURS_PNR_ZUW zuw" & vbNewLine
            strSQL = strSQL & "left join T_EVM_KURSE kurs on zuw.KursID = kurs.AutoID" & vbNewLine
            strSQL = strSQL & "left join T_EVM_TERMIN termin on zuw.TerminID = termin.AutoID" & vbNewLine
            strSQL = strSQL & "left join T_EVM_STATUS on zuw.StatusID = T_EVM_STATUS.Autoid" & vbNewLine
            strSQL = strSQL & "where PNR='" & SqlText(pnr) & "'" & vbNewLine
            strSQL = strSQL & "order by grpid,kurs.langbez,terminbeschreibung "

            Dim dtb As DataTable = ds.RunQuery(strSQL)

            Return dtb
        Catch ex As Exception
            LogHandler.ShowError(GetType(FMEventmanagement), "Fehler beim Auslesen der Daten" & ex.Message, ex)
            Return Nothing
        End Try


    End Function
    ''' <summary>
    ''' Ermitteln aller Personen die sich für Schulungen angemeldet haben, aber keinen Termin zugewiesen haben
    ''' </summary>
    ''' <param name="ds"></param>
    ''' <returns></returns>
    Public Shared Function GetWartelisteAlle(ds As TORTERIODataSource, StatusID As Integer) As DataTable

        Try

            ' One row per distinct person and course on the waiting list, with the login name from
            ' ixuser and ausdat. cnt counts that person's Vormerkung rows in the same course.
            Dim strSQL = "select distinct rtrim(ident) as ident,zuw.pnr ,pers.dstnrzk,rtrim(pers.orgbez) as orgbez,kurs.langbez as kurslang,kurs.kurzbez as kurskurz,kurs.autoid as kursid, " & vbCrLf
            strSQL = strSQL & "ixuser.[user],t_evm_status.statusbez,pers.ausdat," & vbCrLf
            strSQL = strSQL & "(select count(PNR) from T_EVM_KURS_PNR_ZUW zuw2 where zuw2.PNR = zuw.PNR and zuw.KursID=zuw2.KursID and  StatusID=" & EnumStatusSchulung.Vormerkung & " ) as cnt" & vbCrLf
            strSQL = strSQL & " from T_EVM_KURS_PNR_ZUW zuw" & vbCrLf
            strSQL = strSQL & "left join t_fms_person pers on pers.pnr=zuw.pnr and dvernr=1" & vbCrLf
            strSQL = strSQL & "left join T_EVM_KURSE kurs on kurs.AutoID = zuw.KursID" & vbCrLf
            strSQL = strSQL & "left join ixuser on zuw.pnr=ixuser.pnr" & vbCrLf
            strSQL = strSQL & "left join t_evm_status on t_evm_status.autoid= zuw.statusid" & vbCrLf
            ' Both waiting list statuses qualify, and the subquery below drops any person who
            ' already has a Vormerkung row in that course, so cnt is 0 on every returned row.
            strSQL = strSQL & " where (zuw.statusid=" & EnumStatusSchulung.Warteliste & " or zuw.statusid=" & EnumStatusSchulung.WartelisteDirekt & ")" & vbCrLf
            strSQL = strSQL & " and (select count(PNR) from T_EVM_KURS_PNR_ZUW zuw2 where zuw2.PNR = zuw.PNR and zuw.KursID=zuw2.KursID and  StatusID=" & EnumStatusSchulung.Vormerkung & "  ) = 0"
            strSQL = strSQL & "order by kurs.kurzbez"


            Dim dtb As DataTable = ds.RunQuery(strSQL)

            Return dtb
        Catch ex As Exception
            LogHandler.ShowError(GetType(FMEventmanagement), "Fehler beim Auslesen der Warteliste" & ex.Message, ex)
            Return Nothing
        End Try

    End Function
    ''' <summary>
    ''' Einfügen einer Zuweisung
    ''' </summary>
    ''' <param name="ds"></param>
    ''' <returns></returns>
    Public Shared Function InsertTeilnehmerZuTermin(ds As TORTERIODataSource, dgPers As DataGridView, KursID As Integer, TerminID As Integer, VonWarteliste As Boolean, GleichAufWartelisteSetzen As Boolean) As Boolean

        Try

            Dim strMsg As String = "Foldende Personen sind diesem Termin bereits zugewiesen:"
            Dim HinweisMsg As Boolean = False
            Dim OKMsg As Boolean = False
            Dim ImFastigste As Boolean = False
            ' Walks the grid and handles only rows whose colCHK cell is True. colPNR supplies the
            ' person, and colident the display name for the duplicate notice.
            For Each row As DataGridViewRow In dgPers.Rows

                If row.Cells("colCHK").Value = True Then

                    Dim strSQL As String = ""
                    strSQL = "select * from T_EVM_KURS_PNR_ZUW " & vbNewLine
                    ' A person already assigned to this exact course and appointment is not
                    ' inserted again; the person is collected into the notice text instead.
                    strSQL = strSQL & "where KursID = " & KursID & " And TerminID = " & TerminID & " and pnr='" & SqlText(row.Cells("colPNR").Value) & "'"

                    Dim dtb As DataTable = ds.RunQuery(strSQL)

                    If dtb.Rows.Count = 0 Then

                        Dim IM As New InsertUpateManager(ds, Table_KURS_PNR_ZUW)
                        IM.AddDataParameter("KursID", KursID)
                        IM.AddDataParameter("terminid", TerminID)

                        IM.AddDataParameter("pnr", row.Cells("colPNR").Value)
                        ' GleichAufWartelisteSetzen True stores status WartelisteDirekt, otherwise
                        ' Angemeldet. In both cases terminid is set, so unlike InsertZuwdaten the
                        ' row stays tied to the appointment.
                        If GleichAufWartelisteSetzen = True Then
                            IM.AddDataParameter("statusId", EnumStatusSchulung.WartelisteDirekt)
                        Else
                            IM.AddDataParameter("statusId", EnumStatusSchulung.Angemeldet)
                        End If

                        ' New assignments start with Mailbestaetigung and BilduTonmittschnitt set
                        ' to True.
                        IM.AddDataParameter("Mailbestaetigung", True)
                        IM.AddDataParameter("BilduTonmittschnitt", True)
                        IM.AddDataParameter("chuid", PlugInManager.Instance.SecurityProvider.CurrentUser.ID)
                        IM.AddDataParameter("chdat", Now)
                        IM.PerformInsert()
                        OKMsg = True
                    Else
                        strMsg = strMsg & vbLf & row.Cells("colident").Value & " (" & row.Cells("colpnr").Value & ")"
                        HinweisMsg = True
                    End If

                End If

            Next

            ' Duplicates are reported once after the loop, so a single message lists all of them.
            If HinweisMsg = True Then
                MsgBox(strMsg, MsgBoxStyle.Information)
            End If

            ' True only when at least one row was inserted; a run with nothing checked, or with
            ' only duplicates, returns False.
            Return OKMsg

        Catch ex As Exception
            LogHandler.ShowError(GetType(FMEventmanagement), "Fehler beim Einfügen einer Zuweisung " & ex.Message, ex)
            Return False
        End Try

    End Function
    ''' <summary>
    ''' Einfügen einer Firmenzuweisung
    ''' </summary>
    ''' <param name="ds"></param>
    ''' <param name="dgFirma"></param>
    ''' <param name="KursID"></param>
    ''' <param name="TerminID"></param>
    ''' <param name="AnzahlPers"></param>
    ''' <returns></returns>
    Public Shared Function InsertFirmaZuTermin(ds As TORTERIODataSource, dgFirma As DataGridView, KursID As Integer, TerminID As Integer, AnzahlPers As Integer) As Boolean

        Try


            For Each row As DataGridViewRow In dgFirma.Rows

                ' Each checked company gets a new row with firmenanzahl = AnzahlPers and the fixed
                ' status 5, without a duplicate check. When that status is among those counted,
                ' the row weighs AnzahlPers instead of 1 in the sums of GetTerminCnts.
                If row.Cells("colCHK").Value = True Then


                    Dim IM As New InsertUpateManager(ds, Table_KURS_PNR_ZUW)
                    IM.AddDataParameter("KursID", KursID)
                    IM.AddDataParameter("terminid", TerminID)
                    IM.AddDataParameter("firmenid", row.Cells("colfirmenId").Value)
                    IM.AddDataParameter("firmenanzahl", AnzahlPers)
                    IM.AddDataParameter("statusid", 5)
                    IM.AddDataParameter("chuid", PlugInManager.Instance.SecurityProvider.CurrentUser.ID)
                    IM.AddDataParameter("chdat", Now)
                    IM.PerformInsert()

                End If

            Next


            ' Returns True even when no row was checked.
            Return True

        Catch ex As Exception
            LogHandler.ShowError(GetType(FMEventmanagement), "Fehler beim Einfügen einer Zuweisung " & ex.Message, ex)
            Return False
        End Try

    End Function
    ''' <summary>
    ''' Löschen einer Zuweisung anhand eines zuwAutoid
    ''' </summary>
    ''' <param name="ds"></param>
    ''' <param name="zuwAutoid"></param>
    ''' <returns></returns>
    Public Shared Function DeletePnrFirmaZuw(ds As TORTERIODataSource, zuwAutoid As Integer) As Boolean

        Try

            ' Removes one assignment by its id, whether a person or company row, without checking
            ' its status or appointment.
            Dim strSQL As String = "delete from T_EVM_KURS_PNR_ZUW where autoid=" & zuwAutoid

            ds.ExcecuteNonQuery(strSQL)

            Return True
        Catch ex As Exception
            LogHandler.ShowError(GetType(FMEventmanagement), "Fehler beim Löschen der Zuweisung " & ex.Message, ex)
            Return False
        End Try


    End Function
    ''' <summary>
    ''' Update einer Zuweisung
    ''' </summary>
    ''' <param name="ds"></param>
    ''' <param name="dr">zuwAutoid</param>
    ''' <returns></returns>
    Public Shared Function UpdateZuwByZuwAutoID(ds As TORTERIODataSource, dr As DataRow) As Boolean

        Try

            Dim IM As New InsertUpateManager(ds, "t_evm_kurs_pnr_zuw")
            ' dr is read by the column names GetTeilnehmerAlle produces: preis is its computed
            ' fallback price and autoidzuw the assignment id. Writing preis to personenpreis fixes
            ' that price on the row, so an inherited course price of 250 becomes a stored
            ' personenpreis of 250.
            IM.AddDataParameter("statusid", dr.Item("statusid"))
            IM.AddDataParameter("az", dr.Item("az"))
            IM.AddDataParameter("personenpreis", dr.Item("preis"))
            ' Moving to Warteliste detaches the row from its appointment by setting terminid to
            ' null.
            If dr.Item("statusid") = EnumStatusSchulung.Warteliste Then
                IM.AddDataParameter("terminid", DBNull.Value)
            End If
            ' A null eingangsdatum in dr leaves the stored date unchanged rather than clearing it.
            If IsDBNull(dr.Item("eingangsdatum")) = False Then
                IM.AddDataParameter("eingangsdatum", CDate(dr.Item("eingangsdatum")))
            End If

            IM.AddDataParameter("firmenanzahl", dr.Item("firmenanzahl"))
            IM.AddWhereParameter("autoid", dr.Item("autoidzuw"))

            ' For Warteliste, if the person already has a waiting list row for the course, the row
            ' is deleted instead of updated, which keeps one waiting list row per person and
            ' course. The delete reads dr's autoid column, while the update is keyed on autoidzuw.
            If dr.Item("statusid") = EnumStatusSchulung.Warteliste Then

                Dim dtb As DataTable = GetZuwVorhanden(ds, dr, EnumStatusSchulung.Warteliste)

                If dtb.Rows.Count = 0 Then
                    IM.PerformUpdate()
                Else
                    Dim strSQL = "delete from t_evm_kurs_pnr_zuw where autoid=" & dr.Item("autoid")
                    ds.ExcecuteNonQuery(strSQL)
                End If
            Else

                IM.PerformUpdate()
            End If
            Return True
        Catch ex As Exception
            LogHandler.ShowError(GetType(FMEventmanagement), "Fehler beim Update der Zuweisung " & ex.Message, ex)
            Return False
        End Try


    End Function
    ''' <summary>
    ''' Einfügen einer Zuweisung zur Warteliste
    ''' </summary>
    ''' <param name="ds"></param>
    ''' <param name="dr"></param>
    ''' <returns></returns>
    Public Shared Function InsertZuwdaten(ds As TORTERIODataSource, dr As DataRow) As Boolean

        Try

            'Unterscheidung nach kurs und person
            Dim dtb As DataTable = GetZuwVorhanden(ds, dr, EnumStatusSchulung.Warteliste)
            ' A new row is added only when no Warteliste row exists for this course and PNR, and
            ' it is stored without terminid. Otherwise nothing is written and the function ends
            ' without Return, which yields False.
            If dtb.Rows.Count = 0 Then
                Dim IM As New InsertUpateManager(ds, Table_KURS_PNR_ZUW)
                IM.AddDataParameter("kursid", dr.Item("kursid"))
                IM.AddDataParameter("pnr", dr.Item("pnr"))
                IM.AddDataParameter("statusid", EnumStatusSchulung.Warteliste)
                IM.AddDataParameter("chuid", PlugInManager.Instance.SecurityProvider.CurrentUser.ID)
                IM.AddDataParameter("chdat", Now)
                IM.PerformInsert()
                Return True
            End If

        Catch ex As Exception
            LogHandler.ShowError(GetType(FMEventmanagement), "Fehler beim Update der Zuweisung " & ex.Message, ex)
            Return False
        End Try

    End Function
    ''' <summary>
    ''' Ermittelt ob bereits ein Datensatz im Status Warteliste zu einer personenzuweisung vorhanden ist
    ''' </summary>
    ''' <param name="ds"></param>
    ''' <param name="dr"></param>
    ''' <param name="StatusID"></param>
    ''' <returns></returns>
    Public Shared Function GetZuwVorhanden(ds As TORTERIODataSource, dr As DataRow, StatusID As EnumStatusSchulung) As DataTable

        Try
            ' Matches on course, PNR and status only, ignoring the appointment; dr must supply
            ' kursid and pnr.
            Dim strSQL As String = "select autoid from T_EVM_KURS_PNR_ZUW where kursid=" & dr.Item("kursid") & " and pnr='" & SqlText(dr.Item("pnr")) & "' and statusid=" & StatusID
            Dim dtb As DataTable = ds.RunQuery(strSQL)

            Return dtb

        Catch ex As Exception
            LogHandler.ShowError(GetType(FMEventmanagement), "Fehler beim Auslesen der Daten " & ex.Message, ex)
            Return Nothing
        End Try


    End Function
    ''' <summary>
    '''  Ermittelt alle Kategoiren in der Auswahltabelle
    ''' </summary>
    ''' <param name="ds"></param>
    ''' <param name="values">String array nach dem Katergorien heruasgesucht werden. In der Form 'wert1','wert2' usw. groß und kleinschreibung wie es in der DB steht</param>
    ''' <param name="tableName">T_Evm_Kategorie oder T_EVM_KategorieZus</param>
    ''' <returns>Eine Liste mit Checkboxen bei welchen die für den Kurs relevanten vorne stehen</returns>
    Public Shared Function GetAllKategorien(ds As TORTERIODataSource, values As String, tableName As String) As DataTable
        Dim strSQL As String

        ' The table name cannot be a parameter, so SqlTableName admits only letters, digits,
        ' underscore and dot. values must be a quoted list such as 'a','b', which SqlList parses
        ' and escapes again.
        Dim table As String = SqlTableName(tableName)
        Dim valueList As String = SqlList(values)

        ' The first half marks rows whose Bezeichnung is in the list with Check 1, and the second
        ' half marks the others with Check 0. With values 'a','b', only rows named a or b are
        ' checked. The halves cannot overlap, and the result is ordered by AutoID across both.
        strSQL = "select CONVERT(bit, 1) as [Check], * from " & table & Chr(13) & Chr(10)
        strSQL = strSQL & "where Bezeichnung in (" & valueList & ")" & Chr(13) & Chr(10)
        strSQL = strSQL & "union" & Chr(13) & Chr(10)
        strSQL = strSQL & "select CONVERT(bit, 0) as [Check], * from " & table & Chr(13) & Chr(10)
        strSQL = strSQL & "where Bezeichnung not in (" & valueList & ")" & Chr(13) & Chr(10)
        strSQL = strSQL & "order by AutoID" & Chr(13) & Chr(10)

        Dim dtb As DataTable = ds.RunQuery(strSQL)

        Return dtb

    End Function

    Public Shared Function GetAllKategorienZus(ds As TORTERIODataSource, values As String) As DataTable
        Dim strSQL As String

        strSQL = ""

        Dim dtb As DataTable = ds.RunQuery(strSQL)

        Return dtb

    End Function


    ''' <summary>
    ''' Saves the detail fields of one person's assignment from a grid row and keeps the two-way
    ''' hotel partner link consistent. It first looks up the row by AutoID, then updates or inserts,
    ''' and finally mirrors or clears the partner's HotelBegleitungPNR.
    ''' </summary>
    Public Shared Sub UpdateTeilnehmerInfos(ds As TORTERIODataSource, dr As DataRowView)

        Dim dtb As New DataTable
        Dim strSQL As String = ""

        ' An empty AutoID means a new row: dtb then stays an empty table and the insert path is
        ' taken.
        If dr.Item("AutoID").ToString <> "" Then
            strSQL = "Select * from T_EVM_KURS_PNR_ZUW where AutoID =" & dr.Item("AutoID")
            dtb = ds.RunQuery(strSQL)

        End If

        ' Reads, before anything is changed, which assignment in this course currently names this
        ' person as hotel partner. The final else branch needs that old partner to undo the link.
        strSQL = "Select PNR from T_EVM_KURS_PNR_ZUW where HotelBegleitungPNR = '" & SqlText(dr.Item("PNR")) & "' and KursID = " & dr.Item("KursID")

        Dim ValuePNR As Object = ds.GetValue(strSQL)

        Dim IM As New InsertUpateManager(ds, Table_KURS_PNR_ZUW)
        IM.AddDataParameter("Eingangsdatum", dr.Item("Eingangsdatum"))
        IM.AddDataParameter("Hotel", dr.Item("Hotel"))
        IM.AddDataParameter("LiegId_Hotel", dr.Item("LiegId_Hotel"))
        IM.AddDataParameter("HotelDoppelbelegung", dr.Item("HotelDoppelbelegung"))
        IM.AddDataParameter("Begleitperson", dr.Item("Begleitperson"))
        IM.AddDataParameter("BegleitpersonPNR", dr.Item("BegleitpersonPNR"))
        IM.AddDataParameter("BegleitpersonAnmerkung", dr.Item("BegleitpersonAnmerkung"))
        IM.AddDataParameter("RechnungGesendet", dr.Item("RechnungGesendet"))
        IM.AddDataParameter("Rabatt", dr.Item("Rabatt"))
        IM.AddDataParameter("Einheit", dr.Item("Einheit"))
        IM.AddDataParameter("Mailbestaetigung", dr.Item("Mailbestaetigung"))
        IM.AddDataParameter("Partnerfirma", dr.Item("Partnerfirma"))
        IM.AddDataParameter("GewonnenDurch", dr.Item("GewonnenDurch"))
        IM.AddDataParameter("Bemerkung", dr.Item("Bemerkung"))
        IM.AddDataParameter("Rechnungsemail", dr.Item("Rechnungsemail"))
        IM.AddDataParameter("HatRabatt", dr.Item("HatRabatt"))
        IM.AddDataParameter("HotelBegleitungPNR", dr.Item("HotelBegleitungPNR"))
        IM.AddDataParameter("Allergene", dr.Item("Allergene"))
        IM.AddDataParameter("BilduTonmittschnitt", dr.Item("BilduTonmittschnitt"))

        ' The update is keyed on PNR and KursID, not AutoID, so it changes every assignment of
        ' this person in the course.
        If dtb IsNot Nothing AndAlso dtb.Rows.Count > 0 Then
            IM.AddWhereParameter("PNR", dr.Item("PNR"))
            IM.AddWhereParameter("KursID", dr.Item("KursID"))
            IM.PerformUpdate()
        Else
            ' On insert, PNR is added as data because there is no where clause to carry it.
            IM.AddDataParameter("PNR", dr.Item("PNR"))
            IM.PerformInsert()
        End If

        ' With a partner set, the partner's rows in the course get the same hotel, room-sharing
        ' flag and a link back to this person. If A names B, then B's rows get HotelBegleitungPNR
        ' = A.
        If dr.Item("HotelBegleitungPNR").ToString <> "" Then
            IM = New InsertUpateManager(ds, Table_KURS_PNR_ZUW)
            IM.AddDataParameter("Hotel", dr.Item("Hotel"))
            IM.AddDataParameter("LiegId_Hotel", dr.Item("LiegId_Hotel"))
            IM.AddDataParameter("HotelDoppelbelegung", dr.Item("HotelDoppelbelegung"))
            IM.AddDataParameter("HotelBegleitungPNR", dr.Item("PNR"))
            IM.AddWhereParameter("PNR", dr.Item("HotelBegleitungPNR"))
            IM.AddWhereParameter("KursID", dr.Item("KursID"))
            IM.PerformUpdate()
        Else
            ' Without a partner, the person who previously pointed at this one loses that link. If
            ' B's row still names A and A clears the field, B's HotelBegleitungPNR is set to an
            ' empty string.
            If ValuePNR IsNot Nothing AndAlso IsDBNull(ValuePNR) = False Then

                IM = New InsertUpateManager(ds, Table_KURS_PNR_ZUW)
                IM.AddDataParameter("HotelBegleitungPNR", "")
                IM.AddWhereParameter("KursID", dr.Item("KursID"))
                IM.AddWhereParameter("PNR", ValuePNR.ToString)
                IM.PerformUpdate()

            End If
        End If

    End Sub

#End Region

#Region "Tage zu einem Termin"

    Public Shared Function GetSessionListe(ds As TORTERIODataSource, terminid As Integer, TagId As Integer) As DataTable
        Try
            ' Vortragender shows the free text when no PNR is stored and the names from
            ' dbo.PnrsToNames otherwise. isVortragenderExtern is 1 exactly when a PNR is stored.
            Dim strSQL As String = "select" & vbCrLf
            strSQL = strSQL & "case  " & vbCrLf
            strSQL = strSQL & "when Vortragender_PNR is null then Vortragender_TEXT" & vbCrLf
            strSQL = strSQL & "else dbo.PnrsToNames(Vortragender_PNR,';',',','') " & vbCrLf
            strSQL = strSQL & "end as Vortragender," & vbCrLf
            strSQL = strSQL & "case " & vbCrLf
            strSQL = strSQL & "when Vortragender_PNR is null then CONVERT(bit, 0) " & vbCrLf
            strSQL = strSQL & "else CONVERT(bit, 1) " & vbCrLf
            strSQL = strSQL & "end as isVortragenderExtern," & vbCrLf
            ' Style 108 gives hh:mi:ss and varchar(5) cuts it to hh:mi, so 09:00:00 and 10:30:00
            ' yield "09:00 - 10:30".
            strSQL = strSQL & "convert(varchar(5),tim.ZeitVon, 108) + ' - ' + convert(varchar(5),tim.ZeitBis, 108) as Zeit," & vbCrLf
            ' SessionId repeats ses.AutoId; InsertUpdateSession reads it back as the update key.
            strSQL = strSQL & "ses.AutoId as SessionId," & vbCrLf
            strSQL = strSQL & " * From T_EVM_SESSION ses" & vbCrLf
            strSQL = strSQL & "left join T_EVM_SESSION_TIME tim on ses.SessionTimeId = tim.AutoId" & vbCrLf
            strSQL = strSQL & "left join T_EVM_TERMIN_TAGE tage on tim.TerminTagId = tage.AutoID" & vbCrLf
            ' The filter on tage.AutoID requires every join to match, so a session without a time
            ' slot, or whose slot was deleted, is not listed for any day.
            strSQL = strSQL & "where ses.TerminId = " & terminid & " and tage.AutoID = " & TagId

            Dim dtb As DataTable = ds.RunQuery(strSQL)

            Return dtb

        Catch ex As Exception
            ' On error the function ends without Return and yields Nothing.
            LogHandler.ShowError(GetType(FMEventmanagement), "Fehler beim Auslesen der SessionListe " & ex.Message, ex)

        End Try
    End Function

    Public Shared Function GetTageZuTermin(ds As TORTERIODataSource, terminID As String) As DataTable

        Try
            ' terminID arrives as text and is compared as a quoted literal. The date comes back as
            ' dd.mm.yyyy text, and no order by is applied.
            Dim strSQL As String = "Select distinct AutoID, convert(nvarchar,Datum,104) as [Datum] from T_EVM_TERMIN_TAGE" & vbNewLine
            strSQL = strSQL & "where TerminID = '" & SqlText(terminID) & "'"

            Dim dtb As DataTable = ds.RunQuery(strSQL)

            Return dtb

        Catch ex As Exception
            LogHandler.ShowError(GetType(FMEventmanagement), "Fehler beim Auslesen der Tage zu einem Termin " & ex.Message, ex)
        End Try
    End Function

    Public Shared Sub InsertUpdateSession(ds As TORTERIODataSource, dr As DataRow, termind As Integer, Insert As Boolean)
        Try
            Dim IM As New InsertUpateManager(ds, Table_Session)
            ' dr carries the session fields by column name. With Insert False it must also carry
            ' SessionID, as delivered by GetSessionListe.
            IM.AddDataParameter("Name", dr.Item("Name"))
            IM.AddDataParameter("Beschreibung", dr.Item("Beschreibung"))
            IM.AddDataParameter("Kategorien", dr.Item("Kategorien"))
            IM.AddDataParameter("ZusKategorien", dr.Item("ZusKategorien"))
            IM.AddDataParameter("Ort", dr.Item("Ort"))
            IM.AddDataParameter("MaxTeilnehmer", dr.Item("MaxTeilnehmer"))
            IM.AddDataParameter("MaxTeilnehmerPassiv", dr.Item("MaxTeilnehmerPassiv"))
            IM.AddDataParameter("Vortragender_PNR", dr.Item("Vortragender_PNR"))
            IM.AddDataParameter("Vortragender_TEXT", dr.Item("Vortragender_TEXT"))

            ' A session without a time slot is stored with an empty string as SessionTimeId.
            If IsDBNull(dr.Item("sessiontimeid")) = False Then
                IM.AddDataParameter("SessionTimeId", dr.Item("sessiontimeid"))
            Else
                IM.AddDataParameter("SessionTimeId", "")
            End If

            ' An insert ties the new session to the appointment. An update is matched on both the
            ' session id and the appointment, so a session of another appointment is not changed.
            If Insert = True Then
                IM.AddDataParameter("TerminId", termind)
                IM.PerformInsert()
            Else
                IM.AddWhereParameter("AutoId", dr.Item("SessionID"))
                IM.AddWhereParameter("TerminId", termind)
                IM.PerformUpdate()
            End If


        Catch ex As Exception
            LogHandler.ShowError(GetType(FMEventmanagement), "Fehler beim Insert/Update einer Session " & ex.Message, ex)
        End Try
    End Sub

    Public Shared Function GetTerminKurzbeschreibung(ds As TORTERIODataSource, terminid As Integer) As String
        Dim strSQL As String = "Select Kurzbeschreibung, Terminbeschreibung from T_EVM_TERMIN where AutoId = " & terminid
        Dim dr As DataRow

        dr = ds.GetFirstRow(strSQL)

        ' Prefers Kurzbeschreibung and falls back to Terminbeschreibung when it is null or empty.
        ' And evaluates both sides, and ToString on a DBNull yields an empty string, so the second
        ' test also covers null.
        If Not IsDBNull(dr.Item("Kurzbeschreibung")) And dr.Item("Kurzbeschreibung").ToString <> "" Then
            Return dr.Item("Kurzbeschreibung").ToString
        Else
            Return dr.Item("Terminbeschreibung").ToString
        End If

    End Function

    Public Shared Function GetPersonenzuTermin(ds As TORTERIODataSource, terminid As Integer) As DataTable

        ' Returns all assignment columns for one appointment, unordered and without a status
        ' filter.
        Dim strSQL As String = "Select * from T_EVM_KURS_PNR_ZUW where terminid = " & terminid
        Dim dtb As DataTable

        dtb = ds.RunQuery(strSQL)

        Return dtb

    End Function

    Public Shared Sub DeleteSession(ds As TORTERIODataSource, sessionid As Integer)
        ' Deletes one session row only; its time slot in T_EVM_SESSION_TIME remains.
        Dim strSQL As String = "Delete from T_EVM_SESSION where AutoId = " & sessionid

        ds.ExcecuteNonQuery(strSQL)

    End Sub

#End Region

#Region "Sessions"

    Public Shared Function GetSessionTime(ds As TORTERIODataSource, tagid As Integer) As DataTable
        ' Returns all time slots of one day, with Zeit formatted as hh:mi - hh:mi as in
        ' GetSessionListe.
        Dim strSQL As String = "Select *, convert(varchar(5),ZeitVon, 108) + ' - ' + convert(varchar(5),ZeitBis, 108) as Zeit from T_EVM_SESSION_TIME Where TerminTagID = " & tagid
        Dim dtb As DataTable

        dtb = ds.RunQuery(strSQL)

        Return dtb

    End Function

    Public Shared Sub DeleteSessionTime(ds As TORTERIODataSource, dr As DataRowView)
        ' Removes the slot only. Sessions whose SessionTimeId points to it stay in T_EVM_SESSION
        ' and drop out of GetSessionListe, which requires the slot's day.
        Dim strSQL As String = "Delete FROM T_EVM_SESSION_TIME where AutoId = " & dr.Item("AutoId")

        ds.ExcecuteNonQuery(strSQL)

    End Sub

    Public Shared Sub InsertUpdateSessionTime(ds As TORTERIODataSource, dr As DataRow, termintagid As Integer)
        ' Any exception is caught and discarded, so the caller gets no indication of whether the
        ' write happened.
        Try
            Dim IM As New InsertUpateManager(ds, Table_Session_Time)
            IM.AddDataParameter("ZeitVon", dr.Item("ZeitVon"))
            IM.AddDataParameter("ZeitBis", dr.Item("ZeitBis"))

            ' An existing slot, meaning AutoId is present and the termintagid column is not null,
            ' is updated by id with the new times only. Otherwise a new slot is inserted under the
            ' termintagid argument.
            If dr.Item("AutoId").ToString <> "" AndAlso IsDBNull(dr.Item("termintagid")) = False Then
                IM.AddWhereParameter("AutoId", dr.Item("AutoId"))
                IM.PerformUpdate()
            Else
                IM.AddDataParameter("TerminTagId", termintagid)
                IM.PerformInsert()
            End If

        Catch ex As Exception

        End Try
    End Sub

    Public Sub DeleteSession(ds As TORTERIODataSource)
        Try
            Dim strSQL As String = "DELETE FROM "
            ds.ExcecuteNonQuery(strSQL)
        Catch ex As Exception
            LogHandler.ShowError(GetType(FMEventmanagement), "Fehler beim Löschen einer Session " & ex.Message, ex)
        End Try
    End Sub

#End Region

#Region "Diverses"

    ''' <summary>
    ''' Ermitteln aller Status
    ''' </summary>
    ''' <param name="ds"></param>
    ''' <param name="StatusIDNicht">Komma-separierte Liste von Status, die nicht ermittelt werden</param>
    ''' <returns></returns>
    Public Shared Function GetStatusAlle(ds As TORTERIODataSource, StatusIDNicht As String) As DataTable

        Try
            ' autoid is also returned as statusid. StatusIDNicht such as "3,4" becomes not in
            ' (3,4) once SqlList has checked that each entry is numeric or quoted; an empty string
            ' skips the filter.
            Dim strSQL As String = "select autoid as statusid,* from t_evm_status " & vbNewLine
            If StatusIDNicht <> String.Empty Then
                strSQL = strSQL & "where autoid not in (" & SqlList(StatusIDNicht) & ")" & vbNewLine
            End If
            strSQL = strSQL & " order by statusbez"

            Dim dtb As DataTable = ds.RunQuery(strSQL)

            Return dtb
        Catch ex As Exception
            LogHandler.ShowError(GetType(FMEventmanagement), "Fehler beim Auslesen der Daten " & ex.Message, ex)
            Return Nothing
        End Try

    End Function

    Public Shared Sub SetInAktivByDate(ds As TORTERIODataSource)

        Try


            Dim strSQL As String = ""

            'Termine
            strSQL = "update t_evm_termin " & vbNewLine
            strSQL = strSQL & "set inaktiv=0  where inaktiv is null " & vbNewLine
            ds.ExcecuteNonQuery(strSQL)

            'Kurse
            strSQL = "update t_evm_kurse " & vbNewLine
            strSQL = strSQL & "set inaktiv=0  where inaktiv is null " & vbNewLine
            ds.ExcecuteNonQuery(strSQL)
            ' Then every appointment whose TerminBis lies before getdate() is marked inactive.
            ' Appointments still running or in the future keep their flag, and courses are not
            ' deactivated by date.
            strSQL = "update t_evm_termin " & vbNewLine
            strSQL = strSQL & "set inaktiv=1 " & vbNewLine
            strSQL = strSQL & "where convert(datetime,TerminBis ,103) <  convert(datetime,getdate(),103) " & vbNewLine

            ds.ExcecuteNonQuery(strSQL)

        Catch ex As Exception
            LogHandler.ShowError(GetType(FMEventmanagement), "Fehler beim Speichern der Daten (InAktiv) " & ex.Message, ex)
        End Try


    End Sub
    ''' <summary>
    '''  Ermitteln aller Grppen (Zentralitäten)
    ''' </summary>
    ''' <param name="ds"></param>
    ''' <returns></returns>
    Public Shared Function GetDistinctGrpIDs(ds As TORTERIODataSource) As DataTable

        Try
            ' InsertKurs stores grpid as group:courseid, so each distinct value combines a group
            ' with a course id rather than naming a group alone.
            Dim strSQL As String = "select distinct grpid from t_evm_kurse order by grpid"

            Dim dtb As DataTable = ds.RunQuery(strSQL)

            Return dtb
        Catch ex As Exception
            LogHandler.ShowError(GetType(FMEventmanagement), "Fehler beim Auslesen der Gruppen " & ex.Message, ex)
            Return Nothing
        End Try

    End Function
    ''' <summary>
    ''' Ermitteln aller Langbeschreibungen oder Kurzbeschreibungen
    ''' </summary>
    ''' <param name="ds"></param>
    ''' <param name="Langbez"></param>
    ''' <returns></returns>
    Public Shared Function GetDistinctLangKurzbezeichnung(ds As TORTERIODataSource, Langbez As Boolean) As DataTable


        Try
            Dim strSQL As String = ""
            ' Langbez True returns the short names (kurzbez), False the long names. Both come
            ' distinct and sorted in column bez.
            If Langbez = True Then
                strSQL = "select distinct kurzbez as bez from t_evm_kurse order by kurzbez"
            Else
                strSQL = "select distinct langbez as bez from t_evm_kurse order by langbez"
            End If

            Dim dtb As DataTable = ds.RunQuery(strSQL)

            Return dtb
        Catch ex As Exception
            LogHandler.ShowError(GetType(FMEventmanagement), "Fehler beim Auslesen der Bezeichnung " & ex.Message, ex)
            Return Nothing
        End Try

    End Function

    Public Shared Function GetFirmen(ds As TORTERIODataSource) As DataTable

        Try
            ' Returns all companies, unsorted, with autoid renamed firmenid.
            Dim strSQL As String = "select  firma,autoid as firmenid,plz,ort,adresse from t_firmenverwaltung"

            Dim dtb As DataTable = ds.RunQuery(strSQL)

            Return dtb
        Catch ex As Exception
            LogHandler.ShowError(GetType(FMEventmanagement), "Fehler beim Auslesen der Bezeichnung " & ex.Message, ex)
            Return Nothing
        End Try

    End Function
    ''' <summary>
    ''' Einfügen von Tagen zu einem Termin
    ''' </summary>
    ''' <param name="ds"></param>
    ''' <param name="KursID"></param>
    ''' <param name="TerminID"></param>
    ''' <returns></returns>
    Public Shared Function InsertDatumTermin(ds As TORTERIODataSource, KursID As Integer, TerminID As Integer, Datetime As DateTime) As Boolean

        Try

            Dim strSQL As String = ""
            ' The duplicate test compares the stored day, formatted as dd.mm.yyyy (style 104),
            ' with Datetime.ToShortDateString. It therefore relies on the current culture
            ' producing the same form, and the time of day plays no part in the comparison.
            strSQL = "select * from T_EVM_TERMIN_TAGE where kursid=" & KursID & " and terminid=" & TerminID & " and convert(nvarchar,datum,104)= '" & Datetime.ToShortDateString & "'" & vbNewLine

            Dim dtb As DataTable = ds.RunQuery(strSQL)

            ' Only a new day is inserted, and only that case returns True. When the day already
            ' exists, the function ends without Return and yields False.
            If dtb.Rows.Count = 0 Then

                Dim IM As New InsertUpateManager(ds, "T_EVM_TERMIN_TAGE")
                IM.AddDataParameter("kursid", KursID)
                IM.AddDataParameter("terminid", TerminID)
                IM.AddDataParameter("datum", Datetime)
                ' Day rows use cruid and crdat rather than the chuid and chdat pair of the other
                ' tables.
                IM.AddDataParameter("cruid", PlugInManager.Instance.SecurityProvider.CurrentUser.ID)
                IM.AddDataParameter("crdat", Now)
                IM.PerformInsert()

                Return True

            End If

        Catch ex As Exception
            LogHandler.ShowError(GetType(FMEventmanagement), "Fehler beim Einfügen von einem Datum zu einem Termin " & vbNewLine & ex.Message, ex)
            Return False
        End Try

    End Function

    Public Shared Function GetDatumTerminZuw(ds As TORTERIODataSource, KursID As Integer, TerminID As Integer) As DataTable

        Try
            ' Returns the day rows of one appointment in date order, with DatumAusgabe as
            ' dd.mm.yyyy text next to the raw datum that CopyTermin copies.
            Dim strSQL As String = "select *,convert(nvarchar,datum,104) as DatumAusgabe" & vbNewLine

            strSQL = strSQL & " from T_EVM_TERMIN_TAGE where kursid=" & KursID & " and terminid=" & TerminID & vbNewLine
            strSQL = strSQL & "order by datum"

            Dim dtb As DataTable = ds.RunQuery(strSQL)

            Return dtb

        Catch ex As Exception
            LogHandler.ShowError(GetType(FMEventmanagement), "Fehler beim Auslesen der Tage zu einem Termin" & ex.Message, ex)
            Return Nothing
        End Try

    End Function

    Public Shared Function GetTermine(ds As TORTERIODataSource, kursID As Integer, terminid As Integer) As DataTable

        Dim strSQL As String = ""

        ' Returns the other appointments of the same course, excluding terminid itself, each with
        ' a Check column set to false.
        strSQL = strSQL & "select cast('0' as bit) as [Check], Terminbeschreibung, AutoID as TerminID from T_EVM_TERMIN" & vbNewLine
        strSQL = strSQL & "where KursID = " & kursID & " and AutoID <> " & terminid & vbNewLine
        strSQL = strSQL & "order by Terminbeschreibung"

        Dim dtb As DataTable = ds.RunQuery(strSQL)

        Return dtb

    End Function

    ''' <summary>
    ''' Bereitet einen Wert für ein SQL-Textliteral auf
    ''' </summary>
    ''' <param name="value"></param>
    ''' <returns></returns>
    Private Shared Function SqlText(value As Object) As String
        ' Nothing and DBNull become an empty string. Otherwise each apostrophe is doubled so the
        ' value stays inside a quoted SQL literal, e.g. it's becomes it''s. The caller supplies
        ' the surrounding quotes.
        If value Is Nothing OrElse IsDBNull(value) Then
            Return ""
        End If
        Return value.ToString.Replace("'", "''")
    End Function

    ''' <summary>
    ''' Bereitet eine komma-separierte Werteliste ('wert1','wert2' oder Zahlen) für eine IN-Klausel auf
    ''' </summary>
    ''' <param name="list"></param>
    ''' <returns></returns>
    Private Shared Function SqlList(list As String) As String
        ' Empty or blank input returns an empty string without parsing.
        If list Is Nothing OrElse list.Trim = "" Then
            Return ""
        End If
        Dim items As New List(Of String)
        Dim i As Integer = 0
        Dim n As Integer = list.Length
        Do
            While i < n AndAlso Char.IsWhiteSpace(list(i))
                i += 1
            End While
            ' A quoted entry is read up to its closing apostrophe. A doubled apostrophe inside is
            ' reduced to one, then escaped again by SqlText, so 'a''b' comes back as 'a''b'. A
            ' missing closing apostrophe throws.
            If i < n AndAlso list(i) = "'"c Then
                Dim sb As New StringBuilder
                i += 1
                Do
                    If i >= n Then
                        Throw New ArgumentException("Ungültige Werteliste")
                    End If
                    If list(i) = "'"c Then
                        If i + 1 < n AndAlso list(i + 1) = "'"c Then
                            sb.Append("'"c)
                            i += 2
                            Continue Do
                        End If
                        i += 1
                        Exit Do
                    End If
                    sb.Append(list(i))
                    i += 1
                Loop
                items.Add("'" & SqlText(sb.ToString) & "'")
            Else
                ' An unquoted entry runs to the next comma and must parse as a decimal in
                ' invariant culture with an optional sign and point. So -1.5 passes, while abc or
                ' a blank entry throws, and because the comma ends the token, 1,5 yields two
                ' numbers.
                Dim start As Integer = i
                While i < n AndAlso list(i) <> ","c
                    i += 1
                End While
                Dim token As String = list.Substring(start, i - start).Trim
                Dim number As Decimal
                If Not Decimal.TryParse(token, NumberStyles.AllowLeadingSign Or NumberStyles.AllowDecimalPoint, CultureInfo.InvariantCulture, number) Then
                    Throw New ArgumentException("Ungültige Werteliste")
                End If
                items.Add(token)
            End If
            ' After each entry only whitespace may come before the comma or the end, so 'a' b
            ' throws. A trailing comma leaves an empty entry that fails the number check.
            While i < n AndAlso Char.IsWhiteSpace(list(i))
                i += 1
            End While
            If i >= n Then
                Exit Do
            End If
            If list(i) <> ","c Then
                Throw New ArgumentException("Ungültige Werteliste")
            End If
            i += 1
        Loop
        ' Example: " 'x' , 12" returns 'x',12, ready for an IN clause.
        Return String.Join(",", items)
    End Function

    ''' <summary>
    ''' Prüft einen Tabellennamen auf gültige Zeichen
    ''' </summary>
    ''' <param name="name"></param>
    ''' <returns></returns>
    Private Shared Function SqlTableName(name As String) As String
        If String.IsNullOrEmpty(name) Then
            Throw New ArgumentException("Ungültiger Tabellenname")
        End If
        ' Only letters, digits, underscore and dot pass, so a schema-qualified name like
        ' dbo.T_EVM_Kategorie is accepted, while spaces, brackets or quotes throw. The name is
        ' returned unchanged.
        For Each c As Char In name
            If Not (Char.IsLetterOrDigit(c) OrElse c = "_"c OrElse c = "."c) Then
                Throw New ArgumentException("Ungültiger Tabellenname")
            End If
        Next
        Return name
    End Function

#End Region

#Region "Hotelzimmer"
    Public Shared Function LoadDatenHotelZimmer(ds As TORTERIODataSource, kursid As Integer) As DataTable
        Dim strSQL As String

        ' Room data of a course: persons with Hotel = 1 and a hotel id, with their partner PNR and
        ' hotel name. distinct collapses repeated rows of one person from several appointments
        ' when the values agree.
        strSQL = "select distinct PNR, HotelbegleitungPNR, lieg.Wirtschaftskoerper as HotelName, lieg.LIEGID from T_EVM_KURS_PNR_ZUW zuw" & vbNewLine
        strSQL = strSQL & "Left Join T_LIEGENSCHAFT lieg on zuw.LiegId_Hotel = lieg.LIEGID" & vbNewLine
        strSQL = strSQL & "where KursID = " & kursid & " and Hotel = 1 and LiegId_Hotel is not null" & vbNewLine
        strSQL = strSQL & "order by HotelName"

        Dim dtb As DataTable = ds.RunQuery(strSQL)

        Return dtb

    End Function

    Public Shared Function GetAllHotels(ds As TORTERIODataSource) As DataTable
        Dim strSQL As String

        ' Every T_LIEGENSCHAFT row is offered as a hotel, unsorted.
        strSQL = "Select LIEGID, Wirtschaftskoerper as HotelName from t_liegenschaft"

        Dim dtb As DataTable = ds.RunQuery(strSQL)

        Return dtb

    End Function

    Public Shared Sub UpdateHotelForPersonen(ds As TORTERIODataSource, HotelID As Integer, pnrs As String, terminid As Integer, kursid As Integer)
        Dim strSQL As String

        ' Sets the hotel and Hotel = 1 for the listed PNRs of one course appointment. pnrs goes
        ' through SqlList, so text PNRs need quotes.
        strSQL = "Update T_EVM_KURS_PNR_ZUW SET LiegId_Hotel = " & HotelID & ", Hotel = 1 " & " where KursID = " & kursid & " and TerminID = " & terminid & " and pnr in (" & SqlList(pnrs) & ")"

        ds.ExcecuteNonQuery(strSQL)

    End Sub
#End Region


    '2021-08-20 Beim Logging der Mitarbeiterdaten werden diese in den Termin und als Personenzuweisung übernommen.
    ' Um das selbe für die Begleitpersonen zu tun wurde diese Begleitperson als eigene Person eingetragen.
    ' Bzw. zum neuen Terminlogging wurden die Daten zu einer Person geholt und in die Tabelle T_EVM_KURS_PNR_ZUW eingetragen.
    Public Shared Sub InsertDataToTermin(ds As TORTERIODataSource, dr As DataRowView, terminid As Integer, BegleitPNR As String)

        ' The duplicate check uses the PNR that will be inserted: BegleitPNR when given, otherwise
        ' the person from dr, each within the target appointment.
        Dim strSQL As String = "Select * from T_EVM_KURS_PNR_ZUW where TerminID = " & terminid & " and  PNR = '"
        If BegleitPNR <> "" Then
            strSQL = strSQL & SqlText(BegleitPNR)
        Else
            strSQL = strSQL & SqlText(dr.Item("PNR"))
        End If
        strSQL = strSQL & "'"
        Dim dtb As DataTable = ds.RunQuery(strSQL)

        ' Nothing is written if that PNR already has a row for the appointment.
        If dtb Is Nothing OrElse dtb.Rows.Count = 0 Then
            Dim IM As InsertUpateManager = New InsertUpateManager(ds, Table_KURS_PNR_ZUW)
            IM.AddDataParameter("KursID", dr.Item("KursID"))
            IM.AddDataParameter("TerminID", terminid)
            ' A companion row copies only course, appointment and PNR. When the companion is also
            ' the hotel partner, it gets the hotel and a back link to the main person, the same
            ' two-way link UpdateTeilnehmerInfos maintains.
            If BegleitPNR <> "" Then

                IM.AddDataParameter("PNR", BegleitPNR)

                If dr.Item("HotelBegleitungPNR").ToString = BegleitPNR Then
                    IM.AddDataParameter("HotelBegleitungPNR", dr.Item("PNR"))
                    IM.AddDataParameter("Hotel", dr.Item("Hotel"))
                    IM.AddDataParameter("LiegID_Hotel", dr.Item("LiegID_Hotel"))
                End If

            Else
                ' The main person's row copies the full set of assignment fields from dr,
                ' including status, prices, billing company and hotel data.
                IM.AddDataParameter("PNR", dr.Item("PNR"))
                IM.AddDataParameter("Begleitperson", dr.Item("Begleitperson"))
                IM.AddDataParameter("BegleitpersonPNR", dr.Item("BegleitpersonPNR"))
                IM.AddDataParameter("BegleitpersonAnmerkung", dr.Item("BegleitpersonAnmerkung"))
                IM.AddDataParameter("FirmenID", dr.Item("FirmenID"))
                IM.AddDataParameter("FirmenAnzahl", dr.Item("FirmenAnzahl"))
                IM.AddDataParameter("StatusID", dr.Item("StatusID"))
                IM.AddDataParameter("Eingangsdatum", dr.Item("Eingangsdatum"))
                IM.AddDataParameter("PersonenPreis", dr.Item("PersonenPreis"))
                IM.AddDataParameter("FirmenIDRechnung", dr.Item("FirmenIDRechnung"))
                IM.AddDataParameter("RechnungGesendet", dr.Item("RechnungGesendet"))
                IM.AddDataParameter("Rabatt", dr.Item("Rabatt"))
                IM.AddDataParameter("Einheit", dr.Item("Einheit"))
                IM.AddDataParameter("Gutschein", dr.Item("Gutschein"))
                IM.AddDataParameter("Bemerkung", dr.Item("Bemerkung"))
                IM.AddDataParameter("Zusatzinfo", dr.Item("Zusatzinfo"))
                IM.AddDataParameter("LiegID_Hotel", dr.Item("LiegID_Hotel"))
                IM.AddDataParameter("Hotel", dr.Item("Hotel"))
                IM.AddDataParameter("HotelDoppelbelegung", dr.Item("HotelDoppelbelegung"))
                IM.AddDataParameter("Abendveranstaltung", dr.Item("Abendveranstaltung"))
                IM.AddDataParameter("Partnerfirma", dr.Item("Partnerfirma"))
                IM.AddDataParameter("GewonnenDurch", dr.Item("GewonnenDurch"))
                IM.AddDataParameter("Rechnungsemail", dr.Item("Rechnungsemail"))
                IM.AddDataParameter("Mailbestaetigung", dr.Item("Mailbestaetigung"))
                IM.AddDataParameter("HatRabatt", dr.Item("HatRabatt"))
                IM.AddDataParameter("HotelBegleitungPNR", dr.Item("HotelBegleitungPNR"))
            End If

            IM.PerformInsert()
        End If
    End Sub

#Region "Fehlende Zusatzinfos"


    Public Shared Function DeleteDatumTerminZuw(ds As TORTERIODataSource, AutoID As Integer) As Boolean
        Try

            ' Removes a single day by id; time slots tied to that day are not deleted here.
            Dim strSQL As String = "delete from T_EVM_TERMIN_TAGE where autoid=" & AutoID & vbNewLine
            ds.ExcecuteNonQuery(strSQL)
            Return True
        Catch ex As Exception
            LogHandler.ShowError(GetType(FMEventmanagement), "Fehler beim Löschen der Tage zu einem Termin" & ex.Message, ex)
            Return False
        End Try

    End Function

    Public Shared Function LoadHotelCombo(ds As TORTERIODataSource) As DataTable
        Dim strSQL As String

        ' Same source as GetAllHotels, but the name column is called Name and the rows are sorted
        ' by it.
        strSQL = "select LIEGID, Wirtschaftskoerper as [Name] from T_LIEGENSCHAFT order by Wirtschaftskoerper"

        Dim dtb As DataTable = ds.RunQuery(strSQL)

        Return dtb
    End Function

    Public Shared Function LoadHotelBegleitungen(ds As TORTERIODataSource, kursid As Integer, pnr As String, BegleitpersonenPNRS As String) As DataTable
        Dim strSQL As String

        ' Candidates for a shared room, returned as PNR and IDENT. They are persons in the course
        ' who want double occupancy and have no partner yet, persons already naming pnr as their
        ' partner, and the given companion PNRs; pnr itself is excluded from the first and third
        ' sets.
        strSQL = "select PNR, IDENT from T_FMS_Person" & vbCrLf
        strSQL = strSQL & "where PNR in (" & vbCrLf
        strSQL = strSQL & "select PNR from T_EVM_KURS_PNR_ZUW zuw" & vbCrLf
        strSQL = strSQL & "where zuw.HotelDoppelbelegung = 1 and KursID = " & kursid & " and (HotelbegleitungPNR is null or HotelbegleitungPNR = '') and pnr <> '" & SqlText(pnr) & "'" & vbCrLf
        ' union removes duplicates, so a person found in several sets appears once.
        strSQL = strSQL & "union" & vbCrLf
        strSQL = strSQL & "select PNR from T_EVM_KURS_PNR_ZUW zuw2" & vbCrLf
        strSQL = strSQL & "where zuw2.HotelBegleitungPNR = '" & SqlText(pnr) & "' and KursID = " & kursid & vbCrLf
        strSQL = strSQL & "union" & vbCrLf
        strSQL = strSQL & "Select PNR from T_FMS_Person" & vbCrLf
        strSQL = strSQL & "where PNR in (" & SqlList(BegleitpersonenPNRS) & ") and pnr <> '" & SqlText(pnr) & "'" & vbCrLf
        strSQL = strSQL & ") order by ident" & vbCrLf

        Dim dtb As DataTable = ds.RunQuery(strSQL)

        Return dtb
    End Function

    Public Shared Function GetPersonperPNR(ds As TORTERIODataSource, pnrs As String) As DataTable
        ' Looks up IDENT for a PNR list checked by SqlList; entries must be quoted unless numeric.
        Dim strSQL As String = "Select PNR, IDENT from T_FMS_PERSON where PNR in (" & SqlList(pnrs) & ")"

        Dim dtb As DataTable = ds.RunQuery(strSQL)

        Return dtb
    End Function


#End Region


End Class
