' Lets the user pick a location through three cascading combo boxes, cmbLieg, cmbObj and
' cmbRaeume, whose ids nest by prefix: the first 6 characters select cmbLieg, the first 10 select
' cmbObj and the full id selects cmbRaeume. Once Loaded has filled cmbLieg and applied the
' starting id, each selection change refills and enables the next combo down. The id can also be
' taken from the element selected in the current plan, and a chosen room can be opened in its
' plan. Callers read the outcome from NonModualDialogResult, which OK and Cancel set before
' closing, and read the chosen id through ToString.
Option Explicit On

Imports System.Windows
Imports TORTERIO.XMLStructure
Imports TORTERIO.BeldeTo

''' <summary>
''' Interaktionslogik für StandortSelector.xaml
''' </summary>
Partial Public Class StandortSelector
#Region "Properties"
    ''' <summary>
    ''' True after OK and False after Cancel; it stays Nothing if the window is closed any other
    ''' way.
    ''' </summary>
    Public Property NonModualDialogResult() As Nullable(Of Boolean)
#End Region

#Region "Variablen"
    Private m_ds As TORTERIODataSource
    ''' <summary>
    ''' Stays False until Loaded runs, so the SelectionChanged handlers do nothing while the window
    ''' is being built.
    ''' </summary>
    Private m_IsLoaded As Boolean = False
    ''' <summary>
    ''' Id to preselect once the window has loaded; it may be a full room id or a shorter prefix.
    ''' </summary>
    Private m_RkvIdToSelect As String
#End Region

#Region "Konstruktor"
    Public Sub New(ByVal ds As TORTERIODataSource, ByVal Raum As String, Optional ByVal getFromPlan As Boolean = False)
        Me.InitializeComponent()

        m_ds = ds
        m_RkvIdToSelect = Raum

        If getFromPlan Then
            ' When no id was passed in, the window first tries the plan's selected room without
            ' showing a message, then falls back to the first id from GetLiegFromPlan.
            If m_RkvIdToSelect Is String.Empty Then m_RkvIdToSelect = StandortSelector.GetFromPlan(True)
            If m_RkvIdToSelect Is String.Empty Then m_RkvIdToSelect = StandortSelector.GetLiegFromPlan()
        End If
    End Sub
#End Region

#Region "Methoden"

    ''' <summary>
    ''' The order matters: setting cmbLieg fires its handler, which fills cmbObj before cmbObj's
    ''' value is set, and the same happens for cmbRaeume. A 14-character id sets all three combos, a
    ''' 10-character id stops at cmbObj, and a 6-character id sets only cmbLieg.
    ''' </summary>
    Private Sub SetRkvId(ByVal rkvId As String)
        If rkvId <> String.Empty Then
            If rkvId.Length >= 6 Then
                Me.cmbLieg.SelectedValue = rkvId.Substring(0, 6)
            End If

            If rkvId.Length >= 10 Then
                Me.cmbObj.SelectedValue = rkvId.Substring(0, 10)
            End If

            If rkvId.Length > 10 Then
                Me.cmbRaeume.SelectedValue = rkvId
            End If
        End If
    End Sub

    Private Sub FillLiegCombo(ByVal ds As TORTERIODataSource)
        Dim dt As DataTable = FMLiegenschaftsLayer.SelectLiegList(ds, True, PlugInLib.PlugInManager.Instance.SecurityProvider)

        Me.cmbLieg.ItemsSource = dt.DefaultView
    End Sub

    Private Sub FillObjCombo(ByVal ds As TORTERIODataSource, ByVal liegId As String)
        ' The query takes cmbLieg's current value rather than the liegId argument.
        Dim dt As DataTable = FMObjektLayer.SelectObjektList(ds, True, CType(Me.cmbLieg.SelectedValue, String), PlugInLib.PlugInManager.Instance.SecurityProvider)

        ' Adds an extra first row whose RKV_ID is the cmbLieg value followed by "-000", so the
        ' user can pick every object under that cmbLieg entry.
        Dim rAlle As DataRow = dt.NewRow
        rAlle("RKV_ID") = Me.cmbLieg.SelectedValue & "-" & "000"
        rAlle("OBJ_NAME") = "Alle Objekte der Liegenschaft"
        dt.Rows.InsertAt(rAlle, 0)
        Me.cmbObj.ItemsSource = dt.DefaultView
    End Sub

    Private Sub FillRoomCombo(ByVal ds As TORTERIODataSource, ByVal rkvId As String)
        ' Removing "-000" turns the extra first row's id back into the plain cmbLieg value, so the
        ' room list is then queried for the whole cmbLieg entry.
        Dim dt As DataTable = FMRKVLayer.GetRoomList(ds, ((rkvId.Replace("-000", ""))), PlugInLib.PlugInManager.Instance.SecurityProvider)
        Dim viw As DataView = dt.DefaultView
        Me.cmbRaeume.ItemsSource = viw
    End Sub

    ''' <summary>
    ''' Returns the most specific choice. A selected room wins. cmbObj counts only above index 0,
    ''' because index 0 is the added all-objects row. Otherwise cmbLieg is used, and an empty string
    ''' is returned when nothing is selected.
    ''' </summary>
    Public Overrides Function ToString() As String
        If Me.cmbRaeume.SelectedIndex > -1 Then
            Return CType(Me.cmbRaeume.SelectedValue, String)
        ElseIf Me.cmbObj.SelectedIndex > 0 Then
            Return CType(Me.cmbObj.SelectedValue, String)
        ElseIf Me.cmbLieg.SelectedIndex > -1 Then
            Return CType(Me.cmbLieg.SelectedValue, String)
        End If

        Return ""
    End Function

