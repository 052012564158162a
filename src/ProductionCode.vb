Imports System.Configuration
Imports System.IO

''' <summary>
''' The service's settings, read from the appSettings of the program's own config file
''' (WebICCService114.exe.config), and its log.
''' </summary>
Public Class ProductionCode
    ''' <summary>
    ''' Opened from the assembly's own location, so the settings come from the config file next to
    ''' the assembly. VB runs field initializers in declaration order, so this field must stay above
    ''' the fields that call GetSetting.
    ''' </summary>
    Private mSettings As KeyValueConfigurationCollection = ConfigurationManager.OpenExeConfiguration(GetType(ProductionCode).Assembly.Location).AppSettings.Settings
    Public mhttpPrefix2 As String = GetSetting("httpPrefix2")
    Public mProgPath As String = Path.GetDirectoryName(GetType(ProductionCode).Assembly.Location) & Path.DirectorySeparatorChar
    Public mLogName As String = GetSetting("LogName")

    ''' <summary>
    ''' If a key is missing from appSettings, the indexer gives Nothing and reading Value throws. A
    ''' missing setting therefore fails when the object is constructed.
    ''' </summary>
    Private Function GetSetting(ByVal strKey As String) As String
        Return mSettings(strKey).Value
    End Function

    Public Function GetRootCAPwd() As String
        Return GetSetting("RootCAPwd")
    End Function

    Public Function GetSSLPwd() As String
        Return GetSetting("SSLPwd")
    End Function

    Public Function GetCertSubjectName() As String
        Return GetSetting("CertSubjectName")
    End Function

    Public Function GetCertBindingIP() As String
        Return GetSetting("CertBindingIP")
    End Function

    Public Function GetCertBindingPort() As String
        Return GetSetting("CertBindingPort")
    End Function

    ''' <summary>
    ''' Appends one line per call, made of the timestamp, a space and the text. The file is created
    ''' if it is absent. CertTests reads it back through mProgPath &amp; mLogName.
    ''' </summary>
    Public Sub writeLog(ByVal strPath As String, ByVal strLog As String)
        File.AppendAllText(strPath, Format(Now, "yyyy/MM/dd HH:mm:ss") & " " & strLog & Environment.NewLine)
    End Sub
End Class
