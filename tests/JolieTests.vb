Imports System.IO
Imports System.Net
Imports System.Net.Sockets
Imports Xunit

<Assembly: CollectionBehavior(DisableTestParallelization:=True)>

''' <summary>
''' The double-click's HTTP Jolie path, against the stand-in serving collection.xml on a free port.
''' </summary>
Public Class JolieTests
    Implements IDisposable

    Private ReadOnly StandIn As Process

    Public Sub New()
        Dim Probe As New TcpListener(IPAddress.Loopback, 0)
        Probe.Start()
        Dim Port As Integer = CType(Probe.LocalEndpoint, IPEndPoint).Port
        Probe.Stop()
        StandIn = Process.Start(New ProcessStartInfo("dotnet", {Path.Combine(AppContext.BaseDirectory, "JolieStandIn.dll"),
                                                                Path.Combine(AppContext.BaseDirectory, "collection.xml"), Port.ToString()}) With {
                                    .RedirectStandardOutput = True})
        ' The stand-in says that it listens once it does.
        StandIn.StandardOutput.ReadLine()
        ' These shared settings are why parallel test runs are disabled at assembly level.
        clsSettings.JolieServer = "localhost"
        clsSettings.JoliePort = Port
    End Sub

    <Fact>
    Public Sub SelectProfileSelectsAProfileOfTheCollection()
        clsJolie.SelectProfile("025192079227.17")
        ' The listening line was already read in the constructor, so the next output line is the
        ' selection.
        Assert.Equal("Selected 025192079227.17: The Example Film", StandIn.StandardOutput.ReadLine())
    End Sub

    <Fact>
    Public Sub SelectProfileThrowsForAnIdTheCollectionLacks()
        Dim ex As WebException = Assert.Throws(Of WebException)(Sub() clsJolie.SelectProfile("0000"))
        Assert.Equal(HttpStatusCode.NotFound, CType(ex.Response, HttpWebResponse).StatusCode)
    End Sub

    Public Sub Dispose() Implements IDisposable.Dispose
        StandIn.Kill()
        StandIn.Dispose()
    End Sub

End Class
