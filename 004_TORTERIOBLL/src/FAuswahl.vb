' A selection dialog that lists rows in a grid, either from a DataTable passed in or from the
' result of a SQL statement, and hands the chosen value back through its properties. Load first
' builds the grid columns from the column-definition table, then binds the data, and shows the
' filter combo only if filter rows were supplied. Callers must set properties such as
' Mehrfachauswahl, dtFilter1 and RueckgabeNumericOrString before showing the form, because Load
' reads them. In single mode, clicking the image column writes the return-column value and closes
' with OK. In multiple mode, checked rows are joined into a quoted list in AuswahlString.
Imports TORTERIO.XMLStructure

Public Class FAuswahl
    Private m_ds As TORTERIODataSource
    Private m_dt As DataTable
    Private m_dtSpalten As dtSpalten
    Private m_tsql As String
    Private m_AuswahlID As Integer = 0
    ''' <summary>
    ''' AuswahlID stays 0 and AuswahlString stays empty when nothing is chosen, so callers get these
    ''' defaults after a cancel.
    ''' </summary>
    Private m_AuswahlString As String = ""
    Private m_Rueckgabespalte As String
    ''' <summary>
    ''' This starts as an empty table, so the filter combo stays hidden unless the caller assigns a
    ''' table that has rows.
    ''' </summary>
    Private m_dtFilter1 As New DataTable
    ''' <summary>
    ''' This starts empty so that LoadDaten falls back to the SQL statement when the SQL
    ''' constructors are used.
    ''' </summary>
    Private m_dtDaten As New DataTable
    Private m_SelectedEntries As DataTable
    Public Property SelectedEntries As DataTable
        Get
            Return m_SelectedEntries
        End Get
        Set(value As DataTable)
            m_SelectedEntries = value
        End Set
    End Property
    Public Property AuswahlID As Integer
        Get
            Return m_AuswahlID
        End Get
        Set(value As Integer)
            m_AuswahlID = value
        End Set
    End Property
    Public Property AuswahlString As String
        Get
            Return m_AuswahlString
        End Get
        Set(value As String)
            m_AuswahlString = value
        End Set
    End Property
    Public Property dtFilter1 As DataTable
        Get
            Return m_dtFilter1
        End Get
        Set(value As DataTable)
            m_dtFilter1 = value
        End Set
    End Property
    Public Property dtFilter1DisplayMember As String = ""
    Public Property dtFilter1ValueMember As String = ""
    Public Property Filter1Label As String = ""
    ''' <summary>
    ''' Decides whether a single-row pick writes AuswahlID, AuswahlString, or either one depending
    ''' on the cell value.
    ''' </summary>
    Public Property RueckgabeNumericOrString As EnumRueckgabeNumericOrString
    ''' <summary>
    ''' LoadStruktur reads this to add a checkbox column instead of the image column, so it must be
    ''' set before the form loads.
    ''' </summary>
    Public Property Mehrfachauswahl As Boolean = False
    Public Property ShowButtonZuweisungEntfernen As Boolean = False
    Public Sub New(ds As TORTERIODataSource, Formname As String, bmp As Bitmap, TextUeberschrift As String, SQLStatement As String, dt As dtSpalten, Rueckgabespalte As String)
        ' Turns the bitmap into an icon handle and delegates to the icon overload.
        Me.New(ds, Formname, System.Drawing.Icon.FromHandle(bmp.GetHicon()), TextUeberschrift, SQLStatement, dt, Rueckgabespalte)
    End Sub
    ''' <summary>
    ''' The query is only stored here and runs later in LoadDaten.
    ''' </summary>
    Public Sub New(ds As TORTERIODataSource, Formname As String, icon As Icon, TextUeberschrift As String, SQLStatement As String, dt As dtSpalten, Rueckgabespalte As String)
        ' This call is required by the designer.
        InitializeComponent()
        ' Add any initialization after the InitializeComponent() call.
        dgAuswahl.AutoGenerateColumns = False
        Me.Text = Formname
        Me.Icon = icon
        lbUeberschrift.Text = TextUeberschrift
        m_dtSpalten = dt
        m_ds = ds
        m_tsql = SQLStatement
        m_Rueckgabespalte = Rueckgabespalte
    End Sub
    Public Sub New(ds As TORTERIODataSource, Formname As String, bmp As Bitmap, TextUeberschrift As String, dtDaten As DataTable, dt As dtSpalten, Rueckgabespalte As String)
        Me.New(ds, Formname, System.Drawing.Icon.FromHandle(bmp.GetHicon()), TextUeberschrift, dtDaten, dt, Rueckgabespalte)
    End Sub
    ''' <summary>
    ''' In this overload m_tsql stays Nothing, so only the supplied table can be shown.
    ''' </summary>
    Public Sub New(ds As TORTERIODataSource, Formname As String, icon As Icon, TextUeberschrift As String, dtDaten As DataTable, dt As dtSpalten, Rueckgabespalte As String)
        ' This call is required by the designer.
        InitializeComponent()
        ' Add any initialization after the InitializeComponent() call.
        dgAuswahl.AutoGenerateColumns = False
        Me.Text = Formname
        Me.Icon = icon
        lbUeberschrift.Text = TextUeberschrift
        m_dtSpalten = dt
        m_ds = ds
        m_dtDaten = dtDaten
        m_Rueckgabespalte = Rueckgabespalte
    End Sub

    ''' <summary>
    ''' Columns must exist before binding, because AutoGenerateColumns is off and the grid maps data
    ''' only through each column's DataPropertyName.
    ''' </summary>
    Private Sub FAuswahl_Load(sender As Object, e As EventArgs) Handles MyBase.Load
        Try
            LoadStruktur()
            LoadDaten()
            If m_dtFilter1.Rows.Count > 0 Then
                If Filter1Label <> String.Empty Then
                    lbFilter1.Text = Filter1Label
                Else
                    lbFilter1.Text = ""
                End If
                LoadFilter()
            Else
                lbFilter1.Text = ""
                cmbFilter1.Visible = False
            End If
            cmdMehrfachauswahl.Visible = Mehrfachauswahl
            cmdDelZuweisung.Visible = ShowButtonZuweisungEntfernen
        Catch ex As Exception
            LogHandler.ShowError(GetType(FAuswahl), "Fehler beim Laden " + ex.Message, ex)
        End Try
    End Sub
    Private Sub LoadStruktur()
        Try
            ' Each definition row supplies the name, header, bound property, width and an autosize
            ' mode cast from the integer in "auffuellen".
            For Each lrow As DataRow In m_dtSpalten.dtS.Rows
                FMCommon.AddTextboxColumnToDG(Me.dgAuswahl, CStr(lrow("columnname")), CStr(lrow("ueberschrift")), CStr(lrow("DataPropertyName")), 10, CInt(lrow("breite")), CType(CInt(lrow("auffuellen")), DataGridViewAutoSizeColumnsMode), True, True, "", DataGridViewContentAlignment.MiddleLeft, Nothing)
            Next
            If Mehrfachauswahl Then
                FMCommon.AddCheckboxColumnToDG(Me.dgAuswahl, "colChk", "Mehrfach", "CheckCol", 60, DataGridViewAutoSizeColumnsMode.None, False, True, False)
            Else
                FMCommon.AddImageColumnToDG(dgAuswahl, "colAuswahl", My.Resources.Zuweisen, 25, Nothing)
            End If
        Catch ex As Exception
            LogHandler.ShowError(GetType(FAuswahl), "Fehler beim Laden der Struktur " + ex.Message, ex)
        End Try
    End Sub
    Private Sub LoadDaten()
        Try
            ' A supplied table wins only if it has rows; an empty table with no SQL leaves m_dt
            ' Nothing, and the grid stays unbound.
            If m_dtDaten.Rows.Count > 0 Then
                m_dt = m_dtDaten
            Else
                If Not m_tsql Is Nothing Then
                    m_dt = m_ds.RunQuery(m_tsql)
                End If
            End If
            dgAuswahl.DataSource = m_dt
        Catch ex As Exception
            LogHandler.ShowError(GetType(FAuswahl), "Fehler beim Laden der Daten " + ex.Message, ex)
        End Try
    End Sub
    Private Sub LoadFilter()
        Try
            ' The member names are set before DataSource so the combo applies them when it binds.
            cmbFilter1.DisplayMember = dtFilter1DisplayMember
            cmbFilter1.ValueMember = dtFilter1ValueMember
            cmbFilter1.DataSource = dtFilter1
        Catch ex As Exception
            LogHandler.ShowError(GetType(FAuswahl), "Fehler beim Befüllen der Filtercombo " + ex.Message, ex)
        End Try
    End Sub

    Private Sub dgAuswahl_CellContentClick(sender As Object, e As DataGridViewCellEventArgs) Handles dgAuswahl.CellContentClick
        Try
            ' Header cells report negative indexes, so clicks on them are skipped.
            If e.RowIndex >= 0 Then
                If e.ColumnIndex >= 0 Then
                    ' Only the image column reacts, so in multiple mode, where that column is
                    ' absent, cell clicks do nothing.
                    If dgAuswahl.Columns(e.ColumnIndex).Name = "colAuswahl" Then
                        Dim myDWV As DataRowView = DirectCast(dgAuswahl.Rows(e.RowIndex).DataBoundItem, DataRowView)
                        ' With beideTypen, a value of 42 sets AuswahlID to 42, while a non-numeric
                        ' value such as "AB" sets AuswahlString and leaves AuswahlID at 0.
                        If RueckgabeNumericOrString = EnumRueckgabeNumericOrString.beideTypen Then
                            If IsNumeric(myDWV.Item(m_Rueckgabespalte)) Then
                                AuswahlID = CInt(myDWV.Item(m_Rueckgabespalte))
                            Else
                                AuswahlString = CStr(myDWV.Item(m_Rueckgabespalte))
                            End If
                        Else
                            If RueckgabeNumericOrString = EnumRueckgabeNumericOrString.Numerisch Then
                                AuswahlID = CInt(myDWV.Item(m_Rueckgabespalte))
                            ElseIf RueckgabeNumericOrString = EnumRueckgabeNumericOrString.Text Then
                                AuswahlString = CStr(myDWV.Item(m_Rueckgabespalte))
                            End If
                        End If
                        ' The dialog closes with OK even when the enum matches no branch and
                        ' neither property was written.
                        Me.DialogResult = System.Windows.Forms.DialogResult.OK
                        Me.Close()
                    End If
                End If
            End If
        Catch ex As Exception
            LogHandler.ShowError(GetType(FAuswahl), "Fehler" + ex.Message, ex)
        End Try
    End Sub

    Private Sub cmdClose_Click(sender As Object, e As EventArgs) Handles cmdClose.Click
        Me.DialogResult = System.Windows.Forms.DialogResult.Cancel
        Me.Close()
    End Sub

    Private Sub cmbFilter1_SelectedIndexChanged(sender As Object, e As EventArgs) Handles cmbFilter1.SelectedIndexChanged
        ' The filter matches the Bereich column against the combo text, with single quotes
        ' doubled, so Nord'West becomes 'Nord''West'; the same string goes to DataGridFilterBox1.
        If cmbFilter1.SelectedValue <> "-1" Then
            Dim objDataView As DataView = CType(dgAuswahl.DataSource, DataTable).DefaultView
            Dim strFilter As String = ""
            strFilter = "Bereich='" + cmbFilter1.Text.Replace("'", "''") + "' "
            DataGridFilterBox1.ManualFilter = strFilter
            objDataView.RowFilter = strFilter
            DataGridFilterBox1.FilterPrefix = "1 = 1"
        Else
            ' Clearing the row filter shows all rows again.
            Dim objDataView As DataView = CType(dgAuswahl.DataSource, DataTable).DefaultView
            objDataView.RowFilter = ""
            DataGridFilterBox1.ManualFilter = ""
        End If
    End Sub

    Private Sub cmdMehrfachauswahl_Click(sender As Object, e As EventArgs) Handles cmdMehrfachauswahl.Click
        Try
            AuswahlString = ""
            ' For checked rows with values 3 and 7 the result is '3','7' after the trailing comma
            ' is trimmed; if no row is checked the result is an empty string, and the dialog still
            ' returns OK.
            For Each xRow In dgAuswahl.Rows
                If xRow.Cells("colChk").Value = True Then
                    Dim myDWV As DataRowView = xRow.DataBoundItem
                    AuswahlString = AuswahlString + "'" + myDWV(m_Rueckgabespalte).ToString + "',"
                End If
            Next
            AuswahlString = AuswahlString.TrimEnd(","c)
            Me.DialogResult = System.Windows.Forms.DialogResult.OK
            Me.Close()
        Catch ex As Exception
            LogHandler.ShowError(GetType(FAuswahl), "Fehler bei der Mehrfachauswahl " + vbNewLine + ex.Message, ex)
        End Try
    End Sub

    Private Sub cmnuAlle_Click(sender As Object, e As EventArgs) Handles cmnuAlle.Click
        Try
            ' These menu handlers need the colChk column; in single mode it does not exist, and
            ' the error is caught and logged.
            For Each xRow In dgAuswahl.Rows
                xRow.Cells("colChk").Value = True
            Next
        Catch ex As Exception
            LogHandler.ShowError(GetType(FAuswahl), "Fehler beim Selektieren " + vbNewLine + ex.Message, ex)
        End Try
    End Sub

    Private Sub cmnuKeine_Click(sender As Object, e As EventArgs) Handles cmnuKeine.Click
        Try
            For Each xRow In dgAuswahl.Rows
                xRow.Cells("colChk").Value = False
            Next
        Catch ex As Exception
            LogHandler.ShowError(GetType(FAuswahl), "Fehler beim Deselektieren " + vbNewLine + ex.Message, ex)
        End Try
    End Sub

    Private Sub cmdDelZuweisung_Click(sender As Object, e As EventArgs) Handles cmdDelZuweisung.Click
        ' Ignore lets the caller tell removing an assignment apart from OK and Cancel; on a form
        ' shown with ShowDialog, setting DialogResult also closes it.
        Me.DialogResult = System.Windows.Forms.DialogResult.Ignore
    End Sub
End Class
