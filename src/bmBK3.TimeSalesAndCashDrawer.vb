' Computes sales totals for a business date and time window from the OCHECK and ORDERI tables,
' opens a cash drawer through a printer driver or a serial port, and reads payment-type and price
' captions from code tables. CalcTimeSales builds one WHERE clause and reuses it in four queries,
' so every total covers the same set of checks. Results come back through ByRef arguments, with a
' Boolean that is True only when the code reaches its end. All queries go through goFC.Execute and
' the shared module variable vSQL, and errors are reported through ErrorProc or ErrorSave.
Option Strict Off
Option Explicit On

Imports System.Data.SqlClient
Imports C1.Win.C1FlexGrid
Imports VB = Microsoft.VisualBasic
Imports ADODB

Partial Module bmBK3

    ''' <summary>
    ''' Computes the check-level totals for checks billed inside the window on pvOPDate, then
    ''' item-level cash-out, prepayment and NI amounts, and combines them into pvSalesAmt; returns
    ''' False if the first query has no row or any step raises an error.
    ''' </summary>
    Function CalcTimeSales(ByVal pvOPDate As Object _
                           , ByVal pvTimeB As Object _
                           , ByVal pvTimeE As Object _
                           , ByRef pvCheckAmt As Object _
                           , ByRef pvTaxAmt As Object _
                           , ByRef pvNIamt As Object _
                           , ByRef pvCashOut As Object _
                           , ByRef pvPrePayAmt As Object _
                           , ByRef pvDeductAmt As Object _
                           , ByRef pvSalesAmt As Object _
                           , ByRef pvCustTotal As Object _
                           , ByRef pvCheckCount As Object _
                           ) As Boolean
        On Error GoTo BAD

        Dim loFR As FitsRS
        Dim lsID As String = ""
        Dim liCashOut As Object
        Dim pnPrePayAmt, liSerieAmt, liCheckAmt As Object
        Dim liTaxAmt, pnDeductAmt, liNIamt, liCheckCount As Object

        Dim vSqlCheck As Object

        pvCheckAmt = 0
        pvDeductAmt = 0
        pvCashOut = 0
        pvPrePayAmt = 0
        pvNIamt = 0
        pvDeductAmt = 0
        pvSalesAmt = 0

        ' When the begin time is later than the end time, the window wraps past midnight and a
        ' check matches if BillTime is at or after the begin OR at or before the end. For example,
        ' begin 22:00 and end 02:00 matches 23:15 and 01:30 but not 12:00.
        If pvTimeB > pvTimeE Then
            vSqlCheck = " Where c.CheckDate = " & goFC.QuotDate(pvOPDate)
            vSqlCheck &= " AND  c.DelMark <> 'X'  "
            vSqlCheck &= " AND ( c.BillTIme >= " & QuotStr(pvTimeB, False)
            vSqlCheck &= "  OR c.BillTime <= " & QuotStr(pvTimeE, False) & ")"
        Else
            vSqlCheck = " Where c.CheckDate = " & goFC.QuotDate(pvOPDate)
            vSqlCheck &= " AND c.DelMark <> 'X' "
            vSqlCheck &= " AND c.BillTIme >= " & QuotStr(pvTimeB, False)
            vSqlCheck &= " AND c.BillTime <= " & QuotStr(pvTimeE, False)
        End If

        vSQL = ""
        vSQL &= "SELECT Sum(OrderAmt) as OrderAmt"
        vSQL &= "   , Sum(Service) as ServiceAmt"
        vSQL &= "   , Sum(Discount) as DiscountAmt"
        vSQL &= "   , Sum(Tax) as TaxAmt"
        vSQL &= "   , Sum(DeductAmt) as DeductAmt"
        vSQL &= "   , Sum(CheckAmt) as CheckAmt"
        vSQL &= "   , Sum(CustTotal) as CustTotal"
        vSQL &= "   , Count(CheckNo) as CountCheck "
        vSQL &= " From OCHECK c"
        vSQL &= vSqlCheck
        loFR = goFC.Execute(vSQL, 0)
        ' On EOF the function exits with its result still False, leaving the outputs as they were
        ' zeroed above.
        If loFR.EOF Then
            lsID = "沒有當日交易資料"
            Exit Function
        End If
        ' Appending "" turns a NULL sum into an empty string before ValFS parses it.
        liCheckAmt = ValFS(loFR("CheckAmt") & "")
        liSerieAmt = ValFS(loFR("CustTotal") & "")
        pnDeductAmt = ValFS(loFR("DeductAmt") & "")
        liTaxAmt = ValFS(loFR("TaxAmt") & "")
        pvDeductAmt = pnDeductAmt
        liCheckCount = ValFS(loFR("CountCheck") & "")
        pvTaxAmt = liTaxAmt
        pvCheckAmt = liCheckAmt
        ' A zero customer total falls back to the check count, so 0 customers over 12 checks
        ' reports 12.
        If liSerieAmt = 0 Then
            pvCustTotal = liCheckCount
        Else
            pvCustTotal = liSerieAmt
        End If
        pvCheckCount = liCheckCount

        '支出
        vSQL = "SELECT Sum(i.Amt) as SumAmt "
        ' Because the WHERE clause filters on columns of c, only items linked to a check in the
        ' window are summed.
        vSQL &= "  FROM ORDERI i LEFT JOIN OCHECK c "
        vSQL &= "    ON i.RefCheckNo = c.CheckNo "
        vSQL &= vSqlCheck
        vSQL &= "  AND i.ItemName Like '支出%' "
        loFR = goFC.Execute(vSQL, 0)
        liCashOut = 0
        If Not loFR.EOF Then
            ' The item sum is negated, so cash-out items that add up to -300 give a cash-out of
            ' 300.
            liCashOut = -1 * ValFS(loFR("SumAmt") & "")
        End If
        pvCashOut = liCashOut
        pnPrePayAmt = 0
        '收訂金
        vSQL = "SELECT Sum(i.Amt) as SumAmt"
        vSQL &= "  FROM ORDERI i LEFT JOIN OCHECK c "
        vSQL &= "    ON i.RefCheckNo = c.CheckNo "
        vSQL &= vSqlCheck
        ' Negative-price items with no RefKPType that are not cash-out items are counted as
        ' prepayments and negated in the same way.
        vSQL &= "   AND i.Price < 0 "
        vSQL &= "   AND (i.RefKPType is NULL or i.RefKPType = '' ) "
        vSQL &= "   AND Not ( i.ItemName Like '支出%' ) "
        loFR = goFC.Execute(vSQL, 0)
        If Not loFR.EOF Then
            pnPrePayAmt = -1 * ValFS(loFR("SumAmt") & "")
        End If
        pvPrePayAmt = pnPrePayAmt

        liNIamt = 0
        vSQL = "SELECT Sum(i.Amt) as SumAmt"
        vSQL &= "  FROM ORDERI i LEFT JOIN OCHECK c "
        vSQL &= "    ON i.RefCheckNo = c.CheckNo "
        vSQL &= vSqlCheck
        vSQL &= "   AND i.Price > 0 "
        vSQL &= "   AND ( i.RefKPType = 'NI' or i.ItemType = 'NI' ) "
        loFR = goFC.Execute(vSQL, 0)
        If Not loFR.EOF Then
            liNIamt = ValFS(loFR("SumAmt") & "")
        End If

        pvNIamt = liNIamt

        ' Worked example: check 10000, NI 500, tax 450, cash-out 300, prepay 200 and deduct 100
        ' give 10000 - 500 - 450 + 300 + 200 + 100 = 9650.
        pvSalesAmt = liCheckAmt - liNIamt - liTaxAmt + liCashOut + pnPrePayAmt + pnDeductAmt

        CalcTimeSales = True

' The success path falls through into this label and exits with the result already set to True.
ErrorHandler:
        On Error Resume Next
        Exit Function
BAD:
        Call ErrorProc("CalcTimeSales")
        GoTo ErrorHandler
        Resume Next
    End Function

    ''' <summary>
    ''' "WINDRV" sends the drawer command through the named printer. Every other type opens
    ''' pvCashDrawerPort as a port with the fixed settings shown and writes a type-specific byte
    ''' string.
    ''' </summary>
    Sub OPENCASHDRAWER(ByVal pvCashDrawerType As Object, ByVal pvCashDrawerPort As Object)
        '
        '        功能說明：
        '                開啟錢箱
        '傳回值  : 無
        Dim liPort As IntPtr
        Dim liStatus As Object
        On Error GoTo BAD
        If pvCashDrawerType = "WINDRV" Then
            Call OPENCASHDRAWER_WINDRV(pvCashDrawerPort)
        Else
            ' If the port cannot be opened, control skips straight to the close step, and nothing
            ' is sent.
            If Not PortOpen(pvCashDrawerPort, liPort, 9600, 0, 1000, 8) Then
                GoTo ErrorHandler
            End If
            Select Case pvCashDrawerType
                Case "STAR"
                    liStatus = Chr(&H7)
                    Call PortPut(liPort, liStatus)
                Case "CDPORT"
                    liStatus = Chr(&H17)
                    Call PortPut(liPort, liStatus)
                ' Any type other than STAR or CDPORT gets the same ESC "p" sequence that
                ' OPENCASHDRAWER_WINDRV sends.
                Case Else
                    liStatus = Chr(&H1B) & "p" & "0" & "2" & Chr(250)
                    Call PortPut(liPort, liStatus)
            End Select
        End If

