' Holds part of a person-selection dialog. It saves grid edits to a type table in one transaction,
' parses fixed-format date strings, and turns a semicolon-separated list of person numbers into
' display text by querying the person table. It also deletes a person row when the form closes
' with the number box tagged "NEW", and shows the form modally for the person-selector interface.
' The save and close handlers open the form's shared data source connection themselves, and every
' SQL statement is built by concatenation with single quotes doubled.
Imports TORTERIO.XMLStructure

Namespace Forms
Partial Public Class FIPASelect
    Inherits System.Windows.Forms.Form
    Implements TORTERIO.BLL.Persons.IPersonSelector

    Public Enum FormInitialState
        IPA = 0
        External = 1
        ExternalAdd = 2
    End Enum

    ''' <summary>
    ''' The values are distinct powers of two, so they can be combined bitwise.
    ''' </summary>
    Public Enum FormContent
        IPA = 1
        IPA_External = 2
        External = 4
        ExternalTypeAdd = 8
    End Enum

    Public Enum ExternalActions
        [Select]
        SelectAdd
        SelectAddRemove
    End Enum

    Private Sub cmdPTypSave_Click(ByVal sender As System.Object, ByVal e As System.EventArgs) Handles cmdPTypSave.Click
        ' The grid's bound table carries per-row change states, and these decide which SQL
        ' statement each row produces.
        Dim PTypTable As DataTable = dgMitarbeitertypen.DataSource
        Dim Transaction As System.Data.Common.DbTransaction = Nothing
        Try
            m_dataSource.OpenConnection()
            Dim Command As System.Data.Common.DbCommand = m_dataSource.Connection.CreateCommand
            Transaction = m_dataSource.Connection.BeginTransaction()
            Command.Transaction = Transaction
            ' Unchanged rows leave the command text empty and are skipped by the check below.
            For Each dr As DataRow In PTypTable.Rows
                Command.CommandText = String.Empty
                If dr.RowState = DataRowState.Added Then
                    Command.CommandText = "INSERT INTO " & TypTableName & " (ID,Bezeichnung) VALUES (" & _
                                                dr.Item("ID") & ",'" & CStr(dr.Item("Bezeichnung") & "").Replace("'", "''") & "')"
                ElseIf dr.RowState = DataRowState.Deleted Then
                    ' A deleted row only exposes its Original version, so the ID must be read from
                    ' there.
                    Command.CommandText = "DELETE FROM " & TypTableName & " WHERE ID=" & dr.Item("ID", DataRowVersion.Original)
                ElseIf dr.RowState = DataRowState.Modified Then
                    ' The WHERE clause uses the Original ID, so an edited ID is still matched to
                    ' the stored row.
                    Command.CommandText = "UPDATE " & TypTableName & " SET ID=" & dr.Item("ID", DataRowVersion.Current) & _
                                          ", Bezeichnung='" & CStr(dr.Item("Bezeichnung", DataRowVersion.Current) & "").Replace("'", "''") & "' WHERE ID=" & dr.Item("ID", DataRowVersion.Original)
                End If
                If Not Command.CommandText = String.Empty Then
                    Command.ExecuteNonQuery()
                End If
            Next
            ' AcceptChanges resets every row to Unchanged, so pressing save again sends no
            ' statements.
            PTypTable.AcceptChanges()
            Transaction.Commit()
            MsgBox("Änderungen wurden erfolgreich gespeichert!", MsgBoxStyle.Information)
            cmdPTypSave.Enabled = False
            cmdPTypCancel.Enabled = False
        Catch ex As Exception
            ' Rolling back undoes every statement already run in this save, and both buttons stay
            ' enabled so the user can retry.
            If Not Transaction Is Nothing Then Transaction.Rollback()
            MsgBox("Fehler beim Speichern der Änderungen!" & vbCrLf & ex.Message, MsgBoxStyle.Exclamation)
        End Try
    End Sub

    ''' <summary>
    ''' Expects "dd.mm.yyyy": "31.12.2020" becomes 31 December 2020, and any year "9999" becomes
    ''' Date.MaxValue. Other input shows a message and returns the current time; Nothing compares
    ''' equal to String.Empty in VB, so it returns the current time without a message.
    ''' </summary>
    Private Function IPADate2Date(ByVal IPADate As String) As Date
        If Not IPADate Is Nothing AndAlso Not IPADate.Trim = String.Empty AndAlso IPADate.Length = 10 Then
            If Microsoft.VisualBasic.Right(IPADate, 4) = "9999" Then
                Return Date.MaxValue
            Else
                Return New Date(IPADate.Substring(6, 4), IPADate.Substring(3, 2), IPADate.Substring(0, 2))
            End If
        Else
            If Not IPADate = String.Empty Then MsgBox("Ein Datum hat ein ungültiges Format! (" & IPADate & ")", MsgBoxStyle.Critical, "")
            Return Now
        End If
    End Function

    Public Shared Function PNRs2Names(ByVal PNRs As String, ByVal ds As TORTERIO.XMLStructure.TORTERIODataSource) As String
        If Not ds Is Nothing AndAlso Not PNRs = String.Empty Then
            Try
                Dim oldState As ConnectionState = ds.Connection.State
                If Not oldState = ConnectionState.Open Then ds.OpenConnection()
                ' Worked example: "A;B" becomes "A;B;", then "A','B','", then the last two
                ' characters are cut and a quote is prepended, giving "'A','B'" for the IN list.
                If Not PNRs.EndsWith(";") Then PNRs &= ";"
                Dim myReturn As New System.Text.StringBuilder
                Dim s As String = PNRs.Replace("'", "''").Replace(";", "','")
                s = "'" & s.Substring(0, s.Length - 2)
                Dim dt As DataTable = ds.RunQuery("SELECT DISTINCT " & _
                                                  "RTrim(IDENT) + ' (' + RTrim(convert(nvarchar(500),DSTNRZK)) + ')' as IDENTT," & _
                                                  "PNR," & _
                                                  "VNAM," & _
                                                  "FNAM," & _
                                                  "convert(nvarchar(500),DSTNRZK) as DSTNRZK " & _
                                                  "FROM " & TableName & " WHERE PNR IN (" & s & ")")
                ' DISTINCT runs over several columns, so one PNR can return several rows; the
                ' hashtable keeps only the first of them.
                Dim ht As New Hashtable
                For Each dr As DataRow In dt.Rows
                    If Not ht.ContainsKey(dr.Item("PNR")) Then
                        myReturn.Append(dr.Item("IDENTT"))
                        myReturn.Append(" , ")
                        ht.Add(dr.Item("PNR"), String.Empty)
                    End If
                Next
                dt.Dispose()
                ' The connection is closed only if this call found it closed, which leaves a
                ' caller's open connection untouched.
                If oldState = ConnectionState.Closed Then ds.CloseConnection()
                Dim l As String = myReturn.ToString
                If Not l = String.Empty Then
                    ' Cuts the last two characters of the final " , " separator.
                    Return l.Substring(0, l.Length - 2)
                End If
            Catch ex As Exception
                ' Any query or conversion error yields an empty string rather than an exception.
                Return String.Empty
            End Try
        End If
        Return String.Empty
    End Function

    Private Sub FIPASelect_FormClosing(ByVal sender As Object, ByVal e As System.Windows.Forms.FormClosingEventArgs) Handles Me.FormClosing
        Try
            ' When the tag is "NEW", the row whose trimmed PNR equals the text box is deleted; any
            ' error only closes the connection, so closing always proceeds.
            If txtPNREN.Tag = "NEW" Then
                m_dataSource.OpenConnection()
                Dim Command As System.Data.Common.DbCommand = m_dataSource.Connection.CreateCommand
                Command.CommandText = "DELETE FROM " & TableName & " WHERE RTrim(PNR)='" & txtPNREN.Text.Replace("'", "''") & "'"
                Command.ExecuteNonQuery()
                Command.Dispose()
                m_dataSource.CloseConnection()
            End If
        Catch ex As Exception
            If Not m_dataSource Is Nothing Then m_dataSource.CloseConnection()
        End Try
    End Sub

    Public Function ShowSelector(Optional parent As System.Windows.Forms.IWin32Window = Nothing) As DialogResult Implements Persons.IPersonSelector.ShowSelector
        Dim ret As DialogResult
        ' The form is shown modally, and a given owner window parents the dialog.
        If parent Is Nothing Then ret = Me.ShowDialog() Else ret = Me.ShowDialog(parent)
        Return ret
    End Function

End Class
End Namespace
