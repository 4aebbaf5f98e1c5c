Imports System.Collections.Specialized
Imports System.Text.RegularExpressions
Imports System.Xml

''' <summary>
''' Walks the scan definitions (the embedded Scan.xml), calls the source of each node and writes
''' one element a row into the scan's XML.
''' </summary>
Module Scan
    ''' <summary>
    ''' The path of the definition node whose registry source goes to ScanStartup, in the dotted
    ''' form that ScanNode builds with the root name first.
    ''' </summary>
    Const NODE_STARTUP As String = "scan.startup.item"
    ''' <summary>
    ''' Loaded on first use by Definitions and kept for the rest of the run.
    ''' </summary>
    Private g_xmlDefinitions As XmlDocument
    ''' <summary>
    ''' The launch parameters, read by Main and recorded in the general node.
    ''' </summary>
    Public g_nvcParameters As New NameValueCollection

    ''' <summary>
    ''' The root's node path is its own name; a root with no source is written by ScanNode as one
    ''' element after this declaration.
    ''' </summary>
    Public Function RunScan() As String
        Dim strXML As String = "<?xml version=""1.0"" encoding=""utf-8""?>"

        ScanNode(strXML, Definitions.DocumentElement, Definitions.DocumentElement.Name)
        Return strXML
    End Function

    ''' <summary>
    ''' Reads the manifest resource Scan.xml only once; a load error rises to Main's RunScan, which
    ''' marks the scan failed.
    ''' </summary>
    Private Function Definitions() As XmlDocument
        If IsNothing(g_xmlDefinitions) Then
            g_xmlDefinitions = New XmlDocument
            g_xmlDefinitions.Load(Reflection.Assembly.GetExecutingAssembly.GetManifestResourceStream("Scan.xml"))
        End If
        Return g_xmlDefinitions
    End Function

    ' A node with a source is scanned; any other node groups the nodes below it
    Private Sub ScanNode(ByRef strXML As String, xeNode As XmlElement, strNodePath As String)
        ' base tells the source what to read; for disks it has the form namespace:class.
        Dim strBase As String = xeNode.GetAttribute("base")

        ' Checked before each node, so an abort stops the walk before the next node and leaves the
        ' text partial.
        If g_eScanStatus = eScanStatus.aborted Then Exit Sub
        Select Case xeNode.GetAttribute("source")
            Case SOURCE_WMI
                WmiScanner.ScanSection(strXML, strNodePath, strBase)
            Case SOURCE_REG
                If strNodePath = NODE_STARTUP Then
                    ScanStartup(strXML, strNodePath, strBase)
                Else
                    srcRegistry.ScanSection(strXML, strNodePath, strBase)
                End If
            Case SOURCE_DSK
                ScanDisks(strXML, strNodePath, strBase)
            Case SOURCE_GEN
                GetAttributes(strXML, strNodePath, SOURCE_GEN, Nothing, New String() {})
            Case Else
                ' A grouping node writes its own element around its children and extends the path,
                ' as in scan, then scan.startup, then scan.startup.item, which is the NODE_STARTUP
                ' path.
                strXML &= "<" & xeNode.Name & ">"
                For Each xeChild As XmlElement In xeNode.SelectNodes("*")
                    ScanNode(strXML, xeChild, strNodePath & "." & xeChild.Name)
                Next
                strXML &= "</" & xeNode.Name & ">"
        End Select
        ' Every node, whether group or source, advances the bar by one step; a group does so only
        ' after its children.
        Main.UpdateProgressBar(-1)
    End Sub

    ' Services, startup commands and Run keys, one row an item
    Private Sub ScanStartup(ByRef strXML As String, strNodePath As String, strBase As String)
        Dim cStartup As New Collection

        ' WMI's items are collected before the registry's, and all are written in that order.
        WmiScanner.GetStartup(cStartup)
        srcRegistry.GetStartup(strBase, cStartup)
        For Each tStartup As sStartup In cStartup
            ' The order of this array is what a definition's param attribute indexes: 0 is
            ' StartName, 1 is Command, and so on up to 5 for Service.
            GetAttributes(strXML, strNodePath, SOURCE_GEN, Nothing, {tStartup.StartName, tStartup.Command, tStartup.ObjectId, tStartup.StartMode, tStartup.User, tStartup.Service})
        Next
    End Sub

    ' Each fixed drive that the base query returns, with its partition, media type and temperature
    Private Sub ScanDisks(ByRef strXML As String, strNodePath As String, strBase As String)
        ' base is split at the colon; for example, CIMV2:Win32_DiskDrive queries root\CIMV2 with
        ' SELECT * FROM Win32_DiskDrive.
        Dim astrQuery() As String = Split(strBase, ":")

        Try
            For Each moDisk As Management.ManagementObject In New Management.ManagementObjectSearcher("root\" & astrQuery(0), "SELECT * FROM " & astrQuery(1)).Get
                GetAttributes(strXML, strNodePath, SOURCE_DSK, moDisk, New String() {})
                Main.UpdateProgressBar(-1)
            Next
        Catch ex As Exception
            ' A failed query, or a base with no colon, ends this node only; rows already written
            ' stay in the text.
            HandleError("Disk query error (" & strBase & ")", ex)
        End Try
    End Sub

    ' Appends one element for a row; its attributes are the children of the node's definition
    Public Sub GetAttributes(ByRef strXML As String, strNodePath As String, strSource As String, objSource As Object, a_strParams As String())
        ' The dotted path becomes an absolute XPath, so scan.startup.item becomes
        ' /scan/startup/item, and the node's name becomes the row element's name.
        Dim xeNode As XmlElement = Definitions.SelectSingleNode("/" & Replace(strNodePath, ".", "/"))
        Dim strRow As String = "<" & xeNode.Name
        Dim strKey As String
        Dim objValue As Object
        Dim strValue As String

        For Each xeAttribute As XmlElement In xeNode.SelectNodes("*")
            strKey = xeAttribute.GetAttribute("key")
            Try
                ' A value comes from the params first, then from the registry or the WMI object;
                ' gen sources, empty keys and the partition and disktype types get Nothing here
                ' and take their value in ConvertValue.
                If xeAttribute.HasAttribute("param") Then
                    objValue = a_strParams(CInt(xeAttribute.GetAttribute("param")))
                ElseIf strSource = SOURCE_REG Then
                    objValue = srcRegistry.GetObject(objSource, Split(strKey, ";"), strNodePath, xeAttribute.GetAttribute("type"))
                ElseIf strSource = SOURCE_GEN Or strKey = "" Or {"partition", "disktype"}.Contains(xeAttribute.GetAttribute("type")) Then
                    ' These types read their own value; a disk's key names a property of its partition
                    objValue = Nothing
                Else
                    objValue = WmiScanner.GetObject(objSource, strKey)
                End If
                ' Arrays other than byte arrays become one string separated by semicolons, so {a,
                ' b} becomes a;b.
                If IsArray(objValue) AndAlso Not TypeOf objValue Is Byte() Then objValue = Join(objValue, ";")
                objValue = ConvertValue(xeAttribute, strNodePath & "." & xeAttribute.Name, objSource, objValue)
            Catch ex As Exception
                ' A failed attribute is logged and left out, and the rest of the row is still
                ' written.
                HandleError("Failed to read " & strNodePath & "." & xeAttribute.Name, ex)
                objValue = Nothing
            End Try
            ' CStr of Nothing gives an empty string, so a missing value ends up empty; control
            ' characters are stripped after trimming.
            strValue = Regex.Replace(Trim(CStr(objValue)), CONTROLCHARS, "")
            ' Values are looked up in ga_strIgnore in lower case. An empty or ignored value writes
            ' no attribute, and the row is still written even with none, such as <item/>.
            If strValue <> "" And Array.IndexOf(ga_strIgnore, LCase(strValue)) < 0 Then
                ' Escape turns quotes, & and < into entities, so the value stays inside its
                ' attribute.
                strRow &= " " & xeAttribute.Name & "=""" & Security.SecurityElement.Escape(strValue) & """"
            End If
        Next
        strXML &= strRow & "/>"
    End Sub

    ' Passes a value through the General helper that its type names
    Private Function ConvertValue(xeAttribute As XmlElement, strAttributePath As String, objSource As Object, objValue As Object) As Object
        Dim strKey As String = xeAttribute.GetAttribute("key")
        Dim strValue As String = CStr(objValue)

        ' Cases that fall out of the Select give Nothing and drop the attribute: a failed date, an
        ' empty indirect string, a product key of two characters or fewer, or security on an older
        ' Windows.
        Select Case xeAttribute.GetAttribute("type")
            Case "code"
                Return CodeLookup(strAttributePath, objValue)
            Case "date", "datetime"
                If ConvertToDate(strValue, xeAttribute.GetAttribute("type") = "datetime") Then Return strValue
            Case "elapsed"
                Return ElapsedTime(strValue)
            Case "path"
                Return GenericPath(strValue)
            Case "hash"
                Return HashString(strValue)
            Case "indirect"
                If strValue <> "" Then Return strParam(GetIndirectString(strValue))
            Case "productkey"
                If Len(strValue) > 2 Then Return GetProductKey(strValue, 52)
            Case "user"
                Return Nz(srcRegistry.MatchUser(strValue), strValue)
            Case "bits"
                Return SplitSelect(strKey, strValue = "")
            Case "connected"
                Return srcRegistry.DeviceConnected(objSource.Name, strValue)
            Case "edition"
                Return GetOSedition(CInt(Val(strValue)))
            Case "security"
                ' The security status is read only when the OS version compares at or above
                ' OS_VISTA_SP1.
                If CompareVersions(System.Environment.OSVersion.Version.ToString, OS_VISTA_SP1) >= 0 Then Return GetSecurityStatus(CInt(strKey))
            Case "version"
                Return GetScannerVersion()
            Case "scannerpath"
                Return GetScannerPath()
            Case "volume"
                Return GetVolumeId()
            Case "parameter"
                ' The key names a launch parameter; a parameter that was not given yields Nothing,
                ' so no attribute is written.
                Return g_nvcParameters(strKey)
            Case "partition"
                ' The disk's DeviceID finds its partition, and the key names the partition
                ' property to return.
                Return WmiScanner.GetDiskInfo(objSource("DeviceID"), strKey)
            Case "disktype"
                Return CodeLookup(strAttributePath, WmiScanner.GetDiskType(CInt(WmiScanner.GetDiskInfo(objSource("DeviceID"), strKey))))
            Case "temperature"
                Return WmiScanner.GetDriveTemp()
            Case Else
                Return objValue
        End Select
        Return Nothing
    End Function

    ' Writes the first folder of the EnvVar table that holds the path as %Key%
    Public Function GenericPath(strPath As String) As String
        If IsNothing(strPath) Then Return Nothing
        EnvVar()
        ' Keys are tried in collection order, and each value holds folders separated by commas;
        ' the first match wins.
        For Each strKey As String In g_nvcEnv.AllKeys
            For Each strFolder As String In g_nvcEnv(strKey).Split(","c)
                ' The folder must end at a slash, a backslash or the end of the path, so
                ' C:\Program Files does not match inside C:\Program Files (x86).
                Dim match As Match = Regex.Match(strPath, Regex.Escape(strFolder) & "(?=[\\/]|$)", RegexOptions.IgnoreCase)
                ' With a key ProgramFiles holding C:\Program Files, C:\Program Files\App\a.exe
                ' becomes %ProgramFiles%\App\a.exe; Mid counts from 1, hence the +1.
                If match.Success Then Return Left(strPath, match.Index) & "%" & strKey & "%" & Mid(strPath, match.Index + match.Length + 1)
            Next
        Next
        Return strPath
    End Function

    ' One key for one command, whatever its case, quotes and variables
    Public Function NormalizeKey(strCommand As String) As String
        ' Quotes are removed after the variables are expanded, and case and outer spaces are
        ' dropped.
        Return Trim(LCase(Replace(System.Environment.ExpandEnvironmentVariables(strCommand), """", "")))
    End Function

    ' The id of the file that a command runs: the hash of its generic path
    Public Function GetFileObject(strCommand As String, strFolder As String, bMustExist As Boolean) As String
        Dim strFile As String = Trim(System.Environment.ExpandEnvironmentVariables(strCommand))

        If strFile.StartsWith("""") Then
            ' The added quote closes an unclosed one, so "C:\a b\x.exe" -s gives C:\a b\x.exe, and
            ' an unterminated quote takes the rest of the text.
            strFile = strBefore(Mid(strFile, 2) & """", """")
        Else
            ' The file ends before the first switch
            For Each cSwitch As Char In SWITCHES
                ' Each switch in turn cuts the text before its first occurrence after a space, so
                ' after the loop the file ends before the earliest switch.
                If InStr(strFile, " " & cSwitch) > 0 Then strFile = strBefore(strFile, " " & cSwitch)
            Next
        End If
        ' A relative file is placed under strFolder; Path.Combine returns a rooted file unchanged.
        If Not IsNothing(strFolder) Then strFile = IO.Path.Combine(strFolder, strFile)
        If bMustExist And Not IO.File.Exists(strFile) Then Return Nothing
        ' Lower-casing before the hash makes the id the same whatever the case of the file name.
        Return HashString(LCase(GenericPath(Trim(strFile))))
    End Function
End Module
