' Reads and writes firms, their contacts and mailboxes, a phone call list, virtual-firm
' assignments and the person records that mirror firms. Reads go through
' TORTERIODataSource.RunQuery or GetValue, and writes go through InsertUpateManager. Listing
' methods build SQL text, run it, and then rework the DataTable in memory: they trim text, insert
' placeholder rows at index 0, or drop rows the caller's security policy does not allow to read.
' Methods marked WebFunction are the web API entry points, and several of them delegate to shared
' builders such as GetFirmenListSimpleInternal, SelectFirmen and GetAnsprechpartnerInternal. The
' class keeps no state; ProvidedName, DocCatId and DocWordID link it to security policies and
' document queries.
Imports System.Data.SqlClient
Imports System.IO
Imports TORTERIO.Localization
Imports TORTERIO.XMLStructure
Imports TORTERIO.Wpf.Common.Naming
Imports TORTERIO.PlugInLib
Imports TORTERIO.BLL.WebApiBase
Imports Secure.Interface

Public Class FMFirmen
    ''' <summary>
    ''' Status values for rows of the phone list table, stored as plain integers in the Status
    ''' column that UpdateTelefonStatus and UpdateInsertTelefonEintrag write.
    ''' </summary>
    Public Enum TelefonlistenStatus
        Offen = 10
        Abgeschlossen = 20
        Geloescht = 30
    End Enum

    ''' <summary>
    ''' Web transfer shape for one firm, consumed by SaveFirma; strasse is written to the Adresse
    ''' column and telefon to Tel, and a firmenid of zero or less makes UpdateInsertFirma insert a
    ''' new row instead of updating.
    ''' </summary>
    <WebDataType>
    Public Class FirmenverwaltungFirma
        Public Property firmenid As Integer
        Public Property liegid As String
        Public Property gewerk As String
        Public Property firma As String
        Public Property ort As String
        Public Property strasse As String
        Public Property plz As String
        Public Property telefon As String
        Public Property handy As String
        Public Property email As String
        Public Property bemerkung As String
        Public Property kommentar As String
        Public Property kzb As String
    End Class

    ''' <summary>
    ''' Web transfer shape for one contact or mailbox, saved by SaveAnsprechpartner; handy goes to
    ''' the Mobil column, and an anspid of zero or less causes an insert.
    ''' </summary>
    <WebDataType>
    Public Class FirmenverwaltungAnsprechpartner
        Public Property anspid As Integer
        Public Property firmenid As Integer
        Public Property ansprechperson As String
        Public Property funktion As String
        Public Property telefon As String
        Public Property handy As String
        Public Property email As String
        Public Property fax As String
        Public Property anmerkung As String
        ''' <summary>
        ''' Compared against AnsprechpartnerTyp elsewhere: 10 marks a contact person and 20 a
        ''' mailbox.
        ''' </summary>
        Public Property ansptyp As Integer

    End Class

    ''' <summary>
    ''' Web transfer shape for one phone list entry; SaveTelefonEintrag stores it and may create a
    ''' follow-up entry from zeiterneut.
    ''' </summary>
    <WebDataType>
    Public Class FirmenverwaltungTelefonEintrag
        Public Property status As Integer
        Public Property besitzerid As Integer
        Public Property zeitpunkt As Date
        Public Property firmenid As Integer
        Public Property ansprechpartnerid As Integer
        Public Property anmerkung As String
        Public Property entryid As Integer
        ''' <summary>
        ''' When set, SaveTelefonEintrag inserts a second entry scheduled at this time; when
        ''' Nothing, only the entry itself is saved.
        ''' </summary>
        Public Property zeiterneut As DateTime?
        ''' <summary>
        ''' True copies anmerkung into the follow-up entry; False uses anmerkungfolge instead.
        ''' </summary>
        Public Property copyanmerkung As Boolean
        Public Property anmerkungfolge As String
    End Class

    ''' <summary>
    ''' Person type codes used by InsertUpdatePersdatenFromFirma to tell mirrored firm records from
    ''' mirrored contact records; GetAlleFirmen joins on the same literal 10005 to find a firm's
    ''' person number.
    ''' </summary>
    Public Const PersTypIDFirma As Integer = 10005
    Public Const PersTypIDAnsprechperson As Integer = 10010

    ''' <summary>
    ''' Module key passed to the security provider for every read-permission check in this class.
    ''' </summary>
    Public Const ProvidedName As String = "Firmenverwaltung"


    ''' <summary>
    ''' Category and word ids handed to FMDocuments.GetDefualtDokumentUniverseData; DocWordID is
    ''' also reused as the value of KennzMailversand and as the status of follow-up phone entries.
    ''' </summary>
    Public Const DocCatId As Int32 = 2110
    Public Const DocWordID As Int32 = 10

    ''' <summary>
    ''' Text placed before the resolved name of a deleted firm in SelectFirmen; GetAlleFirmen writes
    ''' the same text inline in its SQL.
    ''' </summary>
    Const CompanyDeletedPrefix As String = "(gelöscht) "

    Private Shared Function GetFirmenListSimpleQuery(filterForLiegid As Boolean, filterForFirmenId As Boolean) As String
        ' NAME is the resolved firm name followed by " - " and then each active contact name with
        ' its own trailing " - ", concatenated by FOR XML PATH(''); when there are no contacts,
        ' isnull turns the subquery result into '', so NAME ends in " - " and relies on the
        ' trimming done later.
        Dim q As String = "SELECT AutoID as ID,[dbo].[ResolveVirtFirmaName](fir.autoid,getdate(),'zugew.') FIRMA, 
		[dbo].[ResolveVirtFirmaName](fir.autoid,getdate(),'zugew.') + ' - ' +
		isnull((  select (
		SELECT [dbo].[ResolveVirtFirmaAnsprName](anspr.autoid,getdate(),'zugew.')  + ' - '
		FROM T_FIRMENVERWALTUNG_ANSPRECHPARTNER anspr
		WHERE firmenid=fir.autoid and (inaktiv = 0 Or inaktiv Is null)
		ORDER BY Ansprechperson
		FOR XML PATH('') )),'') AS NAME,
		FIRMA + ' - ' + isnull(PLZ,'') + ' ' + isnull(Ort,'') + ', ' + isnull(Adresse,'') as NAME2,
		isnull(fir.GEWERK,'') GEWERK
		FROM T_FIRMENVERWALTUNG fir"

        ' Deleted firms are hidden only in list mode; when a single firm is requested by id it is
        ' returned even if deleted.
        If Not filterForFirmenId Then
            q &= vbCrLf & "WHERE isnull(fir.geloescht,0) = 0"
        End If

        ' The " and" is appended to the WHERE added above, which is present because the firm-id
        ' filter is not used at the same time by any caller here. A firm matches if the
        ' liegenschaft is its own or one of its extra ones in T_FIRMENVERWALTUNG_ZusLieg.
        If filterForLiegid Then
            q &= " and (fir.LiegID = @liegid or @liegid in (select LiegID from T_FIRMENVERWALTUNG_ZusLieg where FirmenID = fir.AutoId))"
        Else
            ' Firm-id mode starts its own WHERE clause because the deleted filter was skipped
            ' above.
            If filterForFirmenId Then
                q &= vbCrLf & "WHERE fir.AutoId=@firmaId"
            End If
        End If

        q &= vbCrLf & "ORDER BY fir.FIRMA"
        Return q
    End Function

    Private Shared Function GetFirmenListSimpleInternal(ds As TORTERIODataSource, liegId As String, firmaId As Integer?) As DataTable
        ' VB string comparison treats Nothing as equal to String.Empty, so passing Nothing for
        ' liegId turns the liegenschaft filter off.
        Dim q As String = GetFirmenListSimpleQuery(liegId <> String.Empty, firmaId IsNot Nothing)

        ' Both parameters are always supplied, with "" and -1 as fillers, so the same call works
        ' for every SQL variant GetFirmenListSimpleQuery produces.
        Dim dt = ds.RunQuery(q, ds.GetNewParameter("@liegid", If(liegId = String.Empty, "", liegId)),
                                ds.GetNewParameter("@firmaId", If(firmaId IsNot Nothing, firmaId.Value, -1)))
        ' The loop below writes trimmed text back into the name column, so that column is made
        ' writable first.
        dt.Columns("name").ReadOnly = False
        For Each dr As DataRow In dt.Rows
            ' Each TrimEnd removes only one character type, so the order matters. "Muster - Anna -
            ' " becomes "Muster - Anna -" after the space trim and "Muster - Anna " after the dash
            ' trim. For NAME2, "Muster - 1010 Wien, " loses its space and then its comma.
            dr("name") = dr("name").ToString.TrimEnd(" ").TrimEnd(",").TrimEnd("-")
            dr("name2") = dr("name2").ToString.TrimEnd(" ").TrimEnd(",").TrimEnd(" ").TrimEnd("-")
        Next
        ' Only the list modes get the "(keine Firma gewählt)" placeholder; its ItemArray fills
        ' just the first two columns, with ID set to DBNull and FIRMA set to the text.
        If firmaId Is Nothing Then
            Dim drFirst As DataRow = dt.NewRow()
            drFirst.ItemArray = {DBNull.Value, "(keine Firma gewählt)"}
            dt.Rows.InsertAt(drFirst, 0)
        End If
        Return dt
    End Function

    ''' <summary>
    ''' Active firms across all liegenschaften, headed by the placeholder row; on any error the
    ''' error is logged and Nothing is returned, so callers must check for Nothing.
    ''' </summary>
    Public Shared Function GetFirmenListSimple(ds As TORTERIODataSource) As DataTable
        Try
            Dim dt As DataTable = GetFirmenListSimpleInternal(ds, Nothing, Nothing)

            Return dt
        Catch ex As Exception
            LogHandler.LogError(GetType(FMFirmen), "GetFirmenListSimple", ex)
            Return Nothing
        End Try
    End Function

    ''' <summary>
    ''' Same list restricted to firms linked to liegid directly or through
    ''' T_FIRMENVERWALTUNG_ZusLieg; errors are logged and yield Nothing.
    ''' </summary>
    Public Shared Function GetFirmenListSimpleForLieg(ds As TORTERIODataSource, liegid As String) As DataTable
        Try
            Dim dt As DataTable = GetFirmenListSimpleInternal(ds, liegid, Nothing)

            Return dt
        Catch ex As Exception
            LogHandler.LogError(GetType(FMFirmen), "GetFirmenListSimpleForLieg", ex)
            Return Nothing
        End Try
    End Function

    ''' <summary>
    ''' Returns the single firm with this id, deleted or not, without a placeholder row; errors are
    ''' logged and yield Nothing.
    ''' </summary>
    Public Shared Function GetFirmenListSimpleForFirma(ds As TORTERIODataSource, firmaId As Integer) As DataTable
        Try
            Dim dt As DataTable = GetFirmenListSimpleInternal(ds, Nothing, firmaId)

            Return dt
        Catch ex As Exception
            LogHandler.LogError(GetType(FMFirmen), "GetFirmenListSimpleForFirma", ex)
            Return Nothing
        End Try
    End Function

    ''' <summary>
    ''' Single-id wrapper around the list overload of SelectFirmen; returns the first row or Nothing
    ''' when the id is unknown.
    ''' </summary>
    Public Shared Function SelectFirma(ds As XMLStructure.TORTERIODataSource, firmaId As Integer) As DataRow
        Dim dt = SelectFirmen(ds, New List(Of Integer) From {firmaId})
        If dt IsNot Nothing AndAlso dt.Rows.Count > 0 Then
            Return dt.Rows(0)
        End If

        Return Nothing
    End Function

    ''' <summary>
    ''' Loads the full firm columns for the given ids in one query; deleted firms keep their row but
    ''' their Firma text starts with CompanyDeletedPrefix. No ORDER BY is given, so callers must not
    ''' rely on the row order.
    ''' </summary>
    Public Shared Function SelectFirmen(ds As XMLStructure.TORTERIODataSource, firmaIds As List(Of Integer)) As DataTable

        Dim sql As String = $"Select 
[AutoId],[Gewerk],
case when isnull(geloescht,0) <> 0 then '{CompanyDeletedPrefix}' else '' end +
	[dbo].[ResolveVirtFirmaName](autoid,getdate(),'zugew.') [Firma]
,[UIDNummer],[PLZ],[Ort],[Adresse],[Handy],[Tel],[Fax],[Email],[Ansp1],[Funktion1],[Tel1],[Handy1],[Email1],[Fax1]
,[Ansp2],[Funktion2],[Tel2],[Handy2],[Email2],[Fax2],[Zahlungsbedingungen],[Homepage],[Bemerkung],[geloescht],[Kommentar]
,[CHUID],[CHDAT],[LiegID],[Projekt],[Firmenbuchnr],[AraNr],[AnkoNr],[tel2Firma],[Kundennr],[Betreuer],[AktiveBeziehung]
,[FirmenUID],[IBAN],[BIC],[UST],[Kzb]
FROM T_FIRMENVERWALTUNG WHERE AUTOID in (select pnr from dbo.spSplitString(@firmenIds,',') )"

        Dim dt As DataTable
        ' The ids are sent as one comma-separated string parameter; for example {3, 8} becomes
        ' "3,8", which dbo.spSplitString splits on the server and compares through its pnr column.
        dt = ds.RunQuery(sql, ds.GetNewParameter("@firmenIds", String.Join(",", firmaIds)))

        Return dt

    End Function


    ''' <summary>
    ''' Loads firms for a semicolon-separated id string that must end in a separator, such as
    ''' "3;8;". It returns Nothing both when no firm matches and on any exception, without logging.
    ''' </summary>
    Public Shared Function SelectMultiFirmenxxxx(ds As XMLStructure.TORTERIODataSource, firmaId As String) As DataTable
        Try
            ' The last character is cut off before splitting: "3;8;" gives "3;8" and then
            ' {"3","8"}. An empty string makes Substring throw, which the Catch below turns into
            ' Nothing.
            Dim FirmenId() As String = firmaId.Substring(0, firmaId.Length - 1).Split(";")
            Dim i As Integer = 0
            Dim sql As String = ""
            Dim sqlWhere As String = ""
            Dim pList As New List(Of System.Data.Common.DbParameter)
            If FirmenId.Length > 0 Then
                sqlWhere &= "WHERE AUTOID IN (" & vbCrLf
                For Each id In FirmenId
                    i += 1
                    ' Each id gets its own parameter cast to int, so "3;8;" produces "WHERE AUTOID
                    ' IN (CAST(@id1 AS int), CAST(@id2 AS int))", with commas added between items
                    ' but not after the last.
                    sqlWhere &= "CAST(@id" & i & " AS int)" & vbCrLf
                    pList.Add(ds.GetNewParameter("@id" & i, id))
                    If i <> FirmenId.Length Then
                        sqlWhere &= "," & vbCrLf
                    End If
                Next
                sqlWhere &= ")"
            End If
            sql &= $"Select 
[AutoId],[Gewerk],
case when isnull(geloescht,0) <> 0 then '{CompanyDeletedPrefix}' else '' end +
	[dbo].[ResolveVirtFirmaName](autoid,getdate(),'zugew.') [Firma]
,[UIDNummer],[PLZ],[Ort],[Adresse],[Handy],[Tel],[Fax],[Email],[Ansp1],[Funktion1],[Tel1],[Handy1],[Email1],[Fax1]
,[Ansp2],[Funktion2],[Tel2],[Handy2],[Email2],[Fax2],[Zahlungsbedingungen],[Homepage],[Bemerkung],[geloescht],[Kommentar]
,[CHUID],[CHDAT],[LiegID],[Projekt],[Firmenbuchnr],[AraNr],[AnkoNr],[tel2Firma],[Kundennr],[Betreuer],[AktiveBeziehung]
,[FirmenUID],[IBAN],[BIC],[UST],[Kzb]
FROM T_FIRMENVERWALTUNG
"
            sql &= sqlWhere
            Dim dt = ds.RunQuery(sql, pList.ToArray)
            If dt IsNot Nothing AndAlso dt.Rows.Count > 0 Then
                Return dt
            End If
            Return Nothing
        Catch ex As Exception
            ' Every failure, including a non-numeric id rejected by the CAST, ends here silently
            ' with Nothing.
            Return Nothing
        End Try
    End Function

    ''' <summary>
    ''' Finds the firm mirrored by a person record: the DZWK column of T_FMS_Person holds the firm
    ''' id as text, as written by InsertUpdatePersdatenFromFirma.
    ''' </summary>
    Public Shared Function SelectFirmaByPNR(ds As XMLStructure.TORTERIODataSource, pnr As String) As DataRow
        Dim firmenId = ds.GetValue("select isnull(DZWK,'') from T_FMS_Person where pnr = @pnr", ds.GetNewParameter("@pnr", pnr))
        If firmenId <> String.Empty Then
            Dim firmenIdInt As Integer
            ' An empty DZWK or text that is not an integer gives Nothing rather than an error.
            If Integer.TryParse(firmenId, firmenIdInt) Then
                Return SelectFirma(ds, firmenIdInt)
            End If
        End If
        Return Nothing
    End Function

    ''' <summary>
    ''' Lists firms with contact data, liegenschaft name and the person number of the firm's
    ''' mirrored person. A liegid of '-2' is shown as "Alle Liegenschaften", and deleted firms get
    ''' the "(gelöscht) " prefix in both Firma and Firmenname.
    ''' </summary>
    Public Shared Function GetAlleFirmen(ds As TORTERIODataSource, showOnlyActive As Boolean, Optional ShowBitteWaehlen As Boolean = True) As DataTable
        Dim sql As String = "
