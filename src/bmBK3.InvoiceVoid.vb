' Voids and restores invoices in the invoice table and mirrors each change as a comma-separated
' text file under the electronic-invoice directory from the BK3/IP/InvE_Dir setting. It also
' rebuilds that directory and its registry settings from a backup folder, and writes a daily CSV
' backup of the InvE table. InvoiceVoid and InvoiceUnVoid share one layout: Void\<InvNo>.TXT marks
' a void, and Unvoid\<InvNo>.TXT marks a restore. RestoreInvE_Reg fills that same directory and
' reads its InvData, InvLast and InvNoBE files back into the settings. Each function starts at
' False and sets True only at the end of its full path.
Imports ADODB
Imports AP306.bmBase
Imports AP306.bmADODB

Partial Module bmBK3

    ''' <summary>
    ''' Marks one invoice as voided (DelMark = 'X') and writes its void file. The optional
    ''' check-side steps run only when pbVoidCheck is True. The function returns False when any
    ''' precondition fails or when no row is updated.
    ''' </summary>
    Public Function InvoiceVoid(ByVal psInvNo As String, Optional ByVal pbVoidCheck As Boolean = True) As Boolean
        On Error GoTo ErrorHand
        Dim lrs As FitsRS
        Dim lsInvE_Dir$

        InvoiceVoid = False
        ' The directory is read even when gvInvE is not "Y", because the void file path below is
        ' built from it in both cases.
        lsInvE_Dir = GetSetting("BK3", "IP", "InvE_Dir", "")
        If gvInvE = "Y" Then
            If lsInvE_Dir = "" Then
                vMsg = "備份路徑錯誤(InvE_Dir)"
                frmMsg.ShowMsg(vMsg)
                GoTo ExitSub
            End If
            If Not DirExists(lsInvE_Dir) Then
                vMsg = "備份路徑錯誤:" + lsInvE_Dir
                frmMsg.ShowMsg(vMsg)
                GoTo ExitSub
            End If
        End If

        If psInvNo = "" Then
            vMsg = "參數錯誤"
            frmMsg.ShowMsg(vMsg)
            GoTo ExitSub
        End If

        goFC.SQL = " select * from invoice where invno = " & QuotStr(psInvNo)
        lrs = goFC.Execute
        ' An unknown invoice number returns False with no message.
        If lrs.EOF Then GoTo ExitSub

        Dim vPOSID, vInvDate, vDelMark, vChkNo, vOPDate, vBNo, vMsg2, vRNo
        vRNo = lrs("rno") & ""    '調貨單號
        vOPDate = lrs("opdate") & ""
        vInvDate = lrs("invdate") & ""
        vDelMark = lrs("delmark") & ""
        vChkNo = lrs("checkno") & ""
        vPOSID = lrs("POSID") & ""
        vBNo = lrs("BNo") & ""

        ' Any non-empty DelMark counts as already voided, and the message shows the current mark.
        If vDelMark <> "" Then
            vMsg = "本發票已作廢, 無法執行" & vDelMark
            frmMsg.ShowMsg(vMsg)
            GoTo ExitSub
        End If

        ' A matching OCHECK row marked "X" blocks the void. A missing OCHECK row does not. The
        ' invoice fields were already copied, so reusing lrs and vDelMark for the check row is
        ' harmless.
        If pbVoidCheck Then
            vSQL = "Select * From OCHECK "
            vSQL = vSQL & " WHERE CheckNo = " & QuotStr(vChkNo)
            lrs = goFC.Execute(vSQL)
            If Not lrs.EOF Then
                vDelMark = lrs("DelMark") & ""
                If vDelMark = "X" Then
                    vMsg = "對應帳單已作廢, 請用[設定做廢記號]處理, 帳單號:" & vChkNo
                    frmMsg.ShowMsg(vMsg)
                    GoTo ExitSub
                End If
            End If
        End If

        ' With electronic invoices on, only the POS whose ID is stored on the invoice (gPOSID) may
        ' change it.
        If gvUseInvE = "Y" Then
            If vPOSID <> gPOSID Then
                vMsg = "電子發票必需在同一台POS機上作異動處理"
                frmMsg.ShowMsg(vMsg)
                GoTo ExitSub
            End If
        End If

        vSQL = "UPDATE INVOICE SET DelMark = 'X' "
        vSQL = vSQL & " , UpdDate = " & gGetDate
        vSQL = vSQL & " WHERE InvNo = " & QuotStr(psInvNo)
        goFC.Execute(vSQL, vRecAffected)
        ' Exactly one updated row is the only success. A count of 0 returns False without a log
        ' entry.
        If vRecAffected = 1 Then
            WriteAPLog(App.EXEName, "發票作廢", "發票號碼:" & psInvNo)
        Else
            '無作廢
            GoTo ExitSub
        End If

        ' The database change is already made, so from here errors no longer jump to ErrorHand. A
        ' failure in logging or file writing is only reported, and the function can still return
        ' True.
        On Error Resume Next
        Err.Number = 0
        ' A blank invoice date falls back to the operating date.
        If vInvDate = "" Then vInvDate = vOPDate
        ' The void record has four comma-separated fields: invoice date, today's date as
        ' yyyy/MM/dd, the current time as HH:mm:ss, and BNo.
        vMsg2 = vInvDate & ","
        vMsg2 = vMsg2 & FormatFS(Now, "yyyy/MM/dd") & ","
        vMsg2 = vMsg2 & FormatFS(Now, "HH:mm:ss") & ","
        vMsg2 = vMsg2 & vBNo
        WriteLog("InvoiceVoid:" & vMsg2)

        Dim lsFileName
        ' This is the same <dir>\Void\<InvNo>.TXT path that InvoiceUnVoid tests, so this file's
        ' presence is what lets a later restore simply withdraw the void.
        lsFileName = AddBackslash(lsInvE_Dir) & "Void" & "\" & psInvNo & ".TXT"
        ' An earlier file for this invoice is removed even when gvInvE is not "Y". In that case no
        ' new file is written to replace it.
        If FileExists(lsFileName) Then
            System.IO.File.Delete(lsFileName)
            DoEvents()
        End If
        If gvInvE = "Y" Then
            WriteText(vMsg2, lsFileName)

            ' Err.Number was reset before the log and file steps, so any error raised since then,
            ' not only one from WriteText, triggers this message.
            If Err.Number <> 0 Then
                vMsg = "寫入電子發票上傳檔案有問題" & psInvNo
                WriteAPLog(App.EXEName, "發票作廢", vMsg)
                frmMsg.ShowMsg(vMsg)
            End If
        End If

ClearErrorMsg:
        ' Normal error handling comes back before CheckVoid, so an exception there goes to
        ' ErrorHand and returns False.
        On Error GoTo ErrorHand
        DoEvents()
        ' A False from CheckVoid makes the result False even though the invoice is already marked
        ' and its file written.
        If pbVoidCheck Then
            If Not CheckVoid(vChkNo) Then
                GoTo ExitSub
            End If
        End If

        InvoiceVoid = True

ExitSub:
        On Error Resume Next
        Exit Function

ErrorHand:
        ' Errors are passed to ErrorProc and the function returns False.
        ErrorProc("InvoiceVoid")
        GoTo ExitSub
        Resume Next
    End Function

    '回復作廢發票
    Public Function InvoiceUnVoid(ByVal psInvNo As String, Optional ByVal pbUnVoidCheck As Boolean = True) As Boolean
        ' Empty numbers, a bad directory and unknown invoices all return False silently, unlike
        ' InvoiceVoid, which shows messages.
        On Error GoTo ErrorHand
        InvoiceUnVoid = False

        Dim vOPDate, vChkNo, vDelMark, vBNo, vRNo, vPOSID

        If psInvNo = "" Then
            GoTo ExitSub
        End If
        Dim lsInvE_Dir
        Dim lrs As FitsRS
        lsInvE_Dir = GetSetting("BK3", "IP", "InvE_Dir", "")
        If gvInvE = "Y" Then
            If lsInvE_Dir = "" Then
                GoTo ExitSub
            End If
            If Not DirExists(lsInvE_Dir) Then
                GoTo ExitSub
            End If
        End If

        goFC.SQL = " select * from invoice where invno = " & QuotStr(psInvNo)
        lrs = goFC.Execute
        If lrs.EOF Then GoTo ExitSub

        Dim vInvDate, vMsg2
        vInvDate = lrs("InvDate") & ""
        vRNo = lrs("rno") & ""    '調貨單號
        vOPDate = lrs("opdate") & ""
        ' DelMark is read but not tested, so the clear below runs whether or not the invoice was
        ' voided.
        vDelMark = lrs("delmark") & ""
        vChkNo = lrs("checkno") & ""
        vPOSID = lrs("POSID") & ""
        vBNo = lrs("BNo") & ""  '統編

        ' This uses the same same-POS rule as InvoiceVoid.
        If gvUseInvE = "Y" Then
            If vPOSID <> gPOSID Then
                vMsg = "電子發票必需在同一台POS機上作異動處理"
                frmMsg.ShowMsg(vMsg)
                GoTo ExitSub
            End If
        End If

        ' If the Void file still exists, deleting it withdraws the void record, and the mark is
        ' cleared at once. Otherwise an Unvoid record is written so that the restore is recorded
        ' alongside the earlier void.
        If gvInvE = "Y" Then
            Dim lsFileName
            lsFileName = AddBackslash(lsInvE_Dir) & "Void" & "\" & psInvNo & ".TXT"
            If FileExists(lsFileName) Then
                System.IO.File.Delete(lsFileName)

                vSQL = "UPDATE INVOICE SET DelMark = '' "
                vSQL = vSQL & " , UpdDate = " & goFC.GetDateString
                ' The clear matches on the invoice number, so only this invoice is restored.
                vSQL = vSQL & " WHERE InvNo = " & QuotStr(psInvNo)
                ' After this branch, the common clear below runs again on the same row.
                goFC.Execute(vSQL, vRecAffected)
                WriteAPLog(App.EXEName, "發票作廢取消", "電子發票號碼:" & psInvNo)
            Else
                '電子發票寫回復作廢檔
                lsFileName = AddBackslash(lsInvE_Dir) & "Unvoid" & "\" & psInvNo & ".TXT"
                ' The Unvoid record has these fields: InvNo, invoice date as yyyy/MM/dd, BNo,
                ' today's date, the current time, and a fixed reason text. A blank InvDate makes
                ' CVDate raise an error, which goes to ErrorHand and returns False.
                vMsg2 = ""
                vMsg2 = psInvNo
                vMsg2 = vMsg2 & "," & Format(CVDate(vInvDate), "yyyy/MM/dd")
                vMsg2 = vMsg2 & "," & vBNo
                vMsg2 = vMsg2 & "," & Format(Now, "yyyy/MM/dd")
                vMsg2 = vMsg2 & "," & Format(Now, "HH:mm:ss")
                vMsg2 = vMsg2 & ",操作錯誤"
                ' An existing Unvoid file is only logged. The record is still written again.
                If FileExists(lsFileName) Then
                    vMsg = "已做過回復發票作業!" & psInvNo
                    WriteAPLog(App.EXEName, "發票作廢", vMsg)
                End If
                WriteText(vMsg2, lsFileName)  '新增回復作業
                If Err.Number <> 0 Then
                    vMsg = "寫入電子發票上傳檔案有問題,無法回復作廢發票:" & psInvNo
                    WriteAPLog(App.EXEName, "發票作廢", vMsg)
                    frmMsg.ShowMsg(vMsg)
                    GoTo ExitSub
                End If
            End If
        End If

        ' The mark is cleared whether or not gvInvE is "Y". Unlike InvoiceVoid, the affected-row
        ' count is not checked.
        vSQL = "UPDATE INVOICE SET DelMark = '' "
        vSQL = vSQL & " , UpdDate = " & goFC.GetDateString
        vSQL = vSQL & " WHERE InvNo = " & QuotStr(psInvNo)
        goFC.Execute(vSQL, vRecAffected)
        WriteAPLog(App.EXEName, "發票作廢取消", "發票號碼:" & psInvNo)

        If pbUnVoidCheck Then
            ' CheckUnVoid acts on the check number read from the invoice. A False from it makes
            ' the result False after the invoice is already restored.
            If CheckUnVoid(vChkNo) = False Then
                GoTo ExitSub
            End If
        End If
        InvoiceUnVoid = True

ExitSub:
        On Error Resume Next
        Exit Function

ErrorHand:
        ErrorProc("InvoiceUnVoid")
        GoTo ExitSub
        Resume Next
    End Function

    ''' <summary>
    ''' psBNoDB is ByRef. The value "XX" is replaced with the restored BNo, and any other value that
    ''' differs only produces a warning. psComPort is saved as InvPrintPort. An empty psRecoverDir
    ''' opens a folder dialog.
    ''' </summary>
    Public Function RestoreInvE_Reg(ByRef psBNoDB As String, ByVal psComPort As String, _
                                    Optional ByVal psRecoverDir As String = "") As Boolean
        On Error GoTo ErrorHand

        RestoreInvE_Reg = False

        Dim vData() As String

        Dim lsCom, lsQRCode, lsAPIPassword As String
        Dim lsMinInvNo, lsMaxInvNo, lsNextInvNo, lsInvNoBE_Next As String
        Dim lsInvYear, lsApplyNumber, lsInvMonth, lsBNo, lsTemp As String
        Dim lsComPort As String
        Dim vMsg As String
        '1.取參數InvE_Dir
        '2.選擇備份資料夾
        '3.將資料夾複製到InvE_Dir下
        '4.Save Setting

        '5        統一編號       (InvData.txt
        '6        機器號碼       (InvData.txt
        '7        隨機亂數查核    (InvData.txt

        '自動寫入: 
        'MinInvNo 發票號碼起       (InvNoBE.txt
        'MaxInvNo 發票號碼迄       (InvNoBE.txt
        'NextInvNo  下一發票號碼進  (InvLast.txt

        Dim lsInvE_Dir, lsRecoverDir As String
        Dim StreamReader As System.IO.StreamReader = Nothing

        Dim lsInDrive As String

        lsInvE_Dir = ""
        lsRecoverDir = ""
        ' The D:\ drive is preferred, with C:\ as the fallback. This default is used, and saved
        ' immediately, only when InvE_Dir is not set.
        lsInDrive = "D:\" '找有D槽就存到D槽,沒有存到C槽
        If Not IO.Directory.Exists(lsInDrive) Then
            lsInDrive = "C:\"
        End If

        lsTemp = ""
        lsInvE_Dir = GetSetting("BK3", "IP", "InvE_Dir", "")
        If lsInvE_Dir = "" Then
            lsInvE_Dir = lsInDrive & "InvE"
            SaveSetting("BK3", "IP", "InvE_Dir", lsInvE_Dir)
        End If

        Dim lbInvE_Dir_Backup As Boolean = False    '是否是修理後回復
        ' Cancelling the dialog returns False with nothing changed.
        If psRecoverDir = "" Then
            Dim lObj As System.Windows.Forms.FolderBrowserDialog
            lObj = New FolderBrowserDialog
            lObj.ShowNewFolderButton = False
            If DirExists(lsInvE_Dir) Then
                lObj.SelectedPath = lsInvE_Dir
            End If
            If lObj.ShowDialog() <> System.Windows.Forms.DialogResult.OK Then
                GoTo ExitSub
            End If
            lsRecoverDir = lObj.SelectedPath
        Else
            If Not DirExists(psRecoverDir) Then    '找不到資料夾
                vMsg = _T("沒找到電子發票備份資料夾:") & psRecoverDir
                frmMsg.ShowMsg(vMsg)
                GoTo ExitSub
            End If
            lsRecoverDir = psRecoverDir
        End If

        ' This is a plain string comparison. Paths that differ only by case or a trailing
        ' backslash take the copy branch.
        If lsRecoverDir <> lsInvE_Dir Then
            lbInvE_Dir_Backup = False

            If Not IO.Directory.Exists(lsInvE_Dir) Then
                If Not MakeDirPath(lsInvE_Dir) Then
                    vMsg = _T("無法建立資料夾:") & lsInvE_Dir
                    frmMsg.ShowMsg(vMsg)
                    GoTo ExitSub
                End If
            Else
                ' RenameDirectory takes only a new name, so the old directory stays in the same
                ' parent as InvE_yyyyMMddHHmm. A second restore within the same minute hits an
                ' existing name, raises an error, and goes to ErrorHand.
                My.Computer.FileSystem.RenameDirectory(lsInvE_Dir, "InvE_" & Format(Date.Now, "yyyyMMddHHmm"))
                If Not MakeDirPath(lsInvE_Dir) Then
                    vMsg = _T("無法建立資料夾:") & lsInvE_Dir
                    frmMsg.ShowMsg(vMsg)
                    GoTo ExitSub
                End If
            End If

            ' The condition is always true, so all four subfolders (ADD, VOID, UNVOID, ERR) are
            ' always created and then filled from the backup with overwrite.
            If True Then
                If Not MakeDirPath(lsInvE_Dir & "\ADD") Then
                    vMsg = _T("無法建立資料夾:") & lsInvE_Dir & "\ADD"
                    frmMsg.ShowMsg(vMsg)
                    GoTo ExitSub
                End If
                If DirExists(lsRecoverDir & "\ADD") Then
                    My.Computer.FileSystem.CopyDirectory(lsRecoverDir & "\ADD", lsInvE_Dir & "\ADD", True)
                End If

                Dim lsPath1 As String
                lsPath1 = lsInvE_Dir & "\VOID"
                If Not MakeDirPath(lsPath1) Then
                    vMsg = _T("無法建立資料夾:") & lsPath1
                    frmMsg.ShowMsg(vMsg)
                    GoTo ExitSub
                End If
                If DirExists(lsRecoverDir & "\VOID") Then
                    My.Computer.FileSystem.CopyDirectory(lsRecoverDir & "\VOID", lsInvE_Dir & "\VOID", True)
                End If

                lsPath1 = lsInvE_Dir & "\UNVOID"
                If Not MakeDirPath(lsPath1) Then
                    vMsg = _T("無法建立資料夾:") & lsPath1
                    frmMsg.ShowMsg(vMsg)
                    GoTo ExitSub
                End If
                If DirExists(lsRecoverDir & "\UNVOID") Then
                    My.Computer.FileSystem.CopyDirectory(lsRecoverDir & "\UNVOID", lsInvE_Dir & "\UNVOID", True)
                End If

                lsPath1 = lsInvE_Dir & "\ERR"
                If Not MakeDirPath(lsPath1) Then
                    vMsg = _T("無法建立資料夾:") & lsPath1
                    frmMsg.ShowMsg(vMsg)
                    GoTo ExitSub
                End If
                If DirExists(lsRecoverDir & "\ERR") Then
                    My.Computer.FileSystem.CopyDirectory(lsRecoverDir & "\ERR", lsInvE_Dir & "\ERR", True)
                End If
            End If
        Else
            ' When the backup folder is InvE_Dir itself, nothing is copied and the files are only
            ' read in place.
            lbInvE_Dir_Backup = True
        End If

        Dim lsPathData, lsPathLast, lsPathNoBE, lsPathNoBENext, lsPathNextTerm As String
        lsPathData = lsRecoverDir & "\InvData.txt"
        ' InvData, InvLast and InvNoBE are required. A missing one ends with False, but any
        ' folders and files copied before that point stay in place.
        If Not FileExists(lsPathData) Then
            vMsg = _T("無法還原設定:InvData.txt找不到")
            frmMsg.ShowMsg(vMsg)
            GoTo ContinueToNext1
        End If
        If Not lbInvE_Dir_Backup Then
            IO.File.Copy(lsPathData, lsInvE_Dir & "\InvData.txt")
        End If
        ' Later reads use the copies in InvE_Dir. In the in-place case these are the same files.
        lsPathData = lsInvE_Dir & "\InvData.txt"

        lsPathLast = lsRecoverDir & "\InvLast.txt"
        If Not FileExists(lsPathLast) Then
            vMsg = _T("無法還原設定:InvLast.txt找不到")
            frmMsg.ShowMsg(vMsg)
            GoTo ContinueToNext1
        End If
        If Not lbInvE_Dir_Backup Then
            IO.File.Copy(lsPathLast, lsInvE_Dir & "\InvLast.txt")
        End If
        lsPathLast = lsInvE_Dir & "\InvLast.txt"

        lsPathNoBE = lsRecoverDir & "\InvNoBE.txt"
        If Not FileExists(lsPathNoBE) Then
            vMsg = _T("無法還原設定:InvNoBE.txt找不到")
            frmMsg.ShowMsg(vMsg)
            GoTo ContinueToNext1
        End If
        If Not lbInvE_Dir_Backup Then
            IO.File.Copy(lsPathNoBE, lsInvE_Dir & "\InvNoBE.txt")
        End If
        lsPathNoBE = lsInvE_Dir & "\InvNoBE.txt"

        lsPathNoBENext = lsRecoverDir & "\InvNoBENext.txt"
        ' InvNoBENext and InvNextTerm are optional. If InvNoBENext is missing, its path keeps
        ' pointing at the backup folder, where the later FileExists test fails again.
        If FileExists(lsPathNoBENext) Then
            If Not lbInvE_Dir_Backup Then
                IO.File.Copy(lsPathNoBENext, lsInvE_Dir & "\InvNoBENext.txt")
            End If
            lsPathNoBENext = lsInvE_Dir & "\InvNoBENext.txt"
        End If

        lsPathNextTerm = lsRecoverDir & "\InvNextTerm.txt"
        If FileExists(lsPathNextTerm) Then
            If Not lbInvE_Dir_Backup Then
                IO.File.Copy(lsPathNextTerm, lsInvE_Dir & "\InvNextTerm.txt")
            End If
        End If

        ' Only the first line is read. InvData's fields are BNo, POSID, QRCode, InvNoBE_Next,
        ' year, ApplyNumber, month, and an optional eighth field, APIPassword.
        StreamReader = New System.IO.StreamReader(lsPathData, System.Text.Encoding.Default)
        If StreamReader.EndOfStream Then
            vMsg = _T("無法還原設定:InvData.txt檔案無資料")
            frmMsg.ShowMsg(vMsg)
            GoTo ExitSub
        Else
            lsTemp = StreamReader.ReadLine
            StreamReader.Close()
            vData = Split(lsTemp, ",")
            '程式結構異動時也要改  
            If vData.Length < 7 Then
                vMsg = _T("檔案格式錯誤:" & "InvData.txt")
                frmMsg.ShowMsg(vMsg)
                GoTo ExitSub
            End If
            lsBNo = vData(0)
            lsCom = vData(1)
            lsQRCode = vData(2)
            lsInvNoBE_Next = vData(3)
            lsInvYear = vData(4)
            lsApplyNumber = vData(5)
            lsInvMonth = vData(6)
            If vData.Length > 7 Then
                lsAPIPassword = vData(7)
            Else
                lsAPIPassword = ""
            End If

            StreamReader = New System.IO.StreamReader(lsPathLast, System.Text.Encoding.Default)
            If StreamReader.EndOfStream Then
                vMsg = _T("無法還原設定,檔案無資料:" & lsPathLast)
                frmMsg.ShowMsg(vMsg)
                GoTo ExitSub
            Else
                lsTemp = StreamReader.ReadLine
                StreamReader.Close()
                vData = Split(lsTemp, ",")
                If vData.Length < 1 Then
                    vMsg = _T("檔案格式錯誤:" & lsPathLast)
                    frmMsg.ShowMsg(vMsg)
                    GoTo ExitSub
                End If
                ' The first field of InvLast is the next invoice number to issue.
                lsNextInvNo = vData(0)

                StreamReader = New System.IO.StreamReader(lsPathNoBE, System.Text.Encoding.Default)
                If StreamReader.EndOfStream Then
                    vMsg = _T("無法還原設定,檔案無資料:" & lsPathNoBE)
                    frmMsg.ShowMsg(vMsg)
                    GoTo ExitSub
                Else
                    lsTemp = StreamReader.ReadLine
                    StreamReader.Close()
                    vData = Split(lsTemp, ",")
                    ' InvNoBE supplies the min, max, ApplyNumber, year and month. These replace
                    ' the values read from InvData.
                    If vData.Length < 5 Then
                        vMsg = _T("檔案格式錯誤:" & lsPathNoBE)
                        frmMsg.ShowMsg(vMsg)
                        GoTo ExitSub
                    End If
                    lsMinInvNo = vData(0)
                    lsMaxInvNo = vData(1)
                    lsApplyNumber = vData(2)
                    lsInvYear = vData(3)
                    lsInvMonth = vData(4)

                    ' The two-letter track must match. For example, a min of "AB00000050" and a
                    ' next of "AB00000123" pass, while a next of "CD00000123" stops the restore.
                    If LeftFS(lsMinInvNo, 2) <> LeftFS(lsNextInvNo, 2) Then
                        vMsg = "本批號碼字軌與下一張號碼字軌不符, 無法作業"
                        frmMsg.ShowMsg(vMsg)
                        GoTo ExitSub
                    End If

                    Dim lsCheckDateOP As String
                    Dim lsTermNow As String
                    ' An unset operating date defaults to today in gCalendar format, and
                    ' getInvYearTerm turns it into the current term for comparison.
                    If gOPDate = "" Then
                        gOPDate = Format(Date.Today, bmBase.gCalendar)
                    End If
                    If getInvYearTerm(gOPDate, lsCheckDateOP, lsTermNow) = False Then
                        GoTo ExitSub
                    End If
                    ' The month field from InvNoBE must equal the current term, or the restore
                    ' stops before any setting is saved.
                    If lsInvMonth <> lsTermNow Then
                        vMsg = _T("復原資料期別為:") & lsInvMonth
                        vMsg = vMsg & vbCrLf & _T("系統營業日為:") & gOPDate
                        vMsg = vMsg & vbCrLf & _T("對應不符,請檢查營業日設定")
                        frmMsg.ShowMsg(vMsg)
                        GoTo ExitSub
                    End If

                    ' InvNoBE_Next always comes from InvNoBENext's first line, or is empty when
                    ' that file is missing. InvData's fourth field is never saved.
                    If FileExists(lsPathNoBENext) Then
                        StreamReader = New System.IO.StreamReader(lsPathNoBENext, System.Text.Encoding.Default)
                        If StreamReader.EndOfStream Then
                            vMsg = _T("無法還原設定,檔案無資料:" & lsPathNoBENext)
                            frmMsg.ShowMsg(vMsg)
                            GoTo ExitSub
                        Else
                            lsTemp = StreamReader.ReadLine
                            StreamReader.Close()
                            lsInvNoBE_Next = lsTemp
                        End If
                    Else
                        lsInvNoBE_Next = ""
                    End If

                    lsComPort = psComPort

                    'Save Setting
                    SaveSetting("AP7", "SYS", "POSID", lsCom)
                    ' All settings are written only after every check has passed. POSID goes to
                    ' both the AP7 and BK3 sections, and the InvE flag is set to "Y".
                    SaveSetting("BK3", "SYS", "POSID", lsCom)
                    SaveSetting("BK3", "IP", "QRCode", lsQRCode)
                    SaveSetting("BK3", "IP", "MinInvNo", lsMinInvNo)
                    SaveSetting("BK3", "IP", "MaxInvNo", lsMaxInvNo)
                    SaveSetting("BK3", "IP", "NextInvNo", lsNextInvNo)
                    SaveSetting("BK3", "IP", "InvYear", lsInvYear)
                    SaveSetting("BK3", "IP", "InvMonth", lsInvMonth)
                    SaveSetting("BK3", "IP", "BNO", lsBNo)
                    SaveSetting("BK3", "IP", "APIPassword", lsAPIPassword)
                    SaveSetting("BK3", "IP", "ApplyNumber", lsApplyNumber)
                    SaveSetting("BK3", "IP", "InvNoBE_Next", lsInvNoBE_Next)
                    SaveSetting("BK3", "IP", "InvPrintPort", lsComPort)
                    SaveSetting("BK3", "SYS", "InvE", "Y")

                    ' A BNo mismatch is only shown. The function still returns True.
                    If psBNoDB = "XX" Then  '沒有參數檔
                        psBNoDB = lsBNo
                    Else
                        If lsBNo <> psBNoDB Then
                            vMsg = "要還原的資料統編為:" & lsBNo
                            vMsg = vMsg & vbCrLf & "與參數檔設定不符合:" & psBNoDB
                            vMsg = vMsg & vbCrLf & ", 請檢查."
                            frmMsg.ShowMsg(vMsg)
                        End If
                    End If

                    RestoreInvE_Reg = True
                End If
            End If
        End If

