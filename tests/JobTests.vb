Imports System.IO
Imports System.Xml

' One test a job, through the program's own code on the sample machine of stubs/
Public Class JobTests
    ''' <summary>
    ''' xUnit builds a new instance for each test, so every test gets its own empty folder under a
    ''' fresh GUID name and files like scan.xml never clash.
    ''' </summary>
    Private ReadOnly strTemp As String = Directory.CreateDirectory(Path.Combine(Path.GetTempPath(), Guid.NewGuid.ToString("N"))).FullName

    Private Function Load(strFile As String) As XmlDocument
        Load = New XmlDocument
        Load.Load(strFile)
    End Function

    <Fact>
    Public Sub Start_OpensWindowScansAndSaves()
        Dim strSave As String = Path.Combine(strTemp, "scan.xml")
        ' Starts the program with its window and without -silent, so it scans and saves while
        ' staying open.
        Dim p As Process = Process.Start(New ProcessStartInfo("mono", """" & Path.Combine(strBin, "RalreVia.exe") & """ -save """ & strSave & """") With {.UseShellExecute = False})

        ' Waits up to 600 × 100 ms, about 60 s, for the save file or for an early exit.
        For i As Integer = 1 To 600
            If File.Exists(strSave) Or p.HasExited Then Exit For
            Threading.Thread.Sleep(100)
        Next
        ' Saving must not end the program; it keeps running until it is killed here.
        Assert.False(p.HasExited)
        p.Kill()
        Threading.Thread.Sleep(500)
        Assert.NotNull(Load(strSave).SelectSingleNode("/scan/software/product[@name='Sample Editor']"))
    End Sub

    <Fact>
    Public Sub Start_CloseDuringScanEndsWithoutSaving()
        Dim strSave As String = Path.Combine(strTemp, "scan.xml")
        Dim p As Process = Process.Start(New ProcessStartInfo("mono", """" & Path.Combine(strBin, "RalreVia.exe") & """ -save """ & strSave & """") With {.UseShellExecute = False})

        ' The window manager's close button, pressed once the window shows
        For Each astrRun In {({"xdotool", "search --sync --onlyvisible --name ""^RalreVia 1.0.0$"""}), ({"/usr/bin/python3", """" & Path.Combine(strBin, "../../../closewindow.py") & """ ""RalreVia 1.0.0"""})}
            ' xdotool's search --sync blocks until the titled window is visible, and only then
            ' does the script close it; each step gets at most 60 s.
            Process.Start(New ProcessStartInfo(astrRun(0), astrRun(1)) With {.UseShellExecute = False, .RedirectStandardOutput = True}).WaitForExit(60000)
        Next
        Dim bEnded As Boolean = p.WaitForExit(10000)
        If Not bEnded Then p.Kill()
        Assert.True(bEnded)
        Assert.Equal(0, p.ExitCode)
        ' Closing mid-scan is a normal end: exit code 0 and no scan file written.
        Assert.False(File.Exists(strSave))
    End Sub

    <Fact>
    Public Sub LaunchParameters_FromFileNameAndCommandLine()
        Dim strSave As String = Path.Combine(strTemp, "scan.xml")

        ' The copy's name, not a switch, supplies tld eu, scanmode d, env beta, language de and
        ' partner x12; -reference adds r1.
        Assert.Equal(0, RunProgram("ralrevia_eu2d_beta_de_x12.exe", "", 120, "-silent", "-save", strSave, "-reference", "r1"))
        Dim xeGeneral As XmlElement = Load(strSave).SelectSingleNode("/scan/general")
        Assert.Equal({"eu", "d", "beta", "de", "x12", "r1"}, {"tld", "scanmode", "env", "language", "partner", "reference"}.Select(Function(s) xeGeneral.GetAttribute(s)))
    End Sub

    <Fact>
    Public Sub Language_GermanThenUnknownFallsBackToEnglish()
        Localization.SetLang("de")
        Assert.Equal("Senden", Localization.Gettext("SEND"))
        ' An unknown language falls back to English and stores en in the settings; Supported lists
        ' the languages joined by a slash.
        Localization.SetLang("xx")
        Assert.Equal("Send", Localization.Gettext("SEND"))
        Assert.Equal("en", RalreVia.Settings.Default.CodeLanguage)
        Assert.Equal("de/en", Localization.Supported())
    End Sub

    <Fact>
    Public Sub WmiScan_ChainedQueryAndCodeLookup()
        Dim strXML As String = ""

        ' The part after the semicolon supplies further attributes for each adapter row, with
        ' {Index} filled from that row; values with nothing found are left out rather than written
        ' empty.
        Assert.True(WmiScanner.ScanSection(strXML, "scan.network.adapter", "CIMV2:Win32_NetworkAdapter;CIMV2:Win32_NetworkAdapterConfiguration WHERE Index='{Index}'"))
        Assert.Equal("<adapter name=""Intel(R) Ethernet Connection"" mac=""00:1B:21:3A:4F:10"" status=""OK"" ip=""192.0.2.15;fe80::1"" dhcp=""True""/>" &
                     "<adapter name=""Sample Wireless Adapter"" mac=""00:1B:21:3A:4F:11"" status=""Device disabled"" dhcp=""False""/>" &
                     "<adapter name=""Bluetooth Device (Personal Area Network)"" mac=""00:1B:21:3A:4F:12"" status=""OK""/>", strXML)
    End Sub

    <Fact>
    Public Sub RegistryScan_DevicesProductsProcesses()
        ' Rows are collected under an opening scan tag so the fragments can be closed and parsed
        ' as one document.
        Dim strXML As String = "<scan>"

        srcRegistry.ScanSection(strXML, "scan.hardware.device", "SYSTEM\CurrentControlSet\Enum")
        srcRegistry.ScanSection(strXML, "scan.software.product", "SOFTWARE\Microsoft\Windows\CurrentVersion\Uninstall")
        ' An empty path scans running processes; the test's own process must then appear by its
        ' pid.
        srcRegistry.ScanSection(strXML, "scan.processes.process", "")
        Dim xd As New XmlDocument
        xd.LoadXml(strXML & "</scan>")
        Assert.Equal("Intel(R) Ethernet Connection;True;pci\ven_8086&dev_15bc", Attributes(xd, "device[@id='ven_8086&dev_15bc']", "name", "connected", "drivername"))
        Assert.Equal("MTP USB Device;False;MTP Device", Attributes(xd, "device[@id='vid_04e8&pid_6860']", "name", "connected", "drivername"))
        Assert.Equal("Note Taker;alice;2025-03-01;64", Attributes(xd, "product[@id='notetaker']", "name", "user", "installdate", "bits"))
        Assert.Equal("Sample Tool (32-bit);;32", Attributes(xd, "product[@id='sampletool']", "name", "user", "bits"))
        Assert.NotNull(xd.SelectSingleNode("/scan/process[@pid='" & Process.GetCurrentProcess.Id & "']"))
    End Sub

    ''' <summary>
    ''' GetAttribute returns empty for a missing attribute, so absent and empty look alike; a row
    ''' path that matches nothing makes xe Nothing and the lambda throws.
    ''' </summary>
    Private Function Attributes(xd As XmlDocument, strRow As String, ParamArray astrNames() As String) As String
        Dim xe As XmlElement = xd.SelectSingleNode("/scan/" & strRow)
        Return String.Join(";", astrNames.Select(Function(s) xe.GetAttribute(s)))
    End Function

    <Fact>
    Public Sub Startup_WmiAndRegistryMergedEnabledOnly()
        Dim cStartup As New Collection

        WmiScanner.GetStartup(cStartup)
        srcRegistry.GetStartup("SOFTWARE\Microsoft\Windows\CurrentVersion", cStartup)
        ' Only enabled entries are expected: the WMI one first, then the registry's Run entries
        ' before RunOnce.
        Dim astrNames = cStartup.Cast(Of sStartup).Select(Function(t) t.StartName & "/" & t.StartMode).ToArray
        Assert.Equal({"/Auto", "SampleTray/Run", "SampleAgent/Run", "Welcome/RunOnce"}, astrNames)
        ' The collection is keyed by NormalizeKey of the command line, so this lookup uses the
        ' expanded path together with its arguments.
        Assert.True(cStartup.Contains(NormalizeKey(System.Environment.GetEnvironmentVariable("ProgramFiles") & "\sample\agent.exe -background")))
        ' A VB Collection indexes from 1, so item 3 is the SampleAgent entry; its ObjectId hashes
        ' the lowercased generic path without arguments.
        Assert.Equal(HashString(LCase("%ProgramFiles%\Sample\agent.exe")), CType(cStartup(3), sStartup).ObjectId)
    End Sub

    <Fact>
    Public Sub GeneralFacts_VersionPathVolumeSecurityEdition()
        Dim strXML As String = "<scan>"

        GetAttributes(strXML, "scan.general", SOURCE_GEN, Nothing, New String() {})
        WmiScanner.ScanSection(strXML, "scan.system.os", "CIMV2:Win32_OperatingSystem")
        Dim xd As New XmlDocument
        xd.LoadXml(strXML & "</scan>")
        Dim xeGeneral As XmlElement = xd.SelectSingleNode("/scan/general")
        Assert.Equal("1.0.0", xeGeneral.GetAttribute("version"))
        Assert.Matches("^[0-9A-F]{8}$", xeGeneral.GetAttribute("volume"))
        Assert.NotEqual("00000000", xeGeneral.GetAttribute("volume"))
        Assert.Matches("^[012]$", xeGeneral.GetAttribute("firewall"))
        Assert.Equal("1", xeGeneral.GetAttribute("antivirus"))
        ' The DLL stand-in reports this machine's architecture: no edition but on x86-64
        Dim strEdition As String = If(Runtime.InteropServices.RuntimeInformation.OSArchitecture = Runtime.InteropServices.Architecture.X64, "64-bit", "")
        ' installdate is the WMI date converted to date and time; the same input format appears
        ' among the ConvertToDate cases.
        Assert.Equal(strEdition & ";2020-09-13 12:00:00", Attributes(xd, "os", "edition", "installdate"))
    End Sub

    <Fact>
    Public Sub Send_UploadsToServiceAndReadsScore()
        Dim pService As Process = Nothing
        Dim strAdvice As String = Nothing
        Dim strScan As String = "<scan><startup><item name=""a""/><item name=""b""/></startup></scan>"

        Net.WebRequest.DefaultWebProxy = New Net.WebProxy(StartService(strTemp, pService))
        Try
            Assert.True(UploadScan(New MemoryStream(Text.Encoding.UTF8.GetBytes(strScan)), False, "scan", strAdvice))
            Assert.Matches("^http://com\.ralrevia\.com\.example/summary/\w+$", strAdvice)
            Assert.Equal(strScan, File.ReadAllText(Path.Combine(strTemp, strAdvice.Split("/"c).Last & ".xml")))
            Assert.Equal(80, ScanScore(strAdvice))
            ' The upload also leaves com as the partner in the settings.
            Assert.Equal("com", RalreVia.Settings.Default.CodePartner)
        Finally
            pService.Kill()
        End Try
    End Sub

    <Fact>
    Public Sub HiddenRun_LogsResultsAddressOrFailed()
        Dim pService As Process = Nothing
        Dim strProxy As String = StartService(Path.Combine(strTemp, "scans"), pService)
        Dim strOutput As String = Path.Combine(strTemp, "out.txt")
        Dim strSave As String = Path.Combine(strTemp, "scan.xml")

        Try
            Assert.Equal(0, RunProgram("RalreVia.exe", strProxy, 120, "-silent", "-save", strSave, "-output", strOutput))
        Finally
            pService.Kill()
        End Try
        Dim strAdvice As String = File.ReadAllText(strOutput).Trim
        Assert.Matches("^http://com\.ralrevia\.com\.example/summary/\w+$", strAdvice)
        Assert.Equal(File.ReadAllText(strSave), File.ReadAllText(Path.Combine(strTemp, "scans", strAdvice.Split("/"c).Last & ".xml")))

        Assert.Equal(0, RunProgram("RalreVia.exe", strProxy, 120, "-silent", "-output", strOutput))
        Assert.Equal("failed", File.ReadAllText(strOutput).Trim)
    End Sub

    <Fact>
    Public Sub Errors_MissingTranslationShowsTagAndNonFatalGoesOn()
        Localization.SetLang("en")
        Assert.Equal("NO_SUCH:TAG", Localization.Gettext("NO_SUCH:TAG"))
        ' A non-fatal error must return, or the next assertion would never run.
        HandleError("not fatal", New Exception("x"))
        Assert.Equal("Scan or sending failed", Localization.Gettext("STATUS:failed"))
    End Sub
End Class
