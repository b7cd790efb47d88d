' Represents a positioned plan element that carries a HotSpotType. It is built on BaseElement from
' a data row, a graph object or a bare point. For MANGEL rows it wraps the row in a
' TagDataMangelScriptBase and takes its HID from the MANGEL_UID column. X, Y and Z read the
' offset-adjusted Position.
Imports System
Imports TORTERIO.TORTERIOGeometrics


Namespace Baudoku
Public Class Cam360
    Inherits BaseElement

    Public Sub New()
        MyBase.New()
    End Sub
    Public Sub New(row As System.Data.DataRow)
        MyBase.New(row)
    End Sub
    Public Sub New(row As System.Data.DataRow, type As HotSpotType)
        Me.New(row)
        Me.Type = type
        ' Replaces the Tag and HID that the row constructor already set; the row must have a
        ' MANGEL_UID column, or the lookup throws.
        If type = HotSpotType.MANGEL Then
            Me.Tag = New TagDataMangelScriptBase(row)
            Me.HID = row("MANGEL_UID").ToString
        End If
    End Sub
    Public Sub New(base As TORTERIO.BeldeTo.TORTERIOGraphObjects.ISHGBase)
        MyBase.New(base)
    End Sub
    Public Sub New(base As TORTERIOPoint)
        ' The parameterless base constructor sets the origin first, and the given point then
        ' replaces it.
        Me.New
        Me.BasePosition = base
    End Sub

    Public Property Type As HotSpotType

    Public ReadOnly Property X As Double
        Get
            ' Position is combined from BasePosition, the offsets and Z_REL, and is rebuilt on
            ' each read.
            Return If(Position Is Nothing, 0, Position.X)
        End Get
    End Property
    Public ReadOnly Property Y As Double
        Get
            Return If(Position Is Nothing, 0, Position.Y)
        End Get
    End Property
    Public ReadOnly Property Z As Double
        Get
            Return If(Position Is Nothing, 0, Position.Z)
        End Get
    End Property
End Class
End Namespace
