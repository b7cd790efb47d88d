' A dialog for choosing an area, an upper category and a lower category, with optional preset IDs.
' Areas are loaded per current user from the data source. Choosing an area rebuilds the
' upper-category list. Each upper-category entry carries its own lower categories, and selecting
' it hands that list to the third combo box. The three selections are read back through BereichID,
' OberkategorieID and UnterkategorieID, or as one semicolon-joined string through ToString.
Imports System.Collections.ObjectModel
Imports System.Windows
Imports System.Windows.Controls
Imports Secure.Interface
Imports TORTERIO.PlugInLib
Imports TORTERIO.XMLStructure

''' <summary>
''' The nested ATVKategorie is a two-level tree node: upper categories hold their lower categories
''' in SubKategorien, which cmbUKat binds to directly.
''' </summary>
Public Class AuftragKategorieSelector
    ''' <summary>
    ''' Klasse zur Darstellung eines Kategorieeintrags im Konfigtool
    ''' </summary>
    Private Class ATVKategorie
        Implements System.ComponentModel.INotifyPropertyChanged

        ''' <summary>
        ''' Name der Kategorie
        ''' </summary>
        Private m_Name As String
        Public Property Name As String
            Get
                Return m_Name
            End Get
            Set
                m_Name = Value
                OnPropertyChanged("Name")
            End Set
        End Property

        ''' <summary>
        ''' ID der Kategorie
        ''' </summary>
        Private m_ID As Integer
        Public Property ID As Integer
            Get
                Return m_ID
            End Get
            Set
                m_ID = Value
                OnPropertyChanged("ID")
            End Set
        End Property

        ''' <summary>
        ''' Unterkategorien
        ''' </summary>
        Dim m_SubKategorien As List(Of ATVKategorie)
        Public Property SubKategorien As List(Of ATVKategorie)
            Get
                Return m_SubKategorien
            End Get
            Set
                m_SubKategorien = Value
                OnPropertyChanged("SubKategorien")
            End Set
        End Property

        Public Event PropertyChanged As System.ComponentModel.PropertyChangedEventHandler Implements System.ComponentModel.INotifyPropertyChanged.PropertyChanged
        ''' <summary>
        ''' Raises PropertyChanged with the given property name so that WPF bindings on ID, Name and
        ''' SubKategorien refresh when a setter runs.
        ''' </summary>
        Private Sub OnPropertyChanged(ByVal propertyName As String)
            RaiseEvent PropertyChanged(Me, New System.ComponentModel.PropertyChangedEventArgs(propertyName))
        End Sub

        Public Sub New()

        End Sub

    End Class

    ''' <summary>
    ''' Resolved once in the constructor from the active project, using the data source name in the
    ''' settings; every load in the dialog queries through it.
    ''' </summary>
    Private m_ds As TORTERIODataSource

    ''' <summary>
    ''' Holds the list built by LoadKategorien; it is replaced as a whole on each area change rather
    ''' than edited in place.
    ''' </summary>
    Private Property OKategorien As ObservableCollection(Of ATVKategorie)


    ''' <summary>
    ''' Erstellt ein neues Kategorieauswahlfenster.
    ''' </summary>
    ''' <param name="bereichID">Kategoriebereich, der ausgewählt werden soll</param>
    ''' <param name="oberkategorieID">Oberkategorie, die ausgewählt werden soll</param>
    ''' <param name="unterkategorieID">Unterkategorie, die ausgewählt werden soll</param>
    Public Sub New(bereichID As Integer?, oberkategorieID As Integer?, unterkategorieID As Integer?)

        ' Dieser Aufruf ist erforderlich für den Designer.
        InitializeComponent()

        ' Fügen Sie Initialisierungen nach dem InitializeComponent()-Aufruf hinzu.
        m_ds = XMLProject.ActiveProject.GetDataSource(My.Settings.DataSource)

        ' The area is preset before the category presets because changing the area reloads the
        ' upper categories and resets them to index 0. A category preset applied earlier would be
        ' overwritten.
        LoadBereiche()
        'Vorauswahl Folder
        cmbBereich.SelectedValue = bereichID
        If oberkategorieID.HasValue Then
            cmbOKat.SelectedValue = oberkategorieID
        End If
        If unterkategorieID.HasValue Then
            cmbUKat.SelectedValue = unterkategorieID
        End If
    End Sub

    ''' <summary>
    ''' Joins the three selected values with semicolons, so area 3, upper category 5 and lower
    ''' category 12 give "3;5;12".
    ''' </summary>
    Public Overrides Function ToString() As String
        Return cmbBereich.SelectedValue.ToString & ";" & cmbOKat.SelectedValue.ToString & ";" & cmbUKat.SelectedValue.ToString
    End Function

    ''' <summary>
    ''' Lädt die Bereiche in die Kategorieauswahl
    ''' </summary>
    Private Sub LoadBereiche()
        ' The current user's ID is passed in, so the area list can differ per user. If the query
        ' returns Nothing, the combo box keeps its previous items.
        Dim dtBereiche As DataTable = FMAuftragsverwaltung.GetBereiche(m_ds, PlugInManager.Instance.SecurityProvider.CurrentUser.ID)
        If dtBereiche IsNot Nothing Then
            cmbBereich.ItemsSource = dtBereiche.DefaultView
        End If
    End Sub

    ''' <summary>
    ''' Lädt die Untergkategorien in die Kategorieauswahl
    ''' </summary>
    Private Sub LoadKategorien(bereichID As Integer)
        ' Categories of the chosen area supply the upper categories and their children. Area 0
        ' supplies the categories that have no upper category.
        Dim Kategorien = FMAuftragsverwaltung.GetKategorien(m_ds, PlugInManager.Instance.SecurityProvider, bereichID)

        Dim OberKategorien = FMAuftragsverwaltung.GetKategorien(m_ds, PlugInManager.Instance.SecurityProvider, 0)

        ' Maps each row flagged as an upper category (a null flag counts as false) to the rows
        ' whose okategorie equals its id, compared as strings. With id 5, every row with
        ' okategorie "5" becomes a child. The child query is evaluated lazily when SubKategorien
        ' is built.
        Dim Kats As Dictionary(Of DataRow, EnumerableRowCollection(Of DataRow)) = (From row In Kategorien.AsEnumerable() Where FMCommon.CheckDBNull(Of Boolean)(row("ISOkategorie"), False) Select row).ToDictionary(
        Function(row) row,
        Function(row) From kat In Kategorien.AsEnumerable Where kat("okategorie").ToString = row("id").ToString)

        ' Keeps area-0 rows that are not upper categories, have no okategorie and are not
        ' positions. These become the children of the "no upper category" entry.
        Dim ATVKats = From row In OberKategorien.AsEnumerable() Where row("ISOkategoriebool") = False AndAlso Not FMCommon.IsSomething(row("okategorie")) AndAlso row("ispos") = False

        Dim OKats As New List(Of ATVKategorie)

        ' This entry is always first and has ID 0, so SelectedIndex 0 after an area change selects
        ' it, and OberkategorieID turns it into Nothing.
        Dim ATVKatNo As New ATVKategorie()
        With ATVKatNo
            .ID = 0
            .Name = "Keine Oberkategorie"
            .SubKategorien = (From urow In ATVKats
                              Select New ATVKategorie() With {
                              .ID = urow.Item("id"),
                              .Name = urow.Item("Kategorie")}).ToList
        End With
        OKats.Add(ATVKatNo)

        ' One entry is added per upper category, in dictionary order, each with its lower
        ' categories converted into ATVKategorie nodes.
        For Each kat In Kats
            Dim ATVKat As New ATVKategorie()
            With ATVKat
                .ID = kat.Key("id")
                .Name = kat.Key("Kategorie")
                .SubKategorien = (From urow In kat.Value
                                  Select New ATVKategorie() With {
                                  .ID = urow.Item("id"),
                                  .Name = urow.Item("Kategorie")}).ToList
            End With
            OKats.Add(ATVKat)

        Next
        OKategorien = New ObservableCollection(Of ATVKategorie)(OKats)
        cmbOKat.ItemsSource = OKategorien
    End Sub

    ''' <summary>
    ''' Bereich geändert --> Neu laden
    ''' </summary>
    Private Sub cmbBereich_SelectionChanged(sender As Object, e As SelectionChangedEventArgs)
        Dim selected = cmbBereich.SelectedValue
        Try
            ' Items come from a DataView, so AddedItems(0) is a row view indexed by column name. A
            ' missing or null id clears both category lists instead of loading.
            If e.AddedItems.Count > 0 AndAlso FMCommon.IsSomething(e.AddedItems(0)("id")) Then
                LoadKategorien(e.AddedItems(0)("id"))
                cmbOKat.SelectedIndex = 0
            Else
                cmbOKat.ItemsSource = Nothing
                cmbUKat.ItemsSource = Nothing
            End If
        Catch ex As Exception
            ' Any failure while loading is logged rather than propagated, and the combo boxes stay
            ' as they were at the point of failure.
            LogHandler.LogError(Me.GetType, "AuftragKategorieSelector", ex)
        End Try
    End Sub

    Public ReadOnly Property BereichID As Integer?
        Get
            ' Returns Nothing when no row is selected or when the selected row's id is 0;
            ' otherwise it returns the row's id.
            If TypeOf cmbBereich.SelectedItem Is Integer OrElse cmbBereich.SelectedItem("id") = 0 Then
                Return Nothing
            End If
            Return cmbBereich.SelectedItem("id")
        End Get
    End Property

    ''' <summary>
    ''' Oberkategorie geändert --> Unterkategorien anpassen
    ''' </summary>
    Private Sub cmbOKat_SelectionChanged(sender As Object, e As SelectionChangedEventArgs)
        ' Binds the lower-category list to the children of the selected upper-category node.
        ' Changing the upper category therefore replaces the available lower categories.
        cmbUKat.ItemsSource = CType(cmbOKat.SelectedItem, AuftragKategorieSelector.ATVKategorie).SubKategorien
    End Sub

    Public ReadOnly Property OberkategorieID As Integer?
        Get
            Try
                ' Reads id through late binding. An id of 0, which is the "Keine Oberkategorie"
                ' entry, and any exception raised by the lookup both yield Nothing.
                Dim value = cmbOKat.SelectedValue.id
                If value <> 0 Then
                    Return value
                End If
                Return Nothing
            Catch ex As Exception
                Return Nothing
            End Try
        End Get
    End Property

    Public ReadOnly Property UnterkategorieID As Integer?
        Get
            Try
                ' A plain Integer value is returned unchanged, including 0. Only values read
                ' through the id member map 0 to Nothing.
                If TypeOf cmbUKat.SelectedValue Is Integer Then
                    Return CInt(cmbUKat.SelectedValue)
                End If
                Dim value = cmbUKat.SelectedValue.id
                If value <> 0 Then
                    Return value
                End If
                Return Nothing
            Catch ex As Exception
                Return Nothing
            End Try
        End Get
    End Property

    ''' <summary>
    ''' Bestätigen --> Dialog schließen
    ''' </summary>
    Private Sub btnOK_Click(sender As Object, e As RoutedEventArgs) Handles btnOK.Click
        ' True marks the selection as confirmed for the code that showed the dialog; the cancel
        ' button sets False instead.
        DialogResult = True
        Close()
    End Sub

    ''' <summary>
    ''' Abbrechen --> Dialog schließen
    ''' </summary>
    Private Sub btnCancel_Click(sender As Object, e As RoutedEventArgs) Handles btnCancel.Click
        DialogResult = False
        Close()
    End Sub

    Private m_IsLoaded As Boolean = False

    Private Sub AuftragKategorieSelector_Loaded(sender As Object, e As RoutedEventArgs) Handles Me.Loaded
        m_IsLoaded = True
    End Sub
End Class
