Imports System.IO
Imports System.Text
Imports System.Runtime.InteropServices
Imports System.Security.Cryptography
Imports System.Security.Cryptography.X509Certificates

Namespace CertService
''' <summary>
''' Wraps the Windows CryptoAPI (Crypt32 and Advapi32) and the .NET X509Store classes. It opens,
''' fills and empties certificate stores, finds certificates by subject and moves them between
''' stores as hex strings. It encrypts, decrypts, signs and verifies PKCS#7 messages, and imports or
''' exports PFX blobs. Methods report failure through return values and mErrorCode instead of
''' throwing. Native store and context handles travel as IntPtr values that the caller passes back
''' in. Every call overwrites the shared fields mRoutine, mErrorCode and mPins, so calls on one
''' instance from several threads would interleave that state.
''' </summary>
Public Class clsCert
    Implements ICertService
    ' Constants
    Const PROV_RSA_FULL = 1

    Const MS_DEF_PROV = "Microsoft Base Cryptographic Provider v1.0"
    Const MS_ENHANCE_PROV = "Microsoft Enhanced Cryptographic Provider v1.0"
    Const MS_STRONG_PROV = "Microsoft Strong Cryptographic Provider"

    Const PROV_RSA_SCHANNEL = 12&
    Const MS_DEF_RSA_SCHANNEL_PROV = "Microsoft RSA Schannel Cryptographic Provider"
    Const CRYPT_VERIFYCONTEXT = &HF0000000
    ''' <summary>
    ''' Key-set flags are single bits that are OR-ed together below. For example, CRYPT_NEWKEYSET Or
    ''' CRYPT_MACHINE_KEYSET is 8 Or 32 = 40, and CRYPT_DELETEKEYSET Or CRYPT_MACHINE_KEYSET is 16
    ''' Or 32 = 48.
    ''' </summary>
    Const CRYPT_NEWKEYSET = 8
    Const CRYPT_DELETEKEYSET = 16
    Const CRYPT_MACHINE_KEYSET = 32
    ''' <summary>
    ''' The two encoding types are combined as X509_ASN_ENCODING Or PKCS_7_ASN_ENCODING =
    ''' &amp;H10001 wherever a call handles both messages and certificates.
    ''' </summary>
    Const X509_ASN_ENCODING = &H1&
    Const PKCS_7_ASN_ENCODING = &H10000&
    ''' <summary>
    ''' Name of the key container that EncryptMessage acquires (opening it or creating it) and then
    ''' removes again through DeleteKeyContainer at the end of every run.
    ''' </summary>
    Dim m_KeyContainer As String = "Cert"
    ''' <summary>
    ''' Machine-keyset flag alone. It is used for the first CryptAcquireContextA attempt, which only
    ''' opens a container that already exists.
    ''' </summary>
    Dim m_KEYSETm As Integer = CRYPT_MACHINE_KEYSET
    ''' <summary>
    ''' Adds CRYPT_NEWKEYSET. It is used as the fallback attempt, which creates the container when
    ''' opening it failed.
    ''' </summary>
    Dim m_KEYSET As Integer = CRYPT_NEWKEYSET Or CRYPT_MACHINE_KEYSET
    ''' <summary>
    ''' Passed by DeleteKeyContainer, where CryptAcquireContextA removes the named machine container
    ''' instead of returning a usable handle.
    ''' </summary>
    Dim m_KEYSETd As Integer = CRYPT_DELETEKEYSET Or CRYPT_MACHINE_KEYSET
    ''' <summary>
    ''' vbNullString is Nothing, so the LPStr marshaling passes a null pointer and
    ''' CryptAcquireContextA picks the default provider for PROV_RSA_FULL. VerifyMessage also passes
    ''' this value as the container name, which selects the default container.
    ''' </summary>
    Dim m_CSP As String = vbNullString
    ' ------------------ Certificate Constants -------------------------

    ' dwFindType for CertFindCertificateInStore

    Const CERT_FIND_ANY = 0
    ''' <summary>
    ''' Find types are built as (comparison kind * &amp;H10000) + info flag. For example,
    ''' CERT_FIND_SUBJECT_STR is 7 * 65536 + 7 = 458759, which matches a name string against the
    ''' subject field.
    ''' </summary>
    Const CERT_FIND_EXISTING = 13 * &H10000
    Const CERT_FIND_ISSUER_OF = 12 * &H10000
    Const CERT_FIND_ISSUER_STR = 7 * &H10000 + 4
    Const CERT_FIND_KEY_SPEC = 9 * &H10000
    Const CERT_FIND_PROPERTY = 5 * &H10000
    Const CERT_FIND_SUBJECT_STR = 7 * &H10000 + 7

    ' dwFlags for CertCloseStore
    Const CERT_CLOSE_STORE_CHECK_FLAG = &H2
    ''' <summary>
    ''' CloseStore passes this flag so that CertCloseStore closes the store even while certificate
    ''' contexts obtained from it are still outstanding.
    ''' </summary>
    Const CERT_CLOSE_STORE_FORCE_FLAG = &H1

    ' dwAddDisposition for CertAddCertificate*  functions
    Const CERT_STORE_ADD_REPLACE_EXISTING = 3

    ' dwContextTypeFlags for CertAddSerialized*  functions
    Const CERT_STORE_CERTIFICATE_CONTEXT_FLAG = &H2

    ' Object Identifier Definitions
    ' RSA OIDs
    Const szOID_RSA_MD5 = "1.2.840.113549.2.5"
    Const szOID_RSA_RC4 = "1.2.840.113549.3.4"
    ''' <summary>
    ''' Content encryption algorithm for EncryptMessage. It reaches native code as an ANSI string
    ''' through CRYPT_ALGORITHM_IDENTIFIER.pszObjId.
    ''' </summary>
    Const szOID_NIST_AES256_CBC = "2.16.840.1.101.3.4.1.42"
    ''' <summary>
    ''' Hash algorithm that SignMessage writes into CRYPT_SIGN_MESSAGE_PARA.HashAlgorithm.
    ''' </summary>
    Const szOID_NIST_sha256 = "2.16.840.1.101.3.4.2.1"

    ' error codes
    Const ERROR_MORE_DATA As Long = 234&
    Const CRYPT_E_NO_KEY_PROPERTY As Long = -2146885621

    ''' <summary>
    ''' Passed to PFXExportCertStoreEx so that the exported PFX includes the private keys linked to
    ''' the certificates, not only the public certificates.
    ''' </summary>
    Const EXPORT_PRIVATE_KEYS = 4

    ' store provider types
    Const CERT_STORE_PROV_MEMORY = 2
    Const CERT_STORE_PROV_SYSTEM = 10
    Const CERT_STORE_PROV_SMART_CARD = 15

    ''' <summary>
    ''' RemoveStore ORs this with CERT_SYSTEM_STORE_CURRENT_USER, so the store is both unregistered
    ''' and deleted from the current user's location.
    ''' </summary>
    Const CERT_STORE_DELETE_FLAG = &H10

    Const CERT_SYSTEM_STORE_CURRENT_USER = &H10000

    ' Member Variables ------------------------------------------------------------------------------------
    Private hCertCtxPtr As Long
    Private mErrorMsg As String
    ''' <summary>
    ''' Prefix that most public methods set on entry and then place in front of the text they write
    ''' into mErrorCode.
    ''' </summary>
    Private mRoutine As String
    ''' <summary>
    ''' Store handle last opened by OpenStore, OpenMemoryStore or GetSignCert. The oCertStore
    ''' property reads it, and OpenStore and OpenMemoryStore reset it to 0 when the open fails.
    ''' </summary>
    Private mCertStore As Long
    ''' <summary>
    ''' Certificate context found by GetSignCert. No other method assigns it.
    ''' </summary>
    Private mCertContext As Long
    ''' <summary>
    ''' Hex text of the last successful EncryptMessage. Each call first resets it to "", so after a
    ''' failure it stays empty.
    ''' </summary>
    Private mEncryptMessage As String
    ''' <summary>
    ''' Decoded plain text of the last successful DecryptMessage. It is reset to "" at the start of
    ''' each call.
    ''' </summary>
    Private mDecryptMessage As String
    ''' <summary>
    ''' Hex of the PKCS#7 signed blob from the last successful SignMessage.
    ''' </summary>
    Private mSignMessage As String
    ''' <summary>
    ''' Most methods clear this on entry, so an empty value right after a call means no failure was
    ''' recorded. DuplicateContext and VerifyMessage do not clear it first.
    ''' </summary>
    Private mErrorCode As String
    ''' <summary>
    ''' GCHandles pinned by VarPtr during one method. They must stay pinned until the native call
    ''' that reads their addresses returns, and FreePins then releases all of them.
    ''' </summary>
    Private mPins As New List(Of GCHandle)

    ' From Advapi32.dll 
    Private Declare Function CryptAcquireContextA Lib "Advapi32.dll" ( _
        ByRef hProv As IntPtr, _
    <MarshalAs(UnmanagedType.LPStr)> ByVal pszContainer As String, _
    <MarshalAs(UnmanagedType.LPStr)> ByVal pszProvider As String, _
    ByVal dwProvType As Integer, _
    ByVal dwFlags As Integer) As Boolean



    ''' <summary>
    ''' RemoveStore uses this with a pinned pointer to the store name and with the current-user and
    ''' delete flags.
    ''' </summary>
    Private Declare Function CertUnregisterSystemStore Lib "Crypt32.dll" (ByVal pvSystemStore As IntPtr, ByVal dwFlags As Integer) As Boolean
    ''' <summary>
    ''' OpenMemoryStore passes the provider constant in the pointer-sized first argument, which the
    ''' API reads as a predefined provider id rather than a string.
    ''' </summary>
    Private Declare Function CertOpenStore Lib "Crypt32.dll" (ByVal lpszStoreProvider As IntPtr, ByVal dwMsgAndCertEncodingType As Integer, ByVal hCryptProv As IntPtr, ByVal dwFlags As Integer, ByVal pvPara As IntPtr) As IntPtr
    Private Declare Function CryptReleaseContext Lib "Advapi32.dll" (ByRef hProv As IntPtr, ByVal dwFlags As Integer) As Boolean
    ''' <summary>
    ''' VBByRefStr hands the store name to native code as an ANSI buffer, which matches the
    ''' A-suffixed entry point.
    ''' </summary>
    Private Declare Function CertOpenSystemStoreA Lib "Crypt32.dll" (ByVal hProv As IntPtr, _
    <MarshalAs(UnmanagedType.VBByRefStr)> ByRef szSubsystemProtocol As String) As IntPtr
    Private Declare Function CertCloseStore Lib "Crypt32.dll" (ByVal hCertStore As IntPtr, ByVal dwFlags As Integer) As Long
    ''' <summary>
    ''' Called with a previous context of 0, so it returns the first match only. The returned
    ''' context has to be released with CertFreeCertificateContext.
    ''' </summary>
    Public Declare Function CertFindCertificateInStore Lib "Crypt32.dll" ( _
        ByVal hCertStore As IntPtr, _
        ByVal dwCertEncodingType As Integer, _
        ByVal dwFindFlags As Integer, _
        ByVal dwFindType As Integer, _
    <MarshalAs(UnmanagedType.VBByRefStr)> ByRef pvFindPara As String, _
        ByVal pPrevCertContext As IntPtr) As IntPtr
    Public Declare Function CertFreeCertificateContext Lib "Crypt32.dll" (ByVal hCertContext As IntPtr) As Long
    Public Declare Function CertSerializeCertificateStoreElement Lib "Crypt32.dll" (ByVal pCertContext As Long, ByVal dwFlags As Long, ByVal pbElement() As Byte, ByRef pcbElement As Long) As Long
    ''' <summary>
    ''' Encrypt, decrypt, sign and verify are each called twice: first with a null output buffer to
    ''' learn the size, then with a buffer of exactly that size.
    ''' </summary>
    Public Declare Function CryptEncryptMessage Lib "Crypt32.dll" (ByRef pEncryptPara As CRYPT_ENCRYPT_MESSAGE_PARA, ByVal cRecipientCert As Integer, ByRef rgpRecipientCert As IntPtr, ByVal pbToBeEncrypted() As Byte, ByVal cbToBeEncrypted As Integer, ByVal pbEncryptedBlob() As Byte, ByRef pcbEncryptedBlob As Integer) As Long
    Public Declare Function CryptDecryptMessage Lib "Crypt32.dll" (ByRef pDecryptPara As CRYPT_DECRYPT_MESSAGE_PARA, ByVal pbEncryptedBlob() As Byte, ByVal cbEncryptedBlob As Integer, ByVal pbDecrypted() As Byte, ByRef pcbDecrypted As Integer, ByVal ppXchgCert As IntPtr) As Long
    Public Declare Function CryptDecryptMessageA Lib "Crypt32.dll" Alias _
        "CryptDecryptMessage" (ByRef pDecryptPara As CRYPT_DECRYPT_MESSAGE_PARA, _
         ByVal pbEncryptedBlob() As Byte, ByVal cbEncryptedBlob As Integer, _
         ByVal pbDecrypted() As Byte, ByRef pcbDecrypted As Integer, _
         ByVal ppXchgCert As IntPtr) As Long
    Public Declare Function CryptSignMessage Lib "Crypt32.dll" (ByRef pSignPara As CRYPT_SIGN_MESSAGE_PARA, ByVal fDetachedSignature As Integer, ByVal cToBeSigned As Integer, ByVal rgpbToBeSigned() As Byte, ByVal rgcbToBeSigned As Integer, ByVal pbSignedBlob() As Byte, ByRef pcbSignedBlob As Integer) As Long
    Public Declare Function CryptVerifyMessageSignature Lib "Crypt32.dll" (ByRef pVerifyPara As CRYPT_VERIFY_MESSAGE_PARA, ByVal dwSignerIndex As Integer, ByVal pbSignedBlob() As Byte, ByVal cbSignedBlob As Integer, ByVal pbDecoded() As Byte, ByRef pcbDecoded As Integer, ByVal ppSignerCert As IntPtr) As Long
    ''' <summary>
    ''' The four PFX functions take a CRYPT_DATA_BLOB whose pbData points into a managed byte array
    ''' that VarPtr has pinned.
    ''' </summary>
    Public Declare Function PFXIsPFXBlob Lib "Crypt32.dll" (ByRef pPfx As CRYPT_DATA_BLOB) As Long
    Public Declare Function PFXVerifyPassword Lib "Crypt32.dll" (ByRef pPfx As CRYPT_DATA_BLOB, ByVal szPassword As Long, ByVal dwFlags As Integer) As Long
    Public Declare Function PFXImportCertStore Lib "Crypt32.dll" (ByRef pPfx As CRYPT_DATA_BLOB, ByVal szPassword As IntPtr, ByVal dwFlags As IntPtr) As IntPtr
    Public Declare Function PFXExportCertStoreEx Lib "Crypt32.dll" (ByVal hStore As IntPtr, ByRef pPFX As CRYPT_DATA_BLOB, ByVal szPassword As Long, ByVal pvPara As IntPtr, ByVal dwFlags As Integer) As Long

    'CertStoreAPI
    Public Declare Function CertAddCertificateContextToStore Lib "Crypt32.dll" (ByVal hCertStore As IntPtr, ByVal pCertContext As IntPtr, ByVal dwAddDisposition As Integer, ByVal ppStoreContext As IntPtr) As Boolean
    Public Declare Function CertDeleteCertificateFromStore Lib "Crypt32.dll" (ByVal pCertContext As IntPtr) As Boolean
    Public Declare Function CertDuplicateCertificateContext Lib "Crypt32.dll" (ByVal pCertContext As IntPtr) As IntPtr
    ''' <summary>
    ''' SetCertSerialToStore uses this to rebuild a certificate from the bytes that
    ''' GetCertSerialFromContext produced.
    ''' </summary>
    Public Declare Function CertAddSerializedElementToStore Lib "Crypt32.dll" (ByVal hCertStore As IntPtr, ByVal pbElement() As Byte, ByVal cbElement As Integer, ByVal dwAddDisposition As Integer, ByVal dwFlags As Integer, ByVal dwContextTypeFlags As Integer, ByVal pdwContextType As IntPtr, ByVal ppvContext As IntPtr) As Boolean

    ''' <summary>
    ''' Managed copy of the native certificate context header. CertFromContext reads it with
    ''' PtrToStructure to reach the encoded certificate bytes and their length, so the field order
    ''' and sizes must match the native layout.
    ''' </summary>
    Public Structure CERT_CONTEXT
        Dim dwCertEncodingType As Integer
        Dim pbCertEncoded As IntPtr
        Dim cbCertEncoded As Integer
        Dim pCertInfo As IntPtr
        Dim hCertStore As IntPtr
    End Structure

    Public Structure CERT_INFO
        Dim dwVersion As Integer
        Dim SerialNumber As CRYPT_INTEGER_BLOB
        Dim SignatureAlgorithm As CRYPT_ALGORITHM_IDENTIFIER
        Dim Issuer As CRYPT_INTEGER_BLOB
        Dim NotBefore As FILETIME
        Dim NotAfter As FILETIME
        Dim Subject As CRYPT_INTEGER_BLOB
        Dim SubjectPublicKeyInfo As CERT_PUBLIC_KEY_INFO
        Dim IssuerUniqueId As CRYPT_BIT_BLOB
        Dim SubjectUniqueId As CRYPT_BIT_BLOB
        Dim cExtension As Integer
        Dim rgExtension As CERT_EXTENSION
    End Structure

    Public Structure CERT_EXTENSION
        Dim pszObjId As IntPtr
        Dim fCritical As Boolean
        Dim Value As CRYPT_INTEGER_BLOB
    End Structure


    Public Structure CERT_PUBLIC_KEY_INFO
        Dim Algorithm As CRYPT_ALGORITHM_IDENTIFIER
        Dim PublicKey As CRYPT_BIT_BLOB
    End Structure


    ''' <summary>
    ''' With no StructLayout attribute the string field is marshaled as an ANSI pointer, which is
    ''' the form in which CryptoAPI reads object identifier strings.
    ''' </summary>
    Public Structure CRYPT_ALGORITHM_IDENTIFIER
        Dim pszObjId As String
        Dim Parameters As CRYPT_INTEGER_BLOB
    End Structure

    Public Structure CRYPT_BIT_BLOB
        Dim cbData As Integer
        Dim pbData As IntPtr
        Dim cUnusedBits As Integer
    End Structure


    ''' <summary>
    ''' Length plus pointer pair. The code points pbData at a pinned managed byte array, or leaves
    ''' it null to ask the API for a size.
    ''' </summary>
    Public Structure CRYPT_DATA_BLOB
        Dim cbData As Integer
        Dim pbData As IntPtr
    End Structure
    Public Structure CRYPT_DATA_BLOB_B
        Dim cbData As Integer
        Dim pbData() As Byte
    End Structure

    ''' <summary>
    ''' cbSize is filled in last with Marshal.SizeOf. The value depends only on the layout, and the
    ''' API checks it against the size it expects.
    ''' </summary>
    Public Structure CRYPT_DECRYPT_MESSAGE_PARA
        Dim cbSize As Integer
        Dim dwMsgAndCertEncodingType As Integer
        Dim cCertStore As Integer
        Dim rghCertStore As IntPtr
        Dim dwFlags As Integer
    End Structure

    ''' <summary>
    ''' hCryptProv carries the provider acquired in EncryptMessage, and ContentEncryptionAlgorithm
    ''' selects the cipher by identifier.
    ''' </summary>
    Public Structure CRYPT_ENCRYPT_MESSAGE_PARA
        Dim cbSize As Integer
        Dim dwMsgEncodingType As Integer
        Dim hCryptProv As IntPtr
        Dim ContentEncryptionAlgorithm As CRYPT_ALGORITHM_IDENTIFIER
        Dim pvEncryptionAuxInfo As IntPtr
        Dim dwFlags As Integer
        Dim dwInnerContentType As Integer
    End Structure

    Public Structure CRYPT_INTEGER_BLOB
        Dim cbData As Integer
        Dim pbData As IntPtr
    End Structure

    Public Structure CRYPT_KEY_PROV_INFO
        Dim pwszContainerName As Long
        Dim pwszProvName As Long
        Dim dwProvType As Long
        Dim dwFlags As Long
        Dim cProvParam As Long
        Dim rgProvParam As Long
        Dim dwKeySpec As Long
    End Structure

    ''' <summary>
    ''' SignMessage fills only the signing certificate, the hash identifier and the one-element
    ''' certificate array. It leaves the CRL and attribute counts at zero.
    ''' </summary>
    Public Structure CRYPT_SIGN_MESSAGE_PARA
        Dim cbSize As Integer
        Dim dwMsgEncodingType As Integer
        Dim pSigningCert As IntPtr
        Dim HashAlgorithm As CRYPT_ALGORITHM_IDENTIFIER
        Dim pvHashAuxInfo As IntPtr
        Dim cMsgCert As Integer
        Dim rgpMsgCert As IntPtr
        Dim cMsgCrl As Integer
        Dim rgpMsgCrl As IntPtr
        Dim cAuthAttr As Integer
        Dim rgAuthAttr As IntPtr
        Dim cUnauthAttr As Integer
        Dim rgUnauthAttr As IntPtr
        Dim dwFlags As Integer
        Dim dwInnerContentType As Integer
    End Structure

    ''' <summary>
    ''' VerifyMessage leaves pfnGetSignerCertificate at 0, so the API looks for the signer
    ''' certificate among the certificates carried inside the signed message.
    ''' </summary>
    Public Structure CRYPT_VERIFY_MESSAGE_PARA
        Dim cbSize As Integer
        Dim dwMsgAndCertEncodingType As Integer
        Dim hCryptProv As IntPtr
        Dim pfnGetSignerCertificate As IntPtr
        Dim pvGetArg As IntPtr
    End Structure

    ''' <summary>
    ''' A Windows FILETIME counts 100-nanosecond intervals, split here into low and high 32-bit
    ''' halves.
    ''' </summary>
    Public Structure FILETIME
        Dim dwLowDateTime As Integer
        Dim dwHighDateTime As Integer
    End Structure

    ''' <summary>
    ''' The Set accessor ignores the value it receives. The store handle changes only through
    ''' OpenStore, OpenMemoryStore or GetSignCert.
    ''' </summary>
    Public Property oCertStore() As IntPtr Implements ICertService.oCertStore
        Get
            Return mCertStore
        End Get
        Set(ByVal Value As IntPtr)
        End Set
    End Property
    ''' <summary>
    ''' Read-only in effect: the setter discards its value, and only GetSignCert assigns the context
    ''' that this property returns.
    ''' </summary>
    Public Property oCertContext() As IntPtr Implements ICertService.oCertContext
        Get
            Return mCertContext
        End Get
        Set(ByVal Value As IntPtr)
        End Set
    End Property
    ''' <summary>
    ''' Holds the hex cipher text produced by EncryptMessage. Assigning to the property has no
    ''' effect.
    ''' </summary>
    Public Property oEncryptMessage() As String Implements ICertService.oEncryptMessage
        Get
            Return mEncryptMessage
        End Get
        Set(ByVal Value As String)
        End Set
    End Property
    Public Property oDecryptMessage() As String Implements ICertService.oDecryptMessage
        Get
            Return mDecryptMessage
        End Get
        Set(ByVal Value As String)
        End Set
    End Property
    Public Property oSignMessage() As String Implements ICertService.oSignMessage
        Get
            Return mSignMessage
        End Get
        Set(ByVal Value As String)
        End Set
    End Property

    ''' <summary>
    ''' Read after any call to see the failure text. It consists of mRoutine, an operation label,
    ''' and either an exception message or the last DLL error code.
    ''' </summary>
    Public Property oErrorCode() As String Implements ICertService.oErrorCode
        Get
            Return mErrorCode
        End Get
        Set(ByVal Value As String)
        End Set
    End Property

    ''' <summary>
    ''' Opens a named system store for the current user, with no provider handle. The handle goes
    ''' into mCertStore and is also returned; a failure returns 0 with mErrorCode set. The caller
    ''' closes the handle with CloseStore.
    ''' </summary>
    Public Function OpenStore(ByVal iStoreName As String) As IntPtr Implements ICertService.OpenStore

        mRoutine = "OpenStore-"
        mErrorCode = ""

        Dim bt As Boolean = False
        ' Cleared first so that a failed open does not leave the previous store's handle visible
        ' through oCertStore.
        mCertStore = 0
        Try
            mCertStore = CertOpenSystemStoreA(0, iStoreName)
            If mCertStore = 0 Then
                mErrorCode = mRoutine + "-Open Store Error"
                GoTo err_handle
            End If
        Catch ex As Exception
            mErrorCode = mRoutine + "-Open Store Error=" + ex.Message
            GoTo err_handle
        End Try
        Return mCertStore
err_handle:
        Return 0
    End Function

    ''' <summary>
    ''' Closes with the force flag. It returns True when CertCloseStore reports a nonzero result,
    ''' and an exception from the call yields False with the message in mErrorCode.
    ''' </summary>
    Public Function CloseStore(ByVal iCertStore As IntPtr) As Boolean Implements ICertService.CloseStore

        mRoutine = "CloseStore-"
        mErrorCode = ""
        Dim bt As Boolean = False
        Try
            Dim r As Long = CertCloseStore(iCertStore, CERT_CLOSE_STORE_FORCE_FLAG)
            bt = (r <> 0)
        Catch ex As Exception
            bt = False
            mErrorCode = mRoutine + "-Close Store Error=" + ex.Message
        End Try
        Return bt
    End Function

    ''' <summary>
    ''' Deletes a current-user store in two stages. The .NET X509Store first removes every
    ''' certificate from it, and then CertUnregisterSystemStore drops the store itself. The outcome
    ''' is the unregister result.
    ''' </summary>
    Public Function RemoveStore(ByVal iStoreName As String) As Boolean Implements ICertService.RemoveStore
        mRoutine = "RemoveStore-"
        mErrorCode = ""
        Dim bt As Boolean = False
        Try
            Dim pvSystemStore As IntPtr
            Dim mStore = New X509Store
            mStore = New X509Store(iStoreName, StoreLocation.CurrentUser)
            mStore.Open(OpenFlags.ReadWrite)
            Dim o As X509Certificate2
            ' Walks a separate collection object, so Remove changes only the store and not the
            ' sequence being enumerated.
            For Each o In New X509Certificate2Collection(mStore.Certificates)
                mStore.Remove(o)
            Next
            mStore.Close()
            mStore = Nothing
            ' Pins the name string so its address can be passed as pvSystemStore. The FreePins
            ' call after the Try releases it.
            pvSystemStore = VarPtr(iStoreName)
            bt = CertUnregisterSystemStore(pvSystemStore, CERT_SYSTEM_STORE_CURRENT_USER Or CERT_STORE_DELETE_FLAG)
            If bt = False Then
                mErrorCode = mRoutine + "CertUnregisterSystemStore Error=" + CStr(Err.LastDllError)
            End If
        Catch ex As System.AccessViolationException

        Catch ex As Exception
            bt = False
            mErrorCode = mRoutine + "RemoveStore Error=" + ex.Message
        End Try
        FreePins()
        Return bt
    End Function

    ''' <summary>
    ''' Creates an empty in-memory store with no provider and no flags. It can be filled through
    ''' AddContextToStore or SetCertSerialToStore and then exported with ExportPFXCert. The handle
    ''' is kept in mCertStore and returned, or 0 on failure.
    ''' </summary>
    Public Function OpenMemoryStore() As IntPtr Implements ICertService.OpenMemoryStore
        mRoutine = "OpenMemoryStore-"
        mErrorCode = ""
        Dim bt As Boolean = False
        mCertStore = 0
        Try
            mCertStore = CertOpenStore(CERT_STORE_PROV_MEMORY, X509_ASN_ENCODING, 0, 0, Nothing)
            If mCertStore = 0 Then
                mErrorCode = mRoutine + "-CertOpenStore Error=" + CStr(Err.LastDllError)
                GoTo err_handle
            End If
        Catch ex As Exception
            mErrorCode = mRoutine + "-OpenMemoryStore Error=" + ex.Message
            GoTo err_handle
        End Try
        Return mCertStore
err_handle:
        Return 0
    End Function

    ''' <summary>
    ''' Despite its name, this returns the serialized store element, meaning the certificate plus
    ''' its stored properties, as uppercase hex, not the certificate serial number. The size comes
    ''' from a first call with a null buffer. For example, lSize = 1200 gives buff(0 To 1199) and
    ''' 2400 hex characters. SetCertSerialToStore takes this string back.
    ''' </summary>
    Public Function GetCertSerialFromContext(ByVal iCertContext As IntPtr) As String Implements ICertService.GetCertSerialFromContext
        mRoutine = "GetCertSerialFromStore-"
        mErrorCode = ""
        Dim lRet As Long
        Dim lSize As Long
        Dim buff() As Byte
        Dim cert As String = ""
        Try
            lRet = CertSerializeCertificateStoreElement(iCertContext, 0, Nothing, lSize)
            If lRet = 0 Then
                mErrorCode = mRoutine + "CertSerializeCertificateStoreElement-Get Size Error=" + CStr(Err.LastDllError)
                GoTo err_handle
            End If
            ' A zero size is treated as failure, so the method returns "" instead of serializing
            ' into an empty buffer.
            If lSize = 0 Then
                mErrorCode = mRoutine + "CertSerializeCertificateStoreElement-Get Size Error=" + CStr(Err.LastDllError)
                GoTo err_handle
            End If
            ReDim buff(lSize - 1)
            lRet = CertSerializeCertificateStoreElement(iCertContext, 0, buff, lSize)
            If lRet = 0 Then
                mErrorCode = mRoutine + "CertSerializeCertificateStoreElement-Get Data Error=" + CStr(Err.LastDllError)
                GoTo err_handle
            End If
            cert = BytesToHex(buff)
        Catch ex As Exception
            mErrorCode = mRoutine + "GetCertSerialFromStore Error=" + CStr(Err.LastDllError)
            GoTo err_handle
        End Try
        Return cert
err_handle:
        Return ""
    End Function

    ''' <summary>
    ''' Reverse of GetCertSerialFromContext: hex text becomes bytes, which are added to the store as
    ''' a certificate context and replace any matching one. It returns True on success.
    ''' </summary>
    Public Function SetCertSerialToStore(ByVal iCertStore As IntPtr, ByVal iCertSerial As String) As Boolean Implements ICertService.SetCertSerialToStore
        mRoutine = "SetCertSerialToStore-"
        mErrorCode = ""
        Dim lRet As Long
        Dim buff() As Byte
        Dim cert As String = ""
        Dim lSize As Long
        mErrorCode = ""
        ' Runs before the Try. A string with any non-hex character makes HexToBytes return
        ' Nothing, and the exception from reading its Length then reaches the caller instead of
        ' mErrorCode.
        buff = HexToBytes(iCertSerial)
        lSize = buff.Length
        Try
            ' The two final zeros ask for neither the context type nor the added context back, so
            ' nothing here needs freeing.
            lRet = CertAddSerializedElementToStore(iCertStore, buff, lSize, CERT_STORE_ADD_REPLACE_EXISTING, 0, CERT_STORE_CERTIFICATE_CONTEXT_FLAG, 0, 0)
            If lRet = 0 Then
                mErrorCode = mRoutine + "CertAddSerializedElementToStore Error=" + CStr(Err.LastDllError)
                GoTo err_handle
            End If
        Catch ex As Exception
            mErrorCode = mRoutine + "SetCertSerialToStore Error=" + CStr(Err.LastDllError)
            GoTo err_handle
        End Try
        Return True
err_handle:

        Return False
    End Function

    ''' <summary>
    ''' Releases one reference on a context, for example one from FindCert or DuplicateContext. It
    ''' returns True when the API reports nonzero.
    ''' </summary>
    Public Function FreeCertContext(ByVal iCertContext As IntPtr) As Boolean Implements ICertService.FreeCertContext
        mRoutine = "FreeCertContext-"
        mErrorCode = ""
        Dim bt As Boolean = False
        Try
            Dim r As Long = CertFreeCertificateContext(iCertContext)
            bt = (r <> 0)
        Catch ex As Exception
            bt = False
            mErrorCode = mRoutine + "Free CertContext Error=" + ex.Message
        End Try
        Return bt
    End Function

    ''' <summary>
    ''' Copies the certificate out of the native context and returns the serial number as the hex
    ''' string that X509Certificate2 produces. It returns "" on any error.
    ''' </summary>
    Public Function GetCertSerialNumber(ByVal iCertContext As IntPtr) As String Implements ICertService.GetCertSerialNumber
        mRoutine = "GteCertSerialNumber-"
        mErrorCode = ""
        Dim myX509 As X509Certificate2
        Dim r As String = ""
        Try
            myX509 = CertFromContext(iCertContext)
            r = myX509.SerialNumber
        Catch ex As Exception
            mErrorCode = "GetCertSerialNumber Error=" + ex.Message
        End Try
        Return r
    End Function

    ''' <summary>
    ''' Returns the DER bytes of the certificate as Base64. Most other methods in this class
    ''' exchange bytes as hex.
    ''' </summary>
    Public Function GetCertRawData(ByVal iCertContext As IntPtr) As String Implements ICertService.GetCertRawData
        mRoutine = "GteCertRawData-"
        mErrorCode = ""
        Dim myX509 As X509Certificate2
        Dim r As String = ""
        Try
            myX509 = CertFromContext(iCertContext)
            r = Convert.ToBase64String(myX509.RawData)
        Catch ex As Exception
            mErrorCode = "GetCertRawData Error=" + ex.Message
        End Try
        Return r
    End Function

    ''' <summary>
    ''' iX509 is the hex form of encoded certificate bytes. The store is opened read-write without
    ''' OpenExistingOnly, so a store name that does not exist yet is created by Open. It returns
    ''' True after the certificate is added and the store is closed.
    ''' </summary>
    Public Function AddX509ToStore(ByVal iStoreName As String, ByVal iX509 As String) As Boolean Implements ICertService.AddX509ToStore
        Dim myStore As New X509Store
        mRoutine = "AddX509ToStore-"
        mErrorCode = ""
        Dim bt As Boolean = False
        Dim MyField As X509Certificate2
        Dim cert() As Byte
        Try
            cert = HexToBytes(iX509)
            MyField = New X509Certificate2(cert)
            myStore = New X509Store(iStoreName, StoreLocation.CurrentUser)
            myStore.Open(OpenFlags.ReadWrite)
            myStore.Add(MyField)
            myStore.Close()
            bt = True
        Catch ex As Exception
            bt = False
            mErrorCode = mRoutine + "AddX509ToStore Error=" + ex.Message
        End Try
        Return bt
    End Function

    ''' <summary>
    ''' Parses the hex certificate in the same way as AddX509ToStore, and removes the matching
    ''' certificate from the named current-user store.
    ''' </summary>
    Public Function RemoveX509FromStore(ByVal iStoreName As String, ByVal iX509 As String) As Boolean Implements ICertService.RemoveX509FromStore
        Dim myStore As New X509Store
        mRoutine = "RemoveX509FromStore-"
        mErrorCode = ""
        Dim bt As Boolean = False
        Dim MyField As X509Certificate2
        Dim cert() As Byte
        Try
            cert = HexToBytes(iX509)
            MyField = New X509Certificate2(cert)
            myStore = New X509Store(iStoreName, StoreLocation.CurrentUser)
            myStore.Open(OpenFlags.ReadWrite)
            myStore.Remove(MyField)
            myStore.Close()
            bt = True
        Catch ex As Exception
            bt = False
            mErrorCode = mRoutine + "RemoveX509FromStore Error=" + ex.Message
        End Try
        Return bt
    End Function

    ''' <summary>
    ''' Adds a copy of the given context to the given store, replacing a matching certificate. A
    ''' zero store handle fails before any native call.
    ''' </summary>
    Public Function AddContextToStore(ByVal iCertStore As IntPtr, ByVal iCertContext As IntPtr) As Boolean Implements ICertService.AddContextToStore
        Dim storeContext As IntPtr
        Dim store As IntPtr
        Dim bt As Boolean
        Try
            mRoutine = "AddContextToStore-"
            mErrorCode = ""
            store = iCertStore
            If store = 0 Then
                mErrorCode = mRoutine + "CertOpenSystemStore Error=" + CStr(Err.LastDllError)
                bt = False
                GoTo err_handle
            End If
            ' storeContext is declared ByVal IntPtr and is still 0 here, so the API receives a
            ' null pointer and returns no added context.
            bt = CertAddCertificateContextToStore(store, iCertContext, CERT_STORE_ADD_REPLACE_EXISTING, storeContext)
            If bt = False Then
                mErrorCode = mRoutine + "CertAddCertificateContextToStore Error=" + CStr(Err.LastDllError)
                bt = False
                GoTo err_handle
            End If
        Catch ex As Exception
            mErrorCode = mRoutine + "AddContextToStore Error=" + ex.Message
            bt = False
            GoTo err_handle
        End Try
        If Not (storeContext = 0) Then
            Dim ret As Boolean = FreeCertContext(storeContext)
        End If
        bt = True
        Return bt
