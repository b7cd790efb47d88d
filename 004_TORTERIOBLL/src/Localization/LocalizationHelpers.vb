' Supplies localized text and visibility from a resource store to WinForms and XAML.
' DataProviderTorterioDataSource reads translations from a localizationResources table, trying the
' manager's language, then its fallback language, and finally returning the key itself.
' TORTERIOResourceManager wraps either that provider or a JSON-file provider and exposes one
' shared instance through SR once Initialize has run. XamlResMan and XamlResManVis are markup
' extensions that resolve a [[key]] through SR when the XAML is loaded, returning text or a
' Visibility, and they fall back to the key text or to Visible while SR is not set.
Imports System.Windows.Markup
Imports System.Windows.Forms

Imports TORTERIO.Localization
Imports TORTERIO.XMLStructure

Namespace Localization

#Region " Data Providers "

    ''' <summary>
    ''' Resource provider that looks values up in the database through its data source; it can be
    ''' created empty and given a source later through DS.
    ''' </summary>
    Public Class DataProviderTorterioDataSource
        Inherits DataProviderBase

        Private m_Ds As TORTERIODataSource
        Public Property DS() As TORTERIODataSource
            Get
                Return m_Ds
            End Get
            Set(ByVal value As TORTERIODataSource)
                m_Ds = value
            End Set
        End Property

        Sub New()
        End Sub

        Public Sub New(ByVal ds As TORTERIODataSource)
            Me.New()
            m_Ds = ds
        End Sub

        Public Overrides Function GetResource(ByVal resourceManager As ResourceManager, ByVal resourceKey As String, ByVal ParamArray params() As String) As String
            ' If the data source or the resource manager is missing, or the source is neither of
            ' the two types handled below, the method returns Nothing.
            If m_Ds Is Nothing = False AndAlso resourceManager Is Nothing = False Then
                If TypeOf (m_Ds) Is XMLStructure.TORTERIOSqlServerDS Then
                    ' One statement does both lookups: isnull returns the value for the requested
                    ' language and, when that row is missing or NULL, the value for the fallback
                    ' language.
                    Dim SQL As String = "select isnull(" & vbCrLf
                    SQL &= vbTab & "(select ResourceValue from localizationResources " & _
                                "where resourceLanguage=@lang and ResourceKey=@key)," & vbCrLf
                    SQL &= vbTab & "(select ResourceValue from localizationResources " & _
                                "where resourceLanguage=@fallback and ResourceKey=@key))" & vbCrLf
                    Dim result As Object = m_Ds.GetValue(SQL, _
                        m_Ds.GetNewParameter("@lang", resourceManager.Language), _
                        m_Ds.GetNewParameter("@fallback", resourceManager.FallBackLanguage), _
                        m_Ds.GetNewParameter("@key", resourceKey))
                    ' A missing or empty translation gives back the key itself, e.g. key
                    ' "SaveButton" with no matching rows returns "SaveButton".
                    If IsDBNull(result) OrElse result Is Nothing OrElse result = String.Empty Then
                        result = resourceKey
                    End If
                    Return result
                ElseIf TypeOf (m_Ds) Is XMLStructure.TORTERIOSqlCEServerDS Then
                    ' For the SQL CE source the two lookups run as separate queries against a
                    ' bracketed table name, and the fallback query runs only when the first finds
                    ' nothing.
                    Dim SQL As String = "select ResourceValue from [BGH.localizationResources] " & _
                                "where resourceLanguage=@lang And ResourceKey=@key"
                    Dim result As Object = m_Ds.GetValue(SQL, _
                        m_Ds.GetNewParameter("@lang", resourceManager.Language), _
                        m_Ds.GetNewParameter("@key", resourceKey))
                    If IsDBNull(result) OrElse result Is Nothing OrElse result = String.Empty Then
                        SQL = "select ResourceValue from [BGH.localizationResources] " & _
                            "where resourceLanguage=@fallback and ResourceKey=@key"
                        result = m_Ds.GetValue(SQL, _
                        m_Ds.GetNewParameter("@fallback", resourceManager.FallBackLanguage), _
                        m_Ds.GetNewParameter("@key", resourceKey))
                    End If
                    If IsDBNull(result) OrElse result Is Nothing OrElse result = String.Empty Then
                        result = resourceKey
                    End If
                    Return result
                End If
            End If
            Return Nothing
        End Function

    End Class

#End Region