#End Region

#Region "Events"

#Region "Fenster"

    Private Sub StandortSelector_Loaded(ByVal sender As System.Object, ByVal e As System.Windows.RoutedEventArgs) Handles Me.Loaded
        ' The flag is set before filling and preselecting so that the handlers cascade while
        ' SetRkvId sets each combo.
        m_IsLoaded = True
        Me.cmbObj.IsEnabled = False
        Me.cmbRaeume.IsEnabled = False

        FillLiegCombo(m_ds)
        SetRkvId(m_RkvIdToSelect)
    End Sub

#End Region

#Region "Auswahl ändern"

    Private Sub cmbLieg_SelectionChanged(ByVal sender As System.Object, ByVal e As System.Windows.Controls.SelectionChangedEventArgs) Handles cmbLieg.SelectionChanged
        If Me.m_IsLoaded = True Then
            If Me.cmbLieg.SelectedItem Is Nothing Then
                Me.cmbObj.ItemsSource = Nothing
                Me.cmbObj.IsEnabled = False
            Else
                FillObjCombo(m_ds, CStr(Me.cmbLieg.SelectedValue))
                ' Selecting the added all-objects row fires cmbObj's handler, which at once loads
                ' the rooms for the whole cmbLieg entry.
                Me.cmbObj.SelectedIndex = 0
                Me.cmbObj.IsEnabled = True
            End If
        End If
    End Sub

    Private Sub cmbObj_SelectionChanged(ByVal sender As System.Object, ByVal e As System.Windows.Controls.SelectionChangedEventArgs) Handles cmbObj.SelectionChanged
        If Me.m_IsLoaded = True Then
            If Me.cmbObj.SelectedItem Is Nothing Then
                Me.cmbRaeume.ItemsSource = Nothing
                Me.cmbRaeume.IsEnabled = False
            Else
                FillRoomCombo(m_ds, CType(Me.cmbObj.SelectedValue, String))
                Me.cmbRaeume.IsEnabled = True
            End If
        End If
    End Sub

    Private Sub cmbRaeume_SelectionChanged(ByVal sender As System.Object, ByVal e As System.Windows.Controls.SelectionChangedEventArgs) Handles cmbRaeume.SelectionChanged
    End Sub

#End Region

    Private Sub btnFromPlan_Click(sender As Object, e As RoutedEventArgs) Handles btnFromPlan.Click
        Try
            Dim rkvId As String = StandortSelector.GetFromPlan()
            ' An empty result means no valid room was selected in the plan, and GetFromPlan has
            ' already told the user why.
            If rkvId IsNot String.Empty Then
                SetRkvId(rkvId)
            End If
        Catch ex As Exception
            LogHandler.ShowError(GetType(StandortSelector), "Fehler beim Auslesen des aktuell gewählten Raumes.", ex)
        End Try
    End Sub

    Private Sub btnClear_Click(sender As Object, e As RoutedEventArgs) Handles btnClear.Click
        Try
            If MsgBox("Wollen Sie die aktuelle Auswahl wirklich entfernen?", MsgBoxStyle.Question + MsgBoxStyle.YesNo, "Auswahl entfernen...") = MsgBoxResult.Yes Then
                ' Clears the combos from the bottom up; clearing cmbLieg last makes its handler
                ' empty and disable cmbObj.
                Me.cmbRaeume.SelectedIndex = -1
                Me.cmbObj.SelectedIndex = -1
                Me.cmbLieg.SelectedIndex = -1
            End If
        Catch ex As Exception
            LogHandler.ShowError(GetType(StandortSelector), "Fehler beim Entfernen der aktuellen Auswahl.", ex)
        End Try
    End Sub

#End Region

    Private Sub btnOpenPlan_Click(sender As Object, e As RoutedEventArgs) Handles btnOpenPlan.Click
        Try
            ' A room is required: its value must not be Nothing, DBNull or an empty string.
            If Me.cmbRaeume?.SelectedValue IsNot Nothing AndAlso Not IsDBNull(Me.cmbRaeume.SelectedValue) AndAlso Me.cmbRaeume.SelectedValue.ToString = String.Empty = False Then
                StandortSelector.OpenPlan(CStr(Me.cmbRaeume.SelectedValue))
            Else
                MsgBox("Bitte wählen Sie zuerst einen Raum aus.", MsgBoxStyle.Information, "Raum im Plan laden...")
            End If
        Catch ex As Exception
            LogHandler.ShowError(GetType(StandortSelector), "Fehler beim Öffnen des Plans.", ex)
        End Try
    End Sub

