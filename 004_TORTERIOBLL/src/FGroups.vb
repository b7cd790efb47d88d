' A dialog that lets the user tick groups in a grid and returns the chosen IDs as a
' semicolon-separated string. On load, FillGroups fetches the group table through
' FMCommon.GetGroup, pre-marks rows whose ID appears in the string given to the constructor, and
' binds the view to the grid. After OK or Cancel closes the dialog, callers read SelectedGroups,
' which rebuilds the string from each row's Selected column.
Imports TORTERIO.XMLStructure
Public Class FGroups

    Inherits System.Windows.Forms.Form
    Private m_Groups As DataView
    Public Property Groups() As DataView
        Get
            Return m_Groups
        End Get
        Set(ByVal Value As DataView)
            m_Groups = Value
        End Set
    End Property
    Private m_SelectedGroups As String
    Public ReadOnly Property SelectedGroups() As String
        Get
            ' Rebuilt on every read, so it reflects the current checkbox state rather than a
            ' cached value.
            m_SelectedGroups = ""
            ' If m_Groups is still Nothing, for example before the form has loaded, the exception
            ' is swallowed and an empty string results.
            Try
                ' Walks the underlying table rather than the view, so rows hidden by a view filter
                ' are still counted.
                For Each row In m_Groups.Table.Rows
                    If Not IsDBNull(row("selected")) Then
                        If row("Selected") = 1 Then
                            m_SelectedGroups &= row("Id") & ";"
                        End If
                    End If
                Next
            Catch ex As Exception

            End Try
            ' Removes the trailing separator, so rows with Id 3 and 7 give "3;7;", which becomes
            ' "3;7".
            m_SelectedGroups = m_SelectedGroups.Trim(";".ToCharArray)

            Return m_SelectedGroups
        End Get
    End Property
    Private m_GroupString As String
    Dim m_ds As TORTERIODataSource
    Public Sub New(ByVal ds As TORTERIODataSource)

        ' Dieser Aufruf ist für den Designer erforderlich.
        InitializeComponent()
        ' Initialisierungen nach dem InitializeComponent() Aufruf.
        dgvGroups.AutoGenerateColumns = False
        m_ds = ds

    End Sub
    Public Sub New(ByVal groupString As String, ByVal ds As TORTERIODataSource)

        Me.New(ds)

        m_GroupString = groupString
    End Sub
    Private Sub FillGroups()
        m_Groups = FMCommon.GetGroup(m_ds).DefaultView
        If Not m_Groups Is Nothing Then
            If m_GroupString <> String.Empty Then
                ' "3;7" splits into {"3","7"}. IDs are then compared as text, so "03" would not
                ' match 3.
                Dim groupIds() As String = m_GroupString.Split(";"c)
                For Each tmpUserRow In m_Groups
                    If groupIds.Contains(tmpUserRow("ID").ToString) Then
                        tmpUserRow("Selected") = True
                    End If
                Next

            End If
        End If

        dgvGroups.DataSource = m_Groups

    End Sub
    Private Sub FGroups_Load(ByVal sender As System.Object, ByVal e As System.EventArgs) Handles MyBase.Load
        FillGroups()
    End Sub
    Private Sub OK_Button_Click(ByVal sender As System.Object, ByVal e As System.EventArgs) Handles OK_Button.Click
        Me.DialogResult = System.Windows.Forms.DialogResult.OK
        Me.Close()
    End Sub

    Private Sub Cancel_Button_Click(ByVal sender As System.Object, ByVal e As System.EventArgs) Handles Cancel_Button.Click
        Me.DialogResult = System.Windows.Forms.DialogResult.Cancel
        Me.Close()
    End Sub
End Class
