Imports AP306

''' <summary>What one modal window showed before the harness closed it.</summary>
Public Class Seen
    ''' <summary>
    ''' Type name of the window, such as frmPrint or frmMsg, which the tests compare against.
    ''' </summary>
    Public Form As String
    Public Text As String = ""
    ''' <summary>
    ''' PageCount of the print preview; it stays 0 for message and other windows.
    ''' </summary>
    Public Pages As Integer
    ''' <summary>
    ''' One string array per grid row, header rows included, in grid order; it is empty for windows
    ''' without a grid.
    ''' </summary>
    Public Rows As New List(Of String())
    ''' <summary>
    ''' Returns the first row whose first cell starts with the prefix, so "01(" matches "01(日)".
    ''' Enumerable.First throws when no row matches, which fails the test.
    ''' </summary>
    Public Function Row(first As String) As String()
        Return Rows.First(Function(r) r(0).StartsWith(first))
    End Function
End Class

''' <summary>
''' Starts AP306 once, as the program does (MyApplication_Startup on a database made from
''' DAT/schema.sql), on one UI thread, and clicks through its windows: the modal windows that a job
''' opens are read and closed by a timer, or answered by the test.
''' </summary>
Public Module Harness
    ''' <summary>
    ''' The program's main window, created and shown on the UI thread; tests reach its buttons and
    ''' date boxes through it.
    ''' </summary>
    Public Main As fmAP306
    Public WorkDir As String
    ''' <summary>
    ''' Control made on the UI thread, so its Invoke and BeginInvoke run work there. It is Nothing
    ''' until Start has run, which is how a second Start call knows to do nothing.
    ''' </summary>
    Private mUI As Control
    ''' <summary>
    ''' Start is reached through OnUI from any test thread, so the lock makes the setup happen once.
    ''' </summary>
    Private ReadOnly mLock As New Object

    Public Sub Start()
        SyncLock mLock
            If mUI IsNot Nothing Then Exit Sub
            Dim lsBin = AppDomain.CurrentDomain.BaseDirectory
            Dim lsDat = IO.Path.Combine(lsBin, "..", "DAT")
            WorkDir = IO.Path.Combine(lsBin, "work")
            IO.Directory.CreateDirectory(lsDat)
            ' The work folder is emptied on every start, so files from an earlier run, such as
            ' HTML outputs or import files, cannot satisfy an assert.
            If IO.Directory.Exists(WorkDir) Then IO.Directory.Delete(WorkDir, True)
            IO.Directory.CreateDirectory(WorkDir)
            ' The settings file in DAT points the connection at test.db and sets the #,##0 amount
            ' format that the expected report strings such as 1,000 follow.
            IO.File.WriteAllText(IO.Path.Combine(lsDat, "AP7.ini"),
                "[DB]" & vbLf & "CntStr=Provider=SQLite;Data Source=test.db" & vbLf & "[SYS]" & vbLf & "AmtFmt=#,##0" & vbLf &
                "Calendar=yyyy/MM/dd" & vbLf & "DateSep=/" & vbLf & "CustName=TestStore" & vbLf & "APID=BK" & vbLf)
            Dim lsDB = IO.Path.Combine(lsDat, "test.db")
            ' An empty file gives a fresh database each run, and schema.sql next to the binaries
            ' creates the tables before the program connects.
            IO.File.WriteAllBytes(lsDB, {})
            Dim lCnt As New ADODB.Connection
            lCnt.Open("Data Source=" & lsDB)
            lCnt.Execute(IO.File.ReadAllText(IO.Path.Combine(lsBin, "schema.sql")))
            ' Grants the ADMIN group the AP306 program under APID BK, the same group and APID
            ' saved as settings below for user T01.
            lCnt.Execute("INSERT INTO ID_RIGHT (GrpID, APID, ProgID, RFlag) VALUES ('ADMIN', 'BK', 'AP306', 'Y')")
            lCnt.Execute("INSERT INTO xxPARAM (ParamID, ParamValue) VALUES ('OPDate', '2026/11/30')")
            ' Three departments; the time-slot report shows them as 熱炒(K1), 飲料(K2) and 點心(K3).
            lCnt.Execute("INSERT INTO xxCODE (CodeType, Code, Dscp, Remark) VALUES ('KPTYPE', 'K1', '熱炒', 'A'), ('KPTYPE', 'K2', '飲料', 'B'), ('KPTYPE', 'K3', '點心', 'A')")
            lCnt.Close()
            ' SaveSetting stores per-user application settings; WorkDir is the folder the HTML
            ' tests read generated files from.
            SaveSetting("SYS", "AP7", "WorkDir", WorkDir)
            SaveSetting("SYS", "ID", "GrpID", "ADMIN")
            SaveSetting("SYS", "ID", "UserID", "T01")
            SaveSetting("SYS", "ID", "APID", "BK")

            ' Lets Start return only after the main window is shown on the new thread, so Main is
            ' set before any OnUI call uses it.
            Dim lReady As New Threading.ManualResetEvent(False)
            Dim lThread As New Threading.Thread(
                Sub()
                    ' Created first, and CreateControl forces its handle on this thread, which
                    ' Invoke needs.
                    mUI = New Control()
                    mUI.CreateControl()
                    Dim lApp As New AP306.My.MyApplication()
                    ' MyApplication_Startup is non-public, so it is called through reflection with
                    ' null sender and arguments. This runs the program's own start-up, which the
                    ' tests rely on for goFC and the globals.
                    GetType(AP306.My.MyApplication).GetMethod("MyApplication_Startup", Reflection.BindingFlags.NonPublic Or Reflection.BindingFlags.Instance).Invoke(lApp, {Nothing, Nothing})
                    Main = New fmAP306()
                    Main.Show()
                    lReady.Set()
                    ' Application.Run without a form keeps a message loop alive for the rest of
                    ' the process; it carries out the Invoke calls and timer ticks.
                    Application.Run()
                End Sub)
            ' Windows Forms needs a single-threaded apartment, and IsBackground lets the test
            ' process exit while this loop still runs.
            lThread.SetApartmentState(Threading.ApartmentState.STA)
            lThread.IsBackground = True
            lThread.Start()
            lReady.WaitOne()
        End SyncLock
    End Sub

    ''' <summary>Runs f on the UI thread.</summary>
    Public Function OnUI(Of T)(f As Func(Of T)) As T
        ' Starts the program on first use, so any test may call OnUI first; Invoke blocks the
        ' caller until f has returned on the UI thread.
        Start()
        Return CType(mUI.Invoke(f), T)
    End Function

    ''' <summary>Runs SQL on the program's database (goFC).</summary>
    Public Sub Exec(ParamArray psSQL() As String)
        OnUI(Function()
                 For Each s In psSQL
                     ' Statements run one by one on the program's own connection, so the program
                     ' sees the rows at once.
                     FitsDB.goFC.Execute(s)
                 Next
                 Return 0
             End Function)
    End Sub

    ''' <summary>
    ''' Sets the date range, runs the action on the main window and returns what each modal window
    ''' showed; answer may handle a window itself (True when it did).
    ''' </summary>
    Public Function Run(psDateB As String, psDateE As String, action As Action(Of fmAP306), Optional answer As Func(Of Form, Boolean) = Nothing) As List(Of Seen)
        ' Everything runs inside one Invoke, so action executes on the UI thread and returns only
        ' after each modal window it opened has closed.
        Return OnUI(Function()
                        Dim lSeen As New List(Of Seen)
                        Main.txtDateB.Text = psDateB
                        Main.txtDateE.Text = psDateE
                        ' A Windows Forms Timer ticks on the UI thread, also inside the nested
                        ' message loop of a modal ShowDialog, which is how windows are found while
                        ' action is blocked.
                        Dim lTimer As New Timer With {.Interval = 100}
                        ' Windows already read whose close is still pending; without this set, the
                        ' next tick would read the same window again.
                        Dim lBusy As New HashSet(Of Form)
                        AddHandler lTimer.Tick,
                            Sub()
                                For Each lForm As Form In Application.OpenForms.Cast(Of Form).ToList()
                                    Dim f = lForm
                                    ' Only visible modal windows are handled; the main window,
                                    ' shown non-modally, is passed over.
                                    If Not f.Visible OrElse Not f.Modal OrElse lBusy.Contains(f) Then Continue For
                                    lBusy.Add(f)
                                    lSeen.Add(Read(f))
                                    ' answered outside the tick: a modal window opened from a tick stops Mono
                                    mUI.BeginInvoke(Sub()
                                                        ' When answer is absent or returns False, the
                                                        ' harness closes the window itself.
                                                        If answer Is Nothing OrElse Not answer(f) Then Close(f)
                                                        lBusy.Remove(f)
                                                    End Sub)
                                    ' One window per tick, so windows opened one after another are
                                    ' read in the order they appear.
                                    Exit For
                                Next
                            End Sub
                        lTimer.Start()
                        Try
                            action(Main)
                        Finally
                            ' Stops the timer even when action throws, so it cannot close windows
                            ' during a later Run.
                            lTimer.Dispose()
                        End Try
                        ' In the order the windows were read; the last is the report window that
                        ' follows any pickers or questions.
                        Return lSeen
                    End Function)
    End Function

    ''' <summary>Clicks a button as the user does (its Click handlers run).</summary>
    Public Sub Click(b As Control)
        ' OnClick is protected, hence the reflection. It raises Click, so the button's handlers
        ' run as for a user click.
        GetType(Control).GetMethod("OnClick", Reflection.BindingFlags.NonPublic Or Reflection.BindingFlags.Instance).Invoke(b, {EventArgs.Empty})
    End Sub

    Private Function Read(f As Form) As Seen
        Dim lSeen As New Seen With {.Form = f.GetType().Name, .Text = f.Text}
        Dim grid As C1.Win.C1FlexGrid.Classic.C1FlexGridClassic = Nothing
        ' Print and blank preview windows expose both a grid and a preview: the rows come from the
        ' grid and the page count from the preview.
        If TypeOf f Is frmPrint Then
            grid = CType(f, frmPrint).fgList
            lSeen.Pages = CType(f, frmPrint).vsp.PageCount
        ElseIf TypeOf f Is frmVSPBlank Then
            grid = CType(f, frmVSPBlank).fgList
            lSeen.Pages = CType(f, frmVSPBlank).vsp.PageCount
        ElseIf TypeOf f Is frmMsg Then
            ' For a message window, the label text replaces the window title.
            lSeen.Text = CType(f, frmMsg).lblMsg.Text
        Else
            ' For any other window, the title is followed by each child control's text, each after
            ' a '|'.
            For Each c As Control In f.Controls
                lSeen.Text &= "|" & c.Text
            Next
        End If
        If grid IsNot Nothing Then
            For r = 0 To grid.Rows - 1
                ' Each cell is read with CStr, and fixed header rows are included.
                lSeen.Rows.Add(Enumerable.Range(0, grid.Cols).Select(Function(c) CStr(grid(r, c))).ToArray())
            Next
        End If
        Return lSeen
    End Function

    Private Sub Close(f As Form)
        If TypeOf f Is frmPrint Then
            ' Preview windows close through their exit buttons so their own closing code runs.
            ' Other modal windows end ShowDialog when DialogResult is set.
            Click(CType(f, frmPrint).cmdExit)
        ElseIf TypeOf f Is frmVSPBlank Then
            Click(CType(f, frmVSPBlank).cmdExit)
        Else
            f.DialogResult = DialogResult.Cancel
        End If
    End Sub
End Module
