Imports System.Net
Imports System.Security.Cryptography
Imports System.Security.Cryptography.X509Certificates
Imports System.Text
Imports WebICCService114.CertService

Public Class clsSSL
    ''' <summary>
    ''' Fields are set in declaration order when an instance is created, so mProd must stay above
    ''' the fields that read settings from it. key and iv are declared further down but are also set
    ''' before any method can run.
    ''' </summary>
    Dim mProd As ProductionCode = New ProductionCode
    Dim mCert As clsCert = New clsCert
    Dim mRootCAHex As String = "" '目前使用的ROOT憑證
    ''' <summary>
    ''' This holds Base64 cipher text that Decrypt_AES_Base64 turns back into the password just
    ''' before use. It must therefore be output of Encrypt_AES_Base64 made with the same key and iv.
    ''' </summary>
    Dim mRootCAPwd As String = mProd.GetRootCAPwd
    Dim mSSLHex As String = "" '目前使用的SSL憑證
    Dim mSSLPwd As String = mProd.GetSSLPwd
    Dim mCertSubjectName As String = mProd.GetCertSubjectName
    Dim mCertBindingIP As String = mProd.GetCertBindingIP
    Dim mCertBindingPort As String = mProd.GetCertBindingPort
    Dim mCertThumbprint As String = ""
    Dim mRoutine As String = ""
    ''' <summary>
    ''' Public so callers can read why a step failed; it holds the mRoutine prefix followed by the
    ''' exception message. ImportCA and ImportSSL clear it on entry. AddCertBinding only writes it
    ''' on an exception and never clears it, and DeleteCertBinding never touches it.
    ''' </summary>
    Public mErrorCode As String = ""
    Dim mLog As String = ""
    Dim mLogFile As String

    ''' <summary>
    ''' Loads the embedded certificate and puts it in the local machine's trusted root store. It
    ''' returns True only when every step up to Close ends without an exception; otherwise it logs
    ''' the failure, sets mErrorCode and returns False.
    ''' </summary>
    Public Function ImportCA() As Boolean
        mRoutine = "ImportCA-"
        mRootCAHex = "3082032830820210A0030201020214711FAC006FC19C30BC5750638258C7A6BEFC7C2D300D06092A864886F70D01010B05003010310E300C06035504030C055569634341301E170D3231313131363030353934355A170D3431313131313030353934355A3010310E300C06035504030C05556963434130820122300D06092A864886F70D01010105000382010F003082010A0282010100B9E5F45E4440BF5D7234DE53AD5ED5A3C0C15007E512366337AC3C550B7825251B7989D559075D9BA91AB543DF1CC2BF0998DB45EC3CB802524DBA990A56F6B862410DFEB6D5850199B5E04BCB312C91A74C7C403AD4D14D21AE80581CCAD0F51840267BD3DAA0EB3C6A515EF4CB93D53ABF5F172DF83DA460CEF39792212532B7D3411CC0683FC3E30846A74FBAA806FB3ACFCF67837F625A4FD391E02D60AFFB1B10EF16636658FBBA43A5942D80AC57DD73038B35C5DF109C91D764DDF057B8863085B378E319D78C86DD8B7AD5B2333857A65E8FD33C8773CEAF3186566BDC66B3DE6E5854A4865C207ABB223CF12F15F368694DD93CAE2ABFDD5C51A8430203010001A37A3078300E0603551D0F0101FF0404030201F630120603551D130101FF040830060101FF020100301D0603551D0E04160414EEBD5450D129C3E4AEE6BA0B6DA69A46DDFBE089301D0603551D250416301406082B0601050507030106082B0601050507030230140603551D11040D300B82096C6F63616C686F7374300D06092A864886F70D01010B050003820101006539B8C4DFDB18053D395521B74ACD80796453CD8564395E6162B17D304B1436699F85C645B43070F4D829AD3455EC4193E5D4DADF9D77A483146D52EC919C8D55CF6FC1A7644B087549CA463C0F3E0932C98224475D54DCE1087FFD365759F03F64C9EFB4568194C727A945DCCB442FDEA2BC3767723802509200195DF832754248235F59E9FFE6E7DCCED3DFA59B8C28EC686761FB084FD039B255CCF52435EFCFA5AD488C62893791BDA631EFC46D4D1BEDFE79A4AD6A3EF166755DAAA663898EE684F80E688AC4FD6BB8B345FFCD51400965F13C06153846E4FAFAD8700D55E957B1EBCC684B9357F886839D20386679D0913BDB7C5949EDEE618A985EAB"
        mErrorCode = ""
        mLog = "ImportCA Start..."
        WriteMBankLog(mLog)
        Dim lsuccess As Boolean = False
        Try
            Dim certByte() As Byte = mCert.HexToBytes(mRootCAHex)
            mLog = "LoadCAImportByte..."
            WriteMBankLog(mLog)
            ' If decryption fails, Decrypt_AES_Base64 returns an empty string, which is then
            ' passed on as the password. Any exception from this constructor is handled by the
            ' Catch below.
            Dim cert As New X509Certificate2(certByte, Decrypt_AES_Base64(mRootCAPwd), X509KeyStorageFlags.Exportable)
            ' Opening a LocalMachine store for writing needs administrator rights; without them
            ' Open throws, and the method returns False with mErrorCode set.
            Dim store As New X509Store(StoreName.Root, StoreLocation.LocalMachine)
            store.Open(OpenFlags.ReadWrite)
            mLog = "ImportCA root open OK..."
            WriteMBankLog(mLog)
            ' Remove does nothing when the certificate is absent, so a first install and a
            ' reinstall both get through. Removing first lets the freshly loaded object take the
            ' place of any copy already stored.
            store.Remove(cert)
            mLog = "ImportCA root Remove OK..."
            WriteMBankLog(mLog)


            store.Add(cert)
            mLog = "ImportCA root add OK..."
            WriteMBankLog(mLog)
            store.Close()
            lsuccess = True
        Catch ex As Exception
            mErrorCode = mRoutine & ex.Message
            mLog = "ImportCA Error=" & ex.Message
            WriteMBankLog(mLog)
        End Try
        mLog = "ImportCA End..."
        WriteMBankLog(mLog)
        Return lsuccess
    End Function
    ''' <summary>
    ''' Follows the same steps as ImportCA, using the SSL certificate and its own password. This
    ''' certificate also goes into the Root store, which is the store AddCertBinding names in
    ''' certstorename, so the two methods must stay in step.
    ''' </summary>
    Public Function ImportSSL() As Boolean
        mRoutine = "ImportSSL-"
        mSSLHex = "308209610201033082092706092A864886F70D010701A08209180482091430820910308203C706092A864886F70D010706A08203B8308203B4020100308203AD06092A864886F70D010701301C060A2A864886F70D010C0103300E04081CA162BD1487768F0202080080820380C70BF0720EDE5719805FE0A9831B9BB62938244C71189CE086F2022383EAB4D79ACF8BF21FD950DCDF8088902016F7D0631226024C77B43B73BE2D74FC310AA96AC6B5A53225D748E8C073FFD10F8A4511B0E15BC8558AE49CDE16571691A0D3ADFD94987A9D907671F28AFA7E9E758EE61AA213057DDD98D877B801CA7259E40EF62ECD7CE9A51C4959970CAF50640038772808F0BAD59D55C6F881E64C31F03A4C4DE8385C1A9CA49F2D3DB86F04DE75A442ECA9BB3057F271BCBDE6FFFFD70DA7DDB97A93B48301E2A62F15737CF0BBE960A9EF1E903FA9DFDBC4DFDA75E94016B861F187196366F82225727088123A494714761CECEF67E8612C2B92CCF5C11C10B3BC4C9BEF7A08417A62183D4E21B85FEE349B833AC3552946C109D448EA41F6E8910A8834EA0A0E5CACD4A882838CC6E69FCBF66D6CD2116F78C409A1E92AD7D6C95C0FB95520A3885176B332BF34407F0A473EBA681286160EBC0DF120AF0D349DDB93AEA27E56C9A17EF1F5556485EE2BDDAD2D35EDF2078DBB3E4D6F2FB8DD160E8732B4972821EAB7627D0FD42A6BCB0CDE126A7AE47DEB7FFC475A926CC0C41667776A2C1465E60884DBF3DE8728036A543BE4B2045C9BB234ECD31C167C3FB8302F3F161D2E3DC315F41DBFFD164342AA76ADA46F3F6BCC57B08660125E08025B3293E690FB413B990CB904D4B2F259C473B92268F6021344FE82B48E32D5F4F6244BFE748C14B1F76428B3141A3D13B21E2E2800B106D62F03657331C19EBBEEB5DAA4325C52F6C9600F8E69907C1F5050194F5CC3F9B06B1723CCE3F290443818D9E09E5265BB5DEE6F900266A726210972438B5BE0790CB4D9D2C33DAEFE04FB979E5346594BF6930D44B0E11FA9D3A38410EFF6151EAD0DF4EA6DE5EE1C778295FC065486C15344B042443855E0C0F1E8B33FB4ECA7EC57890018AE047FDBB7153AAFE5A1B1E724D95980812ABDBB38946DAAB72ADAB5A9FBAF6FAC67F3EE8E7D639C84312953D8A7E214BAE83EF6543D8B45B463A323A55DB56CD394FAEF83749FA674690A6286CE5144791F0052D9905E4D0A123478F6DD83A478F10D2FE59F191677CBB1E9A3976AC6F6C259A7E0F235B668BA2743C9DEE2B98DCC7957C4B38006E43BCBB8818C6B9C18DF9BF0FBBD65845BB2DB194BAAA610B2CE35A5CC3E0B07AFB77DEEA6E8C947B34E8D30FFA7A0369177625924CA60D5AC769FEF80AD5FA46D232675BF3866622A64B9939E6349B9A4080902C03082054106092A864886F70D010701A08205320482052E3082052A30820526060B2A864886F70D010C0A0102A08204EE308204EA301C060A2A864886F70D010C0103300E0408B48AA5532F64FDFC02020800048204C82BB35EA75A1FE962ED394A5CBAF88EBA1449ACD8FEB6E75EEF3B55ECF43E5FECD2889C64BA1A70599DD2ECA6C05E34A82F6723EE5BFD83B804B814776CD3B4C89C72D6D3EB4346AE0EB3516F3D3C32C3256CB74EBDC4CA456287D199D039452E7D2EDFA93A95E04BE6CCC3392D62572D80211802A9191B542A43E0C44E2B61932680839B14F526E4054322B88026CD641961D92E78DD3219A3DA51B80D9C3F9FEBE198D79D3BBA46EADACCBE526F554E9954A26A03AC29512FFBE03848C990DB9D38296A7817974A3DF8FE194B341A0F4691E963DE15DAB842696096034756E7A4B0214022911780DA2C951F4B2AE9582B20E027556126525D18AD157BF1CBD1323558AEA1DD16E7560AA585111CB5C6E20BD20EF6A8347B53F606FE339A080C62AB6FC80190C4EF1AE6684E876C0839F15497E50AC2CC05726C0E0402FE66E3996A09E0DA66EAEB81B591EEAA40874D4213269EE82CC99C7D92F4750AF93D036461EB85FD9EDEED6E09F1BD5A473C13766026E9A490AFC6DDDB18E9D9365E1C3B1A616C176989493607252689640FABB25965BE9CA38AB36965F4542F5478D91A7B832EA299036F85E5E7BF31C0A312815E9655EE70FB78A1CB39CC9D91AE138B377E4B54CBBAA2B734209F45021B67D9905ECF13A3818871898C18B9C86405E2EA7AFCBEE6F2D6DF0990FC6BE81FBD3E5D041FD08F19C0E64A957E1D39876612CC2C59AE5B4ED8A1D48065E4D01EF85EBECAEAB12D33C0D763CA4A893D687124094B16F99BCA2D6C398A74E60153130BF8812C65996588EB927E7FA5146FFD6BFD19F1263CB22F5BBD62B25FE22E4C2DF490293582ADBF5E095249595C9AAC081A4A9FB1D0F49A2570B892F9002F906578A3B7B9E7DC2E71A601A70E494DEEEDDF61751EB0BBC1AED0C998C8061D722DA887FE2B412167A7EE8BC46F38229E6BC9F8B22131A0E189CD98956D6B935AF5295A32CD39B64804DA00C6F1BE297A0C434E99421F9B737B3669FB92ADC6CF1009739B3AF7FD68312EA0112D739C412A49B9A479DD1E1F79D878589C8C4F2A0090304F3B5482EB97A81B23C4B9FE69E8FBBBB75A31D22A3FF57AFEA1D9363886A36A897F00A37B48FC64ECFCD4A8A9382AF97C3122F8BC0317DE81BB350A86A00AE4318FBF96EBC7CC0507F89DECB91ABDB4BE6C77843FB97874A98F0592B775B9BBB8FD4979BF0C6FD5F97514609801F5E5F4DE814AA256EA54D8E9AD49DFE363E8FBA20EA6D5A15EC307F1BCF824E77306C933E97333A5B7EEF65A9219CD6BD9DB81792D6A15B6DE4631EC5307130C841621C1D359EE423E2456752CC725210CF1B825C3DC1C4E36038FA44B0A58ECCA90F60E637F73054855F75B76B23AF1DA581E701146FBF4F9B98AE7899DA92B166C7299A7C1D7EFC23BE02BD78D914F0B806D80F80749F15A4C9369051A55D08A1A8EFA5AE9ECF09CB6DCE42368C88643945B90FC247CF1BDB06127A0DA5D92C76350B7374E43E9D03E3D61E9CEB3BA9E6E6BA9DB0AAD130E74416BA6B6D84A071E94F9ED00931A94B4F21E9F0B97802892AB83EA83A0D791E6FFCAD5EBBFC4101697978A60E1CBEADA383EF1CFC2A249999B694BC4BD0235D405EFDAE80BD3F97D5A8088BCF15F7935D353E7266C1E53715E73F87F01ECA040A4BC897E4F169031897BAD98AEA9D1B7844E8EC9E4FE610C9FD7E499A974CF7265E198CE47227EF1555EEFD18F3125302306092A864886F70D01091531160414B92C46A8413F55AA7F7BC3AF7C1CF395B5AAD9C930313021300906052B0E03021A05000414265A17A92B8C8EA491579D1176C1AEA0F5B30D180408C726A5EE3D64440702020800"
        mErrorCode = ""
        mLog = "ImportSSL Start..."
        WriteMBankLog(mLog)
        Dim lsuccess As Boolean = False
        Try
            Dim certByte() As Byte = mCert.HexToBytes(mSSLHex)
            mLog = "ImportSSL ImportByte..."
            WriteMBankLog(mLog)
            Dim cert As New X509Certificate2(certByte, Decrypt_AES_Base64(mSSLPwd), X509KeyStorageFlags.Exportable)
            Dim store As New X509Store(StoreName.Root, StoreLocation.LocalMachine)
            store.Open(OpenFlags.ReadWrite)
            mLog = "ImportSSL root open OK..."
            WriteMBankLog(mLog)
            store.Remove(cert)
            mLog = "ImportSSL root Remove OK..."
            WriteMBankLog(mLog)


            store.Add(cert)
            mLog = "ImportSSL root add OK..."
            WriteMBankLog(mLog)
            store.Close()
            lsuccess = True
        Catch ex As Exception
            mErrorCode = mRoutine & ex.Message
            mLog = "ImportSSL Error=" & ex.Message
            WriteMBankLog(mLog)
        End Try
        mLog = "ImportSSL End..."
        WriteMBankLog(mLog)
        Return lsuccess
    End Function
    ''' <summary>
    ''' Runs netsh twice: first to reserve the URL prefix mProd.mhttpPrefix2 for everyone, then to
    ''' bind a certificate to the IP:port endpoint under this assembly's GUID. Only the second
    ''' command's output decides the result. ImportSSL must have run first so that a certificate
    ''' with the thumbprint below is in the Root store.
    ''' </summary>
    Public Function AddCertBinding() As Boolean
        mRoutine = "AddCertBinging-"
        Dim lsuccess As Boolean = False
        mLog = "AddCertBinding Start..."
        WriteMBankLog(mLog)
        Try
            Dim httpsEndPoint As New IPEndPoint(
                IPAddress.Parse(mCertBindingIP), CInt(Trim(mCertBindingPort)))
            Dim appGuid As System.Guid
            ' Takes the GuidAttribute of the executing assembly, which netsh receives as appid. If
            ' the assembly has no such attribute, indexing with (0) throws and the Catch below
            ' handles it.
            appGuid = New System.Guid(CType(System.Reflection.Assembly.GetExecutingAssembly().GetCustomAttributes(GetType(Runtime.InteropServices.GuidAttribute), False)(0), Runtime.InteropServices.GuidAttribute).Value)
            ' netsh looks up certhash in the store named by certstorename, so this value must
            ' equal the thumbprint of the certificate ImportSSL adds. Replacing the embedded
            ' certificate means updating this value too.
            Dim thumbprint As String = "b92c46a8413f55aa7f7bc3af7c1cf395b5aad9c9"
            Dim cmd As String = ""
            cmd = "netsh http add urlacl url="
            cmd = cmd & mProd.mhttpPrefix2 & " user=everyone"
            Dim Info As New ProcessStartInfo("netsh")
            Info.WindowStyle = ProcessWindowStyle.Hidden
            ' FileName is already netsh, so the leading "netsh " is cut off. That leaves arguments
            ' such as "http add urlacl url=<prefix> user=everyone".
            Info.Arguments = cmd.Substring("netsh ".Length)
            Info.RedirectStandardOutput = True
            ' RedirectStandardOutput needs UseShellExecute False. The "runas" Verb takes effect
            ' only with shell execute, so netsh runs with this process's own rights.
            Info.UseShellExecute = False
            Info.CreateNoWindow = True
            Info.Verb = "runas"
            Dim Proc = Process.Start(Info)
            ' ReadToEnd blocks until netsh closes its output, so the next command starts only
            ' after this one ends. The output is logged but not checked, so a failed or repeated
            ' reservation does not change the result.
            Dim urlacl = "add urlacl=" & Proc.StandardOutput.ReadToEnd
            WriteMBankLog(urlacl)
            Proc.Close()


            cmd = "netsh http add sslcert ipport="
            cmd = cmd & httpsEndPoint.ToString
            cmd = cmd & " certstorename=Root certhash=" & thumbprint
            cmd = cmd & " appid={" & appGuid.ToString & "}"
            Debug.WriteLine(cmd)
            Dim tmplog As String = cmd
            WriteMBankLog(tmplog)
            Dim Info2 As New ProcessStartInfo("netsh")
            Info2.WindowStyle = ProcessWindowStyle.Hidden
            Info2.Arguments = cmd.Substring("netsh ".Length)
            Info2.RedirectStandardOutput = True
            Info2.UseShellExecute = False
            Info2.CreateNoWindow = True
            Info2.Verb = "runas"
            Dim Proc2 = Process.Start(Info2)
            Dim result = Proc2.StandardOutput.ReadToEnd
            Proc2.Close()
            tmplog = "Cert Binding Result=" & result
            WriteMBankLog(tmplog)
            ' Success is judged only by this message text in netsh's output; the exit code is
            ' never read. The outcome therefore depends on the language netsh prints in.
            If result.Contains("憑證新增成功") = False Then
                tmplog = "Cert Binding Fail " & result
                WriteMBankLog(tmplog)
            End If
            lsuccess = result.Contains("憑證新增成功")
        Catch ex As Exception
            mErrorCode = mRoutine & ex.Message
            mLog = "AddCertBinding Error=" & ex.Message
            WriteMBankLog(mLog)
        End Try
        mLog = "AddCertBinding End..."
        WriteMBankLog(mLog)

        Return lsuccess
    End Function
    ''' <summary>
    ''' Undoes AddCertBinding by removing the SSL binding on the endpoint and then the urlacl
    ''' reservation. Each netsh call has its own Try, so a failure in the first does not stop the
    ''' second. The method returns True whenever the second netsh runs without an exception,
    ''' whatever either command printed.
    ''' </summary>
    Public Function DeleteCertBinding() As Boolean
        Dim Res As String
        mLog = "Delete CertBinding Start..."
        WriteMBankLog(mLog)
        ' This endpoint is built outside any Try, so a malformed IP or port throws to the caller
        ' instead of returning False.
        Dim httpsEndPoint As New IPEndPoint(
        IPAddress.Parse(mCertBindingIP), CInt(Trim(mCertBindingPort)))
        Dim lsuccess As Boolean = False
        Dim cmd As String = ""
        cmd = cmd & "netsh http delete sslcert ipport=" & httpsEndPoint.ToString
        Try
            Dim Info As New ProcessStartInfo("netsh")
            Info.WindowStyle = ProcessWindowStyle.Hidden
            Info.Arguments = cmd.Substring("netsh ".Length)
            Info.RedirectStandardOutput = True
            Info.UseShellExecute = False
            Info.CreateNoWindow = True
            Info.Verb = "runas"
            Dim Proc = Process.Start(Info)
            Res = Proc.StandardOutput.ReadToEnd
            Proc.Close()
            mLog = "Delete CertBind result=" & Res
            WriteMBankLog(mLog)
        Catch ex As Exception
            mLog = "Delete CertBind Error=" & ex.Message
            WriteMBankLog(mLog)
        End Try
        '2022-3-10新增刪除netsh http delete urlacl url=http://*:8081/
        Try
            cmd = "netsh http delete urlacl url=" & mProd.mhttpPrefix2
            Dim Info As New ProcessStartInfo("netsh")
            Info.WindowStyle = ProcessWindowStyle.Hidden
            Info.Arguments = cmd.Substring("netsh ".Length)
            Info.RedirectStandardOutput = True
            Info.UseShellExecute = False
            Info.CreateNoWindow = True
            Info.Verb = "runas"
            Dim Proc = Process.Start(Info)
            Res = Proc.StandardOutput.ReadToEnd
            Proc.Close()
            mLog = "Delete urlacl result=" & Res
            WriteMBankLog(mLog)
            lsuccess = True
        Catch ex As Exception
            mLog = "Delete urlacl Error=" & ex.Message
            WriteMBankLog(mLog)
        End Try


        mLog = "Delete CertBinding End..."
        WriteMBankLog(mLog)
        Return lsuccess
    End Function
    ''' <summary>
    ''' Every log line passes through here. The file path is mProd.mProgPath and mProd.mLogName
    ''' joined with no separator added between them.
    ''' </summary>
    Public Sub WriteMBankLog(strSendLog As String)
        mProd.writeLog(mProd.mProgPath & mProd.mLogName, strSendLog)
    End Sub


    'Encipherment
    Dim key As String = "YOUR_AES_KEY_16B"
    Dim iv As String = "YOUR_AES_IV_16BY"
    ''' <summary>
    ''' Encodes the text as UTF-8, encrypts it with AES-CBC and PKCS7 padding under key and iv, and
    ''' returns the result as Base64. A 5-byte input pads to one 16-byte block, giving 24 Base64
    ''' characters. A 16-byte input gains a full padding block, giving 32 bytes and 44 characters.
    ''' On any exception it logs and returns "".
    ''' </summary>
    Public Function Encrypt_AES_Base64(ByVal SourceStr As String) As String
        Try
            Dim aesAlg As Aes = Aes.Create()
            aesAlg.Mode = CipherMode.CBC
            aesAlg.Padding = PaddingMode.PKCS7

            Dim blockSize As Integer = aesAlg.BlockSize
            ' Aes accepts a key of 16, 24 or 32 bytes and a 16-byte IV. These bytes come from
            ' UTF-8 encoding, so any multibyte character in key or iv changes their length.
            Dim encryptor As ICryptoTransform = aesAlg.CreateEncryptor(Encoding.UTF8.GetBytes(key), Encoding.UTF8.GetBytes(iv))
            Dim szToDecryptBytes As Byte() = Encoding.UTF8.GetBytes(SourceStr)
            Dim encryptBytes As Byte() = encryptor.TransformFinalBlock(szToDecryptBytes, 0, szToDecryptBytes.Length)
            Dim Source As String = Convert.ToBase64String(encryptBytes)
            Return Source
        Catch ex As Exception
            WriteMBankLog(ex.ToString())
            Return ""
        End Try
    End Function

    'Decrypt
    Public Function Decrypt_AES_Base64(ByVal SourceStr As String) As String
        Dim aesAlg As Aes = Aes.Create()
        aesAlg.Mode = CipherMode.CBC
        aesAlg.Padding = PaddingMode.PKCS7

        ' The decryptor is created outside the Try, so a key or iv of invalid length throws to the
        ' caller instead of returning "".
        Dim decryptor As ICryptoTransform = aesAlg.CreateDecryptor(Encoding.UTF8.GetBytes(key), Encoding.UTF8.GetBytes(iv))
        Dim Source As String
        Dim sourceBytes As Byte() = Nothing
        Dim decryptBytes As Byte() = Nothing
        Try
            sourceBytes = Convert.FromBase64String(SourceStr)
            decryptBytes = decryptor.TransformFinalBlock(sourceBytes, 0, sourceBytes.Length)
        Catch ex As Exception
            WriteMBankLog(ex.ToString())
            Return ""
        End Try
        Source = Encoding.UTF8.GetString(decryptBytes)
        Return Source
    End Function
End Class
