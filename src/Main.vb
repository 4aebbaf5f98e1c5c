Imports System.IO

''' <summary>
''' The window: the scan's progress, the disclaimer with the Send button, the scan's XML and the
''' results. A hidden run does the same with no window.
''' </summary>
Public Class Main
    Inherits Form
    ''' <summary>
    ''' One column of four rows, each added below at its ROW_ constant, with the XML box in the row
    ''' that stretches.
    ''' </summary>
    Private tlpMain As New TableLayoutPanel
    Private lblStatus As New Label
    Private pbScan As New ProgressBar
    Private lblDisclaimer As New Label
    Private llLegal As New LinkLabel
    Private WithEvents btnSend As New Button
    Private txtXML As New TextBox
    Private lblScore As New Label
    Private WithEvents llResults As New LinkLabel
    ''' <summary>
    ''' The XML that RunScan produced; SendScan uploads this text, so a send needs a finished scan
    ''' first.
    ''' </summary>
    Private strScanXML As String

    Public Sub New()
        Width = 720
        Height = 560
        tlpMain.Dock = DockStyle.Fill
        tlpMain.ColumnCount = 1
        tlpMain.RowCount = 4
        ' A 0 marks the XML row, which takes the 100 percent of height left over; the other rows
        ' keep these fixed pixel heights.
        For Each intHeight As Integer In {60, 70, 0, 60}
            tlpMain.RowStyles.Add(If(intHeight = 0, New RowStyle(SizeType.Percent, 100), New RowStyle(SizeType.Absolute, intHeight)))
        Next
        pbScan.Maximum = 1000
        pbScan.Width = 660
        txtXML.Multiline = True
        txtXML.ReadOnly = True
        txtXML.ScrollBars = ScrollBars.Both
        AddHandler llLegal.LinkClicked, Sub() OpenURL(ServiceURL(True) & PAGE_LEGAL)
        ' Each row except the XML box is one flow panel from NewRow, so GetControlFromPosition on
        ' a row index returns the whole row, as the loop below and the later reveals rely on.
        tlpMain.Controls.Add(NewRow(lblStatus, pbScan), 0, ROW_SCAN)
        tlpMain.Controls.Add(NewRow(lblDisclaimer, llLegal, btnSend), 0, ROW_DISCLAIMER)
        tlpMain.Controls.Add(txtXML, 0, ROW_XML)
        tlpMain.Controls.Add(NewRow(lblScore, llResults), 0, ROW_RESULTS)
        txtXML.Dock = DockStyle.Fill
        Controls.Add(tlpMain)
        ' Hides every row from the disclaimer to the results, the XML box included, so a new
        ' window shows only the status and bar until Main_Shown and btnSend_Click reveal them.
        For intRow As Integer = ROW_DISCLAIMER To ROW_RESULTS
            tlpMain.GetControlFromPosition(0, intRow).Visible = False
        Next
    End Sub

    Private Function NewRow(ParamArray actlRow() As Control) As FlowLayoutPanel
        Dim flpRow As New FlowLayoutPanel With {.Dock = DockStyle.Fill}

        For Each ctlRow As Control In actlRow
            ctlRow.AutoSize = True
            flpRow.Controls.Add(ctlRow)
        Next
        Return flpRow
    End Function

    Private Sub Main_Load(sender As Object, e As EventArgs) Handles Me.Load
        Dim strLanguage As String = ""

        ' Keys are matched whatever their case; silent and debug act on their presence alone,
        ' whatever value they carry.
        GetParameters(g_nvcParameters)
        For Each strKey As String In g_nvcParameters.AllKeys
            Select Case LCase(strKey)
                Case "tld" : g_strTLD = g_nvcParameters(strKey)
                Case "scanmode" : g_strScanMode = g_nvcParameters(strKey)
                ' env and partner are written into My.Settings, so once saved they also hold for
                ' later runs that leave them out.
                Case "env" : My.Settings.Environment = g_nvcParameters(strKey)
                Case "language" : strLanguage = g_nvcParameters(strKey)
                Case "partner" : My.Settings.CodePartner = g_nvcParameters(strKey)
                Case "silent" : g_bHidden = True
                Case "debug" : g_bDebug = True
                Case "save" : g_strSavePath = g_nvcParameters(strKey)
                Case "output" : g_strOutput = g_nvcParameters(strKey)
            End Select
        Next
        ' SetLang falls back to English for a language it lacks
        Localization.SetLang(If(strLanguage = "", My.Settings.CodeLanguage, strLanguage))
        Text = Localization.Gettext("TITLE") & " " & GetScannerVersion()
        lblDisclaimer.Text = Localization.Gettext("DISCLAIMER")
        llLegal.Text = Localization.Gettext("LEGAL")
        btnSend.Text = Localization.Gettext("SEND")

        If g_bHidden Then
            ' A hidden run uploads only after a scan that neither failed nor was aborted, and it
            ' skips the score and OpenURL steps of btnSend_Click.
            If RunScan() Then SendScan()
            ' Logs the results address, or the status name, such as failed, when g_strAdvice is
            ' Nothing.
            LogResult(If(g_strAdvice, g_eScanStatus.ToString))
            ' The hidden run ends here, before the window is shown
            My.Settings.Save()
            System.Environment.Exit(0)
        End If
    End Sub

    Private Sub Main_Shown(sender As Object, e As EventArgs) Handles Me.Shown
        ' The scan runs once the window is on screen, so the bar can show its progress; a failed
        ' scan leaves only the status row visible.
        If Not RunScan() Then
            ' A close during the scan was put off until the scan stopped
            If g_eScanStatus = eScanStatus.aborted Then Close()
            Exit Sub
        End If
        txtXML.Text = strScanXML
        tlpMain.GetControlFromPosition(0, ROW_DISCLAIMER).Visible = True
        txtXML.Visible = True
    End Sub

    Private Sub Main_FormClosing(sender As Object, e As FormClosingEventArgs) Handles Me.FormClosing
        ' Under Mono a close inside the scan's DoEvents loses the quit: Main_Shown closes after the scan
        If g_eScanStatus = eScanStatus.running Then
            ' ScanNode checks for aborted before each node, so the walk stops at the next one and
            ' RunScan returns False.
            g_eScanStatus = eScanStatus.aborted
            e.Cancel = True
        End If
    End Sub

    ' Scans the machine and saves the XML when asked; False when the scan failed or was aborted
    Private Function RunScan() As Boolean
        ' Main_FormClosing watches for running to put off a close.
        SetStatus(eScanStatus.running)
        Try
            strScanXML = Scan.RunScan()
        Catch ex As Exception
            HandleError("Scan failed", ex)
            SetStatus(eScanStatus.failed)
            Return False
        End Try
        ' An abort leaves strScanXML partial; returning False keeps that text out of the XML box
        ' and away from the upload.
        If g_eScanStatus = eScanStatus.aborted Then Return False
        SetStatus(eScanStatus.finished)
        ' Steps of -1 never quite fill the bar, so it is set to its maximum here.
        UpdateProgressBar(pbScan.Maximum)
        If g_strSavePath <> "" Then
            File.WriteAllText(g_strSavePath, strScanXML)
            SetStatus(eScanStatus.saved)
        End If
        Return True
    End Function

    ' Uploads the scan, over https first; the results address goes to g_strAdvice
    Private Function SendScan() As Boolean
        ' The scan is sent as UTF-8 bytes, matching the declaration that Scan.RunScan writes.
        Dim msScan As New MemoryStream(System.Text.Encoding.UTF8.GetBytes(strScanXML))

        ' OrElse tries plain http only when the https upload fails, and both attempts use the same
        ' stream.
        If Not (UploadScan(msScan, True, NAME_SERVICE, g_strAdvice) OrElse UploadScan(msScan, False, NAME_SERVICE, g_strAdvice)) Then
            ' Clears the address, so that the hidden run's LogResult sees Nothing after a failed
            ' upload.
            g_strAdvice = Nothing
            SetStatus(eScanStatus.failed)
            HandleError("", Nothing, "ERR_UPLOAD", "TITLE")
            Return False
        End If
        SetStatus(eScanStatus.uploaded)
        Return True
    End Function

    Private Sub btnSend_Click(sender As Object, e As EventArgs) Handles btnSend.Click
        Dim intScore As Integer

        ' The button is disabled while the upload runs, because SendScan blocks the window. It is
        ' enabled again afterwards, so a scan can be sent more than once.
        btnSend.Enabled = False
        If SendScan() Then
            intScore = ScanScore(g_strAdvice)
            ' ScanScore gives -1 when there is no score, which shows the NO_SCORE text; a score of
            ' 70 shows the SCORE text followed by 70.
            lblScore.Text = If(intScore = -1, Localization.Gettext("NO_SCORE"), Localization.Gettext("SCORE") & " " & intScore)
            llResults.Text = g_strAdvice
            tlpMain.GetControlFromPosition(0, ROW_RESULTS).Visible = True
            ' completed is set only when the results page could be opened; otherwise the status
            ' stays uploaded.
            If OpenURL(g_strAdvice) Then SetStatus(eScanStatus.completed)
        End If
        btnSend.Enabled = True
    End Sub

    Private Sub llResults_LinkClicked(sender As Object, e As LinkLabelLinkClickedEventArgs) Handles llResults.LinkClicked
        OpenURL(g_strAdvice)
    End Sub

    Private Sub SetStatus(eStatus As eScanStatus)
        g_eScanStatus = eStatus
        ' Each status has its own text key; for example, eScanStatus.running reads STATUS:running.
        lblStatus.Text = Localization.Gettext("STATUS:" & eStatus.ToString)
    End Sub

    ' -1 advances the bar by a part of what is left; the window stays live while the scan runs
    Public Sub UpdateProgressBar(intValue As Integer)
        ' A hidden run has no bar to move, and a disposed form can no longer take a value.
        If g_bHidden Or IsDisposed Then Exit Sub
        ' With the bar at 400, a step adds CInt(600 * PROGRESS_INCREMENT), a share of the distance
        ' left to 1000, so the steps shrink as the bar fills.
        If intValue < 0 Then intValue = pbScan.Value + CInt((pbScan.Maximum - pbScan.Value) * PROGRESS_INCREMENT)
        pbScan.Value = intValue
        ' DoEvents lets the window repaint and take clicks between scan steps; a close that
        ' arrives here is what Main_FormClosing turns into an abort.
        Application.DoEvents()
    End Sub

    Private Function ServiceURL(bHttps As Boolean) As String
        Return If(bHttps, "https", "http") & "://" & My.Settings.Environment & "." & NAME_SERVICE & "." & g_strTLD & ".example/"
    End Function

    Public Function UploadURL(bHttps As Boolean) As String
        Return ServiceURL(bHttps) & PAGE_UPLOAD
    End Function
End Class
