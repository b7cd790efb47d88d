''' <summary>
''' Turns a semicolon-separated list of user IDs into personnel numbers, one per line, and passes
''' that text to a new PNRNameConverter for its final form. The ID-to-PNR dictionary is shared by
''' all instances and is filled in one pass from FMAuftragsverwaltung whenever it is empty, so
''' InvalidateCache forces a reload on the next call.
''' </summary>
Public Class UIDNameConverter
    Inherits DataConverterBase
    Implements System.Windows.Data.IValueConverter
    Implements IATVConverter

    Private Shared m_IxUsers As New Dictionary(Of String, String)

    Public Sub New()
        MyBase.New()
    End Sub

    Public Sub New(ByVal ds As XMLStructure.TORTERIODataSource)
        MyBase.New(ds)
    End Sub

    Public Function Convert(ByVal value As Object, ByVal targetType As System.Type, ByVal parameter As Object, ByVal culture As System.Globalization.CultureInfo) As Object Implements System.Windows.Data.IValueConverter.Convert
        Dim rs = ""
        If m_IxUsers.Count = 0 Then
            Dim tb As DataTable = FMAuftragsverwaltung.SelectAllIxUser(Ds)
            For Each row As DataRow In tb.Rows
                ' The first row for an ID wins, and later duplicates are skipped.
                If Not m_IxUsers.ContainsKey(row("ID")) Then
                    m_IxUsers.Add(row("ID"), row("PNR").ToString)
                End If
            Next
        End If
        If Not IsDBNull(value) AndAlso value.ToString <> String.Empty Then
            Dim tmp = value.ToString.Split(";")
            For Each item In tmp
                If item <> String.Empty Then
                    Dim tmp2 As String = String.Empty
                    ' Unknown items that compare greater than "0" as text stay as written, while
                    ' items such as "0" become "System". For example, "12;0;99" with only 12 known
                    ' gives the PNR for 12, then System, then 99 on three lines.
                    If m_IxUsers.ContainsKey(item) Then
                        tmp2 = m_IxUsers(item)
                    ElseIf item > "0" Then

                    Else
                        tmp2 = "System"
                    End If
                    If tmp2 <> String.Empty Then
                        rs &= tmp2 & vbNewLine
                    Else
                        rs &= item & vbNewLine
                    End If
                End If
            Next
            ' Trimming removes the line break after the last item.
            rs = rs.Trim(vbNewLine.ToCharArray)
        End If
        Dim converter As New PNRNameConverter(Ds)
        Return converter.Convert(rs, targetType, parameter, culture)
    End Function

    Public Function ConvertBack(ByVal value As Object, ByVal targetType As System.Type, ByVal parameter As Object, ByVal culture As System.Globalization.CultureInfo) As Object Implements System.Windows.Data.IValueConverter.ConvertBack
        Return Nothing '!!!! funktioniert nur wenn Lookup bidirektional
    End Function

    Public Overrides Sub InvalidateCache()
        m_IxUsers.Clear()
    End Sub

End Class