err_handle:
        If Not (storeContext = 0) Then
            Dim ret As Boolean = FreeCertContext(storeContext)
        End If
        Return False
    End Function

    ''' <summary>
    ''' The API releases the passed context whether or not the delete succeeds. The caller must not
    ''' free it again afterwards.
    ''' </summary>
    Public Function DeleteContextFromStore(ByVal iCertContext As IntPtr) As Boolean Implements ICertService.DeleteContextFromStore
        mRoutine = "DeleteContextFromStore-"
        mErrorCode = ""
        Dim bt As Boolean
        Try
            bt = CertDeleteCertificateFromStore(iCertContext)
            If bt = False Then
                mErrorCode = mRoutine + "CertDeleteCertificateFromStore Error=" + CStr(Err.LastDllError)
                bt = False
                GoTo err_handle
            End If
        Catch ex As Exception
            mErrorCode = mRoutine + "DeleteContextFromStore Error=" + ex.Message
            bt = False
            GoTo err_handle
        End Try
        bt = True
        Return bt
err_handle:
        Return False
    End Function

    ''' <summary>
    ''' Increments the reference count and returns the same context pointer, or 0 on failure. It
    ''' neither sets mRoutine nor clears mErrorCode, so an error text carries the previous method's
    ''' prefix.
    ''' </summary>
    Public Function DuplicateContext(ByVal iCertContext As IntPtr) As IntPtr Implements ICertService.DuplicateContext
        Dim bt As Boolean
        Dim ctx As IntPtr
        Try
            ctx = CertDuplicateCertificateContext(iCertContext)
            If ctx = 0 Then
                mErrorCode = mRoutine + "CertDuplicateCertificateContext Error=" + CStr(Err.LastDllError)
                bt = False
                GoTo err_handle
            End If
        Catch ex As Exception
            mErrorCode = mRoutine + "DuplicateContext Error=" + ex.Message
            bt = False
            GoTo err_handle
        End Try
        bt = True
        Return ctx
err_handle:
        Return 0
    End Function

    ''' <summary>
    ''' Finds the first certificate whose subject contains iCertName, checked in both encodings. The
    ''' context is also cached in hCertCtxPtr, and the caller frees it with FreeCertContext. It
    ''' returns 0 when nothing matches.
    ''' </summary>
    Public Function FindCert(ByVal iCertStore As IntPtr, ByVal iCertName As String) As IntPtr Implements ICertService.FindCert
        mRoutine = "FindCert-"
        mErrorCode = ""
        Try
            hCertCtxPtr = CertFindCertificateInStore(iCertStore, _
                    X509_ASN_ENCODING Or PKCS_7_ASN_ENCODING, _
                    CERT_FIND_ANY, _
                    CERT_FIND_SUBJECT_STR, _
                    iCertName, _
                    0)
            If hCertCtxPtr = 0 Then
                Dim r As Boolean = False
                mErrorCode = mRoutine + "FindCert Error=" + CStr(Err.LastDllError)
                GoTo err_hndl
            End If
        Catch ex As Exception
            mErrorCode = mRoutine + "CertFindCertificateInStore Error=" + CStr(Err.LastDllError)
            GoTo err_hndl
        End Try
        Return hCertCtxPtr