select f.Autoid,f.autoid as firmenid, f.Email, f.Fax, f.Tel, f.Handy, f.Kzb, 
case when isnull(f.geloescht,0) <> 0 then '(gelöscht) ' else '' end  + 
[dbo].[ResolveVirtFirmaName](f.autoid,getdate(),'zugew.') Firma,
case when isnull(f.geloescht,0) <> 0 then '(gelöscht) ' else '' end  + 
[dbo].[ResolveVirtFirmaName](f.autoid,getdate(),'zugew.') Firmenname,
f.liegid,case when f.liegid='-2' then 'Alle Liegenschaften' else lieg.wirtschaftskoerper end as wirtschaftskoerper,
f.uidnummer,'Auswahl' as auswahl,f.plz,f.ort,f.adresse,f.Gewerk,pers.PNR,isnull(f.geloescht,0) geloescht
From t_firmenverwaltung as f
left join T_FIRMENVERWALTUNG virt on dbo.ResolveVirtFirmaId(f.AutoId,GETDATE(),null) = virt.AutoId
left join t_liegenschaft as lieg on f.liegid = lieg.liegid
left join T_FMS_Person pers on convert(nvarchar(50), f.AutoId) = pers.DZWK and pers.perstype=10005   
where (isnull(f.geloescht,0) = 0 Or @showDeleted <> 0)

order by f.Firma"

        ' The flag is inverted: showOnlyActive True sends @showDeleted = False, so the WHERE keeps
        ' only rows whose geloescht is 0 or NULL.
        Dim dt = ds.RunQuery(sql, ds.GetNewParameter("@showDeleted", Not showOnlyActive))

        ' The "Bitte wählen" row gets -1 in both Autoid and firmenid, so selection code can tell
        ' it from a real firm; its other columns stay DBNull.
        If ShowBitteWaehlen Then
            Dim newdr As DataRow = dt.NewRow
            newdr.Item("Firmenname") = "Bitte wählen"
            newdr.Item("Firma") = "Bitte wählen"
            newdr.Item("Autoid") = -1
            newdr.Item("firmenid") = -1
            dt.Rows.InsertAt(newdr, 0)
        End If

        Return dt
    End Function

    ''' <summary>
    ''' Takes GetAlleFirmen (including its "Bitte wählen" row) and removes every firm the user
    ''' cannot read in any of four modules on any of its liegenschaften.
    ''' </summary>
    Public Shared Function GetAlleFirmenWoUserBerechtigt(ds As TORTERIODataSource, showOnlyActive As Boolean, security As SecurityProviderBase) As DataTable
        Dim resultdt = GetAlleFirmen(ds, showOnlyActive)

        ' A firm is kept if any of these modules grants read access; adding a module name here
        ' widens visibility.
        Dim moduleList As String() = {"FMSBaum", ProvidedName, "Auftragsverwaltung", "Baudokumentation"}
        Dim sec = security.GetInheritedSecPolicy(ProvidedName)

        Dim sql As String
        sql = "select firmenid, liegid from T_FIRMENVERWALTUNG_ZusLieg"
        ' All extra liegenschaft links are loaded once and then filtered in memory per firm,
        ' rather than queried per firm.
        Dim dt = ds.RunQuery(sql)
        Dim toRemove As New ArrayList
        For Each row As DataRow In resultdt.Rows
            ' Collects the firm's extra liegids plus its own; for example firm 5 with ZusLieg rows
            ' "A" and "B" and own liegid "C" is checked against {"A","B","C"}, with Union dropping
            ' duplicates.
            Dim rows = dt.AsEnumerable.Where(Function(row1) row1.Item("firmenid").ToString = row.Item("firmenid").ToString).Select(Function(row1) row1.Item("liegid").ToString).Union(New String() {row.Item("liegid").ToString})
            ' A liegid of "-2" keeps the firm outright; otherwise the firm stays if any module
            ' policy for any of its liegids has AllowRead.
            Dim bresult = rows.Any(Function(liegid)
                                       If liegid.ToString = "-2" Then
                                           Return True
                                       End If
                                       Return moduleList.Select(Function(moduleName) security.GetInheritedSecPolicyProjectDependend(moduleName, liegid)).Any(Function(secpol) secpol.AllowRead)
                                   End Function)
            ' Rows are only collected here, because removing from dt.Rows while For Each
            ' enumerates it would throw.
            If Not bresult Then
                toRemove.Add(row)
            End If
        Next
        ' The removal happens after the scan has finished, which keeps the enumeration valid.
        For Each r As DataRow In toRemove
            resultdt.Rows.Remove(r)
        Next
        Return resultdt
    End Function


    ''' <summary>
    ''' Main firm query for the web client, filtered by liegenschaft, deleted state and trade, and
    ''' then trimmed by project-dependent read rights. Other methods here reuse it with an empty
    ''' liegId and without deleted firms.
    ''' </summary>
    <WebFunction("firmen", requestType:=WebFunction.RequestTypes.Get)>
    Public Shared Function SelectFirmen(ds As XMLStructure.TORTERIODataSource, security As SecurityProviderBase, liegId As String, geloeschteAbfragen As Boolean, MitAnsprechpartner As Boolean, Optional Gewerk As String = "") As DataTable
        Dim ParameterList As New List(Of System.Data.Common.DbParameter)
        Dim sql As String
        sql = ""
        sql = sql & "select [AutoId],[Gewerk]," & vbCrLf
        sql = sql & "t_firmenverwaltung.liegid," & vbCrLf
        sql = sql & "[Firma], [UIDNummer], aranr, ankonr, firmenbuchnr, T_LIEGENSCHAFT.Wirtschaftskoerper, " & vbCrLf
        sql = sql & "t_firmenverwaltung.[PLZ],t_firmenverwaltung.[Ort],[Adresse],[Handy],[Tel],[Fax],t_firmenverwaltung.Email," & vbCrLf
        sql = sql & "[Zahlungsbedingungen], t_firmenverwaltung.Homepage, " & vbCrLf
        sql = sql & "[Bemerkung],[Kommentar],IsNull([Geloescht],0) as Geloescht,tel2firma,kundennr,betreuer,aktivebeziehung" & vbCrLf
        sql = sql & ",t_firmenverwaltung.IBAN,t_firmenverwaltung.BIC,t_firmenverwaltung.UST" & vbCrLf
        sql = sql & ",ixuser.name as chuid,chdat,projekt,T_FIRMENVERWALTUNG.Kzb" & vbCrLf

        ' Adds an ansprechpersonen column in which FOR XML PATH('') with data() joins all contact
        ' names of the firm, active or not, separated by spaces.
        If MitAnsprechpartner Then

            sql = sql & "  ,(SELECT x AS [data()] FROM (select ansprechperson from T_FIRMENVERWALTUNG_ANSPRECHPARTNER anspr where anspr.FirmenID = T_FIRMENVERWALTUNG.AutoId ) xx (x) for xml path('')) as ansprechpersonen" & vbCrLf
        End If

        sql = sql & " from t_firmenverwaltung" & vbCrLf
        sql = sql & "left join ixUser on T_FIRMENVERWALTUNG.CHUID = ixUser.id" & vbCrLf
        ' Only the first six characters of the firm's liegid are used to find the liegenschaft
        ' name, so longer liegids still resolve to their liegenschaft.
        sql = sql & "left join T_LIEGENSCHAFT on T_LIEGENSCHAFT.LIEGID = left(T_FIRMENVERWALTUNG.LiegID,6)" & vbCrLf
        sql = sql & " where 1=1 " & vbCrLf
        ' An empty liegId or "-2" means no liegenschaft filter; otherwise firms of that
        ' liegenschaft and firms marked "-2" for all liegenschaften are both returned.
        If (liegId <> String.Empty And liegId <> "-2") Then
            sql = sql & "and (t_firmenverwaltung.liegid=@liegId or t_firmenverwaltung.liegid='-2')" & vbCrLf
            ParameterList.Add(ds.GetNewParameter("@liegId", liegId))
        End If
        ' True returns only deleted firms and False only active ones; there is no mode that
        ' returns both.
        If geloeschteAbfragen Then
            sql = sql & "and geloescht <> 0" & vbCrLf
        Else
            sql = sql & "and (geloescht = 0 or geloescht is null)" & vbCrLf
        End If
        ' The placeholder text "Bitte wählen" from a trade dropdown is treated like no filter; any
        ' other value matches as a substring, so "Elektro" also finds "Elektro und Licht".
        If Gewerk <> "Bitte wählen" AndAlso Gewerk <> String.Empty Then
            sql = sql & "and gewerk like '%' + @Gewerk + '%'" & vbCrLf
            ParameterList.Add(ds.GetNewParameter("@Gewerk", Gewerk))
        End If
        sql = sql & "order by gewerk,firma"

        Dim dt = ds.RunQuery(sql, ParameterList.ToArray)

        ' With a Nothing table, dt?.Rows.Count is Nothing, the comparison yields Nothing and the
        ' If is skipped, so Nothing is returned unchanged.
        If dt?.Rows.Count > 0 Then
            ' The per-row filter runs only for group levels above 100; users at 100 or below see
            ' every row the query returned.
            Dim sec = security.GetInheritedSecPolicy(ProvidedName)

            'devise => Keine Einschränkung 
            If sec.GroupLevel > 100 Then

                ' Rows are gathered first and removed after the loop, because a DataRowCollection
                ' cannot be changed during For Each.
                Dim toremove As New ArrayList
                For Each dr As DataRow In dt.Rows
                    ' An exception while reading the policy is swallowed, and the row then stays
                    ' in the result.
                    Try
                        'Check auf lesezugriffsberechtigung
                        Dim secpol As ISecurityPolicy = security.GetInheritedSecPolicyProjectDependend(ProvidedName, dr("liegid").ToString)
                        If Not secpol.AllowRead Then
                            ' Firms valid for all liegenschaften ("-2") stay visible even without
                            ' read rights on that key.
                            If dr("liegid").ToString = "-2" Then
                                'lesezugriff check satt = nich bearbeiten und nicht hinzufügen
                            Else
                                toremove.Add(dr)
                            End If
                        End If
                    Catch ex As Exception
                    End Try
                Next

                For Each dr As DataRow In toremove
                    dt.Rows.Remove(dr)
                Next

            End If
        End If

        Return dt
    End Function


    ''' <summary>
    ''' Node of the firm selection tree: Root, then one node per trade, then firms, then contacts or
    ''' mailboxes. Children is created empty in the constructor, so it is never Nothing for nodes
    ''' built through it.
    ''' </summary>
    <WebDataType>
    Public Class FirmenTreeNode
        Public Property Id As Integer
        Public Property Typ As FirmenTreeNodeType
        Public Property Text As String
        Public Property Children As List(Of FirmenTreeNode)
        Public Property IsSelected As Boolean = False
        Public Property Visible As Boolean = True

        ''' <summary>
        ''' Root and trade nodes receive -1 as id, because only firm, contact and mailbox nodes
        ''' refer to a database row.
        ''' </summary>
        Public Sub New(id As Integer, typ As FirmenTreeNodeType, text As String)
            Me.Id = id
            Me.Typ = typ
            Me.Text = text
            Me.Children = New List(Of FirmenTreeNode)
        End Sub

    End Class

    ''' <summary>
    ''' Builds the selection tree from the readable active firms and their active contacts with two
    ''' queries in total: one for the firms and one bulk query for all contacts of those firms.
    ''' </summary>
    <WebFunction("firmen", requestType:=WebFunction.RequestTypes.Get)>
    Public Shared Function GetFirmenForTreeAuswahl(ds As XMLStructure.TORTERIODataSource, security As SecurityProviderBase) As FirmenTreeNode
        ' No liegenschaft filter, active firms only and no contact column, while the security
        ' trimming in SelectFirmen still applies.
        Dim firmendt As DataTable = SelectFirmen(ds, security, "", False, False)

        Dim gewerkDict As New Dictionary(Of String, FirmenTreeNode)
        Dim root As New FirmenTreeNode(-1, FirmenTreeNodeType.Root, "")
        If firmendt IsNot Nothing AndAlso firmendt.Rows.Count > 0 Then
            ' The firm ids are joined as "3,8,12," and TrimEnd then removes the trailing comma,
            ' giving "3,8,12" for spSplitString.
            Dim firmaIdList As String = ""
            For Each dr As DataRow In firmendt.Rows
                firmaIdList &= dr("AutoId").ToString & ","
            Next
            firmaIdList = firmaIdList.TrimEnd(",")


            ' One query returns the contacts of all listed firms, grouped by firm id, so the loop
            ' below only looks them up.
            Dim ansprDict As Dictionary(Of Int32, List(Of DataRow)) =
                GetAnsprechpartnerForFirmenTree(ds, firmaIdList)
            For Each app In firmendt.Rows
                Dim gewerk As String = app("Gewerk").ToString
                Dim gewerkNode As FirmenTreeNode = Nothing
                ' Trade nodes are created on first sight and reused afterwards; because
                ' SelectFirmen sorts by gewerk and firma, trades and firms appear in sorted order.
                If Not gewerkDict.ContainsKey(gewerk) Then
                    gewerkNode = New FirmenTreeNode(-1, FirmenTreeNodeType.Gewerk, gewerk)
                    gewerkDict.Add(gewerk, gewerkNode)
                    root.Children.Add(gewerkNode)
                Else
                    gewerkNode = gewerkDict(gewerk)

                End If
                Dim firmenId As Integer = app("AutoId")
                Dim firmaNode As New FirmenTreeNode(firmenId, FirmenTreeNodeType.Firma, app("Firma"))
                gewerkNode.Children.Add(firmaNode)
                ' Firms without active contacts simply get no children.
                If ansprDict.ContainsKey(firmenId) Then

                    For Each apn In ansprDict(firmenId)
                        ' AnsprechTyp 10 becomes an Ansprechpartner node, and any other value,
                        ' including 20, becomes a Postfach node.
                        Dim anspNode As New FirmenTreeNode(apn("AutoID"),
                                                           If(apn("AnsprechTyp") = AnsprechpartnerTyp.Ansprechpartner,
                                                              FirmenTreeNodeType.Ansprechpartner,
                                                              FirmenTreeNodeType.Postfach),
                                                           apn("Ansprechperson").ToString)

                        firmaNode.Children.Add(anspNode)
                    Next

                End If
            Next

        End If
        Return root
    End Function

    ''' <summary>
    ''' Values of the AnsprechTyp column that tell a contact person (10) from a mailbox (20).
    ''' </summary>
    Public Enum AnsprechpartnerTyp
        Ansprechpartner = 10
        Postfach = 20
    End Enum

    ''' <summary>
    ''' Node kinds of FirmenTreeNode; the number values travel to the web client as part of the
    ''' WebDataType.
    ''' </summary>
    <WebDataType>
    Public Enum FirmenTreeNodeType
        Root = 0
        Gewerk = 1
        Firma = 2
        Ansprechpartner = 3
        Postfach = 4
    End Enum
    ''' <summary>
    ''' Loads active contacts and mailboxes for a comma-separated firm id list and groups them by
    ''' firm id. The result is empty but never Nothing when there are no rows or the query fails to
    ''' return a table.
    ''' </summary>
    Public Shared Function GetAnsprechpartnerForFirmenTree(ds As XMLStructure.TORTERIODataSource, FirmenIDSQL As String) As Dictionary(Of Int32, List(Of DataRow))
        Dim ParameterList As New List(Of System.Data.Common.DbParameter)
        Dim sql As String =
            "select ansp.FirmenID, ansp.AutoID, [dbo].[ResolveVirtFirmaAnsprName](ansp.AutoID,getdate(),'zugew.') Ansprechperson, ansp.AnsprechTyp
      from t_firmenverwaltung_ansprechpartner ansp
      inner join T_FIRMENVERWALTUNG fir on FirmenID = fir.AutoId
      where isnull(inaktiv,0) = 0 and fir.AutoId in (select pnr from dbo.spSplitString(@firmenIds,','))
      order by firmenId, AnsprechTyp, Ansprechperson asc
