' Collects inventory data from the Windows registry and the running process list, handing each
' item to GetAttributes along with the caller's XML string passed by reference. ScanSection is the
' entry point: it sends the hardware, software and process node paths to dedicated walkers and
' reads any other node path from a single HKLM key. GetStartup separately gathers Run, RunOnce and
' RunServices entries into a collection keyed by normalized command, and checks StartupDisabled
' for Run entries. OpenSubKey, GetSubKeyNames and GetValueNames turn a missing key or an access
' failure into Nothing or an empty array, so the nested loops skip absent branches instead of
' stopping. ReadKey and GetObject read single values and render them as strings.
Imports System.Collections.Specialized
Imports Microsoft.Win32
Imports System.Runtime.InteropServices
Public Class srcRegistry
    ''' <summary>
    ''' Maps each HKEY_USERS subkey name to the USERNAME value under its Volatile Environment key.
    ''' Only GetUserNames fills it, and ScanSoftware calls GetUserNames, so MatchUser needs one of
    ''' them to have run first.
    ''' </summary>
    Private Shared g_nvcUsers As NameValueCollection

    ''' <summary>
    ''' Dispatches on the exact node path string. Every case except the three named ones reads
    ''' attributes from the single HKLM key at strBase, with no extra arguments. The function
    ''' returns True even when a step failed.
    ''' </summary>
    Public Shared Function ScanSection(ByRef strXML As String, strNodePath As String, strBase As String) As Boolean
        On Error GoTo ErrorHandler

        Dim rkSection As RegistryKey

        Select Case strNodePath
            Case "scan.hardware.device"
                ScanHardware(strXML, strNodePath, strBase)
            Case "scan.software.product"
                ScanSoftware(strXML, strNodePath, strBase)
            Case "scan.processes.process"
                ScanProcesses(strXML, strNodePath, strBase)
            Case Else
                rkSection = OpenSubKey(Registry.LocalMachine, strBase)
                GetAttributes(strXML, strNodePath, SOURCE_REG, rkSection, New String() {})
        End Select

        Return True

