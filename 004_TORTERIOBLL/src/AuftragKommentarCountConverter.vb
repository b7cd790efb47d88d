' Acts as a WPF binding converter that turns an Auftragsnummer string into the number of comments
' attached to it, formatted according to the converter parameter. The number is resolved through
' FMAuftragsverwaltung and then counted by Comments.GetCommentCountForUID, using the Ds inherited
' from DataConverterBase. A parameter of "clip" caps the text at "99+". A parameter of
' "visibility" returns a Visibility value instead of text. Any other parameter is appended as a
' suffix.
Imports System.Globalization
Imports System.Windows
Imports System.Windows.Data
Imports TORTERIO.BLL.Documents
Imports TORTERIO.XMLStructure
Public Class AuftragKommentarCountConverter
    Inherits DataConverterBase
    Implements IValueConverter

    Public Sub New()

    End Sub
    Public Sub New(ds As TORTERIODataSource)
        MyBase.New(ds)
    End Sub

    Public Function Convert(value As Object, targetType As Type, parameter As Object, culture As CultureInfo) As Object Implements IValueConverter.Convert
        ' The result starts as "0", so non-string input or any exception during lookup still
        ' yields a count of zero.
        Dim _result = "0"
        Dim _cnt As Integer = 0
        ' Exceptions are swallowed, so _cnt and _result keep whatever value they had, normally 0
        ' and "0".
        Try
            If TypeOf value Is String Then
                Dim _auftrnr As String = value
                ' By default, ATVComment comments are counted against the Auftragsnummer itself;
                ' this key is only replaced when a Mangel uid is found.
                Dim _uidAssign As Object = value
                Dim _assignType As Documents.DocumentAssignType = Documents.DocumentAssignType.ATVComment
                Dim _auftraguid = FMAuftragsverwaltung.GetAuftragIDFromAuftragsnummer(Ds, _auftrnr)
                Dim _mangelUid As String = FMAuftragsverwaltung.GetMangelUidFromAuftrag(Ds, _auftraguid)
                ' A linked Mangel takes precedence: its comments are counted instead of the
                ' order's own ATV comments.
                If IsSomething(_mangelUid) Then
                    _uidAssign = _mangelUid
                    _assignType = Documents.DocumentAssignType.MangelComment
                End If
                _cnt = Comments.GetCommentCountForUID(Ds, _assignType, _uidAssign)
                _result = _cnt.ToString
            End If
        Catch ex As Exception

        End Try
        If IsSomething(parameter) Then
            Dim _visibility As Boolean = True
            ' ToLower makes the keywords case-insensitive; for example, "Clip" behaves like
            ' "clip".
            Select Case parameter.ToString.ToLower
                Case "clip"
                    _visibility = False
                    If _cnt > 99 Then _result = "99+"
                Case "visibility"
                    _visibility = False
                    ' This branch returns a Visibility rather than a string, so a failed lookup
                    ' (count 0) also collapses the element.
                    Return If(_cnt = 0, Windows.Visibility.Collapsed, Windows.Visibility.Visible)
            End Select
            ' Any other parameter becomes a suffix; for example, a count of 3 with parameter
            ' "Kommentare" gives "3 Kommentare".
            If _visibility Then _result &= " " & parameter.ToString
        End If
        Return _result
    End Function

    Public Function ConvertBack(value As Object, targetType As Type, parameter As Object, culture As CultureInfo) As Object Implements IValueConverter.ConvertBack
        ' Bindings using this converter must be one-way.
        Throw New NotImplementedException()
    End Function

    ''' <summary>
    ''' Nothing is cached here, so there is nothing to invalidate.
    ''' </summary>
    Public Overrides Sub InvalidateCache()

    End Sub
End Class
