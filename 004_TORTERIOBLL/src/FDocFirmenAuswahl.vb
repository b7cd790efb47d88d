' Shows a selectable list of companies in a grid and lets the user pick one or explicitly choose
' none. The constructor adds the grid's columns first and then binds the table returned by
' FMFirmen.GetAlleFirmenWoUserBerechtigt. Typing in the filter box or clicking the filter picture
' narrows the grid through a DataView row filter built by FillList. Clicking the link column
' stores the row's company ID in pFirmenID and closes the form, so callers read that field after
' the form closes.
Imports TORTERIO.XMLStructure

Public Class FDocFirmenAuswahl
    Private m_ds As TORTERIODataSource
    Private m_dt As System.Data.DataTable
    ''' <summary>
    ''' Holds -1 until a row's link is clicked, and is set back to -1 by the "no selection" button.
    ''' </summary>
    Public pFirmenID As Integer = -1

    Public Sub New(ds As TORTERIODataSource)
        InitializeComponent()
        m_ds = ds

        ' Turned off so that only the columns added in LoadStruktur appear once the table is
        ' bound.
        dgFirma.AutoGenerateColumns = False

        ' Columns must exist before LoadDG sets DataSource, because each column is tied to a table
        ' field by name.
        LoadStruktur()
        LoadDG()
    End Sub

    Private Sub LoadStruktur()
        Try
            ' Firma
            FMCommon.AddTextboxColumnToDG(dgFirma, "colFirmenname", "Firma", "Firma", 10, 150, Windows.Forms.DataGridViewAutoSizeColumnsMode.Fill, True, True, "", Windows.Forms.DataGridViewContentAlignment.MiddleLeft, Nothing)
            dgFirma.Columns("colFirmenname").MinimumWidth = 100
            FMCommon.AddTextboxColumnToDG(dgFirma, "colPLZ", "PLZ", "plz", 10, 50, Windows.Forms.DataGridViewAutoSizeColumnsMode.None, True, True, "", Windows.Forms.DataGridViewContentAlignment.MiddleLeft, Nothing)
            FMCommon.AddTextboxColumnToDG(dgFirma, "colOrt", "Ort", "ort", 10, 100, Windows.Forms.DataGridViewAutoSizeColumnsMode.None, True, True, "", Windows.Forms.DataGridViewContentAlignment.MiddleLeft, Nothing)
            FMCommon.AddTextboxColumnToDG(dgFirma, "colAdresse", "Adresse", "Adresse", 10, 150, Windows.Forms.DataGridViewAutoSizeColumnsMode.None, True, True, "", Windows.Forms.DataGridViewContentAlignment.MiddleLeft, Nothing)
            FMCommon.AddLinkColumnToDG(dgFirma, "colAuswahl", "Auswahl", "auswahl", 80, Windows.Forms.DataGridViewAutoSizeColumnsMode.None, True, True)
            FMCommon.AddTextboxColumnToDG(dgFirma, "colwirtschaftskoerper", "Wirtschaftskörper", "wirtschaftskoerper", 10, 150, Windows.Forms.DataGridViewAutoSizeColumnsMode.None, True, True, "", Windows.Forms.DataGridViewContentAlignment.MiddleLeft, Nothing)
            ' The click handler reads the selected company's ID from this column.
            FMCommon.AddTextboxColumnToDG(dgFirma, "colFirmenID", "FirmenID", "firmenID", 10, 150, Windows.Forms.DataGridViewAutoSizeColumnsMode.None, True, False, "", Windows.Forms.DataGridViewContentAlignment.MiddleLeft, Nothing)
        Catch ex As Exception
        End Try
    End Sub

    Private Sub LoadDG()
        Try
            m_dt = FMFirmen.GetAlleFirmenWoUserBerechtigt(m_ds, True, PlugInLib.PlugInManager.Instance.SecurityProvider)

            dgFirma.DataSource = m_dt

            ' With an empty filter, FillList rebinds the full table and only sets the row count
            ' label.
            FillList("", True)

        Catch ex As Exception
            LogHandler.LogError(GetType(FDocFirmenAuswahl), "Fehler beim Laden der Tabelle", ex)
        End Try
    End Sub

    ''' <summary>
    ''' Builds a row filter that ORs one condition per table column. For example, "Mü" on a string
    ''' column gives "Ort Like '*Mü*' OR …". Single quotes are doubled so the text stays one filter
    ''' literal.
    ''' </summary>
    Private Sub FillList(Optional Filter As String = "", Optional CompareLike As Boolean = True)
        Try
            Dim strViewFilter As String = ""
            If Filter <> String.Empty AndAlso Filter <> My.Resources.strFilterBox Then
                For Each attr As DataColumn In m_dt.Columns
                    If attr.DataType.FullName = GetType(String).FullName Then
                        If CompareLike Then
                            strViewFilter = strViewFilter & attr.ColumnName & " Like '*" & Filter.Replace("'", "''") & "*' OR "
                        Else
                            strViewFilter = strViewFilter & attr.ColumnName & "='" & Filter.Replace("'", "''") & "' OR "
                        End If
                    Else
                        ' Non-string, non-date columns are compared only when the text is numeric.
                        ' Commas become dots and outer dots are trimmed. The clause is added only
                        ' if exactly one dot remains, so "12,5" adds "col=12.5" and "125" adds
                        ' nothing.
                        If IsNumeric(Filter) AndAlso Not attr.DataType Is GetType(Date) Then
                            Dim tmpfilter As String = Filter.Replace(",", ".").TrimEnd(".").TrimStart(".")
                            If CharCount(tmpfilter, ".") = 1 Then
                                strViewFilter = strViewFilter & attr.ColumnName & "=" & tmpfilter & " OR "
                            End If
                        End If
                    End If
                Next
                ' Cuts the final "OR " off the filter.
                strViewFilter = strViewFilter.Substring(0, strViewFilter.Length - 3)
            End If

            If strViewFilter <> String.Empty AndAlso Not m_dt Is Nothing Then
                Dim eA_DefView As DataView = New System.Data.DataView(m_dt, strViewFilter, "", Data.DataViewRowState.CurrentRows)
                lblFilter.Text = "Anzahl: " & eA_DefView.Count
                dgFirma.DataSource = eA_DefView
            Else
                ' An empty filter or the placeholder text shows every row. The "keine Daten"
                ' message is reached only when a filter was built but m_dt is Nothing.
                If strViewFilter = String.Empty Or Filter = My.Resources.strFilterBox Then
                    dgFirma.DataSource = m_dt
                    lblFilter.Text = "Anzahl: " & m_dt.Rows.Count
                Else
                    lblFilter.Text = "keine Daten gefunden!"
                End If
            End If
        Catch ex As Exception
            MsgBox("Fehler in der Funktion FillList" & vbCrLf & ex.Message)
        End Try
    End Sub

    Private Sub cmdClose_Click(sender As Object, e As EventArgs) Handles cmdClose.Click
        Me.Close()
    End Sub

    Private Sub dgFirma_CellContentClick(sender As Object, e As DataGridViewCellEventArgs) Handles dgFirma.CellContentClick
        Try
            ' Negative indexes mean a header was clicked, so those clicks are ignored.
            If e.RowIndex >= 0 AndAlso e.ColumnIndex >= 0 Then
                If dgFirma.Columns(e.ColumnIndex).Name = "colAuswahl" Then
                    pFirmenID = CInt(dgFirma.Rows(e.RowIndex).Cells("colFirmenID").Value)
                    Me.Close()
                End If
            End If
        Catch ex As Exception

        End Try
    End Sub

    Private Sub txtFilter_TextChanged(sender As Object, e As EventArgs) Handles txtFilter.TextChanged
        ' Skips the placeholder text, so putting it back on Leave does not trigger filtering.
        If txtFilter.Text <> My.Resources.strFilterBox Then
            txtFilter.ForeColor = Color.Black
            FillList(txtFilter.Text, True)
        End If
    End Sub

    Private Sub txtFilter_Enter(sender As Object, e As EventArgs) Handles txtFilter.Enter
        If txtFilter.Text = My.Resources.strFilterBox Then
            txtFilter.ForeColor = Color.Gray
            txtFilter.SelectionStart = 1
            txtFilter.SelectionLength = 0
            ' Clearing the text raises TextChanged with "", and FillList then shows all rows
            ' again.
            txtFilter.Text = ""
        Else
            txtFilter.ForeColor = IIf(txtFilter.Text.Length > 0, Color.Black, Color.Gray)
        End If
    End Sub

    Private Sub txtFilter_Leave(sender As Object, e As EventArgs) Handles txtFilter.Leave
        txtFilter.ForeColor = Color.Gray
        txtFilter.BackColor = Color.White
        If txtFilter.Text.Length = 0 Then
            ' Puts the placeholder back when the box is left empty.
            txtFilter.Text = My.Resources.strFilterBox
        End If
    End Sub

    Private Sub picFilter_Click(sender As Object, e As EventArgs) Handles picFilter.Click
        FillList(txtFilter.Text, True)
    End Sub

    ''' <summary>
    ''' Counts the one-character occurrences of Match in Str. An empty Str leaves the function at
    ''' once, so it returns 0.
    ''' </summary>
    Private Function CharCount(Str As String, Match As String) As Integer
        If Str = String.Empty Then Exit Function
        Dim tmpVal As Integer = 0
        For i As Integer = 0 To Str.Length - 1
            If Str.Substring(i, 1) = Match Then tmpVal += 1
        Next
        Return tmpVal
    End Function

    Private Sub cmdKeineAuswahl_Click(sender As Object, e As EventArgs) Handles cmdKeineAuswahl.Click
        ' Gives callers the same -1 result as closing without a selection.
        pFirmenID = -1
        Me.Close()
    End Sub
End Class
