Imports System
Imports System.Data
Imports System.Data.Odbc
Imports POSMySQL.GlobalFunctions
Imports POSMySQL.POSControl

''' <summary>
''' Builds a sales report for one shop and date range with one row per receipt and product group,
''' and fills three ByRef tables: the product group columns, the pay type list and the payment
''' totals per transaction. The single function stages sums in temporary tables on the ODBC
''' connection it is given, so every statement must run on that same connection and in order:
''' flexible-product totals first, then the group summary, then the final joins that read them. One
''' filter string is built once and reused in each query that reads OrderTransaction directly. The
''' temporary tables are dropped after the results are read.
''' </summary>
Public Class ReportModule
    Dim objDB As New POSMySQL.POSControl.CDBUtil
    Dim getReport As New POSMySQL.POSControl.GenReports()
    Dim DateTimeUtil As New POSMySQL.GlobalFunctions.MyDateTime

    Public Function SaleReportByGroup2(ByRef ColumnData As DataTable, ByRef PayTypeList As DataTable, ByRef PayTypeData As DataTable, ByVal ViewOption As Integer, ByVal StartDate As String, ByVal EndDate As String, ByVal ShopID As Integer, ByVal TransactionID As Integer, ByVal ComputerID As Integer, ByVal LangID As Integer, ByVal objCnn As OdbcConnection) As DataTable
        Dim Str As String = "", ShopCode As String, CodeMax As Integer, ShopCodeHead As String
        Dim strSQL As String, CurrencyIsThai As Boolean = False, StrOrderBy As String
        Dim objCP As New CPreferences, dtPropertyInfo As DataTable

        ' Row 0 of the property info for ID 1 decides whether the invoice, transaction and payment
        ' tables carry a shop-code suffix.
        dtPropertyInfo = objCP.PropertyInfo(1, objCnn)

        ' When the flag is 1, ShopID is left-padded with zeros to four digits, so 12 becomes
        ' "0012". That value is appended to the OrderTransactionFullTaxInvoice, ordertransaction
        ' and paydetail table names. With four or more digits the loop does not run and no zeros
        ' are added.
        If dtPropertyInfo.Rows(0).Item("ImportDataToCopyTable") = 1 Then
            Dim i As Integer
            ShopCodeHead = ""
            For i = 1 To (4 - Len(ShopID.ToString))
                ShopCodeHead = ShopCodeHead & "0"
            Next
            ShopCode = ShopCodeHead & ShopID.ToString
        Else
            ShopCode = ""
        End If

        ' A single transaction is selected only when both IDs are positive. If either is zero, all
        ' transactions that pass the other filters are kept.
        If TransactionID > 0 And ComputerID > 0 Then
            Str = Str & " AND ( a.TransactionID = " & TransactionID.ToString & " AND a.ComputerID = " & ComputerID.ToString & ")"
        End If

        If ShopID > 0 Then
            Str = Str & " AND a.ShopID IN (" & ShopID.ToString() & ")"
        End If

        ' The dates are pasted into the SQL without quotes, so callers must pass ready-made SQL
        ' date literals. The range is half-open, so a sale on EndDate itself is excluded. If
        ' either date is empty, no date filter is applied.
        If StartDate <> "" And EndDate <> "" Then
            Str = Str & " AND (a.SaleDate >= " & StartDate & " AND a.SaleDate < " & EndDate & ")"
        End If

        StrOrderBy = " a.SaleDate,a.ReceiptYear,a.ReceiptMonth,a.ReceiptID"
        If ViewOption = 2 Then
            StrOrderBy = " s.StaffID,a.SaleDate,a.ReceiptYear,a.ReceiptMonth,a.ReceiptID"
        End If

        ' The pay type list depends only on shop and dates and ignores the transaction filter.
        PayTypeList = getReport.GetSalePayType(ShopID.ToString, StartDate, EndDate, objCnn)

        ' get total flexible
        objDB.sqlExecute("DROP TABLE IF EXISTS DummyFlexibleProducts", objCnn)
        ' The primary key matches the GROUP BY below, so each transaction gets exactly one
        ' flexible total row.
        objDB.sqlExecute("create temporary table DummyFlexibleProducts (TransactionID int, ComputerID int, TotalFlexible decimal(18,4))", objCnn)
        objDB.sqlExecute("ALTER TABLE DummyFlexibleProducts ADD PRIMARY KEY (TransactionID,ComputerID)", objCnn)

        ' Parent flexible lines (ProductSetType 6 or 7) hold the price the customer actually paid
        ' for the whole flexible set.
        strSQL = "select a.TransactionID,a.ComputerID,sum(SalePrice) AS TotalFlexible from OrderTransaction a, OrderDetail b, OrderDiscountDetail c where a.TransactionID=b.TransactionID AND a.ComputerID=b.ComputerID AND b.TransactionID=c.TransactionID AND b.ComputerID=c.ComputerID AND b.OrderDetailID=c.OrderDetailID AND a.ReceiptID > 0 AND b.ProductSetType IN (6,7) " & Str & " group by a.TransactionID,a.ComputerID"
        objDB.sqlExecute("insert into DummyFlexibleProducts " & strSQL, objCnn)

        ' get total retail price of child flexible
        objDB.sqlExecute("DROP TABLE IF EXISTS DummyFlexibleProducts2", objCnn)
        objDB.sqlExecute("create temporary table DummyFlexibleProducts2 (TransactionID int, ComputerID int, TotalChildFlexible decimal(18,4))", objCnn)
        objDB.sqlExecute("ALTER TABLE DummyFlexibleProducts2 ADD PRIMARY KEY (TransactionID,ComputerID)", objCnn)

        ' Child flexible lines (-6 or -7) hold only retail prices, and their sum becomes the
        ' divisor for sharing out the parent's price.
        strSQL = "select a.TransactionID,a.ComputerID,sum(TotalRetailPrice) AS TotalChildFlexible from OrderTransaction a, OrderDetail b, OrderDiscountDetail c where a.TransactionID=b.TransactionID AND a.ComputerID=b.ComputerID AND b.TransactionID=c.TransactionID AND b.ComputerID=c.ComputerID AND b.OrderDetailID=c.OrderDetailID AND a.ReceiptID > 0 AND b.ProductSetType IN (-6,-7) " & Str & " group by a.TransactionID,a.ComputerID"
        objDB.sqlExecute("insert into DummyFlexibleProducts2 " & strSQL, objCnn)

        ' ### Sum by group       
        objDB.sqlExecute("DROP TABLE IF EXISTS DummySaleGroupSummary", objCnn)
        ' The key is one row per transaction and product group, which matches the GROUP BY of the
        ' insert below.
        objDB.sqlExecute("create temporary table DummySaleGroupSummary (TransactionID int, ComputerID int,ProductGroupID int,ProductGroupName varchar(200),Amount decimal(18,4),Price decimal(18,4),RetailPrice decimal(18,4),SalePrice decimal(18,4), MemberDiscount decimal(18,4), StaffDiscount decimal(18,4),CouponDiscount decimal(18,4),VoucherDiscount decimal(18,4),OtherPercentDiscount decimal(18,4),EachProductOtherDiscount decimal(18,4),PricePromotionDiscount decimal(18,4))", objCnn)
        objDB.sqlExecute("ALTER TABLE DummySaleGroupSummary ADD PRIMARY KEY (TransactionID,ComputerID,ProductGroupID)", objCnn)

        strSQL = "select a.TransactionID,a.ComputerID,IF(pg.ProductGroupID is NULL,0,pg.ProductGroupID),IF(pg.ProductGroupName is NULL,'-',pg.ProductGroupName),SUM(b.Amount) AS Amount,SUM(IF(b.ProductSetType >= 0,c.TotalPrice,IF(f2.TotalChildFlexible = 0, f.TotalFlexible,c.TotalRetailPrice*f.TotalFlexible/f2.TotalChildFlexible))) AS Price,SUM(IF(b.ProductSetType >= 0, c.TotalRetailPrice, IF(f2.TotalChildFlexible = 0, f.TotalFlexible,c.TotalRetailPrice*f.TotalFlexible/f2.TotalChildFlexible))) AS RetailPrice, SUM(IF(b.ProductSetType >= 0,c.SalePrice,IF(f2.TotalChildFlexible = 0, f.TotalFlexible,c.TotalRetailPrice*f.TotalFlexible/f2.TotalChildFlexible))) AS SalePrice,SUM(c.MemberDiscount) AS MemberDiscount,SUM(c.StaffDiscount) AS StaffDiscount,SUM(c.CouponDiscount) AS CouponDiscount,SUM(c.VoucherDiscount) AS VoucherDiscount,SUM(c.OtherPercentDiscount) AS OtherPercentDiscount,SUM(c.EachProductOtherDiscount) AS EachProductOtherDiscount,SUM(c.PricePromotionDiscount) AS PricePromotionDiscount from (OrderTransaction a, OrderDetail b, OrderDiscountDetail c) left outer join Products p ON  b.ProductID=p.ProductID left outer join ProductDept pd ON p.ProductDeptID=pd.ProductDeptID left outer join ProductGroup pg ON  pd.ProductGroupID=pg.ProductGroupID left outer join DummyFlexibleProducts f ON a.TransactionID=f.TransactionID AND a.ComputerID=f.ComputerID left outer join DummyFlexibleProducts2 f2 ON a.TransactionID=f2.TransactionID AND a.ComputerID=f2.ComputerID where a.TransactionID=b.TransactionID AND a.ComputerID=b.ComputerID AND b.TransactionID=c.TransactionID AND b.ComputerID=c.ComputerID AND b.OrderDetailID=c.OrderDetailID AND a.ReceiptID > 0 AND b.ProductSetType NOT IN (-1,-3,6,7) " & Str & " GROUP BY a.TransactionID,a.ComputerID,pg.ProductGroupID,pg.ProductGroupName"
        objDB.sqlExecute("insert into DummySaleGroupSummary " & strSQL, objCnn)

        ' Report columns are the groups whose total amount across all transactions is nonzero,
        ' sorted by name.
        strSQL = "select sum(Amount),ProductGroupID,ProductGroupName from DummySaleGroupSummary group by ProductGroupID,ProductGroupName having sum(Amount)<>0 order by ProductGroupName"
        ColumnData = objDB.List(strSQL, objCnn)

        objDB.sqlExecute("DROP TABLE IF EXISTS DummyDocType", objCnn)
        objDB.sqlExecute("create temporary table DummyDocType (DocumentTypeID int, ComputerID int, DocumentTypeHeader varchar(50))", objCnn)
        ' Only document type 11 headers in the requested language are kept, one per computer, to
        ' label full tax invoices.
        objDB.sqlExecute("insert into DummyDocType select DocumentTypeID,ComputerID,DocumentTypeHeader from DocumentType where DocumentTypeID=11 AND langid=" & LangID.ToString, objCnn)

        ' TotalDiscount adds every discount column plus RetailPrice minus Price, so any price
        ' reduction beyond the listed discounts also counts. TransactionKey takes the form
        ' 'T=15:C=2' and matches the key in PayTypeData. The dt.LangID test sits in WHERE, so a
        ' receipt with no DocumentType row in that language is dropped from the result.
        strSQL = "select CONCAT('S=',a.SessionID,':C=',a.CloseComputerID) AS SessionKey,CONCAT('T=',a.TransactionID,':C=',a.ComputerID) AS TransactionKey,a.TransactionID,a.ComputerID,c.ProductGroupID,c.ProductGroupName,a.TransactionStatusID,a.ReceiptID,a.ReceiptMonth,a.ReceiptYear,a.DocType,dt.DocumentTypeHeader,ft.ReceiptID AS FReceiptID,ft.ReceiptMonth AS FReceiptMonth,ft.ReceiptYear AS FReceiptYear,dt1.DocumentTypeHeader AS DocTypeHeader,a.TransactionVATable,a.NoCustomer AS TotalCustomer,a.TransactionVAT,a.TransactionExcludeVAT,a.ServiceCharge,a.ServiceChargeVAT,c.Amount AS Amount,c.Price,c.RetailPrice, c.SalePrice,(c.MemberDiscount+c.StaffDiscount+c.CouponDiscount+c.VoucherDiscount+c.OtherPercentDiscount+c.EachProductOtherDiscount+c.PricePromotionDiscount+(c.RetailPrice-c.Price)) AS TotalDiscount,CONCAT(os.StaffFirstName, ' ',os.StaffLastName) AS OpenStaff,CONCAT(cs.StaffFirstName, ' ',cs.StaffLastName) AS CloseStaff,ss.*,t.RegistrationNumber FROM (OrderTransaction a, DummySaleGroupSummary c) left outer join DocumentType dt ON a.DocType=dt.DocumentTypeID AND (a.CloseComputerID=dt.ComputerID OR a.ShopID=dt.ShopID) left outer join OrderTransactionFullTaxInvoice" & ShopCode & " ft ON a.TransactionID=ft.TransactionID AND a.ComputerID=ft.ComputerID left outer join DummyDocType dt1 ON ft.DocType=dt1.DocumentTypeID AND ft.ComputerID=dt1.ComputerID left outer join Session ss ON a.SessionID=ss.SessionID AND a.CloseComputerID=ss.ComputerID left outer join ComputerName t on a.CloseComputerID=t.ComputerID left outer join staffs os ON ss.OpenStaffID=os.StaffID left outer join staffs cs ON ss.CloseStaffID=cs.StaffID where a.TransactionID=c.TransactionID AND a.ComputerID=c.ComputerID AND a.ReceiptID > 0 AND dt.LangID=" & LangID.ToString & " Order By a.SessionID,a.CloseComputerID,a.ReceiptYear,a.ReceiptMonth,a.ReceiptID"

        ' Totals are grouped by transaction and pay type. The prepaid discount is rounded per
        ' payment row, so 200 at 5 percent gives 10.00. This query uses the same filter string as
        ' the staging queries but no ReceiptID condition.
        PayTypeData = objDB.List("select CONCAT('T=',a.TransactionID,':C=',a.ComputerID) AS TransactionKey,a.TransactionID,a.ComputerID,a.TransactionStatusID,a.DocType,b.PayTypeID,c.PayType AS PayTypeName,SUM(b.Amount) AS TotalPay,SUM(Round(b.Amount*b.PrepaidDiscountPercent/100,2)) AS TotalPayDiscount, sum(paymentVAT) AS TotalVAT, IsSale, IsVAT from ordertransaction" & ShopCode & " a, paydetail" & ShopCode & " b, paytype c where a.transactionid=b.transactionid and a.computerid=b.computerid and b.PayTypeID=c.TypeID " & Str & " group by b.PayTypeID,c.PayType,IsSale,IsVAT,a.TransactionID,a.ComputerID,a.DocType,a.TransactionStatusID order by a.DocType,a.ReceiptYear,a.ReceiptMonth,a.ReceiptID", objCnn)
        ' This must run before the drops below, because it reads DummySaleGroupSummary and
        ' DummyDocType.
        SaleReportByGroup2 = objDB.List(strSQL, objCnn)

        ' Each table is also dropped before it is created, so the next call starts clean even if
        ' these drops are not reached.
        objDB.sqlExecute("DROP TABLE IF EXISTS DummyDocType", objCnn)
        objDB.sqlExecute("DROP TABLE IF EXISTS DummySaleGroupSummary", objCnn)
        objDB.sqlExecute("DROP TABLE IF EXISTS DummyFlexibleProducts", objCnn)
        objDB.sqlExecute("DROP TABLE IF EXISTS DummyFlexibleProducts2", objCnn)
    End Function

End Class
