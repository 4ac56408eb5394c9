' Deletes, on the device session m_lUserID, the face data tied to each card number in
' dtZFP_Person, with one NET_DVR_DEL_FACE_PARAM_CFG request per row. The request struct struDelCfg
' is set up once in the constructor and reused by every row and every call, so per-row fields are
' reset or overwritten before each send. The caller fills dtZFP_Person, m_lUserID and IP before
' calling Delete_ByFaceUser, and each row's result is logged with its PersonCardID.
Imports System.Runtime.InteropServices
Imports System.Runtime.InteropServices.Marshal

Public Class C_DelFace
    Dim struDelCfg As New CHCNetSDK.NET_DVR_FACE_PARAM_CTRL_ByCard
    Private Main As Mainserver
    Public MachID As Double
    Public IP As String
    Public dtZFP_Person As DataTable
    Public m_lUserID As Integer = -1

    Public Sub New(ByVal xMain As Mainserver)
        Main = xMain
        struDelCfg.Init()
    End Sub

    Public Sub Delete_ByFaceUser()
        struDelCfg.dwSize = Marshal.SizeOf(struDelCfg)
        struDelCfg.byMode = 0
        ' An exception skips only its own row, which is logged; the later rows are still tried.
        For Each dr As DataRow In dtZFP_Person.Rows
            Try
                ' The card field is cleared first, so no byte of an earlier, longer card number stays.
                Array.Clear(struDelCfg.struProcessMode.byCardNo, 0, struDelCfg.struProcessMode.byCardNo.Length)
                ' A DBNull CardProx fails the conversion to String and lands in the Catch for that
                ' row. A card number too long for byCardNo leaves the field all zeros.
                StrToByteArray(struDelCfg.struProcessMode.byCardNo, dr("CardProx"))
                GetCardReaderIndex(struDelCfg.struProcessMode.byEnableCardReader)
                GetFaceIDWhenDelByCard(struDelCfg)
                Dim dwSize As Integer = struDelCfg.dwSize
                Dim ptrStruCond As IntPtr = AllocHGlobal(dwSize)
                StructureToPtr(struDelCfg, ptrStruCond, True)

                Dim bRet As Boolean = CHCNetSDK.NET_DVR_RemoteControl(m_lUserID, _
                                                                      CHCNetSDK.NET_DVR_DEL_FACE_PARAM_CFG, _
                                                                      ptrStruCond, _
                                                                      CType(dwSize, UInteger))

                If (bRet = True) Then
                    Main.WriteText_To_Listbox(IP & "-->C_DeleteUser|Delete_ByFaceUser:" & Format(Now, "dd-MMM-yyy HH:mm ") & " " & dr("PersonCardID") & " NET_DVR_DEL_FACE_PARAM_CFG SUCC")
                Else
                    Main.WriteText_To_Listbox(IP & "-->C_DeleteUser|Delete_ByFaceUser:" & Format(Now, "dd-MMM-yyy HH:mm ") & " " & dr("PersonCardID") & " NET_DVR_DEL_FACE_PARAM_CFG FAILED")
                End If

                FreeHGlobal(ptrStruCond)
            Catch ex As Exception
                Main.WriteError_To_Listbox(IP & "-->C_DeleteUser|Delete_ByFaceUser:" & Format(Now, "dd-MMM-yyy HH:mm ") & " " & dr("PersonCardID") & " " & ex.Message)
            End Try
        Next
    End Sub
    ''' <summary>
    ''' Copies the bytes of data, in the system default code page, into the start of destination:
    ''' 12345 fills bytes 0 to 4 and leaves the rest as they were. An empty string, or one whose
    ''' bytes outnumber destination, copies nothing.
    ''' </summary>
    Public Shared Sub StrToByteArray(ByRef destination() As Byte, ByVal data As String)
        If data <> "" Then
            Dim ByteValue() As Byte
            ByteValue = System.Text.Encoding.Default.GetBytes(data)
            Dim iLen As Integer = ByteValue.Length
            If iLen > destination.Length Then
                Return
            End If
            For i As Integer = 0 To iLen - 1
                destination(i) = ByteValue(i)
            Next
        End If
    End Sub
    ''' <summary>
    ''' Sets only element 0 to 1; the other elements keep their earlier values.
    ''' </summary>
    Private Sub GetCardReaderIndex(ByRef CardReader() As Byte)
        CardReader(0) = 1
    End Sub
    Private Sub GetFaceIDWhenDelByCard(ByRef struDelCfg As CHCNetSDK.NET_DVR_FACE_PARAM_CTRL_ByCard)
        struDelCfg.struProcessMode.byFaceID(0) = 1
    End Sub
End Class
