' Holds the process-wide settings, lookup tables and helpers that a system scan shares: public
' fields such as the scan mode, the hidden and debug flags, the output path and g_eScanStatus are
' read and written across the program rather than passed as arguments. EnvVar builds g_nvcEnv from
' ga_strEnv on its first call and serves every later lookup from it, and GetVolumeId depends on
' that build for the system drive. ConvertToDate picks a parser from where the first non-digit
' appears, breaks the text apart with SplitDate and MonthStrToNum, and rewrites the caller's
' string as yyyy-MM-dd. CodeLookup turns numeric codes into labels through gd_strConvert, and
' HandleError reports problems and, when fatal, logs through LogResult and ends the process.
Option Explicit On
Imports System.Collections.Generic
Imports Microsoft.Win32
Imports System
Imports System.Collections
Imports System.ComponentModel
Imports System.Runtime.InteropServices
Imports System.Text
Module General
    Public Const NAME_SERVICE As String = "ralrevia"
    Public Const DEFAULT_TLD As String = "com"
    Public g_strTLD As String = DEFAULT_TLD
    Public Const PAGE_LEGAL As String = "ralrevia/general-conditions"
    Public Const PAGE_POST As String = "receive"
    Public Const PAGE_UPLOAD As String = "upload"
    Public g_strSavePath As String = ""
    Public g_strScanMode As String = "a"
    ''' <summary>
    ''' When set, HandleError never shows a message box and a fatal error does not close the main
    ''' form.
    ''' </summary>
    Public g_bHidden As Boolean = False
    Public g_bCopy As Boolean = True
    ''' <summary>
    ''' When set, HandleError shows a box for every error, not only for those given a caption code.
    ''' </summary>
    Public g_bDebug As Boolean = False
    Public g_bTimer As Boolean = False
    Public g_bWMI As Boolean = False
    ''' <summary>
    ''' Each entry lists one or more environment names separated by "/"; the first name becomes the
    ''' key in g_nvcEnv and each name's existing folder is stored under it, so
    ''' "ProgramFiles/ProgramFiles(x86)" can hold two folders. Recycler, Startup, CommonStartup and
    ''' UserProfile\.. are resolved by EnvVar itself rather than read from the environment.
    ''' </summary>
    Public ga_strEnv() As String = {"SystemRoot/windir", "CommonProgramFiles/CommonProgramFiles(x86)", "ProgramFiles/ProgramFiles(x86)", "ProgramData", "Temp/tmp", "Recycler", "Startup", "CommonStartup", "UserProfile", "UserProfile\.."}
    Public ga_strIgnore() As String = {"system manufacturer", "system name", "system product name", "oem", "to be filled by o.e.m.", "to be filled by o.e.m. by more string", "00000000000000000000000", "empty", "n/a", "-"}
    ''' <summary>
    ''' Filled once by EnvVar; NameValueCollection.Add joins values given for the same key with
    ''' commas, which is why EnvVar returns only the first folder unless bAll is set.
    ''' </summary>
    Public g_nvcEnv As New Collections.Specialized.NameValueCollection
    Public Const OS_MAJOR_NT4 As Integer = 4
    Public Const OS_MAJOR_NT5 As Integer = 5
    Public Const OS_MINOR_2000 As Integer = 0
    Public Const OS_MINOR_XP As Integer = 1
    Public Const OS_MINOR_2003 As Integer = 2
    Public Const OS_MAJOR_NT6 As Integer = 6
    Public Const OS_VISTA_SP1 As String = "6.0.6001"
    Public Const OS_WIN8 As String = "6.2.9200"
    Public g_strFriendlyName As String = ""
    Public g_strMatchingId As String = ""
    Public g_strKeys As String = ""
    ''' <summary>
    ''' When non-empty, LogResult writes to this file instead of the console.
    ''' </summary>
    Public g_strOutput As String = ""
    Public g_bMatchScan As Boolean = True
    ''' <summary>
    ''' Captured when the module is first initialized, so a later change to the thread's UI culture
    ''' is not reflected here.
    ''' </summary>
    Public g_ciCurrentUI As Globalization.CultureInfo = Globalization.CultureInfo.CurrentUICulture
    ' Source codes
    Public Const SOURCE_WMI As String = "wmi"
    Public Const SOURCE_REG As String = "reg"
    Public Const SOURCE_DSK As String = "dsk"
    Public Const SOURCE_GEN As String = "gen"
    Public Const SEPARATORS As String = " ,"""
    Public Const SWITCHES As String = "/-"
    Public Const INVALIDCHARS As String = "/<>*?|"""
    ''' <summary>
    ''' Regular expression matching a low surrogate with no high surrogate before it, a high
    ''' surrogate with no low surrogate after it, C0 controls other than tab, line feed and carriage
    ''' return, DEL and the C1 range, the byte-order mark, and the noncharacters U+FFFE and U+FFFF.
    ''' </summary>
    Public Const CONTROLCHARS As String = "(?<![\uD800-\uDBFF])[\uDC00-\uDFFF]|[\uD800-\uDBFF](?![\uDC00-\uDFFF])|[\x00-\x08\x0B\x0C\x0E-\x1F\x7F-\x9F\uFEFF\uFFFE\uFFFF]"
    Public Const PROGRESS_INCREMENT As Double = 0.025
    ''' <summary>
    ''' Registry subkey under which 64-bit Windows keeps the 32-bit view; the trailing backslash
    ''' lets it be placed directly in front of a subkey path.
    ''' </summary>
    Public Const BIT32NODE As String = "Wow6432Node\"
    Public Const ROW_SCAN As Integer = 0
    Public Const ROW_DISCLAIMER As Integer = 1
    Public Const ROW_XML As Integer = 2
    Public Const ROW_RESULTS As Integer = 3
    Public g_strSkip As String
    Public g_strAdvice As String
    Public Structure sStartup
        Dim StartName As String
        Dim Command As String
        Dim ObjectId As String
        Dim StartMode As String
        Dim User As String
        Dim Service As String
    End Structure
    ''' <summary>
    ''' Values are numbered 0 to 7 in declaration order, so reordering them changes any number that
    ''' is stored or compared.
    ''' </summary>
    Public Enum eScanStatus
        idle
        running
        aborted
        failed
        finished
        saved
        uploaded
        completed
    End Enum
    Public g_eScanStatus As eScanStatus = eScanStatus.idle
    Public Enum _WSC_SECURITY_PROVIDER
        WSC_SECURITY_PROVIDER_FIREWALL = &H1
        WSC_SECURITY_PROVIDER_AUTOUPDATE_SETTINGS = &H2
        WSC_SECURITY_PROVIDER_ANTIVIRUS = &H4
        WSC_SECURITY_PROVIDER_ANTISPYWARE = &H8
        WSC_SECURITY_PROVIDER_INTERNET_SETTINGS = &H10
        WSC_SECURITY_PROVIDER_USER_ACCOUNT_CONTROL = &H20
        WSC_SECURITY_PROVIDER_SERVICE = &H40
        WSC_SECURITY_PROVIDER_NONE = &H0
        ''' <summary>
        ''' ALL ORs the seven provider flags together, giving &amp;H7F, while NONE is zero.
        ''' </summary>
        WSC_SECURITY_PROVIDER_ALL = WSC_SECURITY_PROVIDER_FIREWALL Or WSC_SECURITY_PROVIDER_AUTOUPDATE_SETTINGS Or WSC_SECURITY_PROVIDER_ANTIVIRUS Or WSC_SECURITY_PROVIDER_ANTISPYWARE Or WSC_SECURITY_PROVIDER_INTERNET_SETTINGS Or WSC_SECURITY_PROVIDER_USER_ACCOUNT_CONTROL Or WSC_SECURITY_PROVIDER_SERVICE
    End Enum
