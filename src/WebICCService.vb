Imports System.Net
Imports System.ServiceProcess
Imports System.Threading
Imports System.Web.Script.Serialization

''' <summary>
''' The Windows service. It sets up the certificates and serves the card to web pages:
''' GET /?Func=function&amp;Param=argument&amp;field=value sets ICCCard's public fields, calls the
''' function and answers {"Result": ..., "Card": the ICCCard} as JSON.
''' </summary>
Public Class WebICCService
    Inherits ServiceBase

    ''' <summary>
    ''' These three objects live as long as the service. The single ICCCard keeps its field values
    ''' from one request to the next.
    ''' </summary>
    Dim mProd As New ProductionCode
    Dim mSSL As New clsSSL
    Dim mCard As New ICCCard
    Dim mListener As HttpListener

    Shared Sub Main()
        ServiceBase.Run(New WebICCService)
    End Sub

    ''' <summary>
    ''' The certificates are imported before the binding that uses them, and the listener starts
    ''' only after the binding is in place.
    ''' </summary>
    Protected Overrides Sub OnStart(ByVal args() As String)
        mSSL.ImportCA()
        mSSL.ImportSSL()
        mSSL.AddCertBinding()
        mListener = New HttpListener
        mListener.Prefixes.Add(mProd.mhttpPrefix2)
        mListener.Start()
        ' Serving happens on a background thread so that OnStart returns to the service
        ' controller. Requests are handled one at a time, so mCard is never used by two requests
        ' at once.
        Dim Worker As New Thread(AddressOf Serve)
        Worker.IsBackground = True
        Worker.Start()
    End Sub

    Protected Overrides Sub OnStop()
        ' Stopping the listener makes the pending GetContext throw, and that ends Serve's loop.
        mListener.Stop()
        mSSL.DeleteCertBinding()
        mCard.ReleaseContext()
    End Sub

    Private Sub Serve()
        Do
            Dim Context As HttpListenerContext
            Try
                Context = mListener.GetContext()
            Catch ex As Exception
                Exit Do
            End Try
            Dim Answer As String
            Try
                Answer = CallCard(Context.Request.QueryString)
            Catch ex As Exception
                ' Any exception from CallCard, including an unknown Func or field name, becomes a
                ' 400 response whose plain-text body is the exception message.
                Context.Response.StatusCode = 400
                Answer = ex.Message
            End Try
            Dim Bytes() As Byte = Text.Encoding.UTF8.GetBytes(Answer)
            Context.Response.AddHeader("Access-Control-Allow-Origin", "*")
            Context.Response.ContentType = IIf(Context.Response.StatusCode = 400, "text/plain", "application/json") & "; charset=utf-8"
            Context.Response.OutputStream.Write(Bytes, 0, Bytes.Length)
            Context.Response.Close()
        Loop
    End Sub

    Private Function CallCard(ByVal Query As Specialized.NameValueCollection) As String
        ' Every query key other than Func and Param is assigned to the ICCCard member of that name
        ' before the call. For example, ?Func=GenerateTAC&iPIN=1234&itacTrxAmt=100 sets iPIN and
        ' itacTrxAmt first.
        For Each Name As String In Query.AllKeys
            If Name <> "Func" And Name <> "Param" Then
                CallByName(mCard, Name, CallType.Let, Query(Name))
            End If
        Next
        Dim Result As Object
        ' Param decides whether the method is called with no arguments or with exactly one string
        ' argument. No other arity can be reached.
        If Query("Param") Is Nothing Then
            Result = CallByName(mCard, Query("Func"), CallType.Method)
        Else
            Result = CallByName(mCard, Query("Func"), CallType.Method, Query("Param"))
        End If
        ' The whole card is serialized next to the result, so the caller sees every o-field the
        ' call changed.
        Return New JavaScriptSerializer().Serialize(New With {.Result = Result, .Card = mCard})
    End Function
End Class
