' Checks an invoice backup folder against this register's saved settings, finds duplicate invoice
' numbers, makes sure the InvE table exists, rounds amounts, exports a purchase order to a text
' file with a backup copy, and allocates and groups table order numbers. The functions are
' separate entry points. They share module state: goFC for database access, gPOSID, gStoreID,
' gOPDate and the BK3/IP registry settings. Most of them report failure by returning False after
' showing a message, writing a log, or passing through ErrorProc or ErrorSave.
Option Explicit On

Imports ADODB
Partial Module bmBK3

    ''' <summary>
    ''' Reads the first line of three files in the backup folder: invdata.txt, invNOBE.txt and
    ''' invLast.txt. It compares their comma-separated fields with the BK3/IP registry values,
    ''' gPOSID and the period derived from gOPDate. It returns True only when every check passes. A
    ''' failed check shows one message and returns False. An exception, such as a line with too few
    ''' fields, goes to ErrorProc and also leaves False.
    ''' </summary>
    Function CheckInvBackupData(pvPath) As Boolean
        On Error GoTo ErrHandle
        Dim vField() As String

        Dim vVal As String
        Dim vFile As String
        Dim vMsg As String
        Dim vObject As IO.StreamReader

        Dim vBNO, vPOSID As String
        Dim vNextInvNo As String
        Dim vSetInvNextTerm As String
        Dim vNextInvPeriod As String
        Dim vNextInvNo2 As String

        CheckInvBackupData = False

        vFile = "invdata.txt"
        ' invdata.txt is expected to hold "BNO,POSID" on its first line. Only that line is used.
        vNextInvPeriod = pvPath & "\" & vFile

        If Not FileExists(vNextInvPeriod) Then
            vMsg = _T("在備份路徑找不到發票基本設定檔", "") & vNextInvPeriod
            frmMsg.ShowMsg(vMsg, "", False)
            Exit Function
        End If

        vVal = ""
        vObject = New IO.StreamReader(vNextInvPeriod, System.Text.Encoding.Default)
        vVal = vObject.ReadLine
        vObject.Close()
        vVal = Trim(vVal)
        ' An empty file makes ReadLine return Nothing, which Trim turns into "", so an empty file
        ' is rejected here rather than failing in Split.
        If vVal = "" Then
            vMsg = _T("發票基本設定檔內無設定資料", "")
            frmMsg.ShowMsg(vMsg, "", False)
            Exit Function
        End If
        vField = Split(vVal, ",")
        vBNO = vField(0)
        vPOSID = vField(1)

        ' The backup's business number must equal the locally saved BK3/IP/BNO value. Both are
        ' compared as exact strings.
        vNextInvNo = GetSetting("BK3", "IP", "BNO")
        If vNextInvNo <> vBNO Then
            vMsg = _T("本機設定與備份資料不符:商家統編", "")
            frmMsg.ShowMsg(vMsg, "", False)
            Exit Function
        End If

        If gPOSID <> vPOSID Then
            vMsg = _T("本機設定與備份資料不符:收銀機編號", "")
            frmMsg.ShowMsg(vMsg, "", False)
            Exit Function
        End If

        ' pvPath is passed ByVal by default, so adding the trailing backslash changes only the
        ' local copy used for the next two files.
        pvPath = AddBackslash(pvPath, "\")
        vFile = "invNOBE.txt"
        vNextInvPeriod = pvPath & vFile

        If Not FileExists(vNextInvPeriod) Then
            vMsg = _T("在備份路徑找不到本批發票設定資料,請重新取號", "") & vNextInvPeriod
            frmMsg.ShowMsg(vMsg, "", False)
            Exit Function
        End If

        vObject = New IO.StreamReader(vNextInvPeriod, System.Text.Encoding.Default)
        vVal = vObject.ReadLine
        vObject.Close()
        vVal = Trim(vVal)
        If vVal = "" Then
            vMsg = _T("本批發票設定資料檔無資料,請重新取號", "")
            frmMsg.ShowMsg(vMsg, "", False)
            Exit Function
        End If

        vField = Split(vVal, ",")
        Dim vMinInvNo As String
        Dim vMaxInvNo As String
        Dim vSetInvSeq As String
        ' invNOBE.txt fields are start number, end number, sequence, an unread field 3, and the
        ' period in field 4. Start and end must match the registry exactly.
        vMinInvNo = vField(0)
        vMaxInvNo = vField(1)
        vSetInvSeq = vField(2)
        vSetInvNextTerm = vField(4)
        vVal = GetSetting("BK3", "IP", "MinInvNo")
        If vVal <> vMinInvNo Then
            vMsg = _T("發票起號:本機設定與備份資料不符,請重新取號", "")
            frmMsg.ShowMsg(vMsg, "", False)
            Exit Function
        End If

        vVal = GetSetting("BK3", "IP", "MaxInvNo")
        If vVal <> vMaxInvNo Then
            vMsg = _T("發票迄號:本機設定與備份資料不符,請重新取號", "")
            frmMsg.ShowMsg(vMsg, "", False)
            Exit Function
        End If


        Dim vMonth
        vVal = ""

        ' The period is a two-month pair that starts on an odd month. For example, May gives 5 and
        ' then "05-06", and June gives 6 and also "05-06". The result must equal field 4 of
        ' invNOBE.txt.
        vMonth = Month(CDate(gOPDate))

        Select Case vMonth
            Case 1, 3, 5, 7, 9, 11
                vVal = FormatFS(vMonth, "00") & "-" & FormatFS((vMonth + 1), "00")
            Case 2, 4, 6, 8, 10, 12
                vVal = FormatFS((vMonth - 1), "00") & "-" & FormatFS(vMonth, "00")
        End Select

        If vVal <> vSetInvNextTerm Then
            Call SaveSetting("BK3", "IP", "POS", "InvNextTerm")
            vMsg = _T("發票期別檢查不符, 請檢查電子發票設定或系統營業日, 重新進入收銀作業", "")
            frmMsg.ShowMsg(vMsg, "", False)
            Exit Function
        End If

        vFile = "invLast.txt"
        vNextInvPeriod = pvPath & vFile

        If Not FileExists(vNextInvPeriod) Then
            vMsg = _T("在備份路徑找不到下一張發票號碼,請重新取號", "") & vNextInvPeriod
            frmMsg.ShowMsg(vMsg, "", False)
            Exit Function
        End If

        vObject = New IO.StreamReader(vNextInvPeriod, System.Text.Encoding.Default)
        vVal = vObject.ReadLine
        vObject.Close()
        vVal = Trim(vVal)
        If vVal = "" Then
            vMsg = _T("下一張發票號碼無效,請重新取號", "")
            frmMsg.ShowMsg(vMsg, "", False)
            Exit Function
        End If

        vField = Split(vVal, ",")
        ' Both sides are trimmed and upper-cased, so a difference only in case or in surrounding
        ' spaces does not fail the check.
        vNextInvNo = UCase(Trim(GetSetting("BK3", "IP", "NextInvNo")))
        vNextInvNo2 = UCase(Trim(vField(0)))
        If vNextInvNo <> vNextInvNo2 Then
            vMsg = _T("下一張發票號碼與本機設定不符,請重新取號", "")
            frmMsg.ShowMsg(vMsg, "", False)
            Exit Function
        End If

        CheckInvBackupData = True

Exitsub:
        Exit Function
ErrHandle:
        ErrorProc("bmBK3_CheckInvBackupData")
        GoTo Exitsub
    End Function

    ''' <summary>
    ''' Returns True when an Invoice row already uses pvNextInvNo, and writes that row's InvDate
    ''' into pvDupInvDate. It returns False when no row is found, or on error through ErrorProc.
    ''' pvDupInvDate is left untouched when there is no match.
    ''' </summary>
    Function CheckNextNoDup(pvNextInvNo As String, ByRef pvDupInvDate As String) As Object

        On Error GoTo ErrHandle

        Dim vObject As FitsRS

        CheckNextNoDup = False

        ' vSQL is not declared in this function, so it reuses a variable outside this function.
        vSQL = "Select * From Invoice"
        vSQL = vSQL & " Where InvNo = " & QuotStr(pvNextInvNo, False)

        vObject = goFC.Execute(vSQL, 0)
        If Not vObject.EOF Then
            ' Appending "" turns a DBNull InvDate into an empty string instead of throwing.
            pvDupInvDate = vObject("InvDate") & ""
            CheckNextNoDup = True
        End If

