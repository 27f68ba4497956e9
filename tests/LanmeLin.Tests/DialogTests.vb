Imports System.Windows.Forms
Imports CrystalDecisions.CrystalReports.Engine
Imports LanmeLin

''' <summary>The windows as the start opens them, under Xvfb, on the files of the shared folder.</summary>
Public Class DialogTests
    Inherits SharedFolderTest

    <Fact>
    Public Sub ActivationShowsTheTrialAndRefusesABadCodeAndExitCloses()
        Dim frm As New frmActivate
        frm.Show()
        Assert.Equal("Trial Version for evaluation purposes", frm.txtLicenseName.Text)
        ' The trial expiry shown is 40 days from Today, written as dd-MMM-yyyy.
        Assert.Contains("Trial Version will expire on " & Today.AddDays(40).ToString("dd-MMM-yyyy"), frm.lInfo.Text)
        Assert.Contains("AlraTro Scheduler Total users = 0", frm.lInfo.Text)
        Dim check As New clsActivate
        ' Both codes are expected to fail the check digits: one short with a dash, one long in
        ' dashed groups.
        Assert.True(check.FailCheckDigits("KS-1234"))
        Assert.True(check.FailCheckDigits("KS12345678-123456789-12345"))
        ' No Reseller.xml has been written to the folder yet, so ResellerSite gives its default
        ' site; after the file is written, both site and name come from it.
        Assert.Equal("www.alratro.com", New clsReseller().ResellerSite(Folder & "Reseller.xml"))
        Dim reseller = WriteFile("Reseller.xml", "<ResellerDoc><ResellerSite>reports.example.com</ResellerSite><ResellerName>Reports Ltd</ResellerName></ResellerDoc>")
        Assert.Equal("reports.example.com", New clsReseller().ResellerSite(reseller))
        Assert.Equal("Reports Ltd", New clsReseller().ResellerName(reseller))
        ' Exit must close the shown form, which disposes it.
        frm.btnExit.PerformClick()
        Assert.True(frm.IsDisposed)
    End Sub

    <Fact>
    Public Sub DiagnosisRunReportsEachCheckAndMailsTheResults()
        ' The listener records each message it receives, and the settings written next point mail
        ' at its port.
        Using smtp As New SmtpListener
            WriteSmtpSettings(smtp.Port, "<TestAddress>test@example.com</TestAddress>")
            ' The second holiday line is not a date, so the diagnosis must report "Boxing Day
            ' Error in value for this item" after listing the good date.
            Dim holidays = WriteFile("holidays.txt", "2026/12/25" & vbLf & "Boxing Day")
            ' Here the holiday list is given as a full path; AdjustToday 2 is echoed back as
            ' "Adjust Today is 2".
            WriteFile("businesscalendar.xml", "<CalendarDoc><AdjustToday>2</AdjustToday><HolidayListFile>" & holidays & "</HolidayListFile></CalendarDoc>")
            ' One subfolder under Burst and one file in Remote give the "1 subfolders" and "1
            ' requests" lines the results must hold.
            Directory.CreateDirectory(Folder & "Burst\old")
            WriteFile("Remote\run.xml", "<Remote/>")
            Dim frm As New frmDiagnosis
            frm.Show()
            frm.btnTest.PerformClick()
            ' The results text is read before the form is closed.
            Dim results = frm.txtResults.Text
            frm.Close()
            For Each line In {"Shared folder location is " & Folder, "Saved ", "Test Document successfully deleted", "Adjust Today is 2",
                              "Holiday File Found", "2026/12/25", "Boxing Day Error in value for this item", "1 subfolders found for bursting",
                              "Bursting work folders now empty", "Test Burst File deleted successfully", "1 requests in Remote Folder",
                              "SMTP Port is " & smtp.Port, "Test Address is test@example.com"}
                Assert.Contains(line, results)
            Next
            ' The diagnosis saves a test document and deletes it again; its absence shows the
            ' delete step ran.
            Assert.False(File.Exists(Folder & "test.xml"))
            ' The results are mailed to the test address, and the mail body carries the same check
            ' lines, such as "Holiday File Found".
            Assert.Contains(smtp.Messages, Function(m) m.Contains("<test@example.com>") And m.Contains("Diagnostics from AlraTro") And m.Contains("Holiday File Found"))
        End Using
    End Sub

    <Fact>
    Public Sub SmtpSettingsLoadAndSaveEveryFieldAndRecordAModeChange()
        ' Port 2525 and three extra addresses are added to the written settings; the first
        ' assertion checks that each field of the form shows its stored value.
        WriteSmtpSettings(2525, "<ShadowCopy>shadow@example.com</ShadowCopy><TestAddress>test@example.com</TestAddress><ErrorAddress>err@example.com</ErrorAddress>")
        Dim frm As New frmSMTPSettings
        frm.Show()
        Assert.Equal({"SMTP Server", "127.0.0.1", "engine@example.com", "2525", "shadow@example.com", "test@example.com", "err@example.com", "0"},
                     {frm.cmbProcessing.Text, frm.txtSMTPServer.Text, frm.txtFrom.Text, frm.txtPort.Text, frm.txtShadowCopy.Text,
                      frm.txtTestMessage.Text, frm.txtErrorMessage.Text, frm.txtPause.Text})
        ' Changing the processing mode is what must write the history record checked at the end.
        frm.cmbProcessing.SelectedItem = "Use Test Address"
        frm.chkRequiresAuthentication.Checked = True
        frm.txtUser.Text = "mailer"
        frm.txtPassword.Text = "s3cret"
        frm.chkEncrypt.Checked = True
        frm.txtPort.Text = "2626"
        ' Saving closes the form, so it is disposed.
        frm.btnSave.PerformClick()
        Assert.True(frm.IsDisposed)

        Dim saved = XDocument.Load(Folder & "SMTPSetting.xml").Root
        ' With encryption on, the plain password element is stored empty and the encrypted one
        ' filled, yet LoadFile still gives back the password as typed.
        Assert.Equal("", saved.Element("SMTPPassword").Value)
        Assert.NotEqual("", saved.Element("SMTPEncryptedPassword").Value)
        Dim read As New clsSMTPSettings
        read.LoadFile(Folder & "SMTPSetting.xml")
        Assert.Equal({"Use Test Address", "mailer", "s3cret", "2626"}, {read.Processing, read.SMTPUser, read.SMTPPassword, read.SMTPPort.ToString})
        Assert.True(read.SMTPAuthentication)
        ' Single requires exactly one history record, so saving logs the mode change once.
        Assert.Equal("SMTP Processing now set to Use Test Address", HistoryRecords("History.xml").Single.Element("Comment").Value)
    End Sub

    <Fact>
    Public Sub ParametersShowEachKindWithItsControlsAndStoreTheValues()
        ' Six parameters are declared; Inner carries Report="Detail", and the form's list is
        ' expected to hold only the other five.
        Dim report = WriteFile("params.xml", "<Report><Parameter Name=""Region"" Type=""String""/><Parameter Name=""Period"" Type=""Date"" Range=""Yes""/>" &
            "<Parameter Name=""Lines"" Type=""String"" Multi=""Yes""/><Parameter Name=""Flag"" Type=""Boolean""/><Parameter Name=""Stamp"" Type=""DateTime""/>" &
            "<Parameter Name=""Inner"" Type=""Number"" Report=""Detail""/></Report>")
        ' Schedules 1 and 2 share WorkGroup Team and schedule 3 has none, which sets up the work
        ' group copy near the end.
        WriteSchedule(<ScheduleRecord><ScheduleID>1</ScheduleID><ScheduleName>Sales</ScheduleName><ScheduleFile><%= report %></ScheduleFile><WorkGroup>Team</WorkGroup></ScheduleRecord>,
                      <ScheduleRecord><ScheduleID>3</ScheduleID><ScheduleFile><%= report %></ScheduleFile></ScheduleRecord>,
                      <ScheduleRecord><ScheduleID>2</ScheduleID><ScheduleFile><%= report %></ScheduleFile><WorkGroup>Team</WorkGroup></ScheduleRecord>)
        Dim parms As New clsReportParameters
        parms.LoadNamesFromReportFile(New ReportDocument, report)
        ' Records are saved for schedules 1 and 2 only, so schedule 3 has no Region value later
        ' and reads back as "".
        parms.SaveAllParametersInDoc(Folder & "parameters.xml", "ScheduleParameterDoc", "1")
        parms.SaveAllParametersInDoc(Folder & "parameters.xml", "ScheduleParameterDoc", "2")
        Dim stored As New clsReportParameters
        stored.LoadDoc(Folder & "parameters.xml", "ScheduleParameterDoc")
        stored.SaveParameterNode("1", "Region", "North", "ScheduleParameterDoc")
        ' A range value joins its from and to keywords with "~", and "+2" on the to side is shown
        ' in udDateTo.
        stored.SaveParameterNode("1", "Period", "Month Start ThisYear~Today ThisYear+2", "ScheduleParameterDoc")
        ' Multiple values are joined with "|", so "A|B" is two entries.
        stored.SaveParameterNode("1", "Lines", "A|B", "ScheduleParameterDoc")
        stored.SaveDoc(Folder & "parameters.xml")

        Dim frm As New frmParameters
        ' The schedule file is loaded before Show, and the caption then names item 1.
        frm.LoadScheduleFile(New ReportDocument, "1")
        frm.Show()
        Assert.Equal("Schedule Parameters for Item 1", frm.Text)
        ' The work group button is visible because schedule 1 has a WorkGroup.
        Assert.True(frm.btnWorkGroup.Visible)
        Assert.Equal({"Region", "Period", "Lines", "Flag", "Stamp"}, frm.lbParameters.Items.Cast(Of String))
        ' Region is selected first, and as a plain string it is edited in txtParameter.
        Assert.True(frm.txtParameter.Visible)
        Assert.Equal("North", frm.txtParameter.Text)
        frm.txtParameter.Text = "South"

        ' Moving to another item keeps the edit just made to Region, as the saved "South" shows
        ' below.
        frm.lbParameters.SelectedIndex = 1
        Assert.True(frm.cmbParameterValues.Visible And frm.cmbParameterValuesTo.Visible And frm.udDateTo.Visible)
        Assert.Equal("Month Start ThisYear", frm.cmbParameterValues.Text)
        Assert.Equal("Today ThisYear", frm.cmbParameterValuesTo.Text)
        Assert.Equal(2D, frm.udDateTo.Value)
        ' Lines shows its first entry "A"; btnNewMulti starts a new entry, and typing "C" into it
        ' makes the saved value "A|B|C".
        frm.lbParameters.SelectedIndex = 2
        Assert.True(frm.txtMulti.Visible And frm.udMulti.Visible And frm.btnNewMulti.Visible)
        Assert.Equal("A", frm.txtParameter.Text)
        frm.btnNewMulti.PerformClick()
        frm.txtParameter.Text = "C"
        ' A Boolean parameter offers only True and False.
        frm.lbParameters.SelectedIndex = 3
        Assert.Equal({"True", "False"}, frm.cmbParameterValues.Items.Cast(Of String))
        ' A DateTime parameter is edited with the date time picker.
        frm.lbParameters.SelectedIndex = 4
        Assert.True(frm.dtpParameter.Visible)
        frm.btnSave.PerformClick()
        frm.Close()

        Dim values As New clsReportParameters
        values.LoadDoc(Folder & "parameters.xml", "ScheduleParameterDoc")
        ' Region was edited before the selection moved, and the saved value still holds that edit.
        Assert.Equal("South", values.GetParameterValue("Region", "1"))
        Assert.Equal("A|B|C", values.GetParameterValue("Lines", "1"))
        ' Period was only viewed, so its range string comes back unchanged.
        Assert.Equal("Month Start ThisYear~Today ThisYear+2", values.GetParameterValue("Period", "1"))

        Dim group As New clsReportParameters
        group.LoadNamesFromReportFile(New ReportDocument, report)
        ' Schedule 1's stored values are loaded, then applied to the Team work group.
        group.LoadValuesFromXML(Folder & "parameters.xml", "ScheduleParameterDoc", "1")
        group.ApplyWorkGroupValue("Team")
        values.LoadDoc(Folder & "parameters.xml", "ScheduleParameterDoc")
        ' Schedule 2, also in Team, now has schedule 1's values, while schedule 3, outside the
        ' group, still has none.
        Assert.Equal("South", values.GetParameterValue("Region", "2"))
        Assert.Equal("A|B|C", values.GetParameterValue("Lines", "2"))
        Assert.Equal("", values.GetParameterValue("Region", "3"))
    End Sub

    <Fact>
    Public Sub FirstMultiValueParameterKeepsItsEdit()
        ' The multi-value parameter is listed first, so it is the item shown when the form opens.
        Dim report = WriteFile("stock.xml", "<Report><Parameter Name=""Warehouses"" Type=""String"" Multi=""Yes""/><Parameter Name=""Region"" Type=""String""/></Report>")
        WriteSchedule(<ScheduleRecord><ScheduleID>9</ScheduleID><ScheduleFile><%= report %></ScheduleFile></ScheduleRecord>)
        WriteFile("parameters.xml", "<ScheduleParameterDoc><ParameterRecord ParameterName=""Warehouses"" ScheduleID=""9""><ParameterValue>W1|W2</ParameterValue></ParameterRecord></ScheduleParameterDoc>")
        Dim frm As New frmParameters
        frm.LoadScheduleFile(New ReportDocument, "9")
        frm.Show()
        Assert.Equal("W1", frm.txtParameter.Text)
        ' The edit is saved without moving to another item, and only the first entry is replaced:
        ' "W1|W2" becomes "W1-edited|W2".
        frm.txtParameter.Text = "W1-edited"
        frm.btnSave.PerformClick()
        frm.Close()
        Dim values As New clsReportParameters
        values.LoadDoc(Folder & "parameters.xml", "ScheduleParameterDoc")
        Assert.Equal("W1-edited|W2", values.GetParameterValue("Warehouses", "9"))
    End Sub

    <Fact>
    Public Sub MovingBetweenMultiValueListsKeepsEachList()
        Dim report = WriteFile("stock.xml", "<Report><Parameter Name=""Warehouses"" Type=""String"" Multi=""Yes""/><Parameter Name=""Lines"" Type=""String"" Multi=""Yes""/></Report>")
        WriteSchedule(<ScheduleRecord><ScheduleID>9</ScheduleID><ScheduleFile><%= report %></ScheduleFile></ScheduleRecord>)
        WriteFile("parameters.xml", "<ScheduleParameterDoc><ParameterRecord ParameterName=""Warehouses"" ScheduleID=""9""><ParameterValue>W1|W2|W3</ParameterValue></ParameterRecord>" &
                  "<ParameterRecord ParameterName=""Lines"" ScheduleID=""9""><ParameterValue>A</ParameterValue></ParameterRecord></ScheduleParameterDoc>")
        Dim frm As New frmParameters
        frm.LoadScheduleFile(New ReportDocument, "9")
        frm.Show()
        ' udMulti counts from zero, so 2 shows the third entry, W3.
        frm.udMulti.Value = 2
        Assert.Equal("W3", frm.txtParameter.Text)
        ' After moving to Lines, txtMulti must show that list, "A", not the Warehouses list.
        frm.lbParameters.SelectedIndex = 1
        Assert.Equal("A", frm.txtMulti.Text)
        frm.Close()
    End Sub

    <Fact>
    Public Sub HistoryViewerListsTheLogsAndFiltersByStart()
        ' Four runs started now, yesterday at 09:00, three days ago and thirty days ago give 4 for
        ' All, 1 each for Today and Yesterday, and 3 for Previous 7 Days.
        For Each start In {Now, Today.AddDays(-1).AddHours(9), Today.AddDays(-3), Today.AddDays(-30)}
            SaveHistory(Folder & "History.xml", "App", "Task", "", "file", start, start, "run", "", "")
        Next
        ' A second log file makes the source list show both logs, by name without the extension.
        SaveHistory(Folder & "ScheduleHistory.xml", "App", "Task", "", "file", Now, Now, "run", "", "")
        Dim frm As New frmViewHistory
        frm.Show()
        Assert.Equal({"History", "ScheduleHistory"}, frm.cmbSource.Items.Cast(Of String))
        frm.cmbSource.SelectedItem = "History"
        ' Each call sets the filter and then counts the grid rows, so every count follows its own
        ' filter change.
        Dim rows = Function(filter As String)
                       frm.cmbFilter.SelectedItem = filter
                       Return frm.dgHistory.Rows.Count
                   End Function
        Assert.Equal({4, 1, 1, 3}, {rows("All"), rows("Today"), rows("Yesterday"), rows("Previous 7 Days")})
        frm.btnSettings.PerformClick()
        ' Single requires that the settings button opened exactly one history settings window.
        Dim settings = Application.OpenForms.OfType(Of frmHistorySettings).Single
        Assert.Contains("History.xml", settings.lLogFiles.Text)
        settings.Close()
        frm.Close()
    End Sub

    <Fact>
    Public Sub HistorySettingsLoadSaveAndProcessNow()
        ' One run started on June 1 of last year and one now; only the latter must survive
        ' processing.
        SaveHistory(Folder & "History.xml", "App", "Task", "", "file", DateSerial(Today.Year - 1, 6, 1), Now, "old", "", "")
        SaveHistory(Folder & "History.xml", "App", "Task", "", "file", Now, Now, "new", "", "")
        Call New clsHistoryProcessing With {.Frequency = "Weekly", .Action = "Move", .ArchiveFile = Folder & "Archive.xml", .NextRun = #2027-01-04 06:00:00#}.SaveSettings()
        Dim frm As New frmHistorySettings
        frm.Show()
        Assert.Equal({"Weekly", "Move", Folder & "Archive.xml"}, {frm.cmbFrequency.Text, frm.cmbAction.Text, frm.txtArchive.Text})
        Assert.True(frm.txtArchive.Visible)
        Assert.False(frm.txtMerge.Visible)
        Assert.Equal(#2027-01-04 06:00:00#, frm.dtNext.Value)
        ' The remove date defaults to January 1 of the current year.
        Assert.Equal(DateSerial(Today.Year, 1, 1), frm.dtRemove.Value)
        Assert.Contains("No Previous Processing of History Files", frm.lLogFiles.Text)
        ' With Delete chosen, processing drops last June's record without writing an archive, so
        ' Archive.xml never appears.
        frm.cmbAction.SelectedItem = "Delete"
        frm.btnProcess.PerformClick()
        ' Saving after processing stores the Delete action and a last run dated this year.
        frm.btnSave.PerformClick()

        Assert.Equal({"new"}, HistoryRecords("History.xml").Select(Function(r) r.Element("Comment").Value))
        Assert.False(File.Exists(Folder & "Archive.xml"))
        Dim saved As New clsHistoryProcessing
        saved.LoadSettings(Folder & "HistorySettings.xml")
        Assert.Equal("Delete", saved.Action)
        Assert.Equal(Today.Year, saved.LastRun.Year)
    End Sub

    <Fact>
    Public Sub RemoveEntriesBeforeDeletesUpToTheChosenDate()
        ' Chosen is midnight five days ago, so the two runs start one hour either side of it, and
        ' only the later one must remain.
        Dim chosen = Today.AddDays(-5)
        SaveHistory(Folder & "History.xml", "App", "Task", "", "file", chosen.AddHours(-1), Now, "before", "", "")
        SaveHistory(Folder & "History.xml", "App", "Task", "", "file", chosen.AddHours(1), Now, "after", "", "")
        Call New clsHistoryProcessing With {.Action = "Delete"}.SaveSettings()
        Dim frm As New frmHistorySettings
        frm.Show()
        frm.dtRemove.Value = chosen
        frm.btnRemove.PerformClick()
        frm.Close()
        Assert.Equal({"after"}, HistoryRecords("History.xml").Select(Function(r) r.Element("Comment").Value))
    End Sub

    <Fact>
    Public Sub HistoryExportThatCannotWriteSaysItFailed()
        Dim frm As New frmViewHistory
        frm.Show()
        Dim captions As New List(Of String)
        ' The timer ticks on the UI thread while the export's window is up, records the caption of
        ' every window other than the viewer, and closes it so the invoked method can return.
        Dim closer As New Timer With {.Interval = 200}
        AddHandler closer.Tick, Sub()
                                    ' The list is copied with ToList before any window is closed,
                                    ' as closing a window removes it from OpenForms.
                                    For Each box In Application.OpenForms.Cast(Of Form).Where(Function(f) TypeOf f IsNot frmViewHistory).ToList
                                        captions.Add(box.Text)
                                        box.Close()
                                    Next
                                End Sub
        closer.Start()
        ' ExportFile is private, so it is invoked by reflection with a path whose folder does not
        ' exist.
        GetType(frmViewHistory).GetMethod("ExportFile", Reflection.BindingFlags.NonPublic Or Reflection.BindingFlags.Instance).Invoke(frm, {Folder & "missing\history.csv"})
        closer.Stop()
        frm.Close()
        ' Exactly one window must have appeared, captioned "History Export Failed".
        Assert.Equal({"History Export Failed"}, captions)
    End Sub

    <Fact>
    Public Sub WindowPositionsAreReadBackTheNextTime()
        ' Factories give each pass a new instance, so the second window must read the position the
        ' first one stored.
        Dim windows As New List(Of Func(Of Form)) From {Function() New frmActivate, Function() New frmDiagnosis, Function() New frmSMTPSettings, Function() New frmViewHistory}
        For Each make In windows
            Dim first = make()
            first.Show()
            first.Location = New Drawing.Point(123, 87)
            ' the SMTP window saves its place when it loses the focus, which Xvfb without a window manager never takes
            GetType(Form).GetMethod("OnDeactivate", Reflection.BindingFlags.NonPublic Or Reflection.BindingFlags.Instance).Invoke(first, {EventArgs.Empty})
            first.Close()
            Dim again = make()
            again.Show()
            ' The failure message names the window and where it opened.
            Assert.True(New Drawing.Point(123, 87) = again.Location, again.Name & " at " & again.Location.ToString)
            again.Close()
        Next
    End Sub
End Class
