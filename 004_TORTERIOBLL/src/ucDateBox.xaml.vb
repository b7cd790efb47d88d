' Provides a user control for inspection and maintenance dates. It exposes the last check, next
' check and reminder dates, an interval with its unit, area and identification fields, and a
' caption and a visibility for each row, all as dependency properties for binding. Apart from the
' property wrappers, the code does two things: it highlights the documents label and forwards
' clicks on it through the DokumenteClicked event, and it recalculates the next check date when
' the last check picker changes. That recalculation runs only when a global setting is on and the
' caller has set ValueChangedAktivieren, so the caller decides when edits start to affect
' dpNextCheck.
Imports System.Windows.Controls.Primitives
Imports System.Windows.Controls
Imports System.Windows.Input
Imports System.Windows.Media

Public Class ucDateBox
    ''' <summary>
    ''' Gate for the automatic next-date calculation. It starts False, so last-check changes are
    ''' ignored by the calculation until a caller sets it True, for example after existing values
    ''' have been loaded.
    ''' </summary>
    Public ValueChangedAktivieren As Boolean = False

    ''' <summary>
    ''' Nullable, so an empty date maps to Nothing instead of a default DateTime. Like most
    ''' registrations here, the owner type passed is FrameworkElement; only Bereich, SubBereich,
    ''' Beschreibung, IdNum and IdText name ucDateBox.
    ''' </summary>
    Public Shared LastCheckProperty As System.Windows.DependencyProperty = System.Windows.DependencyProperty.Register("LastCheck", GetType(System.Nullable(Of System.DateTime)), GetType(System.Windows.FrameworkElement))

    Public Shared NextCheckProperty As System.Windows.DependencyProperty = System.Windows.DependencyProperty.Register("NextCheck", GetType(System.Nullable(Of System.DateTime)), GetType(System.Windows.FrameworkElement))

    Public Shared DateRemindProperty As System.Windows.DependencyProperty = System.Windows.DependencyProperty.Register("DateRemind", GetType(System.Nullable(Of System.DateTime)), GetType(System.Windows.FrameworkElement))

    ''' <summary>
    ''' Registered without metadata, so the interval starts at 0, the Integer default.
    ''' </summary>
    Public Shared IntervallProperty As System.Windows.DependencyProperty = System.Windows.DependencyProperty.Register("Intervall", GetType(Integer), GetType(System.Windows.FrameworkElement))

    ''' <summary>
    ''' InterUnit defaults to -1, the same value that the date handler rejects as
    ''' cbIntervall.SelectedValue.
    ''' </summary>
    Public Shared InterUnitProperty As System.Windows.DependencyProperty = System.Windows.DependencyProperty.Register("InterUnit", GetType(Integer), GetType(System.Windows.FrameworkElement), New System.Windows.PropertyMetadata(-1))

    ''' <summary>
    ''' Area text used when no binding or setter provides one.
    ''' </summary>
    Public Shared BereichProperty As System.Windows.DependencyProperty = System.Windows.DependencyProperty.Register("Bereich", GetType(String), GetType(ucDateBox), New System.Windows.PropertyMetadata("Brandschutz"))

    Public Shared SubBereichProperty As System.Windows.DependencyProperty = System.Windows.DependencyProperty.Register("SubBereich", GetType(String), GetType(ucDateBox))

    Public Shared BeschreibungProperty As System.Windows.DependencyProperty = System.Windows.DependencyProperty.Register("Beschreibung", GetType(String), GetType(ucDateBox))

    Public Shared IdNumProperty As System.Windows.DependencyProperty = System.Windows.DependencyProperty.Register("IdNum", GetType(Integer), GetType(ucDateBox))

    Public Shared IdTextProperty As System.Windows.DependencyProperty = System.Windows.DependencyProperty.Register("IdText", GetType(String), GetType(ucDateBox))

    ''' <summary>
    ''' The visibility properties have no metadata, so each starts at Visibility.Visible, the enum's
    ''' zero value.
    ''' </summary>
    Public Shared LastCheckVisibilityProperty As System.Windows.DependencyProperty = System.Windows.DependencyProperty.Register("LastCheckVisibility", GetType(System.Windows.Visibility), GetType(System.Windows.FrameworkElement))

    Public Shared NextCheckVisibilityProperty As System.Windows.DependencyProperty = System.Windows.DependencyProperty.Register("NextCheckVisibility", GetType(System.Windows.Visibility), GetType(System.Windows.FrameworkElement))

    Public Shared DateRemindVisibilityProperty As System.Windows.DependencyProperty = System.Windows.DependencyProperty.Register("DateRemindVisibility", GetType(System.Windows.Visibility), GetType(System.Windows.FrameworkElement))

    Public Shared IntervallVisibilityProperty As System.Windows.DependencyProperty = System.Windows.DependencyProperty.Register("IntervallVisibility", GetType(System.Windows.Visibility), GetType(System.Windows.FrameworkElement))

    Public Shared DokumenteVisibilityProperty As System.Windows.DependencyProperty = System.Windows.DependencyProperty.Register("DokumenteVisibility", GetType(System.Windows.Visibility), GetType(System.Windows.FrameworkElement))

    ''' <summary>
    ''' Caption defaults are German labels; a binding or setter replaces them per instance.
    ''' </summary>
    Public Shared LastCheckTextProperty As System.Windows.DependencyProperty = System.Windows.DependencyProperty.Register("LastCheckText", GetType(String), GetType(System.Windows.FrameworkElement), New System.Windows.PropertyMetadata("Datum der letzten Insepktion/Wartung"))

    Public Shared NextCheckTextProperty As System.Windows.DependencyProperty = System.Windows.DependencyProperty.Register("NextCheckText", GetType(String), GetType(System.Windows.FrameworkElement), New System.Windows.PropertyMetadata("Datum der nächsten Insepktion/Wartung"))

    Public Shared DateRemindTextProperty As System.Windows.DependencyProperty = System.Windows.DependencyProperty.Register("DateRemindText", GetType(String), GetType(System.Windows.FrameworkElement), New System.Windows.PropertyMetadata("Datum der Erinnerung"))

    Public Shared IntervallTextProperty As System.Windows.DependencyProperty = System.Windows.DependencyProperty.Register("IntervallText", GetType(String), GetType(System.Windows.FrameworkElement), New System.Windows.PropertyMetadata("Inspektion-/ Wartungsintervall"))

    Public Shared DokumenteTextProperty As System.Windows.DependencyProperty = System.Windows.DependencyProperty.Register("DokumenteText", GetType(String), GetType(System.Windows.FrameworkElement), New System.Windows.PropertyMetadata("Dokumente Elektrische Anlagen"))

    Public Property LastCheck As System.Nullable(Of System.DateTime)
        Get
            ' When nothing was set, GetValue returns the registered default Nothing, and the cast
            ' yields an empty Nullable.
            Return CType(GetValue(LastCheckProperty), System.Nullable(Of System.DateTime))
        End Get
        Set(value As System.Nullable(Of System.DateTime))
            SetValue(LastCheckProperty, value)
        End Set
    End Property

    Public Property NextCheck As System.Nullable(Of System.DateTime)
        Get
            Return CType(GetValue(NextCheckProperty), System.Nullable(Of System.DateTime))
        End Get
        Set(value As System.Nullable(Of System.DateTime))
            SetValue(NextCheckProperty, value)
        End Set
    End Property

    Public Property DateRemind As System.Nullable(Of System.DateTime)
        Get
            Return CType(GetValue(DateRemindProperty), System.Nullable(Of System.DateTime))
        End Get
        Set(value As System.Nullable(Of System.DateTime))
            SetValue(DateRemindProperty, value)
        End Set
    End Property

    Public Property Intervall As Integer
        Get
            ' CInt on the unset default yields 0.
            Return CInt(GetValue(IntervallProperty))
        End Get
        Set(value As Integer)
            SetValue(IntervallProperty, value)
        End Set
    End Property

    Public Property InterUnit As Integer
        Get
            Return CInt(GetValue(InterUnitProperty))
        End Get
        Set(value As Integer)
            SetValue(InterUnitProperty, value)
        End Set
    End Property

    Public Property Bereich As String
        Get
            Return CStr(GetValue(BereichProperty))
        End Get
        Set(value As String)
            SetValue(BereichProperty, value)
        End Set
    End Property

    Public Property SubBereich As String
        Get
            Return CStr(GetValue(SubBereichProperty))
        End Get
        Set(value As String)
            SetValue(SubBereichProperty, value)
        End Set
    End Property

    Public Property Beschreibung As String
        Get
            Return CStr(GetValue(BeschreibungProperty))
        End Get
        Set(value As String)
            SetValue(BeschreibungProperty, value)
        End Set
    End Property

    Public Property IdNum As Integer
        Get
            Return CInt(GetValue(IdNumProperty))
        End Get
        Set(value As Integer)
            SetValue(IdNumProperty, value)
        End Set
    End Property

    Public Property IdText As String
        Get
            Return CStr(GetValue(IdTextProperty))
        End Get
        Set(value As String)
            SetValue(IdTextProperty, value)
        End Set
    End Property

    Public Property LastCheckVisibility As System.Windows.Visibility
        Get
            Return CType(GetValue(LastCheckVisibilityProperty), System.Windows.Visibility)
        End Get
        Set(value As System.Windows.Visibility)
            SetValue(LastCheckVisibilityProperty, value)
        End Set
    End Property

    Public Property NextCheckVisibility As System.Windows.Visibility
        Get
            Return CType(GetValue(NextCheckVisibilityProperty), System.Windows.Visibility)
        End Get
        Set(value As System.Windows.Visibility)
            SetValue(NextCheckVisibilityProperty, value)
        End Set
    End Property

    Public Property DateRemindVisibility As System.Windows.Visibility
        Get
            Return CType(GetValue(DateRemindVisibilityProperty), System.Windows.Visibility)
        End Get
        Set(value As System.Windows.Visibility)
            SetValue(DateRemindVisibilityProperty, value)
        End Set
    End Property

    Public Property IntervallVisibility As System.Windows.Visibility
        Get
            Return CType(GetValue(IntervallVisibilityProperty), System.Windows.Visibility)
        End Get
        Set(value As System.Windows.Visibility)
            SetValue(IntervallVisibilityProperty, value)
        End Set
    End Property

    Public Property DokumenteVisibility As System.Windows.Visibility
        Get
            Return CType(GetValue(DokumenteVisibilityProperty), System.Windows.Visibility)
        End Get
        Set(value As System.Windows.Visibility)
            SetValue(DokumenteVisibilityProperty, value)
        End Set
    End Property

    Public Property LastCheckText As String
        Get
            Return CStr(GetValue(LastCheckTextProperty))
        End Get
        Set(value As String)
            SetValue(LastCheckTextProperty, value)
        End Set
    End Property

    Public Property NextCheckText As String
        Get
            Return CStr(GetValue(NextCheckTextProperty))
        End Get
        Set(value As String)
            SetValue(NextCheckTextProperty, value)
        End Set
    End Property

    Public Property DateRemindText As String
        Get
            Return CStr(GetValue(DateRemindTextProperty))
        End Get
        Set(value As String)
            SetValue(DateRemindTextProperty, value)
        End Set
    End Property

    Public Property IntervallText As String
        Get
            Return CStr(GetValue(IntervallTextProperty))
        End Get
        Set(value As String)
            SetValue(IntervallTextProperty, value)
        End Set
    End Property

    Public Property DokumenteText As String
        Get
            Return CStr(GetValue(DokumenteTextProperty))
        End Get
        Set(value As String)
            SetValue(DokumenteTextProperty, value)
        End Set
    End Property

    Public Sub New()
        InitializeComponent()
    End Sub

    ''' <summary>
    ''' Hover highlight for the documents label: red while the pointer is over it, set to blue by
    ''' MouseLeave. The cast assumes the sender is a Label and throws for any other element.
    ''' </summary>
    Private Sub lblDokumente_MouseEnter(sender As Object, e As MouseEventArgs)
        CType(sender, System.Windows.Controls.Label).Foreground = Brushes.Red
    End Sub

    Private Sub lblDokumente_MouseLeave(sender As Object, e As MouseEventArgs)
        CType(sender, System.Windows.Controls.Label).Foreground = Brushes.Blue
    End Sub

    Public Event DokumenteClicked(sender As Object, e As EventArgs)
    ''' <summary>
    ''' Forwards the label's mouse-up as DokumenteClicked, passing the label as sender and the
    ''' MouseButtonEventArgs as e, so listeners can cast e back to read button details.
    ''' </summary>
    Private Sub lblDokumente_MouseUp(sender As Object, e As MouseButtonEventArgs)
        RaiseEvent DokumenteClicked(sender, e)
    End Sub

    ''' <summary>
    ''' Derives the next check date from the newly selected last check date and the interval in
    ''' tbIntervall, scaled by the unit in cbIntervall. Example: text 3 with unit 3 sets dpNextCheck
    ''' to 21 days after the selected date.
    ''' </summary>
    Private Sub dpLastCheck_SelectedDateChanged(sender As Object, e As SelectionChangedEventArgs)
        Try
            ' Read through PropertyService with default False, so the calculation stays off unless
            ' the setting exists and is True.
            If PropertyService.Get(Of Boolean)("RKVView.Brandschutz.AutomatischeDatumsberechnung", False) Then
                If Me.ValueChangedAktivieren Then

                    ' All five conditions must hold: non-empty text, numeric text, a value above
                    ' zero, a unit other than -1, and a selected date. AndAlso short-circuits, so
                    ' the late-bound comparison with 0 runs only on text that IsNumeric accepted.
                    ' Clearing the picker leaves HasValue False and skips the update.
                    If Not Me.tbIntervall.Text = String.Empty AndAlso IsNumeric(Me.tbIntervall.Text) AndAlso Me.tbIntervall.Text > 0 AndAlso Me.cbIntervall.SelectedValue <> -1 AndAlso Me.dpLastCheck.SelectedDate.HasValue Then
                        Dim mDt As DateTime = Me.dpLastCheck.SelectedDate.Value

                        ' Unit codes: 2 days, 3 weeks, 4 months, 5 quarters, 6 half-years, 7
                        ' years. Any other code, such as 1, leaves dpNextCheck unchanged.
                        If Me.cbIntervall.SelectedValue = 2 Then
                            ' AddDays takes a Double, so fractional text such as 1.5 adds a day
                            ' and a half. AddMonths and AddYears take an Integer, so their text is
                            ' first rounded to a whole number.
                            dpNextCheck.SelectedDate = mDt.AddDays(Me.tbIntervall.Text)
                        ElseIf Me.cbIntervall.SelectedValue = 3 Then
                            dpNextCheck.SelectedDate = mDt.AddDays(Me.tbIntervall.Text * 7)
                        ElseIf Me.cbIntervall.SelectedValue = 4 Then
                            ' AddMonths clamps to the last day of the target month when the day
                            ' does not exist there, so a date on the 31st plus one month can land
                            ' on the 30th or earlier.
                            dpNextCheck.SelectedDate = mDt.AddMonths(Me.tbIntervall.Text)
                        ElseIf Me.cbIntervall.SelectedValue = 5 Then
                            ' DateAdd with DateInterval.Quarter counts quarters of three months,
                            ' applied to the same start date.
                            dpNextCheck.SelectedDate = DateAdd(DateInterval.Quarter, CDbl(Me.tbIntervall.Text), mDt)
                        ElseIf Me.cbIntervall.SelectedValue = 6 Then
                            ' Half-years are six months per unit, so text 2 adds 12 months.
                            dpNextCheck.SelectedDate = mDt.AddMonths(Me.tbIntervall.Text * 6)
                        ElseIf Me.cbIntervall.SelectedValue = 7 Then
                            dpNextCheck.SelectedDate = mDt.AddYears(Me.tbIntervall.Text)
                        End If
                    End If
                End If
            End If
        Catch ex As Exception
            ' Any exception, such as a failed conversion or a result outside the DateTime range,
            ' is caught and reported through LogHandler with a German message. dpNextCheck keeps
            ' its previous value, because the assignment never completed.
            LogHandler.ShowError(GetType(ucDateBox), "Fehler beim Setzen des nächsten Datum " & vbCrLf & ex.Message, ex)
        End Try

    End Sub

End Class