err_hndl:

        Return 0
    End Function

    ''' <summary>
    ''' Combines OpenStore and FindCert. The results are left in mCertStore and mCertContext for
    ''' oCertStore and oCertContext, and the method returns True. If the find fails, the store
    ''' opened here stays in mCertStore for the caller to close.
    ''' </summary>
    Public Function GetSignCert(ByVal pszStoreName As String, ByVal pszCertName As String) As Boolean Implements ICertService.GetSignCert
        Dim bt As Boolean
        Try
            mRoutine = "GetSignCert-"
            mErrorCode = ""
            bt = True
            mCertStore = CertOpenSystemStoreA(0, pszStoreName)
            If mCertStore = 0 Then
                mErrorCode = mRoutine + "CertOprnSystemStore-Open CertStore Error"
                bt = False
                GoTo err_handle
            End If
            hCertCtxPtr = CertFindCertificateInStore(mCertStore, _
                          X509_ASN_ENCODING Or PKCS_7_ASN_ENCODING, _
                          CERT_FIND_ANY, _
                          CERT_FIND_SUBJECT_STR, _
                          pszCertName, _
                          0)
            If hCertCtxPtr = 0 Then
                mErrorCode = mRoutine + "CertFindCertificateInStore-Get Cert Error=" + CStr(Err.LastDllError)
                bt = False
                GoTo err_handle
            End If
            mCertContext = hCertCtxPtr
        Catch ex As Exception
            mErrorCode = mRoutine + "CertFindCertificateInStore-Get Cert Error=" + ex.Message
            bt = False
            GoTo err_handle
        End Try
        Return True
err_handle:

        Return bt
    End Function

    ''' <summary>
    ''' The result comes only from X509Certificate2.Verify, which builds a chain under the default
    ''' policy. The second chain built afterwards just prints diagnostics to the console and does
    ''' not change the result.
    ''' </summary>
    Public Function CertX509Verify(ByVal iCertContext As IntPtr) As Boolean Implements ICertService.CertX509Verify
        Dim bt As Boolean = False
        mRoutine = "CertX509Verify-"

        mErrorCode = ""
        Try
            Dim cert2 As X509Certificate2
            cert2 = CertFromContext(iCertContext)
            bt = cert2.Verify

            Dim ch As X509Chain
            ch = New X509Chain
            ch.Build(cert2)
            Console.WriteLine("Chain Information")
            ' Set after Build has already run, so it changes only the policy value printed next,
            ' not how the chain was built.
            ch.ChainPolicy.RevocationMode = X509RevocationMode.Online
            Console.WriteLine("Chain revocation flag: {0}", ch.ChainPolicy.RevocationFlag)
            Console.WriteLine("Chain revocation mode: {0}", ch.ChainPolicy.RevocationMode)
            Console.WriteLine("Chain verification flag: {0}", ch.ChainPolicy.VerificationFlags)
            Console.WriteLine("Chain verification time: {0}", ch.ChainPolicy.VerificationTime)
            Console.WriteLine("Chain status length: {0}", ch.ChainStatus.Length)
            Console.WriteLine("Chain application policy count: {0}", ch.ChainPolicy.ApplicationPolicy.Count)
            Console.WriteLine("Chain certificate policy count: {0} {1}", ch.ChainPolicy.CertificatePolicy.Count, Environment.NewLine)
            'Output chain element information.
            Console.WriteLine("Chain Element Information")
            Console.WriteLine("Number of chain elements: {0}", ch.ChainElements.Count)
            Console.WriteLine("Chain elements synchronized? {0} {1}", ch.ChainElements.IsSynchronized, Environment.NewLine)

            Dim element As X509ChainElement
            For Each element In ch.ChainElements
                Console.WriteLine("Element issuer name: {0}", element.Certificate.Issuer)
                Console.WriteLine("Element certificate valid until: {0}", element.Certificate.NotAfter)
                Console.WriteLine("Element certificate is valid: {0}", element.Certificate.Verify)
                Console.WriteLine("Element error status length: {0}", element.ChainElementStatus.Length)
                Console.WriteLine("Element information: {0}", element.Information)
                Console.WriteLine("Number of element extensions: {0}{1}", element.Certificate.Extensions.Count, Environment.NewLine)

                ' Per-element status lines are printed only when the whole chain reports more than
                ' one status entry.
                If ch.ChainStatus.Length > 1 Then
                    Dim j As Integer
                    For j = 0 To element.ChainElementStatus.Length - 1
                        Console.WriteLine(element.ChainElementStatus(j).Status)
                        Console.WriteLine(element.ChainElementStatus(j).StatusInformation)
                    Next j
                End If
            Next element
        Catch ex As Exception
            mErrorCode = "CertX509Verify Error=" + ex.Message
        End Try
        Return bt
    End Function

    ''' <summary>
    ''' Encrypts iMsg for the one recipient certificate in iCertContext. It acquires the "Cert"
    ''' machine container (opening it, or else creating it), encodes the text with Encoding.Default,
    ''' sizes and then fills the output, and stores the uppercase hex in mEncryptMessage. Whether it
    ''' succeeds or fails, the container is then deleted and the provider released.
    ''' </summary>
    Public Function EncryptMessage(ByVal iCertContext As IntPtr, ByVal iMsg As String) As Boolean Implements ICertService.EncryptMessage
        Dim EncryptParam As CRYPT_ENCRYPT_MESSAGE_PARA
        Dim hCryptProv As Long
        Dim ctxIn As String = vbNullString
        Dim ctxOut As String
        Dim lRet As Long
        Dim rgpb(1) As IntPtr
        Dim cbOut As Long
        Dim tmp As IntPtr
        Dim pbIn() As Byte = Nothing
        Dim pcbIn As Long
        Dim FromStr As String
        Dim pbOut() As Byte = Nothing
        mRoutine = "EncryptMessage-"
        mErrorCode = ""
        mEncryptMessage = ""

        Try
            If CryptAcquireContextA(hCryptProv, m_KeyContainer, m_CSP, PROV_RSA_FULL, m_KEYSETm) = False Then
                If CryptAcquireContextA(hCryptProv, m_KeyContainer, m_CSP, PROV_RSA_FULL, m_KEYSET) = False Then
                    mErrorCode = mRoutine + "-CryptProvider Error=" + CStr(Err.LastDllError)
                    GoTo err_handle
                End If
            End If

            ' rgpb(0) is passed ByRef, so the API receives the address of a one-element array of
            ' recipient context pointers, matching the count of 1.
            rgpb(0) = iCertContext
            tmp = rgpb(0)

            EncryptParam.dwMsgEncodingType = PKCS_7_ASN_ENCODING Or X509_ASN_ENCODING
            EncryptParam.hCryptProv = hCryptProv
            EncryptParam.ContentEncryptionAlgorithm.pszObjId = szOID_NIST_AES256_CBC
            EncryptParam.cbSize = Marshal.SizeOf(EncryptParam)

            FromStr = iMsg
            pbIn = EncodingGetBytes(FromStr)
            pcbIn = pbIn.Length

            cbOut = 0
            ' First call with a null output buffer. Success is judged by cbOut becoming nonzero,
            ' because the return value of the size query is not checked.
            lRet = CryptEncryptMessage(EncryptParam, 1, rgpb(0), pbIn, pcbIn, Nothing, cbOut)
            If cbOut = 0 Then
                mErrorCode = mRoutine + "CryptSignMessage-Get Data Size Error=" + CStr(Err.LastDllError)
                GoTo err_handle
            End If
            ReDim pbOut(cbOut - 1)
            lRet = CryptEncryptMessage(EncryptParam, 1, rgpb(0), pbIn, pcbIn, pbOut, cbOut)
            If lRet = 0 Then
                mErrorCode = mRoutine + "CryptSignMessage-Get Data Error=" + CStr(Err.LastDllError)
                GoTo err_handle
            End If

            lRet = CryptReleaseContext(hCryptProv, 0)
            ctxOut = BytesToHex(pbOut)
            mEncryptMessage = ctxOut
        Catch ex As Exception
            mErrorCode = mRoutine + "CryptSignMessage Error=" + ex.Message
            GoTo err_handle
        End Try
        ' The key container is deleted on both the success and the error path, so every call
        ' starts without a leftover "Cert" container.
        lRet = DeleteKeyContainer(m_KeyContainer)
        lRet = CryptReleaseContext(hCryptProv, 0)
        Return True
