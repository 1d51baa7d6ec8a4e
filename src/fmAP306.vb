' Declares the designer-managed half of a Windows Forms form: its disposal logic, its child
' controls and a block of numeric constants prefixed MREPORT_. The controls are WithEvents fields,
' so event handlers elsewhere in the partial class can attach through Handles clauses. Dispose
' first releases the designer's component container and then always hands off to the base form.
' The constants give fixed integer values that other code refers to by name.
Option Explicit On
Imports System.Math
Imports C1.Win.C1FlexGrid.Classic

Imports System.ComponentModel

<Global.Microsoft.VisualBasic.CompilerServices.DesignerGenerated()> _
Partial Public Class fmAP306
    Inherits System.Windows.Forms.Form

    'Form 覆寫 Dispose 以清除元件清單。
    <System.Diagnostics.DebuggerNonUserCode()> _
    Protected Overrides Sub Dispose(ByVal disposing As Boolean)
        ' Try/Finally makes sure the base Dispose still runs if disposing the container throws.
        Try
            ' disposing is False when the call comes from finalization, so the managed container
            ' is touched only on an explicit Dispose. components stays Nothing when the designer
            ' created no container-owned components.
            If disposing AndAlso components IsNot Nothing Then
                components.Dispose()
            End If
        Finally
            ' The base Form call releases the form's own resources and must run last, after the
            ' container is disposed.
            MyBase.Dispose(disposing)
        End Try
    End Sub

    '為 Windows Form 設計工具的必要項
    Private components As System.ComponentModel.IContainer

    ''' <summary>
    ''' WithEvents lets handlers declared with Handles on these fields subscribe automatically.
    ''' Assigning a new control to a field moves those handlers to the new instance.
    ''' </summary>
    Friend WithEvents pnlBottom As System.Windows.Forms.Panel
    Friend WithEvents pnlTop As System.Windows.Forms.Panel
    Friend WithEvents pnlMain As System.Windows.Forms.Panel
    Friend WithEvents C1SizerLight1 As C1.Win.C1Sizer.C1SizerLight
    Friend WithEvents lblTitle As System.Windows.Forms.Label
    Friend WithEvents cmdExit As System.Windows.Forms.Button
    Friend WithEvents lblMode As System.Windows.Forms.Label
    Friend WithEvents lblDate As System.Windows.Forms.Label
    Friend WithEvents lblProgID As System.Windows.Forms.Label
    Friend WithEvents lblMsg As System.Windows.Forms.Label
    Friend WithEvents Timer1 As System.Windows.Forms.Timer
    Friend WithEvents TabPage As C1.Win.C1Command.C1DockingTab
    Friend WithEvents pag1 As C1.Win.C1Command.C1DockingTabPage
    ''' <summary>
    ''' Each grid uses the Classic FlexGrid API, which exposes row and column access in the older
    ''' FlexGrid style rather than the newer object model.
    ''' </summary>
    Friend WithEvents fgReport As C1.Win.C1FlexGrid.Classic.C1FlexGridClassic
    Friend WithEvents pag2 As C1.Win.C1Command.C1DockingTabPage
    Friend WithEvents cmdRight As System.Windows.Forms.Button
    Friend WithEvents cmdLeft As System.Windows.Forms.Button
    Friend WithEvents txtDateE As System.Windows.Forms.TextBox
    Friend WithEvents txtDateB As System.Windows.Forms.TextBox
    Friend WithEvents Label2 As System.Windows.Forms.Label
    Friend WithEvents lbl1 As System.Windows.Forms.Label
    Friend WithEvents pag3 As C1.Win.C1Command.C1DockingTabPage
    Friend WithEvents pag4 As C1.Win.C1Command.C1DockingTabPage
    Friend WithEvents fgKB As C1.Win.C1FlexGrid.Classic.C1FlexGridClassic
    Friend WithEvents cmdPrintH As System.Windows.Forms.Button
    Friend WithEvents cmdPrintK As System.Windows.Forms.Button
    Friend WithEvents cmdPrint_U As System.Windows.Forms.Button
    Friend WithEvents cmdPrint1 As System.Windows.Forms.Button
    Friend WithEvents cmdPrint_S As System.Windows.Forms.Button
    Friend WithEvents cmdPrintJ As System.Windows.Forms.Button
    Friend WithEvents cmdPrint As System.Windows.Forms.Button
    Friend WithEvents fgList As C1.Win.C1FlexGrid.Classic.C1FlexGridClassic
    Friend WithEvents fgCardType As C1.Win.C1FlexGrid.Classic.C1FlexGridClassic
    Friend WithEvents fgShift As C1.Win.C1FlexGrid.Classic.C1FlexGridClassic
    Friend WithEvents fgItemCode As C1.Win.C1FlexGrid.Classic.C1FlexGridClassic
    Friend WithEvents fgKPtype As C1.Win.C1FlexGrid.Classic.C1FlexGridClassic
    Friend WithEvents cmdExportTxn As System.Windows.Forms.Button
    Friend WithEvents chk_D_fmt01 As System.Windows.Forms.CheckBox
    Friend WithEvents chk_J_CustTotal As System.Windows.Forms.CheckBox
    Friend WithEvents chkHideItemFree_B As System.Windows.Forms.CheckBox
    Friend WithEvents fgTmp As C1.Win.C1FlexGrid.Classic.C1FlexGridClassic
    Friend WithEvents fgTblArea As C1.Win.C1FlexGrid.Classic.C1FlexGridClassic
    Friend WithEvents chkPrintShift As System.Windows.Forms.CheckBox
    Friend WithEvents chkPrintByType As System.Windows.Forms.CheckBox
    Friend WithEvents fgMReport As C1.Win.C1FlexGrid.Classic.C1FlexGridClassic
    Friend WithEvents fgReport2 As C1.Win.C1FlexGrid.Classic.C1FlexGridClassic
    Friend WithEvents pnlICRPT As System.Windows.Forms.Panel
    Friend WithEvents cmdPrintICBalance As System.Windows.Forms.Button
    Friend WithEvents cmdICCard As System.Windows.Forms.Button
    Friend WithEvents cmdPrintIC As System.Windows.Forms.Button
    Friend WithEvents cmdPrint_M As System.Windows.Forms.Button
    Friend WithEvents cmdPrintDiscountT As System.Windows.Forms.Button

    ''' <summary>
    ''' With no As clause, each constant takes Integer from its literal. The values run from 0 to 16
    ''' and must stay distinct wherever they are used as positions.
    ''' </summary>
    Const MREPORT_Date = 0
    Const MREPORT_TotalAmt = 1
    Const MREPORT_ServiceAmt = 2
    Const MREPORT_DiffOrderAmt = 3
    Const MREPORT_TotalSale1 = 4
    Const MREPORT_TotalSaleAdjust = 5     '毛收調整
    Const MREPORT_DiscountAmt = 6
    Const MREPORT_TotalSale2 = 7
    Const MREPORT_TaxAmt = 8
    Const MREPORT_TotalDeductAmt = 9     '優惠券 + 禮券
    ''' <summary>
    ''' The numbering jumps from 9 to 11, so no name in this block has the value 10.
    ''' </summary>
    Const MREPORT_TotalPrePay = 11     '預收試算
    Const MREPORT_ExpenseAmt = 12
    Const MREPORT_PosAmt = 13
    Const MREPORT_ItemFreeAmt = 14
    Const MREPORT_CustCount = 15
    ''' <summary>
    ''' At 16, this is the highest value in the block; anything sized from these constants needs
    ''' room for 17 positions.
    ''' </summary>
    Const MREPORT_AVGPRICE = 16

End Class
