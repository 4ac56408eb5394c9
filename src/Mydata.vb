Imports System.Data.SqlClient

''' <summary>
''' Reads query results into a DataSet from the program's own database (sqlcon). Each call opens
''' and closes its own connection.
''' </summary>
Public Class Mydata
    ''' <summary>
    ''' adoType is the plug-in type of ConfigBosch.cfg (1 = SQL Server). The two strings are not
    ''' used by any caller.
    ''' </summary>
    Public Sub New(ByVal adoType As Byte, ByVal s1 As String, ByVal s2 As String)
    End Sub

    ''' <summary>
    ''' Adds the rows to ds.Tables(tableName), creating it when absent. On a failed query the table
    ''' is still there, empty, so callers can read its rows.
    ''' </summary>
    Public Sub GetDataset(ByVal ds As DataSet, ByVal sql As String, ByVal tableName As String, Optional ByVal flag As Boolean = False)
        Try
            Using da As New SqlDataAdapter(sql, sqlcon)
                da.Fill(ds, tableName)
            End Using
        Catch ex As Exception
            If Not ds.Tables.Contains(tableName) Then ds.Tables.Add(tableName)
        End Try
    End Sub
End Class
