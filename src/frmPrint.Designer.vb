<Global.Microsoft.VisualBasic.CompilerServices.DesignerGenerated()> _
Partial Class frmPrint
    Inherits System.Windows.Forms.Form

    'Form 覆寫 Dispose 以清除元件清單。
    <System.Diagnostics.DebuggerNonUserCode()> _
    Protected Overrides Sub Dispose(ByVal disposing As Boolean)
        Try
            If disposing AndAlso components IsNot Nothing Then
                components.Dispose()
            End If
        Finally
            MyBase.Dispose(disposing)
        End Try
    End Sub

    '為 Windows Form 設計工具的必要項
    Private components As System.ComponentModel.IContainer

    '注意: 以下為 Windows Form 設計工具所需的程序
    '可以使用 Windows Form 設計工具進行修改。
    '請不要使用程式碼編輯器進行修改。
    <System.Diagnostics.DebuggerStepThrough()> _
    Private Sub InitializeComponent()
        Me.components = New System.ComponentModel.Container()
        Dim resources As System.ComponentModel.ComponentResourceManager = New System.ComponentModel.ComponentResourceManager(GetType(frmPrint))
        Me.pnTop = New System.Windows.Forms.Panel()
        Me.cmdSavePDF = New System.Windows.Forms.Button()
        Me.cmdSetupPrinter = New System.Windows.Forms.Button()
        Me.cmdNext = New System.Windows.Forms.Button()
        Me.cmdPrevious = New System.Windows.Forms.Button()
        Me.cmdLast = New System.Windows.Forms.Button()
        Me.cmdFirst = New System.Windows.Forms.Button()
        Me.cmdPrintPage = New System.Windows.Forms.Button()
        Me.cmdSaveCSV = New System.Windows.Forms.Button()
        Me.cmdPrint = New System.Windows.Forms.Button()
        Me.cmdExit = New System.Windows.Forms.Button()
        Me.pnMain = New System.Windows.Forms.Panel()
        Me.picLogo = New System.Windows.Forms.PictureBox()
        Me.fgList = New C1.Win.C1FlexGrid.Classic.C1FlexGridClassic()
        Me.vsp = New AxVSPrinter8Lib.AxVSPrinter()
        Me.C1SizerLight1 = New C1.Win.C1Sizer.C1SizerLight(Me.components)
        Me.OpenFileDialog1 = New System.Windows.Forms.OpenFileDialog()
        Me.cmdUpload = New System.Windows.Forms.Button()
        Me.pnTop.SuspendLayout()
        Me.pnMain.SuspendLayout()
        CType(Me.picLogo, System.ComponentModel.ISupportInitialize).BeginInit()
        CType(Me.fgList, System.ComponentModel.ISupportInitialize).BeginInit()
        CType(Me.vsp, System.ComponentModel.ISupportInitialize).BeginInit()
        CType(Me.C1SizerLight1, System.ComponentModel.ISupportInitialize).BeginInit()
        Me.SuspendLayout()
        '
        'pnTop
        '
        Me.pnTop.BackColor = System.Drawing.Color.FromArgb(CType(CType(239, Byte), Integer), CType(CType(246, Byte), Integer), CType(CType(253, Byte), Integer))
        Me.pnTop.Controls.Add(Me.cmdUpload)
        Me.pnTop.Controls.Add(Me.cmdSavePDF)
        Me.pnTop.Controls.Add(Me.cmdSetupPrinter)
        Me.pnTop.Controls.Add(Me.cmdNext)
        Me.pnTop.Controls.Add(Me.cmdPrevious)
        Me.pnTop.Controls.Add(Me.cmdLast)
        Me.pnTop.Controls.Add(Me.cmdFirst)
        Me.pnTop.Controls.Add(Me.cmdPrintPage)
        Me.pnTop.Controls.Add(Me.cmdSaveCSV)
        Me.pnTop.Controls.Add(Me.cmdPrint)
        Me.pnTop.Controls.Add(Me.cmdExit)
        Me.pnTop.Dock = System.Windows.Forms.DockStyle.Top
        Me.pnTop.Location = New System.Drawing.Point(0, 0)
        Me.pnTop.Margin = New System.Windows.Forms.Padding(4)
        Me.pnTop.Name = "pnTop"
        Me.pnTop.Size = New System.Drawing.Size(776, 40)
        Me.pnTop.TabIndex = 2
        '
        'cmdSavePDF
        '
        Me.cmdSavePDF.BackColor = System.Drawing.SystemColors.ButtonFace
        Me.cmdSavePDF.Font = New System.Drawing.Font("新細明體", 9.0!, System.Drawing.FontStyle.Regular, System.Drawing.GraphicsUnit.Point, CType(136, Byte))
        Me.cmdSavePDF.Location = New System.Drawing.Point(402, 3)
        Me.cmdSavePDF.Name = "cmdSavePDF"
        Me.cmdSavePDF.Size = New System.Drawing.Size(65, 35)
        Me.cmdSavePDF.TabIndex = 20
        Me.cmdSavePDF.Text = "存檔PDF"
        Me.cmdSavePDF.UseVisualStyleBackColor = False
        '
        'cmdSetupPrinter
        '
        Me.cmdSetupPrinter.BackColor = System.Drawing.SystemColors.ButtonFace
        Me.cmdSetupPrinter.Font = New System.Drawing.Font("新細明體", 11.25!, System.Drawing.FontStyle.Regular, System.Drawing.GraphicsUnit.Point, CType(136, Byte))
        Me.cmdSetupPrinter.Location = New System.Drawing.Point(3, 3)
        Me.cmdSetupPrinter.Name = "cmdSetupPrinter"
        Me.cmdSetupPrinter.Size = New System.Drawing.Size(95, 35)
        Me.cmdSetupPrinter.TabIndex = 19
        Me.cmdSetupPrinter.Text = "指定印表機"
        Me.cmdSetupPrinter.UseVisualStyleBackColor = False
        '
        'cmdNext
        '
        Me.cmdNext.BackColor = System.Drawing.SystemColors.ButtonFace
        Me.cmdNext.Font = New System.Drawing.Font("Arial", 12.0!, System.Drawing.FontStyle.Bold, System.Drawing.GraphicsUnit.Point, CType(0, Byte))
        Me.cmdNext.Location = New System.Drawing.Point(208, 5)
        Me.cmdNext.Name = "cmdNext"
        Me.cmdNext.Size = New System.Drawing.Size(46, 30)
        Me.cmdNext.TabIndex = 18
        Me.cmdNext.Text = ">"
        Me.cmdNext.UseVisualStyleBackColor = False
        '
        'cmdPrevious
        '
        Me.cmdPrevious.BackColor = System.Drawing.SystemColors.ButtonFace
        Me.cmdPrevious.Font = New System.Drawing.Font("Arial", 12.0!, System.Drawing.FontStyle.Bold, System.Drawing.GraphicsUnit.Point, CType(0, Byte))
        Me.cmdPrevious.Location = New System.Drawing.Point(156, 5)
        Me.cmdPrevious.Name = "cmdPrevious"
        Me.cmdPrevious.Size = New System.Drawing.Size(46, 30)
        Me.cmdPrevious.TabIndex = 17
        Me.cmdPrevious.Text = "<"
        Me.cmdPrevious.UseVisualStyleBackColor = False
        '
        'cmdLast
        '
        Me.cmdLast.BackColor = System.Drawing.SystemColors.ButtonFace
        Me.cmdLast.Font = New System.Drawing.Font("新細明體", 11.25!, System.Drawing.FontStyle.Regular, System.Drawing.GraphicsUnit.Point, CType(136, Byte))
        Me.cmdLast.Location = New System.Drawing.Point(260, 5)
        Me.cmdLast.Name = "cmdLast"
        Me.cmdLast.Size = New System.Drawing.Size(46, 30)
        Me.cmdLast.TabIndex = 16
        Me.cmdLast.Text = "尾頁"
        Me.cmdLast.UseVisualStyleBackColor = False
        '
        'cmdFirst
        '
        Me.cmdFirst.BackColor = System.Drawing.SystemColors.ButtonFace
        Me.cmdFirst.Font = New System.Drawing.Font("新細明體", 11.25!, System.Drawing.FontStyle.Regular, System.Drawing.GraphicsUnit.Point, CType(136, Byte))
        Me.cmdFirst.Location = New System.Drawing.Point(104, 5)
        Me.cmdFirst.Name = "cmdFirst"
        Me.cmdFirst.Size = New System.Drawing.Size(46, 30)
        Me.cmdFirst.TabIndex = 15
        Me.cmdFirst.Text = "首頁"
        Me.cmdFirst.UseVisualStyleBackColor = False
        '
        'cmdPrintPage
        '
        Me.cmdPrintPage.BackColor = System.Drawing.SystemColors.ButtonFace
        Me.cmdPrintPage.Font = New System.Drawing.Font("新細明體", 11.25!, System.Drawing.FontStyle.Regular, System.Drawing.GraphicsUnit.Point, CType(136, Byte))
        Me.cmdPrintPage.Location = New System.Drawing.Point(544, 3)
        Me.cmdPrintPage.Name = "cmdPrintPage"
        Me.cmdPrintPage.Size = New System.Drawing.Size(75, 35)
        Me.cmdPrintPage.TabIndex = 14
        Me.cmdPrintPage.Text = "列印本頁"
        Me.cmdPrintPage.UseVisualStyleBackColor = False
        '
        'cmdSaveCSV
        '
        Me.cmdSaveCSV.BackColor = System.Drawing.SystemColors.ButtonFace
        Me.cmdSaveCSV.Font = New System.Drawing.Font("新細明體", 9.0!, System.Drawing.FontStyle.Regular, System.Drawing.GraphicsUnit.Point, CType(136, Byte))
        Me.cmdSaveCSV.Location = New System.Drawing.Point(467, 3)
        Me.cmdSaveCSV.Name = "cmdSaveCSV"
        Me.cmdSaveCSV.Size = New System.Drawing.Size(65, 35)
        Me.cmdSaveCSV.TabIndex = 13
        Me.cmdSaveCSV.Text = "存檔CSV"
        Me.cmdSaveCSV.UseVisualStyleBackColor = False
        Me.cmdSaveCSV.Visible = False
        '
        'cmdPrint
        '
        Me.cmdPrint.BackColor = System.Drawing.SystemColors.ButtonFace
        Me.cmdPrint.Font = New System.Drawing.Font("新細明體", 11.25!, System.Drawing.FontStyle.Regular, System.Drawing.GraphicsUnit.Point, CType(136, Byte))
        Me.cmdPrint.Location = New System.Drawing.Point(619, 3)
        Me.cmdPrint.Name = "cmdPrint"
        Me.cmdPrint.Size = New System.Drawing.Size(63, 35)
        Me.cmdPrint.TabIndex = 12
        Me.cmdPrint.Text = "列印"
        Me.cmdPrint.UseVisualStyleBackColor = False
        '
        'cmdExit
        '
        Me.cmdExit.BackColor = System.Drawing.SystemColors.ButtonFace
        Me.cmdExit.Location = New System.Drawing.Point(688, 2)
        Me.cmdExit.Name = "cmdExit"
        Me.cmdExit.Size = New System.Drawing.Size(85, 35)
        Me.cmdExit.TabIndex = 11
        Me.cmdExit.Text = "離開"
        Me.cmdExit.UseVisualStyleBackColor = False
        '
        'pnMain
        '
        Me.pnMain.BackColor = System.Drawing.Color.FromArgb(CType(CType(192, Byte), Integer), CType(CType(255, Byte), Integer), CType(CType(255, Byte), Integer))
        Me.pnMain.Controls.Add(Me.picLogo)
        Me.pnMain.Controls.Add(Me.fgList)
        Me.pnMain.Controls.Add(Me.vsp)
        Me.pnMain.Dock = System.Windows.Forms.DockStyle.Fill
        Me.pnMain.Location = New System.Drawing.Point(0, 40)
        Me.pnMain.Margin = New System.Windows.Forms.Padding(4)
        Me.pnMain.Name = "pnMain"
        Me.pnMain.Size = New System.Drawing.Size(776, 698)
        Me.pnMain.TabIndex = 3
        '
        'picLogo
        '
        Me.picLogo.Image = CType(resources.GetObject("picLogo.Image"), System.Drawing.Image)
        Me.picLogo.Location = New System.Drawing.Point(33, 37)
        Me.picLogo.Name = "picLogo"
        Me.picLogo.Size = New System.Drawing.Size(64, 43)
        Me.picLogo.TabIndex = 2
        Me.picLogo.TabStop = False
        Me.picLogo.Visible = False
        '
        'fgList
        '
        Me.fgList.ColumnInfo = "10,1,0,0,0,130,Columns:"
        Me.fgList.GridColorFixed = System.Drawing.SystemColors.ControlDark
        Me.fgList.Location = New System.Drawing.Point(3, 59)
        Me.fgList.Name = "fgList"
        Me.fgList.NodeClosedPicture = Nothing
        Me.fgList.NodeOpenPicture = Nothing
        Me.fgList.OutlineCol = -1
        Me.fgList.Size = New System.Drawing.Size(130, 138)
        Me.fgList.StyleInfo = resources.GetString("fgList.StyleInfo")
        Me.fgList.TabIndex = 1
        Me.fgList.TreeColor = System.Drawing.Color.DarkGray
        Me.fgList.Visible = False
        '
        'vsp
        '
        Me.vsp.Location = New System.Drawing.Point(3, 3)
        Me.vsp.Name = "vsp"
        Me.vsp.OcxState = CType(resources.GetObject("vsp.OcxState"), System.Windows.Forms.AxHost.State)
        Me.vsp.Size = New System.Drawing.Size(770, 692)
        Me.vsp.TabIndex = 0
        '
        'OpenFileDialog1
        '
        Me.OpenFileDialog1.FileName = "OpenFileDialog1"
        '
        'cmdUpload
        '
        Me.cmdUpload.BackColor = System.Drawing.SystemColors.ButtonFace
        Me.cmdUpload.Font = New System.Drawing.Font("新細明體", 9.0!, System.Drawing.FontStyle.Regular, System.Drawing.GraphicsUnit.Point, CType(136, Byte))
        Me.cmdUpload.Location = New System.Drawing.Point(332, 3)
        Me.cmdUpload.Name = "cmdUpload"
        Me.cmdUpload.Size = New System.Drawing.Size(65, 35)
        Me.cmdUpload.TabIndex = 22
        Me.cmdUpload.Text = "雲上傳"
        Me.cmdUpload.UseVisualStyleBackColor = False
        '
        'frmPrint
        '
        Me.AutoScaleMode = System.Windows.Forms.AutoScaleMode.None
        Me.BackColor = System.Drawing.Color.FromArgb(CType(CType(255, Byte), Integer), CType(CType(224, Byte), Integer), CType(CType(192, Byte), Integer))
        Me.C1SizerLight1.SetAutoResize(Me, True)
        Me.ClientSize = New System.Drawing.Size(776, 738)
        Me.Controls.Add(Me.pnMain)
        Me.Controls.Add(Me.pnTop)
        Me.Font = New System.Drawing.Font("新細明體", 12.0!, System.Drawing.FontStyle.Regular, System.Drawing.GraphicsUnit.Point, CType(136, Byte))
        Me.Margin = New System.Windows.Forms.Padding(4)
        Me.MinimizeBox = False
        Me.Name = "frmPrint"
        Me.StartPosition = System.Windows.Forms.FormStartPosition.CenterScreen
        Me.Text = "fmPrint"
        Me.WindowState = System.Windows.Forms.FormWindowState.Maximized
        Me.pnTop.ResumeLayout(False)
        Me.pnMain.ResumeLayout(False)
        CType(Me.picLogo, System.ComponentModel.ISupportInitialize).EndInit()
        CType(Me.fgList, System.ComponentModel.ISupportInitialize).EndInit()
        CType(Me.vsp, System.ComponentModel.ISupportInitialize).EndInit()
        CType(Me.C1SizerLight1, System.ComponentModel.ISupportInitialize).EndInit()
        Me.ResumeLayout(False)

    End Sub
    Friend WithEvents pnTop As System.Windows.Forms.Panel
    Friend WithEvents pnMain As System.Windows.Forms.Panel
    Friend WithEvents C1SizerLight1 As C1.Win.C1Sizer.C1SizerLight
    Friend WithEvents cmdFirst As System.Windows.Forms.Button
    Friend WithEvents cmdPrintPage As System.Windows.Forms.Button
    Friend WithEvents cmdSaveCSV As System.Windows.Forms.Button
    Friend WithEvents cmdPrint As System.Windows.Forms.Button
    Friend WithEvents cmdExit As System.Windows.Forms.Button
    Friend WithEvents cmdSavePDF As System.Windows.Forms.Button
    Friend WithEvents cmdSetupPrinter As System.Windows.Forms.Button
    Friend WithEvents cmdNext As System.Windows.Forms.Button
    Friend WithEvents cmdPrevious As System.Windows.Forms.Button
    Friend WithEvents cmdLast As System.Windows.Forms.Button
    Friend WithEvents vsp As AxVSPrinter8Lib.AxVSPrinter
    Friend WithEvents OpenFileDialog1 As System.Windows.Forms.OpenFileDialog
    Friend WithEvents fgList As C1.Win.C1FlexGrid.Classic.C1FlexGridClassic
    Friend WithEvents picLogo As PictureBox
    Friend WithEvents cmdUpload As System.Windows.Forms.Button
End Class
