' Tree node for a scripted link that is filled from a data row or a value table. RunExpression
' executes the row's EXPRESSION text as Python through an Irony script host. Before the script
' runs it receives location variables taken from RKVId, or, for class 30 under a cFMSTreeNode,
' from the parent's FLOORID. It also receives the plug-in manager and a PythonHelper that opens
' reports. Row values live in one Hashtable that feeds SAPNr, ClassId and the DWF fallback, and
' serialization keeps ID, PID, that table, RKVId and Expression.
Imports System.Runtime.Serialization

Namespace FmsTreeNodes

    <System.Serializable()> _
    Public Class cFMSTreeLinkNode
        Inherits cFMSTreeNodeBase

        ''' <summary>
        ''' Exposed to scripts as PyHelper. ShowReport opens the report window for the given area
        ''' with report selection locked and passes the app data path and the Liegenschaftsgruppen
        ''' text as SQL parameters. It then shows the form and runs the named report.
        ''' </summary>
        Public Class PythonHelper
            Public Sub ShowReport(Bereich As String, Reportname As String, Liegenschaftsgruppen As String)
                Dim ds = XMLStructure.XMLProject.ActiveProject.GetDataSource(My.Settings.DataSource)
                Dim str() As String = {"000000-000-000"}
                Dim ReportsPath As String = PlugInLib.PlugInManager.ReportsPath
                Dim reportForm As New BLL.DRARALIO.FReports(ReportsPath, Bereich, str, ds.Connection, "", "",
                                                         BLL.Reporting.ReportWindowStyle.Buttons, BLL.Reporting.EnumReportAusgabe.Normal)
                reportForm.Filter = BLL.DRARALIO.FReports.FilterScope.User
                reportForm.SQLParameters.Add("@TempPfad", PlugInLib.PlugInManager.AppDataPath)
                reportForm.SQLParameters.Add("@Liegenschaftsgruppen", Liegenschaftsgruppen)
                reportForm.SelectedReport = Reportname
                reportForm.SelectReportEnabled = False
                reportForm.Show()
                reportForm.RunReport()
            End Sub

        End Class
        Private m_ID As Integer
        Private m_PID As Integer
        Private m_RKVId As String
        Private m_Exclude As Boolean = False
        Private m_IsLiegId As Boolean = False
        Private m_CallStackAdd As String
        Private m_DWFFile As String = String.Empty
        Private m_DefaultView As cFMSViewNode = Nothing
        Private m_Aufgelassen As Boolean = False

        Private m_Expression As String

        ' SAPNr - Rückgabeparameter Aufruf SP im FMS-Interface - nur temporär!
        ' ClassId - Klasse in der PIX-Master Datenbank - nur temporär!

        Private m_Vals As New Hashtable

        Public Property ID() As Integer
            Get
                Return m_ID
            End Get
            Set(ByVal value As Integer)
                m_ID = value
            End Set
        End Property

        Public Property PID() As Integer
            Get
                Return m_PID
            End Get
            Set(ByVal value As Integer)
                m_PID = value
            End Set
        End Property

        ''' <summary>
        ''' Clears earlier values first, so a Nothing row leaves an empty table while Text and
        ''' Expression keep their old values. The icon key is built from ID, so ID has to be set
        ''' before the row.
        ''' </summary>
        Public WriteOnly Property fmsProjRow() As DataRow
            Set(ByVal value As DataRow)
                m_Vals.Clear()
                If Not value Is Nothing Then
                    ConvertRow(value)
                    SetNodeIcon()
                    Me.Text = m_Vals("NAME")
                    m_Expression = m_Vals("EXPRESSION")
                End If
            End Set
        End Property

        Public Property RKVId() As String
            Get
                Return m_RKVId
            End Get
            Set(ByVal value As String)
                m_RKVId = value
                ' Matches three arbitrary characters followed by three digits, for example ABC123
                ' or 000000. The flag is only raised here and not cleared when a later id fails to
                ' match. The value must not be Nothing, because its Length is read.
                If (m_RKVId.Length = 6) AndAlso (m_RKVId Like "???###") Then
                    m_IsLiegId = True
                End If
            End Set
        End Property

        Public Property Exclude() As Boolean
            Get
                Return m_Exclude
            End Get
            Set(ByVal value As Boolean)
                m_Exclude = value
            End Set
        End Property

        Public ReadOnly Property IsLiegId() As Boolean
            Get
                Return m_IsLiegId
            End Get
        End Property

        Public Property CallStackAddMethod() As String
            Get
                Return m_CallStackAdd
            End Get
            Set(ByVal value As String)
            End Set
        End Property

        Public ReadOnly Property SAPNr() As String
            Get
                If m_Vals.ContainsKey("SAPNR") Then
                    Return m_Vals("SAPNR").ToString
                End If
                Return ""
            End Get
        End Property

        Public ReadOnly Property Values() As Hashtable
            Get
                Return m_Vals
            End Get
        End Property

        Public Property DefaultView() As cFMSViewNode
            Get
                Return m_DefaultView
            End Get
            Set(ByVal value As cFMSViewNode)
                m_DefaultView = value
            End Set
        End Property

        'ClassId - Klasse in der PIX-Master Datenbank
        Public ReadOnly Property ClassId() As Integer
            Get
                If m_Vals.ContainsKey("CLASSID") Then
                    If Not IsDBNull(m_Vals("CLASSID")) And m_Vals("CLASSID").ToString <> String.Empty Then
                        Return CInt(m_Vals("CLASSID"))
                    End If
                End If
                Return -1
            End Get
        End Property

        ' Aufgelassen
        Public Property Aufgelassen() As Boolean
            Get
                Return m_Aufgelassen
            End Get
            Set(ByVal value As Boolean)
                m_Aufgelassen = value
            End Set
        End Property

        Public Property Expression() As String
            Get
                Return m_Expression
            End Get
            Set(ByVal value As String)
                m_Expression = value
            End Set
        End Property

        ''' <summary>
        ''' A path set through SetDWFFile wins, and the row's DWF column applies only while that
        ''' path is empty. The path field is not serialized, so after deserialization only DWF
        ''' counts.
        ''' </summary>
        Public Overrides ReadOnly Property DWFFile As String
            Get
                If m_Vals.ContainsKey("DWF") AndAlso m_DWFFile = String.Empty Then
                    Return m_Vals("DWF").ToString()
                Else
                    Return m_DWFFile
                End If
            End Get
        End Property

        Public ReadOnly Property MyNodeCount() As Integer
            Get
                Return Nodes.Count
            End Get
        End Property

        Public Property MyNodes() As TreeNodeCollection
            Get
                Return Nodes
            End Get
            Set(ByVal value As TreeNodeCollection)
            End Set
        End Property

        ''' <summary>
        ''' The icon key is LINK_ followed by ID, for example ID 7 gives LINK_7.
        ''' </summary>
        Private Sub SetNodeIcon()
            Me.ImageKey = "LINK_" & ID
            Me.SelectedImageKey = "LINK_" & ID
        End Sub

        Public Sub SetDWFFile(ByVal DWFFile As String)
            m_DWFFile = DWFFile
        End Sub

        Public Sub New()
            MyBase.New()
        End Sub

        ''' <summary>
        ''' ID is assigned before the row because the icon key reads it. RKVId comes last and sets
        ''' IsLiegId.
        ''' </summary>
        Public Sub New(ByVal ID As Integer, ByVal PID As Integer, ByVal fmsRow As DataRow, ByVal RKVId As String)
            MyBase.New()
            Me.ID = ID
            Me.PID = PID
            Me.fmsProjRow = fmsRow
            Me.RKVId = RKVId
        End Sub

        ''' <summary>
        ''' Used by Clone. The Hashtable is kept by reference, so the clone and the original share
        ''' one value table.
        ''' </summary>
        Protected Sub New(ByVal Vals As Hashtable)
            MyBase.New()
            m_Vals = Vals
            ID = m_Vals("ID")
            PID = m_Vals("ParentID")
            RKVId = m_Vals("RKV_KEY")

            SetNodeIcon()
            Name = m_Vals("ID")
            Me.Text = m_Vals("NAME")
        End Sub

        ''' <summary>
        ''' Restores the fields that Serialize wrote. RKVId goes straight to the field, so IsLiegId,
        ''' Exclude, Aufgelassen, DefaultView and the SetDWFFile path come back at their defaults.
        ''' </summary>
        Protected Sub New(ByVal si As SerializationInfo, ByVal context As StreamingContext)
            MyBase.Deserialize(si, context)

            m_ID = si.GetValue("m_ID", GetType(Integer))
            m_PID = si.GetValue("m_PID", GetType(Integer))

            m_Vals = si.GetValue("m_Vals", GetType(Hashtable))

            m_RKVId = si.GetValue("m_RKVId", GetType(String))

            m_Expression = si.GetValue("m_Expression", GetType(String))
        End Sub

        Private Sub SetStackTrace()
        End Sub

        ''' <summary>
        ''' Binary columns are skipped. Every other value is appended to an empty string, so it is
        ''' stored as text and null becomes empty. Hashtable.Add throws if two column names differ
        ''' only in case.
        ''' </summary>
        Private Sub ConvertRow(ByVal dr As DataRow)
            For Each dc As DataColumn In dr.Table.Columns
                If dc.DataType Is GetType(Byte()) Then
                Else
                    m_Vals.Add(dc.ColumnName.ToUpper, dr(dc.ColumnName) & "")
                End If
            Next
        End Sub

        Protected Overrides Sub Serialize(ByVal si As SerializationInfo, ByVal context As StreamingContext)
            MyBase.Serialize(si, context)
            si.AddValue("m_ID", m_ID, GetType(Integer))
            si.AddValue("m_PID", m_PID, GetType(Integer))
            si.AddValue("m_Vals", m_Vals)
            si.AddValue("m_RKVId", m_RKVId, GetType(String))
            si.AddValue("m_Expression", m_Expression, GetType(String))
        End Sub

        Public Overrides Function Clone() As Object
            Return New cFMSTreeLinkNode(m_Vals)
        End Function

        ''' <summary>
        ''' Any failure, including one inside the script, is reported through LogHandler and is not
        ''' rethrown.
        ''' </summary>
        Public Sub RunExpression()
            Try
                Dim sh As New Scripting.Irony.ScriptHost

                If ClassId = 30 AndAlso Me.Parent IsNot Nothing AndAlso TypeOf Me.Parent Is cFMSTreeNode Then
                    ' Pads FLOORID with zeros and keeps the last two characters, so 5 gives 05 and
                    ' 12 gives 12.
                    sh.Variable("groupid") = Right("00" & DirectCast(Parent, cFMSTreeNode).Values("FLOORID").ToString, 2)
                Else
                    ' RKVId is read as a six-character property key, a separator and a
                    ' three-character object id. For 000000-000-000 this gives liegid 000000,
                    ' groupid 00 from indexes 2 and 3, and objid 000 from index 7. Ids shorter
                    ' than six characters set none of these variables.
                    If RKVId.Length >= 6 Then
                        sh.Variable("liegid") = Left(RKVId, 6)
                        sh.Variable("groupid") = RKVId.Substring(2, 2)
                        If RKVId.Length >= 10 Then
                            sh.Variable("objid") = RKVId.Substring(7, 3)
                        End If
                    End If
                End If

                sh.Variable("PMAN") = PlugInLib.PlugInManager.Instance
                sh.Variable("PyHelper") = New PythonHelper

                sh.RunScript(m_Expression, Scripting.Irony.ScriptHost.ScriptLanguage.Python)
            Catch ex As Exception
                LogHandler.ShowError(Me.GetType, "Fehler beim Ausführen des Links.", ex)
            End Try
        End Sub
    End Class


End Namespace
