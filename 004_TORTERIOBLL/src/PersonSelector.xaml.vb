' Lets the user pick persons, held as a semicolon-separated PNR list in the PersonsPNR dependency
' property, and shows their names in PersonsName. Whenever PersonsPNR changes, a value-changed
' hook looks the names up through Forms.FIPASelect.PNRs2Names against the project data source.
' PNRs are set either by the FIPASelect dialog opened from the button or by ticking rows of the
' QuickSelectItems view, whose IsChecked column is created and cleared each time a new view is
' assigned. ComboBoxVisibility is computed from QuickSelectItems and announced through
' PropertyChanged, since it is not a dependency property.
Option Explicit On

Imports Secure.Interface
Imports System.Windows

''' <summary>
''' Interaktionslogik für PersonSelector.xaml
''' </summary>
Partial Class PersonSelector
    Implements System.ComponentModel.INotifyPropertyChanged

    Private m_DataSource As XMLStructure.TORTERIODataSource

    Public Shared TextProperty As System.Windows.DependencyProperty =
DependencyProperty.Register(NameOf(Text),
GetType(System.String),
GetType(PersonSelector),
New PropertyMetadata(""))

    Public Shared PersonsPNRProperty As System.Windows.DependencyProperty =
DependencyProperty.Register(NameOf(PersonsPNR),
GetType(String),
GetType(PersonSelector))

    Public Shared PersonsNameProperty As System.Windows.DependencyProperty =
DependencyProperty.Register(NameOf(PersonsName),
GetType(String),
GetType(PersonSelector))


    ''' <summary>
    ''' PersonsCount defaults to 100 and is handed unchanged to the FIPASelect dialog.
    ''' </summary>
    Public Shared PersonsCountProperty As System.Windows.DependencyProperty =
DependencyProperty.Register(NameOf(PersonsCount),
GetType(Integer),
GetType(PersonSelector) _
                            , New PropertyMetadata(CInt(100)))

    Public Property TableName As String
        Get
            Return GetValue(TableNameProperty)
        End Get
        Set(value As String)
            SetValue(TableNameProperty, value)
        End Set
    End Property

    ''' <summary>
    ''' The defaults name the standard person tables. Button_Click treats any other pair, compared
    ''' case-insensitively, as a custom source.
    ''' </summary>
    Public Shared ReadOnly TableNameProperty As DependencyProperty = DependencyProperty.Register(NameOf(TableName), GetType(String), GetType(PersonSelector), New PropertyMetadata("T_FMS_PERSON"))


    Public Property TypTableName As String
        Get
            Return GetValue(TypTableNameProperty)
        End Get
        Set(value As String)
            SetValue(TypTableNameProperty, value)
        End Set
    End Property

    Public Shared ReadOnly TypTableNameProperty As DependencyProperty = DependencyProperty.Register(NameOf(TypTableName), GetType(String), GetType(PersonSelector), New PropertyMetadata("T_FMS_PERSON_TYP"))





#Region "Properties"
    Public Property Text As String
        Get
            Return GetValue(TextProperty)
        End Get
        Set(value As String)
            SetValue(TextProperty, value)
        End Set
    End Property

    Public Property PersonsPNR As String
        Get
            Return GetValue(PersonsPNRProperty)
        End Get
        Set(value As String)
            SetValue(PersonsPNRProperty, value)
        End Set
    End Property

    Public Property PersonsName As String
        Get
            Return GetValue(PersonsNameProperty)
        End Get
        Set(value As String)
            SetValue(PersonsNameProperty, value)
        End Set
    End Property

    Public Property PersonsCount As Integer
        Get
            Return GetValue(PersonsCountProperty)
        End Get
        Set(value As Integer)
            SetValue(PersonsCountProperty, value)
        End Set
    End Property

