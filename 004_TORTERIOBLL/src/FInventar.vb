' Edits one inventory record of a property: it shows the property's name and address, lists the
' record's measures in a grid, and lets the user add, edit and delete measures, save two info
' texts and a person, and finally lock the record. The Load handler reads the property, fills the
' grid and the info boxes, attaches key handlers to the date text boxes, and then applies the
' write permission. m_datatable is the table bound to the grid, and its row states are what the
' save and close logic inspect. Each insert or delete re-queries the grid. m_gesperrt disables
' editing, and report windows opened here are tracked in m_ReportWindows so they can be arranged,
' minimized or restored together.
Imports System.Data.Common
Imports TORTERIO.PlugInLib
Imports TORTERIO.BLL.DRARALIO
Public Class FInventar
    ''' <summary>
    ''' Source of queries, connections and parameters; each write opens the connection, runs one
    ''' command and closes it again.
    ''' </summary>
    Private m_datasource As XMLStructure.TORTERIODataSource
    ''' <summary>
    ''' Used as the id of the t_liegenschaft_inventarisierung row and as the inventarid of its
    ''' measures.
    ''' </summary>
    Private m_InventarID As Integer
    ''' <summary>
    ''' Only the first six characters are used to find the property, so Substring(0, 6) needs at
    ''' least six characters.
    ''' </summary>
    Private m_liegid As String
    ''' <summary>
    ''' User id written into the cruid and chuid columns of every insert and update.
    ''' </summary>
    Private m_uid As Integer
    Private m_uname As String = ""
    ''' <summary>
    ''' Table bound to the grid; grid edits change its row states, which SaveAenderungen and
    ''' cmdClose_Click read.
    ''' </summary>
    Private m_datatable As DataTable
    ''' <summary>
    ''' Format for the two date text boxes: two-digit day, two-digit month and four-digit year
    ''' separated by hyphens.
    ''' </summary>
    Public Const DateTimeFormatStr As String = "dd-MM-yyyy"
    ''' <summary>
    ''' Set by modified grid rows and by keypresses in the text boxes; drives the unsaved-changes
    ''' prompt when closing.
    ''' </summary>
    Private m_SavedAny As Boolean = False
    Private m_AllowWrite As Boolean = False
    ''' <summary>
    ''' Set when abschluss is non-zero on load or after cmdAbschluss_Click; it disables editing
    ''' controls and suppresses the close logic.
    ''' </summary>
    Private m_gesperrt As Boolean = False
    ''' <summary>
    ''' Open report windows keyed by their ID; a closing window is removed unless its Tag is
    ''' "IGNORE".
    ''' </summary>
    Private m_ReportWindows As New Dictionary(Of Guid, FReports)

    Public Sub New(ds As XMLStructure.TORTERIODataSource, ByVal InventarID As Integer, ByVal LiegID As String, ByVal Inventarname As String, ByVal UID As Integer, ByVal UName As String, ByVal AllowWrite As Boolean)
        InitializeComponent()
        m_datasource = ds
        m_InventarID = InventarID
        m_liegid = LiegID
        m_uid = UID
        m_AllowWrite = AllowWrite
        m_uname = UName
        lbUeberschrift.Text = Inventarname
        ' With auto generation off, only the designer's columns, such as colDel and colautoid,
        ' appear when a table is bound.
        dgMassnahmen.AutoGenerateColumns = False
    End Sub

    Private Sub FInventar_Load(sender As Object, e As EventArgs) Handles MyBase.Load
        Try
            'beim laden Formular jede Menge setzen
            Dim tableLieg As DataTable
            ' The address is concatenated in SQL from street, house number, postal code and town;
            ' single quotes in the id prefix are doubled.
            Dim command As String = "select wirtschaftskoerper,strasse + ' ' + hausnr + ', ' + plz + ' ' + ort as adresse from t_liegenschaft where liegid ='" & m_liegid.Substring(0, 6).Replace("'", "''") & "'"
            tableLieg = m_datasource.RunQuery(command)
            ' Rows(0) needs the property to exist; otherwise the exception lands in the catch
            ' below and the remaining setup calls are skipped.
            Dim row As DataRow = tableLieg.Rows(0)
            lbNameLieg.Text = "Name der Liegenschaft: " & row("wirtschaftskoerper").ToString()
            lbLiegAdresse.Text = "Adresse: " & row("adresse").ToString()

            ' Order matters: the grid must be bound before LoadInfo may disable it and before
            ' Berechtigung hides its colDel column.
            LoadDG()
            LoadInfo()
            AddTextboxHandler()
            Berechtigung()
        Catch ex As Exception

        End Try
    End Sub

    Private Sub LoadDG()
        Try
            ' The same table becomes the grid source and m_datatable, so edits in the grid are
            ' visible to the save logic.
            Dim command As String = "select * from t_liegenschaft_inventar_massnahme where inventarid=" & m_InventarID
            Dim datatable As DataTable = m_datasource.RunQuery(command)
            dgMassnahmen.DataSource = datatable
            m_datatable = datatable
        Catch ex As Exception

        End Try
    End Sub

    Private Sub LoadInfo()
        Try
            ' abschluss decides whether the form opens locked.
            Dim command As String = "select Betriebsinfo,SonstigeInfo,Persname,pnr,abschluss from t_liegenschaft_inventarisierung where id = " & m_InventarID
            Dim datatable As DataTable = m_datasource.RunQuery(command)
            Dim row As DataRow = datatable.Rows(0)
            tbBetriebsInfo.Text = row("Betriebsinfo").ToString()
            tbSonstigeInfo.Text = row("SonstigeInfo").ToString()
            tbPersname.Text = row("Persname").ToString()
            ' The person number is kept in the Tag, paired with the shown name, and is saved as
            ' pnr.
            tbPersname.Tag = row("PNR").ToString()
            ' Any non-zero abschluss locks the form; the comparison relies on late binding of the
            ' column value.
            If row("abschluss") <> 0 Then
                m_gesperrt = True
                cmdAdd.Enabled = False
                cmdSave.Enabled = False
                cmdAbschluss.Enabled = False
                dgMassnahmen.Enabled = False
            End If
        Catch ex As Exception
            MsgBox("Fehler beim laden der Beiden Infoboxen", MsgBoxStyle.Critical)
        End Try
    End Sub

    Private Sub Berechtigung()
        ' Independent of the locked state from LoadInfo, so a read-only user on a locked record
        ' gets both sets of restrictions.
        If Not m_AllowWrite Then
            cmdAdd.Enabled = False
            cmdSave.Enabled = False
            tbMassnahme.Enabled = False
            chkinBau.Enabled = False
            dgMassnahmen.ReadOnly = True
            ' Hides the delete button column so rows cannot be removed.
            dgMassnahmen.Columns("colDel").Visible = False
            dtpAbgeschlossen.Enabled = False
            dtpBetrieb.Enabled = False
            cmdClose.Text = "Schließen"
            tbBetriebsInfo.ReadOnly = True
            tbSonstigeInfo.ReadOnly = True
        End If
    End Sub

    Private Sub cmdClose_Click(sender As Object, e As EventArgs) Handles cmdClose.Click
        ' Only rows in state Modified count; added, deleted and unchanged rows do not set
        ' m_SavedAny.
        If m_AllowWrite Then
            'Abfrage
            'Wurden evtl. Änderungen vorgenommen
            For Each row As DataRow In m_datatable.Rows
                Select Case row.RowState
                    Case DataRowState.Modified
                        m_SavedAny = True
                End Select
            Next
            ' Prompt and close happen only while the record is not locked.
            If Not m_gesperrt Then
                If m_SavedAny = True Then
                    ' Answering No still closes the form without writing anything.
                    If MsgBox("Änderungen wurden noch nicht gespeichert. Wollen Sie die Änderungen speichern?", MsgBoxStyle.Question + MsgBoxStyle.Critical + MsgBoxStyle.YesNo) = MsgBoxResult.Yes Then
                        SaveAenderungen()
                    End If
                    Me.Close()
                Else
                    Me.Close()
                End If
            End If
        End If
    End Sub

    ''' <summary>
    ''' Saves and closes without asking.
    ''' </summary>
    Private Sub cmdSave_Click(sender As Object, e As EventArgs) Handles cmdSave.Click
        SaveAenderungen()
        Me.Close()
    End Sub

    Private Sub cmdAdd_Click(sender As Object, e As EventArgs) Handles cmdAdd.Click
        SaveMassnahme()
    End Sub

    ''' <summary>
    ''' Writes back each modified grid row and then always updates the header info, even when no row
    ''' changed.
    ''' </summary>
    Private Sub SaveAenderungen()
        Try
            'DG durchlaufen und speichern
            For Each row As DataRow In m_datatable.Rows
                Select Case row.RowState
                    Case DataRowState.Modified
                        ' A modified row with an empty name is skipped with a message; the other
                        ' rows and the header are still saved.
                        If row("name").ToString() = String.Empty Then
                            MsgBox("Maßnahme muß ausgefüllt werden.", MsgBoxStyle.Exclamation)
                        Else
                            m_datasource.OpenConnection()
                            Dim command As DbCommand = m_datasource.Connection.CreateCommand
                            Dim iBau As Integer
                            ' Converts the boolean inbau cell to 1 or 0 for the SQL text.
                            If row("inbau") = True Then
                                iBau = 1
                            Else
                                iBau = 0
                            End If
                            Dim strcommand As String = "update t_liegenschaft_inventar_massnahme set name=@name2,inbau=" & iBau & ", inbetrieb =@dtbetrieb2 "
                            ' Row id and user id are concatenated into the SQL; name and both
                            ' dates are passed as parameters.
                            strcommand = strcommand & ",abgeschlossen=@abgeschlossen2, chuid=" & m_uid & ",chdat=getdate() where id=" & row("id")
                            command.CommandText = strcommand
                            command.Parameters.Add(m_datasource.GetNewParameter("name2", row("name").ToString()))
                            Dim param As DbParameter
                            ' A DBNull cell gives an empty string and is sent as NULL; DbType is
                            ' set to DateTime so the null parameter is typed.
                            If row("inbetrieb").ToString() = String.Empty Then
                                param = m_datasource.GetNewParameter("dtbetrieb2", DBNull.Value)
                            Else
                                param = m_datasource.GetNewParameter("dtbetrieb2", row("inbetrieb"))
                            End If
                            param.DbType = DbType.DateTime
                            command.Parameters.Add(param)
                            If row("abgeschlossen").ToString() = String.Empty Then
                                param = m_datasource.GetNewParameter("abgeschlossen2", DBNull.Value)
                            Else
                                param = m_datasource.GetNewParameter("abgeschlossen2", row("abgeschlossen"))
                            End If
                            param.DbType = DbType.DateTime
                            command.Parameters.Add(param)
                            command.ExecuteNonQuery()
                            command.Dispose()
                            m_datasource.CloseConnection()
                        End If
                End Select
            Next
            'infos speichern
            Dim strCommand1 As String = "update t_liegenschaft_inventarisierung set betriebsinfo=@betriebsinfo,sonstigeInfo=@sonstigeinfo,chuid=" & m_uid & ",chdat=getdate(),persname=@persname, pnr=@pnr where id=" & m_InventarID
            ' The header update saves both info texts and the person name and number from the text
            ' box and its Tag.
            m_datasource.OpenConnection()
            Dim cmd As DbCommand = m_datasource.Connection.CreateCommand()
            cmd.CommandText = strCommand1
            cmd.Parameters.Add(m_datasource.GetNewParameter("betriebsinfo", tbBetriebsInfo.Text))
            cmd.Parameters.Add(m_datasource.GetNewParameter("sonstigeinfo", tbSonstigeInfo.Text))
            cmd.Parameters.Add(m_datasource.GetNewParameter("persname", tbPersname.Text))
            ' Convert.ToString turns a Tag of Nothing into an empty string.
            cmd.Parameters.Add(m_datasource.GetNewParameter("pnr", Convert.ToString(tbPersname.Tag)))
            cmd.ExecuteNonQuery()
            cmd.Dispose()
            m_datasource.CloseConnection()

        Catch ex As Exception
            ' One generic message for any failure; rows already updated before the failure stay
            ' written.
            MsgBox("Fehler beim Update", MsgBoxStyle.Critical)
        End Try
    End Sub

    Private Sub dgMassnahmen_CellContentClick(sender As Object, e As DataGridViewCellEventArgs) Handles dgMassnahmen.CellContentClick
        Try
            ' Clicks on header cells report index -1 and are ignored.
            If e.RowIndex < 0 OrElse e.ColumnIndex < 0 Then
                Exit Sub
            End If
            Dim row As DataGridViewRow = dgMassnahmen.Rows(e.RowIndex)
            Dim col As String = dgMassnahmen.Columns(e.ColumnIndex).Name
            ' Only the delete column acts; the record id is read from the colautoid cell and the
            ' grid is reloaded after deleting.
            If col = colDel.Name Then
                If MsgBox("Wollen Sie den Eintrag wirklich löschen?", MsgBoxStyle.Question + MsgBoxStyle.YesNo) = MsgBoxResult.Yes Then
                    'Löschen
                    DeleteEintrag(row.Cells(colautoid.Name).Value)
                    'Laden
                    LoadDG()
                End If
            End If
        Catch ex As Exception
            MsgBox(ex.Message)
        End Try
    End Sub
    ''' <summary>
    ''' Deletes by id directly in the database, not through the bound table; the Finally block calls
    ''' CloseConnection again after success as well.
    ''' </summary>
    Private Sub DeleteEintrag(ByVal id As Integer)
        Try
            m_datasource.OpenConnection()
            Dim command As DbCommand = m_datasource.Connection.CreateCommand
            Dim strCommand As String = "delete from t_liegenschaft_inventar_massnahme where id=" & id
            command.CommandText = strCommand
            command.ExecuteNonQuery()
            command.Dispose()
            m_datasource.CloseConnection()
        Catch ex As Exception
            MsgBox("Fehler beim löschen.", MsgBoxStyle.Critical)
        Finally
            If Not m_datasource Is Nothing Then
                m_datasource.CloseConnection()
            End If
        End Try
    End Sub

    ''' <summary>
    ''' Checks that a name is entered, rejects a name already used in this inventory, inserts the
    ''' new measure and reloads the grid.
    ''' </summary>
    Private Sub SaveMassnahme()
        Try
            'prüfen Maßnahme ausgefüllt
            If tbMassnahme.Text = String.Empty Then
                MsgBox("Maßnahme muß ausgefüllt werden.", MsgBoxStyle.Exclamation)
                Exit Sub
            End If
            Dim datatable As DataTable
            ' Exact-name match within this inventory; quotes in the entered text are doubled.
            Dim strSelect As String = "select name from t_liegenschaft_inventar_massnahme where name='" & tbMassnahme.Text.Replace("'", "''") & "' and inventarID=" & m_InventarID
            datatable = m_datasource.RunQuery(strSelect)
            If datatable.Rows.Count > 0 Then
                'datensatz existiert schon
                MsgBox("Maßnahme bereits vorhanden. Bitte wählen Sie einen Anderen Namen aus.", MsgBoxStyle.Exclamation)
                Exit Sub
            End If

            m_datasource.OpenConnection()
            Dim command As DbCommand = m_datasource.Connection.CreateCommand
            Dim iBau As Integer
            If chkinBau.Checked Then
                iBau = 1
            Else
                iBau = 0
            End If
            Dim strInsert As String = "insert into t_liegenschaft_inventar_massnahme(inventarid,name,inbau,inbetrieb,abgeschlossen,cruid,crdat,chuid,chdat) "
            ' Creator and changer are set to the same user and time on insert.
            strInsert = strInsert & " values(" & m_InventarID & ",@name4," & iBau & ",@dtbetrieb4,@abgeschlossen4," & m_uid & ",Getdate()," & m_uid & ",GetDate())"
            command.CommandText = strInsert
            command.Parameters.Add(m_datasource.GetNewParameter("name4", tbMassnahme.Text))
            Dim param As DbParameter
            ' A date picker always holds a value, so the text box decides: an empty text box
            ' stores NULL, otherwise the picker's value is used.
            If tbBetrieb.Text = String.Empty Then
                param = m_datasource.GetNewParameter("dtbetrieb4", DBNull.Value)
            Else
                param = m_datasource.GetNewParameter("dtbetrieb4", dtpBetrieb.Value)
            End If
            param.DbType = DbType.DateTime
            command.Parameters.Add(param)
            If tbAbgeschlossen.Text = String.Empty Then
                param = m_datasource.GetNewParameter("abgeschlossen4", DBNull.Value)
            Else
                param = m_datasource.GetNewParameter("abgeschlossen4", dtpAbgeschlossen.Value)
            End If
            param.DbType = DbType.DateTime
            command.Parameters.Add(param)

            command.ExecuteNonQuery()
            command.Dispose()
            m_datasource.CloseConnection()
            ' LoadDG binds a fresh table, so the new row appears and all row states start
            ' unchanged.
            LoadDG()

        Catch ex As Exception
            MsgBox("Fehlermeldung:" & ex.Message)
        End Try
    End Sub

    Private Sub dtpBetrieb_ValueChanged(sender As Object, e As EventArgs) Handles dtpBetrieb.ValueChanged
        ' Copies the picked date into the text box, whose emptiness is what SaveMassnahme checks.
        tbBetrieb.Text = dtpBetrieb.Value.ToString(DateTimeFormatStr)
    End Sub

    Private Sub dtpAbgeschlossen_ValueChanged(sender As Object, e As EventArgs) Handles dtpAbgeschlossen.ValueChanged
        tbAbgeschlossen.Text = dtpAbgeschlossen.Value.ToString(DateTimeFormatStr)
    End Sub

    Private Sub AddTextboxHandler()
        ' Attached once from the Load handler; both date text boxes share one handler.
        AddHandler tbBetrieb.KeyDown, AddressOf DateTextBoxesKeyDown
        AddHandler tbAbgeschlossen.KeyDown, AddressOf DateTextBoxesKeyDown
    End Sub

    Private Sub DateTextBoxesKeyDown(ByVal sender As Object, ByVal e As System.Windows.Forms.KeyEventArgs)
        ' KeyData must equal the key exactly, so Delete or Backspace with a modifier held does not
        ' clear the box.
        If e.KeyData = Keys.Delete OrElse e.KeyData = Keys.Back Then
            Try
                DirectCast(sender, TextBox).Text = String.Empty
            Catch ex As Exception

            End Try
        End If

    End Sub

    ''' <summary>
    ''' Any keypress counts as a change, even one that leaves the text the same.
    ''' </summary>
    Private Sub tbBetriebsInfo_TextChanged(sender As Object, e As KeyPressEventArgs) Handles tbBetriebsInfo.KeyPress
        m_SavedAny = True
    End Sub

    Private Sub tbSonstigeInfo_TextChanged(sender As Object, e As KeyPressEventArgs) Handles tbSonstigeInfo.KeyPress
        m_SavedAny = True
    End Sub

    Private Sub cmdReport_Click(sender As Object, e As EventArgs) Handles cmdReport.Click
        Dim path As String = PlugInManager.ReportsPath
        ' The report window gets the data source's connection and the user name; the inventory id
        ' is passed as @inventarids.
        Dim reportwindow As New FReports(path, "LIEG", New String() {"000000-000"}, m_datasource.Connection, "", m_uname, ReportWindowStyle.Buttons, EnumReportAusgabe.Normal)
        reportwindow.Filter = FReports.FilterScope.User
        reportwindow.SQLParameters.Add("@inventarids", CStr(m_InventarID))

        AddHandler reportwindow.FormClosing, AddressOf ReportFormClosing
        AddHandler reportwindow.ArrangeReportWindows, AddressOf ArrangeReportWindows
        AddHandler reportwindow.MinimizeReportWindows, AddressOf MinimizeWindows
        AddHandler reportwindow.RestoreReportWindows, AddressOf RestoreWindows

        ' Registered before it is shown so that arranging, minimizing and restoring include it.
        m_ReportWindows.Add(reportwindow.ID, reportwindow)
        reportwindow.StartPosition = FormStartPosition.CenterScreen
        reportwindow.Show()
    End Sub
    Private Sub ReportFormClosing(sender As Object, e As FormClosingEventArgs)
        Try
            Dim frm As FReports = DirectCast(sender, FReports)
            Dim id As Guid = frm.ID
            ' A window whose Tag is "IGNORE" stays registered.
            If (m_ReportWindows.ContainsKey(id)) AndAlso frm.Tag <> "IGNORE" Then
                m_ReportWindows.Remove(id)
            End If
        Catch ex As Exception

        End Try
    End Sub
    Private Sub ArrangeReportWindows(sender As Object, e As EventArgs)
        Dim senderFrm As FReports = DirectCast(sender, FReports)
        Dim scr As Screen = Screen.FromHandle(senderFrm.Handle)
        ' Splits the working area evenly: a width of 1920 with 3 windows gives 640 each, at x = 0,
        ' 640 and 1280; the division result is converted back to Integer.
        Dim winWidth As Integer = scr.WorkingArea.Width / m_ReportWindows.Count
        Dim i As Integer = 0
        For Each frm As FReports In m_ReportWindows.Values
            frm.WindowState = FormWindowState.Normal
            frm.Location = New Point(winWidth * i, 0)
            frm.Size = New Size(winWidth, scr.WorkingArea.Height)
            i += 1
        Next
    End Sub
    ''' <summary>
    ''' Minimizes every registered report window, whichever one raised the event.
    ''' </summary>
    Private Sub MinimizeWindows(sender As Object, e As EventArgs)
        For Each frm As FReports In m_ReportWindows.Values
            frm.WindowState = FormWindowState.Minimized
        Next
    End Sub
    ''' <summary>
    ''' Restores every registered report window to normal size.
    ''' </summary>
    Private Sub RestoreWindows(sender As Object, e As EventArgs)
        For Each frm As FReports In m_ReportWindows.Values
            frm.WindowState = FormWindowState.Normal
        Next
    End Sub

    Private Sub cmdPersonAuswahl(sender As Object, e As EventArgs) Handles cmdPersAuswahl.Click

        ' The current person numbers in the Tag are handed over as the starting selection.
        Dim selectForm As New Forms.FIPASelect(CStr(tbPersname.Tag), 1, m_datasource, Forms.FIPASelect.FormContent.IPA_External, Forms.FIPASelect.FormInitialState.IPA, Forms.FIPASelect.ExternalActions.SelectAddRemove)

        If selectForm.ShowDialog(Me) = Windows.Forms.DialogResult.OK Then
            ' Tag and Text are replaced together so the number and name stay paired.
            tbPersname.Tag = selectForm.PNRs
            tbPersname.Text = selectForm.Names
        End If

    End Sub


    Private Sub tbPersname_KeyDown(sender As Object, e As KeyEventArgs) Handles tbPersname.KeyDown

    End Sub

    ''' <summary>
    ''' After confirmation, saves pending edits, sets abschluss to 1 and locks the same controls as
    ''' LoadInfo does.
    ''' </summary>
    Private Sub cmdAbschluss_Click(sender As Object, e As EventArgs) Handles cmdAbschluss.Click
        Try
            If MsgBox("Sind Sie sicher das Sie den Bericht endgültig abschließen wollen?", MsgBoxStyle.YesNo) = MsgBoxResult.Yes Then
                'Änderungen speichern
                SaveAenderungen()

                'Abschließen
                m_datasource.OpenConnection()
                Dim command As DbCommand = m_datasource.Connection.CreateCommand()
                Dim strCommand As String = "update T_LIEGENSCHAFT_INVENTARISIERUNG set abschluss=1 where id =" & m_InventarID
                command.CommandText = strCommand
                command.ExecuteNonQuery()
                command.Dispose()
                cmdAdd.Enabled = False
                cmdSave.Enabled = False
                cmdAbschluss.Enabled = False
                dgMassnahmen.Enabled = False
                m_gesperrt = True
            End If
            ' Runs whether or not the user confirmed.
            m_datasource.CloseConnection()
        Catch ex As Exception
            MsgBox("Fehler beim Update von T_LIEGENSCHAFT_INVENTARISIERUNG, Spalte Abschluss!", MsgBoxStyle.Critical)
        End Try
    End Sub

    ''' <summary>
    ''' Typing while a person number is linked asks to drop the link: Yes clears the Tag so an empty
    ''' pnr is saved, No swallows the keystroke.
    ''' </summary>
    Private Sub tbPersname_KeyPress(sender As Object, e As KeyPressEventArgs) Handles tbPersname.KeyPress

        m_SavedAny = True
        If tbPersname.Tag <> String.Empty Then
            If MsgBox("Achtung, der Bezug zur IPA Datenbank wird gelöscht falls Sie in diesem Feld händische Eingaben tätigen!" & vbCrLf & "Wollen Sie den Bzug wirklich aufheben?", MsgBoxStyle.Critical + MsgBoxStyle.Question + MsgBoxStyle.YesNo, "Person bearbeiten...") = MsgBoxResult.Yes Then
                tbPersname.Tag = ""
            Else
                e.Handled = True
                m_SavedAny = True
            End If
        End If
    End Sub

    Private Sub cmdHelp_Click(sender As Object, e As EventArgs) Handles cmdHelp.Click

    End Sub
    ''' <summary>
    ''' One handler for the three info buttons; the last character of the button's name picks the
    ''' text shown.
    ''' </summary>
    Private Sub cmdInfo1_Click(sender As Object, e As EventArgs) Handles cmdInfo1.Click, cmdInfo2.Click, cmdInfo3.Click
        Dim msg As String = ""
        Select Case Strings.Right(CType(sender, Control).Name, 1)
            Case "1"
                msg = "Unter Punkt 1 sind Erhaltungs-, Instandhaltungs- und Investitionsmaßnahmen anzuführen, die nicht" & vbCrLf
                msg &= "über die Arbeitsgruppe GBM-Bautechnik abgewickelt werden" & vbCrLf
                msg &= "(dh die Auftragsvergabe erfolgt nicht durch GBM-Bautechnik)" & vbCrLf
            Case "2"
                msg = "Unter diesen Punkt fallen Anlagen, sobald sie benützt werden oder in Betrieb gegangen sind."
            Case "3"
                msg = "Unter Punkt 3 sind allfällige weitere Veränderungen anzuführen, sofern sie nicht bereits unter Pkt. 1-2" & vbCrLf
                msg &= "angeführt worden sind." & vbCrLf
                msg &= "Insbesondere zählt dazu das Ausscheiden (zB duch Abriß, Vernichtung) von Gebäuden," & vbCrLf
                msg &= " Gebäudeteilen (auch Anbauten, Unterstände, Lagerhallen, udgl.) und sonstigem LIG-Inventar."
        End Select
        MsgBox(msg, MsgBoxStyle.Information, "Info...")
    End Sub

End Class
