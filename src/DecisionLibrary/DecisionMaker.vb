Imports System.Data.SqlClient
Imports System.Xml

Namespace DecisionLibrary.Welsanex.DecisionLibrary

    ''' <summary>
    ''' Filled only by DecisionMaker.Evaluate. actionToTake, observedMinutes and summaryInfo come
    ''' from the matched rule, and contraventionCode comes from the handheld request. validPayment
    ''' is True for a valid permit as well as for a valid payment.
    ''' </summary>
    Public Class DecisionResult
        Public Property actionToTake As String
        Public Property validPayment As Boolean
        Public Property contraventionCode As Integer
        Public Property observedMinutes As Integer
        Public Property summaryInfo As String
        Public Property detailedInfo As String
    End Class

    Public NotInheritable Class DecisionMakerBuilder
        ''' <summary>
        ''' Reads the outcomes of DecisionRules.xml, each Rule keyed by its "when" attribute.
        ''' </summary>
        Public Shared Function Build(ByVal path As String) As DecisionMaker
            Dim doc As New XmlDocument()
            doc.Load(path)
            Dim maker As New DecisionMaker
            For Each rule As XmlElement In doc.SelectNodes("/DecisionRules/Rule")
                ' The indexer assignment overwrites, so a repeated "when" value keeps the last
                ' Rule read. Evaluate only looks up "None", "ValidPermit" and "ValidPayment". If
                ' one of those is missing, the KeyNotFoundException comes from Evaluate, not from
                ' here.
                maker.Rules(rule.GetAttribute("when")) = rule
            Next
            Return maker
        End Function
    End Class

    ''' <summary>
    ''' Weighs one vehicle check: the handheld request, and the permits, PVTs and parking payments
    ''' that the outside services returned, each as the SqlParameter lists VehicleCheck builds.
    ''' </summary>
    Public Class DecisionMaker
        Public Property ConnectionString As String
        Public Property HhRequest As List(Of SqlParameter)
        Public Property WsPermits As List(Of List(Of SqlParameter))
        Public Property WsPVTs As List(Of List(Of SqlParameter))
        Public Property WsPayments As List(Of List(Of SqlParameter))

        Friend Rules As New Dictionary(Of String, XmlElement)

        ''' <summary>
        ''' MemberwiseClone is shallow, so the clone shares the Rules dictionary and the four lists
        ''' with this instance. Assigning a property on the clone replaces the reference only there,
        ''' but changing a shared list changes both.
        ''' </summary>
        Public Function Clone() As DecisionMaker
            Return CType(MemberwiseClone(), DecisionMaker)
        End Function

        ''' <summary>
        ''' A permit valid now, or else a parking payment valid now, means no ticket.
        ''' </summary>
        Public Function Evaluate() As DecisionResult
            ' Captured once so that every permit and payment is compared with the same instant.
            Dim now As DateTime = DateTime.Now
            Dim outcome As String = "None"

            ' Permits win over payments because they are tested first. Both permit bounds are
            ' inclusive. An absent or DBNull date comes back from Value as Nothing, and CDate
            ' turns that into the earliest Date, so a permit without dtDateValidUntil never
            ' counts. For example, a payment starting at 11:00 and expiring at 11:30, checked at
            ' 11:15, gives ValidPayment.
            If WsPermits.Exists(Function(p) CDate(Value(p, "@dtDateIssued")) <= now AndAlso now <= CDate(Value(p, "@dtDateValidUntil"))) Then
                outcome = "ValidPermit"
            ElseIf WsPayments.Exists(Function(p) CDate(Value(p, "@nvExpiryTime")) >= now AndAlso (Value(p, "@nvStartTime") Is Nothing OrElse CDate(Value(p, "@nvStartTime")) <= now)) Then
                outcome = "ValidPayment"
            End If

            Dim rule As XmlElement = Rules(outcome)
            Dim result As New DecisionResult
            result.validPayment = (outcome <> "None")
            result.actionToTake = rule.GetAttribute("actionToTake")
            ' CInt throws if the rule's observedMinutes attribute is not numeric.
            result.observedMinutes = CInt(rule.GetAttribute("observedMinutes"))
            result.summaryInfo = rule.GetAttribute("summaryInfo")
            ' A missing or DBNull contravention code comes back as Nothing, which CInt turns into
            ' 0.
            result.contraventionCode = CInt(Value(HhRequest, "@intContraventionCode"))
            ' PVT records appear only in this text and have no effect on the outcome.
            result.detailedInfo = Describe("Permit", WsPermits) & Describe("Payment", WsPayments) & Describe("PVT", WsPVTs)
            Return result
        End Function

        Private Shared Function Value(ByVal parameters As List(Of SqlParameter), ByVal name As String) As Object
            ' Find returns the first parameter with this name. Absent and DBNull are both reported
            ' as Nothing.
            Dim parameter As SqlParameter = parameters.Find(Function(p) p.ParameterName = name)
            If parameter Is Nothing OrElse parameter.Value Is DBNull.Value Then Return Nothing
            Return parameter.Value
        End Function

        ''' <summary>
        ''' One line a record: "Payment: AB12CDE, 16/12/2026 11:30:00, ...".
        ''' </summary>
        Private Shared Function Describe(ByVal label As String, ByVal records As List(Of List(Of SqlParameter))) As String
            Dim text As String = ""
            For Each record As List(Of SqlParameter) In records
                ' Null and DBNull values are left out, and each record ends with vbCrLf, so an
                ' empty list gives an empty string.
                text &= label & ": " & String.Join(", ", record.Where(Function(p) p.Value IsNot Nothing AndAlso p.Value IsNot DBNull.Value).Select(Function(p) p.Value.ToString())) & vbCrLf
            Next
            Return text
        End Function
    End Class

End Namespace
