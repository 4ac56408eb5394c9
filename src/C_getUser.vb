''' <summary>
''' Reads persons for a machine, driven by pending commands in ZFP_CommanManchine, and marks those
''' commands as transmitted. All three functions refill the ZFP_Person table of one shared DataSet
''' through the Mydata adapter, so a table returned by one call is cleared by the next call on the
''' same instance. The two command-driven functions also set AddPersonCardID to a comma-separated
''' list of the card IDs they handled, for example 123,456.
''' </summary>
Public Class C_getUser
    ''' <summary>
    ''' A table exists in this DataSet only after GetDataset first fills it. Until then Tables
    ''' returns Nothing, which is why each Clear is wrapped in a Try.
    ''' </summary>
    Dim ds_ As New DataSet()
    Dim da_ As New Mydata(adoConn, "", "")
    Public Sub New()
    End Sub

    ''' <summary>
    ''' Handles pending commands (statusDel 0, CmdTransTime null) for MachID whose CmdContent starts
    ''' with strComman. The text between the first = and any second = is taken as a card ID. With
    ''' Case_ send, the person must also be linked to the machine in ZFP_Person_Machine; with del,
    ''' the person is looked up alone.
    ''' </summary>
    Public Function getDataBYUser(ByVal MachID As Double, ByVal strComman As String, ByVal Case_ As String) As DataTable
        Dim cmdParts() As String
        Try
            ds_.Tables("ZFP_Person").Clear()
        Catch ex As Exception

        End Try
        Try
            ds_.Tables("ZFP_CommanManchine").Clear()
        Catch ex As Exception

        End Try
        ' Single quotes in strComman are doubled so the value stays inside the quoted LIKE
        ' literal.
        sqlStr = " select  * from ZFP_CommanManchine with(nolock)  Where  statusDel=0 and CmdContent like '" & Replace(strComman, "'", "''") & "%'  and  CmdTransTime is null  and  ZFP_CommanManchine.MachID = " & MachID
        da_.GetDataset(ds_, sqlStr, "ZFP_CommanManchine", False)

        AddPersonCardID = ""
        If (ds_.Tables("ZFP_CommanManchine").Rows.Count > 0) Then

            For Each s As DataRow In ds_.Tables("ZFP_CommanManchine").Rows

                Try
                    ' If the content has no =, cmdParts(1) throws, and the empty Catch skips that
                    ' command, leaving its ID out of AddPersonCardID.
                    cmdParts = Split(s("CmdContent"), "=")
                    If Case_ = "send" Then
                        sqlStr = " SELECT  ZFP_Person.*  FROM  ZFP_Person INNER JOIN  ZFP_Person_Machine ON ZFP_Person.PersonCardID =ZFP_Person_Machine.PersonCardID " &
                                "Where  ZFP_Person.PersonCardID='" & Replace(cmdParts(1), "'", "''") & "' and  ZFP_Person_Machine.MachID = " & MachID
                    End If

                    If Case_ = "del" Then
                        sqlStr = " SELECT  ZFP_Person.*  FROM  ZFP_Person " &
                       "Where  PersonCardID='" & Replace(cmdParts(1), "'", "''") & "'  "
                    End If

                    da_.GetDataset(ds_, sqlStr, "ZFP_Person", False)

                    If AddPersonCardID = "" Then
                        AddPersonCardID = cmdParts(1)
                    Else
                        AddPersonCardID &= "," + cmdParts(1)
                    End If

                Catch ex As Exception

                End Try

            Next
        End If


        ' Every matching pending command is stamped as sent afterwards, including any skipped by
        ' an error above, so none of them will be picked up again.
        Dim cn = New connExecute(0)
        cn.Open()
        cn.sqlStr = "update ZFP_CommanManchine set CmdTransTime = getdate()  Where  statusDel=0 and  CmdContent like '" & Replace(strComman, "'", "''") & "%'   and  CmdTransTime is null and MachID= " & MachID
        cn.cmdConnection()
        cn.ExecuteNonQuery()
        cn.Close()

        ' Can be Nothing when no query has yet created ZFP_Person in the DataSet.
        Return (ds_.Tables("ZFP_Person"))
    End Function

    ''' <summary>
    ''' AddPersonCardID is rebuilt only when a command is pending; otherwise it keeps its value from
    ''' earlier calls.
    ''' </summary>
    Public Function getDataUserAll(ByVal MachID As Double) As DataTable
        Dim cn = New connExecute(0)
        Dim pendingCount As Integer = 0
        cn.Open()
        ' Persons are loaded, and the command is marked sent, only when an 'allsenduser' command
        ' is pending for this machine; otherwise the result is Nothing.
        pendingCount = cn.ExecuteScalar("select  count(*) as C  from ZFP_CommanManchine with(nolock) Where  statusDel=0 and  CmdContent='allsenduser'  and  CmdTransTime is null and MachID= " & MachID & "  ", Nothing)
        If pendingCount > 0 Then
            Try
                ds_.Tables("ZFP_Person").Clear()
            Catch ex As Exception

            End Try
            sqlStr = " SELECT  ZFP_Person.*  FROM ZFP_Person INNER JOIN ZFP_Person_Machine ON ZFP_Person.PersonCardID =ZFP_Person_Machine.PersonCardID " &
                   "Where  ZFP_Person_Machine.MachID = " & MachID
            da_.GetDataset(ds_, sqlStr, "ZFP_Person", False)
            AddPersonCardID = ""
            For Each s As DataRow In ds_.Tables("ZFP_Person").Rows
                If AddPersonCardID = "" Then
                    AddPersonCardID = s("PersonCardID") & ""
                Else
                    AddPersonCardID &= "," & s("PersonCardID") & ""
                End If
            Next
            ' The stamp is applied after the list is built, on the same connection that ran the
            ' count.
            cn.sqlStr = "update ZFP_CommanManchine set CmdTransTime = getdate()  Where  statusDel=0 and  CmdContent='allsenduser'  and  CmdTransTime is null and MachID= " & MachID
            cn.cmdTxt()
            cn.ExecuteNonQuery()
        End If

        cn.Close()

        Return If(pendingCount > 0, ds_.Tables("ZFP_Person"), Nothing)
    End Function

    ''' <summary>
    ''' Reloads every person linked to MachID without reading or updating commands and without
    ''' changing AddPersonCardID.
    ''' </summary>
    Public Function getDataAll_user(ByVal MachID As Double) As DataTable
        Try
            ds_.Tables("ZFP_Person").Clear()
        Catch ex As Exception

        End Try

        sqlStr = " SELECT  ZFP_Person.*  FROM   ZFP_Person INNER JOIN  ZFP_Person_Machine ON ZFP_Person.PersonCardID =ZFP_Person_Machine.PersonCardID " &
                 " Where   ZFP_Person_Machine.MachID = " & MachID
        da_.GetDataset(ds_, sqlStr, "ZFP_Person", False)
        Return (ds_.Tables("ZFP_Person"))
    End Function
End Class
