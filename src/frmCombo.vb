' Shows a modal pick list of code and description rows and hands back the row the user clicks.
' Rows come from a record set or SQL text loaded through FGLoad, or from earlier AddItem calls,
' and each Pick or Select function then sets optional headers and blocks in ShowDialog. A click on
' a data row stores its two cells in shared fields, flags the pick and closes the form. The
' waiting function then copies the cells to its ByRef arguments and returns True. Escape or the
' exit button close without a pick, so the function returns False and leaves the arguments
' unchanged.
Option Explicit On
Option Strict Off

Public Class frmCombo
    ''' <summary>
    ''' Set only by a grid click. Each pick function clears it before showing the dialog, so a pick
    ''' from an earlier call on the same instance is not counted again.
    ''' </summary>
    Dim mbPicked As Boolean = False
    ''' <summary>
    ''' Cells of the clicked row from column 0 and column 1, read by the pick functions after
    ''' ShowDialog returns.
    ''' </summary>
    Dim msF1 As String = ""
    Dim msF2 As String = ""

    ''' <summary>
    ''' Replaces the grid rows with the record set before showing. Header text is written after the
    ''' load, and AutoSize(0) then refits the code column to the new header.
    ''' </summary>
    Public Function PickRST(ByVal pRST As IRecordSetBase, ByRef psPickF1 As String, Optional ByRef psPickF2 As String = "", Optional ByVal psHead1 As String = "", Optional ByVal psHead2 As String = "") As Boolean
        On Error GoTo ErrorHandler

        PickRST = False
        mbPicked = False
        FGLoad(fgCode, pRST)
        If psHead1 <> "" Then
            fgCode(0, 0) = psHead1
            fgCode.AutoSize(0)
        End If
        If psHead2 <> "" Then fgCode(0, 1) = psHead2

        Me.ShowDialog()
        If mbPicked Then
            psPickF1 = msF1
            psPickF2 = msF2
            PickRST = True
        End If
        Exit Function

ErrorHandler:
        ErrorProc("fmComBo_PickRST")
        Exit Function
        Resume Next

    End Function

    ''' <summary>
    ''' Shows the rows already added with AddItem as a single-column list and returns only the code
    ''' cell. A default header is used when none is given.
    ''' </summary>
    Public Function PickF1(ByRef psPickItem As String, Optional ByVal psHead1 As String = "") As Boolean
        On Error GoTo ErrorHandler

        PickF1 = False
        mbPicked = False


        If psHead1 <> "" Then
            fgCode(0, 0) = psHead1
        Else
            fgCode(0, 0) = _T("請選取項目")
        End If


        ' The description column stays hidden while the dialog is shown. It is shown again whether
        ' or not an item was picked, for later pick calls on this form.
        fgCode.ColHidden(1) = True

        Me.ShowDialog()
        fgCode.ColHidden(1) = False
        If Not mbPicked Then Exit Function

        psPickItem = msF1
        PickF1 = True

ExitPoint:
        On Error Resume Next


        Exit Function
ErrorHandler:
        ErrorProc("PickF1")
        GoTo ExitPoint
        Resume Next
    End Function

    ''' <summary>
    ''' PickList and SelectItem show whatever rows are already in the grid, while PickItem and
    ''' PickSQL first reload it from SQL text.
    ''' </summary>
    Public Function PickList(ByRef psPickF1 As String, Optional ByRef psPickF2 As String = "", Optional ByVal psHead1 As String = "", Optional ByVal psHead2 As String = "") As Boolean
        On Error GoTo ErrorHandler

        PickList = False
        mbPicked = False

        If psHead1 <> "" Then
            fgCode(0, 0) = psHead1
        End If
        If psHead2 <> "" Then
            fgCode(0, 1) = psHead2
        End If
        ShowDialog()
        If Not mbPicked Then
            Exit Function
        End If
        psPickF1 = msF1
        psPickF2 = msF2
        PickList = True

ExitPoint:
        On Error Resume Next
        Exit Function