#Region " Resource Managers "

    Public Class TORTERIOResourceManager
        Inherits ResourceManager

        ''' <summary>
        ''' Shared instance used by the XAML extensions; it is Nothing until one of the Initialize
        ''' overloads runs, and each later call replaces it.
        ''' </summary>
        Public Shared ReadOnly Property SR() As TORTERIOResourceManager
            Get
                Return m_Instance
            End Get
        End Property

        Public Sub New(ByVal ds As TORTERIODataSource, ByVal language As String, ByVal fallbackLanguage As String)
            MyBase.New(New DataProviderTorterioDataSource(ds), language, fallbackLanguage)
        End Sub

        Public Sub New(ByVal jsonFile As String, ByVal language As String, ByVal fallbackLanguage As String)
            MyBase.New(New DataProviderJson(jsonFile), language, fallbackLanguage)
        End Sub
        ''' <summary>
        ''' Creates the shared instance backed by the database provider; the overload below does the
        ''' same with the JSON file provider.
        ''' </summary>
        Public Shared Sub Initialize(ByVal ds As TORTERIODataSource, ByVal language As String, ByVal fallbackLanguage As String)
            m_Instance = New TORTERIOResourceManager(ds, language, fallbackLanguage)
        End Sub

        Public Shared Sub Initialize(ByVal jsonFile As String, ByVal language As String, ByVal fallbackLanguage As String)
            m_Instance = New TORTERIOResourceManager(jsonFile, language, fallbackLanguage)
        End Sub

        '''<summary>Grouping der Controls in Table </summary>
        Public Sub GroupControlsByTableRows(tableControl As TableLayoutPanel, parent As Control, _
                                             groupedControls As Dictionary(Of Integer, List(Of Control)))
            ' Walks the parent's controls recursively, appending each control, nested descendants
            ' included, to the list for the row that tableControl reports for it; groupedControls
            ' is filled in place and may already hold entries from earlier calls.
            Try
                For Each ctrl As Control In parent.Controls
                    Dim row As Integer = tableControl.GetRow(ctrl)
                    If (groupedControls.ContainsKey(row) = False) Then
                        groupedControls.Add(row, New List(Of Control))
                    End If
                    groupedControls(row).Add(ctrl)

                    If (ctrl.Controls.Count > 0) Then
                        GroupControlsByTableRows(tableControl, ctrl, groupedControls)
                    End If
                Next
            Catch ex As Exception
                ' Any exception is logged and shown through LogHandler, leaving the dictionary
                ' with whatever was added before the failure.
                LogHandler.ShowError(GetType(TORTERIOResourceManager), _
                          "Fehler " & vbCrLf & ex.Message, _
                          ex)
            End Try
        End Sub

    End Class

    ''' <summary>
    ''' MarkupExtension für Xaml
    ''' </summary>
    ''' <remarks></remarks>
    Public Class XamlResMan
        Inherits System.Windows.Markup.MarkupExtension

        ''' <summary>
        ''' Raw key from XAML, which may be wrapped in [[ ]] and may carry a prefix before a $.
        ''' </summary>
        Private m_Key As String
        Public Sub New(key As String)
            m_Key = key
        End Sub
        Private ReadOnly Property KeyText As String
            Get
                ' In VB a Nothing string compares equal to String.Empty, so a missing key is
                ' treated as empty.
                If m_Key <> String.Empty Then
                    Dim retValue As String = m_Key.Replace("[[", "").Replace("]]", "")
                    ' Only a $ after the first character splits the key, e.g. "[[Main$Title]]"
                    ' becomes "Main$Title" and then "Title"; a leading $ is kept.
                    If retValue.IndexOf("$") > 0 Then
                        Return retValue.Substring(retValue.IndexOf("$") + 1)
                    Else
                        Return retValue
                    End If
                Else : Return ""
                End If
            End Get
        End Property

        Public Overrides Function ProvideValue(serviceProvider As System.IServiceProvider) As Object
            ' With a resource manager, the full unwrapped key, prefix included, is looked up;
            ' without one, the readable KeyText is returned instead.
            If TORTERIOResourceManager.SR IsNot Nothing Then
                If m_Key <> String.Empty Then
                    Return TORTERIOResourceManager.SR.GetResource(m_Key.Replace("[[", "").Replace("]]", ""), Nothing)
                Else
                    Return "Key Invalid"
                End If
            Else
                Return KeyText
            End If
        End Function
    End Class

    ''' <summary>
    ''' MarkupExtension für Xaml
    ''' </summary>
    ''' <remarks></remarks>
    Public Class XamlResManVis
        Inherits System.Windows.Markup.MarkupExtension

        Private m_Key As String
        Public Sub New(key As String)
            m_Key = key
        End Sub
        Private ReadOnly Property KeyText As String
            Get
                If m_Key <> String.Empty Then
                    Dim retValue As String = m_Key.Replace("[[", "").Replace("]]", "")
                    If retValue.IndexOf("$") > 0 Then
                        Return retValue.Substring(retValue.IndexOf("$") + 1)
                    Else
                        Return retValue
                    End If
                Else
                    Return ""
                End If
            End Get
        End Property

        Public Overrides Function ProvideValue(serviceProvider As System.IServiceProvider) As Object
            If TORTERIOResourceManager.SR IsNot Nothing Then
                If m_Key <> String.Empty Then
                    ' Unwraps the key the same way as XamlResMan but turns the result into a
                    ' Visibility; an empty key or a missing resource manager leaves the element
                    ' visible.
                    Dim retValue As String = m_Key.Replace("[[", "").Replace("]]", "")
                    Return GetResourceVisibility(retValue)
                Else
                    Return Windows.Visibility.Visible
                End If
            Else
                Return Windows.Visibility.Visible
            End If
        End Function

        Public Shared Function GetResourceVisibility(resourceKey As String) As Windows.Visibility
            Dim retValue As Windows.Visibility
            Dim sourceText As String = TORTERIOResourceManager.SR.GetResource(resourceKey)
            ' Text equal to the key means no stored value was found, so no override applies and
            ' the element stays visible.
            If sourceText = resourceKey Then Return Windows.Visibility.Visible
            ' Matching ignores case; any other text leaves retValue at its default, which is
            ' Visibility.Visible because that is the enum's zero member.
            Select Case sourceText.ToLower
                Case "visible"
                    retValue = Windows.Visibility.Visible
                Case "hidden"
                    retValue = Windows.Visibility.Hidden
                Case "collapsed"
                    retValue = Windows.Visibility.Collapsed
            End Select
            Return retValue
        End Function
    End Class

#End Region

End Namespace
