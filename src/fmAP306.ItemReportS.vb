' Builds a monthly per-item report of order, production, transfer, scrap, sales and stock figures
' for the date range on the form, and shows it in a print preview. The button handler can first
' narrow the report to menu types the user picks. It then walks the eligible MENUITEM rows in type
' order and queries PRODRPT, PRODI and PO_I for each item's figures in the period. Each item
' becomes one delimited table row. Per-type subtotal rows are written whenever the type number
' changes, and a grand-total row follows at the end. Whether gvCustApp is "SP" decides the column
' widths, one column's content and how the rate is computed.
Imports C1.Win.C1FlexGrid.Classic

Partial Public Class fmAP306
    Inherits System.Windows.Forms.Form

    ''' <summary>
    ''' Any runtime error jumps to ErrHandler, which calls ErrorProc and then goes to ExitSub, so
    ''' the cursor and the form's Enabled state are restored on both the error path and the normal
    ''' path.
    ''' </summary>
    Private Sub cmdPrint_S_Click(ByVal sender As System.Object, ByVal e As System.EventArgs) Handles cmdPrint_S.Click
        On Error GoTo ErrHandler
        Dim dStart, dEnd As Object
        Dim fpt As frmPrint
        Dim rsC As FitsRS, rsD As FitsRS, rsP As FitsRS, rsType As FitsRS
        Dim sMsg As String = ""
        Dim sBase As String = ""
        Dim BadAmt, BadQty, BBQty, StartDate, EndDate As Object
        Dim sSum1, sSum2 As String
        Dim ItemName As Object
        Dim FileLine As String
        Dim sNoKPTypeB, odItem, ShipQty, ProdAmtX, OutItem, PCAmt, InvalidQty, PackAmt, InvalidAmt, PCQty, iPrice, ProdAmt, ProdQty As Object
        Dim ii As Integer
        Dim SaleAmt, SaleItem, TItem As Object
        Dim sSelTypeNo, sSelTypeName, strSelTypeName, strSelTypeNo As String
        Dim GAmt, GItem As Decimal
        Dim svTypeNo As Object
        Dim InAmt, InItem, ODAmt As Decimal
        Dim TRate As Object
        Dim ShipAmt, OutAmt, TAmt As Decimal
        Dim BadItem1, InvalidItem1, BBQty1, GItem1, PackItem1, InAmt1, InItem1, ODItem1, ShipAmt1, ShipQty1, OutAmt1, OutItem1, PCAmt1, PCQty1, ProdAmt1, ProdItem1, SaleAmt1, SaleItem1, TItem1 As Decimal
        Dim BadQtyT, InvalidQtyT, BBQtyT, GQtyT, PackQtyT, InAmtT, InQtyT, ODQtyT, ShipAmtT, ShipQtyT, OutAmtT, OutQtyT, PCAmtT, PCQtyT, ProdAmtT, ProdQtyT, SaleAmtT, SaleQtyT, TQtyT As Object
        Dim sType, sTypeName, sKPName, TypeNo As String
        Dim PackQty As Decimal

        ' Type selection only happens when chkPrintByType is ticked; otherwise sSelTypeNo stays
        ' empty and every eligible type is printed.
        If chkPrintByType.Checked Then
            vSQL = "Select typeno , typeName, remark from menutype "
            vSQL &= " Where typeno < 900 "
            vSQL &= " Order by typeno "
            rsType = goFC.Execute(vSQL, 0)
            ' With no menu types below 900 there is nothing to choose from, so the handler shows a
            ' message and leaves before the form is disabled or any report is started.
            If rsType.EOF Then
                sMsg = _T("請先建立", "") & "MENU"
                frmMsg.ShowMsg(sMsg, "", False)
                GoTo ExitSub
            End If
            strSelTypeNo = ""
            strSelTypeName = ""
            sSelTypeNo = ""
            sSelTypeName = ""
            sSelTypeNo = ""
            ' The prompt tells the user that Cancel prints all types. A False result skips the
            ' loop, leaving sSelTypeNo empty and the item query unfiltered by type.
            If frmSelect.PickRST(rsType, "TypeNo#TypeName#Remark", _T("請選擇類別", ""), _T("按[取消]就印所有類別", ""), 0) Then
                With frmSelect.fgList
                    For ii = 1 To .Rows - 1
                        If .IsSelected(ii) Then
                            strSelTypeNo = .Item(ii, 0)
                            strSelTypeName = .Item(ii, 1)
                            ' Selected rows are joined in grid order. Picking types 3 and 5 gives
                            ' "3 , 5" for the numbers and the matching names joined the same way
                            ' for the printed caption.
                            If sSelTypeNo = "" Then
                                sSelTypeNo = "" & strSelTypeNo & ""
                                sSelTypeName = strSelTypeName
                            Else
                                sSelTypeNo = sSelTypeNo & " , " & strSelTypeNo
                                sSelTypeName = sSelTypeName & " , " & strSelTypeName
                            End If
                        End If
                    Next
                End With
                ' The parentheses make the list usable directly after "TypeNo in" in the item
                ' query. Selecting nothing leaves the string empty, so no type filter is added.
                If sSelTypeNo <> "" Then
                    sSelTypeNo = "(" & sSelTypeNo & ")"
                End If
            End If
        End If

        Me.Cursor = Cursors.WaitCursor
        ' The loops below call DoEvents to keep the UI updating. Disabling the form stops a second
        ' click from starting another report while messages are being pumped.
        Me.Enabled = False

        fpt = New frmPrint
        ' The registry setting is upper-cased, so "y" and "Y" both count as yes, and a missing
        ' value defaults to "N". Only "Y" adds the filter that drops KPType values ending in B.
        sNoKPTypeB = UCase(GetSetting("AP7", "AP401", "chkNoKPTypeB", "N"))

        StartDate = Me.txtDateB.Text
        EndDate = Me.txtDateE.Text
        fpt.fvHeader = _T("單品訂產銷存月報表(S)", "") & "_" & FormatFS(StartDate, "yyyyMM")
        fpt.fvProgID = "BK0306(S)"
        fpt.ResetPage(20)
        fpt.AddFGLine(_T("單品訂產銷存月報表(S)", "") & "_" & FormatFS(StartDate, "yyyyMM"))

        ' CVDate raises an error on unparsable date text, which sends control to ErrHandler before
        ' any item query runs.
        dStart = CVDate(StartDate)
        dEnd = CVDate(EndDate)

        sMsg = _T("開始列印，請稍候", "")
        Call DisplblMsg(lblMsg, sMsg, 0)

        With fpt.vsp
            .Orientation = VSPrinter8Lib.OrientationSettings.orLandscape
            .StartDoc()
            .FontName = "Tahoma"
            .CurrentY = .CurrentY + 50
            ' "#" separates columns and ";" ends a row in every AddTable string built below, which
            ' is why each FileLine ends with ";".
            .TableSep = "#;"
            .TextAlign = VSPrinter8Lib.TextAlignSettings.taLeftBottom
            ' The note states how the delivered quantity is derived (production plus transfer-in
            ' minus transfer-out) and that scrap is bad plus taken-down stock. The row-building
            ' code below computes exactly these columns.
            .CtlText = "(" & _T("實到量 = 生產+轉入-轉出, 報廢 = 不良+下架", "") & ")"
            .TextAlign = VSPrinter8Lib.TextAlignSettings.taJustMiddle
            .Paragraph = _T("統計期間", "") & " : " & StartDate & _T(" 至 ", "") & EndDate
            fpt.AddFGLine(_T("統計期間", "") & ": " & StartDate & _T(" 至 ", "") & EndDate)
            sType = sSelTypeNo
            sTypeName = sSelTypeName
            If sType <> "" Then
                FileLine = _T("統計類別", "") & ":" & sTypeName
                .Paragraph = FileLine
                fpt.AddFGLine(FileLine)
            End If
            .CurrentY = .CurrentY + 50
            .FontSize = 8
            .TextAlign = VSPrinter8Lib.TextAlignSettings.taJustMiddle
            ' The two layouts differ only in the sixth column: "SP" shows a delivered-pack
            ' quantity (width 750), while others show the order amount (width 900). The rate
            ' column also changes its caption and formula.
            If gvCustApp = "SP" Then
                sSum2 = _T("項目名稱#單價#期初#訂貨#生產(店)#配送#生產金額#轉入#轉出#實到量#實到總額#公關#試吃#不良#下架#報廢#下架率#銷售#銷售金額#期末#期末金額;", "")
                ' Each entry is an alignment mark plus a width; "<" aligns left and ">" aligns
                ' right. There are 21 entries, one for each heading in sSum2, and every data row
                ' must supply the same 21 fields.
                sSum1 = "<2200#>500#>500#>550#>750#>600#>900#>550#>550#>700#>900#>550#>550#>550#>550#>550#>650#>700#>900#>550#>900;"
            Else
                sSum2 = _T("項目名稱#單價#期初#訂貨#生產#訂貨金額#生產金額#轉入#轉出#實到量#實到總額#公關#試吃#不良#下架#報廢#報廢率#銷售#銷售金額#期末#期末金額;", "")
                sSum1 = "<2200#>500#>500#>550#>600#>900#>900#>550#>550#>700#>900#>550#>550#>550#>550#>550#>650#>700#>900#>550#>900;"
            End If
            ' The heading row is added once with a yellow background. The same text is also sent
            ' to AddFGLine so the second output gets a header too.
            .AddTable(sSum1, " ", sSum2, " ", Color.Yellow, " ")
            fpt.AddFGLine(sSum2)

            '抓可用的品項
            vSQL = "SELECT * "
            vSQL &= " FROM MENUITEM "
            ' Items qualify only with a non-empty KPType that is not 'NI' or 'DO' and does not end
            ' in R or C. KPType ending in K is kept only when mvWithKPTypeK is "Y".
            vSQL &= " WHERE KPType <> '' "

            vSQL &= "   AND KPType <> 'NI' "
            vSQL &= "   AND KPType <> 'DO' "

            If Me.mvWithKPTypeK <> "Y" Then
                vSQL &= "  AND Not KPType like '%K' "
            End If
            vSQL &= "  AND Not KPType like '%R' "
            vSQL &= "  AND Not KPType like '%C' "
            ' Both type and item numbers from 900 through 1000 inclusive are excluded, so for
            ' example item 950 is skipped while 899 and 1001 are kept.
            vSQL &= "   And ( typeno < 900 or typeno > 1000 ) "
            vSQL &= "   And ( itemno < 900 or itemno > 1000 ) "

            If sNoKPTypeB = "Y" Then vSQL &= "  AND Not KPType like '%B' "
            If sType <> "" Then vSQL = vSQL & "   AND TypeNo in " & sType
            ' Sorting by type number keeps each type's items together, which the subtotal break
            ' below depends on: it closes a group only when TypeNo differs from the previous row.
            vSQL &= " ORDER BY TYPENO,ITEMNO "
            rsC = goFC.Execute(vSQL, 0)
            ' Fields ending in "1" are grand totals across all printed items. They are set to zero
            ' once here and never reset.
            ShipQty1 = 0
            ProdItem1 = 0
            PackItem1 = 0
            ShipAmt1 = 0
            ProdAmt1 = 0
            InItem1 = 0
            OutItem1 = 0
            GItem1 = 0
            TItem1 = 0
            BadItem1 = 0
            ODItem1 = 0
            SaleItem1 = 0
            SaleAmt1 = 0
            InAmt1 = 0
            OutAmt1 = 0
            BBQty1 = 0
            InvalidItem1 = 0
            PCQty1 = 0
            PCAmt1 = 0
            ' Fields ending in "T" hold the current type's subtotal. They are zeroed here and
            ' again at every type change.
            ShipQtyT = 0
            ProdQtyT = 0
            PackQtyT = 0
            ShipAmtT = 0
            ProdAmtT = 0
            InQtyT = 0
            OutQtyT = 0
            GQtyT = 0
            TQtyT = 0
            BadQtyT = 0
            ODQtyT = 0
            SaleQtyT = 0
            SaleAmtT = 0
            InAmtT = 0
            OutAmtT = 0
            BBQtyT = 0
            InvalidQtyT = 0
            PCQtyT = 0
            PCAmtT = 0
            ' -1 marks that no type has been seen yet, so the first item opens a group without
            ' printing an empty subtotal before it.
            svTypeNo = -1
            Do While Not rsC.EOF
                TypeNo = ValFS(rsC("TypeNo") & "")
                ItemName = rsC("ItemName") & ""
                sMsg = _T("查詢品項", "") & ":" & ItemName
                lblMsg.Text = sMsg
                DoEvents()
                ' A new type number first flushes the previous type's subtotal row, then resets
                ' the subtotals and prints a caption row for the new type.
                If svTypeNo <> TypeNo Then
                    If svTypeNo <> -1 Then
                        'SubTotal
                        sBase = ProdQtyT + InQtyT - OutQtyT
                        If gvCustApp = "SP" Then
                            If sBase = 0 Then
                                TRate = 0
                            Else
                                ' The rate is rounded to two decimals. With ODQtyT 30, BadQtyT 10
                                ' and a base of 300: Int(20*10000/300 + 0.5)/100 = Int(667.17)/100
                                ' = 6.67, printed as "6.67%".
                                TRate = Int((ODQtyT - BadQtyT) * 10000 / sBase + 1 / 2) / 100
                            End If
                        Else
                            If sBase = 0 Then
                                TRate = 0
                            Else
                                TRate = Int(ODQtyT * 10000 / sBase + 1 / 2) / 100
                            End If
                        End If
                        ' The second field is left empty because a subtotal has no unit price. The
                        ' remaining fields follow the same order as an item row.
                        FileLine = _T(" 類別小計 ", "") & "#"
                        FileLine = FileLine & "#"
                        FileLine = FileLine & BBQtyT & "#"
                        FileLine = FileLine & ShipQtyT & "#"
                        FileLine = FileLine & ProdQtyT & "#"
                        If gvCustApp = "SP" Then
                            FileLine = FileLine & PackQtyT & "#"
                        Else
                            FileLine = FileLine & ShipAmtT & "#"
                        End If
                        FileLine = FileLine & ProdAmtT & "#"
                        FileLine = FileLine & InQtyT & "#"
                        FileLine = FileLine & OutQtyT & "#"
                        ' Delivered quantity and amount are recomputed from the subtotals rather
                        ' than added up from the printed item cells.
                        FileLine = FileLine & ProdQtyT + InQtyT - OutQtyT & "#"
                        FileLine = FileLine & ProdAmtT + InAmtT - OutAmtT & "#"
                        FileLine = FileLine & GQtyT & "#"
                        FileLine = FileLine & TQtyT & "#"
                        FileLine = FileLine & BadQtyT & "#"
                        FileLine = FileLine & ODQtyT - BadQtyT & "#"
                        FileLine = FileLine & ODQtyT & "#"
                        FileLine = FileLine & TRate & "%#"
                        FileLine = FileLine & SaleQtyT & "#"
                        FileLine = FileLine & SaleAmtT & "#"
                        FileLine = FileLine & PCQtyT & "#"
                        FileLine = FileLine & PCAmtT & ";"
                        .AddTable(sSum1, sSum2, FileLine, " ", " ", True)
                        fpt.AddFGLine(FileLine)
                    End If
                    ' This reset runs on every type change, including the first, so each group
                    ' starts from zero.
                    ShipQtyT = 0
                    ProdQtyT = 0
                    PackQtyT = 0
                    ShipAmtT = 0
                    ProdAmtT = 0
                    InQtyT = 0
                    OutQtyT = 0
                    GQtyT = 0
                    TQtyT = 0
                    BadQtyT = 0
                    ODQtyT = 0
                    SaleQtyT = 0
                    SaleAmtT = 0
                    InAmtT = 0
                    OutAmtT = 0
                    BBQtyT = 0
                    InvalidQtyT = 0
                    PCQtyT = 0
                    PCAmtT = 0
                    ' The caption row is printed only when MENUTYPE has a matching row. svTypeNo
                    ' is updated regardless, so the break is not repeated for the same type.
                    vSQL = " Select * From MenuType"
                    vSQL = vSQL & " Where Typeno = " & TypeNo
                    rsP = goFC.Execute(vSQL, 0)
                    svTypeNo = TypeNo
                    If Not rsP.EOF Then
                        sKPName = rsP("TypeName") & ""
                        .AddTable(sSum1, sSum2, "  (類別:" & sKPName & ")", Color.Yellow, Color.Cyan, True)
                    End If
                End If
                ' Sorting by ProdDate descending makes the first row the price from the latest
                ' production date in the range. An item with no PRODRPT rows in the period shows a
                ' price of 0.
                vSQL = "SELECT Price From PRODRPT"
                vSQL = vSQL & " Where ItemName = " & QuotStr(ItemName, False)
                vSQL = vSQL & "  and ProdDate >= " & QuotDate(StartDate)
                vSQL = vSQL & "  and ProdDate <= " & QuotDate(EndDate)
                vSQL = vSQL & " Order by ProdDate Desc "
                rsD = goFC.Execute(vSQL, 0)
                If rsD.EOF Then
                    iPrice = 0
                Else
                    iPrice = ValFS(rsD("Price") & "")
                End If
                ' Ascending order takes BBQty from the earliest production date in the range,
                ' giving the opening quantity for the period.
                vSQL = "SELECT BBQty, Price From PRODRPT"
                vSQL = vSQL & " Where ItemName = " & QuotStr(ItemName, False)
                vSQL = vSQL & "  and ProdDate >= " & QuotDate(StartDate)
                vSQL = vSQL & "  and ProdDate <= " & QuotDate(EndDate)
                vSQL = vSQL & " Order by ProdDate "
                rsD = goFC.Execute(vSQL, 0)
                If rsD.EOF Then
                    ' An empty string leaves the opening cell blank on the item row. The totals
                    ' convert it with ValFS before adding.
                    BBQty = ""
                Else
                    BBQty = ValFS(rsD("BBQty") & "")
                End If
                ' Descending order takes the closing quantity and amount from the latest
                ' production date in the range. Both stay blank strings when there are no rows.
                vSQL = "SELECT PCQty, PCAmt From PRODRPT"
                vSQL = vSQL & " Where ItemName = " & QuotStr(ItemName, False)
                vSQL = vSQL & "  and ProdDate >= " & QuotDate(StartDate)
                vSQL = vSQL & "  and ProdDate <= " & QuotDate(EndDate)
                vSQL = vSQL & " Order by ProdDate Desc "
                rsD = goFC.Execute(vSQL, 0)
                If rsD.EOF Then
                    PCQty = ""
                    PCAmt = ""
                Else
                    PCQty = ValFS(rsD("PCQty") & "")
                    PCAmt = ValFS(rsD("PCAmt") & "")
                End If
                ' An aggregate query without GROUP BY returns a single row even when nothing
                ' matches, with NULL sums. Those are concatenated with "" before ValFS.
                vSQL = "SELECT "
                vSQL = vSQL & "  sum(Qty) as ProdQty ,"
                vSQL = vSQL & "  sum(Qty * Price ) as ProdAmt ,"
                vSQL = vSQL & "  sum(InQty) as InQty ,"
                vSQL = vSQL & "  sum(InQty * Price ) as InAmt ,"
                vSQL = vSQL & "  sum(OutQty) as OutQty ,"
                vSQL = vSQL & "  sum(OutQty * Price ) as OutAmt ,"
                vSQL = vSQL & "  sum(TQty) as TQty ,"
                vSQL = vSQL & "  sum(TQty * Price ) as TAmt ,"
                vSQL = vSQL & "  sum(ODQty) as ODQty ,"
                vSQL = vSQL & "  sum(ODQty * Price ) as ODAmt ,"
                '產品遺失
                vSQL = vSQL & "  sum(GQty) as GQty ,"
                vSQL = vSQL & "  sum(GQty * Price ) as GAmt ,"
                vSQL = vSQL & "  sum(SaleQty) as SaleQty ,"
                vSQL = vSQL & "  sum(SaleAmt) as SaleAmt "
                vSQL = vSQL & " From PRODRPT"
                vSQL = vSQL & " Where ItemName = " & QuotStr(ItemName, False)
                vSQL = vSQL & "  and ProdDate >= " & goFC.QuotDate(StartDate)
                vSQL = vSQL & "  and ProdDate <= " & goFC.QuotDate(EndDate)
                rsD = goFC.Execute(vSQL, 0)
                ' All per-item figures are reset before reading, so an item never carries over
                ' another item's values.
                ProdQty = 0
                ProdAmt = 0
                SaleItem = 0
                SaleAmt = 0
                OutItem = 0
                OutAmt = 0
                TItem = 0
                TAmt = 0
                odItem = 0
                ODAmt = 0
                InvalidQty = 0
                InvalidAmt = 0
                PackAmt = 0
                BadQty = 0
                BadAmt = 0
                ShipQty = 0
                ProdAmtX = 0
                GAmt = 0
                GItem = 0
                ' Because the aggregate query yields one row, this loop body runs once per item,
                ' and it writes one printed row for that item.
                Do While Not rsD.EOF
                    ProdQty = ValFS(rsD("prodQty") & "")
                    ProdAmt = ValFS(rsD("ProdAmt") & "")
                    SaleItem = ValFS(rsD("SaleQty") & "")
                    SaleAmt = ValFS(rsD("SaleAmt") & "")
                    OutItem = ValFS(rsD("OutQty") & "")
                    OutAmt = ValFS(rsD("OutAmt") & "")
                    InAmt = ValFS(rsD("inAmt") & "")
                    TItem = ValFS(rsD("TQty") & "")
                    TAmt = ValFS(rsD("TAmt") & "")
                    odItem = ValFS(rsD("ODQty") & "")
                    ODAmt = ValFS(rsD("ODAmt") & "")
                    GAmt = ValFS(rsD("GAmt") & "")
                    GItem = ValFS(rsD("GQty") & "")
                    InItem = ValFS(rsD("Inqty") & "")
                    ' The item's delivered quantity becomes the denominator of the rate. For
                    ' example, production 100, in 20 and out 10 give 110.
                    sBase = ProdQty + InItem - OutItem
                    vSQL = "SELECT Sum(Qty) as SumBadQty "
                    vSQL = vSQL & " From PRODI "
                    vSQL = vSQL & " Where ItemName = " & QuotStr(ItemName, False)
                    vSQL = vSQL & "  and OPDate >= " & goFC.QuotDate(StartDate)
                    vSQL = vSQL & "  and OPDate <= " & goFC.QuotDate(EndDate)
                    ' PRODI rows with PriceType '4' in the period are summed as the item's bad
                    ' quantity, which the SP rate below uses.
                    vSQL = vSQL & "  and PriceType = '4' "
                    rsP = goFC.Execute(vSQL, 0)
                    ' If PRODI returns no row, BadQty keeps the zero set above for this item.
                    If Not rsP.EOF Then
                        BadQty = ValFS(rsP("SumBadQty") & "")
                    End If
                    If gvCustApp = "SP" Then
                        If sBase = 0 Then
                            TRate = 0
                        Else
                            ' In "SP" mode the rate excludes bad quantity. Scrap 12, bad 2 and
                            ' base 110 give Int(10*10000/110 + 0.5)/100 = Int(909.59)/100 = 9.09.
                            TRate = Int((odItem - BadQty) * 10000 / sBase + 1 / 2) / 100
                        End If
                        vSQL = "SELECT Sum(Qty) as SumQty "
                        vSQL = vSQL & " From PRODI "
                        vSQL = vSQL & " Where ItemName = " & QuotStr(ItemName, False)
                        vSQL = vSQL & "  and OPDate >= " & goFC.QuotDate(StartDate)
                        vSQL = vSQL & "  and OPDate <= " & goFC.QuotDate(EndDate)
                        ' The pack quantity is the period sum of PRODI rows with PriceType '1' and
                        ' PriceCap '配送'. It feeds the sixth column and is added to the pack totals
                        ' only in this branch.
                        vSQL = vSQL & "  and PriceType = '1' And PriceCap = '配送' "
                        rsP = goFC.Execute(vSQL, 0)
                        PackQty = 0
                        If Not rsP.EOF Then
                            PackQty = ValFS(rsP("SumQty") & "")
                        End If
                        PackItem1 = PackItem1 + PackQty
                        PackQtyT = PackQtyT + PackQty
                    Else
                        If sBase = 0 Then
                            TRate = 0
                        Else
                            ' Outside "SP" the whole scrap quantity is measured against the
                            ' delivered base. Scrap 12 with base 110 gives Int(1090.41)/100 =
                            ' 10.9.
                            TRate = Int(odItem * 10000 / sBase + 1 / 2) / 100
                        End If
                    End If
                    ' The order quantity and amount come from PO_I rows whose ship date falls in
                    ' the period, matched by item name like the other queries.
                    vSQL = "Select sum(Qty) as TQty , sum(Amt) as TAmt from PO_I "
                    vSQL = vSQL & " Where itemname = " & QuotStr(ItemName, False)
                    vSQL = vSQL & "   and shipdate >= " & goFC.QuotDate(StartDate)
                    vSQL = vSQL & "   and shipdate <= " & goFC.QuotDate(EndDate)
                    rsP = goFC.Execute(vSQL, 0)
                    If rsP.EOF Then
                        ShipQty = 0
                        ShipAmt = 0
                    Else
                        ShipQty = ValFS(rsP("TQty") & "")
                        ShipAmt = ValFS(rsP("TAmt") & "")
                    End If

                    ' The row lists name, price, opening, order, production, then pack quantity or
                    ' order amount, production amount, in, out, delivered quantity and amount,
                    ' public-relations, tasting, bad, taken-down, scrap, rate, sales quantity and
                    ' amount, closing quantity and closing amount.
                    FileLine = ItemName & "#"
                    FileLine = FileLine & iPrice & "#"
                    FileLine = FileLine & BBQty & "#"
                    FileLine = FileLine & ShipQty & "#"
                    FileLine = FileLine & ProdQty & "#"
                    If gvCustApp = "SP" Then
                        FileLine = FileLine & PackQty & "#"
                    Else
                        FileLine = FileLine & ShipAmt & "#"
                    End If
                    FileLine = FileLine & ProdAmt & "#"
                    FileLine = FileLine & InItem & "#"
                    FileLine = FileLine & OutItem & "#"
                    FileLine = FileLine & ProdQty + InItem - OutItem & "#"
                    FileLine = FileLine & ProdAmt + InAmt - OutAmt & "#"
                    FileLine = FileLine & GItem & "#"
                    FileLine = FileLine & TItem & "#"
                    FileLine = FileLine & BadQty & "#"
                    ' The taken-down column is scrap minus bad, matching the header note that
                    ' scrap equals bad plus taken-down.
                    FileLine = FileLine & odItem - BadQty & "#"
                    FileLine = FileLine & odItem & "#"
                    FileLine = FileLine & TRate & "%#"
                    FileLine = FileLine & SaleItem & "#"
                    FileLine = FileLine & SaleAmt & "#"
                    FileLine = FileLine & PCQty & "#"
                    FileLine = FileLine & PCAmt & ";"
                    .AddTable(sSum1, sSum2, FileLine, Color.Yellow, " ", True)
                    fpt.AddFGLine(FileLine)
                    ' ValFS is applied here because BBQty, PCQty and PCAmt may hold the blank
                    ' string set when the item had no PRODRPT rows.
                    BBQty1 = BBQty1 + ValFS(BBQty)
                    ShipQty1 = ShipQty1 + ShipQty
                    ProdItem1 = ProdItem1 + ProdQty
                    ShipAmt1 = ShipAmt1 + ShipAmt
                    ProdAmt1 = ProdAmt1 + ProdAmt
                    InItem1 = InItem1 + InItem
                    OutItem1 = OutItem1 + OutItem
                    GItem1 = GItem1 + GItem
                    TItem1 = TItem1 + TItem
                    BadItem1 = BadItem1 + BadQty
                    ODItem1 = ODItem1 + odItem
                    SaleItem1 = SaleItem1 + SaleItem
                    SaleAmt1 = SaleAmt1 + SaleAmt
                    InAmt1 = InAmt1 + InAmt
                    OutAmt1 = OutAmt1 + OutAmt
                    PCQty1 = PCQty1 + ValFS(PCQty)
                    PCAmt1 = PCAmt1 + ValFS(PCAmt)
                    ' The same values go into the current type's subtotal, so each item counts
                    ' once in its subtotal and once in the grand total.
                    BBQtyT = BBQtyT + ValFS(BBQty)
                    ShipQtyT = ShipQtyT + ShipQty
                    ProdQtyT = ProdQtyT + ProdQty
                    ShipAmtT = ShipAmtT + ShipAmt
                    ProdAmtT = ProdAmtT + ProdAmt
                    InQtyT = InQtyT + InItem
                    OutQtyT = OutQtyT + OutItem
                    GQtyT = GQtyT + GItem
                    TQtyT = TQtyT + TItem
                    BadQtyT = BadQtyT + BadQty
                    ODQtyT = ODQtyT + odItem
                    SaleQtyT = SaleQtyT + SaleItem
                    SaleAmtT = SaleAmtT + SaleAmt
                    InAmtT = InAmtT + InAmt
                    OutAmtT = OutAmtT + OutAmt
                    PCQtyT = PCQtyT + ValFS(PCQty)
                    PCAmtT = PCAmtT + ValFS(PCAmt)
                    rsD.MoveNext()
                    Call DoEvents()
                Loop
                rsC.MoveNext()
                Call DoEvents()
            Loop
            'SubTotal
            sBase = ProdQtyT + InQtyT - OutQtyT
            If gvCustApp = "SP" Then
                If sBase = 0 Then
                    TRate = 0
                Else
                    TRate = Int((ODQtyT - BadQtyT) * 10000 / sBase + 1 / 2) / 100
                End If
            Else
                If sBase = 0 Then
                    TRate = 0
                Else
                    TRate = Int(ODQtyT * 10000 / sBase + 1 / 2) / 100
                End If
            End If
            FileLine = _T(" 類別小計 ", "") & "#"
            FileLine = FileLine & "#"
            FileLine = FileLine & BBQtyT & "#"
            FileLine = FileLine & ShipQtyT & "#"
            FileLine = FileLine & ProdQtyT & "#"
            If gvCustApp = "SP" Then
                FileLine = FileLine & PackQtyT & "#"
            Else
                FileLine = FileLine & ShipAmtT & "#"
            End If
            FileLine = FileLine & ProdAmtT & "#"
            FileLine = FileLine & InQtyT & "#"
            FileLine = FileLine & OutQtyT & "#"
            FileLine = FileLine & ProdQtyT + InQtyT - OutQtyT & "#"
            FileLine = FileLine & ProdAmtT + InAmtT - OutAmtT & "#"
            FileLine = FileLine & GQtyT & "#"
            FileLine = FileLine & TQtyT & "#"
            FileLine = FileLine & BadQtyT & "#"
            FileLine = FileLine & ODQtyT - BadQtyT & "#"
            FileLine = FileLine & ODQtyT & "#"
            FileLine = FileLine & TRate & "%#"
            FileLine = FileLine & SaleQtyT & "#"
            FileLine = FileLine & SaleAmtT & "#"
            FileLine = FileLine & PCQtyT & "#"
            FileLine = FileLine & PCAmtT & ";"
            .AddTable(sSum1, sSum2, FileLine, " ", " ", True)
            fpt.AddFGLine(FileLine)

            ' The grand-total rate is recomputed from the grand sums, not averaged from the
            ' subtotal rates, so larger types weigh more.
            sBase = ProdItem1 + InItem1 - OutItem1
            If gvCustApp = "SP" Then
                If sBase = 0 Then
                    TRate = 0
                Else
                    TRate = Int((ODItem1 - BadItem1) * 10000 / sBase + 1 / 2) / 100
                End If
            Else
                If sBase = 0 Then
                    TRate = 0
                Else
                    TRate = Int(ODItem1 * 10000 / sBase + 1 / 2) / 100
                End If
            End If
            ' The grand-total row uses the same layout as a subtotal row, with a cyan background
            ' to set it apart.
            FileLine = _T("  合計 ", "") & "#"
            FileLine = FileLine & "#"
            FileLine = FileLine & BBQty1 & "#"
            FileLine = FileLine & ShipQty1 & "#"
            FileLine = FileLine & ProdItem1 & "#"
            If gvCustApp = "SP" Then
                FileLine = FileLine & PackItem1 & "#"
            Else
                FileLine = FileLine & ShipAmt1 & "#"
            End If
            FileLine = FileLine & ProdAmt1 & "#"
            FileLine = FileLine & InItem1 & "#"
            FileLine = FileLine & OutItem1 & "#"
            FileLine = FileLine & ProdItem1 + InItem1 - OutItem1 & "#"
            FileLine = FileLine & ProdAmt1 + InAmt1 - OutAmt1 & "#"
            FileLine = FileLine & GItem1 & "#"
            FileLine = FileLine & TItem1 & "#"
            FileLine = FileLine & BadItem1 & "#"
            FileLine = FileLine & ODItem1 - BadItem1 & "#"
            FileLine = FileLine & ODItem1 & "#"
            FileLine = FileLine & TRate & "%#"
            FileLine = FileLine & SaleItem1 & "#"
            FileLine = FileLine & SaleAmt1 & "#"
            FileLine = FileLine & PCQty1 & "#"
            FileLine = FileLine & PCAmt1 & ";"
            .AddTable(sSum1, sSum2, FileLine, Color.Yellow, Color.Cyan, True)
            fpt.AddFGLine(FileLine)
            ' The document must be closed before the preview is shown, or the preview would show
            ' an unfinished document.
            .EndDoc()
        End With
        lblMsg.Text = ""
        Me.Cursor = Cursors.Default
        ' ShowDialog blocks until the preview closes. The form stays disabled until the code after
        ' ExitSub re-enables it.
        fpt.ShowDialog()
ExitSub:
        ' Resume Next keeps the cleanup lines from jumping back into the handler if restoring the
        ' cursor or Enabled state itself fails.
        On Error Resume Next
        Me.Cursor = Cursors.Default
        Me.Enabled = True
        Exit Sub
ErrHandler:
        ErrorProc("cmdPrint_S_Click")
        ' After reporting the error, control returns to ExitSub so the form is usable again.
        GoTo ExitSub
        Resume Next
    End Sub

End Class
