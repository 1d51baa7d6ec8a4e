' Deletes one day's posted transaction, report, card-log and stocktake rows from a series of
' tables, each filtered on its own date column, then removes that day's xxAPLog entry. Each
' statement runs through goFC.Execute in a fixed order, sharing the module-level vSQL and
' vRecAffected. The result reports False if the date is invalid or ErrorHandler ran.
Partial Module bmBK3

#Region "INIT01-清除作業用資料 ClearTxnData"
    ''' <summary>
    ''' Returns True only when no error reached ErrorHandler; an invalid pvTxnDate returns False
    ''' before any table is touched.
    ''' </summary>
    Function ClearTxnData(ByVal pvTxnDate) As Object
        Dim vActionID As String, lbErr As Boolean

        On Error GoTo ErrorHandler
        ' Set first so the early exit on a bad date reports failure.
        ClearTxnData = False

        If Not IsDate(pvTxnDate) Then Exit Function

        '進貨單過帳檔
        vSQL = "DELETE FROM " & "M_CHECK"
        vSQL = vSQL & " WHERE OPDate = " & goFC.QuotDate(pvTxnDate)
        goFC.Execute(vSQL, vRecAffected)
        '進貨單過帳品號檔
        vSQL = "DELETE FROM " & "ORDERI"
        vSQL = vSQL & " WHERE OPDate = " & goFC.QuotDate(pvTxnDate)
        goFC.Execute(vSQL, vRecAffected)
        '進貨單日報表
        vSQL = "DELETE FROM " & "ORDERH"
        vSQL = vSQL & " WHERE OPDate = " & goFC.QuotDate(pvTxnDate)
        goFC.Execute(vSQL, vRecAffected)
        '銷貨單日報表檔
        vSQL = "DELETE FROM " & "INVOICE"
        vSQL = vSQL & " WHERE OPDate = " & goFC.QuotDate(pvTxnDate)
        goFC.Execute(vSQL, vRecAffected)
        '達交單明細檔
        vSQL = "DELETE FROM " & "OCHECK"
        vSQL = vSQL & " WHERE OPDate = " & goFC.QuotDate(pvTxnDate)
        goFC.Execute(vSQL, vRecAffected)
        '現金日報表相關資料檔
        '出貨單過帳檔
        vSQL = "DELETE FROM " & "M_SLIP"
        ' Tables keep the day in different columns (SlipDate, SCDate, OrderDate, TransDate), so
        ' each WHERE names its own.
        vSQL = vSQL & " WHERE SlipDate = " & goFC.QuotDate(pvTxnDate)
        goFC.Execute(vSQL, vRecAffected)
        '現金日報表
        vSQL = "DELETE FROM " & "MATRPT"
        vSQL = vSQL & " WHERE SCDate = " & goFC.QuotDate(pvTxnDate)
        goFC.Execute(vSQL, vRecAffected)
        '出貨單過帳品號檔
        vSQL = "DELETE FROM " & "MATORDER"
        vSQL = vSQL & " WHERE OrderDate = " & goFC.QuotDate(pvTxnDate)
        goFC.Execute(vSQL, vRecAffected)
        '添油報表耗油量資料檔
        vSQL = "DELETE FROM " & "MATIO"
        vSQL = vSQL & " WHERE OPDate = " & goFC.QuotDate(pvTxnDate)
        goFC.Execute(vSQL, vRecAffected)
        '會員卡交易紀錄檔
        vSQL = "DELETE FROM " & "VCardLog"
        vSQL = vSQL & " WHERE TxnDate = " & goFC.QuotDate(pvTxnDate)
        goFC.Execute(vSQL, vRecAffected)
        '紅利點數異動檔
        vSQL = "DELETE FROM " & "VIPPointI"
        vSQL = vSQL & " WHERE TransDate = " & goFC.QuotDate(pvTxnDate)
        goFC.Execute(vSQL, vRecAffected)
        '員工盤點單頭檔
        On Error Resume Next
        vSQL = "DELETE FROM " & "TK_H"
        vSQL = vSQL & " WHERE TKDateS = " & goFC.QuotDate(pvTxnDate)
        ' Unlike the tables above, stocktake headers are also limited to the current store,
        ' gStoreID.
        vSQL = vSQL & "   and StoreID = " & QuotStr(gStoreID)
        goFC.Execute(vSQL, vRecAffected)
        ' When no rows are deleted, the full statement is logged; otherwise the deleted count is
        ' logged.
        If vRecAffected <= 0 Then WriteLog("TK_H SQL:" & vSQL) Else WriteLog("TK_H del:" & vRecAffected)
        '員工盤點明細檔
        vSQL = "DELETE FROM " & "TK_I"
        vSQL = vSQL & " WHERE ( TKDateS = " & goFC.QuotDate(pvTxnDate)
        vSQL = vSQL & "   and StoreID = " & QuotStr(gStoreID) & ")"
        ' A detail row is deleted if either its TKDateS/StoreID pair or its TKDateU/UStoreID pair
        ' matches this day and store.
        vSQL = vSQL & "  or ( TKDateU = " & goFC.QuotDate(pvTxnDate)
        vSQL = vSQL & "   and UStoreID = " & QuotStr(gStoreID) & ")"
        goFC.Execute(vSQL, vRecAffected)
        If vRecAffected <= 0 Then WriteLog("TK_I SQL:" & vSQL) Else WriteLog("TK_I del:" & vRecAffected)
        '小白卡使用紀錄檔
        vSQL = "DELETE FROM " & "UCardLog"
        vSQL = vSQL & " WHERE OPDate = " & goFC.QuotDate(pvTxnDate)
        goFC.Execute(vSQL, vRecAffected)
        '小白卡使用紀錄檔-2
        If DBTableExists(goFC, "UCardLog2") Then
            vSQL = "DELETE FROM " & "UCardLog2"
            vSQL = vSQL & " WHERE OPDate = " & goFC.QuotDate(pvTxnDate)
            goFC.Execute(vSQL, vRecAffected)
        End If

        '交易過帳動作日誌檔, 清除當日日報表資料
        vActionID = FormatFS(pvTxnDate, "yyyyMMDD")
        vSQL = "DELETE FROM " & "xxAPLog"
        vSQL = vSQL & " WHERE ActionID = " & QuotStr(vActionID)
        goFC.Execute(vSQL, vRecAffected)

        ClearTxnData = Not lbErr
        On Error Resume Next
        Exit Function

ErrorHandler:
        ' Logs the error, then resumes at the statement after the one that failed, so the
        ' remaining deletes still run; the function then returns False.
        ErrorProc("fdBK3_ClearTxnData")
        lbErr = True
        Resume Next
    End Function
#End Region

End Module
