' Computes daily and per-POS sales totals from the OCHECK check table and the ORDERI item table,
' and writes a recordset out as comma-separated text. SaveDDTable writes a header line, a line of
' field names, then one line per record. CalcPayTypeAmt, CalcDailySales and CalcPOSSales each
' build SQL strings, run them through goFC.Execute and read aggregate columns with ValFS. They
' return results through ByRef parameters. CalcDailySales and CalcPOSSales assign a vSQL variable
' that is not local to them, so each query overwrites it. Every function sets its result to False
' first, and ErrHand resumes at ErrorHandler after ErrorProc, so any runtime error returns False.
Option Strict Off
Option Explicit On

Partial Module bmBK3
    Public Function SaveDDTable( _
                                 ByVal psFileHeader As String _
                                 , ByVal pRST As FitsRS _
                                 , ByVal psw As System.IO.StreamWriter _
                                 ) As Boolean
        ' Purpose:
        '   Save DDTable
        On Error GoTo ErrHand
        ' The result stays False unless the record loop finishes; an error jumps to ErrHand and
        ' leaves through ErrorHandler with False.
        SaveDDTable = False

        ' The header is written before the EOF test, so an empty recordset still produces the
        ' header line but returns False with no field-name line.
        psw.WriteLine(psFileHeader)

        If pRST.EOF Then Exit Function

        Dim iRec As Integer = 0
        Dim i As Integer
        Dim sDBFieldName As String
        Dim sDBFields As String
        Dim sDBData As String
        Dim iDBFieldStart As Integer
        Dim eDBFieldType As FitsDataType

        i = 0
        sDBFields = ""

        ' Only column 0 is checked; when it is named RNO it is left out of both the field-name
        ' line and every data line.
        If UCase(pRST.FieldName(0)) = "RNO" Then
            iDBFieldStart = 1
        Else
            iDBFieldStart = 0
        End If

        ' Names are joined with commas and are not quoted; for fields RNO, ShopID, Amt the line is
        ' "ShopID,Amt".
        For i = iDBFieldStart To pRST.FieldCount - 1
            If i = iDBFieldStart Then
                sDBFields = pRST.FieldName(i) & ""
            Else
                sDBFields = sDBFields & "," & pRST.FieldName(i) & ""
            End If
        Next

        psw.WriteLine(sDBFields)

        Do While Not pRST.EOF
            iRec = iRec + 1
            For i = iDBFieldStart To pRST.FieldCount - 1

                ' Concatenating with "" turns the item into a string before the type-specific
                ' formatting below.
                sDBData = pRST.Item(i) & ""
                eDBFieldType = pRST.DataType(i)
                sDBFieldName = pRST.FieldName(i)

                ' Text and any unlisted type are quoted with QuotStr, and Numeric goes through
                ' ValFS. An empty DateTime becomes the bare word NULL, and other dates are
                ' formatted with the gCalendar pattern.
                Select Case eDBFieldType
                    Case FitsDataType.Text
                        sDBData = QuotStr(sDBData, False)

                    Case FitsDataType.Numeric
                        sDBData = ValFS(sDBData)
                    Case FitsDataType.DateTime
                        If sDBData = "" Then
                            sDBData = "NULL"
                        Else
                            Select Case UCase(sDBFieldName)
                                ' Only FILEDATE and UPDDATE keep the time of day; every other date
                                ' column is written with the date pattern alone.
                                Case "FILEDATE", "UPDDATE"
                                    sDBData = QuotStr(FormatFS(sDBData, gCalendar & " HH:mm:ss"), False)
                                Case Else
                                    sDBData = QuotStr(FormatFS(sDBData, gCalendar), False)
                            End Select
                        End If
                    Case Else
                        sDBData = QuotStr(sDBData, False)
                End Select

                ' sDBFields is reused for each row, so the first column restarts the string and
                ' drops the field-name line held from before.
                If i = iDBFieldStart Then
                    sDBFields = sDBData & ""
                Else
                    sDBFields = sDBFields & "," & sDBData & ""
                End If
            Next ''i

            psw.WriteLine(sDBFields)
            ' MoveNext comes after the line is written; without it the Do While loop would never
            ' reach EOF.
            pRST.MoveNext()
        Loop

        SaveDDTable = True
ErrorHandler:
        On Error Resume Next
        Exit Function
