' The form lets the user step a begin/end date range a month at a time and print two reports on
' the VCardLOG transaction log for that range. The month buttons rewrite both date boxes together,
' so the range runs from the first to the last day of one month. The two report buttons check the
' boxes and build a frmVSPBlank preview on the printer named in the stored settings. They query
' VCardLOG and lay out rows with the "#;" table separator, passing each printed line to AddFGLine
' as well. They then show the preview modally and dispose it in ExitProc on both the normal and
' the error path.
Option Strict Off
Option Explicit On

Imports ADODB
Imports C1.Win.C1FlexGrid
Partial Public Class fmAP306
	Inherits System.Windows.Forms.Form

#Region "月結/月報日期變更"
    Private Sub cmdRight_Click(ByVal eventSender As System.Object, ByVal eventArgs As System.EventArgs) Handles cmdRight.Click
        On Error GoTo ErrHand
        Dim vYM, vSQL, vBeginDate As String
        vSQL = "" : vBeginDate = ""
        ' The first eight characters of the begin date plus "01" give the first day of the shown
        ' month, and one month is then added. The begin day is ignored, so a mid-month begin date
        ' still moves to the first of the next month.
        vYM = LeftFS(txtDateB.Text, 8) & "01" : vYM = DateAdd("m", 1, vYM)
        txtDateB.Text = FormatFS(vYM, gCalendar)

        ' The end date is one month after the new begin date, minus one day: the last day of the
        ' same month, whether it has 28, 29, 30 or 31 days.
        vYM = DateAdd("m", 1, vYM) : vYM = DateAdd("d", -1, vYM)
        txtDateE.Text = FormatFS(vYM, gCalendar)

ExitProc:
        On Error Resume Next
        Exit Sub
ErrHand:
        ErrorProc("cmdRight_Click")
        Resume ExitProc

    End Sub

    Private Sub cmdLeft_Click(ByVal eventSender As System.Object, ByVal eventArgs As System.EventArgs) Handles cmdLeft.Click
        On Error GoTo ErrHand
        Dim vYM As Date
        Dim vSQL, vBeginDate As String
        vSQL = "" : vBeginDate = ""
        ' This is the same month step as cmdRight_Click, but it goes back one month from the first
        ' day of the shown month.
        vYM = DateAdd("m", -1, LeftFS(txtDateB.Text, 8) & "01")
        txtDateB.Text = FormatFS(vYM, gCalendar)

        ' One month on and one day back gives the last day of the new month. For a 31-day month,
        ' first + 1 month - 1 day lands on the 31st.
        vYM = DateAdd("m", 1, vYM) : vYM = DateAdd("d", -1, vYM)
        txtDateE.Text = FormatFS(vYM, gCalendar)

ExitProc:
        On Error Resume Next
        Exit Sub
ErrHand:
        ErrorProc("cmdLeft_Click")
        Resume ExitProc

    End Sub

