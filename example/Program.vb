Imports System.Data
Imports System.Data.Odbc
Imports MajorReports.talraRex

' dotnet run --project example -- StartDate EndDate ShopID   (dates as yyyyMMdd, end date excluded)
Module Program
    ''' <summary>
    ''' Needs three arguments, the third an integer; POS_ODBC, when set, replaces the built-in
    ''' connection string.
    ''' </summary>
    Sub Main(ByVal args() As String)
        Dim objCnn As New OdbcConnection(If(Environment.GetEnvironmentVariable("POS_ODBC"), "Driver={MariaDB Unicode};Server=127.0.0.1;Port=3307;Database=pos;User=root"))
        ' The three side tables start as Nothing and are read after the report call, which must
        ' have set them.
        Dim ColumnData As DataTable = Nothing, PayTypeList As DataTable = Nothing, PayTypeData As DataTable = Nothing, dtReport As DataTable
        objCnn.Open()
        ' The zero after the shop and the final 1 sit where the tests' Report helper passes
        ' TransactionID and LangID.
        dtReport = New ReportModule().SaleReportByGroup2(ColumnData, PayTypeList, PayTypeData, 1, args(0), args(1), CInt(args(2)), 0, 0, 1, objCnn)
        objCnn.Close()
        dtReport.TableName = "Report" : ColumnData.TableName = "ColumnData" : PayTypeList.TableName = "PayTypeList" : PayTypeData.TableName = "PayTypeData"
        ' Each table prints as a "==" title, a tab-separated row of column names, then one
        ' tab-separated line per row.
        For Each dt As DataTable In {dtReport, ColumnData, PayTypeList, PayTypeData}
            Console.WriteLine("== " & dt.TableName)
            Console.WriteLine(String.Join(vbTab, dt.Columns.Cast(Of DataColumn)().Select(Function(c) c.ColumnName)))
            For Each dr As DataRow In dt.Rows
                Console.WriteLine(String.Join(vbTab, dr.ItemArray))
            Next
        Next
    End Sub
End Module
