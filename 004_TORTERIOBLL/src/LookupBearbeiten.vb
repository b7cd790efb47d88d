' A user control for editing the lookup entries stored in T_FM_LOOKUP under one
' BEREICH/SUBBEREICH/NAME combination. load_lookup reads the matching rows into a DataTable and
' binds it to the grid. Grid edits and deletions are only recorded as row states in that table,
' and they enable cmdSave. cmdSave_Click writes those row states back as UPDATE and DELETE
' statements, then accepts the changes. cmdAddLookup_Click, by contrast, inserts a row directly in
' its own transaction and reloads. Whenever data changes, cmdExit.DialogResult is set to OK so the
' hosting form can detect it.
Imports System.Data.Common

Public Class LookupBearbeiten
    Private m_datasource As XMLStructure.TORTERIODataSource
    Private m_bereich As String
    Private m_subbereich As String
    Private m_name As String
    Private m_UID As String
    ''' <summary>
    ''' Kept alongside the grid binding so that cmdSave_Click can walk the row states of the same
    ''' table the user edited.
    ''' </summary>
    Private m_LookupDatatable As DataTable

    Public Sub New(ByVal Datasource As XMLStructure.TORTERIODataSource, ByVal uid As String, bereich As String, subbereich As String, name As String)

        ' Dieser Aufruf ist für den Designer erforderlich.
        InitializeComponent()

        ' Fügen Sie Initialisierungen nach dem InitializeComponent()-Aufruf hinzu.
        Me.m_datasource = Datasource
        m_bereich = bereich
        m_subbereich = subbereich
        m_name = name
        ' Only the designer-defined columns are shown, bound by column name (ID, display_name,
        ' VALUE_STR), rather than one column per query field.
        dgLookup.AutoGenerateColumns = False
        m_UID = uid

        load_lookup()
    End Sub

    Private Sub Enabledbutton(sender As Object, e As EventArgs)
        cmdSave.Enabled = True
    End Sub

    Sub load_lookup()
        Try
            m_datasource.OpenConnection()
            ' The displayed name falls back to VALUE_STR when DISPLAY_NAME is NULL or empty. For
            ' example, NULL with value_str "A" shows "A". Sorting uses this computed alias.
            Dim strSQL As String = "select ID, iif(isnull(display_name,'') = '', value_str, display_name) display_name, VALUE_STR " & vbCrLf
            strSQL &= " From T_FM_LOOKUP " & vbCrLf
            strSQL &= " where BEREICH = @bereich and SUBBEREICH = @subbereich and NAME = @name order by display_name"
            Dim ds As DataTable = m_datasource.RunQuery(strSQL, {m_datasource.GetNewParameter("@bereich", m_bereich), m_datasource.GetNewParameter("@subbereich", m_subbereich), m_datasource.GetNewParameter("@name", m_name)})

            ' Each reload creates a new table and rebinds it, so row states pending in the
            ' previous table are no longer tracked.
            m_LookupDatatable = ds

            dgLookup.DataSource = ds

            ' Both events carry DataRowChangeEventArgs, so one handler serves both. Any edit or
            ' deletion in the grid therefore marks the control as having unsaved changes.
            AddHandler ds.RowChanged, AddressOf DataChanged
            AddHandler ds.RowDeleted, AddressOf DataChanged

            m_datasource.CloseConnection()
        Catch ex As Exception
            MsgBox("Beim Laden der Liste ist ein Fehler aufgetreten", MsgBoxStyle.Critical)
        Finally
            If Not m_datasource Is Nothing Then m_datasource.CloseConnection()
        End Try
    End Sub

    Private Sub DataChanged(sender As Object, e As DataRowChangeEventArgs)
        cmdSave.Enabled = True
        ' Signals OK to the caller on exit even if the changes are later discarded.
        cmdExit.DialogResult = System.Windows.Forms.DialogResult.OK
    End Sub

    Private Sub dgLookup_CellContentClick(sender As Object, e As DataGridViewCellEventArgs) Handles dgLookup.CellContentClick
        ' Negative indexes come from header clicks and are ignored.
        If e.RowIndex >= 0 AndAlso e.ColumnIndex >= 0 Then
            Dim row As DataGridViewRow = dgLookup.Rows(e.RowIndex)
            Dim headerText As String = dgLookup.Columns(e.ColumnIndex).Name

            ' Check to see if the button is clicked.
            If headerText = colDelLookup.Name Then
                Dim antwort As MsgBoxResult = MsgBox("Wollen Sie den Lookupwert wirklich löschen?", MsgBoxStyle.YesNo + MsgBoxStyle.Question)

                If antwort = MsgBoxResult.Yes Then
                    Try
                        ' This only marks the bound row as deleted. The database row is removed on
                        ' save. (Deleted through the bound row: Mono's Rows.Remove leaves a bound row in place.)
                        CType(row.DataBoundItem, DataRowView).Delete()
                    Catch ex As Exception
                        MsgBox("Fehler beim Löschen des Lookupwertes", MsgBoxStyle.Critical)
                    Finally
                        If Not m_datasource Is Nothing Then m_datasource.CloseConnection()
                    End Try
                End If
            End If
        End If
    End Sub

    Private Sub cmdAddLookup_Click(sender As Object, e As EventArgs) Handles cmdAddLookup.Click
        Try
            If tbLookupLong.Text <> "" Then
                m_datasource.OpenConnection()
                ' On an empty table, MAX returns NULL, so the row's ID is empty and m_ID stays 1.
                ' If the largest ID is 41, the new row gets 42.
                Dim m_ds As DataTable = m_datasource.RunQuery("select max(ID)+1 as ID from T_FM_LOOKUP")
                Dim m_ID As Integer = 1

                If m_ds?.Rows?.Count = 1 And m_ds.Rows(0)("ID").ToString <> String.Empty Then
                    m_ID = CInt(m_ds.Rows(0)("ID"))
                End If

                ' The insert runs in its own committed transaction, independent of the grid's
                ' pending edits.
                Dim trans As DbTransaction = m_datasource.Connection.BeginTransaction()

                Dim cmd As DbCommand = m_datasource.Connection.CreateCommand

                Dim izu As String = "insert into t_fm_lookup(ID,BEREICH,SUBBEREICH,NAME,DISPLAY_NAME,VALUE_STR,CRUID,CRDAT,CHUID,CHDAT) " & vbCrLf
                ' The same text is stored as both DISPLAY_NAME and VALUE_STR. CRUID/CHUID and
                ' CRDAT/CHDAT receive the same user and timestamp.
                izu &= " values(" & m_ID & ",@bereich,@subbereich,@name,@display_name" &
                            ",@value_str,@userID,'" & Now & "',@userID,'" & Now & "')"

                cmd.CommandText = izu
                cmd.Parameters.Add(m_datasource.GetNewParameter("@bereich", m_bereich))
                cmd.Parameters.Add(m_datasource.GetNewParameter("@subbereich", m_subbereich))
                cmd.Parameters.Add(m_datasource.GetNewParameter("@name", m_name))
                cmd.Parameters.Add(m_datasource.GetNewParameter("@display_name", tbLookupLong.Text))
                cmd.Parameters.Add(m_datasource.GetNewParameter("@value_str", tbLookupLong.Text))
                cmd.Parameters.Add(m_datasource.GetNewParameter("@userID", m_UID))
                cmd.Transaction = trans
                cmd.ExecuteNonQuery()
                trans.Commit()
                cmd.Dispose()
                cmd = Nothing

                m_datasource.CloseConnection()

                MsgBox("Speicherung erfolgreich", MsgBoxStyle.Information)
                ' Reloading is needed because the insert bypasses the bound DataTable. Without it,
                ' the new row would not appear in the grid.
                load_lookup()
                tbLookupLong.Text = ""
                cmdExit.DialogResult = System.Windows.Forms.DialogResult.OK
            Else
                MsgBox("Eintrag schon vorhanden", MsgBoxStyle.Exclamation)
            End If
        Catch ex As Exception
            MsgBox("Beim Speichern ist ein Fehler aufgetreten", MsgBoxStyle.Critical)
        Finally
            If Not m_datasource Is Nothing Then m_datasource.CloseConnection()
        End Try
    End Sub

    Private Sub cmdExit_Click(sender As Object, e As EventArgs) Handles cmdExit.Click
        ' Unsaved changes are inferred solely from cmdSave being enabled, which DataChanged sets
        ' and a successful save clears.
        If cmdSave.Enabled = True Then
            Dim antwort As MsgBoxResult = MsgBox("Wollen Sie die Änderungen wirklich verwerfen?", MsgBoxStyle.YesNo + MsgBoxStyle.Question, "")

            If antwort = MsgBoxResult.Yes Then
                Me.ParentForm.Close()
            End If
        ElseIf cmdSave.Enabled = False Then
            Me.ParentForm.Close()
        End If
    End Sub

    Private Sub cmdSave_Click(sender As Object, e As EventArgs) Handles cmdSave.Click
        Try
            m_datasource.OpenConnection()

            ' The timestamp is concatenated into the SQL text, while the other values are passed
            ' as parameters.
            Dim sql As String = "update t_fm_lookup set DISPLAY_NAME=@display_name, VALUE_STR=@value_str, CHUID=@userID, CHDAT='" & Now & "' where ID=@ID"

            Dim m_cmd As System.Data.IDbCommand = m_datasource.Connection.CreateCommand
            ' Unchanged rows fall through the Select Case and issue no statement.
            For Each zeile As DataRow In m_LookupDatatable.Rows
                Select Case zeile.RowState
                    Case DataRowState.Added
                        Debug.Print("neuer Datensatz!")
                    Case DataRowState.Modified
                        m_cmd.CommandText = sql
                        m_cmd.Parameters.Clear()
                        m_cmd.Parameters.Add(m_datasource.GetNewParameter("@display_name", zeile("display_name").ToString))
                        ' VALUE_STR is overwritten with the edited display_name value, mirroring
                        ' how inserts store one text in both columns.
                        m_cmd.Parameters.Add(m_datasource.GetNewParameter("@value_str", zeile("display_name").ToString))
                        m_cmd.Parameters.Add(m_datasource.GetNewParameter("@userID", m_UID))
                        m_cmd.Parameters.Add(m_datasource.GetNewParameter("@ID", zeile("ID").ToString))
                        m_cmd.ExecuteNonQuery()
                    Case DataRowState.Deleted
                        Dim sql2 As String = "delete from t_fm_lookup where id=@ID"
                        m_cmd.CommandText = sql2
                        m_cmd.Parameters.Clear()
                        ' A deleted row's current values cannot be read, so the ID is taken from
                        ' its Original version.
                        m_cmd.Parameters.Add(m_datasource.GetNewParameter("@ID", zeile("ID", DataRowVersion.Original).ToString))
                        m_cmd.ExecuteNonQuery()
                End Select
            Next
            m_cmd.Dispose()

            m_datasource.CloseConnection()
            ' Only reached when every statement succeeded. It turns Modified rows into Unchanged
            ' and drops Deleted rows, so a later save will not resend them. If the save fails, the
            ' row states are kept for a retry.
            m_LookupDatatable.AcceptChanges()
            cmdSave.Enabled = False
        Catch ex As Exception
            m_datasource.CloseConnection()
            MsgBox("Fehler beim Speichern der Änderungen!", MsgBoxStyle.Critical, "Fehler ...")
        End Try
    End Sub

End Class
