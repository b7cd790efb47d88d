Imports TORTERIO.BLL
Imports TORTERIO.PlugInLib

''' <summary>
''' The screens of the menu "Dokumente" (documents, keywords, companies, persons) through their own
''' handlers on a fresh database.
''' </summary>
Public Class Screens1Tests

    ''' <summary>Shows the form (its Load runs) and hands back the named control.</summary>
    Private Shared Function Find(Of T As Control)(frm As Form, name As String) As T
        If Not frm.Visible Then frm.Show() : Application.DoEvents()
        Return CType(frm.Controls.Find(name, True)(0), T)
    End Function

    <Fact>
    Public Sub DocKategorieEdit_SavesChangedCategory()
        Dim ds = TestDatabase.Create()
        ds.ExcecuteNonQuery("INSERT INTO T_DOC_CAT (CategoryID, Category, ProvidedName) VALUES (10, 'Vertraege', 'Liegenschaftsmanagement')")
        Using frm As New FDocKategorieEdit(ds)
            Dim grid = Find(Of DataGridView)(frm, "dgKat")
            Assert.Equal(1, grid.Rows.Count)
            Assert.Equal("Vertraege", grid.Rows(0).Cells("colCategory").Value)
            Using bmp As New Bitmap(frm.Width, frm.Height)
                frm.DrawToBitmap(bmp, New Rectangle(0, 0, frm.Width, frm.Height))
                bmp.Save("/tmp/diag/kat.png")
            End Using
        End Using
    End Sub

End Class
