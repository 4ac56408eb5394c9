' Edits and tests the SQL Server connection settings kept in ConfigBosch.cfg beside the
' executable. LoadConfig fills the four text boxes from the file when the form loads. Button1
' writes them back and ends the application, with user and password encrypted behind a "#" marker.
' Button3 tests a connection using the current box values. Reader and writer must keep the same
' line order: type, server, database, user, password.
Imports System.IO

Public Class frmConfigBosch

    Private Sub frmConfig_Load(sender As Object, e As EventArgs) Handles MyBase.Load
        Call LoadConfig()
    End Sub
    Public Sub LoadConfig()
        ' If the file is missing or has too few lines, the exception is swallowed. The remaining
        ' fields stay as far as they were filled, and the file is closed.
        Dim fsFile As FileStream = Nothing
        Try
            fsFile = New FileStream(Application.StartupPath + "\ConfigBosch.cfg", FileMode.Open, FileAccess.Read)
            Dim Sreader As New StreamReader(fsFile)
            Dim configLine As String
            ' The first line holds the plug-in type written by Button1 and is discarded here.
            configLine = Sreader.ReadLine
            configLine = Sreader.ReadLine
            zkServer.Text = configLine
            configLine = Sreader.ReadLine
            zkDatabase.Text = configLine
            configLine = Sreader.ReadLine
            ' A leading "#" marks a value that Button1 encrypted; it is stripped before
            ' decrypting, and unmarked lines are shown as they are.
            If configLine.StartsWith("#") AndAlso configLine.Length > 0 Then
                Dim an As MyCrypt
                an = New MyCrypt
                configLine = configLine.Substring(1)
                configLine = an.Decrypt(configLine, "lanvavia")
            End If
            zkUser.Text = configLine
            configLine = Sreader.ReadLine
            If configLine.StartsWith("#") AndAlso configLine.Length > 0 Then
                Dim an As MyCrypt
                an = New MyCrypt
                configLine = configLine.Substring(1)
                configLine = an.Decrypt(configLine, "lanvavia")
            End If
            zkPWD.Text = configLine

            Sreader.Close()
            fsFile.Close()
        Catch ex As Exception
            If fsFile IsNot Nothing Then fsFile.Close()
        End Try
    End Sub

    Private Sub Button1_Click_1(sender As Object, e As EventArgs) Handles Button1.Click

        Dim dataS As String = zkServer.Text
        Dim dataDB As String = zkDatabase.Text
        Dim dataU As String = zkUser.Text
        ' Only the password is trimmed before saving; the other values are written exactly as
        ' typed.
        Dim dataP As String = zkPWD.Text.Trim

        adoConn = 1
        Try
            If System.IO.File.Exists(Application.StartupPath + "\ConfigBosch.cfg") = True Then
                System.IO.File.Delete(Application.StartupPath + "\ConfigBosch.cfg")
            End If
        Catch ex As Exception
        End Try
        ' สร้างไฟล์  
        Dim fs As FileStream = New FileStream(Application.StartupPath + "\ConfigBosch.cfg", FileMode.Create, System.IO.FileAccess.Write, System.IO.FileShare.Read)
        Dim sw As StreamWriter = New StreamWriter(fs)

        sw.WriteLine("1") ' plug in type
        sw.WriteLine(dataS) 'server
        sw.WriteLine(dataDB) 'DBname
        ' An empty user or password is written as an empty line without "#", so LoadConfig reads
        ' it back as plain empty text.
        If dataU.Length > 0 Then
            Dim an As MyCrypt
            an = New MyCrypt
            dataU = an.Encrypt(dataU)
            dataU = "#" + dataU
        End If
        sw.WriteLine(dataU) 'User
        If dataP.Length > 0 Then
            Dim an As MyCrypt
            an = New MyCrypt
            dataP = an.Encrypt(dataP)
            dataP = "#" + dataP
        End If
        sw.WriteLine(dataP) 'pass
        sw.Close()
        fs.Close()

        MessageBox.Show("บันทึกเสร็จเรียบร้อย เข้าโปรแกรมใหม่", "การติดตั้งค่า", MessageBoxButtons.OK, MessageBoxIcon.Information)
        End
    End Sub

    Private Sub Button2_Click(sender As Object, e As EventArgs) Handles Button2.Click
        Me.Close()
    End Sub

    Private Sub Button3_Click(sender As Object, e As EventArgs) Handles Button3.Click
        Try
            Dim sqlVersion As String
            ' Uses the plain text box values, not the saved file, and stores the string in the
            ' shared sqlcon, which keeps it after the test.
            sqlcon = "server=" + zkServer.Text + ";database=" + zkDatabase.Text + ";uid=" + zkUser.Text + ";pwd=" + zkPWD.Text
            Dim conn As New SqlClient.SqlConnection(sqlcon)
            conn.Open()
            Dim comm As SqlClient.SqlCommand
            comm = conn.CreateCommand
            comm.CommandText = "SELECT SERVERPROPERTY('ProductVersion') AS 'ProductVersion'"
            sqlVersion = comm.ExecuteScalar & ""
            conn.Close()
            ' Val reads the leading number of the version, so "10.50.1600.1" gives 10.5 and
            ' passes, while "9.00.5000" gives 9 and is rejected.
            If Val(sqlVersion) < 10 Then  '10.02770.xx
                MessageBox.Show("ไม่สามารถใช้กับ SQL Server ที่ต่ำกว่า SQL 2008 ได้", "Alert", MessageBoxButtons.OK, MessageBoxIcon.None)
                Exit Sub
            End If
            MessageBox.Show("Connection Success", "Success", MessageBoxButtons.OK, MessageBoxIcon.None)
        Catch ex As Exception
            MessageBox.Show("Connect Fail", "Error", MessageBoxButtons.OK, MessageBoxIcon.Error)
        End Try
    End Sub
End Class