' PortClose runs on every path that reaches this label, and errors from it are ignored.
ErrorHandler:
        On Error Resume Next
        Call PortClose(liPort)
        Exit Sub
BAD:
        Call ErrorProc("OpenCashDrawer")
        ' After the error is reported, execution continues with the statement after the one that
        ' failed, so the sub still reaches the close step.
        Resume Next
    End Sub

    ''' <summary>
    ''' Opens pvPrinter through EscP_Open, sends the drawer sequence as text, and closes the
    ''' printer.
    ''' </summary>
    Sub OPENCASHDRAWER_WINDRV(ByVal pvPrinter As Object)
        '
        '        功能說明：
        '                  以WindowsDriver-模式開啟錢箱[EPSON複製指令]
        '傳回值  : 無
        Dim liPort As IntPtr
        Dim lsSend, lsErr As String

        On Error GoTo BAD

        lsSend = ""
        lsErr = ""

        ' When the printer cannot be opened, the failure is logged with the printer name, and the
        ' sub exits without calling EscP_Close.
        If Not EscP_Open(pvPrinter, liPort) Then
            lsErr = _T("出單機連線錯誤", "") & ":"
            lsErr = lsErr & pvPrinter
            Call WriteLog(lsErr)
            Exit Sub
        End If
        lsSend = Chr(&H1B) & "p" & "0" & "2" & Chr(250)
        Call EscP_Text(liPort, lsSend)
