Imports System.IO
Imports System.Net
Imports System.Net.Sockets

<Assembly: CollectionBehavior(DisableTestParallelization:=True)>

''' <summary>
''' The assembly attribute above stops xUnit running tests in parallel; ServeOnce replaces the
''' process-wide default proxy, which parallel tests would share.
''' </summary>
Module Helpers
    Public ReadOnly strBin As String = AppDomain.CurrentDomain.BaseDirectory

    ' Runs RalreVia.exe, copied under strName, on the sample machine; returns its exit code
    Function RunProgram(strName As String, strProxy As String, intSeconds As Integer, ParamArray astrArgs() As String) As Integer
        Dim strExe As String = Path.Combine(strBin, strName)
        ' UseShellExecute must be False for EnvironmentVariables to reach the child process.
        Dim psi As New ProcessStartInfo("mono", """" & strExe & """ " & String.Join(" ", astrArgs)) With {.UseShellExecute = False}

        ' The copy's file name carries launch parameters that the program reads; True overwrites a
        ' copy left by an earlier run.
        If strName <> "RalreVia.exe" Then File.Copy(Path.Combine(strBin, "RalreVia.exe"), strExe, True)
        psi.EnvironmentVariables("http_proxy") = strProxy
        Using p As Process = Process.Start(psi)
            ' A hung run is killed and reported as -1, so exit-code assertions fail rather than
            ' block.
            If p.WaitForExit(intSeconds * 1000) Then Return p.ExitCode
            p.Kill()
            Return -1
        End Using
    End Function

    Function FreePort() As Integer
        Dim tl As New TcpListener(IPAddress.Loopback, 0)
        tl.Start()
        FreePort = CType(tl.LocalEndpoint, IPEndPoint).Port
        tl.Stop()
    End Function

    ' Starts the service stand-in, keeping its scans in strFolder; returns its proxy address
    Function StartService(strFolder As String, ByRef pService As Process) As String
        Dim intPort As Integer = FreePort()

        pService = Process.Start(New ProcessStartInfo("mono", """" & Path.Combine(strBin, "Service.exe") & """ " & intPort & " """ & strFolder & """") With {.UseShellExecute = False, .RedirectStandardOutput = True})
        For i As Integer = 1 To 100
            Try
                Using tc As New TcpClient("127.0.0.1", intPort)
                End Using
                Exit For
            Catch ex As SocketException
                Threading.Thread.Sleep(100)
            End Try
        Next
        Return "http://127.0.0.1:" & intPort
    End Function

    ' Answers one request as a proxy with strResponse; the task's result is the request as sent
    Function ServeOnce(strResponse As String) As Threading.Tasks.Task(Of String)
        Dim tl As New TcpListener(IPAddress.Loopback, 0)

        tl.Start()
        ' WebRequest calls that use the default proxy now reach this listener.
        WebRequest.DefaultWebProxy = New WebProxy("http://127.0.0.1:" & CType(tl.LocalEndpoint, IPEndPoint).Port)
        Return Threading.Tasks.Task.Run(
            Function()
                Using tc As TcpClient = tl.AcceptTcpClient(), ns As NetworkStream = tc.GetStream()
                    Dim strRequest As String = ""
                    While Not strRequest.EndsWith(vbCrLf & vbCrLf)
                        strRequest &= ChrW(ns.ReadByte())
                    End While
                    ' 25 is the length of this status line plus both CRLFs.
                    If strRequest.Contains("100-continue") Then ns.Write(Text.Encoding.ASCII.GetBytes("HTTP/1.1 100 Continue" & vbCrLf & vbCrLf), 0, 25)
                    ' With no Content-Length header the match is empty, so Val gives 0 and no body
                    ' is read.
                    Dim abBody() As Byte = New BinaryReader(ns).ReadBytes(CInt(Val(Text.RegularExpressions.Regex.Match(strRequest, "Content-Length: (\d+)").Groups(1).Value)))
                    Dim abResponse() As Byte = Text.Encoding.ASCII.GetBytes(strResponse)
                    ns.Write(abResponse, 0, abResponse.Length)
                    ' One exchange only; a later ServeOnce opens a new listener and resets the
                    ' proxy.
                    tl.Stop()
                    ' Code page 28591 maps each byte to one char of equal value, so callers can
                    ' recover binary body bytes such as gzip data.
                    Return strRequest & Text.Encoding.GetEncoding(28591).GetString(abBody)
                End Using
            End Function)
    End Function
End Module