ErrorHandler:
        ErrorProc("PickList")
        GoTo ExitPoint
        Resume Next
    End Function

    ''' <summary>
    ''' The tab splits the text across the two columns of the new row, and without a description
    ''' only the code cell is filled. AutoSize(0) refits the code column after each add, so adding
    ''' "A" then "ABCDEF" leaves it wide enough for "ABCDEF".
    ''' </summary>
    Public Sub AddItem(ByVal psItem As String, Optional ByVal psDscp As String = "")
        On Error GoTo ErrorHandler
        Dim lsBuf As String = psItem

        If psDscp <> "" Then lsBuf = psItem & vbTab & psDscp
        fgCode.AddItem(lsBuf)
        fgCode.AutoSize(0)

ExitPoint:
        On Error Resume Next
        Exit Sub
ErrorHandler:
        ErrorProc("AddItem")
        GoTo ExitPoint
        Resume Next

    End Sub

    Public Function SelectItem(ByRef psPickF1 As String, Optional ByRef psPickF2 As String = "", Optional ByVal psHead1 As String = "", Optional ByVal psHead2 As String = "") As Boolean
        On Error GoTo ErrorHandler

        SelectItem = False
        mbPicked = False

        If psHead1 <> "" Then
            fgCode(0, 0) = psHead1
        End If
        If psHead2 <> "" Then
            fgCode(0, 1) = psHead2
        End If

        ShowDialog()
        If Not mbPicked Then Exit Function

        psPickF1 = msF1
        psPickF2 = msF2
        SelectItem = True

ExitPoint:
        On Error Resume Next
        Exit Function
ErrorHandler:
        ErrorProc("SelectItem")
        GoTo ExitPoint
        Resume Next
    End Function

    ''' <summary>
    ''' Reloads the grid from the SQL text, sets the headers, shows the dialog and copies back the
    ''' picked cells, the same steps PickSQL takes.
    ''' </summary>
    Public Function PickItem(ByVal psSQL As String, ByRef psPickF1 As String, Optional ByRef psPickF2 As String = "", Optional ByVal psHead1 As String = "", Optional ByVal psHead2 As String = "") As Boolean
        On Error GoTo ErrorHandler
        PickItem = False
        mbPicked = False
        FGLoad(fgCode, psSQL)
        If psHead1 <> "" Then
            fgCode(0, 0) = psHead1
        End If
        If psHead2 <> "" Then
            fgCode(0, 1) = psHead2
        End If
        ShowDialog()
        If Not mbPicked Then Exit Function
        psPickF1 = msF1
        psPickF2 = msF2
        PickItem = True

ExitPoint:
        On Error Resume Next
        Exit Function
ErrorHandler:
        ErrorProc("fmCombo_PickItem")
        GoTo ExitPoint
        Resume Next
    End Function

    Public Function PickSQL(ByVal psSQL As String, ByRef psPickF1 As String, Optional ByRef psPickF2 As String = "", Optional ByVal psHead1 As String = "", Optional ByVal psHead2 As String = "") As Boolean
        On Error GoTo ErrorHandler
        PickSQL = False
        mbPicked = False
        FGLoad(fgCode, psSQL)
        If psHead1 <> "" Then fgCode(0, 0) = psHead1
        If psHead2 <> "" Then fgCode(0, 1) = psHead2

        ShowDialog()
        If Not mbPicked Then Exit Function
        psPickF1 = msF1
        psPickF2 = msF2
        PickSQL = True

ExitPoint:
        On Error Resume Next
        Exit Function
ErrorHandler:
        ErrorProc("fmCombo_PickSQL")
        GoTo ExitPoint
        Resume Next
    End Function

    Private Sub fmPickF1_KeyDown(ByVal sender As Object, ByVal e As System.Windows.Forms.KeyEventArgs) Handles Me.KeyDown
        On Error Resume Next

        Select Case e.KeyCode
            Case Keys.Escape
                ' Closing a modal form only hides it, so the instance keeps its rows for later
                ' calls. KeyPreview lets Escape reach the form even when the grid has focus.
                Me.Close()
        End Select
    End Sub

    Private Sub fmPickF1_Load(ByVal sender As Object, ByVal e As System.EventArgs) Handles MyBase.Load
        On Error GoTo ErrorHandler
        RBottomForm(Me)

        Exit Sub
ErrorHandler:
        ErrorProc("frmComBo_Load")
        Exit Sub
        Resume Next

    End Sub

    Private Sub cmdNext_Click(ByVal sender As System.Object, ByVal e As System.EventArgs) Handles cmdNext.Click
        On Error Resume Next
        Dim siTop As Integer
        Dim siVisibleRows As Integer

        siTop = fgCode.TopRow
        ' Rows per page is the grid height divided by the header row's height, rounded. For
        ' example, 300 / 20 gives 15.
        siVisibleRows = Math.Round(fgCode.Height / fgCode.RowHeight(0), 0)

        ' When every row fits on one page, there is nothing to scroll.
        If fgCode.Rows < siVisibleRows Then Exit Sub

        ' Pages forward one screen at a time and wraps to row 1 once the next page would start
        ' past the last row. With 40 rows and 15 per page, the top row goes 1, 16, 31 and then
        ' back to 1.
        If siTop + siVisibleRows < fgCode.Rows Then
            fgCode.TopRow = siTop + siVisibleRows
        Else
            fgCode.TopRow = 1
        End If


    End Sub

    Private Sub cmdExit_Click(ByVal sender As System.Object, ByVal e As System.EventArgs) Handles cmdExit.Click
        Me.Close()
    End Sub

    Private Sub fgCode_Click(ByVal sender As Object, ByVal e As System.EventArgs) Handles fgCode.Click
        On Error GoTo ErrorHandler

        ' A MouseRow below 1 means the header row or no row at all, and neither counts as a pick.
        If fgCode.MouseRow < 1 Then Exit Sub

        mbPicked = True
        ' Reads the grid's current Row rather than MouseRow.
        msF1 = fgCode(fgCode.Row, 0)
        If fgCode.Cols > 1 Then
            msF2 = fgCode(fgCode.Row, 1)
        End If


        ' Closing returns control to the pick function waiting in ShowDialog.
        Me.Close()

ExitPoint:
        On Error Resume Next
        Exit Sub
ErrorHandler:
        ErrorProc("fgCode_Click")
        GoTo ExitPoint
        Resume Next

    End Sub

    Private Sub initForm()
        On Error GoTo ErrorHandler


        ' The sizer is off while the grid is rebuilt. ExitPoint turns it back on even if setup fails.
        C1SizerLight1.Enabled = False
        Me.Text = _T("選取項目輔助視窗")

        ' Default headers. Headers passed to a pick call overwrite these, and they stay for later
        ' calls on the same instance.
        fgCode(0, 0) = _T("代碼")
        fgCode(0, 1) = _T("說明")
        ' Two columns, code and description. Only the code column gets a fixed width here.
        fgCode.Cols = 2
        fgCode.ColWidth(0) = 120
        fgCode.ColAlignment(0) = C1.Win.C1FlexGrid.Classic.AlignmentSettings.flexAlignLeftCenter
        fgCode.ColAlignment(1) = C1.Win.C1FlexGrid.Classic.AlignmentSettings.flexAlignLeftCenter

        ' Keeps only the header row, so a new form has no items until AddItem or FGLoad adds them.
        fgCode.Rows = 1
        Me.KeyPreview = True

ExitPoint:

        On Error Resume Next
        C1SizerLight1.Enabled = True
        Exit Sub
ErrorHandler:
        ErrorProc("initForm")
        GoTo ExitPoint
        Resume Next
    End Sub
    ''' <summary>
    ''' Grid layout is set once per instance here, not on each pick call.
    ''' </summary>
    Public Sub New()

        ' 此為 Windows Form 設計工具所需的呼叫。
        InitializeComponent()

        ' 在 InitializeComponent() 呼叫之後加入任何初始設定。
        initForm()
    End Sub
End Class
