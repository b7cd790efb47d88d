Imports System.ComponentModel
Imports System.Configuration
Imports System.Globalization

Namespace TORTERIO.TORTERIOConfigurationService

    ''' <summary>
    ''' Einstellungen des Programms nach Schlüssel (z.B. "RKVView.Core.DrawText"). Die Werte stehen
    ''' als Text in den appSettings der Konfigurationsdatei des Programms; fehlt ein Schlüssel,
    ''' gilt der übergebene Vorgabewert.
    ''' </summary>
    Public Class PropertyService

        ''' <summary>Wert zum Schlüssel als T (Text invariant umgewandelt), sonst defaultValue.</summary>
        Public Shared Function [Get](Of T)(ByVal key As String, ByVal defaultValue As T) As T
            Dim text As String = [Get](key)
            If text Is Nothing Then Return defaultValue
            Return CType(TypeDescriptor.GetConverter(GetType(T)).ConvertFromString(Nothing, CultureInfo.InvariantCulture, text), T)
        End Function

        ''' <summary>Wert zum Schlüssel als Text, Nothing wenn er fehlt.</summary>
        Public Shared Function [Get](ByVal key As String) As String
            Return ConfigurationManager.AppSettings(key)
        End Function

    End Class

End Namespace

Namespace TORTERIO.Properties

    ''' <summary>Derselbe Dienst unter dem Namen, unter dem ihn Teile des Programms aufrufen.</summary>
    Public Class PropertyService
        Inherits TORTERIO.TORTERIOConfigurationService.PropertyService
    End Class

End Namespace
