''' <summary>A message window: the text and an OK button.</summary>
Public Class frmMsg
    Inherits System.Windows.Forms.Form
    Friend WithEvents lblMsg As New Label With {.Dock = DockStyle.Fill, .TextAlign = ContentAlignment.MiddleCenter, .Font = New Font("Tahoma", 12)}
    Friend WithEvents cmdOK As New Button With {.Text = "OK", .Dock = DockStyle.Bottom, .Height = 40, .DialogResult = DialogResult.OK}

    Public Sub New()
        Controls.Add(lblMsg)
        Controls.Add(cmdOK)
        AcceptButton = cmdOK
        StartPosition = FormStartPosition.CenterScreen
        Size = New Size(420, 220)
    End Sub

    ''' <summary>Shows the message until OK; the title defaults to the program name.</summary>
    Public Sub ShowMsg(ByVal psMsg As String, Optional ByVal psTitle As String = "", Optional ByVal pbFlag As Boolean = False)
        lblMsg.Text = psMsg
        Text = If(psTitle = "", App.EXEName, psTitle)
        WriteLog("Msg:" & psMsg)
        ShowDialog()
    End Sub
End Class
