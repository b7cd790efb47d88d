' Declares the security model (users, groups, per-area policies and the provider contract) and
' implements the merge rule for policies plus a base provider that resolves rights from two lists
' a subclass fills. SecurityProviderBase keeps GroupPolicies and GroupProjects. Every lookup
' passes through PoliciesFor, which selects a name's own policies or falls back to the general
' ones, and then through SecurityPolicy.Combine, which keeps the strongest level and ORs the
' rights. The project variant first narrows the groups by project key prefix, and its array
' overload merges per-id results the opposite way, keeping only rights valid for every id. Both
' dictionary properties are recomputed on each read.
Namespace Secure.Interface

    ''' <summary>Ein angemeldeter Benutzer (Zeile der Tabelle ixUser).</summary>
    Public Interface IUser
        Property ID As Integer
        Property User As String
        Property Name As String
        Property PNR As String
        Property DSTNRZK As String
        Property EMail As String
        Property Organisation As String
        Property Benutzerhandbuch As String
        Property RZ As Boolean
        Property ixFMS As Boolean
        Property Tip As Integer
        Property LastLogin As String
        Property Group As Integer
        Property Page As String
        Property Commands As String
        Property Password As String
        Property MandantId As Integer?
    End Interface

    ''' <summary>Eine Benutzergruppe (ixGroup).</summary>
    Public Class SecurityGroup
        Public Property GID As Integer
        Public Property Name As String
    End Class

    ''' <summary>Recht einer Gruppe auf einen Bereich (ProvidedName). Je kleiner GroupLevel, desto mehr Rechte.</summary>
    Public Interface ISecurityPolicy
        Property ProvidedName As String
        Property Description As String
        Property GroupLevel As Integer
        Property AllowRead As Boolean
        Property AllowWrite As Boolean
        Property Group As SecurityGroup
        ''' <summary>
        ''' Ids of the groups behind a policy: Combine unions them, and the array overload of
        ''' GetInheritedSecPolicyProjectDependend intersects them.
        ''' </summary>
        Property GroupIds As List(Of Integer)
    End Interface

    Public Class SecurityPolicy
        Implements ISecurityPolicy

        ''' <summary>GroupLevel einer Richtlinie ohne Rechte.</summary>
        Public Const NoRightsLevel As Integer = 9999

        Public Property ProvidedName As String Implements ISecurityPolicy.ProvidedName
        Public Property Description As String Implements ISecurityPolicy.Description
        ''' <summary>
        ''' New policies start at NoRightsLevel, which is the value Combine returns when it receives
        ''' no policies at all.
        ''' </summary>
        Public Property GroupLevel As Integer = NoRightsLevel Implements ISecurityPolicy.GroupLevel
        Public Property AllowRead As Boolean Implements ISecurityPolicy.AllowRead
        Public Property AllowWrite As Boolean Implements ISecurityPolicy.AllowWrite
        Public Property Group As SecurityGroup Implements ISecurityPolicy.Group
        Public Property GroupIds As New List(Of Integer) Implements ISecurityPolicy.GroupIds

        ''' <summary>
        ''' Fasst die Richtlinien mehrerer Gruppen zusammen: kleinstes GroupLevel (dessen Gruppe), Lesen/Schreiben,
        ''' sobald eine Gruppe es erlaubt. Ohne Richtlinie: keine Rechte.
        ''' </summary>
        Public Shared Function Combine(providedName As String, policies As IEnumerable(Of ISecurityPolicy)) As SecurityPolicy
            Dim result As New SecurityPolicy With {.ProvidedName = providedName}
            For Each p In policies
                ' Group Is Nothing holds before the first policy is taken (as long as policies
                ' carry a group), so the first policy always sets level, group and description,
                ' whatever its level. After that only a strictly lower level replaces them, so on
                ' a tie the earlier one stays. Example: levels 200, 50, 50 end at 50 taken from
                ' the second policy.
                If result.Group Is Nothing OrElse p.GroupLevel < result.GroupLevel Then
                    result.GroupLevel = p.GroupLevel
                    result.Group = p.Group
                    result.Description = p.Description
                End If
                ' Rights are OR-ed across groups: one group allowing read is enough.
                result.AllowRead = result.AllowRead OrElse p.AllowRead
                result.AllowWrite = result.AllowWrite OrElse p.AllowWrite
                ' Group ids are unioned without duplicates, in first-seen order.
                For Each id In p.GroupIds
                    If Not result.GroupIds.Contains(id) Then result.GroupIds.Add(id)
                Next
            Next
            ' With no policies the result keeps GroupLevel 9999, no group, an empty id list and
            ' both rights False.
            Return result
        End Function
    End Class

    ''' <summary>Sicherheitsdienst der Anwendung: der angemeldete Benutzer und seine Rechte.</summary>
    Public Interface ISecurityProvider
        ReadOnly Property CurrentUser As IUser
        ''' <summary>Die geerbten Rechte je ProvidedName.</summary>
        ReadOnly Property SecPolices As Dictionary(Of String, ISecurityPolicy)
        ''' <summary>Die projektabhängigen Rechte je "ProvidedName|RKV_KEY".</summary>
        ReadOnly Property SecPolicesProjectDependend As Dictionary(Of String, ISecurityPolicy)
        Function GetInheritedSecPolicy(providedName As String) As ISecurityPolicy
        Function GetInheritedSecPolicyProjectDependend(providedName As String, rkvId As String) As ISecurityPolicy
        ''' <summary>Das Recht, das für alle diese RKV-Ids gilt.</summary>
        Function GetInheritedSecPolicyProjectDependend(providedName As String, rkvIds As String()) As ISecurityPolicy
        ''' <summary>Die Richtlinien des Benutzers zu einem ProvidedName je Gruppen-Id.</summary>
        Function GetSecurityPolicies(providedName As String) As Dictionary(Of Integer, ISecurityPolicy)
        Function IsUserSGAdmin() As Boolean
    End Interface

    ''' <summary>Container der DOX-Infrastruktur, den der Web-Host den Web-Funktionen weiterreicht.</summary>
    Public Interface IDoxInfrastructureContainer
    End Interface

    ''' <summary>
    ''' Rechteauflösung aus den Gruppen des Benutzers: jede Gruppe hat Richtlinien (je ProvidedName) und kann
    ''' Projekten (fmsProject, RKV_KEY) zugeordnet sein. Ein ProvidedName ohne eigene Richtlinie erbt die allgemeine
    ''' Richtlinie (ProvidedName ""). Projektabhängig zählen nur Gruppen, die einem Projekt zugeordnet sind, dessen
    ''' RKV_KEY die RKV-Id beginnt; ein SG-Administrator hat seine allgemeinen Rechte überall.
    ''' </summary>
    Public MustInherit Class SecurityProviderBase
        Implements ISecurityProvider

        ''' <summary>Richtlinien je Gruppe.</summary>
        Protected ReadOnly GroupPolicies As New List(Of ISecurityPolicy)
        ''' <summary>Projekt-Zuordnungen: (Gruppen-Id, RKV_KEY).</summary>
        Protected ReadOnly GroupProjects As New List(Of KeyValuePair(Of Integer, String))

        Public Property CurrentUser As IUser Implements ISecurityProvider.CurrentUser

        Public ReadOnly Property SecPolices As Dictionary(Of String, ISecurityPolicy) Implements ISecurityProvider.SecPolices
            Get
                ' Keys are the distinct ProvidedNames found in the groups' policies,
                ' case-insensitive, with a null name counted as the general name. Each value is
                ' the merged, inherited policy, rebuilt on every read.
                Return GroupPolicies.Select(Function(p) If(p.ProvidedName, "")).Distinct(StringComparer.OrdinalIgnoreCase).
                    ToDictionary(Function(n) n, Function(n) GetInheritedSecPolicy(n), StringComparer.OrdinalIgnoreCase)
            End Get
        End Property

        Public ReadOnly Property SecPolicesProjectDependend As Dictionary(Of String, ISecurityPolicy) Implements ISecurityProvider.SecPolicesProjectDependend
            Get
                Dim result As New Dictionary(Of String, ISecurityPolicy)(StringComparer.OrdinalIgnoreCase)
                ' Cross product of every name with every distinct project key, keyed "name|key".
                ' For example, 3 names and 2 keys give 6 entries. Each read re-evaluates
                ' SecPolices and resolves every pair.
                For Each name In SecPolices.Keys
                    For Each key In GroupProjects.Select(Function(gp) gp.Value).Distinct()
                        result(name & "|" & key) = GetInheritedSecPolicyProjectDependend(name, key)
                    Next
                Next
                Return result
            End Get
        End Property

        Private Function PoliciesFor(providedName As String, groupFilter As Func(Of Integer, Boolean)) As List(Of ISecurityPolicy)
            ' Own policies of the name within the groups that pass the filter; names compare
            ' case-insensitively and null counts as the general name.
            Dim own = GroupPolicies.Where(Function(p) String.Equals(If(p.ProvidedName, ""), If(providedName, ""), StringComparison.OrdinalIgnoreCase) AndAlso groupFilter(p.Group.GID)).ToList()
            ' The general policies are used only when no filtered group has an own policy for the
            ' name, and never for the general name itself. So one group's own policy suppresses
            ' inheritance for all groups. Example: group 1 has an own policy for the name and
            ' group 2 only a general one; then only group 1's policy counts.
            If own.Count = 0 AndAlso Not String.IsNullOrEmpty(providedName) Then
                own = GroupPolicies.Where(Function(p) String.IsNullOrEmpty(p.ProvidedName) AndAlso groupFilter(p.Group.GID)).ToList()
            End If
            Return own
        End Function

        Public Function GetInheritedSecPolicy(providedName As String) As ISecurityPolicy Implements ISecurityProvider.GetInheritedSecPolicy
            ' No group filter: every group of the user takes part.
            Return SecurityPolicy.Combine(providedName, PoliciesFor(providedName, Function(g) True))
        End Function

        Public Function GetInheritedSecPolicyProjectDependend(providedName As String, rkvId As String) As ISecurityPolicy Implements ISecurityProvider.GetInheritedSecPolicyProjectDependend
            ' An SG administrator bypasses the project filter and gets the unfiltered result.
            If IsUserSGAdmin() Then Return GetInheritedSecPolicy(providedName)
            Dim key As String = If(rkvId, "")
            ' Groups whose project key is a case-insensitive prefix of the RKV id. For example,
            ' key "AB" matches id "AB12" but not "A1". Empty keys are skipped, and a null rkvId
            ' becomes empty and so matches no key.
            Dim groups As New HashSet(Of Integer)(GroupProjects.Where(Function(gp) Not String.IsNullOrEmpty(gp.Value) AndAlso key.StartsWith(gp.Value, StringComparison.OrdinalIgnoreCase)).Select(Function(gp) gp.Key))
            ' With no matching group the filter passes nothing and Combine returns the no-rights
            ' policy.
            Return SecurityPolicy.Combine(providedName, PoliciesFor(providedName, Function(g) groups.Contains(g)))
        End Function

        Public Function GetInheritedSecPolicyProjectDependend(providedName As String, rkvIds As String()) As ISecurityPolicy Implements ISecurityProvider.GetInheritedSecPolicyProjectDependend
            Dim result As SecurityPolicy = Nothing
            For Each rkvId In rkvIds
                Dim p As ISecurityPolicy = GetInheritedSecPolicyProjectDependend(providedName, rkvId)
                If result Is Nothing Then
                    ' The first id's policy is copied, including a new GroupIds list, so the
                    ' intersection below does not alter the policy it came from.
                    result = New SecurityPolicy With {.ProvidedName = providedName, .Description = p.Description, .GroupLevel = p.GroupLevel, .AllowRead = p.AllowRead, .AllowWrite = p.AllowWrite, .Group = p.Group, .GroupIds = New List(Of Integer)(p.GroupIds)}
                Else
                    ' Merging runs opposite to Combine: the highest level, meaning the fewest
                    ' rights, wins. In this single-line If all three assignments depend on the
                    ' condition. Example: levels 50 and 200 give level 200 with that policy's
                    ' group.
                    If p.GroupLevel > result.GroupLevel Then result.GroupLevel = p.GroupLevel : result.Group = p.Group : result.Description = p.Description
                    ' Read and write must hold for every id: True for one id and False for another
                    ' gives False.
                    result.AllowRead = result.AllowRead AndAlso p.AllowRead
                    result.AllowWrite = result.AllowWrite AndAlso p.AllowWrite
                    ' Only groups that contributed for every id remain.
                    result.GroupIds = result.GroupIds.Intersect(p.GroupIds).ToList()
                End If
            Next
            ' An empty array leaves result as Nothing and yields the no-rights policy.
            Return If(result, SecurityPolicy.Combine(providedName, Enumerable.Empty(Of ISecurityPolicy)()))
        End Function

        Public Function GetSecurityPolicies(providedName As String) As Dictionary(Of Integer, ISecurityPolicy) Implements ISecurityProvider.GetSecurityPolicies
            Dim result As New Dictionary(Of Integer, ISecurityPolicy)
            For Each p In PoliciesFor(providedName, Function(g) True)
                ' Keyed by group id; if one group has several policies for the name, the last one
                ' enumerated replaces the others.
                result(p.Group.GID) = p
            Next
            Return result
        End Function

        ''' <summary>Administrator der Sicherheitsgruppen: sein allgemeines Recht (ProvidedName "") hat GroupLevel 100 oder kleiner.</summary>
        Public Function IsUserSGAdmin() As Boolean Implements ISecurityProvider.IsUserSGAdmin
            ' Checks each group's general policy on its own, not the merged one, so a single
            ' qualifying group is enough; a null ProvidedName also counts as general.
            Return GroupPolicies.Any(Function(p) String.IsNullOrEmpty(p.ProvidedName) AndAlso p.GroupLevel <= 100)
        End Function

    End Class

End Namespace