#Region "Runtime"
    <DllImport("kernel32.dll", EntryPoint:="GetVolumeInformation")>
    Private Function GetVolumeInformation(ByVal PathName As String, ByVal VolumeNameBuffer As System.Text.StringBuilder, ByVal VolumeNameSize As UInt32, ByRef VolumeSerialNumber As UInt32, ByRef MaximumComponentLength As UInt32, ByRef FileSystemFlags As UInt32, ByVal FileSystemNameBuffer As System.Text.StringBuilder, ByVal FileSystemNameSize As UInt32) As Boolean
    End Function
    ''' <summary>
    ''' Returns the serial number of the system drive's volume as eight uppercase hex digits padded
    ''' with zeros, e.g. serial &amp;H1A2B gives 00001A2B. The drive comes from
    ''' EnvVar("SystemDrive"), which is only known after EnvVar has built its table; if the API call
    ''' fails, eight zeros are returned.
    ''' </summary>
    Public Function GetVolumeId() As String
        Dim uResult As UInt32
        Dim uMax As UInt32
        Dim uFlags As UInt32
        Dim strName As New System.Text.StringBuilder(256)
        Dim strVolume As New System.Text.StringBuilder(256)
        ' The volume name and file-system name buffers must be supplied to the call but are
        ' discarded; only the serial in uResult is used.
        If GetVolumeInformation(EnvVar("SystemDrive") & "\", strName, System.Convert.ToUInt32(strName.Capacity), uResult, uMax, uFlags, strVolume, System.Convert.ToUInt32(strVolume.Capacity)) Then
            GetVolumeId = Hex(uResult).PadLeft(8, "0"c)
        Else
            GetVolumeId = "00000000"
        End If
    End Function
    <DllImport("shlwapi.dll", EntryPoint:="SHLoadIndirectString", CharSet:=CharSet.Unicode)>
    Private Function SHLoadIndirectString(pszSource As String, pszOutBuf As System.Text.StringBuilder, cchOutBuf As UInt32, ppvReserved As IntPtr) As UInt32
    End Function
    ''' <summary>
    ''' Resolves an indirect resource string through the shell API into a 2048-character buffer. On
    ''' a nonzero HRESULT it falls back to the text after the first semicolon, and strAfter returns
    ''' the whole input when there is no semicolon.
    ''' </summary>
    Public Function GetIndirectString(strIn As String) As String
        Dim hr As UInt32
        Dim strOut As New System.Text.StringBuilder(2048)
        hr = SHLoadIndirectString(strIn, strOut, System.Convert.ToUInt32(strOut.Capacity), IntPtr.Zero)
        If hr = &H0 Then
            GetIndirectString = strOut.ToString
        Else
            GetIndirectString = strAfter(strIn, ";")
        End If
    End Function
    Public Declare Auto Function GetSystemMetrics Lib "user32.dll" (ByVal smIndex As Int32) As Int32
    ''' <summary>
    ''' Returns an edition label only for three exact OSFullName texts, decided by system metrics or
    ''' the suite mask, and otherwise Nothing. On a 64-bit native platform it appends " 64-bit", or
    ''' returns "64-bit" alone when no edition was found; XP Professional with neither the
    ''' media-center nor the tablet metric on x64 gives "64-bit".
    ''' </summary>
    Public Function GetOSedition(intSuiteMask As Integer) As String
        ' See http://msdn.microsoft.com/en-us/en-en/library/windows/desktop/ms724385%28v=vs.85%29.aspx
        GetOSedition = Nothing
        Select Case My.Computer.Info.OSFullName
            Case "Microsoft Windows XP Home Edition"
                ' GetSystemMetrics returns an Int32, and the If treats any nonzero value as True.
                If GetSystemMetrics(88) Then ' SM_STARTER (1) != 0
                    GetOSedition = "Starter Edition"
                End If
            Case "Microsoft Windows XP Professional"
                ' See http://www.microsoft.com/windowsxp/using/mediacenter/getstarted/versions.mspx
                If GetSystemMetrics(87) Then ' SM_MEDIACENTER (1) != 0
                    GetOSedition = "Media Center Edition"
                ElseIf GetSystemMetrics(86) Then ' SM_TABLETPC (1) != 0
                    GetOSedition = "Tablet PC Edition"
                End If
            Case "Microsoft Windows Server 2003 for Small Business Server"
                ' See http://www.microsoft.com/windowsserver2003/evaluation/spo/compare.mspx
                If intSuiteMask And &H8000 Then
                    GetOSedition = "Windows Home Server"
                End If
        End Select
        If Win64.IsPlatformX64 Then
            If IsNothing(GetOSedition) Then
                GetOSedition = "64-bit"
            Else
                GetOSedition += " 64-bit"
            End If
        End If
    End Function
    Public Declare Function WscGetSecurityProviderHealth Lib "Wscapi" (ByVal InValue As Integer, ByRef outValue As Integer) _
       As Int32
    ' See http://msdn.microsoft.com/en-us/library/windows/desktop/bb418165%28v=vs.85%29.aspx
    Public Function GetSecurityStatus(Optional idProvider As Integer = _WSC_SECURITY_PROVIDER.WSC_SECURITY_PROVIDER_ALL) As String
        ' See http://stackoverflow.com/questions/572342/net-equivalent-of-wscgetsecurityproviderhealth
        Dim iStatus As Integer
        Try
            If WscGetSecurityProviderHealth(idProvider, iStatus) <> 0 Then Return Nothing
            GetSecurityStatus = iStatus.ToString
        Catch ex As Exception
            HandleError("Failed to get security status", ex)
            GetSecurityStatus = Nothing
        End Try
    End Function
    ''' <summary>
    ''' Decodes a 25-character key from hex text. strPid holds two hex characters per byte after a
    ''' two-character lead, and iOffset is the index of the first of the 15 key bytes, so byte i is
    ''' read from 0-based character 2 + 2 * (iOffset + i). The bytes form one little-endian number
    ''' that is divided by 24 again and again, each remainder choosing a character from
    ''' KEYCHARACTERS.
    ''' </summary>
    Public Function GetProductKey(strPid As String, iOffset As Integer) As String
        ' See http://stackoverflow.com/questions/1035853/decoding-microsoft-product-keys
        '  and http://www.winhelponline.com/blog/decode-windows-product-key/
        Const KEYCHARACTERS As String = "BCDFGHJKMPQRTVWXY2346789"
        Dim pk() As Byte = New Byte(14) {}
        Dim strKey As String = ""
        For i As Integer = 0 To 14
            pk(i) = Convert.ToByte(strPid.Substring(2 + 2 * (iOffset + i), 2), 16)
        Next
        ' b8 is 0 or 1, taken from the last byte; below it decides whether an N is placed in the
        ' key.
        Dim b8 As Byte = CByte((pk(14) \ 6) And 1)
        ' Since b8 is 0 or 1, b8 And 2 is 0, so this line clears the bit worth 8 in the last byte
        ' before decoding.
        pk(14) = ((pk(14)) And (Not CByte(8))) Or ((b8 And 2) << 2)
        Dim iChar = 0
        ' Long division of the 15-byte number by 24 from the most significant byte, pk(14),
        ' downward: each step carries the remainder into the next byte and stores the quotient
        ' back. The final remainder picks the next character, which is prepended, so 25 passes
        ' give 25 characters.
        For i = 24 To 0 Step -1
            iChar = 0
            For j = 14 To 0 Step -1
                iChar = iChar << 8
                iChar = pk(j) + iChar
                pk(j) = CByte(iChar \ 24 And &HFF)
                iChar = iChar Mod 24
            Next
            strKey = Mid(KEYCHARACTERS, iChar + 1, 1) + strKey
        Next
        Dim strHead As String
        If (b8 = 1) Then
            ' Replace with a start of 2 returns only the text from position 2 on, so the first
            ' character is dropped and N is written after the iChar characters that follow it.
            ' With iChar 3 and a key starting ABCDE, the result starts BCDNE and keeps 25
            ' characters.
            strHead = Mid(strKey, 2, iChar)
            strKey = Replace(strKey, strHead, strHead & "N", 2, 1)
            If iChar = 0 Then
                strKey = "N" & strKey
            End If
        End If
        strHead = ""
        ' Cuts the 25 characters into five groups of five joined by dashes; the loop leaves a
        ' leading dash that Mid(strHead, 2) removes.
        For i As Integer = 0 To 4
            strHead = strHead & "-" & Mid(strKey, i * 5 + 1, 5)
        Next
        GetProductKey = Mid(strHead, 2)
    End Function
    ''' <summary>
    ''' Returns the SHA-1 of the text, with its double quotes removed, as 40 uppercase hex digits,
    ''' and an empty string for text that is empty or only semicolons. Bytes come from
    ''' Encoding.Default, so the hash of non-ASCII text depends on how that encoding is set up on
    ''' the machine.
    ''' </summary>
    Public Function HashString(str As String) As String
        Dim SHA1 As New System.Security.Cryptography.SHA1CryptoServiceProvider()
        Dim hash As String = ""
        str = Replace(str, """", "")
        If Replace(str, ";", "") = "" Then
            Return hash
        End If
        Dim strBin() As Byte = System.Text.Encoding.Default.GetBytes(str)
        Dim strHash() As Byte = SHA1.ComputeHash(strBin)
        For Each b As Byte In strHash
            ' Hex gives one or two digits, and padding keeps every byte at two, e.g. 10 becomes
            ' 0A.
            hash += Hex(b).PadLeft(2, "0"c)
        Next
        Return hash
    End Function
    ''' <summary>
    ''' Input shorter than five characters fails, while an empty string succeeds and stays empty.
    ''' The parser is chosen from intNext, the 1-based position of the first non-digit (0 when the
    ''' text is all digits), and each branch fills year, month, day and optionally the time as
    ''' strings before a shared validation. bAllowSwap lets a date with an invalid month be retried
    ''' with day and month exchanged; branches with a fixed field order turn it off.
    ''' </summary>
    Public Function ConvertToDate(ByRef strDate As String, Optional bIncludeTime As Boolean = False, Optional bAllowSwap As Boolean = True) As Boolean
        ' At exit,
        '  - strDate is converted and formatted as requested
        '  - ConvertToDate is true if strDate was successfully converted
        If strDate = "" Then
            ConvertToDate = True
            Exit Function
        End If
        Dim intLength As Integer = Len(strDate)
        If intLength < 5 Then
            ConvertToDate = False
        Else
            Dim strYear As String = ""
            Dim strMonth As String = ""
            Dim strDay As String = ""
            Dim a_strTime(2) As String
            Dim tDate As Date
            ' Only the first non-digit is found; in 2023-12-25 that is the dash at index 4, so
            ' intNext becomes 5.
            Dim match As System.Text.RegularExpressions.Match = System.Text.RegularExpressions.Regex.Match(strDate, "[^0-9]")
            Dim intNext As Integer
            Dim strNext As String
            If match.Success Then
                ' In case the first character of the date is not a number,
                '  retrieve the first nun-digit and its location (1-based)
                intNext = match.Index + 1
                strNext = match.Value
            Else
                ' Date starting with a number
                intNext = 0
                strNext = ""
            End If
            ' Comparing strNext with A keeps this branch to separators such as slash, dash, dot
            ' and space, since letters sort at or after A in character-code order. For 25/12/2023,
            ' SplitDate puts 25 in strMonth and 12 in strDay, and the validation below then swaps
            ' them.
            If (intNext = 2 Or intNext = 3) And strNext < "A" Then
                ' Date starting with 2 or 3 digits as day of month
                If Not SplitDate(strDate, strNext, strMonth, strDay, strYear, a_strTime) Then ConvertToDate = False : Exit Function
            ElseIf intNext = 0 Then
                ' Date with no separator
                '  yyyymmdd or yymmdd, possibably followed by a time expressed in hh, mm and ss
                '  (the format is that used by WSH)
                Dim intCut As Integer
                ' Six or twelve digits mean a two-digit year (yymmdd, with hhmmss in the longer
                ' form); any other length is read with a four-digit year, so 20231225143000 gives
                ' 2023, 12, 25 and, with bIncludeTime, 14:30:00.
                If intLength = 6 Or intLength = 12 Then
                    intCut = 2
                Else
                    intCut = 4
                End If
                strYear = Left(strDate, intCut)
                strMonth = Mid(strDate, intCut + 1, 2)
                strDay = Mid(strDate, intCut + 3, 2)
                bAllowSwap = False
                If bIncludeTime And intLength > 8 Then
                    a_strTime(0) = Mid(strDate, intCut + 5, 2)
                    a_strTime(1) = Mid(strDate, intCut + 7, 2)
                    a_strTime(2) = Mid(strDate, intCut + 9, 2)
                End If
            ElseIf (intNext >= 9) And (Mid(strDate, 15, 1) = ".") Then
                '  yyyymmdd.hhmmss.000
                '  (the format that is returned by the WMI class Win32_OperatingSystem)
                strYear = Left(strDate, 4)
                strMonth = Mid(strDate, 5, 2)
                strDay = Mid(strDate, 7, 2)
                bAllowSwap = False
                If bIncludeTime Then
                    a_strTime(0) = Mid(strDate, 9, 2)
                    a_strTime(1) = Mid(strDate, 11, 2)
                    a_strTime(2) = Mid(strDate, 13, 2)
                End If
            ElseIf intNext = 5 And strNext = "M" And (InStr(intNext + 1, strDate, "d") > 0) Then
                ' Format used by smartmontools
                strYear = Left(strDate, 4)
                strMonth = Mid(strDate, intNext + 1, 2).TrimEnd("d"c)
                strDay = Right(strDate, 2).TrimStart("d"c)
                bAllowSwap = False
            ElseIf intNext = 5 Then
                ' Date separated by a longer character string (MMM-dd-yyyy, yyyy-MMM-dd or yyyy-dd-MMM)
                If Not SplitDate(strDate, strNext, strYear, strMonth, strDay, a_strTime) Then ConvertToDate = False : Exit Function
                ' Either strMonth or strDay may be alphabetical; the name becomes the month number
                If Not IsNumeric(strDay) Then strSwap(strDay, strMonth)
                If Not IsNumeric(strMonth) Then strMonth = MonthStrToNum(strMonth)
                bAllowSwap = False
            ElseIf intNext = 3 Then
                ' Format dd-MMM-yyyy / used by smartmontools
                strDay = Left(strDate, 2)
                strMonth = MonthStrToNum(LCase(Mid(strDate, 3, 3)))
                strYear = Mid(strDate, 6)
                bAllowSwap = False
            ElseIf strDate.StartsWith("0x", StringComparison.OrdinalIgnoreCase) Then
                ' Encoded as hexadecimal (number of seconds since 1970)
                Try
                    tDate = DateAdd(DateInterval.Second, Val("&H" + Mid(strDate, 3)), CDate("1-1-1970"))
                Catch
                    ConvertToDate = False : Exit Function
                End Try
            ElseIf intNext = 1 Then
                ' dd MMM yyyy (Microsoft Office format)
                '  or MMM dd, yyyy and possibly time following a space
                If Not SplitDate(strDate, " ", strMonth, strDay, strYear, a_strTime, False) Then ConvertToDate = False : Exit Function
                strMonth = MonthStrToNum(LCase(strMonth))
            Else
                ConvertToDate = False : Exit Function
            End If
            ' Value checks
            If strDay <> "" Then
                Try
                    ' For 25/12/2023 this first try uses month 25 and lands in January 2025; the
                    ' check below then moves to month 12 and day 25, and the strings are exchanged
                    ' so the output is 2023-12-25.
                    tDate = DateSerial(CInt(strYear), CInt(strMonth), CInt(strDay))
                Catch
                    ConvertToDate = False : Exit Function
                End Try
                ' If the monthDate function rolls over to a new month then the day of month was invalid.
                If Not (tDate.Month = Val(strMonth)) Or Not (tDate.Day = Val(strDay)) Then
                    ' When swapping is allowed, day and month are tried the other way round.
                    ' 02/30/2023 fails both ways, because February 30 becomes March 2 and month 30
                    ' rolls into a later year, so the call returns False.
                    If Not bAllowSwap Then ConvertToDate = False : Exit Function
                    Try
                        tDate = DateSerial(CInt(strYear), CInt(strDay), CInt(strMonth))
                        If Not (tDate.Month = CInt(strDay)) Or Not (tDate.Day = CInt(strMonth)) Then ConvertToDate = False : Exit Function
                        strSwap(strDay, strMonth)
                    Catch
                        ConvertToDate = False : Exit Function
                    End Try
                End If
            End If
            If bIncludeTime Then
                ' Time parts left unset become 0 through CInt, so a date without time reads as
                ' 00:00:00. A hexadecimal timestamp has no date strings and keeps its own time.
                If strDay <> "" Then tDate = New Date(CInt(strYear), CInt(strMonth), CInt(strDay), CInt(a_strTime(0)), CInt(a_strTime(1)), CInt(a_strTime(2)))
                ' The caller's variable is overwritten only here or in the Else branch, e.g. with
                ' 2023-12-25 14:30:00; every failure path leaves it as it was passed in.
                strDate = Format(tDate, "yyyy-MM-dd HH:mm:ss")
            Else
                strDate = Format(tDate, "yyyy-MM-dd")
            End If
            ConvertToDate = True
        End If
    End Function
    ''' <summary>
    ''' Splits strDate and returns its parts through the ByRef items in the order the caller gives
    ''' them. Default mode needs exactly three parts, and a time after a space in the third part is
    ''' split on colons, so 12/25/2023 14:30:00 gives 12, 25, 2023 and 14, 30, 00. Space mode needs
    ''' five or six parts, returns the second, third and last, and reads the time from characters 12
    ''' to 19. Any other count returns False and leaves the items untouched.
    ''' </summary>
    Private Function SplitDate(strDate As String, strSeparator As String, ByRef strItem1 As String, ByRef strItem2 As String, ByRef strItem3 As String, ByRef a_strTime() As String, Optional indDefault As Boolean = True) As Boolean
        Dim a_strDate() As String = Split(strDate, strSeparator)
        If indDefault Then
            ' First item is the month, second is the day and third is the year
            '  (US format)
            If UBound(a_strDate) <> 2 Then SplitDate = False : Exit Function
            strItem1 = a_strDate(0)
            strItem2 = a_strDate(1)
            strItem3 = a_strDate(2)
            If a_strDate(2).Contains(" ") And a_strDate(2).Contains(":") Then
                a_strTime = Split(strAfter(strItem3, " "), ":")
                strItem3 = strBefore(strItem3, " ")
            End If
        Else
            ' MM-yyyy-dd or MM-MMM-dd or yyyy-dd-MMM
            If UBound(a_strDate) < 4 Or UBound(a_strDate) > 5 Then SplitDate = False : Exit Function
            strItem1 = a_strDate(1)
            strItem2 = a_strDate(2)
            strItem3 = a_strDate(UBound(a_strDate))
            a_strTime = Split(Mid(strDate, 12, 8), ":")
        End If
        ' A time without seconds still gives three parts, the missing ones Nothing
        ReDim Preserve a_strTime(2)
        SplitDate = True
    End Function
    ''' <summary>
    ''' Maps a three-letter English month abbreviation, in any case, to 1 to 12 as text; anything
    ''' else, including a full month name, gives Nothing. The Static array is built once and reused
    ''' across calls.
    ''' </summary>
    Private Function MonthStrToNum(aMonth As String) As String
        Static a_strMonth() As String = {"jan", "feb", "mar", "apr", "may", "jun", "jul", "aug", "sep", "oct", "nov", "dec"}
        Dim intIndex As Integer = Array.IndexOf(a_strMonth, LCase(aMonth))
        If intIndex >= 0 Then MonthStrToNum = CStr(intIndex + 1) Else MonthStrToNum = Nothing
    End Function
    ''' <summary>
    ''' Expects text starting with yyyyMMddHHmmss and returns the whole minutes since then as hours
    ''' and two-digit minutes, without wrapping at 24 hours, so 1565 minutes gives 26:05. Text that
    ''' is too short or not numeric raises inside the Try and gives Nothing.
    ''' </summary>
    Public Function ElapsedTime(strDate As String) As String
        Dim intMinutes As Integer
        Dim intHour As Integer
        Try
            Dim dtOrigin As New Date(CInt(Left(strDate, 4)), CInt(Mid(strDate, 5, 2)), CInt(Mid(strDate, 7, 2)), CInt(Mid(strDate, 9, 2)), CInt(Mid(strDate, 11, 2)), CInt(Mid(strDate, 13, 2)))
            intMinutes = CInt(DateDiff(DateInterval.Minute, dtOrigin, Date.Now))
            intHour = intMinutes \ 60
            intMinutes = intMinutes - intHour * 60
            ElapsedTime = intHour.ToString & ":" & Format(intMinutes, "00")
        Catch
            ElapsedTime = Nothing
        End Try
    End Function
    ''' <summary>
    ''' Keys are a node path, a colon and the raw code, the same form CodeLookup builds. Codes with
    ''' no entry, such as memslot.type 23, fall back to CodeLookup's default, while disk.type 0 maps
    ''' to an empty label rather than to the code.
    ''' </summary>
    Public gd_strConvert As New Dictionary(Of String, String) From
        {{"system.make.form:0", "Unknown"},
         {"system.make.form:1", "Desktop"},
         {"system.make.form:2", "Mobile"},
         {"system.make.form:3", "Workstation"},
         {"system.make.form:4", "Server"},
         {"system.make.form:5", "Server"},
         {"system.make.form:6", "Appliance"},
         {"system.make.form:7", "Server"},
         {"system.make.form:8", "Maximum"},
         {"system.memslot.form:0", "Unknown"},
         {"system.memslot.form:1", "Other"},
         {"system.memslot.form:2", "SIP"},
         {"system.memslot.form:3", "DIP"},
         {"system.memslot.form:4", "ZIP"},
         {"system.memslot.form:5", "SOJ"},
         {"system.memslot.form:6", "Proprietary"},
         {"system.memslot.form:7", "SIMM"},
         {"system.memslot.form:8", "DIMM"},
         {"system.memslot.form:9", "TSOP"},
         {"system.memslot.form:10", "PGA"},
         {"system.memslot.form:11", "RIMM"},
         {"system.memslot.form:12", "SODIMM"},
         {"system.memslot.form:13", "SRIMM"},
         {"system.memslot.form:14", "SMD"},
         {"system.memslot.form:15", "SSMP"},
         {"system.memslot.form:16", "QFP"},
         {"system.memslot.form:17", "TQFP"},
         {"system.memslot.form:18", "SOIC"},
         {"system.memslot.form:19", "LCC"},
         {"system.memslot.form:20", "PLCC"},
         {"system.memslot.form:21", "BGA"},
         {"system.memslot.form:22", "FPBGA"},
         {"system.memslot.form:23", "LGA"},
         {"system.memslot.type:0", "Unknown"},
         {"system.memslot.type:1", "Other"},
         {"system.memslot.type:2", "DRAM"},
         {"system.memslot.type:3", "Synchronous DRAM"},
         {"system.memslot.type:4", "Cache DRAM"},
         {"system.memslot.type:5", "EDO"},
         {"system.memslot.type:6", "EDRAM"},
         {"system.memslot.type:7", "VRAM"},
         {"system.memslot.type:8", "SRAM"},
         {"system.memslot.type:9", "RAM"},
         {"system.memslot.type:10", "ROM"},
         {"system.memslot.type:11", "Flash"},
         {"system.memslot.type:12", "EEPROM"},
         {"system.memslot.type:13", "FEPROM"},
         {"system.memslot.type:14", "EPROM"},
         {"system.memslot.type:15", "CDRAM"},
         {"system.memslot.type:16", "3DRAM"},
         {"system.memslot.type:17", "SDRAM"},
         {"system.memslot.type:18", "SGRAM"},
         {"system.memslot.type:19", "RDRAM"},
         {"system.memslot.type:20", "DDR"},
         {"system.memslot.type:21", "DDR2"},
         {"system.memslot.type:22", "DDR2 FB-DIMM"},
         {"system.memslot.type:24", "DDR3"},
         {"system.memslot.type:25", "FBD2"},
         {"system.memslot.type:26", "DDR4"},
         {"system.memory.ecc:0", "Reserved"},
         {"system.memory.ecc:1", "Other"},
         {"system.memory.ecc:2", "Unknown"},
         {"system.memory.ecc:3", "None"},
         {"system.memory.ecc:4", "Parity"},
         {"system.memory.ecc:5", "Single-bit ECC"},
         {"system.memory.ecc:6", "Multi-bit ECC"},
         {"system.memory.ecc:7", "CRC"},
         {"system.disk.type:0", ""},
         {"system.disk.type:3", "HDD"},
         {"system.disk.type:4", "SSD"},
         {"system.disk.type:5", "SCM"},
         {"system.battery.type:1", "Other"},
         {"system.battery.type:2", "Unknown"},
         {"system.battery.type:3", "Lead Acid"},
         {"system.battery.type:4", "Nickel Cadmium"},
         {"system.battery.type:5", "Nickel Metal Hydride"},
         {"system.battery.type:6", "Lithium-ion"},
         {"system.battery.type:7", "Zinc air"},
         {"system.battery.type:8", "Lithium Polymer"},
         {"network.adapter.status:0", "OK"},
         {"network.adapter.status:1", "Config error"},
         {"network.adapter.status:2", "Load error"},
         {"network.adapter.status:3", "Low on resources"},
         {"network.adapter.status:4", "Driver/registry corrupt"},
         {"network.adapter.status:5", "Unmanaged Resource"},
         {"network.adapter.status:6", "Device Conflict"},
         {"network.adapter.status:7", "Cannot filter"},
         {"network.adapter.status:8", "Loader missing"},
         {"network.adapter.status:9", "Reporting error"},
         {"network.adapter.status:10", "Cannot start"},
         {"network.adapter.status:11", "Device failed"},
         {"network.adapter.status:12", "Out of resources"},
         {"network.adapter.status:13", "Cannot verify"},
         {"network.adapter.status:14", "Restart required"},
         {"network.adapter.status:15", "Re-enumeration problem"},
         {"network.adapter.status:16", "Identification problem"},
         {"network.adapter.status:17", "Unknown type"},
         {"network.adapter.status:18", "Reinstall required"},
         {"network.adapter.status:19", "VxD failure"},
         {"network.adapter.status:20", "Registry corrupt?"},
         {"network.adapter.status:21", "Removing device"},
         {"network.adapter.status:22", "Device disabled"},
         {"network.adapter.status:23", "System failure"},
         {"network.adapter.status:24", "Not present"},
         {"network.adapter.status:25", "Setting up"},
         {"network.adapter.status:26", "Setting up"},
         {"network.adapter.status:27", "Invalid log"},
         {"network.adapter.status:28", "Drivers missing"},
         {"network.adapter.status:29", "Resources missing"},
         {"network.adapter.status:30", "IRQ conflict"},
         {"network.adapter.status:31", "Cannot load"},
         {"hardware.device.drivername:usb\ms_comp_mtp", "MTP Device"},
         {"hardware.device.drivername:tcpip\windows_mobile_device", "Windows Mobile device"},
         {"hardware.device.drivername:wpdbusenum\fs", "Microsoft WPD FileSystem Volume Driver"}}
    ''' <summary>
    ''' Drops the first five characters of strNode, appends a colon and the code, and returns the
    ''' matching label, so node xxxx.system.make.form with code 2 gives Mobile. With no match, or
    ''' when objCode is Nothing, it returns strDefault, which itself defaults to the code as text,
    ''' so an unknown code 23 comes back as 23. The dictionary uses its default comparer, so keys
    ''' match case-sensitively.
    ''' </summary>
    Public Function CodeLookup(strNode As String, objCode As Object, Optional strDefault As String = "") As String
        Dim strKey As String
        If strDefault = "" Then strDefault = CStr(objCode)
        If IsNothing(objCode) Then
            CodeLookup = strDefault
        Else
            strKey = Mid(strNode, 6) & ":" & objCode
            If gd_strConvert.ContainsKey(strKey) Then
                CodeLookup = gd_strConvert(strKey)
            Else
                CodeLookup = strDefault
            End If
        End If
    End Function
    ''' <summary>
    ''' Splits on cSeparator and returns the first part when bTest is true and the second otherwise,
    ''' so yes;no gives no for False. Text without the separator has no second part, so the whole
    ''' source is returned.
    ''' </summary>
    Public Function SplitSelect(strSource As String, bTest As Boolean, Optional cSeparator As Char = ";"c) As String
        Dim a_strString() As String = strSource.Split(cSeparator)
        Dim i As Integer
        If bTest Then i = 0 Else i = 1
        If i <= UBound(a_strString) Then
            SplitSelect = a_strString(i)
        Else
            SplitSelect = strSource
        End If
    End Function
    Public Function CompareVersions(strVersion1 As String, strVersion2 As String) As Integer
        ' Compares two versions
        '  Returns -1 if version 1 is smaller, 0 if equal, 1 if larger
        Dim strSegment1() As String = Split(strVersion1, ".")
        Dim strSegment2() As String = Split(strVersion2, ".")
        Dim i As Integer
        Dim intValue1 As Integer
        Dim intValue2 As Integer
        ' Segments are read with Val, so text counts as its leading number or 0, and a segment
        ' missing from version 2 counts as 0: 1.10 against 1.9 gives 1, and 1.2.0 against 1.2
        ' gives 0.
        For i = LBound(strSegment1) To UBound(strSegment1)
            intValue1 = CInt(Val(strSegment1(i)))
            If i <= UBound(strSegment2) Then intValue2 = CInt(Val(strSegment2(i))) Else intValue2 = 0
            If intValue1 < intValue2 Then Return -1
            If intValue1 > intValue2 Then Return 1
        Next
        ' After the loop, i points past the last segment of version 1, and the remaining segments
        ' of version 2 decide: 1.2 against 1.2.1 or 1.2.0.1 gives -1.
        If i <= UBound(strSegment2) Then
            If strSegment2.Skip(i).Any(Function(s) Val(s) > 0) Then CompareVersions = -1 Else CompareVersions = 0
        Else
            CompareVersions = 0
        End If
    End Function
    ''' <summary>
    ''' Returns varNothing only when varAny is Nothing; an empty string or a zero passes through
    ''' unchanged.
    ''' </summary>
    Public Function Nz(varAny As Object, varNothing As Object) As Object

        If IsNothing(varAny) Then Nz = varNothing Else Nz = varAny

    End Function
    ''' <summary>
    ''' Returns the text before the first match, or before the last one with bReverse, and an empty
    ''' string when nothing matches. intLength keeps only that many characters just before the
    ''' match, capped at all of them: abcdef cut at e with length 2 gives cd, and
    ''' c:\windows\system32 cut at the last backslash gives c:\windows.
    ''' </summary>
    Public Function strBefore(strString1 As String, strString2 As String, Optional bReverse As Boolean = False, Optional intLength As Integer = -1) As String
        Dim intStart As Integer
        If bReverse Then
            intStart = InStrRev(strString1, strString2)
        Else
            intStart = InStr(strString1, strString2)
        End If
        If intStart = 0 Then
            strBefore = ""
        Else
            If (intLength = -1) Or (intLength >= intStart) Then intLength = intStart - 1
            strBefore = Mid(strString1, intStart - intLength, intLength)
        End If
    End Function
    ''' <summary>
    ''' Returns the text after the first match, or after the last one with bReverse, limited to
    ''' intLength characters when given. Unlike strBefore it returns the whole input when nothing
    ''' matches, so a;b;c cut at the last semicolon gives c, and abc gives abc.
    ''' </summary>
    Public Function strAfter(strString1 As String, strString2 As String, Optional bReverse As Boolean = False, Optional intLength As Integer = -1) As String
        Dim intStart As Integer
        If bReverse Then
            intStart = InStrRev(strString1, strString2)
        Else
            intStart = InStr(strString1, strString2)
        End If
        If intStart = 0 Then
            strAfter = strString1
        Else
            If intLength = -1 Then
                strAfter = Mid(strString1, intStart + Len(strString2))
            Else
                strAfter = Mid(strString1, intStart + Len(strString2), intLength)
            End If
        End If
    End Function
    Public Sub strSwap(ByRef strString1 As String, ByRef strString2 As String)
        Dim strTemp As String
        strTemp = strString1
        strString1 = strString2
        strString2 = strTemp
    End Sub
    Public Function strParam(strValue As String)
        ' Parameters that are suffixed by ;(unit) are modified as:
        '  - the unit is removed,
        '  - any substitution is made.
        ' Then is the value is kept unchanged.
        ' Any surrounding parenthesis is removed.
        If IsNothing(strValue) Then Return Nothing
        ' Line breaks are removed first, since the dots in the pattern do not match a newline and
        ' would otherwise stop at it.
        strValue = Replace(strValue, vbCrLf, "")
        ' The pattern needs a %n placeholder somewhere before a ;(…) suffix. The suffix values are
        ' split on commas with an empty entry in front, so index i holds the value for %i: Size %1
        ' %2;(4,GB) becomes Size 4 GB, and any %0 is removed.
        Dim match As System.Text.RegularExpressions.Match = System.Text.RegularExpressions.Regex.Match(strValue, "%\d+.*;\((.*)\)")
        If match.Success Then
            Dim a_strValue() As String = Split("," & match.Groups(1).Value, ",")
            strValue = strBefore(strValue, ";(").TrimEnd()
            ' From the last value down, so %1 is not replaced inside %10
            For i As Integer = UBound(a_strValue) To 0 Step -1
                strValue = strValue.Replace("%" & CStr(i), a_strValue(i))
            Next
        End If
        Return strValue
    End Function
    ''' <summary>
    ''' Returns the folder recorded under strVar, lowercase and without a trailing backslash, after
    ''' building g_nvcEnv on the first call. Only existing folders are recorded, and a key keeps the
    ''' folders its alternatives name joined by commas; without bAll just the first is returned.
    ''' SystemDrive is answered from a Static value set while Recycler is resolved, e.g. c:, not
    ''' from the collection. Calling with no name only forces the build.
    ''' </summary>
    Public Function EnvVar(Optional strVar As String = Nothing, Optional bAll As Boolean = False) As String
        ' Builds a collection of folders for each defined key on first use.
        Static strSystemDrive As String = Nothing
        Dim strValue As String
        On Error GoTo ErrorHandler
        ' The build runs only while the collection is empty, so calls made during it, such as
        ' EnvVar("UserProfile"), read the entries already added by earlier items in ga_strEnv.
        If g_nvcEnv.Count = 0 Then
            Dim strKey As String
            Dim strPath As String
            For Each strList As String In ga_strEnv
                strKey = Nothing
                For Each strSubstitute As String In strList.Split("/"c)
                    If IsNothing(strKey) Then strKey = strSubstitute
                    strPath = Nothing
                    Select Case strSubstitute
                        Case "Recycler"
                            ' The drive is kept lowercase without a backslash, e.g. c:; when the
                            ' variable is empty it is cut from SystemRoot, and c:\ is the last
                            ' resort.
                            strSystemDrive = LCase(Environ("SystemDrive"))
                            If Len(strSystemDrive) = 0 Then
                                strSystemDrive = EnvVar("SystemRoot")
                                If IsNothing(strSystemDrive) Then
                                    strSystemDrive = "c:\"
                                Else
                                    strSystemDrive = strBefore(strSystemDrive, "\")
                                End If
                            End If
                            ' The first of these recycle-bin folder names that exists on the
                            ' system drive is used.
                            For Each strDirectory In {"$recycle.bin", "recycler", "recycled"}
                                If My.Computer.FileSystem.GetDirectoryInfo(strSystemDrive & "\" & strDirectory).Exists Then
                                    strPath = strSystemDrive & "\" & strDirectory
                                    Exit For
                                End If
                            Next
                        Case "Startup"
                            strPath = System.Environment.GetFolderPath(Environment.SpecialFolder.Startup)
                        Case "CommonStartup"
                            strPath = srcRegistry.ReadKey("SOFTWARE\Microsoft\Windows\CurrentVersion\Explorer\User Shell Folders", "Common Startup", Nothing)
                        Case "UserProfile\.."
                            strPath = strBefore(EnvVar("UserProfile"), "\", True)
                        Case Else
                            strPath = Environ(strSubstitute)
                    End Select
                    If Len(strPath) > 0 Then
                        If My.Computer.FileSystem.GetDirectoryInfo(strPath).Exists Then
                            If strPath.EndsWith("\") Then strPath = Mid(strPath, 1, Len(strPath) - 1)
                            ' Add on an existing key appends with a comma, so ProgramFiles can end
                            ' up holding two folders, while a folder equal to the stored value,
                            ' ignoring case, is not added again.
                            If String.Compare(g_nvcEnv.Item(strKey), strPath, True) <> 0 Then g_nvcEnv.Add(strKey, LCase(strPath))
                        End If
                    End If
                Next
            Next
        End If
        If IsNothing(strVar) Then
            Return Nothing
        ElseIf strVar = "SystemDrive" Then
            Return strSystemDrive
        Else
            strValue = g_nvcEnv.Item(strVar)
            If Not bAll And strValue.Contains(",") Then strValue = strValue.Split(","c)(0)
            Return strValue
        End If
' Any runtime error in this function is reported and execution resumes at the next statement, so
' one failing step does not end the build.
ErrorHandler:
        HandleError("EnvVar failed: " & Err.Description)
        Resume Next
    End Function
    ''' <summary>
    ''' Builds the message from an optional localized prefix, the text and, when an exception is
    ''' given, its message, stack trace and source. A box appears only when debugging or when a
    ''' caption code is given, and never in hidden mode; pressing Cancel makes the error fatal. A
    ''' fatal error is logged, closes the main form unless hidden, and ends the process with exit
    ''' code 1.
    ''' </summary>
    Public Sub HandleError(strText As String, Optional ex As Exception = Nothing, Optional strCode As String = "", Optional strCaptionCode As String = "", Optional bFatal As Boolean = False)
        Dim strMessageText As String = strText
        Dim strCaption As String = ""
        If strCode <> "" Then strMessageText = Localization.Gettext(strCode) & strMessageText
        If Not IsNothing(ex) Then strMessageText &= " (" & ex.Message & ";" & ex.StackTrace & ";" & ex.Source & ")"
        If strCaptionCode <> "" Then strCaption = Localization.Gettext(strCaptionCode)
        If (g_bDebug Or strCaption <> "") And Not g_bHidden Then
            If MsgBox(strMessageText, MsgBoxStyle.OkCancel, strCaption) = MsgBoxResult.Cancel Then bFatal = True
        End If
        If bFatal Then
            LogResult(strMessageText)
            If Not g_bHidden Then Main.Close()
            System.Environment.Exit(1)
            End
        End If
    End Sub
    Public Sub LogResult(strText As String)
        If g_strOutput <> "" Then
            ' WriteAllText replaces the file each time, so the output file holds only the most
            ' recently logged text.
            System.IO.File.WriteAllText(g_strOutput, strText & vbNewLine)
        Else
            Console.WriteLine(strText)
        End If
    End Sub
    Public Sub OpenBrowser(strURL As String)
        System.Diagnostics.Process.Start(strURL)
    End Sub
    ''' <summary>
    ''' Reports whether the native processor is 64-bit; GetNativeSystemInfo gives the real
    ''' architecture even to a 32-bit process.
    ''' </summary>
    Friend Class Win64
        Const PROCESSOR_ARCHITECTURE_IA64 As Integer = 6
        Const PROCESSOR_ARCHITECTURE_AMD64 As Integer = 9
        ''' <summary>
        ''' Sequential layout matches the native structure, and the IntPtr fields follow the
        ''' process's pointer size, so the structure fits in 32-bit and 64-bit processes alike.
        ''' </summary>
        <StructLayout(LayoutKind.Sequential)> _
        Structure SYSTEM_INFO
            Public wProcessorArchitecture As Short
            Public wReserved As Short
            Public dwPageSize As Integer
            Public lpMinimumApplicationAddress As IntPtr
            Public lpMaximumApplicationAddress As IntPtr
            Public dwActiveProcessorMask As IntPtr
            Public dwNumberOfProcessors As Integer
            Public dwProcessorType As Integer
            Public dwAllocationGranularity As Integer
            Public wProcessorLevel As Short
            Public wProcessorRevision As Short
        End Structure

        <DllImport("kernel32.dll")> _
        Public Shared Sub GetNativeSystemInfo(ByRef lpSystemInfo As SYSTEM_INFO)
        End Sub
        Public Shared Function IsPlatformX64() As Boolean
            ' returns true for both items
            ' os64bit and cpu64bit
            ' http://msdn.microsoft.com/en-us/library/ms724429(VS.85).aspx
            ' http://msdn.microsoft.com/en-us/library/ms724381(VS.85).aspx
            ' http://www.developerfusion.co.uk/show/4801/5/
            ' http://pinvoke.net/default.aspx/kernel32.GetSystemInfo

            ' Are we 64-bit Windows XP or higher?
            If System.Environment.OSVersion.Version.Major > 5 _
                Or System.Environment.OSVersion.Version.Major = 5 And System.Environment.OSVersion.Version.Minor >= OS_MINOR_XP Then

                ' VB evaluates And before Or, so the test above reads major above 5, or major 5
                ' with minor at least 1; below that, GetNativeSystemInfo is never called and False
                ' is returned.
                Dim info As New SYSTEM_INFO
                GetNativeSystemInfo(info)
                Select Case info.wProcessorArchitecture
                    ' Itanium and x64 both count as 64-bit; any other architecture value,
                    ' including 32-bit x86, gives False.
                    Case PROCESSOR_ARCHITECTURE_IA64, PROCESSOR_ARCHITECTURE_AMD64
                        Return True
                    Case Else
                        Return False
                End Select
            End If

            ' Nope
            Return False
        End Function
    End Class
#End Region
End Module
