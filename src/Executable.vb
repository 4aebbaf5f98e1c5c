' Collects run parameters from the process name and the command line into one NameValueCollection,
' then handles the web exchange for a finished scan. GetParameters reads the process name first
' and the command line second, so a plain command-line key replaces a key taken from the name.
' UploadScan posts the scan gzip-compressed as multipart form data and returns, by reference, the
' advice URL from the "url" response header, also storing a partner code in My.Settings. ScanScore
' takes that advice URL to fetch an integer score, and OpenURL shows a page in the browser.
Imports System.Text.RegularExpressions
Imports System.IO
Imports System.IO.Compression
Imports System.Net
Imports System.Collections.Specialized
Imports System.Diagnostics



Module Executable


	'----------------------------------------------------------------
	'Get Program Version
	'----------------------------------------------------------------

	Public Function GetScannerVersion() As String
		Return Application.ProductVersion
	End Function 


	'----------------------------------------------------------------
	'Get executable path
	'----------------------------------------------------------------

	Public Function GetScannerPath() As String
		Return Scan.GenericPath(Application.ExecutablePath)
	End Function


	'----------------------------------------------------------------
	'Get Parameters from Filename
	'----------------------------------------------------------------

	Public Sub GetParameters(ByRef nvcParameters As NameValueCollection)


         ' Order matters: keys from the name are added first, so the Remove then Add in
         ' StoreCommandLineArgs lets command-line values replace them, while the URL parsers only
         ' call Add, which gives an existing key a second value that Get returns comma-joined.
         StoreFilenameArgs(Process.GetCurrentProcess.ProcessName, nvcParameters)
         StoreCommandLineArgs(My.Application.CommandLineArgs, My.Application.CommandLineArgs.Count, nvcParameters)

      End Sub

      'Filename arguments
      Private Sub StoreFilenameArgs(ByVal strFilebase As String, ByRef nvcParameters As NameValueCollection)

         'Match Filename against parameters to extract

         Dim mFilebase As Match = Regex.Match(strFilebase, "^ralrevia(_eu)?[\d]?([damper])?(_[a-z]{3,})?(_[a-z]{2})?(_[a-z0-9]*)?", RegexOptions.IgnoreCase)
         ' Example: process name "ralrevia_eu2d_beta_de_x12" gives tld "eu", scanmode "d", env
         ' "beta", language "de" and partner "x12". Mid drops each leading underscore. The pattern
         ' has no end anchor, so any trailing text is ignored.
         If mFilebase.Success Then

            If mFilebase.Groups(1).Value <> "" Then nvcParameters.Add("tld", Mid(mFilebase.Groups(1).Value, 2))
            If mFilebase.Groups(2).Value <> "" Then nvcParameters.Add("scanmode", mFilebase.Groups(2).Value)
            If mFilebase.Groups(3).Value <> "" Then nvcParameters.Add("env", Mid(mFilebase.Groups(3).Value, 2))
            If mFilebase.Groups(4).Value <> "" Then nvcParameters.Add("language", Mid(mFilebase.Groups(4).Value, 2))
            If mFilebase.Groups(5).Value <> "" Then nvcParameters.Add("partner", Mid(mFilebase.Groups(5).Value, 2))

         End If


      End Sub


      'Commandline arguments
      Private Sub StoreCommandLineArgs(ByVal objParams As Object, ByVal intParams As Integer, ByRef nvcParameters As NameValueCollection)
         'arguments are key/value pairs - if key starts with a "-", then accept it and set value if the next item doesn't start with a "-"; otherwise ignore it

      If intParams > 0 Then
         ' Any argument at all sets the Environment setting to "com" and clears g_bMatchScan
         ' before parsing begins.
         My.Settings.Environment = "com"
         g_bMatchScan = False
      End If

    
         For C As Integer = 0 To intParams - 1

            ' A key with no leading "-" is still stored as a key, with only the one "-" taken off
            ' when present.
            Dim strKey As String = CStr(objParams(C))
            If strKey.StartsWith("-") Then
               strKey = Mid(strKey, 2)
            End If

            Dim strValue As String

            ' Example: arguments "-env beta -x" give C=0 key "env", value "beta" (C jumps to 1, so
            ' Next moves to 2), then key "x" is last and gets "".
            If C < intParams - 1 Then
               strValue = CStr(objParams(C + 1))
               If strValue.StartsWith("-") Then
                  strValue = ""
               Else
                  ' Raising the loop variable inside For skips the argument just used as a value.
                  C = C + 1
               End If
            Else
               strValue = ""
            End If

            ' A URL argument is parsed for its own parameters; any value it took from the next
            ' argument is dropped.
            If strKey.StartsWith("https://app.ralrevia.example/", StringComparison.InvariantCultureIgnoreCase) Then
               GetAppParameters(nvcParameters, strKey)
            ElseIf strKey.StartsWith("ralrevia://", StringComparison.InvariantCultureIgnoreCase) Then
               GetProtocolParameters(nvcParameters, strKey)
            Else
               'Use add method - If key already exists, then replace its value. (But don't use "if not... then remove" approach, as overloads rely on resetting values of interdependent params in subfunctions.)
               If Not IsNothing(nvcParameters.Get(strKey)) Then nvcParameters.Remove(strKey)
               nvcParameters.Add(strKey, strValue)
            End If
         Next C

      End Sub

      Private Sub GetAppParameters(ByRef nvcParameters As NameValueCollection, ByVal strURL As String)
         ' Example path "/beta/de/x12/abc%20d" gives env "beta", language "de", partner "x12" and
         ' reference "abc d"; with path "/de/x12" the first group needs three letters, so language
         ' "de" and partner "x12" are set and env is not.
         Dim mURL As Match = Regex.Match(strURL, "^https?:\/\/app.ralrevia.example(\/[a-z]{3,})?(\/[a-z]{2})?(\/[a-z0-9]*)?(\/.*)?$", RegexOptions.IgnoreCase)
         If mURL.Success Then

            If mURL.Groups(1).Value <> "" Then nvcParameters.Add("env", Mid(mURL.Groups(1).Value, 2))
            If mURL.Groups(2).Value <> "" Then nvcParameters.Add("language", Mid(mURL.Groups(2).Value, 2))
            If mURL.Groups(3).Value <> "" Then nvcParameters.Add("partner", Mid(mURL.Groups(3).Value, 2))
            If mURL.Groups(4).Value <> "" Then nvcParameters.Add("reference", System.Uri.UnescapeDataString(Mid(mURL.Groups(4).Value, 2)))
         End If
      End Sub

      Private Sub GetProtocolParameters(ByRef nvcParameters As NameValueCollection, ByVal strURL As String)
         ' Any runtime error jumps to the label at the end, keeping the pairs already added and
         ' dropping the rest.
         On Error GoTo ErrorHandler
         ' InStr is 1-based and gives 0 when "?" is absent, so the If treats any found position as
         ' True.
         Dim intQstnMrk As Integer = InStr(strURL, "?")
         If intQstnMrk Then
            ' Example: a query "a=1&b" gives a="1" and b=""; splitting with a count of 2 keeps any
            ' further "=" inside the value.
            Dim pList() As String = Mid(strURL, intQstnMrk + 1).Split("&"c)
            For Each p In pList
               Dim astrPair() As String = p.Split(New Char() {"="c}, 2)
               Dim strValue As String
               If astrPair.Length = 2 Then
                  strValue = System.Uri.UnescapeDataString(astrPair(1))
               Else
                  strValue = ""
               End If
               nvcParameters.Add(astrPair(0), strValue)
            Next
         End If

