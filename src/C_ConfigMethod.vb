' Builds an unmanaged copy of an XML pass-through parameter structure for native code. The URL is
' encoded with the system default code page and the optional input XML with UTF-8, and each is
' copied into its own unmanaged block. A zero-filled output buffer of the requested length is also
' allocated, and the structure records every pointer and its byte length. The filled structure is
' then marshaled into a new block returned through ptrCfg. These allocations are only released if
' marshaling throws an ArgumentException.
Imports System.Runtime.InteropServices

''' <summary>
''' xml透传配置方法
''' </summary>
''' <remarks></remarks>
Public Class C_ConfigMethod

    Public struPTXML As HCEHomeCMS.NET_EHOME_PTXML_PARAM 'xml透传配置结构体
    Public m_szUrl() As Byte

    Public Sub New(ByVal struPTXML_ As HCEHomeCMS.NET_EHOME_PTXML_PARAM, ByVal m_szUrl_() As Byte)
        struPTXML = struPTXML_
        m_szUrl = m_szUrl_
    End Sub

    ''' <summary>
    ''' XML透传配置
    ''' </summary>
    ''' <param name="ptrCfg">结构体指针，用于指向要设置的结构体</param>
    ''' <remarks></remarks>
    Public Sub ConfigMethod(ByRef ptrCfg As IntPtr, ByVal strTemp As String, ByVal m_strInputXml As String, ByVal OutBufferLen As Integer)


        Dim bytes(0 To (strTemp.Length - 1)) As Byte


        'URL
        m_szUrl = System.Text.Encoding.Default.GetBytes(strTemp)

        'InBuffer缓冲区
        struPTXML.pRequestUrl = Marshal.AllocHGlobal(m_szUrl.Length)
        Marshal.Copy(m_szUrl, 0, struPTXML.pRequestUrl, m_szUrl.Length)
        ' Lengths are byte counts of the encoded arrays, not character counts of the strings.
        struPTXML.dwRequestUrlLen = CUInt(m_szUrl.Length)

        strTemp = m_strInputXml
        ' Empty input XML sends a null pointer with size 0 instead of allocating a block.
        If ("" = strTemp) Then
            struPTXML.pInBuffer = IntPtr.Zero
            struPTXML.dwInSize = 0
        Else
            bytes = System.Text.Encoding.UTF8.GetBytes(strTemp)

            struPTXML.pInBuffer = Marshal.AllocHGlobal(bytes.Length)

            Marshal.Copy(bytes, 0, struPTXML.pInBuffer, bytes.Length)
            struPTXML.dwInSize = CUInt(bytes.Length)
        End If

        '输出信息
        struPTXML.pOutBuffer = Marshal.AllocHGlobal(OutBufferLen)
        ' AllocHGlobal does not clear memory, so each output byte is zeroed one by one.
        For i As Integer = 0 To OutBufferLen - 1
            Marshal.WriteByte(struPTXML.pOutBuffer, i, 0)
        Next
        struPTXML.dwOutSize = CUInt(OutBufferLen)

        '保留字节
        struPTXML.byRes = New Byte((32) - 1) {}

        Try
            ptrCfg = Marshal.AllocHGlobal(Marshal.SizeOf(struPTXML))
            ' False is passed because ptrCfg was just allocated and holds no earlier structure to
            ' release.
            Marshal.StructureToPtr(struPTXML, ptrCfg, False)
        Catch ex As ArgumentException
            Marshal.FreeHGlobal(struPTXML.pRequestUrl)
            Marshal.FreeHGlobal(struPTXML.pInBuffer)
            Marshal.FreeHGlobal(struPTXML.pOutBuffer)
            Marshal.FreeHGlobal(ptrCfg)
            Return
        End Try

    End Sub

End Class