ErrHand:
        ErrorProc("bmBK3_SaveDDTable")
        Resume ErrorHandler
        Resume Next
    End Function

    ''' <summary>
    ''' Sums one payment amount for a business date, and for a shift when one is given, into
    ''' pdPayTypeAmt. Pay types "" and "1" to "4" read a column from a single query that sums
    ''' CashAmt and PayAmt1 to PayAmt4. Any other code sums CheckAmt minus CashAmt over checks whose
    ''' PayType equals that code.
    ''' </summary>
    Public Function CalcPayTypeAmt( _
                             ByVal psOPDate As String _
                             , ByVal psShiftID As String _
                             , ByVal psPayType As String _
                             , ByRef pdPayTypeAmt As Decimal _
                             ) As Boolean
        On Error GoTo ErrHand
        CalcPayTypeAmt = False
        Dim RST As FitsRS
        Dim vSQL As String = ""
        Dim dAmt As Decimal
        Select Case psPayType
            ' For example, psPayType "2" runs the five-column query and returns the PayAmt2 sum;
            ' "" returns the CashAmt sum.
            Case "", "1", "2", "3", "4"
                vSQL = "SELECT Sum(CashAmt) as CashAmt "
                vSQL = vSQL & " , Sum(PayAmt1) as PayAmt1 "
                vSQL = vSQL & " , Sum(PayAmt2) as PayAmt2 "
                vSQL = vSQL & " , Sum(PayAmt3) as PayAmt3 "
                vSQL = vSQL & " , Sum(PayAmt4) as PayAmt4 "
                vSQL = vSQL & " From OCHECK"
                vSQL = vSQL & " Where OPDate = " & goFC.QuotDate(psOPDate)
                ' An empty shift ID adds no ShiftID filter, so all shifts of the date are summed.
                If psShiftID <> "" Then
                    vSQL = vSQL & " And ShiftID = " & QuotStr(psShiftID, False)
                End If
                ' Only checks with a non-empty BillTime are counted. This query does not filter on
                ' DelMark, unlike CalcDailySales.
                vSQL = vSQL & "   AND BillTime <> '' "
                ' The aggregate has no GROUP BY and so returns one row, which is read directly
                ' without an EOF test.
                RST = goFC.Execute(vSQL, 0)

                Select Case psPayType
                    Case ""
                        dAmt = ValFS(RST.Item("CashAmt"))
                    Case "1"
                        dAmt = ValFS(RST.Item("PayAmt1"))
                    Case "2"
                        dAmt = ValFS(RST.Item("PayAmt2"))
                    Case "3"
                        dAmt = ValFS(RST.Item("PayAmt3"))
                    Case "4"
                        dAmt = ValFS(RST.Item("PayAmt4"))
                    Case Else
                End Select
            Case Else
                ' A check with CheckAmt 500 and CashAmt 200 adds 300 to this pay type's total.
                vSQL = "SELECT Sum(CheckAmt - CashAmt) as PayAmt "
                vSQL = vSQL & " From OCHECK"
                vSQL = vSQL & " Where OPDate = " & goFC.QuotDate(psOPDate)
                If psShiftID <> "" Then
                    vSQL = vSQL & " And ShiftID = " & QuotStr(psShiftID, False)
                End If
                vSQL = vSQL & "   AND BillTime <> '' "
                vSQL = vSQL & "   and PayType = " & QuotStr(psPayType, False)
                RST = goFC.Execute(vSQL, 0)
                dAmt = ValFS(RST.Item("PayAmt"))
        End Select

        ' pdPayTypeAmt is assigned only on success; after an error it keeps the caller's value.
        pdPayTypeAmt = dAmt

        CalcPayTypeAmt = True
ErrorHandler:
        On Error Resume Next
        Exit Function