"
        ' The & "" turns a Nothing argument into an empty string before it becomes the parameter
        ' value.
        ParameterList.Add(ds.GetNewParameter("@firmenIds", FirmenIDSQL & ""))
        Dim result As New Dictionary(Of Int32, List(Of DataRow))


        Dim dt = ds.RunQuery(sql, ParameterList.ToArray)

        ' The SQL orders by firm, type and name, so each list holds contacts (10) before mailboxes
        ' (20), each alphabetical, and the lists keep that order.
        If dt?.Rows?.Count > 0 Then
            For Each dr In dt.Rows()

                ' The FirmenID value serves as the dictionary key, so lookups elsewhere must use
                ' the same integer firm id.
                If Not result.ContainsKey(dr("FirmenID")) Then
                    result.Add(dr("FirmenID"), New List(Of DataRow))
                End If
                result(dr("FirmenID")).Add(dr)
            Next

        End If

        Return result

    End Function

    ''' <summary>
    ''' Readable active firms with their contact-name column, headed by a row with AutoId -1 and
    ''' "(keine Firma gewählt)".
    ''' </summary>
    <WebFunction("firmen", requestType:=WebFunction.RequestTypes.Get)>
    Public Shared Function GetFirmenForFirmenauswahl(ds As XMLStructure.TORTERIODataSource, security As SecurityProviderBase) As DataTable
        Dim dt As DataTable = SelectFirmen(ds, security, "", False, True)
        ' dt must not be Nothing here; NewRow is called without a check.
        Dim newdr As DataRow = dt.NewRow
        newdr.Item("AutoId") = -1
        newdr.Item("Firma") = "(keine Firma gewählt)"
        dt.Rows.InsertAt(newdr, 0)
        Return dt
    End Function

    ''' <summary>
    ''' Builds the data for a firm-then-person picker: the firm list plus, per firm, a contact list
    ''' and a mailbox list, each headed by a "Bitte wählen..." entry with AutoId -1.
    ''' </summary>
    <WebFunction("firmen", requestType:=WebFunction.RequestTypes.Get)>
    Public Shared Function GetFirmenForFirmenPersonenSelektor(ds As XMLStructure.TORTERIODataSource, security As SecurityProviderBase) As FirmenPersonenSelektorData
        Dim dt = GetFirmenForFirmenauswahl(ds, security)

        Dim firmen As New List(Of FirmenPersonenSelektorFirma)
        Dim ansprechpersonenDict As New Dictionary(Of Integer, List(Of FirmenPersonenSelektorAnsp))
        Dim postfaecherDict As New Dictionary(Of Integer, List(Of FirmenPersonenSelektorAnsp))

        For Each dr As DataRow In dt.Rows
            Dim fps As New FirmenPersonenSelektorFirma(dr)

            Dim ansp As New List(Of FirmenPersonenSelektorAnsp)
            Dim postf As New List(Of FirmenPersonenSelektorAnsp)

            ' This runs two queries for each firm, including the placeholder firm with AutoId -1,
            ' whose lists are filtered on firm id -1.
            Dim aspdt = GetAnsprechpartnerByFirmenID(ds, fps.AutoId, AnsprechpartnerTyp.Ansprechpartner)
            ' The placeholder goes in before the rows are converted, so it ends up first in the
            ' list the client receives.
            Dim newaspdr = aspdt.NewRow()
            newaspdr("AutoId") = "-1"
            newaspdr("Ansprechperson") = "Bitte wählen..."
            aspdt.Rows.InsertAt(newaspdr, 0)
            For Each drAnsp As DataRow In aspdt.Rows
                ansp.Add(New FirmenPersonenSelektorAnsp(drAnsp))
            Next

            ' Same as above for mailboxes, reusing the newaspdr variable for the new placeholder
            ' row.
            Dim postfdt = GetAnsprechpartnerByFirmenID(ds, fps.AutoId, AnsprechpartnerTyp.Postfach)
            newaspdr = postfdt.NewRow()
            newaspdr("AutoId") = "-1"
            newaspdr("Ansprechperson") = "Bitte wählen..."
            postfdt.Rows.InsertAt(newaspdr, 0)
            For Each drPostf As DataRow In postfdt.Rows
                postf.Add(New FirmenPersonenSelektorAnsp(drPostf))
            Next

            firmen.Add(fps)
            ' Both dictionaries are keyed by firm AutoId; Dictionary.Add throws if the same AutoId
            ' occurs twice in dt.
            ansprechpersonenDict.Add(fps.AutoId, ansp)
            postfaecherDict.Add(fps.AutoId, postf)
        Next

        Dim result As New FirmenPersonenSelektorData() With {
            .Firmen = firmen,
            .Ansprechpersonen = ansprechpersonenDict,
            .Postfaecher = postfaecherDict
        }
        Return result
    End Function

    ''' <summary>
    ''' Web entry that returns firms the user may read in any of the modules checked by
    ''' GetAlleFirmenWoUserBerechtigt.
    ''' </summary>
    <WebFunction("firmen", requestType:=WebFunction.RequestTypes.Get)>
    Public Shared Function GetFirmenForFirmenauswahlUserBerechtigt(ds As XMLStructure.TORTERIODataSource, ShowOnlyAktiv As Boolean, security As SecurityProviderBase) As DataTable
        Dim dt As DataTable = GetAlleFirmenWoUserBerechtigt(ds, ShowOnlyAktiv, security)
        Return dt

    End Function


    ''' <summary>
    ''' Resolves display names for an optional firm, contact and mailbox; any id of 0 or less, the
    ''' default, leaves the matching name as an empty string.
    ''' </summary>
    <WebFunction("firmen", requestType:=WebFunction.RequestTypes.Get)>
    Public Shared Function GetFirmenPersonenNamen(ds As XMLStructure.TORTERIODataSource, Optional firmenId As Integer = 0, Optional ansprechId As Integer = 0, Optional postfId As Integer = 0) As FirmenPersonenNamen
        Dim firmaName As String = ""
        Dim anspName As String = ""
        Dim postfName As String = ""

        If firmenId > 0 Then
            ' GetFirmaNameByFirmenID ends every name with vbCrLf, so a single firm comes back as
            ' "Name" followed by a line break.
            firmaName = GetFirmaNameByFirmenID(ds, firmenId & "")
        End If
        If ansprechId > 0 Then
            anspName = GetAnsprechNameByAutoID(ds, ansprechId)
        End If
        If postfId > 0 Then
            postfName = GetAnsprechNameByAutoID(ds, postfId)
        End If

        Dim result As New FirmenPersonenNamen With {
            .FirmaName = firmaName,
            .AnsprechpersonName = anspName,
            .PostfachName = postfName
        }
        Return result
    End Function


    ''' <summary>
    ''' Holt Firmenname anhand der FirmenID
    ''' </summary>
    ''' <param name="companyIds">Liste der Firmen ID</param>
    ''' <returns>Firmenname</returns>
    Public Shared Function GetFirmaNameByFirmenID(ds As XMLStructure.TORTERIODataSource, companyIds As String) As String
        Dim strfirma As String = ""
        Dim result As String
        ' Both ";" and "," are accepted as separators and empty pieces are dropped, so "4;9,"
        ' gives {"4","9"}.
        Dim companyIdsSplitted = companyIds.Replace(";", ",").
                                            Split(",".ToCharArray(), StringSplitOptions.RemoveEmptyEntries)
        ' CInt throws on a non-numeric piece, and that exception is not caught here.
        Dim t = SelectFirmen(ds, companyIdsSplitted.Select(Function(companyId) CInt(companyId)).ToList)
        For Each row In t.Rows
            ' Names are appended in the row order SelectFirmen returns, each followed by a line
            ' break, including the last one.
            strfirma &= row("Firma") & vbCrLf
        Next
        result = strfirma
        Return result
    End Function

    ''' <summary>
    ''' Returns the stored contact name for one AutoID, or "" if none exists. Unlike the other
    ''' contact queries, it reads the raw column without ResolveVirtFirmaAnsprName and does not
    ''' exclude inactive contacts.
    ''' </summary>
    Public Shared Function GetAnsprechNameByAutoID(ds As XMLStructure.TORTERIODataSource, AutoID As Integer) As String
        Dim Ansprech As String
        Dim strSql As String = "Select  Ansprechperson from T_FIRMENVERWALTUNG_ANSPRECHPARTNER where AutoId = @AutoID"
        Dim dt As DataTable = ds.RunQuery(strSql, ds.GetNewParameter("@AutoID", AutoID))
        Dim rows As DataRowCollection = dt.Rows

        If dt.Rows.Count > 0 Then
            Ansprech = rows(0).Item("Ansprechperson").ToString
        Else
            Ansprech = ""
        End If

        Return Ansprech

    End Function

    ''' <summary>
    ''' Shared builder for contact queries. It always restricts the result to active rows (inaktiv 0
    ''' or NULL), and each non-Nothing argument adds one AND condition; with all three Nothing,
    ''' every active contact of every firm is returned.
    ''' </summary>
    Private Shared Function GetAnsprechpartnerInternal(ds As TORTERIODataSource, firmaId As Integer?, ansprechTyp As AnsprechpartnerTyp?, ansprechId As Integer?) As DataTable
        ' AutoID is selected a second time as ansprechpersonid, so callers can read either column
        ' name.
        Dim sIdSql As String = "
Select [AutoID],[FirmenID],[dbo].[ResolveVirtFirmaAnsprName](autoid,getdate(),'zugew.') [Ansprechperson],[Funktion],[Email],[Fax],[Telefon],[Mobil]
,[Anmerkung],[AraNr],[AnkoNr],[Firmenbuch],[inaktiv],[AnsprechTyp],[KennzMailversand],[WebLink], autoid As ansprechpersonid from t_firmenverwaltung_ansprechpartner
where isnull(inaktiv,0) = 0"
        Dim pList As New List(Of System.Data.Common.DbParameter)

        ' Each condition is added together with its parameter, so the SQL and the parameter list
        ' stay in step.
        If firmaId IsNot Nothing Then
            sIdSql &= " and firmenid= @firmaid"
            pList.Add(ds.GetNewParameter("@firmaid", firmaId))
        End If
        If ansprechTyp IsNot Nothing Then
            sIdSql &= " And AnsprechTyp = @ansprechtyp"
            pList.Add(ds.GetNewParameter("@ansprechtyp", ansprechTyp))
        End If
        If ansprechId IsNot Nothing Then
            sIdSql &= " And autoid = @ansprechId"
            pList.Add(ds.GetNewParameter("@ansprechId", ansprechId))
        End If
        Dim dt = ds.RunQuery(sIdSql, pList.ToArray())
        Return dt
    End Function


    ''' <summary>
    ''' Active contacts and mailboxes of one firm, of both types, in database order.
    ''' </summary>
    <WebFunction("firmen", requestType:=WebFunction.RequestTypes.Get)>
    Public Shared Function GetAnsprechpartnerByFirmenID(ds As XMLStructure.TORTERIODataSource, FirmenID As Integer) As DataTable
        Return GetAnsprechpartnerInternal(ds, FirmenID, Nothing, Nothing)
    End Function

    ''' <summary>
    ''' Same list headed by a row with AutoID -1 and an empty name, used as the "none chosen" entry.
    ''' </summary>
    <WebFunction("firmen", requestType:=WebFunction.RequestTypes.Get)>
    Public Shared Function GetAnsprechpartnerForFirmenauswahl(ds As XMLStructure.TORTERIODataSource, FirmenID As Integer) As DataTable
        Dim dt As DataTable = GetAnsprechpartnerByFirmenID(ds, FirmenID)
        Dim newdr As DataRow = dt.NewRow
        newdr.Item("AutoID") = -1
        newdr.Item("Ansprechperson") = ""
        dt.Rows.InsertAt(newdr, 0)
        Return dt
    End Function

    ''' <summary>
    ''' Overload that also filters on AnsprechTyp, used by the picker to split contacts from
    ''' mailboxes.
    ''' </summary>
    Public Shared Function GetAnsprechpartnerByFirmenID(ds As XMLStructure.TORTERIODataSource, FirmenID As Integer, typ As AnsprechpartnerTyp) As DataTable
        Return GetAnsprechpartnerInternal(ds, FirmenID, typ, Nothing)
    End Function


    ''' <summary>
    ''' Returns two lookups, firm id to (contact id to name): Item1 holds type 10 contacts and Item2
    ''' holds every other type. An empty or blank liegid loads active contacts of all firms.
    ''' </summary>
    Public Shared Function GetAnsprechpartnerDictionaries(ds As XMLStructure.TORTERIODataSource, liegid As String) As Tuple(Of Dictionary(Of Integer, Dictionary(Of Integer, String)), Dictionary(Of Integer, Dictionary(Of Integer, String)))
        Dim ParameterList As New List(Of System.Data.Common.DbParameter)
        Dim sql As String =
            "select ansp.FirmenID, ansp.AutoID, [dbo].[ResolveVirtFirmaAnsprName](ansp.AutoID,getdate(),'zugew.') Ansprechperson, ansp.AnsprechTyp
from t_firmenverwaltung_ansprechpartner ansp
inner join T_FIRMENVERWALTUNG fir on FirmenID = fir.AutoId
where isnull(inaktiv,0) = 0
"

        ' The liegenschaft rule matches GetFirmenListSimpleQuery: the firm's own LiegID or any
        ' extra one in T_FIRMENVERWALTUNG_ZusLieg.
        If Not String.IsNullOrWhiteSpace(liegid) Then
            ParameterList.Add(ds.GetNewParameter("@liegid", liegid))
            sql &= "and (fir.LiegID = @liegid or @liegid in (select LiegID from T_FIRMENVERWALTUNG_ZusLieg where FirmenID = fir.AutoId))" & vbCrLf
        End If

        sql &= "order by firmenId, Ansprechperson asc
"

        Dim APersonDictByFirmaId As New Dictionary(Of Int32, Dictionary(Of Integer, String))
        Dim PostfachDictByFirmaId As New Dictionary(Of Int32, Dictionary(Of Integer, String))
        Dim dt = ds.RunQuery(sql, ParameterList.ToArray)
        If dt?.Rows?.Count > 0 Then
            For Each dr In dt.Rows()

                ' Only the value 10 counts as a contact; rows with 20 or any other AnsprechTyp end
                ' up in the mailbox dictionary.
                If dr("AnsprechTyp") = AnsprechpartnerTyp.Ansprechpartner Then
                    If Not APersonDictByFirmaId.ContainsKey(dr("FirmenID")) Then
                        APersonDictByFirmaId.Add(dr("FirmenID"), New Dictionary(Of Integer, String))
                    End If
                    APersonDictByFirmaId(dr("FirmenID")).Add(dr("AutoID"), dr("Ansprechperson").ToString)

                Else
                    If Not PostfachDictByFirmaId.ContainsKey(dr("FirmenID")) Then
                        PostfachDictByFirmaId.Add(dr("FirmenID"), New Dictionary(Of Integer, String))
                    End If
                    PostfachDictByFirmaId(dr("FirmenID")).Add(dr("AutoID"), dr("Ansprechperson").ToString)
                End If
            Next

        End If

        ' Both dictionaries are returned even when empty, so callers can index Item1 and Item2
        ' without a Nothing check.
        Return New Tuple(Of Dictionary(Of Integer, Dictionary(Of Integer, String)), Dictionary(Of Integer, Dictionary(Of Integer, String)))(APersonDictByFirmaId, PostfachDictByFirmaId)
    End Function

    ''' <summary>
    ''' Returns the contact row for one id, or Nothing when the id is unknown or the contact is
    ''' inactive, since GetAnsprechpartnerInternal filters out inactive rows.
    ''' </summary>
    <WebFunction("firmen", requestType:=WebFunction.RequestTypes.Get)>
    Public Shared Function GetAnsprechpartnerByAnsprechpartnerID(ds As XMLStructure.TORTERIODataSource, AnsprechpartnerID As Integer) As DataRow

        Dim dt = GetAnsprechpartnerInternal(ds, Nothing, Nothing, AnsprechpartnerID)
        If dt?.Rows.Count > 0 Then
            Return dt.Rows(0)
        End If

        Return Nothing
    End Function

    ''' <summary>
    ''' Returns exactly the columns that FirmenverwaltungFirma and SaveFirma round-trip; Adresse
    ''' corresponds to strasse and Tel to telefon.
    ''' </summary>
    <WebFunction("firmen", requestType:=WebFunction.RequestTypes.Get)>
    Public Shared Function GetFirmaForEdit(ds As XMLStructure.TORTERIODataSource, firmenid As Integer) As DataTable
        Dim sql As String
        sql = "Select [AutoId],[LiegID],[Gewerk],[Firma],[PLZ],[Ort],[Adresse],[Handy],[Tel],[Email],[Bemerkung],[Kommentar] from T_FIRMENVERWALTUNG where [AutoId] = @firmenid" & vbCrLf
        Return ds.RunQuery(sql, ds.GetNewParameter("@firmenid", firmenid))
    End Function

    ''' <summary>
    ''' Web save entry that hands the DTO fields to UpdateInsertFirma, records the web user's ID as
    ''' the change user, and returns the firm id.
    ''' </summary>
    <WebFunction("firmen", requestType:=WebFunction.RequestTypes.Post)>
    Public Shared Function SaveFirma(ds As XMLStructure.TORTERIODataSource, user As RKVViewWebUser, frm As FirmenverwaltungFirma) As Integer
        Return UpdateInsertFirma(ds, user.ID, frm.firmenid, frm.liegid, frm.gewerk,
                                        frm.firma, frm.ort, frm.strasse, frm.plz, frm.telefon, frm.handy, frm.email, frm.bemerkung, frm.kommentar,
                                        frm.kzb)
    End Function

    ''' <summary>
    ''' Writes a firm row and stamps CHUID and CHDAT on both insert and update. It returns the given
    ''' id after an update, or the newly read id after an insert.
    ''' </summary>
    Public Shared Function UpdateInsertFirma(ds As XMLStructure.TORTERIODataSource, uid As Integer, firmenid As Integer, liegid As String, gewerk As String,
                                                firma As String, ort As String, strasse As String, plz As String, telefon As String,
                                                handy As String, email As String, bemerkung As String, kommentar As String, kzb As String) As Integer
        Dim im As New InsertUpateManager(ds, "T_FIRMENVERWALTUNG")
        Dim chdat As DateTime = DateTime.Now

        im.AddDataParameter("LiegID", liegid)
        im.AddDataParameter("Gewerk", gewerk)
        im.AddDataParameter("Firma", firma)
        im.AddDataParameter("Ort", ort)
        im.AddDataParameter("Adresse", strasse)
        im.AddDataParameter("PLZ", plz)
        im.AddDataParameter("Tel", telefon)
        im.AddDataParameter("Handy", handy)
        im.AddDataParameter("Email", email)
        im.AddDataParameter("Bemerkung", bemerkung)
        im.AddDataParameter("Kommentar", kommentar)
        im.AddDataParameter("CHUID", uid)
        im.AddDataParameter("CHDAT", chdat)
        im.AddDataParameter("Kzb", kzb)

        ' Positive ids update the row identified by AutoId; 0 or negative ids insert a new firm.
        If firmenid > 0 Then
            im.AddWhereParameter("AutoId", firmenid)
            im.PerformUpdate()
            Return firmenid
        Else
            im.PerformInsert()
            ' The new id is read as the highest AutoId in the table after the insert, through
            ' SelectMaxId.
            Dim newId As Integer = im.SelectMaxId("AutoId")
            Return newId
        End If

    End Function

    ''' <summary>
    ''' Minimal insert with only name and trade, plus a Bemerkung stating an import from the
    ''' inventory together with the current time; LiegID and change stamps stay unset.
    ''' </summary>
    Public Shared Function NewFirma(ds As XMLStructure.TORTERIODataSource, firma As String, gewerk As String) As Integer

        Dim im As New InsertUpateManager(ds, "T_FIRMENVERWALTUNG")

        im.AddDataParameter("Firma", firma)
        im.AddDataParameter("Gewerk", gewerk)
        ' Now.ToString uses the current culture's date and time format, so the note text varies
        ' with the server settings.
        im.AddDataParameter("bemerkung", String.Format("Datenimport aus Inventar - {0}", Now.ToString))
        im.PerformInsert()
        Dim newId As Integer = im.SelectMaxId("AutoId")
        Return newId
    End Function


    ''' <summary>
    ''' Inserts or updates one contact or mailbox and returns its AutoID, read with SelectMaxId
    ''' after an insert.
    ''' </summary>
    <WebFunction("firmen", requestType:=WebFunction.RequestTypes.Post)>
    Public Shared Function SaveAnsprechpartner(ds As XMLStructure.TORTERIODataSource, user As RKVViewWebUser, ansp As FirmenverwaltungAnsprechpartner) As Integer
        Dim im As New InsertUpateManager(ds, "T_FIRMENVERWALTUNG_ANSPRECHPARTNER")

        im.AddDataParameter("FirmenID", ansp.firmenid)
        im.AddDataParameter("Ansprechperson", ansp.ansprechperson)
        im.AddDataParameter("Funktion", ansp.funktion)
        im.AddDataParameter("Telefon", ansp.telefon)
        ' The DTO's handy maps to the Mobil column, matching what GetAnsprechpartnerInternal reads
        ' back.
        im.AddDataParameter("Mobil", ansp.handy)
        im.AddDataParameter("Email", ansp.email)
        im.AddDataParameter("Fax", ansp.fax)
        im.AddDataParameter("Anmerkung", ansp.anmerkung)
        im.AddDataParameter("AnsprechTyp", ansp.ansptyp)

        ' KennzMailversand is set to DocWordID (10) on every save, so an update overwrites
        ' whatever value was stored before.
        im.AddDataParameter("KennzMailversand", DocWordID)


        ' The positive-id test decides between update and insert, as in UpdateInsertFirma.
        If ansp.anspid > 0 Then
            im.AddWhereParameter("AutoID", ansp.anspid)
            im.PerformUpdate()
            Return ansp.anspid
        Else
            im.PerformInsert()
            Dim newId As Integer = im.SelectMaxId("AutoID")
            Return newId
        End If
    End Function

    ''' <summary>
    ''' Lists every phone list entry regardless of status, with owner name, firm and contact,
    ''' ordered by Zeitpunkt from oldest to newest.
    ''' </summary>
    <WebFunction("firmen", requestType:=WebFunction.RequestTypes.Get)>
    Public Shared Function GetTelefonEintraege(ds As XMLStructure.TORTERIODataSource) As DataTable
        Dim sql As String
        ' Contact email, phone and mobile fall back to the firm's values only when the contact
        ' value is NULL; an empty string is kept as it is.
        sql = "Select tel.AutoId, tel.Besitzer, ixu.Name as BesitzerName, tel.Status, tel.Zeitpunkt, tel.Anmerkung, firm.Firma, firm.AutoId as FirmaId, ansp.Ansprechperson, ansp.AutoID as AnspId, " &
                "ISNULL(ansp.Email, firm.Email) as Email, ISNULL(ansp.Telefon, firm.Tel) as Telefon, ISNULL(ansp.Mobil, firm.Handy) as Mobil from T_FIRMENVERWALTUNG_TELEFONLISTE as tel" & vbCrLf
        sql &= "LEFT JOIN T_FIRMENVERWALTUNG As firm On firm.AutoId = tel.FirmenID" & vbCrLf
        sql &= "LEFT JOIN T_FIRMENVERWALTUNG_ANSPRECHPARTNER As ansp On ansp.AutoId = tel.AnsprechpartnerID" & vbCrLf
        sql &= "LEFT JOIN ixUser AS ixu On tel.Besitzer = ixu.Id" & vbCrLf
        sql &= "order by tel.Zeitpunkt asc"
        Return ds.RunQuery(sql)
    End Function

    ''' <summary>
    ''' Returns the raw phone list row for one id, with all columns.
    ''' </summary>
    <WebFunction("firmen", requestType:=WebFunction.RequestTypes.Get)>
    Public Shared Function GetTelefonEintrag(ds As XMLStructure.TORTERIODataSource, entryid As Integer) As DataTable
        Dim sql As String
        sql = "select * from T_FIRMENVERWALTUNG_TELEFONLISTE where AutoId=@id" & vbCrLf
        Return ds.RunQuery(sql, ds.GetNewParameter("@id", entryid))
    End Function

    ''' <summary>
    ''' Saves the entry and, when zeiterneut is set, inserts a follow-up entry for the same owner,
    ''' firm and contact at that time. It returns True only if every save it performed succeeded.
    ''' </summary>
    <WebFunction("firmen", requestType:=WebFunction.RequestTypes.Post)>
    Public Shared Function SaveTelefonEintrag(ds As XMLStructure.TORTERIODataSource, user As RKVViewWebUser, telEintr As FirmenverwaltungTelefonEintrag) As Boolean
        Dim sucess As Boolean = UpdateInsertTelefonEintrag(ds, user.ID, telEintr.entryid, telEintr.status, telEintr.besitzerid, telEintr.zeitpunkt, telEintr.firmenid, telEintr.ansprechpartnerid, telEintr.anmerkung)
        ' The follow-up note is anmerkung when copyanmerkung is True and anmerkungfolge otherwise.
        If telEintr.zeiterneut IsNot Nothing Then
            Dim newanmerkung As String = telEintr.anmerkung
            If Not telEintr.copyanmerkung Then
                newanmerkung = telEintr.anmerkungfolge
            End If
            ' AutoId -1 forces an insert, and the new entry's Status is DocWordID, whose value is
            ' 10.
            Dim sucess2 As Boolean = UpdateInsertTelefonEintrag(ds, user.ID, -1, DocWordID, telEintr.besitzerid, telEintr.zeiterneut.Value, telEintr.firmenid, telEintr.ansprechpartnerid, newanmerkung)
            ' This is equivalent to sucess AndAlso sucess2; the second save still runs when the
            ' first one has failed.
            sucess = If(Not sucess, False, sucess2)
        End If
        Return sucess
    End Function

    ''' <summary>
    ''' Lists liegenschaften for the firm module as "Name (LIEGID)". Restricted users lose rows they
    ''' cannot read, and all other users get an extra "Alle Liegenschaften" row with liegid -2 at
    ''' the top.
    ''' </summary>
    <WebFunction("firmen", requestType:=WebFunction.RequestTypes.Get)>
    Public Shared Function GetLiegenschaftenForFirmenverwaltung(ds As XMLStructure.TORTERIODataSource, user As RKVViewWebUser, secProvider As ISecurityProvider) As DataTable
        Dim sql As String
        ' Concatenating with + in SQL yields NULL for the whole display text when
        ' wirtschaftskoerper is NULL.
        sql = "select wirtschaftskoerper +' (' + lieg.LIEGID + ')' as wirtschaftskoerper , lieg.liegid  " & vbCrLf
        sql = sql & " from t_liegenschaft lieg order by wirtschaftskoerper" & vbCrLf

        Dim dt = ds.RunQuery(sql)

        Dim sec = secProvider.GetInheritedSecPolicy(ProvidedName)

        'devise => Keine Einschränkung 
        If sec.GroupLevel > 100 Then

            Dim toremove As New ArrayList
            For Each dr As DataRow In dt.Rows
                Try
                    'Check auf lesezugriffsberechtigung
                    Dim secpol As ISecurityPolicy = secProvider.GetInheritedSecPolicyProjectDependend(ProvidedName, dr("liegid").ToString)
                    ' For users above group level 100, a "-2" row from the table is removed as
                    ' well, so they can never pick the all-liegenschaften entry; errors during the
                    ' check are swallowed and keep the row.
                    If Not secpol.AllowRead OrElse dr("liegid") = "-2" Then
                        toremove.Add(dr)
                    End If
                Catch ex As Exception
                End Try
            Next

            For Each dr As DataRow In toremove
                dt.Rows.Remove(dr)
            Next
        Else
            ' Users at level 100 or below get -2, the same key that the firm queries treat as
            ' valid for every liegenschaft.
            Dim dr As DataRow = dt.NewRow()
            dr("liegid") = -2
            dr("wirtschaftskoerper") = "Alle Liegenschaften"
            dt.Rows.InsertAt(dr, 0)
        End If


        Return dt
    End Function

    ''' <summary>
    ''' Writes a phone list row with owner, time, note, firm, contact and status, plus change
    ''' stamps. It returns the Boolean result of PerformUpdate or PerformInsert.
    ''' </summary>
    Public Shared Function UpdateInsertTelefonEintrag(ds As XMLStructure.TORTERIODataSource, userid As Integer, AutoId As Integer, status As Integer, besitzerid As Integer, zeitpunkt As Date, firmenid As Integer, ansprechpartnerid As Integer, anmerkung As String) As Boolean
        Dim im As New InsertUpateManager(ds, "T_FIRMENVERWALTUNG_TELEFONLISTE")
        Dim chdat As DateTime = DateTime.Now

        im.AddDataParameter("Besitzer", besitzerid)
        im.AddDataParameter("Zeitpunkt", zeitpunkt)
        im.AddDataParameter("Anmerkung", anmerkung)
        im.AddDataParameter("FirmenID", firmenid)
        im.AddDataParameter("AnsprechpartnerID", ansprechpartnerid)
        im.AddDataParameter("CHUID", userid)
        im.AddDataParameter("CHDAT", chdat)
        im.AddDataParameter("Status", status)

        ' Positive ids update, and anything else inserts; SaveTelefonEintrag passes -1 to force an
        ' insert.
        If AutoId > 0 Then
            im.AddWhereParameter("AutoId", AutoId)
            Return im.PerformUpdate()
        Else
            ' Creation stamps are written only on insert and use the same timestamp as CHDAT.
            im.AddDataParameter("CRUID", userid)
            im.AddDataParameter("CRDAT", chdat)
            Return im.PerformInsert()
        End If
    End Function

    ''' <summary>
    ''' Distinct, non-blank trade names in alphabetical order; values made only of spaces are
    ''' excluded by the rtrim check.
    ''' </summary>
    <WebFunction("firmen", requestType:=WebFunction.RequestTypes.Get)>
    Public Shared Function GetGewerke(ds As XMLStructure.TORTERIODataSource) As DataTable
        Dim sql As String
        sql = "select distinct gewerk from t_firmenverwaltung where rtrim(isnull(gewerk,'')) <> '' order by gewerk" & vbCrLf
        Return ds.RunQuery(sql)
    End Function

    ''' <summary>
    ''' Changes only the Status column of one entry and leaves the change stamps untouched.
    ''' </summary>
    <WebFunction("firmen", requestType:=WebFunction.RequestTypes.Post)>
    Public Shared Function UpdateTelefonStatus(ds As XMLStructure.TORTERIODataSource, entryid As Integer, status As Integer) As Boolean
        Dim im As New InsertUpateManager(ds, "T_FIRMENVERWALTUNG_TELEFONLISTE")
        im.AddDataParameter("Status", status)
        im.AddWhereParameter("AutoId", entryid)
        Return im.PerformUpdate()
    End Function


    ''' <summary>
    ''' Looks up a firm, or a firm contact, by exact trimmed names; empty arguments mean "must be
    ''' NULL" rather than "any".
    ''' </summary>
    Public Shared Function GetFirma(ds As XMLStructure.TORTERIODataSource, firma As String, gewerk As String, ansprechperson As String) As DataTable
        Dim sql As String
        ' The UNION ALL yields one row per firm with a NULL Ansprechperson plus one row per
        ' contact, so the same filter can match either kind.
        sql = "select * from (" & vbCrLf
        sql = sql & "select fir.Gewerk, fir.Firma,  null Ansprechperson, fir.AutoId FirmaID, null AnsprechID, geloescht from T_FIRMENVERWALTUNG fir" & vbCrLf
        sql = sql & "union all" & vbCrLf
        sql = sql & "select fir.Gewerk, fir.Firma,  ansp.Ansprechperson, fir.AutoId FirmaID, ansp.AutoID AnsprechID, geloescht from T_FIRMENVERWALTUNG fir" & vbCrLf
        sql = sql & "inner join T_FIRMENVERWALTUNG_ANSPRECHPARTNER ansp on fir.AutoId = ansp.FirmenID) as x" & vbCrLf
        ' With no trade given, isnull(@gewerk, x.Gewerk) reduces the test to x.Gewerk = x.Gewerk,
        ' which SQL treats as not true for NULL, so rows with a NULL Gewerk drop out. Rows whose
        ' geloescht is 1 are excluded, and NULL counts as 0.
        sql = sql & "where x.Gewerk = isnull(@gewerk,x.Gewerk) and isnull(geloescht,0) <> 1" & vbCrLf

        Dim qProperties As New List(Of Data.Common.DbParameter)
        ' An empty trade is sent as DBNull so that the isnull in the SQL falls back to the row's
        ' own value.
        qProperties.Add(ds.GetNewParameter("@gewerk", If(gewerk = String.Empty, DBNull.Value, gewerk)))

        ' An empty firm name requires Firma to be NULL, so searching for "" finds no firms that
        ' have a name.
        If firma <> String.Empty Then
            sql = sql & "and ltrim(rtrim(x.Firma)) = ltrim(rtrim(@firma))" & vbCrLf
            qProperties.Add(ds.GetNewParameter("@firma", firma))
        Else
            sql = sql & "and x.Firma is null" & vbCrLf
        End If
        ' An empty contact name keeps only the firm-level rows from the first half of the union.
        If ansprechperson <> String.Empty Then
            sql = sql & "and ltrim(rtrim(x.Ansprechperson)) = ltrim(rtrim(@ansp))" & vbCrLf
            qProperties.Add(ds.GetNewParameter("@ansp", ansprechperson))
        Else
            sql = sql & "and x.Ansprechperson is null" & vbCrLf
        End If

        Dim dt = ds.RunQuery(sql, qProperties.ToArray)

        ' With no trade given and several hits, the first row whose trade is DBNull or "" is
        ' returned alone in a cloned table; if none qualifies, all rows come back.
        If gewerk = String.Empty AndAlso dt?.Rows.Count > 1 Then
            For Each dr In dt.Rows
                If IsDBNull(dr("gewerk")) OrElse dr("gewerk").ToString = String.Empty Then
                    Dim dtresult = dt.Clone
                    dtresult.ImportRow(dr)
                    Return dtresult
                End If
            Next
        End If

        Return dt
    End Function


    ''' <summary>
    ''' Appends one output row per source row, storing the firm argument in pnr, the module name,
    ''' the fixed label in Beschreibung and the source's beschreibung value in Beschreibung2. Errors
    ''' are shown and swallowed so the caller continues.
    ''' </summary>
    Private Shared Sub AddRow(ByRef dtAusgabe As DataTable, Modulname As String, dt As DataTable, Beschreibung As String, tpnr As String)
        Try
            If dt IsNot Nothing Then
                If dt.Rows.Count > 0 Then
                    Dim drneu As DataRow

                    For Each dr As DataRow In dt.Rows
                        drneu = dtAusgabe.NewRow
                        ' Every source row must supply wirtschaftskoerper, objektbez and
                        ' Beschreibung columns; the helper queries below select '' for the first
                        ' two when they have no location.
                        drneu.Item("pnr") = tpnr
                        drneu.Item("Modulname") = Modulname
                        drneu.Item("Wirtschaftskoerper") = dr("wirtschaftskoerper").ToString
                        drneu.Item("Objektbez") = dr("objektbez").ToString
                        drneu.Item("Beschreibung") = Beschreibung
                        drneu.Item("Beschreibung2") = dr("Beschreibung").ToString
                        dtAusgabe.Rows.Add(drneu)
                    Next

                End If
            End If
        Catch ex As Exception
            LogHandler.ShowError(GetType(FMPerson), "Fehler beim Hinzufügen einer Zeile " + ex.Message, ex)
        End Try
    End Sub

    ''' <summary>
    ''' Collects the order numbers of main positions (IsPos = 0) whose Firma column equals the given
    ''' value, newest number first.
    ''' </summary>
    Private Shared Sub Auftrag(m_ds As TORTERIODataSource, firma As String, dtAusgabe As DataTable)
        Try

            Dim sql As String = ""
            sql = " select '' Wirtschaftskoerper, '' as objektbez, Auftragsnummer as beschreibung from ATV_Auftrag where IsPos = 0 " & vbCrLf
            sql = sql & "and Firma = @firma" & vbCrLf
            sql = sql & " order by Auftragsnummer desc"
            Dim dt As DataTable = m_ds.RunQuery(sql, m_ds.GetNewParameter("@firma", firma & ""))

            AddRow(dtAusgabe, "Auftragsmanagement", dt, "Auftragsnummer", firma)
        Catch ex As Exception
            LogHandler.ShowError(GetType(FMPerson), "Fehler beim Auslesen der Abfalldaten " + ex.Message, ex)
        End Try
    End Sub
    ''' <summary>
    ''' Collects the names of every contact of the firm, active or not, in alphabetical order.
    ''' </summary>
    Private Shared Sub Ansprechpartner(m_ds As TORTERIODataSource, firma As String, dtAusgabe As DataTable)
        Try

            Dim sql As String = ""
            sql = "select '' Wirtschaftskoerper, '' as objektbez, Ansprechperson as beschreibung from T_FIRMENVERWALTUNG_ANSPRECHPARTNER  " & vbCrLf
            sql = sql & " where FirmenID = @firma" & vbCrLf
            sql = sql & " order by Ansprechperson"
            Dim dt As DataTable = m_ds.RunQuery(sql, m_ds.GetNewParameter("@firma", firma & ""))

            AddRow(dtAusgabe, "Ansprechperson", dt, "Ansprechperson", firma)
        Catch ex As Exception
            LogHandler.ShowError(GetType(FMPerson), "Fehler beim Auslesen der Abfalldaten " + ex.Message, ex)
        End Try
    End Sub
    ''' <summary>
    ''' Collects defect texts from building documentation that reference the firm.
    ''' </summary>
    Private Shared Sub BaudokuMangel(m_ds As TORTERIODataSource, firma As String, dtAusgabe As DataTable)
        Try

            Dim sql As String = ""
            sql = "select '' Wirtschaftskoerper, '' as objektbez, MANGEL_TEXT as beschreibung from T_FM_BAUDOKU_MANGEL " & vbCrLf
            sql = sql & " where FIRMA = @firma" & vbCrLf
            sql = sql & " order by MANGEL_TEXT "
            Dim dt As DataTable = m_ds.RunQuery(sql, m_ds.GetNewParameter("@firma", firma & ""))

            AddRow(dtAusgabe, "Baudoku_Mangel", dt, "MangelText", firma)
        Catch ex As Exception
            LogHandler.ShowError(GetType(FMPerson), "Fehler beim Auslesen der Abfalldaten " + ex.Message, ex)
        End Try
    End Sub

    ''' <summary>
    ''' Collects invoice numbers that reference the firm.
    ''' </summary>
    Private Shared Sub Rechnungen(m_ds As TORTERIODataSource, firma As String, dtAusgabe As DataTable)
        Try

            Dim sql As String = ""
            sql = "select '' Wirtschaftskoerper, '' as objektbez, RechnungsNr as beschreibung from T_RV_RECHNUNGEN " & vbCrLf
            sql = sql & " where FirmenID = @firma" & vbCrLf
            sql = sql & " order by RechnungsNr  "

            Dim dt As DataTable = m_ds.RunQuery(sql, m_ds.GetNewParameter("@firma", firma & ""))

            AddRow(dtAusgabe, "Rechnungen", dt, "RechnungsNr", firma)
        Catch ex As Exception
            LogHandler.ShowError(GetType(FMPerson), "Fehler beim Auslesen der Abfalldaten " + ex.Message, ex)
        End Try
    End Sub
    ''' <summary>
    ''' Collects project ids the firm is assigned to.
    ''' </summary>
    Private Shared Sub Projektmanagement(m_ds As TORTERIODataSource, firma As String, dtAusgabe As DataTable)
        Try

            Dim sql As String = ""
            sql = "select '' Wirtschaftskoerper, '' as objektbez, ProjektID as beschreibung from T_BAUP_FIRMENZUW " & vbCrLf
            sql = sql & " where FirmenID = @firma" & vbCrLf
            sql = sql & " order by ProjektID"
            Dim dt As DataTable = m_ds.RunQuery(sql, m_ds.GetNewParameter("@firma", firma & ""))

            AddRow(dtAusgabe, "Projektmanagement", dt, "ProjektID", firma)
        Catch ex As Exception
            LogHandler.ShowError(GetType(FMPerson), "Fehler beim Auslesen der Abfalldaten " + ex.Message, ex)
        End Try
    End Sub
    ''' <summary>
    ''' Collects the extra liegenschaften linked to the firm, the same links the list queries use
    ''' for their liegenschaft filter.
    ''' </summary>
    Private Shared Sub ZusLiegenschaften(m_ds As TORTERIODataSource, firma As String, dtAusgabe As DataTable)
        Try

            Dim sql As String = ""
            sql = "select '' Wirtschaftskoerper, '' as objektbez, LiegID as beschreibung from T_FIRMENVERWALTUNG_ZusLieg " & vbCrLf
            sql = sql & " where FirmenID = @firma" & vbCrLf
            sql = sql & " order by LiegID"
            Dim dt As DataTable = m_ds.RunQuery(sql, m_ds.GetNewParameter("@firma", firma & ""))

            AddRow(dtAusgabe, "ZusatzLiegenschaften", dt, "LiegID", firma)
        Catch ex As Exception
            LogHandler.ShowError(GetType(FMPerson), "Fehler beim Auslesen der Abfalldaten " + ex.Message, ex)
        End Try
    End Sub
    ''' <summary>
    ''' Collects cleaning areas that list the firm in their extra data; distinct removes repeats
    ''' caused by the joins.
    ''' </summary>
    Private Shared Sub Reinigung(m_ds As TORTERIODataSource, firma As String, dtAusgabe As DataTable)
        Try

            Dim sql As String = ""
            sql = "select distinct lieg.Wirtschaftskoerper, obj.BEZ as objektbez, REINBER_BEZ as beschreibung from T_REINBER rein " & vbCrLf
            sql = sql & " left join  T_REINBER_ZUSATZ zus on rein.REINBER_ID = zus.REINBER_ID" & vbCrLf
            ' The first six characters of LIEG_ID identify the liegenschaft.
            sql = sql & " left join T_LIEGENSCHAFT lieg on lieg.LIEGID = left(rein.LIEG_ID,6)" & vbCrLf
            ' Characters 8 to 10 of LIEG_ID give the object id; for a value shaped "AAAAAA-BBB",
            ' LEFT gives "AAAAAA" and SUBSTRING(…,8,3) gives "BBB".
            sql = sql & " left join T_OBJEKT obj on obj.LIEGID = lieg.LIEGID and obj.OBJID = SUBSTRING(rein.LIEG_ID,8,3) " & vbCrLf
            sql = sql & " where zus.FIRMA_ID = @firma" & vbCrLf
            sql = sql & " order by Wirtschaftskoerper, BEZ, REINBER_BEZ"
            Dim dt As DataTable = m_ds.RunQuery(sql, m_ds.GetNewParameter("@firma", firma & ""))

            AddRow(dtAusgabe, "Reinigung", dt, "Reinigungsbereich", firma)
        Catch ex As Exception
            LogHandler.ShowError(GetType(FMPerson), "Fehler beim Auslesen der Abfalldaten " + ex.Message, ex)
        End Try
    End Sub
    ''' <summary>
    ''' Collects document ids linked to the firm, with location resolved from RKV_ID.
    ''' </summary>
    Private Shared Sub Dokumente(m_ds As TORTERIODataSource, firma As String, dtAusgabe As DataTable)
        Try

            Dim sql As String = ""
            sql = "select lieg.Wirtschaftskoerper, obj.BEZ as objektbez, DocID as beschreibung  from T_DOC_EXT  " & vbCrLf
            ' Here the liegenschaft sits at characters 4 to 9 of RKV_ID and the object id at
            ' characters 11 to 13, which differs from the layout used in Reinigung.
            sql = sql & "left join t_liegenschaft lieg on lieg.LIEGID = substring(RKV_ID,4,6)" & vbCrLf
            sql = sql & "left join T_OBJEKT obj on obj.LIEGID = lieg.LIEGID and obj.OBJID = substring(RKV_ID,11,3) " & vbCrLf
            sql = sql & " where FirmenID = @firma" & vbCrLf
            sql = sql & " order by DocID"
            Dim dt As DataTable = m_ds.RunQuery(sql, m_ds.GetNewParameter("@firma", firma & ""))

            AddRow(dtAusgabe, "Dokument", dt, "DokumentID", firma)
        Catch ex As Exception
            LogHandler.ShowError(GetType(FMPerson), "Fehler beim Auslesen der Abfalldaten " + ex.Message, ex)
        End Try
    End Sub
    ''' <summary>
    ''' Collects tenant ids that reference the firm.
    ''' </summary>
    Private Shared Sub Mieter(m_ds As TORTERIODataSource, firma As String, dtAusgabe As DataTable)
        Try

            Dim sql As String = ""
            sql = "select '' Wirtschaftskoerper, '' as objektbez, MIETER_ID as beschreibung from T_MIET_MIETER " & vbCrLf
            sql = sql & " where FirmenID = @firma" & vbCrLf
            sql = sql & " order by MIETER_ID"
            Dim dt As DataTable = m_ds.RunQuery(sql, m_ds.GetNewParameter("@firma", firma & ""))

            AddRow(dtAusgabe, "ZusatzLiegenschaften", dt, "LiegID", firma)
        Catch ex As Exception
            LogHandler.ShowError(GetType(FMPerson), "Fehler beim Auslesen der Abfalldaten " + ex.Message, ex)
        End Try
    End Sub
    ''' <summary>
    ''' Collects contract documents in which the firm is the contractor, with location taken from
    ''' rkvid in the same layout as Reinigung.
    ''' </summary>
    Private Shared Sub VertragAuftragnehmer(m_ds As TORTERIODataSource, firma As String, dtAusgabe As DataTable)
        Try

            Dim sql As String = ""
            sql = "select lieg.Wirtschaftskoerper, obj.BEZ as objektbez, doc.AutoID as beschreibung from T_PM_DOC doc " & vbCrLf
            sql = sql & " left join T_LIEGENSCHAFT lieg on lieg.LIEGID = LEFT(doc.rkvid,6)" & vbCrLf
            sql = sql & " left join T_OBJEKT obj on obj.LIEGID = lieg.LIEGID and obj.OBJID = SUBSTRING(doc.rkvid,8,3)" & vbCrLf
            sql = sql & " where doc.AuftragnehmerID = @firma" & vbCrLf
            sql = sql & " order by Wirtschaftskoerper, BEZ, doc.AutoID"
            Dim dt As DataTable = m_ds.RunQuery(sql, m_ds.GetNewParameter("@firma", firma & ""))

            AddRow(dtAusgabe, "Vertrag_Auftragnehmer", dt, "VertragsID", firma)
        Catch ex As Exception
            LogHandler.ShowError(GetType(FMPerson), "Fehler beim Auslesen der Abfalldaten " + ex.Message, ex)
        End Try
    End Sub
    ''' <summary>
    ''' Same as VertragAuftragnehmer, but for contracts in which the firm is the client.
    ''' </summary>
    Private Shared Sub VertragAuftraggeber(m_ds As TORTERIODataSource, firma As String, dtAusgabe As DataTable)
        Try

            Dim sql As String = ""
            sql = "select lieg.Wirtschaftskoerper, obj.BEZ as objektbez, doc.AutoID as beschreibung from T_PM_DOC doc " & vbCrLf
            sql = sql & " left join T_LIEGENSCHAFT lieg on lieg.LIEGID = LEFT(doc.rkvid,6)" & vbCrLf
            sql = sql & " left join T_OBJEKT obj on obj.LIEGID = lieg.LIEGID and obj.OBJID = SUBSTRING(doc.rkvid,8,3)" & vbCrLf
            sql = sql & " where doc.AuftraggeberID = @firma" & vbCrLf
            sql = sql & " order by Wirtschaftskoerper, BEZ, doc.AutoID"
            Dim dt As DataTable = m_ds.RunQuery(sql, m_ds.GetNewParameter("@firma", firma & ""))

            AddRow(dtAusgabe, "Vertrag_Auftraggeber", dt, "VertragsID", firma)
        Catch ex As Exception
            LogHandler.ShowError(GetType(FMPerson), "Fehler beim Auslesen der Abfalldaten " + ex.Message, ex)
        End Try
    End Sub

    ''' <summary>
    ''' Collects maintenance instance names from the TORTERIO_dox schema that reference the firm.
    ''' </summary>
    Private Shared Sub Wartungsinstanzen(m_ds As TORTERIODataSource, firma As String, dtAusgabe As DataTable)
        Try

            Dim sql As String = ""
            sql = "select '' Wirtschaftskoerper, '' as objektbez, [NAME] as beschreibung from TORTERIO_dox.MT_INSLIST_ALLSTATES " & vbCrLf
            sql = sql & " where FirmenID =@firma" & vbCrLf
            sql = sql & " order by [NAME]"
            Dim dt As DataTable = m_ds.RunQuery(sql, m_ds.GetNewParameter("@firma", firma & ""))

            AddRow(dtAusgabe, "Wartungsinstanzen", dt, "Name", firma)
        Catch ex As Exception
            LogHandler.ShowError(GetType(FMPerson), "Fehler beim Auslesen der Abfalldaten " + ex.Message, ex)
        End Try
    End Sub

    ''' <summary>
    ''' Collects maintenance definition names from the TORTERIO_dox schema that reference the firm.
    ''' </summary>
    Private Shared Sub Wartungsdefinitionen(m_ds As TORTERIODataSource, firma As String, dtAusgabe As DataTable)
        Try

            Dim sql As String = ""
            sql = "select '' Wirtschaftskoerper, '' as objektbez, PIDX_NAME as beschreibung from TORTERIO_dox.MT_LIST_ROOT_DETAIL " & vbCrLf
            sql = sql & " where FirmenID =@firma" & vbCrLf
            sql = sql & " order by PIDX_NAME"
            Dim dt As DataTable = m_ds.RunQuery(sql, m_ds.GetNewParameter("@firma", firma & ""))

            AddRow(dtAusgabe, "Wartungsdefinitionen", dt, "Name", firma)
        Catch ex As Exception
            LogHandler.ShowError(GetType(FMPerson), "Fehler beim Auslesen der Abfalldaten " + ex.Message, ex)
        End Try
    End Sub
    ''' <summary>
    ''' Collects key numbers assigned to the firm.
    ''' </summary>
    Private Shared Sub Schluessel(m_ds As TORTERIODataSource, firma As String, dtAusgabe As DataTable)
        Try

            Dim sql As String = ""
            sql = "select '' Wirtschaftskoerper, '' as objektbez,SCHLUESSEL_NR as beschreibung from T_SCHLM_ZUWEISUNG_PERSONAL " & vbCrLf
            sql = sql & " where firmenid =@firma" & vbCrLf
            sql = sql & " order by SCHLUESSEL_NR"
            Dim dt As DataTable = m_ds.RunQuery(sql, m_ds.GetNewParameter("@firma", firma & ""))

            AddRow(dtAusgabe, "Schlüsselzuweisung", dt, "SchlüsselNR", firma)
        Catch ex As Exception
            LogHandler.ShowError(GetType(FMPerson), "Fehler beim Auslesen der Abfalldaten " + ex.Message, ex)
        End Try
    End Sub


    ''' <summary>
    ''' Gathers every record in other modules that references a firm into one table, one row per
    ''' reference, grouped by module in call order. The same firma value, normally the firm id as
    ''' text, is used as the parameter in every query.
    ''' </summary>
    Public Shared Function GetZuweisungenFirma(ds As XMLStructure.TORTERIODataSource, firma As String) As DataTable
        Dim dtAusgabe As New DataTable
        dtAusgabe.Columns.Add("pnr")
        ' The Ident column is created but never filled by AddRow, so it stays DBNull in every row.
        dtAusgabe.Columns.Add("Ident")
        dtAusgabe.Columns.Add("Modulname")
        dtAusgabe.Columns.Add("Wirtschaftskoerper")
        dtAusgabe.Columns.Add("Objektbez")
        dtAusgabe.Columns.Add("Beschreibung")
        dtAusgabe.Columns.Add("Beschreibung2")

        ' Each helper catches its own errors, so a failing module only leaves out its own rows and
        ' the rest still run.
        Auftrag(ds, firma, dtAusgabe)
        Ansprechpartner(ds, firma, dtAusgabe)
        BaudokuMangel(ds, firma, dtAusgabe)
        Rechnungen(ds, firma, dtAusgabe)
        Projektmanagement(ds, firma, dtAusgabe)
        ZusLiegenschaften(ds, firma, dtAusgabe)
        Reinigung(ds, firma, dtAusgabe)
        Dokumente(ds, firma, dtAusgabe)
        Mieter(ds, firma, dtAusgabe)
        VertragAuftragnehmer(ds, firma, dtAusgabe)
        VertragAuftraggeber(ds, firma, dtAusgabe)

        Wartungsinstanzen(ds, firma, dtAusgabe)
        Wartungsdefinitionen(ds, firma, dtAusgabe)
        Schluessel(ds, firma, dtAusgabe)

        Return dtAusgabe
    End Function

    ''' <summary>
    ''' Returns the first firm whose Firma equals the given text exactly, deleted firms included, or
    ''' Nothing; with several matches, the row chosen depends on the database's return order.
    ''' </summary>
    Public Shared Function xxSelectFirma__nicht_benutzen__fuer_imports(ds As XMLStructure.TORTERIODataSource, Firmenname As String) As DataRow
        Dim sqlSelect As String
        sqlSelect = "Select * FROM T_FIRMENVERWALTUNG WHERE firma=@Firmenname"
        Dim dt As DataTable = ds.RunQuery(sqlSelect, ds.GetNewParameter("@Firmenname", Firmenname))

        If dt IsNot Nothing AndAlso dt.Rows.Count > 0 Then
            Return dt.Rows(0)
        End If
        Return Nothing
    End Function

    ' Sucht anhand Firmenname und LiegID, Firmenname ist nicht unique! darum hier so
    Public Shared Function xxSelectFirma__nicht_benutzen__fuer_imports(ds As XMLStructure.TORTERIODataSource, Firmenname As String, LiegID As String) As DataRow
        Try
            Dim sqlSelect As String
            ' Adding LiegID narrows the match; both values are compared exactly, without trimming.
            sqlSelect = "Select * FROM T_FIRMENVERWALTUNG" & vbCrLf
            sqlSelect = sqlSelect & " WHERE firma=@Firmenname" & vbCrLf
            sqlSelect = sqlSelect & "and liegid=@LiegID" & vbCrLf
            ' The & "" turns Nothing arguments into empty strings, so a missing LiegID matches
            ' only rows whose liegid is an empty string.
            Dim dt As DataTable = ds.RunQuery(sqlSelect, ds.GetNewParameter("@Firmenname", Firmenname & ""), ds.GetNewParameter("@LiegID", LiegID & ""))
            If dt IsNot Nothing AndAlso dt.Rows.Count > 0 Then
                Return dt.Rows(0)
            End If
            Return Nothing
        Catch ex As Exception
            LogHandler.ShowError(GetType(FMFirmen), "Fehler beim Auslesen der Daten " & vbCrLf & ex.Message, ex)
            Return Nothing
        End Try

    End Function

    ''' <summary>
    ''' True if any firm, deleted or not, has exactly this name; errors are shown and return False,
    ''' which is the same as "not found".
    ''' </summary>
    Public Shared Function xxFirmaVorhanden__nicht_benutzen__fuer_imports(ds As XMLStructure.TORTERIODataSource, Firmenname As String) As Boolean
        Dim sql As String
        Dim dt As DataTable
        Try

            sql = "Select AutoId from t_firmenverwaltung where firma =@Firmenname"
            dt = ds.RunQuery(sql, ds.GetNewParameter("@Firmenname", Firmenname & ""))
            If dt.Rows.Count = 0 Then
                Return False
            Else
                Return True
            End If
        Catch ex As Exception
            LogHandler.ShowError(GetType(FMFirmen), "Fehler beim Auslesen der vorhandenen Firma " & ex.Message, ex)
            Return False
        End Try
    End Function


    ''' <summary>
    ''' Keeps a person record in T_FMS_Person in step with a firm or contact, matched by DZWK =
    ''' FirmenIDAnsprechID and PersType. If none exists, it creates one with a new pnr plus extended
    ''' contact data; otherwise it updates the name and address and inserts or updates the extended
    ''' data. Errors are shown and swallowed.
    ''' </summary>
    Public Shared Sub InsertUpdatePersdatenFromFirma(ds As XMLStructure.TORTERIODataSource, Ident As String, IdentNeu As String, PersType As Integer,
                                                     Email As String, Fax As String, Klappe As String, Handy As String, PLZ As String, Str As String,
                                                     Ort As String, Firmenname As String, kzb As String, FirmenIDAnsprechID As Integer)
        Try
            Dim strSql As String
            Dim dt As DataTable
            Dim iRows As Integer
            Dim strRowcnt As String = ""
            Dim ssql As String = ""
            Dim sql As String = ""
            Dim strpnr As String = ""
            Dim PersonenNamensName As String = ""
            ' Only the two known person types get a vnam and an ident; any other PersType leaves
            ' vnam empty and writes no ident.
            If PersType = PersTypIDFirma Then
                PersonenNamensName = "Firma"
            ElseIf PersType = PersTypIDAnsprechperson Then
                PersonenNamensName = "FirmaAnsprechpartner"
            End If
            ' Counts existing mirror records for this firm or contact id and type; DZWK holds the
            ' id as text.
            strSql = "select  count(pnr) as cntpnr from T_FMS_Person where DZWK='" & FirmenIDAnsprechID & "' and  PersType ='" & PersType & "'"

            strRowcnt = ds.GetFirstRow(strSql)("cntpnr")
            ' The count arrives as text and is compared numerically, so "0" takes the create
            ' branch and any positive count takes the update branch.
            If strRowcnt = 0 Then

                ' neue Person anlegen
                strpnr = FMPerson.GetNextPNR(ds, 8)

                ' The new record takes its pnr from FMPerson.GetNextPNR and fills the remaining
                ' required person columns with fixed defaults or empty strings.
                Dim im As New InsertUpateManager(ds, "T_FMS_Person")

                im.AddDataParameter("pnr", strpnr)
                im.AddDataParameter("dvernr", "1")

                ' A contact's ident includes its firm name so it can be told apart from people of
                ' other firms with the same name.
                If PersType = PersTypIDFirma Then
                    im.AddDataParameter("ident", Ident)
                ElseIf PersType = PersTypIDAnsprechperson Then
                    im.AddDataParameter("ident", Ident & " (Firma:  " & Firmenname & ")")
                End If
                im.AddDataParameter("fnam", Ident)
                im.AddDataParameter("vnam", PersonenNamensName)

                im.AddDataParameter("perstype", PersType)
                ' Storing the firm or contact id in DZWK is what the count query above and
                ' SelectFirmaByPNR later match against.
                im.AddDataParameter("DZWK", FirmenIDAnsprechID)

                im.AddDataParameter("plz", PLZ)
                im.AddDataParameter("str", Str)
                im.AddDataParameter("ort", Ort)

                im.AddDataParameter("dstnr", String.Empty)
                im.AddDataParameter("DSTNRK", String.Empty)
                im.AddDataParameter("DSTNRZ", String.Empty)
                im.AddDataParameter("DSTNRZK", String.Empty)
                ' The tenant is taken from the current user of the global PlugInManager; a Nothing
                ' MandantId is stored as DBNull.
                im.AddDataParameter("MANDANT_ID", If(PlugInManager.Instance.SecurityProvider.CurrentUser.MandantId Is Nothing, DBNull.Value, PlugInManager.Instance.SecurityProvider.CurrentUser.MandantId))

                im.AddDataParameter("ATITK", String.Empty)
                im.AddDataParameter("ATITL", String.Empty)
                im.AddDataParameter("GEBDAT", "01.01.2000")
                im.AddDataParameter("BEXAUSM", 100)
                im.AddDataParameter("BEXARTK", String.Empty)
                im.AddDataParameter("ABWVON", String.Empty)
                im.AddDataParameter("ABWBIS", String.Empty)
                im.AddDataParameter("EINDAT", String.Empty)
                im.AddDataParameter("AUSDAT", String.Empty)
                im.AddDataParameter("PENSDT", String.Empty)

                im.PerformInsert()
                ' The extended contact row is inserted even when every value is empty, which the
                ' update branch below does not do.
                InsertUpdateTelvzMitarbeiterErw(ds, "I", strpnr, Email, Fax, Klappe, Handy)

            ElseIf (strRowcnt > 0) Then
                ' With several matches, GetFirstRow picks the first record and only that one is
                ' updated.
                strSql = "select  convert(nvarchar(max),pnr) as pnr from t_fms_person where DZWK='" & FirmenIDAnsprechID & "' And PersType ='" & PersType & "'"
                dt = Nothing
                strpnr = ds.GetFirstRow(strSql)("pnr")
                ' personendaten updaten
                sql = "update t_fms_person "


                ' Updates use IdentNeu, so a renamed firm or contact carries its new name into the
                ' person record while the DZWK link stays the same.
                Dim im As New InsertUpateManager(ds, "T_FMS_Person")
                If PersType = PersTypIDFirma Then
                    im.AddDataParameter("ident", IdentNeu)
                ElseIf PersType = PersTypIDAnsprechperson Then
                    im.AddDataParameter("ident", IdentNeu & " (Firma: " & Firmenname & ")")
                End If

                im.AddDataParameter("fnam", IdentNeu)
                im.AddDataParameter("plz", PLZ)
                im.AddDataParameter("str", Str)
                im.AddDataParameter("ort", Ort)
                im.AddWhereParameter("pnr", strpnr)
                im.PerformUpdate()

                ' In erweiterte Daten gucken ob Mailadresse, Fax oder etc hinzugefügt werden muss
                strSql = " select  count(*) as rowcnt from T_telvz_vwMitarbeiterErw where id='" & strpnr & "'"
                ' Looks up whether an extended row with id = pnr exists to choose between update
                ' and insert.
                iRows = ds.GetFirstRow(strSql)("rowcnt")
                If iRows > 0 Then
                    InsertUpdateTelvzMitarbeiterErw(ds, "U", strpnr, Email, Fax, Klappe, Handy)
                Else
                    ' A missing extended row is created only if at least one of email, fax,
                    ' extension or mobile is non-empty.
                    If Email <> String.Empty Or Fax <> String.Empty Or Klappe <> String.Empty Or Handy <> String.Empty Then
                        InsertUpdateTelvzMitarbeiterErw(ds, "I", strpnr, Email, Fax, Klappe, Handy)
                    End If
                End If
            End If

        Catch ex As Exception
            LogHandler.ShowError(GetType(FMFirmen), "Fehler beim Einfügen/Speichern der Firmendaten ins Personalmanagement " & vbCrLf & ex.Message, ex)
        End Try
    End Sub

    ''' <summary>
    ''' Writes email, fax, extension and mobile for one person id into T_telvz_vwMitarbeiterErw. "I"
    ''' inserts with id set as data, "U" updates the row with that id, and any other value does
    ''' nothing.
    ''' </summary>
    Public Shared Sub InsertUpdateTelvzMitarbeiterErw(ds As XMLStructure.TORTERIODataSource, InsertOrUpdate As String, PNR As String, Email As String, Fax As String, Klappe As String, Handy As String)
        Try

            Dim im As New InsertUpateManager(ds, "T_telvz_vwMitarbeiterErw")

            im.AddDataParameter("email", Email)
            im.AddDataParameter("fax", Fax)
            im.AddDataParameter("Klappe", Klappe)
            im.AddDataParameter("handy", Handy)
            im.AddDataParameter("abteilungsid", "")

            ' abteilungsid is always written as "", on update as well as insert.
            If InsertOrUpdate = "I" Then
                im.AddDataParameter("id", PNR)
                im.PerformInsert()
            ElseIf InsertOrUpdate = "U" Then
                im.AddWhereParameter("id", PNR)
                im.PerformUpdate()
            End If


        Catch ex As Exception
            LogHandler.ShowError(GetType(FMFirmen), "Fehler beim Speichern in die Tabelle(T_telvz_vwMitarbeiterErw) " & vbCrLf & ex.Message, ex)
        End Try
    End Sub

    ''' <summary>
    ''' Loads firm columns for the data universe. Each alias follows the pattern
    ''' fir_&lt;type&gt;_&lt;column&gt;, such as fir_txt_Firma or fir_num_AutoId, so consumers can
    ''' read the type from the name. An empty id string loads all firms, and errors are shown and
    ''' give Nothing.
    ''' </summary>
    Public Shared Function GetFirmaUniverseData(ds As XMLStructure.TORTERIODataSource, firmenIds As String) As DataTable
        Try
            Dim pList As New List(Of System.Data.Common.DbParameter)
            ' The batch first copies @rids into the local @ids, and the split in the filter then
            ' reads @ids.
            Dim sql As String =
                "
										declare @ids nvarchar(max)
										select @ids = @rids
											
										select 
											fir.[Adresse] as [fir_txt_Adresse], 
											fir.[AktiveBeziehung] as [fir_wahr_AktiveBeziehung], 
											fir.[AnkoNr] as [fir_txt_AnkoNr], 
											--fir.[Ansp1] as [fir_txt_Ansp1], 
											--fir.[Ansp2] as [fir_txt_Ansp2], 
											fir.[AraNr] as [fir_txt_AraNr], 
											fir.[AutoId] as [fir_num_AutoId], 
											fir.[Bemerkung] as [fir_txt_Bemerkung], 
											fir.[Betreuer] as [fir_txt_Betreuer], 
											fir.[CHDAT] as [fir_dat_CHDAT], 
											fir.[CHUID] as [fir_num_CHUID], 
											fir.[Email] as [fir_txt_Email], 
											fir.[Email1] as [fir_txt_Email1], 
											fir.[Email2] as [fir_txt_Email2], 
											fir.[Fax] as [fir_txt_Fax], 
											fir.[Fax1] as [fir_txt_Fax1], 
											fir.[Fax2] as [fir_txt_Fax2], 
											fir.[Firma] as [fir_txt_Firma], 
											fir.[Firmenbuchnr] as [fir_txt_Firmenbuchnr], 
											fir.[FirmenUID] as [fir_txt_FirmenUID], 
											fir.[Funktion1] as [fir_txt_Funktion1], 
											fir.[Funktion2] as [fir_txt_Funktion2], 
											fir.[geloescht] as [fir_wahr_geloescht], 
											fir.[Gewerk] as [fir_txt_Gewerk], 
											fir.[Handy] as [fir_txt_Handy], 
											fir.[Handy1] as [fir_txt_Handy1], 
											fir.[Handy2] as [fir_txt_Handy2], 
											fir.[Homepage] as [fir_txt_Homepage], 
											fir.[Kommentar] as [fir_txt_Kommentar], 
											fir.[Kundennr] as [fir_txt_Kundennr], 
											fir.[LiegID] as [fir_txt_LiegID], 
											fir.[Ort] as [fir_txt_Ort], 
											fir.[PLZ] as [fir_txt_PLZ], 
											fir.[Projekt] as [fir_wahr_Projekt], 
											fir.[Tel] as [fir_txt_Tel], 
											fir.[Tel1] as [fir_txt_Tel1], 
											fir.[Tel2] as [fir_txt_Tel2], 
											fir.[tel2Firma] as [fir_txt_tel2Firma], 
											fir.[UIDNummer] as [fir_txt_UIDNummer], 
											fir.[Zahlungsbedingungen] as [fir_txt_Zahlungsbedingungen]

										from t_firmenverwaltung fir

										where 1 = 1"
            ' With no ids, the filter is left out and every firm is returned, including deleted
            ' ones.
            If firmenIds <> String.Empty Then
                sql &= " and fir.AutoID in (select PNR from dbo.spSplitString(@ids,',') ) " & vbCrLf
            End If
            ' @rids is added in every case, because the DECLARE/SELECT at the top of the batch
            ' always references it.
            pList.Add(ds.GetNewParameter("@rids", firmenIds))
            Dim dt = ds.RunQuery(sql, pList.ToArray)
            Return dt
        Catch ex As Exception
            LogHandler.ShowError(GetType(FMFirmen), "Fehler beim Auslesen der Firmen", ex)
            Return Nothing
        End Try
    End Function

    ''' <summary>
    ''' Loads contacts and mailboxes with fia_ aliases for the data universe, inactive ones
    ''' included. FirmenID is aliased as text (fia_txt_FirmenID), and GetFirmaUniverse matches on
    ''' that text.
    ''' </summary>
    Public Shared Function GetFirmaAsprechUniverseData(ds As XMLStructure.TORTERIODataSource, firmenIds As String) As DataTable
        Try
            Dim pList As New List(Of System.Data.Common.DbParameter)
            Dim sql As String =
                "
										declare @ids nvarchar(max)
										select @ids = @rids
											
										select 
											fia.[AnkoNr] as [fia_txt_AnkoNr], 
											fia.[Anmerkung] as [fia_txt_Anmerkung], 
											fia.[Ansprechperson] as [fia_txt_Ansprechperson], 
											fia.[AnsprechTyp] as [fia_num_AnsprechTyp], 
											fia.[AraNr] as [fia_txt_AraNr], 
											fia.[AutoID] as [fia_num_AutoID], 
											fia.[Email] as [fia_txt_Email], 
											fia.[Fax] as [fia_txt_Fax], 
											fia.[Firmenbuch] as [fia_txt_Firmenbuch], 
											fia.[FirmenID] as [fia_txt_FirmenID], 
											fia.[Funktion] as [fia_txt_Funktion], 
											fia.[inaktiv] as [fia_wahr_inaktiv], 
											fia.[KennzMailversand] as [fia_num_KennzMailversand], 
											fia.[Mobil] as [fia_txt_Mobil], 
											fia.[Telefon] as [fia_txt_Telefon]

											from T_FIRMENVERWALTUNG_ANSPRECHPARTNER fia
											
											where 1 = 1"
            If firmenIds <> String.Empty Then
                sql &= " and fia.FirmenID in (select PNR from dbo.spSplitString(@ids,',') ) " & vbCrLf
            End If
            pList.Add(ds.GetNewParameter("@rids", firmenIds))
            ' Rows are sorted by firm id, so all contacts of one firm arrive together, as the
            ' grouping in GetFirmaUniverse requires.
            sql &= " order by fia.[FirmenID]" & vbCrLf

            Dim dt = ds.RunQuery(sql, pList.ToArray)
            Return dt
        Catch ex As Exception
            LogHandler.ShowError(GetType(FMFirmen), "Fehler beim Auslesen der Firmen-Ansperchpersonen", ex)
            Return Nothing
        End Try
    End Function

    ''' <summary>
    ''' Builds DataSet "FIRMA" with tables Firmen, Dokumente and Ansprechpersonen, and attaches each
    ''' firm's document rows and contact rows to the firm row as DataRow arrays. Child tables are
    ''' added only when they have rows, and with no firms the DataSet is empty.
    ''' </summary>
    Public Shared Function GetFirmaUniverse(ds As XMLStructure.TORTERIODataSource, firmenIds As String) As DataSet
        Dim ds_result As New DataSet("FIRMA")

        Dim dtFirma As DataTable = GetFirmaUniverseData(ds, firmenIds)

        If dtFirma IsNot Nothing AndAlso dtFirma.Rows.Count > 0 Then
            Dim FirmenDict As New Dictionary(Of Int32, DataRow)
            ' These columns hold arrays of related rows; firms without documents or contacts keep
            ' DBNull there.
            Dim newcol = dtFirma.Columns.Add("fir_tab_Dokumente", GetType(DataRow()))
            Dim newcol2 = dtFirma.Columns.Add("fir_tab_Ansprechpersonen", GetType(DataRow()))
            dtFirma.TableName = "Firmen"
            ds_result.Tables.Add(dtFirma)
            ' Maps firm id to firm row, so child groups can be placed without searching the table.
            For Each drFirma In dtFirma.Rows
                If Not FirmenDict.ContainsKey(drFirma("fir_num_AutoId")) Then
                    FirmenDict.Add(drFirma("fir_num_AutoId"), drFirma)
                End If
            Next

            'Dokumente
            Dim firmenIDsSQL = ""
            ' Document RKV ids have the form "FirmenDok-<id>", so "3,8" becomes
            ' "FirmenDok-3,FirmenDok-8"; an empty list is passed on as "".
            If firmenIds <> String.Empty Then
                firmenIDsSQL = "FirmenDok-" & firmenIds.Replace(",", ",FirmenDok-")
            End If
            Dim dtDokument As DataTable = FMDocuments.GetDefualtDokumentUniverseData(ds, firmenIDsSQL,
                                                                                     FMFirmen.DocCatId, FMFirmen.DocWordID)

            If dtDokument IsNot Nothing AndAlso dtDokument.Rows.Count > 0 Then

                ' The grouping walks the rows in order and starts from the firm id of the first
                ' document row.
                Dim currDocId = dtDokument.Rows(0)("dox_txt_rkv_id").ToString.Replace("FirmenDok-", "")
                Dim docRows As New List(Of DataRow)
                dtDokument.TableName = "Dokumente"
                ds_result.Tables.Add(dtDokument)
                For Each drDokument In dtDokument.Rows
                    Dim dokId = drDokument("dox_txt_rkv_id").ToString.Replace("FirmenDok-", "")
                    ' When the firm id changes, the finished group is written to the previous
                    ' firm. Rows of one firm must be adjacent: for ids 3,3,8 firm 3 gets two rows
                    ' and firm 8 one, while 3,8,3 would let the second group for 3 overwrite the
                    ' first.
                    If dokId <> currDocId Then
                        'row ist nicht gleich -> aktuell abgeschlossene in die Firma eintragen
                        Dim dr As DataRow = FirmenDict(currDocId)
                        dr("fir_tab_Dokumente") = docRows.ToArray
                        currDocId = dokId
                        docRows = New List(Of DataRow)
                    End If

                    docRows.Add(drDokument)
                Next

                'letzte
                Dim drLast As DataRow = FirmenDict(currDocId)
                drLast("fir_tab_Dokumente") = docRows.ToArray

            End If

            'Ansprechpartner
            Dim dtAnsprechpartner As DataTable = GetFirmaAsprechUniverseData(ds, firmenIds)

            If dtAnsprechpartner IsNot Nothing AndAlso dtAnsprechpartner.Rows.Count > 0 Then
                ' Same run-by-run grouping as for documents, keyed by the trimmed text firm id;
                ' the ORDER BY in GetFirmaAsprechUniverseData keeps each firm's rows together.
                Dim currFirmaId = dtAnsprechpartner.Rows(0)("fia_txt_FirmenID").ToString.Trim
                Dim ansrows As New List(Of DataRow)
                dtAnsprechpartner.TableName = "Ansprechpersonen"
                ds_result.Tables.Add(dtAnsprechpartner)
                For Each drAnsp In dtAnsprechpartner.Rows
                    Dim firmaId = drAnsp("fia_txt_FirmenID").ToString.Trim
                    If firmaId <> currFirmaId Then
                        'row ist nicht gleich -> aktuell abgeschlossene in die Firma eintragen
                        Dim dr As DataRow = FirmenDict(currFirmaId)
                        dr("fir_tab_Ansprechpersonen") = ansrows.ToArray
                        currFirmaId = firmaId
                        ansrows = New List(Of DataRow)
                    End If

                    ansrows.Add(drAnsp)
                Next

                'letzte
                Dim drLast As DataRow = FirmenDict(currFirmaId)
                drLast("fir_tab_Ansprechpersonen") = ansrows.ToArray

            End If
        End If

        Return ds_result
    End Function

    ''' <summary>
    ''' Lists every contact of a virtual firm, each with the real contact assigned to it for the
    ''' time range whose start and end dates equal dateFrom and dateTo on the date part. The left
    ''' joins keep contacts without an assignment, with NULL in the real fields.
    ''' </summary>
    Public Shared Function GetVirtuelleFirmaAnsprechpartner(ds As XMLStructure.TORTERIODataSource, firmenId As Integer, dateFrom As Date, dateTo As Date) As DataTable
        Dim sqlAnspr As String =
            "SELECT ansprVirt.Ansprechperson
							, ansprVirt.AnsprechTyp
							, ansprReal.Ansprechperson AS RealAnsprechperson
							, ansprVirt.AutoID as virtAnsprechId
							, ansprReal.AutoID as realAnsprechId
							, schl.DATE_FROM
							, schl.DATE_TO
							, schl.ASSIGN_ID
							, ansprReal.FirmenId as assignedFirmaId
						FROM T_FIRMENVERWALTUNG_ANSPRECHPARTNER ansprVirt
						LEFT JOIN T_FIRMENVERWALTUNG_VIRT_ZUW_SCHL schl ON schl.FIRMA_ID = ansprVirt.FirmenID
							AND convert(DATE, @datefrom) = convert(DATE, schl.DATE_FROM)
							AND convert(DATE, @dateto) = convert(DATE, schl.DATE_to)
						LEFT JOIN T_FIRMENVERWALTUNG_VIRT_ZUW zuw ON zuw.ASSIGN_ID = schl.ASSIGN_ID
							AND zuw.anspr_id = ansprVirt.AutoID
						LEFT JOIN T_FIRMENVERWALTUNG_ANSPRECHPARTNER ansprReal ON ansprReal.AutoID = zuw.ZUW_ID
						WHERE ansprVirt.FirmenID = @firmenid"

        ' Times of day in dateFrom and dateTo do not matter, because both sides of the comparison
        ' are converted to DATE.
        Dim dtAnspr As DataTable =
                ds.RunQuery(sqlAnspr, ds.GetNewParameter("firmenid", firmenId),
                            ds.GetNewParameter("datefrom", dateFrom),
                            ds.GetNewParameter("dateto", dateTo))

        Return dtAnspr
    End Function

    ''' <summary>
    ''' Lists the assignment time ranges of a virtual firm. Style 104 formats dates as dd.mm.yyyy,
    ''' so DisplayName reads like "01.02.2024 - 31.03.2024".
    ''' </summary>
    Public Shared Function GetVirtuelleFirmaAssignedTimeRanges(ds As XMLStructure.TORTERIODataSource, firmenId As Integer) As DataTable
        Dim sql As String = "SELECT DISTINCT ASSIGN_ID, CONVERT(nvarchar(10), DATE_FROM, 104) + ' - ' + CONVERT(nvarchar(10), DATE_TO, 104) DisplayName, DATE_FROM, DATE_TO
						FROM T_FIRMENVERWALTUNG_VIRT_ZUW_SCHL
						WHERE FIRMA_ID = @firmenid"

        Dim dtResult = ds.RunQuery(sql,
                                   ds.GetNewParameter("firmenid", firmenId))

        Return dtResult
    End Function

    ''' <summary>
    ''' Creates a time range for a virtual firm and links it to a source firm. The range row must be
    ''' inserted first, because the link row needs the ASSIGN_ID the database gives to it.
    ''' </summary>
    Public Shared Sub CreateVirtuelleFirmaAssignmentTimeRange(ds As XMLStructure.TORTERIODataSource,
                                                              virtuelleFirmenId As Integer,
                                                              sourceFirmenId As Integer,
                                                              dateFrom As Date,
                                                              dateTo As Date,
                                                              userId As Integer)

        Dim im As New InsertUpateManager(ds, "T_FIRMENVERWALTUNG_VIRT_ZUW_SCHL")
        im.AddDataParameter("FIRMA_ID", virtuelleFirmenId)
        im.AddDataParameter("DATE_FROM", dateFrom)
        im.AddDataParameter("DATE_TO", dateTo)
        im.AddCRParameters(userId)
        im.PerformInsert()

        ' The new ASSIGN_ID is read back through firm id and the exact from and to values, so the
        ' lookup depends on that combination identifying the just-inserted row.
        Dim assignIdSql As String = "select assign_id from T_FIRMENVERWALTUNG_VIRT_ZUW_SCHL where firma_id = @virtfirma and date_from = @datefrom and date_to = @dateto"
        Dim assignId As Integer = ds.GetValue(assignIdSql, ds.GetNewParameter("virtfirma", virtuelleFirmenId),
                                              ds.GetNewParameter("datefrom", dateFrom),
                                              ds.GetNewParameter("dateto", dateTo))

        ' The link row stores the source firm in ZUW_ID with no ANSPR_ID; contact-level links are
        ' added separately by AssignVirtuelleFirmaAnsprechpartner.
        Dim im2 As New InsertUpateManager(ds, "T_FIRMENVERWALTUNG_VIRT_ZUW")
        im2.AddDataParameter("ASSIGN_ID", assignId)
        im2.AddDataParameter("FIRMA_ID", virtuelleFirmenId)
        im2.AddDataParameter("ZUW_ID", sourceFirmenId)
        im2.AddCRParameters(userId)
        im2.PerformInsert()
    End Sub

    ''' <summary>
    ''' Moves the dates of an existing range and sets a new source firm, stamping change data on
    ''' both tables.
    ''' </summary>
    Public Shared Sub UpdateVirtuelleFirmaAssignmentTimeRange(ds As XMLStructure.TORTERIODataSource,
                                                          assignId As Integer,
                                                          sourceFirmenId As Integer,
                                                          dateFrom As Date,
                                                          dateTo As Date,
                                                          userId As Integer)

        Dim im As New InsertUpateManager(ds, "T_FIRMENVERWALTUNG_VIRT_ZUW_SCHL")
        im.AddDataParameter("DATE_FROM", dateFrom)
        im.AddDataParameter("DATE_TO", dateTo)
        im.AddCHParameters(userId)
        im.AddWhereParameter("ASSIGN_ID", assignId)
        im.PerformUpdate()

        ' The WHERE clause uses only ASSIGN_ID, so every T_FIRMENVERWALTUNG_VIRT_ZUW row carrying
        ' that ASSIGN_ID receives sourceFirmenId as its ZUW_ID.
        Dim im2 As New InsertUpateManager(ds, "T_FIRMENVERWALTUNG_VIRT_ZUW")
        im2.AddWhereParameter("ASSIGN_ID", assignId)
        im2.AddDataParameter("ZUW_ID", sourceFirmenId)
        im2.AddCHParameters(userId)
        im2.PerformUpdate()
    End Sub

    ''' <summary>
    ''' Writes the link from one virtual contact to a real contact within a range. The mode is
    ''' passed both to AddConditionalParameter for ANSPR_ID and ASSIGN_ID and to PerformMode
    ''' together with userId, so insert and update share this one path.
    ''' </summary>
    Public Shared Sub AssignVirtuelleFirmaAnsprechpartner(ds As XMLStructure.TORTERIODataSource,
                                                          mode As InsertUpateManager.Mode,
                                                          assignId As Integer,
                                                          virtuelleAnsprechpartnerId As Integer,
                                                          sourceAnsprechpartnerId As Integer,
                                                          userId As Integer)

        Dim im As New InsertUpateManager(ds, "T_FIRMENVERWALTUNG_VIRT_ZUW")
        im.AddDataParameter("ZUW_ID", sourceAnsprechpartnerId)
        im.AddConditionalParameter("ANSPR_ID", virtuelleAnsprechpartnerId, mode)
        im.AddConditionalParameter("ASSIGN_ID", assignId, mode)
        im.PerformMode(mode, True, userId)
    End Sub

    ''' <summary>
    ''' Removes a range and all its links in one batch. The link rows are deleted before the range
    ''' row, so no link is left pointing at a missing ASSIGN_ID.
    ''' </summary>
    Public Shared Sub DeleteVirtuelleFirmaAssignmentTimeRange(ds As XMLStructure.TORTERIODataSource, assignId As Integer)
        Dim sql As String =
            "DELETE
							FROM T_FIRMENVERWALTUNG_VIRT_ZUW
							WHERE assign_id = @assignid

							DELETE
							FROM T_FIRMENVERWALTUNG_VIRT_ZUW_SCHL
							WHERE assign_id = @assignid
							"

        ' One parameter serves both DELETE statements of the batch.
        ds.ExcecuteNonQuery(sql, ds.GetNewParameter("assignid", assignId))
    End Sub

    ''' <summary>
    ''' Result of GetFirmenForFirmenPersonenSelektor: the firm list plus contact and mailbox lists
    ''' keyed by firm AutoId, each list headed by a "Bitte wählen..." entry with AutoId -1.
    ''' </summary>
    <WebDataType>
    Public Class FirmenPersonenSelektorData
        Public Property Firmen As List(Of FirmenPersonenSelektorFirma)
        Public Property Ansprechpersonen As Dictionary(Of Integer, List(Of FirmenPersonenSelektorAnsp))
        Public Property Postfaecher As Dictionary(Of Integer, List(Of FirmenPersonenSelektorAnsp))
    End Class

    ''' <summary>
    ''' Picker entry for one firm, built from a row that has AutoId, Firma and Gewerk columns.
    ''' </summary>
    <WebDataType>
    Public Class FirmenPersonenSelektorFirma
        Public Property AutoId As Integer
        Public Property Firma As String
        Public Property Gewerk As String

        Public Sub New()
        End Sub
        ''' <summary>
        ''' AutoId must hold a number, since DBNull cannot convert to Integer; Firma and Gewerk use
        ''' ToString, so DBNull becomes "", as in the placeholder row's Gewerk.
        ''' </summary>
        Public Sub New(dataRow As DataRow)
            AutoId = dataRow("AutoId")
            Firma = dataRow("Firma").ToString
            Gewerk = dataRow("Gewerk").ToString
        End Sub
    End Class


    ''' <summary>
    ''' Picker entry for one contact or mailbox; the row constructor reads AutoId and
    ''' Ansprechperson, and a placeholder row with AutoId "-1" converts to -1.
    ''' </summary>
    <WebDataType>
    Public Class FirmenPersonenSelektorAnsp
        Public Property AutoId As Integer
        Public Property Ansprechperson As String
        Public Sub New()
        End Sub
        Public Sub New(dataRow As DataRow)
            AutoId = dataRow("AutoId")
            Ansprechperson = dataRow("Ansprechperson").ToString
        End Sub
    End Class

    ''' <summary>
    ''' Display names returned by GetFirmenPersonenNamen; a name that was not requested is "", and
    ''' FirmaName ends with a line break when it is set.
    ''' </summary>
    <WebDataType>
    Public Class FirmenPersonenNamen
        Public Property FirmaName As String
        Public Property AnsprechpersonName As String
        Public Property PostfachName As String
    End Class
End Class
