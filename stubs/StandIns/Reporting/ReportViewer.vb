' Part of the stand-in for Microsoft Report Viewer (Microsoft.Reporting.WinForms.ReportViewer), which no
' registry serves here: a control that shows the plain pages of its LocalReport one below the other
' and prints them through the print dialog.
Imports System.ComponentModel
Imports System.Drawing
Imports System.Drawing.Printing
Imports System.Windows.Forms

Namespace Microsoft.Reporting.WinForms

    Public Class ReportViewer
        Inherits UserControl

        Private ReadOnly m_Pages As New FlowLayoutPanel With {.Dock = DockStyle.Fill, .AutoScroll = True, .FlowDirection = FlowDirection.TopDown, .WrapContents = False, .BackColor = SystemColors.AppWorkspace}

        Public ReadOnly Property LocalReport As New LocalReport
        Public ReadOnly Property ServerReport As New ServerReport
        Public Property DocumentMapWidth As Integer

        Public Event RenderingBegin As CancelEventHandler
        Public Event RenderingComplete As RenderingCompleteEventHandler

        Public Sub New()
            Controls.Add(m_Pages)
        End Sub

        ''' <summary>Lays the report out again and shows its pages.</summary>
        Public Sub RefreshReport()
            Dim e As New CancelEventArgs
            RaiseEvent RenderingBegin(Me, e)
            If e.Cancel Then Return
            Dim failure As Exception = Nothing
            Try
                Clear()
                If LocalReport.Definition IsNot Nothing Then
                    For Each page In ReportRenderer.Layout(LocalReport.BuildContent())
                        m_Pages.Controls.Add(New PictureBox With {.Image = ReportRenderer.PageBitmap(page, 96), .SizeMode = PictureBoxSizeMode.AutoSize, .Margin = New Padding(10)})
                    Next
                End If
            Catch ex As Exception
                failure = ex
                m_Pages.Controls.Add(New Label With {.Text = ex.Message, .AutoSize = True, .ForeColor = Color.DarkRed})
            End Try
            RaiseEvent RenderingComplete(Me, New RenderingCompleteEventArgs(failure))
        End Sub

        ''' <summary>Removes the shown pages.</summary>
        Public Sub Clear()
            For Each c As Control In m_Pages.Controls.Cast(Of Control).ToList
                c.Dispose()
            Next
            m_Pages.Controls.Clear()
        End Sub

        ''' <summary>Asks for a printer and prints the report's pages on it.</summary>
        Public Function PrintDialog() As DialogResult
            Dim pages = ReportRenderer.Layout(LocalReport.BuildContent())
            Dim index = 0
            Using doc As New PrintDocument With {.DocumentName = LocalReport.DisplayName}
                ' Each page is printed as an image: Mono's printer graphics place shapes and text at different scales.
                AddHandler doc.PrintPage, Sub(s, e)
                                              Using bmp = ReportRenderer.PageBitmap(pages(index), 200)
                                                  e.Graphics.DrawImage(bmp, e.PageBounds)
                                              End Using
                                              index += 1
                                              e.HasMorePages = index < pages.Count
                                          End Sub
                Using dlg As New PrintDialog With {.Document = doc, .UseEXDialog = True}
                    Dim result = dlg.ShowDialog(Me)
                    If result = DialogResult.OK Then doc.Print()
                    Return result
                End Using
            End Using
        End Function

    End Class

    ''' <summary>The server report of the viewer; the callers only clear its token.</summary>
    Public Class ServerReport
        Public Property BearerToken As String
    End Class

End Namespace
