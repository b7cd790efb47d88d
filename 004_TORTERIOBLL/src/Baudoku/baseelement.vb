' Defines the common plan element, built either from a database row or from a graph object, and a
' small wrapper that keeps a row as a MANGEL tag. The row constructor reads optional columns with
' fallback values. The graph constructor copies its fields from the graph object and keeps it in
' GBase. Position adds the offsets and Z_REL to BasePosition. Attributes fills a cache on first
' use, and GetThemeFieldValue reads from the graph node when GBase is set and from Attributes
' otherwise.
Imports System
Imports TORTERIO.BeldeTo.TORTERIOGraphObjects
Imports TORTERIO.TORTERIOGeometrics
Imports TORTERIO.XMLStructure


Namespace Baudoku
Public Class TagDataMangelScriptBase

    ''' <summary>
    ''' Keeps the DataRow out of Json serialization.
    ''' </summary>
    <Newtonsoft.Json.JsonIgnore>
    Public Property Row As System.Data.DataRow

    Public Sub New(row As System.Data.DataRow)
        Me.Row = row
    End Sub
End Class

Public Class BaseElement

    Public Sub New()
        ' Each constructor chains here, so BasePosition starts at the origin and not at Nothing.
        _BasePosition = New TORTERIOPoint(0, 0, 0)
    End Sub
    Public Sub New(row As System.Data.DataRow) 'as Planobjekt (Symbol, Linien, flächen, raum36ß
        Me.New()
        Me.Row = row
        Tag = row
        RKVID = If(row.Table.Columns.Contains("RKV_ID"), row("RKV_ID").ToString, "")
        BlockName = If(row.Table.Columns.Contains("BL_NAME"), row("BL_NAME").ToString, "")
        ' X, Y and Z are required: a missing column throws, and a DBNull value cannot be converted
        ' by CDbl.
        _BasePosition = New TORTERIOPoint(CDbl(row("X")), CDbl(row("Y")), CDbl(row("Z")))
        ' Falls back to 0 when the column is missing or null; the column text is converted to
        ' Integer on assignment, so it must be numeric.
        GewerkID = If(row.Table.Columns.Contains("GEWERK_ID") AndAlso Not (IsDBNull(row("GEWERK_ID"))), row("GEWERK_ID").ToString, 0)
        HID = If(row.Table.Columns.Contains("HID"), row("HID").ToString, "")
        ' Scale falls back to 1, and Z_REL and the three offsets fall back to 0, whenever their
        ' column is absent or DBNull.
        Scale = If(row.Table.Columns.Contains("SCALE") AndAlso Not (IsDBNull(row("SCALE"))), row("SCALE"), 1)
        Z_REL = If(row.Table.Columns.Contains("Z_REL") AndAlso Not (IsDBNull(row("Z_REL"))), row("Z_REL"), 0)
        OffsetX = If(row.Table.Columns.Contains("X_OFFSET") AndAlso Not (IsDBNull(row("X_OFFSET"))), row("X_OFFSET"), 0)
        OffsetY = If(row.Table.Columns.Contains("Y_OFFSET") AndAlso Not (IsDBNull(row("Y_OFFSET"))), row("Y_OFFSET"), 0)
        OffsetZ = If(row.Table.Columns.Contains("Z_OFFSET") AndAlso Not (IsDBNull(row("Z_OFFSET"))), row("Z_OFFSET"), 0)
    End Sub
    ''' <summary>
    ''' Row, Scale, Z_REL and the offsets are not set here, so they keep their defaults and Position
    ''' equals the graph object's point.
    ''' </summary>
    Public Sub New(base As ISHGBase) 'as ISHGObject
        Me.New()
        Me.GBase = base
        Me.BasePosition = New TORTERIOPoint(base.X, base.Y, base.Z)
        Me.Tag = base.Tag
        Me.RKVID = base.RKVId
        Me.BlockName = base.BlockName
        Me.GewerkID = base.GewerkID
        Me.HID = base.HID
    End Sub

    ''' <summary>
    ''' Returns "" when GBase has no attached objects or the key is absent from Attributes, and
    ''' Nothing when the node has no theme values; a non-TORTERIOGraphNode attachment makes the
    ''' CType throw.
    ''' </summary>
    Public Function GetThemeFieldValue(valueName As String) As String
        Dim outVal As String = ""
        If GBase IsNot Nothing Then

            If GBase.AttachedObjects IsNot Nothing Then
                Dim ntdv As TORTERIOTypeDescriptor = CType(GBase.AttachedObjects, TORTERIOGraphNode).ThemeFieldValues
                outVal = ntdv?(valueName)?.ToString()
            End If

        Else
            ' When Attributes is Nothing, the lifted comparison yields Nothing, which the If
            ' treats as False.
            If Me.Attributes?.Count > 0 Then
                If Me.Attributes.ContainsKey(valueName) Then
                    outVal = Me.Attributes(valueName)
                End If
            End If
        End If
        Return outVal
    End Function
    Public Property RKVID As String
    Public Property GBase As ISHGBase
    <Newtonsoft.Json.JsonIgnore>
    Public Property Row As System.Data.DataRow
    Public Property GewerkID As Integer
    <Newtonsoft.Json.JsonIgnore>
    Public Property Tag As Object
    ''' <summary>
    ''' Returns a new point on each read; for example, base (10,5,2), offsets (1,0,0) and Z_REL 3
    ''' give (11,5,5). Without a base point, Z_REL is not added.
    ''' </summary>
    Public ReadOnly Property Position As TORTERIOPoint
        Get
            If BasePosition Is Nothing Then
                Return New TORTERIOPoint(OffsetX, OffsetY, OffsetZ)
            End If
            Return New TORTERIOPoint(BasePosition.X + OffsetX, BasePosition.Y + OffsetY, BasePosition.Z + OffsetZ + Z_REL)
        End Get
    End Property
    Public Property BasePosition As TORTERIOPoint
    Public Property BlockName As String
    Public Property HID As String
    Public Property Scale As Double = 1
    Public Property Z_REL As Double = 0
    Public Property OffsetX As Double = 0
    Public Property OffsetY As Double = 0
    Public Property OffsetZ As Double = 0
    ''' <summary>
    ''' Caches Attributes; it stays Nothing when neither source applies, so the lookup is retried on
    ''' the next read.
    ''' </summary>
    Dim m_Attributes As Dictionary(Of String, String)
    Public ReadOnly Property Attributes As Dictionary(Of String, String)
        Get
            If m_Attributes Is Nothing Then
                ' A row with an ATTRIBUTES column takes precedence over the graph node; with no
                ' Row, the null-conditional yields Nothing and falls through.
                If Row?.Table.Columns.Contains("ATTRIBUTES") Then
                    m_Attributes = TORTERIO.Software.FM.Web.Plan.AttributesToDictonary(Row("ATTRIBUTES").ToString)
                ElseIf GBase?.AttachedObjects IsNot Nothing Then
                    Dim ntdv As TORTERIOTypeDescriptor = CType(GBase.AttachedObjects, TORTERIOGraphNode).ThemeFieldValues
                    If ntdv?.Values IsNot Nothing Then
                        m_Attributes = New Dictionary(Of String, String)
                        For Each att1 In ntdv.Values
                            ' A repeated key keeps its first value instead of making Add throw.
                            If Not (m_Attributes.ContainsKey(att1.Key)) Then
                                m_Attributes.Add(att1.Key, att1.Value?.ToString)
                            End If
                        Next
                    End If
                End If
            End If
            Return m_Attributes
        End Get
    End Property

End Class
End Namespace
