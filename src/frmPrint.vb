''' <summary>
''' Shows a report in the vsp preview control and also collects it as rows in the fgList grid, so it
''' can be printed, saved as CSV or PDF, or uploaded. Callers run ResetPage first to set up vsp and
''' clear the grid, then add grid rows with AddFGLine. When vsp finishes a document, vsp_EndDocEvent
''' stamps a header and footer on every page. fvHeader is the shared title: it is drawn on each page
''' and builds the CSV, PDF and upload file names, and fvProgID goes in the footer. Uploading turns
''' the HTML that vsp exports into UTF-8, then either copies it to the Upload folder or emails it.
''' </summary>
Public Class frmPrint
    Public fvHeader As String   '報表表頭
    Public fvProgID As String

    ''' <summary>
    ''' Builds the name for the upload copy. If fvHeader is set, the name is the header plus ".html"
    ''' with every "/" removed, so "A/B" gives "AB.html". Otherwise goFC gives the next sequence
    ''' number for key "AQ" and today's yyMMdd, and the name is "上傳報表_" + MMdd + "_" + number +
    ''' ".html". On failure no name is returned, and cmdUpload's empty-string check stops on that.
    ''' </summary>
    Private Function getAQUploadFileName() As String
        On Error GoTo ML_ERR
        Dim iSeqNo As Integer
        Dim prefix As String, file As String

        If fvHeader <> "" Then        '有帶入程式ID
            file = fvHeader & ".html"
            ' Slashes are removed because they would act as path separators when the name is
            ' joined to the Upload folder.
            file = Replace(file, "/", "")
            getAQUploadFileName = file
        Else
            'AQ + YYMMDD + xxxx4
            Dim xDate As String, yMsg As String
            xDate = Format(DateTime.Now, "yyMMdd")
            ' If numbering fails, the message is logged and shown, and no name is returned.
            If Not goFC.GetNextXXNo("AQ", xDate, iSeqNo, "") Then
                yMsg = _T("取號錯誤", "") & ":AQ/" + xDate
                WriteLog(yMsg)
                frmMsg.ShowMsg(yMsg, "", False)
                GoTo ML_EXT
            End If
            prefix = "上傳報表_" & Format(DateTime.Now, "MMdd")
            ' The number is not zero-padded, so sequence 5 on March 9 gives "上傳報表_0309_5.html".
            file = prefix & "_" & iSeqNo & ".html"
            getAQUploadFileName = file
        End If

ML_EXT:
        On Error Resume Next
        Exit Function
ML_ERR:
        ErrorProc("getAQUploadFileName")
        Resume ML_EXT
    End Function

    ''' <summary>
    ''' Adds one grid row from a text line. The grid gets vsp's separator pair as ClipSeparators, so
    ''' it splits the line the same way vsp does. SPC is the second character of TableSep, and a
    ''' single trailing SPC is trimmed: with "|;", "a|b;" becomes "a|b".
    ''' </summary>
    Public Sub AddFGLine(pvLine)
        On Error GoTo ML_ERR
        Dim SPC, LineX
        fgList.ClipSeparators = vsp.TableSep
        SPC = Mid(vsp.TableSep, 2, 1)
        LineX = pvLine
        ' The length check is needed because Mid with a start position of 0 raises an error on an
        ' empty line. An empty line is still added as an empty row.
        If pvLine <> "" Then
            If Mid(pvLine, Len(pvLine), 1) = SPC Then LineX = Mid(pvLine, 1, Len(pvLine) - 1)
        End If
        fgList.AddItem(LineX)
ML_EXT:
        On Error Resume Next
        Exit Sub
ML_ERR:
        ErrorProc("frmPrint_AddFGLine")
        Resume ML_EXT
    End Sub

    ''' <summary>
    ''' Sets vsp up for a table report that exports to an HTML file in gWorkDir, named by
    ''' _T("ReportUp",""). TableSep "|;" replaces initForm's "#;", and the grid gets the same pair
    ''' so AddFGLine splits lines as vsp does. Rows added before this call are cleared.
    ''' </summary>
    Public Sub ResetPage(piColCount As Integer)
        On Error GoTo ML_ERR
        With vsp
            .ExportFile = gWorkDir & "\" & _T("ReportUp", "") & ".html"
            .ExportFormat = ExportFormatSettings.exFormatHTML
            .PhysicalPage = False
            .Preview = True
            .PreviewPage = 1
            .TableSep = "|;"
            .LineSpacing = 120
            .SpaceBefore = 70
            .TableBorder = TableBorderSettings.tbAll
            .MarginTop = 1200
            .MarginBottom = 1000
            .MarginLeft = 350
            .MarginRight = 350
            .FontBold = False
            .Zoom = 80
            .LargeChangeVert = 6000
            .NavBar = NavBarSettings.pbMenu + NavBarSettings.pbVScrollBar
            .TextAlign = TextAlignSettings.taLeftBottom
        End With
        With fgList
            .ClipSeparators = vsp.TableSep
            ' piColCount sets the grid width, so it should match the number of cells in each line
            ' passed to AddFGLine.
            .Cols = piColCount
            cmdSaveCSV.Visible = True
            .Rows = 0
        End With
