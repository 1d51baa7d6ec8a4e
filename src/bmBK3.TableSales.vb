' Totals billed checks for one business date and table type into sales figures, looks up a menu
' type name, and exports a purchase order to a text file. CalcTblSales builds one WHERE clause and
' reuses it in five queries, so every figure covers the same set of checks. GenPOFile calls
' WriteText with a section name, then passes the matching rows to WriteToCSV on the same path,
' header first and items second. Each function sends runtime errors to ErrorProc and then returns
' its default result, False or an empty string.
Imports ADODB
Imports C1.Win.C1FlexGrid


Partial Module bmBK3

    '計算指定日期內的銷售額'
    Public Function CalcTblSales(ByVal pvOPDate, ByVal pvShiftID, ByVal pvTblType, _
                                 ByRef pvCheckAmt, ByRef pvTaxAmt, ByRef pvNIamt, ByRef pvCashOut, _
                                 ByRef pvPrePayAmt, ByRef pvDeductAmt, ByRef pvSalesAmt, ByRef pvCustTotal, _
                                 ByRef pvSeqCount, ByRef pvService, _
                                 Optional ByVal pvPOSID = "") _
                                As Boolean

        ' Any runtime error goes to Err_Handler, which calls ErrorProc and returns False; outputs
        ' already assigned keep their values.
        On Error GoTo Err_Handler

        CalcTblSales = False
        Dim xfRS As FitsRS
        Dim lvRC As String
        Dim lvTaxAmt, lvSums, lvSums2, lvSums3 As Object
        Dim lvCustTotal As Object
        Dim lvPrePayAmt, lvSalesAmt As Object
        Dim lvNIamt As Object
        Dim lvService As Object
        Dim lvCountH As Object
        Dim lvQuotDate, lvTblType As Object

        lvQuotDate = pvOPDate
        lvTblType = pvTblType

        ' The amount outputs are zeroed so an early exit leaves them at 0; pvCustTotal, pvSeqCount
        ' and pvService are not reset and keep the caller's values when no rows match.
        pvCheckAmt = 0
        pvTaxAmt = 0
        pvCashOut = 0
        pvPrePayAmt = 0
        pvNIamt = 0
        pvDeductAmt = 0
        pvSalesAmt = 0

        Dim lvSQLwhere As String = ""

        '--依行動結帳日期為 WHERE 條件--
        'OPDate 為 Null 的原因
        '1.因為結帳後才可以寫入 CarDate ( 行動訂單才會有 OPDate )
        '2.為了抓取 Edit 修改時段的訂單            
        If lvQuotDate = gOPDate Then
            ' Only for the current business date gOPDate are checks with a null OPDate included as
            ' well.
            lvSQLwhere = lvSQLwhere & " Where (c.OPDate = " & goFC.QuotDate(lvQuotDate)
            lvSQLwhere = lvSQLwhere & "        OR c.OPDate is NULL ) "
        Else
            lvSQLwhere = lvSQLwhere & " Where c.OPDate = " & goFC.QuotDate(lvQuotDate)
        End If

        ' Only checks with a non-empty BillTime and a delmark other than 'X' are counted.
        lvSQLwhere = lvSQLwhere & " AND c.BillTIme <> ''  "
        lvSQLwhere = lvSQLwhere & " AND c.delmark <> 'X'  "

        ' An empty shift ID or POS ID means that column is not filtered.
        If pvShiftID <> "" Then
            lvSQLwhere = lvSQLwhere & " AND c.ShiftID = " & QuotStr(pvShiftID, False)
        End If

        ' The table type filter is always applied, and because it tests ti.TblType, orders whose
        ' table has no TblInfo row drop out despite the left join.
        lvSQLwhere = lvSQLwhere & " AND ti.TblType =  " & QuotStr(lvTblType, False)

        If pvPOSID <> "" Then
            lvSQLwhere = lvSQLwhere & " AND c.POSID = " & QuotStr(pvPOSID, False)
        End If

        vSQL = ""
        ' DISTINCT c.* keeps a check from being summed once per joined Orderh row.
        vSQL = vSQL & "SELECT distinct c.* "
        vSQL = vSQL & " From ( Orderh h inner Join Ocheck c on h.CheckNo = c.CheckNo )"
        vSQL = vSQL & "       Left Join TblInfo ti "
        vSQL = vSQL & "   ON h.TblName = ti.TblName "
        vSQL = vSQL & lvSQLwhere

        xfRS = goFC.Execute(vSQL, 0)
        ' With no matching checks the function returns False, and every amount output stays 0.
        If xfRS.EOF Then
            lvRC = "沒有當日交易資料"
            Exit Function
        End If
        lvSums = 0
        lvCustTotal = 0
        lvSums3 = 0
        lvTaxAmt = 0
        lvService = 0

        While Not xfRS.EOF
            ' Concatenating "" turns a null field into an empty string before ValFS converts it.
            lvSums = lvSums + ValFS(xfRS("CheckAmt") & "")
            lvCustTotal = lvCustTotal + ValFS(xfRS("CustTotal") & "")
            lvSums3 = lvSums3 + ValFS(xfRS("DeductAmt") & "")
            lvTaxAmt = lvTaxAmt + ValFS(xfRS("Tax") & "")
            lvService = lvService + ValFS(xfRS("Service") & "")

            xfRS.MoveNext()
        End While

        pvCheckAmt = lvSums
        pvDeductAmt = lvSums3
        pvTaxAmt = lvTaxAmt
        pvCustTotal = lvCustTotal

        vSQL = "SELECT Sum(i.Amt) as SumAmt "
        vSQL = vSQL & "  FROM (ORDERI i inner JOIN OCHECK c ON i.RefCheckNo = c.CheckNo ) "
        vSQL = vSQL & "       Left Join TblInfo ti "
        vSQL = vSQL & "   ON i.TblName = ti.TblName "
        vSQL = vSQL & lvSQLwhere

        ' Cash paid out is the sum of items whose name starts with 支出, negated: item amounts
        ' totalling -250 give pvCashOut 250.
        vSQL = vSQL & "  AND i.ItemName like '支出%' "

        xfRS = goFC.Execute(vSQL, 0)
        lvSums2 = 0
        If Not xfRS.EOF Then
            lvSums2 = ValFS(xfRS("SumAmt") & "") * -1
        End If
        pvCashOut = lvSums2

        lvPrePayAmt = 0
        vSQL = "SELECT Sum(i.Amt) as SumAmt"
        vSQL = vSQL & "  FROM (ORDERI i inner JOIN OCHECK c ON i.RefCheckNo = c.CheckNo ) "
        vSQL = vSQL & "       Left Join TblInfo ti "
        vSQL = vSQL & "   ON i.TblName = ti.TblName "
        vSQL = vSQL & lvSQLwhere
        ' Prepayment is the sum of negative-price items with no RefKPType, excluding cash-out
        ' items so no item is counted twice, and it is negated the same way.
        vSQL = vSQL & "   AND i.Price < 0 "
        vSQL = vSQL & "   AND (i.RefKPType is NULL or i.RefKPType = '' ) "
        vSQL = vSQL & "   AND not ( i.ItemName like '支出%' ) "

        xfRS = goFC.Execute(vSQL, 0)
        If Not xfRS.EOF Then
            lvPrePayAmt = ValFS(xfRS("SumAmt") & "") * -1
        End If
        pvPrePayAmt = lvPrePayAmt


        '抓贈送金額NI
        lvNIamt = 0
        vSQL = "SELECT Sum(i.Amt) as SumAmt"
        vSQL = vSQL & "  FROM (ORDERI i inner JOIN OCHECK c ON i.RefCheckNo = c.CheckNo ) "
        vSQL = vSQL & "       Left Join TblInfo ti "
        vSQL = vSQL & "   ON i.TblName = ti.TblName "
        vSQL = vSQL & lvSQLwhere
        ' The NI gift amount sums positive-price items with RefKPType 'NI' and is not negated.
        vSQL = vSQL & "   AND i.Price > 0 "
        vSQL = vSQL & "   AND i.RefKPType = 'NI' "
        xfRS = goFC.Execute(vSQL, 0)
        If Not xfRS.EOF Then
            lvNIamt = ValFS(xfRS("SumAmt") & "")
        End If
        pvNIamt = lvNIamt


        ' Example: CheckAmt 1000, tax 50, NI 100, cash out 200, prepay 300, deduct 20 gives
        ' 1000-50-100+200+300+20 = 1370.
        lvSalesAmt = lvSums - lvTaxAmt - lvNIamt + lvSums2 + lvPrePayAmt + lvSums3
        pvSalesAmt = lvSalesAmt

        '抓出總人數
        lvCountH = 0
        vSQL = ""
        ' This counts the non-null orderpid values over the joined rows without DISTINCT, so each
        ' order header of each check adds one to pvSeqCount.
        vSQL = vSQL & "SELECT count(h.orderpid) as CountH "
        vSQL = vSQL & " From ( Orderh h inner Join Ocheck c on h.CheckNo = c.CheckNo )"
        vSQL = vSQL & "       Left Join TblInfo ti "
        vSQL = vSQL & "   ON h.TblName = ti.TblName "
        vSQL = vSQL & lvSQLwhere
        xfRS = goFC.Execute(vSQL, 0)
        If Not xfRS.EOF Then
            lvCountH = ValFS(xfRS("CountH") & "")
        End If

        pvSeqCount = lvCountH
        pvService = lvService

        ' True is returned only when every query has run without an error.
        CalcTblSales = True

