' Holds the order-management access checks, the area-scoped lookup lists and filter data served to
' the web layer, and a date update for a single order. The web functions carry a parameter marked
' SecurableBereichID or SecurableAuftragID and name IsAllowedBereich or IsAllowedAuftragsMaske as
' their security function, whose matching parameter takes the same value. IsAllowedSubAuftrag
' reaches IsAllowedAuftragsMaske, which reaches IsAllowedBereich. GetAlleFilterListen bundles
' years, statuses, categories, executors from GetATVAusfuehrende and the current user's assigned
' sites into one dictionary. Executor numbers become display names through PNRNameConverter.
Imports System.Data.Common
Imports System.Globalization
Imports TORTERIO.BLL.WebApiBase
Imports TORTERIO.BLL.WebApiBase.WebFunction
Imports TORTERIO.XMLStructure
Imports Microsoft.WindowsAPICodePack.Dialogs
Imports RKVView_BLL.WebApiBase
Imports Secure.Interface

Partial Public Class FMAuftragsverwaltung

    Public Shared Function IsAllowedAuftragsMaske(ByVal ds As TORTERIODataSource, ByVal security As Secure.Interface.SecurityProviderBase, <SecurableBereichID> Optional bereich As Integer = -1, <SecurableAuftragID> Optional auftragid As Integer = -1) As Boolean
        ' The area stored on the order, when one is found, replaces the caller's area, so the area
        ' check below runs against the order's own area.
        Dim overwrite_bereich As Integer? = GetBereichIdFromAuftragID(ds, auftragid)
        If overwrite_bereich.HasValue Then
            bereich = overwrite_bereich.Value
        End If
        Dim isBereichAllowed As Boolean = IsAllowedBereich(ds, security, bereich)
        ' Both checks run before either result is used, so IsAllowedAuftrag is called even when
        ' the area is already denied; access needs both to pass.
        Dim isAuftragAllowed As Boolean = IsAllowedAuftrag(ds, security, auftragid)
        If Not isBereichAllowed Then Return False
        If Not isAuftragAllowed Then Return False
        Return True
    End Function

    ''' <summary>
    ''' Checks, ob der subauftrag (parentid <> null) unter einen Mutterauftrag gestellt werden darf. Dies gilt
    ''' nur für Aufträge, für den im Rollenrecht das Mutter-Auftrag-Recht kein enforce hat.
    ''' </summary>
    Public Shared Function IsAllowedSubAuftrag(ds As TORTERIODataSource, security As SecurityProviderBase, <SecurableAuftragID> Optional auftragid As Integer = -1) As Boolean
        Dim auftrag As DataRow = GetAuftragFromID(ds, auftragid)?.Row
        ' Returns False when the order is missing or has no parent. Otherwise the parent is
        ' checked with the default area of -1, so its area comes only from the parent order's own
        ' record.
        If auftrag IsNot Nothing AndAlso Not IsDBNull(auftrag("ParentID")) Then
            Return IsAllowedAuftragsMaske(ds, security, , auftrag("ParentID"))
        Else
            Return False
        End If
    End Function


    Public Shared Function IsAllowedBereich(ByVal ds As TORTERIODataSource, ByVal security As Secure.Interface.SecurityProviderBase, <SecurableBereichID> Optional bereich As Integer = -1) As Boolean
        ' True only when one of the current user's area rows has an ID equal to bereich. A null or
        ' empty table, or the default -1 with no row of that ID, gives False.
        Dim per_user_bereiche = GetBereiche(ds, security.CurrentUser.ID)
        If per_user_bereiche IsNot Nothing AndAlso per_user_bereiche.Rows.Count > 0 Then
            For Each r As DataRow In per_user_bereiche.Rows
                If r("ID") = bereich Then Return True
            Next
        End If
        Return False
    End Function

    <WebFunction("auftrag", securityFuncName:="IsAllowedBereich")>
    Public Shared Function GetKategorien(ByVal ds As TORTERIODataSource,
                                         ByVal security As Secure.Interface.SecurityProviderBase,
                                         <SecurableBereichID> Optional bereich As Integer = -1) As DataTable
        ' The security parameter exists only so the IsAllowedBereich check named in the attribute
        ' can receive it; the lookup itself needs only the area.
        Return GetKategorien(ds, bereich)
    End Function

    <WebFunction("auftrag", securityFuncName:="IsAllowedBereich")>
    Public Shared Function GetOKategorien(ByVal ds As TORTERIODataSource,
                                         ByVal security As Secure.Interface.SecurityProviderBase,
                                         <SecurableBereichID> Optional bereich As Integer = -1) As DataTable
        Return GetOKategorien(ds, bereich)
    End Function

    <WebFunction("auftrag", securityFuncName:="IsAllowedBereich")>
    Public Shared Function GetUKategorien(ByVal ds As TORTERIODataSource,
                                          ByVal security As SecurityProviderBase,
                                          <SecurableBereichID> Optional bereich As Integer = -1,
                                          Optional isPos As Boolean? = False) As DataTable
        ' Only an explicit True selects the position categories; False and Nothing both fall
        ' through to the sub-categories.
        If isPos.HasValue AndAlso isPos.Value Then
            Return GetKategorienForPosition(ds, bereich)
        Else
            Return GetUKategorien(ds, bereich)
        End If
    End Function


    <WebFunction("auftrag", securityFuncName:="IsAllowedBereich")>
    Public Shared Function GetPrioritaeten(ByVal ds As TORTERIODataSource,
                                           ByVal security As Secure.Interface.SecurityProviderBase,
                                           <SecurableBereichID> Optional bereich As Integer = -1) As DataTable
        ' The area is used only by the security check; priorities are not filtered by it.
        Return GetPrioritaeten(ds)
    End Function

    <WebFunction("auftrag", securityFuncName:="IsAllowedBereich")>
    Public Shared Function GetDienststellen(ByVal ds As TORTERIODataSource,
                                            ByVal security As SecurityProviderBase,
                                            <SecurableBereichID> Optional bereich As Integer = -1) As DataTable
        Return GetDienststellen(ds)
    End Function

    <WebFunction("auftrag", securityFuncName:="IsAllowedBereich")>
    Public Shared Function GetKostenstellen(ByVal ds As TORTERIODataSource,
                                            ByVal security As Secure.Interface.SecurityProviderBase,
                                            <SecurableBereichID> Optional bereich As Integer = -1) As DataTable
        ' The web call always includes inactive cost centres.
        Return GetKostenstellen(ds, True)
    End Function

    Public Shared Function GetKostenstellen(ByVal ds As TORTERIODataSource, inaktiveAnzeigen As Boolean) As DataTable
        Dim sql As String =
            "Select ID, ID + ' - ' + NAME as NAME from T_KOSTEN" & vbNewLine
        If Not inaktiveAnzeigen Then
            ' The validity filter compares whole dates against today and attaches only to the
            ' first SELECT, so the blank row added by the UNION is always present.
            sql +=
                "WHERE GÜLTIGAB <= CONVERT(Date,GETDATE()) AND GÜLTIGBIS >= CONVERT(Date,GETDATE())" & vbNewLine
        End If
        ' The added row has an empty ID and name, and ORDER BY id puts it first, giving an empty
        ' choice at the top of the list.
        sql += "union select '','' order by id" & vbNewLine
        Return ds.RunQuery(sql)
    End Function

    Public Shared Function GetKostenstellenFiltered(ds As TORTERIODataSource, idFilter As String) As DataTable
        Dim sql As String
        sql =
            "select * from (Select ID,OGROUP, ID + ' - ' + NAME as Name from T_KOSTEN union select '','','') as x where x.ID like @filter + '%' order by id"
        Return ds.RunQuery(sql, {ds.GetNewParameter("@filter", idFilter)})
    End Function

    <WebFunction("auftrag", securityFuncName:="IsAllowedBereich")>
    Public Shared Function GetAlleFilterListen(ByVal ds As TORTERIODataSource,
                                               ByVal security As Secure.Interface.SecurityProviderBase,
                                               ByVal doxInfraContainer As Secure.Interface.IDoxInfrastructureContainer,
                                               <SecurableBereichID> ByVal bereich As Integer) As Dictionary(Of String, Object)
        Dim retVal As New Dictionary(Of String, Object)

        retVal.Add("jahre", FMWebLayer.PrepareDataTable(GetAlleJahre(ds, bereich)))
        retVal.Add("status", FMWebLayer.PrepareDataTable(GetStatus(ds, bereich, False)))
        retVal.Add("ausfuehrende", GetATVAusfuehrende(ds, bereich, security, doxInfraContainer))
        retVal.Add("kategorien", GetKategorien(ds, bereich))

        ' Sites are grouped by the first six characters of rkv_key. The first row of each prefix
        ' supplies the name, and its full key with "%" appended is stored as a LIKE pattern. Keys
        ' shorter than six characters make Substring throw.
        Dim dtLiegs As DataTable = FMCommon.GetAssignedLiegsFromCurrentUser(ds, security, ProvidedName)
        Dim liegsResult As New Dictionary(Of String, Dictionary(Of String, Object))

        ' When dtLiegs is Nothing the comparison yields Nothing, which If treats as False, so the
        ' loop is skipped and "lieg" is an empty dictionary.
        If dtLiegs?.Rows.Count > 0 Then
            For Each drLieg In dtLiegs.Rows
                Dim lieg_rkv_key As String = drLieg("rkv_key").ToString().Substring(0, 6)
                If Not liegsResult.ContainsKey(lieg_rkv_key) Then
                    liegsResult.Add(lieg_rkv_key, New Dictionary(Of String, Object))
                    liegsResult(lieg_rkv_key).Add("name", drLieg("name").ToString())
                    liegsResult(lieg_rkv_key).Add("rkv_key", drLieg("rkv_key") & "%")
                End If
            Next
        End If

        retVal.Add("lieg", liegsResult)

        Return retVal
    End Function
    Public Shared Function GetATVAusfuehrende(ds As TORTERIODataSource, bereichId As Integer, security As SecurityProviderBase, doxInfraContainer As IDoxInfrastructureContainer) As Dictionary(Of String, Dictionary(Of String, String))
        ' Selects the area's orders whose Ausfuehrende is not empty once semicolons are removed.
        ' Each order's lowest non-empty HID is joined in as _AssignedHID, and the year comes back
        ' with a trailing ";" so years can be appended into one list.
        Dim sql As String = "select a.ID, a.Ausfuehrende, a.StatusNum, a.CHUID,a.CRUID, a.Standort, zuw.HID _AssignedHID, a.AUFTRAGSNUMMER_JAHR + ';' AUFTRAGSNUMMER_JAHR
