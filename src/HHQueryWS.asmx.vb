' Exposes a SOAP method that forwards a ticket-range validation request to the HHQuery service
' proxy and returns its response unchanged.
Imports System.Web
Imports System.Web.Services
Imports System.Web.Services.Protocols

<System.Web.Services.WebService(Namespace:="http://services.example/")> _
<Microsoft.VisualBasic.CompilerServices.DesignerGenerated()> _
<System.Web.Services.WebServiceBinding(ConformsTo:=WsiProfiles.BasicProfile1_1)> _
Public Class TicketRangeAllocation
    Inherits System.Web.Services.WebService

    Public Sub New()
        MyBase.New()
    End Sub


    <System.Web.Services.WebMethodAttribute()> _
    Public Function ValidateTicketRangeAllocation(ByVal req As HHQuery.ValidateTicketRangeRequest) As HHQuery.ValidateTicketRangeResponse
        Dim hhQueWs As New HHQuery.HHQueryWS
        Dim valRes As HHQuery.ValidateTicketRangeResponse = Nothing
        Try
            valRes = hhQueWs.ValidateTicketRangeAllocation(req)
        Catch ex1 As SoapException
            Throw ex1
        Catch ex As Exception
            ' Any other failure is turned into a server fault with code WSV011, keeping the
            ' original exception as its cause.
            Dim bwse As New BO_WebServiceException(Me)
            bwse.FaultCode = SOAP_Code.Server
            Throw bwse.GetException("WSV011", "Call to internal HHQuery web service failed.", ex)
        End Try
        Return valRes
    End Function


End Class
