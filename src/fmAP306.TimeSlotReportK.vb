' Prints a per-department time-slot sales report. The user may pick one department and gives a
' date range of at most 31 days. cmdPrintK_Click then walks each department in the fgKPtype grid
' and each time slot from RPTTIMESET, calling CalcTimeKPType once per day to sum order-item
' amounts. It writes day columns, a total and an average for each slot, plus a totals row per
' department. Report rows go both to the VSPrinter document and, through AddFGLine, to the preview
' form. vSQL is a form-level variable shared by both procedures; each slot query runs before
' CalcTimeKPType overwrites it.
Imports ADODB
Imports System.Drawing.Color
Partial Public Class fmAP306
    Inherits System.Windows.Forms.Form

#Region "按部門"
    Private Sub cmdPrintK_Click(sender As System.Object, e As System.EventArgs) Handles cmdPrintK.Click
        On Error GoTo ErrProc
        Dim StrMsg As String = ""
        Dim rs As FitsRS, vFieldList As Object
        Dim vOPDate As Date, vKPType As Object, vKPName As Object
        Dim vDay As Object, vMonth As Object, row As Integer
        Dim vOrderAmt() As Object, vSubTotalAmt As Object, vAmt As Object
        Dim vRptTimeName As Object, vTimeB As Object, vTimeE As Object
        Dim vLine As Object, vHeader As Object
        Dim I As Object, C As Object
        Dim vDateB As Object, vDateE As Object
        Dim vSumAmtD As Object, vSumAmtM As Object
        Dim vSelectType As String = ""
        Dim vDateDiff As Object, frm As frmVSPBlank
        ' If the user declines, vSelectType stays empty and every department prints; if they agree
        ' but cancel the pick, nothing prints.
        StrMsg = bmBase._T("是否要選部門列印", "")
        If frmSure.Sure(StrMsg, "", "", "") Then
            vSQL = "Select Code, Dscp From xxCode Where CodeType = 'KPType' Order By Code "
            If Not frmCombo.PickItem(vSQL, vSelectType, "", "", "") Then GoTo ExitPath
        End If
        Cursor = Cursors.WaitCursor
        vDateB = CVDate(txtDateB.Text)
        vDateE = CVDate(txtDateE.Text)
        vDay = ValFS(FormatFS(txtDateB.Text, "dd"))
        vMonth = ValFS(FormatFS(txtDateB.Text, "MM"))
        ' Inclusive day count whichever date was typed first: the 1st to the 31st gives 30 + 1 =
        ' 31, the largest count accepted.
        vDateDiff = Math.Abs(DateDiff("D", vDateB, vDateE)) + 1
        If vDateDiff > 31 Then
            StrMsg = bmBase._T("計算天數不得大於一個月", "")
            frmMsg.ShowMsg(StrMsg, "", False)
            GoTo ExitPath
        End If
        ' Slots 1 to vDateDiff hold per-day totals, vDateDiff+1 the sum column and vDateDiff+2 the
        ' average column; index 0 is not used.
        ReDim vOrderAmt(vDateDiff + 2)
        frm = New frmVSPBlank
        frm.fvProgID = App.EXEName & "(K)"
        frm.fvHeader = bmBase._T("部門時段統計表", "")
        frm.ResetPage(40, "")
        With frm.vsp
            .Orientation = VSPrinter8Lib.OrientationSettings.orLandscape
            .MarginBottom = 700 : .MarginTop = 200
            .MarginLeft = 700 : .MarginRight = 700
            .TableSep = "#;"
            .StartDoc()

            '表頭
            .FontSize = 12 : .FontBold = True : .LineSpacing = 110 : .SpaceBefore = 70
            .TextAlign = VSPrinter8Lib.TextAlignSettings.taJustMiddle
            vLine = gStoreID & bmBase._T(" 部門時段統計表", "")
            .Paragraph = vLine : frm.AddFGLine(vLine)
            ' A range starting on day 1 is titled by month alone, even if it does not end at month
            ' end.
            If ValFS(vDay) = 1 Then
                vLine = vMonth & bmBase._T("月份統計表", "")
            Else
                vLine = bmBase._T("查詢日期", "") & " : " & txtDateB.Text & " - " & txtDateE.Text
            End If
            .CtlText = vLine : frm.AddFGLine(vLine)

            '表格設定
            .FontSize = 8 : .FontBold = False
            .TextAlign = VSPrinter8Lib.TextAlignSettings.taLeftBottom
            .Paragraph = bmBase._T("日單位", "") & ":" & bmBase._T("千元", "")
            frm.AddFGLine(bmBase._T("日單位", "") & ":" & bmBase._T("千元", ""))
            .CurrentY = .CurrentY + 200 : .TextAlign = VSPrinter8Lib.TextAlignSettings.taJustMiddle
            ' Column layout is a left-aligned 800-wide label, one 420-wide right-aligned column
            ' per day, then a 1000-wide total and a 600-wide average; '#' separates columns and
            ' ';' ends a row, matching TableSep.
            vFieldList = "<800"
            For I = 1 To vDateDiff
                vFieldList = vFieldList & "#" & ">420"
            Next
            vFieldList = vFieldList & "#" & ">1000#>600" & ";"

            vHeader = vMonth & bmBase._T("月份", "")
            ' Day headers are ordinals 1 to n of the range, not calendar days, so a range starting
            ' on the 15th still shows 1, 2, 3.
            For I = 1 To vDateDiff
                vHeader = vHeader & "#" & I
            Next
            vHeader = vHeader & "##" & ";"
            .AddTable(vFieldList, vHeader, "")
            frm.AddFGLine(vHeader)

            '部門
            For row = 1 To fgKPtype.Rows - 1
                vKPType = fgKPtype(row, 0) : vKPName = fgKPtype(row, 1)

                If vSelectType <> "" AndAlso vKPType <> vSelectType Then
                    Continue For
                End If

                vHeader = vKPName & "(" & vKPType & ")"
                For I = 1 To vDateDiff
                    vHeader = vHeader & "#" & ValFS(Format(I, "00"))
                Next
                vHeader = vHeader & "#" & bmBase._T("合計", "") & "#" & bmBase._T("平均", "") & ";"
                .AddTable(vFieldList, vHeader, " ", Yellow, " ", " ")
                frm.AddFGLine(vHeader)

                vSQL = "SELECT ListNo, RptTimeName , TimeB , TimeE "
                vSQL = vSQL & "  From RPTTIMESET"
                vSQL = vSQL & " ORDER BY ListNo"
                ' The slot list is read again for every department so each department starts from
                ' the first slot.
                rs = goFC.Execute(vSQL, 0)

                '把無資料的日加總為0
                For C = 1 To vDateDiff
                    vOrderAmt(C) = 0
                Next
                vOrderAmt(vDateDiff + 1) = 0
                vOrderAmt(vDateDiff + 2) = 0

                '時段查詢
                Do Until rs.EOF
                    vRptTimeName = rs("RptTimeName") & ""
                    vTimeB = rs("TimeB") & ""
                    vTimeE = rs("TimeE") & ""
                    C = 0 : vSumAmtD = 0 : vSumAmtM = 0 : vSubTotalAmt = 0
                    vLine = vRptTimeName
                    ' Days are walked from the earlier date so reversed input still covers the
                    ' whole range.
                    vOPDate = bmBase.CVDate(IIf(vDateB < vDateE, vDateB, vDateE))
                    For I = 1 To vDateDiff
                        ' Reset before each call so a failed query leaves zero rather than the
                        ' previous day's amount.
                        vAmt = 0
                        CalcTimeKPType(vOPDate, vTimeB, vTimeE, vKPType, vAmt)
                        '單一時段各日資料累加
                        vLine = vLine & "#" & Int(vAmt / 1000 + 0.5)
                        vSumAmtD = vAmt
                        vSumAmtM = vSumAmtM + vSumAmtD
                        C = C + 1
                        '總計
                        vOrderAmt(C) = vOrderAmt(C) + vSumAmtD
                        vOPDate = DateAdd(DateInterval.Day, 1, vOPDate)
                    Next
                    '平均
                    If vDateDiff = 0 Then vSubTotalAmt = 0
                    ' Per-day average in full units, rounded; 31,000 over 31 days gives 1,000,
                    ' which prints as 1 in the average column, while the total column prints the
                    ' full amount with separators.
                    vSubTotalAmt = Int((vSumAmtM / vDateDiff) + 0.5)
                    vLine = vLine & "#" & FormatFS(vSumAmtM, "#,##0")
                    vLine = vLine & "#" & Int(vSubTotalAmt / 1000 + 0.5) & ";"
                    vOrderAmt(vDateDiff + 1) = vOrderAmt(vDateDiff + 1) + vSumAmtM
                    ' The totals row's average column is the sum of the rounded slot averages, not
                    ' an average of the totals.
                    vOrderAmt(vDateDiff + 2) = vOrderAmt(vDateDiff + 2) + vSubTotalAmt
                    .AddTable(vFieldList, vHeader, vLine, Yellow, " ", True)
                    frm.AddFGLine(vLine)
                    rs.MoveNext()
                Loop
                '合計
                vLine = bmBase._T("合計", "")
                For C = 1 To vDateDiff
                    vLine = vLine & "# " & Int(vOrderAmt(C) / 1000 + 0.5)
                Next
                vLine = vLine & "# " & FormatFS(vOrderAmt(vDateDiff + 1), "#,##0")
                vLine = vLine & "# " & Int(vOrderAmt(vDateDiff + 2) / 1000 + 0.5) & ";"
                .AddTable(vFieldList, vHeader, vLine, Yellow, " ", True)
                frm.AddFGLine(vLine)
                .Paragraph = "" : frm.AddFGLine("")
            Next
            .EndDoc()
        End With
        frm.ShowDialog()