err_handle:
        lRet = DeleteKeyContainer(m_KeyContainer)
        lRet = CryptReleaseContext(hCryptProv, 0)
        Return False
    End Function

    ''' <summary>
    ''' iMsg is the hex produced by EncryptMessage. Decryption looks in the single store iCertStore
    ''' for a certificate with a private key that matches a recipient of the message. The text is
    ''' decoded with EncodingGetString into mDecryptMessage, and the method returns True on success.
    ''' </summary>
    Public Function DecryptMessage(ByVal iCertStore As IntPtr, ByVal iMsg As String) As Boolean Implements ICertService.DecryptMessage
        Dim DecryptParam As CRYPT_DECRYPT_MESSAGE_PARA
        Dim rghstrans(0) As IntPtr
        Dim decrypted() As Byte
        Dim pcbDecrypted As Integer
        Dim lRet As Long
        Dim pbIn() As Byte
        Dim cbIn As Integer
        Dim decmsg As String = ""
        mRoutine = "DecryptMessage-"
        mErrorCode = ""
        mDecryptMessage = ""
        Try
            pbIn = HexToBytes(iMsg)
            ' Byte count is half the hex length; for example, a 512-character string gives 256
            ' bytes.
            cbIn = Len(iMsg) / 2

            DecryptParam.dwMsgAndCertEncodingType = PKCS_7_ASN_ENCODING Or X509_ASN_ENCODING
            DecryptParam.cCertStore = 1
            rghstrans(0) = iCertStore
            ' Boxing copies the handle value, and pinning that box yields an address holding the
            ' handle, which the API reads as a one-element array of stores.
            DecryptParam.rghCertStore = VarPtr(rghstrans(0))
            DecryptParam.dwFlags = 0
            DecryptParam.cbSize = Marshal.SizeOf(DecryptParam)

            pcbDecrypted = 0
            ' Size query: decrypted is still Nothing, so only pcbDecrypted is filled. A zero
            ' result is treated as failure.
            lRet = CryptDecryptMessageA(DecryptParam, pbIn, cbIn, decrypted, pcbDecrypted, 0)
            If pcbDecrypted = 0 Then
                mErrorCode = mRoutine + "CryptDecryptMessage Data Size Error=" + CStr(Err.LastDllError)
                GoTo err_handle
            End If
            ReDim decrypted(pcbDecrypted - 1)
            lRet = CryptDecryptMessageA(DecryptParam, pbIn, cbIn, decrypted, pcbDecrypted, 0)
            If lRet = 0 Then
                mErrorCode = mRoutine + "CryptDecryptMessage-Get Data  Error=" + CStr(Err.LastDllError)
                GoTo err_handle
            End If
            decmsg = EncodingGetString(decrypted)
            mDecryptMessage = decmsg
        Catch ex As Exception
            mErrorCode = mRoutine + "CryptDecryptMessage Error=" + ex.Message
            GoTo err_handle
        Finally
            ' Runs on every exit, including the GoTo out of the Catch block, so the pinned store
            ' array is always released.
            FreePins()
        End Try
        Return True
err_handle:
        Return False
    End Function

    ''' <summary>
    ''' Creates an attached PKCS#7 signature over iMsg with SHA-256, and embeds the signer
    ''' certificate. The hex result goes to mSignMessage. It uses On Error instead of Try, so any
    ''' runtime error jumps to err_handle, which releases pins and returns False.
    ''' </summary>
    Public Function SignMessage(ByVal iCertContext As Long, ByVal iMsg As String) As Boolean
        Dim SignParam As CRYPT_SIGN_MESSAGE_PARA
        Dim lRet As Long
        Dim i As Long
        Dim rgpb(1) As Long
        Dim ctxOut As String = vbNullString
        Dim pbOut() As Byte
        Dim cbOut As Long
        Dim rgpbToBeSigned(1) As String
        Dim ctxIn As String = vbNullString
        Dim pbIn() As Byte
        Dim cbIn As Long
        On Error GoTo err_handle
        mRoutine = "SignMessage-"
        mErrorCode = ""
        mSignMessage = ""
        Dim FromStr As String
        FromStr = iMsg
        pbIn = EncodingGetBytes(FromStr)
        cbIn = pbIn.Length

        SignParam.dwMsgEncodingType = X509_ASN_ENCODING Or PKCS_7_ASN_ENCODING
        SignParam.pSigningCert = iCertContext
        SignParam.HashAlgorithm.pszObjId = szOID_NIST_sha256
        SignParam.pvHashAuxInfo = 0
        SignParam.cMsgCert = 1
        rgpb(0) = iCertContext

        ' Pins a boxed copy of the context value so rgpMsgCert points at one pointer, matching
        ' cMsgCert = 1.
        SignParam.rgpMsgCert = VarPtr(rgpb(0))
        SignParam.cMsgCrl = 0
        SignParam.cAuthAttr = 0
        SignParam.cUnauthAttr = 0
        SignParam.dwFlags = 0
        SignParam.dwInnerContentType = 0
        SignParam.cbSize = Marshal.SizeOf(SignParam)

        cbOut = 0
        Dim ctx As String

        ' fDetachedSignature = 0 keeps the content inside the blob, and cToBeSigned = 1 means a
        ' single buffer. pbOut is still Nothing here, so only cbOut is filled.
        lRet = CryptSignMessage(SignParam, 0, 1, pbIn, cbIn, pbOut, cbOut)
        If cbOut = 0 Then
            mErrorCode = mRoutine + "CryptSignMessage Data Size Error=" + CStr(Err.LastDllError)
            GoTo err_handle
        End If
        ReDim pbOut(cbOut - 1)
        lRet = CryptSignMessage(SignParam, 0, 1, pbIn, cbIn, pbOut, cbOut)
        If lRet = 0 Then
            mErrorCode = mRoutine + "CryptSignMessage Get Data  Error=" + CStr(Err.LastDllError)
            GoTo err_handle
        End If
        ctx = BytesToHex(pbOut)
        mSignMessage = ctx
        FreePins()
        Return True
