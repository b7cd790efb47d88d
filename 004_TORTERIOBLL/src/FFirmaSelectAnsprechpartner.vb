' Lists a company's contact persons in a grid with a checkbox column and lets the user tick some
' of them. On load, the columns are built first, then the data is bound, then rows whose ID
' appears in the semicolon-separated string from the constructor are pre-ticked. Saving gathers
' the ticked rows' IDs back into p_AnsprechpartnerIDs and closes the form, so the caller reads
' that field after the dialog ends.
Imports System.ComponentModel
Imports TORTERIO.XMLStructure

Public Class FFirmaSelectAnsprechpartner
    Dim m_ds As TORTERIODataSource
    Dim m_dt As DataTable
    Dim m_FirmaID As Integer
    Dim m_SelAnsprechpartner As String = ""
    ''' <summary>
    ''' Result string read by the caller after closing, in the form "ID;ID;" with a trailing
    ''' semicolon.
    ''' </summary>
    Public p_AnsprechpartnerIDs As String = ""

    Public Sub New(ds As TORTERIODataSource, FirmaID As Integer, SelAnsprechpartner As String)

        ' Dieser Aufruf ist für den Designer erforderlich.
        InitializeComponent()

        ' Fügen Sie alle Initialisierungen nach dem InitializeComponent()-Aufruf hinzu.
        m_ds = ds
        m_FirmaID = FirmaID
        m_SelAnsprechpartner = SelAnsprechpartner
        ' Only the columns added in LoadStruktur are shown, so their names must exist for the cell
        ' lookups in Load and Speichern.
        dgAnsprechpartner.AutoGenerateColumns = False

    End Sub
    Private Sub FFirmaSelectAnsprechpartner_Load(sender As Object, e As EventArgs) Handles MyBase.Load
        Try
            Dim rowFirma As DataRow = FMFirmen.SelectFirma(m_ds, m_FirmaID)
            lbFirma.Text = "Ansprechpartner der Firma " & rowFirma.Item("firma").ToString

            ' The order matters: the columns must exist before the binding, or the grid would show
            ' no columns.
            LoadStruktur()
            LoadDaten()

            If m_SelAnsprechpartner <> String.Empty Then
                Dim AnsprechpartnerList As New List(Of Integer)
                Dim arr As String() = m_SelAnsprechpartner.ToString.Split(";")
                For Each value In arr
                    If value <> String.Empty Then
                        ' The string is converted to an integer here, so a non-numeric entry
                        ' throws and is reported by the catch at the end of Load.
                        AnsprechpartnerList.Add(value)
                    End If
                Next

                For Each row As DataGridViewRow In dgAnsprechpartner.Rows
                    ' Pre-ticking compares with the hidden autoid column, not with the ID that
                    ' Speichern writes out.
                    If AnsprechpartnerList.Contains(row.Cells("colAutoid").Value) Then
                        row.Cells("Colchk").Value = True
                    End If
                Next

            End If
        Catch ex As Exception
            LogHandler.ShowError(GetType(FFirmaSelectAnsprechpartner), "Fehler beim Laden " & ex.Message, ex)
        End Try
    End Sub
    Private Sub LoadStruktur()
        'soll eine Checkbox am Anfang vopr Grid
        Try
            FMCommon.AddCheckboxColumnToDG(dgAnsprechpartner, "colCHK", "", "Auswahl", 25, DataGridViewAutoSizeColumnsMode.None, False, True, False)
            'Columns aufbauen
            FMCommon.AddTextboxColumnToDG(dgAnsprechpartner, "colAnsprechpartner", "Anprechpartner", "Ansprechperson", 120, 150, DataGridViewAutoSizeColumnsMode.Fill, True, True, "",
                                     DataGridViewContentAlignment.MiddleLeft, Nothing)

            FMCommon.AddTextboxColumnToDG(dgAnsprechpartner, "colAutoID", "Autoid", "autoid", 10, 10, DataGridViewAutoSizeColumnsMode.None, True, False, "",
                                     DataGridViewContentAlignment.MiddleLeft, Nothing)
        Catch ex As Exception
            LogHandler.ShowError(GetType(FFirmaSelectAnsprechpartner), "Fehler beim Laden der Struktur " & ex.Message, ex)
        End Try

    End Sub
    Private Sub LoadDaten()
        Try
            m_dt = FMFirmen.GetAnsprechpartnerByFirmenID(m_ds, m_FirmaID)
            dgAnsprechpartner.DataSource = m_dt
        Catch ex As Exception
            LogHandler.ShowError(GetType(FFirmaSelectAnsprechpartner), "Fehler beim Laden der Daten " & ex.Message, ex)
        End Try
    End Sub
    Private Sub Speichern()
        Try
            ' Reset so that a second save does not append to an earlier result.
            p_AnsprechpartnerIDs = ""
            For Each row As DataGridViewRow In dgAnsprechpartner.Rows
                If row.Cells("colChk").Value = True Then
                    Dim drv As DataRowView = row.DataBoundItem
                    ' For example, ticked rows with IDs 5 and 12 give "5;12;".
                    p_AnsprechpartnerIDs += drv.Item("ansprechpersonid").ToString.TrimEnd(" ") & ";"
                End If
            Next
            ' The form closes only when the loop succeeds, so on an error it stays open for
            ' another attempt.
            Me.Close()


        Catch ex As Exception
            LogHandler.ShowError(GetType(FFirmaSelectAnsprechpartner), "Fehler beim Speichern " & ex.Message, ex)
        End Try
    End Sub
    Private Sub cmdClose_Click(sender As Object, e As EventArgs) Handles cmdClose.Click
        Me.Close()
    End Sub

    Private Sub cmdSave_Click(sender As Object, e As EventArgs) Handles cmdSave.Click
        Speichern()
    End Sub

    Private Sub cmdAbschliessen_Click(sender As Object, e As EventArgs) Handles cmdAbschliessen.Click

    End Sub

    Private Sub dgAnsprechpartner_CellClick(sender As Object, e As DataGridViewCellEventArgs) Handles dgAnsprechpartner.CellClick
        ' Any cell click enables saving, whether or not a checkbox changed.
        cmdSave.Enabled = True
    End Sub

End Class
