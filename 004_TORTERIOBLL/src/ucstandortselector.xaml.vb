' A WPF control shows a location text for an RKVID and lets the user change it in three ways:
' through a modeless StandortSelector window, by picking from the plan, or with a clear button. It
' runs in one of two modes, chosen by whether Binding is set. With a binding, the text box is
' bound through the control's RaumIDToStandortConverter, and new ids are written back through the
' data context's default indexer keyed by the binding path. Without one, RKVID is held locally and
' the text is converted directly. Each applied change raises StandortChanged, and at most one
' selector window exists at a time, tracked in a field that its Closed handler resets.
Imports System.ComponentModel
Imports System.Windows
Imports System.Windows.Controls
Imports System.Windows.Data
Imports System.Windows.Forms.Integration

Public Class ucStandortSelector
    Implements INotifyPropertyChanged

    ''' <summary>
    ''' Set when the selector window is created and reset to Nothing in its Closed handler, so
    ''' clicking again while it is open never creates a second window.
    ''' </summary>
    Dim m_StandortSelectorForm As StandortSelector

    ''' <summary>
    ''' Raised after each applied change, with the new id first and the previous id second; clearing
    ''' passes an empty new id.
    ''' </summary>
    Public Event StandortChanged(RKVID As String, oldRkvId As String)
    Public Event PropertyChanged As PropertyChangedEventHandler Implements INotifyPropertyChanged.PropertyChanged


    ''' <summary>
    ''' When set, the control is in bound mode: reads and writes go through DataContext with this
    ''' binding's path instead of only through RKVID.
    ''' </summary>
    Dim m_Binding As Binding
    Dim m_StandortConverter As New RaumIDToStandortConverter

    ''' <summary>
    ''' Defaults: the label text is "Standort", the five visibility flags are Visible, and the two
    ''' Boolean flags are False.
    ''' </summary>
    Public Shared AnzeigeTextProperty As DependencyProperty = DependencyProperty.Register("AnzeigeText", GetType(String), GetType(ucStandortSelector), New PropertyMetadata("Standort"))
    Public Shared ShowLabelProperty As DependencyProperty = DependencyProperty.Register("ShowLabel", GetType(Visibility), GetType(ucStandortSelector), New PropertyMetadata(Visibility.Visible))
    Public Shared ShowFromPlanProperty As DependencyProperty = DependencyProperty.Register("ShowFromPlan", GetType(Visibility), GetType(ucStandortSelector), New PropertyMetadata(Visibility.Visible))
    Public Shared ShowToPlanProperty As DependencyProperty = DependencyProperty.Register("ShowToPlan", GetType(Visibility), GetType(ucStandortSelector), New PropertyMetadata(Visibility.Visible))
    Public Shared ShowDeleteProperty As DependencyProperty = DependencyProperty.Register("ShowDelete", GetType(Visibility), GetType(ucStandortSelector), New PropertyMetadata(Visibility.Visible))
    Public Shared ShowOpenDialogProperty As DependencyProperty = DependencyProperty.Register("ShowOpenDialog", GetType(Visibility), GetType(ucStandortSelector), New PropertyMetadata(Visibility.Visible))
    Public Shared OpenDialogTopmostProperty As DependencyProperty = DependencyProperty.Register("OpenDialogTopmost", GetType(Boolean), GetType(ucStandortSelector), New PropertyMetadata(False))
    Public Shared ShowLiegIdProperty As DependencyProperty = DependencyProperty.Register("ShowLiegId", GetType(Boolean), GetType(ucStandortSelector), New PropertyMetadata(False))

    ''' <summary>
    ''' Marks the result as not accepted before closing, so the Closed handler applies no selection
    ''' and only resets the window field.
    ''' </summary>
    Public Sub CloseStandortSelector()
        If m_StandortSelectorForm IsNot Nothing Then
            m_StandortSelectorForm.NonModualDialogResult = False
            m_StandortSelectorForm.Close()
        End If
    End Sub

    Public Property AnzeigeText As String
        Get
            Return GetValue(AnzeigeTextProperty)
        End Get
        Set(value As String)
            SetValue(AnzeigeTextProperty, value)
        End Set
    End Property

    Public Property ShowLabel As Visibility
        Get
            Return CByte(GetValue(ShowLabelProperty))
        End Get
        Set(value As Visibility)
            SetValue(ShowLabelProperty, value)
        End Set
    End Property
    Public Property ShowFromPlan As Visibility
        Get
            Return CByte(GetValue(ShowFromPlanProperty))
        End Get
        Set(value As Visibility)
            SetValue(ShowFromPlanProperty, value)
        End Set
    End Property
    Public Property ShowToPlan As Visibility
        Get
            Return CByte(GetValue(ShowToPlanProperty))
        End Get
        Set(value As Visibility)
            SetValue(ShowToPlanProperty, value)
        End Set
    End Property
    Public Property ShowDelete As Visibility
        Get
            Return CByte(GetValue(ShowDeleteProperty))
        End Get
        Set(value As Visibility)
            SetValue(ShowDeleteProperty, value)
        End Set
    End Property
    Public Property ShowOpenDialog As Visibility
        Get
            Return CByte(GetValue(ShowOpenDialogProperty))
        End Get
        Set(value As Visibility)
            SetValue(ShowOpenDialogProperty, value)
        End Set
    End Property
    Public Property OpenDialogTopmost As Boolean
        Get
            Return CBool(GetValue(OpenDialogTopmostProperty))
        End Get
        Set(value As Boolean)
            SetValue(OpenDialogTopmostProperty, value)
        End Set
    End Property
    Public Property ShowLiegId As Boolean
        Get
            Return CBool(GetValue(ShowLiegIdProperty))
        End Get
        Set(value As Boolean)
            SetValue(ShowLiegIdProperty, value)
        End Set
    End Property

    Property Binding As Binding
        Get
            Return m_Binding
        End Get
        Set(ByVal value As Binding)
            m_Binding = value
        End Set
    End Property
    ReadOnly Property StandortConverter As RaumIDToStandortConverter
        Get
            Return m_StandortConverter
        End Get
    End Property

    ''' <summary>
    ''' In bound mode the text box follows the binding, so only the stored value changes here;
    ''' PropertyChanged is raised in both modes.
    ''' </summary>
    Property RKVID As String
        Get
            Return m_RKVID
        End Get
        Set(ByVal value As String)
            m_RKVID = value
            If Binding Is Nothing Then
                txtText.Text = Me.m_StandortConverter.Convert(RKVID, GetType(String), Nothing, Globalization.CultureInfo.CurrentCulture)
                If ShowLiegId Then
                    ' VB's <> treats Nothing like an empty string, so a Nothing id adds no second
                    ' line; otherwise the first six characters of the id are shown under the
                    ' location text.
                    If RKVID <> String.Empty Then txtText.Text &= vbNewLine & RKVID.Substring(0, 6)
                End If
            End If
            RaiseEvent PropertyChanged(Me, New PropertyChangedEventArgs("RKVID"))
        End Set
    End Property

    Private m_RKVID As String
    ''' <summary>
    ''' A non-empty message blocks only the selector window; the plan, from-plan and clear buttons
    ''' do not check it.
    ''' </summary>
    Property NotAllowedMessage As String = String.Empty

    Private Sub ucStandortSelector_Loaded(sender As Object, e As RoutedEventArgs) Handles Me.Loaded
        ' Copied once at load, so later changes to ShowLiegId do not reach the converter.
        m_StandortConverter.ShowLiegId = ShowLiegId
        If Me.Binding IsNot Nothing Then
            Try
                ' Makes the bound text go through this control's converter, replacing any
                ' converter the caller put on the binding.
                If Not Equals(Me.Binding.Converter, m_StandortConverter) Then
                    Me.Binding.Converter = m_StandortConverter
                End If
            Catch ex As Exception

            End Try
            txtText.SetBinding(TextBox.TextProperty, Binding)
        Else
            ' Unbound mode shows the converted current id once at load; later changes refresh it
            ' through the RKVID setter.
            txtText.Text = Me.m_StandortConverter.Convert(RKVID, GetType(String), Nothing, Globalization.CultureInfo.CurrentCulture)
        End If
    End Sub

    Private Sub btnOpenWindow_Click(sender As Object, e As RoutedEventArgs)
        If m_StandortSelectorForm Is Nothing Then
            If NotAllowedMessage = String.Empty Then

                Dim _DataContext As Object = Nothing
                Dim _Path As String = String.Empty
                ' Without a default data source in the active project the window cannot be built,
                ' so only a warning is logged.
                If XMLStructure.XMLProject.ActiveProject?.DefaultDataSource IsNot Nothing Then
                    Dim ds As XMLStructure.TORTERIODataSource = XMLStructure.XMLProject.ActiveProject?.DefaultDataSource
                    Dim tRkv As String = Me.RKVID
                    ' In bound mode the starting id comes from the data context rather than RKVID;
                    ' the data context and path are captured here, so the Closed handler writes
                    ' back to the same object even if DataContext changes while the window is
                    ' open.
                    If Binding IsNot Nothing Then
                        _DataContext = DataContext
                        _Path = m_Binding.Path.Path
                        tRkv = _DataContext(_Path).ToString
                    End If
                    m_StandortSelectorForm = New StandortSelector(ds, tRkv, False)

                    m_StandortSelectorForm.Topmost = OpenDialogTopmost
                    ' The selection is applied only when the window reports True; False or an
                    ' unset result, including after CloseStandortSelector, leaves the id
                    ' unchanged. The field is reset in every case, so the button can open a new
                    ' window afterwards.
                    AddHandler m_StandortSelectorForm.Closed, Sub(s As Object, ea As EventArgs)

                                                                  If m_StandortSelectorForm.NonModualDialogResult.GetValueOrDefault Then
                                                                      Dim oldRkvId As String = Me.RKVID
                                                                      ' The window's ToString value is taken as the
                                                                      ' selected id.
                                                                      Me.RKVID = m_StandortSelectorForm.ToString
                                                                      If Binding IsNot Nothing Then
                                                                          _DataContext(_Path) = Me.RKVID
                                                                      Else
                                                                          txtText.Text = Me.m_StandortConverter.Convert(RKVID, GetType(String), Nothing, Globalization.CultureInfo.CurrentCulture)
                                                                      End If

                                                                      RaiseEvent StandortChanged(Me.RKVID, oldRkvId)
                                                                  End If
                                                                  m_StandortSelectorForm = Nothing
                                                              End Sub

                    ' Lets keyboard input reach this modeless WPF window when it is opened from a
                    ' Windows Forms host.
                    ElementHost.EnableModelessKeyboardInterop(m_StandortSelectorForm)

                    m_StandortSelectorForm.Show()
                Else
                    LogHandler.ShowWarn(GetType(ucStandortSelector), "Es konnte keine aktive Datenquelle gefunden werden.", Nothing)
                End If

            Else
                MsgBox(NotAllowedMessage, MsgBoxStyle.Information, "Standortzuweisung...")
            End If
        Else
            ' Brings the already open window into view instead of opening a second one.
            m_StandortSelectorForm.BringIntoView()
        End If
    End Sub

    ''' <summary>
    ''' Opens the plan filtered by the current id, read from the bound value when a binding is set;
    ''' any exception, such as one from the late-bound indexer on a missing data context, is logged
    ''' as a warning.
    ''' </summary>
    Private Sub btnOpenPlan_Click(sender As Object, e As RoutedEventArgs)

        Try
            Dim filter As String = Me.RKVID
            If Binding IsNot Nothing Then
                Dim viewItem = Me.DataContext
                Dim path = m_Binding.Path.Path
                filter = viewItem(path).ToString
            End If
            StandortSelector.OpenPlan(filter)
        Catch ex As Exception
            LogHandler.ShowWarn(GetType(ucStandortSelector), "Fehler beim Öffnen des Plans.", ex)
        End Try
    End Sub

    ''' <summary>
    ''' An empty result from the plan leaves the location unchanged, because SetStandort ignores
    ''' empty ids.
    ''' </summary>
    Private Sub btnFromPlan_Click(sender As Object, e As RoutedEventArgs)
        Dim rkv As String = StandortSelector.GetFromPlan(False)

        SetStandort(rkv)

    End Sub

    ''' <summary>
    ''' Empty or Nothing ids change nothing and raise no event. Otherwise RKVID is updated in both
    ''' modes; bound mode also writes through the indexer so the binding refreshes the text, while
    ''' unbound mode sets the text directly.
    ''' </summary>
    Public Sub SetStandort(tRkvId As String)
        Dim oldRkvId As String = Me.RKVID
        If tRkvId <> String.Empty Then
            Me.RKVID = tRkvId
            If Binding IsNot Nothing Then
                Dim viewItem = Me.DataContext
                Dim path = m_Binding.Path.Path
                viewItem(path) = Me.RKVID
            Else
                txtText.Text = Me.m_StandortConverter.Convert(RKVID, GetType(String), Nothing, Globalization.CultureInfo.CurrentCulture)
            End If
            RaiseEvent StandortChanged(Me.RKVID, oldRkvId)
        End If
    End Sub

    Private Sub btnClear_Click(sender As Object, e As RoutedEventArgs)
        ' Only after the user confirms: the bound value and stored id are emptied, the text box is
        ' cleared directly, and StandortChanged reports an empty new id with the previous one.
        If MsgBox("Wollen Sie die Raumzuweisung wirklich entfernen?", MsgBoxStyle.Question Or MsgBoxStyle.YesNo, "Raumzuweisung...") = MsgBoxResult.Yes Then
            Dim oldRkvId As String = Me.RKVID
            If Binding IsNot Nothing Then
                Dim viewItem = Me.DataContext
                Dim path = m_Binding.Path.Path
                viewItem(path) = String.Empty
            End If
            Me.RKVID = String.Empty
            txtText.Text = String.Empty

            RaiseEvent PropertyChanged(Me, New PropertyChangedEventArgs("RKVID"))
            RaiseEvent StandortChanged(String.Empty, oldRkvId)
        End If
    End Sub
End Class