err_handle:
        FreePins()


        Return False
    End Function

    ''' <summary>
    ''' Checks the signature of signer 0 in a hex signed blob such as SignMessage's output, using
    ''' the certificate carried in the blob. It does not set mRoutine or clear mErrorCode, so stale
    ''' text may remain after a True result.
    ''' </summary>
    Public Function VerifyMessage(ByVal iMsg As String) As Boolean Implements ICertService.VerifyMessage
        Dim VerifyParam As CRYPT_VERIFY_MESSAGE_PARA
        Dim rgpcbDecoded(1) As IntPtr
        Dim cbDecoded As Integer
        Dim lRet As Long
        Dim sdecbin As String
        Dim decbinh() As Byte
        Dim cbDecbinh As Integer
        Dim vmsgok As Boolean = False
        Dim hCryptProv As IntPtr
        Dim ptr1 As Byte() = Nothing

        Try
            If CryptAcquireContextA(hCryptProv, m_CSP, m_CSP, PROV_RSA_FULL, m_KEYSETm) = False Then
                If CryptAcquireContextA(hCryptProv, m_CSP, m_CSP, PROV_RSA_FULL, m_KEYSET) = False Then
                    mErrorCode = mRoutine + "-CryptProvider Error=" + CStr(Err.LastDllError)
                    GoTo err_handle
                End If
            End If

            sdecbin = iMsg
            decbinh = HexToBytes(sdecbin)
            ' Half the hex length gives the byte count. For example, 1000 hex characters give 500
            ' bytes.
            cbDecbinh = Len(sdecbin) / 2

            VerifyParam.dwMsgAndCertEncodingType = PKCS_7_ASN_ENCODING Or X509_ASN_ENCODING
            VerifyParam.hCryptProv = hCryptProv
            VerifyParam.pfnGetSignerCertificate = 0
            VerifyParam.pvGetArg = 0
            VerifyParam.cbSize = Marshal.SizeOf(VerifyParam)

            ' ptr1 is Nothing, so the API only verifies and reports the decoded size in cbDecoded,
            ' without returning the content.
            lRet = CryptVerifyMessageSignature(VerifyParam, 0, decbinh, cbDecbinh, ptr1, cbDecoded, 0)
            If lRet Then
                vmsgok = True
            Else
                vmsgok = False
                mErrorCode = mRoutine + "CryptVerifyMessageSignature Get Data  Error=" + CStr(Err.LastDllError)
                GoTo err_handle
            End If
            lRet = CryptReleaseContext(hCryptProv, 0)
        Catch ex As Exception
            mErrorCode = mRoutine + "CryptVerifyMessageSignature Error=" + ex.Message
            GoTo err_handle
        End Try
        Return vmsgok
err_handle:

        lRet = CryptReleaseContext(hCryptProv, 0)

        Return False
    End Function

    ''' <summary>
    ''' Reads the whole file, pins the array so pbData points at its first byte, and asks
    ''' PFXIsPFXBlob whether the bytes are PFX data. The pin is freed after the Try on every path.
    ''' </summary>
    Public Function PFXIsBlob(ByVal iPFXBlobFile As String) As Boolean Implements ICertService.PFXIsBlob
        Dim FileB As CRYPT_DATA_BLOB
        Dim pfxP As IntPtr
        Dim pfxbin() As Byte = Nothing
        mRoutine = "PFXIsBlob-"
        mErrorCode = ""
        Dim bt As Boolean = False
        Try
            pfxbin = GetFileBytes(iPFXBlobFile)
            FileB.cbData = pfxbin.Length
            pfxP = VarPtr(pfxbin)

            FileB.pbData = pfxP
            bt = (PFXIsPFXBlob(FileB) <> 0)
            If bt = False Then
                mErrorCode = mRoutine + "PFSIsPFXBlob Error=" + CStr(Err.LastDllError)
                bt = False
            End If
        Catch ex As Exception
            mErrorCode = mRoutine + "PFXIsBlob Error=" + ex.Message
            bt = False
        End Try
        FreePins()
        Return bt
    End Function

    ''' <summary>
    ''' Same check as PFXIsBlob, with the bytes taken from a hex string instead of a file.
    ''' </summary>
    Public Function PFXIsBlobHex(ByVal iPFXBlobHex As String) As Boolean Implements ICertService.PFXIsBlobHex
        Dim FileB As CRYPT_DATA_BLOB
        Dim pfxP As IntPtr
        Dim pfxbin() As Byte = Nothing
        mRoutine = "PFXIsBlob-"
        mErrorCode = ""
        Dim bt As Boolean = False
        Try
            pfxbin = HexToBytes(iPFXBlobHex)
            FileB.cbData = pfxbin.Length
            pfxP = VarPtr(pfxbin)

            FileB.pbData = pfxP
            bt = (PFXIsPFXBlob(FileB) <> 0)
            If bt = False Then
                mErrorCode = mRoutine + "PFSIsPFXBlobHex Error=" + CStr(Err.LastDllError)
                bt = False
            End If
        Catch ex As Exception
            mErrorCode = mRoutine + "PFXIsBlobHex Error=" + ex.Message
            bt = False
        End Try
        FreePins()
        Return bt
    End Function

    ''' <summary>
    ''' Checks iPassWord against the PFX file. Pinning the string gives the address of its first
    ''' UTF-16 character, which is the wide-string form that PFXVerifyPassword expects.
    ''' </summary>
    Public Function VerifyPFXPassword(ByVal iPFXBlobFile As String, ByVal iPassWord As String) As Boolean Implements ICertService.VerifyPFXPassword
        Dim FileB As CRYPT_DATA_BLOB
        Dim pfxP As IntPtr
        Dim pfxbin() As Byte = Nothing
        Dim pw() As Byte
        mRoutine = "VerifyPFXPassword-"
        mErrorCode = ""
        Dim bt As Boolean = False
        Try
            pfxbin = GetFileBytes(iPFXBlobFile)
            FileB.cbData = pfxbin.Length
            pfxP = VarPtr(pfxbin)

            FileB.pbData = pfxP
            pw = EncodingGetBytes(iPassWord)
            pfxP = VarPtr(iPassWord)
            bt = (PFXVerifyPassword(FileB, pfxP, 0) <> 0)
            If bt = False Then
                mErrorCode = mRoutine + "PFXVerifyPassword Error=" + CStr(Err.LastDllError)
                bt = False
            End If
        Catch ex As Exception
            mErrorCode = mRoutine + "VerifyPFXPassword Error=" + ex.Message
            bt = False
        End Try
        FreePins()
        Return bt
    End Function

    ''' <summary>
    ''' Imports the certificates and keys in a PFX file into a new temporary store and returns its
    ''' handle, or 0 with mErrorCode set. The caller closes that store with CloseStore. The password
    ''' is passed as a pinned UTF-16 string.
    ''' </summary>
    Public Function ImportPFXCert(ByVal iPFXBlobFile As String, ByVal iPassWord As String) As IntPtr Implements ICertService.ImportPFXCert
        Dim FileB As CRYPT_DATA_BLOB
        FileB = New CRYPT_DATA_BLOB
        Dim cert(1) As IntPtr
        mRoutine = "ImportPFXCert-"
        mErrorCode = ""
        Dim pfxbin() As Byte
        Dim pw() As Byte
        Dim lRet As Long
        Dim certStore As IntPtr
        Try
            pfxbin = GetFileBytes(iPFXBlobFile)
            FileB.cbData = pfxbin.Length
            Dim pfxP As IntPtr = VarPtr(pfxbin)
            FileB.pbData = pfxP
            pw = EncodingGetBytes(iPassWord)
            Dim pwP = VarPtr(iPassWord)
            ' A flags value of 0 makes the import use the default key placement.
            certStore = PFXImportCertStore(FileB, pwP, 0)
            If certStore = 0 Then
                mErrorCode = mRoutine + "PFXImportCertStore Error=" + CStr(Err.LastDllError)
                lRet = 0
            End If
        Catch ex As Exception
            mErrorCode = mRoutine + " ImportPFXCert Error=" + ex.Message
            lRet = 0
        End Try
        FreePins()
        Return certStore
    End Function

    ''' <summary>
    ''' Same as ImportPFXCert, but with PFX bytes that the caller has already loaded, for example
    ''' from ReadPFXBlob.
    ''' </summary>
    Public Function ImportPFXCertFromBytes(ByVal iPFXBlobBytes() As Byte, ByVal iPassWord As String) As IntPtr Implements ICertService.ImportPFXCertFromBytes
        Dim FileB As CRYPT_DATA_BLOB
        FileB = New CRYPT_DATA_BLOB
        Dim cert(1) As IntPtr
        mRoutine = "ImportPFXCertFromBytes-"
        mErrorCode = ""
        Dim pfxbin() As Byte
        Dim pw() As Byte
        Dim lRet As Long
        Dim certStore As IntPtr
        Try
            pfxbin = iPFXBlobBytes
            FileB.cbData = pfxbin.Length
            Dim pfxP As IntPtr = VarPtr(pfxbin)
            FileB.pbData = pfxP
            pw = EncodingGetBytes(iPassWord)
            Dim pwP = VarPtr(iPassWord)
            certStore = PFXImportCertStore(FileB, pwP, 0)
            If certStore = 0 Then
                mErrorCode = mRoutine + "PFXImportCertStore Error=" + CStr(Err.LastDllError)
                lRet = 0
            End If
        Catch ex As Exception
            mErrorCode = mRoutine + " ImportPFXCert Error=" + ex.Message
            lRet = 0
        End Try
        FreePins()
        Return certStore
    End Function

    ''' <summary>
    ''' Same as ImportPFXCert, with PFX bytes given as hex, for example from ReadPFXBlobToHex or
    ''' ExportPFXCert.
    ''' </summary>
    Public Function ImportPFXCertFromHex(ByVal iPFXBlobHex As String, ByVal iPassWord As String) As IntPtr Implements ICertService.ImportPFXCertFromHex
        Dim FileB As CRYPT_DATA_BLOB
        FileB = New CRYPT_DATA_BLOB
        Dim cert(1) As IntPtr
        mRoutine = "ImportPFXCertFromHex-"
        mErrorCode = ""
        Dim pfxbin() As Byte
        Dim pw() As Byte
        Dim lRet As Long
        Dim certStore As Long
        Try
            pfxbin = HexToBytes(iPFXBlobHex)
            FileB.cbData = pfxbin.Length
            Dim pfxP As IntPtr = VarPtr(pfxbin)
            FileB.pbData = pfxP
            pw = EncodingGetBytes(iPassWord)
            Dim pwP = VarPtr(iPassWord)
            certStore = PFXImportCertStore(FileB, pwP, 0)
            If certStore = 0 Then
                mErrorCode = mRoutine + "PFXImportCertStore Error=" + CStr(Err.LastDllError)
                lRet = 0
            End If
        Catch ex As Exception
            mErrorCode = mRoutine + " ImportPFXCertHex Error=" + ex.Message
            lRet = 0
        End Try
        FreePins()
        Return certStore
    End Function

    ''' <summary>
    ''' Exports every certificate in iCertStore, private keys included, as a password-protected PFX
    ''' and returns it as uppercase hex. A failed API call sets mErrorCode but does not stop the
    ''' method. If the size query fails, cbData stays 0, the buffer is empty and the result is "".
    ''' Callers must therefore check oErrorCode.
    ''' </summary>
    Public Function ExportPFXCert(ByVal iCertStore As IntPtr, ByVal iPassword As String) As String Implements ICertService.ExportPFXCert
        Dim FileB As CRYPT_DATA_BLOB
        FileB = New CRYPT_DATA_BLOB
        Dim cert(1) As IntPtr
        Dim pfxbin() As Byte
        Dim keybin As String
        Dim lRet As Long
        Dim pwbin() As Byte = Nothing
        Dim result As String
        mRoutine = "ExportPFXCert-"
        mErrorCode = ""
        Try
            ' A zero size and a null pointer turn the first call into a size query, which writes
            ' the needed length back into FileB.cbData.
            FileB.cbData = 0
            FileB.pbData = Nothing
            pwbin = EncodingGetBytes(iPassword)
            Dim pwP = VarPtr(iPassword)

            lRet = PFXExportCertStoreEx(iCertStore, FileB, pwP, 0, EXPORT_PRIVATE_KEYS)
            If lRet = False Then
                mErrorCode = mRoutine + "PFXExportCertStoreEx Get Size Error=" + CStr(Err.LastDllError)
                lRet = 0
            End If
            ReDim pfxbin(FileB.cbData - 1)
            Dim pxbinP As IntPtr
            ' The array is pinned so the second call can write the PFX bytes straight into it
            ' through pbData.
            pxbinP = VarPtr(pfxbin)
            FileB.pbData = pxbinP

            lRet = PFXExportCertStoreEx(iCertStore, FileB, pwP, 0, EXPORT_PRIVATE_KEYS)
            If lRet = False Then
                mErrorCode = mRoutine + "PFXExportCertStoreEx Get Data Error=" + CStr(Err.LastDllError)
                lRet = 0
            End If
            keybin = BytesToHex(pfxbin)
            result = keybin
        Catch ex As Exception
            mErrorCode = mRoutine + "ExportPFXCert Error=" + ex.Message
            Return Nothing
        Finally
            FreePins()
        End Try

        Return result
    End Function

    ''' <summary>
    ''' Removes a machine key container in two steps. It first opens the container to confirm it
    ''' exists, then acquires it with the delete flag. If the open fails, nothing is deleted and
    ''' mErrorCode stays "". The outcome is reported only through mErrorCode.
    ''' </summary>
    Public Function DeleteKeyContainer(ByVal strKeyContainer As String) As String Implements ICertService.DeleteKeyContainer

        Dim hCryptProv As IntPtr = IntPtr.Zero
        Dim hCryptProvN As IntPtr = IntPtr.Zero
        Dim CryptPROV_INFO As IntPtr = IntPtr.Zero
        Dim pbData As IntPtr = IntPtr.Zero
        Dim ptr As Byte() = Nothing
        On Error GoTo err_handle


        Dim B As Boolean
        Dim rt As String
        Dim mrt As Boolean = False
        Dim sFunctionName As String = "DeleteKeyContainer"
        mErrorCode = ""

        ' 删除当前密钥容器.
        If (CryptAcquireContextA(hCryptProv, strKeyContainer, m_CSP, PROV_RSA_FULL, m_KEYSETm) = False) Then
            GoTo err_handle
        Else
            If CryptAcquireContextA(hCryptProv, strKeyContainer, m_CSP, PROV_RSA_FULL, m_KEYSETd) = False Then
                mErrorCode = sFunctionName & "-CryptProvider Error2=" & Err.LastDllError
            Else : mErrorCode = ""
            End If
        End If

