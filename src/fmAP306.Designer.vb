Partial Class fmAP306
    Inherits System.Windows.Forms.Form

    'NOTE: The following procedure is required by the Windows Form Designer
    'It can be modified using the Windows Form Designer.  
    'Do not modify it using the code editor.
    <System.Diagnostics.DebuggerStepThrough()> _
    Private Sub InitializeComponent()
        Me.components = New System.ComponentModel.Container()
        Dim resources As System.ComponentModel.ComponentResourceManager = New System.ComponentModel.ComponentResourceManager(GetType(fmAP306))
        Me.pnlBottom = New System.Windows.Forms.Panel()
        Me.lblMsg = New System.Windows.Forms.Label()
        Me.lblMode = New System.Windows.Forms.Label()
        Me.cmdExit = New System.Windows.Forms.Button()
        Me.pnlTop = New System.Windows.Forms.Panel()
        Me.lblDate = New System.Windows.Forms.Label()
        Me.lblProgID = New System.Windows.Forms.Label()
        Me.lblTitle = New System.Windows.Forms.Label()
        Me.pnlMain = New System.Windows.Forms.Panel()
        Me.TabPage = New C1.Win.C1Command.C1DockingTab()
        Me.pag1 = New C1.Win.C1Command.C1DockingTabPage()
        Me.cmdPrintDiscountT = New System.Windows.Forms.Button()
        Me.cmdPrint_M = New System.Windows.Forms.Button()
        Me.fgReport2 = New C1.Win.C1FlexGrid.Classic.C1FlexGridClassic()
        Me.fgMReport = New C1.Win.C1FlexGrid.Classic.C1FlexGridClassic()
        Me.chkPrintShift = New System.Windows.Forms.CheckBox()
        Me.chkPrintByType = New System.Windows.Forms.CheckBox()
        Me.fgKB = New C1.Win.C1FlexGrid.Classic.C1FlexGridClassic()
        Me.cmdPrintH = New System.Windows.Forms.Button()
        Me.cmdPrintK = New System.Windows.Forms.Button()
        Me.cmdPrint_U = New System.Windows.Forms.Button()
        Me.cmdPrint1 = New System.Windows.Forms.Button()
        Me.cmdPrint_S = New System.Windows.Forms.Button()
        Me.cmdPrintJ = New System.Windows.Forms.Button()
        Me.cmdPrint = New System.Windows.Forms.Button()
        Me.cmdRight = New System.Windows.Forms.Button()
        Me.cmdLeft = New System.Windows.Forms.Button()
        Me.txtDateE = New System.Windows.Forms.TextBox()
        Me.txtDateB = New System.Windows.Forms.TextBox()
        Me.Label2 = New System.Windows.Forms.Label()
        Me.lbl1 = New System.Windows.Forms.Label()
        Me.fgReport = New C1.Win.C1FlexGrid.Classic.C1FlexGridClassic()
        Me.pag2 = New C1.Win.C1Command.C1DockingTabPage()
        Me.pnlICRPT = New System.Windows.Forms.Panel()
        Me.cmdPrintICBalance = New System.Windows.Forms.Button()
        Me.cmdICCard = New System.Windows.Forms.Button()
        Me.cmdPrintIC = New System.Windows.Forms.Button()
        Me.fgList = New C1.Win.C1FlexGrid.Classic.C1FlexGridClassic()
        Me.pag3 = New C1.Win.C1Command.C1DockingTabPage()
        Me.fgCardType = New C1.Win.C1FlexGrid.Classic.C1FlexGridClassic()
        Me.fgShift = New C1.Win.C1FlexGrid.Classic.C1FlexGridClassic()
        Me.fgItemCode = New C1.Win.C1FlexGrid.Classic.C1FlexGridClassic()
        Me.fgKPtype = New C1.Win.C1FlexGrid.Classic.C1FlexGridClassic()
        Me.cmdExportTxn = New System.Windows.Forms.Button()
        Me.chk_D_fmt01 = New System.Windows.Forms.CheckBox()
        Me.chk_J_CustTotal = New System.Windows.Forms.CheckBox()
        Me.chkHideItemFree_B = New System.Windows.Forms.CheckBox()
        Me.pag4 = New C1.Win.C1Command.C1DockingTabPage()
        Me.fgTmp = New C1.Win.C1FlexGrid.Classic.C1FlexGridClassic()
        Me.fgTblArea = New C1.Win.C1FlexGrid.Classic.C1FlexGridClassic()
        Me.C1SizerLight1 = New C1.Win.C1Sizer.C1SizerLight(Me.components)
        Me.Timer1 = New System.Windows.Forms.Timer(Me.components)
        Me.pnlBottom.SuspendLayout()
        Me.pnlTop.SuspendLayout()
        Me.pnlMain.SuspendLayout()
        CType(Me.TabPage, System.ComponentModel.ISupportInitialize).BeginInit()
        Me.TabPage.SuspendLayout()
        Me.pag1.SuspendLayout()
        CType(Me.fgReport2, System.ComponentModel.ISupportInitialize).BeginInit()
        CType(Me.fgMReport, System.ComponentModel.ISupportInitialize).BeginInit()
        CType(Me.fgKB, System.ComponentModel.ISupportInitialize).BeginInit()
        CType(Me.fgReport, System.ComponentModel.ISupportInitialize).BeginInit()
        Me.pag2.SuspendLayout()
        Me.pnlICRPT.SuspendLayout()
        CType(Me.fgList, System.ComponentModel.ISupportInitialize).BeginInit()
        Me.pag3.SuspendLayout()
        CType(Me.fgCardType, System.ComponentModel.ISupportInitialize).BeginInit()
        CType(Me.fgShift, System.ComponentModel.ISupportInitialize).BeginInit()
        CType(Me.fgItemCode, System.ComponentModel.ISupportInitialize).BeginInit()
        CType(Me.fgKPtype, System.ComponentModel.ISupportInitialize).BeginInit()
        Me.pag4.SuspendLayout()
        CType(Me.fgTmp, System.ComponentModel.ISupportInitialize).BeginInit()
        CType(Me.fgTblArea, System.ComponentModel.ISupportInitialize).BeginInit()
        CType(Me.C1SizerLight1, System.ComponentModel.ISupportInitialize).BeginInit()
        Me.SuspendLayout()
        '
        'pnlBottom
        '
        Me.pnlBottom.BackColor = System.Drawing.SystemColors.ButtonFace
        Me.pnlBottom.BorderStyle = System.Windows.Forms.BorderStyle.FixedSingle
        Me.pnlBottom.Controls.Add(Me.lblMsg)
        Me.pnlBottom.Controls.Add(Me.lblMode)
        Me.pnlBottom.Controls.Add(Me.cmdExit)
        Me.pnlBottom.Dock = System.Windows.Forms.DockStyle.Bottom
        Me.pnlBottom.Location = New System.Drawing.Point(0, 529)
        Me.pnlBottom.Margin = New System.Windows.Forms.Padding(4)
        Me.pnlBottom.Name = "pnlBottom"
        Me.pnlBottom.Size = New System.Drawing.Size(792, 41)
        Me.pnlBottom.TabIndex = 1
        '
        'lblMsg
        '
        Me.lblMsg.BackColor = System.Drawing.Color.FromArgb(CType(CType(255, Byte), Integer), CType(CType(255, Byte), Integer), CType(CType(192, Byte), Integer))
        Me.lblMsg.BorderStyle = System.Windows.Forms.BorderStyle.FixedSingle
        Me.lblMsg.Font = New System.Drawing.Font("新細明體", 15.75!, System.Drawing.FontStyle.Regular, System.Drawing.GraphicsUnit.Point, CType(136, Byte))
        Me.lblMsg.ForeColor = System.Drawing.SystemColors.ControlText
        Me.lblMsg.Location = New System.Drawing.Point(200, 3)
        Me.lblMsg.Margin = New System.Windows.Forms.Padding(4, 0, 4, 0)
        Me.lblMsg.Name = "lblMsg"
        Me.lblMsg.Size = New System.Drawing.Size(400, 35)
        Me.lblMsg.TabIndex = 12
        Me.lblMsg.TextAlign = System.Drawing.ContentAlignment.MiddleCenter
        '
        'lblMode
        '
        Me.lblMode.FlatStyle = System.Windows.Forms.FlatStyle.Popup
        Me.lblMode.Font = New System.Drawing.Font("新細明體", 12.0!, System.Drawing.FontStyle.Regular, System.Drawing.GraphicsUnit.Point, CType(0, Byte))
        Me.lblMode.Location = New System.Drawing.Point(9, 9)
        Me.lblMode.Name = "lblMode"
        Me.lblMode.Size = New System.Drawing.Size(146, 26)
        Me.lblMode.TabIndex = 11
        Me.lblMode.Text = "lblMode"
        Me.lblMode.TextAlign = System.Drawing.ContentAlignment.MiddleCenter
        '
        'cmdExit
        '
        Me.cmdExit.Location = New System.Drawing.Point(680, 1)
        Me.cmdExit.Name = "cmdExit"
        Me.cmdExit.Size = New System.Drawing.Size(108, 35)
        Me.cmdExit.TabIndex = 10
        Me.cmdExit.Text = "結束"
        Me.cmdExit.UseVisualStyleBackColor = True
        '
        'pnlTop
        '
        Me.pnlTop.BackColor = System.Drawing.Color.FromArgb(CType(CType(239, Byte), Integer), CType(CType(246, Byte), Integer), CType(CType(253, Byte), Integer))
        Me.pnlTop.Controls.Add(Me.lblDate)
        Me.pnlTop.Controls.Add(Me.lblProgID)
        Me.pnlTop.Controls.Add(Me.lblTitle)
        Me.pnlTop.Dock = System.Windows.Forms.DockStyle.Top
        Me.pnlTop.Location = New System.Drawing.Point(0, 0)
        Me.pnlTop.Margin = New System.Windows.Forms.Padding(4)
        Me.pnlTop.Name = "pnlTop"
        Me.pnlTop.Size = New System.Drawing.Size(792, 40)
        Me.pnlTop.TabIndex = 2
        '
        'lblDate
        '
        Me.lblDate.FlatStyle = System.Windows.Forms.FlatStyle.Popup
        Me.lblDate.Font = New System.Drawing.Font("Times New Roman", 14.25!, System.Drawing.FontStyle.Bold, System.Drawing.GraphicsUnit.Point, CType(0, Byte))
        Me.lblDate.Location = New System.Drawing.Point(656, 9)
        Me.lblDate.Name = "lblDate"
        Me.lblDate.Size = New System.Drawing.Size(146, 26)
        Me.lblDate.TabIndex = 2
        Me.lblDate.Text = "2014-09-11"
        Me.lblDate.TextAlign = System.Drawing.ContentAlignment.MiddleCenter
        '
        'lblProgID
        '
        Me.lblProgID.FlatStyle = System.Windows.Forms.FlatStyle.Popup
        Me.lblProgID.Font = New System.Drawing.Font("Times New Roman", 14.25!, System.Drawing.FontStyle.Bold, System.Drawing.GraphicsUnit.Point, CType(0, Byte))
        Me.lblProgID.Location = New System.Drawing.Point(12, 9)
        Me.lblProgID.Name = "lblProgID"
        Me.lblProgID.Size = New System.Drawing.Size(110, 26)
        Me.lblProgID.TabIndex = 1
        Me.lblProgID.Text = "AP306"
        Me.lblProgID.TextAlign = System.Drawing.ContentAlignment.MiddleLeft
        '
        'lblTitle
        '
        Me.lblTitle.BorderStyle = System.Windows.Forms.BorderStyle.FixedSingle
        Me.lblTitle.Font = New System.Drawing.Font("新細明體", 15.75!, System.Drawing.FontStyle.Regular, System.Drawing.GraphicsUnit.Point, CType(136, Byte))
        Me.lblTitle.ForeColor = System.Drawing.SystemColors.ControlText
        Me.lblTitle.Location = New System.Drawing.Point(250, 1)
        Me.lblTitle.Margin = New System.Windows.Forms.Padding(4, 0, 4, 0)
        Me.lblTitle.Name = "lblTitle"
        Me.lblTitle.Size = New System.Drawing.Size(300, 35)
        Me.lblTitle.TabIndex = 0
        Me.lblTitle.Text = "月營收統計表"
        Me.lblTitle.TextAlign = System.Drawing.ContentAlignment.MiddleCenter
        '
        'pnlMain
        '
        Me.pnlMain.BackColor = System.Drawing.Color.FromArgb(CType(CType(224, Byte), Integer), CType(CType(224, Byte), Integer), CType(CType(224, Byte), Integer))
        Me.pnlMain.Controls.Add(Me.TabPage)
        Me.pnlMain.Dock = System.Windows.Forms.DockStyle.Fill
        Me.pnlMain.Location = New System.Drawing.Point(0, 40)
        Me.pnlMain.Margin = New System.Windows.Forms.Padding(4)
        Me.pnlMain.Name = "pnlMain"
        Me.pnlMain.Size = New System.Drawing.Size(792, 530)
        Me.pnlMain.TabIndex = 3
        '
        'TabPage
        '
        Me.TabPage.Controls.Add(Me.pag1)
        Me.TabPage.Controls.Add(Me.pag2)
        Me.TabPage.Controls.Add(Me.pag3)
        Me.TabPage.Controls.Add(Me.pag4)
        Me.TabPage.Font = New System.Drawing.Font("Tahoma", 12.25!)
        Me.TabPage.ItemSize = New System.Drawing.Size(120, 36)
        Me.TabPage.Location = New System.Drawing.Point(2, 2)
        Me.TabPage.Name = "TabPage"
        Me.TabPage.Size = New System.Drawing.Size(787, 488)
        Me.TabPage.TabIndex = 3
        Me.TabPage.TabsSpacing = 1
        Me.TabPage.TabStyle = CType(4, C1.Win.C1Command.TabStyleEnum)
        Me.TabPage.VisualStyleBase = CType(11, C1.Win.C1Command.VisualStyle)
        '
        'pag1
        '
        Me.pag1.CaptionText = "TabPage1"
        Me.pag1.Controls.Add(Me.cmdPrint_M)
        Me.pag1.Controls.Add(Me.fgReport2)
        Me.pag1.Controls.Add(Me.fgMReport)
        Me.pag1.Controls.Add(Me.chkPrintShift)
        Me.pag1.Controls.Add(Me.chkPrintByType)
        Me.pag1.Controls.Add(Me.fgKB)
        Me.pag1.Controls.Add(Me.cmdPrintH)
        Me.pag1.Controls.Add(Me.cmdPrintK)
        Me.pag1.Controls.Add(Me.cmdPrint_U)
        Me.pag1.Controls.Add(Me.cmdPrint1)
        Me.pag1.Controls.Add(Me.cmdPrint_S)
        Me.pag1.Controls.Add(Me.cmdPrintJ)
        Me.pag1.Controls.Add(Me.cmdPrint)
        Me.pag1.Controls.Add(Me.cmdRight)
        Me.pag1.Controls.Add(Me.cmdLeft)
        Me.pag1.Controls.Add(Me.txtDateE)
        Me.pag1.Controls.Add(Me.txtDateB)
        Me.pag1.Controls.Add(Me.Label2)
        Me.pag1.Controls.Add(Me.lbl1)
        Me.pag1.Controls.Add(Me.fgReport)
        Me.pag1.Font = New System.Drawing.Font("Tahoma", 12.0!)
        Me.pag1.Location = New System.Drawing.Point(1, 39)
        Me.pag1.Name = "pag1"
        Me.pag1.Size = New System.Drawing.Size(785, 448)
        Me.pag1.TabIndex = 0
        Me.pag1.Text = "統計月報表"
        '
        'cmdPrintDiscountT
        '
        Me.cmdPrintDiscountT.BackColor = System.Drawing.Color.FromArgb(CType(CType(255, Byte), Integer), CType(CType(255, Byte), Integer), CType(CType(192, Byte), Integer))
        Me.cmdPrintDiscountT.Font = New System.Drawing.Font("Tahoma", 11.0!)
        Me.cmdPrintDiscountT.Location = New System.Drawing.Point(229, 50)
        Me.cmdPrintDiscountT.Name = "cmdPrintDiscountT"
        Me.cmdPrintDiscountT.Size = New System.Drawing.Size(129, 45)
        Me.cmdPrintDiscountT.TabIndex = 52
        Me.cmdPrintDiscountT.Text = "折扣統計表"
        Me.cmdPrintDiscountT.UseVisualStyleBackColor = False
        '
        'cmdPrint_M
        '
        Me.cmdPrint_M.BackColor = System.Drawing.Color.FromArgb(CType(CType(255, Byte), Integer), CType(CType(255, Byte), Integer), CType(CType(192, Byte), Integer))
        Me.cmdPrint_M.Font = New System.Drawing.Font("Tahoma", 11.0!)
        Me.cmdPrint_M.Location = New System.Drawing.Point(379, 219)
        Me.cmdPrint_M.Name = "cmdPrint_M"
        Me.cmdPrint_M.Size = New System.Drawing.Size(158, 54)
        Me.cmdPrint_M.TabIndex = 51
        Me.cmdPrint_M.Text = "分區營業月報表(M)"
        Me.cmdPrint_M.UseVisualStyleBackColor = False
        '
        'fgReport2
        '
        Me.fgReport2.ColumnInfo = "10,0,0,0,0,130,Columns:"
        Me.fgReport2.ExtendLastCol = True
        Me.fgReport2.FixedCols = 0
        Me.fgReport2.GridColorFixed = System.Drawing.SystemColors.ControlDark
        Me.fgReport2.Location = New System.Drawing.Point(456, 347)
        Me.fgReport2.Name = "fgReport2"
        Me.fgReport2.NodeClosedPicture = Nothing
        Me.fgReport2.NodeOpenPicture = Nothing
        Me.fgReport2.OutlineCol = -1
        Me.fgReport2.RowHeightMin = 30
        Me.fgReport2.SelectionMode = C1.Win.C1FlexGrid.Classic.SelModeSettings.ByRow
        Me.fgReport2.Size = New System.Drawing.Size(91, 84)
        Me.fgReport2.StyleInfo = resources.GetString("fgReport2.StyleInfo")
        Me.fgReport2.TabIndex = 50
        Me.fgReport2.TreeColor = System.Drawing.Color.DarkGray
        Me.fgReport2.Visible = False
        Me.fgReport2.VisualStyle = CType(5, C1.Win.C1FlexGrid.VisualStyle)
        '
        'fgMReport
        '
        Me.fgMReport.ColumnInfo = "10,0,0,0,0,130,Columns:"
        Me.fgMReport.ExtendLastCol = True
        Me.fgMReport.FixedCols = 0
        Me.fgMReport.GridColorFixed = System.Drawing.SystemColors.ControlDark
        Me.fgMReport.Location = New System.Drawing.Point(567, 347)
        Me.fgMReport.Name = "fgMReport"
        Me.fgMReport.NodeClosedPicture = Nothing
        Me.fgMReport.NodeOpenPicture = Nothing
        Me.fgMReport.OutlineCol = -1
        Me.fgMReport.RowHeightMin = 30
        Me.fgMReport.SelectionMode = C1.Win.C1FlexGrid.Classic.SelModeSettings.ByRow
        Me.fgMReport.Size = New System.Drawing.Size(91, 84)
        Me.fgMReport.StyleInfo = resources.GetString("fgMReport.StyleInfo")
        Me.fgMReport.TabIndex = 49
        Me.fgMReport.TreeColor = System.Drawing.Color.DarkGray
        Me.fgMReport.Visible = False
        Me.fgMReport.VisualStyle = CType(5, C1.Win.C1FlexGrid.VisualStyle)
        '
        'chkPrintShift
        '
        Me.chkPrintShift.AutoSize = True
        Me.chkPrintShift.Location = New System.Drawing.Point(247, 302)
        Me.chkPrintShift.Name = "chkPrintShift"
        Me.chkPrintShift.Size = New System.Drawing.Size(108, 23)
        Me.chkPrintShift.TabIndex = 48
        Me.chkPrintShift.Text = "依班別列印"
        Me.chkPrintShift.UseVisualStyleBackColor = True
        '
        'chkPrintByType
        '
        Me.chkPrintByType.AutoSize = True
        Me.chkPrintByType.Location = New System.Drawing.Point(77, 302)
        Me.chkPrintByType.Name = "chkPrintByType"
        Me.chkPrintByType.Size = New System.Drawing.Size(124, 23)
        Me.chkPrintByType.TabIndex = 47
        Me.chkPrintByType.Text = "選擇類別列印"
        Me.chkPrintByType.UseVisualStyleBackColor = True
        '
        'fgKB
        '
        Me.fgKB.ColumnInfo = "10,0,0,0,0,130,Columns:"
        Me.fgKB.ExtendLastCol = True
        Me.fgKB.FixedCols = 0
        Me.fgKB.GridColorFixed = System.Drawing.SystemColors.ControlDark
        Me.fgKB.Location = New System.Drawing.Point(678, 347)
        Me.fgKB.Name = "fgKB"
        Me.fgKB.NodeClosedPicture = Nothing
        Me.fgKB.NodeOpenPicture = Nothing
        Me.fgKB.OutlineCol = -1
        Me.fgKB.RowHeightMin = 30
        Me.fgKB.SelectionMode = C1.Win.C1FlexGrid.Classic.SelModeSettings.ByRow
        Me.fgKB.Size = New System.Drawing.Size(91, 84)
        Me.fgKB.StyleInfo = resources.GetString("fgKB.StyleInfo")
        Me.fgKB.TabIndex = 46
        Me.fgKB.TreeColor = System.Drawing.Color.DarkGray
        Me.fgKB.Visible = False
        Me.fgKB.VisualStyle = CType(5, C1.Win.C1FlexGrid.VisualStyle)
        '
        'cmdPrintH
        '
        Me.cmdPrintH.BackColor = System.Drawing.Color.FromArgb(CType(CType(255, Byte), Integer), CType(CType(255, Byte), Integer), CType(CType(192, Byte), Integer))
        Me.cmdPrintH.Font = New System.Drawing.Font("Tahoma", 11.0!)
        Me.cmdPrintH.Location = New System.Drawing.Point(615, 126)
        Me.cmdPrintH.Name = "cmdPrintH"
        Me.cmdPrintH.Size = New System.Drawing.Size(124, 54)
        Me.cmdPrintH.TabIndex = 45
        Me.cmdPrintH.Text = "8cm月營收表(H)"
        Me.cmdPrintH.UseVisualStyleBackColor = False
        '
        'cmdPrintK
        '
        Me.cmdPrintK.BackColor = System.Drawing.Color.FromArgb(CType(CType(255, Byte), Integer), CType(CType(255, Byte), Integer), CType(CType(192, Byte), Integer))
        Me.cmdPrintK.Font = New System.Drawing.Font("Tahoma", 11.0!)
        Me.cmdPrintK.Location = New System.Drawing.Point(215, 219)
        Me.cmdPrintK.Name = "cmdPrintK"
        Me.cmdPrintK.Size = New System.Drawing.Size(158, 54)
        Me.cmdPrintK.TabIndex = 44
        Me.cmdPrintK.Text = "部門時段統計表"
        Me.cmdPrintK.UseVisualStyleBackColor = False
        '
        'cmdPrint_U
        '
        Me.cmdPrint_U.BackColor = System.Drawing.Color.FromArgb(CType(CType(255, Byte), Integer), CType(CType(255, Byte), Integer), CType(CType(192, Byte), Integer))
        Me.cmdPrint_U.Font = New System.Drawing.Font("Tahoma", 11.0!)
        Me.cmdPrint_U.Location = New System.Drawing.Point(379, 126)
        Me.cmdPrint_U.Name = "cmdPrint_U"
        Me.cmdPrint_U.Size = New System.Drawing.Size(158, 54)
        Me.cmdPrint_U.TabIndex = 43
        Me.cmdPrint_U.Text = "部門營收月報表(U)"
        Me.cmdPrint_U.UseVisualStyleBackColor = False
        '
        'cmdPrint1
        '
        Me.cmdPrint1.BackColor = System.Drawing.Color.FromArgb(CType(CType(255, Byte), Integer), CType(CType(255, Byte), Integer), CType(CType(192, Byte), Integer))
        Me.cmdPrint1.Font = New System.Drawing.Font("Tahoma", 11.0!)
        Me.cmdPrint1.Location = New System.Drawing.Point(215, 126)
        Me.cmdPrint1.Name = "cmdPrint1"
        Me.cmdPrint1.Size = New System.Drawing.Size(158, 54)
        Me.cmdPrint1.TabIndex = 42
        Me.cmdPrint1.Text = "營收業績月報表(B)"
        Me.cmdPrint1.UseVisualStyleBackColor = False
        '
        'cmdPrint_S
        '
        Me.cmdPrint_S.BackColor = System.Drawing.Color.FromArgb(CType(CType(255, Byte), Integer), CType(CType(255, Byte), Integer), CType(CType(192, Byte), Integer))
        Me.cmdPrint_S.Font = New System.Drawing.Font("Tahoma", 11.0!)
        Me.cmdPrint_S.Location = New System.Drawing.Point(600, 286)
        Me.cmdPrint_S.Name = "cmdPrint_S"
        Me.cmdPrint_S.Size = New System.Drawing.Size(158, 54)
        Me.cmdPrint_S.TabIndex = 41
        Me.cmdPrint_S.Text = "單品訂產銷存月報表(S)"
        Me.cmdPrint_S.UseVisualStyleBackColor = False
        '
        'cmdPrintJ
        '
        Me.cmdPrintJ.BackColor = System.Drawing.Color.FromArgb(CType(CType(255, Byte), Integer), CType(CType(255, Byte), Integer), CType(CType(192, Byte), Integer))
        Me.cmdPrintJ.Font = New System.Drawing.Font("Tahoma", 11.0!)
        Me.cmdPrintJ.Location = New System.Drawing.Point(51, 219)
        Me.cmdPrintJ.Name = "cmdPrintJ"
        Me.cmdPrintJ.Size = New System.Drawing.Size(158, 54)
        Me.cmdPrintJ.TabIndex = 40
        Me.cmdPrintJ.Text = "橫式部門統計表(J)"
        Me.cmdPrintJ.UseVisualStyleBackColor = False
        '
        'cmdPrint
        '
        Me.cmdPrint.BackColor = System.Drawing.Color.FromArgb(CType(CType(255, Byte), Integer), CType(CType(255, Byte), Integer), CType(CType(192, Byte), Integer))
        Me.cmdPrint.Font = New System.Drawing.Font("Tahoma", 11.0!)
        Me.cmdPrint.Location = New System.Drawing.Point(51, 126)
        Me.cmdPrint.Name = "cmdPrint"
        Me.cmdPrint.Size = New System.Drawing.Size(158, 54)
        Me.cmdPrint.TabIndex = 39
        Me.cmdPrint.Text = "POS收銀月報表(A)"
        Me.cmdPrint.UseVisualStyleBackColor = False
        '
        'cmdRight
        '
        Me.cmdRight.Image = CType(resources.GetObject("cmdRight.Image"), System.Drawing.Image)
        Me.cmdRight.Location = New System.Drawing.Point(515, 6)
        Me.cmdRight.Name = "cmdRight"
        Me.cmdRight.Size = New System.Drawing.Size(38, 37)
        Me.cmdRight.TabIndex = 38
        Me.cmdRight.UseVisualStyleBackColor = True
        '
        'cmdLeft
        '
        Me.cmdLeft.Image = CType(resources.GetObject("cmdLeft.Image"), System.Drawing.Image)
        Me.cmdLeft.Location = New System.Drawing.Point(215, 5)
        Me.cmdLeft.Name = "cmdLeft"
        Me.cmdLeft.Size = New System.Drawing.Size(38, 37)
        Me.cmdLeft.TabIndex = 37
        Me.cmdLeft.UseVisualStyleBackColor = True
        '
        'txtDateE
        '
        Me.txtDateE.BackColor = System.Drawing.Color.FromArgb(CType(CType(192, Byte), Integer), CType(CType(255, Byte), Integer), CType(CType(255, Byte), Integer))
        Me.txtDateE.Font = New System.Drawing.Font("新細明體", 12.0!)
        Me.txtDateE.Location = New System.Drawing.Point(401, 15)
        Me.txtDateE.Name = "txtDateE"
        Me.txtDateE.ReadOnly = True
        Me.txtDateE.Size = New System.Drawing.Size(114, 27)
        Me.txtDateE.TabIndex = 36
        Me.txtDateE.Text = "105/3/8"
        Me.txtDateE.TextAlign = System.Windows.Forms.HorizontalAlignment.Right
        '
        'txtDateB
        '
        Me.txtDateB.BackColor = System.Drawing.Color.FromArgb(CType(CType(192, Byte), Integer), CType(CType(255, Byte), Integer), CType(CType(255, Byte), Integer))
        Me.txtDateB.Font = New System.Drawing.Font("新細明體", 12.0!)
        Me.txtDateB.Location = New System.Drawing.Point(254, 15)
        Me.txtDateB.Name = "txtDateB"
        Me.txtDateB.ReadOnly = True
        Me.txtDateB.Size = New System.Drawing.Size(114, 27)
        Me.txtDateB.TabIndex = 35
        Me.txtDateB.Text = "105/3/8"
        Me.txtDateB.TextAlign = System.Windows.Forms.HorizontalAlignment.Right
        '
        'Label2
        '
        Me.Label2.Font = New System.Drawing.Font("新細明體", 12.5!)
        Me.Label2.Location = New System.Drawing.Point(370, 18)
        Me.Label2.Name = "Label2"
        Me.Label2.Size = New System.Drawing.Size(35, 19)
        Me.Label2.TabIndex = 34
        Me.Label2.Text = "-至-"
        '
        'lbl1
        '
        Me.lbl1.Font = New System.Drawing.Font("新細明體", 12.5!)
        Me.lbl1.Location = New System.Drawing.Point(128, 17)
        Me.lbl1.Name = "lbl1"
        Me.lbl1.Size = New System.Drawing.Size(81, 19)
        Me.lbl1.TabIndex = 33
        Me.lbl1.Text = "統計日期:"
        '
        'fgReport
        '
        Me.fgReport.ColumnInfo = "10,0,0,0,0,130,Columns:"
        Me.fgReport.ExtendLastCol = True
        Me.fgReport.FixedCols = 0
        Me.fgReport.GridColorFixed = System.Drawing.SystemColors.ControlDark
        Me.fgReport.Location = New System.Drawing.Point(-1, 6)
        Me.fgReport.Name = "fgReport"
        Me.fgReport.NodeClosedPicture = Nothing
        Me.fgReport.NodeOpenPicture = Nothing
        Me.fgReport.OutlineCol = -1
        Me.fgReport.RowHeightMin = 30
        Me.fgReport.SelectionMode = C1.Win.C1FlexGrid.Classic.SelModeSettings.ByRow
        Me.fgReport.Size = New System.Drawing.Size(783, 72)
        Me.fgReport.StyleInfo = resources.GetString("fgReport.StyleInfo")
        Me.fgReport.TabIndex = 21
        Me.fgReport.TreeColor = System.Drawing.Color.DarkGray
        Me.fgReport.Visible = False
        Me.fgReport.VisualStyle = CType(5, C1.Win.C1FlexGrid.VisualStyle)
        '
        'pag2
        '
        Me.pag2.Controls.Add(Me.cmdPrintDiscountT)
        Me.pag2.Controls.Add(Me.pnlICRPT)
        Me.pag2.Controls.Add(Me.fgList)
        Me.pag2.Font = New System.Drawing.Font("Tahoma", 12.0!)
        Me.pag2.Location = New System.Drawing.Point(1, 39)
        Me.pag2.Name = "pag2"
        Me.pag2.Size = New System.Drawing.Size(785, 448)
        Me.pag2.TabIndex = 1
        Me.pag2.Text = "特別報表"
        '
        'pnlICRPT
        '
        Me.pnlICRPT.BackColor = System.Drawing.SystemColors.Control
        Me.pnlICRPT.Controls.Add(Me.cmdPrintICBalance)
        Me.pnlICRPT.Controls.Add(Me.cmdICCard)
        Me.pnlICRPT.Controls.Add(Me.cmdPrintIC)
        Me.pnlICRPT.Location = New System.Drawing.Point(565, 28)
        Me.pnlICRPT.Name = "pnlICRPT"
        Me.pnlICRPT.Size = New System.Drawing.Size(197, 228)
        Me.pnlICRPT.TabIndex = 23
        '
        'cmdPrintICBalance
        '
        Me.cmdPrintICBalance.BackColor = System.Drawing.Color.FromArgb(CType(CType(255, Byte), Integer), CType(CType(255, Byte), Integer), CType(CType(192, Byte), Integer))
        Me.cmdPrintICBalance.Font = New System.Drawing.Font("Tahoma", 11.0!)
        Me.cmdPrintICBalance.Location = New System.Drawing.Point(19, 153)
        Me.cmdPrintICBalance.Name = "cmdPrintICBalance"
        Me.cmdPrintICBalance.Size = New System.Drawing.Size(158, 54)
        Me.cmdPrintICBalance.TabIndex = 46
        Me.cmdPrintICBalance.Text = "IC卡餘額表"
        Me.cmdPrintICBalance.UseVisualStyleBackColor = False
        '
        'cmdICCard
        '
        Me.cmdICCard.BackColor = System.Drawing.Color.FromArgb(CType(CType(255, Byte), Integer), CType(CType(255, Byte), Integer), CType(CType(192, Byte), Integer))
        Me.cmdICCard.Font = New System.Drawing.Font("Tahoma", 11.0!)
        Me.cmdICCard.Location = New System.Drawing.Point(19, 81)
        Me.cmdICCard.Name = "cmdICCard"
        Me.cmdICCard.Size = New System.Drawing.Size(158, 54)
        Me.cmdICCard.TabIndex = 45
        Me.cmdICCard.Text = "IC卡別統計表"
        Me.cmdICCard.UseVisualStyleBackColor = False
        '
        'cmdPrintIC
        '
        Me.cmdPrintIC.BackColor = System.Drawing.Color.FromArgb(CType(CType(255, Byte), Integer), CType(CType(255, Byte), Integer), CType(CType(192, Byte), Integer))
        Me.cmdPrintIC.Font = New System.Drawing.Font("Tahoma", 11.0!)
        Me.cmdPrintIC.Location = New System.Drawing.Point(19, 17)
        Me.cmdPrintIC.Name = "cmdPrintIC"
        Me.cmdPrintIC.Size = New System.Drawing.Size(158, 54)
        Me.cmdPrintIC.TabIndex = 44
        Me.cmdPrintIC.Text = "IC卡交易月報表"
        Me.cmdPrintIC.UseVisualStyleBackColor = False
        '
        'fgList
        '
        Me.fgList.ColumnInfo = "10,0,0,0,0,130,Columns:"
        Me.fgList.ExtendLastCol = True
        Me.fgList.FixedCols = 0
        Me.fgList.GridColorFixed = System.Drawing.SystemColors.ControlDark
        Me.fgList.Location = New System.Drawing.Point(308, 272)
        Me.fgList.Name = "fgList"
        Me.fgList.NodeClosedPicture = Nothing
        Me.fgList.NodeOpenPicture = Nothing
        Me.fgList.OutlineCol = -1
        Me.fgList.RowHeightMin = 30
        Me.fgList.SelectionMode = C1.Win.C1FlexGrid.Classic.SelModeSettings.ByRow
        Me.fgList.Size = New System.Drawing.Size(476, 133)
        Me.fgList.StyleInfo = resources.GetString("fgList.StyleInfo")
        Me.fgList.TabIndex = 22
        Me.fgList.TreeColor = System.Drawing.Color.DarkGray
        Me.fgList.Visible = False
        Me.fgList.VisualStyle = CType(5, C1.Win.C1FlexGrid.VisualStyle)
        '
        'pag3
        '
        Me.pag3.Controls.Add(Me.fgCardType)
        Me.pag3.Controls.Add(Me.fgShift)
        Me.pag3.Controls.Add(Me.fgItemCode)
        Me.pag3.Controls.Add(Me.fgKPtype)
        Me.pag3.Controls.Add(Me.cmdExportTxn)
        Me.pag3.Controls.Add(Me.chk_D_fmt01)
        Me.pag3.Controls.Add(Me.chk_J_CustTotal)
        Me.pag3.Controls.Add(Me.chkHideItemFree_B)
        Me.pag3.Font = New System.Drawing.Font("Tahoma", 12.0!)
        Me.pag3.Location = New System.Drawing.Point(1, 39)
        Me.pag3.Name = "pag3"
        Me.pag3.Size = New System.Drawing.Size(785, 448)
        Me.pag3.TabIndex = 2
        Me.pag3.Text = "設定"
        '
        'fgCardType
        '
        Me.fgCardType.ColumnInfo = "10,0,0,0,0,130,Columns:"
        Me.fgCardType.ExtendLastCol = True
        Me.fgCardType.FixedCols = 0
        Me.fgCardType.GridColorFixed = System.Drawing.SystemColors.ControlDark
        Me.fgCardType.Location = New System.Drawing.Point(603, 240)
        Me.fgCardType.Name = "fgCardType"
        Me.fgCardType.NodeClosedPicture = Nothing
        Me.fgCardType.NodeOpenPicture = Nothing
        Me.fgCardType.OutlineCol = -1
        Me.fgCardType.RowHeightMin = 30
        Me.fgCardType.SelectionMode = C1.Win.C1FlexGrid.Classic.SelModeSettings.ByRow
        Me.fgCardType.Size = New System.Drawing.Size(151, 184)
        Me.fgCardType.StyleInfo = resources.GetString("fgCardType.StyleInfo")
        Me.fgCardType.TabIndex = 50
        Me.fgCardType.TreeColor = System.Drawing.Color.DarkGray
        Me.fgCardType.VisualStyle = CType(5, C1.Win.C1FlexGrid.VisualStyle)
        '
        'fgShift
        '
        Me.fgShift.ColumnInfo = "10,0,0,0,0,130,Columns:"
        Me.fgShift.ExtendLastCol = True
        Me.fgShift.FixedCols = 0
        Me.fgShift.GridColorFixed = System.Drawing.SystemColors.ControlDark
        Me.fgShift.Location = New System.Drawing.Point(427, 240)
        Me.fgShift.Name = "fgShift"
        Me.fgShift.NodeClosedPicture = Nothing
        Me.fgShift.NodeOpenPicture = Nothing
        Me.fgShift.OutlineCol = -1
        Me.fgShift.RowHeightMin = 30
        Me.fgShift.SelectionMode = C1.Win.C1FlexGrid.Classic.SelModeSettings.ByRow
        Me.fgShift.Size = New System.Drawing.Size(148, 184)
        Me.fgShift.StyleInfo = resources.GetString("fgShift.StyleInfo")
        Me.fgShift.TabIndex = 49
        Me.fgShift.TreeColor = System.Drawing.Color.DarkGray
        Me.fgShift.VisualStyle = CType(5, C1.Win.C1FlexGrid.VisualStyle)
        '
        'fgItemCode
        '
        Me.fgItemCode.ColumnInfo = "10,0,0,0,0,130,Columns:"
        Me.fgItemCode.ExtendLastCol = True
        Me.fgItemCode.FixedCols = 0
        Me.fgItemCode.GridColorFixed = System.Drawing.SystemColors.ControlDark
        Me.fgItemCode.Location = New System.Drawing.Point(247, 240)
        Me.fgItemCode.Name = "fgItemCode"
        Me.fgItemCode.NodeClosedPicture = Nothing
        Me.fgItemCode.NodeOpenPicture = Nothing
        Me.fgItemCode.OutlineCol = -1
        Me.fgItemCode.RowHeightMin = 30
        Me.fgItemCode.SelectionMode = C1.Win.C1FlexGrid.Classic.SelModeSettings.ByRow
        Me.fgItemCode.Size = New System.Drawing.Size(151, 184)
        Me.fgItemCode.StyleInfo = resources.GetString("fgItemCode.StyleInfo")
        Me.fgItemCode.TabIndex = 48
        Me.fgItemCode.TreeColor = System.Drawing.Color.DarkGray
        Me.fgItemCode.VisualStyle = CType(5, C1.Win.C1FlexGrid.VisualStyle)
        '
        'fgKPtype
        '
        Me.fgKPtype.ColumnInfo = "10,0,0,0,0,130,Columns:"
        Me.fgKPtype.ExtendLastCol = True
        Me.fgKPtype.FixedCols = 0
        Me.fgKPtype.GridColorFixed = System.Drawing.SystemColors.ControlDark
        Me.fgKPtype.Location = New System.Drawing.Point(60, 240)
        Me.fgKPtype.Name = "fgKPtype"
        Me.fgKPtype.NodeClosedPicture = Nothing
        Me.fgKPtype.NodeOpenPicture = Nothing
        Me.fgKPtype.OutlineCol = -1
        Me.fgKPtype.RowHeightMin = 30
        Me.fgKPtype.SelectionMode = C1.Win.C1FlexGrid.Classic.SelModeSettings.ByRow
        Me.fgKPtype.Size = New System.Drawing.Size(163, 184)
        Me.fgKPtype.StyleInfo = resources.GetString("fgKPtype.StyleInfo")
        Me.fgKPtype.TabIndex = 47
        Me.fgKPtype.TreeColor = System.Drawing.Color.DarkGray
        Me.fgKPtype.VisualStyle = CType(5, C1.Win.C1FlexGrid.VisualStyle)
        '
        'cmdExportTxn
        '
        Me.cmdExportTxn.BackColor = System.Drawing.Color.FromArgb(CType(CType(255, Byte), Integer), CType(CType(255, Byte), Integer), CType(CType(192, Byte), Integer))
        Me.cmdExportTxn.Font = New System.Drawing.Font("Tahoma", 11.0!)
        Me.cmdExportTxn.Location = New System.Drawing.Point(569, 52)
        Me.cmdExportTxn.Name = "cmdExportTxn"
        Me.cmdExportTxn.Size = New System.Drawing.Size(158, 54)
        Me.cmdExportTxn.TabIndex = 40
        Me.cmdExportTxn.Text = "銷售明細轉檔"
        Me.cmdExportTxn.UseVisualStyleBackColor = False
        '
        'chk_D_fmt01
        '
        Me.chk_D_fmt01.AutoSize = True
        Me.chk_D_fmt01.Location = New System.Drawing.Point(83, 198)
        Me.chk_D_fmt01.Name = "chk_D_fmt01"
        Me.chk_D_fmt01.Size = New System.Drawing.Size(188, 23)
        Me.chk_D_fmt01.TabIndex = 2
        Me.chk_D_fmt01.Text = "表(D)部門佔比小數1位"
        Me.chk_D_fmt01.UseVisualStyleBackColor = True
        '
        'chk_J_CustTotal
        '
        Me.chk_J_CustTotal.AutoSize = True
        Me.chk_J_CustTotal.Location = New System.Drawing.Point(83, 156)
        Me.chk_J_CustTotal.Name = "chk_J_CustTotal"
        Me.chk_J_CustTotal.Size = New System.Drawing.Size(127, 23)
        Me.chk_J_CustTotal.TabIndex = 1
        Me.chk_J_CustTotal.Text = "表(J)列印客數"
        Me.chk_J_CustTotal.UseVisualStyleBackColor = True
        '
        'chkHideItemFree_B
        '
        Me.chkHideItemFree_B.AutoSize = True
        Me.chkHideItemFree_B.Location = New System.Drawing.Point(83, 52)
        Me.chkHideItemFree_B.Name = "chkHideItemFree_B"
        Me.chkHideItemFree_B.Size = New System.Drawing.Size(177, 23)
        Me.chkHideItemFree_B.TabIndex = 0
        Me.chkHideItemFree_B.Text = "表(B)不列印單項招待"
        Me.chkHideItemFree_B.UseVisualStyleBackColor = True
        '
        'pag4
        '
        Me.pag4.Controls.Add(Me.fgTmp)
        Me.pag4.Controls.Add(Me.fgTblArea)
        Me.pag4.Font = New System.Drawing.Font("Tahoma", 12.0!)
        Me.pag4.Location = New System.Drawing.Point(1, 39)
        Me.pag4.Name = "pag4"
        Me.pag4.Size = New System.Drawing.Size(785, 448)
        Me.pag4.TabIndex = 3
        Me.pag4.Text = "其它"
        '
        'fgTmp
        '
        Me.fgTmp.ColumnInfo = "10,0,0,0,0,130,Columns:"
        Me.fgTmp.ExtendLastCol = True
        Me.fgTmp.FixedCols = 0
        Me.fgTmp.GridColorFixed = System.Drawing.SystemColors.ControlDark
        Me.fgTmp.Location = New System.Drawing.Point(198, 38)
        Me.fgTmp.Name = "fgTmp"
        Me.fgTmp.NodeClosedPicture = Nothing
        Me.fgTmp.NodeOpenPicture = Nothing
        Me.fgTmp.OutlineCol = -1
        Me.fgTmp.RowHeightMin = 30
        Me.fgTmp.SelectionMode = C1.Win.C1FlexGrid.Classic.SelModeSettings.ByRow
        Me.fgTmp.Size = New System.Drawing.Size(584, 399)
        Me.fgTmp.StyleInfo = resources.GetString("fgTmp.StyleInfo")
        Me.fgTmp.TabIndex = 52
        Me.fgTmp.TreeColor = System.Drawing.Color.DarkGray
        Me.fgTmp.VisualStyle = CType(5, C1.Win.C1FlexGrid.VisualStyle)
        '
        'fgTblArea
        '
        Me.fgTblArea.ColumnInfo = "10,0,0,0,0,130,Columns:"
        Me.fgTblArea.ExtendLastCol = True
        Me.fgTblArea.FixedCols = 0
        Me.fgTblArea.GridColorFixed = System.Drawing.SystemColors.ControlDark
        Me.fgTblArea.Location = New System.Drawing.Point(13, 219)
        Me.fgTblArea.Name = "fgTblArea"
        Me.fgTblArea.NodeClosedPicture = Nothing
        Me.fgTblArea.NodeOpenPicture = Nothing
        Me.fgTblArea.OutlineCol = -1
        Me.fgTblArea.RowHeightMin = 30
        Me.fgTblArea.SelectionMode = C1.Win.C1FlexGrid.Classic.SelModeSettings.ByRow
        Me.fgTblArea.Size = New System.Drawing.Size(178, 205)
        Me.fgTblArea.StyleInfo = resources.GetString("fgTblArea.StyleInfo")
        Me.fgTblArea.TabIndex = 51
        Me.fgTblArea.TreeColor = System.Drawing.Color.DarkGray
        Me.fgTblArea.VisualStyle = CType(5, C1.Win.C1FlexGrid.VisualStyle)
        '
        'C1SizerLight1
        '
        Me.C1SizerLight1.Enabled = False
        Me.C1SizerLight1.ResizeFonts = False
        Me.C1SizerLight1.SetAutoResize(Me, False)
        '
        'fmAP306
        '
        Me.AutoScaleDimensions = New System.Drawing.SizeF(9.0!, 16.0!)
        Me.AutoScaleMode = System.Windows.Forms.AutoScaleMode.Font
        Me.BackColor = System.Drawing.Color.FromArgb(CType(CType(255, Byte), Integer), CType(CType(224, Byte), Integer), CType(CType(192, Byte), Integer))
        Me.ClientSize = New System.Drawing.Size(792, 570)
        Me.Controls.Add(Me.pnlBottom)
        Me.Controls.Add(Me.pnlMain)
        Me.Controls.Add(Me.pnlTop)
        Me.Font = New System.Drawing.Font("新細明體", 12.0!, System.Drawing.FontStyle.Regular, System.Drawing.GraphicsUnit.Point, CType(136, Byte))
        Me.Margin = New System.Windows.Forms.Padding(4)
        Me.MinimizeBox = False
        Me.Name = "fmAP306"
        Me.StartPosition = System.Windows.Forms.FormStartPosition.CenterScreen
        Me.Text = "fmMain"
        Me.pnlBottom.ResumeLayout(False)
        Me.pnlTop.ResumeLayout(False)
        Me.pnlMain.ResumeLayout(False)
        CType(Me.TabPage, System.ComponentModel.ISupportInitialize).EndInit()
        Me.TabPage.ResumeLayout(False)
        Me.pag1.ResumeLayout(False)
        Me.pag1.PerformLayout()
        CType(Me.fgReport2, System.ComponentModel.ISupportInitialize).EndInit()
        CType(Me.fgMReport, System.ComponentModel.ISupportInitialize).EndInit()
        CType(Me.fgKB, System.ComponentModel.ISupportInitialize).EndInit()
        CType(Me.fgReport, System.ComponentModel.ISupportInitialize).EndInit()
        Me.pag2.ResumeLayout(False)
        Me.pnlICRPT.ResumeLayout(False)
        CType(Me.fgList, System.ComponentModel.ISupportInitialize).EndInit()
        Me.pag3.ResumeLayout(False)
        Me.pag3.PerformLayout()
        CType(Me.fgCardType, System.ComponentModel.ISupportInitialize).EndInit()
        CType(Me.fgShift, System.ComponentModel.ISupportInitialize).EndInit()
        CType(Me.fgItemCode, System.ComponentModel.ISupportInitialize).EndInit()
        CType(Me.fgKPtype, System.ComponentModel.ISupportInitialize).EndInit()
        Me.pag4.ResumeLayout(False)
        CType(Me.fgTmp, System.ComponentModel.ISupportInitialize).EndInit()
        CType(Me.fgTblArea, System.ComponentModel.ISupportInitialize).EndInit()
        CType(Me.C1SizerLight1, System.ComponentModel.ISupportInitialize).EndInit()
        Me.ResumeLayout(False)

    End Sub
End Class