ContinueToNext1:
ExitSub:
        On Error Resume Next
        ' StreamReader may be Nothing here or already closed. Under Resume Next, any error from
        ' this Close is ignored.
        StreamReader.Close()
        Exit Function

ErrorHand:
        ErrorProc("RestoreInvE_Reg")
        GoTo ExitSub
        Resume Next
    End Function

    ''' <summary>
    ''' Writes the InvE rows for one operating date, ordered by RNo, to a CSV file named
    ''' InvD&lt;yyyyMMdd&gt;_&lt;StoreID&gt;.txt. It then deletes the file with the same name
    ''' pattern from 120 days earlier.
    ''' </summary>
    Public Function DailyInvEBakup(ByVal pvOPDate As String, ByVal pvBakPath As String) As Boolean
        On Error GoTo ErrorHand
        DailyInvEBakup = False
        Dim rsT As FitsRS
        Dim lsDataFile, lsPath As String, loDate As Date
        ' The date is normalized to gCalendar format so that both QuotDate and the file-name
        ' formatting get a consistent value.
        pvOPDate = FormatFS(pvOPDate, gCalendar)

        vSQL = "SELECT "
        vSQL = vSQL & " OPDate, InvNo, ListNo,"
        vSQL = vSQL & "   LineType, LineText, Remark,"
        vSQL = vSQL & "   POSID , StoreID, FileDate"
        vSQL = vSQL & " From InvE"
        vSQL = vSQL & " WHERE OPDate = " & goFC.QuotDate(pvOPDate)
        vSQL = vSQL & "   ORDER BY RNo"
        rsT = goFC.Execute(vSQL)

        lsPath = pvBakPath
        ' If the given path is missing, the code falls back to App.Path\..\DAT, then to App.Path.
        If Not DirExists(lsPath) Then
            lsPath = App.Path & "\..\DAT"
            If Not DirExists(lsPath) Then
                lsPath = App.Path
            End If
        End If
        lsDataFile = lsPath & "\InvD" & FormatFS(pvOPDate, "yyyyMMdd") & "_" & gStoreID & ".txt"
        ' No rows means no file is written, but the log line still names the file.
        If Not rsT.EOF Then
            rsT.WriteToCSV(lsDataFile)
        End If
        WriteLog("InvE備份:" & lsDataFile)

        '刪除過期備份檔
        loDate = DateAdd(DateInterval.Day, -120, CVDate(pvOPDate))
        lsDataFile = lsPath & "\InvD" & Format(loDate, "yyyyMMdd") & "_" & gStoreID & ".txt"
        On Error Resume Next
        ' Kill runs under Resume Next, so a missing old file does not stop the function from
        ' returning True.
        Kill(lsDataFile)
        DailyInvEBakup = True

ExitSub:
        On Error Resume Next
        Exit Function

ErrorHand:
        ErrorSave("bmBK3_DailyInvEBakup")
        GoTo ExitSub
        Resume Next
    End Function

End Module