#Region "Statische Methoden"

    ''' <summary>
    ''' Returns the first id from GetObjIds_FromROOMs_Arr, or from GetLiegIds_FromROOMs_Arr when the
    ''' first array is empty. It returns an empty string when both are empty or after a logged
    ''' exception.
    ''' </summary>
    Public Shared Function GetLiegFromPlan() As String
        Dim retValue As String = String.Empty

        Try
            Dim arrel As String() = ObjectKeyProvider.GetObjIds_FromROOMs_Arr()
            If arrel IsNot Nothing AndAlso arrel.Count > 0 Then
                retValue = arrel(0)
            Else
                Dim arrlieg As String() = ObjectKeyProvider.GetLiegIds_FromROOMs_Arr()
                If arrlieg IsNot Nothing AndAlso arrlieg.Count > 0 Then
                    retValue = arrlieg(0)
                End If
            End If

        Catch ex As Exception
            LogHandler.ShowError(GetType(StandortSelector), "Fehler beim Auslesen der Liegenschaft.", ex)
        End Try

        Return retValue
    End Function

    ''' <summary>
    ''' Accepts only when exactly one element is selected, its GewerkID is 49 and it has an RKVId.
    ''' silent hides only the explanatory message box, while exceptions are still reported through
    ''' LogHandler.
    ''' </summary>
    Public Shared Function GetFromPlan(Optional ByVal silent As Boolean = False) As String
        Dim retValue As String = String.Empty

        Try
            Dim selObjs As TORTERIOCollections.TORTERIOHashArrayList = XMLDocument.XMLDoc.CurrentXMLDoc?.GraphDoc?.SelectedObjects
            Dim errMsg As String = String.Empty

            If selObjs IsNot Nothing AndAlso selObjs.Count = 1 Then
                Dim gbase = CType(selObjs.Item(0), TORTERIO.BeldeTo.TORTERIOGraphObjects.ISHGBase)

                If gbase.GewerkID = 49 AndAlso gbase.RKVId <> String.Empty Then
                    retValue = gbase.RKVId
                Else
                    errMsg = "Aktuelle Auswahl ist kein gültiger Raum"
                End If
            Else
                errMsg = "Es wurde kein oder kein gültiges Element im Plan gewählt."
            End If

            If errMsg <> String.Empty AndAlso silent = False Then
                MsgBox(errMsg, MsgBoxStyle.Exclamation, "Aktuellen gewählten Raum zuweisen...")
            End If
        Catch ex As Exception
            LogHandler.ShowError(GetType(StandortSelector), "Fehler beim Auslesen des aktuell gewählten Raumes.", ex)
        End Try

        Return retValue
    End Function

    Public Shared Sub OpenPlan(ByVal rkvId As String)
        ' Ids shorter than 14 characters are treated as having no room chosen.
        If rkvId <> String.Empty AndAlso rkvId.Length >= 14 Then
            If MsgBox("Wollen Sie den gewählten Raum im Plan laden?", MsgBoxStyle.Question + MsgBoxStyle.YesNo, "Raum im Plan laden...") = MsgBoxResult.Yes Then
                ' The plugin query gets only the first 14 characters, while the zoom and select
                ' steps below use the full id.
                Dim strJSON = PlugInLib.PlugInManager.Instance.QueryInformation("rkvid:" & rkvId.Substring(0, 14), "FMS Baum", "Auftragsverwaltung")

                If Not strJSON = String.Empty Then
                    ' Stockwerksplan öffnen
                    PlugInLib.PlugInManager.Instance.OpenDrawingWaitForNew(strJSON)
                End If

                ' Danach muss unter Umständen im Plan noch gezoomt werden.
                PlugInLib.PlugInManager.Instance.ZoomOnElement(Nothing, rkvId, Nothing, Nothing)

                ' Jetzt selektiert werden.
                PlugInLib.PlugInManager.Instance.SelectElement("", rkvId, "", "", True)
            End If
        Else
            MsgBox("Bitte wählen Sie zuerst einen Raum aus.", MsgBoxStyle.Information, "Raum im Plan laden...")
        End If
    End Sub

#End Region


    Private Sub btnOK_Click(sender As Object, e As RoutedEventArgs) Handles btnOK.Click
        Me.NonModualDialogResult = True
        Me.Close()
    End Sub

    Private Sub btnCancel_Click(sender As Object, e As RoutedEventArgs) Handles btnCancel.Click
        ' Clearing the room before closing means ToString then falls back to the cmbObj or cmbLieg
        ' choice.
        Me.cmbRaeume.SelectedIndex = -1
        Me.NonModualDialogResult = False
        Me.Close()
    End Sub


End Class
