' Runs once when the ASP.NET application starts: it reads the app settings, creates the log file
' or archives one that has grown to 8 MB or more, and publishes the settings in Application state.
' It then builds the DecisionMaker from DecisionRules.xml and stores it there as well. When the
' application ends, the parking client is disposed using the type saved at startup.
Imports System
Imports System.Web
Imports System.Xml
Imports DecisionLibrary.Welsanex.DecisionLibrary
Imports System.IO
Imports System.Configuration

Namespace ASP
Public Class global_asax
    Inherits System.Web.HttpApplication


    ''' <summary>
    ''' These fields are set only by ReadConfigDetails on the instance that handles
    ''' Application_Start, so other requests should read the copies kept in Application state.
    ''' </summary>
    Private logFileName As String
    Private debugOn As Boolean
    Private serviceRevisionNumber As String
    Private writeTimeStamp As Boolean
    Private decisionLibraryConnString As String

    Sub Application_Start(ByVal sender As Object, ByVal e As EventArgs)
        ' This must run first, because the assignments below and the DecisionMaker connection
        ' string copy fields that it fills.
        ReadConfigDetails()
        Application("logFileName") = logFileName
        Application("debugOn") = debugOn
        Application("serviceRevisionNumber") = serviceRevisionNumber
        Application("writeTimeStamp") = writeTimeStamp
        Application("decisionLibraryConnString") = decisionLibraryConnString

        ' A single thread-safe dictionary, keyed by Integer, that all requests share through
        ' Application state.
        Application("wardenNames") = New Concurrent.ConcurrentDictionary(Of Integer, String)

        Dim decisionMaker As DecisionLibrary.Welsanex.DecisionLibrary.DecisionMaker = Nothing
        Dim decisionsFilePath As String = Server.MapPath("DecisionRules.xml")
        decisionMaker = DecisionMakerBuilder.Build(decisionsFilePath)
        decisionMaker.ConnectionString = decisionLibraryConnString
        Application("DecisionMaker") = decisionMaker

    End Sub


    Private Sub ReadConfigDetails()


        Dim configSettings As New System.Configuration.AppSettingsReader()
        Try
            logFileName = CStr(configSettings.GetValue("logFileName", GetType(String)))

            ' A log that already exists goes through LogMaintenance, which may move it aside, and
            ' the append-mode writer below then starts a fresh file.
            If (Not File.Exists(logFileName)) Then
                File.Create(logFileName).Dispose()
            Else
                LogMaintenance()
            End If

            Using writer As StreamWriter = New StreamWriter(logFileName, True)

                ' The settings are read while the writer is open, so a failing GetValue disposes
                ' it and the rethrow makes the application fail to start.
                debugOn = CBool(configSettings.GetValue("debugOn", GetType(Boolean)))
                serviceRevisionNumber = CStr(configSettings.GetValue("serviceRevisionNumber", GetType(String)))
                writeTimeStamp = CBool(configSettings.GetValue("writeTimeStamp", GetType(Boolean)))
                decisionLibraryConnString = CStr(configSettings.GetValue("decisionLibraryConnString", GetType(String)))

                Dim parkingClientType As String = CStr(configSettings.GetValue("activeParkingSystem", GetType(String)))
                Application("parkingClientType") = parkingClientType

                ' Passes the client type, Application state and the settings reader to
                ' ParkingClientFactory.
                ParkingClientFactory.ReadParkingClientConfig(parkingClientType, Application, configSettings)

                writer.WriteLine(serviceRevisionNumber & " : " & DateTime.Now.ToShortDateString & " " & DateTime.Now.ToShortTimeString & "   Finished loading Configuration Values")


            End Using

        Catch ex As Exception
            Throw

        Finally
            configSettings = Nothing
        End Try

    End Sub


    Private Sub LogMaintenance()

        ' megaByte holds 1024 * 1024 = 1,048,576, so the check below rotates the log once it
        ' reaches 8 * 1,048,576 = 8,388,608 bytes.
        Dim megaByte As Long = (1024) * (1024)
        Dim fi As IO.FileInfo
        Try
            fi = New System.IO.FileInfo(logFileName)
            If fi.Exists Then
                ' VB's / divides as floating point, so 8,388,607 bytes gives about 7.99999 and the
                ' file is kept.
                If ((fi.Length / megaByte) >= 8) Then

                    ' For C:\logs\svc.log the index is 7 and the length is 15 - 1 - 7 = 7, which
                    ' gives svc.log. With no backslash the index is -1, so the whole name is used
                    ' and the directory prefix is empty.
                    Dim indexOfLastSlash As Integer = logFileName.LastIndexOf("\")
                    Dim lengthOfShortName As Integer = logFileName.Length - 1 - indexOfLastSlash

                    Dim logFileNameShort As String = logFileName.Substring(indexOfLastSlash + 1, lengthOfShortName)
                    logFileNameShort = "Archived_" & DateTime.Now.ToLongDateString & "_" & DateTime.Now.Ticks & "_" & logFileNameShort

                    Dim archivedFileName As String = logFileName.Substring(0, indexOfLastSlash + 1) & logFileNameShort

                    IO.File.Move(logFileName, archivedFileName)
                    If fi.Exists Then
                        fi.Delete()
                    End If
                End If
            End If
        Catch ex As Exception
            'Do nothing
        Finally
            fi = Nothing
        End Try

    End Sub

    Sub Application_End(ByVal sender As Object, ByVal e As EventArgs)

        ' This is the type stored by ReadConfigDetails during startup.
        Dim parkingClientType As String = Application("parkingClientType")
        ParkingClientFactory.DisposeOfConnection(parkingClientType, Application)

    End Sub

    Sub Application_Error(ByVal sender As Object, ByVal e As EventArgs)

    End Sub

    Sub Session_Start(ByVal sender As Object, ByVal e As EventArgs)

    End Sub

    Sub Session_End(ByVal sender As Object, ByVal e As EventArgs)


    End Sub

End Class
End Namespace
