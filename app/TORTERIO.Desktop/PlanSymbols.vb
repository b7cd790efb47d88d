Imports TORTERIO.BeldeTo.TORTERIODocuments
Imports TORTERIO.BeldeTo.TORTERIOGraphObjects
Imports TORTERIO.TORTERIOGeometrics

''' <summary>
''' Symbolblöcke für den Befehl Symbolblock. Im Produkt kommen sie aus den Symbolpaletten
''' (DWF-Dateien); hier steht ein einziger Block, ein Pfeil von 2,5 x 2 m um seinen Basispunkt,
''' damit Einfügen und Drehen von Blöcken zu bedienen sind.
''' </summary>
Public Module PlanSymbols

    ''' <summary>Legt den Block "Pfeil" im Dokument an, falls er fehlt, und gibt seinen Namen.</summary>
    Public Function Arrow(doc As ISHGDocument) As String
        Const name As String = "Pfeil"
        If Not doc.GeomGroupDefinitionsContains(name) Then
            Dim def As ISHGGroupDefinition = doc.AddGroupDefiniton(name)
            Dim shape As New ISHGPolyLine(name & "_Umriss", {New TORTERIOPoint(-1, -0.4), New TORTERIOPoint(0.5, -0.4), New TORTERIOPoint(0.5, -1),
                                                            New TORTERIOPoint(1.5, 0), New TORTERIOPoint(0.5, 1), New TORTERIOPoint(0.5, 0.4), New TORTERIOPoint(-1, 0.4)})
            shape.Document = doc
            shape.Closed = True
            shape.Filled = False
            shape.Color = Color.DarkBlue
            def.GraphObjects.Add(shape, shape.Name)
            def.Extents = {New TORTERIOPoint(-1, -1), New TORTERIOPoint(1.5, 1)}
        End If
        Return name
    End Function

End Module
