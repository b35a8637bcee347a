''' <summary>
''' Runs the stand-in host on the port of the tests' ServerPort.config for the whole run. Every
''' test class that talks to it belongs to the "host" collection, so they take turns, and each
''' test works on a tab of its own. Under Mono only a process's first client opens a channel of
''' its own and every later one logs each name it fails to take, so the tests share one client
''' and make their own only to hear events.
''' </summary>
Public Class HostFixture
    Implements IDisposable

    Public Shared ReadOnly Dir As String = AppDomain.CurrentDomain.BaseDirectory
    Private ReadOnly host As Process
    Public ReadOnly ba As ComClass

    ''' <summary>
    ''' The clients' diagnostic logs of this run go to a folder of its own under the tests' output.
    ''' </summary>
    Public Sub New()
        Dim config As String = IO.Path.Combine(Dir, "config")
        If IO.Directory.Exists(config) Then IO.Directory.Delete(config, True)
        Environment.SetEnvironmentVariable("XDG_CONFIG_HOME", config)
        host = StartHost(IO.Path.Combine(Dir, "sample.txt"), IO.File.ReadAllLines(IO.Path.Combine(Dir, "ServerPort.config"))(0))
        ba = New ComClass
    End Sub

    ''' <summary>
    ''' Starts Host.exe under mono and waits for the line that says it listens.
    ''' </summary>
    Public Shared Function StartHost(ByVal dataFile As String, ByVal port As String) As Process
        Dim info As New ProcessStartInfo("mono", """" & IO.Path.Combine(Dir, "Host.exe") & """ """ & dataFile & """ " & port)
        info.UseShellExecute = False
        info.RedirectStandardOutput = True
        Dim p As Process = Process.Start(info)
        p.StandardOutput.ReadLine()
        Return p
    End Function

    Public ReadOnly Property Output As IO.StreamReader
        Get
            Return host.StandardOutput
        End Get
    End Property

    ''' <summary>
    ''' Moves the shared client to a new tab, with the market open there when one is given.
    ''' </summary>
    Public Function NewTab(Optional ByVal marketId As Integer = 0) As ComClass
        Return OnNewTab(ba, marketId)
    End Function

    ''' <summary>
    ''' A client of its own on a new tab, to hear that tab's events.
    ''' </summary>
    Public Function NewClient(Optional ByVal marketId As Integer = 0) As ComClass
        Return OnNewTab(New ComClass, marketId)
    End Function

    Private Function OnNewTab(ByVal client As ComClass, ByVal marketId As Integer) As ComClass
        client.tabIndex = client.addTabPage()
        If marketId <> 0 Then client.openMarket(marketId, 1)
        Return client
    End Function

    Public Shared Function WaitFor(ByVal condition As Func(Of Boolean), Optional ByVal seconds As Double = 5) As Boolean
        Dim limit As Date = Now.AddSeconds(seconds)
        Do Until condition()
            If Now > limit Then Return False
            Threading.Thread.Sleep(50)
        Loop
        Return True
    End Function

    ''' <summary>
    ''' Deletes every tab but the first, so that no test's market keeps sending price updates, and
    ''' puts the shared client back as it was.
    ''' </summary>
    Public Sub Reset()
        ba.tabIndex = 0
        ba.includeNonRunners = False
        ba.raiseBetPlacedAllTabs = False
        While ba.tabPageCount > 1
            ba.deleteTabPage(ba.tabPageCount - 1)
        End While
    End Sub

    Public Sub Dispose() Implements IDisposable.Dispose
        host.Kill()
    End Sub
End Class

''' <summary>
''' A test class that talks to the stand-in host; its tabs are closed after each test.
''' </summary>
<Collection("host")>
Public MustInherit Class HostTest
    Implements IDisposable

    Protected ReadOnly fixture As HostFixture

    Protected Sub New(ByVal fixture As HostFixture)
        Me.fixture = fixture
    End Sub

    Public Sub Dispose() Implements IDisposable.Dispose
        fixture.Reset()
    End Sub
End Class

<CollectionDefinition("host")>
Public Class HostCollection
    Implements ICollectionFixture(Of HostFixture)
End Class
