' Manages the external-person side of a person picker form. It creates external persons through an
' entry panel; cancelling that panel deletes a record tagged as new. Department, designation and
' person-type combos and text-box autocomplete lists are filled from the person and type tables.
' Filtered names load into a combo, and chosen entries move into a list whose PNRs are tracked in
' the semicolon-separated m_PNRs string. Person types can be edited in a grid. Each database step
' opens m_dataSource's connection and closes it again, and m_FormInitialState decides whether
' finishing the panel closes the dialog or returns to the external list.
Imports TORTERIO.Interfaces
Imports TORTERIO.Model
Imports System.Data.Common
Imports TORTERIO.Persistence

Namespace Forms
Partial Public Class FIPASelect
    Inherits System.Windows.Forms.Form
    Implements BLL.Persons.IPersonSelector

    ''' <summary>
    ''' The three check boxes are hidden while the entry panel is open; confirming or cancelling the
    ''' panel shows them again. Any exception is swallowed, so a failed fill can leave the panel
    ''' unshown without a message.
    ''' </summary>
    Private Sub cmdNewExtPers_Click(sender As System.Object, e As System.EventArgs) Handles cmdNewExtPers.Click
        Try
            chkIPA.Visible = False
            chkExtPers.Visible = False
            chkPersTypen.Visible = False
            ' Autocomplete sources and department combos are only loaded while the flag is false,
            ' so a form that already loaded them skips these queries.
            If Not m_ExternalAddCombosFilled Then
                FillExtNewAutoComplete()
            End If
            ' Preselects the first person type; with an empty type combo this throws and the catch
            ' ends the handler silently.
            cmbPersType.SelectedIndex = 0
            ClearNewExtFields()
            ShowPanelNewExt()
        Catch ex As Exception

        End Try
    End Sub

    Private Sub cmdOKEN_Click(sender As System.Object, e As System.EventArgs) Handles cmdOKEN.Click
        Try
            Dim tFNAM As String = txtFNAMEN.Text.Trim
            Dim tVNAM As String = txtVNAMEN.Text.Trim
            Dim tDSTNRK As String = cmbDSTNRKNewEx.Text.Trim
            Dim tORGBEZ As String = cmbORGBEZNewExt.Text.Trim

            ' All four fields are required after trimming, so whitespace-only input counts as
            ' empty and triggers the message at the end of this branch.
            Dim dataEntryOK As Boolean = tFNAM <> String.Empty AndAlso tVNAM <> String.Empty AndAlso tDSTNRK <> String.Empty AndAlso tORGBEZ <> String.Empty

            If dataEntryOK Then
                Dim tORGBEZNewExt As String = ""
                Dim cmb = cmbORGBEZNewExt

                ' The placeholder text passes the non-empty check above but is stored as an empty
                ' designation.
                If cmb.Text.Trim() = "Bitte wählen..." Then
                Else
                    tORGBEZNewExt = cmbORGBEZNewExt.Text.Trim()
                End If
                m_dataSource.OpenConnection()
                Dim tCmd As DbCommand = m_dataSource.Connection.CreateCommand
                ' The display name is surname, space, first name, then ", " and the text of
                ' txtAKGRKEN only when that box has non-blank text. For example, inputs A, B and X
                ' give "A B, X". Unlike the checks above, it uses the untrimmed texts.
                Dim eName As String = txtFNAMEN.Text + " " + txtVNAMEN.Text & IIf(txtAKGRKEN.Text.Trim.Length > 0, ", " + txtAKGRKEN.Text, "")
                ' All dates go to UpdateFromIPA as day.month.four-digit-year strings.
                Dim tFormat As String = "dd.MM.yyyy"
                ' Type 20 is used when the type combo's selected value is DBNull; otherwise the
                ' combo's ID is taken.
                Dim pType As Integer = 20
                If Not IsDBNull(cmbPersType.SelectedValue) Then
                    pType = cmbPersType.SelectedValue
                End If

                'Veränderungspunkt
                Dim tAusdat As String = IIf(datAusEN.Checked, datAusEN.Value.ToString(tFormat), " ")

                ' The department number goes into two argument positions, and unused positions
                ' receive a single space. The exit date is a single space when its picker is
                ' unchecked.
                UpdateFromIPA(m_dataSource,
                              tCmd,
                              txtPNREN.Text,
                              "0",
                              " ",
                              eName,
                              txtFNAMEN.Text,
                              txtVNAMEN.Text,
                              txtAKGRKEN.Text,
                              txtAKGRLEN.Text,
                              txtATITKEN.Text,
                              txtATITLEN.Text,
                              datGebDat.Value.ToString(tFormat),
                              IIf(optMann.Checked, "M", "W"),
                              " ",
                              " ",
                              " ",
                              " ",
                              cmbDSTNRKNewEx.Text,
                              tORGBEZNewExt,
                              " ",
                              " ",
                              " ",
                              " ",
                              cmbDSTNRKNewEx.Text,
                              " ",
                              " ",
                              " ",
                              " ",
                              0,
                              " ",
                              " ",
                              " ",
                              " ",
                              " ",
                              datEinEN.Value.ToString(tFormat),
                              tAusdat,
                              " ",
                              " ",
                              " ",
                              " ",
                              " ",
                              txtAKGR2KEN.Text,
                              txtAKGR2LEN.Text,
                              txtBTITKEN.Text,
                              txtBTITLEN.Text,
                              txtFTITKEN.Text,
                              txtFTITLEN.Text,
                              pType)

                ' Cleanup runs only on success; on an exception the catch closes the connection.
                tCmd.Dispose()
                tCmd = Nothing
                m_dataSource.CloseConnection()

                ' Clearing the tag stops a later cancel from deleting the record just saved,
                ' because cmdCancelEN only deletes when the tag is "NEW".
                txtPNREN.Tag = String.Empty

                ' In ExternalAdd mode the form was opened only to add a person, so it returns OK
                ' and closes.
                If m_FormInitialState = FormInitialState.ExternalAdd Then
                    DialogResult = System.Windows.Forms.DialogResult.OK
                    Me.Close()
                Else
                    'externen Filter refresh! und AutoCompletes
                    cmdRefreshExFilter_Click(Nothing, Nothing)
                    ' The filtered name list, name sources and department filter are reloaded so
                    ' the new person and any new department appear right away.
                    FillAllNames()
                    FillExtAbtCombo()
                    SetFormContentState()
                    If (m_FormInitialState = FormInitialState.ExternalAdd) Then
                        ShowPanel(panExtPers)
                    Else
                        SetFormInitialState()
                    End If
                    ShowPanel(panExtPers)
                End If
                chkPersTypen.Visible = True
                chkExtPers.Visible = True
                chkIPA.Visible = True
            Else
                ' The message asks for the colour-marked fields, which are the four required
                ' inputs checked above.
                MsgBox("Bitte füllen Sie die farblich markierten Felder aus.", MsgBoxStyle.Information, "")
            End If
        Catch ex As Exception
            If m_dataSource IsNot Nothing Then
                m_dataSource.CloseConnection()
            End If
            MsgBox("Fehler beim Anlegen des externen Mitarbeiters!", MsgBoxStyle.Critical, "")
        End Try
    End Sub

    ''' <summary>
    ''' The delete matches on RTrim(PNR), so a stored number padded with trailing spaces still
    ''' matches the textbox text.
    ''' </summary>
    Private Sub cmdCancelEN_Click(sender As System.Object, e As System.EventArgs) Handles cmdCancelEN.Click
        Try
            If txtPNREN.Tag = "NEW" Then
                'Neu anlegen abbrechen bedeutet den Datensatz, der vorher in zukes angelegt wurde wieder zu löschen
                m_dataSource.OpenConnection()
                Dim tCmd As DbCommand = m_dataSource.Connection.CreateCommand()
                tCmd.CommandText = "DELETE FROM " + TableName + " WHERE RTrim(PNR)=@pnr"
                tCmd.Parameters.Add(m_dataSource.GetNewParameter("pnr", txtPNREN.Text))
                tCmd.ExecuteNonQuery()
                tCmd.Dispose()
                m_dataSource.CloseConnection()
            End If
        Catch ex As Exception
            If m_dataSource IsNot Nothing Then
                m_dataSource.CloseConnection()
            End If
        End Try
        ' This navigation runs after the try block, so the panel is left even when the delete
        ' failed and the error was swallowed.
        If m_FormInitialState = FormInitialState.ExternalAdd Then
            DialogResult = System.Windows.Forms.DialogResult.OK
            Me.Close()
        Else
            SetFormContentState()
            If (m_FormInitialState = FormInitialState.ExternalAdd) Then
                ShowPanel(panExtPers)
            Else
                SetFormInitialState()
            End If
            ShowPanel(panExtPers)
            InitializeControlState()
            chkPersTypen.Visible = True
            chkExtPers.Visible = True
            chkIPA.Visible = True
        End If
    End Sub


    ''' <summary>
    ''' Binds both new-person department combos to distinct values from the person table. It then
    ''' fills each lookup text box's autocomplete list once, and closes the connection on both
    ''' paths.
    ''' </summary>
    Private Sub FillExtNewAutoComplete()
        Try
            Dim tDT As DataTable
            m_dataSource.OpenConnection()

            'Füllen der Controls mit den aktuellen Abteilungen
            tDT = m_dataSource.RunQuery("SELECT DISTINCT RTrim(convert(nvarchar,DSTNRK)) AS DSTNRK FROM " + TableName + " ORDER BY RTrim(convert(nvarchar,DSTNRK))")
            cmbDSTNRKNewEx.ValueMember = "DSTNRK"
            cmbDSTNRKNewEx.DisplayMember = "DSTNRK"
            cmbDSTNRKNewEx.DataSource = tDT


            tDT = m_dataSource.RunQuery("SELECT DISTINCT RTrim(ORGBEZ) AS ORGBEZ FROM " + TableName + " ORDER BY ORGBEZ")
            cmbORGBEZNewExt.ValueMember = "ORGBEZ"
            cmbORGBEZNewExt.DisplayMember = "ORGBEZ"
            cmbORGBEZNewExt.DataSource = tDT

            ' These column names pair with the control names below by index: entry i of one array
            ' feeds entry i of the other. Both arrays must keep the same length and order.
            Dim tColumns() As String =
                        {
                            "AKGRL",
                            "AKGRK",
                            "ATITL",
                            "ATITK",
                            "AKGR2L",
                            "AKGR2K",
                            "BTITL",
                            "BTITK",
                            "FTITL",
                            "FTITK"
                        }

            Dim tControls() As String =
                        {
                            "txtAKGRLEN",
                            "txtAKGRKEN",
                            "txtATITLEN",
                            "txtATITKEN",
                            "txtAKGR2LEN",
                            "txtAKGR2KEN",
                            "txtBTITLEN",
                            "txtBTITKEN",
                            "txtFTITLEN",
                            "txtFTITKEN"
                        }
            Dim tCmd As String

            For i As Integer = 0 To tColumns.Length - 1
                ' The control is looked up by name among tabExtNew's direct children; a name not
                ' found there yields Nothing and the next line throws, which aborts the remaining
                ' boxes.
                Dim tControl As TextBox = DirectCast(tabExtNew.Controls(tControls(i)), TextBox)

                ' Only empty sources are filled, so repeated calls add no duplicates.
                If tControl.AutoCompleteCustomSource.Count = 0 Then
                    ' @source is not a SQL parameter but a text placeholder replaced by the column
                    ' name. For i = 0 the query becomes SELECT DISTINCT RTrim(AKGRL) AS AKGRL FROM
                    ' the table WHERE Len(RTrim(AKGRL) + '') > 0, which skips blank values.
                    tCmd = "SELECT DISTINCT RTrim(@source) AS @source FROM " + TableName + " WHERE Len(RTrim(@source) + '') > 0"
                    tDT = m_dataSource.RunQuery(tCmd.Replace("@source", tColumns(i)))
                    ' Layout is suspended while entries are added one by one, then resumed.
                    tControl.SuspendLayout()
                    For Each r As DataRow In tDT.Rows
                        tControl.AutoCompleteCustomSource.Add(CStr(r(0)))
                    Next
                    tControl.ResumeLayout()
                End If
            Next
            m_dataSource.CloseConnection()
        Catch ex As Exception
            If m_dataSource IsNot Nothing Then
                m_dataSource.CloseConnection()
            End If
        End Try
    End Sub

    ''' <summary>
    ''' Only direct TextBox children of tabExtNew are cleared; combos, date pickers and option
    ''' buttons keep their previous values.
    ''' </summary>
    Private Sub ClearNewExtFields()
        For Each tControl As Control In tabExtNew.Controls
            If TypeOf tControl Is TextBox Then
                tControl.Text = ""
            End If
        Next
    End Sub

    ''' <summary>
    ''' Builds the department filter from persons with PERSTYPE above 10 and a non-blank DSTNRK.
    ''' Errors are swallowed, and the Finally closes the connection a second time after the normal
    ''' close.
    ''' </summary>
    Private Sub FillExtAbtCombo()
        Try
            m_dataSource.OpenConnection()
            Dim tDT As DataTable
            tDT = m_dataSource.RunQuery("SELECT DISTINCT RTrim(convert(nvarchar,ORGBEZ)) AS ORGBEZ, RTrim(convert(nvarchar,DSTNRK)) AS DSTNRK FROM " + TableName + " WHERE Len(RTrim(convert(nvarchar,DSTNRK)))>0 AND PERSTYPE > 10 ORDER BY RTrim(convert(nvarchar,DSTNRK))")
            If Not tDT Is Nothing Then
                ' The computed display column joins number and bracketed designation, for example
                ' DSTNRK 4711 and ORGBEZ Einkauf give "4711 (Einkauf)".
                tDT.Columns.Add("ORBBEZ_DSTNRK", GetType(String), "DSTNRK + ' ' + IIF(Len(ORGBEZ)>0,'(' + Trim(ORGBEZ) + ')','')")
                ' STATE stays empty for real department rows; only the two sentinel rows get "-1"
                ' and "-2". FillComboWithNamesExt therefore treats any other value as a concrete
                ' department.
                tDT.Columns.Add("STATE", GetType(String))

                Dim row As DataRow = tDT.NewRow
                row("STATE") = "-2"
                row("DSTNRK") = "(keine)"
                ' Both sentinels are inserted at index 0, so "(Alle)", inserted last, ends up
                ' first and "(keine)" second.
                tDT.Rows.InsertAt(row, 0)

                row = tDT.NewRow
                row("STATE") = "-1"
                row("DSTNRK") = "(Alle)"
                tDT.Rows.InsertAt(row, 0)

                cmbAbtExFilter.ValueMember = "STATE"
                cmbAbtExFilter.DisplayMember = "ORBBEZ_DSTNRK"
                cmbAbtExFilter.DataSource = tDT

            End If
            m_dataSource.CloseConnection()
        Catch ex As Exception

        Finally
            If m_dataSource IsNot Nothing Then
                m_dataSource.CloseConnection()
            End If
        End Try
    End Sub

    Private Sub FillComboWithNamesExt(ByVal tCmd As DbCommand, ByVal tAdapt As IDbDataAdapter)
        Dim dsPersons As New DataSet()

        Try
            ' Continues when the department filter is off or any department entry is selected;
            ' otherwise the user is asked to pick one first.
            If cmbAbtExFilter.SelectedValue IsNot Nothing OrElse chkFilterEx.Checked = False Then
                ' IDENTT is the display text: trimmed IDENT, plus the department number in
                ' brackets when it is non-blank, for example "X (4711)".
                tCmd.CommandText = "SELECT DISTINCT rTrim(IDENT) + CASE WHEN Len(RTrim(convert(nvarchar,DSTNRK)))=0 THEN '' ELSE  ' (' + rTrim(convert(nvarchar,DSTNRK)) + ')' END as IDENTT,IDENT,PNR,VNAM,FNAM,convert(nvarchar,DSTNRK) as DSTNRK FROM " + TableName + " WHERE VNAM like @vnam AND FNAM like @fnam @filterabt AND PERSTYPE@perstype ORDER BY IDENT"
                ' STATE "-1" removes the department condition, and "-2" keeps persons whose
                ' department number or designation is blank or NULL. A real department row has an
                ' empty STATE, so it falls to the LIKE match on both of its values.
                If chkFilterEx.Checked = False OrElse cmbAbtExFilter.SelectedValue.ToString = "-1" Then
                    tCmd.CommandText = tCmd.CommandText.Replace("@filterabt", " ")
                ElseIf cmbAbtExFilter.SelectedValue.ToString = "-2" Then
                    tCmd.CommandText = tCmd.CommandText.Replace("@filterabt", " AND ((Len(RTrim(convert(nvarchar,DSTNRK)) + '')=0 OR DSTNRK is NULL) OR ((Len(RTrim(ORGBEZ) + '')=0 OR ORGBEZ is NULL)))")
                Else
                    tCmd.CommandText = tCmd.CommandText.Replace("@filterabt", " AND (RTrim(convert(nvarchar,DSTNRK)) like @dstnrk AND RTrim(ORGBEZ) like @orgbez)")
                End If
                Dim usePersTypeParameter As Boolean = False
                ' The "(Alle)" entry of the type filter has ID -1 and widens the query to every
                ' type above 10; any other ID is matched exactly through @ptype.
                If CDbl(cmbFilterExtPersTyp.SelectedValue.ToString) = -1 Then
                    tCmd.CommandText = tCmd.CommandText.Replace("@perstype", " > 10 ")
                Else
                    tCmd.CommandText = tCmd.CommandText.Replace("@perstype", " = @ptype")
                    usePersTypeParameter = True
                End If

                ' Users type * as a wildcard, which becomes SQL's %, so "Mü*" becomes the pattern
                ' "Mü%".
                tCmd.Parameters.Add(m_dataSource.GetNewParameter("vnam", txtVNAMExtFilter.Text.Replace("*", "%")))
                tCmd.Parameters.Add(m_dataSource.GetNewParameter("fnam", tvtFNAMExFilter.Text.Replace("*", "%")))

                ' Both department parameters are added in every case, even when the @filterabt
                ' clause that uses them was removed. With the filter off they are plain "%"
                ' wildcards.
                If chkFilterEx.Checked = False Then
                    tCmd.Parameters.Add(m_dataSource.GetNewParameter("dstnrk", "%"))
                    tCmd.Parameters.Add(m_dataSource.GetNewParameter("orgbez", "%"))
                Else
                    Dim tRow As DataRow = CType(cmbAbtExFilter.SelectedItem, DataRowView).Row
                    tCmd.Parameters.Add(m_dataSource.GetNewParameter("dstnrk", tRow("DSTNRK")))
                    ' The lower-case "orgbez" still finds the ORGBEZ column because DataRow column
                    ' lookup ignores case.
                    tCmd.Parameters.Add(m_dataSource.GetNewParameter("orgbez", tRow("orgbez")))
                End If
                If usePersTypeParameter Then
                    tCmd.Parameters.Add(m_dataSource.GetNewParameter("ptype", cmbFilterExtPersTyp.SelectedValue))
                End If
                tAdapt.SelectCommand = tCmd
                tAdapt.Fill(dsPersons)
                ' Only the first table of the filled DataSet is shown; if Fill produced no table,
                ' the combo keeps its previous list.
                If dsPersons.Tables.Count > 0 Then
                    cmbNamesExt.DataSource = dsPersons.Tables(0)
                    cmbNamesExt.DisplayMember = "IDENTT"
                End If
            Else
                MsgBox("Bitte zuerst eine Abteilung wählen!", MsgBoxStyle.Information, "Filtern...")
            End If
        Catch ex As Exception
            MsgBox("Fehler beim Filtern und Laden der Daten!" + vbCrLf + ex.Message, MsgBoxStyle.Critical, "Laden...")
        End Try
    End Sub

    ''' <summary>
    ''' Loads types with IDs from 11 to 9999 into the new-person combo. A copy of that table gets an
    ''' "(Alle)" row with ID -1 for the filter combo, so the sentinel never appears among the types
    ''' offered for new persons.
    ''' </summary>
    Private Sub FillExtPersTypeCombo()
        Try
            Dim tCmd As String
            Dim tDT As DataTable

            tCmd = "SELECT * FROM " + TypTableName + " WHERE ID > 10  and id < 10000 ORDER BY ID"
            tDT = m_dataSource.RunQuery(tCmd)
            cmbPersType.DisplayMember = "Bezeichnung"
            cmbPersType.ValueMember = "ID"
            cmbPersType.DataSource = tDT

            Dim dtFilter As DataTable = CType(cmbPersType.DataSource, DataTable).Copy

            Dim row As DataRow = dtFilter.NewRow
            row("ID") = -1
            row("Bezeichnung") = "(Alle)"
            dtFilter.Rows.InsertAt(row, 0)
            cmbFilterExtPersTyp.DisplayMember = "Bezeichnung"
            cmbFilterExtPersTyp.ValueMember = "ID"
            cmbFilterExtPersTyp.DataSource = dtFilter


        Catch ex As Exception
            LogHandler.ShowError(GetType(FIPASelect), "Fehler beim Laden der Daten " + vbCrLf + ex.Message, ex)
        End Try
    End Sub


    ''' <summary>
    ''' Opens the connection and creates a command and adapter, then delegates to
    ''' FillComboWithNamesExt. This handler is also called directly with Nothing arguments after a
    ''' person is saved.
    ''' </summary>
    Private Sub cmdRefreshExFilter_Click(sender As Object, e As System.EventArgs) Handles cmdRefreshExFilter.Click
        If m_dataSource IsNot Nothing Then
            m_dataSource.OpenConnection()
            Dim tCon As DbConnection = m_dataSource.Connection

            Dim tCmd As DbCommand = tCon.CreateCommand
            Dim tAdapt As IDbDataAdapter = m_dataSource.GetDataAdapter(tCmd)

            ' Exceptions are ignored here; the connection is still closed below because the close
            ' sits outside the try.
            Try
                FillComboWithNamesExt(tCmd, tAdapt)
                tCmd.Dispose()
                tCmd = Nothing
            Catch ex As Exception

            End Try

            m_dataSource.CloseConnection()
        End If
    End Sub

    ''' <summary>
    ''' Adds the person selected in the filtered combo to the external list and records its PNR in
    ''' m_PNRs.
    ''' </summary>
    Private Sub cmdAddExList_Click(sender As System.Object, e As System.EventArgs) Handles cmdAddExList.Click
        Dim tDRV As DataRowView = CType(cmbNamesExt.SelectedItem, DataRowView)
        Dim tLvi As ListViewItem
        If Not tDRV Is Nothing Then
            ' The limit only applies once m_PNRs holds something. For example, with m_MaxNames 5
            ' and four entries across both lists one more may be added, with five none.
            If m_PNRs = String.Empty OrElse lstNames.Items.Count + lstExtPers.Items.Count < m_MaxNames Then
                If m_PNRs = String.Empty Then
                    ' In Visual Basic a Nothing string equals String.Empty, so this turns a
                    ' Nothing m_PNRs into "" before Contains is called on it.
                    m_PNRs = ""
                End If
                ' Each PNR is stored followed by ";", for example "9000001;9000002;", and a new
                ' one is rejected when its "PNR;" text is already present.
                If m_PNRs.Contains(tDRV("PNR") & ";") Then
                    MsgBox("Name ist bereits vorhanden!", MsgBoxStyle.Information, "Name hinzufügen...")
                Else
                    ' List columns are PNR, trimmed IDENT and department number; cmdRemoveListEx
                    ' relies on the PNR being the item text.
                    tLvi = lstExtPers.Items.Add(tDRV("PNR"))
                    tLvi.SubItems.Add(tDRV("IDENT").ToString.Trim)
                    tLvi.SubItems.Add(tDRV("DSTNRK"))

                    m_PNRs &= tDRV("PNR") & ";"
                    BuildNamesString()
                End If
            Else
                MsgBox("Es können maximal " + CStr(m_MaxNames) + " Namen angelegt werden!", MsgBoxStyle.Information, "Namen hinzufügen...")
            End If
        Else
            MsgBox("Bitte zuerst Namen Filtern und auswählen!", MsgBoxStyle.Information, "Namen hinzufügen...")
        End If
    End Sub

    ''' <summary>
    ''' Removes only the first selected item, deleting its "PNR;" token from the string read through
    ''' PNRs before rebuilding the names string.
    ''' </summary>
    Private Sub cmdRemoveListEx_Click(sender As System.Object, e As System.EventArgs) Handles cmdRemoveListEx.Click
        If lstExtPers.SelectedItems.Count > 0 Then
            m_PNRs = PNRs.Replace(lstExtPers.SelectedItems(0).Text + ";", "")

            lstExtPers.Items.Remove(lstExtPers.SelectedItems(0))
            BuildNamesString()
        End If
    End Sub

    ''' <summary>
    ''' Ensures the lookup combos and autocomplete lists are loaded, then opens the edit panel for
    ''' the PNR of the first selected list item.
    ''' </summary>
    Private Sub cmdEditExt_Click(sender As System.Object, e As System.EventArgs) Handles cmdEditExt.Click
        If lstExtPers.SelectedItems.Count > 0 Then
            'Namen laden!
            If Not m_ExternalAddCombosFilled Then
                FillExtNewAutoComplete()
            End If

            ShowPanelEditExt(lstExtPers.SelectedItems(0).Text)
        Else
            MsgBox("Bitte zuerst einen Mitarbeiter auswählen!", MsgBoxStyle.Question, "")
        End If
    End Sub

    Private Sub cmdDeleteExt_Click(sender As System.Object, e As System.EventArgs) Handles cmdDeleteExt.Click
        If lstExtPers.SelectedItems.Count > 0 Then
            If MsgBox("Sind Sie sicher das Sie den Mitarbeiter löschen wollen?", MsgBoxStyle.Question Or MsgBoxStyle.YesNo, "") = MsgBoxResult.Yes Then

            End If
        Else
            MsgBox("Bitte zuerst einen Mitarbeiter auswählen!", MsgBoxStyle.Question, "")
        End If
    End Sub

    ''' <summary>
    ''' Expects a command on an open connection. ExecuteScalar returns the PNR of the first row in
    ''' descending PNR order; appending "" turns a NULL result into an empty string. For example,
    ''' "9000005" yields "9000006", and an empty result yields "9000001".
    ''' </summary>
    Public Shared Function GetNextFreeExtPNR(ByVal tCmd As DbCommand) As String
        tCmd.CommandText = "SELECT PNR FROM " + TableName + " WHERE PERSTYPE > 10 and PersType < 10000 ORDER BY PNR DESC"
        Dim tPNR As String = CStr(tCmd.ExecuteScalar() & "")
        If tPNR <> String.Empty Then
            tPNR = CStr(Val(tPNR) + 1)
        Else
            tPNR = "9000001"
        End If
        Return tPNR
    End Function

    '********************************************************************** Personentypen Bearbeiten
    Private Sub LoadStrukturTypen()
        ' Defines the type grid's columns: an ID column named colID bound to ID and a fill-width
        ' designation column bound to Bezeichnung. A delete column follows; the click handler
        ' finds it by the name colDelete.
        Try
            FMCommon.AddTextboxColumnToDG(dgMitarbeitertypen, "colID", "ID", "ID", 10, 40,
                                          DataGridViewAutoSizeColumnsMode.None, False, True, "",
                                          DataGridViewContentAlignment.MiddleLeft, Nothing)
            FMCommon.AddTextboxColumnToDG(dgMitarbeitertypen, "colTypBezeichnung", "Typ Bezeichnung", "Bezeichnung", 250,
                                          200, DataGridViewAutoSizeColumnsMode.Fill, False, True, "",
                                          DataGridViewContentAlignment.MiddleLeft, Nothing)

            FMCommon.AddDeleteColumnToDG(dgMitarbeitertypen)
        Catch ex As System.Exception
            LogHandler.ShowError(GetType(FIPASelect), "Fehler beim Laden der Struktur " + vbCrLf + ex.Message, ex)
        End Try
    End Sub

    ''' <summary>
    ''' AutoGenerateColumns is off, so only the columns defined by LoadStrukturTypen are shown; that
    ''' method has to run first.
    ''' </summary>
    Private Sub FillExtTypeList()
        Try
            dgMitarbeitertypen.AutoGenerateColumns = False
            Dim tCmd As String = "SELECT * FROM " + TypTableName + " WHERE ID > 10 and id < 10000 ORDER BY ID"
            Dim tDTPerson As DataTable
            tDTPerson = m_dataSource.RunQuery(tCmd)
            dgMitarbeitertypen.DataSource = tDTPerson
            ' Any edit, addition or deletion in the freshly loaded table enables the save and
            ' cancel buttons through PTypeRowChanged.
            AddHandler tDTPerson.RowChanged, AddressOf PTypeRowChanged
            AddHandler tDTPerson.RowDeleted, AddressOf PTypeRowChanged

        Catch ex As Exception
            LogHandler.ShowError(GetType(FIPASelect), "Fehler beim Laden der Daten " + vbCrLf + ex.Message, ex)
        End Try
    End Sub

    Private Sub PTypeRowChanged(ByVal sender As Object,
                                ByVal e As DataRowChangeEventArgs)
        cmdPTypSave.Enabled = True
        cmdPTypCancel.Enabled = True
    End Sub

    Private Sub dgMitarbeitertypen_CellContentClick(sender As Object, e As DataGridViewCellEventArgs) Handles dgMitarbeitertypen.CellContentClick
        Try
            If e.RowIndex >= 0 AndAlso e.ColumnIndex >= 0 Then
                If dgMitarbeitertypen.Columns(e.ColumnIndex).Name = "colDelete" Then
                    'Zeile Löschen
                    If MsgBox("Wollen Sie den Mitarbeitertyp wirklich löschen? ", MsgBoxStyle.Question Or MsgBoxStyle.YesNo) = MsgBoxResult.Yes Then
                        Dim tRow As DataGridViewRow = dgMitarbeitertypen.Rows(e.RowIndex)
                        ' Removing a row from a grid bound to a DataTable marks the underlying
                        ' DataRow as deleted, which raises RowDeleted and enables saving.
                        dgMitarbeitertypen.Rows.Remove(tRow)
                    End If
                End If
            End If
        Catch ex As Exception
            LogHandler.ShowError(GetType(FIPASelect), "Fehler " + vbCrLf + ex.Message, ex)
        End Try
    End Sub

    Private Sub dgMitarbeitertypen_CellValidating(sender As Object, e As DataGridViewCellValidatingEventArgs) Handles dgMitarbeitertypen.CellValidating
        Try
            If e.ColumnIndex >= 0 AndAlso e.RowIndex >= 0 Then
                If dgMitarbeitertypen.Columns(e.ColumnIndex).Name = "colID" Then
                    ' Only numeric IDs greater than 10 and less than 10000 pass; any other value
                    ' keeps focus in the cell because the edit is cancelled.
                    If Not (IsNumeric(e.FormattedValue) AndAlso (e.FormattedValue > 10) AndAlso (e.FormattedValue < 10000)) Then
                        MsgBox("Die ID muss ausgefüllt werden, darf nicht kleiner 10 und nicht größer als 10000 sein!",
                               MsgBoxStyle.Exclamation)
                        e.Cancel = True
                    End If
                End If
            End If
        Catch ex As Exception
            LogHandler.ShowError(GetType(FIPASelect), "Fehler  " + vbCrLf + ex.Message, ex)
        End Try
    End Sub

    ''' <summary>
    ''' RejectChanges undoes all pending edits, additions and deletions since the table was loaded.
    ''' The buttons are disabled afterwards because the rollback raises RowChanged, which would
    ''' enable them again.
    ''' </summary>
    Private Sub cmdPTypCancel_Click(sender As Object, e As System.EventArgs) Handles cmdPTypCancel.Click
        Dim tDT As DataTable = CType(dgMitarbeitertypen.DataSource, DataTable)
        tDT.RejectChanges()

        cmdPTypSave.Enabled = False
        cmdPTypCancel.Enabled = False
    End Sub


End Class
End Namespace
