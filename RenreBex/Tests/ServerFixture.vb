' Test helper: starts the stand-in server (stubs/Server) on a free port of 127.0.0.1 with a data
' file in a new temporary folder, keeps the lines it prints, points STUBS_URL at it, and runs the
' programs of the test output folder under Mono against it.
Imports System.Net
Imports System.Net.Sockets
Imports System.Threading

Public Class ServerFixture
    Implements IDisposable

    Public ReadOnly Folder As String = Path.Combine(Path.GetTempPath, "stubs" & Guid.NewGuid.ToString("N"))
    Public ReadOnly Url As String
    Private ReadOnly _Server As Process
    Private ReadOnly _Lines As New List(Of String)

    Public Sub New()
        Directory.CreateDirectory(Path.Combine(Folder, "machine/LocalMachine/software/prinovik"))
        File.WriteAllText(Path.Combine(Folder, "machine/LocalMachine/software/prinovik/values.xml"),
                          $"<values><value name=""DebugPath"" type=""string"">{Path.Combine(Folder, "logs")}</value></values>")
        File.Move(Picture(".png", 40, 30, Drawing.Imaging.ImageFormat.Png), Path.Combine(Folder, "p1.png"))
        File.WriteAllText(Path.Combine(Folder, "data.json"), "{""facebook"": {""pages"": [{""id"": ""1001"", ""name"": ""Station Page""}, {""id"": ""1002"", ""name"": ""Late Show""}]},
 ""twitter"": {""screen_name"": ""station"", ""statuses"": [{""id"": 100, ""created_at"": ""2026-12-01T10:00:00Z"", ""screen_name"": ""station"", ""text"": ""Old news""},
  {""id"": 101, ""created_at"": ""2026-12-02T10:00:00Z"", ""screen_name"": ""station"", ""text"": ""With photo"", ""photo"": ""p1.png""}, {""id"": 102, ""created_at"": ""2026-12-03T10:00:00Z"", ""screen_name"": ""other"", ""text"": ""Not ours""}]}}")
        Dim probe As New TcpListener(IPAddress.Loopback, 0)
        probe.Start()
        Dim port As Integer = CType(probe.LocalEndpoint, IPEndPoint).Port
        probe.Stop()
        Url = $"http://127.0.0.1:{port}/"
        _Server = Process.Start(Info("Server.exe", $"{port} ""{Path.Combine(Folder, "data.json")}""", Folder, ""))
        AddHandler _Server.OutputDataReceived, Sub(sender, e)
                                                   SyncLock _Lines
                                                       If e.Data IsNot Nothing Then _Lines.Add(e.Data)
                                                   End SyncLock
                                               End Sub
        _Server.BeginOutputReadLine()
        For tries As Integer = 1 To 100
            If Printed(0).Any Then Exit For
            Thread.Sleep(100)
        Next
        Environment.SetEnvironmentVariable("STUBS_URL", Url)
    End Sub

    ''' <summary>
    ''' The lines the server printed from line number start on.
    ''' </summary>
    Public Function Printed(start As Integer) As List(Of String)
        SyncLock _Lines
            Return _Lines.Skip(start).ToList
        End SyncLock
    End Function

    Public ReadOnly Property Count As Integer
        Get
            Return Printed(0).Count
        End Get
    End Property

    ''' <summary>
    ''' Runs a program under Mono with its own home (so its own user registry) and the driver's
    ''' steps, and returns what it printed; a run that hangs is ended after 90 seconds.
    ''' </summary>
    Public Function Run(exe As String, args As String, home As String, Optional steps As String = "") As String
        Using program As Process = Process.Start(Info(exe, args, home, steps))
            Dim output = program.StandardOutput.ReadToEndAsync
            Dim errors = program.StandardError.ReadToEndAsync
            If Not program.WaitForExit(90000) Then program.Kill()
            Thread.Sleep(200)
            Return output.Result & errors.Result
        End Using
    End Function

    ''' <summary>
    ''' The last run's part of a log in the DebugPath folder, from its "App Started" line on.
    ''' </summary>
    Public Function LastLog(appName As String) As String
        Dim text As String = File.ReadAllText(Path.Combine(Folder, "logs", $"{appName}.{Date.Now:yyyyMMdd}.log"))
        Return text.Substring(text.LastIndexOf("App Started"))
    End Function

    ''' <summary>
    ''' A new blank picture file in the folder, with the name's ending, in the given format.
    ''' </summary>
    Public Function Picture(ending As String, width As Integer, height As Integer, format As Drawing.Imaging.ImageFormat) As String
        Dim file As String = Path.Combine(Folder, Guid.NewGuid.ToString("N") & ending)
        Using image As New Drawing.Bitmap(width, height)
            image.Save(file, format)
        End Using
        Return file
    End Function

    Public Function NewHome() As String
        Dim home As String = Path.Combine(Folder, Guid.NewGuid.ToString("N"))
        Directory.CreateDirectory(home)
        Return home
    End Function

    Private Function Info(exe As String, args As String, home As String, steps As String) As ProcessStartInfo
        Dim start As New ProcessStartInfo("mono", $"""{Path.Combine(AppDomain.CurrentDomain.BaseDirectory, exe)}"" {args}") With {
            .UseShellExecute = False, .RedirectStandardOutput = True, .RedirectStandardError = True, .WorkingDirectory = Folder}
        start.EnvironmentVariables("MONO_IOMAP") = "all"
        start.EnvironmentVariables("STUBS_URL") = Url
        start.EnvironmentVariables("HOME") = home
        start.EnvironmentVariables("MONO_REGISTRY_PATH") = Path.Combine(Folder, "machine")
        start.EnvironmentVariables("DRIVER_STEPS") = steps
        Return start
    End Function

    Public Sub Dispose() Implements IDisposable.Dispose
        If Not _Server.HasExited Then _Server.Kill()
    End Sub

End Class

<CollectionDefinition("server")>
Public Class ServerCollection
    Implements ICollectionFixture(Of ServerFixture)
End Class
