' A WPF control for viewing and editing stored prompts: a grid lists the prompts from the data
' source. Selecting a row loads that prompt's assignments into three combo boxes, shows the
' documentation for those assignments and shows the prompt text. Saving builds a PromptDBEntry
' from the selected row, the combo choices and the edited text, then writes the assignments and
' the content back. The assignments loaded on selection are kept in a field and handed to the save
' together with the new ones. Failures are reported through LogHandler instead of being rethrown.
Imports System.Windows
Imports System.Windows.Controls
Imports TORTERIO.LLMConnector
Imports TORTERIO.XMLStructure


Public Class UcPromptEdit
    Private m_Ds As TORTERIODataSource
    ''' <summary>
    ''' Assignments of the prompt selected last, keyed by TypeKeys names; Nothing until a row has
    ''' been selected.
    ''' </summary>
    Private m_Assigns As Dictionary(Of String, String)

    ''' <summary>
    ''' The data source is stored before the fills because FillPromptList reads m_Ds; an error here
    ''' is logged and the control is still created.
    ''' </summary>
    Public Sub New(ds As TORTERIODataSource)
        InitializeComponent()
        Try
            Me.m_Ds = ds
            Me.FillPromptList()
            Me.FillAllAssigns()

        Catch ex As Exception
            LogHandler.ShowError(GetType(UcPromptEdit), "Error while initializing UcPromptEdit", ex)
        End Try
    End Sub

#Region "Listen Laden"

    Public Sub FillPromptList()
        Try
            ' DefaultView makes each grid item a DataRowView, which the selection and save
            ' handlers cast to or read Row from.
            Me.dgPrompList.ItemsSource = Prompts.GetPromptList(m_Ds).DefaultView
        Catch ex As Exception
            LogHandler.ShowError(GetType(UcPromptEdit), "Error while filling Prompt List", ex)
            ' Clearing the source keeps an old list from staying visible after a failed load.
            dgPrompList.ItemsSource = Nothing
        End Try
    End Sub

    Public Sub FillAllAssigns()
        Try
            Me.FillModule()
            Me.FillBereich()
            Me.FillSubBereich()
        Catch ex As Exception
            LogHandler.ShowError(GetType(UcPromptEdit), "Error while filling Assigns", ex)
        End Try
    End Sub

    Public Sub FillModule()
        Dim lst = New List(Of String)
        ' Each enum member name becomes one entry, so the combo's SelectedValue is that name as a
        ' string, not the enum value.
        For Each entry As Prompts.ModulKeys In [Enum].GetValues(GetType(Prompts.ModulKeys))
            lst.Add(entry.ToString)
        Next
        cmbModuleSelect.ItemsSource = lst
    End Sub

    Public Sub FillBereich()
        Dim lst = New List(Of String)

        For Each entry As Prompts.BereichKeys In [Enum].GetValues(GetType(Prompts.BereichKeys))
            lst.Add(entry.ToString)
        Next
        cmbBereichSelect.ItemsSource = lst
    End Sub

    Public Sub FillSubBereich()
        Dim lst = New List(Of String)

        For Each entry As Prompts.SubBereichKeys In [Enum].GetValues(GetType(Prompts.SubBereichKeys))
            lst.Add(entry.ToString)
        Next
        cmbSubBereichSelect.ItemsSource = lst
    End Sub

