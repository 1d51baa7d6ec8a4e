''' <summary>A yes / no question.</summary>
Public Class frmSure
    Inherits System.Windows.Forms.Form
    Friend WithEvents lblMsg As New Label With {.Dock = DockStyle.Fill, .TextAlign = ContentAlignment.MiddleCenter, .Font = New Font("Tahoma", 12)}
    ''' <summary>
    ''' Setting DialogResult on each button makes a click close the modal form with that result, so
    ''' the buttons need no Click handlers.
    ''' </summary>
    Friend WithEvents cmdYes As New Button With {.Dock = DockStyle.Left, .Width = 200, .DialogResult = DialogResult.Yes}
    Friend WithEvents cmdNo As New Button With {.Dock = DockStyle.Right, .Width = 200, .DialogResult = DialogResult.No}

    Public Sub New()
        Dim lPanel As New Panel With {.Dock = DockStyle.Bottom, .Height = 40}
        lPanel.Controls.AddRange({cmdYes, cmdNo})
        Controls.Add(lblMsg)
        Controls.Add(lPanel)
        ' Enter answers yes and Esc answers no.
        AcceptButton = cmdYes
        CancelButton = cmdNo
        StartPosition = FormStartPosition.CenterScreen
        Size = New Size(420, 220)
    End Sub

    ''' <summary>True when the user answers yes.</summary>
    Public Function Sure(ByVal psMsg As String, Optional ByVal psTitle As String = "", Optional ByVal psYes As String = "", Optional ByVal psNo As String = "") As Boolean
        lblMsg.Text = psMsg
        ' An empty title, which is the default, falls back to App.EXEName.
        Text = If(psTitle = "", App.EXEName, psTitle)
        cmdYes.Text = If(psYes = "", _T("是", ""), psYes)
        cmdNo.Text = If(psNo = "", _T("否", ""), psNo)
        ' Closing the window from its title bar gives DialogResult.Cancel, which Sure also reports
        ' as False.
        Return ShowDialog() = DialogResult.Yes
    End Function
End Class
