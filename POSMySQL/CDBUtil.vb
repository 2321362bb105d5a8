Imports System.Data
Imports System.Data.Odbc

Namespace POSControl
    Public Class CDBUtil
        ''' <summary>
        ''' Runs a statement that returns no rows on the caller's connection, which must already be
        ''' open and is left open.
        ''' </summary>
        Public Sub sqlExecute(ByVal strSQL As String, ByVal objCnn As OdbcConnection)
            Using objCmd As New OdbcCommand(strSQL, objCnn)
                objCmd.ExecuteNonQuery()
            End Using
        End Sub

        ''' <summary>
        ''' Returns every row the query yields in a new table; an empty result still brings its
        ''' columns.
        ''' </summary>
        Public Function List(ByVal strSQL As String, ByVal objCnn As OdbcConnection) As DataTable
            List = New DataTable
            Using objAdapter As New OdbcDataAdapter(strSQL, objCnn)
                objAdapter.Fill(List)
            End Using
        End Function
    End Class
End Namespace