ML_EXT:
        On Error Resume Next
        Exit Sub
ML_ERR:
        ErrorSave("frmPrint_ResetPage", "")
        Resume ML_EXT
    End Sub

    ''' <summary>
    ''' Scans vsp.Devices for a name equal to psPrinter and stops at the first match. It returns
    ''' False when no devices are listed or when an error occurs. The return type is not declared,
    ''' so the Boolean comes back as an Object.
    ''' </summary>
    Public Function IsPrinterInstalled(psPrinter As String)
        On Error GoTo ML_ERR
        Dim ix As Integer
        Dim Printer As String
        IsPrinterInstalled = False
        For ix = 0 To vsp.NDevices - 1
            Printer = vsp.Devices(ix)
            If Printer = psPrinter Then
                IsPrinterInstalled = True
                Exit For
            End If
        Next
ML_EXT:
        On Error Resume Next
        Exit Function
ML_ERR:
        ErrorProc("IsPrinterInstalled")
        Resume ML_EXT
    End Function

    Public Sub initCaption()

    End Sub

    ''' <summary>
    ''' Runs once from the constructor and sets preview defaults: separator "#;", font size 10 and
    ''' top and bottom page borders. ResetPage later changes the separator and margins for table
    ''' reports.
    ''' </summary>
    Private Sub initForm()
        On Error GoTo ML_ERR
        initCaption()

        With vsp
            .PhysicalPage = False
            .PageBorder = PageBorderSettings.pbTopBottom
            .Preview = True
            .PreviewPage = 1
            .TableSep = "#;"
            .LineSpacing = 120
            .SpaceBefore = 70
            .TableBorder = TableBorderSettings.tbAll

            .MarginTop = 1200
            .MarginBottom = 1000
            .FontSize = 10

            .Zoom = 80
            .LargeChangeVert = 6000
            .NavBar = NavBarSettings.pbMenu + NavBarSettings.pbVScrollBar
        End With
ML_EXT:
        On Error Resume Next
        Exit Sub
ML_ERR:
        ErrorProc("initForm")
        Resume ML_EXT
    End Sub

    ''' <summary>
    ''' The button is disabled during PrintDoc. ML_EXT runs after success and after ErrorProc alike,
    ''' so the button and cursor are restored even when printing fails.
    ''' </summary>
    Private Sub cmdPrint_Click(sender As System.Object, e As System.EventArgs) Handles cmdPrint.Click
        On Error GoTo ML_ERR
        cmdPrint.Enabled = False
        Me.Cursor = Cursors.WaitCursor
        vsp.PrintDoc()
ML_EXT:
        On Error Resume Next
        cmdPrint.Enabled = True
        Me.Cursor = Cursors.Default
        Exit Sub
ML_ERR:
        ErrorProc("cmdPrint_Click")
        Resume ML_EXT
    End Sub

    Private Sub cmdExit_Click(sender As System.Object, e As System.EventArgs) Handles cmdExit.Click
        On Error Resume Next
        ' Closing a modal form only hides it, so the same instance and its document can be shown
        ' again.
        Me.Close()
    End Sub

    ''' <summary>
    ''' Ends at once when the document has no pages. A zero result from the printer dialog also ends
    ''' without printing. Errors exit directly, with nothing to restore.
    ''' </summary>
    Private Sub cmdSetupPrinter_Click(sender As System.Object, e As System.EventArgs) Handles cmdSetupPrinter.Click
        On Error GoTo ML_ERR
        If (vsp.PageCount = 0) Then
            Exit Sub
        End If

        If vsp.PrintDialog(PrintDialogSettings.pdPrinter) = 0 Then Exit Sub
        vsp.PrintDoc()

        Exit Sub

