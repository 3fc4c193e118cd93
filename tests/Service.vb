Imports System.IO
Imports System.Net.Http
Imports System.Text.RegularExpressions

<Assembly: CollectionBehavior(DisableTestParallelization:=True)>

''' <summary>
''' The service that start.sh runs on 127.0.0.1:8080, called as a handheld calls it.
''' </summary>
Public Module Service
    Public Const Url As String = "http://127.0.0.1:8080/"
    Public ReadOnly Client As New HttpClient With {.Timeout = TimeSpan.FromSeconds(100)}

    Public Function Root() As String
        Dim dir As String = AppDomain.CurrentDomain.BaseDirectory
        While Not File.Exists(Path.Combine(dir, "start.sh"))
            dir = Path.GetDirectoryName(dir.TrimEnd(Path.DirectorySeparatorChar))
        End While
        Return dir
    End Function

    Public ReadOnly Property LogFile As String
        Get
            Return Path.Combine(Root(), "logs", "CheckVehicleStatus.log")
        End Get
    End Property

    Public Function GetText(ByVal relativeUrl As String) As String
        Return Client.GetStringAsync(Url & relativeUrl).Result
    End Function

    ''' <summary>
    ''' Rewrites src/Web.config (with one appSetting changed when a key is given), which restarts
    ''' the application, and waits until it answers again.
    ''' </summary>
    Public Sub Restart(Optional ByVal key As String = Nothing, Optional ByVal value As String = Nothing)
        Dim config As String = Path.Combine(Root(), "src", "Web.config")
        Dim text As String = File.ReadAllText(config)
        If key IsNot Nothing Then
            text = Regex.Replace(text, "(key=""" & key & """ value="")[^""]*", "${1}" & value)
        End If
        File.WriteAllText(config, text)
        Threading.Thread.Sleep(2000)
        GetText("TestWS.asmx?wsdl")
    End Sub
End Module
