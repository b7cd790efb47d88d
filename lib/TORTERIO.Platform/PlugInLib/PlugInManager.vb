Imports System.Configuration
Imports System.Data.Common
Imports TORTERIO.BeldeTo.TORTERIOGraphObjects
Imports TORTERIO.XMLStructure
Imports TORTERIO.XMLStructure.XMLDocument

Namespace TORTERIO.PlugInLib

    ''' <summary>
    ''' Die Seite des Host-Programms, die Module (Plug-Ins) sehen: Sicherheitsdienst, Pfade, Suchanbieter und die
    ''' Zeichnungsfunktionen. Das Desktop-Programm setzt Instance (bei Bedarf eine abgeleitete Klasse, die
    ''' QueryInformation beantwortet). Die Pfade kommen aus appSettings (AppDataPath, AppDataTemplatePath,
    ''' ReportsPath, HelpPath, OnlineHelpURL), sonst aus dem Anwendungsdatenordner.
    ''' </summary>
    Public Class PlugInManager

        Public Shared Property Instance As PlugInManager

        Public Shared Property AppDataPath As String = Setting("AppDataPath", IO.Path.Combine(Environment.GetFolderPath(Environment.SpecialFolder.ApplicationData), "TORTERIO"))
        Public Shared Property AppDataTemplatePath As String = Setting("AppDataTemplatePath", IO.Path.Combine(AppDataPath, "Templates"))
        Public Shared Property ReportsPath As String = Setting("ReportsPath", IO.Path.Combine(AppDataPath, "Reports"))
        Public Shared Property HelpPath As String = Setting("HelpPath", IO.Path.Combine(AppDataPath, "Help"))
        Public Shared Property OnlineHelpURL As String = Setting("OnlineHelpURL", "")

        Private Shared Function Setting(key As String, defaultValue As String) As String
            Dim value As String = ConfigurationManager.AppSettings(key)
            Return If(String.IsNullOrEmpty(value), defaultValue, value)
        End Function

        Public Property SecurityProvider As Secure.Interface.ISecurityProvider

        ''' <summary>Die Suchanbieter des Programms je Name.</summary>
        Public ReadOnly Property SearchProviders As New Dictionary(Of String, Search.ISearchProvider)

        ''' <summary>Wird ausgelöst, wenn OpenDrawingWaitForNew eine Zeichnung zur aktuellen gemacht hat.</summary>
        Public Event DrawingOpened As EventHandler

        ''' <summary>
        ''' Fragt ein Modul (z.B. "FMS Baum") nach einer Information, etwa "rkvid:..." nach der Zeichnung eines Geschosses
        ''' oder eine Liegenschafts-Id nach ihrem Ordner. Ohne Modul, das antwortet: leerer Text.
        ''' </summary>
        Public Overridable Function QueryInformation(query As String, plugInName As String, sender As String) As String
            Return String.Empty
        End Function

        ''' <summary>Öffnet die Zeichnung (Pfad der Zeichnung oder ihrer DWF) als aktuelle und kehrt zurück, wenn sie geladen ist.</summary>
        Public Overridable Sub OpenDrawingWaitForNew(path As String)
            XMLDoc.CurrentXMLDoc = XMLDoc.LoadFromXmlAsTemplate(path)
            RaiseEvent DrawingOpened(Me, EventArgs.Empty)
        End Sub

        ''' <summary>Zoomt die aktuelle Zeichnung auf das Element; factor vergrößert den Ausschnitt um seine Mitte.</summary>
        Public Overridable Sub ZoomOnElement(element As ISHGBase, factor As Double)
            Dim doc = XMLDoc.CurrentXMLDoc?.GraphDoc
            If doc Is Nothing OrElse element Is Nothing Then Return
            Dim b As RectangleF = element.GetBounds()
            Dim f As Double = If(factor > 0, factor, 1) / 2
            Dim cx As Double = b.X + b.Width / 2, cy As Double = b.Y + b.Height / 2
            Dim size As Double = Math.Max(Math.Max(b.Width, b.Height), 1)
            doc.SetViewPortCAD(cx - size * f, cy - size * f, cx + size * f, cy + size * f)
            doc.ForceRedraw()
        End Sub

        ''' <summary>Zoomt auf das Element oder, ohne Element, auf das erste Element der Zeichnung mit dieser RKV-Id bzw. diesem Namen.</summary>
        Public Overridable Sub ZoomOnElement(element As ISHGBase, rkvId As String, name As String, factor As Double?)
            If element Is Nothing Then element = FindElements(rkvId, name, Nothing).FirstOrDefault()
            ZoomOnElement(element, If(factor, 4))
        End Sub

        ''' <summary>Wählt die Elemente der aktuellen Zeichnung, deren (nicht leere) Angaben passen.</summary>
        Public Overridable Sub SelectElement(name As String, rkvId As String, layerName As String, handle As String, deselectOthers As Boolean)
            Dim doc = XMLDoc.CurrentXMLDoc?.GraphDoc
            If doc Is Nothing Then Return
            If deselectOthers Then doc.DeselectObjects()
            For Each el In FindElements(rkvId, name, layerName).Where(Function(e) String.IsNullOrEmpty(handle) OrElse e.AcadHandle = handle)
                el.SelectMe(True)
            Next
            doc.ForceRedraw()
        End Sub

        Private Shared Function FindElements(rkvId As String, name As String, layerName As String) As IEnumerable(Of ISHGBase)
            Dim doc = XMLDoc.CurrentXMLDoc?.GraphDoc
            If doc Is Nothing Then Return Enumerable.Empty(Of ISHGBase)()
            Return doc.GraphObjects.OfType(Of ISHGBase)().Where(Function(e) (String.IsNullOrEmpty(rkvId) OrElse e.RKVId = rkvId) AndAlso
                                                                   (String.IsNullOrEmpty(name) OrElse e.Name = name) AndAlso
                                                                   (String.IsNullOrEmpty(layerName) OrElse e.LayerName = layerName))
        End Function

    End Class

    ''' <summary>Name, unter dem ein Modul im Programm und in der Online-Hilfe geführt wird.</summary>
    <AttributeUsage(AttributeTargets.Class)>
    Public Class PlugInInfoAttribute
        Inherits Attribute

        Public Property PlugInName As String

        Public Sub New(plugInName As String)
            Me.PlugInName = plugInName
        End Sub
    End Class

    ''' <summary>Schreibt einen Eintrag ins Datenbank-Protokoll (T_FM_LOG).</summary>
    Public Interface IDBTrace
        Sub WriteLog(ds As TORTERIODataSource, UID As Integer, AppName As String, SubAppName As String, Msg As String, Context As String, ContextInfo As String, Optional EncodeContextInfo As Boolean = True)
        Sub WriteLog(cn As DbConnection, UID As Integer, AppName As String, SubAppName As String, Msg As String, Context As String, ContextInfo As String, Optional EncodeContextInfo As Boolean = True)
    End Interface

    Namespace Infrastructure
        ''' <summary>Schlüssel der Programmeinstellungen (PropertyService).</summary>
        Public Class Configs
            Public Const RKVView_Web_RootURL As String = "RKVView.Web.RootURL"
            Public Const RKVView_Baudokumentation_Update360Template As String = "RKVView.Baudokumentation.Update360Template"
        End Class
    End Namespace

End Namespace

Namespace TORTERIO.Search
    ''' <summary>Ein Suchanbieter der Startseite.</summary>
    Public Interface ISearchProvider
        ReadOnly Property Name As String
        ReadOnly Property DisplayName As String
    End Interface
End Namespace