#End Region

    Public Property QuickSelectItems As System.Data.DataView
        Get
            Return GetValue(QuickSelectItemsProperty)
        End Get
        Set(value As System.Data.DataView)
            SetValue(QuickSelectItemsProperty, value)
        End Set
    End Property
    Public Shared ReadOnly QuickSelectItemsProperty As DependencyProperty = DependencyProperty.Register(NameOf(QuickSelectItems), GetType(System.Data.DataView), GetType(PersonSelector), New PropertyMetadata(Nothing))

    ''' <summary>
    ''' Adds the IsChecked column to the underlying table if it is absent and resets every row to
    ''' False, so a newly assigned view starts with nothing ticked. It then announces
    ''' ComboBoxVisibility, which depends on this view.
    ''' </summary>
    Private Sub OnQuickSelectItemsChanged()
        If QuickSelectItems IsNot Nothing Then
            If Not QuickSelectItems.Table.Columns.Contains("IsChecked") Then
                QuickSelectItems.Table.Columns.Add("IsChecked", GetType(Boolean))
            End If
            For Each Row As System.Data.DataRowView In QuickSelectItems
                Row("IsChecked") = False
            Next
        End If
        OnPropertyChanged(NameOf(ComboBoxVisibility))
    End Sub

    Public ReadOnly Property ComboBoxVisibility As Visibility
        Get
            ' Collapsed for no view or an empty one; for example, a view with 3 rows shows the
            ' combo.
            If QuickSelectItems Is Nothing OrElse QuickSelectItems.Count = 0 Then Return Visibility.Collapsed Else Return Visibility.Visible
        End Get
    End Property

#Region "Methods"
    Public Sub New()

        ' Dieser Aufruf ist für den Designer erforderlich.
        InitializeComponent()

        ' Fügen Sie Initialisierungen nach dem InitializeComponent()-Aufruf hinzu.

        Try
            ' Failures are swallowed, leaving m_DataSource Nothing for later lookups.
            m_DataSource = XMLStructure.XMLProject.ActiveProject.GetDataSource(My.Settings.DataSource)
        Catch ex As Exception

        End Try

        Dim dpd As System.ComponentModel.DependencyPropertyDescriptor
        ' These value-changed hooks act as change callbacks: every PersonsPNR change refreshes
        ' PersonsName, and every QuickSelectItems change resets the tick column.
        dpd = System.ComponentModel.DependencyPropertyDescriptor.FromProperty(PersonsPNRProperty, GetType(System.Windows.Controls.Control))

        dpd.AddValueChanged(Me, AddressOf OnPNRChanged)

        dpd = System.ComponentModel.DependencyPropertyDescriptor.FromProperty(QuickSelectItemsProperty, GetType(PersonSelector))
        dpd.AddValueChanged(Me, Sub(a, e) OnQuickSelectItemsChanged())
    End Sub


    Public Sub OnPNRChanged(ByVal sender As Object, ByVal e As System.EventArgs)

        ' The table names stored on FIPASelect are aligned with this control's before the lookup,
        ' and are assigned only when they differ.
        If Not Forms.FIPASelect.TableName = TableName Then Forms.FIPASelect.TableName = TableName
        If Not Forms.FIPASelect.TypTableName = TypTableName Then Forms.FIPASelect.TypTableName = TypTableName

        Try
            ' An empty PNR list clears the name. A failing lookup is ignored and leaves the
            ' previous name in place.
            If PersonsPNR <> String.Empty Then
                PersonsName = Forms.FIPASelect.PNRs2Names(PersonsPNR, m_DataSource)
            Else
                PersonsName = ""
            End If

        Catch ex As Exception

        End Try

    End Sub

    Private Sub Button_Click(sender As Object, e As RoutedEventArgs)
        Try
            Dim Selector As Forms.FIPASelect
            ' A non-default table pair first passes its tables to FIPASelect and opens the dialog
            ' with Select only, while the default pair gets SelectAddRemove.
            If TableName.ToUpper <> "T_FMS_PERSON" OrElse
           TypTableName.ToUpper <> "T_FMS_PERSON_TYP" Then
                Forms.FIPASelect.TableName = TableName
                Forms.FIPASelect.TypTableName = TypTableName

                Selector = New Forms.FIPASelect(PersonsPNR, PersonsCount, m_DataSource, Forms.FIPASelect.FormContent.IPA_External, Forms.FIPASelect.FormInitialState.IPA, Forms.FIPASelect.ExternalActions.Select)
            Else
                Selector = New Forms.FIPASelect(PersonsPNR, PersonsCount, m_DataSource, Forms.FIPASelect.FormContent.IPA_External, Forms.FIPASelect.FormInitialState.IPA, Forms.FIPASelect.ExternalActions.SelectAddRemove)
            End If


            ' Only OK writes back. Assigning PersonsPNR triggers OnPNRChanged, which refreshes
            ' PersonsName.
            If Selector.ShowDialog = System.Windows.Forms.DialogResult.OK Then

                PersonsPNR = Selector.PNRs
            End If
        Catch ex As Exception

        End Try

    End Sub

#End Region

    Public Event PropertyChanged As System.ComponentModel.PropertyChangedEventHandler Implements System.ComponentModel.INotifyPropertyChanged.PropertyChanged
    ''' <summary>
    ''' Used for ComboBoxVisibility, which has no dependency property that bindings could track.
    ''' </summary>
    Protected Sub OnPropertyChanged(ByVal Name As String)
        RaiseEvent PropertyChanged(Me, New System.ComponentModel.PropertyChangedEventArgs(Name))
    End Sub

    Private Sub CheckBox_Click(sender As Object, e As RoutedEventArgs)
        ' Rebuilds PersonsPNR from every ticked row and replaces whatever the dialog chose before.
        ' For example, ticked PNRs 101 and 205 give "101;205" once the trailing semicolon is
        ' trimmed.
        Dim PNRs As String = ""
        For Each Row As System.Data.DataRowView In QuickSelectItems
            If CBool(Row("IsChecked")) Then
                PNRs &= Row("PNR") & ";"
            End If
        Next
        PNRs = PNRs.TrimEnd(";"c)
        PersonsPNR = PNRs
    End Sub
End Class
