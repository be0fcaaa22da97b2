''' <summary>The update check and the file download, against the stock service
''' stand-in started on a free port, serving a folder of its own, with 1.2.0.0 as the latest version.</summary>
Public Class StockServiceTests
    Implements IDisposable

    Private ReadOnly mService As StandIn
    Private ReadOnly mUrl As String

    Public Sub New()
        Dim free As New Net.Sockets.TcpListener(Net.IPAddress.Loopback, 0)
        free.Start()
        Dim port As Integer = CType(free.LocalEndpoint, Net.IPEndPoint).Port
        free.Stop()
        mService = New StandIn("StockService.exe", port.ToString(), "1.2.0.0")
        mUrl = "http://127.0.0.1:" & port & "/"
    End Sub

    Public Sub Dispose() Implements IDisposable.Dispose
        mService.Dispose()
    End Sub

    <Fact>
    Public Sub UpdateAvailiableAnswersWhetherANewerVersionExists()
        Dim service As New no.galderel.www.ALTALIOStock With {.Url = mUrl & "webservices/stock.asmx"}
        Assert.True(service.UpdateAvailiable("1.1.9.0"))
        Assert.False(service.UpdateAvailiable("1.2.0.0"))
        Assert.True(service.EndUpdateAvailiable(service.BeginUpdateAvailiable("1.0.0.5", Nothing, Nothing)))
        Assert.False(service.EndUpdateAvailiable(service.BeginUpdateAvailiable("2.0", Nothing, Nothing)))
        ' A text that is not a version makes the service fault, which reaches the client as a
        ' SoapException.
        Assert.Throws(Of Web.Services.Protocols.SoapException)(Function() service.UpdateAvailiable("ny"))
    End Sub

    <Fact>
    Public Sub DownloadFileFetchesTheServedFileWithProgressOrSaysWhyNot()
        ' The upper bound 9999 gives 10000 bytes, and seed 7 makes them the same on every run.
        Dim content(9999) As Byte
        Call New Random(7).NextBytes(content)
        File.WriteAllBytes(Path.Combine(mService.Folder, "LanlaNix.cab"), content)
        Dim local As String = Path.Combine(mService.Folder, "hentet.cab")
        Dim progress As New List(Of Integer)
        ' The delegate is kept in a variable so that exactly this handler can be removed from the
        ' shared event, in Finally even when the download throws.
        Dim record As CEFunctions.DownloadFileProgressEventHandler = Sub(p) progress.Add(p)
        AddHandler CEFunctions.DownloadFileProgress, record
        Try
            Assert.True(CEFunctions.DownloadFile(local, mUrl & "LanlaNix.cab"))
        Finally
            RemoveHandler CEFunctions.DownloadFileProgress, record
        End Try
        Assert.Equal("Oppdatering hentet ned", CEFunctions.DownloadFileResult)
        Assert.Equal(content, File.ReadAllBytes(local))
        Assert.Equal(100, progress.Last())
        ' Progress must end at 100 and never go down.
        Assert.Equal(progress.OrderBy(Function(p) p), progress)

        Assert.False(CEFunctions.DownloadFile(Path.Combine(mService.Folder, "mangler.cab"), mUrl & "mangler.cab"))
        Assert.StartsWith("Kunne ikke hente ned oppdatering (", CEFunctions.DownloadFileResult)

        ' A server that breaks off partway: the download fails, and the next try can write the file.
        Dim broken As New Net.Sockets.TcpListener(Net.IPAddress.Loopback, 0)
        broken.Start()
        Dim server As Threading.Tasks.Task = Threading.Tasks.Task.Run(
            Sub()
                Using client As Net.Sockets.TcpClient = broken.AcceptTcpClient()
                    Dim stream As Net.Sockets.NetworkStream = client.GetStream()
                    stream.Read(New Byte(4095) {}, 0, 4096)
                    ' The client's request is read first. The chunk header 2710 is hex for 10000,
                    ' but only 100 bytes follow before the connection closes.
                    Dim head() As Byte = Text.Encoding.ASCII.GetBytes("HTTP/1.1 200 OK" & vbCrLf & "Transfer-Encoding: chunked" & vbCrLf & vbCrLf & "2710" & vbCrLf)
                    stream.Write(head, 0, head.Length)
                    stream.Write(content, 0, 100)
                End Using
            End Sub)
        Assert.False(CEFunctions.DownloadFile(local, "http://" & broken.LocalEndpoint.ToString() & "/LanlaNix.cab"))
        server.Wait()
        broken.Stop()
        ' The failure text is passed as the assertion message, so a failed retry shows why.
        Assert.True(CEFunctions.DownloadFile(local, mUrl & "LanlaNix.cab"), CEFunctions.DownloadFileResult)
        Assert.Equal(content, File.ReadAllBytes(local))
    End Sub
End Class
