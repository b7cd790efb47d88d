' Maps help keywords and plug-in help locations onto the standard HelpProvider.
Imports System.Reflection
Imports TORTERIO.PlugInLib

Public Class TORTERIOHelpProvider
    Inherits HelpProvider

    Public Overrides Sub SetHelpKeyword(ctl As Control, keyword As String)
        If keyword.Contains(".chm") Then
            ' For .chm links, keeps the part after the last / and then the part after the first #,
            ' lowercased, e.g. "doc/A.chm#Intro" gives "intro".
            keyword = keyword.Substring(keyword.LastIndexOf("/") + 1)
            Dim sKeyword As String = keyword.Substring(keyword.IndexOf("#") + 1)
            MyBase.SetHelpKeyword(ctl, sKeyword.ToLower())
        Else
            MyBase.SetHelpKeyword(ctl, keyword)
        End If

    End Sub

    Public Sub InitializeHelpNamespaceFromType(pluginType As System.Type)
        Dim pluginInfo As PlugInInfoAttribute = Attribute.GetCustomAttribute(pluginType, GetType(PlugInInfoAttribute))
        If pluginInfo Is Nothing = False Then
            ' Spaces are removed, e.g. plug-in "Stock Report" gives OnlineHelpURL +
            ' "StockReport/StockReport"; types without the attribute leave the namespace
            ' unchanged.
            Dim moduleIdentifier As String = pluginInfo.PlugInName.Replace(" ", "")
            Me.HelpNamespace = PlugInManager.OnlineHelpURL + moduleIdentifier + "/" + moduleIdentifier
        End If
    End Sub

End Class
