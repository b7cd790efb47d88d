' Holds one project record, either empty or filled from a DataRow's AutoID, Projektnr, Projektname
' and Bemerkung columns, with name sets that start empty.
Imports TORTERIO.BLL.WebApiBase

#Region "NeueDesignprüfung"

<WebDataType>
Public Class JsonBauProject

    Public Property ID As Integer
    Public Property ProjectNr As String
    Public Property Name As String
    Public Property Bemerkrung As String
    ''' <summary>
    ''' HashSet drops duplicate names.
    ''' </summary>
    Public Property Firmen As New HashSet(Of String)
    Public Property Users As New HashSet(Of String)
    Public Property FMSProjects As New HashSet(Of String)
    Public Property MaskControls As String

    Public Sub New()
    End Sub


    ''' <summary>
    ''' A Nothing row leaves defaults; a DBNull AutoID makes CInt throw, while DBNull text becomes
    ''' an empty string.
    ''' </summary>
    Sub New(ByVal row As DataRow)
        Me.New
        If row IsNot Nothing Then
            Me.ID = CInt(row("AutoID"))
            Me.ProjectNr = row("Projektnr").ToString
            Me.Name = row("Projektname").ToString
            Me.Bemerkrung = row("Bemerkung").ToString
        End If
    End Sub
End Class



#End Region
