' Checks the Basic Authorization header against data.xml's ParkMagic account (401 otherwise),
' reads userReference from the XML, and answers ParkedUsers XML listing the reference's ParkMagic
' payments, with success false and "User not found." when there are none.
Imports System.Globalization
Imports System.Net
Imports System.Text

''' <summary>
''' Stand-in for the ParkMagic API: takes the POSTed ParkingEnforcementRequest XML with Basic
''' credentials and answers ParkedUsers XML, in the namespaces and prefixes that ParkMagicClient
''' reads, from the ParkMagic payments of data.xml.
''' </summary>
Module ParkMagicApi
    Private ReadOnly root As XNamespace = "http://schemas.datacontract.org/2004/07/UCI.Models.ViewModels.Parking"
    Private ReadOnly models As XNamespace = "http://schemas.datacontract.org/2004/07/UCI.Models.DataModels"
    Private ReadOnly parking As XNamespace = "http://schemas.datacontract.org/2004/07/UCI.Models.Parking"

    Public Sub Handle(ByVal context As HttpListenerContext, ByVal body As String)
        Dim account As XElement = Program.Account("ParkMagic")
        Dim credentials As String = Convert.ToBase64String(Encoding.ASCII.GetBytes(account.@user & ":" & account.@password))
        If context.Request.Headers("Authorization") <> "Basic " & credentials Then
            Reply(context, 401, "text/plain", "Authorization has been denied for this request.")
            Return
        End If

        Dim reference As String = XElement.Parse(body).Elements().First(Function(e) e.Name.LocalName = "userReference").Value
        Dim parked As List(Of XElement) = Payments("ParkMagic", reference)
        Dim answer As New XElement(root + "ParkedUsers",
            New XAttribute(XNamespace.Xmlns + "d2p1", models.NamespaceName),
            New XAttribute(XNamespace.Xmlns + "d2p2", parking.NamespaceName),
            New XElement(root + "parked", parked.Select(Function(p) New XElement(parking + "ParkedUserDetails",
                New XElement(models + "userReference", reference),
                New XElement(models + "expiryTime", At(p, "endMinutes").ToString("dd/MM/yyyy HH:mm:ss", CultureInfo.InvariantCulture)),
                New XElement(models + "zoneName", p.@zone)))),
            New XElement(root + "status",
                New XElement(models + "response", If(parked.Any(), "Parked", "User not found.")),
                New XElement(models + "success", If(parked.Any(), "true", "false"))))
        Reply(context, 200, "application/xml; charset=utf-8", answer.ToString(SaveOptions.DisableFormatting))
    End Sub
End Module
