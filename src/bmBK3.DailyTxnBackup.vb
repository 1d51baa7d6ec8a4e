' Writes one business day's transaction data for the current store into a single text file. It
' runs a fixed series of SELECT queries and passes each non-empty result to SaveDDTable, together
' with a table tag and the one StreamWriter opened at the start. The order of the sections below
' is therefore the order in which they appear in the output file. Errors in the first part send
' control to ErrorHandler and make the function return False. From the TK_H sections onward,
' errors run under Resume Next, so individual sections can fail while the function still returns
' True. DBTableExists is a separate probe that checks a table is reachable over a given connection
' by running a query that can return no rows.
Option Strict Off
Option Explicit On

Imports System.text
Imports System.IO
Imports ADODB

Partial Module bmBK3

    '****************************************************************
    '*    Name: DailyTXNbackup
    '*    Create Date : 2012/09/28
    '****************************************************************
    Public Function DailyTXNbackup(ByVal pvOPDate As String, ByVal pvTxnFile As String) As Boolean
        ' Any error before the On Error Resume Next below goes to ErrorHandler, so the function returns
        ' False.
        On Error GoTo ErrorHandler

        ' The result is set to False first so that any jump to ErrorHandler leaves it False; only
        ' the assignment near the end sets it to True.
        DailyTXNbackup = False
        ' Append is False, so an existing file at pvTxnFile is overwritten rather than extended.
        ' Encoding.Default is the system code page. Every section below writes through this one
        ' writer, and it is closed only at ExitPoint.
        Dim FS As StreamWriter = New StreamWriter(pvTxnFile, False, System.Text.Encoding.Default) 'Open output file
        ' One recordset variable is reused by every section, and each Execute assignment replaces
        ' the previous result.
        Dim rsTemp As FitsRS
        Dim vTABLE_ID As Object
        ' vTABLE_ID is the tag handed to SaveDDTable with each result set, and it is reassigned
        ' before every query.
        vTABLE_ID = "TABLECSV_M_CHECK"
        ' vSQL is not declared in this function and is also used by DBTableExists. That is why
        ' each section starts over with a plain assignment instead of an append.
        vSQL = "SELECT "
        ' StoreID and OPDate are selected as quoted literals, not as table columns. Every row of
        ' this section therefore carries gStoreID and pvOPDate exactly as passed in.
        vSQL = vSQL & QuotStr(gStoreID) & " as StoreID, "
        vSQL = vSQL & QuotStr(pvOPDate) & " as OPDate, "
        vSQL = vSQL & " UserID, CustTotal, "
        vSQL = vSQL & " OrderAmt, Service, Tax, Discount, "
        vSQL = vSQL & " CheckAmt, CashAmt, CardAmt, SignAmt, "
        vSQL = vSQL & " PPayAmt, OtherAmt, POSID, Remark,"
        vSQL = vSQL & " FileDate, UpdDate "
        vSQL = vSQL & " From M_CHECK"
        ' The date filter goes through goFC.QuotDate. The InvE sections instead quote the date
        ' with QuotStr, and xxAPLog matches on a reformatted string.
        vSQL = vSQL & " WHERE OPDate = " & goFC.QuotDate(pvOPDate)
        rsTemp = goFC.Execute(vSQL)
        ' EOF straight after Execute means no rows matched, so SaveDDTable is not called and this
        ' table contributes nothing to the file for that day.
        If Not rsTemp.EOF Then
            Call SaveDDTable(vTABLE_ID, rsTemp, FS)
        End If

        vTABLE_ID = "TABLECSV_OCHECK"
        vSQL = "SELECT "
        vSQL = vSQL & QuotStr(gStoreID) & " as StoreID, "
        vSQL = vSQL & QuotStr(pvOPDate) & " as OPDate, "
        vSQL = vSQL & " CheckDate, ShiftID,"
        vSQL = vSQL & " ShiftName, CheckNo, BillTime, OrderAmt,"
        vSQL = vSQL & " Service, Discount, Tax, CheckAmt,"
        vSQL = vSQL & " CashAmt, PayType, PayAmt1, PayAmt2, PayAmt3, PayAmt4, "
        vSQL = vSQL & " CustNo, VIPNo, CustTotal, "
        vSQL = vSQL & " CustCount01, CustCount02, CustCount03, CustCount04, "
        vSQL = vSQL & " ServID, UserID, POSID, DeductAmt, "
        vSQL = vSQL & " DelMark , Remark, FileDate, UpdDate "
        vSQL = vSQL & " From OCHECK"
        vSQL = vSQL & " WHERE OPDate = " & goFC.QuotDate(pvOPDate)
        ' This section is ordered by CheckNo, while most later sections order by RNo. M_CHECK and
        ' VCardLog have no ORDER BY, so their row order is whatever the database returns.
        vSQL = vSQL & " ORDER BY CheckNo"
        rsTemp = goFC.Execute(vSQL)
        If Not rsTemp.EOF Then
            Call SaveDDTable(vTABLE_ID, rsTemp, FS)
        End If

        vTABLE_ID = "TABLECSV_ORDERH"
        vSQL = "SELECT "
        vSQL = vSQL & QuotStr(gStoreID) & " as StoreID, "
        vSQL = vSQL & QuotStr(pvOPDate) & " as OPDate, "
        vSQL = vSQL & " OrderPID, OrderDate, AreaNo, TblNo,"
        vSQL = vSQL & " TblName, TblSeq, OrderAmt, CheckNo,"
        vSQL = vSQL & " BillTime, CustTotal,"
        vSQL = vSQL & " CustCount01, CustCount02, CustCount03, CustCount04,"
        vSQL = vSQL & " ServID, UserID, Remark, POSID, "
        vSQL = vSQL & " FileDate, UpdDate "
        vSQL = vSQL & " From ORDERH"
        vSQL = vSQL & " WHERE OPDate = " & goFC.QuotDate(pvOPDate)
        vSQL = vSQL & " ORDER BY RNo"
        rsTemp = goFC.Execute(vSQL)
        If Not rsTemp.EOF Then
            Call SaveDDTable(vTABLE_ID, rsTemp, FS)
        End If

        vTABLE_ID = "TABLECSV_ORDERI"
        vSQL = "SELECT "
        vSQL = vSQL & QuotStr(gStoreID) & " as StoreID, "
        vSQL = vSQL & QuotStr(pvOPDate) & " as OPDate, "
        vSQL = vSQL & " OrderDate, OrderPID, OrderTime,"
        vSQL = vSQL & " TblName, TblSeq, TypeNo,"
        vSQL = vSQL & " ListNo, ItemName, ItemType, Price,"
        vSQL = vSQL & " Qty, Amt, PriceType, PriceCap,"
        vSQL = vSQL & " KPort, POSID, DelMark, KPMark,"
        vSQL = vSQL & " Remark, RefCheckNo, OrderUserID, ItemCode, "
        vSQL = vSQL & " KSMark, ServType, RefKPType, "
        vSQL = vSQL & " FileDate, UpdDate"
        vSQL = vSQL & " From ORDERI"
        vSQL = vSQL & " WHERE OPDate = " & goFC.QuotDate(pvOPDate)
        vSQL = vSQL & " ORDER BY RNo"
        rsTemp = goFC.Execute(vSQL)
        If Not rsTemp.EOF Then
            Call SaveDDTable(vTABLE_ID, rsTemp, FS)
        End If


        vTABLE_ID = "TABLECSV_INVOICE"
        vSQL = "SELECT "
        vSQL = vSQL & QuotStr(gStoreID) & " as StoreID, "
        vSQL = vSQL & QuotStr(pvOPDate) & " as OPDate, "
        vSQL = vSQL & " CheckNo, InvMonth, InvDate, InvType, "
        vSQL = vSQL & " InvNo, BNo, SCharge, "
        vSQL = vSQL & " InvAmt, DelMark, UserID, POSID,"
        vSQL = vSQL & " Remark, CardType, FileDate, UpdDate"
        vSQL = vSQL & " From INVOICE"
        vSQL = vSQL & " WHERE OPDate = " & goFC.QuotDate(pvOPDate)
        vSQL = vSQL & " ORDER BY RNo"
        rsTemp = goFC.Execute(vSQL)
        If Not rsTemp.EOF Then
            Call SaveDDTable(vTABLE_ID, rsTemp, FS)
        End If

        ' MATRPT adds only StoreID as a literal. Its date comes from the table's own SCDate
        ' column, which is also the filter column.
        vTABLE_ID = "TABLECSV_MATRPT"
        vSQL = "SELECT "
        vSQL = vSQL & QuotStr(gStoreID) & " as StoreID, "
        vSQL = vSQL & " SCDate, SCFlag, MatName, "
        vSQL = vSQL & " BBDate, BBQty, InQty, SInQty, SOutQty, ScrapQty,"
        vSQL = vSQL & " SaleQty, SCQty, Remark, AdjustQty, SOQty, "
        vSQL = vSQL & " FileDate, UpdDate"
        vSQL = vSQL & " FROM MATRPT"
        vSQL = vSQL & " WHERE SCDate = " & goFC.QuotDate(pvOPDate)
        vSQL = vSQL & " ORDER BY RNo"
        rsTemp = goFC.Execute(vSQL)
        If Not rsTemp.EOF Then
            Call SaveDDTable(vTABLE_ID, rsTemp, FS)
        End If

        vTABLE_ID = "TABLECSV_MATORDER"
        vSQL = "SELECT "
        vSQL = vSQL & QuotStr(gStoreID) & " as StoreID, "
        vSQL = vSQL & " OrderDate, OrderNo, MatName, "
        vSQL = vSQL & " Qty, Remark, FileDate,"
        vSQL = vSQL & " UpdDate"
        vSQL = vSQL & " FROM MATORDER"
        ' MATORDER is filtered on OrderDate, not OPDate.
        vSQL = vSQL & " WHERE OrderDate = " & goFC.QuotDate(pvOPDate)
        vSQL = vSQL & " ORDER BY RNo"
        rsTemp = goFC.Execute(vSQL)
        If Not rsTemp.EOF Then
            Call SaveDDTable(vTABLE_ID, rsTemp, FS)
        End If

        vTABLE_ID = "TABLECSV_M_SLIP"
        vSQL = "SELECT "
        vSQL = vSQL & QuotStr(gStoreID) & " as StoreID, "
        vSQL = vSQL & " SlipDate, SlipType, SlipNo, "
        vSQL = vSQL & " SlipItem, SlipCode, Amt, UserID, "
        vSQL = vSQL & " UPdUserID, Remark, FileDate, UpdDate "
        vSQL = vSQL & " From M_SLIP "
        vSQL = vSQL & " WHERE SlipDate = " & goFC.QuotDate(pvOPDate)
        vSQL = vSQL & " ORDER BY RNo "
        rsTemp = goFC.Execute(vSQL)
        If Not rsTemp.EOF Then
            Call SaveDDTable(vTABLE_ID, rsTemp, FS)
        End If

        vTABLE_ID = "TABLECSV_PRODRPT"
        vSQL = "SELECT "
        vSQL = vSQL & QuotStr(gStoreID) & " as StoreID, "
        vSQL = vSQL & " ProdDate, ItemName, BBQty, Qty, "
        vSQL = vSQL & " InQty, OutQty, TQty, ODQty, "
        vSQL = vSQL & " GQty, SaleQty, PCQty, PCAmt, Remark, AdjustQty,"
        vSQL = vSQL & " Price, SaleAmt, FileDate, UpdDate"
        vSQL = vSQL & " FROM PRODRPT "
        ' PRODRPT is filtered on its ProdDate column.
        vSQL = vSQL & " WHERE PRODDate = " & goFC.QuotDate(pvOPDate)
        vSQL = vSQL & " ORDER BY RNo"
        rsTemp = goFC.Execute(vSQL)
        If Not rsTemp.EOF Then
            Call SaveDDTable(vTABLE_ID, rsTemp, FS)
        End If

        vTABLE_ID = "TABLECSV_MATIO"
        vSQL = "SELECT "
        vSQL = vSQL & QuotStr(gStoreID) & " as StoreID, "
        ' From here on, OPDate is read from the table's own column instead of being injected as a
        ' literal.
        vSQL = vSQL & " OPDate, MatIONo, MatNo, "
        vSQL = vSQL & " MatType,MatUnit,MatPrice, MatName, InQty, SInQty, SOutQty, "
        vSQL = vSQL & " ScrapQty, Remark, FileDate, UpdDate "
        vSQL = vSQL & " FROM MATIO "
        vSQL = vSQL & " WHERE OPDate = " & goFC.QuotDate(pvOPDate)
        vSQL = vSQL & " ORDER BY RNo"
        rsTemp = goFC.Execute(vSQL)
        If Not rsTemp.EOF Then
            Call SaveDDTable(vTABLE_ID, rsTemp, FS)
        End If

        ' The condition is the constant False, so the Else branch runs on every call and both
        ' PRODH and PRODI are always exported.
        If False Then
        Else
            vTABLE_ID = "TABLECSV_PRODH"
            vSQL = "SELECT "
            vSQL = vSQL & QuotStr(gStoreID) & " as StoreID, "
            vSQL = vSQL & " OPDate, ProdID, ProdTime, "
            vSQL = vSQL & "   Remark, UserID, POSID, "
            vSQL = vSQL & "   FileDate, UpdDate "
            vSQL = vSQL & " FROM PRODH "
            vSQL = vSQL & " WHERE OPDate = " & goFC.QuotDate(pvOPDate)
            vSQL = vSQL & " ORDER BY RNo"
            rsTemp = goFC.Execute(vSQL)
            If Not rsTemp.EOF Then
                Call SaveDDTable(vTABLE_ID, rsTemp, FS)
            End If

            vTABLE_ID = "TABLECSV_PRODI"
            vSQL = "SELECT "
            vSQL = vSQL & QuotStr(gStoreID) & " as StoreID, "
            vSQL = vSQL & " OPDate, ProdID, ProdTime, "
            vSQL = vSQL & "   ListNo, ItemName, TypeNo, ItemCode,"
            vSQL = vSQL & "   ItemType, Price, Qty, Amt, "
            vSQL = vSQL & "   PriceType, PriceCap, Remark, POSID,"
            vSQL = vSQL & "   FileDate, UpdDate "
            vSQL = vSQL & " FROM PRODI "
            vSQL = vSQL & " WHERE OPDate = " & goFC.QuotDate(pvOPDate)
            vSQL = vSQL & " ORDER BY RNo"
            rsTemp = goFC.Execute(vSQL)
            If Not rsTemp.EOF Then
                Call SaveDDTable(vTABLE_ID, rsTemp, FS)
            End If
        End If

        ' VCardLog selects RNo as an ordinary column, adds no literal StoreID and has no ORDER BY.
        ' Rows are matched on TxnDate.
        vTABLE_ID = "TABLECSV_VCardLog"
        vSQL = "Select RNo , TxnDept , TxnType , CardNo , "
        vSQL = vSQL & "TxnDate , TxnAmt , TxnPoint , RefCheckNo , "
        vSQL = vSQL & "POSID , UserID , Remark , FileDate "
        vSQL = vSQL & "From VCardLog "
        vSQL = vSQL & " WHERE TxnDate = " & goFC.QuotDate(pvOPDate)
        rsTemp = goFC.Execute(vSQL)
        If Not rsTemp.EOF Then
            Call SaveDDTable(vTABLE_ID, rsTemp, FS)
        End If

        ' From here on errors no longer jump to ErrorHandler. A failing query is skipped by the
        ' Err.Number tests below, and the function still reaches the line that returns True.
        On Error Resume Next
        ' This section exports TK_H headers whose TKValidDate falls on this day for this store and
        ' whose Remark is 'X'. TABLECSV_TK_H below selects TK_H again, this time by TKDateS.
        vTABLE_ID = "TABLECSV_TK_H_X"
        vSQL = "Select CSNO ,TKBatch, TKType, StoreID , "
        vSQL = vSQL & "TKDateS, TKValidDate, FileDate, UpdDate "
        vSQL = vSQL & "From TK_H "
        vSQL = vSQL & " WHERE TKValidDate = " & goFC.QuotDate(pvOPDate)
        vSQL = vSQL & "   and StoreID = " & QuotStr(gStoreID)
        vSQL = vSQL & "   and Remark = 'X' "
        ' Err is cleared before each Execute so that Err.Number reflects only this query; a
        ' leftover error number would otherwise suppress this section.
        Err.Clear()
        rsTemp = goFC.Execute(vSQL)
        ' And does not short-circuit, so both sides are evaluated. If Execute raised an error,
        ' rsTemp still holds an earlier section's recordset, and the Err.Number test stops that
        ' from being written under this tag.
        If Not rsTemp.EOF And Err.Number = 0 Then
            Call SaveDDTable(vTABLE_ID, rsTemp, FS)
        End If

        vTABLE_ID = "TABLECSV_TK_H"
        vSQL = "Select CSNO ,TKBatch, TKType, TKDscp, TKNoB, TKNoE, TKDateS, StoreID , "
        vSQL = vSQL & "TKValidDate,TKCount, TKPrice, TKAmt, TKCust, "
        vSQL = vSQL & "TEL1 ,TEL2, Mobile, Zip, ADDR1,ADDR2 , Remark,"
        vSQL = vSQL & "FileDate, UpdDate "
        vSQL = vSQL & "From TK_H "
        ' Unlike the TK_H_X section, this one selects headers by their start date TKDateS, still
        ' limited to this store.
        vSQL = vSQL & " WHERE TKDateS = " & goFC.QuotDate(pvOPDate)
        vSQL = vSQL & "   and StoreID = " & QuotStr(gStoreID)
        Err.Clear()
        rsTemp = goFC.Execute(vSQL)
        If Not rsTemp.EOF And Err.Number = 0 Then
            Call SaveDDTable(vTABLE_ID, rsTemp, FS)
        End If

        vTABLE_ID = "TABLECSV_TK_I"
        vSQL = "Select TKNo ,CSNO ,TKBatch, TKType,TKDateS, StoreID, "
        vSQL = vSQL & "TKDateU,UStoreID, TKPrice,CheckNo, DelMark,"
        vSQL = vSQL & "TKDateE, EStoreID,TKRemark "
        vSQL = vSQL & "From TK_I "
        ' There are two parenthesised conditions joined by OR: tickets issued here on this day
        ' (TKDateS/StoreID), or used here on this day (TKDateU/UStoreID). A ticket matching both
        ' conditions is still returned once.
        vSQL = vSQL & " WHERE ( TKDateS = " & goFC.QuotDate(pvOPDate)
        vSQL = vSQL & "   and StoreID = " & QuotStr(gStoreID) & ")"
        vSQL = vSQL & "  or ( TKDateU = " & goFC.QuotDate(pvOPDate)
        vSQL = vSQL & "   and UStoreID = " & QuotStr(gStoreID) & ")"
        Err.Clear()
        rsTemp = goFC.Execute(vSQL)
        If Not rsTemp.EOF And Err.Number = 0 Then
            Call SaveDDTable(vTABLE_ID, rsTemp, FS)
        End If

        'TABLECSV_UCardLog2
        If goFC.TableExists("UCardLog2") Then
            ' This section is reached only when goFC.TableExists reports UCardLog2, so databases
            ' without that table skip it. It is written before UCardLog.
            vTABLE_ID = "TABLECSV_UCardLog2"
            vSQL = " SELECT StoreID, OPDate, TxnType,"
            vSQL = vSQL & " CardID, DeviceID, TxnSeq, TxnAmt,"
            vSQL = vSQL & " BalanceAmt, TxnDateTime, RefNo, LogData,"
            vSQL = vSQL & " POSID, UserID, Remark, FileDate, AddAmtLog"
            vSQL = vSQL & " From UCardLog2"
            vSQL = vSQL & " WHERE OPDate = " & goFC.QuotDate(pvOPDate)
            vSQL = vSQL & " ORDER BY RNo"
            Err.Clear()
            rsTemp = goFC.Execute(vSQL)
            If Not rsTemp.EOF And Err.Number = 0 Then
                Call SaveDDTable(vTABLE_ID, rsTemp, FS)
            End If
        End If


        'TABLECSV_UCardLog
        If goFC.TableExists("UCardLog") Then
            ' This section uses the same column list and filter as UCardLog2, but reads the
            ' UCardLog table and writes under its own tag.
            vTABLE_ID = "TABLECSV_UCardLog"
            vSQL = " SELECT StoreID, OPDate, TxnType,"
            vSQL = vSQL & " CardID, DeviceID, TxnSeq, TxnAmt,"
            vSQL = vSQL & " BalanceAmt, TxnDateTime, RefNo, LogData,"
            vSQL = vSQL & " POSID, UserID, Remark, FileDate, AddAmtLog"
            vSQL = vSQL & " From UCardLog"
            vSQL = vSQL & " WHERE OPDate = " & goFC.QuotDate(pvOPDate)
            vSQL = vSQL & " ORDER BY RNo"
            Err.Clear()
            rsTemp = goFC.Execute(vSQL)
            If Not rsTemp.EOF And Err.Number = 0 Then
                Call SaveDDTable(vTABLE_ID, rsTemp, FS)
            End If
        End If

        ' VIPPointI is exported only when the table exists, with rows matched on TransDate.
        If goFC.TableExists("VIPPointI") Then
            vTABLE_ID = "TABLECSV_VIPPointI"
            vSQL = "SELECT "
            vSQL = vSQL & " vipno, vipname, itemtype, "
            vSQL = vSQL & "   transdate, point, "
            ' The Remark column in the output is replaced by the store ID literal; the table's own
            ' Remark is not exported.
            vSQL = vSQL & QuotStr(gStoreID) & " as Remark, "
            vSQL = vSQL & "   FileDate, UpdDate "
            vSQL = vSQL & " FROM VIPPointI "
            vSQL = vSQL & " WHERE TransDate = " & goFC.QuotDate(pvOPDate)
            vSQL = vSQL & " ORDER BY RNo"
            Err.Clear()
            rsTemp = goFC.Execute(vSQL)
            If Not rsTemp.EOF Then
                Call SaveDDTable(vTABLE_ID, rsTemp, FS)
            End If
        End If

        'TABLECSV_OSHIFT
        If goFC.TableExists("OSHIFT") Then
            ' The shift summary is exported only when OSHIFT exists, with rows matched on OPDate
            ' and ordered by RNo.
            vTABLE_ID = "TABLECSV_OSHIFT"
            vSQL = "SELECT "
            vSQL = vSQL & " StoreID, OPDate, ShiftID, ShiftName, "
            vSQL = vSQL & "   UserID, TimeB, TimeE, InvNoB,"
            vSQL = vSQL & "   InvNoE, U_CashAmt, U_CardAmt, U_CardTxnCount,"
            vSQL = vSQL & "   U_T100, U_T200, U_T210, U_S01,"
            vSQL = vSQL & "   U_S02, U_S03, U_F100, U_F50,"
            vSQL = vSQL & "   U_AddCashAmt, U_AddCardAmt, U_AddCount, U_TxnAmt,"
            vSQL = vSQL & "   U_TxnCount, InvAmt, InvCount, InvDelCount,"
            vSQL = vSQL & "   UCardAmt, CheckAmt, CashAmt, PayAmt1,"
            vSQL = vSQL & "   PayAmt2, PayAmt3, PayAmt4, T100,"
            vSQL = vSQL & "   T200, T210, S01, S02,"
            vSQL = vSQL & "   S03, F100, F50, ShiftCash,"
            vSQL = vSQL & "   ExpCash, SendCash, Reward, InvItemQty,"
            vSQL = vSQL & "   InvDelItemQty, CustTotal, CustPrice, PayType2Count,"
            vSQL = vSQL & "   ServiceCount, ServiceAmt, Discount, DiscountAmt,"
            vSQL = vSQL & "   SaveAnt, PayType1Count, TAX, InvDelAmt,"
            vSQL = vSQL & "   POSID, Remark, "
            vSQL = vSQL & "   FileDate, UpdDate"
            vSQL = vSQL & " From OSHIFT"
            vSQL = vSQL & " WHERE OPDate = " & goFC.QuotDate(pvOPDate)
            vSQL = vSQL & " ORDER BY RNo"
            Err.Clear()
            rsTemp = goFC.Execute(vSQL)
            If Not rsTemp.EOF Then
                Call SaveDDTable(vTABLE_ID, rsTemp, FS)
            End If
        End If

        Dim strInvE2DD As String
        strInvE2DD = ""
        ' If the parameter cannot be read, the value is forced back to an empty string, so neither
        ' InvE branch below runs.
        If goFC.GetParamValue("InvE2DD", strInvE2DD) = False Then strInvE2DD = ""

        ' "S" exports only InvE lines with ListNo below 1, and "Y" exports every line for the day.
        ' Any other value, including an empty string, skips InvE. Both branches write under the
        ' same TABLECSV_InvE tag.
        If strInvE2DD = "S" Then
            'TABLECSV_InvE
            vTABLE_ID = "TABLECSV_InvE"
            vSQL = "SELECT "
            vSQL = vSQL & " OPDate, InvNo, ListNo,"
            vSQL = vSQL & "   LineType, LineText, Remark,"
            vSQL = vSQL & "   POSID , StoreID, FileDate"
            vSQL = vSQL & " From InvE"
            ' Here OPDate is compared with a QuotStr text literal of pvOPDate, not with
            ' goFC.QuotDate as in most other sections.
            vSQL = vSQL & " WHERE OPDate = " & QuotStr(pvOPDate)
            vSQL = vSQL & "   And ListNo < 1 "
            vSQL = vSQL & "   ORDER BY RNo"
            Err.Clear()
            rsTemp = goFC.Execute(vSQL)
            If Not rsTemp.EOF Then
                Call SaveDDTable(vTABLE_ID, rsTemp, FS)
            End If
        ElseIf strInvE2DD = "Y" Then
            'TABLECSV_InvE
            vTABLE_ID = "TABLECSV_InvE"
            vSQL = "SELECT "
            vSQL = vSQL & " OPDate, InvNo, ListNo,"
            vSQL = vSQL & "   LineType, LineText, Remark,"
            vSQL = vSQL & "   POSID , StoreID, FileDate"
            vSQL = vSQL & " From InvE"
            vSQL = vSQL & " WHERE OPDate = " & QuotStr(pvOPDate)
            vSQL = vSQL & "   ORDER BY RNo"
            Err.Clear()
            rsTemp = goFC.Execute(vSQL)
            If Not rsTemp.EOF Then
                Call SaveDDTable(vTABLE_ID, rsTemp, FS)
            End If
        End If

        'TABLECSV_xxAPLog
        Dim strLogID As String

        ' xxAPLog rows are selected by an ActionID equal to the business date formatted with the
        ' pattern yyyyMMdd, not by a date column.
        strLogID = FormatFS(pvOPDate, "yyyyMMdd")
        vTABLE_ID = "TABLECSV_xxAPLog"
        vSQL = "SELECT "
        vSQL = vSQL & "  UserID, LoginWS, ProgID, "
        vSQL = vSQL & "  ActionID, LogMsg, Remark, "
        vSQL = vSQL & "   FileDate "
        vSQL = vSQL & " FROM xxAPLog "
        vSQL = vSQL & " WHERE ActionID = " & QuotStr(strLogID)
        vSQL = vSQL & " ORDER BY RNo"
        rsTemp = goFC.Execute(vSQL)
        If Not rsTemp.EOF Then
            Call SaveDDTable(vTABLE_ID, rsTemp, FS)
        End If

        ' True is reached even if sections after the On Error Resume Next line failed. It
        ' guarantees only that the sections up to VCardLog ran without error.
        DailyTXNbackup = True
