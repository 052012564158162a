Imports System.IO
Imports System.Security.Cryptography.X509Certificates
Imports WebICCService114.CertService

''' <summary>
''' Tests clsSSL's root-store imports, netsh binding, password encryption and log, and clsCert's
''' store, file and encoding helpers.
''' </summary>
Public Class CertTests
    ' A self-signed certificate, CN=WebICCTest, DER in hex.
    Public Const TestCertHex As String = "308202063082016FA00302010202147FA2C37C6ECF04738BCF0A1040362BC837D26A65300D06092A864886F70D01010B050030153113301106035504030C0A57656249434354657374301E170D3236313231363031313330305A170D3436313231313031313330305A30153113301106035504030C0A5765624943435465737430819F300D06092A864886F70D010101050003818D0030818902818100A592F77F8DE6B69B45C696B655C62E9A478B60DE5DB4C86DC78D603F0C6662205B1EB8895B59E76F6EDD583790D3E406C9FC95AE65CC1ABC5F091D802DEBA3BFF31AC35896C33069D744C18C21B0A3C6ABE5C9858188D6D042058A463E31184A9F6EB26DA766F899BA84F0767D9FBF2FCED1EEC27A3C161C56148E38639259FF0203010001A3533051301D0603551D0E041604145520AEA66C100DBFD35F172B523E0285EB8B15D8301F0603551D230418301680145520AEA66C100DBFD35F172B523E0285EB8B15D8300F0603551D130101FF040530030101FF300D06092A864886F70D01010B050003818100422BCEE92FA845DF60C93A45E78802CA3F173D61367E9421ABC20AE2D82DC147F88A672C7C1AC9E5403E9C2394F15683016F5A0E531A96FF11D3F23D6ABE098CA8D89747E37873564E75C35AC8DB860A9DB20F86BC73374E71AA3F5EA1CDBC2AFA6E223AB0E6EE0DB3B5F942299B9161592E1D304564D052A81936E867B6597C"

    ''' <summary>
    ''' Reads the log from the path ProductionCode builds. Tests save its length first so they can
    ''' check only the text a call adds.
    ''' </summary>
    Private Function LogText() As String
        Dim Prod As New ProductionCode
        Return File.ReadAllText(Prod.mProgPath & Prod.mLogName)
    End Function

    <Fact>
    Sub EncryptsAndDecryptsPasswords()
        Dim SSL As New clsSSL
        Assert.Equal("pass word", SSL.Decrypt_AES_Base64(SSL.Encrypt_AES_Base64("pass word")))
        ' Input that is not Base64 gives an empty string rather than an exception.
        Assert.Equal("", SSL.Decrypt_AES_Base64("not base64!"))
    End Sub

    <Fact>
    Sub ImportsTheCertificatesIntoTheMachineRoot()
        Dim Store As New X509Store(StoreName.Root, StoreLocation.LocalMachine)
        Store.Open(OpenFlags.ReadWrite)
        ' Removes any earlier UicCA and localhost certificates first, so Assert.Single proves that
        ' one import happened and no old copy is left.
        For Each Name As String In {"UicCA", "localhost"}
            Store.RemoveRange(Store.Certificates.Find(X509FindType.FindBySubjectName, Name, False))
        Next
        Store.Close()
        Dim SSL As New clsSSL
        Assert.True(SSL.ImportCA())
        Assert.True(SSL.ImportSSL(), SSL.mErrorCode)
        Store.Open(OpenFlags.ReadOnly)
        Assert.Single(Store.Certificates.Find(X509FindType.FindBySubjectDistinguishedName, "CN=UicCA", False))
        Assert.Single(Store.Certificates.Find(X509FindType.FindBySubjectDistinguishedName, "CN=localhost", False))
        Store.Close()
    End Sub

    <Fact>
    Sub BindsAndUnbindsTheCertificateThroughNetsh()
        Dim State As String = NewNetshState()
        ' The binding's appid is expected to be the assembly's Guid attribute in braces.
        Dim AppId As String = CType(GetType(clsSSL).Assembly.GetCustomAttributes(GetType(Runtime.InteropServices.GuidAttribute), False)(0), Runtime.InteropServices.GuidAttribute).Value
        Dim SSL As New clsSSL
        Assert.True(SSL.ImportSSL(), SSL.mErrorCode)
        Assert.True(SSL.AddCertBinding())
        Assert.Equal({"urlacl url=http://*:8081/ user=everyone",
                      "sslcert ipport=127.0.0.1:8443 certstorename=Root certhash=b92c46a8413f55aa7f7bc3af7c1cf395b5aad9c9 appid={" & AppId & "}"},
                     File.ReadAllLines(State))
        Dim Before As Integer = LogText().Length
        ' Binding a second time fails, and clsSSL writes "Cert Binding Fail" to the log instead of
        ' throwing.
        Assert.False(SSL.AddCertBinding())
        Assert.Contains("Cert Binding Fail", LogText().Substring(Before))
        Assert.True(SSL.DeleteCertBinding())
        ' DeleteCertBinding removes both the certificate binding and the URL reservation.
        Assert.Empty(File.ReadAllLines(State))
    End Sub

    <Fact>
    Sub RefusesToBindACertificateThatIsNotInTheStore()
        Dim State As String = NewNetshState()
        Dim Store As New X509Store(StoreName.Root, StoreLocation.LocalMachine)
        Store.Open(OpenFlags.ReadWrite)
        Store.RemoveRange(Store.Certificates.Find(X509FindType.FindBySubjectName, "localhost", False))
        Store.Close()
        Dim SSL As New clsSSL
        Dim Before As Integer = LogText().Length
        Assert.False(SSL.AddCertBinding())
        Assert.Contains("Cert Binding Fail SSL 憑證新增失敗，錯誤: 1312", LogText().Substring(Before))
        ' The URL reservation is still recorded although the certificate binding failed, so it is
        ' added before the certificate is bound.
        Assert.Equal({"urlacl url=http://*:8081/ user=everyone"}, File.ReadAllLines(State))
    End Sub

    <Fact>
    Sub WritesTheLog()
        ' A Guid makes the line unique, so EndsWith proves this call wrote the last log entry.
        Dim Line As String = "log test " & System.Guid.NewGuid().ToString()
        Dim SSL As New clsSSL
        SSL.WriteMBankLog(Line)
        Assert.EndsWith(" " & Line & Environment.NewLine, LogText())
    End Sub

    <Fact>
    Sub AddsAndRemovesAnX509CertificateInAUserStore()
        Dim Cert As New clsCert
        Dim Store As New X509Store("WebICCTest", StoreLocation.CurrentUser)
        Assert.True(Cert.AddX509ToStore("WebICCTest", TestCertHex), Cert.oErrorCode)
        Store.Open(OpenFlags.ReadOnly)
        Assert.Single(Store.Certificates.Find(X509FindType.FindBySubjectName, "WebICCTest", False))
        Store.Close()
        Assert.True(Cert.RemoveX509FromStore("WebICCTest", TestCertHex), Cert.oErrorCode)
        Store.Open(OpenFlags.ReadOnly)
        ' Removing by the same hex leaves the store empty.
        Assert.Empty(Store.Certificates)
        Store.Close()
    End Sub

    <Fact>
    Sub WritesAndReadsFiles()
        Dim Cert As New clsCert
        Dim FileName As String = Path.GetTempFileName()
        Assert.True(Cert.WriteFile(FileName, "first line"))
        Assert.Equal("first line", Cert.ReadFile(FileName))
        ' WritePFXBlob overwrites the text file, and ReadPFXBlobToHex gives uppercase hex of the
        ' same bytes.
        Assert.True(Cert.WritePFXBlob(FileName, New Byte() {1, 2, &HFF}))
        Assert.Equal(New Byte() {1, 2, &HFF}, Cert.ReadPFXBlob(FileName))
        Assert.Equal("0102FF", Cert.ReadPFXBlobToHex(FileName))
        File.Delete(FileName)
        ' A missing file reads as an empty string, with the error recorded in oErrorCode.
        Assert.Equal("", Cert.ReadFile(FileName))
        Assert.StartsWith("ReadFile-ReadFile Error=", Cert.oErrorCode)
    End Sub

    <Fact>
    Sub EncodesTextAndTurnsZeroBytesIntoSpaces()
        Dim Cert As New clsCert
        Assert.Equal(New Byte() {65, 66}, Cert.EncodingGetBytes("AB"))
        ' Zero bytes become spaces and the ends are trimmed, so five bytes give "A B".
        Assert.Equal("A B", Cert.EncodingGetString(New Byte() {0, 65, 0, 66, 0}))
    End Sub
End Class
