' Shared helpers that run SQL through a TORTERIODataSource and turn the results into strings,
' rows, tables, numbers or flags. They cover personnel numbers (PNRs), users and groups, e-mail
' queue rows, counters, area sums, date-string formats, DataGridView column setup, images and
' JSON. Most lookups take semicolon-separated input, build parameters with AddInParameters, run
' the query with RunQuery or GetValue, and join the result rows back into a semicolon list with
' doubled separators collapsed. The mail helpers depend on call order: InsertMail returns the row
' ID that InsertMailParam and InsertMailAttachment need, and GetMailToSend picks up rows until
' SetMailSendDate or SetMailFaultDate fills sendDATE. The only shared state is the per-user cache
' behind GetAssignedLiegsFromCurrentUser.
Imports TORTERIO.XMLStructure
Imports System.Text
Imports System.Drawing
Imports System.IO
Imports TORTERIO.BLL.Common
Imports System.Runtime.CompilerServices
Imports Secure.Interface
Imports System.Globalization
Imports TORTERIO.PM.Runtime.ClientInterface
Imports TORTERIO.PlugInLib
Imports System.Windows.Forms
Imports System.Data.Common
Imports System.Data.SqlClient
Imports System.ComponentModel

Partial Public Class FMCommon

    ''' <summary>
    ''' Cache keyed first by user ID and then by provided name. GetAssignedLiegsFromCurrentUser
    ''' creates it on first use and only ever adds to it, so a later call with the same user and
    ''' name returns the stored table without running the query or the permission checks again.
    ''' </summary>
    Private Shared AssignedLiegsFromCurrentUser As Dictionary(Of Integer, Dictionary(Of String, DataTable))


    ''' <summary>
    ''' Day-first pattern with a 24-hour clock and seconds, the same dotted day.month.year order
    ''' that FromReadableDate and ToReadableDate use.
    ''' </summary>
    Public Const SmallDateTimeFormat As String = "dd.MM.yyyy HH:mm:ss"

    Private Shared Function AddInParameters(ds As TORTERIODataSource, params As List(Of DbParameter), prefix As String, values As String) As String
        Dim names As New List(Of String)
        For Each value As String In values.Split(";"c)
            ' The suffix is the current size of the shared params list, so names stay unique when
            ' several calls share one list: after two "rkv" parameters, the next "expnr" parameter
            ' becomes @expnr2.
            Dim name As String = "@" & prefix & params.Count
            params.Add(ds.GetNewParameter(name, value))
            names.Add(name)
        Next
        Return String.Join(",", names)
    End Function

    ''' <summary>
    ''' Reduces a semicolon list of PNRs to those that belong to ixUser rows with Status 10,
    ''' returned semicolon-separated in the order the database gives them.
    ''' </summary>
    Public Shared Function GetPNRsExludeInactive(ds As TORTERIODataSource, PNRs As String) As String
        Dim ret As String = ""
        ' Empty input returns "" without touching the database.
        If PNRs <> String.Empty Then
            Dim params As New List(Of DbParameter)
            Dim pnrList As String = AddInParameters(ds, params, "pnr", PNRs)
            ' The zero-padding is cut back to LEN(PNR) characters, so the compared text has the
            ' stored PNR's own length, and input values must be in that same form to match.
            Dim SQL As String = "SELECT PNR FROM ixUser WHERE right('0000000' + convert(varchar,PNR),LEN(PNR)) in (" & pnrList & ") AND Status=10"
            Dim dtABT As DataTable = ds.RunQuery(SQL, params.ToArray)

            If Not dtABT Is Nothing AndAlso dtABT.Rows.Count > 0 Then
                For Each dr As DataRow In dtABT.Rows
                    ret += dr("PNR").ToString & ";"
                Next
            End If

            ' Removes the trailing separator added after the last row.
            ret = ret.Trim(";")
        End If

        Return ret
    End Function

    Public Shared Function ResolvePnrs(ds As TORTERIODataSource, pnrs As String) As String
        ' An empty list is passed on unchanged. Otherwise a final ';' is added, so "1;2" becomes
        ' "1;2;" before it reaches dbo.ResolvePNRs with ';' as the separator.
        If pnrs <> String.Empty AndAlso Not pnrs.EndsWith(";") Then pnrs &= ";"
        Dim result = ds.GetValue("select dbo.ResolvePNRs(@pnrs,';')", {ds.GetNewParameter("@pnrs", pnrs)})
        ' A NULL or blank result from the database function becomes String.Empty.
        Return If(String.IsNullOrWhiteSpace(result), String.Empty, result)
    End Function

    ''' <summary>
    ''' Joins all PNR arguments with ';', lets dbo.ResolvePNRs expand them, and passes the result to
    ''' dbo.PnrsToEmails with ',' as the separator argument. A DBNull result becomes "" through
    ''' CheckDBNull.
    ''' </summary>
    Public Shared Function GetEmailsFromPNRs(ds As TORTERIODataSource, ParamArray pnrs() As String) As String
        Dim pnrStr As String = String.Join(";", pnrs)
        Dim sqlText As String = "select dbo.PnrsToEmails(dbo.ResolvePNRs(@pnrs,';'),',')"
        Dim result = ds.GetValue(sqlText, {ds.GetNewParameter("pnrs", pnrStr)})
        Return CheckDBNull(result, "")
    End Function

    ''' <summary>
    ''' Collects the distinct non-null e-mail addresses for the given PNRs from active ixuser rows
    ''' (Status 10) and from T_telvz_vwMitarbeiterErw, joined with ';'.
    ''' </summary>
    Public Shared Function GetEmailFromPNR(ds As TORTERIODataSource, PNRs As String, Optional Remind As Boolean = False, Optional ByRef ErrorString As String = "") As String
        Dim params As New List(Of DbParameter)
        Dim pnrList As String = AddInParameters(ds, params, "pnr", PNRs)
        Dim ret As String = ""
        If Not pnrList = "" Then
            Dim SQL As String = "select distinct email from" & vbNewLine
            SQL &= "(" & vbNewLine
            SQL &= "select email from ixuser where right('0000000' + convert(varchar,PNR),LEN(PNR)) in (" & pnrList & ") AND Status=10" & vbNewLine
            ' UNION merges the two sources and drops duplicate addresses before the outer DISTINCT
            ' runs.
            SQL &= "union" & vbNewLine
            SQL &= "select email from T_telvz_vwMitarbeiterErw where right('0000000' + convert(varchar,ID),LEN(ID)) in (" & pnrList & ")" & vbNewLine
            SQL &= ") as Mail" & vbNewLine
            SQL &= "WHERE NOT Mail.email IS NULL"
            Dim dtABT As DataTable = ds.RunQuery(SQL, params.ToArray)

            If dtABT.Rows.Count > 0 Then
                For Each dr As DataRow In dtABT.Rows
                    Dim mail As String = dr("email").ToString
                    ret += mail & ";"
                Next
            End If

            ret = ret.Trim(";")

            ' Empty e-mail values produce ";;" pairs, which this loop collapses to single
            ' separators.
            Do While ret.IndexOf(";;") > -1
                ret = ret.Replace(";;", ";")
            Loop
        End If
        Return ret
    End Function

    ''' <summary>
    ''' Returns the active substitute address for an e-mail, or "" when there is none. A row counts
    ''' only while the current time lies strictly between DateFrom and DateTo and Inaktiv is 0.
    ''' </summary>
    Public Shared Function GetEmailSubstituteFromEmail(ds As TORTERIODataSource, Email As String) As String
        Dim retStr As String = String.Empty
        Dim SQL As String = "SELECT * FROM T_PM_EMAIL_SUBSTITUTE WHERE EmailFrom = @email AND GETDATE() > DateFrom AND GETDATE() < DateTo AND Inaktiv = 0"

        Dim dtMailSubst As DataTable = ds.RunQuery(SQL, {ds.GetNewParameter("@email", Email)})
        If dtMailSubst IsNot Nothing AndAlso dtMailSubst.Rows.Count > 0 Then
            ' If several substitution rows are active at once, only the first row returned is
            ' used.
            Dim drMailSubst As DataRow = dtMailSubst.Rows(0)
            ' When EmailSendToUrsprungEMail is set, the original address is kept in front, giving
            ' "original;substitute". Otherwise only the substitute is returned.
            If drMailSubst("EmailSendToUrsprungEMail") Then
                retStr = Email & ";" & drMailSubst("EmailVertretung")
            Else
                retStr = drMailSubst("EmailVertretung")
            End If
        End If

        Return retStr
    End Function

    ''' <summary>
    ''' Returns the trimmed IDENT of the T_FMS_Person row for one PNR, or "" when the PNR is empty
    ''' or has no match.
    ''' </summary>
    Public Shared Function GetIdentFromPNR(ds As TORTERIODataSource, PNR As String) As String
        Dim ret As String = ""
        If PNR <> "" Then
            ' The parameter is left-padded to seven characters on the server, so "1234" is
            ' compared as "0001234".
            Dim SQL As String = "select ltrim(rtrim(IDENT)) as IDENT from T_FMS_Person where PNR=right('0000000' + @pnr,7)"
            ' Semicolons are removed first, so a value taken from a list such as "1234;" still
            ' matches.
            Dim dtABT As DataTable = ds.RunQuery(SQL, {ds.GetNewParameter("@pnr", PNR.ToString.Replace(";", ""))})

            If dtABT.Rows.Count > 0 Then
                ret = Trim(dtABT.Rows(0).Item("IDENT").ToString)
            End If

        End If
        Return ret
    End Function

    ''' <summary>
    ''' Looks up the name column of the ixuser row with this ID and returns it as GetValue delivers
    ''' it.
    ''' </summary>
    Public Shared Function GetIdentFromUID(ds As TORTERIODataSource, UID As Integer) As String
        Dim SQL As String = "select name from ixuser where id = @uid"
        Dim name As String = ds.GetValue(SQL, {ds.GetNewParameter("uid", UID)})
        Return name
    End Function

    ''' <summary>
    ''' Calls GetIdentFromPNR once per semicolon entry and joins the results with commas. An unknown
    ''' PNR contributes an empty slot, so "1;2;3" with 2 unknown gives "A,,C"; only trailing commas
    ''' are trimmed. Any error is shown through LogHandler and the result is Nothing.
    ''' </summary>
    Public Shared Function GetIdentsFromPNRs(ds As TORTERIODataSource, PNRs As String) As String

        Try
            Dim ret As String = ""
            If PNRs <> "" Then
                Dim strPNR As String() = PNRs.ToString.Split(";")

                For Each PNR In strPNR
                    ret &= GetIdentFromPNR(ds, PNR) & ","
                Next
            End If
            ret = ret.TrimEnd(",")
            Return ret
        Catch ex As Exception
            LogHandler.ShowError(GetType(FMCommon), "Fehler beim Auslesen der Personen " & vbNewLine & ex.Message, ex)
        End Try

        Return Nothing
    End Function
    ''' <summary>
    ''' Same pattern as GetIdentsFromPNRs, but the joined values are "surname first-name" strings
    ''' from GetFNamVnamFromPNR. One query runs per entry.
    ''' </summary>
    Public Shared Function GetFNamVnamFromPNRs(ds As TORTERIODataSource, PNRs As String) As String
        Try
            Dim ret As String = ""
            If PNRs <> "" Then
                Dim strPNR As String() = PNRs.ToString.Split(";")

                For Each PNR In strPNR
                    ret &= GetFNamVnamFromPNR(ds, PNR) & ","
                Next
            End If
            ret = ret.TrimEnd(",")
            Return ret
        Catch ex As Exception
            LogHandler.ShowError(GetType(FMCommon), "Fehler beim Auslesen der Personen " & vbNewLine & ex.Message, ex)
            Return Nothing
        End Try

    End Function
    ''' <summary>
    ''' Returns the right-trimmed surname and first name of one person joined by a space, with the
    ''' PNR zero-padded to seven characters on the server. Unlike GetIdentFromPNR, semicolons are
    ''' not removed here, so the caller must pass a single value.
    ''' </summary>
    Public Shared Function GetFNamVnamFromPNR(ds As TORTERIODataSource, PNR As String) As String
        Try
            Dim ret As String = ""
            If PNR <> "" Then
                Dim SQL As String = "select rtrim(Fnam) + ' ' + rtrim(VNam) as FNamVNam from T_FMS_Person where PNR=right('0000000' + @pnr,7)"
                Dim dtABT As DataTable = ds.RunQuery(SQL, {ds.GetNewParameter("@pnr", PNR)})
                If dtABT.Rows.Count > 0 Then
                    ret = Trim(dtABT.Rows(0).Item("FNamVNam").ToString)
                End If
            End If
            Return ret
        Catch ex As Exception
            LogHandler.ShowError(GetType(FMCommon), "Fehler beim Auslesen der Personen " & vbNewLine & ex.Message, ex)
            Return Nothing
        End Try

    End Function
    ''' <summary>
    ''' Returns the distinct AbteilungsID values of the given PNRs, semicolon-separated.
    ''' </summary>
    Public Shared Function GetAbtIdFromPNR(ds As TORTERIODataSource, PNRs As String) As String
        Dim params As New List(Of DbParameter)
        Dim pnrList As String = AddInParameters(ds, params, "pnr", PNRs)
        Dim ret As String = ""
        ' The stored id is padded to exactly seven characters before comparison, so the input PNRs
        ' must also be seven-character padded, such as "0001234", to match.
        Dim SQL As String = "select distinct AbteilungsID from T_telvz_vwMitarbeiterErw where Right('0000000' + convert(varchar,id),7) in (" & pnrList & ")"
        Dim dtABT As DataTable = ds.RunQuery(SQL, params.ToArray)
        If dtABT.Rows.Count > 0 Then
            For Each dr As DataRow In dtABT.Rows
                ret += dr("AbteilungsID").ToString & ";"
            Next
        End If
        ret = ret.Trim(";")

        Do While ret.IndexOf(";;") > -1
            ret = ret.Replace(";;", ";")
        Loop

        Return ret
    End Function

    ''' <summary>
    ''' Builds a semicolon list of the department e-mail addresses for the given department IDs,
    ''' sorted by address. The return type is not declared, so callers receive the string as Object.
    ''' </summary>
    Public Shared Function GetDienststelleEmailFromAbtId(ds As TORTERIODataSource, AbtIds As String)
        Dim params As New List(Of DbParameter)
        Dim abtIdList As String = AddInParameters(ds, params, "abtid", AbtIds)
        Dim ret As String = ""
        Dim SQL As String = "select Email from T_telvz_vwDienststellen where AbtId in (" & abtIdList & ") order by Email"
        Dim dtABT As DataTable = ds.RunQuery(SQL, params.ToArray)
        If dtABT.Rows.Count > 0 Then
            For Each dr As DataRow In dtABT.Rows
                Dim mail As String = dr("Email").ToString
                Try
                    ' Constructing a MailAddress throws for empty or malformed text, so such rows
                    ' are silently left out of the result.
                    Dim address As New System.Net.Mail.MailAddress(mail)
                    ret += dr("Email").ToString & ";"
                Catch ex As Exception
                End Try
            Next
        End If
        ret = ret.Trim(";")

        Do While ret.IndexOf(";;") > -1
            ret = ret.Replace(";;", ";")
        Loop

        Return ret
    End Function

    ''' <summary>
    ''' Returns the trimmed short name of a department, or "" when no row matches. A Nothing id is
    ''' queried as "".
    ''' </summary>
    Public Shared Function GetDienststelleNameFromAbtId(ds As TORTERIODataSource, AbtId As String)
        Dim ret As String = ""
        Dim SQL As String = "select AbtNameKurz from T_telvz_vwDienststellen where AbtId=@abtid"
        Dim dtABT As DataTable = ds.RunQuery(SQL, {ds.GetNewParameter("@abtid", If(AbtId, ""))})
        If dtABT.Rows.Count > 0 Then
            ret = Trim(dtABT.Rows(0).Item("AbtNameKurz").ToString)
        End If
        Return ret
    End Function

    ''' <summary>
    ''' Same as GetDienststelleNameFromAbtId, but returns the long name column.
    ''' </summary>
    Public Shared Function GetDienststelleLongNameFromAbtId(ds As TORTERIODataSource, AbtId As String)
        Dim ret As String = ""
        Dim SQL As String = "select AbtNameLang from T_telvz_vwDienststellen where AbtId=@abtid"
        Dim dtABT As DataTable = ds.RunQuery(SQL, {ds.GetNewParameter("@abtid", If(AbtId, ""))})
        If dtABT.Rows.Count > 0 Then
            ret = Trim(dtABT.Rows(0).Item("AbtNameLang").ToString)
        End If
        Return ret
    End Function

    ''' <summary>
    ''' Returns all employee-view rows for the given id. On a database error it shows a message box
    ''' and returns Nothing.
    ''' </summary>
    Public Shared Function GetMitarbeiterDaten(ds As TORTERIODataSource, UserId As String) As DataTable
        Try
            Dim sql As String = "select * from T_telvz_vwMitarbeiterErw where id=@id" & vbCrLf
            Dim dtABT As DataTable = ds.RunQuery(sql, {ds.GetNewParameter("@id", If(UserId, ""))})
            Return dtABT
        Catch ex As Exception
            MsgBox("Fehler beim Auslesen " & ex.Message, MsgBoxStyle.Critical)
            Return Nothing
        End Try

    End Function

    ''' <summary>
    ''' Finds the person responsible for one property's inventory in a given year and quarter,
    ''' returned as a seven-digit PNR, or "" when there is none.
    ''' </summary>
    Public Shared Function GetLIGInvBeauftragter(ds As TORTERIODataSource, RKVId As String, Jahr As String, Quartal As String)
        ' A bare six-character property id gets the object suffix, so "123456" becomes
        ' "123456-000" to match the stored LIEGID form.
        If RKVId.Length = 6 Then
            RKVId = RKVId & "-000"
        End If
        Dim ret As String = ""
        Dim sql As String = "select PNR from T_LIEGENSCHAFT_INVENTARISIERUNG where LIEGID=@liegid AND JAHR=@jahr AND QUARTAL=@quartal"
        Dim dtABT As DataTable = ds.RunQuery(sql, {ds.GetNewParameter("@liegid", RKVId), ds.GetNewParameter("@jahr", If(Jahr, "")), ds.GetNewParameter("@quartal", If(Quartal, ""))})
        If dtABT.Rows.Count > 0 Then
            ' The stored PNR field may hold a semicolon list; only its first entry is used. Split
            ' always returns at least one element, so index 0 exists.
            Dim Beauf As String() = dtABT.Rows(0).Item("PNR").ToString.Split(";")
            If Beauf.Length > 0 Then
                ret = Right("0000000" & Beauf(0), 7)
            End If
        End If

        ' An empty stored PNR pads to "0000000", which is turned back into "" so callers can test
        ' for empty.
        If ret = "0000000" Then
            ret = ""
        End If

        Return ret
    End Function
    ''' <summary>
    ''' True when at least one inventory row for this property, year and quarter has a non-zero
    ''' ABSCHLUSS. The property id is normalised the same way as in GetLIGInvBeauftragter.
    ''' </summary>
    Public Shared Function InventSubClosed(ds As TORTERIODataSource, RKVId As String, Jahr As String, Quartal As String) As Boolean
        If RKVId.Length = 6 Then
            RKVId = RKVId & "-000"
        End If

        Dim SQL As String = "SELECT count(*) FROM T_LIEGENSCHAFT_INVENTARISIERUNG WHERE ABSCHLUSS <> 0 AND LIEGID=@liegid AND JAHR=@jahr AND QUARTAL=@quartal"
        Dim ret As Integer = ds.GetValue(SQL, {ds.GetNewParameter("@liegid", RKVId), ds.GetNewParameter("@jahr", If(Jahr, "")), ds.GetNewParameter("@quartal", If(Quartal, ""))})

        Return ret > 0
    End Function
    ''' <summary>
    ''' True when any T_ABM_Zuw row for the year and RKV id has a non-zero abgeschlossen flag. A
    ''' NULL flag counts as 0.
    ''' </summary>
    Public Shared Function AbfallSubClosed(ds As TORTERIODataSource, RKVId As String, Jahr As String) As Boolean

        Dim SQL As String = "SELECT count(*) FROM T_ABM_Zuw WHERE JAHR=@jahr AND ISNULL(abgeschlossen,0) <> 0 AND RKV_ID=@rkvid"
        Dim ret As Integer = ds.GetValue(SQL, {ds.GetNewParameter("@jahr", If(Jahr, "")), ds.GetNewParameter("@rkvid", If(RKVId, ""))})

        Return ret > 0
    End Function

    ''' <summary>
    ''' Returns the semicolon list of active users who are linked to one of the given projects
    ''' through a group, who are also members of one of Gruppen, and who are not excluded. Exclusion
    ''' covers ExPNRs plus every member of ExGroups.
    ''' </summary>
    Public Shared Function GetPNRsFromProjectAndGroup(ds As TORTERIODataSource, RkvIds As String, Gruppen As String, ExPNRs As String, ExGroups As String) As String
        Dim SQLStd As String = ""
        Dim SQL As String = ""
        Dim params As New List(Of DbParameter)

        Dim RkvIdArray As String() = RkvIds.Split(";")
        For Each rkvid In RkvIdArray
            ' An id ending in "-000" is cut to its six-character property part, so all projects
            ' under that property match.
            If rkvid.EndsWith("-000") Then
                rkvid = rkvid.Substring(0, 6)
            End If
            ' Each id becomes a prefix test: left(RKV_KEY, LEN(@rkvN)) = @rkvN, so "123456"
            ' matches every key starting with "123456". An empty RkvIds gives one empty parameter
            ' with LEN 0, and that test matches every project.
            Dim rkvParam As String = AddInParameters(ds, params, "rkv", rkvid)
            SQLStd += "left(pr.RKV_KEY,LEN(" & rkvParam & "))=" & rkvParam & " OR "
        Next
        ' Removes the dangling " OR " left after the last condition.
        If SQLStd.EndsWith(" OR ") Then
            SQLStd = Left(SQLStd, SQLStd.Length - 4)
        End If

        SQL = ""
        ' Group ids are written directly into IN (...) lists, so semicolons are turned into the
        ' commas SQL needs.
        Gruppen = Gruppen.Replace(";", ",")
        ExGroups = ExGroups.Replace(";", ",")
        If Not ExGroups = String.Empty Then
            Dim addExPnrbyGroup = ""
            SQL = "select distinct us.PNR from ixUser as us" & vbCr
            ' ixXTab rows with XId 1 link a user (Id1) to a group (Id2), the same link that
            ' GetGroupIdsByUserID reads.
            SQL &= "inner join ixXTab as usXgr on usXgr.Id1=us.Id and usXgr.XId=1" & vbCr
            SQL &= "where usXgr.Id2 in (" & ExGroups & ")"

            Dim dtExPNR As DataTable = ds.RunQuery(SQL)
            For Each dr As DataRow In dtExPNR.Rows
                addExPnrbyGroup &= dr("PNR") & ";"
            Next
            ' Members with an empty PNR leave ";;" pairs, which are collapsed before the list is
            ' appended.
            Do While addExPnrbyGroup.IndexOf(";;") > -1
                addExPnrbyGroup = addExPnrbyGroup.Replace(";;", ";")
            Loop
            addExPnrbyGroup = addExPnrbyGroup.TrimEnd(";")
            ' Appending and then trimming ';' avoids a leading separator when ExPNRs was empty.
            ExPNRs &= ";" & addExPnrbyGroup
            ExPNRs = ExPNRs.Trim(";")
        End If
        ' An empty exclusion list still yields one parameter with an empty value, so "not in
        ' (...)" stays valid SQL and excludes only empty PNRs.
        Dim exPnrList As String = AddInParameters(ds, params, "expnr", ExPNRs)

        SQL = "select distinct us.PNR from ixUser as us" & vbNewLine
        SQL &= "inner join ixXTab as usXgr on usXgr.Id1=us.Id and usXgr.XId=1" & vbNewLine
        ' ixXTab rows with XId 4 link a project (Id1) to a group (Id2). Joining them to the user's
        ' groups gives the projects reachable through group membership.
        SQL &= "inner join ixXTab as grXpr on grXpr.Id2=usXgr.Id2 and grXpr.XId=4" & vbNewLine
        SQL &= "inner join fmsProject as pr on pr.Id=grXpr.id1" & vbNewLine
        SQL &= "where (" & SQLStd & ")" & vbNewLine

        SQL &= "and us.PNR in " & vbNewLine
        SQL &= "(select distinct us.PNR from ixUser as us" & vbNewLine
        SQL &= "inner join ixXTab as usXgr on usXgr.Id1=us.Id and usXgr.XId=1" & vbNewLine
        SQL &= "where usXgr.Id2 in (" & Gruppen & "))" & vbNewLine

        SQL &= "and us.PNR not in (" & exPnrList & ")" & vbNewLine
        SQL &= "and us.Status=10"
        Dim dt As DataTable = ds.RunQuery(SQL, params.ToArray)

        Dim ret As String = ""
        If dt.Rows.Count > 0 Then
            For Each dr As DataRow In dt.Rows
                ret &= dr("PNR") & ";"
            Next
        End If
        ret = ret.Trim(";")

        Do While ret.IndexOf(";;") > -1
            ret = ret.Replace(";;", ";")
        Loop

        Return ret
    End Function

    ''' <summary>
    ''' Same result shape as GetPNRsFromProjectAndGroup, but users are picked directly by their
    ''' ixUser IDs (UIDs, written into the SQL as given) instead of through projects. No Status
    ''' filter is applied here.
    ''' </summary>
    Public Shared Function GetPNRsFromHIDandGroup(ds As TORTERIODataSource, UIDs As String, Gruppen As String, ExPNRs As String, ExGroups As String) As String

        Dim SQL As String = ""
        Gruppen = Gruppen.Replace(";", ",")
        ExGroups = ExGroups.Replace(";", ",")
        If Not ExGroups = String.Empty Then
            Dim addExPnrbyGroup As String = ""
            SQL = "select distinct us.PNR from ixUser as us" & vbCr
            SQL &= "inner join ixXTab as usXgr on usXgr.Id1=us.Id and usXgr.XId=1" & vbCr
            SQL &= "where usXgr.Id2 in (" & ExGroups & ")"

            Dim dtExPNR As DataTable = ds.RunQuery(SQL)
            For Each dr As DataRow In dtExPNR.Rows
                addExPnrbyGroup &= dr("PNR") & ";"
            Next
            Do While addExPnrbyGroup.IndexOf(";;") > -1
                addExPnrbyGroup = addExPnrbyGroup.Replace(";;", ";")
            Loop
            addExPnrbyGroup = addExPnrbyGroup.TrimEnd(";")
            ExPNRs &= ";" & addExPnrbyGroup
            ExPNRs = ExPNRs.Trim(";")
        End If
        Dim params As New List(Of DbParameter)
        Dim exPnrList As String = AddInParameters(ds, params, "expnr", ExPNRs)

        SQL = "select distinct us.PNR from ixUser as us" & vbNewLine
        SQL &= "inner join ixXTab as usXgr on usXgr.Id1=us.Id and usXgr.XId=1" & vbNewLine
        ' UIDs is inserted verbatim, so it must already be a comma-separated list of numeric IDs.
        SQL &= "where us.ID in (" & UIDs & ")" & vbNewLine

        SQL &= "and us.PNR in " & vbNewLine
        SQL &= "(select distinct us.PNR from ixUser as us" & vbNewLine
        SQL &= "inner join ixXTab as usXgr on usXgr.Id1=us.Id and usXgr.XId=1" & vbNewLine
        SQL &= "where usXgr.Id2 in (" & Gruppen & "))" & vbNewLine

        SQL &= "and us.PNR not in (" & exPnrList & ")"
        Dim dt As DataTable = ds.RunQuery(SQL, params.ToArray)

        Dim ret As String = ""
        If dt.Rows.Count > 0 Then
            For Each dr As DataRow In dt.Rows
                ret &= dr("PNR") & ";"
            Next
        End If
        ret = ret.Trim(";")

        Do While ret.IndexOf(";;") > -1
            ret = ret.Replace(";;", ";")
        Loop

        Return ret
    End Function

    ''' <summary>
    ''' Returns the distinct MANAGEMENT_INT entries of a property or of one of its objects, joined
    ''' with ';'.
    ''' </summary>
    Public Shared Function GetObjManInt(ds As TORTERIODataSource, RkvId As String) As String

        Dim SQL As String = "SELECT MANAGEMENT_INT from T_OBJEKT where LIEGID=@liegid"
        Dim params As New List(Of DbParameter)
        ' The first six characters select the property. For longer ids, characters 8 to 10 (Mid is
        ' 1-based) are the object, so "123456-789" queries LIEGID "123456" and OBJID "789".
        params.Add(ds.GetNewParameter("@liegid", Left(RkvId, 6)))
        If Len(RkvId) > 6 Then
            SQL &= " AND (OBJID=@objid)"
            params.Add(ds.GetNewParameter("@objid", Mid(RkvId, 8, 3)))
        End If

        Dim dt As DataTable = ds.RunQuery(SQL, params.ToArray)
        Dim strManaging As String = ""
        For Each dr As DataRow In dt.Rows
            ' A stored value may itself be a semicolon list; all rows are concatenated first and
            ' split afterwards.
            strManaging &= dr("MANAGEMENT_INT") & ";"
        Next

        Do While strManaging.IndexOf(";;") > -1
            strManaging = strManaging.Replace(";;", ";")
        Loop

        Dim spl = strManaging.Split(";".ToCharArray, StringSplitOptions.RemoveEmptyEntries)
        If spl.Length > 0 Then
            ' Distinct keeps the first occurrence of each entry, so "1;2;1" becomes "1;2".
            Dim uniquelist = spl.Select(Function(pnr) pnr).Distinct()
            Dim result = Join(uniquelist.ToArray(), ";").TrimEnd(";"c)
            Return result
        Else
            Return ""
        End If

    End Function

    ''' <summary>
    ''' Reads the semicolon list of administrators for a catalog and removes every entry found among
    ''' the PNRs of the fixed group list passed to GetExPNRs. Any error, including a NULL
    ''' Administrators value, returns String.Empty.
    ''' </summary>
    Public Shared Function GetVerwalter(ds As TORTERIODataSource, CatalogId As Integer, BerId As Integer) As String
        Try
            Dim SQL As String = "SELECT Administrators from t_umw_definitionen where AutoID=" & CatalogId

            Dim ret As String = ds.GetValue(SQL)
            Dim ExPNRs As String = GetExPNRs(ds, "1657,1668")

            Dim dnrzkArray As String() = ret.Split(";")
            For Each dnrzk In dnrzkArray
                ' Matching is by substring: an entry is dropped when its text appears anywhere in
                ' the excluded list string, and Replace removes every occurrence of that text from
                ' ret.
                If Not dnrzk = String.Empty AndAlso ExPNRs.Contains(dnrzk) Then
                    ret = ret.Replace(dnrzk, "")
                End If
            Next

            ' Removed entries leave empty slots, which are collapsed and then trimmed from both
            ' ends.
            Do While ret.Contains(";;")
                ret = ret.Replace(";;", ";")
            Loop

            ret = ret.Trim(";")
            Return ret

        Catch ex As Exception
            Return String.Empty
        End Try

    End Function

    ''' <summary>
    ''' Returns the distinct PNRs of all users in the given groups, semicolon-separated, or
    ''' String.Empty when there are none. ExGroups is inserted verbatim as a comma list of group
    ''' IDs.
    ''' </summary>
    Public Shared Function GetExPNRs(ds As TORTERIODataSource, ExGroups As String) As String
        Dim ret As String = ""
        Dim SQL As String = "select distinct us.PNR from ixUser as us" & vbCr
        SQL &= "inner join ixXTab as usXgr on usXgr.Id1=us.Id and usXgr.XId=1" & vbCr
        SQL &= "where usXgr.Id2 in (" & ExGroups & ")"

        Dim dtExPNR As DataTable = ds.RunQuery(SQL)

        If Not dtExPNR Is Nothing AndAlso dtExPNR.Rows.Count > 0 Then
            For Each dr As DataRow In dtExPNR.Rows
                ret &= dr("PNR") & ";"
            Next
            Do While ret.IndexOf(";;") > -1
                ret = ret.Replace(";;", ";")
            Loop
            ret = ret.TrimEnd(";")
            Return ret
        Else
            Return String.Empty
        End If
    End Function
    ''' <summary>
    ''' Shorthand for the four-argument overload with group-based exclusion enabled.
    ''' </summary>
    Public Shared Function GetCatVerantwortung(ds As TORTERIODataSource, ItemId As Integer, Katalog As Boolean) As String
        Return GetCatVerantwortung(ds, ItemId, Katalog, True)
    End Function
    ''' <summary>
    ''' Reads the Verantwortung column for catalog items or the Bearbeiter column otherwise, then
    ''' removes entries in place. With UseGrpIDs, only entries found in the excluded-group PNR list
    ''' are removed, as in GetVerwalter. Without it, every non-empty entry's text is replaced away.
    ''' Errors return String.Empty.
    ''' </summary>
    Public Shared Function GetCatVerantwortung(ds As TORTERIODataSource, ItemId As Integer, Katalog As Boolean, UseGrpIDs As Boolean) As String
        Try
            Dim SQL As String = "SELECT " & If(Katalog, "Verantwortung", "Bearbeiter") & " from t_umw_items where AutoID=" & ItemId

            Dim ret As String = ds.GetValue(SQL)
            Dim ExPNRs As String = GetExPNRs(ds, "1657,1668")

            Dim dnrzkArray As String() = ret.Split(";")
            For Each dnrzk In dnrzkArray
                If UseGrpIDs Then
                    If Not dnrzk = String.Empty AndAlso ExPNRs.Contains(dnrzk) Then
                        ret = ret.Replace(dnrzk, "")
                    End If
                Else
                    If Not dnrzk = String.Empty Then
                        ret = ret.Replace(dnrzk, "")
                    End If
                End If
            Next

            Do While ret.Contains(";;")
                ret = ret.Replace(";;", ";")
            Loop

            ret = ret.Trim(";")
            Return ret

        Catch ex As Exception
            Return String.Empty
        End Try

    End Function
    ''' <summary>
    ''' Catalog items count as closed when Durchgefuehrt holds any non-empty value. Other items
    ''' count as closed when Quittiert reads "true" in any letter case. NULL means open.
    ''' </summary>
    Public Shared Function UwmItemClosed(ds As TORTERIODataSource, ItemId As Integer, Katalog As Boolean) As Boolean

        Dim SQL As String = "SELECT " & If(Katalog, "Durchgefuehrt", "Quittiert") & " from t_umw_items where AutoID=" & ItemId

        Dim ret = ds.GetValue(SQL)
        If IsDBNull(ret) Then
            Return False
        Else
            If Katalog Then
                Return ret <> String.Empty
            Else
                Return ret.ToString.ToLower = "true"
            End If
        End If
    End Function
    ''' <summary>
    ''' Works out whether an instance item's definition applies to its catalog's property. That is
    ''' the case when the definition's LiegID text contains the catalog LiegID, or when its object
    ''' type list contains the property's Objekttyp.
    ''' </summary>
    Public Shared Function UwmRRItemActive(ds As TORTERIODataSource, ItemId As Integer) As Boolean

        ' LIKE with a NULL operand is not true, so a missing definition, catalog or property lands
        ' in the else branch and yields False.
        Dim SQL As String = "select case when def.LiegID like '%'+reg.LiegID +'%' or def.objekttyp like '%'+lieg.Objekttyp+'%' then Convert(bit,'True') else Convert(bit,'False') end as Active from t_umw_items as ins" & vbNewLine
        SQL &= "left join t_umw_items as def on def.AutoID=ins.ItemIDRef" & vbNewLine
        SQL &= "left join T_UMW_DEFINITIONEN as reg on reg.AutoID=ins.CatalogID" & vbNewLine
        ' The property is found through the first six characters of the catalog's LiegID.
        SQL &= "left join T_LIEGENSCHAFT as lieg on lieg.LIEGID=LEFT(reg.LiegID,6)" & vbNewLine

        SQL &= "where ins.AutoID=" & ItemId
        Dim Active As Boolean = ds.GetValue(SQL)

        Return Active
    End Function

    ''' <summary>
    ''' Returns the Freigegeben flag of the instance's definition item, with NULL treated as False.
    ''' </summary>
    Public Shared Function UwmRRItemFreigegeben(ds As TORTERIODataSource, ItemId As Integer) As Boolean

        Dim SQL As String = "select ISNULL(def.Freigegeben,Convert(bit,'False')) from t_umw_items as ins" & vbNewLine
        SQL &= "left join t_umw_items as def on def.AutoID=ins.ItemIDRef" & vbNewLine

        SQL &= "where ins.AutoID=" & ItemId
        Dim Freigegeben As Boolean = ds.GetValue(SQL)

        Return Freigegeben
    End Function

    ''' <summary>
    ''' Returns the VerpflichtungWie text of an item through ToString.
    ''' </summary>
    Public Shared Function GetUmwUmsetzung(ds As TORTERIODataSource, ItemId As Integer) As String
        Dim SQL As String = "SELECT VerpflichtungWie FROM T_UMW_ITEMS WHERE AutoID=" & ItemId
        Dim UmsetzungBeschrieben As String = ds.GetValue(SQL).ToString
        Return UmsetzungBeschrieben
    End Function

    ''' <summary>
    ''' Returns the PNRs that acknowledged an item, each left-padded to seven characters, or an
    ''' empty list when none exist.
    ''' </summary>
    Public Shared Function GetBearbeiterQuittiert(ds As TORTERIODataSource, ItemAutoID As Integer) As List(Of String)
        Dim SQL As String = "SELECT PNR FROM T_UMW_ITEMS_QUITTIERT WHERE ItemAutoID=" & ItemAutoID
        Dim dt As DataTable = ds.RunQuery(SQL)
        If dt.Rows.Count > 0 Then
            Dim result As New List(Of String)
            For Each dr As DataRow In dt.Rows
                result.Add(Right("0000000" & dr("PNR").ToString, 7))
            Next
            Return result
        End If
        Return New List(Of String)
    End Function

    ''' <summary>
    ''' Returns the first counter row for the event and counter name, or Nothing. Nothing inputs are
    ''' queried as "".
    ''' </summary>
    Public Shared Function GetCounter(ds As TORTERIODataSource, EventID As String, CounterName As String) As DataRow
        Dim SQL As String = "SELECT * FROM T_PM_COUNTER WHERE EventID=@eventid AND CounterName=@cname"
        Dim dt As DataTable = ds.RunQuery(SQL, {ds.GetNewParameter("@eventid", If(EventID, "")), ds.GetNewParameter("@cname", If(CounterName, ""))})
        If dt.Rows.Count > 0 Then
            Return dt.Rows(0)
        End If
        Return Nothing
    End Function

    Public Shared Sub SaveCounter(ds As TORTERIODataSource, EventID As String, CounterName As String, CounterValue As Integer, Tag As String, Optional ID As Integer = 0)
        Dim SQL As String
        Dim params As New List(Of DbParameter)
        params.Add(ds.GetNewParameter("@eventid", EventID))
        params.Add(ds.GetNewParameter("@cname", CounterName))
        params.Add(ds.GetNewParameter("@cvalue", CounterValue))
        params.Add(ds.GetNewParameter("@tag", Tag))
        params.Add(ds.GetNewParameter("@id", ID))
        If ID > 0 Then
            SQL = "UPDATE T_PM_COUNTER SET EventID=@eventid, CounterName=@cname, CounterValue=@cvalue, Tag=@tag WHERE ID=@id"
        Else
            SQL = "INSERT INTO T_PM_COUNTER (EventID, CounterName, CounterValue, Tag) Values (@eventid, @cname, @cvalue, @tag)"
        End If
        ds.ExcecuteNonQuery(SQL, params.ToArray)
    End Sub

    ''' <summary>
    ''' Deletes one counter by its row ID.
    ''' </summary>
    Public Shared Sub ClearCounter(ds As TORTERIODataSource, ID As Integer)
        Dim SQL As String = "DELETE FROM T_PM_COUNTER WHERE ID=" & ID
        ds.ExcecuteNonQuery(SQL)
    End Sub

    ''' <summary>
    ''' Deletes every counter row with the given event and name.
    ''' </summary>
    Public Shared Sub ClearCounter(ds As TORTERIODataSource, EventID As String, CounterName As String)
        Dim SQL As String = "DELETE FROM T_PM_COUNTER WHERE EventID=@eventid AND CounterName=@cname"
        ds.ExcecuteNonQuery(SQL, {ds.GetNewParameter("@eventid", If(EventID, "")), ds.GetNewParameter("@cname", If(CounterName, ""))})
    End Sub

    ''' <summary>
    ''' Column is inserted verbatim as a column name. The project counts as closed when that
    ''' column's value reads "true"; DBNull becomes "" and gives False.
    ''' </summary>
    Public Shared Function ProjClosed(ds As TORTERIODataSource, ProjektNR As String, Column As String) As Boolean
        Dim SQL As String = "SELECT " & Column & " FROM T_BAUP_PROJEKTDATEN WHERE Projektnr=@projektnr"
        Return ds.GetValue(SQL, {ds.GetNewParameter("@projektnr", If(ProjektNR, ""))}).ToString.ToLower = "true"
    End Function

    ''' <summary>
    ''' True when the Plandaten_Bestand column returned for the project is not DBNull.
    ''' </summary>
    Public Shared Function ProjBestandsplandatenClosed(ds As TORTERIODataSource, ProjektNR As String) As Boolean
        Dim SQL As String = "SELECT Plandaten_Bestand FROM T_BAUP_PROJEKTDATEN WHERE Projektnr=@projektnr"
        Return Not IsDBNull(ds.GetValue(SQL, {ds.GetNewParameter("@projektnr", If(ProjektNR, ""))}))
    End Function

    ''' <summary>
    ''' Queues an e-mail as a T_PM_EMAIL row with ignoreMail 0, sendMail set from AutoSend and
    ''' CRDATE set to the server time, and returns its ID. The ID is needed for InsertMailParam and
    ''' InsertMailAttachment.
    ''' </summary>
    Public Shared Function InsertMail(ds As TORTERIODataSource, EventRowId As Integer, EventId As String, WFId As String, EMailTo As String, EMailCC As String, EMailBCC As String, EMailFrom As String, EMailReply As String, Subject As String, Template As String, SMTPServer As String, SMTPPort As Integer, Optional AutoSend As Boolean = False) As Integer
        Dim SQL As String
        Dim params As New List(Of DbParameter)
        params.Add(ds.GetNewParameter("@evrowid", EventRowId))
        params.Add(ds.GetNewParameter("@evid", EventId))
        params.Add(ds.GetNewParameter("@wfid", WFId))
        params.Add(ds.GetNewParameter("@to", EMailTo))
        params.Add(ds.GetNewParameter("@cc", EMailCC))
        params.Add(ds.GetNewParameter("@bcc", EMailBCC))
        params.Add(ds.GetNewParameter("@from", EMailFrom))
        params.Add(ds.GetNewParameter("@reply", EMailReply))
        params.Add(ds.GetNewParameter("@subject", Subject))
        params.Add(ds.GetNewParameter("@template", Template))
        params.Add(ds.GetNewParameter("@server", SMTPServer))
        params.Add(ds.GetNewParameter("@port", SMTPPort))
        params.Add(ds.GetNewParameter("@send", AutoSend))
        SQL = "INSERT INTO T_PM_EMAIL (EventRowId, EventId, WFId, EMailTo, EMailCC, EMailBCC, EMailFrom, EMailReply, Subject, Template, SMTPServer, SMTPPort, ignoreMail, sendMail, CRDATE)" & vbCrLf
        SQL &= "VALUES (@evrowid, @evid, @wfid, @to, @cc, @bcc, @from, @reply, @subject, @template, @server, @port, 0, @send, GETDATE())"
        ds.ExcecuteNonQuery(SQL, params.ToArray)
        ' The new ID is read back as the highest ID for this EventId. It is therefore the row just
        ' written only while no later row for the same event exists.
        SQL = "SELECT MAX(ID) FROM T_PM_EMAIL WHERE EventId=@evid"
        Return ds.GetValue(SQL, {ds.GetNewParameter("@evid", If(EventId, ""))})
    End Function

    ''' <summary>
    ''' Changes whether a queued mail is picked up by GetMailToSend.
    ''' </summary>
    Public Shared Sub UpdateMailSend(ds As TORTERIODataSource, rowId As Integer, send As Boolean)
        ds.ExcecuteNonQuery("UPDATE T_PM_EMAIL set sendMail = @send where ID = @id", {ds.GetNewParameter("@id", rowId), ds.GetNewParameter("@send", send)})
    End Sub

    ''' <summary>
    ''' True when any mail row exists for the event, whether sent or not.
    ''' </summary>
    Public Shared Function EmailExists(ds As TORTERIODataSource, EventID As String) As Boolean
        Dim SQL As String = "SELECT * FROM T_PM_EMAIL WHERE EventId = @evid"
        Dim dt As DataTable = ds.RunQuery(SQL, {ds.GetNewParameter("@evid", If(EventID, ""))})
        Return dt.Rows.Count > 0
    End Function

    ''' <summary>
    ''' Adds one name/value pair to a queued mail.
    ''' </summary>
    Public Shared Sub InsertMailParam(ds As TORTERIODataSource, MailRowId As Integer, Name As String, Value As String)
        Dim SQL As String = "INSERT INTO T_PM_EMAIL_PARAM (EmailRowId, Name, Value) Values (@emid, @name, @value)"
        Dim params As New List(Of DbParameter)
        params.Add(ds.GetNewParameter("@emid", MailRowId))
        params.Add(ds.GetNewParameter("@name", Name))
        ' String.Format with "{0}" turns a Nothing value into "" before it is stored.
        params.Add(ds.GetNewParameter("@value", String.Format("{0}", Value)))
        ds.ExcecuteNonQuery(SQL, params.ToArray)
    End Sub

    ''' <summary>
    ''' Stores an attachment's file name and raw bytes against a queued mail's row ID.
    ''' </summary>
    Public Shared Sub InsertMailAttachment(ds As TORTERIODataSource, MailRowId As Integer, fileName As String, fileData As Byte())
        Dim SQL As String = "INSERT INTO T_PM_EMAIL_ATTACHMENTS (EmailRowId, Filename, FileData) Values (@emid, @filename, @filedata)"
        Dim params As New List(Of DbParameter)
        params.Add(ds.GetNewParameter("@emid", MailRowId))
        params.Add(ds.GetNewParameter("@filename", fileName))
        params.Add(ds.GetNewParameter("@filedata", fileData))
        ds.ExcecuteNonQuery(SQL, params.ToArray)
    End Sub

    ''' <summary>
    ''' Returns the mails that are due: sendMail set, not ignored and no sendDATE yet. Each row is
    ''' enriched with the event's area, sub-area and GroupEMails flag, with defaults when no event
    ''' or mapping matches.
    ''' </summary>
    Public Shared Function GetMailToSend(ds As TORTERIODataSource) As DataTable
        Dim SQL As String = "SELECT em.*,isnull(ev.Bereich,'kein Bereich') as Bereich,isnull(ev.SubBereich,'kein Subbereich') as SubBereich,isnull(evm.GroupEmails,0) as GroupEMails FROM T_PM_EMAIL as em" & vbCrLf
        SQL &= "left JOIN T_PM_EVROOT as ev on em.EventRowId = ev.ID" & vbCrLf
        ' The mapping is matched with LIKE, so map rows may hold patterns. When several map rows
        ' match, the mail appears once per match.
        SQL &= "left JOIN T_PM_EVROOT_MAP as evm on ev.Bereich like evm.Bereich AND ev.SubBereich like evm.SubBereich" & vbCrLf
        SQL &= "WHERE em.sendMail=1 AND em.ignoreMail=0 AND em.sendDATE is NULL" & vbCrLf
        Dim dt As DataTable = ds.RunQuery(SQL)
        Return dt
    End Function

    ''' <summary>
    ''' Returns all parameter rows of one queued mail.
    ''' </summary>
    Public Shared Function GetMailParams(ds As TORTERIODataSource, ID As Integer) As DataTable
        Dim SQL As String = "SELECT * FROM T_PM_EMAIL_PARAM WHERE EmailRowId=" & ID
        Dim dt As DataTable = ds.RunQuery(SQL)
        Return dt
    End Function
    ''' <summary>
    ''' Returns the stored attachment rows of one queued mail.
    ''' </summary>
    Public Shared Function GetMailAttachments(ds As TORTERIODataSource, mailId As Integer) As DataTable
        Dim dt As DataTable = ds.RunQuery("select * from t_pm_email_attachments where EmailRowId=@id", {ds.GetNewParameter("@id", mailId)})
        Return dt
    End Function
    ''' <summary>
    ''' Returns the parameter rows whose name starts with "ATT_DocIDs", which hold document
    ''' references rather than stored bytes.
    ''' </summary>
    Public Shared Function GetMailAttachmentsDocIDs(ds As TORTERIODataSource, mailId As Integer) As DataTable
        Dim dt As DataTable = ds.RunQuery("select * from t_pm_email_param where EmailRowId=@id and Name like 'ATT_DocIDs%'", {ds.GetNewParameter("@id", mailId)})
        Return dt
    End Function

    ''' <summary>
    ''' Marks a failed mail by setting sendDATE to a fixed past marker date plus the error text. The
    ''' row then leaves GetMailToSend but can still be told apart from real send times.
    ''' </summary>
    Public Shared Sub SetMailFaultDate(ds As TORTERIODataSource, ID As Integer, Fehler As String)
        Dim fehlerDat = New Date(2000, 1, 1)
        Dim params As New List(Of DbParameter)
        params.Add(ds.GetNewParameter("@date", fehlerDat))
        params.Add(ds.GetNewParameter("@id", ID))
        params.Add(ds.GetNewParameter("@fehler", Fehler))

        Dim SQL As String = "UPDATE T_PM_EMAIL SET sendDATE=@date, Errormessage=@fehler WHERE ID=@id"
        ds.ExcecuteNonQuery(SQL, params.ToArray)
    End Sub

    ''' <summary>
    ''' Stamps the server's current time as the send date, which removes the mail from
    ''' GetMailToSend.
    ''' </summary>
    Public Shared Sub SetMailSendDate(ds As TORTERIODataSource, ID As Integer)
        Dim SQL As String = "UPDATE T_PM_EMAIL SET sendDATE=GETDATE() WHERE ID=" & ID
        ds.ExcecuteNonQuery(SQL)
    End Sub
    ''' <summary>
    ''' Parses a 14-digit yyyyMMddHHmmss string by fixed positions: characters 0–3 year, 4–5 month,
    ''' 6–7 day, 8–9 hour, 10–11 minute, 12–13 second. Nothing or "" returns Nothing, which is
    ''' Date's default value. Shorter strings throw.
    ''' </summary>
    Public Shared Function FromX14Date(datestr As String) As Date
        If Not datestr Is Nothing AndAlso datestr <> "" Then
            Dim d As New Date(datestr.Substring(0, 4), datestr.Substring(4, 2), datestr.Substring(6, 2), datestr.Substring(8, 2), datestr.Substring(10, 2), datestr.Substring(12, 2))
            Return d
        End If
        Return Nothing
    End Function
    ''' <summary>
    ''' An 8-digit yyyyMMdd string is parsed by position, and "00000000" gives the default Date. A
    ''' string containing a dot goes through VB's culture-dependent string-to-date conversion
    ''' instead. Nothing input throws at Contains.
    ''' </summary>
    Public Shared Function FromX8Date(datestr As String) As Date
        If Not datestr.Contains(".") Then
            If Not datestr = "00000000" Then
                Dim d As New Date(datestr.Substring(0, 4), datestr.Substring(4, 2), datestr.Substring(6, 2))
                Return d
            End If
        Else
            Dim d As Date = datestr
            Return d
        End If
        Return Nothing
    End Function
    ''' <summary>
    ''' Like FromX8Date for the compact form only. Dotted, too short or empty input returns the
    ''' default Date, and any parse error is swallowed with the same result.
    ''' </summary>
    Public Shared Function TryFromX8Date(datestr As String) As Date
        Try
            If Not datestr Is Nothing AndAlso Not datestr Is String.Empty AndAlso Not datestr.Contains(".") AndAlso datestr.Length >= 8 Then
                If Not datestr = "00000000" Then
                    Dim d As New Date(datestr.Substring(0, 4), datestr.Substring(4, 2), datestr.Substring(6, 2))
                    Return d
                End If
            End If
        Catch ex As Exception
        End Try

        Return Nothing
    End Function
    ''' <summary>
    ''' Inverse of FromX8Date for the compact form.
    ''' </summary>
    Public Shared Function ToX8Date(d As Date) As String
        Return d.ToString("yyyyMMdd")
    End Function
    ''' <summary>
    ''' Inverse of FromX14Date.
    ''' </summary>
    Public Shared Function ToX14Date(d As Date) As String
        Return d.ToString("yyyyMMddHHmmss")
    End Function
    ''' <summary>
    ''' Same day as ToX14Date, but the time part is always "000000".
    ''' </summary>
    Public Shared Function ToX14DateNulled(d As Date) As String
        Return d.ToString("yyyyMMdd") & "000000"
    End Function

    ''' <summary>
    ''' Expects "dd.MM.yyyy": the day from characters 0–1, the month from 3–4 and the year from the
    ''' last four. Any failure is wrapped in an ArgumentException that quotes the input and keeps
    ''' the original exception as inner.
    ''' </summary>
    Public Shared Function FromReadableDate(s As String) As Date
        Try
            Return New Date((Right(s, 4)), s.Substring(3, 2), s.Substring(0, 2))
        Catch ex As Exception
            Throw New ArgumentException(String.Format("Fehler beim umwandeln des Strings '{0}' in ein Datum.", s), ex)
        End Try
    End Function
    ''' <summary>
    ''' Inverse of FromReadableDate.
    ''' </summary>
    Public Shared Function ToReadableDate(d As Date) As String
        Return d.ToString("dd.MM.yyyy")
    End Function

    ''' <summary>
    ''' Builds a "yyyyMMdd_HHmmss"-shaped stamp from the local clock, zero-padding every part to two
    ''' digits: eight digits, an underscore, then six digits.
    ''' </summary>
    Public Shared Function GetTimestamp(ds As TORTERIODataSource) As String

        Try
            Dim timestamp As String = Now.Year & Right("00" & Now.Month, 2) & Right("00" & Now.Day, 2) & "_" & Right("00" & Now.Hour, 2) & Right("00" & Now.Minute, 2) & Right("00" & Now.Second, 2)
            Return timestamp
        Catch ex As Exception
            LogHandler.ShowError(GetType(FMCommon), "Fehler  " & vbNewLine & ex.Message, ex)
        End Try

        Return Nothing
    End Function

