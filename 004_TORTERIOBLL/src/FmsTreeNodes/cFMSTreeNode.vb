' Location tree node built from a data row whose columns become an upper-case Hashtable of string
' values. The row's CLASSID picks the icon, ID and NAME become the node's Name and Text, and an
' RKV_KEY of 999999 marks the node as excluded. DWFFile prefers a path set through SetDWFFile over
' the row's DWF column. Serialization keeps that path together with ID, PID, the values, RKVId,
' Exclude and IsLiegId.
Imports System.Runtime.Serialization

Namespace FmsTreeNodes

    <System.Serializable()> _
    Public Class cFMSTreeNode
        Inherits cFMSTreeNodeBase

        Private m_ID As Integer
        Private m_PID As Integer
        Private m_RKVId As String
        Private m_Exclude As Boolean = False
        Private m_IsLiegId As Boolean = False
        Private m_CallStackAdd As String
        Private m_DWFFile As String = String.Empty
        Private m_DefaultView As cFMSViewNode = Nothing
        Private m_Aufgelassen As Boolean = False
        Private m_AufgelassenObjekte As Boolean = False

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
        ''' Clears earlier values first, so a Nothing row leaves them empty and the other state
        ''' untouched. CLASSID is converted to Integer for the icon: an empty or non-numeric value
        ''' throws, while a missing key gives 0 and the default icon.
        ''' </summary>
        Public WriteOnly Property fmsProjRow() As DataRow
            Set(ByVal value As DataRow)
                m_Vals.Clear()
                If Not value Is Nothing Then
                    ConvertRow(value)
                    SetNodeIcon(m_Vals("CLASSID"))
                    Name = m_Vals("ID")
                    Me.Text = m_Vals("NAME")

                    ' Compares the row's RKV_KEY, not the RKVId property, and only exactly 999999
                    ' excludes the node.
                    m_Exclude = IIf(m_Vals("RKV_KEY") = "999999", True, False)
                End If
            End Set
        End Property

        Public Property RKVId() As String
            Get
                Return m_RKVId
            End Get
            Set(ByVal value As String)
                m_RKVId = value
                ' Any six characters match ??????, so every six-character id sets the flag. The
                ' flag is not cleared afterwards, and the value must not be Nothing.
                If (m_RKVId.Length = 6) AndAlso (m_RKVId Like "??????") Then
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
                    Return CInt(m_Vals("CLASSID"))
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

        Public Property AufgelassenObjekte() As Boolean
            Get
                Return m_AufgelassenObjekte
            End Get
            Set(ByVal value As Boolean)
                m_AufgelassenObjekte = value
            End Set
        End Property

        ''' <summary>
        ''' A path set through SetDWFFile wins. The row's DWF column is used only while that path is
        ''' empty, for example after SetDWFFile was given an empty string.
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
        ''' Unknown class ids, including 0, fall back to the objekt icon, the same as 3. For
        ''' example, 30 gives lieg_ix.
        ''' </summary>
        Private Sub SetNodeIcon(ByVal IconId As Integer)
            Dim ImgKey As String

            Select Case IconId
                Case 100
                    ImgKey = "empty"
                Case 2
                    ImgKey = "lieg"
                Case 3
                    ImgKey = "objekt"
                Case 30
                    ImgKey = "lieg_ix"
                Case 31
                    ImgKey = "land"
                Case 4
                    ImgKey = "gesch"
                Case 10
                    ImgKey = "aussenpl"
                Case 11
                    ImgKey = "schnitt"
                Case 12
                    ImgKey = "ansicht"
                Case Else
                    ImgKey = "objekt"
            End Select

            Me.ImageKey = ImgKey
            Me.SelectedImageKey = ImgKey
        End Sub

        Public Sub SetDWFFile(ByVal DWFFile As String)
            m_DWFFile = DWFFile
        End Sub

        Public Sub New()
            MyBase.New()
        End Sub

        ''' <summary>
        ''' RKVId is set after the row so that IsLiegId reflects the given id. The row sets Name,
        ''' Text, the icon and Exclude.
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
        ''' their values. The icon, Name, Text and Exclude are recomputed from them, and the clone
        ''' has no child nodes.
        ''' </summary>
        Protected Sub New(ByVal Vals As Hashtable)
            MyBase.New()
            m_Vals = Vals
            ID = m_Vals("ID")
            PID = m_Vals("ParentID")
            RKVId = m_Vals("RKV_KEY")

            SetNodeIcon(m_Vals("CLASSID"))
            Name = m_Vals("ID")
            Me.Text = m_Vals("NAME")

            m_Exclude = IIf(m_Vals("RKV_KEY") = "999999", True, False)
        End Sub

        ''' <summary>
        ''' Reads back the keys that Serialize wrote. IsLiegId is restored directly rather than
        ''' recomputed, while Aufgelassen, AufgelassenObjekte and DefaultView return to their
        ''' defaults.
        ''' </summary>
        Protected Sub New(ByVal si As SerializationInfo, ByVal context As StreamingContext)
            MyBase.Deserialize(si, context)

            m_ID = si.GetValue("m_ID", GetType(Integer))
            m_PID = si.GetValue("m_PID", GetType(Integer))

            m_Vals = si.GetValue("m_Vals", GetType(Hashtable))

            m_RKVId = si.GetValue("m_RKVId", GetType(String))
            m_Exclude = si.GetValue("m_Exclude", GetType(Boolean))
            m_IsLiegId = si.GetValue("m_IsLiegId", GetType(Boolean))

            m_DWFFile = si.GetValue("m_DWFFile", GetType(String))
        End Sub

        Private Sub SetStackTrace()
        End Sub

        ''' <summary>
        ''' Every column is stored, appended to an empty string so that null becomes empty text.
        ''' Hashtable.Add throws when two column names differ only in case.
        ''' </summary>
        Private Sub ConvertRow(ByVal dr As DataRow)
            For Each dc As DataColumn In dr.Table.Columns
                m_Vals.Add(dc.ColumnName.ToUpper, dr(dc.ColumnName) & "")
            Next
        End Sub

        ''' <summary>
        ''' Key names must match those read by the deserialization constructor, or data written
        ''' earlier can no longer be read.
        ''' </summary>
        Protected Overrides Sub Serialize(ByVal si As SerializationInfo, ByVal context As StreamingContext)
            MyBase.Serialize(si, context)
            si.AddValue("m_ID", m_ID, GetType(Integer))
            si.AddValue("m_PID", m_PID, GetType(Integer))
            si.AddValue("m_Vals", m_Vals)

            si.AddValue("m_RKVId", m_RKVId, GetType(String))
            si.AddValue("m_Exclude", m_Exclude, GetType(Boolean))
            si.AddValue("m_IsLiegId", m_IsLiegId, GetType(Boolean))

            si.AddValue("m_DWFFile", m_DWFFile, GetType(String))
        End Sub

        Public Overrides Function Clone() As Object
            Return New cFMSTreeNode(m_Vals)
        End Function

    End Class

End Namespace
