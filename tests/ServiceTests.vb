Imports System.Net
Imports System.Reflection
Imports System.ServiceProcess

Public Class ServiceTests
    Private Sub Run(ByVal Service As ServiceBase, ByVal Name As String, ByVal ParamArray Args() As Object)
        ' OnStart and OnStop are protected members of ServiceBase, so they are found through
        ' NonPublic reflection; OnStart's single string-array argument must itself be wrapped in
        ' the object array.
        GetType(ServiceBase).GetMethod(Name, BindingFlags.Instance Or BindingFlags.NonPublic).Invoke(Service, Args)
    End Sub

    <Fact>
    Sub ServesTheCardOverHttp()
        ' A fresh card file and netsh state file must be in place before OnStart runs.
        NewCard()
        NewNetshState()
        Dim Service As New WebICCService
        Run(Service, "OnStart", New Object() {New String() {}})
        Try
            Dim Web As New WebClient
            Dim Url As String = "http://127.0.0.1:8081/?Func="
            Assert.Contains("""oCardReaderName"":[""" & ReaderName & """", Web.DownloadString(Url & "GetCardReaderCnt"))
            Assert.StartsWith("{""Result"":""Y""", Web.DownloadString(Url & "ConnectCard&Param=Y&iCardReaderName=" & Uri.EscapeDataString(ReaderName)))
            Assert.Contains("""oPBActNo"":[""0001234567890123"",""0009876543210987""", Web.DownloadString(Url & "Read_EF1001"))
            ' An unknown Func value comes back as HTTP 400, which WebClient raises as a
            ' WebException carrying the response.
            Dim Refused = Assert.Throws(Of WebException)(Function() Web.DownloadString(Url & "NoSuchFunction"))
            Assert.Equal(HttpStatusCode.BadRequest, CType(Refused.Response, HttpWebResponse).StatusCode)
        Finally
            ' Runs even when an assertion fails, so the service is stopped in every case.
            Run(Service, "OnStop")
        End Try
    End Sub
End Class
