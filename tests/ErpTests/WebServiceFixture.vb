Imports System.Diagnostics
Imports System.IO
Imports System.Net
Imports System.Xml.Linq

''' <summary>
''' Serves garsaLor's web services for the proxy tests: copies the site of garsaLor/src (the
''' .asmx files and bin/) into a temporary folder with a Web.config whose connection strings point
''' at the test's SQL Server stand-in, and starts the xsp4 stand-in (stubs/Xsp4) on it on a free
''' port. Needs the "Database" collection's DatabaseFixture to be started first.
''' </summary>
Public Class WebServiceFixture
    Implements IDisposable

    Public ReadOnly Port As Integer
    Private ReadOnly site As String
    Private ReadOnly server As Process

    Public Sub New()
        Dim source = Path.Combine(DatabaseFixture.Root, "garsaLor", "src")
        site = Path.Combine(Path.GetTempPath(), "erp-site-" & Guid.NewGuid().ToString("N"))
        Directory.CreateDirectory(Path.Combine(site, "bin"))
        For Each asmx In Directory.GetFiles(source, "*.asmx")
            File.Copy(asmx, Path.Combine(site, Path.GetFileName(asmx)))
        Next
        For Each binary In Directory.GetFiles(Path.Combine(source, "bin"))
            File.Copy(binary, Path.Combine(site, "bin", Path.GetFileName(binary)))
        Next
        Dim config = XDocument.Load(Path.Combine(source, "Web.config"))
        For Each setting In config.Root.Element("appSettings").Elements("add")
            Dim catalog = If(setting.Attribute("key").Value = "DataConnectionString_SND_POSTING", "ERP_SND", "ERP")
            setting.SetAttributeValue("value", DatabaseFixture.ConnectionString(catalog))
        Next
        config.Save(Path.Combine(site, "Web.config"))

        Port = DatabaseFixture.FreePort()
        Dim host = Path.Combine(DatabaseFixture.Root, "stubs", "Xsp4", "bin", "Debug", "net48", "Xsp4.exe")
        Dim info As New ProcessStartInfo("mono", String.Format("""{0}"" --port {1} --address 127.0.0.1 --root ""{2}"" --nonstop", host, Port, site)) With {
            .UseShellExecute = False, .RedirectStandardOutput = True, .RedirectStandardError = True}
        info.EnvironmentVariables("MONO_PATH") = Path.GetDirectoryName(host)
        server = Process.Start(info)
        server.BeginOutputReadLine()
        server.BeginErrorReadLine()

        ' The first request starts the web application; wait until a service describes itself.
        Dim deadline = DateTime.Now.AddSeconds(60)
        Try
            Do
                Try
                    Using client As New WebClient
                        client.DownloadString(Url("wsMonthClose") & "?wsdl")
                    End Using
                    Exit Do
                Catch ex As WebException When DateTime.Now < deadline AndAlso Not server.HasExited
                    Threading.Thread.Sleep(250)
                End Try
            Loop
        Catch
            Dispose()
            Throw
        End Try
    End Sub

    ''' <summary>The address of one service, as renleNo's settings name it but on this port.</summary>
    Public Function Url(service As String) As String
        Return String.Format("http://localhost:{0}/{1}.asmx", Port, service)
    End Function

    Public Sub Dispose() Implements IDisposable.Dispose
        If Not server.HasExited Then server.Kill()
        server.WaitForExit()
        Directory.Delete(site, True)
    End Sub
End Class