ExitPoint:
        ' Resume Next is set here so that a failing Close cannot jump back into ErrorHandler and
        ' loop.
        On Error Resume Next
        ' Both the success path and ErrorHandler reach this line, so the writer is closed and its
        ' buffered output flushed either way.
        FS.Close()
        Exit Function
ErrorHandler:
        ' After ErrorProc records the failure under this tag, control goes to ExitPoint, so the
        ' file is closed and the result stays False.
        Call ErrorProc("bmBK3_DailyTXNbackup") : GoTo ExitPoint
        Resume Next
    End Function

    ''' <summary>
    ''' Returns True only when the connection exists, is open, and a zero-row query against
    ''' pvTableName runs and returns a recordset. The name is concatenated straight into the SQL,
    ''' and the shared vSQL is overwritten.
    ''' </summary>
    Public Function DBTableExists(ByVal pCnt As FitsConnection, ByVal pvTableName As String) As Boolean
        On Error GoTo ErrorHandler

        DBTableExists = False
        ' A missing or closed connection returns False without sending any query.
        If pCnt Is Nothing Then GoTo ExitPoint
        If pCnt.IsOpen = False Then GoTo ExitPoint
        Dim rsTemp As FitsRS
        ' The condition 1 <> 1 is never true, so no rows are read. Whether the statement succeeds
        ' is the only thing tested.
        vSQL = "Select count(*) from " & pvTableName
        vSQL = vSQL & " Where 1 <> 1 "
        rsTemp = pCnt.Execute(vSQL)
        ' An Execute that returns Nothing instead of raising an error also counts as the table not
        ' existing.
        If rsTemp Is Nothing Then GoTo ExitPoint
        DBTableExists = True
ExitPoint:
        On Error Resume Next
        Exit Function
ErrorHandler:
        ' A failing query, such as one naming a table that is not there, is logged by ErrorSave.
        ' The function then exits with DBTableExists still False.
        Call ErrorSave("fdBK3_DBTableExists", "") : GoTo ExitPoint
        Resume Next
    End Function

End Module
