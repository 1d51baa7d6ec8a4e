''' <summary>The rows the report tests run on: November 2026, sales on the 1st and 3rd, none on the 2nd; on 2026/09/01 a check
''' at a table of no area, an item of no listed department and an IC deduction, and a deleted check with an expense.</summary>
Public Module Data
    ''' <summary>
    ''' Process-wide flag. Both test classes call Load from their constructors, and xUnit builds a
    ''' new instance for every test, so without it each test would insert the same rows again.
    ''' </summary>
    Private mLoaded As Boolean

    ''' <summary>
    ''' Fills the database that Harness.Start created. Exec starts the program first if needed and
    ''' runs each statement in order on the UI thread.
    ''' </summary>
    Public Sub Load()
        If mLoaded Then Exit Sub
        ' The flag is set before the inserts, so if one statement throws, later tests do not retry
        ' and duplicate the rows that did go in.
        mLoaded = True
        ' These are the totals the report tests assert. M_CHECK for the 1st (order 1700, 6
        ' customers, check 1770) equals C001 plus C002, without C003 (1 customer, no bill time).
        ' The row for the 3rd equals C004. Service over the range is 50 + 120 + 90 = 260, and
        ' order amount is 1700 + 900 = 2600. C002 carries a discount line (PriceType D, -100) and
        ' an expense line with no KP type (-80). The 小菜 line of C004 has price 30 but amount 0,
        ' and the VCARDLOG row of V03 falls in October.
        Exec("INSERT INTO xxCODE (CodeType, Code, Dscp, Remark) VALUES ('PayType', '1', '信用卡', ''), ('PayType', '2', '禮券', ''), ('PayType', '3', '悠遊卡', ''), ('PayType', '4', 'LinePay', ''), ('PayType', '5', '外送', '')",
             "INSERT INTO xxCODE (CodeType, Code, Dscp, Remark) VALUES ('VCardLogType', '加值', '儲值', ''), ('VCardLogType', '抵扣', '消費', '')",
             "INSERT INTO SHIFT (ShiftID, ShiftName) VALUES ('1', '早班'), ('2', '晚班')",
             "INSERT INTO RPTTIMESET (ListNo, RptTimeName, TimeB, TimeE) VALUES (1, '午餐', '11:00', '14:00'), (2, '晚餐', '17:00', '21:00')",
             "INSERT INTO TBLAREA (AreaNo, AreaName) VALUES ('1', '一樓'), ('2', '二樓')",
             "INSERT INTO TBLINFO (AreaNo, TblNo, TblName, TblType) VALUES ('1', '1', 'A1', 'A'), ('2', '1', 'B1', 'B')",
             "INSERT INTO MENUTYPE (TypeNo, TypeName, Remark) VALUES (1, '熱炒類', ''), (2, '飲料類', ''), (3, '點心類', '')",
             "INSERT INTO MENUITEM (TypeNo, ItemNo, ItemName, KPType, ItemCode) VALUES (1, 1, '宮保雞丁', 'K1', 'F'), (2, 1, '珍奶', 'K2', 'D'), (3, 1, '小籠包', 'K3', 'F')",
             "INSERT INTO OCHECK (CheckNo, OPDate, CheckDate, BillTime, ShiftID, UserID, CustTotal, OrderAmt, Service, Discount, CheckAmt, CashAmt, PayAmt1, PayAmt2, PayType, Remark) VALUES " &
             "('C001', '2026/11/01', '2026/11/01', '12:10', '1', 'U1', 2, 500, 50, 0, 550, 550, 0, 0, '', ''), " &
             "('C002', '2026/11/01', '2026/11/01', '18:30', '2', 'U2', 4, 1200, 120, 100, 1220, 220, 1000, 0, '1', '員工折扣'), " &
             "('C003', '2026/11/01', '2026/11/01', '', '2', 'U2', 1, 100, 0, 0, 100, 0, 0, 0, '', ''), " &
             "('C004', '2026/11/03', '2026/11/03', '19:00', '2', 'U1', 3, 900, 90, 50, 940, 0, 0, 500, '5', '會員折扣')",
             "INSERT INTO OCHECK (CheckNo, OPDate, CheckDate, BillTime, DelMark, ShiftID, CustTotal, OrderAmt, CheckAmt, CashAmt) VALUES ('C005', '2026/11/03', '2026/11/03', '20:00', 'X', '2', 1, 300, 300, 300)",
             "INSERT INTO ORDERH (OrderPID, CheckNo, TblName, OPDate) VALUES ('P1', 'C001', 'A1', '2026/11/01'), ('P2', 'C002', 'B1', '2026/11/01'), ('P4', 'C004', 'A1', '2026/11/03')",
             "INSERT INTO ORDERI (OPDate, OrderDate, RefCheckNo, RefKPType, TypeNo, ItemNo, ItemName, ItemCode, Price, PriceType, Qty, Amt, Remark) VALUES " &
             "('2026/11/01', '2026/11/01', 'C001', 'K1', 1, 1, '宮保雞丁', 'F', 250, '1', 2, 500, ''), " &
             "('2026/11/01', '2026/11/01', 'C002', 'K1', 1, 1, '宮保雞丁', 'F', 250, '1', 2, 500, ''), " &
             "('2026/11/01', '2026/11/01', 'C002', 'K2', 2, 1, '珍奶', 'D', 100, '1', 3, 300, ''), " &
             "('2026/11/01', '2026/11/01', 'C002', 'K3', 3, 1, '小籠包', 'F', 200, '1', 2, 400, ''), " &
             "('2026/11/01', '2026/11/01', 'C002', 'K1', 9, 9, '折扣', '', -100, 'D', 1, -100, '員工'), " &
             "('2026/11/01', '2026/11/01', 'C002', NULL, 9, 8, '支出-瓦斯', '', -80, '1', 1, -80, ''), " &
             "('2026/11/03', '2026/11/03', 'C004', 'K2', 2, 1, '珍奶', 'D', 100, '1', 3, 300, ''), " &
             "('2026/11/03', '2026/11/03', 'C004', 'K3', 3, 1, '小籠包', 'F', 200, '1', 3, 600, ''), " &
             "('2026/11/03', '2026/11/03', 'C004', 'K3', 3, 2, '小菜', 'F', 30, '1', 1, 0, '')",
             "INSERT INTO M_CHECK (OPDate, OrderAmt, CustTotal, CheckAmt) VALUES ('2026/11/01', 1700, 6, 1770), ('2026/11/03', 900, 3, 940), ('2026/10/15', 400, 2, 420)",
             "INSERT INTO VCARDLOG (CardNo, TxnDate, TxnType, TxnAmt, TxnPoint, Remark, FileDate) VALUES " &
             "('V01', '2026/11/01', '加值', 1000, 10, '儲值1000', '2026/11/01 10:00:00'), " &
             "('V01', '2026/11/03', '抵扣', -300, 3, '消費300', '2026/11/03 19:00:00'), " &
             "('V02', '2026/11/02', '加值', 500, 5, '儲值500', '2026/11/02 10:00:00'), " &
             "('V03', '2026/10/20', '加值', 200, 2, '交易餘額200', '2026/10/20 10:00:00')",
             "INSERT INTO OCHECK (CheckNo, OPDate, CheckDate, BillTime, CustTotal, OrderAmt, CheckAmt, CashAmt) VALUES ('C901', '2026/09/01', '2026/09/01', '12:00', 2, 700, 600, 600)",
             "INSERT INTO OCHECK (CheckNo, OPDate, CheckDate, BillTime, DelMark, CustTotal, CheckAmt) VALUES ('C902', '2026/09/01', '2026/09/01', '13:00', 'X', 1, 0)",
             "INSERT INTO ORDERH (OrderPID, CheckNo, TblName, OPDate) VALUES ('P9', 'C901', '外帶', '2026/09/01')",
             "INSERT INTO ORDERI (OPDate, OrderDate, RefCheckNo, RefKPType, TypeNo, ItemNo, ItemName, Price, PriceType, Qty, Amt) VALUES " &
             "('2026/09/01', '2026/09/01', 'C901', 'K1', 1, 1, '宮保雞丁', 250, '1', 2, 500), " &
             "('2026/09/01', '2026/09/01', 'C901', 'K9', 9, 7, '外帶袋', 200, '1', 1, 200), " &
             "('2026/09/01', '2026/09/01', 'C901', 'K1', 9, 6, 'IC抵扣', -100, '1', 1, -100), " &
             "('2026/09/01', '2026/09/01', 'C902', NULL, 9, 8, '支出-雜項', -50, '1', 1, -50)")
    End Sub
End Module
