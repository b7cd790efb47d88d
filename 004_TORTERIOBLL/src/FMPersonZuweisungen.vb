' Collects, for a list of personnel numbers, every place in the facility-management database where
' each number is recorded, and returns the hits as one flat DataTable of module, location and
' description rows. Each per-module Sub builds SQL that matches the number with LIKE against that
' module's person columns, runs it through the TORTERIODataSource and passes the result to AddRow,
' which copies it into the shared output table made by CreatedtAusgabe. The option-aware
' GetZuweisungenPers overload picks its modules through ZuweisungsmodulMap and fills the Ident
' column at the end; the other overload calls a fixed sequence of modules with no options. Every
' module Sub catches and logs its own exceptions, so a failing query costs only the rows that
' module would still have added, and the remaining modules keep running.
Imports TORTERIO.XMLStructure
Imports Microsoft.VisualBasic.ApplicationServices
Imports TORTERIO.services

''' <summary>
''' All members are Shared and the class keeps no instance state; the only shared state is the
''' module map, which the shown code only reads.
''' </summary>
Public Class FMPersonZuweisungen

    ''' <summary>
    ''' Each member is a distinct power of two, so callers can combine values with Or.
    ''' ZuweisungsmodulMap, however, holds only single values, so a combined value such as Abfall Or
    ''' Alarm (1 + 2 = 3) used as a key makes the map lookup throw KeyNotFoundException.
    ''' </summary>
    <Flags()>
    Public Enum Zuweisungsmodul
        Abfall = 1
        Alarm = 2
        Aufzug = 4
        Auftrag = 8
        Belegung = 16
        Brandschutz = 32
        DOX = 64
        Energiemanagement = 128
        Eventmanagement = 256
        Firmen = 512
        Objektmanagement = 1024
        Parkplatz = 2048
        Person = 4096
        Vertragsmanagement = 8192
        Rechnungsverwaltung = 16384
        LiegInventar = 32768
        Mietmanagement = 65536
        Schluesselmanagement = 131072
        Telefonwartung = 262144
        Termine = 524288
        Ticket = 1048576
        Umweltmanagement = 2097152
        Sonstige = 4194304
    End Enum

    ''' <summary>
    ''' Keys for the per-module option dictionary. Auftrag reads AuftragStatusNumsToExcludeProperty
    ''' and uses its value. Schluesselmanagement checks only whether the other five keys are present
    ''' and ignores their values.
    ''' </summary>
    Public Enum ZuweisungsmodulOption
        AuftragStatusNumsToExcludeProperty = 0
        AuftragGetWerHatWelchenSchlüssel = 1
        AuftragGetErinnerungsperson = 2
        AuftragGetHistorieErweitert = 3
        AuftragGetHistorie = 4
        AuftragGetVerantwortlicher = 5
    End Enum

    ''' <summary>
    ''' Maps each single module flag to the Sub that collects that module's hits. AddressOf binds
    ''' every Sub to the four-argument Action, so the Options parameter, which is Optional in each
    ''' Sub, is always passed explicitly when a Sub is called through the map.
    ''' </summary>
    Private Shared ZuweisungsmodulMap As New Dictionary(Of Zuweisungsmodul, Action(Of TORTERIODataSource, String, DataTable, Dictionary(Of ZuweisungsmodulOption, String))) From {
{Zuweisungsmodul.Abfall, AddressOf Abfall},
{Zuweisungsmodul.Alarm, AddressOf Alarm},
{Zuweisungsmodul.Aufzug, AddressOf Aufzug},
{Zuweisungsmodul.Auftrag, AddressOf Auftrag},
{Zuweisungsmodul.Belegung, AddressOf Belegung},
{Zuweisungsmodul.Brandschutz, AddressOf Brandschutz},
{Zuweisungsmodul.DOX, AddressOf DOX},
{Zuweisungsmodul.Energiemanagement, AddressOf Energiemanagement},
{Zuweisungsmodul.Eventmanagement, AddressOf Eventmanagement},
{Zuweisungsmodul.Firmen, AddressOf Firmen},
{Zuweisungsmodul.Objektmanagement, AddressOf Objektmanagement},
{Zuweisungsmodul.Parkplatz, AddressOf Parkplatz},
{Zuweisungsmodul.Person, AddressOf Person},
{Zuweisungsmodul.Vertragsmanagement, AddressOf Vertragsmanagement},
{Zuweisungsmodul.Rechnungsverwaltung, AddressOf Rechnungsverwaltung},
{Zuweisungsmodul.LiegInventar, AddressOf LiegInventar},
{Zuweisungsmodul.Mietmanagement, AddressOf Mietmanagement},
{Zuweisungsmodul.Schluesselmanagement, AddressOf Schluesselmanagement},
{Zuweisungsmodul.Telefonwartung, AddressOf Telefonwartung},
{Zuweisungsmodul.Termine, AddressOf Termine},
{Zuweisungsmodul.Ticket, AddressOf Ticket},
{Zuweisungsmodul.Umweltmanagement, AddressOf Umweltmanagement},
{Zuweisungsmodul.Sonstige, AddressOf Sonstige}}

    ''' <summary>
    ''' Runs the chosen modules for each distinct number and returns all hits with Ident filled.
    ''' Example: numbers {"100","100","200"} and modules {Abfall: Nothing, Schluesselmanagement:
    ''' {AuftragGetHistorie: ""}} run Abfall with default behaviour and only the key-history query,
    ''' once for "100" and once for "200". Rows appear grouped by number, then by module in the
    ''' order the dictionary enumerates them. This overload has no Try, so an exception raised
    ''' outside the module Subs leaves the function.
    ''' </summary>
    Public Shared Function GetZuweisungenPers(m_ds As TORTERIODataSource, tListOfPNR As List(Of String), modulesWithOptions As Dictionary(Of Zuweisungsmodul, Dictionary(Of ZuweisungsmodulOption, String))) As DataTable
        Dim dtAusgabe = CreatedtAusgabe()
        ' Number-to-Ident lookup. It is built inside the loop and applied after the loop, because
        ' the module Subs fill every output column except Ident.
        Dim Personalnummerident As New Dictionary(Of String, String)

        ' Distinct stops a repeated number from running the modules twice. It also stops
        ' Personalnummerident.Add below from throwing on a duplicate key. With {"100","100","200"}
        ' there are two passes, not three.
        For Each pnr In tListOfPNR.Distinct

            For Each [module] In modulesWithOptions
                'get method from Map
                Dim ZuweisungsmodulMethod = ZuweisungsmodulMap([module].Key) 'Method
                ' May be Nothing. The module then falls back to its defaults: Auftrag adds no
                ' status filter, and Schluesselmanagement runs all five of its queries.
                Dim options = [module].Value 'options

                ' The Sub appends directly into dtAusgabe. Because it catches its own errors, a
                ' failing module adds fewer rows but does not end the loop.
                ZuweisungsmodulMethod(m_ds, pnr, dtAusgabe, options)
            Next

            ' Runs after the modules, once per distinct number, with the number passed as a query
            ' parameter.
            Dim PersonIdent = m_ds.GetValue("select ident from t_fms_person where pnr = @pnr",
                                            m_ds.GetNewParameter("pnr", pnr))
            ' String.Format renders a Nothing argument as an empty string. A number with no
            ' t_fms_person row therefore still gets an entry, and the lookup below always finds
            ' its key.
            Personalnummerident.Add(pnr, String.Format("{0}", PersonIdent))
        Next

        ' Each output row carries a pnr taken from tListOfPNR, because AddRow and Belegung write
        ' the number they were called with, so every lookup key exists. The name "ident" resolves
        ' to the "Ident" column because DataTable column lookup falls back to a case-insensitive
        ' match.
        For Each r In dtAusgabe.Rows
            r("ident") = Personalnummerident(r("pnr"))
        Next

        Return dtAusgabe
    End Function


    ''' <summary>
    ''' Runs a fixed sequence of module Subs, without options, for each number exactly as given.
    ''' Duplicate numbers therefore yield duplicate rows, and Ident is never filled. With no
    ''' options, Auftrag applies no status filter and Schluesselmanagement runs all five key
    ''' queries.
    ''' </summary>
    Public Shared Function GetZuweisungenPers(m_ds As TORTERIODataSource, tListOfPNR As List(Of String)) As DataTable
        ' The module Subs log their own errors, so this handler sees only failures outside them,
        ' for example a Nothing list making For Each throw. It then logs the error and returns
        ' Nothing instead of a partial table.
        Try
            Dim dtAusgabe = CreatedtAusgabe()

            For Each pnr In tListOfPNR
                Abfall(m_ds, pnr, dtAusgabe)
                Alarm(m_ds, pnr, dtAusgabe)
                Aufzug(m_ds, pnr, dtAusgabe)
                Auftrag(m_ds, pnr, dtAusgabe)
                Belegung(m_ds, pnr, dtAusgabe)
                Brandschutz(m_ds, pnr, dtAusgabe)
                DOX(m_ds, pnr, dtAusgabe)
                Energiemanagement(m_ds, pnr, dtAusgabe)
                Eventmanagement(m_ds, pnr, dtAusgabe)
                Firmen(m_ds, pnr, dtAusgabe)
                Objektmanagement(m_ds, pnr, dtAusgabe)
                Parkplatz(m_ds, pnr, dtAusgabe)
                Person(m_ds, pnr, dtAusgabe)
                Vertragsmanagement(m_ds, pnr, dtAusgabe)
                Rechnungsverwaltung(m_ds, pnr, dtAusgabe)
                LiegInventar(m_ds, pnr, dtAusgabe)
                Mietmanagement(m_ds, pnr, dtAusgabe)
                Schluesselmanagement(m_ds, pnr, dtAusgabe)
                Telefonwartung(m_ds, pnr, dtAusgabe)
                Termine(m_ds, pnr, dtAusgabe)
                Ticket(m_ds, pnr, dtAusgabe)
                Umweltmanagement(m_ds, pnr, dtAusgabe)
                Sonstige(m_ds, pnr, dtAusgabe)
            Next

            Return dtAusgabe
        Catch ex As Exception
            LogHandler.ShowError(GetType(FMPerson), "Fehler " & ex.Message, ex)
            Return Nothing
        End Try
    End Function

#Region "CreatedtAusgabe"
    ''' <summary>
    ''' Defines the output schema shared by every module. pnr is the searched number, Ident is
    ''' filled only by the option-aware overload, Modulname is the module label, Wirtschaftskoerper
    ''' and Objektbez give the location, Beschreibung holds the role text passed by the caller and
    ''' Beschreibung2 holds the hit's own description. Columns added by name only are String
    ''' columns.
    ''' </summary>
    Public Shared Function CreatedtAusgabe() As DataTable
        Dim dtAusgabe As New DataTable()
        dtAusgabe.Columns.Add("pnr")
        dtAusgabe.Columns.Add("Ident")
        dtAusgabe.Columns.Add("Modulname")
        dtAusgabe.Columns.Add("Wirtschaftskoerper")
        dtAusgabe.Columns.Add("Objektbez")
        dtAusgabe.Columns.Add("Beschreibung")
        dtAusgabe.Columns.Add("Beschreibung2")
        Return dtAusgabe
    End Function
#End Region

#Region "Abfall"
    ''' <summary>
    ''' Finds waste-management area assignments whose beauftragter column contains the number.
    ''' Options is accepted only to fit the map's delegate signature and is not read.
    ''' </summary>
    Private Shared Sub Abfall(m_ds As TORTERIODataSource, tpnr As String, dtAusgabe As DataTable, Optional Options As Dictionary(Of ZuweisungsmodulOption, String) = Nothing)

        Try
            Dim tSQL As String = ""

            ' zuw.* is selected, but AddRow reads only wirtschaftskoerper, objektbez and
            ' beschreibung. beschreibung is the literal '', so Beschreibung2 stays empty for these
            ' hits.
            tSQL = " select zuw.*,lieg.Wirtschaftskoerper,obj.BEZ as objektbez,'' as beschreibung" & vbNewLine
            tSQL = tSQL & "from T_ABM_BereichLiegZuw  zuw" & vbNewLine
            ' RKV_ID is sliced by position: characters 1 to 6 give the property key and characters
            ' 8 to 10 give the object key, with character 7 skipped. For a value like 123456A789,
            ' LIEGID is 123456 and OBJID is 789. The left joins keep a hit even when no property
            ' or object matches; its location columns are then NULL, which AddRow writes as empty
            ' text.
            tSQL = tSQL & "left join T_LIEGENSCHAFT lieg on lieg.LIEGID = LEFT(zuw.RKV_ID,6)" & vbNewLine
            tSQL = tSQL & "left join T_OBJEKT obj on obj.LIEGID = lieg.LIEGID and obj.OBJID = substring(zuw.rkv_id,8,3)" & vbNewLine
            ' LIKE '%…%' is a substring match, so number 12 also hits a value of 1234 or a list
            ' such as 7;12;9. Replace doubles every apostrophe so that a quote inside the number
            ' stays within the SQL string literal. The module queries below use the same pattern.
            tSQL = tSQL & "where beauftragter like '%" & Replace(tpnr, "'", "''") & "%'" & vbNewLine
            Dim dtTemp = m_ds.RunQuery(tSQL)
            AddRow(dtAusgabe, "Abfallamanagement", dtTemp, "Abfallbeauftragter", tpnr)
        Catch ex As Exception
            LogHandler.ShowError(GetType(FMPerson), "Fehler beim Auslesen der Abfalldaten " & ex.Message, ex)
        End Try

    End Sub

#End Region

#Region "Alarm"
    ''' <summary>
    ''' Finds alarm texts whose editors column contains the number.
    ''' </summary>
    Private Shared Sub Alarm(m_ds As TORTERIODataSource, tpnr As String, dtAusgabe As DataTable, Optional Options As Dictionary(Of ZuweisungsmodulOption, String) = Nothing)

        Try
            Dim tSQL As String = "select zuw.*,lieg.Wirtschaftskoerper,obj.BEZ as objektbez,'' as beschreibung" & vbNewLine
            tSQL = tSQL & "from T_ALARMAN_TEXT  zuw" & vbNewLine
            ' Here the location comes from the first ten characters of FILENAME, sliced with the
            ' same 1–6 and 8–10 positions used for RKV_ID elsewhere.
            tSQL = tSQL & "left join T_LIEGENSCHAFT lieg on lieg.LIEGID = LEFT(zuw.FILENAME,6)" & vbNewLine
            tSQL = tSQL & "left join T_OBJEKT obj on obj.LIEGID = lieg.LIEGID and obj.OBJID = substring(zuw.FILENAME,8,3)" & vbNewLine
            tSQL = tSQL & "where editors like '%" & Replace(tpnr, "'", "''") & "%'" & vbNewLine
            Dim dtTemp = m_ds.RunQuery(tSQL)
            AddRow(dtAusgabe, "Alarmierungsmanagement", dtTemp, "Zuständige Personen", tpnr)
        Catch ex As Exception
            LogHandler.ShowError(GetType(FMPerson), "Fehler beim Auslesen der Alarmierungsdaten " & ex.Message, ex)
        End Try

    End Sub

#End Region

#Region "Aufzug"
    ''' <summary>
    ''' Adds up to three groups of lift hits: internal maintenance staff, then the WAERTER_1 and
    ''' WAERTER_3 keeper columns of the lift itself.
    ''' </summary>
    Private Shared Sub Aufzug(m_ds As TORTERIODataSource, tpnr As String, dtAusgabe As DataTable, Optional Options As Dictionary(Of ZuweisungsmodulOption, String) = Nothing)

        Try
            Dim tSQL As String = ""

            ' Maintenance rows reach the lift through LiftID = AUTO_ID, and the lift's LIFT_ID,
            ' not the maintenance row, gives the location. If art or BESCHREIBUNG is NULL, the +
            ' concatenation yields NULL under SQL Server's default setting, and AddRow then writes
            ' an empty description.
            tSQL = "select zuw.*,lieg.Wirtschaftskoerper,obj.BEZ as objektbez,aufzug.art + ' | ' + aufzug.BESCHREIBUNG as beschreibung" & vbNewLine
            tSQL = tSQL & "from T_AUFZUG_WARTUNG  zuw" & vbNewLine
            tSQL = tSQL & "left join T_AUFZUG aufzug on zuw.LiftID = aufzug.AUTO_ID" & vbNewLine
            tSQL = tSQL & "left join T_LIEGENSCHAFT lieg on lieg.LIEGID = LEFT(aufzug.LIFT_ID,6)" & vbNewLine
            tSQL = tSQL & "left join T_OBJEKT obj on obj.LIEGID = lieg.LIEGID and obj.OBJID = substring(aufzug.LIFT_ID,8,3)" & vbNewLine
            tSQL = tSQL & " where pnr like '%" & Replace(tpnr, "'", "''") & "%'"
            Dim dtTemp = m_ds.RunQuery(tSQL)

            AddRow(dtAusgabe, "Aufzugsmanagement", dtTemp, "Personen für die Interne Wartung", tpnr)

            ' The T_FMS_Person join compares pers.PNR only with the searched number and not with
            ' any lift column. Every lift hit therefore gets that person's IDENT as its
            ' description, and several person rows with the same PNR would repeat each hit.
            tSQL = "select lieg.Wirtschaftskoerper, obj.BEZ as objektbez, pers.IDENT as beschreibung  from T_AUFZUG zuw" & vbNewLine
            tSQL = tSQL & "left join T_LIEGENSCHAFT lieg on lieg.LIEGID = LEFT(zuw.LIFT_ID,6)" & vbNewLine
            tSQL = tSQL & "left join T_OBJEKT obj on obj.LIEGID = lieg.LIEGID and obj.OBJID = substring(zuw.LIFT_ID,8,3)" & vbNewLine
            tSQL = tSQL & "left join T_FMS_Person pers on pers.PNR = '" & Replace(tpnr, "'", "''") & "'" & vbNewLine
            tSQL = tSQL & " where WAERTER_1 like '%" & Replace(tpnr, "'", "''") & "%'"
            dtTemp = m_ds.RunQuery(tSQL)

            AddRow(dtAusgabe, "Aufzugsmanagement", dtTemp, "Wärter1", tpnr)

            ' Same query shape as the WAERTER_1 query, tested against WAERTER_3.
            tSQL = "select lieg.Wirtschaftskoerper, obj.BEZ as objektbez, pers.IDENT as beschreibung   from T_AUFZUG zuw" & vbNewLine
            tSQL = tSQL & "left join T_LIEGENSCHAFT lieg on lieg.LIEGID = LEFT(zuw.LIFT_ID,6)" & vbNewLine
            tSQL = tSQL & "left join T_OBJEKT obj on obj.LIEGID = lieg.LIEGID and obj.OBJID = substring(zuw.LIFT_ID,8,3)" & vbNewLine
            tSQL = tSQL & "left join T_FMS_Person pers on pers.PNR = '" & Replace(tpnr, "'", "''") & "'" & vbNewLine
            tSQL = tSQL & " where WAERTER_3 like '%" & Replace(tpnr, "'", "''") & "%'"
            dtTemp = m_ds.RunQuery(tSQL)

            AddRow(dtAusgabe, "Aufzugsmanagement", dtTemp, "Wärter3", tpnr)
        Catch ex As Exception
            LogHandler.ShowError(GetType(FMPerson), "Fehler beim Auslesen der Aufzugsdaten" & ex.Message, ex)
        End Try

    End Sub

#End Region

#Region "Auftrag"
    ''' <summary>
    ''' Finds orders where the number appears as client, processor or executor, saved order filters
    ''' that contain it, and order-capture entries naming it as client. An optional status list
    ''' removes orders from the three ATV_Auftrag queries.
    ''' </summary>
    Private Shared Sub Auftrag(m_ds As TORTERIODataSource, tpnr As String, dtAusgabe As DataTable, Optional Options As Dictionary(Of ZuweisungsmodulOption, String) = Nothing)

        Try
            Dim statusToExclude As String = ""
            Dim option_AuftragStatusNumsToExcludeProperty As Boolean = False
            If Options IsNot Nothing Then
                ' TryGetValue returns True only when the key is present, and then fills
                ' statusToExclude with the raw option text.
                option_AuftragStatusNumsToExcludeProperty = Options.TryGetValue(ZuweisungsmodulOption.AuftragStatusNumsToExcludeProperty, statusToExclude)
                ' Normalises a list separated by ';' or ','. For example, "3; 5,,7" splits into
                ' "3", " 5" and "7" (the empty piece is dropped), each piece is trimmed, parsed as
                ' Long and written out invariantly, giving "3,5,7". Parsing means only whole
                ' numbers reach the SQL text. A non-numeric piece makes Long.Parse throw, the
                ' catch below logs it, and this module adds no rows.
                If option_AuftragStatusNumsToExcludeProperty Then statusToExclude = String.Join(",", statusToExclude.Split(New Char() {";"c, ","c}, StringSplitOptions.RemoveEmptyEntries).Select(Function(s) Long.Parse(s.Trim(), Globalization.CultureInfo.InvariantCulture).ToString(Globalization.CultureInfo.InvariantCulture)))
            End If

            Dim tSQL As String = ""

            tSQL = "select zuw.*, '' as Wirtschaftskoerper, '' as objektbez, Auftragsnummer as beschreibung" & vbNewLine
            tSQL = tSQL & "from ATV_Auftrag zuw" & vbNewLine
            tSQL = tSQL & " where Auftraggeber like '%" & Replace(tpnr, "'", "''") & "%'"
            ' Built in every case but appended only when the option is set. With "3,5,7" it keeps
            ' an order only if its own statusnum and the statusnum of the row whose id equals its
            ' parentid are both outside 3, 5 and 7. If either value is NULL, for instance when no
            ' parent row exists, NOT IN is not true and the order is left out.
            Dim andNotExists = String.Format(" and (statusnum not in ({0}) and (select top 1 statusnum from atv_auftrag where id = zuw.parentid) not in ({1})) ", statusToExclude, statusToExclude)
            ' The status filter applies to the three ATV_Auftrag queries only. The ATV_Filter and
            ' ATB_Auftragserfassung queries below ignore the option.
            If option_AuftragStatusNumsToExcludeProperty Then tSQL &= andNotExists
            Dim dtTemp = m_ds.RunQuery(tSQL)
            AddRow(dtAusgabe, "Auftragsverwaltung", dtTemp, "Auftraggeber", tpnr)


            tSQL = "select zuw.*, '' as Wirtschaftskoerper, '' as objektbez, Auftragsnummer as beschreibung" & vbNewLine
            tSQL = tSQL & "from ATV_Auftrag zuw" & vbNewLine
            tSQL = tSQL & " where Bearbeiter like '%" & Replace(tpnr, "'", "''") & "%'"
            If option_AuftragStatusNumsToExcludeProperty Then tSQL &= andNotExists
            dtTemp = m_ds.RunQuery(tSQL)

            AddRow(dtAusgabe, "Auftragsverwaltung", dtTemp, "Bearbeiter", tpnr)
            tSQL = "select zuw.*, '' as Wirtschaftskoerper, '' as objektbez, Auftragsnummer as beschreibung" & vbNewLine
            tSQL = tSQL & "from ATV_Auftrag zuw" & vbNewLine
            tSQL = tSQL & " where Ausfuehrende like '%" & Replace(tpnr, "'", "''") & "%'"

            If option_AuftragStatusNumsToExcludeProperty Then tSQL &= andNotExists
            dtTemp = m_ds.RunQuery(tSQL)

            AddRow(dtAusgabe, "Auftragsverwaltung", dtTemp, "Ausführender", tpnr)

            ' Saved order filters whose Value contains the number; the name of the filtered column
            ' becomes the description.
            tSQL = "select '' as Wirtschaftskoerper,'' as objektbez, [Column] as beschreibung" & vbNewLine
            tSQL = tSQL & "from ATV_Filter" & vbNewLine
            tSQL = tSQL & " where Value like '%" & Replace(tpnr, "'", "''") & "%'"
            dtTemp = m_ds.RunQuery(tSQL)

            AddRow(dtAusgabe, "Auftragsverwaltung", dtTemp, "Filter", tpnr)

            ' Order-capture entries whose Auftraggeber contains the number, listed under their own
            ' module label, Auftragserfassung.
            tSQL = "select '' as Wirtschaftskoerper,'' as objektbez, Auftragsnummer as beschreibung" & vbNewLine
            tSQL = tSQL & "from ATB_Auftragserfassung" & vbNewLine
            tSQL = tSQL & " where Auftraggeber like '%" & Replace(tpnr, "'", "''") & "%'"
            dtTemp = m_ds.RunQuery(tSQL)

            AddRow(dtAusgabe, "Auftragserfassung", dtTemp, "Auftraggeber", tpnr)
        Catch ex As Exception
            LogHandler.ShowError(GetType(FMPerson), "Fehler beim Auslesen der Auftragsdaten" & ex.Message, ex)
        End Try

    End Sub

#End Region

#Region "Belegung"
    ''' <summary>
    ''' Adds the number's cost-centre links and its workplace occupancies from the active
    ''' room-planning data.
    ''' </summary>
    Private Shared Sub Belegung(m_ds As TORTERIODataSource, tpnr As String, dtAusgabe As DataTable, Optional Options As Dictionary(Of ZuweisungsmodulOption, String) = Nothing)

        Try
            Dim tSQL As String = ""

            ' These hits are written directly, not through AddRow, so that kosten_id can become
            ' part of the role text. For example, kosten_id 42 gives "Person zur Kostenstelle
            ' (42)". Beschreibung2 and Ident are left unset on these rows.
            tSQL = "select zuw.*,'' as beschreibung from T_FM_BELEGKOSTEN_PERS  zuw" & vbNewLine
            tSQL = tSQL & " where pnr like '%" & Replace(tpnr, "'", "''") & "%'"
            Dim dtTemp = m_ds.RunQuery(tSQL)
            If dtTemp.Rows.Count > 0 Then
                For Each r As DataRow In dtTemp.Rows
                    Dim newRow = dtAusgabe.NewRow()
                    newRow("pnr") = tpnr
                    newRow("Modulname") = "Belegungsmanagement"
                    newRow("Wirtschaftskoerper") = ""
                    newRow("Objektbez") = ""
                    newRow("Beschreibung") = "Person zur Kostenstelle (" & r("kosten_id") & ")"

                    dtAusgabe.Rows.Add(newRow)
                Next

            End If


            ' distinct folds identical result rows into one. The door number is reached through
            ' T_FM_BELEGPERS_RAUM, matched on both room number and version, and then QRR_RAUM. A
            ' NULL door number, room number or version name turns the whole + built description
            ' NULL, which AddRow writes as empty text.
            tSQL = "select distinct pers.PNR,pers.RKV_ID,lieg.Wirtschaftskoerper,obj.BEZ as objektbez," & vbNewLine
            tSQL = tSQL & "'Türsnr: ' + QRR.tuersnr + ' | Raumnr:' + convert(nvarchar,pers.RAUMNR) + ' | Version:' +vers.name as beschreibung,pers.VERSION_ID" & vbNewLine
            tSQL = tSQL & "from T_FM_BELEGPERS pers" & vbNewLine
            tSQL = tSQL & "left join T_FM_VERSION vers on pers.VERSION_ID = vers.ID" & vbNewLine
            tSQL = tSQL & " left join T_LIEGENSCHAFT lieg on lieg.LIEGID = LEFT(pers.RKV_ID,6) " & vbNewLine
            tSQL = tSQL & " left join T_OBJEKT obj on obj.LIEGID = lieg.LIEGID and obj.OBJID = substring(pers.RKV_ID,8,3) " & vbNewLine
            tSQL = tSQL & "Left Join T_FM_BELEGPERS_RAUM persR on persR.RAUMNR = pers.RAUMNR And persR.VERSION_ID = pers.VERSION_ID" & vbNewLine
            tSQL = tSQL & "Left Join QRR_RAUM qrr on qrr.RKV_ID = persR.RKV_ID" & vbNewLine
            ' apfrei=0 keeps only occupancy rows with that flag cleared.
            tSQL = tSQL & " where pnr like '%" & Replace(tpnr, "'", "''") & "%' and apfrei=0"
            dtTemp = m_ds.RunQuery(tSQL)

            ' Occupancy hits use the module label Belegungsmanagement, the same one the
            ' cost-centre rows above use.
            AddRow(dtAusgabe, "Belegungsmanagement", dtTemp, "Belegung", tpnr)
        Catch ex As Exception
            LogHandler.ShowError(GetType(FMPerson), "Fehler beim Auslesen der Belegungsdaten" & ex.Message, ex)
        End Try

    End Sub

#End Region

#Region "Brandschutz"
    ''' <summary>
    ''' Checks six person columns of t_brandschutz and the fire-safety training records. Location
    ''' comes straight from the LIEGID and Objekt_ID columns instead of from a sliced id.
    ''' </summary>
    Private Shared Sub Brandschutz(m_ds As TORTERIODataSource, tpnr As String, dtAusgabe As DataTable, Optional Options As Dictionary(Of ZuweisungsmodulOption, String) = Nothing)

        Try
            Dim tSQL As String = ""

            ' The six t_brandschutz queries share this shape and differ only in the column tested
            ' in the WHERE clause. Their description is '', so Beschreibung2 stays empty and only
            ' the role text tells the hits apart.
            tSQL = "select  pers.bs_bsb_gesondert,pers.LIEGID,lieg.Wirtschaftskoerper,obj.BEZ as objektbez,'' as beschreibung" & vbNewLine
            tSQL = tSQL & " from t_brandschutz pers" & vbNewLine
            tSQL = tSQL & " left join T_LIEGENSCHAFT lieg on lieg.LIEGID = pers.LIEGID" & vbNewLine
            tSQL = tSQL & " left join T_OBJEKT obj on obj.LIEGID = lieg.LIEGID and obj.OBJID = pers.Objekt_ID" & vbNewLine
            tSQL = tSQL & " where bs_bsb_gesondert like '%" & Replace(tpnr, "'", "''") & "%'"
            Dim dtTemp = m_ds.RunQuery(tSQL)

            AddRow(dtAusgabe, "Brandschutzmanagement", dtTemp, "Brandschutzbeauftragter über gesondertem Auftrag", tpnr)


            tSQL = "select  pers.bs_bsb_gesondert,pers.LIEGID,lieg.Wirtschaftskoerper,obj.BEZ as objektbez,'' as beschreibung" & vbNewLine
            tSQL = tSQL & " from t_brandschutz pers" & vbNewLine
            tSQL = tSQL & " left join T_LIEGENSCHAFT lieg on lieg.LIEGID = pers.LIEGID" & vbNewLine
            tSQL = tSQL & " left join T_OBJEKT obj on obj.LIEGID = lieg.LIEGID and obj.OBJID = pers.Objekt_ID" & vbNewLine
            tSQL = tSQL & " where bs_bswart like '%" & Replace(tpnr, "'", "''") & "%'"
            dtTemp = m_ds.RunQuery(tSQL)

            AddRow(dtAusgabe, "Brandschutzmanagement", dtTemp, "Brandschutzwart", tpnr)

            ' The training hit reaches its property and object through the fire-safety record the
            ' training belongs to (Brs_AutoID to Auto_id).
            tSQL = "select lieg.Wirtschaftskoerper,obj.BEZ as objektbez" & vbNewLine
            tSQL = tSQL & ",Objecttype," & vbNewLine
            ' Objecttype 1 to 4 each append a bracketed role to the training name; for example,
            ' type 2 with training name X gives "X (BSB Stellvertreter)". Any other type gives ''.
            ' A NULL training name makes the result NULL, which AddRow writes as empty text.
            tSQL = tSQL & "case when Objecttype = 1 " & vbNewLine
            tSQL = tSQL & "	then   schulungsname + ' (Brandschutzbeauftrager)'	 else " & vbNewLine
            tSQL = tSQL & "		 case when Objecttype=2 then  Schulungsname + ' (BSB Stellvertreter)' else" & vbNewLine
            tSQL = tSQL & "			case when objecttype =3 then  schulungsname + ' (Brandschutzbeauftragter gesonderter Auftrag)' else" & vbNewLine
            tSQL = tSQL & "				case when Objecttype = 4 then  Schulungsname + ' (Brandschutzwart)' else '' " & vbNewLine
            tSQL = tSQL & "				end" & vbNewLine
            tSQL = tSQL & "			end " & vbNewLine
            tSQL = tSQL & "		end " & vbNewLine
            tSQL = tSQL & "	 end as beschreibung" & vbNewLine
            tSQL = tSQL & " from T_Brandschutz_Schulung schulung" & vbNewLine
            tSQL = tSQL & " left join T_Brandschutz brand on schulung.Brs_AutoID = brand.Auto_id" & vbNewLine
            tSQL = tSQL & " left join T_LIEGENSCHAFT lieg on lieg.LIEGID = brand.LIEGID" & vbNewLine
            tSQL = tSQL & " left join T_OBJEKT obj on obj.LIEGID = lieg.LIEGID and obj.OBJID = brand.Objekt_ID" & vbNewLine
            tSQL = tSQL & " where pnr like '%" & Replace(tpnr, "'", "''") & "%'"
            dtTemp = m_ds.RunQuery(tSQL)

            AddRow(dtAusgabe, "Brandschutzmanagement", dtTemp, "Brandschutzschulung", tpnr)


            tSQL = "select  pers.bs_bsb_gesondert,pers.LIEGID,lieg.Wirtschaftskoerper,obj.BEZ as objektbez,'' as beschreibung" & vbNewLine
            tSQL = tSQL & " from t_brandschutz pers" & vbNewLine
            tSQL = tSQL & " left join T_LIEGENSCHAFT lieg on lieg.LIEGID = pers.LIEGID" & vbNewLine
            tSQL = tSQL & " left join T_OBJEKT obj on obj.LIEGID = lieg.LIEGID and obj.OBJID = pers.Objekt_ID" & vbNewLine
            tSQL = tSQL & " where bs_beauf like '%" & Replace(tpnr, "'", "''") & "%'"
            dtTemp = m_ds.RunQuery(tSQL)

            AddRow(dtAusgabe, "Brandschutzmanagement", dtTemp, "Brandschutzbeauftragter", tpnr)

            tSQL = "select  pers.bs_bsb_gesondert,pers.LIEGID,lieg.Wirtschaftskoerper,obj.BEZ as objektbez,'' as beschreibung" & vbNewLine
            tSQL = tSQL & " from t_brandschutz pers" & vbNewLine
            tSQL = tSQL & " left join T_LIEGENSCHAFT lieg on lieg.LIEGID = pers.LIEGID" & vbNewLine
            tSQL = tSQL & " left join T_OBJEKT obj on obj.LIEGID = lieg.LIEGID and obj.OBJID = pers.Objekt_ID" & vbNewLine
            tSQL = tSQL & " where bs_beauf_stv like '%" & Replace(tpnr, "'", "''") & "%'"
            dtTemp = m_ds.RunQuery(tSQL)

            AddRow(dtAusgabe, "Brandschutzmanagement", dtTemp, "Brandschutzbeauftragter Stv.", tpnr)

            tSQL = "select  pers.bs_bsb_gesondert,pers.LIEGID,lieg.Wirtschaftskoerper,obj.BEZ as objektbez,'' as beschreibung" & vbNewLine
            tSQL = tSQL & " from t_brandschutz pers" & vbNewLine
            tSQL = tSQL & " left join T_LIEGENSCHAFT lieg on lieg.LIEGID = pers.LIEGID" & vbNewLine
            tSQL = tSQL & " left join T_OBJEKT obj on obj.LIEGID = lieg.LIEGID and obj.OBJID = pers.Objekt_ID" & vbNewLine
            tSQL = tSQL & " where bs_naechste_FW like '%" & Replace(tpnr, "'", "''") & "%'"
            dtTemp = m_ds.RunQuery(tSQL)

            AddRow(dtAusgabe, "Brandschutzmanagement", dtTemp, "Brandschutz wer wird alarmiert", tpnr)

            tSQL = "select  pers.bs_bsb_gesondert,pers.LIEGID,lieg.Wirtschaftskoerper,obj.BEZ as objektbez,'' as beschreibung" & vbNewLine
            tSQL = tSQL & " from t_brandschutz pers" & vbNewLine
            tSQL = tSQL & " left join T_LIEGENSCHAFT lieg on lieg.LIEGID = pers.LIEGID" & vbNewLine
            tSQL = tSQL & " left join T_OBJEKT obj on obj.LIEGID = lieg.LIEGID and obj.OBJID = pers.Objekt_ID" & vbNewLine
            tSQL = tSQL & " where PersErinnerung like '%" & Replace(tpnr, "'", "''") & "%'"
            dtTemp = m_ds.RunQuery(tSQL)

            AddRow(dtAusgabe, "Brandschutzmanagement", dtTemp, "Brandschutz wer wird erinnert", tpnr)
        Catch ex As Exception
            LogHandler.ShowError(GetType(FMPerson), "Fehler beim Auslesen der Brandschutzdaten " & ex.Message, ex)
        End Try

    End Sub

#End Region

#Region "DOX"
    ''' <summary>
    ''' Searches tables in the TORTERIO_dox schema: tester records, contact and function-holder
    ''' columns, assigned element values and initial tests. Its rows use the module labels DOX-WI
    ''' and DOX-MGDD.
    ''' </summary>
    Private Shared Sub DOX(m_ds As TORTERIODataSource, tpnr As String, dtAusgabe As DataTable, Optional Options As Dictionary(Of ZuweisungsmodulOption, String) = Nothing)

        Try
            Dim tSQL As String = ""

            ' HID, PRUEF_ART and PRUEF_GRUND are converted to varchar so that + joins them as text
            ' instead of trying numeric addition. A NULL in any part empties the whole
            ' description.
            tSQL = "select '' as Wirtschaftskoerper,'' as objektbez, + '(HID: ' + convert(varchar,HID) + ' | Art: ' + CONVERT(varchar, PRUEF_ART) + ' | Grund: ' + convert(varchar,PRUEF_GRUND) + ')' as beschreibung from TORTERIO_dox.OT_WI_GEPRUEF" & vbNewLine
            tSQL = tSQL & " where PRUEFER like '%" & Replace(tpnr, "'", "''") & "%'"
            Dim dtTemp = m_ds.RunQuery(tSQL)

            AddRow(dtAusgabe, "DOX-WI", dtTemp, "Prüfer", tpnr)

            ' Contact hits get their Name through pidx, joined on HID.
            tSQL = "select '' as Wirtschaftskoerper,'' as objektbez, '(HID: ' + com.HID + ' | Name: ' + Name + ')' as beschreibung from TORTERIO_dox.OT_WI_COMMON com" & vbNewLine
            tSQL = tSQL & "left join torterio_dox.pidx pidx on com.hid = pidx.hid" & vbNewLine
            tSQL = tSQL & " where Ansprechpartner_PNR like '%" & Replace(tpnr, "'", "''") & "%'"

            dtTemp = m_ds.RunQuery(tSQL)

            AddRow(dtAusgabe, "DOX-WI", dtTemp, "Ansprechpartner", tpnr)

            ' Function-holder hits join PIDX on UID rather than on HID, unlike the contact query
            ' above.
            tSQL = "select '' as Wirtschaftskoerper,'' as objektbez, com.Typenbezeichnung + ', ' + pid.NAME as beschreibung from TORTERIO_DOX.OT_WI_COMMON com" & vbNewLine
            tSQL = tSQL & "left join torterio_dox.PIDX pid on com.UID = pid.UID" & vbNewLine
            tSQL = tSQL & "where com.Funktionstraeger_PNR like '%" & Replace(tpnr, "'", "''") & "%'"
            dtTemp = m_ds.RunQuery(tSQL)

            AddRow(dtAusgabe, "DOX-WI", dtTemp, "Funktionsträger", tpnr)


            ' Any assigned element value that contains the number counts as a hit, whatever the
            ' element is; the role text is simply "Value".
            tSQL = "select '' as Wirtschaftskoerper,'' as objektbez, '(HID: ' + HID + ' | Name: ' + NAME + ')' as beschreibung  from [TORTERIO_DOX].[OT_MT_ASSIGN_ELEMENTDATA] el" & vbNewLine
            tSQL = tSQL & "left join TORTERIO_dox.pidx pidx on el.PIDX_UID = pidx.UID" & vbNewLine
            tSQL = tSQL & " where value like '%" & Replace(tpnr, "'", "''") & "%'"
            dtTemp = m_ds.RunQuery(tSQL)

            AddRow(dtAusgabe, "DOX-WI", dtTemp, "Value", tpnr)

            ' Initial-test hits are listed under DOX-MGDD; PRUEF_DAT is converted to text so that
            ' it can be concatenated.
            tSQL = "select '' as Wirtschaftskoerper,'' as objektbez, '(HID: ' + HID + ' | Prüfdatum: ' + convert(varchar,PRUEF_DAT) + ')' as beschreibung from TORTERIO_dox.OT_MGD_ERSTPRUEF" & vbNewLine
            tSQL = tSQL & " where PRUEFER like '%" & Replace(tpnr, "'", "''") & "%'"
            dtTemp = m_ds.RunQuery(tSQL)

            AddRow(dtAusgabe, "DOX-MGDD", dtTemp, "Prüfer", tpnr)
        Catch ex As Exception
            LogHandler.ShowError(GetType(FMPerson), "Fehler beim Auslesen der Dox-Daten " & ex.Message, ex)
        End Try

    End Sub

#End Region

#Region "Energiemanagement"
    ''' <summary>
    ''' Finds meters the number edits and billing units (EBB) where it is responsible 1 or 2, or
    ''' data supplier 1, 2 or 3. All location data comes from the EBB's LIEGID.
    ''' </summary>
    Private Shared Sub Energiemanagement(m_ds As TORTERIODataSource, tpnr As String, dtAusgabe As DataTable, Optional Options As Dictionary(Of ZuweisungsmodulOption, String) = Nothing)

        Try
            Dim tSQL As String = ""

            ' Meter hits reach their EBB through EBB_ID and describe it as EBB name, meter number
            ' and meter name. A NULL in any of these parts empties the description.
            tSQL = "select lieg.Wirtschaftskoerper,obj.BEZ as objektbez" & vbNewLine
            tSQL = tSQL & ",'EBB-Bezeichnung: ' + ebb.BEZEICHNUNG + ' | Zählernr.: ' + zae.ZAEHLER_NR + ' | Zählername: '   + zae.ZAEHLER_NAME as beschreibung" & vbNewLine
            tSQL = tSQL & "  from T_EM_ZAEHLER zae" & vbNewLine
            tSQL = tSQL & " left join T_EM_EBB ebb on zae.EBB_ID = ebb.EBB_ID" & vbNewLine
            tSQL = tSQL & " left join T_LIEGENSCHAFT lieg on lieg.LIEGID = ebb.LIEGID" & vbNewLine
            tSQL = tSQL & " left join T_OBJEKT obj on obj.LIEGID = lieg.LIEGID and obj.OBJID = substring(ebb.LIEGID,8,3)" & vbNewLine
            tSQL = tSQL & " where bearbeiter like  '%" & Replace(tpnr, "'", "''") & "%'"
            Dim dtTemp = m_ds.RunQuery(tSQL)

            AddRow(dtAusgabe, "Energiemanagement", dtTemp, "Bearbeiter Zähler", tpnr)


            ' The five EBB queries that follow share this shape and differ only in the person
            ' column tested.
            tSQL = "select lieg.Wirtschaftskoerper,obj.BEZ as objektbez,ebb.BEZEICHNUNG as beschreibung" & vbNewLine
            tSQL = tSQL & " from T_EM_ebb ebb" & vbNewLine
            tSQL = tSQL & " left join T_LIEGENSCHAFT lieg on lieg.LIEGID = ebb.LIEGID" & vbNewLine
            tSQL = tSQL & " left join T_OBJEKT obj on obj.LIEGID = lieg.LIEGID and obj.OBJID = substring(ebb.LIEGID,8,3)" & vbNewLine
            tSQL = tSQL & " where verantwortlich1  like  '%" & Replace(tpnr, "'", "''") & "%'"
            dtTemp = m_ds.RunQuery(tSQL)

            AddRow(dtAusgabe, "Energiemanagement", dtTemp, "Verantwortlicher 1", tpnr)


            tSQL = "select lieg.Wirtschaftskoerper,obj.BEZ as objektbez,ebb.BEZEICHNUNG as beschreibung" & vbNewLine
            tSQL = tSQL & " from T_EM_ebb ebb" & vbNewLine
            tSQL = tSQL & " left join T_LIEGENSCHAFT lieg on lieg.LIEGID = ebb.LIEGID" & vbNewLine
            tSQL = tSQL & " left join T_OBJEKT obj on obj.LIEGID = lieg.LIEGID and obj.OBJID = substring(ebb.LIEGID,8,3)" & vbNewLine
            tSQL = tSQL & " where verantwortlich2  like  '%" & Replace(tpnr, "'", "''") & "%'"
            dtTemp = m_ds.RunQuery(tSQL)

            AddRow(dtAusgabe, "Energiemanagement", dtTemp, "Verantwortlicher 2", tpnr)


            tSQL = "select lieg.Wirtschaftskoerper,obj.BEZ as objektbez,ebb.BEZEICHNUNG as beschreibung" & vbNewLine
            tSQL = tSQL & " from T_EM_ebb ebb" & vbNewLine
            tSQL = tSQL & " left join T_LIEGENSCHAFT lieg on lieg.LIEGID = ebb.LIEGID" & vbNewLine
            tSQL = tSQL & " left join T_OBJEKT obj on obj.LIEGID = lieg.LIEGID and obj.OBJID = substring(ebb.LIEGID,8,3)" & vbNewLine
            tSQL = tSQL & " where DatenlieferantPNR  like  '%" & Replace(tpnr, "'", "''") & "%'"
            dtTemp = m_ds.RunQuery(tSQL)

            AddRow(dtAusgabe, "Energiemanagement", dtTemp, "Datenlieferant", tpnr)


            tSQL = "select lieg.Wirtschaftskoerper,obj.BEZ as objektbez,ebb.BEZEICHNUNG as beschreibung" & vbNewLine
            tSQL = tSQL & " from T_EM_ebb ebb" & vbNewLine
            tSQL = tSQL & " left join T_LIEGENSCHAFT lieg on lieg.LIEGID = ebb.LIEGID" & vbNewLine
            tSQL = tSQL & " left join T_OBJEKT obj on obj.LIEGID = lieg.LIEGID and obj.OBJID = substring(ebb.LIEGID,8,3)" & vbNewLine
            tSQL = tSQL & " where DatenlieferantPNR2  like  '%" & Replace(tpnr, "'", "''") & "%'"
            dtTemp = m_ds.RunQuery(tSQL)

            AddRow(dtAusgabe, "Energiemanagement", dtTemp, "Datenlieferant2", tpnr)


            tSQL = "select lieg.Wirtschaftskoerper,obj.BEZ as objektbez,ebb.BEZEICHNUNG as beschreibung" & vbNewLine
            tSQL = tSQL & " from T_EM_ebb ebb" & vbNewLine
            tSQL = tSQL & " left join T_LIEGENSCHAFT lieg on lieg.LIEGID = ebb.LIEGID" & vbNewLine
            tSQL = tSQL & " left join T_OBJEKT obj on obj.LIEGID = lieg.LIEGID and obj.OBJID = substring(ebb.LIEGID,8,3)" & vbNewLine
            tSQL = tSQL & " where DatenlieferantPNR3  like  '%" & Replace(tpnr, "'", "''") & "%'"
            dtTemp = m_ds.RunQuery(tSQL)
            AddRow(dtAusgabe, "Energiemanagement", dtTemp, "Datenlieferant3", tpnr)
        Catch ex As Exception
            LogHandler.ShowError(GetType(FMPerson), "Fehler beim Auslesen der Energiemanagementdaten " & ex.Message, ex)
        End Try


    End Sub

#End Region

#Region "Eventmanagement"
    ''' <summary>
    ''' Finds courses the number is responsible for and course dates it is assigned to.
    ''' </summary>
    Private Shared Sub Eventmanagement(m_ds As TORTERIODataSource, tpnr As String, dtAusgabe As DataTable, Optional Options As Dictionary(Of ZuweisungsmodulOption, String) = Nothing)

        Try
            Dim tSQL As String = ""
            tSQL = tSQL & "select '' as wirtschaftskoerper,'' as objektbez, +  kurs.grpid + ' | ' + kurs.Langbez as beschreibung" & vbNewLine
            tSQL = tSQL & " from T_evm_kurse kurs" & vbNewLine
            ' This match has no leading %, so only values starting with the number count: 12
            ' matches 123 but not 912. The third query below tests the same column with a
            ' substring match, so one course can appear under both role texts.
            tSQL = tSQL & " where kurs.Kursverantwortlicher like '" & Replace(tpnr, "'", "''") & "%'" & vbNewLine
            Dim dtTemp = m_ds.RunQuery(tSQL)

            AddRow(dtAusgabe, "Eventmanagement", dtTemp, "Kursverantwortlicher", tpnr)

            tSQL = "select '' as wirtschaftskoerper,'' as objektbez," & vbNewLine
            ' Style 104 of convert renders the dates as dd.mm.yyyy. A NULL course name, date
            ' description or date makes the whole + expression, and therefore the description,
            ' empty.
            tSQL = tSQL & "'Kurs: ' + kurs.Langbez + ' | Termine: ' + termin.Terminbeschreibung + ' (' + convert(nvarchar,termin.TerminVon,104) + '-' + convert(nvarchar,termin.TerminBis,104) + ')'  as beschreibung,pnr" & vbNewLine
            tSQL = tSQL & " from T_EVM_KURS_PNR_ZUW zuw" & vbNewLine
            tSQL = tSQL & " left join T_EVM_KURSE kurs on Kurs.autoid= zuw.KursID" & vbNewLine
            tSQL = tSQL & " left join T_EVM_TERMIN termin on termin.AutoID = zuw.TerminID" & vbNewLine
            tSQL = tSQL & " where zuw.PNR like '%" & Replace(tpnr, "'", "''") & "%'" & vbNewLine

            dtTemp = m_ds.RunQuery(tSQL)

            AddRow(dtAusgabe, "Eventmanagement", dtTemp, "Welchem Termin ist der Benutzer noch zugewiesen", tpnr)

            tSQL = "select '' as Wirtschaftskoerper,'' as objektbez, " & vbNewLine
            tSQL = tSQL & "'Kurs: ' + kurs.Langbez + ' | Termine: ' + termin.Terminbeschreibung + ' (' + convert(nvarchar,termin.TerminVon,104) + '-' + convert(nvarchar,termin.TerminBis,104) + ')'  as beschreibung" & vbNewLine
            ' Here both the course and the date are joined on the course's own AutoID, not on an
            ' assignment row.
            tSQL = tSQL & "from T_EVM_KURSE zuw" & vbNewLine
            tSQL = tSQL & "left join T_EVM_KURSE kurs on Kurs.autoid= zuw.AutoID" & vbNewLine
            tSQL = tSQL & "left join T_EVM_TERMIN termin on termin.AutoID = zuw.AutoID" & vbNewLine
            tSQL = tSQL & " where zuw.Kursverantwortlicher like '%" & Replace(tpnr, "'", "''") & "%'" & vbNewLine

            dtTemp = m_ds.RunQuery(tSQL)

            AddRow(dtAusgabe, "Eventmanagement", dtTemp, "Kursverwantwortlicher", tpnr)
        Catch ex As Exception
            LogHandler.ShowError(GetType(FMPerson), "Fehler beim Eventmanagement " & ex.Message, ex)
        End Try

    End Sub
#End Region

#Region "Firmen"
    ''' <summary>
    ''' Finds companies whose Betreuer starts with the number; there is no leading %, so 12 matches
    ''' 123 but not 912.
    ''' </summary>
    Private Shared Sub Firmen(m_ds As TORTERIODataSource, tpnr As String, dtAusgabe As DataTable, Optional Options As Dictionary(Of ZuweisungsmodulOption, String) = Nothing)

        Try
            Dim tSQL As String = ""
            tSQL = "select '' as wirtschaftskoerper,'' as objektbez, firma.Firma as beschreibung" & vbNewLine
            tSQL = tSQL & " from T_FIRMENVERWALTUNG firma" & vbNewLine
            tSQL = tSQL & " where firma.Betreuer like '" & Replace(tpnr, "'", "''") & "%'" & vbNewLine
            Dim dtTemp = m_ds.RunQuery(tSQL)

            AddRow(dtAusgabe, "Firmenverwaltung", dtTemp, "Betreuer", tpnr)
        Catch ex As Exception
            LogHandler.ShowError(GetType(FMPerson), "Fehler beim Firmenverwaltung " & ex.Message, ex)
        End Try

    End Sub
#End Region

#Region "Objektmanagement"
    ''' <summary>
    ''' Tests twenty person columns of T_objekt, one per ObjektmanagmentSQL call, and adds each
    ''' group of hits under its role text. After that it adds the additional responsible persons
    ''' from T_OBJEKT_VERANTWORTLICHE.
    ''' </summary>
    Private Shared Sub Objektmanagement(m_ds As TORTERIODataSource, tpnr As String, dtAusgabe As DataTable, Optional Options As Dictionary(Of ZuweisungsmodulOption, String) = Nothing)

        Try
            Dim tSQL As String = ""

            ' Each call returns property name and object name with an empty description, so these
            ' hits differ only by role text.
            Dim dtTemp As DataTable = m_ds.RunQuery(ObjektmanagmentSQL("Management_int", tpnr))
            AddRow(dtAusgabe, "Objektmanagement", dtTemp, "Objektmanagement Intern", tpnr)


            dtTemp = m_ds.RunQuery(ObjektmanagmentSQL("Management_ext", tpnr))
            AddRow(dtAusgabe, "Objektmanagement", dtTemp, "Objektmanagement Extern", tpnr)


            dtTemp = m_ds.RunQuery(ObjektmanagmentSQL("BETREUUNG_INT", tpnr))
            AddRow(dtAusgabe, "Objektmanagement", dtTemp, "Objektbetreuung Intern", tpnr)

            dtTemp = m_ds.RunQuery(ObjektmanagmentSQL("BETREUUNG_EXT", tpnr))
            AddRow(dtAusgabe, "Objektmanagement", dtTemp, "Objektbetreuung Extern", tpnr)

            dtTemp = m_ds.RunQuery(ObjektmanagmentSQL("Portier", tpnr))
            AddRow(dtAusgabe, "Objektmanagement", dtTemp, "Portier", tpnr)

            dtTemp = m_ds.RunQuery(ObjektmanagmentSQL("Polreferent", tpnr))
            AddRow(dtAusgabe, "Objektmanagement", dtTemp, "Politischer Referent", tpnr)

            dtTemp = m_ds.RunQuery(ObjektmanagmentSQL("cafm_betr", tpnr))
            AddRow(dtAusgabe, "Objektmanagement", dtTemp, "CAFM Betreuer", tpnr)

            dtTemp = m_ds.RunQuery(ObjektmanagmentSQL("cafm_betr_stv", tpnr))
            AddRow(dtAusgabe, "Objektmanagement", dtTemp, "CAFM Betreuer Stv.", tpnr)

            dtTemp = m_ds.RunQuery(ObjektmanagmentSQL("cafm_techn", tpnr))
            AddRow(dtAusgabe, "Objektmanagement", dtTemp, "CAFM Techniker", tpnr)

            dtTemp = m_ds.RunQuery(ObjektmanagmentSQL("cafm_techn_Stv", tpnr))
            AddRow(dtAusgabe, "Objektmanagement", dtTemp, "CAFM Techniker Stv.", tpnr)

            dtTemp = m_ds.RunQuery(ObjektmanagmentSQL("edvadmin", tpnr))
            AddRow(dtAusgabe, "Objektmanagement", dtTemp, "EDV-Administrator", tpnr)

            dtTemp = m_ds.RunQuery(ObjektmanagmentSQL("medtechn", tpnr))
            AddRow(dtAusgabe, "Objektmanagement", dtTemp, "Verantwortlicher Elektor- Medizintechnik", tpnr)

            dtTemp = m_ds.RunQuery(ObjektmanagmentSQL("sicherheitsbeauftragter", tpnr))
            AddRow(dtAusgabe, "Objektmanagement", dtTemp, "Sicherheitsbeauftragter", tpnr)

            dtTemp = m_ds.RunQuery(ObjektmanagmentSQL("betr_hochbau", tpnr))
            AddRow(dtAusgabe, "Objektmanagement", dtTemp, "Betreuer Hochbau", tpnr)

            dtTemp = m_ds.RunQuery(ObjektmanagmentSQL("betr_haustech", tpnr))
            AddRow(dtAusgabe, "Objektmanagement", dtTemp, "Betreuer Haustechnik", tpnr)

            dtTemp = m_ds.RunQuery(ObjektmanagmentSQL("ALARM_AUFZUEGE", tpnr))
            AddRow(dtAusgabe, "Objektmanagement", dtTemp, "Alarmbeauftragter Aufzüge", tpnr)

            dtTemp = m_ds.RunQuery(ObjektmanagmentSQL("ALARM_Heizung", tpnr))
            AddRow(dtAusgabe, "Objektmanagement", dtTemp, "Alarmbeauftragter Heizungsregelung", tpnr)

            dtTemp = m_ds.RunQuery(ObjektmanagmentSQL("ALARM_Zutritt", tpnr))
            AddRow(dtAusgabe, "Objektmanagement", dtTemp, "Alarmbeauftragter Zutrittssystem", tpnr)

            dtTemp = m_ds.RunQuery(ObjektmanagmentSQL("Brand_Beauf", tpnr))
            AddRow(dtAusgabe, "Objektmanagement", dtTemp, "Brandschutz Beauftragter", tpnr)

            dtTemp = m_ds.RunQuery(ObjektmanagmentSQL("BRAND_VERTRET", tpnr))
            AddRow(dtAusgabe, "Objektmanagement", dtTemp, "Brandschutz Vertreter", tpnr)

            dtTemp = m_ds.RunQuery(tSQL)
            AddRow(dtAusgabe, "Objektmanagement", dtTemp, "Zusätzliche Verantwortliche", tpnr)

            ' Additional responsible persons carry their own Beschreibung, and the location is
            ' sliced from RKVID at positions 1–6 and 8–10.
            tSQL = "select  lieg.Wirtschaftskoerper,obj.BEZ as objektbez, Beschreibung" & vbNewLine
            tSQL = tSQL & "from T_OBJEKT_VERANTWORTLICHE veran" & vbNewLine
            tSQL = tSQL & "left join T_LIEGENSCHAFT lieg on lieg.LIEGID = left(veran.RKVID,6)" & vbNewLine
            tSQL = tSQL & "left join T_objekt obj on obj.OBJID =  substring(veran.RKVID,8,3) and LEFT(veran.rkvid,6) = obj.LIEGID" & vbNewLine
            tSQL = tSQL & "where pnr like '%" & Replace(tpnr, "'", "''") & "%'"

            dtTemp = m_ds.RunQuery(tSQL)
            AddRow(dtAusgabe, "Objektmanagement", dtTemp, "Zusätzliche Verantwortliche", tpnr)
        Catch ex As Exception
            LogHandler.ShowError(GetType(FMPerson), "Fehler beim Objektmanagement " & ex.Message, ex)
        End Try

    End Sub

    ''' <summary>
    ''' Builds the per-column object query. Spaltenname is placed into the SQL unquoted, so it must
    ''' be a column of T_objekt, while the number is apostrophe-doubled and wrapped in '%…%'. For
    ''' example, ("Portier", "12") yields a WHERE clause of obj.Portier like '%12%'.
    ''' </summary>
    Private Shared Function ObjektmanagmentSQL(Spaltenname As String, tpnr As String) As String
        Dim tSQL As String = ""

        tSQL = tSQL & "select  lieg.Wirtschaftskoerper,obj.BEZ as objektbez,'' as beschreibung" & vbNewLine
        tSQL = tSQL & " from T_objekt obj left join T_LIEGENSCHAFT lieg on lieg.LIEGID = obj.LIEGID" & vbNewLine
        tSQL = tSQL & " where obj." & Spaltenname & " like '%" & Replace(tpnr, "'", "''") & "%'" & vbNewLine

        Return tSQL
    End Function

#End Region

#Region "Parkplatz"
    ''' <summary>
    ''' Finds parking spaces assigned to the number. Location is sliced from RKV_ID, and the
    ''' description combines the space number with the IDENT column.
    ''' </summary>
    Private Shared Sub Parkplatz(m_ds As TORTERIODataSource, tpnr As String, dtAusgabe As DataTable, Optional Options As Dictionary(Of ZuweisungsmodulOption, String) = Nothing)

        Try
            Dim tSQL As String = ""
            tSQL = tSQL & "select    lieg.Wirtschaftskoerper,obj.BEZ as objektbez," & vbNewLine
            ' PNUM is converted to nvarchar so that + joins it as text; a NULL IDENT makes the
            ' whole description empty.
            tSQL = tSQL & "'Parkplatznr.: ' + convert(nvarchar,PNUM) + ' Ident: ' + IDENT as beschreibung" & vbNewLine
            tSQL = tSQL & " from T_FM_PARKPLATZ park" & vbNewLine
            tSQL = tSQL & "left join T_LIEGENSCHAFT lieg on   lieg.LIEGID = left(park.RKV_ID,6) " & vbNewLine
            tSQL = tSQL & "left join T_objekt obj on  obj.OBJID =  substring(park.RKV_ID,8,3) and LEFT(park.rkv_id,6) = obj.LIEGID" & vbNewLine
            tSQL = tSQL & "where pnr like '%" & Replace(tpnr, "'", "''") & "%'" & vbNewLine
            Dim dtTemp = m_ds.RunQuery(tSQL)

            AddRow(dtAusgabe, "Parkplatzmanagement", dtTemp, "zugewiesene Parkplätze", tpnr)
        Catch ex As Exception
            LogHandler.ShowError(GetType(FMPerson), "Fehler beim Laden der Parkplätze " & ex.Message, ex)
        End Try

    End Sub

#End Region

#Region "Person"
    ''' <summary>
    ''' Collects the number's ID cards, reminder entries, virtual persons assigned to it and ixUser
    ''' accounts. The account hits use their own module label, IXUser.
    ''' </summary>
    Private Shared Sub Person(m_ds As TORTERIODataSource, tpnr As String, dtAusgabe As DataTable, Optional Options As Dictionary(Of ZuweisungsmodulOption, String) = Nothing)

        Try
            Dim tSQL As String

            ' CONCAT treats NULL as empty text, so a card with no Dienststelle still gets a
            ' description such as "A1 | ".
            tSQL = "select '' as Wirtschaftskoerper, '' as objektbez, CONCAT(ausweisnr, ' | ', Dienststelle) as beschreibung from T_FMS_PERS_AUSWEIS" & vbNewLine
            tSQL = tSQL & "where pnr like '%" & Replace(tpnr, "'", "''") & "%'"

            Dim dtTemp = m_ds.RunQuery(tSQL)
            AddRow(dtAusgabe, "Person", dtTemp, "Ausweis", tpnr)

            tSQL = "select '' as Wirtschaftskoerper,'' as objektbez, Erinnerungsdatum as beschreibung " & vbNewLine
            tSQL = tSQL & "from T_FMS_PERSON_ERINNERUNG" & vbNewLine
            tSQL = tSQL & "where pnr like '%" & Replace(tpnr, "'", "''") & "%'"
            dtTemp = m_ds.RunQuery(tSQL)

            AddRow(dtAusgabe, "Person", dtTemp, "Erinnerungsperson", tpnr)

            ' Virtual-person hits match the number against ZuwPNR and show the IDENT of the person
            ' in RefPNR.
            tSQL = "select '' as Wirtschaftskoerper,'' as objektbez, pers.IDENT as beschreibung  " & vbNewLine
            tSQL = tSQL & "from T_FMS_PERSON_VIRTUELLE zuw" & vbNewLine
            tSQL = tSQL & "left join T_FMS_Person pers on zuw.RefPNR = pers.PNR" & vbNewLine
            tSQL = tSQL & "where ZuwPNR like '%" & Replace(tpnr, "'", "''") & "%'"
            dtTemp = m_ds.RunQuery(tSQL)

            AddRow(dtAusgabe, "Person", dtTemp, "Virtuelle Zugewiesen", tpnr)

            tSQL = "select '' as Wirtschaftskoerper,'' as objektbez, [Name] as beschreibung from ixUser" & vbNewLine
            tSQL = tSQL & "where pnr like '%" & Replace(tpnr, "'", "''") & "%'"

            dtTemp = m_ds.RunQuery(tSQL)
            AddRow(dtAusgabe, "IXUser", dtTemp, "Name", tpnr)
        Catch ex As Exception
            LogHandler.ShowError(GetType(FMPerson), "Fehler beim Laden der Person " & ex.Message, ex)
        End Try

    End Sub

#End Region

#Region "Projektmanagement"
    ''' <summary>
    ''' Finds projects where the number is project leader or participant, and PSP projects where it
    ''' is responsible. The first two queries slice the location from RKV_ID.
    ''' </summary>
    Private Shared Sub Projektmanagement(m_ds As TORTERIODataSource, tpnr As String, dtAusgabe As DataTable, Optional Options As Dictionary(Of ZuweisungsmodulOption, String) = Nothing)

        Try
            Dim tSQL As String = ""
            tSQL = tSQL & "select    lieg.Wirtschaftskoerper,obj.BEZ as objektbez," & vbNewLine
            tSQL = tSQL & "'Projektname: ' + Projektname + ' | Projektnr.: ' + convert(nvarchar,Projektnr) as beschreibung" & vbNewLine
            tSQL = tSQL & " from T_BAUP_PROJEKTDATEN  proj" & vbNewLine
            tSQL = tSQL & "left join T_LIEGENSCHAFT lieg on   lieg.LIEGID = left(proj.RKV_ID,6) " & vbNewLine
            tSQL = tSQL & "left join T_objekt obj on  obj.OBJID =  substring(proj.RKV_ID,8,3) and LEFT(proj.rkv_id,6) = obj.LIEGID" & vbNewLine
            tSQL = tSQL & "where projektleiter like '%" & Replace(tpnr, "'", "''") & "%'" & vbNewLine
            Dim dtTemp = m_ds.RunQuery(tSQL)
            AddRow(dtAusgabe, "Projektmanagement", dtTemp, "Projektleiter", tpnr)


            tSQL = "select    lieg.Wirtschaftskoerper,obj.BEZ as objektbez," & vbNewLine
            tSQL = tSQL & "'Projektname: ' + Projektname + ' | Projektnr.: ' + convert(nvarchar,Projektnr) as beschreibung" & vbNewLine
            tSQL = tSQL & " from T_BAUP_PROJEKTDATEN  proj" & vbNewLine
            tSQL = tSQL & "left join T_LIEGENSCHAFT lieg on   lieg.LIEGID = left(proj.RKV_ID,6) " & vbNewLine
            tSQL = tSQL & "left join T_objekt obj on  obj.OBJID =  substring(proj.RKV_ID,8,3) and LEFT(proj.rkv_id,6) = obj.LIEGID" & vbNewLine
            tSQL = tSQL & "where Projektsbeteiligte like '%" & Replace(tpnr, "'", "''") & "%'" & vbNewLine

            dtTemp = m_ds.RunQuery(tSQL)
            AddRow(dtAusgabe, "Projektmanagement", dtTemp, "Projektsbeteiligte", tpnr)

            ' CONCAT keeps the description even when PSP or Beschreibung is NULL.
            tSQL = "  select '' as Wirtschaftskoerper,'' as objektbez, CONCAT(PSP, ' | ', Beschreibung) as beschreibung from T_PROJEKT_PROJEKTE" & vbNewLine
            tSQL = tSQL & "where Verantw like '%" & Replace(tpnr, "'", "''") & "%'" & vbNewLine
            dtTemp = m_ds.RunQuery(tSQL)
            AddRow(dtAusgabe, "Projektmanagement", dtTemp, "Verantwortlicher", tpnr)
        Catch ex As Exception
            LogHandler.ShowError(GetType(FMPerson), "Fehler bei Laden des Projektmanagement " & ex.Message, ex)
        End Try

    End Sub
#End Region

#Region "Vertragsmanagement"
    ''' <summary>
    ''' Checks contract documents for editor and project-leader columns, then the contract editor
    ''' list and contract order assignments. The last two use their own module labels.
    ''' </summary>
    Private Shared Sub Vertragsmanagement(m_ds As TORTERIODataSource, tpnr As String, dtAusgabe As DataTable, Optional Options As Dictionary(Of ZuweisungsmodulOption, String) = Nothing)

        Try
            Dim tSQL As String = ""
            ' Contract document hits take their location from RKVID, sliced at positions 1–6 and
            ' 8–10.
            tSQL = tSQL & "select    lieg.Wirtschaftskoerper,obj.BEZ as objektbez" & vbNewLine
            tSQL = tSQL & ",Bezeichnung as beschreibung" & vbNewLine
            tSQL = tSQL & " from T_PM_DOC pmdoc" & vbNewLine
            tSQL = tSQL & "left join T_LIEGENSCHAFT lieg on   lieg.LIEGID = left(pmdoc.RKVID,6) " & vbNewLine
            tSQL = tSQL & "left join T_objekt obj on  obj.OBJID =  substring(pmdoc.RKVID,8,3) and LEFT(pmdoc.rkvid,6) = obj.LIEGID" & vbNewLine
            tSQL = tSQL & "where bearbeiter like '%" & Replace(tpnr, "'", "''") & "%'" & vbNewLine
            Dim dtTemp = m_ds.RunQuery(tSQL)
            AddRow(dtAusgabe, "Vertragsmanagement", dtTemp, "Bearbeiter", tpnr)


            tSQL = "select    lieg.Wirtschaftskoerper,obj.BEZ as objektbez" & vbNewLine
            tSQL = tSQL & ",Bezeichnung as beschreibung" & vbNewLine
            tSQL = tSQL & " from T_PM_DOC pmdoc" & vbNewLine
            tSQL = tSQL & "left join T_LIEGENSCHAFT lieg on   lieg.LIEGID = left(pmdoc.RKVID,6) " & vbNewLine
            tSQL = tSQL & "left join T_objekt obj on  obj.OBJID =  substring(pmdoc.RKVID,8,3) and LEFT(pmdoc.rkvid,6) = obj.LIEGID" & vbNewLine
            tSQL = tSQL & "where Projektleiter like '%" & Replace(tpnr, "'", "''") & "%'" & vbNewLine
            dtTemp = m_ds.RunQuery(tSQL)
            AddRow(dtAusgabe, "Vertragsmanagement", dtTemp, "Projektleiter", tpnr)

            dtTemp = m_ds.RunQuery(tSQL)
            AddRow(dtAusgabe, "Vertragsmanagement", dtTemp, "Bearbeiter", tpnr)

            ' Editor-list hits show the editor's Kurzzeichen and are labelled
            ' Vertragsmanagement_Bearbeiter, which keeps them apart from document hits.
            tSQL = "select '' as Wirtschaftskoerper,'' as objektbez, Kurzzeichen as beschreibung" & vbNewLine
            tSQL = tSQL & "from T_PM_Bearbeiter" & vbNewLine
            tSQL = tSQL & "where PNR like '%" & Replace(tpnr, "'", "''") & "%'" & vbNewLine
            dtTemp = m_ds.RunQuery(tSQL)
            AddRow(dtAusgabe, "Vertragsmanagement_Bearbeiter", dtTemp, "Bearbeiter", tpnr)

            ' Order assignments show the auftrag value and are labelled
            ' Vertragsmanagement_Auftrag.
            tSQL = " select '' as Wirtschaftskoerper,'' as objektbez, auftrag as beschreibung from T_PM_VERTRAG_AUFTRAG" & vbNewLine
            tSQL = tSQL & "where PNR like '%" & Replace(tpnr, "'", "''") & "%'" & vbNewLine

            dtTemp = m_ds.RunQuery(tSQL)
            AddRow(dtAusgabe, "Vertragsmanagement_Auftrag", dtTemp, "Zugewiesen", tpnr)
        Catch ex As Exception
            LogHandler.ShowError(GetType(FMPerson), "Fehler bei Laden der Verträge " & ex.Message, ex)
        End Try

    End Sub

#End Region

#Region "Rechnungsverwaltung"
    ''' <summary>
    ''' Finds invoices whose sachBearbeiter contains the number. The location is sliced from LiegID
    ''' at positions 1–6 and 8–10, and a NULL number or text empties the description.
    ''' </summary>
    Private Shared Sub Rechnungsverwaltung(m_ds As TORTERIODataSource, tpnr As String, dtAusgabe As DataTable, Optional Options As Dictionary(Of ZuweisungsmodulOption, String) = Nothing)

        Try
            Dim tSQL As String = ""
            tSQL = tSQL & "select    lieg.Wirtschaftskoerper,obj.BEZ as objektbez" & vbNewLine
            tSQL = tSQL & ",'Rechnungsnr. :' + RechnungsNr  + ' | Rechnungstext: ' + Rechnungstext as beschreibung" & vbNewLine
            tSQL = tSQL & " from T_RV_RECHNUNGEN rech" & vbNewLine
            tSQL = tSQL & "left join T_LIEGENSCHAFT lieg on   lieg.LIEGID = left(rech.LiegID,6) " & vbNewLine
            tSQL = tSQL & "left join T_objekt obj on  obj.OBJID =  substring(rech.LiegID,8,3) and LEFT(rech.LiegID,6) = obj.LIEGID" & vbNewLine
            tSQL = tSQL & "where sachBearbeiter like '%" & Replace(tpnr, "'", "''") & "%'" & vbNewLine
            Dim dtTemp = m_ds.RunQuery(tSQL)

            AddRow(dtAusgabe, "Rechnungsverwaltung", dtTemp, "Sachbearbeiter der Rechnung", tpnr)
        Catch ex As Exception
            LogHandler.ShowError(GetType(FMPerson), "Fehler beim Laden der Rechnungen " & ex.Message, ex)
        End Try

    End Sub

#End Region

#Region "LiegInventar"
    ''' <summary>
    ''' Finds property inventory entries whose pnr contains the number, with BetriebsInfo as the
    ''' description and the location sliced from LiegID.
    ''' </summary>
    Private Shared Sub LiegInventar(m_ds As TORTERIODataSource, tpnr As String, dtAusgabe As DataTable, Optional Options As Dictionary(Of ZuweisungsmodulOption, String) = Nothing)

        Try
            Dim tSQL As String = ""
            tSQL = tSQL & "select    lieg.Wirtschaftskoerper,obj.BEZ as objektbez,BetriebsInfo as beschreibung" & vbNewLine
            tSQL = tSQL & " from T_LIEGENSCHAFT_INVENTARISIERUNG inv" & vbNewLine
            tSQL = tSQL & "left join T_LIEGENSCHAFT lieg on   lieg.LIEGID = left(inv.LiegID,6) " & vbNewLine
            tSQL = tSQL & "left join T_objekt obj on  obj.OBJID =  substring(inv.LiegID,8,3) and LEFT(inv.LiegID,6) = obj.LIEGID" & vbNewLine
            tSQL = tSQL & "where pnr like '%" & Replace(tpnr, "'", "''") & "%'" & vbNewLine
            Dim dtTemp = m_ds.RunQuery(tSQL)
            AddRow(dtAusgabe, "Liegenschaftsinventarisierung", dtTemp, "Bearbeiter", tpnr)
        Catch ex As Exception
            LogHandler.ShowError(GetType(FMPerson), "Fehler beim Laden der Lieginventarisierung " & ex.Message, ex)
        End Try

    End Sub


#End Region

#Region "Mietmanagement"
    ''' <summary>
    ''' Finds tenants whose pnr contains the number and shows the tenant Name.
    ''' </summary>
    Private Shared Sub Mietmanagement(m_ds As TORTERIODataSource, tpnr As String, dtAusgabe As DataTable, Optional Options As Dictionary(Of ZuweisungsmodulOption, String) = Nothing)

        Try
            Dim tSQL As String = "select '' as Wirtschaftskoerper,'' as objektbez, [Name] as Beschreibung from T_MIET_MIETER" & vbNewLine
            tSQL = tSQL & "where pnr like '%" & Replace(tpnr, "'", "''") & "%'" & vbNewLine
            Dim dtTemp = m_ds.RunQuery(tSQL)

            AddRow(dtAusgabe, "Mietmanagement", dtTemp, "Mieter", tpnr)
        Catch ex As Exception
            LogHandler.ShowError(GetType(FMPerson), "Fehler beim Laden der Mietmanagement " & ex.Message, ex)
        End Try

    End Sub

#End Region

#Region "Schluesselmanagement"

    ''' <summary>
    ''' Runs up to five key-management queries: key holders, reminder persons, extended history,
    ''' history and responsible persons for locking systems. Despite the Auftrag prefix in their
    ''' names, the option keys read here only switch these queries on or off.
    ''' </summary>
    Private Shared Sub Schluesselmanagement(m_ds As TORTERIODataSource, tpnr As String, dtAusgabe As DataTable, Optional ByVal Options As Dictionary(Of ZuweisungsmodulOption, String) = Nothing)
        Try
            ' All five queries run by default. Once an Options dictionary is passed, even an empty
            ' one, only the queries whose key is present run, and the values are ignored. For
            ' example, Options holding just AuftragGetHistorie runs only the history query, and an
            ' empty dictionary runs none.
            Dim getZugewiesenNachPersonal = True
            Dim getErinnerungsperson = True
            Dim getHistorieErweitert = True
            Dim getHistorie = True
            Dim getVerantwortlicher = True

            If Options IsNot Nothing Then
                getZugewiesenNachPersonal = Options.ContainsKey(ZuweisungsmodulOption.AuftragGetWerHatWelchenSchlüssel)
                getErinnerungsperson = Options.ContainsKey(ZuweisungsmodulOption.AuftragGetErinnerungsperson)
                getHistorieErweitert = Options.ContainsKey(ZuweisungsmodulOption.AuftragGetHistorieErweitert)
                getHistorie = Options.ContainsKey(ZuweisungsmodulOption.AuftragGetHistorie)
                getVerantwortlicher = Options.ContainsKey(ZuweisungsmodulOption.AuftragGetVerantwortlicher)
            End If

            Dim tSQL As String = ""

            If getZugewiesenNachPersonal Then
                tSQL = tSQL & "select    '' as Wirtschaftskoerper,'' as objektbez,anlage.lieg_id,anlage.obj_id,anlage.name," & vbNewLine
                tSQL = tSQL & "'Schließanlage: ' + anlage.name + ' | Schlüsselnr.:' + SCHLUESSEL_NR as beschreibung" & vbNewLine
                tSQL = tSQL & " from T_SCHLM_ZUWEISUNG_PERSONAL schlm" & vbNewLine
                ' The inner join drops assignments whose locking system is missing or marked
                ' inactive; a NULL inaktiv counts as active.
                tSQL = tSQL & " inner join T_SCHLM_ANLAGE anlage on anlage.ID = schlm.ANLAGEN_ID and isnull(anlage.inaktiv,0) = 0" & vbNewLine
                tSQL = tSQL & " where personal_id like  '%" & Replace(tpnr, "'", "''") & "%'" & vbNewLine
                Dim dt = m_ds.RunQuery(tSQL)

                ' Wirtschaftskoerper is filled in afterwards for each row through
                ' FMLiegenschaftsLayer, keyed by lieg_id converted with CInt. The rows can be
                ' written because the query returned an empty Wirtschaftskoerper column. A lieg_id
                ' that CInt cannot convert throws, the catch below logs it, and the remaining key
                ' queries are skipped.
                For Each dr As DataRow In dt.Rows
                    Dim dtVars = FMLiegenschaftsLayer.GetLiegdatenByFmsProjectID(m_ds, CInt(dr("lieg_id")))
                    If dtVars.Rows.Count > 0 Then
                        ' Only the first row of the returned data is used; when there are no rows,
                        ' the empty value from the query stays.
                        dr("wirtschaftskoerper") = dtVars.Rows(0)("wirtschaftskoerper").ToString
                    End If
                Next

                AddRow(dtAusgabe, "Schlüsselmanagement", dt, "Wer hat welchen Schlüssel", tpnr)
            End If


            If getErinnerungsperson Then
                tSQL = "select lieg.Wirtschaftskoerper as Wirtschaftskoerper, obj.BEZ as objektbez, pers.SCHLUESSEL_NR as beschreibung" & vbNewLine
                tSQL = tSQL & "from T_SCHLM_ZUWEISUNG_PERSONAL pers" & vbNewLine
                tSQL = tSQL & "left join t_schlm_anlage anlage on pers.Anlagen_ID = anlage.ID" & vbNewLine
                tSQL = tSQL & "left join T_LIEGENSCHAFT lieg on lieg.LIEGID = anlage.LIEG_ID" & vbNewLine
                tSQL = tSQL & "left join T_OBJEKT obj on obj.OBJID = anlage.OBJ_ID and obj.LIEGID = anlage.LIEG_ID" & vbNewLine
                ' This pattern has only a leading %, so values ending in the number match: 12
                ' matches 912 but not 123.
                tSQL = tSQL & "where PNR_ErinnerungsPerson like '%" & Replace(tpnr, "'", "''") & "'" & vbNewLine
                Dim dt = m_ds.RunQuery(tSQL)

                AddRow(dtAusgabe, "Schlüsselmanagement", dt, "Erinnerungsperson", tpnr)
            End If

            If getHistorieErweitert Then
                ' A NULL Schluesselnr or Aktion2 makes the + description empty.
                tSQL = "select lieg.Wirtschaftskoerper as Wirtschaftskoerper, obj.BEZ as objektbez, erw.Schluesselnr + ' | ' + erw.Aktion2 as beschreibung " & vbNewLine
                tSQL = tSQL & "from T_SCHLM_HISTORIE_ERWEITERT erw" & vbNewLine
                tSQL = tSQL & "left join t_schlm_anlage anlage on erw.AnlagenID = anlage.ID" & vbNewLine
                tSQL = tSQL & "left join T_LIEGENSCHAFT lieg on lieg.LIEGID = anlage.LIEG_ID" & vbNewLine
                tSQL = tSQL & "left join T_OBJEKT obj on obj.OBJID = anlage.OBJ_ID and obj.LIEGID = anlage.LIEG_ID" & vbNewLine
                tSQL = tSQL & "where erw.pnr like '%" & Replace(tpnr, "'", "''") & "%'"
                Dim dt = m_ds.RunQuery(tSQL)

                AddRow(dtAusgabe, "Schlüsselmanagement", dt, "Historie_Erweitert", tpnr)
            End If


            If getHistorie Then
                ' CONCAT keeps the history description even when key number, type or system id is
                ' NULL.
                tSQL = "select lieg.Wirtschaftskoerper as Wirtschaftskoerper, obj.BEZ as objektbez, Concat(hist.SCHLUESSEL_NR, ' | ', hist.ART, ' | ', hist.ANLAGEN_ID) as beschreibung" & vbNewLine
                tSQL = tSQL & "from T_SCHLM_HISTORIE hist" & vbNewLine
                tSQL = tSQL & "left join t_schlm_anlage anlage on hist.Anlagen_ID = anlage.ID" & vbNewLine
                tSQL = tSQL & "left join T_LIEGENSCHAFT lieg on lieg.LIEGID = anlage.LIEG_ID" & vbNewLine
                tSQL = tSQL & "left join T_OBJEKT obj on obj.OBJID = anlage.OBJ_ID and obj.LIEGID = anlage.LIEG_ID" & vbNewLine
                tSQL = tSQL & "where pnr like '%" & Replace(tpnr, "'", "''") & "%'"
                Dim dt = m_ds.RunQuery(tSQL)

                AddRow(dtAusgabe, "Schlüsselmanagement", dt, "Historie", tpnr)
            End If

            If getVerantwortlicher Then
                ' Responsible-person hits show the locking system's NAME and take the location
                ' from the system's own LIEG_ID and OBJ_ID.
                tSQL = "select lieg.Wirtschaftskoerper, obj.BEZ as objektbez, zuw.NAME as beschreibung" & vbNewLine
                tSQL = tSQL & "from T_SCHLM_ANLAGE zuw" & vbNewLine
                tSQL = tSQL & "left join T_LIEGENSCHAFT lieg on lieg.LIEGID = zuw.LIEG_ID" & vbNewLine
                tSQL = tSQL & "left join T_OBJEKT obj on obj.OBJID = zuw.OBJ_ID and obj.LIEGID = zuw.LIEG_ID" & vbNewLine
                tSQL = tSQL & "where PNR_Verantwortlicher like '%" & Replace(tpnr, "'", "''") & "%'"
                Dim dt = m_ds.RunQuery(tSQL)

                AddRow(dtAusgabe, "Schlüsselmanagement", dt, "Verantwortlicher", tpnr)
            End If

        Catch ex As Exception
            LogHandler.ShowError(GetType(FMPerson), "Fehler beim Laden der Schlüssel " & ex.Message, ex)
        End Try

    End Sub

#End Region

#Region "Telefonwartung"

    ''' <summary>
    ''' Finds phone book entries with the number and extended employee entries whose ID contains it.
    ''' The two groups use the labels Telefondatendatenwartung and Telefon_Erweitert.
    ''' </summary>
    Private Shared Sub Telefonwartung(m_ds As TORTERIODataSource, tpnr As String, dtAusgabe As DataTable, Optional Options As Dictionary(Of ZuweisungsmodulOption, String) = Nothing)

        Try
            Dim tSQL As String = vbNewLine
            tSQL = tSQL & "select  '' as Wirtschaftskoerper,'' as objektbez," & vbNewLine
            ' IsNull replaces each missing part with '' so that one NULL number does not make the
            ' whole description NULL.
            tSQL = tSQL & "'Tel.: ' + IsNull(hauptnummer,'') + ' / ' + IsNull(klappe,'') + ' | Handy: ' + IsNull(handy,'') as beschreibung" & vbNewLine
            tSQL = tSQL & " from ixTelefonbuch tel" & vbNewLine
            tSQL = tSQL & "  where pnr like  '%" & Replace(tpnr, "'", "''") & "%'" & vbNewLine
            Dim dt = m_ds.RunQuery(tSQL)

            AddRow(dtAusgabe, "Telefondatenwartung", dt, "Zuweisung Telefon", tpnr)


            ' Unlike the phone book query, HauptNrBez, Klappe and Fax are not wrapped in IsNull,
            ' so any NULL among them empties this description.
            tSQL = "select '' as Wirtschaftskoerper,'' as objektbez, '(HauptNrBez: ' + HauptNrBez + ' | Klappe: ' + Klappe + ' | Fax: ' + Fax  + ')' as beschreibung from T_telvz_vwMitarbeiterErw" & vbNewLine
            tSQL = tSQL & "  where ID like  '%" & Replace(tpnr, "'", "''") & "%'" & vbNewLine

            dt = m_ds.RunQuery(tSQL)

            AddRow(dtAusgabe, "Telefon_Erweitert", dt, "Mitarbeiter", tpnr)
        Catch ex As Exception
            LogHandler.ShowError(GetType(FMPerson), "Fehler beim Laden der Telefondaten " & ex.Message, ex)
        End Try

    End Sub

#End Region

#Region "Termine"
    ''' <summary>
    ''' Finds appointments whose Person2 or ZuIDText contains the number. The role text is the name
    ''' of the column that matched.
    ''' </summary>
    Private Shared Sub Termine(m_ds As TORTERIODataSource, tpnr As String, dtAusgabe As DataTable, Optional Options As Dictionary(Of ZuweisungsmodulOption, String) = Nothing)

        Try
            Dim tSQL As String = "select '' as Wirtschaftskoerper,'' as objektbez, TerBeschreibung as beschreibung " & vbNewLine
            tSQL = tSQL & "from T_FM_TERMINE" & vbNewLine
            tSQL = tSQL & "where Person2 like  '%" & Replace(tpnr, "'", "''") & "%'" & vbNewLine

            Dim dt = m_ds.RunQuery(tSQL)

            AddRow(dtAusgabe, "Termine", dt, "Person2", tpnr)


            tSQL = "select '' as Wirtschaftskoerper,'' as objektbez, TerBeschreibung as beschreibung " & vbNewLine
            tSQL = tSQL & "from T_FM_TERMINE" & vbNewLine
            tSQL = tSQL & "where ZuIDText like  '%" & Replace(tpnr, "'", "''") & "%'" & vbNewLine
            dt = m_ds.RunQuery(tSQL)

            AddRow(dtAusgabe, "Termine", dt, "ZuIDText", tpnr)
        Catch ex As Exception
            LogHandler.ShowError(GetType(FMPerson), "Fehler beim Laden der Termine " & ex.Message, ex)
        End Try

    End Sub

#End Region
#Region "Ticket"
    ''' <summary>
    ''' Searches two ticket sources whose Ticket column contains the number: the table in the
    ''' TORTERIO_dox schema, labelled Ticket_Dox, and Q_OT_TICKETS, labelled Ticket.
    ''' </summary>
    Private Shared Sub Ticket(m_ds As TORTERIODataSource, tpnr As String, dtAusgabe As DataTable, Optional Options As Dictionary(Of ZuweisungsmodulOption, String) = Nothing)

        Try
            ' CONCAT builds "ID | Status" even when Status is NULL.
            Dim tSQL As String = "select '' as Wirtschaftskoerper,'' as objektbez, CONCAT(ID, ' | ', Status) as beschreibung" & vbNewLine
            tSQL = tSQL & "from TORTERIO_dox.OT_TICKETS" & vbNewLine
            tSQL = tSQL & "where Ticket like  '%" & Replace(tpnr, "'", "''") & "%'" & vbNewLine

            Dim dt As DataTable = m_ds.RunQuery(tSQL)

            AddRow(dtAusgabe, "Ticket_Dox", dt, "Ticket", tpnr)

            tSQL = "select '' as Wirtschaftskoerper,'' as objektbez, CONCAT(ID, ' | ', Status) as beschreibung from Q_OT_TICKETS" & vbNewLine
            tSQL = tSQL & "where Ticket like  '%" & Replace(tpnr, "'", "''") & "%'" & vbNewLine
            dt = m_ds.RunQuery(tSQL)

            AddRow(dtAusgabe, "Ticket", dt, "Ticket", tpnr)
        Catch ex As Exception
            LogHandler.ShowError(GetType(FMPerson), "Fehler beim Laden der Tickets " & ex.Message, ex)
        End Try

    End Sub

#End Region

#Region "Umweltmanagement"

    ''' <summary>
    ''' Finds environmental obligation items where the number is in Verantwortung or bearbeiter. The
    ''' location comes from the catalog definition each item belongs to.
    ''' </summary>
    Private Shared Sub Umweltmanagement(m_ds As TORTERIODataSource, tpnr As String, dtAusgabe As DataTable, Optional Options As Dictionary(Of ZuweisungsmodulOption, String) = Nothing)

        Try
            Dim tSQL As String = ""
            ' The unqualified wirtschaftskoerper comes from the joined T_LIEGENSCHAFT, which is
            ' the only source in the query with that column.
            tSQL = tSQL & " select    wirtschaftskoerper,obj.BEZ as objektbez," & vbNewLine
            tSQL = tSQL & " 'Katalogname: ' + def.name + ' | VerpflichtungWie' + items.VerpflichtungWie  as beschreibung" & vbNewLine
            tSQL = tSQL & " from T_UMW_ITEMS items" & vbNewLine
            tSQL = tSQL & " left join T_UMW_DEFINITIONEN def on def.AutoID = items.CatalogIDRef" & vbNewLine
            tSQL = tSQL & " left join T_LIEGENSCHAFT lieg on lieg.LIEGID = LEFT(def.LiegID,6) " & vbNewLine
            ' The object join requires obj.LIEGID to equal the whole def.LIEGID, while the
            ' property join uses only its first six characters.
            tSQL = tSQL & " left join T_OBJEKT obj on obj.LIEGID = def.LIEGID and obj.OBJID = substring(def.LiegID,8,3) " & vbNewLine
            tSQL = tSQL & "  where Verantwortung like  '%" & Replace(tpnr, "'", "''") & "%'"

            Dim dt = m_ds.RunQuery(tSQL)

            AddRow(dtAusgabe, "Umweltmanagement", dt, "Verantwortung", tpnr)


            tSQL = " select    wirtschaftskoerper,obj.BEZ as objektbez," & vbNewLine
            tSQL = tSQL & " 'Katalogname: ' + def.name + ' | VerpflichtungWie' + items.VerpflichtungWie  as beschreibung" & vbNewLine
            tSQL = tSQL & " from T_UMW_ITEMS items" & vbNewLine
            tSQL = tSQL & " left join T_UMW_DEFINITIONEN def on def.AutoID = items.CatalogIDRef" & vbNewLine
            tSQL = tSQL & " left join T_LIEGENSCHAFT lieg on lieg.LIEGID = LEFT(def.LiegID,6) " & vbNewLine
            tSQL = tSQL & " left join T_OBJEKT obj on obj.LIEGID = def.LIEGID and obj.OBJID = substring(def.LiegID,8,3) " & vbNewLine
            tSQL = tSQL & "  where bearbeiter like  '%" & Replace(tpnr, "'", "''") & "%'"

            dt = m_ds.RunQuery(tSQL)

            AddRow(dtAusgabe, "Umweltmanagement", dt, "Bearbeiter", tpnr)
        Catch ex As Exception
            LogHandler.ShowError(GetType(FMPerson), "Fehler beim Laden der Umweltdaten " & ex.Message, ex)
        End Try

    End Sub

#End Region
#Region "Sonstige"

    ''' <summary>
    ''' Finds internal electrical test records whose PERS_PNR contains the number. It describes each
    ''' hit as workplace | room and labels it "Interne/Hauseigene Geräte".
    ''' </summary>
    Private Shared Sub Sonstige(m_ds As TORTERIODataSource, tpnr As String, dtAusgabe As DataTable, Optional Options As Dictionary(Of ZuweisungsmodulOption, String) = Nothing)

        Try
            Dim tSQL As String = "select '' as Wirtschaftskoerper,'' as objektbez, concat(AORT_ARBEITSSTAETTE, ' | ', AORT_RAUM) as beschreibung from torterio_dox.OT_INTERNE_ELPRUEF" & vbNewLine
            tSQL = tSQL & "  where PERS_PNR like  '%" & Replace(tpnr, "'", "''") & "%'"

            Dim dt = m_ds.RunQuery(tSQL)

            AddRow(dtAusgabe, "Interne/Hauseigene Geräte", dt, "Prüfer", tpnr)
        Catch ex As Exception
            LogHandler.ShowError(GetType(FMPerson), "Fehler beim Laden der Berichtsdaten " & ex.Message, ex)
        End Try

    End Sub

#End Region

#Region "AddRow"
    ''' <summary>
    ''' Copies each hit row into the output table. The caller supplies Modulname and the role text
    ''' in Beschreibung; the hit row supplies Wirtschaftskoerper, Objektbez and its own
    ''' beschreibung, which goes to Beschreibung2. Ident is left unset. A Nothing or empty table
    ''' adds nothing. ByRef has no effect here because the Sub never reassigns dtAusgabe.
    ''' </summary>
    Private Shared Sub AddRow(ByRef dtAusgabe As DataTable, Modulname As String, dt As DataTable, Beschreibung As String, tpnr As String)

        Try
            If dt IsNot Nothing Then
                If dt.Rows.Count > 0 Then
                    For Each r As DataRow In dt.Rows
                        Dim newRow = dtAusgabe.NewRow()
                        newRow("pnr") = tpnr
                        newRow("Modulname") = Modulname
                        ' Column names are looked up without regard to case, and ToString turns
                        ' DBNull into an empty string. A source table lacking any of the three
                        ' columns throws ArgumentException; the catch logs it, and rows already
                        ' added stay in the output.
                        newRow("Wirtschaftskoerper") = r("wirtschaftskoerper").ToString()
                        newRow("Objektbez") = r("objektbez").ToString()
                        newRow("Beschreibung") = Beschreibung
                        newRow("Beschreibung2") = r("Beschreibung").ToString()
                        dtAusgabe.Rows.Add(newRow)
                    Next

                End If
            End If
        Catch ex As Exception
            LogHandler.ShowError(GetType(FMPerson), "Fehler beim Hinzufügen einer Zeile " & ex.Message, ex)
        End Try

    End Sub

#End Region


End Class
