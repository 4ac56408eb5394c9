Imports System.Data.SqlClient

''' <summary>
''' One SQL Server connection with one command. The SQL text marks its parameters with "?"; the
''' n-th "?" outside a quoted literal takes the value given as "@p" and n in sqlParameter_Value.
''' The command is built from sqlStr and the parameters only when it runs, so they may be set in
''' any order. The connection opens on first use.
''' </summary>
Public Class connExecute
    Public sqlStr As String = ""
    Private ConStr As String = ""
    Private cn As SqlConnection
    Private Params As New List(Of SqlParameter)

    Public Sub New()
    End Sub

    ''' <summary>
    ''' 0 is the program's own database (sqlcon).
    ''' </summary>
    Public Sub New(ByVal Provider As Integer)
    End Sub

    ''' <summary>
    ''' An empty string means the program's own database (sqlcon).
    ''' </summary>
    Public Sub New(ByVal ConnectionString As String)
        ConStr = ConnectionString & ""
    End Sub

    Public Sub Open()
        If cn Is Nothing Then cn = New SqlConnection(If(ConStr = "", sqlcon, ConStr))
        If cn.State <> ConnectionState.Open Then cn.Open()
    End Sub

    Public Sub Close()
        If cn IsNot Nothing Then cn.Close()
    End Sub

    Public Sub cmdTxt()
        Open()
    End Sub

    Public Sub cmdConnection()
        Open()
    End Sub

    Public Sub SqlParameterClear()
        Params.Clear()
    End Sub

    ''' <summary>
    ''' Adds the value, or replaces the one already given under this name. Type codes: NV text,
    ''' NM number, DT and D date and time, VB binary.
    ''' </summary>
    Public Sub sqlParameter_Value(ByVal Name As String, ByVal TypeCode As String, ByVal Value As Object)
        Dim p As New SqlParameter(Name, If(Value Is Nothing, DBNull.Value, Value))
        Select Case TypeCode
            Case "NV" : p.SqlDbType = SqlDbType.NVarChar
            Case "NM" : p.SqlDbType = SqlDbType.Float
            Case "DT", "D" : p.SqlDbType = SqlDbType.DateTime
            Case "VB" : p.SqlDbType = SqlDbType.VarBinary
        End Select
        Params.RemoveAll(Function(x) x.ParameterName = Name)
        Params.Add(p)
    End Sub

    Public Function ExecuteNonQuery() As Integer
        Return NewCommand(sqlStr).ExecuteNonQuery()
    End Function

    ''' <summary>
    ''' An empty sql runs sqlStr.
    ''' </summary>
    Public Function ExecuteScalar(ByVal sql As String, ByVal Parameters As IDataParameter()) As Object
        Return NewCommand(If(sql = "", sqlStr, sql)).ExecuteScalar()
    End Function

    Public Function ExecuteReader(ByVal sql As String, ByVal Parameters As IDataParameter(), ByVal Behavior As CommandBehavior) As IDataReader
        Return NewCommand(sql).ExecuteReader(Behavior)
    End Function

    ''' <summary>
    ''' The rows are read to the end, so the connection is free again when this returns.
    ''' </summary>
    Public Function GetDataTable(ByVal sql As String, ByVal Parameters As IDataParameter(), ByVal Behavior As CommandBehavior) As DataTable
        Dim dt As New DataTable
        Using dr As IDataReader = NewCommand(sql).ExecuteReader(Behavior)
            dt.Load(dr)
        End Using
        Return dt
    End Function

    ''' <summary>
    ''' Turns each "?" outside quotes into @p1, @p2, ... and binds the values of those names.
    ''' </summary>
    Private Function NewCommand(ByVal sql As String) As SqlCommand
        Open()
        Dim text As New System.Text.StringBuilder
        Dim inQuote As Boolean = False
        Dim n As Integer = 0
        For Each c As Char In sql & ""
            If c = "'"c Then inQuote = Not inQuote
            If c = "?"c AndAlso Not inQuote Then
                n += 1
                text.Append("@p" & n)
            Else
                text.Append(c)
            End If
        Next
        Dim cmd As New SqlCommand(text.ToString, cn)
        For i As Integer = 1 To n
            Dim name As String = "@p" & i
            Dim p As SqlParameter = Params.Find(Function(x) x.ParameterName = name)
            If p IsNot Nothing Then cmd.Parameters.Add(CType(CType(p, ICloneable).Clone, SqlParameter))
        Next
        Return cmd
    End Function
End Class
