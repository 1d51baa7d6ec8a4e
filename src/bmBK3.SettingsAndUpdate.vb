' Holds the start-up, settings and maintenance routines for the BK3 programs. InitAP7Prog reads
' registry and ini settings, checks rights, and then builds the shared goFC connection. The panel
' and check-box helpers that read or write the parameter table depend on that connection, so
' InitAP7Prog must run before them. Controls are matched to settings by name: a chk or txt prefix
' marks a control, and the rest of its name, from the fourth character on, is the key.
' DailyIDMenuBackup opens its own connection and writes each system-administration table to a text
' file, and UpdDB brings older database schemas up to date.
Partial Module bmBK3

    ''' <remarks>每日系統管理功能選單備份</remarks>
    Public Function DailyIDMenuBackup(ByVal pvBakDir As String) As Object
        ' Runtime errors go to ErrorHandler, which logs through ErrorProc and resumes at Finish,
        ' so the connection is closed and the function returns False.
        On Error GoTo ErrorHandler
        Dim oID As ADODB.Connection
        Dim oRS As FitsRS
        Dim v As Object, vn As Object, vFile As Object
        Dim vFN As String
        vFN = ""

        ' Any early exit or error leaves the result False. A failed export of a single table is
        ' only appended to vFN and does not change the result.
        DailyIDMenuBackup = False
        v = pvBakDir
        ' MkDir runs under Resume Next, so a failure such as a missing parent folder does not
        ' reach the handler. The second DirExists check then decides whether to give up.
        On Error Resume Next
        If Not DirExists(v) Then
            MkDir(v)
        End If
        If Not DirExists(v) Then
            Exit Function
        End If

        On Error GoTo ErrorHandler
        oID = New ADODB.Connection
        ' If the connection fails, the function logs and exits directly without reaching Finish,
        ' and returns False.
        If ConnectADO(gIDMENUCNTSTR, oID, 10) = False Then
            WriteAPLog(App.EXEName, "DailyIDMenuBackup", "Connect_IDMENU_Fail", Nothing)
            Exit Function
        End If
        ' Wraps the open ADO connection so that each query below returns a FitsRS that can write
        ' itself to a file.
        Dim goIDFC As FitsConnection = New FitsConnection(oID, gIDMENUCNTSTR)
        '------------------------------------------------------------
        '      ID_APSYS.TXT , ID_MENU, ID_MENUITEM, 
        '      ID_PROG, xxCODETYPE, xxCODE 為主
        '------------------------------------------------------------
        vn = "ID_APSYS"
        ' Each table goes to <backup dir>\<table>.TXT. For example, pvBakDir "D:\BK" gives
        ' "D:\BK\ID_APSYS.TXT".
        vFile = v & "\" & vn & ".TXT"

        vSQL = "SELECT  APID, APName, ServerPath,"
        vSQL = vSQL & " ClientPath, ClientEXEPath,ADOCntStr, DBPWD, "
        vSQL = vSQL & " DBServer, DBName, Remark"
        vSQL = vSQL & " From " & vn
        vSQL = vSQL & " Order BY APID "
        oRS = goIDFC.Execute(vSQL, 0)

        ' An empty table writes no file, so any file of the same name already in the folder is
        ' left as it was.
        If Not oRS.EOF Then
            ' If the write returns False, a new line with the table name and the translated error
            ' text is added to vFN, and the export moves on to the next table.
            If oRS.WriteToCSV(vFile, "", False) = False Then
                vFN = vFN & vbCrLf & vn & _T("轉出錯誤", "")
            End If
        End If
        vn = "ID_MENU"
        vFile = v & "\" & vn & ".TXT"
        vSQL = "SELECT APID, MenuNo, Caption, Remark "
        vSQL = vSQL & " From " & vn
        vSQL = vSQL & " Order By APID, MenuNo"
        oRS = goIDFC.Execute(vSQL, 0)
        If Not oRS.EOF Then
            If oRS.WriteToCSV(vFile, "", False) = False Then
                vFN = vFN & vbCrLf & vn & _T("轉出錯誤", "")
            End If
        End If

        vn = "ID_MENUITEM"
        vFile = v & "\" & vn & ".TXT"
        vSQL = "SELECT APID, MenuNo, ItemNo, ProgID, Remark "
        vSQL = vSQL & " From " & vn
        vSQL = vSQL & " Order By APID, MenuNo, ItemNo "
        oRS = goIDFC.Execute(vSQL, 0)
        If Not oRS.EOF Then
            If oRS.WriteToCSV(vFile, "", False) = False Then
                vFN = vFN & vbCrLf & vn & _T("轉出錯誤", "")
            End If
        End If

        vn = "ID_PROG"
        vFile = v & "\" & vn & ".TXT"
        vSQL = "SELECT APID, ProgID, ProgName, ProgType , Remark"
        vSQL = vSQL & " From " & vn
        vSQL = vSQL & " Order By APID, ProgID "
        oRS = goIDFC.Execute(vSQL, 0)
        If Not oRS.EOF Then
            If oRS.WriteToCSV(vFile, "", False) = False Then
                vFN = vFN & vbCrLf & vn & _T("轉出錯誤", "")
            End If
        End If

        vn = "xxCODETYPE"
        vFile = v & "\" & vn & ".TXT"
        vSQL = "SELECT CodeType, CodeDscp, SysFlag, CodeLen"
        vSQL = vSQL & " FROM xxCODETYPE ORDER BY CodeType"
        oRS = goIDFC.Execute(vSQL, 0)
        If Not oRS.EOF Then
            If oRS.WriteToCSV(vFile, "", False) = False Then
                vFN = vFN & vbCrLf & vn & _T("轉出錯誤", "")
            End If
        End If
        vn = "xxCODE"
        vFile = v & "\" & vn & ".TXT"
        vSQL = "SELECT CodeType, Code, Dscp, Remark"
        vSQL = vSQL & " FROM xxCODE " & " ORDER BY CodeType, Code"
        oRS = goIDFC.Execute(vSQL, 0)
        If Not oRS.EOF Then
            If oRS.WriteToCSV(vFile, "", False) = False Then
                vFN = vFN & vbCrLf & vn & _T("轉出錯誤", "")
            End If
        End If

        vn = "xxPARAM"
        vFile = v & "\" & vn & ".TXT"
        vSQL = "SELECT ParamID, ParamName, ParamValue, Remark"
        vSQL = vSQL & " FROM xxPARAM " & " ORDER BY ParamID"
        oRS = goIDFC.Execute(vSQL, 0)
        If Not oRS.EOF Then
            If oRS.WriteToCSV(vFile, "", False) = False Then
                vFN = vFN & vbCrLf & vn & _T("轉出錯誤", "")
            End If
        End If

        vn = "ID_GRP"
        vFile = v & "\" & vn & ".TXT"
        vSQL = "SELECT GrpID, GrpName, Remark"
        vSQL = vSQL & " From " & vn
        vSQL = vSQL & " ORDER BY GrpID"
        oRS = goIDFC.Execute(vSQL, 0)
        If Not oRS.EOF Then
            If oRS.WriteToCSV(vFile, "", False) = False Then
                vFN = vFN & vbCrLf & vn & _T("轉出錯誤", "")
            End If
        End If
        vn = "ID_USER"
        vFile = v & "\" & vn & ".TXT"
        vSQL = "SELECT GrpID, UserID, UserName, "
        vSQL = vSQL & "   UserPwd, LoginWS, PwdUpdDate, FreezeDate,"
        vSQL = vSQL & "   Remark"
        vSQL = vSQL & " From " & vn
        vSQL = vSQL & "   ORDER BY GrpID, UserID"
        oRS = goIDFC.Execute(vSQL, 0)
        If Not oRS.EOF Then
            If oRS.WriteToCSV(vFile, "", False) = False Then
                vFN = vFN & vbCrLf & vn & _T("轉出錯誤", "")
            End If
        End If
        vn = "ID_RIGHT"
        vFile = v & "\" & vn & ".TXT"
        vSQL = "SELECT GrpID, APID, ProgID, "
        vSQL = vSQL & " RFlag, AFlag, DFlag, UFlag,"
        vSQL = vSQL & " QFlag , PFlag, CFlag, Remark"
        vSQL = vSQL & " From " & vn
        vSQL = vSQL & " ORDER BY GrpID, APID, ProgID"
        oRS = goIDFC.Execute(vSQL, 0)
        If Not oRS.EOF Then
            If oRS.WriteToCSV(vFile, "", False) = False Then
                vFN = vFN & vbCrLf & vn & _T("轉出錯誤", "")
            End If
        End If
        ' This point is reached only when none of the queries or writes above raised a runtime
        ' error.
        DailyIDMenuBackup = True

Finish:
        On Error Resume Next
        ' Close runs under Resume Next, so a failure here after an error cannot send control back
        ' into the handler.
        oID.Close()
        Exit Function
ErrorHandler:
        ErrorProc("bmBK3_DailyIDMenuBackup")
        Resume Finish
    End Function

    ''' <summary>
    ''' 從參數檔載入Panel裡面的CheckBox與TextBox值
    ''' </summary>
    ''' <remarks>
    ''' 2013/7/10 新增
    ''' </remarks>
    Public Sub initParamPanel(ByVal pPanel As System.Windows.Forms.Control)
        '----------------------------------------------------------------------
        '    因為控制項架構會根據 Panel , GroupBox, TabPage 去 share Right,
        '    所以程式便會進行遞回的程式設計處理
        '    容器控制項以 pnl, tab, pag, grp 開頭
        '    chk 及 txt 對應到 DBS 參數
        '----------------------------------------------------------------------

        On Error GoTo ErrorHandler
        Dim paramID As String = ""
        Dim pcvtParamID As String = ""
        Dim pParamValue As String = ""
        Dim poChk As CheckBox
        Dim poTxt As TextBox
        ' Walks only the direct children of the container. Children whose names start with pnl,
        ' tab, pag or grp (in any case) are searched recursively. A container with any other name
        ' is not searched, so controls nested inside it are never loaded.
        For Each myControl As Control In pPanel.Controls
            Select Case LCase(LeftFS(myControl.Name, 3))
                Case "pnl", "tab", "pag", "grp"
                    initParamPanel(myControl)
                Case Else
                    If TypeOf myControl Is CheckBox Then
                        poChk = myControl
                        ' This prefix test is case-sensitive, unlike the container test above. A
                        ' control named "CHKAbc" is therefore skipped.
                        If LeftFS(poChk.Name, 3) <> "chk" Then
                            GoTo Continue_myControl
                        End If
                        ' Mid from position 4 drops the three-letter prefix. For example,
                        ' "chkAutoPrint" is looked up as parameter "AutoPrint".
                        pcvtParamID = Mid(poChk.Name, 4)
                        paramID = "ParamID:" & pcvtParamID

                        ' The parentheses pass the ID as an expression, so GetParamValue cannot
                        ' change the local variable. When the lookup fails, the check box keeps
                        ' its design-time state.
                        If Not goFC.GetParamValue((pcvtParamID), pParamValue) Then
                            '只要是新的都要判斷
                            Continue For
                        End If

                        '若有登錄過則不須要再判別
                        If UCase(pParamValue) = "Y" Then
                            poChk.Checked = True
                        End If
                    ElseIf TypeOf myControl Is TextBox Then
                        poTxt = CType(myControl, TextBox)
                        If LeftFS(poTxt.Name, 3) <> "txt" Then
                            GoTo Continue_myControl
                        End If
                        pcvtParamID = Mid(poTxt.Name, 4)
                        paramID = "ParamID:" & pcvtParamID

                        If Not goFC.GetParamValue((pcvtParamID), pParamValue) Then
                            '只要是新的都要判斷
                            Continue For
                        End If
                        ' The stored value is copied as is. A missing parameter leaves the text
                        ' box unchanged.
                        poTxt.Text = pParamValue
                    End If
            End Select
' Target for skipping controls whose prefix does not match. It works like Continue For.
Continue_myControl:
        Next

Finish:
        On Error Resume Next
        Exit Sub
ErrorHandler:
        ' Each recursion level has its own handler, so an error stops only the loop for that
        ' level's container, and the caller carries on with its remaining controls.
        ErrorProc("initParamPanel")
        Resume Finish
    End Sub

    ''' <summary>
    ''' 載入CheckBox的設定值
    ''' </summary>
    ''' <remarks>
    ''' 2013/7/10 新增
    ''' </remarks>
    Public Sub LoadChkSetting(ByVal poCheckBox As CheckBox, Optional ByVal psEXEName As String = "")
        On Error GoTo ErrorHandler
        Dim pcEXEName As String
        Dim pcProgID As String
        Dim pcRValue As String

        '若沒有傳入psEXEName, 那就是現行的程式
        If psEXEName = "" Then
            pcEXEName = App.EXEName
        Else
            pcEXEName = psEXEName
        End If

        ' The first lookup uses the AP7 application and the name without its prefix. A value of
        ' "Y" (case-sensitive) checks the box and returns at once.
        pcRValue = GetSetting("AP7", pcEXEName, Mid(poCheckBox.Name, 4), "")
        If pcRValue = "Y" Then
            poCheckBox.Checked = True
            Exit Sub
        End If

        ' The fallback lookup reads BK3 under the section returned by getBKProgID, keyed by the
        ' full control name including "chk". Here any value other than "Y" clears the box. For
        ' example, AP7 "" and BK3 "N" leave the box unchecked.
        pcProgID = getBKProgID(pcEXEName)
        pcRValue = GetSetting("BK3", pcProgID, poCheckBox.Name, "")
        If pcRValue = "Y" Then
            poCheckBox.Checked = True
        Else
            poCheckBox.Checked = False
        End If

Finish:
        On Error Resume Next
        Exit Sub
ErrorHandler:
        ErrorProc("LoadChkSetting")
        Resume Finish
    End Sub

    ''' <summary>
    ''' 從登錄設定載入Panel裡面的CheckBox與TextBox值
    ''' </summary>
    ''' <remarks>
    ''' 2013/7/10 新增
    ''' </remarks>
    Public Sub initRegistryPanel(ByVal pPanel As Control, Optional ByVal psRegProgID As String = "")
        On Error GoTo ErrorHandler

        Dim pcrID As String = ""
        Dim pcEXEName As String
        Dim pcValue As String = ""

        ' Recursive calls pass the original psRegProgID, so nested containers resolve to the same
        ' registry section.
        If psRegProgID = "" Then
            pcEXEName = App.EXEName
        Else
            pcEXEName = psRegProgID
        End If

        Dim poChk As CheckBox
        Dim poTxt As TextBox

        For Each myControl As Control In pPanel.Controls
            Select Case LCase(LeftFS(myControl.Name, 3))
                Case "pnl", "tab", "pag", "grp"
                    initRegistryPanel(myControl, psRegProgID)
                Case Else
                    If TypeOf myControl Is CheckBox Then
                        poChk = myControl
                        If LeftFS(poChk.Name, 3) <> "chk" Then
                            GoTo Continue_myControl
                        End If
                        pcrID = Mid(poChk.Name, 4)
                        ' GetSetting returns "" for a missing key, so the check box keeps its
                        ' state. The "Y" test is case-sensitive, unlike the parameter-table
                        ' version.
                        pcValue = GetSetting("AP7", pcEXEName, pcrID)
                        If pcValue = "Y" Then
                            poChk.Checked = True
                        End If
                    ElseIf TypeOf myControl Is TextBox Then
                        poTxt = CType(myControl, TextBox)
                        If LeftFS(poTxt.Name, 3) <> "txt" Then
                            GoTo Continue_myControl
                        End If
                        pcrID = Mid(poTxt.Name, 4)
                        ' The text box always receives the registry value, so a missing key clears
                        ' any design-time text.
                        poTxt.Text = GetSetting("AP7", pcEXEName, pcrID)
                    End If
            End Select
Continue_myControl:
        Next

Finish:
        On Error Resume Next
        Exit Sub
ErrorHandler:
        ErrorProc("initRegistryPanel")
        Resume Finish
    End Sub

    ''' <summary>
    ''' 存檔CheckBox
    ''' </summary>
    ''' <remarks>
    ''' 2013/7/10 新增 
    ''' </remarks>
    Public Sub SetChkSetting(ByVal objChk As CheckBox, Optional ByVal psRegProgID As String = "")

        On Error GoTo ErrorHandler
        Dim pcRegID As String = ""
        Dim pcEXEName As String
        Dim pcValue As String = ""

        If psRegProgID = "" Then
            pcEXEName = App.EXEName
        Else
            pcEXEName = psRegProgID
        End If

        ' The key is the name without its prefix, which matches what initRegistryPanel and
        ' LoadChkSetting's first lookup read.
        pcRegID = Mid(objChk.Name, 4)
        If objChk.Checked Then
            pcValue = "Y"
        Else
            pcValue = ""
        End If

        ' An unchecked box stores "" rather than deleting the key. The write goes only to the AP7
        ' location, never to the BK3 location that LoadChkSetting falls back to.
        SaveSetting("AP7", pcEXEName, pcRegID, pcValue)
Finish:
        On Error Resume Next
        Exit Sub
ErrorHandler:
        ErrorProc("SetChkSetting")
        Resume Finish
    End Sub

    ''' <summary>
    ''' 存檔chk的設定值到ParamID
    ''' </summary>
    ''' <remarks>2013/7/13 新增 </remarks>
    Public Sub SetChkParam(ByVal objChk As CheckBox)
        On Error GoTo ErrorHandler
        Dim pcRegID As String = ""
        Dim pcValue As String = ""

        pcRegID = Mid(objChk.Name, 4)
        If objChk.Checked Then
            pcValue = "Y"
        Else
            pcValue = ""
        End If
        ' Uses the shared goFC, so InitAP7Prog must have run first. A stored "" is read back by
        ' initParamPanel as not "Y", which leaves that box's design-time state in place.
        goFC.SetParamValue(pcRegID, pcValue)

Finish:
        On Error Resume Next
        Exit Sub
ErrorHandler:
        ErrorProc("SetChkParam")
        Resume Finish
    End Sub

    '將所有要更新的DB Code統一放
    Public Sub UpdDB()
        ' Every statement runs under Resume Next, so a failing ALTER is skipped silently and the
        ' routine can run on each start without stopping.
        On Error Resume Next
        Dim vTotSQL As String
        ' SQLite databases are not altered at all; only a log line is written.
        If goFC.Dscp = DBType.SQLite Then
            goFC.WriteAPLog(App.EXEName, "UpdDB更新", "SQLite DB")
            Exit Sub
        End If

        ' Postgres needs ALTER COLUMN ... TYPE. Other databases get the nvarchar form with an
        ' explicit NULL.
        If goFC.Dscp = DBType.Postgres Then
            vSQL = "Alter Table vcardlog Alter Column cardno TYPE varchar(30) "
        Else
            vSQL = "Alter Table vcardlog Alter Column cardno nvarchar(30) NULL"
        End If
        goFC.Execute(vSQL, 0)

        If goFC.Dscp = DBType.Postgres Then
            vSQL = "Alter Table vcardlog Alter Column remark TYPE varchar(120) "
        Else
            vSQL = "Alter Table vcardlog Alter Column remark nvarchar(120) "
        End If
        goFC.Execute(vSQL, 0)
        '------------------------------------------------------------
        '   2010/5/19 MatRpt.Price , 若沒有的話要先新增,這是程式升級檢查
        '------------------------------------------------------------
        Dim oRS As FitsRS
        ' WHERE 1 <> 1 returns no rows. The query only probes whether both SCTime and Price exist,
        ' because an error means at least one is missing.
        vTotSQL = "Select SCTime ,price from MatRpt "
        vTotSQL = vTotSQL & " Where 1 <> 1 "
        ' Clears any error left by the earlier ALTER statements, so that only the probe's own
        ' failure is tested.
        Err.Clear()
        oRS = goFC.Execute(vTotSQL, 0)

        ' Both columns are attempted whenever the probe fails. The column that already exists
        ' fails to be added and is logged as existing.
        If Err.Number <> 0 Then
            If goFC.Dscp = DBType.Postgres Then
                vTotSQL = "ALTER TABLE matrpt ADD COLUMN price numeric(15,4) null"
            Else
                vTotSQL = "ALTER TABLE MatRpt ADD [Price] Money NULL "
            End If
            Err.Clear()
            goFC.Execute(vTotSQL, 0)
            If Err.Number = 0 Then
                goFC.WriteAPLog(App.EXEName, "更新MatRpt", "新增欄位:(Price)")
            Else
                goFC.WriteAPLog(App.EXEName, "更新MatRpt", "欄位(Price)已存在")
            End If
            If goFC.Dscp = DBType.Postgres Then
                vTotSQL = "ALTER TABLE matrpt ADD COLUMN SCTime varchar(5) NULL"
            Else
                vTotSQL = "ALTER TABLE MatRpt ADD [SCTime] Varchar(5) NULL "
            End If
            Err.Clear()
            goFC.Execute(vTotSQL, 0)
            If Err.Number = 0 Then
                goFC.WriteAPLog(App.EXEName, "更新MatRpt", "新增欄位:(SCTime)")
            Else
                goFC.WriteAPLog(App.EXEName, "更新MatRpt", "欄位(SCTime)已存在")
            End If
        End If
        ' Clears the error state left by the probe or the column additions before the final ALTER.
        Err.Clear()
        If goFC.Dscp = DBType.Postgres Then
            vTotSQL = "Alter Table matlist Alter Column MatNo TYPE varchar(24) "
        Else
            vTotSQL = "Alter Table MATLIST Alter Column MatNo Varchar(24) NULL "
        End If
        goFC.Execute(vTotSQL, 0)

Finish:
        On Error Resume Next
        Exit Sub
ErrorHandler:
        ErrorSave("bmBK3_UpdDB", "")
        Resume Finish
    End Sub

    Public Sub InitAP7Prog(Optional ByVal pbChkRight As Boolean = True)
        On Error GoTo ErrorHandler

        Dim pcIniName As String
        Dim vM As String = ""
        Dim pcValue As String = ""
        ' Reads from registry application "SYS", section "AP7". An empty WorkDir falls back to
        ' C:\APClient, which is created if it does not exist.
        gsServerID = GetSetting("SYS", "AP7", "ServerID", "")
        gIDMENUTitle = GetSetting("SYS", "AP7", "IDMENUTITLE", "")
        gWorkDir = GetSetting("SYS", "AP7", "WorkDir", "")
        If gWorkDir = "" Then
            gWorkDir = "C:\APClient"
        End If

        If Not DirExists(gWorkDir) Then
            IO.Directory.CreateDirectory(gWorkDir)
        End If

        pcIniName = "AP7.ini"

        ' A missing ini file only shows a message. Start-up continues and InitGlobal is still
        ' called with that name.
        If Not FileExists(App.Path & "\..\DAT\" & pcIniName) Then
            MsgBox("ini Error:" & App.Path & "\..\DAT\" & pcIniName)
        End If
        InitGlobal(pcIniName, "")

        ' A failure in InitMsgDB is only logged and does not stop start-up.
        If InitMsgDB() = False Then
            WriteLog("InitMsgDB Fail.")
        End If
        WriteLog("................")
        WriteLog("EXE=" & App.EXEName)
        WriteLog("INI=" & pcIniName)
        WriteLog("LLID=" & LLID)
        WriteLog("AmtFmt=" & gAmtFmt)
        WriteLog("Calendar=" & gCalendar)
        WriteLog("DateSep=" & gDateSep)

        '若不指定是要檢查
        If pbChkRight Then
            If Not SetRight(App.EXEName, vM, Nothing) Then
                vM = _T("程式執行權限檢查錯誤", "") & ":" & vM
                MsgBox(vM)
                WriteLog(vM)
                End
            End If
        End If

        InitGCNT("")

        '決定 EXE Path
        If InStr(gCntStr, "SQLite", CompareMethod.Text) > 0 Then
            gIDMENUTitle = "AP"
            gBK35EXEPATH = App.Path & "\..\EXE"
            gsServerID = ""
        ElseIf InStr(gCntStr, "BK3.MDB", CompareMethod.Text) > 0 Then
            gIDMENUTitle = "AP"
            gBK35EXEPATH = App.Path & "\..\EXE"
            gsServerID = ""
        End If
        WriteLog("IDMENUTITLE=" & gIDMENUTitle)
        WriteLog("ServerID=" & gsServerID)
        WriteLog("WorkDir=" & gWorkDir)

        '----------------------------------------------------------------------
        '   當所有的基礎都建立後，才初始化 goFC
        '----------------------------------------------------------------------
        goFC = New FitsConnection(gCnt, gCntStr)

        ' initBK3 is called only after goFC exists. The log lines that follow record gsAP7CID and
        ' gsAP7UpDir as they stand after that call.
        Call initBK3()

        WriteLog("AP7CID=" & gsAP7CID)
        WriteLog("AP7UpDir=" & gsAP7UpDir)
        WriteLog("Init OK. ")
Finish:
        On Error Resume Next
        Exit Sub
ErrorHandler:
        ErrorProc("InitAP7Prog")
        Resume Finish
    End Sub

End Module
