' Stand-in for the COM class "Outlook.Application" (Microsoft Outlook automation), which can't be had
' without Windows and Outlook. CreateObject("Outlook.Application") makes this class through its
' ProgId. A mail item that is displayed is written as an unsent e-mail (.eml, MIME with the
' attachments) into the temp folder and handed to the system's mail program to open.
Imports System.IO
Imports System.Runtime.InteropServices
Imports System.Text

Namespace ComStandIns

    <ProgId("Outlook.Application")>
    Public Class OutlookApplication

        ''' <summary>Item type 0 is a mail item, the only kind the callers make.</summary>
        Public Function CreateItem(ItemType As Integer) As Object
            Return New OutlookMailItem
        End Function

    End Class

    Public Class OutlookMailItem

        Public Property Subject As String = ""
        Public Property [To] As String = ""
        Public Property Body As String = ""
        Public ReadOnly Property Attachments As New OutlookAttachments

        ''' <summary>Writes the draft and opens it; returns the path of the .eml file.</summary>
        Public Function Display(Optional Modal As Object = Nothing) As String
            Dim path = IO.Path.Combine(IO.Path.GetTempPath(), Guid.NewGuid.ToString("N") & ".eml")
            Dim boundary = "----=_Part_" & Guid.NewGuid.ToString("N")
            Dim enc = Function(s As String) "=?utf-8?B?" & Convert.ToBase64String(Encoding.UTF8.GetBytes(s)) & "?="
            Dim sb As New StringBuilder
            sb.Append("X-Unsent: 1" & vbCrLf)
            sb.Append("To: " & String.Join(", ", [To].Split({";"c}, StringSplitOptions.RemoveEmptyEntries)) & vbCrLf)
            sb.Append("Subject: " & enc(Subject) & vbCrLf)
            sb.Append("MIME-Version: 1.0" & vbCrLf)
            sb.Append("Content-Type: multipart/mixed; boundary=""" & boundary & """" & vbCrLf & vbCrLf)
            sb.Append("--" & boundary & vbCrLf & "Content-Type: text/plain; charset=utf-8" & vbCrLf & "Content-Transfer-Encoding: base64" & vbCrLf & vbCrLf)
            sb.Append(Convert.ToBase64String(Encoding.UTF8.GetBytes(Body), Base64FormattingOptions.InsertLineBreaks) & vbCrLf)
            For Each file In Attachments.Files
                Dim name = "utf-8''" & Uri.EscapeDataString(IO.Path.GetFileName(file))
                sb.Append("--" & boundary & vbCrLf & "Content-Type: application/octet-stream; name*=" & name & vbCrLf)
                sb.Append("Content-Transfer-Encoding: base64" & vbCrLf & "Content-Disposition: attachment; filename*=" & name & vbCrLf & vbCrLf)
                sb.Append(Convert.ToBase64String(IO.File.ReadAllBytes(file), Base64FormattingOptions.InsertLineBreaks) & vbCrLf)
            Next
            sb.Append("--" & boundary & "--" & vbCrLf)
            IO.File.WriteAllText(path, sb.ToString, New UTF8Encoding(False))
            Try
                Process.Start(New ProcessStartInfo(path) With {.UseShellExecute = True})
            Catch ex As Exception
                ' No mail program: the draft stays in the temp folder.
                Trace.WriteLine("Outlook stand-in: " & path & " not opened: " & ex.Message)
            End Try
            Return path
        End Function

    End Class

    Public Class OutlookAttachments

        Friend ReadOnly Files As New List(Of String)

        Public Sub Add(Source As String)
            Files.Add(Source)
        End Sub

    End Class

End Namespace
