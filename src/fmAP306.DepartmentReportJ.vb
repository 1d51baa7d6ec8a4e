' Builds the landscape "(J)" department report for the date range in txtDateB and txtDateE. It
' first fills the hidden grid fgReport2, then prints it through a frmVSPBlank preview form. The
' grid has one column per KPTYPE code plus customer-count, service and total columns, and one row
' per calendar day followed by a totals row and a percentage row. Daily sums from ORDERI (joined
' to Ocheck) and from Ocheck itself are added into the matching day row, its total cell and the
' totals row as each record is read. The grid is then copied row by row into a VSPrinter table,
' and a second table splits the period total by ItemCodeType categories, with two registry flags
' and gvSetOrderItemCode changing which sums are taken.
Option Strict Off
Option Explicit On

Imports C1.Win.C1FlexGrid

Partial Public Class fmAP306
    Inherits System.Windows.Forms.Form
    Private Sub cmdPrintJ_Click(ByVal eventSender As System.Object, ByVal eventArgs As System.EventArgs) Handles cmdPrintJ.Click
        ' Any runtime error jumps to PROC_ERR, which reports through ErrorProc and leaves through
        ' PROC_EXIT without showing the preview. This includes CDate failing on date text it
        ' cannot parse.
        On Error GoTo PROC_ERR
        Dim RS As FitsRS, RS2 As FitsRS
        Dim vDate As String, vData As Object
        Dim i As Integer, j As Integer
        Dim vOPDate As Object, vAmt As Object, vSumAmt As Object, vCustTotal As Object
        Dim oDate As Date
        Dim vDateB As String, vDateE As String
        Dim vDept As Object, vDscp As Object
        Dim vRate As Object
        Dim vTableFmt As String, vTable As String, vTableLineFmt As String
        Dim vSumQty As Object
        Dim frm2 As frmVSPBlank
        Dim nFreeAmt As Object, vNoDiscountDetail As Object
        Dim vTitle As Object, vTitle2 As Object
        Dim vSumCust As Object, vSumService As Object, sumSum As Object
        Dim vFontSize As Object

        ' The flags come from the VB registry settings under AP7/AP301, and a missing value reads
        ' as "" and so counts as "N". When nFreeAmt is "Y", items whose Amt is 0 are added back at
        ' Qty times Price in every amount query below.
        If GetSetting("AP7", "AP301", "chkFreeAmt2", "") = "Y" Then nFreeAmt = "Y" Else nFreeAmt = "N"
        If GetSetting("AP7", "AP301", "chkNoDiscountDetail", "") = "Y" Then vNoDiscountDetail = "Y" Else vNoDiscountDetail = "N"

        vDateB = txtDateB.Text
        vDateE = txtDateE.Text

        ' Clearing rows and columns first means every click rebuilds the grid from scratch, so
        ' sums from an earlier run never carry over.
        fgReport2.Rows = 0
        fgReport2.Cols = 0

        vSQL = "Select Count(*) as Cnt From xxcode "
        vSQL = vSQL & " Where CodeType = 'KPTYPE'"
        RS = goFC.Execute(vSQL)
        ' The column count is the KPTYPE count plus five. Column 0 holds the full date, column 1
        ' the day of month, column 2 customers, then one column per KPTYPE, then service and
        ' total. With 4 codes, Cols is 9, service sits in column 7 and the total in column 8.
        If RS.EOF Then i = 0 Else i = ValFS(RS("Cnt") & "")
        fgReport2.Cols = i + 5

        vSQL = "Select Code , Dscp From xxcode "
        vSQL = vSQL & " Where CodeType = 'KPTYPE'"
        vSQL = vSQL & " Order by Code "
        RS = goFC.Execute(vSQL)
        ' Each header line starts with two tabs, so after the added tab the first code lands in
        ' column 3. Row 0 gets the codes, which the amount loop later reads back as query keys,
        ' and row 1 gets the descriptions used as printed headings.
        vTitle = vbTab & vbTab
        vTitle2 = vbTab & vbTab & _T("客數")
        Do While Not RS.EOF
            vDept = RS("Code") & ""
            vDscp = RS("Dscp") & ""
            vTitle = vTitle & vbTab & vDept
            vTitle2 = vTitle2 & vbTab & vDscp
            RS.MoveNext()
        Loop
        fgReport2.AddItem(vTitle)
        fgReport2.AddItem(vTitle2 & vbTab & _T("服務費") & vbTab & _T("合計"))  '# 7/13 Bug #4184 增加服務費欄位

        ' Adds one row per day from the start to the end date inclusive. Column 0 gets the date in
        ' gCalendar format, which is the key FindRow later matches, and column 1 gets the day
        ' number. If the start is after the end, no day rows are added.
        oDate = CDate(vDateB)
        Do While oDate <= CDate(vDateE)
            vDate = FormatFS(oDate, gCalendar) & vbTab & DateAndTime.Day(oDate)
            fgReport2.AddItem(vDate)
            oDate = DateAdd(DateInterval.Day, 1, oDate)
        Loop
        ' The totals row and the ratio row are always the last two, so Rows - 2 and Rows - 1
        ' address them throughout the method.
        fgReport2.AddItem(vbTab & _T("合計"))
        fgReport2.AddItem(vbTab & _T("比率"))

        ' Columns 3 to Cols - 3 are exactly the KPTYPE columns, and each column's code is read
        ' back from header row 0.
        For i = 3 To fgReport2.Cols - 3
            vDept = fgReport2(0, i)
            vSQL = ""
            vSQL = vSQL & "SELECT i.OPDate  , Sum(i.Amt) as SumAmt "
            vSQL = vSQL & "  FROM ORDERI i Left Join Ocheck c "
            vSQL = vSQL & "    on i.RefCheckNo = c.CheckNo"
            ' The range and BillTime filters are on the Ocheck side, so only items whose check
            ' matches and has a non-empty BillTime are counted, even though the join is a left
            ' join. Rows are still grouped by the item's own OPDate.
            vSQL = vSQL & " Where c.OPDate >= " & goFC.QuotDate(vDateB)            '#3291
            vSQL = vSQL & "   And c.OPDate <= " & goFC.QuotDate(vDateE)            '#3291
            vSQL = vSQL & "   AND c.BillTime <> '' "        '#3251
            vSQL = vSQL & "   AND i.RefKPType = " & QuotStr(vDept)      '#3251
            vSQL = vSQL & "   AND i.Price >= 0 "            '#3251
            vSQL = vSQL & " Group by i.OPDate "
            RS = goFC.Execute(vSQL)
            Do While Not RS.EOF
                vOPDate = RS("OPDate") & ""
                If vOPDate <> "" Then vOPDate = FormatFS(vOPDate, gCalendar)
                vAmt = ValFS(RS("SumAmt") & "")
                ' FindRow searches column 0 from row 2 for the formatted date and returns -1 when
                ' nothing matches. The j > 1 test therefore drops dates that have no day row and
                ' never touches the two header rows.
                j = fgReport2.FindRow(vOPDate, 2, 0)
                If j > 1 Then
                    ' Each amount is added in four places: the day cell, that day's total column,
                    ' the KPTYPE's totals-row cell and the grand total cell. This keeps row and
                    ' column totals consistent without a second pass.
                    fgReport2(j, i) = ValFS(fgReport2(j, i)) + vAmt
                    fgReport2(j, fgReport2.Cols - 1) = ValFS(fgReport2(j, fgReport2.Cols - 1)) + vAmt    '合計欄位
                    fgReport2(fgReport2.Rows - 2, i) = ValFS(fgReport2(fgReport2.Rows - 2, i)) + vAmt
                    fgReport2(fgReport2.Rows - 2, fgReport2.Cols - 1) = ValFS(fgReport2(fgReport2.Rows - 2, fgReport2.Cols - 1)) + vAmt    '合計欄位
                End If
                RS.MoveNext()
            Loop
            ' Zero-amount items are valued at list price and added to the same cells. A day
            ' holding one free item of Qty 2 at Price 50 gains 100 in its KPTYPE column and in its
            ' total.
            If nFreeAmt = "Y" Then  '#3112
                vSQL = ""
                vSQL = vSQL & "SELECT i.OPDate  , Sum(i.Qty * i.Price) as SumAmt "
                vSQL = vSQL & "  FROM ORDERI i Left Join Ocheck c "
                vSQL = vSQL & "    on i.RefCheckNo = c.CheckNo"
                vSQL = vSQL & " Where c.OPDate >= " & goFC.QuotDate(vDateB)            '#3291
                vSQL = vSQL & "   And c.OPDate <= " & goFC.QuotDate(vDateE)            '#3291
                vSQL = vSQL & "   AND c.BillTime <> '' "        '#3251
                vSQL = vSQL & "   AND i.RefKPType = " & QuotStr(vDept)      '#3112
                vSQL = vSQL & "   AND i.Price >= 0 "            '#3251
                vSQL = vSQL & "   AND i.Amt = 0 "          '#3112
                vSQL = vSQL & " Group by i.OPDate "     '#3112
                RS = goFC.Execute(vSQL)
                Do While Not RS.EOF
                    vOPDate = RS("OPDate") & ""
                    If vOPDate <> "" Then vOPDate = FormatFS(vOPDate, gCalendar)
                    vAmt = ValFS(RS("SumAmt") & "")
                    j = fgReport2.FindRow(vOPDate, 2, 0)
                    If j > 1 Then
                        fgReport2(j, i) = ValFS(fgReport2(j, i)) + vAmt
                        fgReport2(j, fgReport2.Cols - 1) = ValFS(fgReport2(j, fgReport2.Cols - 1)) + vAmt    '合計欄位
                        fgReport2(fgReport2.Rows - 2, i) = ValFS(fgReport2(fgReport2.Rows - 2, i)) + vAmt
                        fgReport2(fgReport2.Rows - 2, fgReport2.Cols - 1) = ValFS(fgReport2(fgReport2.Rows - 2, fgReport2.Cols - 1)) + vAmt    '合計欄位
                    End If
                    RS.MoveNext()
                Loop
            End If
        Next

        ' Column 2 holds customer counts taken from Ocheck. They are written, not added, and go
        ' into the totals row but not into the total column or the ratios.
        i = 2
        '以 OCheck 計算 CustTotal , 以免售商品 ItemCount 計算
        vSQL = "select opdate , sum(CustTotal) as CustTotal, Count(CheckNo) as CheckCount from ocheck "     '#3347
        vSQL = vSQL & " Where OPDate >= " & goFC.QuotDate(vDateB)
        vSQL = vSQL & "   And OPDate <= " & goFC.QuotDate(vDateE)
        vSQL = vSQL & "   AND BillTime <> '' "      '#4198
        vSQL = vSQL & "   AND CheckAmt >= 0 "          '#4201
        vSQL = vSQL & "   AND DelMark <> 'X' "         '#4692
        vSQL = vSQL & " Group by Opdate "
        RS = goFC.Execute(vSQL)
        vSumCust = 0
        Do While Not RS.EOF
            vOPDate = RS("OPDate") & ""
            vOPDate = FormatFS(vOPDate, gCalendar)
            vCustTotal = ValFS(RS("CustTotal") & "")

            ' When a day's CustTotal sums to 0 but checks exist, the number of checks is used
            ' instead, so a day of 12 checks with no customer count shows 12.
            If vCustTotal = 0 Then      '#3347
                If ValFS(RS("CheckCount") & "") > 0 Then
                    vCustTotal = ValFS(RS("CheckCount") & "")
                End If
            End If
            vSumCust = vSumCust + vCustTotal

            j = fgReport2.FindRow(vOPDate, 2, 0)
            If j > 1 Then
                fgReport2(j, i) = vCustTotal
            End If
            RS.MoveNext()
        Loop
        fgReport2(fgReport2.Rows - 2, i) = ValFS(vSumCust)

        ' Service is taken per day from Ocheck into column Cols - 2 and fed into the day totals
        ' and the grand total, the same way as the KPTYPE amounts. vSumService also keeps the
        ' period total for the category table later on.
        i = fgReport2.Cols - 2
        vSQL = "select opdate , sum(Service) as SumAmt from ocheck "
        vSQL = vSQL & " Where OPDate >= " & goFC.QuotDate(vDateB)
        vSQL = vSQL & "   And OPDate <= " & goFC.QuotDate(vDateE)
        vSQL = vSQL & "   AND BillTime <> '' "      '#4198
        vSQL = vSQL & " Group by opdate "
        RS = goFC.Execute(vSQL)
        vSumService = 0
        Do While Not RS.EOF
            vOPDate = RS("OPDate") & ""
            vOPDate = FormatFS(vOPDate, gCalendar)
            vAmt = ValFS(RS("SumAmt") & "")
            vSumService = vSumService + vAmt
            j = fgReport2.FindRow(vOPDate, 2, 0)
            If j > 1 Then
                fgReport2(j, i) = ValFS(fgReport2(j, i)) + vAmt
                fgReport2(j, fgReport2.Cols - 1) = ValFS(fgReport2(j, fgReport2.Cols - 1)) + vAmt    '合計欄位
                fgReport2(fgReport2.Rows - 2, i) = ValFS(fgReport2(fgReport2.Rows - 2, i)) + vAmt
                fgReport2(fgReport2.Rows - 2, fgReport2.Cols - 1) = ValFS(fgReport2(fgReport2.Rows - 2, fgReport2.Cols - 1)) + vAmt    '合計欄位
            End If
            RS.MoveNext()
        Loop

        ' Ratios are worked out from the raw sums before the formatting loops below turn the cells
        ' into display strings. Each rate is rounded to one decimal: 1234 out of 5000 gives
        ' Int(246.8 + 0.5) / 10 = 24.7. The total column gets 100 whenever the grand total is not
        ' 0.
        vSumAmt = ValFS(fgReport2(fgReport2.Rows - 2, fgReport2.Cols - 1))  '金額總計
        For i = 3 To fgReport2.Cols - 1
            vAmt = ValFS(fgReport2(fgReport2.Rows - 2, i))
            If vSumAmt = 0 Then
                vRate = 0
            Else
                vRate = Int(vAmt * 1000 / vSumAmt + 0.5) / 10  '#4404
            End If
            ' A zero rate leaves the cell blank instead of showing 0%.
            If vRate <> 0 Then
                fgReport2(fgReport2.Rows - 1, i) = vRate & "%"
            End If
        Next
        ' Formatting with gAmtFmt covers only the total column of the day and totals rows, plus
        ' the KPTYPE and service cells of the totals row. Day cells in the KPTYPE columns print as
        ' plain numbers.
        For i = 2 To fgReport2.Rows - 2
            fgReport2(i, fgReport2.Cols - 1) = FormatFS(ValFS(fgReport2(i, fgReport2.Cols - 1)), gAmtFmt)
        Next
        For i = 3 To fgReport2.Cols - 2
            fgReport2(fgReport2.Rows - 2, i) = FormatFS(ValFS(fgReport2(fgReport2.Rows - 2, i)), gAmtFmt)
        Next

        '<=== 列印  MSHFlexGrid 資料
        frm2 = New frmVSPBlank
        With frm2
            ' The header text ends with the range as yyyyMMdd-yyyyMMdd.
            .fvHeader = _T("橫式部門統計表") & "(J)" & FormatFS(vDateB, "yyyyMMdd") & "-" & FormatFS(vDateE, "yyyyMMdd")
            .fvProgID = App.EXEName & "(J)"
            vTableFmt = ""
            vTable = ""
            vTableLineFmt = ""
            vTable = ""
            ' In the VSPrinter format string, columns are separated by "#", and each starts with
            ' "<", ">" or "^" for left, right or centre alignment, followed by the column width.
            ' Column 0 is never printed because both loops start at 1, so the full date serves
            ' only as the FindRow key. Reports of more than 16 columns use narrower fixed widths.
            If fgReport2.Cols > 16 Then
                For i = 1 To fgReport2.Cols - 1
                    Select Case i
                        Case 1
                            vTableFmt = "<900"
                            vTable = fgReport2(1, i)
                        Case 2
                            vTableFmt = vTableFmt & "#>650"
                            vTable = vTable & "#" & fgReport2(1, i)
                        Case 3
                            vTableFmt = vTableFmt & "#>1000"
                            vTable = vTable & "#" & fgReport2(1, i)
                        Case fgReport2.Cols - 1 '合計
                            vTableFmt = vTableFmt & "#>1000"
                            vTable = vTable & "#" & fgReport2(1, i)
                        Case Else
                            vTableFmt = vTableFmt & "#>950"
                            vTable = vTable & "#" & fgReport2(1, i)
                    End Select
                Next
            Else
                For i = 1 To fgReport2.Cols - 1

                    ' Select Case takes the first matching case, so fixed numbers win over
                    ' positions counted from the right. With one KPTYPE, Cols is 6, so columns 3,
                    ' 4 and 5 get the Case 3, 4 and 5 widths instead of the Cols - 3, Cols - 2 and
                    ' Cols - 1 ones.
                    Select Case i
                        Case 1
                            vTableFmt = "^650"
                            vTable = fgReport2(1, i)
                        Case 2
                            ' When customer counts are not wanted, the column stays in the format
                            ' to match the data rows that still carry it. Its width of 1 leaves it
                            ' practically invisible.
                            If chk_J_CustTotal.Checked Then   '#3347
                                vTableFmt = vTableFmt & "#>700"
                            Else
                                '#4527 column width is too narrow, cause of error
                                vTableFmt = vTableFmt & "#1"
                            End If
                            vTable = vTable & "#" & fgReport2(1, i)
                        Case 3
                            vTableFmt = vTableFmt & "#>1300"
                            vTable = vTable & "#" & fgReport2(1, i)
                        Case 4
                            vTableFmt = vTableFmt & "#>1300"
                            vTable = vTable & "#" & fgReport2(1, i)
                        Case 5
                            vTableFmt = vTableFmt & "#>1150"
                            vTable = vTable & "#" & fgReport2(1, i)
                        Case 6
                            vTableFmt = vTableFmt & "#>1150"
                            vTable = vTable & "#" & fgReport2(1, i)
                        Case 8
                            vTableFmt = vTableFmt & "#>1150"
                            vTable = vTable & "#" & fgReport2(1, i)
                        Case fgReport2.Cols - 3
                            vTableFmt = vTableFmt & "#>900"         '#4329
                            vTable = vTable & "#" & fgReport2(1, i)
                        Case fgReport2.Cols - 2
                            vTableFmt = vTableFmt & "#>1150"
                            vTable = vTable & "#" & fgReport2(1, i)
                        Case fgReport2.Cols - 1 '合計
                            vTableFmt = vTableFmt & "#>1450"        '#3915
                            vTable = vTable & "#" & fgReport2(1, i)
                        Case Else
                            vTableFmt = vTableFmt & "#>1050"        '#3915
                            vTable = vTable & "#" & fgReport2(1, i)
                    End Select
                Next
            End If
            ' The trailing ":" closes the format and the trailing ";" closes the header row. This
            ' matches the TableSep "#;" set below, where "#" splits cells and ";" ends a row.
            vTableFmt = vTableFmt & ":"
            vTable = vTable & ";"

            vTableLineFmt = Replace(vTableFmt, ">", "^")
            ' ResetPage is given the grid's column count before the document starts.
            .ResetPage(fgReport2.Cols)
            With .vsp
                .Orientation = VSPrinter8Lib.OrientationSettings.orLandscape
                .MarginBottom = 700
                .MarginTop = 700
                .MarginLeft = 700
                .MarginRight = 700
                .TableSep = "#;"
                ' StartDoc opens the document that EndDoc later closes. Every text or table line
                ' printed in between is also passed to frm2.AddFGLine with the same string.
                .StartDoc()
                .FontSize = 12
                .FontBold = True
                .TextAlign = VSPrinter8Lib.TextAlignSettings.taRightTop
                vData = gStoreID & _T("橫式部門統計表")
                .Paragraph = vData
                frm2.AddFGLine(vData)
                .TextAlign = VSPrinter8Lib.TextAlignSettings.taCenterMiddle
                .FontSize = 11
                .FontBold = True
                vData = _T("查詢日期: ") & txtDateB.Text & " - " & txtDateE.Text
                .CtlText = vData
                frm2.AddFGLine(vData)
                .TextAlign = VSPrinter8Lib.TextAlignSettings.taLeftBottom
                vData = App.EXEName & _T(" - 表(J)")
                .Paragraph = vData
                frm2.AddFGLine(vData)
                .TextAlign = VSPrinter8Lib.TextAlignSettings.taJustMiddle
                .LineSpacing = 110
                .SpaceBefore = 70
                .FontBold = False
                ' Grids of 16 columns or more print at size 11, others at 12. The size is
                ' reapplied on each row because the totals row changes the font and spacing.
                If fgReport2.Cols >= 16 Then
                    vFontSize = 11
                Else
                    vFontSize = 12
                End If
                .FontSize = vFontSize
                .AddTable(vTableFmt, " ", vTable, " ", Color.Yellow, True)
                frm2.AddFGLine(vTable)
                ' Rows 2 to the end are the day rows, the totals row and the ratio row. Each is
                ' rebuilt from column 1 onward as a "#"-joined string closed by ";".
                For j = 2 To fgReport2.Rows - 1
                    .LineSpacing = 110
                    .SpaceBefore = 70
                    .FontBold = False
                    .FontSize = vFontSize
                    vData = ""
                    For i = 1 To fgReport2.Cols - 1
                        If vData = "" Then
                            vData = fgReport2(j, i)
                        Else
                            vData = vData & "#" & fgReport2(j, i)
                        End If
                    Next
                    vData = vData & ";"
                    If j = fgReport2.Rows - 1 Then .FontBold = False    '比率
                    ' The totals row prints bold, with wider spacing and the &HC0FFFF body colour,
                    ' while the other rows get a blank body colour.
                    If j = fgReport2.Rows - 2 Then  '合計
                        .FontBold = True
                        .LineSpacing = 125
                        .SpaceBefore = 90
                        .AddTable(vTableFmt, vTable, vData, Color.Yellow, &HC0FFFF, True)
                        frm2.AddFGLine(vData)
                    Else
                        .AddTable(vTableFmt, vTable, vData, Color.Yellow, " ", True)
                        frm2.AddFGLine(vData)
                    End If

                Next
                frm2.AddFGLine("")
                ' A 200-unit gap separates the two tables, and a new page starts when the cursor
                ' is already below 7000, so the category table does not begin at the foot of the
                ' page.
                .CurrentY = .CurrentY + 200
                If .CurrentY > 7000 Then .NewPage()
                .FontSize = 12
                .FontBold = False
                .TextAlign = VSPrinter8Lib.TextAlignSettings.taCenterMiddle

                ' The category table uses its own period total: all item amounts except KPTYPE
                ' 'NI', plus the service total, plus free items at list price when nFreeAmt is
                ' "Y". This total, not the grid's grand total, is the base for every category rate
                ' and for the remaining row.
                vSQL = "SELECT Sum(i.Qty) as SumQty, Sum(i.Amt) as SumAmt "
                vSQL = vSQL & "  FROM ORDERI i Left Join Ocheck c "
                vSQL = vSQL & "    on i.RefCheckNo = c.CheckNo"
                vSQL = vSQL & " Where c.OPDate >= " & goFC.QuotDate(vDateB)        '#3291
                vSQL = vSQL & "   And c.OPDate <= " & goFC.QuotDate(vDateE)        '#3291
                vSQL = vSQL & "   AND c.BillTime <> '' "    '#3251
                vSQL = vSQL & "   AND i.RefKPType <> 'NI' " '#1646
                vSQL = vSQL & "   AND i.Price >= 0 "        '#3251
                RS = goFC.Execute(vSQL)

                ' An aggregate query without GROUP BY returns one row even when nothing matches,
                ' which is why the sum is read without an EOF test.
                vSumAmt = ValFS(RS("SumAmt") & "") + vSumService     '#4558 + Service

                If nFreeAmt = "Y" Then  '#3112
                    vSQL = "SELECT Sum(i.Qty * i.Price) as SumAmt "
                    vSQL = vSQL & "  FROM ORDERI i Left Join Ocheck c "
                    vSQL = vSQL & "    on i.RefCheckNo = c.CheckNo"
                    vSQL = vSQL & " Where c.OPDate >= " & goFC.QuotDate(vDateB)    '#3291
                    vSQL = vSQL & "   And c.OPDate <= " & goFC.QuotDate(vDateE)    '#3291
                    vSQL = vSQL & "   AND c.BillTime <> '' "    '#3251
                    vSQL = vSQL & "   AND i.RefKPType <> 'NI' " '#1646
                    vSQL = vSQL & "   AND i.Price >= 0 "    '#3251
                    vSQL = vSQL & "   AND i.Amt = 0 "       '#3112
                    RS = goFC.Execute(vSQL)

                    vSumAmt = vSumAmt + ValFS(RS("SumAmt") & "")
                End If

                vSQL = ""
                vSQL = vSQL & "SELECT * From xxCODE "
                vSQL = vSQL & " Where CodeType = 'ItemCodeType' "
                vSQL = vSQL & " Order By Code "
                RS = goFC.Execute(vSQL)
                ' Without any ItemCodeType codes, the category table is skipped entirely.
                If RS.EOF Then
                Else
                    vTableFmt = "^1100#>1600#>1000;"
                    vTable = _T("部門別#金額#比率;")
                    .AddTable(vTableFmt, "", vTable)
                    frm2.AddFGLine(vTable)
                    sumSum = 0
                    Do While Not RS.EOF
                        ' The category's description text, not its code, is what gets matched
                        ' against itemCode.
                        vDept = RS("Dscp") & ""
                        ' With gvSetOrderItemCode "Y", the item carries its own itemCode and is
                        ' dated through its check. Otherwise, the code is looked up in MENUITEM by
                        ' TypeNo and ItemName, the item's own OPDate is used for dating, and any
                        ' item with a non-empty RefCheckNo is counted.
                        If gvSetOrderItemCode = "Y" Then
                            vSQL = "SELECT Sum(i.Qty) as SumQty, Sum(i.Amt) as SumAmt "
                            vSQL = vSQL & "  FROM ORDERI i Left Join Ocheck c "
                            vSQL = vSQL & "    on i.RefCheckNo = c.CheckNo"
                            vSQL = vSQL & " Where c.OPDate >= " & goFC.QuotDate(vDateB)        '#3291
                            vSQL = vSQL & "   And c.OPDate <= " & goFC.QuotDate(vDateE)        '#3291
                            vSQL = vSQL & "   AND c.BillTime <> '' "    '#3251
                            vSQL = vSQL & "   AND i.RefKPType <> 'NI' " '#1646
                            vSQL = vSQL & "   AND i.Price >= 0 "        '#3251
                            vSQL = vSQL & "   AND i.itemCode = " & QuotStr(vDept)
                        Else
                            vSQL = "SELECT Sum(i.Qty) as SumQty, Sum(i.Amt) as SumAmt "
                            vSQL = vSQL & "  FROM ORDERI i Left Join MENUITEM mi "
                            vSQL = vSQL & "    on i.TypeNo = mi.TypeNo and i.ItemName = mi.ItemName"
                            vSQL = vSQL & " Where i.OPDate >= " & goFC.QuotDate(vDateB)
                            vSQL = vSQL & "   And i.OPDate <= " & goFC.QuotDate(vDateE)
                            vSQL = vSQL & "   AND i.RefKPType <> 'NI' " '#1446
                            vSQL = vSQL & "   AND i.RefCheckNo <> '' "  '#1543
                            vSQL = vSQL & "   AND i.Price >= 0 " '#2164
                            vSQL = vSQL & "   AND mi.itemCode = " & QuotStr(vDept)
                        End If

                        RS2 = goFC.Execute(vSQL)
                        vSumQty = ValFS(RS2("SumQty") & "")
                        vAmt = ValFS(RS2("SumAmt") & "")

                        If nFreeAmt = "Y" Then  '#3112
                            If gvSetOrderItemCode = "Y" Then
                                vSQL = "SELECT Sum(i.Qty * i.Price) as SumAmt "
                                vSQL = vSQL & "  FROM ORDERI i Left Join Ocheck c "
                                vSQL = vSQL & "    on i.RefCheckNo = c.CheckNo"
                                vSQL = vSQL & " Where c.OPDate >= " & goFC.QuotDate(vDateB) '3291
                                vSQL = vSQL & "   And c.OPDate <= " & goFC.QuotDate(vDateE) '3291
                                vSQL = vSQL & "   AND c.BillTime <> '' "        '#3251
                                vSQL = vSQL & "   AND i.RefKPType <> 'NI' "     '#1646
                                vSQL = vSQL & "   AND i.Price >= 0 "            '#3251
                                vSQL = vSQL & "   AND i.itemCode = " & QuotStr(vDept)
                                vSQL = vSQL & "   AND i.Amt = 0 "      '#3112
                            Else
                                vSQL = ""
                                vSQL = vSQL & "SELECT Sum(Qty * Price) as SumAmt "
                                vSQL = vSQL & "  FROM ORDERI i Left Join MENUITEM mi "
                                vSQL = vSQL & "    on i.TypeNo = mi.TypeNo and i.ItemName = mi.ItemName"
                                vSQL = vSQL & " Where i.OPDate >= " & goFC.QuotDate(vDateB)    '#1543
                                vSQL = vSQL & "   And i.OPDate <= " & goFC.QuotDate(vDateE)    '#1543
                                vSQL = vSQL & "   AND i.RefKPType <> 'NI' " '#1446
                                vSQL = vSQL & "   AND i.RefCheckNo <> '' "  '#1543
                                vSQL = vSQL & "   AND i.Price >= 0 "        '#3251
                                vSQL = vSQL & "   AND i.Amt = 0 "           '#3112
                                vSQL = vSQL & "   AND mi.itemCode = " & QuotStr(vDept)
                            End If

                            RS2 = goFC.Execute(vSQL)
                            If Not RS2.EOF Then
                                vAmt = vAmt + ValFS(RS2("SumAmt") & "")
                            End If
                        End If
                        ' 服務費未包在 ORDERI，一起併入外場
                        If vDept = _T("外場") Then
                            vAmt = vAmt + vSumService    '#4558
                        End If

                        ' A period total of zero or less leaves the rate blank, which still prints
                        ' as "%". With a total of 8000 and a category of 2000, the rate is Int(250
                        ' + 0.5) / 10 = 25.
                        If vSumAmt <= 0 Then
                            vRate = ""
                        Else
                            vRate = Int(vAmt * 1000 / vSumAmt + 0.5) / 10  '#4404
                        End If
                        sumSum = sumSum + vAmt
                        vData = vDept & "#"
                        vData = vData & FormatFS(vAmt, gAmtFmt) & "#"

                        vData = vData & vRate & "%;"

                        .AddTable(vTableFmt, vTable, vData, " ", " ", True)
                        frm2.AddFGLine(vData)
                        RS.MoveNext()
                    Loop
                    ' The remaining row takes whatever the listed categories did not cover. A
                    ' total of 8000 with 7200 assigned prints 800, with no rate.
                    vDept = _T("其它")
                    vAmt = vSumAmt - sumSum
                    vData = vDept & "#"
                    vData = vData & FormatFS(vAmt, gAmtFmt) & "#"

                    .AddTable(vTableFmt, vTable, vData, " ", " ", True)
                    frm2.AddFGLine(vData)

                    ' The closing row repeats the period total with a fixed 100%.
                    vDept = _T("合計")
                    vAmt = vSumAmt
                    vRate = 100
                    vData = vDept & "#"
                    vData = vData & FormatFS(vAmt, gAmtFmt) & "#"
                    vData = vData & vRate & "%;"

                    .AddTable(vTableFmt, vTable, vData, " ", " ", True)
                    frm2.AddFGLine(vData)
                End If

                ' EndDoc closes the document before ShowDialog opens the preview, and the dialog
                ' blocks until the user closes it.
                .EndDoc()
            End With
            frm2.ShowDialog()
        End With
PROC_EXIT:
        On Error Resume Next
        Exit Sub
' ErrorProc is given the method name, then Resume PROC_EXIT ends the handler and leaves the
' method.
PROC_ERR:
        ErrorProc("cmdPrintJ_Click")
        Resume PROC_EXIT
        Resume Next
    End Sub
End Class