ML_ERR:
        ErrorProc("cmdSetupPrinter_Click")
        Exit Sub
    End Sub

    ''' <summary>
    ''' Stays on page 1 rather than going below it, and errors are ignored.
    ''' </summary>
    Private Sub cmdPrevious_Click(sender As System.Object, e As System.EventArgs) Handles cmdPrevious.Click
        On Error Resume Next
        With vsp
            If (.PreviewPage = 1) Then
                Exit Sub
            End If

            .PreviewPage = .PreviewPage - 1
        End With
    End Sub

    Private Sub cmdFirst_Click(sender As System.Object, e As System.EventArgs) Handles cmdFirst.Click
        On Error Resume Next
        vsp.PreviewPage = 1
    End Sub

    ''' <summary>
    ''' Stays on the last page rather than going past PageCount.
    ''' </summary>
    Private Sub cmdNext_Click(sender As System.Object, e As System.EventArgs) Handles cmdNext.Click
        On Error Resume Next
        With vsp
            If (.PreviewPage = .PageCount) Then
                Exit Sub
            End If

            .PreviewPage = .PreviewPage + 1
        End With
    End Sub

    Private Sub cmdLast_Click(sender As System.Object, e As System.EventArgs) Handles cmdLast.Click
        On Error Resume Next
        vsp.PreviewPage = vsp.PageCount
    End Sub

    Private Sub cmdPrintPage_Click(sender As System.Object, e As System.EventArgs) Handles cmdPrintPage.Click
        On Error Resume Next
        ' Prints only the page being previewed, passed as both the first and the last page.
        vsp.PrintDoc(False, vsp.PreviewPage, vsp.PreviewPage)
    End Sub

    ''' <summary>
    ''' The suggested name is fvHeader with slashes removed, or the running program's name without
    ''' extension plus "報表輸出". For example, "日報/A" gives "日報A.csv". Cancelling the dialog writes
    ''' nothing.
    ''' </summary>
    Private Sub cmdSaveCSV_Click(sender As System.Object, e As System.EventArgs) Handles cmdSaveCSV.Click
        On Error GoTo ML_ERR
        Dim fileName As String

        If fvHeader <> "" Then        '有帶入程式ID
            fileName = fvHeader
            fileName = Replace(fileName, "/", "")
        Else
            fileName = GetFileNameNoExt(AppDomain.CurrentDomain.FriendlyName) & "報表輸出"
        End If
        fileName = fileName & ".csv"

        Dim saveFileDialog As New SaveFileDialog
        With saveFileDialog
            .InitialDirectory = System.Environment.GetFolderPath(System.Environment.SpecialFolder.MyDocuments)
            .Filter = "CSV檔案(*.csv)|*.csv|所有檔案|*.*"
            .FileName = fileName
            If .ShowDialog = DialogResult.OK Then
                fileName = .FileName
            Else
                GoTo ML_EXT
            End If
        End With
        ' Saved comma-separated with the fixed cells included, in the system default code page
        ' (Encoding.Default).
        fgList.SaveGrid(fileName, C1.Win.C1FlexGrid.FileFormatEnum.TextComma,
            C1.Win.C1FlexGrid.FileFlags.IncludeFixedCells, System.Text.Encoding.Default)
ML_EXT:
        On Error Resume Next
        Exit Sub
ML_ERR:
        ErrorProc("fmPrint_cmdSaveCSV_Click")
        Resume ML_EXT
    End Sub

    ''' <summary>
    ''' Prints to a printer device named exactly "CutePDF Writer" and shows an error if none is
    ''' listed. The PDF name is chosen the same way as the CSV name. The device is not set back
    ''' here, so later prints from this form go to the same device unless the printer dialog changes
    ''' it.
    ''' </summary>
    Private Sub cmdSavePDF_Click(sender As System.Object, e As System.EventArgs) Handles cmdSavePDF.Click
        On Error GoTo ML_ERR
        Dim bFound As Boolean, fileName, Printer, yMsg As String
        Dim ix As Integer
        If fvHeader <> "" Then        '有帶入程式ID
            fileName = fvHeader
            fileName = Replace(fileName, "/", "")
        Else
            fileName = GetFileNameNoExt(AppDomain.CurrentDomain.FriendlyName) & "報表輸出"
        End If
        fileName = fileName & ".pdf"

        bFound = False
        For ix = 0 To vsp.NDevices - 1
            Printer = vsp.Devices(ix)
            If Printer = "CutePDF Writer" Then
                bFound = True
                Exit For
            End If
        Next

        If Not bFound Then                                '沒有安裝PDF轉換程式
            yMsg = _T("PDF轉換器未安裝!(CutePDF Writer", "")
            MsgBox(yMsg, MsgBoxStyle.Critical)
            GoTo ML_EXT
        End If
        vsp.DocName = fileName
        vsp.Device = "CutePDF Writer"
        vsp.PrintDoc()

ML_EXT:
        On Error Resume Next
        Exit Sub
ML_ERR:
        ErrorProc("fmPrint_cmdSavePDF_Click")
        Resume ML_EXT
    End Sub

    Public Sub New()

        ' 此為設計工具所需的呼叫。
        InitializeComponent()

        ' 在 InitializeComponent() 呼叫之後加入任何初始設定。
        Call initForm()
    End Sub

    Private Sub frmPrint_Load(sender As Object, e As EventArgs) Handles Me.Load
    End Sub

    ''' <summary>
    ''' Draws the header and footer once the document is complete, so each page can show its number
    ''' out of the final PageCount, such as "頁次:2/5". At the top of each overlay are the customer
    ''' name at Y 400 and fvHeader in bold size 15 at Y 700.
    ''' </summary>
    Private Sub vsp_EndDocEvent(sender As System.Object, e As System.EventArgs) Handles vsp.EndDocEvent
        On Error GoTo ML_ERR
        Dim ix As Integer
        With vsp
            For ix = 1 To vsp.PageCount
                .StartOverlay(ix)                '表頭
                .FontSize = 12
                .FontBold = False
                .CurrentY = 400
                .TextAlign = TextAlignSettings.taCenterTop
                .CtlText = gCustName
                .FontSize = 15
                .FontBold = True
                .TextAlign = TextAlignSettings.taCenterBottom
                .CurrentY = 700
                .CurrentX = .MarginLeft
                .CtlText = fvHeader

                '頁數與表號
                .CurrentY = .MarginTop - 300
                .FontSize = 8
                .FontBold = False
                .TextAlign = TextAlignSettings.taRightTop
                ' The print time sits 300 above the top margin, so it lands at 900 with the 1200
                ' margin set by initForm and ResetPage.
                .CtlText = "列印時間: " & Format(DateTime.Now, gCalendar)
                .CurrentX = .MarginLeft
                ' The footer line is 150 below the bottom margin's edge, which is 850 above the
                ' page bottom when MarginBottom is 1000. The next three texts share this line and
                ' differ only in alignment: program ID on the left, customer name in the center,
                ' page count on the right.
                .CurrentY = .PageHeight - .MarginBottom + 150
                .FontBold = True
                .FontSize = 8
                .TextAlign = TextAlignSettings.taLeftBottom
                .CtlText = "程式編號:" & fvProgID
                .TextAlign = TextAlignSettings.taCenterBottom
                .CtlText = gCustName
                .TextAlign = TextAlignSettings.taRightBottom
                .CtlText = "頁次:" & ix & "/" & .PageCount & ""
                ' The logo fills a 480-square box whose corners are (800,500) and (1280,980).
                .X1 = 800
                .Y1 = 500
                .X2 = .X1 + 480
                .Y2 = .Y1 + 480
                .Picture = picLogo.Image
                .EndOverlay()
            Next        'ix
        End With
