' Picks up pending commands for one machine and marks them as sent. getCommand loads the unsent,
' undeleted rows of ZFP_CommanManchine whose CmdContent matches the given LIKE pattern into ds_.
' It then sets CmdTransTime on each loaded row, and callers read the commands from ds_ afterwards.
Imports System.Data.SqlClient
Imports System.Data.OleDb
Public Class C_CommandEhome
    ''' <summary>
    ''' Kept across calls; getCommand empties its tables before each load.
    ''' </summary>
    Public ds_ As New DataSet
    Dim da_ As New Mydata(adoConn, "", "")

    Sub getCommand(MachID As Double, strComman As String)
        Dim cn As connExecute
        Try
            ' The table does not exist before the first load, so the lookup returns Nothing and
            ' the resulting exception is swallowed.
            ds_.Tables("ZFP_Person").Clear()
        Catch ex As Exception
        End Try
        Try
            ds_.Tables("ZFP_CommanManchine").Clear()
        Catch ex As Exception
        End Try

        ' Doubling single quotes keeps the value inside the SQL literal; % and _ still act as LIKE
        ' wildcards.
        Dim safeComman As String = Replace(strComman, "'", "''")
        sqlStr = " select  * from ZFP_CommanManchine with(nolock)  Where  statusDel=0 and CmdContent like '" & safeComman & "'  and  CmdTransTime is null  and  ZFP_CommanManchine.MachID = " & MachID
        da_.GetDataset(ds_, sqlStr, "ZFP_CommanManchine", False)

        cn = New connExecute(0)
        cn.Open()
        ' Only the rows just loaded are marked, each by its Cmd_ID, so a matching row inserted after
        ' the select stays pending.
        cn.sqlStr = "update ZFP_CommanManchine set CmdTransTime = getdate()  Where  statusDel=0 and  CmdContent like '" & safeComman & "'   and  CmdTransTime is null and MachID= " & MachID & " and Cmd_ID=?"
        cn.cmdConnection()
        Try
            For Each r As DataRow In ds_.Tables("ZFP_CommanManchine").Rows
                ' Binds the current row's Cmd_ID to the ? placeholder, reusing one command for
                ' every row.
                cn.sqlParameter_Value("@p1", "NM", r("Cmd_ID"))
                cn.ExecuteNonQuery()
            Next
        Finally
            ' Finally closes the connection even when one of the updates throws.
            cn.Close()
        End Try

    End Sub

End Class
