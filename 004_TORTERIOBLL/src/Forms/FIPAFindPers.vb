' Searches the T_FMS_PERSON table from this form and shows the matches in a grid. On construction
' it fills the autocomplete lists of the VNAM and FNAM text boxes with distinct trimmed values
' from the table. On search it turns each typed text into a LIKE pattern and keeps only persons
' whose PENSDT and AUSDAT are empty or later than a cutoff 180 days back. The combo box can add
' one more filter, and the result is bound to the grid. Each database step opens and closes the
' connection of the shared data source.
Imports TORTERIO.XMLStructure
Imports TORTERIO.BLL.ClassLib

Namespace Forms
Public Class FIPAFindPers

    Private m_ds As TORTERIODataSource

    Public Sub New(ds As TORTERIODataSource)

        'Dieser Aufruf ist für den Designer erforderlich.
        InitializeComponent()

        'Fügen Sie Initialisierungen nach dem InitializeComponent()-Aufruf hinzu.

        m_ds = ds
        ' Only the columns defined in the designer appear, so the result's extra columns stay
        ' hidden.
        dgPers.AutoGenerateColumns = False
        ' Index 0 adds no extra filter, while indexes 1 to 3 filter on PNR, ORGBEZ or DSTNRK.
        cmbZusatz.SelectedIndex = 0
        Call FillAutoSource()
    End Sub

    Private Sub FillAutoSource()
        Dim dtPers As DataTable
        Dim dtFName As DataTable

        Try
            m_ds.OpenConnection()

            ' RTrim runs before DISTINCT, so values that differ only by trailing spaces give a
            ' single entry.
            dtPers = m_ds.RunQuery("SELECT DISTINCT(RTrim(VNAM)) AS VNAM FROM T_FMS_PERSON ORDER BY VNAM")
            dtFName = m_ds.RunQuery("SELECT DISTINCT(RTrim(FNAM)) AS FNAM FROM T_FMS_PERSON ORDER BY FNAM")

            m_ds.CloseConnection()

            For Each dr As DataRow In dtPers.Rows
                txtVNAM.AutoCompleteCustomSource.Add(CStr(dr("VNAM")))
            Next
            For Each dr As DataRow In dtFName.Rows
                txtFNAM.AutoCompleteCustomSource.Add(CStr(dr("FNAM")))
            Next
        Catch ex As Exception

        End Try
    End Sub

    Private Sub cmdSearch_Click(sender As Object, e As EventArgs) Handles cmdSearch.Click
        Try
            Dim sQuery As String
            Dim sVnam As String
            Dim sFnam As String
            Dim sZusatz As String
            Dim dt As DataTable
            Dim dtAusd As Date
            m_ds.OpenConnection()
            ' With a "*" the text is used as typed, so "mü*" becomes "mü%", a prefix match.
            ' Without one, "mü" becomes "%mü%", and empty text becomes "%%", which matches all
            ' rows.
            If txtVNAM.Text.Contains("*") Then
                sVnam = txtVNAM.Text.Replace("*", "%").ToLower()
            Else
                sVnam = "%" + txtVNAM.Text.Replace("*", "").ToLower() + "%"
            End If
            If txtFNAM.Text.Contains("*") Then
                sFnam = txtFNAM.Text.Replace("*", "%").ToLower()
            Else
                sFnam = "%" + txtFNAM.Text.Replace("*", "").ToLower() + "%"
            End If
            If txtZusatz.Text.Contains("*") Then
                sZusatz = txtZusatz.Text.Replace("*", "%").ToLower()
            Else
                sZusatz = "%" + txtZusatz.Text.Replace("*", "").ToLower() + "%"
            End If
            ' Doubling single quotes keeps a name such as O'Neil inside the literal.
            sQuery = "SELECT * FROM T_FMS_PERSON WHERE Lower(RTrim(VNAM)) like '" + sVnam.Replace("'", "''") + "' AND Lower(RTrim(FNAM)) like '" + sFnam.Replace("'", "''") + "' AND "
            ' Both date columns hold text and are parsed with style 104 (dd.mm.yyyy), the same
            ' format the cutoff gets below.
            sQuery += "((convert(DateTime,T_FMS_PERSON.PENSDT,104) > Convert(DateTime,'@ausdt',104) OR T_FMS_PERSON.PENSDT IS NULL OR Len(RTrim(T_FMS_PERSON.PENSDT))=0) AND "
            sQuery += " (convert(DateTime,T_FMS_PERSON.AUSDAT,104) > Convert(DateTime,'@ausdt',104) OR T_FMS_PERSON.AUSDAT IS NULL OR Len(RTrim(T_FMS_PERSON.AUSDAT))=0))"
            If cmbZusatz.SelectedIndex > 0 Then
                Select Case cmbZusatz.SelectedIndex
                    Case 1
                        sQuery += " AND PNR LIKE '" + sZusatz.Replace("'", "''") + "' "

                    Case 2
                        sQuery += " AND ORGBEZ LIKE '" + sZusatz.Replace("'", "''") + "' "

                    Case 3
                        sQuery += " AND DSTNRK LIKE '" + sZusatz.Replace("'", "''") + "' "

                End Select
            End If
            dtAusd = Now() - New TimeSpan(180, 0, 0, 0)
            ' The placeholder sits inside quotes, so it is replaced as text. The time of day is
            ' dropped.
            sQuery = sQuery.Replace("@ausdt", dtAusd.ToString("dd.MM.yyyy"))
            dt = m_ds.RunQuery(sQuery)

            ' The original column is renamed and a computed TRIM column takes its name, so the
            ' grid shows the trimmed value.
            dt.Columns("FNAM").ColumnName = "FNAMOLD"
            dt.Columns.Add("FNAM", GetType(String), "TRIM(FNAMOLD)")

            dt.Columns("VNAM").ColumnName = "VNAMOLD"
            dt.Columns.Add("VNAM", GetType(String), "TRIM(VNAMOLD)")

            dgPers.DataSource = dt
            m_ds.CloseConnection()
        Catch ex As Exception
            ' After any failure the connection is closed and the grid keeps its previous rows.
            If m_ds IsNot Nothing Then
                m_ds.CloseConnection()
            End If
        End Try
    End Sub

    Private Sub cmdClose_Click(sender As Object, e As EventArgs) Handles cmdClose.Click
        Me.Close()
    End Sub

End Class
End Namespace
