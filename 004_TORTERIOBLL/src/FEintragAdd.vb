' Runs a dialog that lists the rows of one configurable table in a grid and lets the user add a
' value, edit the displayed columns and delete rows. On load, the grid columns are built from the
' dtSpalten definition rows, and the grid is then filled by a select on the table plus the
' optional WHERE text. Adding a value first checks for an existing row with the same value, and
' with the same extra field values if that option is on. Saving writes modified rows back by key,
' and deleting depends on the module setting. Each successful change turns the stored dialog
' result from Cancel to OK, which the close buttons return to the caller.
Imports TORTERIO.XMLStructure

''' <summary>
''' Check if record is already added in combination with additional table field(s) or values(s)
''' </summary>
Public Class FEintragAdd
    Private m_ds As TORTERIODataSource
    ''' <summary>
    ''' Holds the table bound to the grid. LoadDaten replaces it with a fresh query result each
    ''' time, which drops any edits that were not yet saved.
    ''' </summary>
    Private m_dt As DataTable
    Private m_Formname As String = ""
    Private m_Ueberschrift As String = ""
    Private m_Tabellenname As String = ""
    Private m_Spaltenname As String = ""
    ''' <summary>
    ''' Key column used in the WHERE clause of both DeleteEintrag and UpdateEintrag. The constructor
    ''' overwrites this default.
    ''' </summary>
    Private m_SpaltennameLoeschen As String = "autoid"
    Private m_dtSpalten As dtSpalten

    Private m_EnumModulUnterscheidung As Enum_ModulUnterscheidung = Enum_ModulUnterscheidung.Schlagwoerter
    ''' <summary>
    ''' Starts as Cancel and is set to OK after any insert, delete or save. It is only handed to the
    ''' form when one of the close buttons is clicked.
    ''' </summary>
    Private m_DialogResult As DialogResult = System.Windows.Forms.DialogResult.Cancel

    Private m_WhereBedingungSQL As String = ""

    ''' <summary>
    ''' Get or set the additional WHERE sql string
    ''' </summary>
    Public Property WhereBedingungSQL As String
        Set(value As String)
            m_WhereBedingungSQL = value
        End Set
        Get
            Return m_WhereBedingungSQL
        End Get
    End Property
    ''' <summary>
    ''' Get or set the module identifier
    ''' </summary>
    Public Property EnumModulUnterscheidung() As Enum_ModulUnterscheidung
        Set(value As Enum_ModulUnterscheidung)
            m_EnumModulUnterscheidung = value
        End Set
        Get
            Return m_EnumModulUnterscheidung
        End Get
    End Property


    Private m_DicZusatzFuerInsertsatements As New Dictionary(Of String, String)
    ''' <summary>
    ''' Get or set additional fields to insert the statement. Key = tablefield name, value = actual value 
    ''' </summary>
    Public Property ZusatzFuerInsertStatements() As Dictionary(Of String, String)
        Set(value As Dictionary(Of String, String))
            m_DicZusatzFuerInsertsatements = value
        End Set
        Get
            Return m_DicZusatzFuerInsertsatements
        End Get
    End Property
    Private m_UseZusatzSpalteFuerVorhandenAbfrage As Boolean = False
    ''' <summary>
    ''' Get or set if the additional fields should be taken into account when a record is added
    ''' </summary>
    Public Property UseZusatzSpalteFuerVorhandenAbfrage() As Boolean
        Set(value As Boolean)
            m_UseZusatzSpalteFuerVorhandenAbfrage = value
        End Set
        Get
            Return m_UseZusatzSpalteFuerVorhandenAbfrage
        End Get
    End Property

    ''' <summary>
    ''' Create an instance
    ''' </summary>
    ''' <param name="ds">Ther datasource</param>
    ''' <param name="Formname">Windows title text</param>
    ''' <param name="Ueberschrift">UI label text</param>
    ''' <param name="Tabellenname">the table to add the record</param>
    ''' <param name="Spaltenname">the table column we want to change</param>
    ''' <param name="SpaltennameZumLoeschen">the primary key for deletion</param>
    ''' <param name="dtSpalten">the column definitions of the grid</param>
    Public Sub New(ds As TORTERIODataSource, Formname As String, Ueberschrift As String, Tabellenname As String,
                   Spaltenname As String, SpaltennameZumLoeschen As String, dtSpalten As dtSpalten)
        InitializeComponent()

        ' Turned off so that only the columns from dtSpalten plus the delete column appear, even
        ' though LoadDaten selects every field of the table.
        dgEintrag.AutoGenerateColumns = False

        m_ds = ds
        m_Formname = Formname
        m_Ueberschrift = Ueberschrift
        m_Tabellenname = Tabellenname
        m_Spaltenname = Spaltenname
        m_SpaltennameLoeschen = SpaltennameZumLoeschen
        m_dtSpalten = dtSpalten
    End Sub

    Private Sub fNormEdit_Load(sender As Object, e As EventArgs) Handles MyBase.Load
        Try
            lbUeberschrift.Text = m_Ueberschrift
            Me.Text = m_Formname
            ' The structure must come before the data so that the bound table finds the defined
            ' columns through their DataPropertyName values.
            LoadStruktur()
            LoadDaten()
        Catch ex As Exception
            LogHandler.ShowError(GetType(FEintragAdd), "Fehler beim Laden " + ex.Message, ex)
        End Try
    End Sub
    ''' <summary>
    ''' Add columns to datagrid
    ''' </summary>
    Private Sub LoadStruktur()
        Try
            ' Each definition row supplies the column name, header, bound field, width and fill
            ' setting. The other arguments are fixed for every column.
            For Each dr As DataRow In m_dtSpalten.dtS.Rows

                AddTextboxColumnToDG(dgEintrag, dr("columnname"), dr("ueberschrift"), dr("DataPropertyName"),
                                     150, dr("breite"), dr("auffuellen"), False, True, "",
                                     DataGridViewContentAlignment.MiddleLeft, Nothing)
            Next
            ' The delete column is appended after all data columns. The click handler recognises
            ' it by the name "colDelete".
            AddDeleteColumnToDG(dgEintrag)
        Catch ex As Exception
            LogHandler.ShowError(GetType(FEintragAdd), "Fehler beim Laden der Struktur " + ex.Message, ex)
        End Try
    End Sub
    ''' <summary>
    ''' Populate the datagrid
    ''' </summary>
    Private Sub LoadDaten()
        Dim sql As String
        Try
            sql = "select * from " & m_Tabellenname & vbCrLf
            If WhereBedingungSQL <> String.Empty Then
                sql += WhereBedingungSQL
            End If
            m_dt = m_ds.RunQuery(sql)

            dgEintrag.DataSource = m_dt
        Catch ex As Exception
            LogHandler.ShowError(GetType(FEintragAdd), "Fehler beim Laden der Daten " + ex.Message, ex)
        End Try
    End Sub

    Private Sub dgEintrag_CellContentClick(sender As Object, e As DataGridViewCellEventArgs) Handles dgEintrag.CellContentClick
        Dim drv As DataRowView
        Dim sql As String
        Dim dt As DataTable
        Try
            ' Header clicks report index -1, so they are ignored.
            If e.RowIndex < 0 OrElse e.ColumnIndex < 0 Then
                Exit Sub
            End If
            If dgEintrag.Columns(e.ColumnIndex).Name = "colDelete" Then
                If MsgBox("Wollen Sie den Eintrag wirklich löschen?", MsgBoxStyle.YesNo Or MsgBoxStyle.Question) = MsgBoxResult.Yes Then
                    drv = dgEintrag.Rows(e.RowIndex).DataBoundItem
                    ' For Schlagwoerter, deletion is refused if any t_doc_ext row contains the
                    ' value anywhere in its schlagwoerter text. For example, deleting "Tür" is
                    ' blocked when a document has "Türschloss". Brandschutz deletes without a
                    ' check, and any other module value does nothing.
                    If m_EnumModulUnterscheidung = Enum_ModulUnterscheidung.Schlagwoerter Then
                        ' Single quotes are doubled so the value stays inside the SQL string
                        ' literal, e.g. O'Neil becomes O''Neil.
                        sql = "select * from t_doc_ext where schlagwoerter like '%" & Replace(Convert.ToString(drv.Item(m_Spaltenname)), "'", "''") & "%'"
                        dt = m_ds.RunQuery(sql)
                        If dt.Rows.Count = 0 Then
                            DeleteEintrag(m_ds, CInt(drv.Item(m_SpaltennameLoeschen)))
                            m_DialogResult = System.Windows.Forms.DialogResult.OK
                            LoadDaten()
                        Else
                            MsgBox("Schlagwort ist noch mindestens einem Dokument zugewiesen. " & vbCrLf &
                                   "Schlagwort kann nicht gelöscht werden.", MsgBoxStyle.Information)
                        End If

                    ElseIf m_EnumModulUnterscheidung = Enum_ModulUnterscheidung.Brandschutz Then
                        DeleteEintrag(m_ds, CInt(drv.Item(m_SpaltennameLoeschen)))
                        m_DialogResult = System.Windows.Forms.DialogResult.OK
                        LoadDaten()
                    End If
                End If
            End If
        Catch ex As Exception
            LogHandler.ShowError(GetType(FEintragAdd), "Fehler" + ex.Message, ex)
        End Try
    End Sub


    Private Sub dgEintrag_CellValueChanged(sender As Object, e As DataGridViewCellEventArgs) Handles dgEintrag.CellValueChanged
        ' The enabled state of cmdSave serves as the "unsaved edits" flag that cmdAdd_Click and
        ' cmdAbschliessen_Click test.
        cmdSave.Enabled = True
        cmdAbschliessen.Enabled = True
    End Sub


    Private Sub Speichern()
        Try
            ' Only rows with state Modified are written. Rows that were not edited are skipped.
            For Each dr As DataRow In m_dt.Rows
                If dr.RowState = DataRowState.Modified Then
                    UpdateEintrag(m_ds, dr)
                End If
            Next
            MsgBox("Speichern erfolgreich", MsgBoxStyle.Information)
            ' Disabling both buttons clears the unsaved-edits flag until the next cell change.
            cmdSave.Enabled = False
            cmdAbschliessen.Enabled = False
            m_DialogResult = System.Windows.Forms.DialogResult.OK
        Catch ex As Exception
            LogHandler.ShowError(GetType(FEintragAdd), "Fehler beim Speichern " + ex.Message, ex)
        End Try
    End Sub

    Private Sub cmdAdd_Click(sender As Object, e As EventArgs) Handles cmdAdd.Click
        Try
            If tbEintrag.Text <> String.Empty Then
                ' Pending edits are offered for saving first, because a successful insert calls
                ' LoadDaten, which rebinds the grid to a new table and discards them.
                If cmdSave.Enabled Then
                    If MsgBox("Änderungen wurden noch nicht gespeichert." & vbCrLf &
                              "Wolle Sie die Änderungen speichern?", MsgBoxStyle.YesNo Or MsgBoxStyle.Question) = MsgBoxResult.Yes Then
                        Speichern()
                    End If
                End If
                ' On a duplicate or an error, the text box keeps its content and the grid is not
                ' reloaded.
                If InsertEintrag(m_ds, tbEintrag.Text) Then
                    MsgBox("Eintrag eingefügt", MsgBoxStyle.Information)
                    LoadDaten()
                    tbEintrag.Text = ""
                End If
            Else
                MsgBox("Eintrag muss ausgefüllt werden. ", MsgBoxStyle.Information)
            End If
        Catch ex As Exception
            LogHandler.ShowError(GetType(FEintragAdd), "Fehler beim Hinzüfgen eines Eintrages " + ex.Message, ex)
        End Try
    End Sub

    Private Sub cmdClose_Click(sender As Object, e As EventArgs) Handles cmdClose.Click
        Me.DialogResult = m_DialogResult
        Me.Close()
    End Sub

    Private Sub cmdSave_Click(sender As Object, e As EventArgs) Handles cmdSave.Click
        Speichern()
    End Sub

    ''' <summary>
    ''' Saves first if edits are pending, then closes with the stored result. If saving fails, the
    ''' form still closes.
    ''' </summary>
    Private Sub cmdAbschliessen_Click(sender As Object, e As EventArgs) Handles cmdAbschliessen.Click
        If cmdSave.Enabled Then
            Speichern()
            Me.DialogResult = m_DialogResult
            Me.Close()
        Else
            Me.DialogResult = m_DialogResult
            Me.Close()
        End If
    End Sub

    ''' <summary>
    ''' Determin if a record already in there
    ''' </summary>
    ''' <param name="ds">The data repository</param>
    ''' <param name="eintrag">The value to add to the db</param>
    ''' <returns><c>true</c> if the record is successfully saved to db, false if any issue</returns>
    Private Function InsertEintrag(ds As TORTERIODataSource, eintrag As String) As Boolean
        Dim iup As InsertUpateManager
        Dim sql As String
        Dim dt As DataTable

        Try
            ' The value being checked comes from the text box. For table t_x, column name and text
            ' O'Neil, this builds "select * from t_x where name='O''Neil'".
            sql = "select * from " & m_Tabellenname & " where " & m_Spaltenname & "='" & Replace(tbEintrag.Text.ToString, "'", "''") & "'" & vbCrLf
            ' search for additional field(s)
            If UseZusatzSpalteFuerVorhandenAbfrage Then
                For Each eintrag In m_DicZusatzFuerInsertsatements.Keys
                    sql += " and " & eintrag & "='" & Replace(m_DicZusatzFuerInsertsatements(eintrag), "'", "''") & "'" & vbCrLf
                Next
            End If
            dt = m_ds.RunQuery(sql)
            If dt.Rows.Count = 0 Then
                iup = New InsertUpateManager(m_ds, m_Tabellenname)
                iup.AddDataParameter(m_Spaltenname, tbEintrag.Text.ToString)
                ' Creator id and creation time are set on every insert, next to the entered value.
                iup.AddDataParameter("CRUID", TORTERIO.PlugInLib.PlugInManager.Instance.SecurityProvider.CurrentUser.ID)
                iup.AddDataParameter("CRDAT", Now())
                ' add additional field(s)
                For Each eintrag In m_DicZusatzFuerInsertsatements.Keys
                    iup.AddDataParameter(eintrag, m_DicZusatzFuerInsertsatements(eintrag))
                Next
                iup.PerformInsert()
                m_DialogResult = System.Windows.Forms.DialogResult.OK
                Return True
            Else
                MsgBox("Eintrag bereits vorhanden.", MsgBoxStyle.Information)
                Return False
            End If
        Catch ex As Exception
            LogHandler.ShowError(GetType(FEintragAdd), "Fehler beim Einfügen " + ex.Message, ex)
            Return False
        End Try
    End Function

    Private Function DeleteEintrag(ds As TORTERIODataSource, autoid As Integer) As Boolean
        Dim sql As String

        Try
            ' The key is put into the SQL as a number, e.g. autoid 42 gives "delete from t_x where
            ' autoid=42".
            sql = "delete from " & m_Tabellenname & " where " & m_SpaltennameLoeschen & "=" & CStr(autoid)
            m_ds.ExcecuteNonQuery(sql)

            Return True

        Catch ex As Exception
            LogHandler.ShowError(GetType(FEintragAdd), "Fehler beim Löschen " + ex.Message, ex)
            Return False
        End Try
    End Function

    Private Function UpdateEintrag(ds As TORTERIODataSource, dr As DataRow) As Boolean
        Dim iup As InsertUpateManager
        Try
            iup = New InsertUpateManager(m_ds, m_Tabellenname)
            ' Every column listed in dtSpalten is written from the row's current values, whether
            ' or not that particular cell changed.
            For Each drSpalte As DataRow In m_dtSpalten.dtS.Rows
                iup.AddDataParameter(CStr(drSpalte("datapropertyname")), dr(drSpalte("datapropertyname")))
            Next
            ' Changer id and change time are set on each update, and the row is located through
            ' the key column configured for deletion.
            iup.AddDataParameter("chuid", TORTERIO.PlugInLib.PlugInManager.Instance.SecurityProvider.CurrentUser.ID)
            iup.AddDataParameter("chdat", Now())
            iup.AddWhereParameter(m_SpaltennameLoeschen, dr.Item(m_SpaltennameLoeschen))
            iup.PerformUpdate()
            Return True
        Catch ex As Exception
            LogHandler.ShowError(GetType(FEintragAdd), "Fehler beim Update der Daten" + ex.Message, ex)
            Return False
        End Try
    End Function


End Class
