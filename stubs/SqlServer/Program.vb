' Stand-in for Microsoft SQL Server: a console program that listens on 127.0.0.1 and speaks
' TDS to System.Data.SqlClient, running T-SQL on catalogs kept in SQLite.
' Usage: SqlServer --port N --data DIR [catalog=script.sql ...]
Imports System.IO
Imports System.Runtime.InteropServices
Imports System.Threading

''' <summary>
''' Reads the port, the data folder and catalog=script pairs (anything else exits with 2), loads
''' each script into its catalog with failures only logged, then serves TDS until SIGINT or SIGTERM.
''' </summary>
Module Program
    Function Main(args As String()) As Integer
        Dim port = 1433
        Dim dataFolder = Path.Combine(Directory.GetCurrentDirectory(), "data")
        Dim scripts As New List(Of KeyValuePair(Of String, String))()
        Dim i = 0
        While i < args.Length
            Dim a = args(i)
            If a = "--port" AndAlso i + 1 < args.Length Then
                port = Integer.Parse(args(i + 1))
                i += 1
            ElseIf a = "--data" AndAlso i + 1 < args.Length Then
                dataFolder = Path.GetFullPath(args(i + 1))
                i += 1
            ElseIf a.Contains("="c) Then
                Dim eq = a.IndexOf("="c)
                scripts.Add(New KeyValuePair(Of String, String)(a.Substring(0, eq), Path.GetFullPath(a.Substring(eq + 1))))
            Else
                Console.Error.WriteLine("usage: SqlServer --port N --data DIR [catalog=script.sql ...]")
                Return 2
            End If
            i += 1
        End While
        Text.Encoding.RegisterProvider(Text.CodePagesEncodingProvider.Instance)
        Directory.CreateDirectory(dataFolder)
        For Each s In scripts
            Try
                Session.LoadScript(dataFolder, s.Key, s.Value)
            Catch ex As Exception
                Console.Error.WriteLine("loading " & s.Value & " into " & s.Key & ": " & ex.Message)
            End Try
        Next

        Dim server As New TdsServer(port, dataFolder)
        server.Start()
        Dim stopped As New ManualResetEventSlim(False)
        Dim onSignal As Action(Of PosixSignalContext) = Sub(c)
                                                            c.Cancel = True
                                                            stopped.Set()
                                                        End Sub
        ' Ctrl-C (SIGINT) and SIGTERM stop it
        Using int = PosixSignalRegistration.Create(PosixSignal.SIGINT, onSignal),
              term = PosixSignalRegistration.Create(PosixSignal.SIGTERM, onSignal)
            Console.WriteLine("listening on 127.0.0.1:" & server.Port)
            Console.Out.Flush()
            stopped.Wait()
        End Using
        server.Stop()
        Return 0
    End Function
End Module
