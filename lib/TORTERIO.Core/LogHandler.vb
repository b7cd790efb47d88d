' Writes log lines through Trace and, for the Show methods, also shows the message in a message
' box. The four Log methods differ only in the level text they pass to Write. Each Show method
' logs at its level before the box appears, so the line is written before the user answers.
Imports System.Windows.Forms

Namespace TORTERIO

    ''' <summary>
    ''' Protokoll und Meldungen des Programms. Log* schreibt eine Zeile über System.Diagnostics.Trace
    ''' (Ziel nach den Trace-Listenern der Konfiguration), Show* schreibt sie ebenso und zeigt sie
    ''' dem Benutzer in einer MessageBox.
    ''' </summary>
    Public Class LogHandler

        Public Shared Sub LogError(ByVal source As Type, ByVal message As String, Optional ByVal ex As Exception = Nothing)
            Write("ERROR", source, message, ex)
        End Sub

        Public Shared Sub LogWarn(ByVal source As Type, ByVal message As String, Optional ByVal ex As Exception = Nothing)
            Write("WARN", source, message, ex)
        End Sub

        Public Shared Sub LogInfo(ByVal source As Type, ByVal message As String, Optional ByVal ex As Exception = Nothing)
            Write("INFO", source, message, ex)
        End Sub

        Public Shared Sub LogDebug(ByVal source As Type, ByVal message As String, Optional ByVal ex As Exception = Nothing)
            Write("DEBUG", source, message, ex)
        End Sub

        Public Shared Sub ShowError(ByVal source As Type, ByVal message As String, ByVal ex As Exception)
            LogError(source, message, ex)
            ' The box shows only the message; the exception text goes only to the log.
            MessageBox.Show(message, "Fehler", MessageBoxButtons.OK, MessageBoxIcon.Error)
        End Sub

        Public Shared Sub ShowWarn(ByVal source As Type, ByVal message As String, ByVal ex As Exception)
            LogWarn(source, message, ex)
            MessageBox.Show(message, "Warnung", MessageBoxButtons.OK, MessageBoxIcon.Warning)
        End Sub

        Public Shared Sub ShowInfo(ByVal source As Type, ByVal message As String, Optional ByVal caption As String = "Information")
            ' The caption affects only the box; this logged line never carries an exception.
            LogInfo(source, message)
            MessageBox.Show(message, caption, MessageBoxButtons.OK, MessageBoxIcon.Information)
        End Sub

        Private Shared Sub Write(ByVal level As String, ByVal source As Type, ByVal message As String, ByVal ex As Exception)
            ' Each line is the local time, the level, the source type's full name and the message;
            ' a missing source leaves the name empty.
            Dim line As String = String.Format("{0:yyyy-MM-dd HH:mm:ss} {1} {2}: {3}", DateTime.Now, level, If(source Is Nothing, "", source.FullName), message)
            ' The exception's full ToString text, including its stack trace, follows on the next
            ' lines.
            If ex IsNot Nothing Then line &= Environment.NewLine & ex.ToString()
            Trace.WriteLine(line)
        End Sub

    End Class

End Namespace
