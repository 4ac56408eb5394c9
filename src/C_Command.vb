''' <summary>
''' Loads a machine's pending commands (statusDel 0, CmdTransTime null, CmdContent matching a LIKE
''' pattern) into the ZFP_CommanManchine table of the public ds_. It then stamps each loaded row's
''' CmdTransTime with the server time, one update per Cmd_ID, so a later call no longer returns it.
''' Each call empties the table first, so callers reading ds_ see only the latest result. getCommand
''' matches strComman as given, while getCommandByUser wraps it in % and so finds it anywhere in
''' CmdContent.
''' </summary>
Public Class C_Command
    Public ds_ As New Data.DataSet()
    Dim da_ As Mydata = New Mydata(adoConn, "", "")
    Public Sub getCommand(ByVal MachID As Double, ByVal strComman As String)
        ' On the first call ds_ has no such table, so the indexer yields Nothing and Clear throws;
        ' the empty Catch lets the call go on.
        Try : ds_.Tables("ZFP_Person").Clear() : Catch ex As Exception : End Try
        Try : ds_.Tables("ZFP_CommanManchine").Clear() : Catch ex As Exception : End Try

        ' Doubling single quotes keeps strComman inside the SQL literal, so O'K becomes 'O''K'.
        ' With no % added, OPEN matches only OPEN unless the caller puts wildcards in.
        sqlStr = " select  * from ZFP_CommanManchine with(nolock) " & _
                 " Where  statusDel=0 and CmdContent like '" & Replace(strComman, "'", "''") & "'  and  CmdTransTime is null " & _
                 " and  ZFP_CommanManchine.MachID = " & MachID

        da_.GetDataset(ds_, sqlStr, "ZFP_CommanManchine")
        Dim cn As connExecute = New connExecute()
        cn.Open()
        ' Only the rows just loaded are stamped with CmdTransTime, each by its Cmd_ID, so a
        ' matching row inserted after the select stays for the next call.
        cn.sqlStr = "update ZFP_CommanManchine set CmdTransTime = getdate() " & _
                      " Where  statusDel=0 and  CmdContent like '" & Replace(strComman, "'", "''") & "' and  CmdTransTime is null and MachID= " & MachID & " and Cmd_ID=?"

        cn.cmdConnection()
        ' An error stops the stamping of later rows and is swallowed; those rows stay pending, and
        ' cn is still closed below.
        Try
            For Each r As Data.DataRow In ds_.Tables("ZFP_CommanManchine").Rows
                ' Each pass binds that row's Cmd_ID to the ? placeholder and runs the same command
                ' again.
                cn.sqlParameter_Value("@p1", "NM", r("Cmd_ID"))
                cn.ExecuteNonQuery()
            Next
        Catch ex As Exception
        End Try
        cn.Close()
    End Sub
    Public Sub getCommandByUser(ByVal MachID As Double, ByVal strComman As String)
        Try : ds_.Tables("ZFP_CommanManchine").Clear() : Catch ex As Exception : End Try
        ' Here OPEN also matches REOPEN DOOR.
        sqlStr = " select  * from ZFP_CommanManchine with(nolock) " & _
                 " Where  statusDel=0 and CmdContent like '%" & Replace(strComman, "'", "''") & "%'  and  CmdTransTime is null " & _
                 " and  ZFP_CommanManchine.MachID = " & MachID

        da_.GetDataset(ds_, sqlStr, "ZFP_CommanManchine")
        Dim cn As connExecute = New connExecute()
        cn.Open()
        ' As in getCommand, only the rows just loaded are stamped.
        cn.sqlStr = "update ZFP_CommanManchine set CmdTransTime = getdate() " & _
                      " Where  statusDel=0 and  CmdContent like '%" & Replace(strComman, "'", "''") & "%' and  CmdTransTime is null and MachID= " & MachID & " and Cmd_ID=?"

        cn.cmdConnection()
        Try
            For Each r As Data.DataRow In ds_.Tables("ZFP_CommanManchine").Rows
                cn.sqlParameter_Value("@p1", "NM", r("Cmd_ID"))
                cn.ExecuteNonQuery()
            Next
        Catch ex As Exception
        End Try
        cn.Close()
    End Sub
End Class
