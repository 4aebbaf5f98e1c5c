Imports System.IO
Public Class Localization
    Const XLATE_EXT As String = ".txt"
    Private Shared g_nvcXlate As New Collections.Specialized.NameValueCollection

    Public Shared Sub SetLang(strLang As String)
        Dim aSplit() As String
        Dim asm As Reflection.Assembly = Reflection.Assembly.GetExecutingAssembly()
        Dim rdr As StreamReader

        g_nvcXlate.Clear()
        If strLang = "" Then
            strLang = g_ciCurrentUI.TwoLetterISOLanguageName
        End If
retry:
        Dim stmXlate As Stream = asm.GetManifestResourceStream(Application.ProductName & "." & strLang & XLATE_EXT)
        If stmXlate Is Nothing Then
            If strLang = "en" Then
                HandleError("Failed to load English translations")
            Else
                strLang = "en"
                GoTo retry
            End If
        End If
        rdr = New StreamReader(stmXlate)
        While rdr.Peek > -1
            ' Format is "TAG=Result"
            aSplit = Split(rdr.ReadLine, "=", 2)
            ' A limit of 2 keeps any "=" inside the text. A repeated tag is appended, and Get then
            ' returns the values joined by commas. A line without "=" holds no translation.
            If UBound(aSplit) = 1 Then g_nvcXlate.Add(aSplit(0), aSplit(1))
        End While
        rdr.Close()

        ' Saves the language actually loaded, so "en" is saved after a fallback.
        My.Settings.CodeLanguage = strLang
    End Sub

    Public Shared Function Supported(Optional strLang As String = "") As String
        Dim asm As Reflection.Assembly = Reflection.Assembly.GetExecutingAssembly()
        Dim aStr() As String
        Dim s As String

        If strLang = "" Then
            aStr = asm.GetManifestResourceNames
            s = ""
            For i = 0 To UBound(aStr)
                If aStr(i).EndsWith(XLATE_EXT) Then
                    ' Mid is 1-based, so this takes the two letters just before ".txt". For
                    ' example, "RalreVia.de.txt" has length 17, giving start 12 and the result
                    ' "de".
                    s = s & "/" & Mid(aStr(i), aStr(i).Length - XLATE_EXT.Length - 1, 2)
                End If
            Next
            ' Drops the leading "/".
            Return Mid(s, 2)
        End If

        If asm.GetManifestResourceStream(Application.ProductName & "." & strLang & XLATE_EXT) Is Nothing Then
            Return ""
        End If

        Return strLang.ToLower
    End Function

    Public Shared Function Gettext(strTag As String) As String
        Dim s As String

        If g_nvcXlate.Count = 0 Then
            SetLang(My.Settings.CodeLanguage)
        End If
        ' Tags containing ":" are looked up with "_" instead.
        s = g_nvcXlate.Get(Replace(strTag, ":", "_"))
        If IsNothing(s) Then
            HandleError("Failed to get translation: " & strTag)
            ' The tag itself is shown when a translation is missing.
            Return strTag
        Else
            Return s
        End If
    End Function
End Class
