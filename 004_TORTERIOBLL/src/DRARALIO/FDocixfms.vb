' Lists the ixDoc records that belong to one RKV value and table id, and lets the user attach a
' selected record to a category and a word. Attaching also moves the record's file from a fixed
' temporary folder into a category folder, whose base path comes from the plug-in manager. The
' constructor stores the keys, the edit flag, the data source and the plug-in manager. The Load
' handler fills the list and the category combo, and choosing a category reloads the word combo.
' Attaching writes T_DOC_EXT and ixDoc, moves the file and reruns Load; double-clicking opens the
' file from the same temporary folder.
Imports TORTERIO.PlugInLib
Imports TORTERIO.XMLStructure
Imports System.Data.SqlClient
Imports System.IO
Imports System.Data.Common
Namespace DRARALIO
Public Class FDocixfms

    ''' <summary>
    ''' m_RKV and m_LiegTabId filter ixDoc in Load, while m_LiegId and m_ObjID, joined with a
    ''' hyphen, form RKV_ID for new T_DOC_EXT rows and the fallback key for the path lookup.
    ''' </summary>
    Dim m_RKV As String
    Dim m_LiegId As String
    Dim m_ObjID As String
    Dim m_LiegTabId As Integer
    ''' <summary>
    ''' When False, Load hides the attach controls and the selection handler never enables the
    ''' attach panel.
    ''' </summary>
    Dim m_AllowEdit As Boolean
    ''' <summary>
    ''' Shared by all handlers; each database step opens the connection just before use and closes
    ''' it afterwards.
    ''' </summary>
    Dim m_dsixfms As TORTERIODataSource
    Dim m_PluginManager As PlugInManager

    Sub New(ByVal rkv As String, ByVal liegid As String, ByVal objid As String, ByVal liegtabid As Integer, ByVal AllowEdit As Boolean, ByVal dsixfms As TORTERIODataSource, ByVal pluginmanager As PlugInManager)

        ' Dieser Aufruf ist für den Designer erforderlich.
        InitializeComponent()

        ' Fügen Sie Initialisierungen nach dem InitializeComponent()-Aufruf hinzu.
        m_RKV = rkv
        m_LiegId = liegid
        m_ObjID = objid
        m_LiegTabId = liegtabid
        m_dsixfms = dsixfms
        m_AllowEdit = AllowEdit
        m_PluginManager = pluginmanager
    End Sub

    ''' <summary>
    ''' Also called directly after a successful attach to rebuild the list, so the Clear keeps rows
    ''' from being added twice.
    ''' </summary>
    Private Sub FDocixfms_Load(sender As Object, e As System.EventArgs) Handles MyBase.Load
        Me.lstixDocs.Items.Clear()

        'Dokumente anzeigen:
        Dim idr As DbDataReader = Nothing
        Try
            m_dsixfms.OpenConnection()
            Dim icmd As DbCommand = m_dsixfms.Connection.CreateCommand
            ' Single quotes in the RKV value are doubled so it fits inside the SQL string literal;
            ' rows come back sorted by Name.
            icmd.CommandText = "SELECT * FROM ixDoc WHERE RKV='" & Replace(Me.m_RKV, "'", "''") & "' AND RKVID='" & Me.m_LiegTabId & "' ORDER BY NAME"
            idr = icmd.ExecuteReader

            While idr.Read
                Dim lvi As ListViewItem = Me.lstixDocs.Items.Add(idr.Item("Name"))
                lvi.SubItems.Add(idr.Item("Label"))
                lvi.SubItems.Add(idr.Item("Categories"))
                lvi.SubItems.Add(idr.Item("Words"))

                ' The ixDoc ID kept in Tag is the key that every later query and update uses for
                ' the selected row.
                lvi.Tag = idr.Item("ID")
            End While
            idr.Close()
            idr.Dispose()
            icmd.Dispose()

            'Kategorien laden
            Me.cmbCat.ValueMember = "CategoryID"
            Me.cmbCat.DisplayMember = "Category"
            Me.cmbCat.DataSource = Me.m_dsixfms.RunQuery("SELECT * FROM T_DOC_CAT")

            m_dsixfms.CloseConnection()
        Catch ex As Exception
            ' On error only an open reader is closed; rows already added stay in the list, and the
            ' layout code below still runs.
            If idr IsNot Nothing Then
                If Not idr.IsClosed Then idr.Close()
            End If
        End Try


        Me.BackColor = Color.White
        Me.panAttach.Enabled = False

        If Not Me.m_AllowEdit Then
            Me.panAttach.Visible = False
            Me.lblAttach.Visible = False
            Me.panHL.Visible = False
            ' Without the attach area the list stretches down to 75 pixels above the form's
            ' bottom, e.g. a form height of 500 and a list top of 40 give a list height of 385.
            Me.lstixDocs.Height = Me.Height - Me.lstixDocs.Location.Y - 75
        End If
    End Sub

    ''' <summary>
    ''' Binding cmbCat in Load raises this event too, so the word combo follows the first category
    ''' at once; any error here is ignored.
    ''' </summary>
    Private Sub cmbCat_SelectedValueChanged(sender As Object, e As System.EventArgs) Handles cmbCat.SelectedValueChanged
        Try
            If Me.cmbCat.SelectedValue IsNot Nothing Then
                m_dsixfms.OpenConnection()
                Me.cmbWord.ValueMember = "WID"
                Me.cmbWord.DisplayMember = "Word"
                Me.cmbWord.DataSource = m_dsixfms.RunQuery("SELECT * FROM T_DOC_WORDTOCAT WHERE CategoryID=" & Me.cmbCat.SelectedValue)
                m_dsixfms.CloseConnection()
            End If
        Catch ex As Exception

        End Try
    End Sub

    ''' <summary>
    ''' The panel is enabled only while editing is allowed and a row is selected, so cmdAttach_Click
    ''' can take SelectedItems(0).
    ''' </summary>
    Private Sub lstixDocs_SelectedIndexChanged(sender As Object, e As System.EventArgs) Handles lstixDocs.SelectedIndexChanged
        If Me.m_AllowEdit Then
            If Me.lstixDocs.SelectedItems.Count > 0 Then
                Me.panAttach.Enabled = True
            Else
                Me.panAttach.Enabled = False
            End If
        End If
    End Sub

    Private Sub cmdClose_Click(sender As System.Object, e As System.EventArgs) Handles cmdClose.Click
        Me.Close()
    End Sub

    Private Sub cmdAttach_Click(sender As System.Object, e As System.EventArgs) Handles cmdAttach.Click
        ' Zuweisung:
        Try
            ' A description is required; an empty box gets an error marker and the attach stops
            ' before any database access.
            If Me.txtDesc.Text.Length > 0 Then
                Me.errPro.SetError(Me.txtDesc, String.Empty)
            Else
                Me.errPro.SetIconAlignment(Me.txtDesc, ErrorIconAlignment.BottomRight)
                Me.errPro.SetError(Me.txtDesc, "Bezeichnung muss ausgefüllt werden!")
                Exit Sub
            End If
            m_dsixfms.OpenConnection()
            Dim lvi As ListViewItem = Me.lstixDocs.SelectedItems.Item(0)
            Dim icmd As DbCommand = m_dsixfms.Connection.CreateCommand
            icmd.CommandText = "SELECT DocID FROM T_DOC_EXT WHERE DocID=" & lvi.Tag
            'vorhandene Daten aktualisieren oder neue Zuweisung einfügen...
            Dim exists As Object = icmd.ExecuteScalar
            ' ExecuteScalar returns Nothing when no T_DOC_EXT row has this DocID, which selects
            ' the INSERT branch; otherwise the existing row is updated.
            If exists IsNot Nothing Then
                'vorhanden
                icmd.CommandText = "UPDATE T_DOC_EXT Set CategoryID=" & Me.cmbCat.SelectedValue & ", WID=" & Me.cmbWord.SelectedValue & ", Bezeichnung='" & Me.txtDesc.Text.Replace("'", "''") & "' WHERE DocID=" & lvi.Tag
            Else
                'neu:
                icmd.CommandText = "INSERT INTO T_DOC_EXT (CategoryID,WID,RKV_ID,DocID,Bezeichnung) VALUES (" & Me.cmbCat.SelectedValue & "," & Me.cmbWord.SelectedValue & ",'" & Me.m_LiegId & "-" & Me.m_ObjID & "'," & lvi.Tag & ",'" & Me.txtDesc.Text.Replace("'", "''") & "')"
            End If


            icmd.ExecuteNonQuery()
            Dim tmppath As String = "d:\work\tempFuerTests"


            ' Subitems 2 and 3 are the Categories and Words columns filled in Load.
            lvi.SubItems(2).Text = Me.cmbCat.Text
            lvi.SubItems(3).Text = Me.cmbWord.Text



            Me.m_dsixfms.CloseConnection()

            Dim destPath As String = String.Empty
            ' The target folder is first looked up by m_LiegId alone; only if that yields an empty
            ' string is the combined LiegId-ObjID key tried, under the condition below.
            destPath = Me.m_PluginManager.QueryInformation(Me.m_LiegId, "FMS Baum", "objman")

            If destPath = String.Empty Then
                If Me.m_LiegId & "-" & Me.m_ObjID >= 10 Then
                    destPath = Me.m_PluginManager.QueryInformation(Me.m_LiegId & "-" & Me.m_ObjID, "FMS Baum", "objman")
                End If
            End If


            ' The category name becomes a subfolder, then umlauts are spelled out and the path is
            ' upper-cased, e.g. C:\Docs plus Gebäude gives C:\DOCS\GEBAEUDE.
            destPath = System.IO.Path.Combine(destPath, Me.cmbCat.Text)
            destPath = destPath.Replace("ä", "ae")
            destPath = destPath.Replace("ü", "ue")
            destPath = destPath.Replace("ö", "oe")
            'destpath in upper
            destPath = destPath.ToUpper

            'datei auslesen
            Dim SQL As String = "select * from ixdoc where id=" & lvi.Tag
            ' The file name is the list text plus the ext column of this row; if the row is
            ' missing, Rows(0) throws and the error message below is shown.
            Dim dt As DataTable = m_dsixfms.RunQuery(SQL)

            'Name + Ext.
            Dim filename As String = lvi.Text & "." & dt.Rows(0).Item("ext")

            'tmpfile path
            Dim Srcfile As String = System.IO.Path.Combine(tmppath, filename)
            ' Path, Categories and Words are bound through AddParameter, while rkv is set to the
            ' literal RKV.
            Dim str As String = "UPDATE ixDoc set rkv='RKV', Path=@Path, Categories=@Categories, Words=@Words WHERE ID=" & lvi.Tag
            m_dsixfms.OpenConnection()
            Dim ucmd As DbCommand = m_dsixfms.Connection.CreateCommand
            ucmd.CommandText = str
            AddParameter(ucmd, "@Path", destPath)
            AddParameter(ucmd, "@Categories", Me.cmbCat.Text)
            AddParameter(ucmd, "@Words", Me.cmbWord.Text)
            ucmd.ExecuteNonQuery()
            ucmd.Dispose()
            m_dsixfms.CloseConnection()
            'ziel ordner checken oder anlegen:
            If IO.Directory.Exists(destPath) Then
            Else
                'dir muss angelegt werden!
                IO.Directory.CreateDirectory(destPath.ToUpper)
            End If
            'dateicopy in vorgesehenen Ordner
            File.Copy(Srcfile, destPath & "\" & filename)

            'dateiverlauf löschen.
            File.Delete(Srcfile)

            ' Reached only after the file was copied into the target folder (created if missing)
            ' and deleted from the temporary folder; clearing the description and rerunning Load
            ' refresh the form.
            MsgBox("Dokument erfolgreich zugewiesen bzw. das alte gelöscht!", MsgBoxStyle.Information, "ixFMS Zuweisung...")
            Me.txtDesc.Text = ""
            FDocixfms_Load(Me, Nothing)
        Catch ex As Exception
            ' Any failure, including a missing source file or an existing target file, ends here,
            ' and database changes already executed remain.
            MsgBox("Fehler beim Zuweisen des Dokuments!" & ex.Message, MsgBoxStyle.Critical, "ixFMS Zuweisung...")
        End Try
    End Sub

    ''' <summary>
    ''' Uses the provider-neutral DbParameter so it works with whatever connection the data source
    ''' holds; the name must match the placeholder in the command text.
    ''' </summary>
    Private Shared Sub AddParameter(ByVal cmd As DbCommand, ByVal name As String, ByVal value As String)
        Dim p As DbParameter = cmd.CreateParameter()
        p.ParameterName = name
        p.Value = value
        cmd.Parameters.Add(p)
    End Sub

    ''' <summary>
    ''' Opens the selected document with its associated program, using the temporary folder plus
    ''' name.ext from ixDoc.
    ''' </summary>
    Private Sub lstixDocs_DoubleClick(sender As Object, e As System.EventArgs) Handles lstixDocs.DoubleClick
        'Dokument anzeigen
        If Me.lstixDocs.SelectedItems.Count > 0 Then
            Try
                'Dokument anzeigen
                m_dsixfms.OpenConnection()
                Dim icmd As DbCommand = m_dsixfms.Connection.CreateCommand

                Dim tmppath As String = "d:\work\tempFuerTests"
                Dim dt As DataTable = m_dsixfms.RunQuery("SELECT name,ext FROM ixDoc where id=" & Me.lstixDocs.SelectedItems(0).Tag)
                If dt IsNot Nothing Then
                    If dt.Rows.Count > 0 Then
                        ' If no row is found, the path stays the bare folder, and File.Exists is
                        ' false for a folder, so the not-found message appears.
                        tmppath &= "\" & dt.Rows(0).Item(0) & "." & dt.Rows(0).Item(1)
                    End If
                End If
                dt.Dispose()
                icmd.Dispose()
                m_dsixfms.CloseConnection()

                If File.Exists(tmppath) Then
                    System.Diagnostics.Process.Start(tmppath)
                Else
                    MsgBox("Dokument wurde nicht gefunden!", MsgBoxStyle.Critical, "Dokument nicht gefunden...")
                End If

            Catch ex As Exception
                MsgBox("Fehler beim anzeigen " & ex.Message)
                ' Closes the connection opened above when the query or the file start fails.
                m_dsixfms.CloseConnection()
            End Try
        End If
    End Sub


End Class
End Namespace
