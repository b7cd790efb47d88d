' Lists and acknowledges approval assignments held in T_FM_APPROVAL_PERSON.
' GetApprovalsFromCurrentUser passes the signed-in user's ID to GetApprovalsByUserId, which
' resolves a person via FMPerson.GetPersonByID and reads that person's open assignments with their
' approval and optional role. SetApprovedStateForApprovalPerson loads one assignment through
' SelectApprovalPersonEntry and checks that it is open and belongs to the current user's PNR
' before stamping it. An assignment counts as open while APPROVED_DATE is null, so stamping it
' removes it from later listings.
Imports TORTERIO.XMLStructure
Imports Secure.Interface
Imports TORTERIO.BLL.WebApiBase

Public Class FMApproval
    ''' <summary>
    ''' Gibt den aktuellen Genehmigungseintrag zurück oder NULL
    ''' </summary>
    ''' <param name="ds"></param>
    ''' <param name="security"></param>
    ''' <param name="approvalPersonUid"></param>
    ''' <returns></returns>
    Public Shared Function SelectApprovalPersonEntry(ds As TORTERIODataSource, security As SecurityProviderBase, approvalPersonUid As Guid) As DataTable
        ' Returns every column, including APPROVED_DATE and PNR, which
        ' SetApprovedStateForApprovalPerson checks.
        Dim strSql = "select * from [dbo].[T_FM_APPROVAL_PERSON] where [APPROVAL_PERSON_UID]=@appersUid"
        Return ds.RunQuery(strSql, {
                           ds.GetNewParameter("@appersUid", approvalPersonUid)
                           })
    End Function

    <WebFunction("approvals")>
    Public Shared Function GetApprovalsFromCurrentUser(ds As TORTERIODataSource, security As SecurityProviderBase) As List(Of ApprovalPersonEntry)
        Return GetApprovalsByUserId(ds, security, security.CurrentUser.ID)
    End Function

    Public Shared Function GetApprovalsByUserId(ds As TORTERIODataSource, security As SecurityProviderBase, userId As Integer) As List(Of ApprovalPersonEntry)
        ' The left join keeps assignments that have no role, giving a DBNull ROLE_NAME. The
        ' APPROVED_DATE filter keeps only unanswered assignments.
        Dim strSql = "
        select apPers.APPROVAL_PERSON_UID,ap.APPROVAL_UID, ap.NAME, ap.DESCRIPTION, apRole.ROLE_NAME, ap.DUE_DATE
        from T_FM_APPROVAL ap
        inner join T_FM_APPROVAL_PERSON apPers on ap.APPROVAL_UID = apPers.APPROVAL_UID
        left join T_FM_APPROVAL_ROLE apRole on apPers.APPROVAL_ROLE_UID = apRole.APPROVAL_ROLE_UID
        where apPers.PNR = @pnr and apPers.DVERNR = @dvernr
        and apPers.APPROVED_DATE is null
    "

        Dim pnr = FMPerson.GetPersonByID(ds, userId)

        ' DVERNR is always bound to the string "1", so only assignments with that value are
        ' listed.
        Dim dt = ds.RunQuery(strSql, {
                           ds.GetNewParameter("@pnr", pnr),
                           ds.GetNewParameter("@dvernr", "1")
                           })

        ' An empty result comes back as Nothing rather than an empty list, so callers must check
        ' for null.
        If dt IsNot Nothing AndAlso dt.Rows.Count > 0 Then
            Dim result = New List(Of ApprovalPersonEntry)
            For Each row As DataRow In dt.Rows
                Dim entry = New ApprovalPersonEntry With {
                    .ApprovalPersonUid = row("APPROVAL_PERSON_UID"),
                    .ApprovalUid = row("APPROVAL_UID"),
                    .Name = CStr(row("NAME")),
                    .Description = row("DESCRIPTION"),
                    .Role = If(IsDBNull(row("ROLE_NAME")), Nothing, CStr(row("ROLE_NAME"))),
                    .DueDate = If(IsDBNull(row("DUE_DATE")), Nothing, row("DUE_DATE"))
                }

                result.Add(entry)
            Next

            Return result
        Else
            Return Nothing
        End If
    End Function


    <WebFunction("approvals")>
    Public Shared Function SetApprovedStateForApprovalPerson(ds As TORTERIODataSource, security As SecurityProviderBase, approvalPersonUid As Guid, isApproved As Boolean) As Boolean
        Dim dt = SelectApprovalPersonEntry(ds, security, approvalPersonUid)

        ' If dt is Nothing, the null-conditional comparison yields Nothing, which If treats as
        ' False.
        If dt?.Rows.Count > 0 Then
            Dim row = dt.Rows(0)
            If IsDBNull(row("APPROVED_DATE")) Then
                ' Unquittierter Eintrag gefunden
                ' -> Prüfe, ob ich der Freigeber bin, also die PNR übereinstimmt
                If row("PNR") = security.CurrentUser.PNR Then
                    ' -> Update Timestamp / IsApproved
                    Dim upM = New TORTERIO.BLL.InsertUpateManager(ds, "T_FM_APPROVAL_PERSON")
                    upM.AddDataParameter("APPROVED_DATE", DateTime.Now)
                    ' APPROVED_DATE is set even when isApproved is False, so a rejection also
                    ' closes the entry. A second call for the same uid then returns False.
                    upM.AddDataParameter("IS_APPROVED", isApproved)
                    upM.AddWhereParameter("APPROVAL_PERSON_UID", approvalPersonUid)
                    upM.PerformUpdate()
                    Return True
                End If
            End If
        End If

        ' Reached for an unknown uid, an entry that has already been answered, or one assigned to
        ' another PNR.
        Return False
    End Function

End Class

<WebDataType>
Public Class ApprovalPersonEntry

    Public Property ApprovalPersonUid As Guid

    Public Property ApprovalUid As Guid

    Public Property Name As String

    Public Property Description As String

    Public Property Role As String

    Public Property DueDate As Date?
End Class