#End Region

    ''' <summary>
    ''' Enum ToString yields the member name, so the ContainsKey checks match the literal keys used
    ''' for indexing. A missing key clears its combo, so choices from the previously selected prompt
    ''' do not carry over.
    ''' </summary>
    Sub SelectAssigns(values As Dictionary(Of String, String))
        If values.ContainsKey(Prompts.TypeKeys.Modul.ToString) Then
            cmbModuleSelect.SelectedValue = values("Modul")
        Else
            cmbModuleSelect.SelectedValue = Nothing
        End If
        If values.ContainsKey(Prompts.TypeKeys.Bereich.ToString) Then
            cmbBereichSelect.SelectedValue = values("Bereich")
        Else
            cmbBereichSelect.SelectedValue = Nothing
        End If
        If values.ContainsKey(Prompts.TypeKeys.SubBereich.ToString) Then
            cmbSubBereichSelect.SelectedValue = values("SubBereich")
        Else
            cmbSubBereichSelect.SelectedValue = Nothing
        End If


    End Sub

    Public Sub GetAssignDokumentation(assigns As Dictionary(Of String, String))
        Try
            txbDescription.Text = Prompts.GetAssignDocumentation(m_Ds, assigns)
        Catch ex As Exception
            LogHandler.ShowError(GetType(UcPromptEdit), "Error while getting Assign Dokumentation", ex)
            txbDescription.Text = ""
        End Try
    End Sub

    Private Sub GetPromptContent(promptUid As String)
        Dim promptContent As String
        Try
            ' On failure the text box is set to Nothing below, showing it empty.
            promptContent = Prompts.GetPromptByID(m_Ds, promptUid)
        Catch ex As Exception
            LogHandler.ShowError(GetType(UcPromptEdit), "Error while getting Prompt Content", ex)
            promptContent = Nothing
        End Try
        txbPromptContent.Text = promptContent
    End Sub

    Private Sub cmdReload_OnClick(sender As Object, e As RoutedEventArgs)
        Try
            Me.FillPromptList()
        Catch ex As Exception
            LogHandler.ShowError(GetType(UcPromptEdit), "Error while reloading Prompt List", ex)
        End Try
    End Sub

    Private Sub DgPrompList_OnSelectionChanged(sender As Object, e As SelectionChangedEventArgs)
        Try
            Dim rV = CType(dgPrompList.SelectedItem, System.Data.DataRowView)
            ' The selection is empty when the grid loses it, for example after the list is
            ' reloaded.
            If rV Is Nothing Then
                Return
            End If
            Dim key = rV.Row("UID").ToString()

            ' Kept in the field so CmdSavePrompt can pass the prior assignments along with the
            ' edited ones.
            m_Assigns = LLMExtensions.GetPromptAssignsByID(m_Ds, key)

            Me.SelectAssigns(m_Assigns)
            Me.GetAssignDokumentation(m_Assigns)
            Me.GetPromptContent(key)
        Catch ex As Exception
            LogHandler.ShowError(GetType(UcPromptEdit), "Error while selecting Prompt", ex)
        End Try
    End Sub

    Private Sub CmdSavePrompt_OnClick(sender As Object, e As RoutedEventArgs)
        Try
            Dim prompt = New LLMConnector.PromptDBEntry

            If dgPrompList.SelectedItem Is Nothing Then
                MessageBox.Show("Bitte wählen Sie einen Prompt aus der Liste aus.")
                Return
            End If
            ' SelectedItem is typed Object, so Row is reached by late binding; this works because
            ' the items are DataRowView.
            prompt.ID = dgPrompList.SelectedItem.Row.Item("UID")
            prompt.DisplayName = dgPrompList.SelectedItem.Row.Item("DisplayName")

            ' Only combos with a selection are added, so clearing a combo drops that assignment
            ' from the saved set.
            prompt.Assigns = New Dictionary(Of Prompts.TypeKeys, String)

            If cmbModuleSelect.SelectedValue IsNot Nothing Then
                prompt.Assigns.Add(Prompts.TypeKeys.Modul, cmbModuleSelect.SelectedValue)
            End If
            If cmbBereichSelect.SelectedValue IsNot Nothing Then
                prompt.Assigns.Add(Prompts.TypeKeys.Bereich, cmbBereichSelect.SelectedValue)
            End If
            If cmbSubBereichSelect.SelectedValue IsNot Nothing Then
                prompt.Assigns.Add(Prompts.TypeKeys.SubBereich, cmbSubBereichSelect.SelectedValue)
            End If

            prompt.Content = txbPromptContent.Text

            ' Assignments are saved before the content; if this call throws, the content update is
            ' skipped and only the error is shown.
            LLMExtensions.SavePromptAssigns(m_Ds, m_Assigns, prompt)

            LLMExtensions.UpdatePromptContent(m_Ds, prompt)

            LogHandler.ShowInfo(GetType(UcPromptEdit), "Speichervorgang erfolgreich")
        Catch ex As Exception
            LogHandler.ShowError(GetType(UcPromptEdit), "Fehler beim Speichervorgang.", ex)
        End Try
    End Sub

    Private Sub CmdClose_OnClick(sender As Object, e As RoutedEventArgs)
        ' Closes whichever window hosts this control.
        Dim win = Window.GetWindow(Me)
        win.Close()
    End Sub

End Class
