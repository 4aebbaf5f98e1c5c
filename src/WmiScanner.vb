' Runs WMI queries to fill XML nodes, gathers service and startup entries into a shared
' collection, and reads disk type, partition and SMART data. ScanSection runs a chain of queries
' in which each later part is built from a row of the part before it, then passes every row to
' GetAttributes. GetObject reads a property from either one row or the row array. GetStartup
' merges service rows into existing collection entries by process id and then adds startup
' commands. Errors are logged through HandleError, and scanning continues with the next row.
Option Compare Text

Imports System.Management
Imports System.Text.RegularExpressions


Public Class WmiScanner

    ''' <summary>
    ''' Byte value that GetDriveTemp looks for in each SMART VendorSpecific array.
    ''' </summary>
    Private Const TEMPERATURE_ATTRIBUTE As Byte = &HC2

    ' Interpret an item in an XML node based on data returned from WMI
    ' Returns: Boolean (success)
    Public Shared Function ScanSection(ByRef strXML As String, strNodePath As String, strBase As String) As Boolean

        ' Six slots, indices 0 to 5: slot 0 holds the base row and slot i holds the last row of
        ' part i. A seventh part would index past the end, and the active error handler would
        ' catch it.
        Dim moQueries(5) As ManagementObject

        ' Bail out if there is no WMI string
        If strBase Is Nothing Then Return False

        Dim strValue As String
        Dim strQuery As String

        ' Every part has the form namespace:query and runs under root\namespace. For example,
        ' "CIMV2:Win32_DiskPartition WHERE DiskIndex={Index}" is run against root\CIMV2.
        Dim astrPart() As String = Split(strBase, ";")
        Dim astrQuery() As String = Split(astrPart(0), ":")

        ' A colon inside the query text gives more than two pieces, so the whole section is
        ' rejected.
        If astrQuery.Length <> 2 Then Return False
        On Error GoTo Err_WMI

        Dim oSearcher As New ManagementObjectSearcher("root\" & astrQuery(0), "SELECT * FROM " & astrQuery(1))

        For Each objQuery As ManagementObject In oSearcher.Get
            On Error GoTo Err_Field
            moQueries(0) = objQuery
            For i = 1 To UBound(astrPart)
                ' Find the value placeholder between curly brackets
                Dim match As Match = Regex.Match(astrPart(i), "\{(.*)\}")
                If match.Success Then
                    astrQuery = Split(astrPart(i), ":")
                    If astrQuery.Length <> 2 Then Return False
                    On Error GoTo Err_Subfld
                    ' Each placeholder is read from the previous part's result. If that part
                    ' returned no rows, GetObject returns Nothing and the next query is built with
                    ' an empty value. The slot is cleared first, so no row of an earlier base row
                    ' stays in it.
                    moQueries(i) = Nothing
                    ' moQueries(i - 1) is passed as a single object, not as the array. The
                    ' placeholder is therefore a plain property name such as Index, read from the
                    ' previous part's row.
                    strValue = GetObject(moQueries(i - 1), match.Groups(1).Value)
                    ' Backslashes and quotes are escaped for a WQL string literal. For example,
                    ' with "Win32_X WHERE Path='{Name}'" and Name C:\a, the query becomes SELECT *
                    ' FROM Win32_X WHERE Path='C:\\a'.
                    strQuery = "SELECT * FROM " & Replace(astrQuery(1), "{" & match.Groups(1).Value & "}", Replace(Replace(strValue, "\", "\\"), "'", "\'"))
                    Dim oSearchItem As New ManagementObjectSearcher("root\" & astrQuery(0), strQuery)
                    ' When several rows match, each one overwrites the slot, so only the last row
                    ' stays.
                    For Each oQuery As ManagementObject In oSearchItem.Get
                        moQueries(i) = oQuery
                    Next
                    GoTo Continue_For1
Err_Subfld:
                    ' Resuming at Continue_For1 clears the error and moves on to the next part.
                    ' Slot i stays Nothing.
                    HandleError("WMI item error (SELECT * FROM " & astrQuery(1) & "): " & Err.Description, Nothing, "", "", False)
                    Resume Continue_For1
                End If
Continue_For1:
            Next

            ' The whole row array is passed, with SOURCE_WMI as the source, once for each base
            ' row.
            GetAttributes(strXML, strNodePath, SOURCE_WMI, moQueries, New String() {})
            GoTo Continue_For
Err_Field:
            HandleError("WMI item error (SELECT * FROM " & astrQuery(1) & "): " & Err.Description, Nothing, "", "", False)
            Resume Continue_For
Continue_For:
        Next

        ' True means the base query ran, even if some rows logged errors.
        Return True

Err_WMI:
        ' Resume clears the pending error before the function returns False.
        HandleError("WMI query error (SELECT * FROM " & astrQuery(1) & "): " & Err.Description, Nothing, "", "", False)
        Resume Continue_Return
Continue_Return:
        Return False

    End Function

    ' Retrieve service and startup item attributes from WMI
    Public Shared Sub GetStartup(ByRef cStartup As Collection)

        Dim strKey As String
        Dim strCommand As String
        Dim strLocation As String
        Dim strUser As String
        Dim strPath As String
        Dim tStartup As sStartup

        On Error GoTo err_Query1
        Dim oSearcher As New ManagementObjectSearcher("root\CIMV2", "SELECT ProcessId, DisplayName, PathName, StartMode, StartName, Description FROM Win32_Service WHERE ProcessId != 0")
        For Each o As ManagementObject In oSearcher.Get
            On Error GoTo err_Field1

            ' Services are keyed by process ID as text. Services with ID 0 are already excluded by
            ' the query, so they never reach this point.
            strKey = GetObject(o, "ProcessId")
            If cStartup.Contains(strKey) Then
                tStartup = cStartup.Item(strKey)
                cStartup.Remove(strKey)

                ' Compare string values if in debug mode
                If g_bDebug Then
                    If tStartup.Command <> GetObject(o, "PathName") Then
                        HandleError(tStartup.Command & " <> " & GetObject(o, "PathName"), Nothing, "", "", False)
                    End If
                    If tStartup.User <> strAfter(GetObject(o, "StartName"), "\", True, -1) Then
                        HandleError(tStartup.User & " <> " & strAfter(GetObject(o, "StartName"), "\", True, -1), Nothing, "", "", False)
                    End If
                End If
                ' WMI "Auto" = "Automatic", but can mean "Automatic delayed" (boot services), so don't compare if WMI returns Auto
                If tStartup.StartMode <> "auto" And tStartup.StartMode <> strAfter(GetObject(o, "StartMode"), "\", True, -1) Then
                    tStartup.StartMode = strAfter(GetObject(o, "StartMode"), "\", True, -1)
                End If
                ' Semicolons inside the text become periods so that ";" only separates appended
                ' descriptions. For example, "A: x" plus "B: y;z" gives "A: x;B: y.z".
                tStartup.Service &= ";" & Replace(GetObject(o, "DisplayName") & ": " & GetObject(o, "Description"), ";", ".")
            Else
                tStartup.StartName = Nothing
                tStartup.Command = GetObject(o, "PathName")
                tStartup.ObjectId = Nothing
                tStartup.StartMode = strAfter(GetObject(o, "StartMode"), "\", True, -1)
                tStartup.User = strAfter(GetObject(o, "StartName"), "\", True, -1)
                tStartup.Service = GetObject(o, "DisplayName") & ": " & GetObject(o, "Description")
            End If
            cStartup.Add(tStartup, strKey)

            GoTo Continue_For1
err_Field1:
            HandleError("WMI service item error (" & strKey & "): " & Err.Description, Nothing, "", "", False)
            Resume Continue_For1
Continue_For1:
            ' The progress bar advances once for every row, including skipped and failed rows.
            Main.UpdateProgressBar(-1)
        Next
        GoTo Continue_Query1
err_Query1:
        HandleError("WMI service query error (" & oSearcher.Query.ToString & "): " & Err.Description, Nothing, "", "", False)
        Resume Continue_Query1
Continue_Query1:

        ' The startup query runs even when the service query failed.
        On Error GoTo err_Query2
        oSearcher = New ManagementObjectSearcher("root\CIMV2", "SELECT Name, Command, Location, User FROM Win32_StartupCommand")
        For Each o As ManagementObject In oSearcher.Get
            On Error GoTo err_Field2

            strUser = GetObject(o, "Name")
            strCommand = GetObject(o, "Command")
            strLocation = GetObject(o, "Location")

            If srcRegistry.StartupDisabled(strUser, strLocation, "") Then GoTo Continue_For2
            strPath = GetStartupPath(strLocation, strCommand)
            ' GetStartupPath returns "" when the command already has a path and Nothing when no
            ' folder or file is found. This line keeps only non-empty commands that have a
            ' resolved path.
            If Not (Len(strCommand) > 0 And Not IsNothing(strPath)) Then GoTo Continue_For2
            strKey = NormalizeKey(strPath & strCommand)
            ' Startup keys are normalized path text, so when two keys match, the first entry is
            ' kept.
            If cStartup.Contains(strKey) Then GoTo Continue_For2
            tStartup.Command = strCommand
            tStartup.ObjectId = GetFileObject(strPath & strCommand, Nothing, False)
            ' For startup commands, StartMode holds the transformed location text, not a service
            ' start mode.
            tStartup.StartMode = strAfter(strLocation, "\", True, -1)
            tStartup.StartName = strUser
            tStartup.User = strAfter(GetObject(o, "User"), "\", True, -1)
            tStartup.Service = Nothing
            cStartup.Add(tStartup, strKey)

            GoTo Continue_For2
err_Field2:
            HandleError("WMI startup item error (" & strKey & "): " & Err.Description, Nothing, "", "", False)
            Resume Continue_For2
Continue_For2:
            Main.UpdateProgressBar(-1)
        Next
Continue_Query2:
        ' Exit Sub keeps normal flow from falling into the error handler below.
        Exit Sub
err_Query2:
        HandleError("WMI startup query error (" & oSearcher.Query.ToString & "): " & Err.Description, Nothing, "", "", False)
        Resume Continue_Query2
    End Sub

    ' Get the startup folder of a startup item
    ' Returns: String (startup folder path, empty if the command holds a path, nothing if not found or on error)
    Private Shared Function GetStartupPath(ByVal strLocation As String, ByVal strKey As String) As String

        On Error GoTo Err_Startups

        ' A backslash means the command already holds its own path, so no file check is done.
        If strKey.Contains("\") Then
            GetStartupPath = ""
            Exit Function
        End If

        ' An empty name or desktop.ini leaves the result unset, so the caller gets Nothing.
        If Not (Len(strKey) > 0 And String.Compare(strKey, "desktop.ini", True) <> 0) Then Exit Function

        ' A location other than these two leaves the path Nothing before the existence check.
        If String.Compare(strLocation, "startup", True) = 0 Then
            GetStartupPath = EnvVar("Startup", False) & "\"
        ElseIf String.Compare(strLocation, "common startup", True) = 0 Then
            GetStartupPath = EnvVar("CommonStartup", False) & "\"
        End If

        ' Confirm executable
        If My.Computer.FileSystem.GetFileInfo(GetStartupPath & "\" & strKey).Exists Then Exit Function
        ' A missing file gives Nothing, which makes GetStartup skip the entry.
        GetStartupPath = Nothing
        Exit Function

Err_Startups:
        ' After an error the function returns whatever value was assigned before the error, or
        ' Nothing if none was.
        HandleError("GetStartupPath failed: " & Err.Description, Nothing, "", "", False)

    End Function

    ' Get the object for the WMI query
    ' Returns: Object (split value - may or may not be WMI object)
    Public Shared Function GetObject(ByRef moQueries As Object, ByVal strKey As String) As Object

        Dim astrPrevious() As String
        Dim moQuery As ManagementObject

        ' Determine if multi-query path is specified or only a single object is passed
        If IsArray(moQueries) Then
            astrPrevious = Split(strKey, ".")
            If astrPrevious.Length > 1 Then
                ' 1-based array (1 indicates first index)
                moQuery = moQueries(astrPrevious(0) - 1)
                strKey = astrPrevious(1)
            Else
                moQuery = moQueries(0)
            End If
        Else
            moQuery = moQueries
        End If

        ' An empty slot gives Nothing without logging anything.
        If moQuery Is Nothing Then Return Nothing

        Try
            ' An unknown property name throws inside the Try block, so the error is logged and
            ' Nothing is returned.
            Return moQuery(strKey)
        Catch ex As Exception
            HandleError("Error retrieving WMI object (" & strKey & "): " & Err.Description, Nothing, "", "", False)
            Return Nothing
        End Try

    End Function

    ' Find the disk media type
    ' Returns: String (Unknown, HDD, SSD, SCM, Removable storage)
    Public Shared Function GetDiskType(i As Integer) As String

        Try
            ' Returns the MediaType of the first matching disk as returned by WMI, or Nothing if
            ' no disk matches. Only ManagementException is caught.
            Dim oSearcher As New ManagementObjectSearcher("root\Microsoft\Windows\Storage", "SELECT * FROM MSFT_PhysicalDisk WHERE DeviceId='" & i.ToString & "'")
            For Each oQuery In oSearcher.Get
                Return oQuery.GetPropertyValue("MediaType")
            Next
        Catch ex As ManagementException
            HandleError("Error getting disk media type: " & ex.Message, Nothing, "", "", False)
        End Try

        Return Nothing

    End Function

    ' Find the disk partition connected to a volume
    ' Returns: String (partition property)
    Public Shared Function GetDiskInfo(strVolume As String, strKey As String) As String

        Try
            ' Backslashes are removed so that "C:\" matches the DeviceID "C:". The property comes
            ' from the first associated partition.
            Dim oSearcher As New ManagementObjectSearcher("root\CIMV2", "ASSOCIATORS OF {Win32_LogicalDisk.DeviceID='" & Replace(strVolume, "\", "") & "'} WHERE ResultClass=Win32_DiskPartition")
            For Each oQuery In oSearcher.Get
                Return oQuery.GetPropertyValue(strKey)
            Next
        Catch ex As ManagementException
            HandleError("Error getting disk info: " & ex.Message, Nothing, "", "", False)
        End Try

        Return Nothing

    End Function

    ' Find the disk device that has a temperature attribute
    ' Returns: Boolean (success)
    Public Shared Function GetDriveTemp() As Boolean

        Try
            Dim oSearcher As New ManagementObjectSearcher("root\WMI", "SELECT * FROM MSStorageDriver_ATAPISmartData")
            ' The IndexOf result is not kept. The function returns True on every path, including
            ' after a logged error.
            For Each oQuery As ManagementObject In oSearcher.Get
                ' Search array for attribute
                Array.IndexOf(DirectCast(oQuery.GetPropertyValue("VendorSpecific"), Byte()), TEMPERATURE_ATTRIBUTE)
            Next
        Catch ex As ManagementException
            HandleError("Error getting drive temperature: " & ex.Message, Nothing, "", "", False)
        End Try

        Return True

    End Function

End Class
