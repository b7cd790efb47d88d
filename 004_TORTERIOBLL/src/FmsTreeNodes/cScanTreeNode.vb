' Represents one scanned plan as a tree node. Its data lives in a Hashtable keyed by upper-case
' column names, filled from a DataRow or handed in directly. FillValues turns that table into
' LiegId, PlanNr, Text and Name. Those two ids, the EXT value and RootDir decide which file path
' the node points to. Serialize and the protected constructor save and restore the fields under
' matching key names.
Imports System.Runtime.Serialization

Namespace FmsTreeNodes
    <Serializable()>
    Public Class cScanTreeNode
        Inherits cFMSTreeNodeBase

        ''' <summary>
        ''' Starts empty so ConvertRow can add to it. The Hashtable constructor replaces it with the
        ''' caller's table, so both then refer to the same instance.
        ''' </summary>
        Private m_Vals As New Hashtable
        Private m_LiegId As String
        Private m_PlanNr As String
        Private m_RootDir As String
        Private m_RootPaths As List(Of String)

        Public Property LiegId As String
            Get
                Return m_LiegId
            End Get
            Set(value As String)
                m_LiegId = value
            End Set
        End Property
        Public Property PlanNr As String
            Get
                Return m_PlanNr
            End Get
            Set(value As String)
                m_PlanNr = value
            End Set
        End Property
        Public Property RootDir As String
            Get
                ' VB string equality treats Nothing as equal to String.Empty, so a RootDir that
                ' was never set also falls back to the first RootPaths entry.
                If m_RootDir = String.Empty AndAlso Not m_RootPaths Is Nothing AndAlso m_RootPaths.Count > 0 Then
                    Return m_RootPaths(0)
                End If
                Return m_RootDir
            End Get
            Set(value As String)
                m_RootDir = value
            End Set
        End Property
        Public ReadOnly Property RootPaths As List(Of String)
            Get
                ' Created on first access so callers can add paths without a null check.
                If m_RootPaths Is Nothing Then
                    m_RootPaths = New List(Of String)
                End If
                Return m_RootPaths
            End Get
        End Property
        Public ReadOnly Property FileNameWithoutExtension As String
            Get
                ' Example: LiegId "A1" and PlanNr "7" give "A1-7".
                Return m_LiegId & "-" & m_PlanNr
            End Get
        End Property
        Public ReadOnly Property FileName
            Get
                ' A missing EXT key yields Nothing, which fails this test, so every value other
                ' than "pdf" gives the .dwf name.
                If m_Vals("EXT") = "pdf" Then
                    Return FileNameWithoutExtension & ".pdf"
                End If
                Return FileNameWithoutExtension & ".dwf"
            End Get
        End Property
        Public ReadOnly Property FullFileName As String
            Get
                ' RootDir must resolve to a path, either set directly or through RootPaths.
                ' Otherwise Path.Combine receives Nothing and throws.
                Return IO.Path.Combine(RootDir, FileName)
            End Get
        End Property
        Public ReadOnly Property FileExists As Boolean
            Get
                Return IO.File.Exists(FullFileName)
            End Get
        End Property
        Public WriteOnly Property ScanDataRow As DataRow
            Set(value As DataRow)
                ' Only adds the row's columns to the table. FillValues is not called here, so
                ' LiegId, PlanNr and Text keep their earlier values.
                If Not value Is Nothing Then
                    ConvertRow(value)
                End If
            End Set
        End Property

        Public ReadOnly Property Planart As String
            Get
                If m_Vals.ContainsKey("ELDATIA_VIEW_PLANART") Then
                    Return m_Vals("ELDATIA_VIEW_PLANART").ToString
                Else
                    Return ""
                End If
            End Get
        End Property

        Public Overrides ReadOnly Property DWFFile As String
            Get
                ' Returns the full path whichever extension FileName chose, including .pdf.
                Return FullFileName
            End Get
        End Property

#Region "Konstruktoren"

        ''' <summary>
        ''' DefaultConstructor
        ''' </summary>
        ''' <remarks></remarks>
        Public Sub New()
            MyBase.New()
        End Sub

        Public Sub New(ByVal drScan As DataRow)
            ' ConvertRow must run first because FillValues reads the keys it adds.
            ConvertRow(drScan)
            FillValues()
        End Sub
        Public Sub New(ByVal Vals As Hashtable)
            m_Vals = Vals
            FillValues()
        End Sub

        Protected Sub New(ByVal si As SerializationInfo, ByVal context As StreamingContext)
            ' Key names must match those written in Serialize. RootPaths is not among them, so a
            ' restored node starts with an empty list.
            Deserialize(si, context)
            m_LiegId = si.GetValue("m_LiegId", GetType(String))
            m_PlanNr = si.GetValue("m_PlanNr", GetType(String))
            m_RootDir = si.GetValue("m_RootDir", GetType(String))
            m_Vals = si.GetValue("m_Vals", GetType(Hashtable))
        End Sub

#End Region

        Private Sub FillValues()
            m_LiegId = m_Vals("DWG_PRJNUMMER")
            m_PlanNr = m_Vals("DWG_NUMMER")
            ' Missing keys concatenate as empty text. Example: values "Hall", "EG", "North", "12"
            ' and "3" give Text "Hall EG North  (12-3)" and Name "12-3".
            Text = m_Vals("DWG_PRJNAME") & " " & m_Vals("DWG_GESCHOSSNAME") & " " & m_Vals("DWG_ANMERKUNGEN") & "  (" & m_Vals("DWG_PRJNUMMER") & "-" & m_Vals("DWG_NUMMER") & ")"
            Name = FileNameWithoutExtension
        End Sub

        Public Overrides Function Clone() As Object
            ' The copy shares this node's Hashtable and rebuilds its ids and text from it. RootDir
            ' and RootPaths are not carried over.
            Return New cScanTreeNode(m_Vals)
        End Function
        Private Sub ConvertRow(ByVal dr As DataRow)
            For Each col As DataColumn In dr.Table.Columns
                ' Keys are upper-cased so fixed lookups such as DWG_NUMMER match. Hashtable.Add
                ' throws on a key that is already present, so filling one node twice from the same
                ' columns fails.
                m_Vals.Add(col.ColumnName.ToUpper, dr(col.ColumnName) & "")
            Next
        End Sub
        Protected Overrides Sub Serialize(ByVal si As SerializationInfo, ByVal context As StreamingContext)
            MyBase.Serialize(si, context)
            si.AddValue("m_LiegId", m_LiegId, GetType(String))
            si.AddValue("m_PlanNr", m_PlanNr, GetType(String))
            si.AddValue("m_RootDir", m_RootDir, GetType(String))
            si.AddValue("m_Vals", m_Vals, GetType(Hashtable))
        End Sub
    End Class
End Namespace
