' Shows a company, contact and mailbox selection as one read-only text and lets the user change it
' through a modal CompanySelector dialog. The three IDs live in integer dependency properties that
' default to 0. DisplayText turns the IDs into text through converters, and txtText is filled with
' it on Loaded and again after the dialog is confirmed.
Imports System.Globalization
Imports System.Windows
Imports System.Windows.Controls

''' <summary>
''' ucCompanySelector.xaml
''' </summary>
Public Class ucCompanySelector
    ''' <summary>
    ''' Converter instances reused by DisplayText; the Ansprechpartner converter also formats the
    ''' Postfach ID.
    ''' </summary>
    Private m_FirmaConverter As New FirmaConverter()
    Private m_AnsprechConverter As New FirmaAnsprechpartnerConverter()
    Public Shared ReadOnly FirmaProperty As DependencyProperty =
    DependencyProperty.Register("Firma", GetType(Integer), GetType(ucCompanySelector), New PropertyMetadata(0))
    Public Shared ReadOnly AnsprechpartnerProperty As DependencyProperty =
        DependencyProperty.Register("Ansprechpartner", GetType(Integer), GetType(ucCompanySelector), New PropertyMetadata(0))
    Public Shared ReadOnly PostfachProperty As DependencyProperty =
        DependencyProperty.Register("Postfach", GetType(Integer), GetType(ucCompanySelector), New PropertyMetadata(0))

    Public Property Firma As Integer
        Get
            Return GetValue(FirmaProperty)
        End Get
        Set(ByVal value As Integer)
            SetValue(FirmaProperty, value)
        End Set
    End Property

    Public Property Ansprechpartner As Integer
        Get
            Return GetValue(AnsprechpartnerProperty)
        End Get
        Set(ByVal value As Integer)
            SetValue(AnsprechpartnerProperty, value)
        End Set
    End Property

    Public Property Postfach As Integer
        Get
            Return GetValue(PostfachProperty)
        End Get
        Set(ByVal value As Integer)
            SetValue(PostfachProperty, value)
        End Set
    End Property

    Public ReadOnly Property DisplayText As String
        Get
            Dim res As String = String.Empty
            ' Concatenating Nothing onto a string adds nothing, so a company ID that converts to
            ' Nothing leaves res empty at this point instead of throwing.
            res += m_FirmaConverter.Convert(Firma, GetType(String), Nothing, CultureInfo.CurrentCulture)?.ToString()
            Dim ansp As String = m_AnsprechConverter.Convert(Ansprechpartner, GetType(String), Nothing, CultureInfo.CurrentCulture)?.ToString()
            Dim post As String = m_AnsprechConverter.Convert(Postfach, GetType(String), Nothing, CultureInfo.CurrentCulture)?.ToString()
            ' A converter result of Nothing compares equal to String.Empty in VB, so a missing
            ' part adds no suffix. For company text A, contact B and no mailbox, the result is "A
            ' (Anspr: B)".
            res += If(ansp <> String.Empty, " (Anspr: " & ansp & ")", "")
            res += If(post <> String.Empty, " (Post: " & post & ")", "")
            Return res
        End Get
    End Property
    ''' <summary>
    ''' Erzeugt eine neue Instanz der Klasse <see cref="ucCompanySelector"/>.
    ''' </summary>
    Public Sub New()
        InitializeComponent()
    End Sub

    ''' <summary>
    ''' The text is written only here and after the dialog. The dependency properties have no change
    ''' callback, so later property changes do not update txtText on their own.
    ''' </summary>
    Private Sub ucCompanySelector_Loaded(ByVal sender As Object, ByVal e As RoutedEventArgs) Handles Me.Loaded
        txtText.Text = DisplayText
    End Sub

    Private Sub btnOpenWindow_Click(ByVal sender As Object, ByVal e As RoutedEventArgs)
        ' The dialog starts from the current IDs, so it can show the existing selection.
        Dim window As New CompanySelector(Firma, Ansprechpartner, Postfach, String.Empty, False)

        ' ShowDialog returns a nullable Boolean, and both False and Nothing skip the block. On
        ' cancel, the IDs and the shown text stay as they were.
        If window.ShowDialog() Then
            Firma = window.FirmaId
            Ansprechpartner = window.AnsprechpartnerId
            Postfach = window.PostfachId

            txtText.Text = DisplayText
        End If
    End Sub
End Class
