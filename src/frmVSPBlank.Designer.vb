<Global.Microsoft.VisualBasic.CompilerServices.DesignerGenerated()> _
Partial Class frmVSPBlank
    Inherits System.Windows.Forms.Form
#Region "Windows Form Designer generated code "
	'Form overrides dispose to clean up the component list.
	<System.Diagnostics.DebuggerNonUserCode()> Protected Overloads Overrides Sub Dispose(ByVal Disposing As Boolean)
		Try
			If Disposing Then
				If Not components Is Nothing Then
					components.Dispose()
				End If
			End If
		Finally
			MyBase.Dispose(Disposing)
		End Try
	End Sub
	'Required by the Windows Form Designer
	Private components As System.ComponentModel.IContainer
	'NOTE: The following procedure is required by the Windows Form Designer
	'It can be modified using the Windows Form Designer.
	'Do not modify it using the code editor.
	<System.Diagnostics.DebuggerStepThrough()> _
	Private Sub InitializeComponent()
        Me.components = New System.ComponentModel.Container
        Dim resources As System.ComponentModel.ComponentResourceManager = New System.ComponentModel.ComponentResourceManager(GetType(frmVSPBlank))
        Me.pnlTop = New System.Windows.Forms.Panel
        Me.cmdUpload = New System.Windows.Forms.Button
        Me.cmdSavePDF = New System.Windows.Forms.Button
        Me.cmdSetupPrinter = New System.Windows.Forms.Button
        Me.cmdNext = New System.Windows.Forms.Button
        Me.cmdPrevious = New System.Windows.Forms.Button
        Me.cmdLast = New System.Windows.Forms.Button
        Me.cmdFirst = New System.Windows.Forms.Button
        Me.cmdPrintPage = New System.Windows.Forms.Button
        Me.cmdSaveCSV = New System.Windows.Forms.Button
        Me.cmdPrint = New System.Windows.Forms.Button
        Me.cmdExit = New System.Windows.Forms.Button
        Me.pnlMain = New System.Windows.Forms.Panel
        Me.fgList = New C1.Win.C1FlexGrid.Classic.C1FlexGridClassic
        Me.vsp = New AxVSPrinter8Lib.AxVSPrinter
        Me.C1SizerLight1 = New C1.Win.C1Sizer.C1SizerLight(Me.components)
        Me.OpenFileDialog1 = New System.Windows.Forms.OpenFileDialog
        Me.pnlTop.SuspendLayout()
        Me.pnlMain.SuspendLayout()
        CType(Me.fgList, System.ComponentModel.ISupportInitialize).BeginInit()
        CType(Me.vsp, System.ComponentModel.ISupportInitialize).BeginInit()
        CType(Me.C1SizerLight1, System.ComponentModel.ISupportInitialize).BeginInit()
        Me.SuspendLayout()
        '
        'pnlTop
        '
        Me.pnlTop.BackColor = System.Drawing.Color.FromArgb(CType(CType(239, Byte), Integer), CType(CType(246, Byte), Integer), CType(CType(253, Byte), Integer))
        Me.pnlTop.Controls.Add(Me.cmdUpload)
        Me.pnlTop.Controls.Add(Me.cmdSavePDF)
        Me.pnlTop.Controls.Add(Me.cmdSetupPrinter)
        Me.pnlTop.Controls.Add(Me.cmdNext)
        Me.pnlTop.Controls.Add(Me.cmdPrevious)
        Me.pnlTop.Controls.Add(Me.cmdLast)
        Me.pnlTop.Controls.Add(Me.cmdFirst)
        Me.pnlTop.Controls.Add(Me.cmdPrintPage)
        Me.pnlTop.Controls.Add(Me.cmdSaveCSV)
        Me.pnlTop.Controls.Add(Me.cmdPrint)
        Me.pnlTop.Controls.Add(Me.cmdExit)
        Me.pnlTop.Dock = System.Windows.Forms.DockStyle.Top
        Me.pnlTop.Location = New System.Drawing.Point(0, 0)
        Me.pnlTop.Margin = New System.Windows.Forms.Padding(4)
        Me.pnlTop.Name = "pnlTop"
        Me.pnlTop.Size = New System.Drawing.Size(776, 40)
        Me.pnlTop.TabIndex = 2
        '
        'cmdUpload
        '
        Me.cmdUpload.BackColor = System.Drawing.SystemColors.ButtonFace
        Me.cmdUpload.Font = New System.Drawing.Font("新細明體", 9.0!, System.Drawing.FontStyle.Regular, System.Drawing.GraphicsUnit.Point, CType(136, Byte))
        Me.cmdUpload.Location = New System.Drawing.Point(322, 3)
        Me.cmdUpload.Name = "cmdUpload"
        Me.cmdUpload.Size = New System.Drawing.Size(65, 35)
        Me.cmdUpload.TabIndex = 21
        Me.cmdUpload.Text = "雲上傳"
        Me.cmdUpload.UseVisualStyleBackColor = False
        '
        'cmdSavePDF
        '
        Me.cmdSavePDF.BackColor = System.Drawing.SystemColors.ButtonFace
        Me.cmdSavePDF.Font = New System.Drawing.Font("新細明體", 9.0!, System.Drawing.FontStyle.Regular, System.Drawing.GraphicsUnit.Point, CType(136, Byte))
        Me.cmdSavePDF.Location = New System.Drawing.Point(392, 2)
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
        Me.cmdPrintPage.Location = New System.Drawing.Point(534, 2)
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
        Me.cmdSaveCSV.Location = New System.Drawing.Point(457, 2)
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
        Me.cmdPrint.Location = New System.Drawing.Point(609, 2)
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
        'pnlMain
        '
        Me.pnlMain.BackColor = System.Drawing.Color.FromArgb(CType(CType(192, Byte), Integer), CType(CType(255, Byte), Integer), CType(CType(255, Byte), Integer))
        Me.pnlMain.Controls.Add(Me.fgList)
        Me.pnlMain.Controls.Add(Me.vsp)
        Me.pnlMain.Dock = System.Windows.Forms.DockStyle.Fill
        Me.pnlMain.Location = New System.Drawing.Point(0, 40)
        Me.pnlMain.Margin = New System.Windows.Forms.Padding(4)
        Me.pnlMain.Name = "pnlMain"
        Me.pnlMain.Size = New System.Drawing.Size(776, 698)
        Me.pnlMain.TabIndex = 3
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
        'C1SizerLight1
        '
        Me.C1SizerLight1.SetAutoResize(Me, True)
        '
        'frmVSPBlank
        '
        Me.AutoScaleMode = System.Windows.Forms.AutoScaleMode.None
        Me.BackColor = System.Drawing.Color.FromArgb(CType(CType(255, Byte), Integer), CType(CType(224, Byte), Integer), CType(CType(192, Byte), Integer))
        Me.ClientSize = New System.Drawing.Size(776, 738)
        Me.Controls.Add(Me.pnlMain)
        Me.Controls.Add(Me.pnlTop)
        Me.Font = New System.Drawing.Font("新細明體", 12.0!, System.Drawing.FontStyle.Regular, System.Drawing.GraphicsUnit.Point, CType(136, Byte))
        Me.Margin = New System.Windows.Forms.Padding(4)
        Me.MinimizeBox = False
        Me.Name = "frmVSPBlank"
        Me.StartPosition = System.Windows.Forms.FormStartPosition.CenterScreen
        Me.Text = "fmVSPBlank"
        Me.WindowState = System.Windows.Forms.FormWindowState.Maximized
        Me.pnlTop.ResumeLayout(False)
        Me.pnlMain.ResumeLayout(False)
        CType(Me.fgList, System.ComponentModel.ISupportInitialize).EndInit()
        CType(Me.vsp, System.ComponentModel.ISupportInitialize).EndInit()
        CType(Me.C1SizerLight1, System.ComponentModel.ISupportInitialize).EndInit()
        Me.ResumeLayout(False)

    End Sub
	Friend WithEvents pnlTop As System.Windows.Forms.Panel
    Friend WithEvents pnlMain As System.Windows.Forms.Panel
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
    Friend WithEvents cmdUpload As System.Windows.Forms.Button
#End Region
End Class