ML_EXT:
        On Error Resume Next
        Exit Sub
ML_ERR:
        ErrorProc("vsp_EndDocEvent")
        Resume ML_EXT
    End Sub

    Private Sub vsp_StartDocEvent(sender As System.Object, e As System.EventArgs) Handles vsp.StartDocEvent
    End Sub

    ''' <summary>
    ''' Copies a text file line by line from the system default code page into UTF-8, adding a meta
    ''' charset tag after each line that is exactly "&lt;HEAD&gt;". It returns True only when the
    ''' whole copy finishes. A missing source or any error gives False.
    ''' </summary>
    Private Function ConvReportFile(psAnsiFile As String, psUTF8File As String) As Boolean
        On Error GoTo ML_ERR
        Dim yLine As String, xLine As String
        Dim istream As System.IO.StreamReader
        Dim ostream As System.IO.StreamWriter
        ConvReportFile = False
        yLine = ""
        ostream = New System.IO.StreamWriter(psUTF8File, False, System.Text.Encoding.UTF8)
        If Not FileExists(psAnsiFile) Then
            GoTo ML_EXT
        End If

        istream = New System.IO.StreamReader(psAnsiFile, System.Text.Encoding.Default)
        Do While Not istream.EndOfStream
            xLine = istream.ReadLine()
            ostream.WriteLine(xLine)
            ' The match is exact, so a line such as "<head>" or an indented "<HEAD>" gets no tag.
            If (xLine = "<HEAD>") Then
                ostream.WriteLine("<meta charset=" & QuotStr("utf-8", False) & ">")
            End If
        Loop
        istream.Close()
        ostream.Close()
        ConvReportFile = True
ML_EXT:
        On Error Resume Next
        ' Closing again here covers the error path. Errors from streams that are already closed or
        ' were never opened are ignored under Resume Next.
        istream.Close() : ostream.Close()
        Exit Function
ML_ERR:
        ErrorProc("ConvReportFile")
        Resume ML_EXT
    End Function

    ''' <summary>
    ''' Hides the button while it works, and ML_EXT shows it again on every path. The exported
    ''' ReportUp.html becomes UTF-8 Report.html. If the AP7EMail parameter is empty, the file is
    ''' copied into App.Path\Upload. Otherwise it is mailed to that address.
    ''' </summary>
    Private Sub cmdUpload_Click(sender As Object, e As EventArgs) Handles cmdUpload.Click
        On Error GoTo ML_ERR
        Dim yMsg, yBody, yTitle As String
        Dim xFile As String
        yMsg = ""
        cmdUpload.Visible = False
        DoEvents()
        If Not ConvReportFile(gWorkDir & "\ReportUp.html", gWorkDir & "\Report.html") Then
            yMsg = _T("檔案轉換作業失敗", "")
            frmMsg.ShowMsg(yMsg, "", False)
            GoTo ML_EXT
        End If
        DoEvents()
        Dim yUpMail As String
        yUpMail = goFC.Param("AP7EMail", "")
        If yUpMail = "" Then
            xFile = getAQUploadFileName()
            ' An empty name means getAQUploadFileName failed and has already shown its message.
            If xFile = "" Then GoTo ML_EXT
            ' Overwrite is on, so uploading again under the same header name replaces the earlier
            ' file.
            System.IO.File.Copy(gWorkDir & "\Report.html", App.Path & "\Upload\" + xFile, True)
            yMsg = _T("已轉出", "") & xFile
            frmMsg.ShowMsg(yMsg, "", False)
            GoTo ML_EXT
        End If

        xFile = gWorkDir & "\Report.html"
        If fvHeader = "" Then
            yTitle = gStoreID & "_" & _T("報表上傳", "")
        Else
            ' With header "日報", the subject is the store ID, "_", the _T label, a space, then
            ' "日報".
            yTitle = gStoreID & "_" & _T("報表上傳", "") & " " & fvHeader
        End If
        yBody = _T("傳送時間", "") & ": " & Format(DateTime.Now, "yyyy-MM-dd HH:mm:ss")
        yBody = yBody & vbCrLf & fvHeader
        If SendAP7Mail(yUpMail, yTitle, yBody, xFile, True) Then
            yMsg = _T("傳送OK:", "") & yUpMail
        Else
            yMsg = _T("傳送失敗!", "")
        End If
        frmMsg.ShowMsg(yMsg, "", False)
ML_EXT:
        On Error Resume Next
        cmdUpload.Visible = True
        Exit Sub
ML_ERR:
        ErrorProc("cmdUpload_Click")
        Resume ML_EXT
    End Sub

End Class
