''' <summary>
''' Reads, inserts and updates rows of t_fm_elementposition, which hold x/y offsets, rotation, scale
''' and a hidden flag for an annotation identified by an rkv_id and a Beschriftung label.
''' SelectElementPosition returns the first matching row with nulls replaced by defaults, so callers
''' can read the values directly. The row-based UpdateElementPosition writes such a row back by its
''' AutoId, while the other overload filters on rkv_id and label instead. An insert stamps the
''' creator and changer columns with the same user and time, and an update stamps only the changer
''' columns.
''' </summary>
Public Class FMAnnotate
    Public Shared Function SelectElementPosition(ds As XMLStructure.TORTERIODataSource, rkvId As String, annoName As String) As DataRow
        ' Both values are bound as parameters, so the label is matched exactly as given.
        Dim dt As DataTable = ds.RunQuery("select * from t_fm_elementposition where rkv_id=@rkvid and Beschriftung=@besname",
                              ds.GetNewParameter("@rkvid", rkvId), ds.GetNewParameter("@besname", annoName))
        ' An empty or missing result gives Nothing, which callers can use to choose between insert
        ' and update.
        If Not dt Is Nothing AndAlso dt.Rows.Count > 0 Then
            ' If several rows share the same rkv_id and label, only the first one returned is
            ' used.
            Dim r As DataRow = dt.Rows(0)
            ' The defaults are set on the in-memory row only and reach the database only if the
            ' row is later passed to UpdateElementPosition.
            If IsDBNull(r("xWert")) Then r("xWert") = 0
            If IsDBNull(r("yWert")) Then r("yWert") = 0
            If IsDBNull(r("Rotation")) Then r("Rotation") = 0
            If IsDBNull(r("Skalierung")) Then r("Skalierung") = 1
            If IsDBNull(r("Hidden")) Then r("Hidden") = False
            ' A stored scale of 0 is read back as 1, so a row saved with 0 still draws at normal
            ' size.
            If r("Skalierung") = 0 Then r("Skalierung") = 1

            Return r
        Else
            Return Nothing
        End If

    End Function

    Public Shared Sub InsertElementPosition(ds As XMLStructure.TORTERIODataSource, rkvId As String, annoName As String, xOffset As Double, yOffset As Double, rotation As Double, scale As Double, hidden As Boolean, userId As Integer)

        Dim mgr As New InsertUpateManager(ds, "t_fm_elementposition")

        mgr.AddDataParameter("RKV_ID", rkvId)
        mgr.AddDataParameter("Beschriftung", annoName)
        mgr.AddDataParameter("xWert", xOffset)
        mgr.AddDataParameter("yWert", yOffset)
        mgr.AddDataParameter("Rotation", rotation)
        mgr.AddDataParameter("Skalierung", scale)
        mgr.AddDataParameter("CRUID", userId)
        mgr.AddDataParameter("CRDAT", Date.Now)
        mgr.AddDataParameter("CHUID", userId)
        mgr.AddDataParameter("CHDAT", Date.Now)
        mgr.AddDataParameter("Hidden", hidden)
        mgr.PerformInsert()

    End Sub

    ''' <summary>
    ''' The row must have the columns xWert, yWert, Rotation, Skalierung, Hidden and AutoId, as a
    ''' row from SelectElementPosition does.
    ''' </summary>
    Public Shared Sub UpdateElementPosition(ds As XMLStructure.TORTERIODataSource, elementPosRow As System.Data.DataRow, userId As Integer)
        Dim mgr As New InsertUpateManager(ds, "t_fm_elementposition")

        mgr.AddDataParameter("xWert", elementPosRow("xWert"))
        mgr.AddDataParameter("yWert", elementPosRow("yWert"))
        mgr.AddDataParameter("Rotation", elementPosRow("Rotation"))
        mgr.AddDataParameter("Skalierung", elementPosRow("Skalierung"))
        mgr.AddDataParameter("CHUID", userId)
        mgr.AddDataParameter("CHDAT", Date.Now)
        mgr.AddDataParameter("Hidden", elementPosRow("Hidden"))
        mgr.AddWhereParameter("AutoId", elementPosRow("AutoId"))
        mgr.PerformUpdate()
        
    End Sub

    Public Shared Sub UpdateElementPosition(ds As XMLStructure.TORTERIODataSource, rkvId As String, annoName As String, xOffset As Double, yOffset As Double, rotation As Double, scale As Double, hidden As Boolean, userId As Integer)

        Dim mgr As New InsertUpateManager(ds, "t_fm_elementposition")

        mgr.AddDataParameter("xWert", xOffset)
        mgr.AddDataParameter("yWert", yOffset)
        mgr.AddDataParameter("Rotation", rotation)
        mgr.AddDataParameter("Skalierung", scale)
        mgr.AddDataParameter("CHUID", userId)
        mgr.AddDataParameter("CHDAT", Date.Now)
        mgr.AddDataParameter("Hidden", hidden)

        ' The filter uses rkv_id and label together, the same key that SelectElementPosition looks
        ' up.
        mgr.AddWhereParameter("RKV_ID", rkvId)
        mgr.AddWhereParameter("Beschriftung", annoName)

        mgr.PerformUpdate()

    End Sub

End Class