#End Region

    ''' <summary>
    ''' The monthly report first lists every non-issuing transaction in the range, grouped by card,
    ''' then prints per-type amount totals for the same rows.
    ''' </summary>
    Private Sub cmdPrintIC_Click(ByVal eventSender As System.Object, ByVal eventArgs As System.EventArgs) Handles cmdPrintIC.Click
        On Error GoTo ErrHand

        Dim oPrt As frmVSPBlank
        Dim rs As FitsRS
        Dim sSQL As String = "", vPrtDev As String = ""
        Dim VCardID As String
        Dim vDate, vDateE, sPrinterName As Object
        vDate = txtDateB.Text
        vDateE = txtDateE.Text
        ' The report is abandoned before the preview form exists if either box does not parse as a
        ' date. Any error from Dispose on an unset form is swallowed by ExitProc's Resume Next.
        If Not IsDate(vDate) Or Not IsDate(vDateE) Then Exit Sub

        oPrt = New frmVSPBlank
        ' The printer name comes from the AP7/KP/CPrinter setting. It is applied only if that
        ' printer is installed, otherwise the preview keeps its default device.
        sPrinterName = GetSetting("AP7", "KP", "CPrinter", "")
        If oPrt.IsPrinterInstalled(sPrinterName) Then oPrt.vsp.Device = sPrinterName

        Dim sTable1 As String = "" 'TABLES
        Dim sHead1 As String = "" 'HEAD ROW 1
        Dim sLine As String = ""
        VCardID = ""
        Dim sName As String
        Dim sStr As String = ""
        Dim sTxnKind As Object
        Dim sRemark As String = ""
        Dim sDate As Object
        Dim cTAmt As Object
        Dim iTPoint As Object

        oPrt.fvHeader = _T("IC卡交易月報表")
        oPrt.ResetPage(10)

        With oPrt.vsp
            .TableSep = "#;"  ' {|Col1|Col2|...; ...}  Col1|Col2|..表明Col1佔1行，Col2佔1行...
            .StartDoc()
            ' Narrow paper (width under 8000) gets a 300 left margin, while wider paper is laid
            ' out in two columns.
            If .PaperWidth < 8000 Then
                .MarginLeft = 300
            Else
                .Columns = 2
            End If
            .FontSize = 14
            .FontBold = True
            .TextAlign = VSPrinter8Lib.TextAlignSettings.taCenterMiddle
            .Paragraph = _T("IC卡交易月報表")
            oPrt.AddFGLine(_T("IC卡交易月報表"))

            .TextAlign = VSPrinter8Lib.TextAlignSettings.taLeftMiddle
            .FontBold = False
            .FontSize = 12
            .CurrentY = .CurrentY + 200
            .Paragraph = _T("IC卡交易明細:")
            oPrt.AddFGLine(_T("IC卡交易明細:"))

            .CurrentY = .CurrentY + 100
            .FontSize = 10

            ' Each format cell gives an alignment (< left, ^ centre, > right) and a width. There
            ' are five cells, one per header caption, and every data line must also have five
            ' "#"-separated fields.
            sTable1 = "<950#<650#^600#>700#>700;"
            sHead1 = _T("卡號#日期#類別#金額#餘額;")

            ' Issuing rows are excluded, and the ordering by CardNo then Rno keeps each card's
            ' transactions together in Rno order.
            vSQL = "Select CardNo , TxnDate, TxnType , TxnAmt , TxnPoint, Remark From VCardLOG "
            vSQL = vSQL & " Where TxnDate >= " & goFC.QuotDate(vDate)
            vSQL = vSQL & "   And TxnDate <= " & goFC.QuotDate(vDateE)
            vSQL = vSQL & "   And TxnType <> " & QuotStr(_T("發卡")) & ""
            vSQL = vSQL & " Order by CardNo , Rno "

            rs = goFC.Execute(vSQL)

            .AddTable(sTable1, "", sHead1)
            oPrt.AddFGLine(sHead1)

            Do While Not rs.EOF
                VCardID = rs("cardno") & ""
                sTxnKind = rs("TxnType") & ""
                sDate = rs("TxnDate") & ""
                ' Characters 6 to 10 of the date text are kept. For text laid out as year,
                ' separator, month, separator, day, this leaves only month and day, e.g. "mm/dd".
                sDate = Mid(sDate, 6, 5) '只要月日
                sRemark = rs("Remark") & ""
                cTAmt = ValFS(rs("TxnAmt") & "")
                iTPoint = ValFS(rs("TxnPoint") & "")

                ' When GetCodeDscp finds no description for the type code in VCardLogType, the raw
                ' code is printed instead.
                If Not GetCodeDscp("VCardLogType", sTxnKind, sStr) Then sStr = sTxnKind

                sLine = VCardID & "#"
                sLine = sLine & sDate & "#"
                sLine = sLine & sStr & "#"
                sLine = sLine & cTAmt & "#"
                ' The fifth column is filled from Remark starting at its fifth character. The
                ' first four characters are dropped, and a shorter remark gives an empty cell.
                sLine = sLine & Mid(sRemark, 5) & ";"
                .AddTable(sTable1, sHead1, sLine, , , True)
                oPrt.AddFGLine(sLine)

                rs.MoveNext()
            Loop
            .CurrentY = .CurrentY + 200
            .FontBold = True
            .FontSize = 12
            .Paragraph = _T("IC卡交易總計:")
            oPrt.AddFGLine(_T("IC卡交易總計:"))

            .CurrentY = .CurrentY + 100
            .FontSize = 10
            .FontBold = False
            sTable1 = "^1000#>1100;" 'Tables
            sHead1 = _T("交易別#總金額;")  'Heads
            .AddTable(sTable1, "", sHead1)
            oPrt.AddFGLine(sHead1)

            ' The totals use the same date range and the same issuing exclusion as the detail
            ' query, so each per-type sum matches the rows listed above it.
            vSQL = "Select  TxnType ,sum( TxnAmt) as TAmt ,sum( TxnPoint) as TPoint From VCardLOG "
            vSQL = vSQL & " Where TxnDate >= " & goFC.QuotDate(vDate)
            vSQL = vSQL & "   and TxnDate <= " & goFC.QuotDate(vDateE)
            vSQL = vSQL & "   And TxnType <> " & QuotStr(_T("發卡"))
            vSQL = vSQL & " Group by TxnType "
            vSQL = vSQL & " Order by TxnType "

            rs = goFC.Execute(vSQL)

            Do While Not rs.EOF
                sTxnKind = rs("TxnType") & ""
                cTAmt = ValFS(rs("TAmt") & "")
                iTPoint = ValFS(rs("TPoint") & "")

                If Not GetCodeDscp("VCardLogType", sTxnKind, sStr) Then sStr = sTxnKind

                ' Only the type description and the summed amount are printed, and the two fields
                ' match the two-cell totals format set just above.
                sLine = sStr & "#"
                sLine = sLine & cTAmt & ";"
                .AddTable(sTable1, sHead1, sLine, , , True)
                oPrt.AddFGLine(sLine)

                rs.MoveNext()
            Loop

            ' EndDoc closes the document before the preview is shown, and no more output can be
            ' added after this.
            .EndDoc()
        End With

        oPrt.ShowDialog()

