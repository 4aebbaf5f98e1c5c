' Stand-in for RalreVia's web service: Service.exe PORT FOLDER listens on 127.0.0.1:PORT as the
' HTTP proxy that the program is pointed at (http_proxy), so the program's own
' http://<sub>.ralrevia.<tld>.example addresses reach it.
'  POST …/upload  takes the multipart gzip scan, keeps it as FOLDER/<id>.xml and answers with a
'                 url header http://<host asked for>/summary/<id>.
'  GET …/score/<id>  answers the score of that scan: 100 less 10 for each startup item, at least 0.
' A body that is not a gzip XML scan gets 400, an unknown id or address 404, and anything else
' (such as an https CONNECT) 405.
Imports System.IO
Imports System.IO.Compression
Imports System.Net
Imports System.Net.Sockets
Imports System.Text
Imports System.Text.RegularExpressions
Imports System.Xml

Module Service
    Private strFolder As String

    Sub Main(astrArgs() As String)
        Dim tlListener As New TcpListener(IPAddress.Loopback, CInt(astrArgs(0)))

        strFolder = astrArgs(1)
        Directory.CreateDirectory(strFolder)
        tlListener.Start()
        Do
            Using tcClient As TcpClient = tlListener.AcceptTcpClient()
                Try
                    Answer(tcClient.GetStream())
                Catch ex As Exception
                    Console.Error.WriteLine(ex.Message)
                End Try
            End Using
        Loop
    End Sub

    Private Sub Answer(nsClient As NetworkStream)
        Dim strRequest As String = ReadLine(nsClient)
        Dim nvcHeaders As New Specialized.NameValueCollection
        Dim strLine As String = ReadLine(nsClient)
        Dim abBody() As Byte
        Dim match As Match = Regex.Match(strRequest, "^(\w+) http://([a-z0-9.-]*\.ralrevia\.[a-z]+\.example)(?::80)?/(\S*) HTTP", RegexOptions.IgnoreCase)

        Console.WriteLine(strRequest)
        While strLine <> ""
            nvcHeaders.Add(strBefore(strLine, ":"), Mid(strLine, InStr(strLine, ":") + 1).Trim())
            strLine = ReadLine(nsClient)
        End While
        If nvcHeaders("Expect") = "100-continue" Then Send(nsClient, "100 Continue", Nothing, Nothing)
        abBody = New BinaryReader(nsClient).ReadBytes(CInt(Val(nvcHeaders("Content-Length"))))

        If Not match.Success Then
            Send(nsClient, "405 Method Not Allowed", Nothing, Nothing)
        ElseIf match.Groups(1).Value = "POST" And match.Groups(3).Value = "upload" Then
            Dim strXML As String = ReadScan(abBody, strAfter(nvcHeaders("Content-Type"), "boundary="))
            If strXML Is Nothing Then
                Send(nsClient, "400 Bad Request", Nothing, Nothing)
            Else
                Dim strId As String = Guid.NewGuid.ToString("N")
                File.WriteAllText(Path.Combine(strFolder, strId & ".xml"), strXML)
                Send(nsClient, "200 OK", "url: http://" & match.Groups(2).Value & "/summary/" & strId, "")
            End If
        ElseIf match.Groups(1).Value = "GET" And match.Groups(3).Value Like "score/*" Then
            Dim strFile As String = Path.Combine(strFolder, Path.GetFileName(match.Groups(3).Value) & ".xml")
            If File.Exists(strFile) Then
                Dim xdScan As New XmlDocument
                xdScan.Load(strFile)
                Send(nsClient, "200 OK", Nothing, CStr(Math.Max(0, 100 - 10 * xdScan.SelectNodes("/scan/startup/item").Count)))
            Else
                Send(nsClient, "404 Not Found", Nothing, Nothing)
            End If
        Else
            Send(nsClient, "404 Not Found", Nothing, Nothing)
        End If
    End Sub

    ' The scan inside a multipart body (its part headers end with a blank line, the part with
    ' the closing boundary); Nothing when it is not a gzip XML scan
    Private Function ReadScan(abBody() As Byte, strBoundary As String) As String
        Dim strBody As String = Encoding.GetEncoding(28591).GetString(abBody)
        Dim intStart As Integer = strBody.IndexOf(vbLf & vbLf)
        Dim intCRLF As Integer = strBody.IndexOf(vbCrLf & vbCrLf)
        Dim intEnd As Integer = strBody.LastIndexOf("--" & strBoundary & "--")

        If intCRLF >= 0 And (intCRLF < intStart Or intStart < 0) Then intStart = intCRLF + 4 Else intStart += 2
        If strBoundary = "" Or intStart < 2 Or intEnd < intStart Or Not strBody.StartsWith("--" & strBoundary) Then Return Nothing
        Try
            Using gz As New GZipStream(New MemoryStream(abBody, intStart, intEnd - intStart), CompressionMode.Decompress),
                  rdr As New StreamReader(gz, Encoding.UTF8)
                Dim strXML As String = rdr.ReadToEnd()
                Dim xdScan As New XmlDocument
                xdScan.LoadXml(strXML)
                If xdScan.DocumentElement.Name <> "scan" Then Return Nothing
                Return strXML
            End Using
        Catch ex As Exception
            Return Nothing
        End Try
    End Function

    Private Function ReadLine(nsClient As NetworkStream) As String
        Dim sbLine As New StringBuilder
        Dim intByte As Integer = nsClient.ReadByte()

        While intByte >= 0 And intByte <> 10
            If intByte <> 13 Then sbLine.Append(ChrW(intByte))
            intByte = nsClient.ReadByte()
        End While
        Return sbLine.ToString
    End Function

    Private Sub Send(nsClient As NetworkStream, strStatus As String, strHeader As String, strBody As String)
        Dim strResponse As String = "HTTP/1.1 " & strStatus & vbCrLf

        If strHeader IsNot Nothing Then strResponse &= strHeader & vbCrLf
        If strBody IsNot Nothing Or Not strStatus.StartsWith("100") Then strResponse &= "Content-Length: " & Len(strBody) & vbCrLf & "Connection: close" & vbCrLf
        Dim abResponse() As Byte = Encoding.UTF8.GetBytes(strResponse & vbCrLf & strBody)
        nsClient.Write(abResponse, 0, abResponse.Length)
    End Sub

    Private Function strBefore(strText As String, strFind As String) As String
        Return If(InStr(strText, strFind) > 0, Left(strText, InStr(strText, strFind) - 1), strText)
    End Function

    Private Function strAfter(strText As String, strFind As String) As String
        Return If(InStr(strText, strFind) > 0, Mid(strText, InStr(strText, strFind) + Len(strFind)), "")
    End Function
End Module
