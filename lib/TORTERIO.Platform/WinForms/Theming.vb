Namespace TORTERIO.TORTERIO_Theming

    ''' <summary>Farben des Programmdesigns.</summary>
    Public Class Theme
        Public Property AccentColor As Color = Color.FromArgb(0, 99, 177)
        Public Property InfoColor As Color = Color.FromArgb(255, 242, 204)
        Public Property HeaderForeColor As Color = Color.White
        Public Property AlternatingRowColor As Color = Color.FromArgb(242, 242, 242)
    End Class

    Public Class Theming
        ''' <summary>Das aktive Design; das Programm kann es ersetzen, bevor Fenster geöffnet werden.</summary>
        Public Shared Property CurrentTheme As New Theme
    End Class

    ''' <summary>DataGridView im Programmdesign: Spaltenköpfe in der Akzentfarbe, abwechselnde Zeilen, doppelt gepuffert.</summary>
    Public Class TORTERIO_DataGridView
        Inherits DataGridView

        Private Shared ReadOnly m_OnMono As Boolean = Type.GetType("Mono.Runtime") IsNot Nothing

        Public Sub New()
            DoubleBuffered = True
            EnableHeadersVisualStyles = False
            ColumnHeadersDefaultCellStyle = New TORTERIO_ColumnHeadersDefaultCellStyleDG
            RowHeadersDefaultCellStyle = New TORTERIO_RowHeadersDefaultCellStyleDG
            AlternatingRowsDefaultCellStyle = New TORTERIO_AlternatingRowsDefaultCellStyleDG
        End Sub

        ''' <summary>
        ''' Monos Auswahlzellen zeigen den gespeicherten Wert; wie unter .NET wird hier der Text seines Eintrags
        ''' (DisplayMember zum ValueMember aus der DataSource der Spalte) gezeigt.
        ''' </summary>
        Protected Overrides Sub OnCellFormatting(e As DataGridViewCellFormattingEventArgs)
            MyBase.OnCellFormatting(e)
            Dim col = TryCast(Me.Columns.Item(e.ColumnIndex), DataGridViewComboBoxColumn)
            If Not m_OnMono OrElse col Is Nothing OrElse col.DataSource Is Nothing OrElse e.Value Is Nothing OrElse
               String.IsNullOrEmpty(col.ValueMember) OrElse String.IsNullOrEmpty(col.DisplayMember) Then Return
            For Each entry In ListBindingHelper.GetList(col.DataSource)
                Dim props = ComponentModel.TypeDescriptor.GetProperties(entry)
                If Equals(props.Find(col.ValueMember, True)?.GetValue(entry), e.Value) Then
                    e.Value = props.Find(col.DisplayMember, True)?.GetValue(entry)
                    e.FormattingApplied = True
                    Return
                End If
            Next
        End Sub
    End Class

    ''' <summary>Zellformat der Spaltenköpfe im Programmdesign.</summary>
    Public Class TORTERIO_ColumnHeadersDefaultCellStyleDG
        Inherits DataGridViewCellStyle

        Public Sub New()
            BackColor = Theming.CurrentTheme.AccentColor
            ForeColor = Theming.CurrentTheme.HeaderForeColor
            SelectionBackColor = Theming.CurrentTheme.AccentColor
            SelectionForeColor = Theming.CurrentTheme.HeaderForeColor
            Alignment = DataGridViewContentAlignment.MiddleLeft
            WrapMode = DataGridViewTriState.True
        End Sub
    End Class

    ''' <summary>Zellformat der Zeilenköpfe im Programmdesign.</summary>
    Public Class TORTERIO_RowHeadersDefaultCellStyleDG
        Inherits DataGridViewCellStyle

        Public Sub New()
            BackColor = Theming.CurrentTheme.AccentColor
            ForeColor = Theming.CurrentTheme.HeaderForeColor
            SelectionBackColor = ControlPaint.Dark(Theming.CurrentTheme.AccentColor)
            SelectionForeColor = Theming.CurrentTheme.HeaderForeColor
        End Sub
    End Class

    ''' <summary>Zellformat jeder zweiten Zeile im Programmdesign.</summary>
    Public Class TORTERIO_AlternatingRowsDefaultCellStyleDG
        Inherits DataGridViewCellStyle

        Public Sub New()
            BackColor = Theming.CurrentTheme.AlternatingRowColor
        End Sub
    End Class

    ''' <summary>
    ''' Link-Spalte im Programmdesign. Die Farben setzt sie, sobald sie in einem Grid steht (Monos Link-Spalte
    ''' nimmt sie ohne Grid nicht an); was der Designer danach setzt, gilt.
    ''' </summary>
    Public Class TORTERIO_LinkColumn
        Inherits DataGridViewLinkColumn

        ''' <summary>Setzt die Vorlagenzelle (Monos Spalten-Setter greifen vor dem Einfügen auf die Zeilen des Grids zu).</summary>
        Public Sub New()
            Dim t As DataGridViewLinkCell = CType(CellTemplate, DataGridViewLinkCell)
            t.LinkColor = Theming.CurrentTheme.AccentColor
            t.ActiveLinkColor = ControlPaint.Dark(Theming.CurrentTheme.AccentColor)
            t.VisitedLinkColor = Theming.CurrentTheme.AccentColor
            t.LinkBehavior = LinkBehavior.HoverUnderline
            t.TrackVisitedState = False
        End Sub
    End Class

    ''' <summary>ListView im Programmdesign (doppelt gepuffert, Detailansicht mit Gitterlinien).</summary>
    Public Class TORTERIO_ListView
        Inherits ListView

        Public Sub New()
            DoubleBuffered = True
            GridLines = True
        End Sub
    End Class

    ''' <summary>TreeView im Programmdesign (doppelt gepuffert, Auswahl in der Akzentfarbe).</summary>
    Public Class TORTERIO_TreeView
        Inherits TreeView

        Public Sub New()
            DoubleBuffered = True
            HideSelection = False
            DrawMode = TreeViewDrawMode.OwnerDrawText
        End Sub

        Protected Overrides Sub OnDrawNode(e As DrawTreeNodeEventArgs)
            If (e.State And TreeNodeStates.Selected) <> 0 Then
                Using b As New SolidBrush(Theming.CurrentTheme.AccentColor)
                    e.Graphics.FillRectangle(b, e.Bounds)
                End Using
                TextRenderer.DrawText(e.Graphics, e.Node.Text, If(e.Node.NodeFont, Font), e.Bounds, Theming.CurrentTheme.HeaderForeColor, TextFormatFlags.VerticalCenter)
            Else
                e.DrawDefault = True
            End If
            MyBase.OnDrawNode(e)
        End Sub
    End Class

End Namespace
