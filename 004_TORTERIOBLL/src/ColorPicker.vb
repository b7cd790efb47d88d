' Holds the font colors offered for selection and the currently chosen one, for data binding.
' ColorPickerViewModel wraps the AvailableColors list in a read-only collection and starts with
' the entry for black selected. Changes to SelectedFontColor raise PropertyChanged so that bound
' views update. FontColor pairs a display name with a brush and compares by both.
Imports System.ComponentModel
Imports System.Collections.ObjectModel
Imports System.Windows.Media

Class ColorPickerViewModel
	Implements INotifyPropertyChanged

	Public ReadOnly Property FontColors As ReadOnlyCollection(Of FontColor)
		Get
            Return roFontColors
        End Get
    End Property

    Private roFontColors As ReadOnlyCollection(Of FontColor)

    Public Sub New()
        ' The initial selection is whatever AvailableColors returns for black, and it is picked
        ' before the list is built.
        m_selectedFontColor = AvailableColors.GetFontColor(Colors.Black)
        roFontColors = New ReadOnlyCollection(Of FontColor)(New AvailableColors())
    End Sub

    Public Property SelectedFontColor As FontColor
		Get
            Return m_selectedFontColor
        End Get
        Set(ByVal value As FontColor)
            ' This is a reference check, so a different FontColor instance with the same name and
            ' brush still counts as a change and raises the event.
            If m_selectedFontColor Is value Then Return
            m_selectedFontColor = value
            OnPropertyChanged("SelectedFontColor")
        End Set
    End Property
    Private m_selectedFontColor As FontColor

    Private Sub OnPropertyChanged(ByVal propertyName As String)
        RaiseEvent PropertyChanged(Me, New PropertyChangedEventArgs(propertyName))
    End Sub


    Public Event PropertyChanged As PropertyChangedEventHandler Implements INotifyPropertyChanged.PropertyChanged
End Class


''' <summary>
''' This class represents a font color.
''' </summary>
Public Class FontColor

    ''' <summary>
    ''' Create a new instance.
    ''' </summary>
    Public Sub New(ByVal name__1 As String, ByVal brush__2 As SolidColorBrush)
        Me.Name = name__1
        Me.Brush = brush__2
    End Sub

	Public Property Name As String
    Public Property Brush As SolidColorBrush

	Public Overrides Function Equals(ByVal obj As Object) As Boolean
		If obj Is Nothing Then Return False
		Dim fc As FontColor = TryCast(obj, FontColor)
		If fc Is Nothing Then Return False

		' Brush must be set on this instance, because its Equals is called directly.
		Return Me.Name = fc.Name AndAlso Me.Brush.Equals(fc.Brush)
	End Function

	Public Overloads Function Equals(ByVal p As FontColor) As Boolean
		If p Is Nothing Then
			Return False
		End If

		Return Me.Name = p.Name AndAlso Me.Brush.Equals(p.Brush)

	End Function


    Public Overrides Function GetHashCode() As Integer
        Return MyBase.GetHashCode()
    End Function

    Public Overrides Function ToString() As String
        ' For example, the name Red gives "FontColor [Color=Red, " followed by the brush's own
        ' text and a closing bracket.
        Return "FontColor [Color=" & Name & ", " & Brush.ToString() & "]"
    End Function

End Class
