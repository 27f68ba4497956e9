Imports CrystalDecisions.CrystalReports.Engine

''' <summary>The licence check of the start, and a batch file run.</summary>
Public Class StartTests
    Inherits SharedFolderTest

    <Fact>
    Public Sub StartWithABatchFileExportsTheReportWithItsParametersAndFormulasAndLogs()
        Dim report = WriteReport("sales.xml")
        ' Each batch line is key=value. "{?Name}" sets a parameter, "{@Name}" sets a formula, and
        ' "{:srv1}" gives the replacement server seen in the table line of the export.
        Dim batch = WriteFile("north.bat", String.Join(vbLf, {"report=" & report, "{?Region}=North",
            "{@Title}=""Northern Sales""", "{:srv1}=SRV2", "disk=" & Folder & "north.txt", "format=Text File"}))
        ' The batch file path is the only argument passed to Main.
        LanmeLin.Program.Main({batch})

        Dim export = File.ReadAllText(Folder & "north.txt")
        Assert.Contains("Format: Text", export)
        Assert.Contains("Parameter Region: North", export)
        Assert.Contains("Formula Title: ""Northern Sales""", export)
        ' Row2 appears in the export, which matches the two records reported in the log.
        Assert.Contains("Record: Row2", export)
        Assert.Contains("Table Orders: Server=SRV2 Database=Sales", export)
        ' The log takes the export file's name with a .log extension: north.txt becomes north.log.
        Dim log = File.ReadAllText(Folder & "north.log")
        Assert.Contains("Command Save to Disk=" & Folder & "north.txt (2 records)", log)
        Assert.Contains("1 formulas modified", log)
        ' History is kept in a file named after the current user.
        Assert.Contains("ViewerHistory-" & Environment.UserName & ".xml", StoredNames())
        ' The run adds exactly one history record, and its comment names the batch file.
        Assert.Equal("Processed Report via command line=" & batch, HistoryRecords("ViewerHistory-" & Environment.UserName & ".xml").Single.Element("Comment").Value)
    End Sub

    <Fact>
    Public Sub TrialOnAFreshFolderRunsFortyDaysAndExpiresAfterThem()
        Dim fresh As New clsActivate
        fresh.Load()
        ' With no activation file in the folder, the trial ends 40 days from today.
        Assert.Equal(Today.AddDays(40), fresh.ExpiredDate())
        Assert.Contains("Trial Version will expire on " & Today.AddDays(40).ToString("dd-MMM-yyyy"), fresh.StatusMessage())

        ' A licence dated 50 days ago with a 40-day trial would have expired 10 days ago.
        Dim old = InternalDateFormat(Today.AddDays(-50))
        WriteFile("activate.xml", "<ActivationDoc><LicenseName>Trial</LicenseName><LicenseDate>" & old &
                  "</LicenseDate><ActivationCode></ActivationCode><ActivationDate>" & old & "</ActivationDate></ActivationDoc>")
        Dim expired As New clsActivate
        expired.Load()
        ' Any expiry date before today counts as expired.
        Assert.True(expired.ExpiredDate() < Today)
        Assert.Contains("Trial Version has expired", expired.StatusMessage())
    End Sub
End Class