' Reached on success, early exit and error; if the preview form was never created, Resume Next
' skips the error from Dispose.
ExitPath:
        On Error Resume Next
        Cursor = Cursors.Default
        Me.Enabled = True
        frm.Dispose()
        Exit Sub
ErrProc:
        ErrorProc("cmdPrintK_Click")
        GoTo ExitPath
        Resume Next
    End Sub

    Private Sub CalcTimeKPType(ByVal pvOPDate, ByVal pvTimeB, ByVal pvTimeE, ByVal pvKPType, ByRef pvOrderAmt)
        On Error GoTo ErrProc
        Dim rs As FitsRS
        Dim vWhere
        ' A begin value greater than the end value is treated as a slot spanning midnight: begin
        ' "22:00" and end "02:00" match bills at or after 22:00 or at or before 02:00 on the same
        ' OPDate. Otherwise both bounds are inclusive.
        If pvTimeB > pvTimeE Then
            vWhere = " Where c.OPDate = " & goFC.QuotDate(pvOPDate)
            vWhere = vWhere & " AND c.DelMark <> 'X' "
            vWhere = vWhere & " AND ( c.BillTIme >= " & QuotStr(pvTimeB, False)
            vWhere = vWhere & "  OR c.BillTime <= " & QuotStr(pvTimeE, False) & ")"
        Else
            vWhere = " Where c.OPDate = " & goFC.QuotDate(pvOPDate)
            vWhere = vWhere & " AND c.DelMark <> 'X' "
            vWhere = vWhere & " AND c.BillTIme >= " & QuotStr(pvTimeB, False)
            vWhere = vWhere & " AND c.BillTime <= " & QuotStr(pvTimeE, False)
        End If


        ' Sums item amounts with a positive price, from checks not marked deleted, whose item type
        ' starts with the department code; the LIKE prefix means code "1" also matches "10".
        vSQL = "SELECT Sum(i.Amt) as SumAmt"
        vSQL = vSQL & "  FROM ORDERI i LEFT JOIN OCHECK c "
        vSQL = vSQL & "    ON i.RefCheckNo = c.CheckNo "
        vSQL = vSQL & vWhere
        vSQL = vSQL & "   AND i.Price > 0 "
        vSQL = vSQL & "   AND i.RefKPType like " & QuotStr(pvKPType & "%", False)
        rs = goFC.Execute(vSQL, 0)
        ' The aggregate returns one row; the zero branch covers an empty recordset.
        If Not rs.EOF Then
            pvOrderAmt = ValFS(rs("SumAmt") & "")
        Else
            pvOrderAmt = 0
        End If
ExitPath:
        On Error Resume Next
        Exit Sub
' On error the caller's value is left unchanged, and the caller zeroes it before each call.
ErrProc:
        ErrorProc("fmBK0306_CalcTimeKPType")
        GoTo ExitPath
        Resume Next
    End Sub
#End Region

End Class
