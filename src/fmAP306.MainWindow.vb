' Sets up a reporting form and its helpers. initForm fills the default date range, a fixed two-row
' K/B grid, and the department-code and shift grids from the database. CalcDayKPType totals
' order-item amount and quantity for one date and department code, either over all shifts or over
' one shift through the checks table. writeFG appends timestamped messages to the report grid and
' the log file. Double-clicking the date or mode label opens the log or error file, and Timer1
' puts a running clock into the mode label once something enables it.
Option Strict Off
Option Explicit On


Partial Public Class fmAP306
    Inherits System.Windows.Forms.Form

#Region "Fixed Variable"
    ''' <summary>
    ''' Returns the summed Amt and passes the summed Qty back through pvItemCount by reference. Only
    ''' rows with Price &gt;= 0 are counted. If an error is raised before the result is assigned,
    ''' the function returns 0 because of the early assignment below.
    ''' </summary>
    Function CalcDayKPType(ByVal pvOPDate, ByVal pvShiftID, ByVal pvKPType, ByRef pvItemCount) As Decimal
        '20130611
        On Error GoTo ErrHand
        Dim lrs As FitsRS
        Dim lvSumAmt, lvSumQty

        CalcDayKPType = 0
        ' An empty shift ID sums every shift from OrderI alone. Otherwise items are joined to
        ' OCHECK by check number and filtered on o.ShiftID. Items without a matching check then
        ' have a null ShiftID and drop out of the total.
        If pvShiftID = "" Then
            '加總全部Shift
            vSQL = "Select Sum(i.Amt) as SumAmt, Sum(i.Qty) as SumQty "
            vSQL = vSQL & " From OrderI i "
            vSQL = vSQL & " Where i.RefKPType = " & QuotStr(pvKPType, False)
            vSQL = vSQL & "   AND i.OPDate = " & goFC.QuotDate(pvOPDate)
            vSQL = vSQL & "   AND i.Price >= 0 "
        Else
            '只加總一個Shift
            vSQL = "Select Sum(i.Amt) as SumAmt, Sum(i.Qty) as SumQty "
            vSQL = vSQL & " From OrderI i Left Join OCHECK o "
            vSQL = vSQL & "   ON i.RefCheckNo = o.CheckNo "
            vSQL = vSQL & " Where i.OPDate = " & goFC.QuotDate(pvOPDate)
            vSQL = vSQL & "   AND i.RefKPType = " & QuotStr(pvKPType, False)
            vSQL = vSQL & "   AND i.Price >= 0 "
            vSQL = vSQL & "   AND o.ShiftID = " & QuotStr(pvShiftID, False)
        End If

        lrs = goFC.Execute(vSQL, 0)
        lvSumAmt = 0 : lvSumQty = 0
        ' With no row both totals stay 0. Appending "" turns a null Sum into a string before ValFS
        ' converts it.
        If Not (lrs.EOF) Then
            lvSumAmt = ValFS(lrs("SumAmt") & "")
            lvSumQty = ValFS(lrs("SumQty") & "")
        End If


        pvItemCount = lvSumQty
        CalcDayKPType = lvSumAmt
        On Error Resume Next
        Exit Function
ErrHand:
        ErrorProc("fmBK0306_CalcDayKPType")
        Exit Function
        Resume Next
    End Function


    Private Sub initForm()
        On Error GoTo ErrHand
        Dim ldDate1 As Date

        ' The sizer is disabled and the wait cursor shown while the form loads. Both are restored
        ' at the end and also in the error handler.
        C1SizerLight1.Enabled = False
        Me.Cursor = Cursors.WaitCursor
        DoEvents()

        With New ToolTip
            .SetToolTip(lblProgID, App.UpdateDate)
        End With
        initCaption(Me, False)
        lblDate.Text = Format(Now, gCalendar)
        lblMode.Text = gUserID
        lblMsg.Text = msVER_ID

        WriteLog(lblProgID.Text & ": " & msVER_ID)

        Me.Text = ""
        Timer1.Interval = 1000 'Per second
        Timer1.Enabled = False
        ' The range starts on day 1 of the current month and ends today. For example, on the 15th
        ' it covers the 1st through the 15th.
        ldDate1 = DateSerial(Year(Now), Month(Now), 1)
        txtDateB.Text = Format(ldDate1, gCalendar)
        txtDateE.Text = Format(Today, gCalendar)
        With fgKB
            ' Rows = 1 keeps only the header row, so the K and B rows are not duplicated if this
            ' runs again.
            .Rows = 1
            .AddItem("K" & vbTab & _T("餐點", ""))
            .AddItem("B" & vbTab & _T("飲料", ""))
        End With
        With fgKPtype
            .Item(0, 0) = _T("代號", "")
            .Item(0, 1) = _T("部門", "")
            .Item(0, 2) = _T("備註", "")
            vSQL = "Select Code, Dscp, Remark FROM xxCODE"
            vSQL = vSQL & " WHERE CodeType = 'KPTYPE'"
            vSQL = vSQL & " Order BY Remark, Code"
            GridFunc.FGLoad(fgKPtype, vSQL)
            fgKPtype.AutoSize(0)
            GridFunc.FGLoad(fgShift, "Select ShiftID, ShiftName From SHIFT Order By ShiftID")
        End With


        Me.Cursor = Cursors.Default
        ' Hides the tab pages at index 2 and 3 after loading.
        TabPage.TabPages(2).TabVisible = False
        TabPage.TabPages(3).TabVisible = False
        DoEvents()
        C1SizerLight1.Enabled = True
        On Error Resume Next
        Exit Sub
ErrHand:
        ErrorProc("initForm")
        Me.Cursor = Cursors.Default
        C1SizerLight1.Enabled = True
        Exit Sub
        Resume Next
    End Sub


    Private Sub lblDate_DoubleClick(ByVal sender As Object, ByVal e As System.EventArgs) Handles lblDate.DoubleClick
        On Error GoTo ErrHand
        Dim vMsg, vDscp As String

        vMsg = "" : vDscp = ""
        ' A missing file only shows a message in lblMsg; nothing is opened.
        If FileExists(gLOGFile) Then
            OpenTxtFile(gLOGFile)
        Else
            vMsg = _T("沒找到檔案:", "") & gLOGFile
            DisplblMsg(lblMsg, vMsg, 0)
        End If
        On Error Resume Next
        Exit Sub
ErrHand:
        ErrorProc("lblDate_DoubleClick")
        Exit Sub
        Resume Next
    End Sub

    Private Sub lblMode_DoubleClick(ByVal sender As Object, ByVal e As System.EventArgs) Handles lblMode.DoubleClick
        On Error GoTo ErrHand
        Dim vMsg, vDscp As String

        vMsg = "" : vDscp = ""
        If FileExists(gERRFile) Then
            OpenTxtFile(gERRFile)
        Else
            vMsg = _T("沒找到檔案:", "") & gERRFile
            DisplblMsg(lblMsg, vMsg, 0)
        End If
        On Error Resume Next
        Exit Sub
ErrHand:
        ErrorProc("lblMode_DoubleClick")
        Exit Sub
        Resume Next
    End Sub

    Private Sub writeFG(ByVal psType As String, ByVal psMessage As String)
        On Error GoTo ErrHand
        Dim lvItem As String


        ' Passing "-" for both arguments clears the grid back to its header row without logging.
        If psType = "-" And psMessage = "-" Then
            fgReport.Rows = 1
            Exit Sub
        End If
        ' Tab separators make AddItem put the timestamp, type and message into separate columns.
        lvItem = Format(Now, "yyyy-MM-dd HH:mm:ss") & vbTab & psType & vbTab & psMessage
        fgReport.AddItem(lvItem)
        WriteLog(psType & ":" & psMessage)

        On Error Resume Next
        Exit Sub
ErrHand:
        ErrorProc("writeFG")
        Exit Sub
        Resume Next
    End Sub
#End Region

#Region "Fixed Control"
    Private Sub cmdExit_Click(ByVal sender As Object, ByVal e As System.EventArgs) Handles cmdExit.Click
        End
    End Sub

    Private Sub fmMain_Load(ByVal sender As System.Object, ByVal e As System.EventArgs) Handles MyBase.Load
    End Sub

    Private Sub Timer1_Tick(ByVal sender As System.Object, ByVal e As System.EventArgs) Handles Timer1.Tick
        Dim lvTime As String
        lvTime = Format(Now, "HH:mm:ss")
        ' Overwrites the user ID that initForm placed in lblMode with the current time each
        ' second.
        lblMode.Text = lvTime
    End Sub

    Private Sub cmdViewLog_Click(ByVal sender As System.Object, ByVal e As System.EventArgs)
        On Error GoTo ErrHand
        Dim StartupPath As String

        StartupPath = System.Windows.Forms.Application.StartupPath
        On Error Resume Next
        Exit Sub
ErrHand:
        ErrorProc("cmdViewLog_Click")
        Exit Sub
        Resume Next
    End Sub



#End Region
End Class