from ATV_Auftrag a
left join (
	select AuftragID,HID, ROW_NUMBER() over (PARTITION by AuftragID order by hid) rownum
	from ATV_Auftrag_Zuw
	where isnull(hid,'') <> ''
) zuw on a.id=zuw.AuftragID and zuw.rownum = 1
where a.Bereich = @bereichid and replace(isnull(a.Ausfuehrende,''),';','') <> ''"

        Dim result As New Dictionary(Of String, Dictionary(Of String, String))
        Dim dt = ds.RunQuery(sql, {ds.GetNewParameter("@bereichid", bereichId)})

        If dt IsNot Nothing AndAlso dt.Rows.Count > 0 Then
            ' The user filter works on the table in place. AcceptChanges drops any rows it marked
            ' deleted, so the loop below does not touch deleted rows.
            FilterAuftraegeForUser(ds, dt, security, doxInfraContainer)
            dt.AcceptChanges()

            Dim splitter = ";".ToCharArray
            Dim pnrConverter As New PNRNameConverter() With {.Ds = ds}
            For Each dr As DataRow In dt.Rows
                ' Each order can list several executors separated by ";". Empty entries are
                ' dropped, so "A;;B;" yields A and B.
                Dim pnrs As String() = dr("Ausfuehrende").ToString.Split(splitter, StringSplitOptions.RemoveEmptyEntries)
                Dim name As Object
                For Each pnr As String In pnrs
                    name = pnrConverter.Convert(pnr, GetType(String), Nothing, System.Globalization.CultureInfo.CurrentCulture)
                    ' The first order seen for a number creates its entry. Later orders only
                    ' append their year if it is not already a substring, so an executor found in
                    ' two years ends up with "2022;2023;". A NULL year becomes "", which Contains
                    ' always finds, so nothing is appended.
                    If Not result.ContainsKey(pnr) Then
                        result.Add(pnr, New Dictionary(Of String, String))
                        result(pnr).Add("ausfuehrende", pnr)
                        result(pnr).Add("name", CStr(name))
                        result(pnr).Add("years", CStr(dr("AUFTRAGSNUMMER_JAHR").ToString))
                        result(pnr).Add("sort", "")
                    Else
                        If Not result(pnr)("years").Contains(dr("AUFTRAGSNUMMER_JAHR").ToString) Then
                            result(pnr)("years") &= dr("AUFTRAGSNUMMER_JAHR").ToString
                        End If
                    End If
                Next
            Next
        End If

        ' Sorts by display name after trimming and removing quotes and underscores, so a leading
        ' quote or underscore does not move a name to the front.
        Dim qryResult = From kvPair As KeyValuePair(Of String, Dictionary(Of String, String)) In result Order By kvPair.Value("name").Trim.Replace("""", "").Replace("_", "")

        Dim ausfPNRs As New Dictionary(Of String, Dictionary(Of String, String))
        Dim ausfNames As New List(Of String)
        Dim idx As Integer = 0
        For Each lieg As KeyValuePair(Of String, Dictionary(Of String, String)) In qryResult
            ' The sort key is the zero-padded position in that order: index 0 gives "000000" and
            ' index 12 gives "000012". The inner dictionary is the same object stored in result,
            ' so the key is written into it.
            lieg.Value("sort") = Right("000000" & idx, 6)
            idx += 1
            ausfPNRs.Add(lieg.Key, lieg.Value)
            ausfNames.Add(lieg.Value("name"))
        Next

        Return ausfPNRs
    End Function

    Public Shared Function GetATVAusfuehrende__bak(ds As TORTERIODataSource, bereich As Integer) As Dictionary(Of String, Dictionary(Of String, Object))
        Dim result As New Dictionary(Of String, Dictionary(Of String, Object))
        Dim dt As DataTable = Nothing


        ' The first SELECT takes the text before the first ";" (or the whole value if there is
        ' none). The second takes the text between the first and second ";" and applies only when
        ' a second ";" exists. "A;B;C;" yields A and B, while "A;B" yields only A. Only orders
        ' whose number is longer than 8 characters are included.
        Dim sql As String = "SELECT
									CASE 
										WHEN CHARINDEX(';', Ausfuehrende) > 0
											THEN LEFT(Ausfuehrende, CHARINDEX(';', Ausfuehrende) - 1)
										ELSE Ausfuehrende
									END AS Ausfuehrende,
									Auftragsnummer
								FROM
									ATV_Auftrag
								WHERE
									LEN(Auftragsnummer) > 8
									AND Ausfuehrende IS NOT NULL
									AND Ausfuehrende <> ''
									and Bereich = @bereich
								UNION ALL
								SELECT
									SUBSTRING(Ausfuehrende, 
											  CHARINDEX(';', Ausfuehrende) + 1, 
											  CHARINDEX(';', Ausfuehrende, CHARINDEX(';', Ausfuehrende) + 1) - CHARINDEX(';', Ausfuehrende) - 1) AS Ausfuehrende,
									Auftragsnummer
								FROM
									ATV_Auftrag
								WHERE
									LEN(Auftragsnummer) > 8
									AND Ausfuehrende IS NOT NULL
									AND Ausfuehrende <> ''
									AND CHARINDEX(';', Ausfuehrende, CHARINDEX(';', Ausfuehrende) + 1) > 0
									and Bereich = @bereich
								ORDER BY
									Auftragsnummer;"

        dt = ds.RunQuery(sql, {ds.GetNewParameter("@bereich", bereich)})

        If dt?.Rows.Count > 0 Then
            For Each dr In dt.Rows
                ' The number is keyed with a trailing ";". Empty "()" is removed from the
                ' converted name, and only the first row per number is kept.
                Dim pnr As String = CStr(dr("Ausfuehrende") & ";")
                Dim name As String = ConvertPNRToName(ds, pnr)
                name = name.Replace("()", "")
                If Not result.ContainsKey(pnr) Then
                    Dim attributes As New Dictionary(Of String, Object)
                    attributes.Add("ausfuehrende", pnr)
                    attributes.Add("name", name)
                    result.Add(pnr, attributes)
                End If
            Next
        End If

        Return result
    End Function
    ''' <summary>
    ''' Builds a new converter for each call, so a loop calling this creates one converter per
    ''' number.
    ''' </summary>
    Public Shared Function ConvertPNRToName(ds As TORTERIODataSource, pnr As Object) As String
        Dim pnrConverter As New PNRNameConverter With {.Ds = ds}
        Dim name = pnrConverter.Convert(pnr, GetType(String), Nothing, CultureInfo.CurrentCulture)
        Return CStr(name)
    End Function

    ''' <summary>
    ''' No return type is declared, so the Boolean result is returned as Object.
    ''' </summary>
    <WebFunction("auftrag", securityFuncName:="IsAllowedAuftragsMaske", requestType:=WebFunction.RequestTypes.POST)>
    Public Shared Function SaveAuftragDatum(ds As TORTERIODataSource, security As Secure.Interface.SecurityProviderBase, <SecurableAuftragID> auftragID As Integer, beginndatum As DateTime, endedatum As DateTime)
        Dim dRow As DataRow = GetAuftragFromID(ds, auftragID)?.Row
        If dRow IsNot Nothing Then
            dRow.Item("beginndatum") = beginndatum
            dRow.Item("endedatum") = endedatum
            ' Both dates are written to the loaded row and saved with the current user's ID. An
            ' unknown order ID returns False without saving.
            SaveAuftrag(ds, dRow, security.CurrentUser.ID)
            Return True
        Else
            Return False
        End If

    End Function

End Class
