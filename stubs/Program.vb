Imports System.IO
Imports System.Net
Imports System.Threading

''' <summary>
''' Stand-ins for the outside servers that the back end calls, on 127.0.0.1 only; each answers
''' from data.xml beside this file. src/Web.config points the back end at these ports.
''' </summary>
Module Program
    Public Const HttpPort As Integer = 8091
    Public Const SqlPort As Integer = 14330

    Public Data As XElement

    Sub Main()
        Data = XElement.Load(Path.Combine(AppDomain.CurrentDomain.BaseDirectory, "..", "data.xml"))
        SqlServer.Start(SqlPort)

        Dim listener As New HttpListener()
        listener.Prefixes.Add("http://127.0.0.1:" & HttpPort & "/")
        listener.Start()
        Console.WriteLine("stand-ins ready")
        While True
            Dim context As HttpListenerContext = listener.GetContext()
            ThreadPool.QueueUserWorkItem(Sub() Serve(context))
        End While
    End Sub

    Private Sub Serve(ByVal context As HttpListenerContext)
        Try
            Dim body As String = New StreamReader(context.Request.InputStream).ReadToEnd()
            If context.Request.Url.AbsolutePath.EndsWith(".asmx") Then
                GTicketServices.Handle(context, body)
            Else
                Reply(context, 404, "text/plain", "no such service")
            End If
        Catch ex As Exception
            Console.WriteLine(ex)
            Reply(context, 500, "text/plain", ex.Message)
        End Try
    End Sub

    Public Sub Reply(ByVal context As HttpListenerContext, ByVal status As Integer, ByVal contentType As String, ByVal text As String)
        Dim bytes As Byte() = System.Text.Encoding.UTF8.GetBytes(text)
        context.Response.StatusCode = status
        context.Response.ContentType = contentType
        context.Response.OutputStream.Write(bytes, 0, bytes.Length)
        context.Response.Close()
    End Sub
End Module
