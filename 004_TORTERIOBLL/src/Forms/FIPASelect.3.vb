' Backs a person-picker dialog where the user filters people by first name, last name, personnel
' number and department, collects chosen personnel numbers, and can edit one external person's
' record. The chosen numbers live in m_PNRs as a semicolon-terminated list such as "123;456;".
' FillAllNames turns that list back into two list views. Adding a name, removing a name, and
' loading a non-empty result each end in BuildNamesString, which rebuilds m_Names from both views.
' FillComboWithNames refuses to filter until the department combo, which FillIPAAbtCombo binds,
' has a selected value. Two shared helpers bind a fixed set of person fields as parameters and run
' an insert or update script stored in the resources.
Imports System.Windows.Forms
Imports TORTERIO.XMLStructure
Imports System.Data.Common
Imports TORTERIO.BLL.Persons


Namespace Forms
Partial Class FIPASelect
    Inherits System.Windows.Forms.Form
    Implements IPersonSelector

#Region "Private Function/Procedure"
    ''' <summary>
    ''' Loads the record whose trimmed PNR matches the trimmed argument and switches the right split
    ''' panel to the external-person editor, filled with that record. If nothing is found, only an
    ''' error box is shown. On an exception it shows the message and clicks the editor's cancel
    ''' button.
    ''' </summary>
    Private Sub ShowPanelEditExt(ByVal PNR As String)
        Try
            ' The connection is closed again right after the fill, before any controls are
            ' touched. The Finally block repeats the close, so the connection is also released
            ' when the query throws.
            m_dataSource.OpenConnection()
            Dim tCmd As DbCommand = m_dataSource.Connection().CreateCommand
            ' Both sides are right-trimmed, so padded stored numbers still match, e.g. a stored
            ' "123   " matches an argument of " 123".
            tCmd.CommandText = $"SELECT * FROM {TableName} WHERE RTrim(PNR)=@pnr"
            tCmd.Parameters.Add(m_dataSource.GetNewParameter("pnr", PNR.Trim))
            Dim tblExt As New DataTable
            m_dataSource.GetDataAdapter(tCmd).Fill(tblExt)
            m_dataSource.CloseConnection()
            ' The person-type combo is filled before the record is read into the form, because
            ' setting SelectedValue further down only selects an entry that is already in the
            ' list.
            FillExtPersTypeCombo()
            If tblExt.Rows.Count > 0 Then
                Dim row As DataRow = tblExt.Rows(0)
                ' All three panels are hidden first, so only the editor panel ends up visible. The
                ' editor is docked into Panel2 only once; the Contains check stops repeated calls
                ' from adding it twice.
                panIPA.Visible = False
                panExtPers.Visible = False
                panNewExtPers.Visible = False
                If Not splMain.Panel2.Controls.Contains(panNewExtPers) Then
                    splMain.Panel2.Controls.Add(panNewExtPers)
                End If
                panNewExtPers.Visible = True
                panNewExtPers.Dock = DockStyle.Fill
                txtPNREN.Text = row("PNR").ToString.Trim
                ' The Tag value "EDIT" marks that the editor holds an existing record, as opposed
                ' to an empty one.
                txtPNREN.Tag = "EDIT"
                txtVNAMEN.Text = row("VNAM").ToString.Trim
                txtFNAMEN.Text = row("FNAM").ToString.Trim
                cmbDSTNRKNewEx.Text = row("DSTNRK").ToString.Trim
                cmbORGBEZNewExt.Text = row("ORGBEZ").ToString.Trim
                txtAKGRLEN.Text = row("AKGRL").ToString.Trim
                txtAKGRKEN.Text = row("AKGRK").ToString.Trim
                txtATITLEN.Text = row("ATITL").ToString.Trim
                txtATITKEN.Text = row("ATITK").ToString.Trim
                ' The stored dates are text, and IPADate2Date converts them to Date values for the
                ' pickers.
                datGebDat.Value = Me.IPADate2Date(row("GEBDAT").ToString)
                datEinEN.Value = Me.IPADate2Date(row("EINDAT").ToString)
                ' A converted exit date of Date.MaxValue is treated as having no exit date. A
                ' DateTimePicker cannot hold Date.MaxValue, because its upper limit lies below it.
                ' So the picker is parked at its own MaxDate and unchecked instead.
                If Me.IPADate2Date(row("AUSDAT").ToString) = Date.MaxValue Then
                    datAusEN.Value = datAusEN.MaxDate
                    datAusEN.Checked = False
                Else
                    datAusEN.Value = Me.IPADate2Date(row("AUSDAT").ToString)
                End If
                txtAKGR2LEN.Text = row("AKGR2L").ToString.Trim
                txtAKGR2KEN.Text = row("AKGR2K").ToString.Trim
                txtBTITLEN.Text = row("BTITL").ToString.Trim
                txtBTITKEN.Text = row("BTITK").ToString.Trim
                txtFTITLEN.Text = row("FTITL").ToString.Trim
                txtFTITKEN.Text = row("FTITK").ToString.Trim
                ' The stored gender is compared exactly, without trimming. "M" checks optMann, "W"
                ' checks optWeib, and any other value leaves both unchecked.
                optMann.Checked = (row("GESCHL").ToString = "M")
                optWeib.Checked = (row("GESCHL").ToString = "W")
                cmbPersType.SelectedValue = row("PERSTYPE")
                ' The list-type checkboxes are hidden while editing, so the user cannot switch
                ' lists with the editor open.
                chkIPA.Visible = False
                chkExtPers.Visible = False
                chkPersTypen.Visible = False
                lblNewExternal.Text = "Externen Mitarbeiter bearbeiten"
            Else
                MsgBox("Fehler beim Bearbeiten des externen Mitarbeiter!", MsgBoxStyle.Critical, "")
            End If
        Catch ex As Exception
            MsgBox("Fehler beim bearbeiten des externen Mitarbeiters!" & vbCrLf & ex.Message, MsgBoxStyle.Critical, "Fehler...")
            ' Clicking cancel through code runs the editor's own cancel handler, so the form
            ' leaves the half-filled editor.
            Me.cmdCancelEN.PerformClick()
        Finally
            If m_dataSource IsNot Nothing Then
                m_dataSource.CloseConnection()
            End If
        End Try
    End Sub
    ''' <summary>
    ''' Rebuilds both list views from the personnel numbers in PNRs. External entries go to
    ''' lstExtPers and all others to lstNames. Any exception is swallowed, leaving the lists cleared
    ''' or only partly filled, with no message shown.
    ''' </summary>
    Private Sub FillAllNames()
        Try
            m_dataSource.OpenConnection()
            lstExtPers.Items.Clear()
            lstNames.Items.Clear()
            Dim tConn As DbConnection = m_dataSource.Connection()
            Dim tCmd As DbCommand = tConn.CreateCommand
            Dim tAdapt As DbDataAdapter = m_dataSource.GetDataAdapter(tCmd)
            ' With an empty PNRs, both lists stay cleared and m_Names is not rebuilt.
            If PNRs <> String.Empty Then
                ' The department columns are converted to nvarchar(500) in the query itself. IDENT
                ' is right-trimmed and returned as IDENTT.
                tCmd.CommandText = "SELECT DISTINCT RTrim(IDENT) as IDENTT,PNR,VNAM,FNAM,convert(nvarchar(500),DSTNRZK) as DSTNRZK,convert(nvarchar(500),DSTNRK) as DSTNRK,perstype" &
                            " FROM " & TableName & " WHERE PNR IN (@pnrs)"
                ' Each number gets its own parameter, and "@pnrs" is replaced by their
                ' comma-joined names. For example, "123;456;" splits into two numbers and the
                ' clause becomes "PNR IN (@pnr0,@pnr1)". Empty pieces from the trailing ";" are
                ' dropped.
                Dim tPNRList As String() = PNRs.Split(New Char() {";"c}, StringSplitOptions.RemoveEmptyEntries)
                Dim tParamNames As New List(Of String)
                For J As Integer = 0 To tPNRList.Length - 1
                    tParamNames.Add("@pnr" & J)
                    tCmd.Parameters.Add(m_dataSource.GetNewParameter("pnr" & J, tPNRList(J)))
                Next J
                tCmd.CommandText = tCmd.CommandText.Replace("@pnrs", String.Join(",", tParamNames))
                Dim tTbl As New DataTable
                tAdapt.Fill(tTbl)
                If tTbl.Rows.Count > 0 Then
                    Dim PNR As String = ""
                    ' A row whose PNR equals the previous row's PNR is skipped. DISTINCT can
                    ' return one row per distinct department value for the same person, and this
                    ' check keeps one list entry for each run of such rows.
                    For Each row As DataRow In tTbl.Rows
                        If row("PNR") <> PNR Then
                            ' A row counts as external when its PNR compares above "9000000" and
                            ' its person type is not 10. External rows show DSTNRK. All other rows
                            ' land in lstNames and show DSTNRZK.
                            If row("PNR") > "9000000" AndAlso row("perstype") <> 10 Then
                                ' Each list item has the same layout in both lists: the item text
                                ' is the PNR, subitem 1 is the identifier, and subitem 2 is the
                                ' department. BuildNamesString reads subitems 1 and 2 by that
                                ' position.
                                Dim lvItem As ListViewItem = lstExtPers.Items.Add(row("PNR"))
                                lvItem.SubItems.Add(row("IDENTT").ToString)
                                lvItem.SubItems.Add(row("DSTNRK").ToString)
                            Else
                                Dim lvItem As ListViewItem = lstNames.Items.Add(row("PNR"))
                                lvItem.SubItems.Add(row("IDENTT").ToString)
                                lvItem.SubItems.Add(row("DSTNRZK").ToString)
                            End If
                            PNR = row("PNR")
                        End If
                    Next
                    Call BuildNamesString()
                End If
            End If
            m_dataSource.CloseConnection()
        Catch ex As Exception
        Finally
            If m_dataSource IsNot Nothing Then
                m_dataSource.CloseConnection()
            End If
        End Try
    End Sub
    ''' <summary>
    ''' Binds the department combo to the distinct department pairs of people with PERSTYPE 10,
    ''' sorted by the short department text. DSTNRZ becomes the value and a trimmed copy of DSTNRZK
    ''' becomes the display. Errors are swallowed, and the combo then keeps its previous binding.
    ''' </summary>
    Private Sub FillIPAAbtCombo()
        Try
            m_dataSource.OpenConnection()
            Dim tTbl As DataTable = m_dataSource.RunQuery($"SELECT DISTINCT convert(nvarchar(500),DSTNRZ) as DSTNRZ,convert(nvarchar(500),DSTNRZK) as DSTNRZK FROM {TableName} WHERE PERSTYPE=10 ORDER BY convert(nvarchar(500),DSTNRZK)")
            If tTbl.Rows.Count > 0 Then
                ' A computed DataColumn trims the short text inside the table, so the combo shows
                ' "ABC" rather than the padded "ABC   ", while DSTNRZ stays the value.
                tTbl.Columns.Add("DSTNRZK_Trim", GetType(String), "Trim(DSTNRZK)")
                cmbAbt.ValueMember = "DSTNRZ"
                cmbAbt.DisplayMember = "DSTNRZK_Trim"
                ' DataSource is only set when rows came back. With an empty result the combo keeps
                ' its earlier state, so the name filter may keep asking the user to choose a
                ' department.
                cmbAbt.DataSource = tTbl
            End If
            m_dataSource.CloseConnection()
        Catch ex As Exception

        Finally
            If m_dataSource IsNot Nothing Then m_dataSource.CloseConnection()
        End Try
    End Sub
    ''' <summary>
    ''' Runs the name search into cmbNames using the command and adapter passed in. Parameters are
    ''' appended to tCmd, so each call needs a fresh command; the refresh handler creates one for
    ''' every click. Failures show a message box and leave cmbNames as it was.
    ''' </summary>
    Private Sub FillComboWithNames(ByVal tCmd As DbCommand, ByVal tAdapt As IDbDataAdapter)
        Dim TDS As New DataSet
        Try
            If cmbAbt.SelectedValue IsNot Nothing Then
                ' IDENTT is the display text, built as "IDENT (DSTNRZK) , PNR: pnr". A missing
                ' department is shown as "**ND**".
                Dim tValue As String = "SELECT DISTINCT rTrim(IDENT) + ' (' + rTrim(convert(nvarchar,isnull(DSTNRZK,'**ND**'))) + ') , PNR: '+ pnr  as IDENTT,IDENT,PNR,VNAM,FNAM,convert(nvarchar,isnull(DSTNRZK,'**ND**')) as DSTNRZK" & vbCrLf
                tValue &= " FROM " & TableName & " WHERE VNAM like @vnam AND FNAM like @fnam AND (dstnrzk is null or RTrim(convert(nvarchar(500),DSTNRZK)) like @dstnrzk) " & vbCrLf
                ' Only people with type 10 or 11000 are returned, and only those with a blank or
                ' null PENSDT. They must also have a blank or null exit date, or, on SQL Server
                ' only, an exit date that dbo.FromX8Date_DDMMYYYY reads as later than now.
                tValue &= "AND (PERSTYPE=10 or PersType=" & 11000 & ") AND (PENSDT IS NULL OR Len(RTrim(PENSDT))=0) AND (AUSDAT IS NULL OR Len(RTrim(AUSDAT))=0"
                ' The bracket opened before "AUSDAT IS NULL" is closed on both branches: on SQL
                ' Server after the extra exit-date test, and on any other data source at once.
                If m_dataSource IsNot Nothing AndAlso TypeOf (m_dataSource) Is TORTERIOSqlServerDS Then
                    tValue &= " or dbo.FromX8Date_DDMMYYYY(ausdat) > getdate())" & vbCrLf
                Else
                    tValue &= ")" & vbCrLf
                End If
                tValue &= "and pnr like @pnr" & vbCrLf
                tValue &= " ORDER BY IDENT" & vbCrLf
                tCmd.CommandText = tValue
                ' A "*" typed by the user becomes the SQL wildcard "%". For example, "Mei*"
                ' searches LIKE 'Mei%'. Text without "*" must match the whole value.
                tCmd.Parameters.Add(m_dataSource.GetNewParameter("vnam", txtVNam.Text.Replace("*", "%")))
                tCmd.Parameters.Add(m_dataSource.GetNewParameter("fnam", txtNNam.Text.Replace("*", "%")))
                tCmd.Parameters.Add(m_dataSource.GetNewParameter("pnr", txtPNR.Text.Replace("*", "%")))
                ' When department filtering is off, "%" matches any department. When it is on, the
                ' trimmed combo text is compared with the right-trimmed DSTNRZK. Rows with a null
                ' department pass either way. IIf returns Object, hence the ToString.
                tCmd.Parameters.Add(m_dataSource.GetNewParameter("dstnrzk", IIf(chkFilterAbt.Checked, cmbAbt.Text, "%").ToString.Replace("*", "%")))
                tAdapt.SelectCommand = tCmd
                tAdapt.Fill(TDS)
                If TDS.Tables.Count > 0 Then
                    ' Only the display member is set, so a selected item is a DataRowView.
                    ' cmdAdd_Click reads PNR, IDENT and DSTNRZK from it.
                    cmbNames.DataSource = TDS.Tables(0)
                    cmbNames.DisplayMember = "IDENTT"
                End If
            Else
                MsgBox("Bitte zuerst eine Abteilung wählen!", MsgBoxStyle.Information, "Filtern...")
            End If
        Catch ex As Exception
            MsgBox("Fehler beim Filtern und Laden der Daten!" & vbCrLf & ex.Message, MsgBoxStyle.Critical, "Laden...")
        End Try
    End Sub
    ''' <summary>
    ''' Rebuilds m_Names from both lists: lstNames entries come first, then lstExtPers entries,
    ''' joined by " , ". Two entries, "A" in department "X " and "B" in "Y", give "A (X) , B (Y)".
    ''' With both lists empty the array has length zero and m_Names becomes "".
    ''' </summary>
    Private Sub BuildNamesString()
        Dim tBuilder As New System.Text.StringBuilder
        Dim Names(lstExtPers.Items.Count + lstNames.Items.Count - 1) As ListViewItem
        lstNames.Items.CopyTo(Names, 0)
        lstExtPers.Items.CopyTo(Names, lstNames.Items.Count)
        For I As Integer = 0 To Names.Length - 1
            Dim tLBItem As ListViewItem = Names(I)
            tBuilder.Append(tLBItem.SubItems(1).Text)
            tBuilder.Append(" (" & tLBItem.SubItems(2).Text.Trim & ")")
            ' The separator is added only between entries, so the text never ends with " , ".
            If I + 1 < Names.Length Then
                tBuilder.Append(" , ")
            End If
        Next I
        m_Names = tBuilder.ToString
    End Sub