ExitProc:
        On Error Resume Next
        oPrt.Dispose()

        Exit Sub
ErrHand:
        ErrorProc("cmdPrintIC_Click")
        Resume ExitProc
    End Sub

    ''' <summary>
    ''' The per-card report walks each distinct card that has log rows in the range, with issuing
    ''' rows included since no type filter is applied. For each card it prints a heading with the
    ''' customer name, then its rows ordered by type and date, then a subtotal.
    ''' </summary>
    Private Sub cmdICCard_Click(ByVal eventSender As System.Object, ByVal eventArgs As System.EventArgs) Handles cmdICCard.Click
        On Error GoTo ErrHand

        Dim oPrt As frmVSPBlank
        Dim rs, rs1 As FitsRS
        Dim sSQL As String = "", sPrtDev As String = ""
        Dim VCardID As String
        Dim vDate, vDateE, sPrinterName As Object
        vDate = txtDateB.Text
        vDateE = txtDateE.Text
        If Not IsDate(vDate) Or Not IsDate(vDateE) Then Exit Sub

        oPrt = New frmVSPBlank
        sPrinterName = GetSetting("AP7", "KP", "CPrinter", "")
        If oPrt.IsPrinterInstalled(sPrinterName) Then oPrt.vsp.Device = sPrinterName

        VCardID = ""
        Dim sTable1 As String 'TABLES
        Dim sHead1 As String 'HEAD ROW 1
        Dim sLine As String = ""
        Dim sStr As String = ""
        Dim sTxnKind As String = ""
        Dim sRemark As String = ""
        Dim cTAmt, sDate As Object
        Dim cSAmt, sName As Object
        Dim iTPoint As Integer = 0
        Dim iSPoint As Integer = 0

        oPrt.fvHeader = _T("IC卡交易統計表(卡別)")
        oPrt.ResetPage(10)

        With oPrt.vsp
            .TableSep = "#;"  ' {|Col1|Col2|...; ...}  Col1|Col2|..表明Col1佔1行，Col2佔1行...
            .StartDoc()
            If .PaperWidth < 8000 Then
                .MarginLeft = 300
            Else
                .Columns = 2
            End If
            .FontSize = 14
            .FontBold = True
            .TextAlign = VSPrinter8Lib.TextAlignSettings.taCenterMiddle
            .Paragraph = _T("IC卡交易統計表(卡別)")
            oPrt.AddFGLine(_T("IC卡交易統計表(卡別)"))

            .TextAlign = VSPrinter8Lib.TextAlignSettings.taLeftMiddle
            .FontBold = False

            sTable1 = "<700#<650#^600#>700#<800;"
            sHead1 = _T("類別#日期#點數#金額#備註;")

            vSQL = "Select Distinct CardNo From VCardLOG "
            vSQL = vSQL & " Where TxnDate >= " & goFC.QuotDate(vDate)
            vSQL = vSQL & "   And TxnDate <= " & goFC.QuotDate(vDateE)
            vSQL = vSQL & " Order by CardNo "

            rs = goFC.Execute(vSQL)

            Do While Not rs.EOF
                VCardID = rs("cardno") & ""
                ' The point and amount subtotals restart for each card.
                iSPoint = 0 : cSAmt = 0

                'Get Cust Name
                sName = ""
                ' The card number is looked up as a customer number. The name is added in
                ' parentheses only when a Cust row is found.
                vSQL = "Select CustName From Cust Where CustNo = " & QuotStr(VCardID)
                rs1 = goFC.Execute(vSQL)
                If Not rs1.EOF Then sName = rs1("CustName") & ""

                .FontSize = 12
                .CurrentY = .CurrentY + 200
                sLine = "IC卡號: " & VCardID
                If sName <> "" Then sLine = sLine & "(" & sName & ")"
                .Paragraph = sLine
                oPrt.AddFGLine(sLine)

                .CurrentY = .CurrentY + 100
                .FontSize = 10
                vSQL = "Select TxnType , TxnDate, TxnAmt , TxnPoint, Remark From VCardLOG "
                vSQL = vSQL & " Where TxnDate >= " & goFC.QuotDate(vDate)
                vSQL = vSQL & "   And TxnDate <= " & goFC.QuotDate(vDateE)
                vSQL = vSQL & "   And CardNo = " & QuotStr(VCardID)
                ' Ordering by TxnType first groups each card's rows by type, then by date and Rno
                ' within each type.
                vSQL = vSQL & " Order by TxnType , TxnDate, Rno "
                rs1 = goFC.Execute(vSQL)

                .AddTable(sTable1, "", sHead1)
                oPrt.AddFGLine(sHead1)
                Do While Not rs1.EOF
                    sTxnKind = rs1("TxnType") & ""
                    sRemark = rs1("Remark") & ""
                    cTAmt = ValFS(rs1("TxnAmt") & "")
                    ' CInt rounds fractional points to the nearest integer. A value outside the
                    ' Integer range raises an error, which ends the whole report through ErrHand.
                    iTPoint = CInt(ValFS(rs1("TxnPoint") & ""))
                    sDate = rs1("TxnDate") & ""
                    sDate = Mid(sDate, 6, 5) '只要月日
                    ' The running totals add every row, signed as stored. For example, amounts 100
                    ' and -30 leave a subtotal of 70.
                    cSAmt = cSAmt + cTAmt
                    iSPoint = iSPoint + iTPoint

                    If Not GetCodeDscp("VCardLogType", sTxnKind, sStr) Then sStr = sTxnKind

                    If iTPoint = 0 Then iTPoint = 0

                    sLine = sStr & "#"
                    sLine = sLine & sDate & "#"

                    ' A zero point value prints as an empty cell, so only non-zero points appear
                    ' in the points column.
                    If iTPoint = 0 Then sLine = sLine & "" & "#" Else sLine = sLine & CStr(iTPoint) & "#"
                    sLine = sLine & cTAmt & "#"

                    sLine = sLine & Mid(sRemark, 5) & ";"
                    .AddTable(sTable1, sHead1, sLine, , , True)
                    oPrt.AddFGLine(sLine)

                    rs1.MoveNext()
                Loop
                ' The subtotal row keeps the five-column layout: the caption, an empty date cell,
                ' the point total (empty when zero, as in detail rows), the amount total and an
                ' empty remark.
                If iSPoint = 0 Then
                    sLine = _T("小計##") & "#" & cSAmt & "#;"
                Else
                    sLine = _T("小計##") & CStr(iSPoint) & "#" & cSAmt & "#;"
                End If

                '總金額
                .AddTable(sTable1, sHead1, sLine, , , True)
                oPrt.AddFGLine(sLine)

                rs.MoveNext()
            Loop
            .EndDoc()
        End With

        ' The preview is shown modally, so the form is disposed only after the user closes it.
        oPrt.ShowDialog()

ExitProc:
        On Error Resume Next
        oPrt.Dispose()
        Exit Sub
ErrHand:
        ErrorProc("cmdICCard_Click")
        Resume ExitProc

    End Sub
End Class
