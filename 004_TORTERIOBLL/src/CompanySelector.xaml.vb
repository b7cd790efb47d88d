' Shows a modal choice of a company, optionally narrowed by trade (gewerk), together with one
' contact person and one mailbox of that company, read back through FirmaId, AnsprechpartnerId and
' PostfachId after OK. The constructor fills the trade and company lists first, then selects
' trade, company, contact and mailbox in that order. Changing the trade re-filters the company
' view m_Firmen, and a positive company selection reloads the contact and mailbox lists. In PNR
' mode the company combo yields its PNR column, and the other two combos stay disabled and
' unfilled.
Imports System.Windows

''' <summary>
''' Interaktionslogik für CompanySelector.xaml
''' </summary>
Partial Public Class CompanySelector
    Inherits System.Windows.Window

    Public GewerkFilter As String
    Dim m_ds As XMLStructure.TORTERIODataSource
    ''' <summary>
    ''' Company list view. With a fixed trade it is a detached copy holding only that trade's rows,
    ''' so later filters cannot widen it.
    ''' </summary>
    Private WithEvents m_Firmen As System.Data.DataView
    Private WithEvents m_Gewerke As System.Data.DataView
    Dim m_usePNR As Boolean
    Dim m_IsLoaded As Boolean = False

    ReadOnly Property FirmaId As Object
        Get
            Return cmbComp.SelectedValue
        End Get
    End Property

    ReadOnly Property AnsprechpartnerId As Object
        Get
            ' DBNull and -1 both mean none: -1 is the AutoId of the "Bitte wählen..." row that
            ' LoadAnprechpartner puts first.
            If Not IsDBNull(cmbAnsp.SelectedValue) AndAlso Not cmbAnsp.SelectedValue = -1 Then
                Return cmbAnsp.SelectedValue
            End If
            Return Nothing
        End Get
    End Property

    ReadOnly Property PostfachId As Object
        Get
            If Not IsDBNull(cmbPost.SelectedValue) AndAlso Not cmbPost.SelectedValue = -1 Then
                Return cmbPost.SelectedValue
            End If
            Return Nothing
        End Get
    End Property

#Region "Methods"
    Public Sub New(ByVal firmaId As Object, ByVal ansprechId As Integer?, ByVal postId As Integer?, ByVal defaultGewerkFilter As String, usePNR As Boolean)
        MyBase.New()

        ' Dieser Aufruf ist für den Designer erforderlich.
        InitializeComponent()

        ' Fügen Sie Initialisierungen nach dem InitializeComponent()-Aufruf hinzu.

        GewerkFilter = If(defaultGewerkFilter = "", Nothing, defaultGewerkFilter)
        m_ds = XMLStructure.XMLProject.ActiveProject.GetDataSource(My.Settings.DataSource)

        m_usePNR = usePNR
        ' LoadAnprechpartner fills nothing in PNR mode, so contact and mailbox are switched off.
        If usePNR Then
            cmbComp.SelectedValuePath = "PNR"
            cmbAnsp.IsEnabled = False
            cmbPost.IsEnabled = False
        End If

        LoadGewerke()
        LoadFirmen()
        cmbComp.HiddenColumns = "firmenid;firmenname;gewerk;pnr;geloescht;gewerk_sort"
        cmbAnsp.HiddenColumns = cmbComp.HiddenColumns
        cmbPost.HiddenColumns = cmbComp.HiddenColumns

        ' An empty or Nothing default (VB compares Nothing equal to "") leaves GewerkFilter
        ' Nothing and selects the "Alle Gewerke" row. A default of "Elektro" selects the row
        ' LoadGewerke kept for it.
        cmbGewerk.SelectedValue = If(defaultGewerkFilter = String.Empty, If(GewerkFilter, "Alle Gewerke"), defaultGewerkFilter)

        ' Company goes before contact and mailbox, because LoadAnprechpartner builds their lists
        ' for the chosen company.
        cmbComp.SelectedValue = If(Not IsDBNull(firmaId), firmaId, DBNull.Value)
        cmbAnsp.SelectedValue = If(ansprechId.HasValue, ansprechId.Value, DBNull.Value)
        cmbPost.SelectedValue = If(postId.HasValue, postId.Value, DBNull.Value)

    End Sub

    Public Overrides Function ToString() As String
        ' For example, company 12, contact 5 and mailbox 7 give "12;5;7".
        Return cmbComp.SelectedValue.ToString & ";" & cmbAnsp.SelectedValue.ToString & ";" & cmbPost.SelectedValue.ToString
    End Function

    ''' <summary>
    ''' Lädt eine kopierte Liste der Gewerke, damit auch Kein Gewerk angezeigt werden kann
    ''' </summary>
    Private Sub LoadGewerke()
        Dim TabGewerke As System.Data.DataTable = FMFirmen.GetGewerke(m_ds)
        For Each row In TabGewerke.Rows
            ' Blank or null trades get a visible label, and LoadFirmen uses the same label so
            ' trade filters match.
            If row("gewerk").ToString = "" Then
                row("gewerk") = "(Kein Gewerk)"
            End If
        Next
        m_Gewerke = TabGewerke.DefaultView


        If Not String.IsNullOrEmpty(GewerkFilter) Then
            m_Gewerke.RowFilter = String.Format("isnull(gewerk,'') = '{0}'", GewerkFilter)
            m_Gewerke = m_Gewerke.ToTable.DefaultView
            cmbGewerk.ItemsSource = m_Gewerke
        Else
            ' Without a fixed trade, "Alle Gewerke" goes first, and cmbGewerk_SelectionChanged
            ' maps it to the wildcard '*'.
            Dim row As System.Data.DataRow = TabGewerke.NewRow
            row("gewerk") = "Alle Gewerke"
            TabGewerke.Rows.InsertAt(row, 0)
            cmbGewerk.ItemsSource = m_Gewerke
        End If


    End Sub

    Private Sub LoadFirmen()

        Dim Tab As System.Data.DataTable = FMFirmen.GetAlleFirmenWoUserBerechtigt(m_ds, True, PlugInLib.PlugInManager.Instance.SecurityProvider)
        For Each row In Tab.Rows
            If row("gewerk").ToString = "" Then
                row("gewerk") = "(Kein Gewerk)"
            End If
        Next
        Tab.Columns("firmenid").Caption = "Id"
        Tab.Columns("firma").Caption = "Name"
        Tab.Columns("wirtschaftskoerper").Caption = "Wirtschaftskörper"
        Tab.Columns("uidnummer").Caption = "UID-Nummer"
        Tab.Columns("plz").Caption = "PLZ"
        Tab.Columns("ort").Caption = "Ort"
        Tab.Columns("adresse").Caption = "Adresse"
        ' gewerk_sort is added empty, so every row holds null there and the sort below orders by
        ' firma alone.
        Tab.Columns.Add("gewerk_sort")

        Tab.Columns.Remove("liegid")
        Tab.Columns.Remove("auswahl")

        If Tab IsNot Nothing Then
            m_Firmen = Tab.DefaultView
            ' No trade filter gives the pattern '*', which matches every row; a fixed trade keeps
            ' only rows equal to it, and the copy below makes that permanent.
            m_Firmen.RowFilter = String.Format("isnull(gewerk,'') like '{0}'", If(GewerkFilter, "*"))
            m_Firmen.Sort = "gewerk_sort, firma"

            If GewerkFilter IsNot Nothing Then
                m_Firmen = m_Firmen.ToTable.DefaultView
            End If
            cmbComp.ItemsSource = m_Firmen
        End If

    End Sub

    Private Sub cmbComp_SelectionChanged(sender As Object, e As System.Windows.Controls.SelectionChangedEventArgs)
        ' Null counts as 0. Only a positive value loads contacts and mailboxes, and anything else
        ' empties both lists.
        If If(IsDBNull(cmbComp.SelectedValue), 0, cmbComp.SelectedValue) > 0 Then
            LoadAnprechpartner()
        Else
            cmbAnsp.ItemsSource = Nothing
            cmbPost.ItemsSource = Nothing
        End If
    End Sub

    Private Sub LoadAnprechpartner()

        If Not m_usePNR Then

            ' Contacts and mailboxes share one lookup, split by AnsprechpartnerTyp, and each list
            ' gets the -1 placeholder at index 0.
            Dim AnspTab As System.Data.DataTable = FMFirmen.GetAnsprechpartnerByFirmenID(m_ds, If(IsDBNull(cmbComp.SelectedValue), 0, cmbComp.SelectedValue), FMFirmen.AnsprechpartnerTyp.Ansprechpartner)
            Dim NewRow As System.Data.DataRow = AnspTab.NewRow
            NewRow("Ansprechperson") = "Bitte wählen..."
            NewRow("AutoId") = -1
            AnspTab.Rows.InsertAt(NewRow, 0)
            cmbAnsp.ItemsSource = AnspTab.DefaultView

            Dim PostTab As System.Data.DataTable = FMFirmen.GetAnsprechpartnerByFirmenID(m_ds, If(IsDBNull(cmbComp.SelectedValue), 0, cmbComp.SelectedValue), FMFirmen.AnsprechpartnerTyp.Postfach)
            NewRow = PostTab.NewRow
            NewRow("Ansprechperson") = "Bitte wählen..."
            NewRow("AutoId") = -1
            PostTab.Rows.InsertAt(NewRow, 0)
            cmbPost.ItemsSource = PostTab.DefaultView

        End If

    End Sub

    Private Sub btnOK_Click(sender As Object, e As RoutedEventArgs) Handles btnOK.Click
        Me.DialogResult = True
        Me.Close()
    End Sub

    Private Sub btnCancel_Click(sender As Object, e As RoutedEventArgs) Handles btnCancel.Click
        Me.DialogResult = False
        Me.Close()
    End Sub

    Private Sub CompanySelector_Loaded(sender As Object, e As RoutedEventArgs) Handles Me.Loaded
        m_IsLoaded = True
    End Sub

    Private Sub cmbGewerk_SelectionChanged(sender As Object, e As System.Windows.Controls.SelectionChangedEventArgs)
        ' The sort is dropped, and the picked trade becomes a LIKE pattern on gewerk, with "Alle
        ' Gewerke" turned into '*'.
        m_Firmen.Sort = ""
        Dim selectedValue As String = String.Format("{0}", cmbGewerk.SelectedValue)
        m_Firmen.RowFilter = String.Format("gewerk like '{0}'", If(selectedValue = "Alle Gewerke", "*", selectedValue))
    End Sub

#End Region

End Class
