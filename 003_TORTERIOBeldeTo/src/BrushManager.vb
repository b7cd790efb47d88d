' Hands out GDI+ pens and brushes for drawing document elements. Elements that carry their own
' color (instance color, geometry-group sub-element, or no layer) get a pen or brush cached by
' integer color; all others use the solid or alpha objects held by their layer. Pen width is
' recomputed on every call from the element's line width through the document's distance
' transform. Dispose releases only the cached objects, leaving layer-owned ones alone.
Imports TORTERIO.BeldeTo.TORTERIODocuments
Imports TORTERIO.BeldeTo.TORTERIOGraphObjects
Imports System.Drawing.Drawing2D

Public Class BrushManager
    Implements IDisposable
    Private Const KeyDelimiter As String = "_"

    ''' <summary>
    ''' Cache keyed by ColorInt, so elements of the same color share one Pen or Brush; the first
    ''' element of a color sets the constructor width.
    ''' </summary>
    Private m_Pens As New Dictionary(Of Integer, Pen)
    Private m_Brushes As New Dictionary(Of Integer, Brush)
    Private m_Doc As ISHGDocument

    Public Sub New(document As ISHGDocument)
        m_Pens = New Dictionary(Of Integer, Pen)
        m_Brushes = New Dictionary(Of Integer, Brush)
        m_Doc = document
    End Sub

    Public Function GetPenForElement(element As ISHGBase) As Pen
        Dim tmpPen As Pen = Nothing

        If element.UseAcadInstColor OrElse element.IsGeomGroupSubElement _
        OrElse element.Layer Is Nothing Then
            Dim key As Integer = element.ColorInt
            If Not m_Pens.ContainsKey(key) Then
                m_Pens.Add(key,
                    New Pen(element.Color, element.LineWidth))
            End If
            ' The returned pen is shared, and its Width is overwritten below on each call, so it
            ' reflects only the most recent element.
            tmpPen = m_Pens(key)
        Else
            tmpPen = If(element.Selected Or element.Layer.OutLineFullAlpha,
                element.Layer.PenSolid,
                element.Layer.PenAlpha)
        End If
        ' A LineWidth of -1 selects the CAD width, scaled by the matrix's X scale when a matrix
        ' exists.
        If element.LineWidth = -1 AndAlso element.LineWidthCAD > 0 Then
            tmpPen.Width = CSng(m_Doc.TransformDist2d(element.LineWidthCAD * If(element.Matrix IsNot Nothing, element.Matrix.ScaleX, 1.0)))
            ' When printing, the width is scaled by 96/DpiX; at 600 dpi that multiplies it by
            ' 0.16.
            If m_Doc.IsPrinting Then
                ' Korrektur der Druckhhe durch Zoomfaktor
                tmpPen.Width *= (96.0F / m_Doc.Graph.DpiX)
            End If
        ElseIf element.LineWidth > 0 Then
            ' LineWidth is read in thousandths, so 250 becomes 0.25 before the transform.
            tmpPen.Width = CSng(m_Doc.TransformDist2d(element.LineWidth / 1000.0F))
        Else
            tmpPen.Width = 1
        End If
        Return tmpPen
    End Function

    Public Function GetBrushForElement(element As ISHGBase) As Brush
        Dim tmpBrush As Brush
        If element.UseAcadInstColor OrElse element.IsGeomGroupSubElement _
        OrElse element.Layer Is Nothing Then
            Dim key As Integer = element.ColorInt
            If Not m_Brushes.ContainsKey(key) Then
                m_Brushes.Add(key, New SolidBrush(element.Color))
            End If
            tmpBrush = m_Brushes(key)
        Else
            tmpBrush = If(element.Selected,
                element.Layer.BrushSolid,
                element.Layer.BrushAlpha)
        End If
        Return tmpBrush
    End Function

#Region "IDisposable Support"
    Private disposedValue As Boolean ' To detect redundant calls

    ' IDisposable
    Protected Overridable Sub Dispose(disposing As Boolean)
        If Not Me.disposedValue Then
            If m_Pens.Count > 0 Then
                For Each p As Pen In m_Pens.Values
                    p.Dispose()
                Next
            End If

            If m_Brushes.Count > 0 Then
                For Each b As Brush In m_Brushes.Values
                    b.Dispose()
                Next
            End If
        End If
        Me.disposedValue = True
    End Sub

    ' This code added by Visual Basic to correctly implement the disposable pattern.
    Public Sub Dispose() Implements IDisposable.Dispose
        ' Do not change this code.  Put cleanup code in Dispose(disposing As Boolean) above.
        Dispose(True)
        GC.SuppressFinalize(Me)
    End Sub
#End Region

End Class