#Region "recursive iterator"
    ''' <summary>
    ''' Flattens a tree into one list. The items of each level come first, followed by each item's
    ''' descendants in turn, so roots A, B with child A1 under A give A, B, A1. A Nothing from the
    ''' selector marks a leaf. Source is enumerated twice, and the structure must be acyclic for the
    ''' recursion to end.
    ''' </summary>
    Public Shared Function IterH(Of T)(source As IEnumerable(Of T), selector As Func(Of T, IEnumerable(Of T))) As IEnumerable(Of T)
        Dim allin As New List(Of T)
        allin.AddRange(source)
        For Each item As T In source
            Dim subitems As IEnumerable(Of T) = selector.Invoke(item)
            If Not subitems Is Nothing Then
                allin.AddRange(IterH(subitems, selector))
            End If
        Next
        Return allin
    End Function

    ''' <summary>
    ''' Non-generic form of the same flattening, collected in an ArrayList. Each element is cast to
    ''' T as it is enumerated.
    ''' </summary>
    Public Shared Function IterH(Of T)(source As IEnumerable, selector As Func(Of T, IEnumerable)) As IEnumerable
        Dim allin As New ArrayList
        allin.AddRange(source)
        For Each item As T In source
            Dim subitems As IEnumerable = selector.Invoke(item)
            If Not subitems Is Nothing Then
                allin.AddRange(IterH(Of T)(subitems, selector))
            End If
        Next
        Return allin
    End Function

    ''' <summary>
    ''' Flattens a tree into a dictionary from key(item) to item, level by level. Dictionary.Add
    ''' throws when two items anywhere in the tree share a key.
    ''' </summary>
    Public Shared Function IterHDic(Of T, TKey)(source As IEnumerable(Of T), selector As Func(Of T, IEnumerable(Of T)), key As Func(Of T, TKey)) As IDictionary(Of TKey, T)
        Dim result As New Dictionary(Of TKey, T)
        For Each item As T In source
            result.Add(key(item), item)
        Next

        For Each item As T In source
            Dim subitems As IEnumerable(Of T) = selector.Invoke(item)
            If Not subitems Is Nothing Then
                Dim subdic As IDictionary(Of TKey, T) = IterHDic(subitems, selector, key)
                For Each itemKey In subdic.Keys
                    result.Add(itemKey, subdic(itemKey))
                Next
            End If
        Next

        Return result
    End Function