EXIT_Function:
        On Error Resume Next
        Exit Function
Err_Handler:
        ErrorProc("CalcTblSales")
        Resume EXIT_Function

    End Function


    '抓類別
    Function getTypeName(ByVal pvTypeNo) As String
        ' Returns an empty string when no MenuType row matches or an error occurs.
        On Error GoTo Err_Handler
        getTypeName = ""
        Dim lvSQL As Object, lvRS As FitsRS
        lvSQL = " Select TypeName From MenuType "
        ' TypeNo is put into the SQL as a number through ValFS, not as a quoted string.
        lvSQL = lvSQL & " Where  TypeNo = " & bmBase.ValFS(pvTypeNo & "")
        lvRS = goFC.Execute(lvSQL, 0)
        If Not lvRS.EOF Then
            getTypeName = lvRS("TypeName") & ""
        End If
EXIT_Function:
        On Error Resume Next
        Exit Function
Err_Handler:
        ErrorProc("bmBK3_getTypeName")
        Resume EXIT_Function
    End Function

    Function GenPOFile(ByVal pvPath, ByVal pvOrderNo) As Boolean
        On Error GoTo Err_Handler
        Dim lvTargetDir
        Dim lvTargetPath
        Dim lvFN
        Dim pvFN
        Dim lvRS As FitsRS

        GenPOFile = False

        ' If the folder does not exist, it returns False and writes nothing.
        If bmBase.DirExists(pvPath) Then
            lvTargetDir = pvPath
        Else
            Exit Function
        End If

        ' For example, order A12 in store 01 gives the file name POA12_01.txt.
        lvFN = "PO" & pvOrderNo & "_" & gStoreID & ".txt"

        lvTargetPath = AddBackslash(lvTargetDir, "\") & lvFN

        '刪除檔案
        If FileExists(lvTargetPath) Then
            ' A file left from an earlier export is deleted before the new one is written.
            Kill(lvTargetPath)
        End If

        '*** 開始組 H 的檔案 ***
        pvFN = "TABLECSV_PO_H"

        vSQL = "Select SourceID , OrderType , OrderNo , OrderDate , AreaCode , "
        vSQL = vSQL & "CustName , VIPNo , Addr , TEL1 , TEL2 , UBNo , INVCustName , INVType , "
        vSQL = vSQL & "PayType  , ShipDate , ShipTime  , ShipCustName , ShipAddr , ShipTerm ,  ShipTEL1 ,"
        vSQL = vSQL & "ShipTEL2 , Discount , MiscAmt , PayedAmt , Amt  ,INVMark , ClearMark , Status , Remark ,"
        vSQL = vSQL & "POSID , UserID , UpdUserID ,StoreID , FileDate , UpdDate  From PO_H"
        vSQL = vSQL & " WHERE OrderNo = " & QuotStr(pvOrderNo, False)

        lvRS = goFC.Execute(vSQL, 0)


        If Not (lvRS.EOF) Then
            ' The TABLECSV_PO_H section name goes first, then the PO_H rows are passed to
            ' WriteToCSV.
            WriteText(pvFN, lvTargetPath, Nothing)
            lvRS.WriteToCSV(lvTargetPath, "", True)
        Else
            ' With no header row, only the TABLECSV_DELETE section name is written and the
            ' function returns False.
            pvFN = "TABLECSV_DELETE"
            WriteText(pvFN, lvTargetPath, Nothing)
            Exit Function
        End If

        '*** 開始組 I 的檔案 ***
        pvFN = "TABLECSV_PO_I"

        vSQL = "Select SourceID , OrderType , OrderNo ,"
        vSQL = vSQL & "OrderDate , AreaCode , ShipDate , ShipTime , "
        vSQL = vSQL & "PayType , ListNo , TypeNo , TypeName , ItemName ,"
        vSQL = vSQL & "Price , PriceType , PriceCap , Qty , Amt , KPType ,"
        vSQL = vSQL & "ItemType , ItemCode , DelMark , Remark , POSID ,"
        vSQL = vSQL & "UserID , UpdUserID , StoreID , FileDate , UpdDate  From PO_I"
        vSQL = vSQL & " Where OrderNo = " & QuotStr(pvOrderNo, False)
        ' Item rows are ordered by Rno.
        vSQL = vSQL & " Order by Rno  "

        lvRS = goFC.Execute(vSQL, 0)
        ' An order with a header but no items still returns True.
        If Not (lvRS.EOF) Then
            WriteText(pvFN, lvTargetPath, Nothing)
            lvRS.WriteToCSV(lvTargetPath, "", True)
        End If

        GenPOFile = True
EXIT_Function:
        On Error Resume Next
        Exit Function
Err_Handler:
        ErrorProc("bmBK3_GenPOFile")
        Resume EXIT_Function

    End Function


End Module
