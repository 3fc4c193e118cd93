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
    Public Const RexHelloPort As Integer = 9101
    Public Const RexPort As Integer = 9102

    Public Data As XElement

    Sub Main()
        Data = XElement.Load(Path.Combine(AppDomain.CurrentDomain.BaseDirectory, "..", "data.xml"))
        SqlServer.Start(SqlPort)
        PayzoneRex.Start(RexHelloPort, RexPort)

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
            Dim path As String = context.Request.Url.AbsolutePath
            If path.EndsWith(".asmx") Then
                GTicketServices.Handle(context, body)
            ElseIf path.StartsWith("/parkmagic/") Then
                ParkMagicApi.Handle(context, body)
            ElseIf path.StartsWith("/paybytext/") Then
                Reply(context, 200, "text/plain", PayByTextApi.Answer(context.Request.QueryString))
            ElseIf path.StartsWith("/api/json/reply/") Then
                GoParkitApi.Handle(context, body)
            Else
                Reply(context, 404, "text/plain", "no such service")
            End If
        Catch ex As Exception
            Console.WriteLine(ex)
            ' A caller that has gone, or an answer already begun, can only be cut off.
            Try
                Reply(context, 500, "text/plain", ex.Message)
            Catch
                context.Response.Abort()
            End Try
        End Try
    End Sub

    Public Sub Background(ByVal work As ThreadStart)
        Dim worker As New Thread(work)
        worker.IsBackground = True
        worker.Start()
    End Sub

    ''' <summary>
    ''' Serves each connection to the port on a thread of its own.
    ''' </summary>
    Public Sub ListenTcp(ByVal port As Integer, ByVal serve As Action(Of Sockets.TcpClient))
        Dim listener As New Sockets.TcpListener(IPAddress.Loopback, port)
        listener.Start()
        Background(Sub()
                       While True
                           Dim client As Sockets.TcpClient = listener.AcceptTcpClient()
                           Background(Sub() serve(client))
                       End While
                   End Sub)
    End Sub

    ''' <summary>
    ''' The provider's account in data.xml, as src/Web.config gives it to the back end.
    ''' </summary>
    Public Function Account(ByVal provider As String) As XElement
        Return Data.Elements("account").First(Function(a) a.@provider = provider)
    End Function

    ''' <summary>
    ''' The provider's payments for a plate or barcode.
    ''' </summary>
    Public Function Payments(ByVal provider As String, ByVal reference As String) As List(Of XElement)
        Return Data.Elements("payment").Where(Function(p) p.@provider = provider AndAlso p.@reference = reference).ToList()
    End Function

    ''' <summary>
    ''' A payment's time: the attribute counts minutes from now.
    ''' </summary>
    Public Function At(ByVal payment As XElement, ByVal name As String) As DateTime
        Return DateTime.Now.AddMinutes(CDbl(payment.Attribute(name).Value))
    End Function

    Public Sub Reply(ByVal context As HttpListenerContext, ByVal status As Integer, ByVal contentType As String, ByVal text As String)
        Dim bytes As Byte() = System.Text.Encoding.UTF8.GetBytes(text)
        context.Response.StatusCode = status
        context.Response.ContentType = contentType
        context.Response.OutputStream.Write(bytes, 0, bytes.Length)
        context.Response.Close()
    End Sub
End Module
