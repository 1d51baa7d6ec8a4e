''' <summary>Picks several rows of a recordset: a click selects or clears a row of fgList.</summary>
Public Class frmSelect
    Inherits System.Windows.Forms.Form
    Friend WithEvents lblHint As New Label With {.Dock = DockStyle.Top, .Height = 30}
    Friend WithEvents fgList As New C1.Win.C1FlexGrid.Classic.C1FlexGridClassic With {.Dock = DockStyle.Fill, .FixedCols = 0,
        .SelectionMode = C1.Win.C1FlexGrid.Classic.SelModeSettings.ByRow}
    Friend WithEvents cmdOK As New Button With {.Dock = DockStyle.Left, .Width = 200, .DialogResult = DialogResult.OK}
    Friend WithEvents cmdCancel As New Button With {.Dock = DockStyle.Right, .Width = 200, .DialogResult = DialogResult.Cancel}

    Public Sub New()
        Dim lPanel As New Panel With {.Dock = DockStyle.Bottom, .Height = 40}
        lPanel.Controls.AddRange({cmdOK, cmdCancel})
        Controls.Add(fgList)
        Controls.Add(lblHint)
        Controls.Add(lPanel)
        CancelButton = cmdCancel
        StartPosition = FormStartPosition.CenterScreen
        Size = New Size(520, 480)
    End Sub

    ''' <summary>
    ''' Lists the fields psFields ("F1#F2#...") of pRS with those names as the header; True when OK is
    ''' pressed, and the picked rows are those fgList.IsSelected.
    ''' </summary>
    Public Function PickRST(ByVal pRS As IRecordSetBase, ByVal psFields As String, Optional ByVal psTitle As String = "",
                            Optional ByVal psHint As String = "", Optional ByVal piMode As Integer = 0) As Boolean
        Dim lsFields() As String = Split(psFields, "#")
        Text = psTitle
        lblHint.Text = psHint
        cmdOK.Text = _T("確定", "")
        cmdCancel.Text = _T("取消", "")
        fgList.Rows = 0
        fgList.Cols = lsFields.Length
        fgList.AddItem(Join(lsFields, vbTab))
        Do While Not pRS.EOF
            Dim lsLine As New List(Of String)
            For Each lsField In lsFields
                lsLine.Add(pRS(lsField))
            Next
            fgList.AddItem(Join(lsLine.ToArray(), vbTab))
            pRS.MoveNext()
        Loop
        fgList.AutoSize(0, fgList.Cols - 1)
        Return ShowDialog() = DialogResult.OK
    End Function
End Class
