Imports TORTERIO.BeldeTo.TORTERIODocuments
Imports TORTERIO.TORTERIOGeometrics

Public Class BeldeToTests

    Private Shared Function NewDocument() As ISHGDocument
        Dim doc As New ISHGDocument()
        doc.LayerManager.SetCurrentLayer("TORTERIO")
        Return doc
    End Function

    <Fact>
    Public Sub PolyLine_AreaAndPerimeter()
        Dim doc = NewDocument()
        Dim pl = doc.AddPolyLine("P1", {New TORTERIOPoint(0, 0), New TORTERIOPoint(10, 0), New TORTERIOPoint(10, 5), New TORTERIOPoint(0, 5)})
        Assert.Equal(25.0, pl.Perimeter, 6)
        pl.Closed = True
        Assert.Equal(50.0, pl.Area, 6)
        Assert.Equal(30.0, pl.Perimeter, 6)
    End Sub

End Class
