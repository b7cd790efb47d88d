' A Windows form that lists the inventory entries stored for one property id and lets the user
' add, delete or open them. On load it fills the grid, offers years around the current one,
' applies the write permission and fills the object selector. Choosing an object rewrites the
' property id that every query filters on and reloads the grid. Adding, deleting and closing the
' detail dialog all reload the grid so it shows the current database state.
Option Explicit On

Imports TORTERIO.XMLStructure
Imports System.Data.Common

Public Class FInventarUebersicht
    Private m_datasource As TORTERIODataSource
    ''' <summary>
    ''' Id used in every query and passed to the detail dialog; the object selector rebuilds it from
    ''' its first six characters, so it must be at least six characters long.
    ''' </summary>
    Private m_liegid As String
    Private m_uid As Int32
    Private m_UName As String = ""
    Private m_AllowWrite As Boolean = False

    Public Const DateTimeFormatStr As String = "yyyy"

    Public Sub New(ByVal ds As TORTERIODataSource, ByVal LiegID As String, ByVal UID As Int32, ByVal UName As String, ByVal AllowWrite As Boolean)

        ' This call is required by the designer.
        Me.InitializeComponent()

        ' Add any initialization after the InitializeComponent() call.
        Me.m_datasource = ds
        Me.m_liegid = LiegID
        Me.m_uid = UID
        Me.m_UName = UName
        Me.m_AllowWrite = AllowWrite

        ' Only the designer's columns are shown; they pick their values from the bound table by
        ' column name.
        dgInventar.AutoGenerateColumns = False
    End Sub

    Private Sub FInventarUebersicht_Load(sender As Object, e As EventArgs) Handles MyBase.Load
        cbQuartal.SelectedIndex = 0
        loadDG()
        ' The nine entries run from four years before to four years after the current year, so
        ' index 4 selects the current year.
        cbJahr.Items.Add(Now.Year - 4)
        cbJahr.Items.Add(Now.Year - 3)
        cbJahr.Items.Add(Now.Year - 2)
        cbJahr.Items.Add(Now.Year - 1)
        cbJahr.Items.Add(Now.Year)
        cbJahr.Items.Add(Now.Year + 1)
        cbJahr.Items.Add(Now.Year + 2)
        cbJahr.Items.Add(Now.Year + 3)
        cbJahr.Items.Add(Now.Year + 4)
        cbJahr.SelectedIndex = 4
        Berechtigung()
        FillObjektCmb()
    End Sub

    Private Sub loadDG()
        Try
            ' Single quotes are doubled so the id stays inside the SQL string literal.
            Dim query As String = "select * from t_liegenschaft_inventarisierung where liegid='" & m_liegid.Replace("'", "''") & "'"

            Dim mytable As DataTable = m_datasource.RunQuery(query)

            dgInventar.DataSource = mytable

            ' ---------- Daten nicht mehr löschbar, wenn abgeschl. ----------
            For Each row As DataGridViewRow In dgInventar.Rows
                ' A nonzero Abschluss marks a closed entry; its delete button cell is replaced by
                ' a read-only text cell so it can no longer be clicked.
                If CType(row.DataBoundItem, DataRowView).Row("Abschluss") <> 0 Then
                    row.Cells(colDel.Name) = New DataGridViewTextBoxCell
                    row.Cells(colDel.Name).ReadOnly = True
                End If
            Next row

        Catch ex As Exception
            MsgBox("Fehler beim laden des Datagrids" & ex.Message, MsgBoxStyle.Information)
        End Try
    End Sub

    Private Sub FillObjektCmb()
        Try
            ' Objects are looked up by the first six characters of the id, and a first row with
            ' OBJID "000" stands for the property itself; any error is ignored and leaves the
            ' selector empty.
            Dim objekttable As DataTable = m_datasource.RunQuery("SELECT * FROM T_OBJEKT WHERE LIEGID='" & m_liegid.Substring(0, 6).Replace("'", "''") & "'")
            Dim newRow As DataRow = objekttable.NewRow
            newRow("BEZ") = "Liegenschaft"
            newRow("OBJID") = "000"
            objekttable.Rows.InsertAt(newRow, 0)
            cmbObjekt.DisplayMember = "BEZ"
            cmbObjekt.ValueMember = "OBJID"
            cmbObjekt.DataSource = objekttable

        Catch ex As Exception
        End Try
    End Sub

    Private Sub Berechtigung()
        If m_AllowWrite = False Then
            cmdAdd.Enabled = False
            ' Read-only users also lose the delete column, on top of the disabled add button and
            ' year and quarter selectors.
            Me.dgInventar.Columns("colDel").Visible = False
            cbQuartal.Enabled = False
            cbJahr.Enabled = False
        End If

    End Sub


    Private Sub cmdClose_Click(sender As Object, e As EventArgs) Handles cmdClose.Click
        Me.Close()
    End Sub

    Private Sub cmdAdd_Click(sender As Object, e As EventArgs) Handles cmdAdd.Click
        SaveInventar()
        loadDG()
    End Sub

    Private Sub dgInventar_CellContentClick(sender As Object, e As DataGridViewCellEventArgs) Handles dgInventar.CellContentClick
        Try
            ' Header clicks report an index of -1 and are ignored.
            If e.RowIndex >= 0 AndAlso e.ColumnIndex >= 0 Then
                Dim row As DataGridViewRow = Me.dgInventar.Rows(e.RowIndex)
                Dim col As String = dgInventar.Columns(e.ColumnIndex).Name
                Select Case col
                    Case colDel.Name
                        ' The closed flag is checked again, so a closed entry is never deleted
                        ' even if the click reaches this column.
                        If CType(row.DataBoundItem, DataRowView).Row("Abschluss") = 0 Then
                            If MsgBox("Wollen Sie den Eintrag wirklich löschen?", MsgBoxStyle.YesNo + MsgBoxStyle.Question) = MsgBoxResult.Yes Then
                                'löscht die Zeile aus der DB
                                DeleteInventar(CInt(row.Cells(colautoid.Name).Value))
                                loadDG()
                            End If
                        End If
                    Case colName.Name
                        ' Clicking the name opens the detail dialog for the row's id with the same
                        ' user and write permission; the grid is reloaded after it closes to show
                        ' any edits.
                        Dim inv As New FInventar(Me.m_datasource, CInt(row.Cells(colautoid.Name).Value), Me.m_liegid, CStr(row.Cells(colName.Name).Value), Me.m_uid, Me.m_UName, Me.m_AllowWrite)
                        inv.Icon = Icon.FromHandle(My.Resources.Icon_RKV_View_V_32x.GetHicon)
                        inv.StartPosition = FormStartPosition.CenterParent
                        inv.ShowDialog()
                        loadDG()
                End Select
            End If
        Catch ex As Exception
            MsgBox(ex.Message)
        End Try
    End Sub

    ''' <summary>
    ''' Deletes the inventory entry and then its measures, linked by inventarid, using one command
    ''' on the data source's shared connection.
    ''' </summary>
    Private Sub DeleteInventar(ByVal Id As Int32)
        Try
            Me.m_datasource.OpenConnection()
            Dim cmd As DbCommand = m_datasource.Connection.CreateCommand
            Dim sql As String = "delete from t_liegenschaft_inventarisierung where id=" & Id
            cmd.CommandText = sql
            cmd.ExecuteNonQuery()

            sql = "delete from t_liegenschaft_inventar_massnahme where inventarid =" & Id
            cmd.CommandText = sql
            cmd.ExecuteNonQuery()

            cmd.Dispose()

            Me.m_datasource.CloseConnection()
        Catch ex As Exception
            MsgBox("Fehler beim löschen.", MsgBoxStyle.Critical)
        Finally
            ' Runs after success as well, so the connection is closed even when a statement fails.
            If m_datasource IsNot Nothing Then m_datasource.CloseConnection()
        End Try
    End Sub
    Private Sub SaveInventar()
        Try
            ' The year is compared as text against "1950" and "2100", which orders four-digit
            ' years correctly.
            If cbJahr.Text <> String.Empty AndAlso cbQuartal.Text <> String.Empty AndAlso IsNumeric(cbJahr.Text) AndAlso cbJahr.Text > "1950" AndAlso cbJahr.Text < "2100" Then
                Dim name As String = cbJahr.Text & "-" & cbQuartal.Text
                Dim nameid As Integer

                ' Finds the highest counter already used for this year-quarter name on this id, so
                ' the new entry takes the next one.
                Dim query As String = "select max(nameid) as max_id from t_liegenschaft_inventarisierung where left(name,15)='" & name.Replace("'", "''") & "' and liegid='" & m_liegid.Replace("'", "''") & "'"
                Dim retTable As DataTable = m_datasource.RunQuery(query)
                If retTable.Rows.Count > 0 Then
                    Dim row As DataRow = retTable.Rows(0)
                    If IsDBNull(row("max_id")) Then
                        ' With no earlier entry the counter starts at 1; if the highest is 2, the
                        ' name becomes year-quarter-3.
                        nameid = 1
                    Else
                        nameid = CInt(row("max_id") + 1)
                    End If
                    name = name & "-" & nameid
                Else
                    'in name steht allready jahr-quartal

                End If

                Me.m_datasource.OpenConnection()
                Dim cmd As DbCommand = m_datasource.Connection.CreateCommand
                ' The new entry is stored as open (abschluss 0), with the current user as creator
                ' and last editor and the server time for both dates.
                Dim sql As String = "insert into t_liegenschaft_inventarisierung(name,liegid,cruid,crdat,chuid,chdat,nameid,abschluss) values('" & name.Replace("'", "''") & "','" & Me.m_liegid.Replace("'", "''") & "'," _
                & m_uid & ",GetDate()," & m_uid & ",GetDate()," & nameid & ",0)"

                cmd.CommandText = sql

                cmd.ExecuteNonQuery()

                cmd.Dispose()

                Me.m_datasource.CloseConnection()
            Else
                MsgBox("Es muß ein Jahr ausgwählt werden(zw. 1950 und 2100).", MsgBoxStyle.Exclamation)
            End If
        Catch ex As Exception
            MsgBox("Fehler beim Speichern", MsgBoxStyle.Critical)
        Finally
            If m_datasource IsNot Nothing Then m_datasource.CloseConnection()
        End Try
    End Sub

    Private Sub dgInventar_DataError(sender As Object, e As DataGridViewDataErrorEventArgs) Handles dgInventar.DataError

    End Sub

    Private Sub cmdHelp_Click(sender As Object, e As EventArgs) Handles cmdHelp.Click

    End Sub

    Private Sub cmbObjekt_SelectedValueChanged(sender As Object, e As EventArgs) Handles cmbObjekt.SelectedValueChanged
        Try
            If cmbObjekt.SelectedValue IsNot Nothing Then
                ' "000" is the property row, so the id is cut back to six characters; any other
                ' object appends "-" and its OBJID, giving for example 123456-005.
                If cmbObjekt.SelectedValue = "000" Then
                    m_liegid = m_liegid.Substring(0, 6)
                Else
                    m_liegid = m_liegid.Substring(0, 6) & "-" & cmbObjekt.SelectedValue
                End If
                loadDG()
            End If

        Catch ex As Exception
        End Try
    End Sub
End Class
