Imports System
Imports System.Xml
Imports System.Web
Imports System.Web.Services
Imports System.Web.Services.Protocols

''' <summary>
''' Builds SoapException objects for a web service, picking fault codes that match the service's
''' SOAP version and optionally attaching an XML detail block with a code and message.
''' </summary>
Public Class BO_WebServiceException
    ''' <summary>
    ''' Service whose SoapVersion decides which set of fault codes SoapFaultCode returns.
    ''' </summary>
    Private m_ServicePointer As WebService
    Private m_SoapFaultCode As SOAP_Code

    Public Property FaultCode() As SOAP_Code
        Get
            Return m_SoapFaultCode
        End Get
        Set(ByVal value As SOAP_Code)
            m_SoapFaultCode = value
        End Set
    End Property


    Public Sub New(ByVal service As WebService)
        m_ServicePointer = service
        ' Faults default to the server side until FaultCode is set to Client.
        m_SoapFaultCode = SOAP_Code.Server
    End Sub

    Public Function GetException() As SoapException 'Generic
        Return GetException("Web Server Application Exception")
    End Function

    Public Function GetException(ByVal msg As String) As SoapException
        Return New SoapException(msg, SoapFaultCode())
    End Function

    ''' <summary>
    ''' Builds a detail element with the name and namespace SoapException expects, holding
    ''' ExceptionMessage and ExceptionCode. ExceptionType is added only when ex is given; for
    ''' example, an InvalidOperationException adds System.InvalidOperationException.
    ''' </summary>
    Public Function GetException(ByVal ErrorCode As String, ByVal msg As String, Optional ByVal ex As Exception = Nothing) As SoapException
        Dim nodeApp As XmlNode
        Dim nodeDoc As XmlDocument = New XmlDocument()
        Dim detailNode As XmlNode = nodeDoc.CreateNode(XmlNodeType.Element, SoapException.DetailElementName.Name, SoapException.DetailElementName.Namespace)

        ' Create the exception message node.
        nodeApp = nodeDoc.CreateNode(XmlNodeType.Element, "ExceptionMessage", "")
        nodeApp.InnerText = msg
        Dim exceptionCode = nodeDoc.CreateNode(XmlNodeType.Element, "ExceptionCode", "")
        exceptionCode.InnerText = ErrorCode
        detailNode.AppendChild(nodeApp)
        detailNode.AppendChild(exceptionCode)

        ' Create the additional info node.
        Dim infoNode = nodeDoc.CreateNode(XmlNodeType.Element, "ExceptionType", "")

        If (Not IsNothing(ex)) Then
            infoNode.InnerText = ex.GetType().ToString()
            detailNode.AppendChild(infoNode)
        End If

        ' The actor is the URL of the current HTTP request, so this overload needs a live request
        ' context.
        Return New SoapException(msg, SoapFaultCode(), HttpContext.Current.Request.Url.ToString(), detailNode)
    End Function

    ''' <summary>
    ''' On SOAP 1.2, Server maps to Receiver and Client maps to Sender. On any other version the
    ''' SOAP 1.1 Server and Client codes are used, so a Client fault on a 1.2 service yields Sender.
    ''' </summary>
    Private Function SoapFaultCode() As XmlQualifiedName
        Dim xmlfc As XmlQualifiedName = Nothing
        Dim soapversion As System.Web.Services.Protocols.SoapProtocolVersion = m_ServicePointer.SoapVersion
        Dim soapFault As SOAP_Code = m_SoapFaultCode

        If (soapversion = SoapProtocolVersion.Soap12) Then
            Select Case (soapFault)
                Case SOAP_Code.Server
                    xmlfc = Soap12FaultCodes.ReceiverFaultCode
                Case SOAP_Code.Client
                    xmlfc = Soap12FaultCodes.SenderFaultCode
            End Select
        Else
            Select Case (soapFault)
                Case SOAP_Code.Server
                    xmlfc = SoapException.ServerFaultCode
                Case SOAP_Code.Client
                    xmlfc = SoapException.ClientFaultCode

            End Select
        End If

        Return xmlfc
    End Function


End Class

Public Enum SOAP_Code
    Server
    Client
End Enum
