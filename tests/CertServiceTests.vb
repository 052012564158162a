Imports System.IO
Imports System.Reflection
Imports System.Security.Cryptography.X509Certificates
Imports WebICCService114.CertService

''' <summary>
''' clsCert's jobs on the crypt32.dll and advapi32.dll stand-ins of stubs/.
''' </summary>
Public Class CertServiceTests
    ' A PFX of a self-signed certificate, CN=WebICC Signer, and its key, under the password pfx-pass.
    Const PfxHex As String = "30820609020103308205CF06092A864886F70D010701A08205C0048205BC308205B8308202B706092A864886F70D010706A08202A8308202A40201003082029D06092A864886F70D010701301C060A2A864886F70D010C0103300E04081D18EB7F4C91136E02020800808202706538B6AAF33D8EC3590C317794CCA35631ACB9DC6660CEFC03FF1E7D5CC4A0B800C0D37D5B565BBEC1DB977DF36578CCC12ACB0196D1E57B2267D33DE4EE5FE63A5DB5C624573D0D4769D9A41AD8E5639652C0A22130E18CBDCA3CD618BEDEA9F10EE1E05CFCC815C4AC1F75A55705E9DA5AA7165447B1FEB0D9C2F3E0681001E93A35F0D61B28CD5165DCC917AFB83592E00F166B64197B91B898EB6248FE954FBEBC4F4190A30EAF65D0376FBA2CC12D7664177C85932C101CAFE98FE05D5D901ADA61B87B3A8EC4D7D5863AB7E2B01CF05630F002A11BD7F7263AC63FB9C4267A23B34E0527C037E0CB8E08EF7935E183EA054EA29132B8A92D457D82ACAAF5BF0F6977A12B95554A9A12FBAB0AFC237835B8B2F5A4CFCD568AD729858F41D48E7E319C219DAAB3116B25D051E6A7F4711E55830039141927052E33DF1A6EF3BF417CAF343C90134D1FA7F964B87E631825591892462DC3D96909509487AAE4BFD423C9DB319398C684AD3F1F925F1AE22C05DC10C869F9818460A64198B3663BB3A34DE109AD0E8F35ABFBC65A8D8C686440CE32474B24185532A3035572B291CA3956B1AF6D7193566BD2A7C1F825C4C90703FE95FBAD481E52737C4AD3BDED1745432A5230201965E1814C6C2EC2F23AEC08590BC280AEBD0C130DCAA3B73863709B32CBEFA63920EED22ADFB238B80DAE2B65C281DEE7DBE99DDD27997F3FD7C40AB090FCD6486211E88E93100A424D399D4D4620178FC972451CF2CF2EBD2BA89991BE5C0E04253BA31F1D85941DD5BF47AA994A64BE4125ABED9B1804D574E7273737CB0C29EA3EF9C096AF016EC2E5C7075927E004BBD4D8E50010F93DAEDAC0762EFE6AF257B2DAA748A2308202F906092A864886F70D010701A08202EA048202E6308202E2308202DE060B2A864886F70D010C0A0102A08202A6308202A2301C060A2A864886F70D010C0103300E040807AC2840E038DD540202080004820280F0A8B2429692434E12026F9F7D02E6C6A5B36D0992466FF6CD4D147F3775232EAD03189F174E70A0D5ADA5BDDFCC789419A2ECECE741F7E714BB530448B36F892DF8D2ECB0CE7EF3F67B4D21F97F1B12AF14CEA1689AE1F899EF9C99127133D5EF9ADC699E98D87F5A6F75E2039B08454695420BBC666E8B18807BC0F0AEDAA07363100961BFF576DFBD791BB015896B1BF51D031A103CD2B1A375D36827FB2D7AB09530672D07D21055268FB467D96D48185531D46DE11309CB5CA15945AEE259E270E4C04DED6539ECF03A2179F6CE2C91B3DE3865C55776C977FA36EEF0DAA25114E3C4EFA43C071D6BFB86907910E08DDB3FDBB8A93B463BF4426551D66E67B92C31EDF7132318FCE25CE9200495836A72B0CEF7D83B981D721D5E0B6BD02CD2193838467418E526A4F3F6E2B1653E06275B9E1CA8D9528567275AC6BFD0FA5944F28D010F65A22C397C010354B487B27A0B405E1AA7EB6A2852248B40824D08ABE64EE4796381B8C8B591A593E1672D58CC8B951AE3185A8BEE04B38CA65126EDC7D0B400A1E6EDD69B8D8FA7CC68706D5D9AF72583B3379CE6A2B5DF4582DFAA4D56294CC8194C265DD08B735AA78DDD202CE33182290859C87A6664122C3B991E00B63E5A8DCECCD315D4DB6018AF40D7678E62C0E8D118434788D64BF137DF973833757D1EBB56735F0C7CBF2DA9601D40D79ADCCCA6D1A937D9F774CBD8325F921DF673471857482690E613DCC1383E675070C2C0E4F68427CE9851E19A26BCFE88E9101EC100D1B709D4D03B60DD3BF10D0EF8D884CF2AA7A1B2B56C017A9DF90AE2C1668CA0717740BF8D994736800941615DDC93274FB3B8304C32C901875F15001ED1748C101709BA68B41866A8F16F536181EB2505CB375D8B3125302306092A864886F70D0109153116041417FD81D0ACBB2865B592A83CDB25B0A88B68B5BA30313021300906052B0E03021A05000414B3B449CE8B856D82AC9EFD0FFF6FA7C2123FE6B90408BF8823E3D6D5BE5202020800"
    ''' <summary>
    ''' The subject name FindCert looks for in stores built from PfxHex.
    ''' </summary>
    Const Signer As String = "WebICC Signer"
    ''' <summary>
    ''' A current-user store that several tests fill and then remove with RemoveStore. Assert.Single
    ''' on its contents depends on it being gone at the start.
    ''' </summary>
    Const UserStore As String = "WebICCCerts"
    ''' <summary>
    ''' The Err.LastDllError expected when opening a key container that no longer exists.
    ''' </summary>
    Const NTE_BAD_KEYSET As Integer = &H80090016

    ''' <summary>
    ''' xUnit builds a new instance for each test, so oErrorCode and this clsCert never carry over
    ''' from one test to the next.
    ''' </summary>
    ReadOnly Cert As New clsCert
    ''' <summary>
    ''' The same PFX loaded by .NET, so serial number, raw data and thumbprint can be compared with
    ''' what clsCert reports.
    ''' </summary>
    ReadOnly Expected As New X509Certificate2(Cert.HexToBytes(PfxHex), "pfx-pass")

    ''' <summary>
    ''' Writes the PFX bytes to a new temporary file. Callers delete it themselves.
    ''' </summary>
    Private Function PfxFile() As String
        Dim FileName As String = Path.GetTempFileName()
        File.WriteAllBytes(FileName, Cert.HexToBytes(PfxHex))
        Return FileName
    End Function

    ''' <summary>The signer's certificate in a store of the PFX, with its key.</summary>
    Private Function SignerContext(Optional ByRef Store As IntPtr = Nothing) As IntPtr
        ' Each call imports the PFX into a new store. Store is an optional ByRef so callers that
        ' only need the context can leave it out.
        Store = Cert.ImportPFXCertFromHex(PfxHex, "pfx-pass")
        Return Cert.FindCert(Store, Signer)
    End Function

    ''' <summary>
    ''' Calls clsCert's private shared CryptAcquireContextA by reflection. Passing an argument array
    ''' lets the ByRef handle be written back, and the result is converted to Boolean late-bound.
    ''' </summary>
    Private Function AcquireContext(ByVal Container As String, ByVal Flags As Integer) As Boolean
        Dim Args() As Object = {IntPtr.Zero, Container, Nothing, 1, Flags}
        Return GetType(clsCert).GetMethod("CryptAcquireContextA", BindingFlags.NonPublic Or BindingFlags.Static).Invoke(Nothing, Args)
    End Function

    <Fact>
    Sub ChecksPfxBlobsAndTheirPasswords()
        Dim FileName As String = PfxFile()
        ' The file is kept open by another stream while PFXIsBlob runs, so PFXIsBlob has to open
        ' it with sharing that allows an existing reader.
        Using OpenElsewhere As FileStream = File.OpenRead(FileName)
            Assert.True(Cert.PFXIsBlob(FileName), Cert.oErrorCode)
        End Using
        Assert.True(Cert.PFXIsBlobHex(PfxHex), Cert.oErrorCode)
        ' A plain certificate's DER is not a PFX blob.
        Assert.False(Cert.PFXIsBlobHex(CertTests.TestCertHex))
        Assert.StartsWith("PFXIsBlob-PFSIsPFXBlobHex Error=", Cert.oErrorCode)
        Assert.True(Cert.VerifyPFXPassword(FileName, "pfx-pass"), Cert.oErrorCode)
        Assert.False(Cert.VerifyPFXPassword(FileName, "pfx-pas"))
        Assert.Equal("VerifyPFXPassword-PFXVerifyPassword Error=86", Cert.oErrorCode)
        File.Delete(FileName)
    End Sub

    <Fact>
    Sub ImportsPfxBlobsWithTheirKeys()
        Dim FileName As String = PfxFile()
        ' All three import paths must produce a store whose signer certificate still has its
        ' private key, which SignMessage proves.
        For Each Store As IntPtr In {Cert.ImportPFXCert(FileName, "pfx-pass"),
                                     Cert.ImportPFXCertFromBytes(Cert.HexToBytes(PfxHex), "pfx-pass"),
                                     Cert.ImportPFXCertFromHex(PfxHex, "pfx-pass")}
            Assert.NotEqual(IntPtr.Zero, Store)
            Assert.True(Cert.SignMessage(Cert.FindCert(Store, Signer), "with its key"), Cert.oErrorCode)
        Next
        Assert.Equal(IntPtr.Zero, Cert.ImportPFXCert(FileName, "wrong"))
        Assert.Equal("ImportPFXCert-PFXImportCertStore Error=86", Cert.oErrorCode)
        File.Delete(FileName)
    End Sub

    <Fact>
    Sub ExportsAPfxThatImportsBackWithTheKey()
        Dim Store As IntPtr
        SignerContext(Store)
        Dim Exported As String = Cert.ExportPFXCert(Store, "new pass")
        Assert.Equal("", Cert.oErrorCode)
        ' The export is protected only by the new password; the old one no longer opens it.
        Assert.Equal(IntPtr.Zero, Cert.ImportPFXCertFromHex(Exported, "pfx-pass"))
        Dim Again As IntPtr = Cert.ImportPFXCertFromHex(Exported, "new pass")
        Assert.True(Cert.SignMessage(Cert.FindCert(Again, Signer), "with its key"), Cert.oErrorCode)
    End Sub

    <Fact>
    Sub FindsACertificateBySubjectAndReadsIt()
        Dim Store As IntPtr
        Dim Context As IntPtr = SignerContext(Store)
        Assert.NotEqual(IntPtr.Zero, Cert.FindCert(Store, "icc sign"))
        Assert.Equal(Expected.SerialNumber, Cert.GetCertSerialNumber(Context))
        Assert.Equal(Convert.ToBase64String(Expected.RawData), Cert.GetCertRawData(Context))
        Assert.Equal(IntPtr.Zero, Cert.FindCert(Store, "nobody"))
        Assert.Equal("FindCert-FindCert Error=-2146885628", Cert.oErrorCode)
        Assert.True(Cert.CloseStore(Store))
        ' DuplicateContext returns the same pointer, and the context is expected to stay readable
        ' after its store is closed and one FreeCertContext.
        Assert.Equal(Context, Cert.DuplicateContext(Context))
        Assert.True(Cert.FreeCertContext(Context))
        Assert.Equal(Expected.SerialNumber, Cert.GetCertSerialNumber(Context))
    End Sub

    <Fact>
    Sub VerifiesCertificatesAgainstTheTrustedRoots()
        ' The self-signed signer is not trusted, but that outcome is a plain False with no error
        ' message.
        Assert.False(Cert.CertX509Verify(SignerContext()))
        Assert.Equal("", Cert.oErrorCode)
        ' A root certificate from the system's certificate directory verifies once it has been
        ' added to the user store.
        Dim Root As New X509Certificate2("/etc/ssl/certs/ISRG_Root_X1.pem")
        Assert.True(Cert.AddX509ToStore(UserStore, Cert.BytesToHex(Root.RawData)), Cert.oErrorCode)
        Dim Store As IntPtr = Cert.OpenStore(UserStore)
        Assert.True(Cert.CertX509Verify(Cert.FindCert(Store, "ISRG Root X1")), Cert.oErrorCode)
        Cert.CloseStore(Store)
        Assert.True(Cert.RemoveStore(UserStore), Cert.oErrorCode)
    End Sub

    <Fact>
    Sub KeepsCertificatesAndKeysInAUserStore()
        Dim Context As IntPtr = SignerContext()
        Dim Store As IntPtr = Cert.OpenStore(UserStore)
        Assert.True(Cert.AddContextToStore(Store, Context), Cert.oErrorCode)
        Cert.CloseStore(Store)
        ' Checks through .NET that AddContextToStore persisted exactly the signer's certificate
        ' under the store's name for the current user.
        Dim Mono As New X509Store(UserStore, StoreLocation.CurrentUser)
        Mono.Open(OpenFlags.ReadOnly)
        Assert.Equal(Expected.Thumbprint, Assert.Single(Mono.Certificates).Thumbprint)
        Mono.Close()

        ' GetSignCert finds the certificate in the named store, and its key stays usable, so
        ' signing with oCertContext works.
        Assert.True(Cert.GetSignCert(UserStore, Signer), Cert.oErrorCode)
        Assert.True(Cert.SignMessage(Cert.oCertContext, "with the key beside it"), Cert.oErrorCode)
        Assert.False(Cert.GetSignCert(UserStore, "nobody"))
        Assert.Equal("GetSignCert-CertFindCertificateInStore-Get Cert Error=-2146885628", Cert.oErrorCode)

        Store = Cert.OpenStore(UserStore)
        ' The deletion reaches the persisted store: .NET then sees it empty and a reopened store
        ' no longer finds the signer.
        Assert.True(Cert.DeleteContextFromStore(Cert.FindCert(Store, Signer)), Cert.oErrorCode)
        Mono.Open(OpenFlags.ReadOnly)
        Assert.Empty(Mono.Certificates)
        Mono.Close()
        Assert.Equal(IntPtr.Zero, Cert.FindCert(Cert.OpenStore(UserStore), Signer))

        Assert.True(Cert.AddX509ToStore(UserStore, CertTests.TestCertHex), Cert.oErrorCode)
        Assert.NotEqual(IntPtr.Zero, Cert.FindCert(Cert.OpenStore(UserStore), "WebICCTest"))
        Assert.True(Cert.RemoveStore(UserStore), Cert.oErrorCode)
        ' RemoveStore also removes the store's directory under the user's application data.
        Assert.False(Directory.Exists(Path.Combine(Environment.GetFolderPath(Environment.SpecialFolder.ApplicationData), ".mono", "certs", UserStore)))
    End Sub

    <Fact>
    Sub CopiesASerializedCertificateIntoAnotherStore()
        Dim Serialized As String = Cert.GetCertSerialFromContext(SignerContext())
        Assert.Equal("", Cert.oErrorCode)
        Dim Store As IntPtr = Cert.OpenMemoryStore()
        Assert.Equal(IntPtr.Zero, Cert.FindCert(Store, Signer))
        ' Lowercasing the serialized text checks that SetCertSerialToStore reads hex of either
        ' case.
        Assert.True(Cert.SetCertSerialToStore(Store, Serialized.ToLower()), Cert.oErrorCode)
        Assert.Equal(Expected.SerialNumber, Cert.GetCertSerialNumber(Cert.FindCert(Store, Signer)))
        Assert.False(Cert.SetCertSerialToStore(Store, "0102"))
        Assert.StartsWith("SetCertSerialToStore-CertAddSerializedElementToStore Error=", Cert.oErrorCode)
    End Sub

    <Fact>
    Sub EncryptsToACertificateAndDecryptsWithItsKey()
        Dim Store As IntPtr
        Dim Context As IntPtr = SignerContext(Store)
        Assert.True(Cert.EncryptMessage(Context, "密碼 1234"), Cert.oErrorCode)
        Assert.Contains("060960864801650304012A", Cert.oEncryptMessage) ' AES-256-CBC
        Assert.True(Cert.DecryptMessage(Store, Cert.oEncryptMessage), Cert.oErrorCode)
        Assert.Equal("密碼 1234", Cert.oDecryptMessage)
        Dim WithoutKey As IntPtr = Cert.OpenMemoryStore()
        ' The store gets only a serialized copy without the key, so decryption fails with the Data
        ' Size error.
        Cert.SetCertSerialToStore(WithoutKey, Cert.GetCertSerialFromContext(Context))
        Assert.False(Cert.DecryptMessage(WithoutKey, Cert.oEncryptMessage))
        Assert.StartsWith("DecryptMessage-CryptDecryptMessage Data Size Error=", Cert.oErrorCode)
    End Sub

    <Fact>
    Sub SignsAMessageThatVerifiesUntilItIsChanged()
        Dim Context As IntPtr = SignerContext()
        Assert.True(Cert.SignMessage(Context, "簽 sign me"), Cert.oErrorCode)
        Dim Signed As String = Cert.oSignMessage
        ' The signed output carries the message itself, so its bytes' hex appears inside it along
        ' with the certificate's DER.
        Assert.Contains(Cert.BytesToHex(Cert.EncodingGetBytes("簽 sign me")), Signed)
        Assert.Contains("0609608648016503040201", Signed) ' SHA-256
        Assert.Contains(Cert.BytesToHex(Expected.RawData), Signed)
        Assert.True(Cert.VerifyMessage(Signed), Cert.oErrorCode)
        ' Replacing the hex of "sign me" with that of "sign my" changes only the content, and
        ' verification must then fail.
        Assert.False(Cert.VerifyMessage(Signed.Replace(Cert.BytesToHex(Cert.EncodingGetBytes("sign me")), Cert.BytesToHex(Cert.EncodingGetBytes("sign my")))))
        Assert.Contains("CryptVerifyMessageSignature Get Data  Error=", Cert.oErrorCode)
        Dim WithoutKey As IntPtr = Cert.OpenMemoryStore()
        Cert.SetCertSerialToStore(WithoutKey, Cert.GetCertSerialFromContext(Context))
        ' A certificate copied without its key cannot sign.
        Assert.False(Cert.SignMessage(Cert.FindCert(WithoutKey, Signer), "sign me"))
    End Sub

    <Fact>
    Sub DeletesKeyContainers()
        ' Creates a named container, deletes it through clsCert, then shows that opening it again
        ' fails with NTE_BAD_KEYSET.
        Assert.True(AcquireContext("WebICC Box", 40))
        Cert.DeleteKeyContainer("WebICC Box")
        Assert.False(AcquireContext("WebICC Box", 32))
        Assert.Equal(NTE_BAD_KEYSET, Err.LastDllError)
        ' EncryptMessage must leave no container named "Cert" behind.
        Assert.True(Cert.EncryptMessage(SignerContext(), "message"), Cert.oErrorCode)
        Assert.False(AcquireContext("Cert", 32))
    End Sub
End Class
