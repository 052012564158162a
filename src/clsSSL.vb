Imports System.Net
Imports System.Security.Cryptography
Imports System.Security.Cryptography.X509Certificates
Imports System.Text
Imports WebICCService114.CertService

Public Class clsSSL
    Dim mProd As ProductionCode = New ProductionCode
    Dim mCert As clsCert = New clsCert
    Dim mRootCAHex As String = "" '目前使用的ROOT憑證
    Dim mRootCAPwd As String = mProd.GetRootCAPwd
    Dim mSSLHex As String = "" '目前使用的SSL憑證
    Dim mSSLPwd As String = mProd.GetSSLPwd
    Dim mCertSubjectName As String = mProd.GetCertSubjectName
    Dim mCertBingingIP As String = mProd.GetCertBindingIP
    Dim mCertBingingPort As String = mProd.GetCertBindingPort
    Dim mCertThumpPrint As String = ""
    Dim mRoutine As String = ""
    Public mErrorCode As String = ""
    Dim mLog As String = ""
    Dim mLogFile As String

    Public Function ImportCA() As Boolean
        mRoutine = "ImportCA-"
        mSSLHex = "3082032830820210A0030201020214711FAC006FC19C30BC5750638258C7A6BEFC7C2D300D06092A864886F70D01010B05003010310E300C06035504030C055569634341301E170D3231313131363030353934355A170D3431313131313030353934355A3010310E300C06035504030C05556963434130820122300D06092A864886F70D01010105000382010F003082010A0282010100B9E5F45E4440BF5D7234DE53AD5ED5A3C0C15007E512366337AC3C550B7825251B7989D559075D9BA91AB543DF1CC2BF0998DB45EC3CB802524DBA990A56F6B862410DFEB6D5850199B5E04BCB312C91A74C7C403AD4D14D21AE80581CCAD0F51840267BD3DAA0EB3C6A515EF4CB93D53ABF5F172DF83DA460CEF39792212532B7D3411CC0683FC3E30846A74FBAA806FB3ACFCF67837F625A4FD391E02D60AFFB1B10EF16636658FBBA43A5942D80AC57DD73038B35C5DF109C91D764DDF057B8863085B378E319D78C86DD8B7AD5B2333857A65E8FD33C8773CEAF3186566BDC66B3DE6E5854A4865C207ABB223CF12F15F368694DD93CAE2ABFDD5C51A8430203010001A37A3078300E0603551D0F0101FF0404030201F630120603551D130101FF040830060101FF020100301D0603551D0E04160414EEBD5450D129C3E4AEE6BA0B6DA69A46DDFBE089301D0603551D250416301406082B0601050507030106082B0601050507030230140603551D11040D300B82096C6F63616C686F7374300D06092A864886F70D01010B050003820101006539B8C4DFDB18053D395521B74ACD80796453CD8564395E6162B17D304B1436699F85C645B43070F4D829AD3455EC4193E5D4DADF9D77A483146D52EC919C8D55CF6FC1A7644B087549CA463C0F3E0932C98224475D54DCE1087FFD365759F03F64C9EFB4568194C727A945DCCB442FDEA2BC3767723802509200195DF832754248235F59E9FFE6E7DCCED3DFA59B8C28EC686761FB084FD039B255CCF52435EFCFA5AD488C62893791BDA631EFC46D4D1BEDFE79A4AD6A3EF166755DAAA663898EE684F80E688AC4FD6BB8B345FFCD51400965F13C06153846E4FAFAD8700D55E957B1EBCC684B9357F886839D20386679D0913BDB7C5949EDEE618A985EAB"
        mErrorCode = ""
        mLog = "ImportCA Start..."
        WriteMBankLog(mLog)
        Dim lsuccess As Boolean = False
        Try
            Dim certByte() As Byte = mCert.HexToBytes(mSSLHex)
            mLog = "LoadCAImportByte..."
            WriteMBankLog(mLog)
            Dim cert As New X509Certificate2
            cert.Import(certByte, Decrypt_AES_Base64(mRootCAPwd), X509KeyStorageFlags.Exportable)
            Dim store As New X509Store(StoreName.Root, StoreLocation.LocalMachine)
            store.Open(OpenFlags.ReadWrite)
            mLog = "ImportCA root open OK..."
            WriteMBankLog(mLog)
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
    Public Function ImportSSL() As Boolean
        mRoutine = "ImportSSL-"
        mSSLHex = "<SSL-PFX-HEX-PLACEHOLDER>"
        mErrorCode = ""
        mLog = "ImportSSL Start..."
        WriteMBankLog(mLog)
        Dim lsuccess As Boolean = False
        Try
            Dim certByte() As Byte = mCert.HexToBytes(mSSLHex)
            mLog = "ImportSSL ImportByte..."
            WriteMBankLog(mLog)
            Dim cert As New X509Certificate2
            cert.Import(certByte, Decrypt_AES_Base64(mSSLPwd), X509KeyStorageFlags.Exportable)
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
    Public Function AddCertBinding() As Boolean
        mRoutine = "AddCertBinging-"
        Dim lsuccess As Boolean = False
        mLog = "AddCertBinding Start..."
        WriteMBankLog(mLog)
        Try
            Dim httpsEndPoint As New IPEndPoint(
                IPAddress.Parse(mCertBingingIP), CInt(Trim(mCertBingingPort)))
            Dim appGuid As Guid
            appGuid = Runtime.InteropServices.Marshal.GetTypeLibGuidForAssembly(System.Reflection.Assembly.GetExecutingAssembly())
            Dim thumbprint As String = "3197ba9860e9840e0d536490c42af9a5caa5a091"
            Dim cmd As String = ""
            cmd = "netsh http add urlacl url="
            cmd = cmd & mProd.mhttpPrefix2 & " user=everyone"
            Dim Info As New ProcessStartInfo("netsh")
            Info.WindowStyle = ProcessWindowStyle.Hidden
            Info.Arguments = cmd.Substring("netsh ".Length)
            Info.RedirectStandardOutput = True
            Info.UseShellExecute = False
            Info.CreateNoWindow = True
            Info.Verb = "runas"
            Dim Proc = Process.Start(Info)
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
            If result.Contains("憑證新增成功") = False Then
                tmplog = "Cert Binding Fail " & result
                WriteMBankLog(tmplog)
            End If
            lsuccess = True
        Catch ex As Exception
            mErrorCode = mRoutine & ex.Message
            mLog = "AddCertBinding Error=" & ex.Message
            WriteMBankLog(mLog)
        End Try
        mLog = "AddCertBinding End..."
        WriteMBankLog(mLog)

        Return lsuccess
    End Function
    Public Function DeleteCertBinding() As Boolean
        Dim Res As String
        mLog = "Delete CertBinding Start..."
        WriteMBankLog(mLog)
        Dim httpsEndPoint As New IPEndPoint(
        IPAddress.Parse(mCertBingingIP), CInt(Trim(mCertBingingPort)))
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
    Public Sub WriteMBankLog(strSendLog As String)
        mProd.writeLog(mProd.mProgPath & mProd.mLogName, strSendLog)
    End Sub


    'Encipherment
    Dim key As String = "YOUR_AES_KEY_16B"
    Dim iv As String = "YOUR_AES_IV_16BY"
    Public Function Encrypt_AES_Base64(ByVal SourceStr As String) As String
        Try
            Dim aesAlg As Aes = Aes.Create()
            aesAlg.Mode = CipherMode.CBC
            aesAlg.Padding = PaddingMode.PKCS7

            Dim blockSize As Integer = aesAlg.BlockSize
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
