Imports System.Data
Imports System.Data.Odbc

Namespace POSControl
    Public Class GenReports
        ' The pay types that the receipts of the shop (when its ID is above 0) and the period (when both dates are given, end date excluded) were paid with.
        Public Function GetSalePayType(ByVal ShopID As String, ByVal StartDate As String, ByVal EndDate As String, ByVal objCnn As OdbcConnection) As DataTable
            Dim strSQL As String
            Using objCmd As New OdbcCommand()
                ' Payments are matched to receipts on TransactionID and ComputerID together, and
                ' ReceiptID > 0 leaves out transactions that carry no receipt number.
                strSQL = "select distinct b.PayTypeID,c.PayType AS PayTypeName from OrderTransaction a, PayDetail b, PayType c where a.TransactionID=b.TransactionID AND a.ComputerID=b.ComputerID AND b.PayTypeID=c.TypeID AND a.ReceiptID > 0"
                ' CInt throws on text that is not a number; a ShopID of 0 or less keeps every
                ' shop.
                If CInt(ShopID) > 0 Then
                    strSQL = strSQL & " AND a.ShopID = ?"
                    objCmd.Parameters.AddWithValue("ShopID", CInt(ShopID))
                End If
                ' Only both dates together narrow the period; with one missing, neither is
                ' applied.
                If StartDate <> "" And EndDate <> "" Then
                    strSQL = strSQL & " AND a.SaleDate >= ? AND a.SaleDate < ?"
                    ' Parameters are added in the order their "?" marks appear, because ODBC binds
                    ' by position: shop 1 with 20261201 and 20261216 binds ShopID, StartDate,
                    ' EndDate.
                    objCmd.Parameters.AddWithValue("StartDate", StartDate)
                    objCmd.Parameters.AddWithValue("EndDate", EndDate)
                End If
                ' The sort clause goes on last so it follows whichever filters were added.
                objCmd.CommandText = strSQL & " order by b.PayTypeID"
                objCmd.Connection = objCnn
                GetSalePayType = New DataTable
                Using objAdapter As New OdbcDataAdapter(objCmd)
                    objAdapter.Fill(GetSalePayType)
                End Using
            End Using
        End Function
    End Class
End Namespace