ErrHand:
        ErrorProc("CalcPayTypeAmt")
        Resume ErrorHandler
        Resume Next
    End Function

    ''' <summary>
    ''' Builds the day's sales figures, for one shift when pvShiftID is non-empty. Check-level sums
    ''' come from OCHECK. Discount, cash-out, prepay and NI amounts come from ORDERI items joined to
    ''' their checks. All queries use the same date, BillTime and DelMark filters. The net sales
    ''' amount and average per customer are then derived from these figures. Returns False with
    ''' zeroed outputs when the day has no billed, undeleted check.
    ''' </summary>
    Public Function CalcDailySales( _
                            ByVal pvOPDate As Object _
                            , ByVal pvShiftID As Object _
                            , ByRef pvCheckAmt As Object _
                            , ByRef pvCashOut As Object _
                            , ByRef pvPrePayAmt As Object _
                            , ByRef pvNIamt As Object _
                            , ByRef pvDeductAmt As Object _
                            , ByRef pvSalesAmt As Object _
                            , ByRef pvCustTotal As Object _
                            , ByRef pvCustAvgAmt As Object _
                            , ByRef pvTaxAmt As Object _
                            , Optional ByRef pdDiscount As Object = 0 _
                            , Optional ByRef pdDOAmt As Object = 0 _
                            ) As Boolean
        On Error GoTo ErrHand
        CalcDailySales = False
        Dim RST As FitsRS
        Dim sMsg As String = ""
        Dim dCashOutAmt As Object
        Dim dCheckAmt As Decimal
        Dim iCountCheck As Integer
        Dim iCustTotal1 As Integer = 0
        Dim dDeductAmt As Decimal
        Dim dDiscount1 As Decimal
        Dim dNIamt As Decimal
        Dim dTaxAmt As Decimal
        Dim dOrderAmt As Decimal
        Dim dServiceAmt As Decimal
        Dim dDOAmt As Decimal
        Dim dPrePayAmt As Decimal
        Dim vOPDate As Object = pvOPDate
        Dim vShiftID As String = pvShiftID
        ' The ByRef outputs are zeroed before querying, so an early exit on a day without data
        ' hands back zeros.
        pvCheckAmt = 0
        pvDeductAmt = 0
        pvCashOut = 0
        pvPrePayAmt = 0
        pvNIamt = 0
        pvDeductAmt = 0
        pvSalesAmt = 0
        pvCustTotal = 0
        pvCustAvgAmt = 0
        pdDiscount = 0
        pdDOAmt = 0
        vSQL = ""
        ' The date filter is a single OPDate, so the GROUP BY yields at most one row. EOF then
        ' means nothing matched, and the function exits with False.
        vSQL = vSQL & "SELECT OPDate"
        vSQL = vSQL & "   , Sum(OrderAmt) as OrderAmt"
        vSQL = vSQL & "   , Sum(Service) as ServiceAmt"
        vSQL = vSQL & "   , Sum(Discount) as DiscountAmt"
        vSQL = vSQL & "   , Sum(DeductAmt) as DeductAmt"
        vSQL = vSQL & "   , Sum(Tax) as TaxAmt"
        vSQL = vSQL & "   , Sum(CheckAmt) as CheckAmt"
        vSQL = vSQL & "   , Sum(CustTotal) as CustTotal "
        vSQL = vSQL & "   , Count(CheckNo) as CountCheck "
        vSQL = vSQL & " From OCHECK"
        vSQL = vSQL & " Where OPDate = " & goFC.QuotDate(vOPDate)
        vSQL = vSQL & "   AND BillTime <> '' "
        vSQL = vSQL & "   AND DelMark <> 'X' "
        If vShiftID <> "" Then
            vSQL = vSQL & "   AND ShiftID = " & QuotStr(vShiftID, False)
        End If
        vSQL = vSQL & " GROUP By OPDate"
        RST = goFC.Execute(vSQL, 0)
        If RST.EOF Then
            sMsg = "沒有當日交易資料"
            Exit Function
        End If
        dOrderAmt = ValFS(RST.Item("OrderAmt") & "")
        dServiceAmt = ValFS(RST.Item("ServiceAmt") & "")
        dDiscount1 = ValFS(RST.Item("DiscountAmt") & "")
        dTaxAmt = ValFS(RST.Item("TaxAmt") & "")
        iCustTotal1 = ValFS(RST.Item("CustTotal") & "")
        iCountCheck = ValFS(RST.Item("CountCheck") & "")

        dCheckAmt = ValFS(RST.Item("CheckAmt") & "")
        dDeductAmt = ValFS(RST.Item("DeductAmt") & "")
        pvDeductAmt = dDeductAmt
        pvCheckAmt = dCheckAmt
        ' When the CustTotal sum is zero or negative, the check count stands in for customers; 12
        ' checks with CustTotal 0 give 12.
        If iCustTotal1 <= 0 Then
            iCustTotal1 = iCountCheck
        End If
        pvCustTotal = iCustTotal1
        pvTaxAmt = dTaxAmt
        pdDiscount = dDiscount1

        dDOAmt = 0
        '計算 DOAMT 的來源之一： ItemType =  折扣 
        vSQL = "SELECT Sum(i.Amt) as SumAmt"
        ' Although this is a LEFT JOIN, the WHERE conditions on c columns drop items without a
        ' matching check, so only items of the filtered checks are summed.
        vSQL = vSQL & "  FROM ORDERI i LEFT JOIN OCHECK c "
        vSQL = vSQL & "    ON i.RefCheckNo = c.CheckNo "
        vSQL = vSQL & " Where c.OPDate = " & goFC.QuotDate(vOPDate)
        vSQL = vSQL & "   AND c.BillTime <> '' "
        vSQL = vSQL & "   AND c.DelMark <> 'X' "
        If vShiftID <> "" Then
            vSQL = vSQL & "   AND c.ShiftID = " & QuotStr(vShiftID, False)
        End If
        ' Negative-priced items with a RefKPType are summed and negated, so item amounts of -50
        ' and -30 give a DOAmt of 80. Items named with the 支出 prefix are left out here.
        vSQL = vSQL & "   AND i.Price < 0 "
        vSQL = vSQL & "   AND i.RefKPType <> ''  "
        vSQL = vSQL & "   AND Not ( i.ItemName like '支出%' ) "
        RST = goFC.Execute(vSQL, 0)
        If Not RST.EOF Then
            dDOAmt = ValFS(RST.Item("SumAmt") & "") * (-1)
        End If
        pdDOAmt = dDOAmt
        '計算 支出  
        vSQL = "SELECT Sum(i.Amt) as SumAmt "
        vSQL = vSQL & "  FROM ORDERI i LEFT JOIN OCHECK c "
        vSQL = vSQL & "    ON i.RefCheckNo = c.CheckNo "
        vSQL = vSQL & " Where c.OPDate = " & goFC.QuotDate(vOPDate)
        vSQL = vSQL & "   AND c.BillTime <> '' "
        vSQL = vSQL & "   AND c.DelMark <> 'X' "
        ' Cash-out is any negative-priced item whose name starts with 支出, whatever its RefKPType;
        ' the negated sum makes -200 into 200.
        vSQL = vSQL & "   AND i.Price < 0 "
        If vShiftID <> "" Then
            vSQL = vSQL & "   AND c.ShiftID = " & QuotStr(vShiftID, False)
        End If
        vSQL = vSQL & "  AND i.ItemName Like '支出%' "
        RST = goFC.Execute(vSQL, 0)
        dCashOutAmt = 0
        If Not RST.EOF Then
            dCashOutAmt = ValFS(RST.Item("SumAmt") & "") * (-1)
        End If
        pvCashOut = dCashOutAmt
        '計算預收 amt 小於 0 的 
        dPrePayAmt = 0
        vSQL = "SELECT Sum(i.Amt) as SumAmt"
        vSQL = vSQL & "  FROM ORDERI i LEFT JOIN OCHECK c "
        vSQL = vSQL & "    ON i.RefCheckNo = c.CheckNo "
        vSQL = vSQL & " Where c.OPDate = " & goFC.QuotDate(vOPDate)
        vSQL = vSQL & "   AND c.BillTime <> '' "
        vSQL = vSQL & "   AND c.DelMark <> 'X' "
        If vShiftID <> "" Then
            vSQL = vSQL & "   AND c.ShiftID = " & QuotStr(vShiftID, False)
        End If
        ' Prepay takes negative-priced items with a NULL or empty RefKPType that are not 支出 items.
        ' Together with the two queries above, this splits negative-priced items into disjoint
        ' groups.
        vSQL = vSQL & "   AND i.Price < 0 "
        vSQL = vSQL & "   AND (i.RefKPType is NULL or i.RefKPType = '' ) "
        vSQL = vSQL & "   AND Not ( i.ItemName like '支出%' ) "
        RST = goFC.Execute(vSQL, 0)
        If Not RST.EOF Then
            dPrePayAmt = ValFS(RST.Item("SumAmt") & "") * (-1)
        End If
        pvPrePayAmt = dPrePayAmt
        '計算 NI
        dNIamt = 0
        vSQL = "SELECT Sum(i.Amt) as SumAmt"
        vSQL = vSQL & "  FROM ORDERI i LEFT JOIN OCHECK c "
        vSQL = vSQL & "    ON i.RefCheckNo = c.CheckNo "
        vSQL = vSQL & " Where c.OPDate = " & goFC.QuotDate(vOPDate)
        vSQL = vSQL & "   AND c.BillTime <> '' "
        vSQL = vSQL & "   AND c.DelMark <> 'X' "
        If vShiftID <> "" Then
            vSQL = vSQL & "   AND c.ShiftID = " & QuotStr(vShiftID, False)
        End If
        ' NI is summed from positive-priced items flagged NI in either RefKPType or ItemType and
        ' is kept positive, not negated.
        vSQL = vSQL & "   AND i.Price > 0 "
        vSQL = vSQL & "   AND (i.RefKPType = 'NI' or i.ItemType = 'NI' )"
        RST = goFC.Execute(vSQL, 0)
        If Not RST.EOF Then
            dNIamt = ValFS(RST.Item("SumAmt") & "")
        End If
        pvNIamt = dNIamt

        ' Net sales add back cash-out, prepay and deduct to the check total, then remove NI and
        ' tax. For example, 10000 − 500 − 476 + 200 + 300 + 100 = 9624. DOAmt and discount are
        ' returned but not used in this figure.
        pvSalesAmt = dCheckAmt - dNIamt - dTaxAmt + dCashOutAmt + dPrePayAmt + dDeductAmt

        If pvCustTotal > 0 Then
            ' The average uses Math.Round with its default midpoint rule; 9625 over 10 customers
            ' gives 962.5, which rounds to 962.
            pvCustAvgAmt = Math.Round(pvSalesAmt / pvCustTotal)
        Else
            pvCustAvgAmt = 0
        End If

        CalcDailySales = True
ErrorHandler:
        On Error Resume Next
        Exit Function
ErrHand:
        ErrorProc("CalcDailySales")
        Resume ErrorHandler
        Resume Next
    End Function


    ''' <summary>
    ''' Computes the same sales figures for one POSID on a date, without a shift filter or DelMark
    ''' filter. It returns no discount, DOAmt or customer average.
    ''' </summary>
    Public Function CalcPOSSales( _
                          ByVal pvOPDate As Object _
                          , ByVal pvPOSID As Object _
                          , ByRef pvCheckAmt As Object _
                          , ByRef pvTaxAmt As Object _
                          , ByRef pvNIamt As Object _
                          , ByRef pvCashOut As Object _
                          , ByRef pvPrePayAmt As Object _
                          , ByRef pvDeductAmt As Object _
                          , ByRef pvSalesAmt As Object _
                          , ByRef pvCustTotal As Object _
                          ) As Boolean
        '統計各POS 的營業額
        On Error GoTo ErrHand
        CalcPOSSales = False
        Dim RST As FitsRS
        Dim sMsg As String
        Dim dCashOutAmt As Object
        Dim dCheckAmt As Object
        Dim dNIamt As Object
        Dim dCustTotal As Object
        Dim dDeductAmt As Object
        Dim dTaxAmt As Object
        Dim dPrePayAmt As Object
        Dim sPOSID As Object
        pvCheckAmt = 0
        pvDeductAmt = 0
        pvCashOut = 0
        pvPrePayAmt = 0
        pvNIamt = 0
        pvDeductAmt = 0
        pvSalesAmt = 0
        sPOSID = pvPOSID

        Dim vConditionSQL As Object
        ' The condition is built once and appended to every query. It refers to alias c, which is
        ' why the first query names OCHECK c.
        vConditionSQL = " Where c.OPDate = " & goFC.QuotDate(pvOPDate)
        vConditionSQL = vConditionSQL & " AND c.BillTIme <> ''  "
        vConditionSQL = vConditionSQL & " AND c.POSID =  "
        vConditionSQL = vConditionSQL & QuotStr(sPOSID, False)
        vSQL = ""
        vSQL = vSQL & "SELECT Sum(OrderAmt) as OrderAmt"
        vSQL = vSQL & "   , Sum(Service) as ServiceAmt"
        vSQL = vSQL & "   , Sum(Discount) as DiscountAmt"
        vSQL = vSQL & "   , Sum(Tax) as TaxAmt"
        vSQL = vSQL & "   , Sum(DeductAmt) as DeductAmt"
        vSQL = vSQL & "   , Sum(CheckAmt) as CheckAmt"
        vSQL = vSQL & "   , Sum(CustTotal) as CustTotal"
        vSQL = vSQL & " From OCHECK c"
        vSQL = vSQL & vConditionSQL
        RST = goFC.Execute(vSQL, 0)
        ' With no GROUP BY the aggregate returns one row even when no check matches; the sums then
        ' reach ValFS as empty strings.
        If RST.EOF Then
            sMsg = "沒有當日交易資料"
            Exit Function
        End If

        dCheckAmt = ValFS(RST.Item("CheckAmt") & "")
        dCustTotal = ValFS(RST.Item("CustTotal") & "")
        dDeductAmt = ValFS(RST.Item("DeductAmt") & "")
        dTaxAmt = ValFS(RST.Item("TaxAmt") & "")

        pvCheckAmt = dCheckAmt
        pvDeductAmt = dDeductAmt
        pvTaxAmt = dTaxAmt
        pvCustTotal = dCustTotal

        '計算 支出  
        vSQL = "SELECT Sum(i.Amt) as SumAmt "
        vSQL = vSQL & "  FROM ORDERI i LEFT JOIN OCHECK c "
        vSQL = vSQL & "    ON i.RefCheckNo = c.CheckNo "
        vSQL = vSQL & vConditionSQL
        ' Unlike the daily cash-out query, this one has no Price < 0 filter, so every item named
        ' with the 支出 prefix is summed and negated.
        vSQL = vSQL & "  AND i.ItemName like '支出%' "
        RST = goFC.Execute(vSQL, 0)
        dCashOutAmt = 0
        If Not RST.EOF Then
            dCashOutAmt = ValFS(RST.Item("SumAmt") & "") * (-1)
        End If
        pvCashOut = dCashOutAmt
        '計算預收 amt 小於 0 的  
        dPrePayAmt = 0
        vSQL = "SELECT Sum(i.Amt) as SumAmt"
        vSQL = vSQL & "  FROM ORDERI i LEFT JOIN OCHECK c "
        vSQL = vSQL & "    ON i.RefCheckNo = c.CheckNo "
        vSQL = vSQL & vConditionSQL
        vSQL = vSQL & "   AND i.Price < 0 "
        vSQL = vSQL & "   AND (i.RefKPType is NULL or i.RefKPType = '' ) "
        vSQL = vSQL & "   AND not ( i.ItemName like  '支出%' ) "
        RST = goFC.Execute(vSQL, 0)
        If Not RST.EOF Then
            dPrePayAmt = ValFS(RST.Item("SumAmt") & "") * (-1)
        End If
        pvPrePayAmt = dPrePayAmt
        '計算 NI
        dNIamt = 0
        vSQL = "SELECT Sum(i.Amt) as SumAmt"
        vSQL = vSQL & "  FROM ORDERI i LEFT JOIN OCHECK c "
        vSQL = vSQL & "    ON i.RefCheckNo = c.CheckNo "
        vSQL = vSQL & vConditionSQL
        vSQL = vSQL & "   AND i.Price > 0 "
        ' NI here matches only RefKPType = 'NI', while CalcDailySales also accepts ItemType =
        ' 'NI'.
        vSQL = vSQL & "   AND i.RefKPType = 'NI' "
        RST = goFC.Execute(vSQL, 0)
        If Not RST.EOF Then
            dNIamt = ValFS(RST.Item("SumAmt") & "")
        End If
        pvNIamt = dNIamt
        ' This uses the same formula as CalcDailySales, but the values are Objects, so the
        ' arithmetic is late-bound under Option Strict Off.
        pvSalesAmt = dCheckAmt - dTaxAmt - dNIamt + dCashOutAmt + dPrePayAmt + dDeductAmt
        CalcPOSSales = True
ErrorHandler:
        On Error Resume Next
        Exit Function
ErrHand:
        ErrorProc("CalcPOSSales")
        Resume ErrorHandler
        Resume Next
    End Function


End Module