err_handle:

        B = CryptReleaseContext(hCryptProv, 0)
        Return rt

    End Function

    ''' <summary>
    ''' Reads a whole file into a byte array. The loop keeps calling Read because one call may
    ''' return fewer bytes than requested. On any error it returns Nothing without setting
    ''' mErrorCode.
    ''' </summary>
    Public Function ReadPFXBlob(ByVal strPath As String) As Byte() Implements ICertService.ReadPFXBlob
        Dim pfxBinary() As Byte = Nothing
        mErrorCode = ""
        Try
            Using fs As New FileStream(strPath, FileMode.Open, FileAccess.Read)
                pfxBinary = New Byte(fs.Length - 1) {}
                Dim Size As Integer = fs.Length
                Dim Offset As Integer = 0
                Do While Size > 0
                    Dim R As Integer = fs.Read(pfxBinary, Offset, Size)
                    ' A zero-byte read ends the loop early, for example when the file is shorter
                    ' than its reported length, and leaves the rest of the array zero.
                    If R = 0 Then Exit Do
                    Offset += R
                    Size -= R
                Loop
                Dim cbPFXBlob As Integer = pfxBinary.Length
                Return pfxBinary
            End Using
        Catch ex As Exception

        End Try
        Return Nothing
    End Function

    ''' <summary>
    ''' Reads the file like ReadPFXBlob and returns it as uppercase hex. On error it returns "",
    ''' with the bare exception message in mErrorCode.
    ''' </summary>
    Public Function ReadPFXBlobToHex(ByVal strPath As String) As String Implements ICertService.ReadPFXBlobToHex
        mErrorCode = ""
        Dim hexstring As String = ""
        Dim pfxBinary() As Byte = Nothing
        Try
            Using fs As New FileStream(strPath, FileMode.Open, FileAccess.Read)
                pfxBinary = New Byte(fs.Length - 1) {}
                Dim Size As Integer = fs.Length
                Dim Offset As Integer = 0
                Do While Size > 0
                    Dim R As Integer = fs.Read(pfxBinary, Offset, Size)
                    If R = 0 Then Exit Do
                    Offset += R
                    Size -= R
                Loop
                Dim cbPFXBlob As Integer = pfxBinary.Length
                hexstring = BytesToHex(pfxBinary)
            End Using
        Catch ex As Exception
            mErrorCode = ex.Message
        End Try
        Return hexstring
    End Function

    ''' <summary>
    ''' Replaces any existing file with exactly the bytes in arrData. arrData is taken ByRef but not
    ''' modified.
    ''' </summary>
    Public Function WritePFXBlob(ByVal strPath As String, ByRef arrData() As Byte) As Boolean Implements ICertService.WritePFXBlob
        mRoutine = " WritePFXBlob-"
        mErrorCode = ""
        Try
            If File.Exists(strPath) = True Then
                File.Delete(strPath)
            End If
            Dim fs As System.IO.FileStream
            fs = New FileStream(strPath, FileMode.Create)
            fs.Write(arrData, 0, arrData.Length)
            fs.Close()
            Return True
        Catch ex As Exception
            mErrorCode = mRoutine + "WritePFXBlob Error=" + ex.Message
            Return (False)
        End Try

    End Function

    ''' <summary>
    ''' Writes iMsg followed by a line break, using the StreamWriter default encoding of UTF-8.
    ''' ReadFile reads back only the first line, so a single-line hex string survives the round
    ''' trip.
    ''' </summary>
    Public Function WriteFile(ByVal iPath As String, ByVal iMsg As String) As Boolean Implements ICertService.WriteFile
        mRoutine = "WriteFile-"
        mErrorCode = ""
        Try
            Dim sw As System.IO.StreamWriter
            sw = New System.IO.StreamWriter(iPath)
            Dim s As String
            s = iMsg
            sw.WriteLine(s)
            sw.Close()
            Return True
        Catch ex As Exception
            mErrorCode = mRoutine + "WriteFile Error=" + ex.Message
        End Try
        Return False
    End Function

    ''' <summary>
    ''' Returns only the first line of the file. An empty file makes ReadLine return Nothing, which
    ''' is returned as is. An error returns "" with mErrorCode set.
    ''' </summary>
    Public Function ReadFile(ByVal iPath As String) As String Implements ICertService.ReadFile
        mRoutine = "ReadFile-"
        mErrorCode = ""
        Dim rl As String
        Try
            Dim sr As System.IO.StreamReader
            sr = New System.IO.StreamReader(iPath)
            rl = sr.ReadLine()

            sr.Close()
            Return rl
        Catch ex As Exception
            mErrorCode = mRoutine + "ReadFile Error=" + ex.Message
        End Try
        Return ""
    End Function

    ''' <summary>
    ''' Two uppercase digits per byte, so the output is exactly twice the input length. For example,
    ''' {&amp;H0A, &amp;HFF} gives "0AFF", and an empty array gives "".
    ''' </summary>
    Public Function BytesToHex(ByVal byte_array() As Byte) As String Implements ICertService.BytesToHex
        Dim s As String = ""
        Dim bldr As New StringBuilder(byte_array.Length * 2)

        For Each b As Byte In byte_array
            bldr.Append(b.ToString("X02"))
        Next b
        Return bldr.ToString
    End Function

    ''' <summary>
    ''' Rejects the whole string if any character is not a hex digit, including spaces, and returns
    ''' Nothing. Otherwise each pair of characters becomes one byte. For example, "0AFF" has length
    ''' 4 and gives 2 bytes: "&amp;H0A" converts to 10 and "&amp;HFF" to 255. An empty string gives
    ''' an empty array.
    ''' </summary>
    Public Function HexToBytes(ByVal HexString As String) As Byte() Implements ICertService.HexToBytes
        Dim BinaryString As Double
        Dim i As Double
        For i = 1 To Len(HexString)
            Select Case Mid$(HexString, CInt(i), 1)
                Case "1", "2", "3", "4", "5", "6", "7", "8", "9", "0", "A", "B", "C", "D", "E", "F", "a", "b", "c", "d", "e", "f" 'Avoid anything that is not allowed.
                Case Else
                    GoTo FunctionEnd
            End Select
        Next i
        BinaryString = Len(HexString) / 2 'Change array size to suit hex string.
        Dim BinaryHexString(0 To BinaryString - 1) As Byte
        Dim aCount As Double = 0
        For i = 1 To BinaryString 'Place every two hexa bytes in an element of the character array.
            ' The string "&H" followed by two digits is converted implicitly from a hex literal
            ' into a Byte; i * 2 - 1 is the one-based start of the pair.
            BinaryHexString(CInt(aCount)) = "&H" & Mid$(HexString, CInt(i * 2 - 1), 2)
            aCount += 1
        Next i
        Return BinaryHexString
