' A user record for the web API that carries login, identity, mandant and permission data through
' the IUser interface. It is either created empty or filled from one database row, with database
' nulls replaced by fixed defaults. IsAnonymous then tells the anonymous account apart from real
' users by its user name.
Namespace WebApiBase
Public Class RKVViewWebUser
    Implements Secure.Interface.IUser
    Public Property ID As Integer Implements Secure.Interface.IUser.ID
    Public Property User As String Implements Secure.Interface.IUser.User
    Public Property Name As String Implements Secure.Interface.IUser.Name
    Public Property PNR As String Implements Secure.Interface.IUser.PNR
    Public Property DSTNRZK As String Implements Secure.Interface.IUser.DSTNRZK
    Public Property EMail As String Implements Secure.Interface.IUser.EMail
    Public Property Organisation As String Implements Secure.Interface.IUser.Organisation
    Public Property Benutzerhandbuch As String Implements Secure.Interface.IUser.Benutzerhandbuch
    Public Property RZ As Boolean Implements Secure.Interface.IUser.RZ
    Public Property ixFMS As Boolean Implements Secure.Interface.IUser.ixFMS
    Public Property Tip As Integer Implements Secure.Interface.IUser.Tip
    Public Property LastLogin As String Implements Secure.Interface.IUser.LastLogin
    Public Property Group As Integer Implements Secure.Interface.IUser.Group
    Public Property Page As String Implements Secure.Interface.IUser.Page
    Public Property Commands As String Implements Secure.Interface.IUser.Commands
    Public Property Password As String Implements Secure.Interface.IUser.Password
    Public Property MandantId As Integer? Implements Secure.Interface.IUser.MandantId
    ''' <summary>
    ''' Not part of IUser, so it is only reachable through this class; it stays Nothing when the
    ''' column is null.
    ''' </summary>
    Public Property PasswordExpireDate As Date?

    Public Sub New()
        'default constructor
    End Sub

    ''' <summary>
    ''' A Nothing row leaves every property at its type default. Every listed column must exist in
    ''' the row, or the indexer throws.
    ''' </summary>
    Public Sub New(row As DataRow)
        If row IsNot Nothing Then

            ' A null Id becomes -1, so it can be told apart from a real key.
            ID = If(IsDBNull(row("Id")), -1, row("Id"))
            ' DBNull.ToString gives an empty string, so text properties are never Nothing here.
            User = row("User").ToString
            Name = row("Name").ToString
            PNR = row("PNR").ToString
            DSTNRZK = row("DSTNRZK").ToString
            EMail = row("Email").ToString
            Organisation = row("Organisation").ToString
            Benutzerhandbuch = row("Benutzerhandbuch").ToString
            RZ = If(IsDBNull(row("RZ")), 0, row("RZ"))
            ixFMS = If(IsDBNull(row("ixFMS")), 0, row("ixFMS"))
            Tip = If(IsDBNull(row("Tip")), 0, row("Tip"))
            ' A null LastLogin takes the current time, converted to text.
            LastLogin = If(IsDBNull(row("LastLogin")), Now, row("LastLogin"))
            Group = If(IsDBNull(row("Group")), 0, row("Group"))
            Page = row("Page").ToString
            Commands = row("Commands").ToString
            Password = row("Password").ToString
            ' A null MANDANT_ID becomes 0 rather than Nothing.
            MandantId = If(IsDBNull(row("MANDANT_ID")), 0, row("MANDANT_ID"))
            PasswordExpireDate = If(IsDBNull(row("PasswordExpireDate")), Nothing, row("PasswordExpireDate"))

        End If
    End Sub


    Public Function IsAnonymous() As Boolean
        ' True only for this exact sentinel name; an empty User is not treated as anonymous.
        Return User = "%\$AnonymousWeb"
    End Function

End Class
End Namespace
