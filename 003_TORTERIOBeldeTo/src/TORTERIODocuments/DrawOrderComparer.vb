Imports TORTERIO.BeldeTo.TORTERIOGraphObjects
Imports TORTERIO.BeldeTo.TORTERIOLayers

Namespace TORTERIODocuments

    ''' <summary>
    ''' Vergleicht Ebenen (TORTERIOLayer) nach der benannten Eigenschaft (z.B. DrawOrder); bei
    ''' Descending kommt der größere Wert zuerst.
    ''' </summary>
    Public Class cDrawOrderComp
        Implements IComparer

        Protected ReadOnly pProperty As String
        Protected ReadOnly pSortOrder As SortOrder

        Public Sub New(prop As String, sortOrder As SortOrder)
            pProperty = prop
            pSortOrder = sortOrder
        End Sub

        Protected Function CompareValues(a As Object, b As Object) As Integer
            Dim va As Object = If(a Is Nothing, Nothing, CallByName(a, pProperty, CallType.Get))
            Dim vb As Object = If(b Is Nothing, Nothing, CallByName(b, pProperty, CallType.Get))
            Dim result As Integer = Comparer.Default.Compare(va, vb)
            Return If(pSortOrder = SortOrder.Descending, -result, result)
        End Function

        Public Overridable Function Compare(x As Object, y As Object) As Integer Implements IComparer.Compare
            Return CompareValues(x, y)
        End Function
    End Class

    ''' <summary>
    ''' Vergleicht Grafikobjekte (ISHGBase) nach der benannten Eigenschaft ihrer Ebene, so dass die
    ''' Objektliste in Zeichenreihenfolge der Ebenen sortiert wird.
    ''' </summary>
    Public Class DrawOrderGBaseComparer
        Inherits cDrawOrderComp

        Public Sub New(prop As String, sortOrder As SortOrder)
            MyBase.New(prop, sortOrder)
        End Sub

        Public Overrides Function Compare(x As Object, y As Object) As Integer
            Return CompareValues(CType(x, ISHGBase).Layer, CType(y, ISHGBase).Layer)
        End Function
    End Class

End Namespace