#End Region

#Region "Events"

    ''' <summary>
    ''' Opens the connection, hands a new command and its adapter to FillComboWithNames, then closes
    ''' the connection. Exceptions from the fill are swallowed here. Nothing happens without a data
    ''' source.
    ''' </summary>
    Private Sub cmdRefresh_Click(ByVal sender As Object, ByVal e As EventArgs) Handles cmdRefresh.Click
        If (m_dataSource IsNot Nothing) Then
            m_dataSource.OpenConnection()
            Dim tConn As DbConnection = m_dataSource.Connection()
            Dim tCmd As DbCommand = tConn.CreateCommand
            Dim tAdapt As IDbDataAdapter = m_dataSource.GetDataAdapter(tCmd)
            Try
                FillComboWithNames(tCmd, tAdapt)

                tCmd.Dispose()
                tCmd = Nothing
            Catch ex As Exception

            End Try
            m_dataSource.CloseConnection()
        End If

    End Sub

    ''' <summary>
    ''' Adds the name selected in cmbNames to lstNames and to the m_PNRs list, unless it is already
    ''' listed or the limit is reached.
    ''' </summary>
    Private Sub cmdAdd_Click(ByVal sender As Object, ByVal e As EventArgs) Handles cmdAdd.Click
        Dim tDR As DataRowView = CType(cmbNames.SelectedItem, DataRowView)
        If tDR IsNot Nothing Then
            ' The limit counts both lists together. With m_MaxNames 3 and two names listed, a
            ' third may be added; with three listed, the box reports the maximum. An empty m_PNRs
            ' always passes.
            If m_PNRs = String.Empty OrElse lstNames.Items.Count + lstExtPers.Items.Count < m_MaxNames Then
                ' In Visual Basic a Nothing string compares equal to String.Empty, so this turns a
                ' Nothing m_PNRs into "" before the Contains call below.
                If m_PNRs = String.Empty Then
                    m_PNRs = ""
                End If
                ' The duplicate check searches the list text for "PNR;". Each number in m_PNRs is
                ' followed by ";", so the number "456" is found in "123;456;".
                If m_PNRs.Contains(tDR("PNR") & ";") Then
                    MsgBox("Name ist bereits vorhanden!", MsgBoxStyle.Information, "Name hinzufügen...")
                Else
                    ' New names always go to lstNames, with the same three-column layout that
                    ' FillAllNames uses, so BuildNamesString reads them the same way.
                    Dim lvItem As ListViewItem = lstNames.Items.Add(tDR("PNR"))
                    lvItem.SubItems.Add(tDR("IDENT").ToString.Trim)
                    lvItem.SubItems.Add(tDR("DSTNRZK"))
                    m_PNRs &= (tDR("PNR") & ";")
                    Call BuildNamesString()
                End If
            Else
                MsgBox("Es können maximal " & m_MaxNames & " Namen angelegt werden!", MsgBoxStyle.Information, "Namen hinzufügen...")
            End If
        Else
            MsgBox("Bitte zuerst Namen Filtern und auswählen!", MsgBoxStyle.Information, "Namen hinzufügen...")
        End If
    End Sub

    ''' <summary>
    ''' Removes the first selected lstNames entry and its "PNR;" text from the number list. Entries
    ''' in lstExtPers cannot be removed here. With nothing selected, nothing happens.
    ''' </summary>
    Private Sub cmdRemove_Click(ByVal sender As Object, ByVal e As EventArgs) Handles cmdRemove.Click
        If lstNames.SelectedItems.Count > 0 Then
            ' The result of the Replace is stored in m_PNRs. For example, removing "123" from
            ' "123;456;" leaves "456;".
            m_PNRs = PNRs.Replace(lstNames.SelectedItems(0).Text & ";", "")
            lstNames.Items.Remove(lstNames.SelectedItems(0))
            Call BuildNamesString()
        End If
    End Sub

    ''' <summary>
    ''' Both OK buttons close the dialog with DialogResult.OK.
    ''' </summary>
    Private Sub cmdOK_Click(ByVal sender As Object, ByVal e As EventArgs) Handles cmdOK.Click, cmdOkExt.Click
        Me.DialogResult = DialogResult.OK
        Me.Close()
    End Sub

    ''' <summary>
    ''' Both cancel buttons close the dialog with DialogResult.Abort, not Cancel, so callers must
    ''' test for Abort.
    ''' </summary>
    Private Sub cmdCancel_Click(ByVal sender As Object, ByVal e As EventArgs) Handles cmdCancel.Click, cmdCancelExt.Click
        Me.DialogResult = DialogResult.Abort
        Me.Close()
    End Sub

    ''' <summary>
    ''' Appends one parameter per person field to tCmd and runs the insert script sqlFMSInsert from
    ''' the resources. The caller must open the connection. The caller must also pass a command
    ''' without these parameters, since they are appended, not replaced. Errors are not caught here
    ''' and reach the caller. Unset text fields default to a single space; GESCHL defaults to "M",
    ''' BEXAUSM to 0 and PERSTYPE to 20.
    ''' </summary>
    Public Shared Sub InsertIntoIPA(ByVal ds As TORTERIODataSource, ByVal tCmd As DbCommand,
                                    ByVal PNR As String, ByVal DVERNR As String,
                                    Optional ByVal VONDAT As String = " ",
                                    Optional ByVal IDENT As String = " ",
                                    Optional ByVal FNAME As String = " ",
                                    Optional ByVal VNAM As String = " ",
                                    Optional ByVal AKGRK As String = " ",
                                    Optional ByVal AKGRL As String = " ",
                                    Optional ByVal ATITK As String = " ",
                                    Optional ByVal ATITL As String = " ",
                                    Optional ByVal GEBDAT As String = " ",
                                    Optional ByVal GESCHL As String = "M",
                                    Optional ByVal AKTPEN As String = " ",
                                    Optional ByVal BEXALSK As String = " ",
                                    Optional ByVal BEXALSL As String = " ",
                                    Optional ByVal DSTNR As String = " ",
                                    Optional ByVal DSTNRK As String = " ",
                                    Optional ByVal ORGBEZ As String = " ",
                                    Optional ByVal PLZ As String = " ",
                                    Optional ByVal ORT As String = " ",
                                    Optional ByVal STR As String = " ",
                                    Optional ByVal DSTNRZ As String = " ",
                                    Optional ByVal DSTNRZK As String = " ",
                                    Optional ByVal ORGBEZZ As String = " ",
                                    Optional ByVal PLZ2 As String = " ",
                                    Optional ByVal ORT2 As String = " ",
                                    Optional ByVal STR2 As String = " ",
                                    Optional ByVal BEXAUSM As Integer = 0,
                                    Optional ByVal BEXARTK As String = " ",
                                    Optional ByVal DVERWG As String = " ",
                                    Optional ByVal DPOABWE As String = " ",
                                    Optional ByVal ABWVON As String = " ",
                                    Optional ByVal ABWBIS As String = " ",
                                    Optional ByVal EINDAT As String = " ",
                                    Optional ByVal AUSDAT As String = " ",
                                    Optional ByVal PENSDAT As String = " ",
                                    Optional ByVal PKR As String = " ",
                                    Optional ByVal PKRK As String = " ",
                                    Optional ByVal DZWK As String = " ",
                                    Optional ByVal DORT As String = " ",
                                    Optional ByVal AKGR2K As String = " ",
                                    Optional ByVal AKGR2L As String = " ",
                                    Optional ByVal BTITK As String = " ",
                                    Optional ByVal BTITL As String = " ",
                                    Optional ByVal FTITK As String = " ",
                                    Optional ByVal FTITL As String = " ",
                                    Optional ByVal PERSTYPE As Integer = 20
                                    )

        ' The parameter names must match the placeholders in the resource script. Note that FNAME
        ' is bound as "FNAM" and PENSDAT as "PENSDT".
        tCmd.Parameters.Add(ds.GetNewParameter("PNR", PNR))
        tCmd.Parameters.Add(ds.GetNewParameter("DVERNR", DVERNR))
        tCmd.Parameters.Add(ds.GetNewParameter("VONDAT", VONDAT))
        tCmd.Parameters.Add(ds.GetNewParameter("IDENT", IDENT))
        tCmd.Parameters.Add(ds.GetNewParameter("FNAM", FNAME))
        tCmd.Parameters.Add(ds.GetNewParameter("VNAM", VNAM))
        tCmd.Parameters.Add(ds.GetNewParameter("AKGRK", AKGRK))
        tCmd.Parameters.Add(ds.GetNewParameter("AKGRL", AKGRL))
        tCmd.Parameters.Add(ds.GetNewParameter("ATITK", ATITK))
        tCmd.Parameters.Add(ds.GetNewParameter("ATITL", ATITL))
        tCmd.Parameters.Add(ds.GetNewParameter("GEBDAT", GEBDAT))
        tCmd.Parameters.Add(ds.GetNewParameter("GESCHL", GESCHL))
        tCmd.Parameters.Add(ds.GetNewParameter("AKTPEN", AKTPEN))
        tCmd.Parameters.Add(ds.GetNewParameter("BEXALSK", BEXALSK))
        tCmd.Parameters.Add(ds.GetNewParameter("BEXALSL", BEXALSL))
        tCmd.Parameters.Add(ds.GetNewParameter("DSTNR", DSTNR))
        tCmd.Parameters.Add(ds.GetNewParameter("DSTNRK", DSTNRK))
        tCmd.Parameters.Add(ds.GetNewParameter("ORGBEZ", ORGBEZ))
        tCmd.Parameters.Add(ds.GetNewParameter("PLZ", PLZ))
        tCmd.Parameters.Add(ds.GetNewParameter("ORT", ORT))
        tCmd.Parameters.Add(ds.GetNewParameter("STR", STR))
        tCmd.Parameters.Add(ds.GetNewParameter("DSTNRZ", DSTNRZ))
        tCmd.Parameters.Add(ds.GetNewParameter("DSTNRZK", DSTNRZK))
        tCmd.Parameters.Add(ds.GetNewParameter("ORGBEZZ", ORGBEZZ))
        tCmd.Parameters.Add(ds.GetNewParameter("PLZ2", PLZ2))
        tCmd.Parameters.Add(ds.GetNewParameter("ORT2", ORT2))
        tCmd.Parameters.Add(ds.GetNewParameter("STR2", STR2))
        tCmd.Parameters.Add(ds.GetNewParameter("BEXAUSM", BEXAUSM))
        tCmd.Parameters.Add(ds.GetNewParameter("BEXARTK", BEXARTK))
        tCmd.Parameters.Add(ds.GetNewParameter("DVERWG", DVERWG))
        tCmd.Parameters.Add(ds.GetNewParameter("DPOABWE", DPOABWE))
        tCmd.Parameters.Add(ds.GetNewParameter("ABWVON", ABWVON))
        tCmd.Parameters.Add(ds.GetNewParameter("ABWBIS", ABWBIS))
        tCmd.Parameters.Add(ds.GetNewParameter("EINDAT", EINDAT))
        tCmd.Parameters.Add(ds.GetNewParameter("AUSDAT", AUSDAT))
        tCmd.Parameters.Add(ds.GetNewParameter("PENSDT", PENSDAT))
        tCmd.Parameters.Add(ds.GetNewParameter("PKR", PKR))
        tCmd.Parameters.Add(ds.GetNewParameter("PKRK", PKRK))
        tCmd.Parameters.Add(ds.GetNewParameter("DZWK", DZWK))
        tCmd.Parameters.Add(ds.GetNewParameter("DORT", DORT))
        tCmd.Parameters.Add(ds.GetNewParameter("AKGR2K", AKGR2K))
        tCmd.Parameters.Add(ds.GetNewParameter("AKGR2L", AKGR2L))
        tCmd.Parameters.Add(ds.GetNewParameter("BTITK", BTITK))
        tCmd.Parameters.Add(ds.GetNewParameter("BTITL", BTITL))
        tCmd.Parameters.Add(ds.GetNewParameter("FTITK", FTITK))
        tCmd.Parameters.Add(ds.GetNewParameter("FTITL", FTITL))
        tCmd.Parameters.Add(ds.GetNewParameter("PERSTYPE", PERSTYPE))


        ' The SQL text is set only after all parameters are in place, and the command runs against
        ' whatever connection tCmd already carries.
        tCmd.CommandText = My.Resources.BLL.sqlFMSInsert

        tCmd.ExecuteNonQuery()
    End Sub

    ''' <summary>
    ''' Binds the same parameter set as InsertIntoIPA and runs the update script sqlFMSUpdate from
    ''' the resources. Only PNR is required; DVERNR defaults to "0" here, while InsertIntoIPA
    ''' requires it. The same preconditions apply: an open connection and a command without these
    ''' parameters.
    ''' </summary>
    Public Shared Sub UpdateFromIPA(ByVal ds As TORTERIODataSource, ByVal tCmd As DbCommand,
                                    ByVal PNR As String, Optional ByVal DVERNR As String = "0",
                                    Optional ByVal VONDAT As String = " ",
                                    Optional ByVal IDENT As String = " ",
                                    Optional ByVal FNAME As String = " ",
                                    Optional ByVal VNAM As String = " ",
                                    Optional ByVal AKGRK As String = " ",
                                    Optional ByVal AKGRL As String = " ",
                                    Optional ByVal ATITK As String = " ",
                                    Optional ByVal ATITL As String = " ",
                                    Optional ByVal GEBDAT As String = " ",
                                    Optional ByVal GESCHL As String = "M",
                                    Optional ByVal AKTPEN As String = " ",
                                    Optional ByVal BEXALSK As String = " ",
                                    Optional ByVal BEXALSL As String = " ",
                                    Optional ByVal DSTNR As String = " ",
                                    Optional ByVal DSTNRK As String = " ",
                                    Optional ByVal ORGBEZ As String = " ",
                                    Optional ByVal PLZ As String = " ",
                                    Optional ByVal ORT As String = " ",
                                    Optional ByVal STR As String = " ",
                                    Optional ByVal DSTNRZ As String = " ",
                                    Optional ByVal DSTNRZK As String = " ",
                                    Optional ByVal ORGBEZZ As String = " ",
                                    Optional ByVal PLZ2 As String = " ",
                                    Optional ByVal ORT2 As String = " ",
                                    Optional ByVal STR2 As String = " ",
                                    Optional ByVal BEXAUSM As Integer = 0,
                                    Optional ByVal BEXARTK As String = " ",
                                    Optional ByVal DVERWG As String = " ",
                                    Optional ByVal DPOABWE As String = " ",
                                    Optional ByVal ABWVON As String = " ",
                                    Optional ByVal ABWBIS As String = " ",
                                    Optional ByVal EINDAT As String = " ",
                                    Optional ByVal AUSDAT As String = " ",
                                    Optional ByVal PENSDAT As String = " ",
                                    Optional ByVal PKR As String = " ",
                                    Optional ByVal PKRK As String = " ",
                                    Optional ByVal DZWK As String = " ",
                                    Optional ByVal DORT As String = " ",
                                    Optional ByVal AKGR2K As String = " ",
                                    Optional ByVal AKGR2L As String = " ",
                                    Optional ByVal BTITK As String = " ",
                                    Optional ByVal BTITL As String = " ",
                                    Optional ByVal FTITK As String = " ",
                                    Optional ByVal FTITL As String = " ",
                                    Optional ByVal PERSTYPE As Integer = 20
                                    )

        ' The parameter names and their order are identical to InsertIntoIPA, so both resource
        ' scripts use the same placeholder names, including "FNAM" and "PENSDT".
        tCmd.Parameters.Add(ds.GetNewParameter("PNR", PNR))
        tCmd.Parameters.Add(ds.GetNewParameter("DVERNR", DVERNR))
        tCmd.Parameters.Add(ds.GetNewParameter("VONDAT", VONDAT))
        tCmd.Parameters.Add(ds.GetNewParameter("IDENT", IDENT))
        tCmd.Parameters.Add(ds.GetNewParameter("FNAM", FNAME))
        tCmd.Parameters.Add(ds.GetNewParameter("VNAM", VNAM))
        tCmd.Parameters.Add(ds.GetNewParameter("AKGRK", AKGRK))
        tCmd.Parameters.Add(ds.GetNewParameter("AKGRL", AKGRL))
        tCmd.Parameters.Add(ds.GetNewParameter("ATITK", ATITK))
        tCmd.Parameters.Add(ds.GetNewParameter("ATITL", ATITL))
        tCmd.Parameters.Add(ds.GetNewParameter("GEBDAT", GEBDAT))
        tCmd.Parameters.Add(ds.GetNewParameter("GESCHL", GESCHL))
        tCmd.Parameters.Add(ds.GetNewParameter("AKTPEN", AKTPEN))
        tCmd.Parameters.Add(ds.GetNewParameter("BEXALSK", BEXALSK))
        tCmd.Parameters.Add(ds.GetNewParameter("BEXALSL", BEXALSL))
        tCmd.Parameters.Add(ds.GetNewParameter("DSTNR", DSTNR))
        tCmd.Parameters.Add(ds.GetNewParameter("DSTNRK", DSTNRK))
        tCmd.Parameters.Add(ds.GetNewParameter("ORGBEZ", ORGBEZ))
        tCmd.Parameters.Add(ds.GetNewParameter("PLZ", PLZ))
        tCmd.Parameters.Add(ds.GetNewParameter("ORT", ORT))
        tCmd.Parameters.Add(ds.GetNewParameter("STR", STR))
        tCmd.Parameters.Add(ds.GetNewParameter("DSTNRZ", DSTNRZ))
        tCmd.Parameters.Add(ds.GetNewParameter("DSTNRZK", DSTNRZK))
        tCmd.Parameters.Add(ds.GetNewParameter("ORGBEZZ", ORGBEZZ))
        tCmd.Parameters.Add(ds.GetNewParameter("PLZ2", PLZ2))
        tCmd.Parameters.Add(ds.GetNewParameter("ORT2", ORT2))
        tCmd.Parameters.Add(ds.GetNewParameter("STR2", STR2))
        tCmd.Parameters.Add(ds.GetNewParameter("BEXAUSM", BEXAUSM))
        tCmd.Parameters.Add(ds.GetNewParameter("BEXARTK", BEXARTK))
        tCmd.Parameters.Add(ds.GetNewParameter("DVERWG", DVERWG))
        tCmd.Parameters.Add(ds.GetNewParameter("DPOABWE", DPOABWE))
        tCmd.Parameters.Add(ds.GetNewParameter("ABWVON", ABWVON))
        tCmd.Parameters.Add(ds.GetNewParameter("ABWBIS", ABWBIS))
        tCmd.Parameters.Add(ds.GetNewParameter("EINDAT", EINDAT))
        tCmd.Parameters.Add(ds.GetNewParameter("AUSDAT", AUSDAT))
        tCmd.Parameters.Add(ds.GetNewParameter("PENSDT", PENSDAT))
        tCmd.Parameters.Add(ds.GetNewParameter("PKR", PKR))
        tCmd.Parameters.Add(ds.GetNewParameter("PKRK", PKRK))
        tCmd.Parameters.Add(ds.GetNewParameter("DZWK", DZWK))
        tCmd.Parameters.Add(ds.GetNewParameter("DORT", DORT))
        tCmd.Parameters.Add(ds.GetNewParameter("AKGR2K", AKGR2K))
        tCmd.Parameters.Add(ds.GetNewParameter("AKGR2L", AKGR2L))
        tCmd.Parameters.Add(ds.GetNewParameter("BTITK", BTITK))
        tCmd.Parameters.Add(ds.GetNewParameter("BTITL", BTITL))
        tCmd.Parameters.Add(ds.GetNewParameter("FTITK", FTITK))
        tCmd.Parameters.Add(ds.GetNewParameter("FTITL", FTITL))
        tCmd.Parameters.Add(ds.GetNewParameter("PERSTYPE", PERSTYPE))


        tCmd.CommandText = My.Resources.BLL.sqlFMSUpdate

        ' The number of affected rows is stored locally and is not passed back, so a PNR that
        ' matches no row runs without any error.
        Dim IsRowP As Integer = tCmd.ExecuteNonQuery()
    End Sub

#End Region '"Events"

End Class
End Namespace
