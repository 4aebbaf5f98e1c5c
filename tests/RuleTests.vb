Imports System.Collections.Specialized
Imports System.IO
Imports System.Reflection
Imports System.Xml
Imports Microsoft.Win32

' The rules that the jobs rest on
Public Class RuleTests
    ''' <summary>
    ''' Calls a private shared method of the Executable type through reflection, passing the given
    ''' arguments plus a fresh collection as the last one, and returns what the method stored there.
    ''' </summary>
    Private Shared Function Parse(strMethod As String, ParamArray aobjArgs() As Object) As NameValueCollection
        Dim nvc As New NameValueCollection

        ' A leading Nothing seeds tld=eu and is dropped, so tests can check how later values add
        ' to an existing key.
        If aobjArgs(0) Is Nothing Then nvc.Add("tld", "eu") : aobjArgs = aobjArgs.Skip(1).ToArray
        ' GetMethod gives Nothing for a missing or public method, and Invoke wraps any thrown
        ' exception, so either way the test fails.
        GetType(Scan).Assembly.GetType("RalreVia.Executable").GetMethod(strMethod, BindingFlags.NonPublic Or BindingFlags.Static).Invoke(Nothing, aobjArgs.Concat({nvc}).ToArray)
        Return nvc
    End Function

    Private Shared Function Pairs(nvc As NameValueCollection) As String
        Return String.Join("|", nvc.AllKeys.Select(Function(k) k & "=" & nvc(k)))
    End Function

    <Fact>
    Public Sub Parameters_FileNameCommandLineAndLinks()
        ' eu2d splits into tld eu and scanmode d; a name such as setup that lacks the pattern adds
        ' nothing.
        Assert.Equal("tld=eu|scanmode=d|env=beta|language=de|partner=x12", Pairs(Parse("StoreFilenameArgs", "ralrevia_eu2d_beta_de_x12")))
        Assert.Equal("", Pairs(Parse("StoreFilenameArgs", "setup")))
        Dim astrArgs() As String = {"-tld", "com", "-lang", "de", "-silent", "-save", "f.xml", "plain"}
        ' A dash marks a key and the following word its value; a switch or bare word with no value
        ' is stored with an empty value.
        Assert.Equal("tld=com|lang=de|silent=|save=f.xml|plain=", Pairs(Parse("StoreCommandLineArgs", Nothing, astrArgs, astrArgs.Length)))
        astrArgs = {"https://app.ralrevia.example/beta/de/x12/my%20ref"}
        ' A web link's path segments become env, language, partner and reference in that order,
        ' with %20 decoded to a space.
        Assert.Equal("env=beta|language=de|partner=x12|reference=my ref", Pairs(Parse("StoreCommandLineArgs", astrArgs, 1)))
        astrArgs = {"ralrevia://scan?tld=com&a=b=c&flag&r=a%20b"}
        ' Query pairs split at the first =, so a=b=c keeps b=c; tld=com is added after the seeded
        ' eu, giving eu,com.
        Assert.Equal("tld=eu,com|a=b=c|flag=|r=a b", Pairs(Parse("StoreCommandLineArgs", Nothing, astrArgs, 1)))
    End Sub

    <Fact>
    Public Sub ConvertToDate_FormatsAndInvalid()
        For Each astrCase In {({"20240115", "2024-01-15"}), ({"20200913120000.000000+120", "2020-09-13 12:00:00"}), ({"31/12/2020", "2020-12-31"}),
                              ({"0x5F5E1000", "2020-09-13"}), ({"15Jan2024", "2024-01-15"}), ({"", ""}), ({"0x5F5E1000", "2020-09-13 12:26:40"}),
                              ({"12/31/2020 10:30", "2020-12-31 10:30:00"}), ({"2024-Jan-15", "2024-01-15"}), ({"2024-15-Jan", "2024-01-15"})}
            Dim strDate As String = astrCase(0)
            ' The flag asks for the time as well and is True exactly when the expected text has a
            ' colon, so one hex input yields date only or date and time.
            Assert.True(ConvertToDate(strDate, astrCase(1).Contains(":")))
            Assert.Equal(astrCase(1), strDate)
        Next
        For Each strBad As String In {"2024", "2024x13y45", "13/13/2020"}
            Assert.False(ConvertToDate(strBad))
        Next
    End Sub

    <Fact>
    Public Sub CodeLookup_KnownUnknownAndNothing()
        Assert.Equal("Workstation", CodeLookup("scan.system.make.form", 3))
        ' An unknown code comes back as its number in text unless a default is given.
        Assert.Equal("99", CodeLookup("scan.system.make.form", 99))
        Assert.Equal("n/a", CodeLookup("scan.system.make.form", 99, "n/a"))
        ' Disk type 0 gives empty text even though a default is passed.
        Assert.Equal("", CodeLookup("scan.system.disk.type", 0, "x"))
        ' VB string = treats Nothing and empty as equal, so either result passes.
        Assert.True(CodeLookup("scan.system.make.form", Nothing) = "")
        Assert.Equal("USB\MS_COMP_MTP", CodeLookup("scan.hardware.device.drivername", "USB\MS_COMP_MTP"))
    End Sub

    <Fact>
    Public Sub ReadKey_FormatsEachValueKind()
        Using rk As RegistryKey = Registry.CurrentUser.CreateSubKey("Software\RalreViaTests")
            rk.SetValue("b", New Byte() {1, 171})
            rk.SetValue("d", 3)
            rk.SetValue("q", 5L, RegistryValueKind.QWord)
            rk.SetValue("s", "text")
        End Using
        ' Binary gives 0x and two hex digits per byte (1, 171 → 01AB), DWORD eight digits, QWORD
        ' sixteen, strings as stored, and a missing value Nothing.
        Assert.Equal({"0x01AB", "0x00000003", "0x0000000000000005", "text", Nothing},
                     {"b", "d", "q", "s", "missing"}.Select(Function(s) srcRegistry.ReadKey("HKCU\Software\RalreViaTests", s)))
        Assert.Equal("0x5F5E1000", srcRegistry.ReadKey("SOFTWARE\Microsoft\Windows NT\CurrentVersion", "InstallDate"))
        Assert.Null(srcRegistry.ReadKey("HKLM\SOFTWARE\NoSuchKey", "x"))
    End Sub

    <Fact>
    Public Sub StartupDisabled_ApprovedValuesAnyCase()
        Const RUN As String = "HKEY_LOCAL_MACHINE\software\microsoft\windows\currentversion\run"
        ' Key paths match in any case; disabled state is per key, so OldHelper is disabled only
        ' under the Wow6432Node key named by the third argument.
        Assert.True(srcRegistry.StartupDisabled("OldUpdater", RUN))
        Assert.False(srcRegistry.StartupDisabled("SampleAgent", RUN))
        Assert.False(srcRegistry.StartupDisabled("Unlisted", RUN))
        Assert.True(srcRegistry.StartupDisabled("OldHelper", "HKEY_LOCAL_MACHINE\software\wow6432node\microsoft\windows\currentversion\run", "Wow6432Node\"))
        Assert.False(srcRegistry.StartupDisabled("OldHelper", RUN))
    End Sub

    <Fact>
    Public Sub DeviceConnected_ServiceEnumAnyCase()
        Const DEVICE As String = "HKEY_LOCAL_MACHINE\system\currentcontrolset\enum\pci\ven_8086&dev_15bc\3&11583659&0&fe"
        Assert.Equal(True, srcRegistry.DeviceConnected(DEVICE, "e1dexpress"))
        Assert.Equal(False, srcRegistry.DeviceConnected(DEVICE, "WUDFWpdMtp"))
        Assert.Null(srcRegistry.DeviceConnected(DEVICE, "NoService"))
    End Sub

    <Fact>
    Public Sub GetAttributes_XmlStaysWellFormed()
        Dim strXML As String = ""

        ' Of the three values only the middle one yields an attribute: its control char and
        ' byte-order mark are removed and its markup characters escaped.
        GetAttributes(strXML, "scan.processes.process", SOURCE_REG, Nothing, {"N/A", "<a & ""b"">" & ChrW(1) & ChrW(&HFEFF), ""})
        Dim xd As New XmlDocument
        xd.LoadXml(strXML)
        Assert.Equal("<process name=""&lt;a &amp; &quot;b&quot;&gt;""/>", strXML)
    End Sub

    <Fact>
    Public Sub WmiScan_FailingPartsAndClassesAreSkipped()
        Dim strXML As String = ""

        Assert.True(WmiScanner.ScanSection(strXML, "scan.network.adapter", "CIMV2:Win32_NetworkAdapter;CIMV2:Win32_Missing WHERE Index='{Index}'"))
        ' Counting < gives one per self-closing row: all three adapters are kept though the second
        ' class is missing, just without ip.
        Assert.Equal(3, strXML.Split("<"c).Length - 1)
        Assert.DoesNotContain("ip=", strXML)
        strXML = ""
        Assert.False(WmiScanner.ScanSection(strXML, "scan.system.battery", "CIMV2:Win32_Missing"))
        Assert.Equal("", strXML)
        Assert.Null(WmiScanner.GetObject(New Object() {Nothing, Nothing}, "2.Name"))
    End Sub

    <Fact>
    Public Sub GetProductKey_DecodesBase24()
        Dim strPid As String = "0x" & New String("0"c, 104)
        Assert.Equal("BBBBB-BBBBB-BBBBB-BBBBB-BBBBB", GetProductKey(strPid & New String("0"c, 30), 52))
        Assert.Equal("BBBBB-BBBBB-BBBBB-BBBBB-BBBBC", GetProductKey(strPid & "01" & New String("0"c, 28), 52))
        Assert.Equal("BBBBB-BBBBB-BBBBB-BBBBB-BBBBY", GetProductKey(strPid & "10" & New String("0"c, 28), 52))
    End Sub

    <Fact>
    Public Sub Helpers_HashCompareParamSelect()
        Assert.Equal("A9993E364706816ABA3E25717850C26C9CD0D89D", HashString("""abc"""))
        Assert.Equal("", HashString(";;"))
        ' Missing trailing parts count as zero, so 1.2 equals 1.2.0 but is less than 1.2.1; 1.10b
        ' beats 1.9, so parts compare as numbers.
        Assert.Equal({-1, 0, 1, 1}, {CompareVersions("1.2", "1.2.1"), CompareVersions("1.2", "1.2.0"), CompareVersions("6.1.7601", OS_VISTA_SP1), CompareVersions("1.10b", "1.9")})
        ' Values in parentheses after ; replace %1, %2 in order; only the outer pair is stripped,
        ' so (Intel(R)) keeps its own.
        Assert.Equal("Intel(R) Ethernet", strParam("%1 Ethernet;(Intel(R))"))
        Assert.Equal("5 of 10", strParam("%1 of %2;(5,10)"))
        Assert.Equal("plain;(x)", strParam("plain;(x)"))
        Assert.Equal({"64", "32", "a"}, {SplitSelect("64;32", True), SplitSelect("64;32", False), SplitSelect("a", False)})
    End Sub

    <Fact>
    Public Sub EnvVar_TableGenericPathAndKeys()
        Dim strProgramFiles As String = System.Environment.GetEnvironmentVariable("ProgramFiles")

        Assert.Equal(LCase(strProgramFiles), EnvVar("ProgramFiles"))
        Assert.Equal(LCase(System.Environment.GetEnvironmentVariable("SystemDrive")), EnvVar("SystemDrive"))
        Assert.Null(EnvVar("Recycler"))
        Assert.Equal("""%ProgramFiles%\Sample\a.exe"" /x", GenericPath("""" & strProgramFiles & "\Sample\a.exe"" /x"))
        Assert.Equal(strProgramFiles & "x\a.exe", GenericPath(strProgramFiles & "x\a.exe"))
        ' NormalizeKey ignores quotes and case and equates the variable with its value.
        Assert.Equal(NormalizeKey("""%ProgramFiles%\A.exe"" /X"), NormalizeKey(strProgramFiles & "\a.exe /x"))
        ' GetFileObject gives one result for both, so quotes, case and the arguments after the
        ' path do not matter.
        Assert.Equal(GetFileObject("""" & strProgramFiles & "\a b.exe"" -x", Nothing, False), GetFileObject("%ProgramFiles%\A B.exe /y", Nothing, False))
    End Sub

    <Fact>
    Public Sub UploadScan_MultipartBodyAndMissingUrl()
        ' A 200 reply with an empty body: UploadScan returns False, and the request it sent is
        ' still captured.
        Dim taskRequest = ServeOnce("HTTP/1.1 200 OK" & vbCrLf & "Content-Length: 0" & vbCrLf & vbCrLf)
        Dim strAdvice As String = Nothing

        Assert.False(UploadScan(New MemoryStream(Text.Encoding.UTF8.GetBytes("<scan/>")), False, "s", strAdvice))
        Dim strRequest As String = taskRequest.Result
        Dim strBoundary As String = Text.RegularExpressions.Regex.Match(strRequest, "boundary=(-+[0-9a-f]+)").Groups(1).Value
        Assert.StartsWith("POST http://com.ralrevia.com.example/upload ", strRequest)
        Dim strBody As String = strRequest.Substring(strRequest.IndexOf(vbCrLf & vbCrLf) + 4)
        ' CRs are removed so the check holds for both CRLF and LF line ends; the file name is the
        ' name argument plus .gz.
        Assert.StartsWith("--" & strBoundary & vbLf & "Content-Disposition: form-data; name=""scanfile""; filename=""s.gz""", strBody.Replace(vbCr, ""))
        Assert.EndsWith(vbLf & "--" & strBoundary & "--" & vbLf, strBody.Replace(vbCr, ""))
        ' 1F 8B are gzip's first two bytes, marking where the compressed scan starts.
        Dim intStart As Integer = strBody.IndexOf(ChrW(&H1F) & ChrW(&H8B))
        Dim abGzip() As Byte = Text.Encoding.GetEncoding(28591).GetBytes(strBody.Substring(intStart))
        Using rdr As New StreamReader(New IO.Compression.GZipStream(New MemoryStream(abGzip), IO.Compression.CompressionMode.Decompress))
            Assert.Equal("<scan/>", rdr.ReadToEnd())
        End Using
    End Sub

    <Fact>
    Public Sub ScanScore_NonNumericAndFailedGiveMinusOne()
        Dim taskRequest = ServeOnce("HTTP/1.1 200 OK" & vbCrLf & "Content-Length: 3" & vbCrLf & vbCrLf & "abc")

        Assert.Equal(-1, ScanScore("http://com.ralrevia.com.example/summary/1"))
        Assert.StartsWith("GET http://com.ralrevia.com.example/score/1 ", taskRequest.Result)
        ' A new listener and proxy for the second call; a 404 reply also gives -1.
        taskRequest = ServeOnce("HTTP/1.1 404 Not Found" & vbCrLf & "Content-Length: 0" & vbCrLf & vbCrLf)
        Assert.Equal(-1, ScanScore("http://com.ralrevia.com.example/summary/2"))
    End Sub
End Class
