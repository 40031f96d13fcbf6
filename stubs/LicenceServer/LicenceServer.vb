' Stand-in for the vendor's licence server, which can't be had here. It listens on the loopback
' address given on its command line, such as http://127.0.0.1:8085/, and refuses every request
' in the form that RLRegister reads. A licence server stand-in grants nothing.
Imports System.Net
Imports System.Text

Public Module LicenceServer

    Public Sub Main(ByVal args() As String)
        Dim listener As New HttpListener
        listener.Prefixes.Add(args(0))
        listener.Start()
        Console.WriteLine("Licence server stand-in listening on " & args(0))
        Do
            Dim context As HttpListenerContext = listener.GetContext()
            Console.WriteLine(context.Request.Url.PathAndQuery)
            Dim answer() As Byte = Encoding.UTF8.GetBytes("<RalsaVex><Success>false</Success><Error>Request of type " & _
                context.Request.QueryString("type") & " refused: this licence server stand-in grants no licences.</Error></RalsaVex>")
            context.Response.ContentType = "text/xml"
            context.Response.OutputStream.Write(answer, 0, answer.Length)
            context.Response.Close()
        Loop
    End Sub

End Module
