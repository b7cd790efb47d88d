' Provides a WPF user control for picking several RKVIDs of Liegenschaften, Objekte or both,
' together with its view model. A shared change callback copies each dependency property set on
' the control (data source, RKV type, included IDs, selection) into the view model property of the
' same name, using reflection. The view model loads a DataTable from the FM layers for the current
' type, trims it to the included ID prefixes and turns the rows into checkable FilterRKVID items.
' A Prism command opens a modal multi-select dialog prefilled with the current selection, and the
' returned IDs are written back onto the items, from which the selected list is computed.
Imports System.ComponentModel
Imports System.Windows
Public Class ucMultiObjektLiegenschaftSelector
    Inherits System.Windows.Controls.UserControl

    Sub New()

        ' Dieser Aufruf ist für den Designer erforderlich.
        InitializeComponent()
        ' Fügen Sie Initialisierungen nach dem InitializeComponent()-Aufruf hinzu.
        Me.DataContext = New ucMultiObjektLiegenschaftSelectorViewModel
    End Sub

    ''' <summary>
    ''' Chooses which FM layer query GetRKVItems runs; Liegenschaft is the enum's default value,
    ''' matching the view model's initial m_RKVType.
    ''' </summary>
    Public Enum RKVIDType
        Liegenschaft
        Objekt
        LiegenschaftAndObjekt
    End Enum

    ''' <summary>
    ''' Die Liste der RKVIDs auf die beschraenkt werden soll
    ''' </summary>
    Public Shared Property IncludedRKVIDsProperty As DependencyProperty = DependencyProperty.Register("IncludedRKVIDs",
                GetType(List(Of String)),
                GetType(ucMultiObjektLiegenschaftSelector), New FrameworkPropertyMetadata(AddressOf DepPropChanged))
    ''' <summary>
    ''' Each string in the list acts as a prefix: rows whose RKVID starts with any entry are kept;
    ''' Nothing means no filtering.
    ''' </summary>
    Public Property IncludedRKVIDs() As List(Of String)
        Get
            Return Me.GetValue(IncludedRKVIDsProperty)
        End Get
        Set(ByVal value As List(Of String))
            Me.SetValue(IncludedRKVIDsProperty, value)
        End Set
    End Property

    ''' <summary>
    ''' das ISHDS der Multimandanten
    ''' </summary>
    Public Property DS() As TORTERIO.XMLStructure.TORTERIODataSource
        Get
            Return Me.GetValue(DSProperty)
        End Get
        Set(ByVal value As TORTERIO.XMLStructure.TORTERIODataSource)
            Me.SetValue(DSProperty, value)
        End Set
    End Property
    Public Shared Property DSProperty As DependencyProperty = DependencyProperty.Register("DS",
               GetType(TORTERIO.XMLStructure.TORTERIODataSource),
               GetType(ucMultiObjektLiegenschaftSelector), New FrameworkPropertyMetadata(AddressOf DepPropChanged))

    ''' <summary>
    ''' Die Art der RKVIDs, die zur Auswahl angeboten werden.
    ''' </summary>
    Public Property RKVType() As RKVIDType
        Get
            Return Me.GetValue(RKVTypeProperty)
        End Get
        Set(ByVal value As RKVIDType)
            Me.SetValue(RKVTypeProperty, value)
        End Set
    End Property
    Public Shared Property RKVTypeProperty As DependencyProperty = DependencyProperty.Register("RKVType",
                GetType(RKVIDType),
                GetType(ucMultiObjektLiegenschaftSelector), New FrameworkPropertyMetadata(AddressOf DepPropChanged))

    ''' <summary>
    ''' Die ausgewählten RKVIDs
    ''' </summary>
    Public Property SelectedRKVIDs() As List(Of String)
        Get
            ' The dependency property is not read here; the list is computed from the view model's
            ' checked items, so it reflects choices made in the dialog.
            Dim vm As ucMultiObjektLiegenschaftSelectorViewModel = Me.DataContext
            Return vm.SelectedRKVIDs
        End Get
        Set(ByVal value As List(Of String))
            ' Setting goes through the dependency property so that DepPropChanged forwards the
            ' value to the view model.
            Me.SetValue(SelectedRKVIDsProperty, value)
        End Set
    End Property
    Public Shared ReadOnly Property SelectedRKVIDsProperty As DependencyProperty = DependencyProperty.Register("SelectedRKVIDs",
            GetType(List(Of String)),
            GetType(ucMultiObjektLiegenschaftSelector), New FrameworkPropertyMetadata(AddressOf DepPropChanged))

    ''' <summary>
    ''' Die Bindung der PropertyChanged ins viewmodel
    ''' </summary>
    Public Shared Sub DepPropChanged(ByVal s As System.Windows.DependencyObject, ByVal e As System.Windows.DependencyPropertyChangedEventArgs)
        Dim uc As ucMultiObjektLiegenschaftSelector = CType(s, ucMultiObjektLiegenschaftSelector)
        ' Looks up a view model property with exactly the dependency property's name and assigns
        ' the control's current value; every registered name must exist on the DataContext,
        ' otherwise GetProperty yields Nothing and this line throws. WPF calls this only when the
        ' value actually changes.
        uc.DataContext.GetType().GetProperty(e.Property.Name).SetValue(uc.DataContext, uc.GetValue(e.Property))
    End Sub

End Class

Public Class ucMultiObjektLiegenschaftSelectorViewModel
    Implements INotifyPropertyChanged

    ''' <summary>
    ''' One checkable entry of the selection list; ToString returns Name, so a list showing items
    ''' without a template displays the name.
    ''' </summary>
    Public Class FilterRKVID
        Implements INotifyPropertyChanged

        Private m_LiegID As String
        Private m_Name As String
        Private m_Selected As Boolean

        Public Property Name() As String
            Get
                Return m_Name
            End Get
            Set(ByVal value As String)
                m_Name = value
                OnPropertyChanged("Name")
            End Set
        End Property

        Public Property RKVID() As String
            Get
                Return m_LiegID
            End Get
            Set(ByVal value As String)
                m_LiegID = value
                OnPropertyChanged("LiegID")
            End Set
        End Property

        Public Property Selected() As Boolean
            Get
                Return m_Selected
            End Get
            Set(ByVal value As Boolean)
                m_Selected = value
                OnPropertyChanged("Selected")
            End Set
        End Property

        Public Overrides Function ToString() As String
            Return Name
        End Function

        Public Event PropertyChanged As PropertyChangedEventHandler Implements INotifyPropertyChanged.PropertyChanged
        Private Sub OnPropertyChanged(ByVal propertyName As String)
            RaiseEvent PropertyChanged(Me, New PropertyChangedEventArgs(propertyName))
        End Sub
    End Class

    ''' <summary>
    ''' Default data source taken from the active project by the name in the settings; it is
    ''' replaced when the control's DS property changes.
    ''' </summary>
    Private m_DS As TORTERIO.XMLStructure.TORTERIODataSource = TORTERIO.XMLStructure.XMLProject.ActiveProject.GetDataSource(My.Settings.DataSource)
    Private m_Items As List(Of FilterRKVID)

    Private m_RKVType As ucMultiObjektLiegenschaftSelector.RKVIDType
    Private _IncludedRKVIDs As List(Of String)
    Public Property IncludedRKVIDs As List(Of String)
        Get
            Return _IncludedRKVIDs
        End Get
        Set(ByVal Value As List(Of String))
            _IncludedRKVIDs = Value
            ' Setting the filter reloads the items from a fresh query, which resets every Selected
            ' flag to False; RKVType and DS do not reload on their own, so they should be set
            ' before this.
            Me.Items = GetItems()
            OnPropertyChanged("IncludedRKVIDs")
        End Set
    End Property

    ''' <summary>
    ''' Always executable; any exception from the dialog is shown through LogHandler instead of
    ''' reaching the UI.
    ''' </summary>
    Public ReadOnly Property CommandOpenDialog As New Microsoft.Practices.Prism.Commands.DelegateCommand(Of Object)(AddressOf OnOpenDialog, AddressOf OnCanOpenDialog)
    Private Function OnCanOpenDialog(ByVal param As Object) As Boolean
        Return True
    End Function
    Private Sub OnOpenDialog(ByVal param As Object)
        Try
            OpenSelectionDialog()
        Catch ex As Exception
            LogHandler.ShowError(Me.GetType, "Fehler beim Öffnen der Auswahl", ex)
        End Try
    End Sub

    Property DS() As TORTERIO.XMLStructure.TORTERIODataSource
        Get
            Return m_DS
        End Get
        Set(ByVal value As TORTERIO.XMLStructure.TORTERIODataSource)
            m_DS = value
            OnPropertyChanged("DS")
        End Set
    End Property

    Property Items() As List(Of FilterRKVID)
        Get
            ' The lazy load on first read uses whatever RKVType, DS and IncludedRKVIDs hold at
            ' that moment.
            If m_Items Is Nothing Then
                m_Items = GetItems()
            End If
            Return m_Items
        End Get
        Set(ByVal value As List(Of FilterRKVID))
            m_Items = value
            OnPropertyChanged("Items")
        End Set
    End Property

    Property RKVType() As ucMultiObjektLiegenschaftSelector.RKVIDType
        Get
            Return m_RKVType
        End Get
        Set(ByVal value As ucMultiObjektLiegenschaftSelector.RKVIDType)
            m_RKVType = value
            OnPropertyChanged("Type")
        End Set
    End Property


    Private m_SelectedRKVIDs As List(Of String)
    Property SelectedRKVIDs() As List(Of String)
        Get
            ' Computed on each read; items A (checked), B and C (checked) give {A, C}. Reading can
            ' trigger the lazy load of Items.
            Return Items.Where(Function(rkv) rkv.Selected = True).Select(Function(rkv) rkv.RKVID).ToList
        End Get
        Set(ByVal value As List(Of String))
            m_SelectedRKVIDs = value
            OnPropertyChanged("SelectedRKVIDs")
        End Set
    End Property
    Public Sub OpenSelectionDialog()
        Dim spalten As New dtSpalten

        ' Arguments are the internal column name, header, bound data column, width and sizing
        ' mode; the bindings rely on the column names normalized in GetRKVItems.
        spalten.AddNeueSpalte("colLiegID", "RKVID", "rkvid", 80, DataGridViewAutoSizeColumnMode.None)
        spalten.AddNeueSpalte("colLiegenschaft", "Name", "NAME", 180, DataGridViewAutoSizeColumnMode.Fill)
        ' A fresh table is queried instead of reusing Items; the added CheckCol carries the
        ' current selection into the dialog.
        Dim rkvDatatable As DataTable = GetRKVItems()
        rkvDatatable.Columns.Add("CheckCol", GetType(Boolean))
        For Each rkv In rkvDatatable.Rows
            ' DataRow column lookup falls back to a case-insensitive match, so "checkcol" finds
            ' "CheckCol" and "RKVID" finds a column named "rkvid".
            rkv("checkcol") = (From ulrkvid In Me.SelectedRKVIDs Where ulrkvid = rkv("RKVID") Select ulrkvid).Any
        Next

        Dim liegtab As FAuswahl = New FAuswahl(m_DS, "Auswahl", Drawing.Icon.FromHandle(My.Resources.Zuweisen.GetHicon), "Liegenschaftsauswahl", rkvDatatable, spalten, "RKVID")
        liegtab.Mehrfachauswahl = True
        liegtab.RueckgabeNumericOrString = EnumRueckgabeNumericOrString.Text
        liegtab.StartPosition = FormStartPosition.CenterParent
        liegtab.ShowDialog()

        ' VB treats Nothing as equal to String.Empty, so when no string comes back, the existing
        ' selection stays untouched.
        If liegtab.AuswahlString <> String.Empty Then
            ' For example, "'1001','1002'" is split into "'1001'" and "'1002'", and then trimmed
            ' to 1001 and 1002.
            Dim rkvids As String() = liegtab.AuswahlString.Split(New String() {","}, StringSplitOptions.RemoveEmptyEntries)
            rkvids = (From rkvid As String In rkvids Select rkvid.Trim("'"c)).ToArray
            ' Every item is overwritten, so IDs missing from the result become deselected.
            For Each item In Me.Items
                item.Selected = rkvids.Contains(item.RKVID)
            Next
        End If
    End Sub

    ''' <summary>
    ''' Maps each row to an unselected item; on any exception it logs and returns an empty list, so
    ''' the Items getter gets a list here.
    ''' </summary>
    Private Function GetItems() As List(Of FilterRKVID)
        Try
            Dim ret As DataTable = GetRKVItems()
            Dim liegenschaften = From row As DataRow In ret
                     Select New FilterRKVID With {.RKVID = row("rkvid").ToString(),
                                                        .Name = row("name").ToString(),
                                                        .Selected = False
                                                        }

            Return liegenschaften.ToList
        Catch ex As Exception
            LogHandler.ShowError(Me.GetType, String.Format("Fehler beim Auslesen von {0}en", Me.RKVType), ex)
            Return New List(Of FilterRKVID)
        End Try
    End Function

    Private Function GetRKVItems() As DataTable
        Try
            Dim ret As New DataTable
            ' Each branch normalizes its table so that callers can read "name" and "rkvid"
            ' columns; a type not matched keeps the empty new table.
            Select Case RKVType
                Case ucMultiObjektLiegenschaftSelector.RKVIDType.Liegenschaft
                    ret = FMLiegenschaftsLayer.SelectLiegList(Me.DS, True, PlugInLib.PlugInManager.Instance.SecurityProvider)

                    ret.Columns("name").ColumnName = "Name"
                    ret.Columns("liegid").ColumnName = "RKVID"

                Case ucMultiObjektLiegenschaftSelector.RKVIDType.Objekt
                    ret = FMObjektLayer.SelectObjektList(Me.DS, True, "", PlugInLib.PlugInManager.Instance.SecurityProvider)
                    ' klammer und plus setzen, dass beim add aus MS leere zelle vermieden wird.
                    ret.Columns.Add("Name", GetType(String), "LIEG_NAME + ' - ' + obj_name_clean + ' (' + rkv_id +  ')'")

                    ret.Columns("RKV_ID").ColumnName = "RKVID"

                Case ucMultiObjektLiegenschaftSelector.RKVIDType.LiegenschaftAndObjekt
                    ' Only the name column is renamed; this query's table must already provide an
                    ' rkvid column for the filter and the item mapping.
                    ret = FMObjektLayer.GetAlleObjekteMitLiegenschaftenMitAllenObjekten(Me.DS, False)
                    ret.Columns("namegesamt").ColumnName = "name"
            End Select

            If Me.IncludedRKVIDs IsNot Nothing Then
                ' Rows are collected first and removed after the loop, because removing from
                ' ret.Rows while enumerating it would invalidate the enumeration. With {"10"},
                ' 1001 is kept and 2001 removed; an empty list removes all rows.
                Dim rowsremove As New List(Of DataRow)
                For Each row In ret.Rows
                    If (From rkvid In Me.IncludedRKVIDs Where row("rkvid").ToString.StartsWith(rkvid)).Any = False Then
                        rowsremove.Add(row)
                    End If
                Next
                rowsremove.ForEach(AddressOf ret.Rows.Remove)
            End If

            Return ret
        Catch ex As Exception
            LogHandler.ShowError(Me.GetType, String.Format("Fehler beim Auslesen von {0}en", Me.RKVType), ex)
            ' Returns Nothing after logging; callers handle that case inside their own Try blocks.
            Return Nothing
        End Try
    End Function

    Public Event PropertyChanged As PropertyChangedEventHandler Implements INotifyPropertyChanged.PropertyChanged
    Private Sub OnPropertyChanged(ByVal propertyName As String)
        RaiseEvent PropertyChanged(Me, New PropertyChangedEventArgs(propertyName))
    End Sub

End Class