ErrorHandler:
        ' The printer is closed on the error path as well.
        On Error Resume Next
        Call EscP_Close(liPort)
        Exit Sub
BAD:
        Call ErrorProc("bmBK3_OPENCASHDRAWER_WINDRV")
        GoTo ErrorHandler
        Resume Next
    End Sub

    ''' <summary>
    ''' Fills the captions of payment codes 1 to 4 from XXCODE. Any code with no row leaves its
    ''' caption empty.
    ''' </summary>
    Public Function getMainPayType(ByRef psPay1Cap As String _
                    , ByRef psPay2Cap As String _
                    , ByRef psPay3Cap As String _
                    , ByRef psPay4Cap As String) As Boolean
        On Error GoTo BAD

        Dim loRs As FitsRS
        Dim lvCode As Object

        psPay1Cap = ""
        psPay2Cap = ""
        psPay3Cap = ""
        psPay4Cap = ""

        vSQL = "SELECT Code, Dscp"
        vSQL = vSQL & " From XXCODE"
        ' On Postgres, CodeType is matched case-insensitively by comparing upper(CodeType) with
        ' 'PAYTYPE'. Other databases compare it with the literal 'PayType'.
        If goFC.Dscp = DBType.Postgres Then
            vSQL &= " WHERE upper(CodeType) = 'PAYTYPE' "
        Else
            vSQL = vSQL & " WHERE CodeType = 'PayType' "
        End If
        vSQL = vSQL & "   AND Code in ('1', '2', '3', '4')"
        vSQL = vSQL & " ORDER BY Code"
        loRs = goFC.Execute(vSQL, 0)
        Do While Not loRs.EOF
            lvCode = loRs("Code")
            ' Each row fills only the caption for its own code. Rows come in code order, and any
            ' code outside 1 to 4 is already excluded by the query.
            Select Case lvCode
                Case "1" : psPay1Cap = loRs("Dscp") & ""
                Case "2" : psPay2Cap = loRs("Dscp") & ""
                Case "3" : psPay3Cap = loRs("Dscp") & ""
                Case "4" : psPay4Cap = loRs("Dscp") & ""
            End Select
            loRs.MoveNext()
        Loop
        getMainPayType = True

