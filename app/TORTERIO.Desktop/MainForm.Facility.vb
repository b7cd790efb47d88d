' Builds the "Liegenschaften" menu, whose entries each run a Show method when clicked. Each method
' first gathers the key its screen needs through Auswahl (a wrapper around FAuswahl) or InputBox,
' and returns without opening anything when that step is cancelled. The screen then opens modally
' through ShowFacilityForm, or through ShowFacilityControl for user controls, and is disposed when
' it closes. The user id and name, and the write rights passed to some screens, are read from
' PlugInManager.Instance.SecurityProvider each time a screen opens, not cached.
Imports TORTERIO.BLL
Imports TORTERIO.PlugInLib

''' <summary>
''' Menu "Liegenschaften": properties, inventory, lookups, versions and assignments.
''' Each item creates its screen as the code's callers do: with the data source, the logged-in user of the
''' security provider and the arguments of its constructor. Where a screen needs a property, an energy unit,
''' an environment item or a waste location, the user picks it first with the code's own picker (FAuswahl);
''' plain values (lookup, year) are asked with InputBox.
''' </summary>
Partial Public Class MainForm

    Private Function CreateFacilityMenu() As ToolStripMenuItem
        Dim mnu As New ToolStripMenuItem("Liegenschaften")
        ' Only the lambdas are stored here; their picks and queries run on each click, so data is
        ' current when the screen opens.
        With mnu.DropDownItems
            .Add("Inventarisierung ...", Nothing, Sub() ShowInventarUebersicht())
            .Add("FMS-Baum Auswahl ...", Nothing, Sub() ShowTreeAuswahl())
            .Add("Automatische Zuweisung Flächen ...", Nothing, Sub() ShowAutomZuweisung(True))
            .Add("Automatische Zuweisung Reinigung ...", Nothing, Sub() ShowAutomZuweisung(False))
            .Add(New ToolStripSeparator())
            .Add("Versionsverwaltung ...", Nothing, Sub() ShowVersionAdmin())
            .Add("Versionsvergleich ...", Nothing, Sub() ShowVersionsvergleich())
            .Add(New ToolStripSeparator())
            .Add("Lookup-Werte ...", Nothing, Sub() ShowLookup(False))
            .Add("Lookup bearbeiten ...", Nothing, Sub() ShowLookup(True))
            ' Opened at once, with no picked key, for the Liegenschaftsmanagement module.
            .Add("Bezugsgrößen", Nothing, Sub() ShowFacilityForm(New FBezugsgroessenEdit(DataSource, EnumModulname.Liegenschaftsmanagement)))
            .Add("Gruppen ...", Nothing, Sub() ShowGroups())
            .Add(New ToolStripSeparator())
            .Add("Umwelt: Liegenschaftszuweisung ...", Nothing, Sub() ShowLiegItemZuw())
            .Add("Energie: Verbrauchsreport ...", Nothing, Sub() ShowVerbrauchsreport())
            .Add("Abfall: Werteingabe ...", Nothing, Sub() ShowAbfallEingabe())
        End With
        Return mnu
    End Function

    ''' <summary>
    ''' Read on every access, so this needs a logged-in user: a CurrentUser of Nothing makes it
    ''' throw NullReferenceException.
    ''' </summary>
    Private Shared ReadOnly Property CurrentUserId As Integer
        Get
            Return PlugInManager.Instance.SecurityProvider.CurrentUser.ID
        End Get
    End Property

    Private Shared ReadOnly Property CurrentUserName As String
        Get
            Return PlugInManager.Instance.SecurityProvider.CurrentUser.Name
        End Get
    End Property

    Private Sub ShowFacilityForm(frm As Form)
        ' ShowScreen shows the form modally and disposes it, so a form passed here must not be
        ' reused afterwards.
        frm.StartPosition = FormStartPosition.CenterParent
        ShowScreen(frm)
    End Sub

    ''' <summary>Zeigt ein Steuerelement in einem schlichten Fenster.</summary>
    Private Sub ShowFacilityControl(ctl As Control, title As String, size As Size)
        ' Disposing the host disposes the controls it holds, so ctl is used up after one showing.
        Using host As New Form() With {.Text = title, .Size = size, .StartPosition = FormStartPosition.CenterParent}
            ctl.Dock = DockStyle.Fill
            host.Controls.Add(ctl)
            host.ShowDialog(Me)
        End Using
    End Sub

    ''' <summary>Auswahl einer Zeile mit FAuswahl (Einfachauswahl); Nothing bei Abbruch.</summary>
    Private Function Auswahl(titel As String, ueberschrift As String, daten As DataTable, rueckgabe As String, ParamArray spalten As String()) As String
        Dim dt As New dtSpalten
        ' The parameters come in pairs: a data column name, then its display text. For example
        ' ("liegid", "LiegID", "wirtschaftskoerper", "Wirtschaftskörper") gives colliegid at width
        ' 100 with no autosize, then colwirtschaftskoerper at width 250 filling the rest. An odd
        ' count throws at spalten(i + 1).
        For i = 0 To spalten.Length - 1 Step 2
            dt.AddNeueSpalte("col" & spalten(i), spalten(i + 1), spalten(i), If(i = 0, 100, 250), If(i = 0, DataGridViewAutoSizeColumnMode.None, DataGridViewAutoSizeColumnMode.Fill))
        Next
        Using fa As New FAuswahl(DataSource, titel, Icon, ueberschrift, daten, dt, rueckgabe)
            ' The result is always text; callers that need a number convert it with CInt.
            fa.RueckgabeNumericOrString = EnumRueckgabeNumericOrString.Text
            fa.StartPosition = FormStartPosition.CenterParent
            ' An empty selection is treated like a cancel, so callers only have to test for
            ' Nothing.
            If fa.ShowDialog(Me) <> DialogResult.OK OrElse fa.AuswahlString = "" Then Return Nothing
            Return fa.AuswahlString
        End Using
    End Function

    Private Function LiegenschaftAuswahl() As String
        Return Auswahl("Auswahl Liegenschaft", "Liegenschaftsauswahl", FMLiegenschaftsLayer.GetAlleLiegenschaften(DataSource, "wirtschaftskoerper"),
                       "liegid", "liegid", "LiegID", "wirtschaftskoerper", "Wirtschaftskörper")
    End Function

    Private Sub ShowInventarUebersicht()
        Dim liegId = LiegenschaftAuswahl()
        If liegId Is Nothing Then Return
        ' The write right is read once, when the screen opens; a policy change takes effect the
        ' next time it is opened.
        Dim allowWrite = PlugInManager.Instance.SecurityProvider.GetInheritedSecPolicy("Liegenschaftsmanagement").AllowWrite
        ShowFacilityForm(New FInventarUebersicht(DataSource, liegId, CurrentUserId, CurrentUserName, allowWrite))
    End Sub

    Private Sub ShowTreeAuswahl()
        Using f As New FormTreeAuswahl(DataSource, "", True, Nothing)
            f.StartPosition = FormStartPosition.CenterParent
            If f.ShowDialog(Me) = DialogResult.OK Then
                ' SelNodes is joined with ", " for display only; nothing is stored.
                MsgBox("Ausgewählte Knoten: " & String.Join(", ", f.SelNodes), MsgBoxStyle.Information)
            End If
        End Using
    End Sub

    Private Sub ShowAutomZuweisung(flaechenzuweisung As Boolean)
        Dim liegId = LiegenschaftAuswahl()
        If liegId Is Nothing Then Return
        ' The flag chosen by the menu entry tells areas (True) from cleaning (False).
        ShowFacilityForm(New FAutomZuweisung(DataSource, liegId, "", flaechenzuweisung, liegId))
    End Sub

    ''' <summary>Versionen der Flächen (Bereich 3) einer Liegenschaft; die Schaltflächen nach den Rechten der Versionsverwaltung.</summary>
    Private Sub ShowVersionAdmin()
        Dim liegId = LiegenschaftAuswahl()
        If liegId Is Nothing Then Return
        Dim f As New FVersionAdmin(DataSource, 3, liegId, CurrentUserId)
        Dim sec = PlugInManager.Instance.SecurityProvider
        ' One policy switches New, Copy, Edit and Delete together; Bestand has a separate policy.
        Dim write = sec.GetInheritedSecPolicy("Flaechenmanagement_Versionsverwaltung").AllowWrite
        With f.VersionAdmin
            .AllowNew = write : .AllowCopy = write : .AllowEdit = write : .AllowDelete = write
            .AllowBestand = sec.GetInheritedSecPolicy("Flaechenmanagement_Bestand").AllowWrite
        End With
        ShowFacilityForm(f)
    End Sub

    Private Sub ShowVersionsvergleich()
        Dim liegId = LiegenschaftAuswahl()
        If liegId Is Nothing Then Return
        ShowFacilityForm(New Versionsvergleich(DataSource, liegId, Nothing, CurrentUserName, "Flaechenmanagement", 3))
    End Sub

    ''' <summary>Fragt die Liste als "Bereich-Subbereich-Name" (wie die Einstellung LookupPersonenAnzeige sie schreibt).</summary>
    Private Sub ShowLookup(bearbeiten As Boolean)
        ' Cancel returns "", which splits into one part and ends at the length test. "A-B-C-D"
        ' passes, but only A, B and C are used, so a name that contains a dash loses its tail.
        Dim teile = InputBox("Lookup (Bereich-Subbereich-Name):", "Lookup").Split("-"c)
        If teile.Length < 3 Then Return
        If bearbeiten Then
            ' The user id goes in as text here, whereas FLookup below takes it as Integer.
            ShowFacilityControl(New LookupBearbeiten(DataSource, CStr(CurrentUserId), teile(0), teile(1), teile(2)), "Lookup bearbeiten", New Size(500, 500))
        Else
            ShowFacilityForm(New FLookup(DataSource, teile(0), teile(1), teile(2), CurrentUserId, "value_str") With {.WertSpalteReadonly = False})
        End If
    End Sub

    Private Sub ShowGroups()
        ' The user's group ids are passed to FGroups as one ";"-separated string.
        Dim groups = String.Join(";", FMCommon.GetGroupIdsByUserID(DataSource, CStr(CurrentUserId)))
        Using f As New FGroups(groups, DataSource)
            f.StartPosition = FormStartPosition.CenterParent
            If f.ShowDialog(Me) = DialogResult.OK Then
                MsgBox("Ausgewählte Gruppen: " & f.SelectedGroups, MsgBoxStyle.Information)
            End If
        End Using
    End Sub

    Private Sub ShowLiegItemZuw()
        Dim ds = DataSource
        ' The area comes in as a query parameter, so only catalog items of that area are listed.
        Dim items = ds.RunQuery("select autoid, nr, paragraph, massnahmen from t_umw_items where berid = @berid order by autoid",
                                {ds.GetNewParameter("@berid", FMUmweltLayer.BER_CATALOG_ITEM)})
        Dim id = Auswahl("Auswahl Eintrag", "Umweltmanagement", items, "autoid", "autoid", "Nr.", "massnahmen", "Maßnahme")
        If id Is Nothing Then Return
        ' The picked autoid serves as both Id and DbId of the reference handed to FLiegItemZuw.
        Dim item As New Uwm.CatalogItemRightsRef() With {.Id = CInt(id), .DbId = CInt(id)}
        ShowFacilityForm(New FLiegItemZuw(ds, item, Nothing, FLiegItemZuw.TableModes.UmwItems))
    End Sub

    Private Sub ShowVerbrauchsreport()
        Dim ds = DataSource
        Dim ebb = Auswahl("Auswahl Energiebuchhaltungsbereich", "Energiebuchhaltungsbereich", ds.RunQuery("select EBB_ID, BEZEICHNUNG from T_EM_EBB order by BEZEICHNUNG"),
                          "EBB_ID", "EBB_ID", "EBB", "BEZEICHNUNG", "Bezeichnung")
        If ebb Is Nothing Then Return
        ' The default start year is the current year minus 4. A cancel returns "", which is passed
        ' on unchanged, since the start year stays text.
        Dim startjahr = InputBox("Startjahr:", "Verbrauchsreport", CStr(Now.Year - 4))
        ShowFacilityControl(New ucVerbrauchsreport(ds, CInt(ebb), startjahr), "Verbrauchsreport", New Size(1000, 600))
    End Sub

    Private Sub ShowAbfallEingabe()
        Dim ds = DataSource
        Dim rkvId = Auswahl("Auswahl Standort", "Abfallmanagement", FMAbfallLayer.GetAlleAbfallLiegenschaften(ds, False),
                            "rkv_id", "rkv_id", "RKV-ID", "standort", "Standort")
        If rkvId Is Nothing Then Return
        ' The year defaults to the current year, while the kind is free text. Both are also joined
        ' with rkvId into the caption given as the fourth argument below.
        Dim jahr = InputBox("Jahr:", "Abfallmanagement", CStr(Now.Year))
        Dim art = InputBox("Art:", "Abfallmanagement")
        Dim summe = FMAbfallLayer.ShowWerteEingabe(ds, "Abfallmanagement", rkvId, rkvId & " " & art & " " & jahr, jahr, art, Icon)
        ' The return value of ShowWerteEingabe is only displayed, not stored.
        MsgBox("Summe: " & summe, MsgBoxStyle.Information)
    End Sub

End Class
