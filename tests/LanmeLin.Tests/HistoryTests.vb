Imports System.Text

''' <summary>History settings, processing, sending and the history page (clsHistoryProcessing).</summary>
Public Class HistoryTests
    Inherits SharedFolderTest

    Private ReadOnly CutOff As Date = DateSerial(Today.Year, 1, 1)

    ''' <summary>
    ''' Writes one history record per start date into the named shared-folder file, with start and
    ''' end both set to that date and a comment built from it, so each record can be told apart by
    ''' its Start element alone.
    ''' </summary>
    Private Sub WriteHistory(ByVal name As String, ByVal ParamArray starts() As Date)
        For Each start In starts
            SaveHistory(Folder & name, "App", "Task", "", "file", start, start, "at " & InternalDateTimeFormat(start), "", "")
        Next
    End Sub

    ''' <summary>
    ''' Gives the Start value of each HistoryRecord, or an empty sequence when processing has
    ''' deleted the file or never created it, so counts can be asserted either way.
    ''' </summary>
    Private Function Starts(ByVal name As String) As IEnumerable(Of String)
        If Not File.Exists(Folder & name) Then Return {}
        Return HistoryRecords(name).Select(Function(r) r.Element("Start").Value)
    End Function

    <Fact>
    Public Sub EachActionTreatsTheRecordsBeforeTheFirstOfJanuary()
        Dim old = CutOff.AddDays(-3)
        Dim recent = CutOff.AddHours(1)
        ' The empty action checks that no action keeps every record; the xml files are removed at
        ' the top of each pass so one action's archive or merge output cannot carry into the next.
        For Each action In {"Delete", "Move", "Merge", ""}
            For Each name In Directory.GetFiles(Folder, "*.xml")
                File.Delete(name)
            Next
            ' ScheduleHistory gets one record before CutOff and one after it; ViewerHistory-ann
            ' and Other get one old record each, and Other.xml is expected to stay whole.
            WriteHistory("ScheduleHistory.xml", old, recent)
            WriteHistory("ViewerHistory-ann.xml", old)
            WriteHistory("Other.xml", old)
            Dim settings As New clsHistoryProcessing With {.Action = action, .ArchiveFile = Folder & "Archive.xml", .MergeFile = Folder & "CombinedHistory.xml"}
            settings.ProcessHistory(False)

            ' With any action only the recent ScheduleHistory record survives, so kept is 1 and
            ' ViewerHistory is left with 0; with no action they keep 2 and 1.
            Dim kept = If(action = "", 2, 1)
            Assert.Equal(kept, Starts("ScheduleHistory.xml").Count)
            Assert.Equal(kept - 1, Starts("ViewerHistory-ann.xml").Count)
            Assert.Single(Starts("Other.xml"))
            ' Move and Merge put both old records, one from each recognised log, into the archive;
            ' Merge also writes the surviving recent record to the merge file.
            Assert.Equal(If(action = "Move" Or action = "Merge", 2, 0), Starts("Archive.xml").Count)
            Assert.Equal(If(action = "Merge", {InternalDateTimeFormat(recent)}, {}), Starts("CombinedHistory.xml"))
        Next
    End Sub

    <Fact>
    Public Sub MoveWithABlankArchiveLeavesEveryLogWhole()
        WriteHistory("ScheduleHistory.xml", CutOff.AddDays(-3), CutOff.AddHours(1))
        WriteHistory("History.xml", CutOff.AddDays(-2))
        ' logs is a function so the files are read again after the call; equal lists show nothing
        ' was rewritten before the failure.
        Dim logs = Function() {"ScheduleHistory.xml", "History.xml"}.Select(Function(n) File.ReadAllText(Folder & n)).ToList
        Dim before = logs()
        ' No ArchiveFile is set, so Move must fail, and any exception type is accepted.
        Assert.ThrowsAny(Of Exception)(Sub() Call New clsHistoryProcessing With {.Action = "Move"}.ProcessHistory(False))
        Assert.Equal(before, logs())
    End Sub

    <Fact>
    Public Sub ScheduledProcessingWaitsForNextRunThenMovesItOnAndSaves()
        WriteHistory("EngineHistory.xml", CutOff.AddDays(-1))
        ' NextRun is an hour away, so scheduled processing does nothing and no settings file is
        ' written.
        Dim waiting As New clsHistoryProcessing With {.Action = "Delete", .NextRun = Now.AddHours(1)}
        waiting.ProcessHistory(True)
        Assert.Single(Starts("EngineHistory.xml"))
        Assert.False(File.Exists(Folder & "HistorySettings.xml"))

        ' NextRun is fifteen days back with Weekly frequency; stepping one week would still leave
        ' it eight days in the past, so the check below requires it to land within the coming
        ' seven days.
        Dim due As New clsHistoryProcessing With {.Action = "Delete", .Frequency = "Weekly", .NextRun = Now.AddDays(-15)}
        due.ProcessHistory(True)
        Assert.Empty(Starts("EngineHistory.xml"))
        Dim saved As New clsHistoryProcessing
        saved.LoadSettings(Folder & "HistorySettings.xml")
        ' Both sides are formatted before comparing, because the saved value keeps only what
        ' InternalDateTimeFormat writes.
        Assert.Equal(InternalDateTimeFormat(due.NextRun), InternalDateTimeFormat(saved.NextRun))
        Assert.True(saved.NextRun > Now And saved.NextRun <= Now.AddDays(7))
        Assert.True(Math.Abs((saved.LastRun - Now).TotalMinutes) < 1)
    End Sub

    <Fact>
    Public Sub SettingsAreSavedAndReadBack()
        Dim fresh As New clsHistoryProcessing
        ' An instance that has never run has LastRun later than the current year.
        Assert.True(fresh.LastRun.Year > Today.Year)
        Dim settings As New clsHistoryProcessing With {.Frequency = "Daily", .Action = "Move", .EmailTo = "ops@example.com",
            .ArchiveFile = "/srv/a.xml", .MergeFile = "/srv/m.xml", .LockPassword = "secret", .NextRun = #2027-02-03 04:05:06#}
        settings.SaveSettings()
        Dim read As New clsHistoryProcessing
        read.LoadSettings(Folder & "HistorySettings.xml")
        Assert.Equal({"Daily", "Move", "ops@example.com", "/srv/a.xml", "/srv/m.xml", "secret"},
                     {read.Frequency, read.Action, read.EmailTo, read.ArchiveFile, read.MergeFile, read.LockPassword})
        Assert.Equal(#2027-02-03 04:05:06#, read.NextRun)
        ' LastRun is never set here, so this checks that its default is saved and read back
        ' unchanged.
        Assert.Equal(settings.LastRun, read.LastRun)
    End Sub

    <Fact>
    Public Sub HistoryPageListsNewestFirstAndOnlyTodayWhenAsked()
        ' Records are written out of order (two days ago, later today, yesterday), so newest-first
        ' must come from sorting in BuildHistoryHTML.
        WriteHistory("ScheduleHistory.xml", Today.AddDays(-2), Today.AddHours(1), Today.AddDays(-1))
        Dim hp As New clsHistoryProcessing
        Dim all = hp.BuildHistoryHTML(Folder & "ScheduleHistory.xml", True)
        ' Position of a date's dd-MMM-yyyy HH:mm text in the page, or -1 when it is absent.
        Dim shown = Function(d As Date) all.IndexOf(d.ToString("dd-MMM-yyyy HH:mm"))
        Assert.True(shown(Today.AddHours(1)) < shown(Today.AddDays(-1)) And shown(Today.AddDays(-1)) < shown(Today.AddDays(-2)))
        Assert.Contains("class=""boldcell"">Comment<", all)
        ' False asks for today's records only, so yesterday's date must not appear in the page at
        ' all.
        Dim todays = hp.BuildHistoryHTML(Folder & "ScheduleHistory.xml", False)
        Assert.Contains(Today.AddHours(1).ToString("dd-MMM-yyyy HH:mm"), todays)
        Assert.DoesNotContain(Today.AddDays(-1).ToString("dd-MMM-yyyy"), todays)
        ' A missing file yields a message in the page rather than an exception.
        Assert.Contains("No history file", hp.BuildHistoryHTML(Folder & "Missing.xml", True))
    End Sub

    <Fact>
    Public Sub SendHistoryMailsTheLogAsATableAndKeepsIt()
        Using smtp As New SmtpListener
            WriteSmtpSettings(smtp.Port)
            WriteHistory("History.xml", Today.AddHours(1))
            Dim hp As New clsHistoryProcessing
            ' HistoryMessage keeps the HTML table after sending, and the mail subject is "History
            ' Log " followed by the file name without its extension.
            hp.SendHistory(Folder & "History.xml", "ops@example.com")
            Assert.Contains("<table", hp.HistoryMessage.ToString)
            Dim message = smtp.Messages.Single
            Assert.Contains("RCPT TO:<ops@example.com>", message)
            Assert.Contains("Subject: History Log History", message)
            Assert.Contains("text/html", message)
        End Using
    End Sub

    <Fact>
    Public Sub StartProcessesTheHistoryBehindTheSplashWhenDue()
        ' One record before CutOff and one later today; after the Delete run only today's record
        ' is left.
        WriteHistory("History.xml", CutOff.AddDays(-1), Today.AddHours(1))
        Call New clsHistoryProcessing With {.Action = "Delete", .Frequency = "Daily", .NextRun = Now.AddDays(-1)}.SaveSettings()
        ' Settings were saved with NextRun a day past, so CheckHistory processes the log and
        ' returns the advanced NextRun; the second call returns the same value because processing
        ' is no longer due.
        Dim nextRun = CheckHistory(True)
        Assert.Single(Starts("History.xml"))
        Assert.True(nextRun > Now)
        Assert.Equal(nextRun, CheckHistory(True))
    End Sub
End Class
