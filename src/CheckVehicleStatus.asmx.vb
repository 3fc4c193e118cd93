' Answers a handheld's vehicle check by querying permit, PVT, HHQuery and optional parking-payment
' services for a plate, then passing the combined data to a decision maker whose verdict becomes
' the response. CheckVehicleStatus starts the permit and PVT calls asynchronously and resolves the
' attendant name, synchronously on a cache miss and otherwise asynchronously, because the parking
' request needs it. It then waits up to 60 seconds on all outstanding handles. Results are
' collected in a fixed order, and any failure goes through ProcessError, which fills the response
' from a localized failure message and sets serviceFailure; the method then jumps to exitPoint.
' Log text builds up in logString through BuildLogString and is appended to the log file once,
' under a shared lock, at exitPoint.
Imports System.Web.Services
Imports System.Web.Services.Protocols
Imports System.ComponentModel
Imports System.Data.SqlClient


''' <summary>
''' Web service class whose per-call state lives in instance fields: the service proxies with their
''' requests and responses, the response being built, the serviceFailure flag and the log text. It
''' implements IErrorHandler, and the same instance is passed to ParkingClientFactory along with the
''' application state.
''' </summary>
<Microsoft.VisualBasic.CompilerServices.DesignerGenerated()> _
<System.Web.Services.WebService(Namespace:="http://vehiclecheck.example/")> _
<System.Web.Services.WebServiceBinding(ConformsTo:=WsiProfiles.BasicProfile1_1)> _
Public Class VehicleCheck
    Inherits System.Web.Services.WebService
    Implements IErrorHandler


    ''' <summary>
    ''' These settings are copied from application state at the start of each CheckVehicleStatus
    ''' call. BuildLogString and ProcessError read them, so they must be loaded before either is
    ''' used.
    ''' </summary>
    Public logFileName As String
    Public debugOn As Boolean
    Public serviceRevisionNumber As String
    Public writeTimeStamp As Boolean
    ''' <summary>
    ''' ProcessError uses this connection string to fetch the localized failure message.
    ''' </summary>
    Public decisionLibraryConnString As String

    ''' <summary>
    ''' Gathers plate data from several services in parallel, feeds it to the decision maker and
    ''' returns the verdict; on any failure it returns whatever ProcessError put into the response.
    ''' Every path ends at exitPoint, which flushes the log and returns objResponse, so each early
    ''' exit still produces a response.
    ''' </summary>
    <WebMethod()> _
    Public Function CheckVehicleStatus(ByVal objRequest As CheckVehicleStatusRequest) As CheckVehicleStatusResponse


        ' Application values are untyped, so these assignments rely on implicit conversion; for
        ' example, debugOn and writeTimeStamp become Boolean here.
        logFileName = Application("logFileName")
        debugOn = Application("debugOn")
        serviceRevisionNumber = Application("serviceRevisionNumber")
        writeTimeStamp = Application("writeTimeStamp")
        decisionLibraryConnString = Application("decisionLibraryConnString")

        ' The full request is logged before any service call, so it appears in the log even if a
        ' later step fails; with debugOn off, nothing is recorded.
        Me.BuildLogString("AttendantID " & objRequest.Attendant & ", quering Vehicle Details - PlateNo:" & _
            objRequest.Reg & ", PlateCountryID:" & objRequest.VehicleCountry & ", PlateCategoryID:" & _
            objRequest.VehicleCategory & ", PlateTypeID:" & objRequest.VehicleType & ", TicketNumber:" & _
            objRequest.TicketNumber & ", MakeID:" & objRequest.Make & ", ModelID:" & objRequest.Model & _
            ", ColourID:" & objRequest.Colour & ", ContraCode:" & objRequest.ContraventionCode & _
            ", LocationID:" & objRequest.Location & ", Tariff/Bay:" & _
            objRequest.Tariff & ", Handheld:" & objRequest.Handheld & ", S/W version:" & objRequest.SoftwareVersion & _
            ", UserType:" & objRequest.UserType & ", Locale:" & objRequest.Locale & ", OrgID:" & _
            objRequest.OrganisationID & ", hhDateTime:" & _
            objRequest.hhDateTime & ", Latitude:" & objRequest.Latitude & ", Longitude:" & objRequest.Longitude & ", FixType:" & _
            objRequest.FixType & ", SatsCount:" & objRequest.SatsCount & ", SatsUsed:" & objRequest.SatsUsed & _
            ", Speed:" & objRequest.Speed & ", Heading:" & objRequest.Heading & ", PDop:" & _
            objRequest.PDop & ", VDop:" & objRequest.VDop & ", HDop:" & objRequest.HDop & _
            ", ParkingBarcode:" & objRequest.ParkingBarcode, writeTimeStamp)


        'Define the CheckVehicleStatus web service response which will be returned to the handheld
        objResponse = New CheckVehicleStatusResponse()

        ' contraCode and hhLocale must be set before anything calls ProcessError, which copies
        ' contraCode into the response and looks up its message by hhLocale. objResponse, created
        ' just above, must also exist by then.
        contraCode = objRequest.ContraventionCode
        hhLocale = objRequest.Locale

        ' The permit request sends -1 for the vehicle type and a fixed "en" locale instead of the
        ' request's values; the handheld's own locale is used only for failure messages.
        CheckPermits = New getPermitData.HHgetPermitData
        permitReq = New getPermitData.HHGetPermitByRegRequest
        permitRes = New getPermitData.HHGetPermitByRegResponse

        permitReq.plateNumber = objRequest.Reg
        permitReq.vehicleCountryID = objRequest.VehicleCountry
        permitReq.vehicleCategoryID = objRequest.VehicleCategory
        permitReq.vehicleTypeID = -1
        permitReq.locale = "en"
        permitReq.operation = "HHWebService_CheckVehicleStatus"

        Me.BuildLogString("Invoking the Permit web service asynchronously", writeTimeStamp)

        ' Started without a callback; the IAsyncResult is kept so its wait handle can be joined
        ' below and passed to EndHHGetPermitByReg later.
        Dim resultPermits As IAsyncResult = CheckPermits.BeginHHGetPermitByReg(permitReq, Nothing, Nothing)


        CheckPVTs = New getPvtData.HHgetPVTData
        pvtReq = New getPvtData.HHGetPVTsRequest
        pvtRes = New getPvtData.HHGetPVTsResponse

        pvtReq.plateNumber = objRequest.Reg
        pvtReq.vehicleCountryID = objRequest.VehicleCountry
        pvtReq.vehicleCategoryID = objRequest.VehicleCategory
        pvtReq.vehicleTypeID = -1
        pvtReq.includeClosed = False
        pvtReq.locale = "en"
        pvtReq.operation = "HHWebService_CheckVehicleStatus"

        Me.BuildLogString("Invoking the PVT web service asynchronously", writeTimeStamp)

        ' Second concurrent call; the permit and PVT calls now run while the attendant name is
        ' being resolved.
        Dim resultPVTs As IAsyncResult = CheckPVTs.BeginHHgetPVTsByReg(pvtReq, Nothing, Nothing)


        ' The HHQuery response supplies the attendant name, plus the country, category, type,
        ' permit zone and location names that are later sent to the decision maker.
        getDataReq = New HHQuery.HHQueryWSRequest
        getDataRes = New HHQuery.HHQueryWSResponse

        getDataReq.countryID = objRequest.VehicleCountry
        getDataReq.categoryID = objRequest.VehicleCategory
        getDataReq.typeID = -1
        getDataReq.locationID = objRequest.Location
        getDataReq.attendantID = objRequest.Attendant


        ' Attendant names are cached across requests in a concurrent dictionary held in
        ' application state, keyed by attendant ID.
        Dim dict As Concurrent.ConcurrentDictionary(Of Integer, String) = CType(Application("wardenNames"), Concurrent.ConcurrentDictionary(Of Integer, String))
        Dim attendantName As String = ""
        Dim newEntry As Boolean = False

        Dim resultGetData As IAsyncResult = Nothing

        ' On a cache miss, HHQuery is called synchronously because the parking request built below
        ' needs the attendant name. newEntry records that getDataRes is already filled, so no End
        ' call is made for it later.
        If Not dict.ContainsKey(objRequest.Attendant) Then
            Me.BuildLogString("Invoking the HHQueryWS web service synchronously to get Warden Name", writeTimeStamp)
            newEntry = True
            resultGetData = Nothing
            getDataProxy = New HHQuery.HHQueryWS
            Try
                getDataRes = getDataProxy.getDataForHandheld(getDataReq)

                If getDataRes IsNot Nothing AndAlso getDataRes.statusMessage = "Success" Then
                    Me.BuildLogString("HHQueryWS web service has returned data successfully", writeTimeStamp)
                    attendantName = getDataRes.attendantName
                    ' The name is cached only on success, so a failed lookup is retried on the
                    ' next request for that attendant. getDataReq.attendantID equals
                    ' objRequest.Attendant.
                    dict(getDataReq.attendantID) = attendantName
                    Me.BuildLogString("Warden: " & attendantName & " saved successfully.", writeTimeStamp)
                Else
                    Me.BuildLogString("HHQueryWS web service did not get data", writeTimeStamp)
                    ProcessError("HHQuery")
                    serviceFailure = True
                End If

            Catch ex As Exception
                Me.BuildLogString("Error calling the HHQueryWS web service", writeTimeStamp)
                ProcessError("HHQuery", ex)
                serviceFailure = True
            End Try

            ' On failure, the failure response is returned at once without waiting for the permit
            ' and PVT calls.
            If serviceFailure Then GoTo exitPoint
            Me.BuildLogString("Finished invoking the HHQueryWS web service", writeTimeStamp)

        Else
            ' On a cache hit the name comes from the dictionary, but HHQuery still runs,
            ' asynchronously, because its location data is needed for the decision parameters.
            attendantName = dict(objRequest.Attendant)
            Me.BuildLogString("Invoking the HHQueryWS web service asynchronously", writeTimeStamp)
            getDataProxy = New HHQuery.HHQueryWS
            resultGetData = getDataProxy.BegingetDataForHandheld(getDataReq, Nothing, Nothing)
        End If


        Dim resultCheckVehicle As IAsyncResult = Nothing
        Dim flagCheckVehicle As Boolean = True

        ' A parkingClientType of "NONE" disables the parking check; resultCheckVehicle then stays
        ' Nothing and flagCheckVehicle stays True.
        If Application("parkingClientType") <> "NONE" Then

            Me.BuildLogString("Invoking the " & Application("parkingClientType") & " web service asynchronously", writeTimeStamp)

            ' The client type string selects the implementation; application state and this
            ' service are passed to the factory.
            parkingSystem = ParkingClientFactory.GetParkingClient(Application("parkingClientType"), Application, Me)

            ' The request is built from the plate, the parking barcode, the resolved attendant
            ' name, the location and the organisation.
            Dim parkingReq As ParkingCheckRequest = New ParkingCheckRequest(objRequest.Reg, objRequest.ParkingBarcode, attendantName, objRequest.Location, objRequest.OrganisationID)

            resultCheckVehicle = parkingSystem.BeginCheckVehicle(parkingReq, Nothing, Nothing)

        End If

        ' WaitAll throws on Nothing entries, so the handle array holds only the calls that were
        ' started: permit and PVT always, plus HHQuery when asynchronous and parking when enabled.
        ' Each branch waits at most 60000 ms in total; the return value is ignored and IsCompleted
        ' is checked for each call instead.
        If resultGetData Is Nothing And resultCheckVehicle Is Nothing Then
            Dim waithandles() As Threading.WaitHandle = {resultPermits.AsyncWaitHandle, resultPVTs.AsyncWaitHandle}
            Threading.WaitHandle.WaitAll(waithandles, 60000)

        ElseIf resultGetData Is Nothing Then
            Dim waithandles() As Threading.WaitHandle = {resultPermits.AsyncWaitHandle, resultPVTs.AsyncWaitHandle, resultCheckVehicle.AsyncWaitHandle}
            Threading.WaitHandle.WaitAll(waithandles, 60000)

        ElseIf resultCheckVehicle Is Nothing Then
            Dim waithandles() As Threading.WaitHandle = {resultPermits.AsyncWaitHandle, resultPVTs.AsyncWaitHandle, resultGetData.AsyncWaitHandle}
            Threading.WaitHandle.WaitAll(waithandles, 60000)
        Else
            Dim waithandles() As Threading.WaitHandle = {resultPermits.AsyncWaitHandle, resultPVTs.AsyncWaitHandle, resultCheckVehicle.AsyncWaitHandle, resultGetData.AsyncWaitHandle}
            Threading.WaitHandle.WaitAll(waithandles, 60000)
        End If

        ' A call still running after the timeout has IsCompleted False, and its block below treats
        ' it as a timeout. flagGetData defaults to True so the synchronous HHQuery case is not
        ' mistaken for one.
        Dim flagPermits As Boolean = resultPermits.IsCompleted
        Dim flagPVTs As Boolean = resultPVTs.IsCompleted
        Dim flagGetData As Boolean = True

        If resultGetData IsNot Nothing Then flagGetData = resultGetData.IsCompleted
        If resultCheckVehicle IsNot Nothing Then flagCheckVehicle = resultCheckVehicle.IsCompleted


        Try
            ' Only code 701 fills permitResponse. Code 702 leaves it Nothing, so no permit lists
            ' are built, and any other code falls through without action.
            If flagPermits = True Then
                permitRes = CheckPermits.EndHHGetPermitByReg(resultPermits)

                If permitRes.response_code = 700 Then    ' Error
                    Me.BuildLogString("Error in web service when searching permits", writeTimeStamp)
                    ProcessError("Permit")

                ElseIf permitRes.response_code = 701 Then    'Permits found
                    Me.BuildLogString("Permits found, sending to decision making module ", writeTimeStamp)
                    permitResponse = permitRes.Permits

                ElseIf permitRes.response_code = 702 Then
                    Me.BuildLogString("No Permits found relating to the vehicle plate details provided", writeTimeStamp)

                End If

            Else
                ' Abort cancels the outstanding request on the proxy before the timeout is
                ' reported.
                CheckPermits.Abort()
                Me.BuildLogString("Call to Permit web service has timed out", writeTimeStamp)
                ProcessError("Permit")
            End If

        Catch ex As Exception

            ' An exception from the End call or from reading the response is logged in full and
            ' reported as a permit failure.
            Me.BuildLogString("Error invoking the Permit web service: " & ex.ToString, writeTimeStamp)
            ProcessError("Permit", ex)

        Finally
            Me.BuildLogString("Finished invoking the Permit web service", writeTimeStamp)

        End Try

        ' ProcessError sets serviceFailure, so any permit error above, whether reported or thrown,
        ' ends processing here once the Finally has logged.
        If serviceFailure Then GoTo exitPoint

        Try
            ' Same pattern as permits, with PVT codes: 110 fills pvtResponse, 100 leaves it
            ' Nothing and other codes are ignored.
            If flagPVTs = True Then
                pvtRes = CheckPVTs.EndHHgetPVTsByReg(resultPVTs)

                If pvtRes.response_code = 120 Then    ' Error
                    Me.BuildLogString("Error in web service when searching for PVTs", writeTimeStamp)
                    ProcessError("PVT")

                ElseIf pvtRes.response_code = 110 Then    'PVTs found
                    Me.BuildLogString("PVTs found, sending to decision making module ", writeTimeStamp)
                    pvtResponse = pvtRes.PVTs

                ElseIf pvtRes.response_code = 100 Then
                    Me.BuildLogString("No PVTs found relating to the vehicle plate details provided", writeTimeStamp)
                End If

            Else
                CheckPVTs.Abort()
                Me.BuildLogString("Call to PVT web service has timed out", writeTimeStamp)
                ProcessError("PVT")

            End If

        Catch ex As Exception

            Me.BuildLogString("Error invoking the PVT web service: " & ex.ToString, writeTimeStamp)
            ProcessError("PVT", ex)

        Finally
            Me.BuildLogString("Finished invoking the PVT web service", writeTimeStamp)

        End Try

        If serviceFailure Then GoTo exitPoint

        If Application("parkingClientType") <> "NONE" Then
            Try
                If flagCheckVehicle = True Then
                    parkingRes = parkingSystem.EndCheckVehicle(resultCheckVehicle)

                    ' A Nothing response is treated as a parking failure.
                    If parkingRes Is Nothing Then
                        Me.BuildLogString("Null response error from Parking web service.", writeTimeStamp)
                        ProcessError("Parking System")
                    Else
                        ' Only ERROR_RESPONSE reports a failure; a code not listed here falls
                        ' through without one.
                        Select Case parkingRes.response_code
                            Case PAYMENT_FOUND
                                Me.BuildLogString("Parking client found virtual permits, sending to decision making module", writeTimeStamp)
                            Case NO_PAYMENT
                                Me.BuildLogString("Parking client found  did not find virtual permits", writeTimeStamp)
                            Case ERROR_RESPONSE
                                Me.BuildLogString("Error calling the Parking web service: " & parkingRes.response_message, writeTimeStamp)
                                ProcessError("Parking System")
                        End Select
                    End If

                Else
                    ' A parking call still pending after the wait is reported as a failure.
                    Me.BuildLogString("Call to parking web service has timed out", writeTimeStamp)
                    ProcessError("Parking System")

                End If

            Catch ex As Exception
                Me.BuildLogString("Error calling the parking web service", writeTimeStamp)
                ProcessError("Parking System", ex)

            Finally
                Me.BuildLogString("Finished invoking the " & Application("parkingClientType") & " web service", writeTimeStamp)

            End Try
        End If

        If serviceFailure Then GoTo exitPoint

        Try
            ' Only the asynchronous HHQuery call (cache hit, newEntry False) is collected here. On
            ' the synchronous path getDataRes is already set, and this block does nothing.
            If newEntry = False And flagGetData = True Then
                getDataRes = getDataProxy.EndgetDataForHandheld(resultGetData)
                If getDataRes IsNot Nothing AndAlso getDataRes.statusMessage = "Success" Then
                    Me.BuildLogString("HHQueryWS web service has returned data successfully, sending to decision making module", writeTimeStamp)
                Else
                    Me.BuildLogString("HHQueryWS web service did not get data", writeTimeStamp)
                    ProcessError("HHQuery")
                    serviceFailure = True
                End If
            ElseIf newEntry = False Then
                getDataProxy.Abort()
                Me.BuildLogString("Call to HHQueryWS web service has timed out", writeTimeStamp)
                ProcessError("HHQuery")
            End If
        Catch ex As Exception
            Me.BuildLogString("Error calling the HHQueryWS web service", writeTimeStamp)
            ProcessError("HHQuery", ex)
            serviceFailure = True
        Finally
            Me.BuildLogString("Finished invoking the HHQueryWS web service", writeTimeStamp)
        End Try

        If serviceFailure Then GoTo exitPoint

        ' Wait handles are closed only after every service has been collected; a failure jump
        ' above skips this step.
        resultPermits.AsyncWaitHandle.Close()
        resultPVTs.AsyncWaitHandle.Close()
        If resultCheckVehicle IsNot Nothing Then resultCheckVehicle.AsyncWaitHandle.Close()
        If resultGetData IsNot Nothing Then resultGetData.AsyncWaitHandle.Close()

        Me.BuildLogString("Organising data to be sent to decision making module", writeTimeStamp)

        ' The decision maker receives one parameter list for the handheld request, and lists of
        ' lists for permits, PVTs and payments, with one inner list per record.
        Dim paramListHH As New List(Of SqlParameter)
        Dim permitLL As New List(Of List(Of SqlParameter))
        Dim pvtLL As New List(Of List(Of SqlParameter))
        Dim parkingLL As New List(Of List(Of SqlParameter))

        Dim permitParamList As List(Of SqlParameter)
        Dim pvtParamList As List(Of SqlParameter)

        Dim index As Integer = 0

        ' Each request field becomes a named, typed parameter; these names are what the decision
        ' maker receives, so renaming one changes its input.
        paramListHH.Add(AddSqlParameter("@nvTicketNumber", SqlDbType.NVarChar, objRequest.TicketNumber))
        paramListHH.Add(AddSqlParameter("@nvReg", SqlDbType.NVarChar, objRequest.Reg))
        paramListHH.Add(AddSqlParameter("@intCountry", SqlDbType.Int, objRequest.VehicleCountry))
        paramListHH.Add(AddSqlParameter("@intCategory", SqlDbType.Int, objRequest.VehicleCategory))
        paramListHH.Add(AddSqlParameter("@intType", SqlDbType.Int, objRequest.VehicleType))
        paramListHH.Add(AddSqlParameter("@intMake", SqlDbType.Int, objRequest.Make))
        paramListHH.Add(AddSqlParameter("@intModel", SqlDbType.Int, objRequest.Model))
        paramListHH.Add(AddSqlParameter("@intColour", SqlDbType.Int, objRequest.Colour))
        paramListHH.Add(AddSqlParameter("@intContraventionCode", SqlDbType.Int, objRequest.ContraventionCode))
        paramListHH.Add(AddSqlParameter("@intLocation", SqlDbType.Int, objRequest.Location))
        paramListHH.Add(AddSqlParameter("@nvTariff", SqlDbType.NVarChar, objRequest.Tariff))
        paramListHH.Add(AddSqlParameter("@intAttendant", SqlDbType.Int, objRequest.Attendant))
        paramListHH.Add(AddSqlParameter("@nvHandheld", SqlDbType.NVarChar, objRequest.Handheld))
        paramListHH.Add(AddSqlParameter("@nvSoftwareVersion", SqlDbType.NVarChar, objRequest.SoftwareVersion))
        paramListHH.Add(AddSqlParameter("@nvUserType", SqlDbType.NVarChar, objRequest.UserType))
        paramListHH.Add(AddSqlParameter("@intOrganisationID", SqlDbType.Int, objRequest.OrganisationID))
        paramListHH.Add(AddSqlParameter("@nvLocale", SqlDbType.NVarChar, objRequest.Locale))
        paramListHH.Add(AddSqlParameter("@dtHHDateTime", SqlDbType.DateTime, objRequest.hhDateTime))
        paramListHH.Add(AddSqlParameter("@flLatitude", SqlDbType.Float, objRequest.Latitude))
        paramListHH.Add(AddSqlParameter("@flLongitude", SqlDbType.Float, objRequest.Longitude))
        paramListHH.Add(AddSqlParameter("@intFixType", SqlDbType.Int, objRequest.FixType))
        paramListHH.Add(AddSqlParameter("@intSatsCount", SqlDbType.Int, objRequest.SatsCount))
        paramListHH.Add(AddSqlParameter("@intSatsUsed", SqlDbType.Int, objRequest.SatsUsed))
        paramListHH.Add(AddSqlParameter("@flSpeed", SqlDbType.Float, objRequest.Speed))
        paramListHH.Add(AddSqlParameter("@intHeading", SqlDbType.Int, objRequest.Heading))
        paramListHH.Add(AddSqlParameter("@intPDop", SqlDbType.Int, objRequest.PDop))
        paramListHH.Add(AddSqlParameter("@intVDop", SqlDbType.Int, objRequest.VDop))
        paramListHH.Add(AddSqlParameter("@intHDop", SqlDbType.Int, objRequest.HDop))

        ' These five HHQuery fields are sent as DBNull unless getDataRes exists, reported Success
        ' and has a non-empty country; all five use the country test. IIf evaluates both value
        ' arguments before choosing, so the property is read even when DBNull is picked.
        paramListHH.Add(AddSqlParameter("@nvCountry", SqlDbType.NVarChar, IIf((getDataRes Is Nothing OrElse getDataRes.statusMessage <> "Success" OrElse String.IsNullOrEmpty(getDataRes.country)), DBNull.Value, getDataRes.country)))
        paramListHH.Add(AddSqlParameter("@nvCategory", SqlDbType.NVarChar, IIf((getDataRes Is Nothing OrElse getDataRes.statusMessage <> "Success" OrElse String.IsNullOrEmpty(getDataRes.country)), DBNull.Value, getDataRes.category)))
        paramListHH.Add(AddSqlParameter("@nvType", SqlDbType.NVarChar, IIf((getDataRes Is Nothing OrElse getDataRes.statusMessage <> "Success" OrElse String.IsNullOrEmpty(getDataRes.country)), DBNull.Value, getDataRes.type)))
        paramListHH.Add(AddSqlParameter("@nvPermitZone", SqlDbType.NVarChar, IIf((getDataRes Is Nothing OrElse getDataRes.statusMessage <> "Success" OrElse String.IsNullOrEmpty(getDataRes.country)), DBNull.Value, getDataRes.permitZone)))
        paramListHH.Add(AddSqlParameter("@nvLocationName", SqlDbType.NVarChar, IIf((getDataRes Is Nothing OrElse getDataRes.statusMessage <> "Success" OrElse String.IsNullOrEmpty(getDataRes.country)), DBNull.Value, getDataRes.locationName)))


        ' permitResponse is an Object array, so permitNumber and the other members are resolved
        ' late-bound at run time. For example, two permits give permitLL two lists of ten
        ' parameters each, with the same names in both.
        If permitResponse IsNot Nothing Then
            For index = 0 To permitResponse.Length - 1

                permitParamList = New List(Of SqlParameter)

                permitParamList.Add(AddSqlParameter("@nvPermitNumber", SqlDbType.NVarChar, permitResponse(index).permitNumber))
                permitParamList.Add(AddSqlParameter("@nvPermitType", SqlDbType.NVarChar, permitResponse(index).permitType))
                permitParamList.Add(AddSqlParameter("@dtDateIssued", SqlDbType.DateTime, permitResponse(index).dateIssued))
                permitParamList.Add(AddSqlParameter("@dtDateValidUntil", SqlDbType.DateTime, permitResponse(index).dateValidUntil))
                permitParamList.Add(AddSqlParameter("@nvStage", SqlDbType.NVarChar, permitResponse(index).stage))
                permitParamList.Add(AddSqlParameter("@intStageID", SqlDbType.Int, permitResponse(index).stageID))
                permitParamList.Add(AddSqlParameter("@nvZone", SqlDbType.NVarChar, permitResponse(index).zone))
                permitParamList.Add(AddSqlParameter("@decRenewalFees", SqlDbType.Decimal, permitResponse(index).renewalFees))
                permitParamList.Add(AddSqlParameter("@bitRenewable", SqlDbType.Bit, permitResponse(index).renewable))
                permitParamList.Add(AddSqlParameter("@intGracePeriod", SqlDbType.Int, permitResponse(index).gracePeriod))

                permitLL.Add(permitParamList)
            Next
        End If


        ' PVTs use the same shape: one list of eleven parameters per PVT, so three PVTs give pvtLL
        ' three lists.
        If pvtResponse IsNot Nothing Then
            For index = 0 To pvtResponse.Length - 1

                pvtParamList = New List(Of SqlParameter)

                pvtParamList.Add(AddSqlParameter("@nvPvtNumber", SqlDbType.NVarChar, pvtResponse(index).pvtNumber))
                pvtParamList.Add(AddSqlParameter("@dtDateIssued", SqlDbType.DateTime, pvtResponse(index).issueDate))
                pvtParamList.Add(AddSqlParameter("@nvStage", SqlDbType.NVarChar, pvtResponse(index).stage))
                pvtParamList.Add(AddSqlParameter("@intStageID", SqlDbType.Int, pvtResponse(index).stageID))
                pvtParamList.Add(AddSqlParameter("@nvCountry", SqlDbType.NVarChar, pvtResponse(index).vehicleCountry))
                pvtParamList.Add(AddSqlParameter("@nvCategory", SqlDbType.NVarChar, pvtResponse(index).vehicleCategory))
                pvtParamList.Add(AddSqlParameter("@nvType", SqlDbType.NVarChar, pvtResponse(index).vehicleType))
                pvtParamList.Add(AddSqlParameter("@nvReg", SqlDbType.NVarChar, pvtResponse(index).plateNumber))
                pvtParamList.Add(AddSqlParameter("@nvLocation", SqlDbType.NVarChar, pvtResponse(index).location))
                pvtParamList.Add(AddSqlParameter("@decAmount", SqlDbType.Decimal, pvtResponse(index).amount))
                pvtParamList.Add(AddSqlParameter("@bitCanBePaid", SqlDbType.Bit, pvtResponse(index).canBePaid))

                pvtLL.Add(pvtParamList)
            Next
        End If

        ' Parking results are used only on PAYMENT_FOUND, when the client's responseList replaces
        ' the empty parkingLL; otherwise an empty list is passed.
        If Not parkingRes Is Nothing AndAlso parkingRes.response_code = PAYMENT_FOUND Then
            parkingLL = parkingRes.responseList
        End If

        Me.BuildLogString("Invoking the Decision making module", writeTimeStamp)

        Dim dm As DecisionLibrary.Welsanex.DecisionLibrary.DecisionMaker = Nothing
        Dim result = New DecisionLibrary.Welsanex.DecisionLibrary.DecisionResult

        Try
            ' The DecisionMaker held in application state is not used directly; Clone is called
            ' and this request's inputs are set on the object it returns.
            dm = CType(Application("DecisionMaker"), DecisionLibrary.Welsanex.DecisionLibrary.DecisionMaker).Clone()

            dm.HhRequest = paramListHH
            dm.WsPermits = permitLL
            dm.WsPVTs = pvtLL
            dm.WsPayments = parkingLL

            result = dm.Evaluate()

        Catch ex As Exception

            ProcessError("DecisionMaker", ex)
            ' Logs the default DecisionResult created before the Try, since no evaluated result
            ' was produced.
            Me.BuildLogString("Data returned from decision library... ActionToTake:" & result.actionToTake & _
                              ", IssueTicket:" & (Not result.validPayment) & ", ContraventionCode:" & result.contraventionCode & _
                              ", ObservedMinutes:" & result.observedMinutes & ", SummaryInfo:" & _
                              Replace(result.summaryInfo, vbCrLf, "") & ", DetailedInfo:" & _
                              Replace(result.detailedInfo, vbCrLf, ""), writeTimeStamp)
        End Try

        ' serviceFailure can only be True here if the decision step threw; the response then holds
        ' ProcessError's failure message.
        If serviceFailure Then GoTo exitPoint

        Me.BuildLogString("Data returned from decision library... ActionToTake:" & result.actionToTake & _
                          ", IssueTicket:" & (Not result.validPayment) & ", ContraventionCode:" & result.contraventionCode & _
                          ", ObservedMinutes:" & result.observedMinutes & ", SummaryInfo:" & _
                          Replace(result.summaryInfo, vbCrLf, "") & ", DetailedInfo:" & _
                          Replace(result.detailedInfo, vbCrLf, ""), writeTimeStamp)

        Me.BuildLogString("Finished invoking the Decision making module", writeTimeStamp)
        Me.BuildLogString("Preparing the CheckVehicleStatus web service response", writeTimeStamp)

        objResponse.ActionToTake = result.actionToTake
        ' validPayment is inverted here: a valid payment means no ticket.
        objResponse.IssueTicket = Not result.validPayment
        objResponse.ContraventionCode = result.contraventionCode
        objResponse.ObservedMinutes = result.observedMinutes

        objResponse.SummaryInfo = result.summaryInfo
        objResponse.DetailedInfo = result.detailedInfo

        Me.BuildLogString("Completed CheckVehicleStatus web service response. Finished call to CheckVehicleStatus web method", writeTimeStamp)