Exitsub:
        Exit Function
ErrHandle:
        Call ErrorProc("CheckNextNoDup")
        GoTo Exitsub
    End Function

    Public Function Create_InvE() As Boolean
        ' Under Resume Next, each database call is judged by Err.Number, which is reset to 0 just
        ' before the calls that are checked.
        On Error Resume Next
        Create_InvE = False

        Dim vErrorProcess As String
        Dim vSQL As String
        Dim vObject As FitsRS

        vSQL = ""
        vErrorProcess = ""

        vSQL = "Select * from InvE "
        ' "1 <> 1" returns no rows. The query serves only to test whether InvE exists: no error
        ' means the table is there, and the function returns True without creating anything.
        vSQL = vSQL & " where 1 <> 1 "

        Err.Number = 0

        vObject = goFC.Execute(vSQL, 0)

        If Err.Number = 0 Then
            Create_InvE = True
            Exit Function
        End If

        ' Postgres gets serial and varchar columns. Other databases get the dbo schema, an
        ' IDENTITY key and nvarchar columns. The column set is the same, though Remark and POSID
        ' are listed in a different order.
        If goFC.Dscp = DBType.Postgres Then
            vSQL = "CREATE TABLE InvE ("
            vSQL = vSQL & " RNo serial PRIMARY KEY  ,"
            vSQL = vSQL & " OPDate date NULL   ,"
            vSQL = vSQL & " InvNo varchar (10) NULL  ,"
            vSQL = vSQL & " ListNo integer NULL ,"
            vSQL = vSQL & " LineType varchar (15) NULL  ,"
            vSQL = vSQL & " LineText varchar (125)  NULL ,"
            vSQL = vSQL & " Remark varchar (40)  NULL ,"
            vSQL = vSQL & " POSID varchar (20)  NULL ,"
            vSQL = vSQL & " StoreID varchar (24)  NULL ,"
            vSQL = vSQL & " FileDate timestamp NULL )"
        Else
            vSQL = "CREATE TABLE dbo.InvE ("
            vSQL = vSQL & " RNo int IDENTITY (1, 1) NOT NULL ,"
            vSQL = vSQL & " OPDate datetime NULL  ,"
            vSQL = vSQL & " InvNo nvarchar (10)  NULL ,"
            vSQL = vSQL & " ListNo int NULL ,"
            vSQL = vSQL & " LineType nvarchar (15)  NULL ,"
            vSQL = vSQL & " LineText nvarchar (125)  NULL ,"
            vSQL = vSQL & " POSID nvarchar (20)  NULL ,"
            vSQL = vSQL & " Remark nvarchar (40)  NULL ,"
            vSQL = vSQL & " StoreID nvarchar (24)  NULL ,"
            vSQL = vSQL & " FileDate datetime NULL ,"
            vSQL = vSQL & " CONSTRAINT [PKey_InvE] PRIMARY KEY ([RNo]))"
        End If

        Err.Number = 0

        goFC.Execute(vSQL, 0)

        If Err.Number <> 0 Then
            vErrorProcess = _T("無法建立InvE,電子發票開立作業有問題", "")
            WriteAPLog("InvE", _T("建立Table", ""), vErrorProcess, Nothing)
            Exit Function
        End If

        ' Errors from the index statements are never checked, so the function still returns True
        ' if some indexes fail, for example because they already exist.
        vSQL = " CREATE INDEX idx_InvE_01 ON InvE (InvNo) "
        goFC.Execute(vSQL, 0)

        vSQL = " CREATE INDEX idx_InvE_02 ON InvE (InvNo , ListNo) "
        goFC.Execute(vSQL, 0)

        vSQL = " CREATE INDEX idx_InvE_03 ON InvE (InvNo , LineType) "
        goFC.Execute(vSQL, 0)

        vSQL = " CREATE INDEX idx_InvE_04 ON InvE (OPDate) "
        goFC.Execute(vSQL, 0)

        vSQL = " CREATE INDEX idx_InvE_05 ON InvE (OPDate,StoreID) "
        goFC.Execute(vSQL, 0)

        vSQL = " CREATE INDEX idx_InvE_06 ON InvE (LineType) "
        goFC.Execute(vSQL, 0)

        Create_InvE = True

