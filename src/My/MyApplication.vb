' On startup, picks a work directory from saved settings, loads the ini settings and logs them,
' then checks run rights. Only after the rights check passes does it set up the database
' connection and finish initialising.
Namespace My

    Partial Friend Class MyApplication

        Private Sub MyApplication_Startup(sender As Object, e As Microsoft.VisualBasic.ApplicationServices.StartupEventArgs) Handles Me.Startup
            gWorkDir = GetSetting("SYS", "AP7", "WorkDir", "")
            ' An empty saved value falls back to the fixed default folder, which is created below
            ' if it does not exist.
            If gWorkDir = "" Then
                gWorkDir = "C:\APClient"
            End If
            If Not DirExists(gWorkDir) Then
                System.IO.Directory.CreateDirectory(gWorkDir)
            End If
            Dim sIniName As String = "AP7.ini"
            Dim sENM As String
            Try
                ' A missing ini file only shows a warning, and InitGlobal still runs; any
                ' exception raised there gets the same message, and startup carries on.
                If Not FileExists(App.Path & "\..\DAT\" & sIniName) Then MsgBox("ini Error:" & sIniName)
                InitGlobal(sIniName, "")
            Catch ex As Exception
                MsgBox("ini Error:" & sIniName)
            End Try
            WriteLog("................")
            WriteLog("EXE=" & App.EXEName)
            WriteLog("INI=" & sIniName)
            WriteLog("LLID=" & LLID)
            WriteLog("AmtFmt=" & gAmtFmt)
            WriteLog("Calendar=" & gCalendar)
            WriteLog("DateSep=" & gDateSep)

            If Not InitMsgDB() Then WriteLog("InitMsgDB Fail.")
            ' A failed rights check shows and logs the labelled sENM text, then End stops the
            ' application at once.
            If Not SetRight(App.EXEName, sENM, Nothing) Then
                sENM = _T("程式執行權限檢查錯誤", "") & ":" & sENM
                MsgBox(sENM)
                WriteLog(sENM)
                End
            End If
            InitGCNT("")
            FitsDB.goFC = New FitsConnection(gCnt, gCntStr)
            initBK3()
            WriteLog("Init OK. APID:" & gAPID)
        End Sub

    End Class
End Namespace
