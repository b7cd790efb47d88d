' Loads a user and their rights from the database into the lists of SecurityProviderBase, and
' offers a password login that builds such a provider and records the user id in a process-wide
' session store. The constructor reads the user row, then runs one query for the policies of every
' group the user belongs to and one for the projects assigned to those groups. The base class
' derives all rights from those two lists. Login finds the user, checks the password in one of two
' ways chosen by a WebConfig flag, and calls the constructor only after that check passes.
Imports System.Data.Common
Imports Secure.Interface
Imports TORTERIO.XMLStructure

Namespace TORTERIO.SecurityService

    ''' <summary>Benutzer aus einer Zeile der Tabelle ixUser.</summary>
    Public Class User
        Implements IUser

        Public Property ID As Integer Implements IUser.ID
        Public Property User As String Implements IUser.User
        Public Property Name As String Implements IUser.Name
        Public Property PNR As String Implements IUser.PNR
        Public Property DSTNRZK As String Implements IUser.DSTNRZK
        Public Property EMail As String Implements IUser.EMail
        Public Property Organisation As String Implements IUser.Organisation
        Public Property Benutzerhandbuch As String Implements IUser.Benutzerhandbuch
        Public Property RZ As Boolean Implements IUser.RZ
        Public Property ixFMS As Boolean Implements IUser.ixFMS
        Public Property Tip As Integer Implements IUser.Tip
        Public Property LastLogin As String Implements IUser.LastLogin
        Public Property Group As Integer Implements IUser.Group
        Public Property Page As String Implements IUser.Page
        Public Property Commands As String Implements IUser.Commands
        Public Property Password As String Implements IUser.Password
        Public Property MandantId As Integer? Implements IUser.MandantId

        Public Sub New(row As DataRow)
            ' val returns Nothing for an absent column and for NULL alike, so optional columns
            ' need no separate handling; the If(..., False/0) fallbacks give defaults for the
            ' value fields.
            Dim val = Function(col As String) If(row.Table.Columns.Contains(col) AndAlso Not IsDBNull(row(col)), row(col), Nothing)
            ' A missing or NULL Id converts to 0 rather than failing, since CInt(Nothing) is 0 in
            ' Visual Basic.
            ID = CInt(val("Id"))
            User = CStr(val("User"))
            Name = CStr(val("Name"))
            PNR = CStr(val("PNR"))
            DSTNRZK = CStr(val("DSTNRZK"))
            EMail = CStr(val("Email"))
            Organisation = CStr(val("Organisation"))
            Benutzerhandbuch = CStr(val("Benutzerhandbuch"))
            RZ = CBool(If(val("RZ"), False))
            ixFMS = CBool(If(val("ixFMS"), False))
            Tip = CInt(If(val("Tip"), 0))
            LastLogin = CStr(val("LastLogin"))
            Group = CInt(If(val("Group"), 0))
            Page = CStr(val("Page"))
            Commands = CStr(val("Commands"))
            Password = CStr(val("Password"))
            ' MandantId stays Nothing unless the column exists and holds a value.
            If val("MANDANT_ID") IsNot Nothing Then MandantId = CInt(val("MANDANT_ID"))
        End Sub
    End Class

    ''' <summary>
    ''' Der Sicherheitsdienst des Programms: liest den Benutzer (ixUser), seine Gruppen (ixXTab XId 1 → ixGroup),
    ''' deren Richtlinien (ixXTab XId 9 → T_RKVVSECPOLICY) und Projekt-Zuordnungen (ixXTab XId 4 → fmsProject).
    ''' </summary>
    Public Class SecurityProvider
        Inherits SecurityProviderBase

        ''' <summary>Lädt Benutzer und Rechte des aktiven Benutzers mit dieser Id (ixUser.Status = 10).</summary>
        Public Sub New(ds As TORTERIODataSource, userId As Integer)
            Dim dt As DataTable = ds.RunQuery("select * from ixUser where Id = @uid and Status = 10", ds.GetNewParameter("@uid", userId))
            ' Throwing here means every constructed provider has a CurrentUser.
            If dt.Rows.Count = 0 Then Throw New UnauthorizedAccessException("Unbekannter Benutzer " & userId)
            CurrentUser = New User(dt.Rows(0))

            ' Subquery of the user's group ids, embedded as text in both queries below; both bind
            ' the same @uid parameter.
            Const userGroups As String = "select Id2 from ixXTab where Id1 = @uid and XId = 1"
            Dim sql As String = "select x.Id1 as GroupId, gr.Name as GroupName, p.* from ixXTab as x" & vbCrLf &
                "inner join T_RKVVSECPOLICY as p on p.Id = x.Id2" & vbCrLf &
                "inner join ixGroup as gr on gr.Id = x.Id1" & vbCrLf &
                "where x.XId = 9 and x.Id1 in (" & userGroups & ")"
            ' One row per link between a group and a policy; each policy's GroupIds starts with
            ' just that group, so Combine can later union them.
            For Each r As DataRow In ds.RunQuery(sql, ds.GetNewParameter("@uid", userId)).Rows
                Dim gid As Integer = CInt(r("GroupId"))
                GroupPolicies.Add(New SecurityPolicy With {
                    .ProvidedName = If(IsDBNull(r("ProvidedName")), "", CStr(r("ProvidedName"))),
                    .Description = If(IsDBNull(r("Description")), "", CStr(r("Description"))),
                    .GroupLevel = If(IsDBNull(r("GroupLevel")), SecurityPolicy.NoRightsLevel, CInt(r("GroupLevel"))),
                    .AllowRead = Not IsDBNull(r("AllowRead")) AndAlso CBool(r("AllowRead")),
                    .AllowWrite = Not IsDBNull(r("AllowWrite")) AndAlso CBool(r("AllowWrite")),
                    .Group = New SecurityGroup With {.GID = gid, .Name = CStr(If(IsDBNull(r("GroupName")), "", r("GroupName")))},
                    .GroupIds = New List(Of Integer) From {gid}})
            Next

            ' Here the group id sits in Id2 and the project in Id1, the reverse of the policy
            ' links above.
            sql = "select x.Id2 as GroupId, pr.RKV_KEY from ixXTab as x inner join fmsProject as pr on pr.Id = x.Id1" & vbCrLf &
                "where x.XId = 4 and x.Id2 in (" & userGroups & ")"
            For Each r As DataRow In ds.RunQuery(sql, ds.GetNewParameter("@uid", userId)).Rows
                ' Rows without RKV_KEY are skipped; CStr on a DBNull would throw.
                If Not IsDBNull(r("RKV_KEY")) Then GroupProjects.Add(New KeyValuePair(Of Integer, String)(CInt(r("GroupId")), CStr(r("RKV_KEY"))))
            Next
        End Sub

        ''' <summary>
        ''' Anmeldung mit Benutzername und Passwort wie beim Web-Login: aktiver Benutzer (Status 10), dessen [User]
        ''' (auch ohne Domäne) passt; das Passwort wird im Klartext verglichen oder, wenn WebConfig
        ''' RKVView_HashPasswords gesetzt ist, als "Hash;Salt". Unbekannter Benutzer oder falsches Passwort: Nothing.
        ''' </summary>
        Public Shared Function Login(ds As TORTERIODataSource, userName As String, password As String) As SecurityProvider
            ' The name matches either the full [User] value or the part after the first backslash,
            ' so "DOMAIN\name" is found by "name" too. [User] acts as the LIKE pattern for the
            ' given name.
            Dim sql As String = "Select * from ixUser where Status = 10 and (@username like [User] Or @username like substring([user],charindex('\',[user]) + 1,len([user]) - charindex('\',[user])))"
            Dim dt As DataTable = ds.RunQuery(sql, ds.GetNewParameter("@username", If(userName, "")))
            ' Only the first matching row is checked.
            If dt.Rows.Count = 0 Then Return Nothing
            Dim stored As String = dt.Rows(0)("Password").ToString
            Dim ok As Boolean
            ' A missing flag, or one that does not parse as Boolean, selects the plain comparison.
            If GetWebConfigBoolean(ds, "RKVView_HashPasswords") Then
                ok = IsHashedPassword(If(password, ""), stored)
            Else
                ' Ordinal comparison: exact, case- and culture-sensitive.
                ok = String.Equals(If(password, ""), stored, StringComparison.Ordinal)
            End If
            If Not ok Then Return Nothing
            ' The provider is built only after the password check; it re-reads the user by Id with
            ' the same Status 10 condition.
            Dim sp As New SecurityProvider(ds, CInt(dt.Rows(0)("Id")))
            ' The id goes into the shared SessionService, so "UID" reflects the last successful
            ' login in the process.
            SessionService.Set("UID", sp.CurrentUser.ID)
            Return sp
        End Function

        ''' <summary>Prüft ein Passwort gegen einen Hash im Format "[Base64];[Salt]".</summary>
        Public Shared Function IsHashedPassword(password As String, hash As String) As Boolean
            ' The stored value must split into exactly two parts, hash and salt; anything else is
            ' False.
            If String.IsNullOrWhiteSpace(hash) OrElse Not hash.Contains(";") Then Return False
            Dim parts = hash.Split(";"c)
            If parts.Length <> 2 Then Return False
            ' Recomputes the derived bytes from the password and the stored salt with the argument
            ' 128, Base64-encodes them, and compares the rebuilt "hash;salt" text with the stored
            ' text.
            Return Convert.ToBase64String(Crypto.PasswordDeriveBytes.DeriveBytes(128, password, parts(1))) & ";" & parts(1) = hash
        End Function

        Private Shared Function GetWebConfigBoolean(ds As TORTERIODataSource, key As String) As Boolean
            Dim value As Object = ds.GetValue("select VALUE from WebConfig where NAME = @key", ds.GetNewParameter("@key", key))
            Dim result As Boolean
            ' True only when the row exists, is not NULL and Boolean.TryParse reads it as true,
            ' which accepts any letter case.
            Return value IsNot Nothing AndAlso Not IsDBNull(value) AndAlso Boolean.TryParse(value.ToString, result) AndAlso result
        End Function
    End Class

    ''' <summary>Werte der laufenden Sitzung (z.B. "UID" des angemeldeten Benutzers).</summary>
    Public Class SessionService
        ''' <summary>
        ''' One static dictionary for the whole process, shared by all callers and threads, with
        ''' case-insensitive keys.
        ''' </summary>
        Private Shared ReadOnly m_Values As New Concurrent.ConcurrentDictionary(Of String, Object)(StringComparer.OrdinalIgnoreCase)

        Public Shared Function [Get](key As String, defaultValue As Object) As Object
            Dim value As Object = Nothing
            ' Unknown keys return defaultValue, not Nothing.
            Return If(m_Values.TryGetValue(key, value), value, defaultValue)
        End Function

        Public Shared Sub [Set](key As String, value As Object)
            ' Indexer assignment adds a new key or overwrites an existing one.
            m_Values(key) = value
        End Sub
    End Class

End Namespace
