' A modal month-calendar dialog. PickDate chooses the starting date and shows the form. Load
' builds the weekday labels and 31 day buttons once and then calls SetCalendar. The navigation
' buttons and the month combo move _currentDate and call SetCalendar again to lay out that month.
' Clicking a day stores the button's Tag and closes the dialog with OK; reading DatePicked
' afterwards also records the pick for the next dialog.
Option Explicit

Imports System.ComponentModel
Imports System.Windows.Forms

Public Class frmDate

    Private _currentDate As Date = Now
    Private _buttonList As New List(Of Button)

    ''' <summary>
    ''' Shared across all instances, so a later PickDate with no default date reopens at the last
    ''' date read through DatePicked.
    ''' </summary>
    Private Shared _LastDate As String = ""

    ''' <summary>
    ''' Reading this property has a side effect: it copies the pick into the shared _LastDate.
    ''' </summary>
    Public ReadOnly Property DatePicked() As String
        Get
            _LastDate = _datePicked
            Return _datePicked
        End Get
    End Property

    Private Sub cmdNext_Click(ByVal sender As System.Object, ByVal e As System.EventArgs) Handles cmdNext.Click
        ' DateAdd clamps to the month end, so Jan 31 plus one month gives the last day of
        ' February; this keeps the Day-1 button index in SetCalendar within the month.
        _currentDate = DateAdd("M", 1, _currentDate)
        SetCalendar()
    End Sub
    Private Sub SetCalendar()
        ' Detached while the combo is refilled so that setting SelectedIndex below does not
        ' re-enter cboMonth_TextChanged and shift the date again; it is reattached after.
        RemoveHandler cboMonth.TextChanged, AddressOf cboMonth_TextChanged
        Dim year, month, date1, date2 As Integer
        year = Microsoft.VisualBasic.DateAndTime.Year(_currentDate)
        month = Microsoft.VisualBasic.DateAndTime.Month(_currentDate)
        Dim firstDate As Date
        Dim endDate As Date
        firstDate = DateSerial(year, month, 1)
        endDate = DateAdd("d", -1, DateAdd("M", 1, firstDate))
        Dim dayIndex As Integer
        Dim totalDays As Integer
        Dim weekOfMonth As Integer
        Dim height As Integer
        Dim width As Integer
        Dim buttonMargin As Integer
        Dim buttonWidth As Integer
        Dim buttonHeight As Integer
        Dim count As Integer
        ' DayOfWeek is Sunday-based with 0 for Sunday; remapping Sunday to 7 makes columns run
        ' Monday (1) to Sunday (7).
        dayIndex = firstDate.DayOfWeek
        If dayIndex = 0 Then dayIndex = 7

        totalDays = DateDiff("d", firstDate, endDate) + 1

        ' Days left after the first row, which holds 7-dayIndex+1 days. Example: a 31-day month
        ' starting Wednesday has dayIndex 3, so the first row holds 5 days, date2=26, Int(26/7)=3
        ' and remainder 5, giving 1+3+1=5 rows.
        date2 = totalDays - (7 - dayIndex + 1)
        weekOfMonth = 1 + Int(date2 / 7)
        If (date2 Mod 7) > 0 Then weekOfMonth = weekOfMonth + 1

        height = pnCalendar.Height - lblWeekday1.Top - lblWeekday1.Height
        width = pnCalendar.Width
        buttonMargin = 3
        ' Seven columns need eight margins, one on each side and one between each pair, so
        ' width=220 gives Int((220-24)/7)=28.
        date1 = (7 + 1) * buttonMargin
        buttonWidth = Int((width - date1) / 7)
        date1 = (weekOfMonth + 1) * buttonMargin
        buttonHeight = Int((height - date1) / weekOfMonth)

        count = 1
        ' All 31 buttons are hidden first so that days beyond a shorter month stay hidden.
        For i = 0 To 30
            _buttonList(i).Visible = False
        Next
        For i = 0 To weekOfMonth - 1
            For k = 0 To 6
                ' Leading empty cells in the first row before the month's first weekday get no
                ' button.
                If i = 0 AndAlso k < dayIndex - 1 Then

                Else
                    With _buttonList(count - 1)
                        .Width = buttonWidth
                        .Height = buttonHeight
                        .Left = buttonMargin + k * (buttonMargin + buttonWidth)
                        .Top = lblWeekday1.Top + lblWeekday1.Height + buttonMargin + i * (buttonMargin + buttonHeight)
                        .Tag = bmBase.DateDisp(DateSerial(year, month, count), "")
                        .Visible = True
                    End With
                    count = count + 1
                    ' Only the inner loop exits here; the row count computed above makes the last
                    ' row the final outer pass.
                    If count > endDate.Day Then Exit For
                End If
            Next
        Next

        ' Fills 25 entries, the 12 months before, the current month, then the 12 after, so index
        ' 12 is always the shown month.
        cboMonth.Items.Clear()
        Dim current As Date
        For i = 12 To 1 Step -1
            current = DateAdd("M", i * -1, firstDate)
            cboMonth.Items.Add(bmBase._T(current.Year & "年" & Format(current.Month, "00") & "月", ""))
        Next
        cboMonth.Items.Add(bmBase._T(firstDate.Year & "年" & Format(firstDate.Month, "00") & "月", ""))
        For i = 1 To 12
            current = DateAdd("M", i, firstDate)
            cboMonth.Items.Add(bmBase._T(current.Year & "年" & Format(current.Month, "00") & "月", ""))
        Next
        cboMonth.SelectedIndex = 12
        AddHandler cboMonth.TextChanged, AddressOf cboMonth_TextChanged


        If _currentButton IsNot Nothing Then
            _currentButton.ForeColor = Color.Black
        End If
        ' Highlights the current day; _currentDate always lies in the shown month, so Day-1 stays
        ' within the visible buttons.
        _currentButton = _buttonList(_currentDate.Day - 1)
        _currentButton.ForeColor = Color.Red
    End Sub

    Private _datePicked As String = ""
    Private _currentButton As Button
    Private Sub cmdDate_Click(ByVal sender As System.Object, ByVal e As System.EventArgs)
        ' Setting DialogResult on a modal form closes it and makes ShowDialog return OK.
        _datePicked = TryCast(sender, Button).Tag
        DialogResult = Windows.Forms.DialogResult.OK
    End Sub


    Private Sub frmDatePicker_Load(ByVal sender As Object, ByVal e As System.EventArgs) Handles MyBase.Load
        Dim top As Integer = 10
        ' One seventh of the panel width, used as the column width to center each weekday label
        ' over its column.
        Dim labelHeight As Integer = Int(pnCalendar.Width / 7)
        Dim weekLabels As New List(Of Label)
        weekLabels.Add(lblWeekday1)
        weekLabels.Add(lblWeekday2)
        weekLabels.Add(lblWeekday3)
        weekLabels.Add(lblWeekday4)
        weekLabels.Add(lblWeekday5)
        weekLabels.Add(lblWeekday6)
        weekLabels.Add(lblWeekday7)

        For i = 0 To weekLabels.Count - 1
            weekLabels(i).Text = bmBase._T(weekLabels(i).Text, "")
            weekLabels(i).Left = i * labelHeight + Int(labelHeight / 2) - Int(weekLabels(i).Width / 2)
            weekLabels(i).Top = top
        Next

        ' Buttons are created once and reused; button i-1 always shows day i.
        For i = 1 To 31
            Dim buttonDate As New Button
            buttonDate.BackColor = Color.OldLace
            buttonDate.FlatStyle = FlatStyle.Popup
            buttonDate.Text = i
            buttonDate.ForeColor = Color.Black
            buttonDate.Visible = False
            buttonDate.Font = New Font(buttonDate.Font.FontFamily, 24)
            _buttonList.Add(buttonDate)
            pnCalendar.Controls.Add(buttonDate)
            AddHandler buttonDate.Click, AddressOf cmdDate_Click
            AddHandler buttonDate.MouseMove, AddressOf cmdDate_MouseMove
        Next
        SetCalendar()
    End Sub

    Private Sub cmdDate_MouseMove(ByVal sender As Object, ByVal e As System.Windows.Forms.MouseEventArgs)
        If _currentButton IsNot Nothing Then
            _currentButton.ForeColor = Color.Black
        End If
        _currentButton = TryCast(sender, Button)
        _currentButton.ForeColor = Color.Red
    End Sub
    Private Sub cmdPrev_Click(ByVal sender As System.Object, ByVal e As System.EventArgs) Handles cmdPrev.Click
        _currentDate = DateAdd("M", -1, _currentDate)
        SetCalendar()
    End Sub

    Private Sub btnPrevYear_Click(ByVal sender As System.Object, ByVal e As System.EventArgs) Handles btnPrevYear.Click
        _currentDate = DateAdd("yyyy", -1, _currentDate)
        SetCalendar()
    End Sub


    Private Sub cmdNextYear_Click(ByVal sender As System.Object, ByVal e As System.EventArgs) Handles cmdNextYear.Click
        _currentDate = DateAdd("yyyy", 1, _currentDate)
        SetCalendar()
    End Sub

    Private Sub cmdToday_Click(ByVal sender As System.Object, ByVal e As System.EventArgs) Handles cmdToday.Click
        _currentDate = Now
        SetCalendar()
    End Sub

    Private Sub cmdExit_Click(ByVal sender As System.Object, ByVal e As System.EventArgs) Handles cmdExit.Click
        DialogResult = Windows.Forms.DialogResult.Cancel
    End Sub

    ''' <summary>
    ''' Returns False only when ShowDialog reports Cancel. A default date that bmBase.IsDate rejects
    ''' falls back to now.
    ''' </summary>
    Public Function PickDate(Optional ByVal psDefaultDate As String = "", Optional ByVal psTitle As String = "") As Boolean
        If psTitle = "" Then psTitle = "選取日期"
        Me.Text = bmBase._T(psTitle, "")
        If psDefaultDate = "" Then
            If _LastDate <> "" Then
                _currentDate = bmBase.CVDate(_LastDate)
            Else
                _currentDate = Now
            End If
        Else
            If bmBase.IsDate(psDefaultDate) Then
                _currentDate = bmBase.CVDate(psDefaultDate)
            Else
                _currentDate = Now
            End If
        End If
        If ShowDialog() = Windows.Forms.DialogResult.Cancel Then Return False
        Return True
    End Function

    Private Sub cboMonth_TextChanged(ByVal sender As System.Object, ByVal e As System.EventArgs)
        ' The combo is centered on index 12, so picking index 10 moves back two months.
        Dim diff As Integer = cboMonth.SelectedIndex - 12
        _currentDate = DateAdd("M", diff, _currentDate)
        SetCalendar()
    End Sub
End Class
