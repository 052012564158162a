Imports WebICCService114.CertService

Namespace Global.Hex2Byte
    ''' <summary>
    ''' Hex text and bytes, converted by clsCert.
    ''' </summary>
    Public Class HexByte
        ''' <summary>
        ''' One shared clsCert serves both functions for the whole process, so every conversion goes
        ''' through the same instance.
        ''' </summary>
        Private Shared mCert As New clsCert

        Public Shared Function HexToBytes(ByVal HexString As String) As Byte()
            Return mCert.HexToBytes(HexString)
        End Function

        Public Shared Function BytesToHex(ByVal byte_array() As Byte) As String
            Return mCert.BytesToHex(byte_array)
        End Function
    End Class
End Namespace