ErrorHandler:
        On Error Resume Next
        Exit Function
BAD:
        Call ErrorSave("bmBK3_getMainPayType", "")
        GoTo ErrorHandler
        Resume Next
    End Function

    ''' <summary>
    ''' Same as getMainPayType, except that rows whose Remark is 'X' are left out, so their captions
    ''' stay empty.
    ''' </summary>
    Public Function getMainPayType2(ByRef psPay1Cap As String _
                    , ByRef psPay2Cap As String _
                    , ByRef psPay3Cap As String _
                    , ByRef psPay4Cap As String) As Boolean
        On Error GoTo BAD

        Dim loRs As FitsRS
        Dim lvCode As Object

        psPay1Cap = ""
        psPay2Cap = ""
        psPay3Cap = ""
        psPay4Cap = ""

        vSQL = "SELECT Code, Dscp"
        vSQL = vSQL & " From XXCODE"
        If goFC.Dscp = DBType.Postgres Then
            vSQL = vSQL & " WHERE upper(CodeType) = 'PAYTYPE' "
        Else
            vSQL = vSQL & " WHERE CodeType = 'PayType' "
        End If
        vSQL = vSQL & "   AND Code in ('1', '2', '3', '4')"
        ' Under SQL comparison rules, a row with a NULL Remark also fails this test and is left
        ' out.
        vSQL = vSQL & "   AND Remark <> 'X'"
        vSQL = vSQL & " ORDER BY Code"
        loRs = goFC.Execute(vSQL, 0)
        Do While Not loRs.EOF
            lvCode = loRs("Code")
            Select Case lvCode
                Case "1" : psPay1Cap = loRs("Dscp") & ""
                Case "2" : psPay2Cap = loRs("Dscp") & ""
                Case "3" : psPay3Cap = loRs("Dscp") & ""
                Case "4" : psPay4Cap = loRs("Dscp") & ""
            End Select
            loRs.MoveNext()
        Loop
        getMainPayType2 = True

ErrorHandler:
        On Error Resume Next
        Exit Function
BAD:
        Call ErrorSave("bmBK3_getMainPayType2", "")
        GoTo ErrorHandler
        Resume Next
    End Function

    ''' <summary>
    ''' Returns the Price1Cap, Price2Cap or Price3Cap column of the MENUTYPE row for pvTypeNo. The
    ''' result is empty when no row matches, when pvPriceType is not "1", "2" or "3", or when an
    ''' error occurs.
    ''' </summary>
    Function getPriceCap(ByVal pvTypeNo, ByVal pvPriceType) As String
        '
        '傳回值  : 文字 - 可能為空值
        Dim loRs As FitsRS
        On Error GoTo ErrorProc
        getPriceCap = ""

        vSQL = "Select * FROM MENUTYPE"
        ' Val turns pvTypeNo into a number before it goes into the SQL text, so a non-numeric
        ' value becomes 0.
        vSQL = vSQL & " WHERE TypeNo = " & Val(pvTypeNo)
        loRs = goFC.Execute(vSQL, 0)
        If loRs.EOF Then
            Exit Function
        End If
        Dim vsPC As String
        vsPC = ""
        Select Case pvPriceType
            Case "1" : vsPC = loRs("Price1Cap") & ""
            Case "2" : vsPC = loRs("Price2Cap") & ""
            Case "3" : vsPC = loRs("Price3Cap") & ""
        End Select
        getPriceCap = vsPC

ErrorHandler:
        On Error Resume Next
        Exit Function
ErrorProc:
        Call ErrorProc("getPriceCap")
        GoTo ErrorHandler
        Resume Next
    End Function
End Module
