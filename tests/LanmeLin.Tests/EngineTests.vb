Imports CrystalDecisions.CrystalReports.Engine

''' <summary>The scheduler engine as the service runs it: start, ticks and stop.</summary>
Public Class EngineTests
    Inherits SharedFolderTest

    Private ReadOnly Smtp As New SmtpListener

    Public Sub New()
        WriteSmtpSettings(Smtp.Port)
    End Sub

    Public Overrides Sub Dispose()
        Smtp.Dispose()
        MyBase.Dispose()
    End Sub

    Private Function NewEngine() As clsScheduleEngine
        Return New clsScheduleEngine With {.HistoryFile = Folder & "EngineHistory.xml"}
    End Function

    Private Function ReportItem(ByVal id As String, ByVal frequency As String, ByVal nextRun As String, ByVal output As String) As XElement
        Return <ScheduleRecord>
                   <ScheduleID><%= id %></ScheduleID>
                   <ScheduleName>Report <%= id %></ScheduleName>
                   <Application>Crystal Report</Application>
                   <ScheduleFile><%= WriteReport("sales.xml") %></ScheduleFile>
                   <Destination>Disk</Destination>
                   <OutputFile><%= output %></OutputFile>
                   <OutputFormat>Text File</OutputFormat>
                   <ScheduleFrequency><%= frequency %></ScheduleFrequency>
                   <FrequencyMultiplier>1</FrequencyMultiplier>
                   <NextRun><%= nextRun %></NextRun>
               </ScheduleRecord>
    End Function

    <Fact>
    Public Sub StartRunsStartItemsFindsTheNextRunAndStopRunsStopItems()
        Dim tomorrow = Today.AddDays(1).AddHours(8)
        WriteSchedule(ReportItem("1", "Scheduler Start", "", Folder & "Output\start.txt"),
                      ReportItem("2", "Day(s)", InternalDateTimeFormat(tomorrow), Folder & "Output\daily.txt"),
                      ReportItem("3", "Scheduler Stop", "", Folder & "Output\stop.txt"))
        Dim engine = NewEngine()
        engine.StartTimer()

        Assert.Contains("Parameter Region:", File.ReadAllText(Folder & "Output/start.txt"))
        Assert.Equal("2", engine.NextRunID)
        Assert.Contains("Next Item to Schedule: 2 at " & tomorrow.ToString("dd-MMM-yyyy HH:mm"), File.ReadAllText(Folder & "Web/Schedule.html"))
        Assert.True(File.Exists(Folder & "Web/Engine.html"))
        Assert.True(File.Exists(Folder & "Web/History.html"))
        Assert.False(File.Exists(Folder & "Busy.xml"))
        Assert.False(File.Exists(Folder & "Output/stop.txt"))

        engine.StopTimer()
        Assert.True(File.Exists(Folder & "Output/stop.txt"))
        Assert.Equal({"Started", "Stopped"}, HistoryRecords("EngineHistory.xml").Select(Function(r) r.Element("Comment").Value))
    End Sub
End Class
