Imports System.Configuration
Imports System.Diagnostics
Imports System.IO
Imports System.Net
Imports System.Net.Sockets
Imports System.Reflection
Imports System.Xml.Linq

''' <summary>
''' Starts the SQL Server stand-in (stubs/SqlServer) on a free port with a fresh data folder,
''' loads every catalog script of garsaLor/db into it, and writes the connection strings
''' that DataBaseAccessSystem reads into this test assembly's config.
''' </summary>
Public Class DatabaseFixture
    Implements IDisposable

    ''' <summary>
    ''' Computed once when the type is first used, by walking up from the test output folder to the
    ''' folder that holds ERP.slnx.
    ''' </summary>
    Public Shared ReadOnly Root As String = FindRoot()
    Public Shared Port As Integer
    Private ReadOnly server As Process
    Private ReadOnly dataFolder As String

    ''' <summary>
    ''' Starts the server and loads the scripts before rewriting the config, so the connection
    ''' strings never name a port with nothing listening on it.
    ''' </summary>
    Public Sub New()
        Port = FreePort()
        ' A fresh folder per run under the temp path, removed again in Dispose.
        dataFolder = Path.Combine(Path.GetTempPath(), "erp-tests-" & Guid.NewGuid().ToString("N"))
        Directory.CreateDirectory(dataFolder)
        Dim args = String.Format("--port {0} --data ""{1}""", Port, dataFolder)
        ' Each script is passed as NAME="path", NAME being the file name without its extension.
        For Each script As String In Directory.GetFiles(Path.Combine(Root, "garsaLor", "db"), "*.sql")
            args &= String.Format(" {0}=""{1}""", Path.GetFileNameWithoutExtension(script), script)
        Next
        server = StartStandIn("SqlServer", args, TimeSpan.FromMinutes(2))

        Dim configFile = AppDomain.CurrentDomain.SetupInformation.ConfigurationFile
        Dim config = XDocument.Load(configFile)
        Dim settings = config.Root.Element("appSettings")
        settings.RemoveNodes()
        ' Three keys point at the ERP catalog and one at ERP_SND; RemoveNodes above first drops
        ' every earlier appSettings entry.
        For Each pair As String In {"DataConnectionString=ERP", "DataConnectionString_JV_POSTING=ERP", "ReportDataConnection=ERP", "DataConnectionString_SND_POSTING=ERP_SND"}
            Dim parts = pair.Split("="c)
            settings.Add(New XElement("add", New XAttribute("key", parts(0)), New XAttribute("value", ConnectionString(parts(1)))))
        Next
        config.Save(configFile)
        ' Mono keeps the configuration it loaded (the runner has read it already) and its
        ' RefreshSection does nothing: drop the loaded one so that the next read opens the file.
        Dim system = GetType(ConfigurationManager).GetField("configSystem", BindingFlags.Static Or BindingFlags.NonPublic).GetValue(Nothing)
        ' GetField returns Nothing where the configuration system has no such field; the reset is
        ' then skipped and only RefreshSection runs.
        Dim loaded = system.GetType().GetField("cfg", BindingFlags.Instance Or BindingFlags.NonPublic)
        If loaded IsNot Nothing Then loaded.SetValue(system, Nothing)
        ConfigurationManager.RefreshSection("appSettings")
    End Sub

    ''' <summary>Starts stubs/NAME (a net10.0 program run with dotnet) and waits for its "listening" line.</summary>
    Public Shared Function StartStandIn(name As String, args As String, wait As TimeSpan) As Process
        Dim dll = Path.Combine(Root, "stubs", name, "bin", "Debug", "net10.0", name & ".dll")
        Dim info As New ProcessStartInfo("dotnet", String.Format("""{0}"" {1}", dll, args)) With {.UseShellExecute = False, .RedirectStandardOutput = True}
        Dim listening As New Threading.ManualResetEventSlim
        Dim started As New Process With {.StartInfo = info}
        ' Only a line that starts with "listening" releases the wait; other output is read and
        ' ignored.
        AddHandler started.OutputDataReceived, Sub(sender, e) If e.Data IsNot Nothing AndAlso e.Data.StartsWith("listening") Then listening.Set()
        started.Start()
        ' Without BeginOutputReadLine no OutputDataReceived event fires, and the wait would time
        ' out.
        started.BeginOutputReadLine()
        ' On timeout a still-running process is killed so no stray server is left behind.
        If Not listening.Wait(wait) Then
            If Not started.HasExited Then started.Kill()
            Throw New InvalidOperationException("The " & name & " stand-in did not start listening.")
        End If
        Return started
    End Function

    Public Shared Function ConnectionString(catalog As String) As String
        Return String.Format("Data Source=127.0.0.1,{0};Initial Catalog={1};User ID=sa;Password=sa", Port, catalog)
    End Function

    Public Shared Function FreePort() As Integer
        Dim listener As New TcpListener(IPAddress.Loopback, 0)
        listener.Start()
        Dim free = CType(listener.LocalEndpoint, IPEndPoint).Port
        listener.Stop()
        Return free
    End Function

    Private Shared Function FindRoot() As String
        Dim folder = AppDomain.CurrentDomain.BaseDirectory
        ' TrimEnd drops the trailing separator of BaseDirectory; without it GetDirectoryName would
        ' return the same folder and never climb.
        Do Until File.Exists(Path.Combine(folder, "ERP.slnx"))
            folder = Path.GetDirectoryName(folder.TrimEnd(Path.DirectorySeparatorChar))
        Loop
        Return folder
    End Function

    Public Sub Dispose() Implements IDisposable.Dispose
        If Not server.HasExited Then server.Kill()
        ' Waiting for exit before deleting stops the server from holding files in the data folder.
        server.WaitForExit()
        Directory.Delete(dataFolder, True)
    End Sub
End Class

''' <summary>
''' xUnit builds one DatabaseFixture for every class marked Collection("Database") and runs those
''' classes one after another, all sharing one server.
''' </summary>
<CollectionDefinition("Database")>
Public Class DatabaseCollection
    Implements ICollectionFixture(Of DatabaseFixture)
End Class
