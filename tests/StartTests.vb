Imports System.IO

Public Class StartTests

    <Fact>
    Public Sub StartWritesLogLineAndServesEachService()
        ' All three services must answer with a WSDL after start-up.
        For Each service As String In {"CheckVehicleStatus", "HHQueryWS", "TestWS"}
            Assert.Contains("wsdl:definitions", GetText(service & ".asmx?wsdl"))
        Next
        Assert.Contains("Finished loading Configuration Values", File.ReadAllText(LogFile))
    End Sub

    <Fact>
    Public Sub StartArchivesLogOf8MB()
        Dim logs As String = Path.GetDirectoryName(LogFile)
        Dim before As Integer = Directory.GetFiles(logs, "Archived_*").Length
        ' Writes exactly 8 MiB (8 * 1024 * 1024 bytes). A Restart with no key rewrites Web.config
        ' unchanged, and start-up must move the large log into one new Archived_* file and begin a
        ' fresh log under 1 KB.
        File.WriteAllText(LogFile, New String("x"c, 8 * 1024 * 1024))

        Restart()

        Assert.Equal(before + 1, Directory.GetFiles(logs, "Archived_*").Length)
        Assert.True(New FileInfo(LogFile).Length < 1024)
        Assert.Contains("Finished loading Configuration Values", File.ReadAllText(LogFile))
    End Sub

End Class