Exitsub:
        Exit Function
ErrHandle:
        ErrorSave("Create_InvE", "")
        GoTo Exitsub

    End Function

    ''' <summary>
    ''' Rounds a fractional amount by gAmtFmt. Whole amounts are returned unchanged.
    ''' </summary>
    Function TrimAmtFS(pdAmt As Decimal) As Decimal
        On Error GoTo ErrHandle

        Dim dAmt As Decimal

        If pdAmt = Int(pdAmt) Then
            TrimAmtFS = pdAmt
            Exit Function
        End If

        If gAmtFmt = "#,##0" Then
            If gvCalAmtMode = "2" Then
                ' In mode "2", 0.5 is added before Int. For example, 12.5 becomes 13 and 12.4
                ' stays 12. Otherwise Int floors, so 12.9 becomes 12 and -2.5 becomes -3.
                dAmt = Int(CDbl(pdAmt) + 0.5)
            Else
                dAmt = Int(pdAmt)
            End If
        ElseIf gAmtFmt = "General Number" Then
            ' Math.Round on a Decimal uses round-half-to-even. For example, 12.35 becomes 12.4 and
            ' 12.25 becomes 12.2.
            dAmt = Math.Round(pdAmt, 1)
        Else
            ' FormatFS returns formatted text, which is converted back to a Decimal on assignment.
            dAmt = FormatFS(pdAmt, gAmtFmt)
        End If
        TrimAmtFS = dAmt

Exitsub:
        Exit Function
ErrHandle:
        ErrorSave("TrimAmtFS", "")
        GoTo Exitsub
    End Function

    ''' <summary>
    ''' Writes order psOrderNo to psPath as header CSV rows, then item CSV rows, each preceded by a
    ''' WriteText call with its section label. It then copies the file into BakPath\PO and logs the
    ''' result. Returns True only when the header row exists and every step succeeds.
    ''' </summary>
    Public Function GenPOFile(psPath As String, psOrderNo As String) As Boolean
        On Error GoTo ErrHandle

        Dim vObject As FitsRS
        Dim vMsg As String
        Dim vFileName As String
        Dim vBakPath As String
        Dim vBackFullPath As String
        Dim vFullPath As String
        Dim vTable As Object

        GenPOFile = False

        ' Order "A001" in store "S1" produces "POA001_S1.txt".
        vFileName = "PO" & psOrderNo & "_" & gStoreID & ".txt"

        vFullPath = AddBackslash(psPath, "\") & vFileName


        If FileExists(vFullPath) Then
            IO.File.Delete(vFullPath)
        End If

        vBakPath = ""
        vBackFullPath = ""

        ' A missing BakPath parameter falls back to C:\BK35_SD. The folder and its PO subfolder
        ' are created on demand.
        If Not FitsDB.goFC.GetParamValue("BakPath", vBakPath) Then
            vBakPath = "C:\BK35_SD"
        End If

        ' An empty BakPath means no backup copy.
        If vBakPath <> "" AndAlso Not DirExists(vBakPath) Then
            MkDir(vBakPath)
        End If

        If vBakPath <> "" Then
            vBakPath = AddBackslash(vBakPath, "\") & "PO"
            If Not DirExists(vBakPath) Then
                MkDir(vBakPath)
            End If
        End If

        vBackFullPath = AddBackslash(vBakPath, "\") & vFileName

        vTable = "TABLECSV_PO_H"
        vSQL = "Select SourceID , OrderType , OrderNo , OrderDate , AreaCode , "
        vSQL = vSQL & "CustName , VIPNo , Addr , TEL1 , TEL2 , UBNo , INVCustName , INVType , "
        vSQL = vSQL & "PayType  , ShipDate , ShipTime  , ShipCustName , ShipAddr , ShipTerm ,  ShipTEL1 ,"
        vSQL = vSQL & "ShipTEL2 , Discount , MiscAmt , PayedAmt , Amt  ,INVMark , ClearMark , Status , Remark ,"
        vSQL = vSQL & "POSID , UserID , UpdUserID ,StoreID , FileDate , UpdDate  From PO_H"
        vSQL = vSQL & " WHERE OrderNo = " & QuotStr(psOrderNo, False)

        vObject = goFC.Execute(vSQL, 0)

        If Not vObject.EOF Then
            WriteText(vTable, vFullPath, Nothing)
            vObject.WriteToCSV(vFullPath, "", True)
        Else
            ' When there is no header row, only the TABLECSV_DELETE label is written. The function
            ' then exits with False and makes no backup copy.
            vTable = "TABLECSV_DELETE"
            WriteText(vTable, vFullPath, Nothing)
            GoTo Exitsub
        End If

        vTable = "TABLECSV_PO_I"
        vSQL = "Select RNo, SourceID , OrderType , OrderNo ,"
        vSQL = vSQL & "OrderDate , AreaCode , ShipDate , ShipTime , "
        vSQL = vSQL & "PayType , ListNo , TypeNo , TypeName , ItemName ,"
        vSQL = vSQL & "Price , PriceType , PriceCap , Qty , Amt , KPType ,"
        vSQL = vSQL & "ItemType , ItemCode , DelMark , Remark , POSID ,"
        vSQL = vSQL & "UserID , UpdUserID , StoreID , FileDate , UpdDate  From PO_I"
        vSQL = vSQL & " Where OrderNo = " & QuotStr(psOrderNo, False)
        vSQL = vSQL & " Order by Rno  "

        vObject = goFC.Execute(vSQL, 0)

        ' Items are written in RNo order. A header with no items still produces a valid file and
        ' returns True.
        If Not vObject.EOF Then
            WriteText(vTable, vFullPath, Nothing)
            vObject.WriteToCSV(vFullPath, "", True)
        End If

        If vBakPath <> "" Then
            If FileExists(vBackFullPath) Then IO.File.Delete(vBackFullPath)
            IO.File.Copy(vFullPath, vBackFullPath)
        End If

        vMsg = vFullPath & "轉檔完成[" & My.Computer.Name & "/" & gPOSID & "]"
        WriteLog("GenPOFile:" & vMsg)

        GenPOFile = True

Exitsub:
        Exit Function
ErrHandle:
        ErrorSave("GenPOFile", "")
        GoTo Exitsub
    End Function

    ''' <summary>
    ''' Gets the next sequence number for a table order from goFC.GetNextXXNo, keyed by date and
    ''' area. It returns it in piTblSeq only when no open OrderH row (OPDate null) already has
    ''' OrderPID "&lt;name&gt;-&lt;seq&gt;".
    ''' </summary>
    Public Function GetTblSeq( _
                                 ByVal psNoByDate As String, _
                                 ByVal psAreaNo As String, _
                                 ByVal psTblNo As String, _
                                 ByVal psTblName As String, _
                                 ByRef piTblSeq As Integer _
                                   ) As Boolean
        On Error GoTo ErrHandle

        Dim vDateKey As String
        Dim vAreaKey As String
        Dim vIdxName As String
        Dim vMsg As String = ""
        Dim vTblSeq As Integer
        Dim vObject As FitsRS
        Dim vSQL As String
        Dim vOrderPID As String
        Dim vTran As String = ""

        GetTblSeq = False
        vIdxName = ""
        vTblSeq = 0

        ' Names starting with the 補帳 label use a fixed key pair, 20000101 and 9999, so they share
        ' one counter regardless of date or table.
        If Left(psTblName, 2) = _T("補帳", "") Then
            vDateKey = "20000101"
            vAreaKey = "9999"
        Else
            vDateKey = psNoByDate
            ' With single sequencing every table shares the "OH" counter. Areas 90 and above use
            ' the area with "00", so area 92 gives "9200". Other areas combine area and table, so
            ' area 3 with table 7 gives "0307".
            If gsSingleSEQ = "Y" Then
                vAreaKey = "OH"
            ElseIf Val(psAreaNo) >= 90 Then
                vAreaKey = FormatFS(psAreaNo, "00") & "00"
            Else
                vAreaKey = FormatFS(psAreaNo, "00") & FormatFS(psTblNo, "00")
            End If
        End If

        ' The loop keeps drawing numbers while they collide with open orders. For example, "A1-5"
        ' is skipped if open, and then "A1-6" is tried. It ends only on a free number or on a
        ' failed GetNextXXNo.
        Do
            If Not goFC.GetNextXXNo(vAreaKey, vDateKey, vTblSeq, vTran) Then
                vMsg = _T("取號錯誤", "") & ":" & vIdxName & psAreaNo & "/" & psTblNo & "/" & psTblName
                WriteLog(vMsg)
                Exit Function
            End If
            vOrderPID = psTblName & "-" & vTblSeq
            vSQL = "Select * From OrderH Where OPDate is null"
            vSQL = vSQL & " And OrderPID  = " & QuotStr(vOrderPID, False)
            vObject = goFC.Execute(vSQL, 0)
            If Not vObject.EOF Then
                vMsg = _T("有重覆編號", "") & ":" & psAreaNo & "/" & psTblNo & "/" & psTblName & "/" & vTblSeq
                WriteLog(vMsg)
            Else
                Exit Do
            End If
        Loop

        piTblSeq = vTblSeq
        GetTblSeq = True

Exitsub:
        Exit Function
ErrHandle:
        ErrorProc("GetTblSeq")
        GoTo Exitsub
    End Function

    ''' <summary>
    ''' Maps an order to a display group. The first two characters of the name win first. Otherwise
    ''' the area number decides: 150 and above is 平台, 90 is 外帶, 91 to 149 is 外送, and the rest is 內用.
    ''' </summary>
    Public Function SetTblGroup(psTblName As String, psAreaNo As String) As String
        On Error GoTo ErrHandle
        Select Case LeftFS(psTblName, 2)
            Case _T("外賣", "")
                SetTblGroup = _T("外帶", "")
            Case _T("外帶", "")
                SetTblGroup = _T("外帶", "")
            Case _T("外送", "")
                SetTblGroup = _T("外送", "")
            Case _T("補帳", "")
                SetTblGroup = _T("補帳", "")
            Case _T("收訂", ""), _T("收支", ""), _T("支出", "")
                SetTblGroup = _T("收支", "")
            Case Else
                ' Val of non-numeric text is 0, so such areas fall through to 內用. Area "95" gives
                ' 外送.
                If Val(psAreaNo) >= 150 Then
                    SetTblGroup = _T("平台", "")
                ElseIf Val(psAreaNo) = 90 Then
                    SetTblGroup = _T("外帶", "")
                ElseIf Val(psAreaNo) >= 91 Then
                    SetTblGroup = _T("外送", "")
                Else
                    SetTblGroup = _T("內用", "")
                End If
        End Select

Exitsub:
        Exit Function
ErrHandle:
        ErrorProc("SetTblGroup")
        GoTo Exitsub
    End Function

End Module
