' Runs the CloudServices client against a WebServer started per test on a fresh database: a wrong
' password, then login, upload, listing, download and logout. The constructor starts the host and
' builds the base URL that each test hands to a new client. Dispose stops that server, so no test
' sees another test's server or uploads.
Imports CloudServices
Imports TORTERIO.WebHost

''' <summary>
''' Part 001's HTTP calls against the web server stand-in (stubs/WebHost) on this machine, on a fresh database whose
''' first user (admin) has a password. Alone, since the host sets the process-wide PlugInManager per request.
''' </summary>
<Collection("WebHost")>
Public Class CloudServicesTests
    Implements IDisposable

    ''' <summary>
    ''' Kept only so that Dispose can stop the server this instance started.
    ''' </summary>
    Private ReadOnly m_Server As WebServer
    Private ReadOnly m_Url As String

    Public Sub New()
        Dim host = WebHostTests.StartServer(TestDatabase.Create())
        m_Server = host.Server
        m_Url = "http://localhost:" & host.Port & "/RKVViewWeb/CloudServices/CloudServices/"
    End Sub

    Public Sub Dispose() Implements IDisposable.Dispose
        m_Server.Stop()
    End Sub

    <Fact>
    Public Sub WrongPassword_IsRefused()
        Dim cs As New CloudServices.CloudServices(m_Url)
        Dim err As String = ""
        Assert.False(cs.Login("admin", "falsch", err))
        ' A refused password returns False without filling err, and afterwards the client reports
        ' that it is not logged in.
        Assert.Equal("", err)
        Assert.False(cs.GetLoginStatus())
    End Sub

    <Fact>
    Public Sub LoginUploadListDownload_GivesBackTheUpload()
        Dim cs As New CloudServices.CloudServices(m_Url)
        Assert.True(cs.Login("admin", "geheim"))
        Assert.True(cs.GetLoginStatus())

        Dim progress As New List(Of Double)
        AddHandler cs.ProgressChanged, Sub(docId, p) progress.Add(p)
        ' About 300 KB of padding; the test requires only that the last reported progress value is
        ' 1.0.
        Dim data = Text.Encoding.UTF8.GetBytes("Zählerstände 2024" & New String("x"c, 300000))
        Dim id = cs.UploadFile(data, "HID.1", "Export", "Kurzinfo", CloudServices.CloudServices.DOC_CAT.Dokumentenaustausch, CloudServices.CloudServices.DOC_WID.RKVExport, , , "rce")
        Assert.True(id > 0)
        Assert.Equal(1.0, progress.Last())

        Dim list = cs.GetDokumentInfosForHID("HID.1", 4224, 12)
        Assert.Equal(id, CInt(list.Rows.Cast(Of DataRow).Single()("ID")))
        ' A different HID must list nothing, so the listing is filtered by HID.
        Assert.Equal(0, cs.GetDokumentInfosForHID("HID.2", 4224, 12).Rows.Count)
        Assert.NotNull(cs.GetHIDsForCurrentUser())

        Dim doc = cs.Download(id)
        Assert.Equal("Export", doc.Name)
        Assert.Equal("Kurzinfo", doc.Kurzinfo)
        Assert.Equal(data, doc.Data)

        Assert.True(cs.Logout())
        Assert.False(cs.GetLoginStatus())
    End Sub

End Class

<CollectionDefinition("WebHost", DisableParallelization:=True)>
Public Class WebHostCollection
End Class
