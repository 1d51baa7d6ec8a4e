' Previews, prints and exports a report drawn on the vsp print control, with each table row also
' added to the fgList grid so it can be saved as CSV. The constructor runs initForm for the
' preview layout. A caller then uses ResetPage to point vsp's HTML export at a file under gWorkDir
' and empty the grid, and AddFGLine to feed rows. The buttons move through preview pages, print,
' save the grid as CSV, print to a PDF printer device, and upload the report. Upload re-encodes
' ReportUp.html to UTF-8 Report.html, then copies it into the Upload folder under a numbered name
' or mails it when an address parameter is set. fvHeader, set by callers, names the saved files
' and is added to the mail subject.
Imports C1.Win.C1FlexGrid
Imports VSPrinter8Lib

Public Class frmVSPBlank
    ''' <summary>
    ''' When fvHeader is not empty it becomes the base name for CSV, PDF and upload files, with "/"
    ''' removed, and is appended to the mail subject and body.
    ''' </summary>
    Public fvHeader, fvProgID As String
''' <summary>
''' Returns a bare file name with no folder. If this is empty, cmdUpload stops without copying.
''' </summary>
Private Function getAQUploadFileName() As String
    On Error GoTo ErrorHandler
    '格式: AQ_Session(xxx)_20140102.html
    Dim sPath As String, sName As String, sFName As String, liNo As Integer
    If fvHeader <> "" Then '如果有傳入檔頭, 以檔頭文字為檔名
        sFName = fvHeader & ".html"
        ' Only "/" is stripped, so any other character in the header goes into the file name as
        ' written.
        sFName = Replace(sFName, "/", "")
        sPath = sFName
    Else
        ' Today's yyMMdd is the key passed with "AQ" to GetNextXXNo, and liNo after that call
        ' supplies the suffix. For example, on 2 Jan with number 5 the name ends in "0102_5.html".
        sFName = Format(Date.Now, "yyMMdd")
        ' A failure is logged and shown, and no file name is returned.
        If FitsDB.goFC.GetNextXXNo("AQ", sFName, liNo, "") = False Then
            Dim sMsg As String
            sMsg = _T("取號錯誤", "") & ":AQ/" & sFName
            WriteLog(sMsg)
            frmMsg.ShowMsg(sMsg, "", False)
            ' Jumps past the assignment of sPath, so the function returns an unassigned string
            ' that the caller's comparison with "" treats as empty.
            GoTo ExitPoint
        End If
        sName = "上傳報表_" & Format(Date.Now, "MMdd")
        sFName = sName & "_" & CStr(liNo) & ".html"
        sPath = sFName
    End If

ExitPoint:
    On Error Resume Next
    getAQUploadFileName = sPath
    Exit Function
ErrorHandler:
    ErrorProc("getAQUploadFileName"): Resume ExitPoint
    Resume Next
End Function
Public Sub AddFGLine(ByVal pvLine As Object)
    On Error GoTo ErrorHandler
    ' The grid is given the printer's current TableSep on every call, so rows are split the same
    ' way the printed table is.
    fgList.ClipSeparators = vsp.TableSep
    Dim sSep As Object, sNewLine As Object, sPrevChar As Object
    sSep = Mid(vsp.TableSep, 2, 1)
    sNewLine = pvLine
    ' The empty check keeps Mid from being asked for position 0, which raises an error.
    If pvLine <> "" Then
        ' Only one trailing copy of the second TableSep character (";" with "|;") is removed, for
        ' example "A|B;" becomes "A|B". This keeps the row-end mark from reaching AddItem.
        sPrevChar = Mid(pvLine, Len(pvLine), 1)
        If sPrevChar = sSep Then
            '移除最後分隔符號
            sNewLine = Mid(pvLine, 1, Len(pvLine) - 1)
        End If
    End If
    fgList.AddItem(sNewLine)

ExitPoint:
    On Error Resume Next
    Exit Sub
ErrorHandler:
    ErrorProc("fmVSPBlank_AddFGLine"): Resume ExitPoint
    Resume Next
End Sub 'AddFGLine
''' <summary>
''' Call this before AddFGLine, because it sets the column count and sets Rows to 0, which drops
''' rows from any earlier report.
''' </summary>
Public Sub ResetPage(ByVal piColCount As Integer, Optional ByVal psExportFileName As String = "")
    On Error GoTo ErrorHandler
    Dim sExportFileName As String

    If psExportFileName = "" Then
        ' cmdUpload reads only gWorkDir\ReportUp.html, which is the file this default export name
        ' produces.
        sExportFileName = gWorkDir & "\ReportUp.html"
    Else
        sExportFileName = gWorkDir & "\" & psExportFileName
    End If
    With vsp
        .ExportFile = sExportFileName
        .ExportFormat = ExportFormatSettings.exFormatHTML
        .PhysicalPage = True
        .TableSep = "|;"
    End With
    '設定FlexGrid
    With fgList
        .ClipSeparators = vsp.TableSep
        .Cols = piColCount
        cmdSaveCSV.Visible = True   'GridView報表有提供存檔功能

        .Rows = 0
    End With

ExitPoint:
    On Error Resume Next
    Exit Sub
ErrorHandler:
    ErrorSave("frmPrint_ResetPage", "")
    Resume ExitPoint
    Resume Next
End Sub ' ResetPage
''' <summary>
''' Returns True only when a device name in vsp's list equals psPrinter exactly. It returns False
''' for an empty device list or when an error occurs.
''' </summary>
Public Function IsPrinterInstalled(ByVal psPrinter As String) As Boolean
    '是否有顯示給登入使用者看的印表機，如s480的datamatic在後台管理時不顯示

    On Error GoTo ErrorHandler
    Dim liLoop As Integer, sThisPrinter As String, bReturn As Boolean
    bReturn = False
    For liLoop = 0 To (vsp.NDevices - 1)
        sThisPrinter = vsp.Devices(liLoop)
        If sThisPrinter = psPrinter Then
            bReturn = True
            Exit For
        End If
    Next

ExitPoint:
    On Error Resume Next
    IsPrinterInstalled = bReturn
    Exit Function
ErrorHandler:
    ErrorProc("IsPrinterInstalled"): Resume ExitPoint
    Resume Next
End Function
''' <summary>
''' Runs from the constructor right after InitializeComponent, so these preview settings are in
''' place before any caller draws on vsp.
''' </summary>
Private Sub initForm()
    On Error GoTo ErrorHandler
    initCaption(Me, False)
    With vsp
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
        ' The NavBar flags are combined by adding them, which gives both the menu and the vertical
        ' scroll bar.
        .NavBar = NavBarSettings.pbMenu + NavBarSettings.pbVScrollBar
        .TextAlign = TextAlignSettings.taCenterMiddle
    End With
ExitPoint:
    On Error Resume Next
    Exit Sub
ErrorHandler:
    ErrorProc("initForm"): Resume ExitPoint
    Resume Next
End Sub
Private Sub cmdPrint_Click(ByVal eventSender As System.Object, ByVal eventArgs As System.EventArgs) Handles cmdPrint.Click

    On Error GoTo ErrorHandler
    ' The button is disabled while printing and enabled again at ExitPoint, even after an error,
    ' so a second click cannot start another print.
    cmdPrint.Enabled = False
    Me.Cursor = Cursors.WaitCursor
    vsp.PrintDoc()

ExitPoint:
    On Error Resume Next
    cmdPrint.Enabled = True
    Me.Cursor = Cursors.Default
    Exit Sub
ErrorHandler:
    ErrorProc("cmdPrint_Click"): Resume ExitPoint
    Resume Next
End Sub
Private Sub cmdExit_Click(ByVal eventSender As System.Object, ByVal eventArgs As System.EventArgs) Handles cmdExit.Click

    On Error Resume Next
    Me.Close()
End Sub


Private Sub cmdSetupPrinter_Click(ByVal eventSender As System.Object, ByVal eventArgs As System.EventArgs) Handles cmdSetupPrinter.Click

    On Error GoTo ErrorHandler

    ' With no pages there is nothing to print, so the printer dialog is not shown. A confirmed
    ' dialog prints the whole document to the chosen printer.
    If vsp.PageCount = 0 Then
        Exit Sub
    End If
    If vsp.PrintDialog(PrintDialogSettings.pdPrinter) = True Then
        vsp.PrintDoc()
    End If
    Exit Sub

ErrorHandler:
    ErrorProc("cmdSetupPrinter_Click")
    Exit Sub
    Resume Next
End Sub
Private Sub cmdPrevious_Click(ByVal eventSender As System.Object, ByVal eventArgs As System.EventArgs) Handles cmdPrevious.Click

    On Error Resume Next
    With vsp
        ' Keeps PreviewPage from going below 1.
        If .PreviewPage = 1 Then Exit Sub
        .PreviewPage = .PreviewPage - 1
    End With
End Sub
Private Sub cmdFirst_Click(ByVal eventSender As System.Object, ByVal eventArgs As System.EventArgs) Handles cmdFirst.Click

    On Error Resume Next
    vsp.PreviewPage = 1
End Sub
Private Sub cmdNext_Click(ByVal eventSender As System.Object, ByVal eventArgs As System.EventArgs) Handles cmdNext.Click

    On Error Resume Next
    With vsp
        ' Keeps PreviewPage from going past PageCount.
        If .PreviewPage = .PageCount Then Exit Sub
        .PreviewPage = .PreviewPage + 1
    End With
End Sub
Private Sub cmdLast_Click(ByVal eventSender As System.Object, ByVal eventArgs As System.EventArgs) Handles cmdLast.Click

    On Error Resume Next
    vsp.PreviewPage = vsp.PageCount
End Sub
Private Sub cmdPrintPage_Click(ByVal eventSender As System.Object, ByVal eventArgs As System.EventArgs) Handles cmdPrintPage.Click

    On Error Resume Next
    ' Prints only the page now shown, by passing it as both the first and last page.
    vsp.PrintDoc(False, vsp.PreviewPage, vsp.PreviewPage)
End Sub
Private Sub cmdSaveCSV_Click(ByVal eventSender As System.Object, ByVal eventArgs As System.EventArgs) Handles cmdSaveCSV.Click

    On Error GoTo ErrorHandler

    Dim sFileName As String, liLoop As Integer
    Dim SaveFile As New SaveFileDialog
    '=== 讀取檔案名稱
    If fvHeader <> "" Then
        sFileName = fvHeader
        sFileName = Replace(sFileName, "/", "")
    Else
        sFileName = App.EXEName & "報表輸出"
    End If
    sFileName = sFileName & ".csv"
    With SaveFile
        .InitialDirectory = Environment.GetFolderPath(Environment.SpecialFolder.MyDocuments)
        .Filter = "CSV" & _T("檔案", "") & "(*.csv)|*.csv|" & _T("所有檔案", "") & "|*.*"
        .FileName = sFileName
        If .ShowDialog = DialogResult.OK Then
            sFileName = .FileName
        Else
            Exit Sub
        End If
    End With
    ' Fixed cells are included, and text is written in the system default code page, not UTF-8.
    fgList.SaveGrid(sFileName, FileFormatEnum.TextComma, FileFlags.IncludeFixedCells, System.Text.Encoding.Default)

ExitPoint:
    On Error Resume Next
    Exit Sub
ErrorHandler:
    ErrorProc("fmVSPBlank_cmdSaveCSV_Click"): Resume ExitPoint
    Resume Next
End Sub
Private Sub cmdSavePDF_Click(ByVal eventSender As System.Object, ByVal eventArgs As System.EventArgs) Handles cmdSavePDF.Click

    On Error GoTo ErrorHandler
    ' A page narrower than 5000 units is treated as the 8 cm format and refused before any device
    ' is looked up.
    Const MIN8CM_WIDTH = 5000 '8cm報表轉PDF不正確
    Dim sFileName As String, bHaveCutePDF As Boolean, liLoop As Integer
    Dim sPrinter As String, sMsg As String
    '=== 1. 檢查是否為 8公分報表
    If vsp.PageWidth < MIN8CM_WIDTH Then
        sMsg = _T("8cm報表無法轉存PDF檔", "")
        frmMsg.ShowMsg(sMsg, "", False)
        Exit Sub
    End If
    '=== 2. 讀取檔案名稱
    If fvHeader <> "" Then
        sFileName = fvHeader
        sFileName = Replace(sFileName, "/", "")
    Else
        sFileName = GetFileNameNoExt(AppDomain.CurrentDomain.FriendlyName) & _T("報表輸出", "")
    End If
    sFileName = sFileName & ".pdf"
    bHaveCutePDF = False
    ' A device is found only when its name matches exactly, the same test IsPrinterInstalled
    ' makes.
    For liLoop = 0 To (vsp.NDevices - 1)
        sPrinter = vsp.Devices(liLoop)
        If sPrinter = "CutePDF Writer" Then
            bHaveCutePDF = True
            Exit For
        End If
    Next
    If bHaveCutePDF = False Then
        sMsg = _T("PDF轉換器未安裝", "") & "!(CutePDF Writer)"
        MsgBox(sMsg, vbCritical)
        Exit Sub
    End If
    '=== 3. 設定 Printer
    vsp.DocName = sFileName
    vsp.Device = "CutePDF Writer"
    vsp.PrintDoc()
    Exit Sub
ExitPoint:
    On Error Resume Next
    Exit Sub
ErrorHandler:
    ErrorProc("fmVSPBlank_cmdSavePDF_Click"): Resume ExitPoint
    Resume Next
End Sub


Private Sub vsp_EndDocEvent(ByVal eventSender As System.Object, ByVal eventArgs As System.EventArgs) Handles vsp.EndDocEvent
End Sub
Public Sub New()

    ' 此為設計工具所需的呼叫。
    InitializeComponent()
    initForm()
End Sub
''' <summary>
''' Output is opened first, overwriting any existing file. If the input is missing, an empty UTF-8
''' file is left behind and False is returned.
''' </summary>
Private Function ConvReportFile(ByVal psAnsiFile As String, ByVal psUTF8File As String) As Boolean
    '功能:　開啟檔案(ANSI)然後將每一行寫到另一檔案(UTF8)
    On Error GoTo ErrorHandler
    Dim oSr As System.IO.StreamReader, sLine As String, sAQLine As String
    Dim bReturn As Boolean, oSw As System.IO.StreamWriter
    sAQLine = ""
    bReturn = False
    oSw = New System.IO.StreamWriter(psUTF8File, False, System.Text.Encoding.UTF8)
    If FileExists(psAnsiFile) = False Then
        oSw.Close()
        GoTo ExitPoint
    End If
    ' Encoding.Default reads the input in the system ANSI code page. The text is then written back
    ' out as UTF-8.
    oSr = New System.IO.StreamReader(psAnsiFile, System.Text.Encoding.Default)
    While Not oSr.EndOfStream
        sLine = oSr.ReadLine()
        oSw.WriteLine(sLine)
        ' The charset tag goes in only after a line that is exactly "<HEAD>". Lowercase or
        ' indented head tags get no tag.
        If sLine = "<HEAD>" Then
            oSw.WriteLine("<meta charset=" & QuotStr("utf-8", False) & ">")
        End If
    End While
    oSr.Close()
    oSw.Close()
    bReturn = True
ExitPoint:
    On Error Resume Next
    ' After an error this closes whichever streams were opened. Errors from closing an already
    ' closed or never opened stream are ignored.
    oSr.Close() : oSw.Close()
    ConvReportFile = bReturn
    Exit Function
ErrorHandler:
    ErrorProc("ConvReportFile"): Resume ExitPoint
    Resume Next
End Function
Private Sub cmdUpload_Click(ByVal eventSender As System.Object, ByVal eventArgs As System.EventArgs) Handles cmdUpload.Click

    On Error GoTo ErrorHandler
    Dim sMailBody As String, sLastReportFile As String, sAQUploadFile As String
    Dim sMailTo As String, sSubject As String, sMsg As String = ""
    ' The button is hidden so the upload cannot start again while in progress, and it is shown
    ' again at ExitPoint. DoEvents lets the form repaint first.
    cmdUpload.Visible = False
    DoEvents()
    If Not ConvReportFile(gWorkDir & "\ReportUp.html", gWorkDir & "\Report.html") Then
        sMsg = _T("檔案轉換作業失敗", "")
        frmMsg.ShowMsg(sMsg, "", False)
        GoTo ExitPoint
    End If
    DoEvents()
    ' An empty AP7EMail parameter selects the folder copy, and any other value is used as the mail
    ' recipient.
    sMailTo = FitsDB.goFC.Param("AP7EMail", "")
    sLastReportFile = gWorkDir & "\Report.html"
    If sMailTo = "" Then
        sAQUploadFile = getAQUploadFileName()
        If sAQUploadFile = "" Then GoTo ExitPoint
        ' The last argument True overwrites an existing file of the same name in the Upload
        ' folder.
        System.IO.File.Copy(gWorkDir & "\Report.html", App.Path & "\Upload\" & sAQUploadFile, True)
        sMsg = _T("已轉出", "") & sAQUploadFile
        frmMsg.ShowMsg(sMsg, "", False)
        GoTo ExitPoint
    Else
        If fvHeader = "" Then
            sSubject = gStoreID & "_" & _T("報表上傳", "")
        Else
            sSubject = gStoreID & "_" & _T("報表上傳", "") & " " & fvHeader
        End If
        ' The body is the send time as yyyy-MM-dd HH:mm:ss, then fvHeader on the next line. The
        ' converted Report.html is passed as the attachment.
        sMailBody = _T("傳送時間", "") & ": " & Format(Date.Now, "yyyy-MM-dd HH:mm:ss")
        sMailBody = sMailBody & vbCrLf & fvHeader
        If SendAP7Mail(sMailTo, sSubject, sMailBody, sLastReportFile, True) = True Then
            sMsg = _T("傳送OK:", "") & sMailTo
        Else
            sMsg = _T("傳送失敗!", "")
        End If
        frmMsg.ShowMsg(sMsg, "", False)
    End If

ExitPoint:
    On Error Resume Next
    cmdUpload.Visible = True
    Exit Sub
ErrorHandler:
    ErrorProc("cmdUpload_Click"): Resume ExitPoint
    Resume Next
End Sub

End Class
