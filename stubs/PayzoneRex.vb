Imports System.Net
Imports System.Net.Sockets
Imports System.Text

''' <summary>
''' Stand-in for the Payzone Rex: answers "REX HELLO" on its UDP port, then on its TCP port takes a
''' 4-byte little-endian length and the request XML, and answers the same way with response XML
''' from the Payzone payments of data.xml.
''' </summary>
Module PayzoneRex

    Public Sub Start(ByVal helloPort As Integer, ByVal port As Integer)
        Dim udp As New UdpClient(New IPEndPoint(IPAddress.Loopback, helloPort))
        Background(Sub()
                       While True
                           Dim sender As New IPEndPoint(IPAddress.Any, 0)
                           If Encoding.ASCII.GetString(udp.Receive(sender)) = "REX HELLO" Then
                               Dim hello As Byte() = Encoding.ASCII.GetBytes("REX HERE")
                               udp.Send(hello, hello.Length, sender)
                           End If
                       End While
                   End Sub)
        ListenTcp(port, AddressOf Serve)
    End Sub

    Private Sub Serve(ByVal client As TcpClient)
        Using client
            Dim stream As NetworkStream = client.GetStream()
            Dim length As Integer = BitConverter.ToInt32(ReadExactly(stream, 4), 0)
            Dim request As XElement = XElement.Parse(Encoding.UTF8.GetString(ReadExactly(stream, length)))
            Dim answer As Byte() = Encoding.UTF8.GetBytes(Validate(request).ToString(SaveOptions.DisableFormatting))
            stream.Write(BitConverter.GetBytes(answer.Length), 0, 4)
            stream.Write(answer, 0, answer.Length)
        End Using
    End Sub

    ''' <summary>
    ''' Code 0 with the payment for the plate or barcode, 312 when there is none, 101 for a client
    ''' that data.xml doesn't know.
    ''' </summary>
    Private Function Validate(ByVal request As XElement) As XElement
        Dim park As XElement = request.Descendants("parktag_validatepark").First()
        Dim header As New XElement("header", request.Element("header").Element("posId"), request.Element("header").Element("requestId"))
        Dim answer As New XElement("response", header)

        If CStr(park.Element("clientId")) <> Account("Payzone").@user Then
            header.Add(New XElement("responseCode", 101), New XElement("errorMessage", "Unknown client"))
            Return answer
        End If
        Dim payment As XElement = Payments("Payzone", CStr(park.Element("numberPlate"))).Concat(Payments("Payzone", CStr(park.Element("barcode")))).FirstOrDefault()
        If payment Is Nothing Then
            header.Add(New XElement("responseCode", 312), New XElement("errorMessage", "No valid parking found"))
            Return answer
        End If

        header.Add(New XElement("responseCode", 0))
        answer.Add(New XElement("body", New XElement("parktag_validatepark",
            New XElement("expiryTime", UnixTime(At(payment, "endMinutes"))),
            New XElement("startTime", UnixTime(At(payment, "startMinutes"))),
            New XElement("zoneName", payment.@zone),
            New XElement("numberPlate", payment.@reference))))
        Return answer
    End Function

    Private Function UnixTime(ByVal time As DateTime) As Long
        Return CLng((time.ToUniversalTime() - New DateTime(1970, 1, 1, 0, 0, 0, DateTimeKind.Utc)).TotalSeconds)
    End Function
End Module
