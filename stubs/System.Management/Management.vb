' Stand-in for WMI's System.Management where there is no WMI (Mono's throws NotImplementedException).
' It answers the WQL that RalreVia sends from a repository file of instances, named by the
' environment variable WMI_REPOSITORY:
'   <repository><namespace name="root\CIMV2"><Win32_Service ProcessId="4" .../></namespace></repository>
' An instance's XML attributes are its properties; child elements of one name form an array
' (type="uint8" makes them bytes); <class name="X"/> declares a class with no instances. An association instance holds references such as
' Win32_DiskPartition.DeviceID="Disk #0, Partition 1". An unknown namespace, class or property
' throws ManagementException, as WMI does.
Imports System.Text.RegularExpressions
Imports System.Xml

Namespace System.Management
    Public Class ManagementException
        Inherits Exception

        Public Sub New(strMessage As String)
            MyBase.New(strMessage)
        End Sub
    End Class

    Public Class ManagementObject
        Private ReadOnly xeInstance As XmlElement

        Friend Sub New(xeInstance As XmlElement)
            Me.xeInstance = xeInstance
        End Sub

        Default Public ReadOnly Property Item(strName As String) As Object
            Get
                Return GetPropertyValue(strName)
            End Get
        End Property

        ''' <summary>
        ''' Attribute values come back as strings, where WMI gives typed values such as UInt32. A
        ''' property left out throws Not found here, where WMI gives Nothing for a class property
        ''' that is null.
        ''' </summary>
        Public Function GetPropertyValue(strName As String) As Object
            Dim xnlItems As XmlNodeList = xeInstance.SelectNodes("*[translate(name(), 'ABCDEFGHIJKLMNOPQRSTUVWXYZ', 'abcdefghijklmnopqrstuvwxyz')='" & strName.ToLower & "']")

            For Each xaProperty As XmlAttribute In xeInstance.Attributes
                If String.Equals(xaProperty.Name, strName, StringComparison.OrdinalIgnoreCase) Then Return xaProperty.Value
            Next
            If xnlItems.Count = 0 Then Throw New ManagementException("Not found")
            If CType(xnlItems(0), XmlElement).GetAttribute("type") = "uint8" Then
                Return (From xeItem As XmlElement In xnlItems Select CByte(xeItem.InnerText)).ToArray
            End If
            Return (From xeItem As XmlElement In xnlItems Select xeItem.InnerText).ToArray
        End Function

        Friend ReadOnly Property ClassName As String
            Get
                Return xeInstance.Name
            End Get
        End Property
    End Class

    Public Class ManagementObjectSearcher
        ''' <summary>
        ''' This is a String here, whereas the library's Query property is an ObjectQuery.
        ''' </summary>
        Public ReadOnly Property Query As String
        Private ReadOnly strScope As String

        Public Sub New(strScope As String, strQuery As String)
            Me.strScope = strScope
            Query = strQuery
        End Sub

        ''' <summary>
        ''' Returns a List, whereas the library's Get returns a ManagementObjectCollection.
        ''' </summary>
        Public Function [Get]() As List(Of ManagementObject)
            Dim xdRepository As New XmlDocument
            Dim xeNamespace As XmlElement = Nothing
            Dim match As Match

            xdRepository.Load(Environment.GetEnvironmentVariable("WMI_REPOSITORY"))
            For Each xeItem As XmlElement In xdRepository.DocumentElement.SelectNodes("namespace")
                If String.Equals(xeItem.GetAttribute("name"), strScope, StringComparison.OrdinalIgnoreCase) Then xeNamespace = xeItem
            Next
            If xeNamespace Is Nothing Then Throw New ManagementException("Invalid namespace")

            match = Regex.Match(Query, "^\s*ASSOCIATORS\s+OF\s+\{(.+)\}\s+WHERE\s+ResultClass\s*=\s*(\w+)\s*$", RegexOptions.IgnoreCase)
            If match.Success Then Return Associators(xeNamespace, match.Groups(1).Value, match.Groups(2).Value)
            ' Only a single comparison with =, != or <> is accepted here; WQL's AND, OR and LIKE,
            ' which WMI runs, throw Invalid query instead.
            match = Regex.Match(Query, "^\s*SELECT\s+.+?\s+FROM\s+(\w+)(?:\s+WHERE\s+(\w+)\s*(!=|<>|=)\s*('(?:[^'\\]|\\.)*'|\S+))?\s*$", RegexOptions.IgnoreCase)
            If Not match.Success Then Throw New ManagementException("Invalid query")
            Return (From moItem In Instances(xeNamespace, match.Groups(1).Value)
                    Where Not match.Groups(2).Success OrElse
                        Compare(moItem(match.Groups(2).Value), Literal(match.Groups(4).Value)) = (match.Groups(3).Value = "=")).ToList
        End Function

        Private Shared Function Instances(xeNamespace As XmlElement, strClass As String) As List(Of ManagementObject)
            Dim lstInstances As New List(Of ManagementObject)
            Dim bKnown As Boolean = False

            For Each xeItem As XmlElement In xeNamespace.ChildNodes.OfType(Of XmlElement)()
                If String.Equals(xeItem.Name, strClass, StringComparison.OrdinalIgnoreCase) Then lstInstances.Add(New ManagementObject(xeItem))
                If xeItem.Name = "class" And String.Equals(xeItem.GetAttribute("name"), strClass, StringComparison.OrdinalIgnoreCase) Then bKnown = True
            Next
            If lstInstances.Count = 0 And Not bKnown Then Throw New ManagementException("Invalid class")
            Return lstInstances
        End Function

        ' The instances of strResultClass that an association instance links to the object strPath
        Private Shared Function Associators(xeNamespace As XmlElement, strPath As String, strResultClass As String) As List(Of ManagementObject)
            Dim lstResult As New List(Of ManagementObject)
            Dim astrSource() As String = ParsePath(strPath)
            Dim astrTarget() As String

            For Each xeItem As XmlElement In xeNamespace.ChildNodes.OfType(Of XmlElement)()
                Dim astrReferences = (From xaItem As XmlAttribute In xeItem.Attributes Select ParsePath(xaItem.Value)).Where(Function(a) a IsNot Nothing).ToList
                If Not astrReferences.Any(Function(a) a.SequenceEqual(astrSource, StringComparer.OrdinalIgnoreCase)) Then Continue For
                For Each astrTarget In astrReferences
                    If String.Equals(astrTarget(0), strResultClass, StringComparison.OrdinalIgnoreCase) Then
                        lstResult.AddRange(From moItem In Instances(xeNamespace, strResultClass) Where Compare(moItem(astrTarget(1)), astrTarget(2)) Select moItem)
                    End If
                Next
            Next
            Return lstResult
        End Function

        ' Class.Key='value' or Class.Key="value" as {class, key, value}
        Private Shared Function ParsePath(strPath As String) As String()
            Dim match As Match = Regex.Match(strPath, "^(\w+)\.(\w+)=(?:'(.*)'|""(.*)"")$")

            If Not match.Success Then Return Nothing
            Return {match.Groups(1).Value, match.Groups(2).Value, Literal("'" & match.Groups(3).Value & match.Groups(4).Value & "'")}
        End Function

        ' A WQL literal: a quoted string with its \\ and \' escapes undone, or a number as written
        Private Shared Function Literal(strValue As String) As String
            If strValue.StartsWith("'") Then Return Regex.Replace(strValue.Substring(1, strValue.Length - 2), "\\(.)", "$1")
            Return strValue
        End Function

        Private Shared Function Compare(objValue As Object, strValue As String) As Boolean
            Dim dblLeft, dblRight As Double

            If Double.TryParse(CStr(objValue), dblLeft) And Double.TryParse(strValue, dblRight) Then Return dblLeft = dblRight
            Return String.Equals(CStr(objValue), strValue, StringComparison.OrdinalIgnoreCase)
        End Function
    End Class
End Namespace
