' Stand-in for EhomeClassSDK.EhomeClass.HexEncrypt, the licence-code (SN_Code) decoder. It always refuses, so no SN_Code validates.
Namespace Global.EhomeClassSDK.EhomeClass

    Public Class HexEncrypt

        ''' <summary>Always throws: the licence decoder is not available. GenSN_Code catches this and returns False.</summary>
        Public Function Decrypt(s As String) As String
            Throw New NotSupportedException("The licence decoder (HexEncrypt) is not available.")
        End Function

    End Class

End Namespace
