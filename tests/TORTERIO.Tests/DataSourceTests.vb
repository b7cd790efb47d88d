' Checks that writes inside a transaction are undone by a rollback and kept by a commit: row A,
' inserted and rolled back, must count zero, while row B, committed in a second transaction, reads
' back its value.
Imports TORTERIO.XMLStructure

Public Class DataSourceTests

    <Fact>
    Public Sub Transaction_RollbackDiscardsAndCommitKeeps()
        Dim ds = TestDatabase.Create()
        ds.BeginTransaction()
        ds.ExcecuteNonQuery("insert into WebConfig (NAME, VALUE) values (@n, @v)", ds.GetNewParameter("n", "A"), ds.GetNewParameter("v", "1"))
        ds.RollbackTransaction()
        ds.BeginTransaction()
        ds.ExcecuteNonQuery("insert into WebConfig (NAME, VALUE) values (@n, @v)", ds.GetNewParameter("n", "B"), ds.GetNewParameter("v", "2"))
        ds.CommitTransaction()
        Assert.Equal(0, CInt(ds.GetValue("select count(*) from WebConfig where NAME = @n", ds.GetNewParameter("n", "A"))))
        Assert.Equal("2", CStr(ds.GetValue("select VALUE from WebConfig where NAME = @n", ds.GetNewParameter("n", "B"))))
    End Sub

End Class