' Every path ends here: the separator closes this request's log block, and the accumulated text is
' written once.
exitPoint:

        'Summary section
        Me.BuildLogString("----------------", False)

        ' The lock is Shared, so concurrent requests append their blocks one at a time and blocks
        ' do not interleave in the file. The file is opened in append mode and closed after each
        ' write; when debugOn is off, logString is still Nothing and only a blank line is written.
        SyncLock logLock
            tw = New System.IO.StreamWriter(logFileName, True)
            tw = IO.TextWriter.Synchronized(tw)

            tw.WriteLine(logString)
            tw.Close()
            tw = Nothing
        End SyncLock

        Return objResponse

    End Function

    ''' <summary>
    ''' ProcessError writes into objResponse, so the response must exist before any error is
    ''' reported.
    ''' </summary>
    Private parkingSystem As ParkingSystemClient
    Private objResponse As CheckVehicleStatusResponse
    Private parkingRes As ParkingPaymentResponse

    Private CheckPermits As getPermitData.HHgetPermitData
    Private permitReq As getPermitData.HHGetPermitByRegRequest
    Private permitRes As getPermitData.HHGetPermitByRegResponse

    Private CheckPVTs As getPvtData.HHgetPVTData
    Private pvtReq As getPvtData.HHGetPVTsRequest
    Private pvtRes As getPvtData.HHGetPVTsResponse

    Private getDataProxy As HHQuery.HHQueryWS
    Private getDataReq As HHQuery.HHQueryWSRequest
    Private getDataRes As HHQuery.HHQueryWSResponse


    ''' <summary>
    ''' These arrays are filled only when the permit or PVT service reports records found; Nothing
    ''' means there are no records to send.
    ''' </summary>
    Private permitResponse As Object() = Nothing
    Private pvtResponse As Object() = Nothing

    ''' <summary>
    ''' Set by ProcessError and by the HHQuery failure paths; once it is True, CheckVehicleStatus
    ''' jumps to exitPoint at its next check.
    ''' </summary>
    Private serviceFailure As Boolean = False

    ''' <summary>
    ''' contraCode and hhLocale are copied from the request for ProcessError's use.
    ''' </summary>
    Private contraCode As Integer

    Private hhLocale As String

    Private tw As IO.TextWriter
    Private Shared ReadOnly logLock As New Object
    ''' <summary>
    ''' Log text for this request, built up by BuildLogString and written out at exitPoint.
    ''' </summary>
    Private logString As String = Nothing

    ''' <summary>
    ''' Creates a parameter with a name and type but no size; the value is stored as given, so
    ''' DBNull.Value passes straight through as a SQL NULL.
    ''' </summary>
    Private Function AddSqlParameter(ByVal name As String, ByVal dbType As SqlDbType, ByVal value As Object) As SqlParameter

        Dim res As New SqlParameter(name, dbType)
        res.Value = value

        Return res

    End Function


    ''' <summary>
    ''' Turns a failed service call into a response. The stored procedure is read for the handheld's
    ''' locale, and its first row supplies ActionToTake, SummaryInfo and DetailedInfo; with no rows,
    ''' those keep their current values. IssueTicket is forced False, ContraventionCode is set to
    ''' the request's code, the failure is logged with the exception text when one is given, and
    ''' serviceFailure is set.
    ''' </summary>
    Public Sub ProcessError(ByVal serviceName As String, Optional ByVal exception As Exception = Nothing, Optional ByVal reason As String = Nothing) Implements IErrorHandler.ProcessError

        Dim sqlPrms(0) As SqlParameter
        sqlPrms(0) = New SqlParameter("@nvLocale", SqlDbType.NVarChar)
        sqlPrms(0).Value = Me.hhLocale

        Dim rdr As SqlDataReader

        ' Runs against the decision-library connection string, with the locale as the only
        ' parameter.
        rdr = gTicket.DAL.SqlHelper.ExecuteReader(Me.decisionLibraryConnString, "GTKT_SP_GetFailureMessage", sqlPrms)

        If rdr.HasRows Then
            rdr.Read()

            objResponse.ActionToTake = rdr("ActionToTake")
            objResponse.SummaryInfo = rdr("SummaryInfo")
            objResponse.DetailedInfo = rdr("DetailedInfo")

        End If
        rdr.Close()

        objResponse.IssueTicket = False
        objResponse.ContraventionCode = contraCode

        Dim expMsg As String
        If exception IsNot Nothing Then
            expMsg = exception.ToString

        Else
            expMsg = ""
        End If

        Dim str As String
        str = "The call to the " & serviceName & " service has failed: " & expMsg

        Me.BuildLogString(str, writeTimeStamp)

        serviceFailure = True

    End Sub

    ''' <summary>
    ''' Public overload for IErrorHandler callers; it uses the writeTimeStamp setting loaded from
    ''' application state.
    ''' </summary>
    Public Sub BuildLogString(ByVal message As String) Implements IErrorHandler.BuildLogString
        BuildLogString(message, writeTimeStamp)
    End Sub
    ''' <summary>
    ''' Appends one line to logString only when debugOn is set. The writeTimeStamp parameter shadows
    ''' the field, so callers such as the separator at exitPoint can suppress the timestamp. Any
    ''' exception while composing the line is swallowed, so a logging error does not interrupt the
    ''' request.
    ''' </summary>
    Private Sub BuildLogString(ByVal message As String, ByVal writeTimeStamp As Boolean) Implements IErrorHandler.BuildLogString
        'Check if the debugger is on
        If debugOn Then
            'Add a time-stamp record and add string that is passed in as input
            Try

                'The log string changes depending on whether or not we want a timestamp in the log string
                If writeTimeStamp Then
                    ' For example, revision "r5" gives "r5 : " followed by the short date, the
                    ' short time, three spaces, the message and a CRLF; the date and time formats
                    ' follow the current culture.
                    logString = logString & serviceRevisionNumber & " : " & System.DateTime.Now.ToShortDateString & " " & System.DateTime.Now.ToShortTimeString() & "   " & message & vbCrLf
                Else
                    logString = logString & serviceRevisionNumber & " : " & message & vbCrLf
                End If

            Catch ex As Exception
                'Something's gone wrong in putting the log file information together 
                'Just catch the exception and continue

            End Try
        End If

    End Sub


End Class