' After logging, Resume Next continues at the statement after the one that raised the error, so
' one failing key does not abort the whole scan.
ErrorHandler:
        HandleError("ScanSection failed: " & Err.Description, Nothing, "", "", False)
        Resume Next
    End Function

    Private Shared Function ScanHardware(ByRef strXML As String, strNodePath As String, strBase As String) As Integer
        Dim rkDevicesBase As RegistryKey
        Dim rkBus As RegistryKey
        Dim rkDevice As RegistryKey
        Dim rkUnique As RegistryKey
        Dim intCountCollected As Integer

        On Error GoTo ErrorHandler

        rkDevicesBase = OpenSubKey(Registry.LocalMachine, strBase)

        ' Walks three levels under strBase (bus, device, instance) and calls GetAttributes once
        ' per instance key. The returned count is the number of instance keys visited.
        For Each sBus In GetSubKeyNames(rkDevicesBase)
            rkBus = OpenSubKey(rkDevicesBase, sBus)
            For Each sDevice In GetSubKeyNames(rkBus)
                rkDevice = OpenSubKey(rkBus, sDevice)
                For Each sUnique In GetSubKeyNames(rkDevice)
                    rkUnique = OpenSubKey(rkDevice, sUnique)
                    ' The device key's last path segment is passed on: for a Name of "A\B\C",
                    ' InStrRev returns 4 and Mid from position 5 yields "C".
                    GetAttributes(strXML, strNodePath, SOURCE_REG, rkUnique, {Mid(rkDevice.Name, InStrRev(rkDevice.Name, "\") + 1)})
                    If Not IsNothing(rkUnique) Then rkUnique.Close()
                    Main.UpdateProgressBar(-1)
                    intCountCollected += 1
                Next
                If Not IsNothing(rkDevice) Then rkDevice.Close()
            Next
            If Not IsNothing(rkBus) Then rkBus.Close()
        Next
        If Not IsNothing(rkDevicesBase) Then rkDevicesBase.Close()

        Return intCountCollected
ErrorHandler:
        HandleError("ScanHardware failed: " & Err.Description, Nothing, "", "", False)
        Resume Next
    End Function

    Private Shared Function ScanSoftware(ByRef strXML As String, strNodePath As String, ByRef strBase As String) As Integer
        Dim strBaseKey As String
        Dim rkSoftware As RegistryKey
        Dim rkProduct As RegistryKey
        Dim astrUsers As String()
        Dim intCountCollected As Integer
        Dim astrWrite6432 As String()

        On Error GoTo ErrorHandler

        ' Refreshes g_nvcUsers before the user hives are scanned.
        GetUserNames()

        ' ReDim to SubKeyCount gives SubKeyCount + 1 slots. Slot 0 holds "" and stands for HKLM.
        ' With three user subkeys, slots 1 to 3 hold their names.
        ReDim astrUsers(Registry.Users.SubKeyCount)
        astrUsers(0) = ""
        GetSubKeyNames(Registry.Users).CopyTo(astrUsers, 1)

        ' The first pass uses the path unchanged, and the second inserts BIT32NODE right after
        ' "SOFTWARE\".
        astrWrite6432 = {"", BIT32NODE}

        For Each strWrite6432 In astrWrite6432
            ' The insert is concatenated with no separator, so any backslash has to come from
            ' BIT32NODE itself. With an empty string the path is unchanged.
            strBaseKey = Replace(strBase, "SOFTWARE\", "SOFTWARE\" & strWrite6432)
            For Each sUser In astrUsers
                If sUser = "" Then
                    rkSoftware = OpenSubKey(Registry.LocalMachine, strBaseKey)
                Else
                    rkSoftware = OpenSubKey(Registry.Users, sUser & "\" & strBaseKey)
                End If

                For Each sProduct In GetSubKeyNames(rkSoftware)
                    rkProduct = OpenSubKey(rkSoftware, sProduct)
                    ' Each product is reported with its key name, the user subkey ("" for HKLM)
                    ' and the view string, so one product can appear once per hive and view.
                    GetAttributes(strXML, strNodePath, SOURCE_REG, rkProduct, {sProduct, sUser, strWrite6432})
                    If Not IsNothing(rkProduct) Then rkProduct.Close()
                    Main.UpdateProgressBar(-1)
                    intCountCollected += 1
                Next
                If Not IsNothing(rkSoftware) Then rkSoftware.Close()
            Next
        Next

        Return intCountCollected

ErrorHandler:
        HandleError("ScanSoftware failed: " & Err.Description, Nothing, "", "", False)
        Resume Next
    End Function

    Private Shared Function ScanProcesses(ByRef strXML As String, strNodePath As String, ByRef strBase As String) As Integer
        Dim strName As String
        Dim strPath As String
        Dim intCountCollected As Integer

        For Each objProcess In Process.GetProcesses()
            ' Processes with Ids 0 through 99 are skipped. Every process object is still disposed
            ' below.
            If objProcess.Id < 0 Or objProcess.Id >= 100 Then
                strName = objProcess.ProcessName
                Try
                    ' MainModule can throw for processes this one cannot inspect. The path is then
                    ' left empty instead of ending the loop.
                    strPath = """" & objProcess.MainModule.FileName & """"
                Catch
                    strPath = ""
                End Try
                ' Processes have no registry key, so Nothing is passed and the Id, name and quoted
                ' path go as the extra arguments.
                GetAttributes(strXML, strNodePath, SOURCE_REG, Nothing, {objProcess.Id, strName, strPath})
                Main.UpdateProgressBar(-1)
                intCountCollected += 1
            End If
            objProcess.Dispose()
        Next

        Return intCountCollected
    End Function

    Private Shared Sub GetUserNames()
        Dim strKey As String
        Dim strValue As String
        Dim regUsers As RegistryKey
        On Error GoTo ErrorHandler

        g_nvcUsers = New NameValueCollection

        For Each strKey In GetSubKeyNames(Registry.Users)
            ' Subkeys with no Volatile Environment key, or with no USERNAME value, are left out of
            ' the map.
            regUsers = OpenSubKey(Registry.Users, strKey & "\Volatile Environment")
            If Not IsNothing(regUsers) Then
                strValue = CStr(regUsers.GetValue("USERNAME"))
                If Not IsNothing(strValue) Then
                    g_nvcUsers.Add(strKey, strValue)
                End If
                regUsers.Close()
            End If
        Next

        Exit Sub
ErrorHandler:
        HandleError("GetUserNames failed: " & Err.Description, Nothing, "", "", False)
        Resume Next
    End Sub

    Public Shared Function MatchUser(strUser As String) As String
        ' NameValueCollection returns Nothing for a name that is not present, so an unknown subkey
        ' gives Nothing rather than an error.
        Return g_nvcUsers(strUser)
    End Function

    ''' <summary>
    ''' Adds startup entries to cStartup for every combination of view, start mode and hive, in that
    ''' nesting order. A command already in the collection keeps its first entry.
    ''' </summary>
    Public Shared Sub GetStartup(strBase As String, ByRef cStartup As Collection, Optional bAll As Boolean = True)
        Dim sUsers As String()
        Dim strBaseKey As String
        Dim saEnvironment As New List(Of String)
        Dim sEnvironmentString As String
        Dim strKey As String
        Dim sStartup As sStartup
        Dim strStart As String
        Dim regRun As RegistryKey
        Dim strRunKey As String
        Dim strCommand As String
        Dim intCountCollected As Integer

        On Error GoTo ErrorHandler

        ReDim sUsers(Registry.Users.SubKeyCount)
        sUsers(0) = ""
        GetSubKeyNames(Registry.Users).CopyTo(sUsers, 1)

        ' When bAll is False, only the BIT32NODE view is scanned.
        If bAll Then
            saEnvironment.Add("")
        End If
        saEnvironment.Add(BIT32NODE)

        For Each sEnvironmentString In saEnvironment
            For Each strStart In {"Run", "RunOnce", "RunServices"}
                For Each strKey In sUsers
                    ' For example, strBase "SOFTWARE\X" in the plain view with strStart "RunOnce"
                    ' becomes "SOFTWARE\X\RunOnce", opened under HKLM or under a user subkey.
                    strBaseKey = Replace(strBase, "SOFTWARE\", "SOFTWARE\" & sEnvironmentString) & "\" & strStart
                    If strKey = "" Then
                        regRun = OpenSubKey(Registry.LocalMachine, strBaseKey)
                    Else
                        regRun = OpenSubKey(Registry.Users, strKey & "\" & strBaseKey)
                    End If

                    For Each strRunKey In GetValueNames(regRun)
                        ' Only Run entries are checked against StartupDisabled. RunOnce and
                        ' RunServices entries are always taken.
                        If strStart <> "Run" Or Not StartupDisabled(strRunKey, regRun.Name, sEnvironmentString) Then
                            strCommand = CStr(regRun.GetValue(strRunKey))
                            ' Command keeps the raw text for GetFileObject, while the normalized
                            ' form is used only as the collection key.
                            sStartup.Command = strCommand
                            If Len(strCommand) > 0 Then
                                strCommand = NormalizeKey(strCommand)
                            End If
                            ' Deduplication uses the normalized command, so the same command under
                            ' several hives or views is recorded once, with the user and mode of
                            ' its first sighting.
                            If Not cStartup.Contains(strCommand) Then
                                'New Key:
                                sStartup.ObjectId = GetFileObject(sStartup.Command, Nothing, False)
                                sStartup.StartName = strRunKey
                                sStartup.StartMode = strStart
                                sStartup.User = strKey
                                sStartup.Service = Nothing

                                cStartup.Add(sStartup, strCommand)

                                Main.UpdateProgressBar(-1)
                                intCountCollected += 1
                            End If
                        End If
                    Next
                    If Not IsNothing(regRun) Then regRun.Close()
                Next
            Next

        Next

        Exit Sub
ErrorHandler:
        HandleError("GetStartup failed: " & Err.Description, Nothing, "", "", False)
        Resume Next
    End Sub

    ''' <summary>
    ''' Reads one value either from rkUse (when strPath is Nothing) or from a path whose first
    ''' segment names a hive by its full or short name. Strings are trimmed at the first NUL, and
    ''' binary and integer kinds are rendered as hex text.
    ''' </summary>
    Public Shared Function ReadKey(strPath As String, strKey As String, Optional rkUse As RegistryKey = Nothing) As Object
        Dim rkRegistry As RegistryKey = Nothing
        Dim blnRemove As Boolean

        blnRemove = True
        ' A SecurityException returns Nothing without logging, and any other exception is logged
        ' before Nothing is returned.
        Try
            If IsNothing(strPath) Then
                rkRegistry = rkUse
            Else
                ' "\HKLM\SOFTWARE\X" becomes "HKLM\SOFTWARE\X", so the hive name is found as the
                ' first segment.
                If strPath.StartsWith("\") Then strPath = Mid(strPath, 2)
                Dim strMain As String = strPath.Split("\"c)(0)
                Select Case strMain
                    Case "HKEY_CURRENT_USER", "HKCU"
                        rkRegistry = Registry.CurrentUser
                    Case "HKEY_USERS", "HKU"
                        rkRegistry = Registry.Users
                    Case "HKEY_CLASSES_ROOT", "HKCR"
                        rkRegistry = Registry.ClassesRoot
                    Case "HKEY_CURRENT_CONFIG", "HKCC"
                        rkRegistry = Registry.CurrentConfig
                    Case "HKEY_LOCAL_MACHINE", "HKLM"
                        rkRegistry = Registry.LocalMachine
                    ' An unrecognized first segment is kept as part of the path and opened under
                    ' HKLM. For example, "SOFTWARE\X" is read as HKLM\SOFTWARE\X.
                    Case Else
                        rkRegistry = Registry.LocalMachine
                        blnRemove = False
                End Select
                If blnRemove Then strPath = strAfter(strPath, "\", False, -1)

                rkRegistry = OpenSubKey(rkRegistry, strPath)
            End If

            If IsNothing(rkRegistry) Then Return Nothing

            Dim vRegSetting As Object
            Dim strValue As String
            Dim intFoundNull As Integer

            vRegSetting = rkRegistry.GetValue(strKey)

            ' A missing value ends the read here, before GetValueKind is reached.
            If Not IsArray(vRegSetting) AndAlso IsNothing(vRegSetting) Then Return Nothing

            Select Case rkRegistry.GetValueKind(strKey)
                Case RegistryValueKind.String
                    vRegSetting = vRegSetting.ToString
                    ' For "abc" & Chr(0) & "def", InStr returns 4 and Mid keeps "abc".
                    intFoundNull = InStr(vRegSetting, Chr(0))
                    If intFoundNull > 0 Then
                        vRegSetting = Mid(vRegSetting, 1, intFoundNull - 1)
                    End If

                Case RegistryValueKind.Binary
                    Dim aBytes As Byte() = DirectCast(vRegSetting, Byte())
                    ' Each byte becomes two hex digits: bytes 1 and 171 produce "0x01AB".
                    strValue = "0x"
                    For Each byteTemp As Byte In aBytes
                        strValue = strValue & Hex(byteTemp).PadLeft(2, "0"c)
                    Next
                    vRegSetting = strValue
                Case RegistryValueKind.DWord
                    ' DWord 255 gives "0x000000FF"; QWord values are padded the same way to 16
                    ' digits.
                    vRegSetting = "0x" & Hex(vRegSetting).PadLeft(8, "0"c)
                Case RegistryValueKind.QWord
                    vRegSetting = "0x" & Hex(vRegSetting).PadLeft(16, "0"c)
                ' ExpandString and the kinds not listed (such as MultiString arrays) are returned
                ' as GetValue produced them.
                Case RegistryValueKind.ExpandString
            End Select

            Return vRegSetting
        Catch ex As System.Security.SecurityException
        Catch ex As Exception
            HandleError("Failure to ReadKey (" & strPath & "): " & strKey, ex, "", "", False)
        Finally
            ' A key opened here from a path is closed; rkUse stays the caller's
            If Not IsNothing(strPath) AndAlso Not IsNothing(rkRegistry) Then rkRegistry.Close()
        End Try

        Return Nothing
    End Function

    Private Shared Function OpenSubKey(rkRoot As RegistryKey, strSub As String) As RegistryKey
        Try
            ' An empty or Nothing subkey name returns Nothing, not the root. Keys are opened
            ' read-only, and callers close only the keys they get back from here.
            If Len(strSub) > 0 Then Return rkRoot.OpenSubKey(strSub)
        Catch ex As System.Security.SecurityException
        Catch ex As Exception
            HandleError("Failure to open subkey:" & strSub, ex, "", "", False)
        End Try

        Return Nothing
    End Function

    Private Shared Function GetSubKeyNames(rkMain As RegistryKey) As String()
        Try
            ' A Nothing key gives an empty array, so loops over a missing key run zero times.
            If Not IsNothing(rkMain) Then Return rkMain.GetSubKeyNames
        Catch ex As Exception
            HandleError("Failure to get sub key names", ex, "", "", False)
        End Try

        Return New String() {}
    End Function

    Private Shared Function GetValueNames(rkMain As RegistryKey) As String()
        Try
            If Not IsNothing(rkMain) Then Return rkMain.GetValueNames
        Catch ex As Exception
            HandleError("Failure to get value names", ex, "", "", False)
        End Try

        Return New String() {}
    End Function

    ''' <summary>
    ''' a_strKey holds either a key path and value name, or just a value name read from rkMain. A
    ''' path containing "{name}" is completed with the value of that name under rkMain.
    ''' </summary>
    Public Shared Function GetObject(ByRef rkMain As RegistryKey,
                                     a_strKey As String(),
                                     strNodePath As String,
                                     strType As String) As Object
        Dim strKey As String
        Dim strValueName As String

        If a_strKey.Length > 1 Then
            strKey = a_strKey(0)
            strValueName = a_strKey(1)
        Else
            strKey = Nothing
            strValueName = a_strKey(0)
        End If

        Dim rkSubKey As RegistryKey
        Dim intContainer As Integer
        Dim strValueName_Substitute As String
        Dim strValueValue_Substitute As String

        ' InStr on a Nothing key returns 0, so the single-element case cannot take the
        ' substitution branch.
        intContainer = InStr(strKey, "{")
        Try
            If IsNothing(strKey) Then
                ' if the key is not required
                ' use the provided default
                If IsNothing(rkMain) Then
                    Return Nothing
                End If

                rkSubKey = rkMain
            ElseIf intContainer > 0 Then
                'we need to find the path before we can get the value
                'we must also have a base key, and hopefully it provides a path
                If IsNothing(rkMain) Then Return Nothing

                Dim intContainerEnd As Integer = InStr(intContainer, strKey, "}")
                ' For strKey "SYSTEM\A\{Drv}\B" and Drv = "x", the text between the braces is
                ' "Drv" and the key opened under HKLM is "SYSTEM\A\x\B".
                strValueName_Substitute = Mid(strKey, intContainer + 1, intContainerEnd - intContainer - 1)
                strValueValue_Substitute = CStr(rkMain.GetValue(strValueName_Substitute))
                If IsNothing(strValueValue_Substitute) Then Return Nothing

                rkSubKey = OpenSubKey(Registry.LocalMachine,
                    Left(strKey, intContainer - 1) _
                    & strValueValue_Substitute _
                    & Mid(strKey, intContainerEnd + 1))
                If IsNothing(rkSubKey) Then Return Nothing

                ' Clearing strKey makes ReadKey read from the opened subkey instead of parsing a
                ' path.
                strKey = Nothing
                If strType = "base" Then
                    ' With type "base" the caller's key is replaced through ByRef, so later reads
                    ' relative to rkMain use the resolved subkey.
                    rkMain = rkSubKey
                End If
            Else
                ' A plain path is handed to ReadKey to parse, and rkMain is not used.
                rkSubKey = Nothing
            End If

            Return ReadKey(strKey, strValueName, rkSubKey)
        Catch ex As Exception
            HandleError("Failure to obtain registry key: " & strNodePath, ex, "", "", False)
        End Try

        Return Nothing
    End Function

    ''' <summary>
    ''' Finds the StartupApproved value that corresponds to a startup entry and reports whether its
    ''' formatted data starts with "0x03". Folder entries are looked up by name plus ".lnk".
    ''' </summary>
    Public Shared Function StartupDisabled(strProcess As String,
                                           strPath As String,
                                           Optional strEnv As String = "") As Boolean
        Dim strRegistry As String

        Select Case strPath
            Case "Common Startup"
                strRegistry = "HKLM\SOFTWARE\Microsoft\Windows\CurrentVersion\Explorer\StartupApproved\StartupFolder"
                strProcess = strProcess & ".lnk"
            Case "Startup"
                strRegistry = "HKCU\SOFTWARE\Microsoft\Windows\CurrentVersion\Explorer\StartupApproved\StartupFolder"
                strProcess = strProcess & ".lnk"
            Case Else
                ' Every "\Run" is replaced, ignoring case. For example, "...\CurrentVersion\Run"
                ' becomes "...\CurrentVersion\Explorer\StartupApproved\Run".
                strRegistry = Replace(strPath, "\Run", "\Explorer\StartupApproved\Run", 1, -1, CompareMethod.Text)
                If strEnv = BIT32NODE Then
                    ' In the BIT32NODE view that segment is removed from the path and "32" is
                    ' appended, so the entry is looked up under the Run32 counterpart.
                    strRegistry = Replace(strRegistry, BIT32NODE, "", 1, -1, CompareMethod.Text) & "32"
                End If
        End Select

        ' A missing value makes ReadKey return Nothing, which Left turns into "", so the entry
        ' counts as not disabled.
        Return Left(ReadKey(strRegistry, strProcess), 4) = "0x03"

    End Function

    ''' <summary>
    ''' Returns Nothing when the service key does not exist. Otherwise it returns True if an Enum
    ''' value of the service matches the device path, and False if none does.
    ''' </summary>
    Public Shared Function DeviceConnected(strPath As String, strService As String) As Object
        Dim rkEnum As RegistryKey
        Dim strEnum As String

        rkEnum = OpenSubKey(Registry.LocalMachine, "SYSTEM\CurrentControlSet\Services\" & strService & "\Enum")
        If IsNothing(rkEnum) AndAlso IsNothing(OpenSubKey(Registry.LocalMachine, "SYSTEM\CurrentControlSet\Services\" & strService)) Then
            Return Nothing
        Else
            ' For "HKEY_LOCAL_MACHINE\SYSTEM\CurrentControlSet\Enum\PCI\D\1" the text compared is
            ' "pci\d\1", the path relative to the Enum root.
            strEnum = strAfter(LCase(strPath), LCase("SYSTEM\CurrentControlSet\Enum\"), False, -1)
            For Each strValue In GetValueNames(rkEnum)
                ' The Count and NextInstance values are skipped, and the others are compared with
                ' strEnum ignoring case.
                If strValue <> "Count" And strValue <> "NextInstance" And String.Equals(rkEnum.GetValue(strValue).ToString, strEnum, StringComparison.OrdinalIgnoreCase) Then
                    Return True
                End If
            Next
        End If

        Return False
    End Function
End Class
