' A one-way WPF converter that turns a semicolon-separated list of PNR values into person idents,
' one per line. Names come from a dictionary shared by all instances. The dictionary is filled
' with all persons on first use and extended with single lookups for PNR values it does not yet
' contain. Access is serialized by locking that dictionary, and InvalidateCache empties it so the
' next conversion reloads it.
Imports System.Globalization
Imports System.Windows.Data
''' <summary>
''' Konvertiert den Namen aus der Personentabelle über die PNR in den Ident
''' </summary>
Public Class PNRNameConverter
    Inherits DataConverterBase
    Implements IValueConverter, IATVConverter

    Public Sub New()
        MyBase.new
    End Sub

    Public Sub New(ds As XMLStructure.TORTERIODataSource)
        MyBase.New(ds)
    End Sub

    Private Shared m_Names As Dictionary(Of String, String) = New Dictionary(Of String, String)

    Public Function Convert(value As Object, targetType As Type, parameter As Object, culture As CultureInfo) As Object Implements IValueConverter.Convert
        ' The shared dictionary serves as the lock, so concurrent conversions on different
        ' instances do not fill or extend it at the same time.
        SyncLock (m_Names)
            Dim Names As String = ""
            ' A string parameter replaces the default CR/LF separator between names, for example
            ' ", " for a single-line display.
            Dim sNewLine As String = ControlChars.CrLf
            If parameter IsNot Nothing AndAlso TypeOf (parameter) Is String Then
                sNewLine = DirectCast(parameter, String)
            End If
            If m_Names.Count = 0 Then
                Dim dt As DataTable = FMAuftragsverwaltung.SelectAllPersonsWithNames(Ds)
                For Each prow As DataRow In dt.Rows
                    ' When the table holds the same PNR more than once, the first ident read is
                    ' kept.
                    If Not m_Names.ContainsKey(prow("PNR")) Then
                        m_Names.Add(prow("PNR"), prow("IDENT"))
                    End If
                Next
            End If
            ' DBNull and empty input produce an empty string.
            If Not (TypeOf value Is System.DBNull) AndAlso value <> String.Empty Then

                Dim sValues As String() = value.ToString.Split(";"c)
                For Each s As String In sValues
                    If s <> String.Empty Then
                        Dim Name As String
                        If m_Names.ContainsKey(s) Then
                            Name = m_Names(s)
                        Else
                            ' The result of a single lookup is cached even when it is empty, so an
                            ' unknown PNR is queried only once until the cache is invalidated.
                            Name = FMCommon.GetIdentFromPNR(Ds, s)
                            m_Names.Add(s, Name)
                        End If
                        If Name <> String.Empty Then
                            Names = Names & Name & sNewLine
                        Else
                            ' With no ident found, the PNR itself is shown. For "7;9" where only 7
                            ' has the ident A, the result is A, the separator, then 9.
                            Names = Names & s & sNewLine
                        End If
                    End If
                Next
                ' Trim removes any of the separator's characters from both ends, which drops the
                ' trailing separator after the last name.
                Names = Names.Trim(sNewLine.ToCharArray())
            End If

            Return Names
        End SyncLock
    End Function

    Public Function ConvertBack(value As Object, targetType As Type, parameter As Object, culture As CultureInfo) As Object Implements IValueConverter.ConvertBack
        ' The conversion is one-way; a value edited in the bound control is not turned back into
        ' PNR values.
        Return Nothing
    End Function

    Public Overrides Sub InvalidateCache()
        m_Names.Clear()
    End Sub

End Class