FunctionEnd:
    End Function

    ''' <summary>
    ''' Changes the caller's array in place, replacing each zero byte with a space. It decodes with
    ''' Encoding.Default and trims the ends. For example, {72, 105, 0, 0} becomes "Hi  " and then
    ''' "Hi". Genuine leading or trailing spaces are lost as well.
    ''' </summary>
    Public Function EncodingGetString(ByRef strBytes() As Byte) As String Implements ICertService.EncodingGetString
        Dim ii As Integer
        For ii = 0 To UBound(strBytes)
            If strBytes(ii) = 0 Then
                strBytes(ii) = Asc(" ")
            End If
        Next

        Dim strString As String = System.Text.Encoding.Default.GetString(strBytes)
        Return Trim(strString)
    End Function

    ''' <summary>
    ''' Encoding.Default is the system ANSI code page on .NET Framework, so characters outside that
    ''' code page do not survive the trip through EncodingGetString.
    ''' </summary>
    Public Function EncodingGetBytes(ByVal strString As String) As Byte() Implements ICertService.EncodingGetBytes
        Dim areabuff() As Byte = System.Text.Encoding.Default.GetBytes(strString)
        Return (areabuff)
    End Function

    ''' <summary>
    ''' Loads a file with a single Read call. Exceptions are not caught here, so the callers' Try
    ''' blocks receive them. An empty file gives an empty array.
    ''' </summary>
    Public Function GetFileBytes(ByVal ifilename As String) As Byte()
        Using iohand As Stream = New FileStream(ifilename, FileMode.Open, FileAccess.Read)
            Dim nLen As Integer
            nLen = iohand.Length
            Dim filebuf(nLen - 1) As Byte
            iohand.Seek(0, SeekOrigin.Begin)
            iohand.Read(filebuf, 0, nLen)
            Return filebuf
        End Using
    End Function

    ' The object stays pinned until FreePins, which each caller runs after its native calls.
    Private Function VarPtr(ByVal e As Object) As IntPtr
        ' Value types are boxed, which copies them, before pinning. For a byte array the address
        ' is its first element, and for a string it is its first character.
        Dim gc As GCHandle = GCHandle.Alloc(e, GCHandleType.Pinned)
        Dim addr As IntPtr = gc.AddrOfPinnedObject()
        mPins.Add(gc)
        Return addr
    End Function

    ''' <summary>
    ''' After this, every address that VarPtr returned is no longer valid. Clearing the list keeps a
    ''' later call from freeing the same handles twice.
    ''' </summary>
    Private Sub FreePins()
        For Each gc As GCHandle In mPins
            gc.Free()
        Next
        mPins.Clear()
    End Sub

    ''' <summary>
    ''' Reads the native CERT_CONTEXT header and copies cbCertEncoded bytes of encoded certificate
    ''' into a managed array. The returned X509Certificate2 is independent of the native context,
    ''' which the caller still owns and frees.
    ''' </summary>
    Private Function CertFromContext(ByVal iCertContext As IntPtr) As X509Certificate2
        Dim ctx As CERT_CONTEXT = Marshal.PtrToStructure(iCertContext, GetType(CERT_CONTEXT))
        Dim der(ctx.cbCertEncoded - 1) As Byte
        Marshal.Copy(ctx.pbCertEncoded, der, 0, ctx.cbCertEncoded)
        Return New X509Certificate2(der)
    End Function

End Class
End Namespace
