Imports System.Data
Imports System.Data.Odbc

Namespace POSControl
    Public Class CPreferences
        ' The row of the Property table with that ID.
        Public Function PropertyInfo(ByVal PropertyID As Integer, ByVal objCnn As OdbcConnection) As DataTable
            PropertyInfo = New DataTable
            ' ODBC binds each "?" by position, so the name given to the parameter only labels it.
            Using objCmd As New OdbcCommand("select * from Property where PropertyID = ?", objCnn)
                objCmd.Parameters.AddWithValue("PropertyID", PropertyID)
                Using objAdapter As New OdbcDataAdapter(objCmd)
                    ' With no property of that ID the table has its columns but no rows, so
                    ' callers must check Rows.Count first.
                    objAdapter.Fill(PropertyInfo)
                End Using
            End Using
        End Function
    End Class
End Namespace
