Imports System.Data
Imports System.Data.Odbc
Imports System.Globalization
Imports MajorReports.talraRex
Imports Xunit

' Runs against the database that db/start.sh starts; the tests of one class run one at a time.
Public Class ReportTests
    Implements IDisposable

    Dim objCnn As New OdbcConnection(If(Environment.GetEnvironmentVariable("POS_ODBC"), "Driver={MariaDB Unicode};Server=127.0.0.1;Port=3307;Database=pos;User=root"))
    ''' <summary>
    ''' Each Report call sets these, so assertions on them refer to the latest report.
    ''' </summary>
    Dim ColumnData, PayTypeList, PayTypeData As DataTable
    ''' <summary>
    ''' xUnit builds a new instance for every test, so IDs restart at 1 in each.
    ''' </summary>
    Dim PayDetailID As Integer

    ''' <summary>
    ''' Every test starts from emptied tables plus fixed rows: product 3 has NULL where products 1
    ''' and 2 have their department, which is why it later reports under group 0 named "-".
    ''' </summary>
    Public Sub New()
        objCnn.Open()
        Clear()
        Exec("insert into Property values (1,0);insert into ProductGroup values (1,'Food'),(2,'Drinks');insert into ProductDept values (1,1),(2,2);" &
             "insert into Products values (1,1),(2,2),(3,NULL);insert into PayType values (1,'Cash',1,0),(2,'Card',1,0),(3,'Voucher',1,0);" &
             "insert into DocumentType values (8,1,1,1,'Receipt'),(8,1,1,2,'Receipt EN'),(11,1,1,1,'Tax invoice'),(11,1,1,2,'Tax invoice EN');" &
             "insert into Session values (1,1,1,2);insert into Staffs values (1,'Ann','Lee'),(2,'Bob','Kim');insert into ComputerName values (1,'REG-1')")
    End Sub

    ''' <summary>
    ''' Cleaning again here keeps one test's rows and copy tables out of the next.
    ''' </summary>
    Public Sub Dispose() Implements IDisposable.Dispose
        Clear()
        objCnn.Close()
    End Sub

    Sub Clear()
        For Each strTable As String In "Property,ProductGroup,ProductDept,Products,PayType,DocumentType,Session,Staffs,ComputerName,OrderTransaction,OrderDetail,OrderDiscountDetail,OrderTransactionFullTaxInvoice,PayDetail".Split(",")
            Exec("delete from " & strTable)
        Next
        ' The copy tables are dropped, not emptied, so the tax-invoice test's "create table"
        ' succeeds on its next run.
        Exec("drop table if exists OrderTransactionFullTaxInvoice0001;drop table if exists ordertransaction0001;drop table if exists paydetail0001")
    End Sub

    ''' <summary>
    ''' Each ";" part runs as its own command and gets all Values bound by position, so strings
    ''' passed with values hold a single statement.
    ''' </summary>
    Sub Exec(ByVal strSQL As String, ByVal ParamArray Values() As Object)
        For Each strPart As String In strSQL.Split(";")
            Using objCmd As New OdbcCommand(strPart, objCnn)
                For Each objValue As Object In Values
                    objCmd.Parameters.AddWithValue("", objValue)
                Next
                objCmd.ExecuteNonQuery()
            End Using
        Next
    End Sub

    Sub Receipt(ByVal TransactionID As Integer, ByVal ShopID As Integer, ByVal SaleDate As String, ByVal ReceiptID As Integer)
        ' ComputerID is fixed at 1, giving keys such as "T=1:C=1"; a ReceiptID of 0 marks a
        ' transaction the report skips.
        Exec("insert into OrderTransaction values (?,1,?,?,?,12,2026,8,2,1,1,2,0,0,0,0,0)", TransactionID, ShopID, SaleDate, ReceiptID)
    End Sub

    Sub Line(ByVal TransactionID As Integer, ByVal OrderDetailID As Integer, ByVal ProductID As Integer, ByVal ProductSetType As Integer, ByVal Amount As Decimal, ByVal RetailPrice As Decimal, ByVal SalePrice As Decimal)
        Exec("insert into OrderDetail values (?,1,?,?,?,?)", TransactionID, OrderDetailID, ProductID, ProductSetType, Amount)
        ' The discount row stores RetailPrice minus SalePrice: 100 and 90 give the 10 that shows
        ' as TotalDiscount.
        Exec("insert into OrderDiscountDetail values (?,1,?,?,?,?,0,0,0,0,?,0,0)", TransactionID, OrderDetailID, RetailPrice, RetailPrice, SalePrice, RetailPrice - SalePrice)
    End Sub

    Sub Pay(ByVal TransactionID As Integer, ByVal PayTypeID As Integer, ByVal Amount As Decimal)
        ' PayDetailID keeps each payment row's ID distinct within the test.
        PayDetailID += 1
        Exec("insert into PayDetail values (?,?,1,?,?,0,0)", PayDetailID, TransactionID, PayTypeID, Amount)
    End Sub

    Function Report(ByVal StartDate As String, ByVal EndDate As String, ByVal ShopID As Integer, Optional ByVal TransactionID As Integer = 0, Optional ByVal LangID As Integer = 1) As DataTable
        Report = New ReportModule().SaleReportByGroup2(ColumnData, PayTypeList, PayTypeData, 1, StartDate, EndDate, ShopID, TransactionID, 1, LangID, objCnn)
    End Function

    ' The rows of a table as "value|value|…", decimals without trailing zeros.
    Function Cells(ByVal dt As DataTable, ByVal ParamArray Columns() As String) As String()
        Cells = dt.Rows.Cast(Of DataRow)().Select(Function(r) String.Join("|", Columns.Select(Function(c) If(TypeOf r(c) Is Decimal, CDec(r(c)).ToString("0.##", CultureInfo.InvariantCulture), r(c).ToString())))).ToArray()
    End Function

    <Fact>
    Public Sub ReportsReceiptsByGroupWithTheirPayments()
        ' Receipt 1 sells 2 Food at 100 cut to 90 and 1 Drinks at 30, paid 100 cash and 20 card;
        ' receipt 2 sells 1 Food at 50, paid 20 and 30 cash.
        Receipt(1, 1, "20261201", 1) : Line(1, 1, 1, 0, 2, 100, 90) : Line(1, 2, 2, 0, 1, 30, 30) : Pay(1, 1, 100) : Pay(1, 2, 20)
        Receipt(2, 1, "20261215", 2) : Line(2, 1, 1, 0, 1, 50, 50) : Pay(2, 1, 20) : Pay(2, 1, 30)
        Dim dtReport As DataTable = Report("20261201", "20261216", 1)
        ' Quantities add up per group: Food 2 + 1 = 3, Drinks 1.
        Assert.Equal({"Drinks|1", "Food|3"}, Cells(ColumnData, "ProductGroupName", "sum(Amount)"))
        Assert.Equal({"1|Cash", "2|Card"}, Cells(PayTypeList, "PayTypeID", "PayTypeName"))
        ' Payments of one type on one receipt are summed: 20 + 30 cash gives 50 for transaction 2.
        Assert.Equal({"T=1:C=1|Card|20", "T=1:C=1|Cash|100", "T=2:C=1|Cash|50"}, Cells(PayTypeData, "TransactionKey", "PayTypeName", "TotalPay").OrderBy(Function(s) s))
        Assert.Equal({"T=1:C=1|Drinks|1|30|30|0|Receipt|Ann Lee|Bob Kim", "T=1:C=1|Food|2|100|90|10|Receipt|Ann Lee|Bob Kim", "T=2:C=1|Food|1|50|50|0|Receipt|Ann Lee|Bob Kim"},
                     Cells(dtReport, "TransactionKey", "ProductGroupName", "Amount", "Price", "SalePrice", "TotalDiscount", "DocumentTypeHeader", "OpenStaff", "CloseStaff").OrderBy(Function(s) s))
    End Sub

    <Fact>
    Public Sub KeepsToThePeriodShopReceiptsAndTransactionAsked()
        ' Only receipt 1 qualifies: 2 falls on the excluded end date, 3 is in shop 2, and 4 has
        ' receipt number 0.
        Receipt(1, 1, "20261201", 1) : Receipt(2, 1, "20261216", 2) : Receipt(3, 2, "20261202", 3) : Receipt(4, 1, "20261203", 0)
        For intID As Integer = 1 To 4
            ' Math.Min gives receipt 1 cash, receipt 2 card, and receipts 3 and 4 voucher.
            Line(intID, 1, 1, 0, 1, 10, 10) : Pay(intID, Math.Min(intID, 3), 10)
        Next
        Assert.Equal({"T=1:C=1"}, Cells(Report("20261201", "20261216", 1), "TransactionKey"))
        Assert.Equal({"1"}, Cells(PayTypeList, "PayTypeID"))
        ' Without dates shop 1 keeps receipts 1 and 2, while 4 stays out for its receipt number of
        ' 0.
        Assert.Equal({"T=1:C=1", "T=2:C=1"}, Cells(Report("", "", 1), "TransactionKey"))
        Assert.Equal({"1", "2"}, Cells(PayTypeList, "PayTypeID"))
        ' Shop 0 with transaction 3 returns that transaction alone.
        Assert.Equal({"T=3:C=1"}, Cells(Report("", "", 0, TransactionID:=3), "TransactionKey"))
    End Sub

    <Fact>
    Public Sub SharesAFlexibleSetOverItsChildrenAndCountsProductsWithoutGroupUnderDash()
        Receipt(1, 1, "20261201", 1)
        ' The set line (type 6, sale 120) spreads its price over its -6 children by retail price,
        ' 60 and 100: 120 × 60 / 160 = 45 and 120 × 100 / 160 = 75; the set line itself gets no
        ' row, and only the plain product-3 line shows under "-".
        Line(1, 1, 3, 6, 1, 0, 120) : Line(1, 2, 1, -6, 1, 60, 0) : Line(1, 3, 2, -6, 1, 100, 0) : Line(1, 4, 3, 0, 1, 5, 5)
        Assert.Equal({"0|-|5|5", "1|Food|45|45", "2|Drinks|75|75"}, Cells(Report("20261201", "20261216", 1), "ProductGroupID", "ProductGroupName", "Price", "SalePrice").OrderBy(Function(s) s))
    End Sub

    <Fact>
    Public Sub ReadsTaxInvoiceAndPaymentsFromTheShopsCopyTables()
        ' Switching the property to copy tables makes the report read the per-shop tables with
        ' suffix 0001.
        Exec("update Property set ImportDataToCopyTable=1;create table OrderTransactionFullTaxInvoice0001 like OrderTransactionFullTaxInvoice;create table ordertransaction0001 like OrderTransaction;create table paydetail0001 like PayDetail")
        Receipt(1, 1, "20261201", 1) : Line(1, 1, 1, 0, 1, 40, 40) : Pay(1, 2, 40)
        ' The copy payment is type 1 while the main PayDetail row is type 2, so "Cash" at 206
        ' proves payments come from the copy; the tax invoice supplies FReceiptID 7 and document
        ' type 11.
        Exec("insert into ordertransaction0001 select * from OrderTransaction;insert into paydetail0001 values (1,1,1,1,40,0,0);insert into OrderTransactionFullTaxInvoice0001 values (1,1,7,12,2026,11)")
        ' LangID 2 selects the "EN" headers for both the tax invoice and the receipt.
        Assert.Equal({"7|Tax invoice EN|Receipt EN"}, Cells(Report("20261201", "20261216", 1, LangID:=2), "FReceiptID", "DocTypeHeader", "DocumentTypeHeader"))
        Assert.Equal({"T=1:C=1|Cash|40"}, Cells(PayTypeData, "TransactionKey", "PayTypeName", "TotalPay"))
    End Sub

    <Fact>
    Public Sub GivesTwoTerminalsRunningAtOnceTheirOwnReports()
        Receipt(1, 1, "20261201", 1) : Line(1, 1, 1, 0, 1, 10, 10) : Receipt(2, 2, "20261201", 2) : Line(2, 1, 2, 0, 1, 20, 20)
        Dim objCnns() As OdbcConnection = {New OdbcConnection(objCnn.ConnectionString), New OdbcConnection(objCnn.ConnectionString)}
        objCnns(0).Open() : objCnns(1).Open()
        ' Each shop runs 20 reports at once on its own connection; Distinct collapses identical
        ' results, so a single element shows every run matched.
        Dim objRuns = {1, 2}.Select(Function(intShop) Task.Run(Function() Enumerable.Range(1, 20).Select(Function(i) String.Join(",", Cells(New ReportModule().SaleReportByGroup2(Nothing, Nothing, Nothing, 1, "", "", intShop, 0, 0, 1, objCnns(intShop - 1)), "TransactionKey", "Price"))).Distinct().ToArray())).ToArray()
        Assert.Equal({"T=1:C=1|10"}, objRuns(0).Result)
        Assert.Equal({"T=2:C=1|20"}, objRuns(1).Result)
        objCnns(0).Close() : objCnns(1).Close()
    End Sub
End Class
