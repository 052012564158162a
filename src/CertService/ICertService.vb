Namespace CertService
    ''' <summary>
    ''' The certificate service that clsCert implements.
    ''' </summary>
    Public Interface ICertService
        ''' <summary>
        ''' Native handle of the store clsCert is working with, kept as an IntPtr.
        ''' </summary>
        Property oCertStore() As IntPtr
        ''' <summary>
        ''' GetSignCert returns only a Boolean, so the certificate it finds is read back from here.
        ''' CertServiceTests does this before calling SignMessage.
        ''' </summary>
        Property oCertContext() As IntPtr
        ''' <summary>
        ''' EncryptMessage only reports success; the encrypted result is left here as hex text, and
        ''' CertServiceTests finds an algorithm identifier's hex inside it.
        ''' </summary>
        Property oEncryptMessage() As String
        ''' <summary>
        ''' The text DecryptMessage recovers goes here, and the tests compare it with the original
        ''' string, non-ASCII characters included.
        ''' </summary>
        Property oDecryptMessage() As String
        ''' <summary>
        ''' The signing call that fills this is made on clsCert. The hex it holds includes the
        ''' message bytes and the signer's certificate, and it is the input VerifyMessage takes.
        ''' </summary>
        Property oSignMessage() As String
        ''' <summary>
        ''' Failed calls set this to a "Method-Step Error=code" message, for example
        ''' "FindCert-FindCert Error=...". The tests expect it to be empty after ExportPFXCert and
        ''' GetCertSerialFromContext succeed.
        ''' </summary>
        Property oErrorCode() As String
        Function OpenStore(ByVal iStoreName As String) As IntPtr
        Function CloseStore(ByVal iCertStore As IntPtr) As Boolean
        Function RemoveStore(ByVal iStoreName As String) As Boolean
        ''' <summary>
        ''' The tests expect a new memory store to start empty: FindCert on it returns IntPtr.Zero.
        ''' </summary>
        Function OpenMemoryStore() As IntPtr
        ''' <summary>
        ''' Returns a hex text of the serialized certificate that SetCertSerialToStore can read
        ''' back. The tests find that a copy made this way cannot sign or decrypt.
        ''' </summary>
        Function GetCertSerialFromContext(ByVal iCertContext As IntPtr) As String
        ''' <summary>
        ''' The tests expect lowercase hex to be accepted and a short, meaningless blob such as
        ''' "0102" to be refused.
        ''' </summary>
        Function SetCertSerialToStore(ByVal iCertStore As IntPtr, ByVal iCertSerial As String) As Boolean
        Function FreeCertContext(ByVal iCertContext As IntPtr) As Boolean
        Function GetCertSerialNumber(ByVal iCertContext As IntPtr) As String
        Function GetCertRawData(ByVal iCertContext As IntPtr) As String
        ''' <summary>
        ''' iX509 is a certificate's DER bytes written as hex, for example the output of BytesToHex
        ''' on RawData.
        ''' </summary>
        Function AddX509ToStore(ByVal iStoreName As String, ByVal iX509 As String) As Boolean
        Function RemoveX509FromStore(ByVal iStoreName As String, ByVal iX509 As String) As Boolean
        Function AddContextToStore(ByVal iCertStore As IntPtr, ByVal iCertContext As IntPtr) As Boolean
        Function DeleteContextFromStore(ByVal iCertContext As IntPtr) As Boolean
        ''' <summary>
        ''' The tests expect the same pointer back, not a new one.
        ''' </summary>
        Function DuplicateContext(ByVal iCertContext As IntPtr) As IntPtr
        ''' <summary>
        ''' Matches on the subject name. The tests find "WebICC Signer" with "icc sign", so the
        ''' match is partial and ignores case. When nothing matches it returns IntPtr.Zero and sets
        ''' oErrorCode.
        ''' </summary>
        Function FindCert(ByVal iCertStore As IntPtr, ByVal iCertName As String) As IntPtr
        Function GetSignCert(ByVal pszStoreName As String, ByVal pszCertName As String) As Boolean
        Function CertX509Verify(ByVal iCertContext As IntPtr) As Boolean
        Function EncryptMessage(ByVal iCertContext As IntPtr, ByVal iMsg As String) As Boolean
        ''' <summary>
        ''' Takes a store rather than a context, so the decrypting key must belong to a certificate
        ''' in that store.
        ''' </summary>
        Function DecryptMessage(ByVal iCertStore As IntPtr, ByVal iMsg As String) As Boolean
        Function VerifyMessage(ByVal iMsg As String) As Boolean
        Function PFXIsBlob(ByVal iPFXBlobFile As String) As Boolean
        Function PFXIsBlobHex(ByVal iPFXBlobHex As String) As Boolean
        Function VerifyPFXPassword(ByVal iPFXBlobFile As String, ByVal iPassWord As String) As Boolean
        ''' <summary>
        ''' Each import returns a new store handle, or IntPtr.Zero if the password is wrong.
        ''' </summary>
        Function ImportPFXCert(ByVal iPFXBlobFile As String, ByVal iPassWord As String) As IntPtr
        Function ImportPFXCertFromBytes(ByVal iPFXBlobBytes() As Byte, ByVal iPassWord As String) As IntPtr
        Function ImportPFXCertFromHex(ByVal iPFXBlobHex As String, ByVal iPassWord As String) As IntPtr
        ''' <summary>
        ''' Returns the store as PFX hex protected by iPassword. Only that password imports it back.
        ''' </summary>
        Function ExportPFXCert(ByVal iCertStore As IntPtr, ByVal iPassword As String) As String
        Function DeleteKeyContainer(ByVal strKeyContainer As String) As String
        Function ReadPFXBlob(ByVal strPath As String) As Byte()
        Function ReadPFXBlobToHex(ByVal strPath As String) As String
        Function WritePFXBlob(ByVal strPath As String, ByRef arrData() As Byte) As Boolean
        Function WriteFile(ByVal iPath As String, ByVal iMsg As String) As Boolean
        Function ReadFile(ByVal iPath As String) As String
        ''' <summary>
        ''' Writes uppercase hex, two digits per byte: {1, 2, 255} becomes "0102FF".
        ''' </summary>
        Function BytesToHex(ByVal byte_array() As Byte) As String
        Function HexToBytes(ByVal HexString As String) As Byte()
        ''' <summary>
        ''' Zero bytes become spaces and the ends are trimmed: {0, 65, 0, 66, 0} gives "A B".
        ''' </summary>
        Function EncodingGetString(ByRef strBytes() As Byte) As String
        Function EncodingGetBytes(ByVal strString As String) As Byte()
    End Interface
End Namespace