#End Region

    ''' <summary>
    ''' Converts a value for storing in a nullable integer column. "5" gives 5, while "0", "-1",
    ''' non-numeric text, Nothing and DBNull all give DBNull. The -1 case matches the placeholder
    ''' row inserted by InsertLeerzeileToDatatable.
    ''' </summary>
    Public Shared Function CorrektIntegerNullToDBNull(value As Object) As Object
        Dim testInt As Integer = 0
        If Not IsDBNull(value) AndAlso Integer.TryParse(value, testInt) Then
            If testInt = -1 OrElse testInt = 0 Then
                Return DBNull.Value
            Else
                Return testInt
            End If
        End If
        Return DBNull.Value
    End Function

    ''' <summary>
    ''' Returns the PNR of the person named in the first object row of a property, or "". CAFM_BETR
    ''' is compared with its semicolons removed, and an object without a matching person yields ""
    ''' through DBNull.ToString.
    ''' </summary>
    Public Shared Function GetCAFMBetreuerByRKV_ID(ds As TORTERIODataSource, rkv_id As String) As String
        Dim sql = "select CAFM_BETR,LIEGID ,rtrim(IDENT) AS ident,pnr from T_OBJEKT left join T_FMS_Person on replace(T_OBJEKT.CAFM_BETR,';','') = T_FMS_Person.PNR where LIEGID = @liegid"
        Dim dt As DataTable = ds.RunQuery(sql, {ds.GetNewParameter("@liegid", If(rkv_id, ""))})
        Dim dr As DataRow = If(dt IsNot Nothing AndAlso dt.Rows.Count > 0, dt.Rows(0), Nothing)
        If Not dr Is Nothing Then
            Return dr("pnr").ToString
        End If
        Return ""
    End Function
    ''' <summary>
    ''' Takes the responsible PNR of the first SAP project whose Projektdefinition ends with
    ''' ProjektNr. The stored value drops its last character and is left-padded to seven, so
    ''' "1234567" becomes "0123456". A stored value must have at least one character.
    ''' </summary>
    Public Shared Function GetBauprojektsleiterPNR(ds As TORTERIODataSource, ProjektNr As String) As String
        Dim SQL As String = "SELECT Top 1 Veranw_PNR from T_BAUP_SAP_PROJEKTE where Projektdefinition like '%' + @projektnr"
        Dim PNRId As Object = ds.GetValue(SQL, {ds.GetNewParameter("@projektnr", If(ProjektNr, ""))})

        If Not PNRId Is Nothing AndAlso Not IsDBNull(PNRId) Then
            PNRId = Right("0000000" & CStr(PNRId).Substring(0, CStr(PNRId).Length - 1), 7)
            Return PNRId
        Else
            Return ""
        End If
    End Function
    ''' <summary>
    ''' Returns the RKV_ID of a construction project as text.
    ''' </summary>
    Public Shared Function GetRKVIdFromProject(ds As TORTERIODataSource, ProjektNr As String) As String
        Dim SQL As String = "SELECT RKV_ID FROM T_BAUP_PROJEKTDATEN WHERE Projektnr=@projektnr"
        Return ds.GetValue(SQL, {ds.GetNewParameter("@projektnr", If(ProjektNr, ""))}).ToString
    End Function
    ''' <summary>
    ''' Returns the head of department assigned to a site manager's PNR through the assignment
    ''' table, or "" when none is set.
    ''' </summary>
    Public Shared Function GetRefLeiterPNR(ds As TORTERIODataSource, BauleiterPNR As String) As String
        Dim SQL As String = "SELECT RefLeiter.ReferatsleiterPNR FROM T_BAUP_REFERATSLEITER as RefLeiter left join T_BAUP_REFERATSZUWEISUNGEN as RefZuw on RefZuw.ReferatsleiterID=RefLeiter.AutoID where RefZuw.BauleiterPNR=@pnr"
        Dim PNRId As Object = ds.GetValue(SQL, {ds.GetNewParameter("@pnr", If(BauleiterPNR, ""))})

        If Not PNRId Is Nothing AndAlso Not IsDBNull(PNRId) Then
            Return PNRId
        Else
            Return ""
        End If
    End Function

    ''' <summary>
    ''' Returns the project name as text.
    ''' </summary>
    Public Shared Function GetProjektName(ds As TORTERIODataSource, ProjektNR As String) As String
        Dim SQL As String = "SELECT Projektname FROM T_BAUP_PROJEKTDATEN WHERE Projektnr=@projektnr"
        Return ds.GetValue(SQL, {ds.GetNewParameter("@projektnr", If(ProjektNR, ""))}).ToString
    End Function

    ''' <summary>
    ''' True when any ImmoReports submission event for the property carries a LIGInvEingabe
    ''' parameter with the same year and quarter. Each event's parameter is loaded separately until
    ''' the first match.
    ''' </summary>
    Public Shared Function ImmoReportsEventExistsForSubmission(ds As TORTERIODataSource, RKVId As String, Year As Integer, Quartal As Integer) As Boolean
        Dim events = PMClient.GetEvents(ds, "ImmoReports", "Submission", RKVId)
        Dim result As Boolean = False
        If Not events Is Nothing Then
            For Each e In events.Values
                Dim param = PMClient.GetEventParam(Of LIGInvEingabe)(ds, e.EventId)
                If Not param Is Nothing Then
                    If param.Year = Year AndAlso param.Quartal = Quartal Then
                        result = True
                        Exit For
                    End If
                End If
            Next
        End If
        Return result
    End Function

    ''' <summary>
    ''' Same as ImmoReportsEventExistsForSubmission for waste events, matching the year only.
    ''' </summary>
    Public Shared Function AbfallEventExistsForSubmission(ds As TORTERIODataSource, RKVId As String, Year As Integer) As Boolean
        Dim events = PMClient.GetEvents(ds, "Abfall", "Submission", RKVId)
        Dim result As Boolean = False
        If Not events Is Nothing Then
            For Each e In events.Values
                Dim param = PMClient.GetEventParam(Of AbfallEingabe)(ds, e.EventId)
                If Not param Is Nothing Then
                    If param.Year = Year Then
                        result = True
                        Exit For
                    End If
                End If
            Next
        End If
        Return result
    End Function

    ''' <summary>
    ''' Returns the PNR stored for an ixuser ID.
    ''' </summary>
    Public Shared Function GetPNRbyUID(ds As TORTERIODataSource, UID As Integer) As String
        Return ds.GetValue("SELECT PNR from ixuser where ID=" & UID)
    End Function

    ''' <summary>
    ''' The stored PNR is padded to seven characters before comparison, so the argument must be in
    ''' padded form: "0001234" matches stored "1234" as well as "0001234". GetProjectsByPNR checks
    ''' HasValue on the result.
    ''' </summary>
    Public Shared Function GetUIDbyPNR(ds As TORTERIODataSource, PNR As String) As Integer?
        Dim result = ds.GetValue("SELECT ID from ixuser where RIGHT('0000000' + PNR,7)=@pnr", {ds.GetNewParameter("@pnr", If(PNR, ""))})
        Return result
    End Function

    ''' <summary>
    ''' Resolves a semicolon list of padded PNRs to a semicolon list of ixuser IDs, splitting the
    ''' list on the server with dbo.spSplitString.
    ''' </summary>
    Public Shared Function GetUIDsbyPNRs(ds As TORTERIODataSource, pnr As String) As String
        Dim uids As String = String.Empty

        Dim dt As DataTable = ds.RunQuery("SELECT ID from ixuser where RIGHT('0000000' + PNR,7) in (select * from dbo.spSplitString(@PNRs,';'))", {ds.GetNewParameter("@PNRs", pnr)})
        ' The null-conditional makes a missing table evaluate to Nothing, which the If treats as
        ' false.
        If dt?.Rows.Count > 0 Then
            For Each r In dt.Rows
                Dim value = r("ID").ToString
                If Not String.IsNullOrWhiteSpace(value) Then
                    uids &= value & ";"
                End If
            Next
            uids = uids.TrimEnd(";"c)
        End If

        Return uids
    End Function

    ''' <summary>
    ''' Matches by suffix (LIKE '%' + pnr), so "1234" also finds "0001234". Among several hits, the
    ''' row with the highest DVERNR is returned.
    ''' </summary>
    Public Shared Function GetPerson(ds As TORTERIODataSource, PNR As String) As DataRow
        Dim dt As DataTable = ds.RunQuery("select * from T_FMS_Person where PNR like '%' + @pnr order by DVERNR desc", {ds.GetNewParameter("@pnr", If(PNR, ""))})
        If dt.Rows.Count > 0 Then
            Return dt.Rows(0)
        End If
        Return Nothing
    End Function

    ''' <summary>
    ''' Exact PNR match against ixuser, without padding.
    ''' </summary>
    Public Shared Function PersonInixUser(ds As TORTERIODataSource, PNR As String) As Boolean
        Dim dt As DataTable = ds.RunQuery("select * from ixuser where PNR=@pnr", {ds.GetNewParameter("@pnr", If(PNR, ""))})
        Return dt.Rows.Count > 0
    End Function

    ''' <summary>
    ''' True when the user's DSTNRZK in ixuser differs from the one in T_FMS_Person. Users without a
    ''' person row are not counted, because comparisons with NULL are not true.
    ''' </summary>
    Public Shared Function GetDSTNRZKChanged(ds As TORTERIODataSource, PNR As String) As Boolean
        Dim sql As String = "select ixus.DSTNRZK, pers.DSTNRZK from ixuser ixus" & vbNewLine
        sql &= "left join T_FMS_Person as pers on pers.PNR=ixus.PNR" & vbNewLine
        sql &= "where ixus.DSTNRZK <> pers.DSTNRZK and ixus.PNR=@pnr"
        Dim dt As DataTable = ds.RunQuery(sql, {ds.GetNewParameter("@pnr", If(PNR, ""))})

        Return dt.Rows.Count > 0
    End Function

    ''' <summary>
    ''' Lists the distinct policy descriptions reachable from a user: XId 1 rows go from user to
    ''' group, XId 9 rows from group to policy. Left joins keep a NULL description row for users
    ''' without groups.
    ''' </summary>
    Public Shared Function GetRightsByPNR(ds As TORTERIODataSource, PNR As String) As DataTable
        Dim sql As String = "SELECT distinct ri.Description from ixuser as us" & vbNewLine
        sql &= "left join ixxtab as usgr on usgr.id1=us.id and usgr.xid=1" & vbNewLine
        sql &= "left join ixxtab as grri on grri.id1=usgr.id2 and grri.xid=9" & vbNewLine
        sql &= "left join t_rkvvsecpolicy as ri on ri.id=grri.id2" & vbNewLine
        sql &= "where us.pnr=@pnr"
        Return ds.RunQuery(sql, {ds.GetNewParameter("@pnr", If(PNR, ""))})
    End Function

    ''' <summary>
    ''' Returns the properties and classid-2 projects the current user may read under providedName,
    ''' named from Wirtschaftskoerper or else the project name. Results are cached per user and
    ''' name.
    ''' </summary>
    Public Shared Function GetAssignedLiegsFromCurrentUser(ds As TORTERIODataSource, secProvider As ISecurityProvider, providedName As String) As DataTable
        Dim UserID = secProvider.CurrentUser.ID
        ' The outer dictionary is created on first use, before the lock is taken.
        If AssignedLiegsFromCurrentUser Is Nothing Then
            AssignedLiegsFromCurrentUser = New Dictionary(Of Integer, Dictionary(Of String, DataTable))
        End If
        ' Holding the lock while querying and filtering means each user and name pair is built
        ' once, even when calls overlap.
        SyncLock AssignedLiegsFromCurrentUser
            If Not AssignedLiegsFromCurrentUser.ContainsKey(UserID) Then
                AssignedLiegsFromCurrentUser.Add(UserID, New Dictionary(Of String, DataTable))
            End If

            If Not AssignedLiegsFromCurrentUser(UserID).ContainsKey(providedName) Then
                Dim SQL As String = ""
                SQL &= "SELECT " & vbCrLf
                SQL &= "COALESCE(lieg.Wirtschaftskoerper,fms.Name) as [Name]," & vbCrLf
                SQL &= "COALESCE(lieg.Wirtschaftskoerper,fms.NameSORT) as NameSort," & vbCrLf
                SQL &= "liegIdAll.RKV_KEY " & vbCrLf
                SQL &= "FROM" & vbCrLf
                SQL &= "(" & vbCrLf
                SQL &= vbTab & "select liegid as RKV_KEY" & vbCrLf
                SQL &= vbTab & "from T_LIEGENSCHAFT" & vbCrLf
                SQL &= vbTab & "union" & vbCrLf
                SQL &= vbTab & "select  RKV_KEY from fmsproject where classid=2 " & vbCrLf
                SQL &= ") AS liegIdAll" & vbCrLf
                SQL &= "LEFT JOIN T_LIEGENSCHAFT lieg ON liegIdAll.RKV_KEY = lieg.LIEGID" & vbCrLf
                SQL &= "LEFT JOIN fmsProject fms ON liegIdAll.RKV_KEY = fms.RKV_KEY" & vbCrLf
                SQL &= "order by namesort" & vbCrLf

                Dim dtReturn As DataTable = ds.RunQuery(SQL)

                For Each dr As DataRow In dtReturn.Rows
                    ' Each key is checked separately against the inherited, project-dependent
                    ' policy of the provided name.
                    Dim policy = secProvider.GetInheritedSecPolicyProjectDependend(providedName, dr("RKV_KEY").ToString)
                    If Not policy.AllowRead Then
                        ' Delete only marks an unchanged row, so the For Each keeps running.
                        ' AcceptChanges below then removes the marked rows for good.
                        dr.Delete()
                    End If
                Next

                dtReturn.AcceptChanges()

                AssignedLiegsFromCurrentUser(UserID).Add(providedName, dtReturn)
            End If

        End SyncLock
        ' The same cached DataTable instance is returned on every call, so a caller that changes
        ' it also changes what later callers see.
        Return AssignedLiegsFromCurrentUser(UserID)(providedName)
    End Function

    ''' <summary>
    ''' Turns a comma-separated ID list, inserted verbatim, into the sorted order numbers joined
    ''' with "_". Empty input or no hits gives "".
    ''' </summary>
    Public Shared Function GetAuftragsnummernbyIDs(ds As TORTERIODataSource, secProvider As ISecurityProvider, auftids As String) As String

        Dim ret = ""

        If Not auftids = "" Then
            Dim SQL = "select Auftragsnummer from ATV_Auftrag where ID in (" & auftids & ") and Auftragsnummer is not null order by Auftragsnummer"
            Dim dt As DataTable = ds.RunQuery(SQL)
            If dt.Rows.Count > 0 Then
                For Each dr As DataRow In dt.Rows
                    ret &= dr("Auftragsnummer") & "_"
                Next
                ret = ret.TrimEnd("_")
            End If
        End If

        Return ret
    End Function

    ''' <summary>
    ''' Like GetAssignedLiegsFromCurrentUser but for objects, with keys built as "liegid-objid" plus
    ''' classid-3 projects, and without caching. Permissions come from the plug-in manager's current
    ''' security provider, not from the secProvider argument.
    ''' </summary>
    Public Shared Function GetAssignedObjekteFromCurrentUser(ds As TORTERIODataSource, secProvider As ISecurityProvider, providedName As String) As DataTable
        Dim SQL = ""
        SQL &= "select bez as [Name],bez as NameSort, liegid + '-' + objid as RKV_KEY" & vbCrLf
        SQL &= "from T_OBJEKT" & vbCrLf
        ' UNION also removes duplicate rows between the object table and the projects.
        SQL &= "union" & vbCrLf
        SQL &= "select [Name], NameSort, RKV_KEY from fmsproject where classid=3 " & vbCrLf
        SQL &= "order by namesort" & vbCrLf
        Dim dtReturn As DataTable = ds.RunQuery(SQL)
        Dim secProviderCurrent = PlugInManager.Instance.SecurityProvider
        For Each dr As DataRow In dtReturn.Rows
            Dim policy = secProviderCurrent.GetInheritedSecPolicyProjectDependend(providedName, dr("RKV_KEY").ToString)
            If Not policy.AllowRead Then
                dr.Delete()
            End If
        Next
        dtReturn.AcceptChanges()
        Return dtReturn
    End Function

    ''' <summary>
    ''' Same filtering as GetAssignedObjekteFromCurrentUser, applied to classid-4 projects only.
    ''' </summary>
    Public Shared Function GetAssignedGeschosseFromCurrentUser(ds As TORTERIODataSource, secProvider As ISecurityProvider, providedName As String) As DataTable

        Dim SQL = ""
        SQL &= "select [Name], NameSort, RKV_KEY from fmsproject where classid=4 " & vbCrLf
        SQL &= "order by namesort" & vbCrLf
        Dim dtReturn As DataTable = ds.RunQuery(SQL)
        Dim secProviderCurrent = PlugInManager.Instance.SecurityProvider
        For Each dr As DataRow In dtReturn.Rows
            Dim policy = secProviderCurrent.GetInheritedSecPolicyProjectDependend(providedName, dr("RKV_KEY").ToString)
            If Not policy.AllowRead Then
                dr.Delete()
            End If
        Next
        dtReturn.AcceptChanges()
        Return dtReturn
    End Function

    ''' <summary>
    ''' Returns Nothing when the padded PNR has no ixuser row; otherwise it returns the user's
    ''' projects.
    ''' </summary>
    Public Shared Function GetProjectsByPNR(ds As TORTERIODataSource, PNR As String) As DataTable
        Dim userID = GetUIDbyPNR(ds, PNR)
        If userID.HasValue Then
            Return GetProjectsByUserID(ds, userID.Value)
        Else
            Return Nothing
        End If
    End Function

    ''' <summary>
    ''' Returns the class 2, 3 and 4 projects linked (XId 4) to any group the user belongs to (XId
    ''' 1). The left join combined with "is not null" keeps only linked projects.
    ''' </summary>
    Public Shared Function GetProjectsByUserID(ds As TORTERIODataSource, userId As Integer) As DataTable
        Dim SQL As String

        SQL = "Select distinct Name, NameSort, RKV_KEY from fmsproject left join (" & vbNewLine
        SQL &= "select distinct fmsProject.ID as IDZ from fmsproject left join ixxtab on fmsproject.id=ixxtab.id1" & vbNewLine
        SQL &= "where (ixxtab.xid=4 and id2 in (select id2 from ixxtab where id1=@userid and xid=1))" & vbNewLine
        SQL &= ") as fmsAssign on fmsproject.id=fmsAssign.idz" & vbNewLine
        SQL &= "where fmsAssign.idz is not null and ClassId in (2,3,4)" & vbNewLine
        SQL &= "order by fmsproject.namesort"

        Dim dt As DataTable = ds.RunQuery(SQL, {ds.GetNewParameter("@userid", userId)})

        Return dt
    End Function

    ''' <summary>
    ''' Same group-based project lookup as GetProjectsByUserID, but restricted to ClassId 30 and
    ''' with the user ID written directly into the SQL.
    ''' </summary>
    Public Shared Function GetOTYPByPNR(ds As TORTERIODataSource, PNR As String) As DataTable
        Dim uid As Integer = GetUIDbyPNR(ds, PNR)

        Dim SQL As String

        SQL = "Select distinct ID, Name, NameSort, RKV_KEY from fmsproject left join (" & vbNewLine
        SQL &= "select distinct fmsProject.ID as IDZ from fmsproject left join ixxtab on fmsproject.id=ixxtab.id1" & vbNewLine
        SQL &= "where (ixxtab.xid=4 and id2 in (select id2 from ixxtab where id1=" & uid & " and xid=1))" & vbNewLine
        SQL &= ") as fmsAssign on fmsproject.id=fmsAssign.idz" & vbNewLine
        SQL &= "where fmsAssign.idz is not null and ClassId=30" & vbNewLine
        SQL &= "order by fmsproject.namesort"

        Dim dtOtyp As DataTable = ds.RunQuery(SQL)

        Return dtOtyp
    End Function

    Public Shared Function GetPersonsForEvents(ds As TORTERIODataSource) As DataTable
        ' Lists active users whose person record shows an absence start, an exit date or a pension
        ' date, or whose department code differs from ixUser. Old and new codes are returned side
        ' by side, right-trimmed.
        Dim sql As String = "select us.PNR, rtrim(us.DSTNRZK) as oldDSTNRZK, rtrim(pers.DSTNRZK) as newDSTNRZK, rtrim(pers.ABWVON) as ABWVON, rtrim(pers.ABWBIS) as ABWBIS, rtrim(pers.AUSDAT) as AUSDAT, rtrim(pers.PENSDT) as PENSDT from ixUser as us" & vbCrLf
        sql &= "left join T_FMS_Person as pers on pers.PNR=us.PNR" & vbCrLf
        sql &= "where (pers.ABWVON<>'' or pers.AUSDAT<>'' or pers.PENSDT<>'' or us.DSTNRZK<>pers.DSTNRZK) AND us.[Status] = 10 --AND us.[User] not like '%inaktiv%'"
        Return ds.RunQuery(sql)
    End Function

    ''' <summary>
    ''' Returns the first department row with the given short name, or Nothing.
    ''' </summary>
    Public Shared Function GetDSTbyShortName(ds As TORTERIODataSource, DSTNRZK As String) As DataRow
        Dim sql As String = "select * from T_telvz_vwDienststellen where AbtNameKurz=@dstnrzk"
        Dim dt As DataTable = ds.RunQuery(sql, {ds.GetNewParameter("@dstnrzk", If(DSTNRZK, ""))})
        If dt.Rows.Count > 0 Then
            Return dt.Rows(0)
        End If
        Return Nothing
    End Function
    ''' <summary>
    ''' Replaces German umlauts and ß in the caller's string with HTML entities in place. Other
    ''' characters are left unchanged.
    ''' </summary>
    Public Shared Sub ReplaceUmlWithHTMLTags(ByRef Text As String)

        Text = Text.Replace("Ä", "&Auml;")
        Text = Text.Replace("ä", "&auml;")
        Text = Text.Replace("Ö", "&Ouml;")
        Text = Text.Replace("ö", "&ouml;")
        Text = Text.Replace("Ü", "&Uuml;")
        Text = Text.Replace("ü", "&uuml;")
        Text = Text.Replace("ß", "&szlig;")

    End Sub
    ''' <summary>
    ''' Writes one history row with the server time. Errors are logged but not shown, so callers
    ''' carry on even if the insert fails.
    ''' </summary>
    Public Shared Sub InsertIntoHistory(ds As TORTERIODataSource, Bereich As String, Subbereich As String, Action As String, Msg As String, CHUID As Integer)
        Try
            Dim sql As String = "insert into t_fm_history(bereich,subbereich,action,message,chdat,chuid) values (" & vbNewLine
            sql &= "@bereich,@subbereich,@action,@message,getdate()," & CHUID & ")"
            Dim params As New List(Of DbParameter)
            params.Add(ds.GetNewParameter("@bereich", Bereich.ToString))
            params.Add(ds.GetNewParameter("@subbereich", Subbereich.ToString))
            params.Add(ds.GetNewParameter("@action", Action.ToString))
            params.Add(ds.GetNewParameter("@message", Msg.ToString))
            ds.ExcecuteNonQuery(sql, params.ToArray)
        Catch ex As Exception
            LogHandler.LogError(GetType(FMCommon), "Fehler beim Einfügen in die Historietabelle " & ex.Message, ex)
        End Try

    End Sub

    ''' <summary>
    ''' Sums the floor areas of a property and hands the raw rows back through dtBrutto. Any error
    ''' is swallowed, and the function then returns 0.
    ''' </summary>
    Public Shared Function GetBruttoFlaeche(ds As TORTERIODataSource, tliegid As String, ByRef dtBrutto As DataTable) As Double
        Try
            Dim summe As Double = 0
            Dim SQL As String = "select geschossflaeche as summe from qrr_Geschossflaeche where left(rkv_id,6)=@liegid"
            dtBrutto = ds.RunQuery(SQL, {ds.GetNewParameter("@liegid", If(tliegid, ""))})

            For Each dr As DataRow In dtBrutto.Rows
                If Not dr Is Nothing AndAlso Not IsDBNull(dr.Item("summe")) AndAlso Not dr.Item("summe").ToString = String.Empty Then
                    ' Dots are turned into commas before the culture-dependent conversion, so
                    ' "12.5" parses as 12.5 under a culture with a comma decimal separator.
                    summe += CType(dr.Item("summe").ToString.Replace(".", ","), Double)
                End If
            Next
            Return summe
        Catch ex As Exception

        End Try
    End Function
    ''' <summary>
    ''' Sums room areas, plus airspace areas when Luftraum is set, for a property; the raw result
    ''' rows go back through dtNetto. NULL sums are skipped, and errors return 0.
    ''' </summary>
    Public Shared Function GetNettoFlaeche(ds As TORTERIODataSource, tliegid As String, ByRef dtNetto As DataTable, Luftraum As Boolean) As Double
        Try
            Dim summe As Double = 0
            Dim sql As String

            If Luftraum Then
                ' Each half of the UNION produces one SUM row, and the loop adds up all rows it
                ' gets.
                sql = "select sum(flaeche) as summe from qrr_raum where left(rkv_id,6) = @liegid union select sum(convert( float,flaeche)) from qrr_luftraum where left(rkv_id,6) = @liegid"
            Else
                sql = "select sum(flaeche) as summe from qrr_raum where left(rkv_id,6) = @liegid"
            End If

            dtNetto = ds.RunQuery(sql, {ds.GetNewParameter("@liegid", If(tliegid, ""))})
            For Each dr As DataRow In dtNetto.Rows
                If Not dr Is Nothing AndAlso Not IsDBNull(dr.Item("summe")) Then
                    summe += CType(dr.Item("summe").ToString.Replace(".", ","), Double)
                End If
            Next
            Return summe
        Catch ex As Exception

        End Try
    End Function
    ''' <summary>
    ''' Returns the summed airspace area of a property, or 0 when there is none or an error occurs.
    ''' </summary>
    Public Shared Function GetLuftraumFlaeche(ds As TORTERIODataSource, tliegid As String) As Double
        Try
            Dim summe As Double = 0
            Dim sql As String = ""
            sql = "select sum(convert( float,flaeche)) as summe from qrr_luftraum where left(rkv_id,6) = @liegid"

            Dim dt As DataTable = ds.RunQuery(sql, {ds.GetNewParameter("@liegid", If(tliegid, ""))})
            For Each dr As DataRow In dt.Rows
                If Not dr Is Nothing AndAlso Not IsDBNull(dr.Item("summe")) Then
                    summe += CType(dr.Item("summe").ToString.Replace(".", ","), Double)
                End If
            Next
            Return summe
        Catch ex As Exception

        End Try
    End Function

    ''' <summary>
    ''' Nettoflaeche aber mit der Änderung, dass kategorie "FON" nicht in flächennutzung gerechnet wird!
    ''' </summary>
    ''' <param name="ds"></param>
    ''' <param name="tliegid"></param>
    ''' <param name="dtNetto"></param>
    ''' <returns></returns>
    ''' <remarks></remarks>
    Public Shared Function GetNettoFlaecheOhneNOF(ds As TORTERIODataSource, tliegid As String, ByRef dtNetto As DataTable) As Double
        Try
            Dim summe As Double = 0
            Dim sql As String = ""
            ' Each distinct room counts with its area, except rooms whose usage category is 'FON',
            ' which count as 0. Only rows of area BER_ID 3 whose version has a non-zero Bestand
            ' are considered, and the property is matched by key prefix.
            sql &= "select distinct QRR_RAUM.RKV_ID, " & " case when flnutz.FLNUTZ_KAT = 'FON' then 0 else QRR_RAUM.FLAECHE end as  FLAECHE " & vbNewLine
            sql &= "	from T_FM_BELEGFLAECHE" & vbNewLine
            sql &= "	inner join T_FLNUTZ as flnutz on T_FM_BELEGFLAECHE.BELEG_ID = flnutz.FLNUTZ_ID" & vbNewLine
            sql &= "	inner join QRR_RAUM on T_FM_BELEGFLAECHE.RKV_ID = QRR_RAUM.RKV_ID" & vbNewLine
            sql &= "	inner join t_fm_version vers on T_FM_BELEGFLAECHE.VERS_ID=vers.ID  and vers.BER_ID = 3 and vers.Bestand<> 0" & vbNewLine
            sql &= "	where t_fm_belegflaeche.BER_ID = 3 " & vbNewLine
            sql &= "	and T_FM_BELEGFLAECHE.rkv_id like  @liegid + '%'" & vbNewLine


            dtNetto = ds.RunQuery(sql, {ds.GetNewParameter("@liegid", If(tliegid, ""))})
            For Each dr As DataRow In dtNetto.Rows
                If Not dr Is Nothing AndAlso Not IsDBNull(dr.Item("flaeche")) Then
                    summe += CType(dr.Item("flaeche").ToString.Replace(".", ","), Double)
                End If
            Next
            Return summe
        Catch ex As Exception

        End Try
    End Function

    ''' <summary>
    ''' Returns the heated area for all properties of an energy balance and one area type. Errors
    ''' and an empty result give 0.
    ''' </summary>
    Public Shared Function GetBeheizteFlaeche(ds As TORTERIODataSource, ebbID As Integer, bereichsid As Integer) As Double
        Try
            Dim sql As String = ""
            ' Precedence gives SUM(percent × room area + airspace area) / 100. For percent 50,
            ' room 40 and airspace 10, that is (2000 + 10) / 100 = 20.1.
            sql &= "select SUM( isnull([percent],0) * isnull(QRR_RAUM.FLAECHE,0)+ISNULL(QRR_LUFTRAUM.flaeche,0)) / 100 as flaeche from t_em_EnergieFlaechen embf " & vbNewLine
            sql &= "left join QRR_RAUM on embf.RKV_ID = QRR_RAUM.RKV_ID" & vbNewLine
            sql &= "left join QRR_LUFTRAUM on convert(varchar(100),embf.RKV_ID) = QRR_LUFTRAUM.RKV_ID" & vbNewLine
            sql &= "where left(embf.rkv_id,6) in  (select lieg_id from t_em_ebb_rkv where ebb_id =" & ebbID & ")" & vbNewLine
            sql &= " and bereichsid = " & bereichsid & vbNewLine

            Dim summe = ds.GetValue(sql)

            Return If(IsDBNull(summe), 0, summe)
        Catch ex As Exception

        End Try
    End Function

    ''' <summary>
    ''' Sums room area × percent / 100 per entry and falls back to the airspace area when the room
    ''' area is empty; for example, room 40 at percent 50 adds 20. Entries are matched by key
    ''' prefix, and errors or no rows give 0.
    ''' </summary>
    Public Shared Function GetBeheizteFlaecheByLiegID(ds As TORTERIODataSource, LiegID As String, bereichsid As Integer) As Double
        Try
            Dim sql As String = ""

            sql &= "select sum(case when LEN(qrr_raum.flaeche) > 0 then qrr_raum.flaeche * [percent]/100  " & vbNewLine
            sql &= "else convert(float,QRR_LUFTRAUM.flaeche) * [percent]/100 end) as EnergieFlaeche" & vbNewLine
            sql &= "from t_em_energieFlaechen embf  left join t_em_energieflaechen_bereiche embfb on embf.bereichsid=embfb.autoid" & vbNewLine
            sql &= "left join qrr_raum on qrr_raum.rkv_id = embf.rkv_id" & vbNewLine
            sql &= "left join QRR_LUFTRAUM on QRR_LUFTRAUM.RKV_ID = embf.RKV_ID" & vbNewLine

            sql &= "where embf.rkv_id like @liegid + '%'" & vbNewLine
            sql &= "and bereichsid=" & bereichsid

            Dim summe = ds.GetValue(sql, {ds.GetNewParameter("@liegid", If(LiegID, ""))})

            Return If(IsDBNull(summe), 0, summe)
        Catch ex As Exception

        End Try
    End Function

    ''' <summary>
    ''' Opens the drawing that holds an element and zooms to it. The first 14 characters of the id
    ''' are used to ask the "FMS Baum" provider for a path; the drawing opens only if it differs
    ''' from the current one's DWF path. Then the first graph object with the full id is zoomed to
    ''' with factor 4 and selected. Errors, including ids shorter than 14 characters, are logged.
    ''' </summary>
    Public Shared Sub ZoomToElement(RKVID As String, Pluginmanager As PlugInLib.PlugInManager, sender As String)
        Try
            Dim Path As String = Pluginmanager.QueryInformation("rkvid:" & RKVID.Substring(0, 14), "FMS Baum", sender)
            If Not Path = String.Empty Then
                If Not GetDWFPath(XMLDocument.XMLDoc.CurrentXMLDoc.XMLPath) = Path Then
                    Pluginmanager.OpenDrawingWaitForNew(Path)
                End If
                For Each gobj As BeldeTo.TORTERIOGraphObjects.ISHGBase In XMLDocument.XMLDoc.CurrentXMLDoc.GraphDoc.GraphObjects
                    If Not gobj Is Nothing AndAlso gobj.RKVId = RKVID Then
                        Pluginmanager.ZoomOnElement(gobj, 4)
                        gobj.SelectMe()
                        Exit For
                    End If
                Next
            End If
        Catch ex As Exception
            LogHandler.LogError(GetType(FMCommon), "Fehler beim Zoomen", ex)
        End Try

    End Sub

    ''' <summary>
    ''' Strips the known extensions wherever they occur and appends ".dwf", so "plan.rkvv.gzip"
    ''' becomes "plan.dwf".
    ''' </summary>
    Public Shared Function GetDWFPath(Path As String) As String
        Return Path.Replace(".rkvv", "").Replace(".gzip", "").Replace(".xml", "").Replace(".rzip", "").Replace(".dwf", "") & ".dwf"
    End Function

    ''' <summary>
    ''' Creates a text column bound to Datenfeldname and appends it to the grid.
    ''' </summary>
    Public Shared Sub AddTextboxColumnToDG(dg As DataGridView, Spaltenname As String, Headertext As String, Datenfeldname As String, maxlenght As Integer, Spaltenbreite As Integer, Optional auffuellen As DataGridViewAutoSizeColumnsMode = DataGridViewAutoSizeColumnsMode.None, Optional onlyread As Boolean = False, Optional Visible As Boolean = True, Optional FormatStyle As String = "", Optional Ausrichtung As DataGridViewContentAlignment = DataGridViewContentAlignment.MiddleLeft, Optional valueType As Type = Nothing)
        Dim colname As New DataGridViewTextBoxColumn
        colname.MaxInputLength = maxlenght
        colname.Width = Spaltenbreite
        colname.Name = Spaltenname
        colname.HeaderText = Headertext
        colname.DataPropertyName = Datenfeldname
        ' In Fill mode the given width becomes the minimum, so filling never shrinks the column
        ' below it.
        If auffuellen = DataGridViewAutoSizeColumnsMode.Fill Then
            colname.MinimumWidth = Spaltenbreite
        End If
        colname.AutoSizeMode = auffuellen
        colname.ReadOnly = onlyread
        colname.Visible = Visible
        If Not valueType Is Nothing Then
            colname.ValueType = valueType
        End If

        If Not FormatStyle = String.Empty Then
            colname.DefaultCellStyle.Format = FormatStyle
        End If
        colname.DefaultCellStyle.Alignment = Ausrichtung

        dg.Columns.Add(colname)

    End Sub

    ''' <summary>
    ''' Appends a 30-pixel image column named "colDelete" showing the delete icon.
    ''' </summary>
    Public Shared Sub AddDeleteColumnToDG(dg As DataGridView)
        Dim colname As New DataGridViewImageColumn
        colname.Image = My.Resources.i_del
        colname.Name = "colDelete"
        colname.Width = 30
        colname.HeaderText = ""

        dg.Columns.Add(colname)
    End Sub

    Public Shared Sub AddFillColumnToDG(dg As DataGridView)
        ' A GUID in the name keeps several filler columns unique. The read-only Fill column takes
        ' up the remaining width.
        AddTextboxColumnToDG(dg, "colFill_" & Guid.NewGuid.ToString, "", "", 50, 50, DataGridViewAutoSizeColumnsMode.Fill, True)
    End Sub

    ''' <summary>
    ''' Appends a 30-pixel image column named "colEdit" showing the edit icon.
    ''' </summary>
    Public Shared Sub AddEditColumnToDG(dg As DataGridView)
        Dim colname As New DataGridViewImageColumn
        colname.Image = My.Resources.i_edit
        colname.Name = "colEdit"
        colname.Width = 30
        colname.HeaderText = ""

        dg.Columns.Add(colname)
    End Sub

    ''' <summary>
    ''' Appends a 30-pixel image column named "colSave" showing the save icon.
    ''' </summary>
    Public Shared Sub AddSaveColumnToDG(dg As DataGridView)
        Dim colname As New DataGridViewImageColumn
        colname.Image = My.Resources.icon_save
        colname.Name = "colSave"
        colname.Width = 30
        colname.HeaderText = ""

        dg.Columns.Add(colname)
    End Sub

    ''' <summary>
    ''' Appends a TORTERIO_LinkColumn bound to Datenfeldname with the given width and visibility.
    ''' </summary>
    Public Shared Sub AddLinkColumnToDG(dg As DataGridView, Spaltenname As String, Headertext As String, Datenfeldname As String, Spaltenbreite As Integer, Optional auffuellen As DataGridViewAutoSizeColumnsMode = DataGridViewAutoSizeColumnsMode.None, Optional onlyread As Boolean = False, Optional Visible As Boolean = True)
        Dim colname As New TORTERIO_LinkColumn
        colname.Width = Spaltenbreite
        colname.Name = Spaltenname
        colname.HeaderText = Headertext
        colname.DataPropertyName = Datenfeldname
        colname.AutoSizeMode = auffuellen
        colname.ReadOnly = onlyread
        colname.Visible = Visible

        dg.Columns.Add(colname)

    End Sub
    ''' <summary>
    ''' Appends a CalendarColumn bound to Datenfeldname; the format string is applied only when it
    ''' is not empty.
    ''' </summary>
    Public Shared Sub AddDatumColumnToDG(dg As DataGridView, Spaltenname As String, Headertext As String, Datenfeldname As String, Spaltenbreite As Integer, Optional auffuellen As DataGridViewAutoSizeColumnsMode = DataGridViewAutoSizeColumnsMode.None, Optional onlyread As Boolean = False, Optional Visible As Boolean = True, Optional FormatStyle As String = "", Optional Ausrichtung As DataGridViewContentAlignment = DataGridViewContentAlignment.MiddleLeft)
        Dim colname As New CalendarColumn
        colname.Width = Spaltenbreite
        colname.Name = Spaltenname
        colname.HeaderText = Headertext
        colname.DataPropertyName = Datenfeldname
        colname.AutoSizeMode = auffuellen
        colname.ReadOnly = onlyread
        colname.Visible = Visible

        If Not FormatStyle = String.Empty Then
            colname.DefaultCellStyle.Format = FormatStyle
        End If
        colname.DefaultCellStyle.Alignment = Ausrichtung

        dg.Columns.Add(colname)

    End Sub
    ''' <summary>
    ''' Appends a bound checkbox column; ThreeState allows an indeterminate value besides checked
    ''' and unchecked.
    ''' </summary>
    Public Shared Sub AddCheckboxColumnToDG(dg As DataGridView, Spaltenname As String, Headertext As String, Datenfeldname As String, Spaltenbreite As Integer, Optional auffuellen As DataGridViewAutoSizeColumnsMode = DataGridViewAutoSizeColumnsMode.None, Optional onlyread As Boolean = False, Optional Visible As Boolean = True, Optional ThreeState As Boolean = False)
        Dim colname As New DataGridViewCheckBoxColumn
        colname.Width = Spaltenbreite
        colname.Name = Spaltenname
        colname.HeaderText = Headertext
        colname.DataPropertyName = Datenfeldname
        colname.AutoSizeMode = auffuellen
        colname.ReadOnly = onlyread
        colname.Visible = Visible
        colname.ThreeState = ThreeState
        dg.Columns.Add(colname)

    End Sub
    ''' <summary>
    ''' Appends a combo column whose items come from DataSource, showing DisplayMember and storing
    ''' ValueMember in the bound field.
    ''' </summary>
    Public Shared Sub AddCmbBoxColumnToDG(dg As DataGridView, Spaltenname As String, Headertext As String, Datenfeldname As String, Breite As Integer, DataSource As Object, DisplayMember As String, ValueMember As String, Optional auffuellen As DataGridViewAutoSizeColumnsMode = DataGridViewAutoSizeColumnsMode.None, Optional onlyread As Boolean = False, Optional Visible As Boolean = True, Optional FormatStyle As String = "", Optional Alignemnt As DataGridViewContentAlignment = DataGridViewContentAlignment.NotSet)
        Dim colname As New DataGridViewComboBoxColumn
        colname.Width = Breite
        colname.Name = Spaltenname
        colname.HeaderText = Headertext
        colname.DataPropertyName = Datenfeldname
        colname.AutoSizeMode = auffuellen
        colname.ReadOnly = onlyread
        colname.Visible = Visible

        colname.DataSource = DataSource
        colname.DisplayMember = DisplayMember
        colname.ValueMember = ValueMember

        If Not FormatStyle = String.Empty Then
            colname.DefaultCellStyle.Format = FormatStyle
        End If

        dg.Columns.Add(colname)

    End Sub

    ''' <summary>
    ''' Appends an image column with an empty header.
    ''' </summary>
    Public Shared Sub AddImageColumnToDG(dg As DataGridView, Spaltenname As String, Image As Image, Spaltenbreite As Integer, Optional toolTip As String = Nothing)
        Dim colname As New DataGridViewImageColumn
        colname.Image = Image
        colname.Name = Spaltenname
        colname.Width = Spaltenbreite
        colname.HeaderText = ""
        ' VB treats Nothing as equal to "", so a missing tooltip is skipped as well.
        If toolTip <> String.Empty Then
            colname.ToolTipText = toolTip
        End If

        dg.Columns.Add(colname)

    End Sub

    ''' <summary>
    ''' Inserts a row at the top of the table with -1 in the value column and the given display
    ''' text. CorrektIntegerNullToDBNull turns that -1 back into DBNull. Errors such as a missing
    ''' column are logged.
    ''' </summary>
    Public Shared Sub InsertLeerzeileToDatatable(ByRef dt As DataTable, SpaltennameValue As String, SpaltennameDisplay As String, Optional ByRef DisplayText As String = "")
        Try
            Dim dr As DataRow = dt.NewRow
            dr(SpaltennameValue) = -1
            dr(SpaltennameDisplay) = DisplayText

            dt.Rows.InsertAt(dr, 0)

        Catch ex As Exception
            LogHandler.LogError(GetType(FMCommon), "Fehler beim Hinzufügen der Zeile", ex)
        End Try
    End Sub

    ''' <summary>
    ''' Resolves a document's editor code to a PNR through t_pm_bearbeiter. If the code has no
    ''' match, the raw bearbeiter value is returned instead, and NULL there gives String.Empty.
    ''' </summary>
    Public Shared Function GetProcessDocBearb(ds As TORTERIODataSource, ID As Integer) As String

        Dim SQL As String = "SELECT bear.PNR FROM T_PM_DOC as doc" & vbCrLf
        SQL &= "LEFT JOIN t_pm_bearbeiter as bear on bear.Kurzzeichen=doc.bearbeiter" & vbCrLf
        SQL &= "where doc.Autoid=" & ID
        Dim PNR As Object = ds.GetValue(SQL)
        If Not IsDBNull(PNR) Then
            Return PNR
        Else
            SQL = "SELECT bearbeiter from T_PM_DOC where Autoid=" & ID
            PNR = ds.GetValue(SQL)
            If Not IsDBNull(PNR) Then
                Return CType(PNR, String)
            End If
            Return String.Empty
        End If

    End Function

    ''' <summary>
    ''' Returns the document's project lead, or String.Empty when it is NULL or missing.
    ''' </summary>
    Public Shared Function GetProcessDocProjektleiter(ds As TORTERIODataSource, ID As Integer) As String
        Dim SQL As String = "SELECT Projektleiter from T_PM_DOC where Autoid=" & ID

        Dim ret As Object = ds.GetValue(SQL)
        If Not ret Is Nothing AndAlso Not IsDBNull(ret) Then
            Return CType(ret, String)
        Else
            Return String.Empty
        End If
    End Function

    ''' <summary>
    ''' Returns the responsible person of the contract with this ID, or String.Empty.
    ''' </summary>
    Public Shared Function GetProcessDocAssigned(ds As TORTERIODataSource, ID As Integer) As String

        Dim SQL As String = "SELECT zustaendigePerson from T_PM_VERTRAG where VertragsID =" & ID

        Dim ret As Object = ds.GetValue(SQL)
        If Not ret Is Nothing AndAlso Not IsDBNull(ret) Then
            Return CType(ret, String)
        Else
            Return String.Empty
        End If
    End Function

    ''' <summary>
    ''' Returns the PNR registered for the 'Prozess Dokumente' category at the document's RKV id, or
    ''' String.Empty.
    ''' </summary>
    Public Shared Function GetProcessDocObjAssigned(ds As TORTERIODataSource, ID As Integer) As String

        Dim SQL As String = "select PNR from T_OBJEKT_VERANTWORTLICHE where Kategorie = 'Prozess Dokumente' AND rkvid = (select rkvid from t_pm_doc where autoid = " & ID & ")"

        Dim ret As Object = ds.GetValue(SQL)
        If Not ret Is Nothing AndAlso Not IsDBNull(ret) Then
            Return CType(ret, String)
        Else
            Return String.Empty
        End If
    End Function

    ''' <summary>
    ''' Returns the catalog ID of an item, or 0 when the item or value is missing.
    ''' </summary>
    Public Shared Function GetUmwCatalogID(ds As TORTERIODataSource, ItemID As Integer) As Integer
        Dim SQL As String = "SELECT CatalogID FROM T_UMW_ITEMS WHERE AutoID=" & ItemID
        Dim id As Object = ds.GetValue(SQL)
        If Not id Is Nothing AndAlso Not IsDBNull(id) Then
            Return id
        Else
            Return 0
        End If
    End Function

    ''' <summary>
    ''' Describes the gap between two dates in years, months and days (German words), and also
    ''' returns the three parts through the ByRef arguments. The order of the arguments does not
    ''' matter.
    ''' </summary>
    Public Shared Function TimeSpanToDate(ByVal date1 As System.DateTime, ByVal date2 As System.DateTime, Optional ByRef years As Integer = Nothing, Optional ByRef months As Integer = Nothing, Optional ByRef days As Integer = Nothing) As String
        If date1 < date2 Then
            Dim tmp As Date = date2
            date2 = date1
            date1 = tmp
        End If
        months = 12 * (date1.Year - date2.Year) + (date1.Month - date2.Month)
        ' When the later day of month is smaller, one month is borrowed. From day 20 of a 30-day
        ' month to day 5 two months later: months 2 becomes 1, and days = 30 − 20 + 5 = 15, giving
        ' "1 Monat 15 Tage".
        If date1.Day < date2.Day Then
            months = months - 1
            days = Date.DaysInMonth(date2.Year, date2.Month) - date2.Day + date1.Day
        Else
            days = date1.Day - date2.Day
        End If
        ' Whole years are split off the month total, so 14 months become 1 year and 2 months.
        years = months \ 12
        months -= years * 12

        Dim ret As String = ""
        ' Zero parts are omitted, so equal dates give "", and the result can end with a space, as
        ' in "1 Jahr ".
        If years > 0 Then
            If years = 1 Then
                ret &= "1 Jahr "
            Else
                ret &= CStr(years) & " Jahre "
            End If
        End If

        If months > 0 Then
            If months = 1 Then
                ret &= "1 Monat "
            Else
                ret &= CStr(months) & " Monate "
            End If
        End If

        If days > 0 Then
            If days = 1 Then
                ret &= "1 Tag"
            Else
                ret &= CStr(days) & " Tage"
            End If
        End If

        Return ret
    End Function


    ''' <summary>
    ''' Formats a number of minutes as days, hours and minutes. Seconds are computed but not shown:
    ''' 90.5 gives "1h 30min", and 1500 gives "1 Tage 1h 0min", or "25h 0min" with ShowOnlyHours.
    ''' </summary>
    Public Shared Function minToTime(min As Single, Optional ShowOnlyHours As Boolean = False) As String
        Dim ret As String

        Dim tage As Double
        Dim stunden As Double
        Dim minuten As Double
        Dim sekunden As Double

        sekunden = min * 60
        ' Fix truncates toward zero, so each step keeps the whole units and passes the remainder
        ' down.
        minuten = Fix(sekunden / 60)
        sekunden = sekunden - minuten * 60

        stunden = Fix(minuten / 60)
        minuten = minuten - stunden * 60

        tage = Fix(stunden / 24)
        stunden = stunden - tage * 24

        ret = ""
        If tage > 0 Then
            If ShowOnlyHours Then
                ret = CStr(24 * tage + stunden) & "h " & minuten & "min"
            Else
                ret = CStr(tage) & " Tage " & CStr(stunden) & "h " & CStr(minuten) & "min"
            End If
        Else
            ret = CStr(stunden) & "h " & CStr(minuten) & "min"
        End If

        Return ret
    End Function

    ''' <summary>
    ''' Formats as zero-padded "dd.MM." followed by the year as written, without padding.
    ''' </summary>
    Public Shared Function DateToString(d As Date) As String
        Dim ret As String = ""
        ret = Right("00" & d.Day, 2) & "." & Right("00" & d.Month, 2) & "." & d.Year
        Return ret
    End Function


    ''' <summary>
    ''' Returns the IDs of the groups linked to a user through XId 1 rows. Errors are shown and
    ''' return Nothing.
    ''' </summary>
    Public Shared Function GetGroupIdsByUserID(ds As TORTERIODataSource, UserId As String) As HashSet(Of Integer)
        Try
            Dim result As New HashSet(Of Integer)
            Dim dt As DataTable

            Dim SQL As String = "select gr.id from ixXTab as Xtab inner join ixGroup as gr on gr.Id=Xtab.Id2 where Xtab.Id1=@userid and Xtab.XId=1 order by gr.Id"
            dt = ds.RunQuery(SQL, {ds.GetNewParameter("@userid", If(UserId, ""))})

            For Each dr As DataRow In dt.Rows
                Dim GroupID As Integer = dr(0)
                If Not result.Contains(GroupID) Then
                    result.Add(GroupID)
                End If
            Next
            Return result
        Catch ex As Exception
            LogHandler.ShowError(GetType(FMCommon), "Fehler beim Auslesen der GruppenIDs " & ex.Message, ex)
            Return Nothing
        End Try
    End Function

    ''' <summary>
    ''' Turns the user's group IDs into a comma list for SQL IN clauses; a user without groups gives
    ''' "".
    ''' </summary>
    Public Shared Function GetGroupIdsByUserIDSqlIn(ds As TORTERIODataSource, ByVal UserId As String) As String
        Dim IDs As HashSet(Of Integer) = GetGroupIdsByUserID(ds, UserId)
        Dim result As String = ""
        For Each ID As Integer In IDs
            result &= ID.ToString & ","
        Next
        result = result.TrimEnd(",")
        Return result
    End Function

    ''' <summary>
    ''' Returns all groups sorted by remark, with an extra selected column set to 0. Errors are
    ''' shown and return Nothing.
    ''' </summary>
    Public Shared Function GetGroup(ds As TORTERIODataSource) As DataTable
        Try
            Dim dt As DataTable
            Dim result As New List(Of String)
            Dim SQL As String

            SQL = "select *,0 as selected from ixgroup order by [remark]"
            dt = ds.RunQuery(SQL)

            Return dt
        Catch ex As Exception
            LogHandler.ShowError(GetType(FMCommon), "Fehler beim Auslesen der Gruppen " & ex.Message, ex)
            Return Nothing
        End Try
    End Function

    ''' <summary>
    ''' Collects the distinct provided names across all policies of the security provider.
    ''' </summary>
    Public Shared Function GetProvidedNamesFromCurrentUser(secProvider As ISecurityProvider) As HashSet(Of String)
        Dim result As New HashSet(Of String)

        For Each sp In secProvider.SecPolices.Values
            If Not result.Contains(sp.ProvidedName) Then
                result.Add(sp.ProvidedName)
            End If
        Next

        Return result
    End Function

    ''' <summary>
    ''' Builds a one-column table with one row per hour from BeginnStunde to EndeStunde, inclusive.
    ''' The column is added without a type, so the values are stored as strings.
    ''' </summary>
    Public Shared Function GetStunden(Optional BeginnStunde As Integer = 1, Optional EndeStunde As Integer = 24) As DataTable
        Try
            Dim dtStunden As New DataTable

            dtStunden.Columns.Add("Stunde")

            For i As Integer = BeginnStunde To EndeStunde
                Dim drStundenDR As DataRow = dtStunden.NewRow
                drStundenDR("Stunde") = i
                dtStunden.Rows.Add(drStundenDR)
            Next

            Return dtStunden

        Catch ex As Exception
            LogHandler.ShowError(GetType(FMCommon), "Fehler beim Erstellen der Stunden " & ex.Message, ex)
            Return Nothing
        End Try
    End Function
    ''' <summary>
    ''' Builds a one-column table of minute values, by default 0, 15, 30 and 45, again stored as
    ''' strings.
    ''' </summary>
    Public Shared Function GetMinuten(Optional BeginnMin As Integer = 0, Optional EndeMin As Integer = 45, Optional stepMin As Integer = 15) As DataTable
        Try
            Dim dtMinuten As New DataTable

            dtMinuten.Columns.Add("Minuten")

            For i As Integer = BeginnMin To EndeMin Step stepMin
                Dim drMinutenDR As DataRow = dtMinuten.NewRow
                drMinutenDR("Minuten") = i
                dtMinuten.Rows.Add(drMinutenDR)
            Next

            Return dtMinuten

        Catch ex As Exception
            LogHandler.ShowError(GetType(FMCommon), "Fehler beim Erstellen der Stunden " & ex.Message, ex)
            Return Nothing
        End Try
    End Function
    ''' <summary>
    ''' Inserts a document assignment stamped with the current user's ID and the local time. Returns
    ''' False after showing the error.
    ''' </summary>
    Public Shared Function InsertDokumentenZuweisung(ds As TORTERIODataSource, Bereich As String, Subbereich As String, DocID As Integer, IDN As Integer, IDT As String) As Boolean
        Try
            Dim IUM As New InsertUpateManager(ds, "T_DOC_Zuweisung")
            IUM.AddDataParameter("Bereich", Bereich)
            IUM.AddDataParameter("SubBereich", Subbereich)
            IUM.AddDataParameter("docid", DocID)
            IUM.AddDataParameter("idn", IDN)
            IUM.AddDataParameter("idt", IDT.ToString)
            IUM.AddDataParameter("chuid", PlugInLib.PlugInManager.Instance.SecurityProvider.CurrentUser.ID)
            IUM.AddDataParameter("chdat", Now)
            IUM.PerformInsert()
            Return True

        Catch ex As Exception
            LogHandler.ShowError(GetType(FMCommon), "Fehler beim Einfügen der Dokumentezuweisung " & ex.Message, ex)
            Return False
        End Try
    End Function

    ''' <summary>
    ''' Returns the highest value of a column; table and column names are inserted verbatim. An
    ''' empty table gives 0, and an error is shown and also leaves the result at 0.
    ''' </summary>
    Public Shared Function GetMaxAutoIDFromTable(ds As TORTERIODataSource, Tablename As String, Optional Spaltenname As String = "autoid") As Integer
        Try
            Dim ret As Integer
            Dim SQL As String

            SQL = " select max(" & Spaltenname & ") as maxid from " & Tablename & vbNewLine
            Dim dt As DataTable = ds.RunQuery(SQL)

            If IsDBNull(dt.Rows(0).Item("maxid")) Then
                Return 0
            Else
                ret = dt.Rows(0).Item("maxid")
            End If

            Return ret
        Catch ex As Exception
            LogHandler.ShowError(GetType(FMCommon), "Fehler beim Auslesen der MaxID " & ex.Message, ex)

        End Try
    End Function

    ''' <summary>
    ''' Maps each Feld of a module to its Anzeigetext. A duplicate Feld makes Add throw, which is
    ''' logged and returns Nothing.
    ''' </summary>
    Public Shared Function GetIndividuelleModulText(m_ds As TORTERIODataSource, Modulname As String) As Dictionary(Of String, String)
        Try
            Dim SQL As String
            Dim dt As DataTable

            SQL = "select * from T_fm_modul_BESCHREIBUNGEN where modulname=@modulname"
            dt = m_ds.RunQuery(SQL, {m_ds.GetNewParameter("@modulname", If(Modulname, ""))})
            Dim dic As New Dictionary(Of String, String)

            For Each dr As DataRow In dt.Rows
                dic.Add(dr.Item("Feld"), dr.Item("Anzeigetext"))
            Next

            Return dic

        Catch ex As Exception
            LogHandler.LogError(GetType(FMCommon), "Fehler beim Setzen der Individuellen Texte " & ex.Message, ex)
            Return Nothing
        End Try
    End Function

    ''' <summary>
    ''' Reads the first row of the named table, inserted verbatim, for an exact rkv_id, or Nothing.
    ''' </summary>
    Public Shared Function GetQRR_xxxByRKVID(m_ds As TORTERIODataSource, Tablename As String, RKVID As String) As DataRow
        Try
            Dim SQL As String
            Dim dr As DataRow
            SQL = "select * from " & Tablename & " where rkv_id =@rkvid"
            Dim dt As DataTable = m_ds.RunQuery(SQL, {m_ds.GetNewParameter("@rkvid", If(RKVID, ""))})
            dr = If(dt IsNot Nothing AndAlso dt.Rows.Count > 0, dt.Rows(0), Nothing)

            Return dr

        Catch ex As Exception
            LogHandler.ShowError(GetType(FMCommon), "Fehler beim Setzen der Individuellen Texte " & ex.Message, ex)
            Return Nothing
        End Try

    End Function

    ''' <summary>
    ''' Returns all rooms of a property with empty placeholder columns added and the floor name
    ''' taken from the project keyed by the first 14 characters of the room id. Rows are sorted by
    ''' usage.
    ''' </summary>
    Public Shared Function GetRaeumeByLIEGID(m_ds As TORTERIODataSource, LiegID As String) As DataTable
        Try
            Dim SQL As String

            SQL = "select *,'' as Flaechennutzung,'' as BelegID,'' as flnutz_kat," & vbCrLf
            SQL &= "'' as raum_rein_int, '' as raum_rein_int_einheit, '' as raum_rein_aufschlag, '' as raum_rein_intN, '' as raum_rein_intn_einheit," & vbCrLf
            SQL &= "'' as raum_rein_intN_Dauer,'' as raum_rein_intn_Dauereinheit,'' as reinkat_id,fmsProject.Name as geschossname" & vbCrLf
            SQL &= " from qrr_raum  " & vbCrLf
            SQL &= " left join fmsproject on fmsproject.rkv_key=left(rkv_id,14)" & vbCrLf
            SQL &= " where left(rkv_id,6)=@liegid" & vbCrLf
            SQL &= "order by nutzung"
            Dim dt As DataTable = m_ds.RunQuery(SQL, {m_ds.GetNewParameter("@liegid", If(LiegID, ""))})

            Return dt

        Catch ex As Exception
            LogHandler.ShowError(GetType(FMCommon), "Fehler beim Setzen der Individuellen Texte " & ex.Message, ex)
            Return Nothing
        End Try

    End Function

    ''' <summary>
    ''' Same as GetRaeumeByLIEGID but limited to one floor, matched on the 14-character key prefix.
    ''' </summary>
    Public Shared Function GetRaeumeByLIEGID_OBJ_Geschoss(m_ds As TORTERIODataSource, rkvid As String) As DataTable
        Try
            Dim SQL As String

            SQL = "select *,'' as Flaechennutzung,'' as BelegID,'' as flnutz_kat," & vbCrLf
            SQL &= "'' as raum_rein_int, '' as raum_rein_int_einheit, '' as raum_rein_aufschlag, '' as raum_rein_intN, '' as raum_rein_intn_einheit," & vbCrLf
            SQL &= "'' as raum_rein_intN_Dauer,'' as raum_rein_intn_Dauereinheit,'' as reinkat_id,fmsProject.Name as geschossname" & vbCrLf
            SQL &= " from qrr_raum  " & vbCrLf
            SQL &= " left join fmsproject on fmsproject.rkv_key=left(rkv_id,14)" & vbCrLf
            SQL &= " where left(rkv_id,14)=@rkvid" & vbCrLf
            SQL &= "order by nutzung"
            Dim dt As DataTable = m_ds.RunQuery(SQL, {m_ds.GetNewParameter("@rkvid", If(rkvid, ""))})

            Return dt

        Catch ex As Exception
            LogHandler.ShowError(GetType(FMCommon), "Fehler beim Setzen der Individuellen Texte " & ex.Message, ex)
            Return Nothing
        End Try

    End Function

    ''' <summary>
    ''' Same columns for several properties. LiegIDs is inserted verbatim into IN (...), and rows
    ''' are sorted by room id, then usage.
    ''' </summary>
    Public Shared Function GetRaeumeByLIEGIDs(m_ds As TORTERIODataSource, LiegIDs As String) As DataTable
        Try
            Dim SQL As String

            SQL = "select *,'' as Flaechennutzung,'' as BelegID,'' as flnutz_kat," & vbCrLf
            SQL &= "'' as raum_rein_int, '' as raum_rein_int_einheit, '' as raum_rein_aufschlag, '' as raum_rein_intN, '' as raum_rein_intn_einheit," & vbCrLf
            SQL &= "'' as raum_rein_intN_Dauer,'' as raum_rein_intn_Dauereinheit,'' as reinkat_id,fmsProject.Name as geschossname" & vbCrLf
            SQL &= " from qrr_raum  " & vbCrLf
            SQL &= " left join fmsproject on fmsproject.rkv_key=left(rkv_id,14)" & vbCrLf
            SQL &= " where left(rkv_id,6) in (" & LiegIDs & ")" & vbCrLf
            SQL &= "order by rkv_id,nutzung"
            Dim dt As DataTable = m_ds.RunQuery(SQL)

            Return dt

        Catch ex As Exception
            LogHandler.ShowError(GetType(FMCommon), "Fehler beim Setzen der Individuellen Texte " & ex.Message, ex)
            Return Nothing
        End Try
    End Function

    ''' <summary>
    ''' Counts parking spaces whose id starts with the property id. Errors are shown and return 0.
    ''' </summary>
    Public Shared Function GetAnzahlParkplatz(m_ds As TORTERIODataSource, LiegID As String) As Integer
        Try
            Dim SQL As String
            Dim dt As DataTable

            SQL = "select count(*) as cnt from qrr_parkplatz where left(rkv_id,6)=@liegid"
            dt = m_ds.RunQuery(SQL, {m_ds.GetNewParameter("@liegid", If(LiegID, ""))})

            Return dt.Rows(0).Item("cnt")
        Catch ex As Exception
            LogHandler.ShowError(GetType(FMCommon), "Fehler beim Auslesen der Anzahl der Parkplätze " & ex.Message, ex)
            Return 0
        End Try
    End Function

    ''' <summary>
    ''' Returns the open (end_date NULL) area rows of one id. RKVID is inserted verbatim without
    ''' quotes, so it must already be a valid SQL literal.
    ''' </summary>
    Public Shared Function GetItemsAreaByRKVID(m_ds As TORTERIODataSource, RKVID As String) As DataTable
        Try
            Dim SQL As String
            Dim dt As DataTable
            SQL = "select * from t_items_area where rkv_id=" & RKVID & "" & vbCrLf
            SQL &= "and end_date is null"
            dt = m_ds.RunQuery(SQL)

            Return dt

        Catch ex As Exception
            LogHandler.LogError(GetType(FMCommon), "Fehler beim Auslesen Zeile(T_ITEMS_AREA) " & ex.Message, ex)
            Return Nothing
        End Try

    End Function

    ''' <summary>
    ''' Sets or clears a room's rental flag as the text "Ja" or "Nein" with change time and user.
    ''' The first existing row is updated by TRVID; otherwise a new row with the room id is
    ''' inserted.
    ''' </summary>
    Public Shared Function RaumZuweisenMietflaeche(ds As TORTERIODataSource, RKVId As String, UID As Integer, Optional Zuweisen As Boolean = True) As Boolean

        Dim SQL As String = "SELECT TRVID FROM T_RAUM_VERMIETEN WHERE RKV_ID=@rkvid"
        Dim dt As DataTable = ds.RunQuery(SQL, {ds.GetNewParameter("@rkvid", If(RKVId, ""))})

        Dim bolean = "Nein"
        If Zuweisen = True Then
            bolean = "Ja"
        End If

        Dim iu As New InsertUpateManager(ds, "T_RAUM_VERMIETEN")
        iu.AddDataParameter("changedt", Now)
        iu.AddDataParameter("changeuid", UID)
        iu.AddDataParameter("vermietet", bolean)

        If dt?.Rows.Count > 0 Then
            iu.AddWhereParameter("TRVID", dt.Rows(0)("TRVID"))
            iu.PerformUpdate()
        Else
            iu.AddDataParameter("rkv_id", RKVId)
            iu.PerformInsert()
        End If


    End Function

    ''' <summary>
    ''' Applies the single-room overload to each id in turn, with the same flag and user.
    ''' </summary>
    Public Shared Function RaumZuweisenMietflaeche(ds As TORTERIODataSource, RKVId As String(), UID As Integer, Optional Zuweisen As Boolean = True) As Boolean
        For Each singleRkvId As String In RKVId
            RaumZuweisenMietflaeche(ds, singleRkvId, UID, Zuweisen)
        Next
    End Function

    ''' <summary>
    ''' Reads a room's rental flag through the given command, overwriting its CommandText. It
    ''' returns 0 for "nein", 1 for "ja" in any case, and 2 for any other value, no row, NULL or an
    ''' id that ObjectKeyProvider rejects.
    ''' </summary>
    Public Shared Function RaumIstMietflaeche(cmd As DbCommand, RKVId As String) As Integer

        If ObjectKeyProvider.IsValidRKVID(RKVId) Then
            cmd.CommandText = "SELECT vermietet FROM T_RAUM_VERMIETEN WHERE RKV_ID='" & RKVId & "'"
            Dim result As String = cmd.ExecuteScalar

            If Not result Is Nothing AndAlso Not IsDBNull(result) Then
                If result.ToLower = "nein" Then
                    Return 0
                ElseIf result.ToLower = "ja" Then
                    Return 1
                Else
                    Return 2
                End If
            Else
                Return 2
            End If
        Else
            Return 2
        End If

    End Function

    ''' <summary>
    ''' Returns the common flag of all rooms, or 3 as soon as one differs from the first. For
    ''' instance, flags 1, 1 give 1, while 1, 0 give 3. The array must not be empty.
    ''' </summary>
    Public Shared Function RaumIstMietflaeche(cmd As DbCommand, RKVId As String()) As Integer

        Dim result As Integer
        result = RaumIstMietflaeche(cmd, RKVId(0))
        For i As Integer = 1 To RKVId.Length - 1
            Dim result2 As Integer = RaumIstMietflaeche(cmd, RKVId(i))
            If result2 <> result Then Return 3
        Next

        Return result

    End Function
    ''' <summary>
    ''' Returns the distinct non-empty values of a column, sorted, with table and column names
    ''' inserted verbatim. WhereBedingung is appended after "where len(...) &gt; 0", so it must
    ''' begin with AND or OR.
    ''' </summary>
    Public Shared Function GetDistinctWerteAusEinerSpalte(ds As TORTERIODataSource, Spaltenname As String, Tabellenname As String, Optional WhereBedingung As String = "") As DataTable
        Try

            Dim SQL As String
            SQL = "select distinct " & Spaltenname & " as distinctwert from " & Tabellenname & " where len(" & Spaltenname & ") > 0" & vbCrLf
            If WhereBedingung <> String.Empty Then
                SQL &= WhereBedingung & vbCrLf
            End If
            SQL &= " order by " & Spaltenname & vbCrLf

            Dim dt As DataTable = ds.RunQuery(SQL)

            Return dt

        Catch ex As Exception
            MsgBox("Fehler beim Auslesen der " & Spaltenname & " " & ex.Message, MsgBoxStyle.Critical)
            Return Nothing
        End Try
    End Function

    ''' <summary>
    ''' Converts an image to an Icon through a GDI icon handle. The value passed in must be a Bitmap
    ''' at runtime for GetHicon to be callable.
    ''' </summary>
    Public Shared Function convBMPtoICO(ByVal theBMP As Image, ByVal newSize As Size) As Icon
        Dim bmp As New Bitmap(newSize.Width, newSize.Height)

        bmp = theBMP   'Zeiger auf Image setzen

        Return System.Drawing.Icon.FromHandle(bmp.GetHicon()) 'Bild konvertieren und zurückgeben
    End Function

    ''' <summary>
    ''' Lists the column names of a table from INFORMATION_SCHEMA. Errors show a message box and
    ''' return Nothing.
    ''' </summary>
    Public Shared Function GetColumnsFromTable(ds As TORTERIODataSource, Tabellenname As String) As DataTable

        Try

            Dim SQL As String
            SQL = "SELECT column_name FROM INFORMATION_SCHEMA.COLUMNS WHERE TABLE_NAME = @tablename"

            Dim dt As DataTable = ds.RunQuery(SQL, {ds.GetNewParameter("@tablename", If(Tabellenname, ""))})

            Return dt

        Catch ex As Exception
            MsgBox("Fehler beim Auslesen der Spaltennamen " & ex.Message, MsgBoxStyle.Critical)
            Return Nothing
        End Try


    End Function

    ''' <summary>
    ''' Saves one filter setting per area, sub-area, user and key: it updates the first matching row
    ''' by autoid or inserts a new one. Errors show a message box and give False.
    ''' </summary>
    Public Shared Function InsertFilterEinstellungen(ds As TORTERIODataSource, Bereich As String, Subbereich As String, Key As String, Value As String, UserID As String) As Boolean
        Try

            Dim SQL As String
            SQL = "select * from t_fm_filter where  bereich=@bereich and subbereich=@subbereich and userid=@userid and [key]=@key "
            Dim dt As DataTable = ds.RunQuery(SQL, {ds.GetNewParameter("@bereich", If(Bereich, "")), ds.GetNewParameter("@subbereich", If(Subbereich, "")), ds.GetNewParameter("@userid", If(UserID, "")), ds.GetNewParameter("@key", If(Key, ""))})

            Dim iu As New InsertUpateManager(ds, "T_FM_FILTER")
            iu.AddDataParameter("Bereich", Bereich)
            iu.AddDataParameter("Subbereich", Subbereich)
            iu.AddDataParameter("Key", Key)
            iu.AddDataParameter("Value", Value)
            iu.AddDataParameter("UserID", UserID)
            iu.AddDataParameter("CHUID", UserID)
            iu.AddDataParameter("CHDAT", Now)
            If dt.Rows.Count = 0 Then
                iu.PerformInsert()
            Else
                iu.AddWhereParameter("autoid", dt.Rows(0).Item("autoid"))
                iu.PerformUpdate()
            End If

            Return True

        Catch ex As Exception
            MsgBox("Fehler beim Speichern der Filtereinstellungen" & ex.Message, MsgBoxStyle.Critical)
            Return Nothing
        End Try
    End Function

    ''' <summary>
    ''' Returns all saved filter rows of a user for one area and sub-area.
    ''' </summary>
    Public Shared Function GetFilterEinstellungen(ds As TORTERIODataSource, Bereich As String, Subbereich As String, UserID As String) As DataTable
        Try

            Dim SQL As String
            SQL = "select * from t_fm_filter where bereich=@bereich and subbereich=@subbereich and userid=@userid"
            Dim dt As DataTable = ds.RunQuery(SQL, {ds.GetNewParameter("@bereich", If(Bereich, "")), ds.GetNewParameter("@subbereich", If(Subbereich, "")), ds.GetNewParameter("@userid", If(UserID, ""))})

            Return dt

        Catch ex As Exception
            MsgBox("Fehler beim Auslesen der Filtereinstellungen " & ex.Message, MsgBoxStyle.Critical)

        End Try
    End Function

    ''' <summary>
    ''' Selects the first row whose first cell, or whose bound item's named field, equals SuchWert,
    ''' and scrolls it to the top. A null cell value throws, which is shown through LogHandler.
    ''' </summary>
    Public Shared Function SucheZeileUndMarkiere(dgv As DataGridView, SuchWert As String, Optional Spaltenname As String = "") As Boolean
        Try
            For i = 0 To dgv.Rows.Count - 1
                If Spaltenname = String.Empty Then

                    If dgv.Rows(i).Cells(0).Value.ToString = SuchWert Then
                        dgv.Rows(i).Selected = True
                        dgv.FirstDisplayedScrollingRowIndex = i
                        Exit For
                    End If
                Else
                    ' DataBoundItem is indexed late-bound by name, which works for bound items
                    ' such as DataRowView.
                    If dgv.Rows(i).DataBoundItem(Spaltenname).ToString = SuchWert Then
                        dgv.Rows(i).Selected = True
                        dgv.FirstDisplayedScrollingRowIndex = i
                        Exit For
                    End If
                End If


            Next
        Catch ex As Exception
            LogHandler.ShowError(GetType(FMCommon), "Fehler beim Markieren der Zeile", ex)
            Return False
        End Try
    End Function

    ''' <summary>
    ''' Opens a non-modal window with a scrollable, read-only-style multiline text box filling it.
    ''' </summary>
    Public Shared Sub ShowMeldungsFenster(Meldung As String, Hoehe As Integer, Breite As Integer, FormText As String)
        Try
            Dim meldungsform As New Form
            Dim meldungsbox As New TextBox
            meldungsbox.Multiline = True
            meldungsbox.ScrollBars = ScrollBars.Both
            meldungsbox.Dock = DockStyle.Fill
            meldungsbox.Text = Meldung
            meldungsform.Controls.Add(meldungsbox)
            meldungsform.Width = Breite
            meldungsform.Height = Hoehe
            meldungsform.Text = FormText

            meldungsform.Show()
        Catch ex As Exception
            LogHandler.ShowError(GetType(FMCommon), "Fehler " & vbNewLine & ex.Message, ex)
        End Try

    End Sub

    ''' <summary>
    ''' Returns the lookup rows for an area, sub-area and name. Errors show a message box.
    ''' </summary>
    Public Shared Function GetLookup(ds As TORTERIODataSource, Bereich As String, Subbereich As String, Name As String) As DataTable
        Try

            Dim SQL As String
            SQL = "select * from t_fm_lookup where bereich=@bereich and subbereich=@subbereich and name=@name"
            Dim dt As DataTable = ds.RunQuery(SQL, {ds.GetNewParameter("@bereich", If(Bereich, "")), ds.GetNewParameter("@subbereich", If(Subbereich, "")), ds.GetNewParameter("@name", If(Name, ""))})

            Return dt

        Catch ex As Exception
            MsgBox("Fehler beim Auslesen der Lookupwerte " & ex.Message, MsgBoxStyle.Critical)

        End Try
    End Function

    ''' <summary>
    ''' Pivots name/value rows into columns per key. Rows (K=1, a, 10), (K=1, b, 20), (K=2, a, 30)
    ''' become columns K, a, b with rows (1, 10, 20) and (2, 30, null). Returns Nothing for null or
    ''' empty input or missing columns.
    ''' </summary>
    Public Shared Function PivotTable(dt As DataTable, KeyColumn As String, NamesColumn As String, ValuesColumn As String) As DataTable

        If dt Is Nothing OrElse dt.Rows.Count = 0 OrElse Not dt.Columns.Contains(KeyColumn) OrElse Not dt.Columns.Contains(NamesColumn) OrElse Not dt.Columns.Contains(ValuesColumn) Then
            Return Nothing
        End If
        Dim ret As DataTable = dt.Clone
        Dim distinctKeys As List(Of String) = (From dr In dt.Rows Select k = CType(dr, DataRow)(KeyColumn).ToString).Distinct.ToList
        Dim distinctNames As List(Of String) = (From dr In dt.Rows Select n = CType(dr, DataRow)(NamesColumn).ToString).Distinct.ToList

        ' The clone keeps every other column with its type, while the name and value columns give
        ' way to one text column per distinct name.
        ret.Columns.Remove(NamesColumn)
        ret.Columns.Remove(ValuesColumn)

        For Each name As String In distinctNames
            ' A name that equals an existing column reuses that column, and its value then
            ' overwrites the copied one.
            If Not ret.Columns.Contains(name) Then
                ret.Columns.Add(name)
            End If
        Next
        For Each key As String In distinctKeys
            Dim newRow As DataRow = ret.NewRow
            ' Rows are gathered per key by scanning the whole table, so the cost grows with keys ×
            ' rows. Output rows follow the order in which keys first appear.
            Dim oldrows As List(Of DataRow) = (From dr As DataRow In dt.Rows Where dr(KeyColumn).ToString = key).ToList
            If Not oldrows Is Nothing AndAlso oldrows.Count > 0 Then
                For Each column As DataColumn In dt.Columns
                    If Not column.ColumnName = NamesColumn AndAlso Not column.ColumnName = ValuesColumn Then
                        ' Non-pivot columns are copied from the first row of each key.
                        newRow(column.ColumnName) = oldrows(0)(column.ColumnName)
                    End If
                Next
                For Each oldrow As DataRow In oldrows
                    ' Rows with an empty name are skipped, and values are stored as text.
                    If Not oldrow(NamesColumn).ToString = String.Empty Then
                        newRow(oldrow(NamesColumn).ToString) = oldrow(ValuesColumn).ToString
                    End If
                Next
                ret.Rows.Add(newRow)
            End If
        Next

        ret.AcceptChanges()

        Return ret
    End Function

    ''' <summary>
    ''' Inserts a fire-safety round with creation and change time both set to the local time.
    ''' Returns False after showing the error.
    ''' </summary>
    Public Shared Function InsertBrandschutzbuchRundgang(ds As TORTERIODataSource, Beschreibung As String, VonWem As String, Wann As String, DauerH As Integer, DauerMin As Integer, Art As String, Jahr As String, Kommentar As String) As Boolean
        Try

            Dim IU As New InsertUpateManager(ds, "T_Brandschutzbuch_Rundgang")
            IU.AddDataParameter("beschreibung", Beschreibung.ToString)
            IU.AddDataParameter("rundgangvonwem", VonWem.ToString)
            IU.AddDataParameter("rundgangwann", Wann.ToString)
            IU.AddDataParameter("dauer", DauerH)
            IU.AddDataParameter("dauermin", DauerMin)
            IU.AddDataParameter("art", Art.ToString)
            IU.AddDataParameter("jahr", Jahr)
            IU.AddDataParameter("kommentar", Kommentar.ToString)
            IU.AddDataParameter("chdat", Now)
            IU.AddDataParameter("crdat", Now)
            IU.PerformInsert()

            Return True

        Catch ex As Exception
            LogHandler.ShowError(GetType(FMCommon), "Fehler beim Anlegen von einem Brandschutzrundgang " & vbNewLine & ex.Message, ex)
            Return False
        End Try
    End Function

    ''' <summary>
    ''' object_id returns NULL for an unknown name, so any non-null result means the object exists.
    ''' </summary>
    Public Shared Function ExistsDbObject(ds As TORTERIODataSource, name As String) As Boolean
        Dim erg = ds.GetValue("select object_id(@name)", {ds.GetNewParameter("@name", If(name, ""))})
        Return Not IsDBNull(erg) AndAlso Not erg Is Nothing
    End Function

    ''' <summary>
    ''' Copies a directory's files and, if requested, its subdirectories recursively. CopyTo does
    ''' not overwrite, so an existing target file throws, which stops the remaining copy and shows
    ''' the error.
    ''' </summary>
    Public Shared Sub DirectoryCopy(sourceDirName As String, destDirName As String, copySubDirs As Boolean)
        Try
            Dim dir As DirectoryInfo = New DirectoryInfo(sourceDirName)

            If (Not dir.Exists) Then
                Throw New DirectoryNotFoundException("Source directory does not exist or could not be found: " & sourceDirName)
            End If

            Dim dirs() As IO.DirectoryInfo = dir.GetDirectories()

            ' If the destination directory doesn't exist, create it.
            If Not Directory.Exists(destDirName) Then
                Directory.CreateDirectory(destDirName)
            End If

            ' Get the files in the source directory and copy to the destination directory.
            Dim files() As IO.FileInfo = dir.GetFiles()
            For Each thefile As IO.FileInfo In files
                Dim tempPath As String = System.IO.Path.Combine(destDirName, thefile.Name)
                thefile.CopyTo(tempPath, False)
            Next

            ' If copySubDirs is true, copy the subdirectories.
            If copySubDirs Then
                For Each subdir As System.IO.DirectoryInfo In dirs
                    Dim tempPath As String = System.IO.Path.Combine(destDirName, subdir.Name)
                    DirectoryCopy(subdir.FullName, tempPath, copySubDirs)
                Next
            End If

        Catch ex As Exception
            LogHandler.ShowError(GetType(FMCommon), "Fehler beim Kopieren der DWF-Files(Historie) " & vbNewLine & ex.Message, ex)
        End Try
    End Sub

    ''' <summary>
    ''' Returns the person rows for a PNR list inserted verbatim into IN (...).
    ''' </summary>
    Public Shared Function CheckZustaendigePersonIsPNR(ds As TORTERIODataSource, pnrs As String) As DataTable

        Dim SQL As String = "Select * from T_FMS_PERSON where PNR in (" & pnrs & ")"
        Dim dt As DataTable = ds.RunQuery(SQL)

        Return dt

    End Function

    ''' <summary>
    ''' Returns the hidden-field rows configured for an area. Errors are shown and return Nothing.
    ''' </summary>
    Public Shared Function GetHiddenFieldsByBereich(ds As TORTERIODataSource, Bereich As String) As DataTable
        Try
            Dim SQL As String
            SQL = "select * from T_FM_HIDDEN_FIELDS" & vbNewLine
            SQL &= "where Bereich=@bereich"
            Dim dt As DataTable = ds.RunQuery(SQL, {ds.GetNewParameter("@bereich", If(Bereich, ""))})

            Return dt

        Catch ex As Exception
            LogHandler.ShowError(GetType(FMCommon), "Fehler beim Auslesen der HiddenFelder " & vbNewLine & ex.Message, ex)
            Return Nothing
        End Try
    End Function

    ''' <summary>
    ''' Loads an image from a byte array through a memory stream.
    ''' </summary>
    Public Shared Function ImageFromBuffer(buffer As Byte()) As Image
        Dim stream As New IO.MemoryStream
        stream.Write(buffer, 0, buffer.Length)
        Debug.Assert((stream.Length > 0), "imagebuffer has null length")
        ' Rewinding is required because Write leaves the position at the end, where FromStream
        ' would find no data.
        stream.Position = 0
        Dim ret As Image = Image.FromStream(stream)
        stream.Close()
        stream.Dispose()
        stream = Nothing
        Return ret
    End Function

    ''' <summary>
    ''' Scales an image into a target size. With preserveAspectRatio, a zero dimension is derived
    ''' from the other one, and the smaller ratio is used so the result fits the box: 400×200 into
    ''' 100×100 uses 0.25 and gives 100×50. Without it, the image is stretched to the exact size.
    ''' </summary>
    Public Shared Function ResizeImage(image As Image, size As Size, Optional preserveAspectRatio As Boolean = True) As Image
        Dim newWidth As Integer
        Dim newHeight As Integer
        If preserveAspectRatio Then
            Dim originalWidth As Integer = image.Width
            Dim originalHeight As Integer = image.Height
            If size.Width = 0 Then
                size.Width = (originalWidth * (size.Height / originalHeight))
            End If
            If size.Height = 0 Then
                size.Height = (originalHeight * (size.Width / originalWidth))
            End If

            Dim percentWidth As Single = (CType(size.Width, Single) / CType(originalWidth, Single))
            Dim percentHeight As Single = (CType(size.Height, Single) / CType(originalHeight, Single))
            Dim percent As Single = If(percentHeight < percentWidth, percentHeight, percentWidth)
            newWidth = CType((originalWidth * percent), Integer)
            newHeight = CType((originalHeight * percent), Integer)
        Else
            newWidth = size.Width
            newHeight = size.Height
        End If
        Dim newImage As Image = New Bitmap(newWidth, newHeight)
        Using graphicsHandle As Graphics = Graphics.FromImage(newImage)
            graphicsHandle.InterpolationMode = Drawing2D.InterpolationMode.HighQualityBicubic
            graphicsHandle.PixelOffsetMode = Drawing2D.PixelOffsetMode.HighQuality
            graphicsHandle.DrawImage(image, 0, 0, newWidth, newHeight)
        End Using
        Return newImage
    End Function

    ''' <summary>
    ''' Finds the company for a site and trade, plus its contact for mail delivery. Both ByRef
    ''' outputs are set only when found and otherwise keep the caller's values, so callers should
    ''' initialise them.
    ''' </summary>
    Public Shared Sub GetFirmaFromStandortUndGewerk(ds As TORTERIODataSource, rkvId As String, gewerk As String, ByRef firma As Integer, ByRef firmaPostId As Integer)
        Dim gewerkId = ds.GetValue("SELECT LOOKUPID FROM TORTERIO_DOX.LOOKUP_VALUES where [VALUE] = @gewerk and LOOKUP_BERID = 'WI_QUAL_MAINTAIN'", {ds.GetNewParameter("@gewerk", gewerk)})
        If Not IsDBNull(gewerkId) AndAlso Not gewerkId Is Nothing Then
            ' The company id comes from the contact person when one is set, otherwise from the
            ' person's DZWK. Responsibles are matched to persons by PNR substring.
            Dim sql = "select case when isnull(ansp.firmenid, '') = '' then pers.dzwk else ansp.firmenid end as firmenid from TORTERIO_DOX.PIDX pid" & vbNewLine
            sql &= "left join TORTERIO_DOX.OT_MT_RESPONSIBLES res on pid.HID = res.HID" & vbNewLine
            sql &= "left join T_FMS_Person pers on res.PNR like '%' + pers.PNR + '%'" & vbNewLine
            sql &= "left join T_FIRMENVERWALTUNG_ANSPRECHPARTNER ansp on pers.DZWK = ansp.AutoID and pers.PersType = 10010" & vbNewLine
            sql &= "where pid.RKV_ID = left(@standort,6) and res.GewerkId = @gewerkid"
            Dim obj = ds.GetValue(sql, {ds.GetNewParameter("@standort", rkvId), ds.GetNewParameter("@gewerkid", gewerkId)})
            If Not IsDBNull(obj) AndAlso Not obj Is Nothing Then
                firma = obj
                ' The postal contact is the company's contact row with AnsprechTyp 20 and
                ' KennzMailversand 10.
                Dim persId = ds.GetValue("SELECT AutoID from T_FIRMENVERWALTUNG_ANSPRECHPARTNER where FirmenID = @firma and AnsprechTyp=20 and KennzMailversand=10", {ds.GetNewParameter("@firma", firma)})
                If Not IsDBNull(persId) AndAlso Not persId Is Nothing Then
                    firmaPostId = persId
                End If
            End If
        End If
    End Sub

    ''' <summary>
    ''' Turns a dash-separated id into readable names: economic unit, object from two parts, floor
    ''' from three parts, and room from five or more parts, joined with " - ". The property must
    ''' exist, since row 0 is read without a check.
    ''' </summary>
    Public Shared Function TranslateRKVID(ds As TORTERIODataSource, rkvid As String) As String
        Dim splits = rkvid.Split("-"c)
        Dim liegid = splits(0)
        Dim wk = FMLiegenschaftsLayer.GetLiegDatenByLIEGID(ds, liegid).Rows(0)("Wirtschaftskoerper")
        Dim objname As String = ""
        If splits.Length > 1 Then
            Dim objid As String = splits(1)
            objname = FMObjektLayer.GetObjektDaten(ds, $"{liegid}-{objid}", False)
        End If
        Dim geschoss As String = ""
        If splits.Length > 2 Then
            Dim objid As String = splits(1)
            Dim geschidx As String = splits(2)
            geschoss = FMRKVLayer.GetGeschossName(ds, $"{liegid}-{objid}-{geschidx}")
        End If
        Dim raum As String = ""
        If splits.Length > 4 Then
            raum = FMRKVLayer.GetRoomName(ds, rkvid, False, "")
        End If
        Dim result = String.Join(" - ", {wk, objname, geschoss, raum})
        ' Trimming dashes and spaces removes the empty trailing parts, so a bare property id gives
        ' just its economic unit name.
        Return result.Trim({"-"c, " "c})
    End Function
    ''' <summary>
    ''' Compares if the given value is Nothing or DBNull
    ''' </summary>
    ''' <param name="value">The value to check</param>
    ''' <returns>True if value Is Nothing or DBNull, else False.</returns>
    ''' <remarks>Dont work on structures!</remarks>
    Public Shared Function IsDBNullOrNothing(value As Object) As Boolean
        Return value Is Nothing OrElse IsDBNull(value)
    End Function
    ''' <summary>
    ''' Compares if the given value is not Nothing nor DBNUll and not empty string.
    ''' </summary>
    ''' <param name="value">The value to check</param>
    ''' <returns>True if the value is not nothing, DBNull and not empty string. Else false.</returns>
    ''' <remarks>Dont work on structures!</remarks>
    Public Shared Function IsSomething(value As Object) As Boolean
        ' Whitespace-only text also counts as nothing, so "  " returns False.
        Return Not value Is Nothing AndAlso Not IsDBNull(value) AndAlso Not String.IsNullOrWhiteSpace(value.ToString)
    End Function

    ''' <summary>
    ''' Checks whether a record was changed after chDAT or by another user. Exactly one hit returns
    ''' its change date with the user name converted from CHUID; no hit, or more than one, gives
    ''' Nothing. The table and key names are inserted verbatim, the key field in brackets.
    ''' </summary>
    Public Shared Function CheckDataChanged(ds As TORTERIODataSource, tableName As String, primaryKeyField As String, primaryKeyValue As String, chDAT As Date, chUID As Integer) As CheckDataChangedResult
        Dim sql As String = "SELECT CHDAT,CHUID FROM " & tableName & " WHERE [" & primaryKeyField & "] = @pkv and (CHDAT > @chdat or CHUID <> @chuid)"
        Dim dt As DataTable = ds.RunQuery(sql, {ds.GetNewParameter("@pkv", primaryKeyValue), ds.GetNewParameter("@chdat", chDAT), ds.GetNewParameter("@chuid", chUID)})

        If Not dt Is Nothing AndAlso dt.Rows.Count = 1 Then
            Dim con As New UIDNameConverter
            Dim cuid = con.Convert(dt.Rows(0)("CHUID"), GetType(String), Nothing, CultureInfo.CurrentCulture)
            Dim result As New CheckDataChangedResult(CDate(dt.Rows(0)("CHDAT")), cuid)
            Return result
        End If

        Return Nothing
    End Function

    Public Shared Sub BulkWriteDataTable(tran As DbTransaction, table As DataTable)

        ' The bulk copy joins the caller's transaction, so its rows commit or roll back with it.
        ' The connection must be a SqlConnection.
        Dim Bulkwriter As New SqlBulkCopy(tran.Connection, SqlBulkCopyOptions.Default, tran)

        ' The DataTable's TableName must be the destination table's name.
        Bulkwriter.DestinationTableName = table.TableName
        'timeout 5min
        Bulkwriter.BulkCopyTimeout = 5 * 60

        For Each col As DataColumn In table.Columns
            ' Columns are mapped by identical name, so every DataTable column must exist in the
            ' destination; unmapped destination columns are left out.
            Bulkwriter.ColumnMappings.Add(col.ColumnName, col.ColumnName)
        Next

        Bulkwriter.WriteToServer(table)

    End Sub
    ''' <summary>
    ''' returns the given value or a casted DBNull
    ''' </summary>
    ''' <typeparam name="t">the type of the null value</typeparam>
    ''' <param name="value">the value</param>
    ''' <param name="nullResult">if value is null, the nullresult is returned</param>
    ''' <returns>value or nullResult</returns>
    Public Shared Function CheckDBNull(Of t)(value As Object, nullResult As t) As t
        Return If(IsDBNull(value), nullResult, value)
    End Function
    ''' <summary>
    ''' returns null if the given value is equal or casted dbnull
    ''' </summary>
    ''' <typeparam name="t">the type of the null value</typeparam>
    ''' <param name="value">the value</param>
    ''' <returns>value or casted DBNull</returns>
    Public Shared Function CheckDBNull(Of t)(value As Object) As t
        If IsDBNull(value) Then Return Nothing
        Return CType(value, t)
    End Function
    ''' <summary>
    ''' checks if value is nothing
    ''' </summary>
    ''' <typeparam name="t">The type of the result</typeparam>
    ''' <param name="value">the value to check</param>
    ''' <param name="nullResult">the result if the given value is null</param>
    ''' <returns>value not null, nullresult.</returns>
    Public Shared Function CheckNull(Of t)(value As Object, nullResult As t) As t
        ' Because IsSomething is used, blank and whitespace-only strings also yield nullResult,
        ' not just Nothing and DBNull.
        Return If(IsSomething(value), value, nullResult)
    End Function

    ''' <summary>
    ''' Result of CheckDataChanged: when the record was last changed and by whom.
    ''' </summary>
    Public Class CheckDataChangedResult
        Public Property chDAT As Date
        Public Property UserName As String
        Public Sub New(chDAT As Date, userName As String)
            Me.chDAT = chDAT
            Me.UserName = userName
        End Sub
    End Class

    ''' <summary>
    ''' Thin wrappers around Newtonsoft.Json.
    ''' </summary>
    Public Class JsonHelper
        Public Shared Function SerializeObject(obj As Object) As String
            Dim value As String = String.Empty
            If Not obj Is Nothing Then
                value = Newtonsoft.Json.JsonConvert.SerializeObject(obj)
            End If
            If Not value = String.Empty Then
                ' Strips the quotes around a serialised string, so "abc" comes back as abc. Object
                ' and array JSON starts with a brace or bracket and is not affected. Nothing gives
                ' "".
                value = value.TrimStart(""""c).TrimEnd(""""c)
            End If
            Return value
        End Function

        Public Shared Function DeserializeObject(txt As String) As Object
            ' Without a target type the result is an untyped object, such as a JObject for JSON
            ' objects.
            Return Newtonsoft.Json.JsonConvert.DeserializeObject(txt)
        End Function


    End Class
End Class
