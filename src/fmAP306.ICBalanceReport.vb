' Prints an IC card balance report up to the end date in txtDateE, built in a frmVSPBlank preview
' form that is shown modally at the end. cmdPrintICBalance_Click lists each card with log rows up
' to that date. For each card it reads the newest top-up, deduction or reversal row to get the
' last date and the balance text in its Remark, and sums the card's deductions. It writes one
' table row per card, then a grand total of the parsed balances. lblTitle_Click only displays the
' month of the start date and the current month.
Partial Public Class fmAP306
    Inherits System.Windows.Forms.Form

    Private Sub cmdPrintICBalance_Click(ByVal sender As System.Object, ByVal e As System.EventArgs) Handles cmdPrintICBalance.Click
        'IC卡交易抵扣總計
        '顯示
        '卡號		最近交易		總抵扣		餘額
        On Error GoTo ErrHand
        Dim RsTmp As FitsRS
        Dim RsTmp2 As FitsRS
        Dim CardNo As String, TxnDate As String
        Dim SumAmt As Object, SumIcAmt As Object
        Dim Remark As Object
        Dim DateB As Object
        Dim DateE As Object
        Dim CPrinter As Object
        Dim frm As frmVSPBlank
        Dim vRemarkParts As Object

        CardNo = ""
        TxnDate = ""

        DateB = txtDateB.Text
        DateE = txtDateE.Text
        ' Both boxes must hold dates, otherwise control jumps straight to ErrExit, which only
        ' restores the cursor and button, so nothing is printed.
        If IsDate(DateB) = False Or IsDate(DateE) = False Then
            GoTo ErrExit
        End If

        Me.Cursor = Cursors.WaitCursor
        ' The button stays hidden until ErrExit, which every path reaches, and DoEvents lets the
        ' hidden button and wait cursor show before the queries run.
        cmdPrintICBalance.Visible = False
        DoEvents()
        frm = New frmVSPBlank
        ' The printer name comes from a saved setting and is applied only when that printer is
        ' installed; otherwise the viewer keeps its current device.
        CPrinter = GetSetting("AP7", "KP", "CPrinter", "")
        If frm.IsPrinterInstalled(CPrinter) Then frm.vsp.Device = CPrinter
        frm.fvHeader = _T("IC卡交易餘額表", "")
        frm.ResetPage(10, "")

        With frm.vsp
            ' Cells in sHdrs and sData are split by # and each row ends with ;, which matches this
            ' separator setting.
            .TableSep = "#;"
            .StartDoc()
            ' Narrow paper gets a left margin, while wider paper is laid out in two columns.
            If .PaperWidth < 8000 Then
                .MarginLeft = 300
            Else
                .Columns = 2
            End If

            .FontSize = 14
            .FontBold = True
            .TextAlign = VSPrinter8Lib.TextAlignSettings.taJustMiddle
            .Paragraph = _T("IC卡交易餘額表", "")
            frm.AddFGLine(_T("IC卡交易餘額表", ""))
            .TextAlign = VSPrinter8Lib.TextAlignSettings.taCenterMiddle
            .FontBold = False
            .CurrentY = .CurrentY + 100

            .FontSize = 10
            Dim sTitle As Object
            sTitle = _T("統計至:", "") & DateE
            .Paragraph = sTitle
            frm.AddFGLine(sTitle)
            .CurrentY = .CurrentY + 100

            Dim sCols As Object, sHdrs As Object, sData As Object
            ' < aligns a column left and > aligns it right; each number is that column's width.
            sCols = "<950#<1100#>800#>700;" '文字,  文字靠左, 
            sHdrs = _T("卡號#最近交易#總抵扣#餘額;", "")
            .AddTable(sCols, "", sHdrs)
            frm.AddFGLine(sHdrs)

            vSQL = "Select Distinct CardNo From VCardLOG "
            vSQL = vSQL & " where TxnDate <= " & goFC.QuotDate(DateE)
            vSQL = vSQL & " Order by CardNo "
            RsTmp = goFC.Execute(vSQL, 0)

            TxnDate = ""
            SumIcAmt = 0
            ' Remark and TxnDate are reset for each card, so a card with no matching row prints
            ' blank cells instead of the previous card's values.
            Do Until RsTmp.EOF
                CardNo = "" & RsTmp("cardno")
                Remark = ""
                TxnDate = ""

                vSQL = "Select * from vcardlog "

                vSQL = vSQL & " where CardNo = " & QuotStr(CardNo, False)
                vSQL = vSQL & " and ( TxnType Like '加值' or TxnType Like '抵扣' or TxnType Like '沖正' )"

                vSQL = vSQL & "   and TxnDate <= " & goFC.QuotDate(DateE)
                ' Sorting by filedate descending puts the newest matching row first, and only that
                ' row is read.
                vSQL = vSQL & " order by filedate desc"

                RsTmp2 = goFC.Execute(vSQL, 0)
                If RsTmp2.EOF = False Then
                    Remark = "" & RsTmp2("Remark")
                    ' Only the text before the first comma counts. For example, a first part made
                    ' of one of the two four-character prefixes followed by 350 becomes 350 and
                    ' adds 350 to SumIcAmt. Any other text is printed as is in the balance column
                    ' and is not added to the total.
                    vRemarkParts = Split(Remark, ",")
                    Remark = vRemarkParts(0)
                    If LeftFS(Remark, 4) = _T(_T("交易餘額", ""), "") Then
                        Remark = Mid(Remark, 5)
                        TxnDate = "" & RsTmp2("TxnDate")
                        TxnDate = FormatFS(TxnDate, "yy-MM-dd")

                        SumIcAmt = SumIcAmt + ValFS(Remark)
                    ElseIf LeftFS(Remark, 4) = _T(_T("原餘額為", ""), "") Then
                        Remark = Mid(Remark, 5)
                        TxnDate = "" & RsTmp2("TxnDate")
                        TxnDate = FormatFS(TxnDate, "yy-MM-dd")

                        SumIcAmt = SumIcAmt + ValFS(Remark)
                    Else
                        TxnDate = "" & RsTmp2("TxnDate")
                        TxnDate = FormatFS(TxnDate, "yy-MM-dd")
                    End If
                End If

                SumAmt = ""
                vSQL = "Select sum(TxnAmt) as SumAmt"
                vSQL = vSQL & " From vcardlog"
                vSQL = vSQL & " where CardNo = " & QuotStr(CardNo, False)
                vSQL = vSQL & "   and TxnDate <= " & goFC.QuotDate(DateE)
                vSQL = vSQL & "   and TxnType = " & QuotStr(_T("抵扣", ""), False)

                RsTmp2 = goFC.Execute(vSQL, 0)
                ' SumAmt stays blank when the query returns no row.
                If Not RsTmp2.EOF Then SumAmt = "" & RsTmp2("SumAmt")

                sData = CardNo & "#"
                sData = sData & TxnDate & "#"
                sData = sData & SumAmt & "#"
                sData = sData & Remark & ";"
                .AddTable(sCols, sHdrs, sData, "", "", True)
                frm.AddFGLine(sData)

                RsTmp.MoveNext()
            Loop

            .CurrentY = .CurrentY + 200
            .FontBold = True
            .FontSize = 12
            ' The grand total counts only balances that were parsed after a recognized prefix.
            .Paragraph = _T("餘額總計: ", "") & SumIcAmt
            frm.AddFGLine(_T("IC卡交易總計:", "") & SumIcAmt)
            .EndDoc()
        End With

        Me.Cursor = Cursors.Default
        frm.ShowDialog()

ErrExit:
        On Error Resume Next
        Me.Cursor = Cursors.Default
        cmdPrintICBalance.Visible = True
        Exit Sub
' ErrorProc reports the error, then execution resumes at ErrExit so the cursor and button are
' restored.
ErrHand:
        ErrorProc("cmdPrintICBalance_Click")
        Resume ErrExit
        Resume Next

    End Sub

    Private Sub lblTitle_Click(ByVal sender As System.Object, ByVal e As System.EventArgs) Handles lblTitle.Click
        Dim i As Date
        Dim k As Integer
        Dim p As Integer

        ' CDate needs a valid date in txtDateB, and this handler has no error trap.
        i = CDate(txtDateB.Text)
        k = Month(i)
        frmMsg.ShowMsg(k, "", False)

        p = Month(Now)
        frmMsg.ShowMsg(p, "", False)
    End Sub
End Class