ErrorHandler:

      End Sub


      '----------------------------------------------------------------
      'Upload the scan file - if success, get the returned advice url
      '----------------------------------------------------------------

      Public Function UploadScan(ByRef msScan As MemoryStream, ByVal bHttps As Boolean, ByRef strFileName As String, ByRef strURLAdvice As String) As Boolean

         'Upload Scan Start
         Dim hwrRequest As HttpWebRequest = WebRequest.Create(Main.UploadURL(bHttps))
         Dim rsp As HttpWebResponse = Nothing
         Dim request As Stream = Nothing
         Dim strBreak As String
         Dim buffer As Byte()

         Try

            ' Set the Method property of the request to POST.
            hwrRequest.Timeout = 60000
            hwrRequest.Method = "POST"

            ' The boundary is built from the current tick count in hex, so it changes from call to
            ' call.
            strBreak = "----------" & Date.Now.Ticks.ToString("x")
            hwrRequest.ContentType = "multipart/form-data; boundary=" & strBreak

            ' Get the request stream.
            request = hwrRequest.GetRequestStream()

            Dim sbHeader As New Text.StringBuilder()
            sbHeader.AppendLine("--" & strBreak)
            ' The form filename is the given name with ".gz" added, matching the compressed body.
            sbHeader.AppendLine("Content-Disposition: form-data; name=""scanfile""; filename=""" & strFileName & ".gz""")
            sbHeader.AppendLine("Content-Type: application/x-gzip-compressed")
            sbHeader.AppendLine("Content-Transfer-Encoding: binary")
            sbHeader.AppendLine()
            buffer = System.Text.Encoding.UTF8.GetBytes(sbHeader.ToString)
            request.Write(buffer, 0, buffer.Length)

            'Encode using GZIP
            Dim gz As New System.IO.Compression.GZipStream(request, CompressionMode.Compress, True)
            msScan.WriteTo(gz)
            ' Closing the gzip stream here writes its last compressed block and footer; without
            ' this the body would be cut off before the closing boundary.
            gz.Close()

            Dim sbTrailer As New Text.StringBuilder()
            ' The blank line ends the binary part before the closing boundary, which has the extra
            ' "--" that marks the end of the form.
            sbTrailer.AppendLine()
            sbTrailer.AppendLine("--" & strBreak & "--")
            buffer = System.Text.Encoding.UTF8.GetBytes(sbTrailer.ToString)
            request.Write(buffer, 0, buffer.Length)

            'Close the Stream object.
            request.Close()

            ' Get response
            rsp = hwrRequest.GetResponse()

            strURLAdvice = rsp.Headers("url")
            ' A missing header gives Nothing and a False result; the Finally block still closes
            ' the streams.
            If IsNothing(strURLAdvice) Then Return False

            ' The pattern has no anchor, so it matches anywhere in the URL and stores only the
            ' first host label in front of the fixed domain.
            Dim mPartner As Match = Regex.Match(strURLAdvice, "https?:\/\/([a-z0-9]+)\.ralrevia\.(com|eu)\.example", RegexOptions.IgnoreCase)
            If mPartner.Success Then My.Settings.CodePartner = mPartner.Groups(1).Value

         Catch ex As Exception
            ' Any failure in building, sending or reading is reported without stopping the program
            ' and gives False.
            HandleError("Failed to upload scan data", ex, "", "", False)
            Return False

         Finally
            If rsp IsNot Nothing Then rsp.Close()
            If request IsNot Nothing Then request.Close()

         End Try

         Return True

      End Function

        '----------------------------------------------------------------
        'Get the required scan score
        '----------------------------------------------------------------

        Public Function ScanScore(ByVal strURLAdvice As String) As Integer

            Dim rsp As HttpWebResponse = Nothing

            Try

                Dim strHTML As String
                Dim hwrRequest As HttpWebRequest
				' Replace changes every "summary" in the advice URL to "score" to form the score
				' address.
				hwrRequest = WebRequest.Create(strURLAdvice.Replace("summary", "score"))
				hwrRequest.Timeout = 60000
				hwrRequest.Method = "GET"

            rsp = hwrRequest.GetResponse()
            strHTML = New StreamReader(rsp.GetResponseStream()).ReadToEnd
            rsp.Close()

            If strHTML <> "" Then
               ' The whole response body must be a number; a body CInt can't convert throws into
               ' the Catch and leads to -1.
               Return CInt(strHTML)
            End If

         Catch ex As Exception
            HandleError("Failed to get scan score", ex, "", "", False)
            ' With no Finally block, the response is closed here on failure, and at 232 on
            ' success.
            If rsp IsNot Nothing Then rsp.Close()
         End Try

         ' -1 stands for an empty body or any failure.
         Return -1

      End Function

        '----------------------------------------------------------------
        'Open the required web page
        '----------------------------------------------------------------

        Public Function OpenURL(ByVal strURL As String) As Boolean

            Try
                ' Any exception from OpenBrowser is reported and turns into a False result.
                OpenBrowser(strURL)
            Catch ex As Exception
                HandleError("Failed to open scan results page", ex, "", "", False)
            Return False
         End Try

         Return True

      End Function


   End Module
