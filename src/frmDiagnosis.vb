Imports LanmeLin.AlraTro
Imports System.IO
Imports System.Text

Public Class frmDiagnosis

    ''' <summary>
    ''' Stays Nothing until RunTests creates it, so AppendResult may only be called from inside a
    ''' test run; each run replaces the whole report.
    ''' </summary>
    Private sResult As StringBuilder            ' Actual result received


    ''' <summary>
    ''' Closing the form raises FormClosing, which is what saves the window settings.
    ''' </summary>
    Private Sub btnClose_Click(ByVal sender As System.Object, ByVal e As System.EventArgs) Handles btnClose.Click
        Me.Close()

    End Sub

    ''' <summary>
    ''' Writes the window state and bounds under one per-user registry key, which LoadFormSettings
    ''' reads back by the same value names.
    ''' </summary>
    Private Sub SaveFormSettings()
        ' Save User Settings
        SetUserReg("Software\AlraTro\Explorer\Forms\Diagnosis", "State", Me.WindowState.ToString)
        ' Position and size are saved even when the form is maximized, but LoadFormSettings reads
        ' them only when it is not. A minimized form keeps the last ones saved.
        If Me.WindowState = FormWindowState.Minimized Then Exit Sub
        SetUserReg("Software\AlraTro\Explorer\Forms\Diagnosis", "Top", Me.Top.ToString)
        SetUserReg("Software\AlraTro\Explorer\Forms\Diagnosis", "Left", Me.Left.ToString)
        SetUserReg("Software\AlraTro\Explorer\Forms\Diagnosis", "Height", Me.Height.ToString)
        SetUserReg("Software\AlraTro\Explorer\Forms\Diagnosis", "Width", Me.Width.ToString)

    End Sub

    ''' <summary>
    ''' Any stored value that is not "Maximized", such as a saved "Minimized" or "Normal", takes the
    ''' else branch and restores the saved bounds with the normal window state.
    ''' </summary>
    Public Sub LoadFormSettings()
        Dim tmpString As String
        Dim wkLng As Integer

        tmpString = GetUserReg("Software\AlraTro\Explorer\Forms\Diagnosis", "State")
        ' The text compared here is what FormWindowState.Maximized.ToString writes in
        ' SaveFormSettings.
        If tmpString = "Maximized" Then
            Me.WindowState = FormWindowState.Maximized
        Else
            tmpString = GetUserReg("Software\AlraTro\Explorer\Forms\Diagnosis", "Top")
            ' An empty result leaves that bound as the designer set it, so a first run with
            ' nothing stored still opens normally; non-numeric text would make CInt throw.
            If tmpString <> "" Then
                wkLng = CInt(tmpString)
                Me.Top = wkLng
            End If
            tmpString = GetUserReg("Software\AlraTro\Explorer\Forms\Diagnosis", "Left")
            If tmpString <> "" Then
                wkLng = CInt(tmpString)
                Me.Left = wkLng
            End If
            tmpString = GetUserReg("Software\AlraTro\Explorer\Forms\Diagnosis", "Height")
            If tmpString <> "" Then
                wkLng = CInt(tmpString)
                Me.Height = wkLng
            End If
            tmpString = GetUserReg("Software\AlraTro\Explorer\Forms\Diagnosis", "Width")
            If tmpString <> "" Then
                wkLng = CInt(tmpString)
                Me.Width = wkLng
            End If

        End If


    End Sub

    ''' <summary>
    ''' Runs for every close path, including btnClose, so settings are saved exactly once per close.
    ''' </summary>
    Private Sub frmDiagnosis_FormClosing(ByVal sender As Object, ByVal e As System.Windows.Forms.FormClosingEventArgs) Handles Me.FormClosing
        SaveFormSettings()
    End Sub

    ''' <summary>
    ''' Settings are applied before the form is shown; the prompt is plain text and not part of
    ''' sResult.
    ''' </summary>
    Private Sub frmDiagnosis_Load(ByVal sender As System.Object, ByVal e As System.EventArgs) Handles MyBase.Load
        LoadFormSettings()
        txtResults.Text = "Click the Run Tests button to check the settings on this machine"
    End Sub

    Private Sub btnTest_Click(ByVal sender As System.Object, ByVal e As System.EventArgs) Handles btnTest.Click
        RunTests()
    End Sub

    ''' <summary>
    ''' Rebuilds the report from scratch in a fixed order: shared folder facts and tests, calendar,
    ''' burst folder, remote folder, then SMTP, which mails whatever the report holds at that point.
    ''' </summary>
    Private Sub RunTests()

        ' This routines runs various tests and shows results


        sResult = New StringBuilder("  Testing Settings " & Now.ToString("dd-MMM-yyyy HH:mm") & "   " & vbCrLf)

        ' Verify Shard settings
        AppendResult("Shared folder set using " & SharedFolderSource())
        ' The calendar, SMTP and burst paths are all built by appending a name directly to this
        ' value, so it is expected to end with a separator.
        AppendResult("Shared folder location is " & SharedFolder())

        AppendResult(SharedXMLCount.ToString & " XML files in Shared folder")
        ' Runs before the other tests because it proves that files can be written, read and
        ' deleted in the shared folder they all depend on.
        TestSharedFolder()
        TestCalendar()
        TestBurstFolder()


        ' Verify Remote Settings
        AppendResult("")
        AppendResult("Remote Control Folder is " & RemoteFolder)
        AppendResult(ServerMsgCount.ToString & " requests in Remote Folder")

        ' Verify Bursting
        ProcessSMTPTest()

    End Sub
    ''' <summary>
    ''' Each line is indented two spaces and the whole report is reassigned to the text box, so the
    ''' box shows progress after every step; the cost grows with the report length.
    ''' </summary>
    Private Sub AppendResult(ByVal NewString As String)

        ' Add Line to result string and show outout

        sResult.AppendLine("  " & NewString)
        txtResults.Text = sResult.ToString

    End Sub

    ''' <summary>
    ''' Reports the business calendar settings and then echoes the holiday file line by line,
    ''' flagging lines that fail IsInternalDateFormat.
    ''' </summary>
    Private Sub TestCalendar()
        Dim sFile As String
        Dim sArray() As String
        Dim sText As String

        ' sFile first holds the calendar path and is later reused for the holiday file path.
        sFile = SharedFolder() & "businesscalendar.xml"
        Dim oCalendar As New clsBusinessCalendar
        AppendResult("")
        Try
            AppendResult("Testing Business Calendar")
            ' When the file is missing, only the NOT found line is written and no calendar fields
            ' are shown.
            If File.Exists(sFile) Then
                ' Success
                oCalendar.LoadDoc(sFile, "CalendarDoc")
                oCalendar.ParseFields()
                AppendResult(sFile & " found")
                AppendResult("Adjust Today is " & oCalendar.AdjustToday.ToString)
                AppendResult("Month Adjustment is " & oCalendar.MonthStart.ToString)
                AppendResult("Month Adjustment Option is " & oCalendar.MonthStartOption)
                AppendResult("Accounting Period is " & oCalendar.AccountingPeriod)
                AppendResult("Business Week is " & oCalendar.BusinessWeek)
                ' Minutes are padded to two digits, so hour 9 and minute 5 appear as 9:05.
                AppendResult("Business Day Starts at " & oCalendar.BusinessHourStart.ToString & ":" & oCalendar.BusinessMinStart.ToString("00"))
                AppendResult("Business Day Ends at " & oCalendar.BusinessHourEnd.ToString & ":" & oCalendar.BusinessMinEnd.ToString("00"))
                AppendResult("Week Starts on day " & oCalendar.WeekStart.ToString)
                sFile = oCalendar.HolidayListFile
                If sFile = "" Then
                    AppendResult("No Holiday File Specified")
                Else
                    AppendResult("Holiday File is " & sFile)
                    If File.Exists(sFile) Then
                        AppendResult("Holiday File Found")
                        ' Any exception from loading holidays falls to the outer Catch and stops
                        ' the listing before any holiday is shown.
                        oCalendar.LoadHolidays()
                        ' The listing re-reads the raw file lines rather than using what
                        ' LoadHolidays loaded, so each line is shown as written in the file.
                        sArray = File.ReadAllLines(sFile)
                        AppendResult("Holidays are:")
                        For Each sText In sArray
                            ' Blank lines are skipped without a message; every other line is
                            ' printed, marked with the error suffix when the format check fails.
                            If sText <> "" Then
                                If IsInternalDateFormat(sText) Then
                                    AppendResult(sText)
                                Else
                                    AppendResult(sText & " Error in value for this item")
                                End If
                            End If
                        Next
                    Else
                        AppendResult("Holiday File NOT Found")
                    End If
                End If
            Else
                ' File not found
                AppendResult(sFile & " NOT found")
            End If

        Catch ex As Exception
            AppendResult("Business Calendar Processing Error: " & ex.Message)
        End Try
    End Sub

    ''' <summary>
    ''' Round-trips a small XML document through the shared folder: create and save, check
    ''' existence, reload and read back, add a node and resave, then delete.
    ''' </summary>
    Private Sub TestSharedFolder()
        Dim sFile As String
        Dim sTempData As String
        Dim sSaveData As String
        Dim TestSettings As clsSettingDoc

        ' This checks Shared Folder to check:
        ' We can save a XML file into the Shared Folder
        ' We can open an saved XML file
        ' We can read (via load)
        ' We have permissions to saved/load/delete files

        sFile = SharedFolder() & "test.xml"  ' File to test
        ' The saved text uses a pattern of day, abbreviated month, four-digit year and 24-hour
        ' time, and it is read back later from the TestDate tag.
        sSaveData = Now.ToString("dd-MMM-yyyy HH:mm")
        TestSettings = New clsSettingDoc
        Try
            TestSettings.ClearXML("TestDoc")
            TestSettings.AddElement("TestDoc", "TestDate", sSaveData)
            AppendResult("Saved " & sSaveData & " into TestDate tag")
            TestSettings.SaveFile(sFile)
            AppendResult(sFile & " saved in shared folder")
            TestSettings = Nothing

        Catch ex As Exception
            AppendResult("Error saving test file into shared folder: " & ex.Message)
            ' A failed first save stops the test here, so no reload or delete is attempted.
            Exit Sub
        End Try

        Try
            If File.Exists(sFile) Then
                AppendResult(sFile & " found")
            Else
                ' Not finding the file just saved is reported but does not stop the reload attempt
                ' below.
                AppendResult(sFile & " NOT found. Potential permission error in shared folder")
            End If
        Catch ex As Exception
            AppendResult("Error looking for " & sFile & " - potential permision error on shared folder")
            Exit Sub
        End Try

        ' Now try and reload the file
        TestSettings = New clsSettingDoc
        Try
            TestSettings.LoadDoc(sFile, "TestDoc")
            sTempData = TestSettings.GetSettingNode("TestDate", "")
            AppendResult("Retrieved Date Tag and it says " & sTempData)
            TestSettings.SaveSettingNode("Action", "Confirmed")
            TestSettings.SaveFile(sFile)
            AppendResult("New tag and value saved")

        Catch ex As Exception
            ' Unlike the save step, a load or resave failure does not exit, so the delete below
            ' still runs.
            AppendResult("Error Loading " & sFile)
        End Try


        TestSettings = Nothing
        ' Delete Test File
        Try
            ' The Exists check after Delete is what turns a silent failure into the not deleted
            ' message.
            File.Delete(sFile)
            If File.Exists(sFile) Then
                AppendResult("Test Document not deleted correctly")
            Else
                AppendResult("Test Document successfully deleted")
            End If

        Catch ex As Exception
            AppendResult("Error during delete of Test Document-" & ex.Message)
        End Try

    End Sub

    ''' <summary>
    ''' Checks that the Burst subfolder can be emptied and that a text file there survives a write,
    ''' read and delete round trip.
    ''' </summary>
    Private Sub TestBurstFolder()
        Dim sBurstFolder As String
        Dim sSaveData As String
        Dim sLoadData As String
        Dim sFolders() As String
        Dim sFile As String

        sBurstFolder = SharedFolder() & "Burst"

        ' Bursting Folder
        If Directory.Exists(sBurstFolder) Then
            AppendResult("") ' blank line
            AppendResult("Checking Bursting Folder=" & sBurstFolder)
            Try
                sFolders = Directory.GetDirectories(sBurstFolder)
                ' Only subdirectories are counted, not loose files in the Burst folder.
                AppendResult(sFolders.Count.ToString & " subfolders found for bursting")

                ' Delete any subfolders
                EmptyBurstFolder()

                ' Check
                sFolders = Directory.GetDirectories(sBurstFolder)
                ' The file test runs only when EmptyBurstFolder leaves zero subfolders; otherwise
                ' the remaining count is reported as a possible permission issue.
                If sFolders.Count = 0 Then
                    ' Folders successfully deleted
                    sSaveData = "Testing Burst File"
                    AppendResult("Bursting work folders now empty")
                    ' Work on some text files
                    sFile = BurstFileName("TestBurst.txt", 1, "text file")
                    File.WriteAllText(sFile, sSaveData)
                    If File.Exists(sFile) Then
                        AppendResult("Test Data written to Burst File=" & sFile)
                        sLoadData = File.ReadAllText(sFile)
                        ' The comparison is exact and case-sensitive, so any change in the
                        ' read-back text counts as damage.
                        If sLoadData <> sSaveData Then
                            AppendResult("ERROR - Test file contents damaged")
                        Else
                            AppendResult("Test Burst File contents confirmed")
                        End If
                        File.Delete(sFile)
                        If File.Exists(sFile) Then
                            AppendResult("ERROR deleting " & sFile)
                        Else
                            AppendResult("Test Burst File deleted successfully")
                        End If
                    Else
                        AppendResult(sFile & " NOT found - potential permission error")
                    End If
                Else
                    AppendResult("Bursting work folders supposed to now be empty but still has " & sFolders.Count.ToString & " subfolders")
                    AppendResult("Potential permission issue on Bursting working folders")
                End If
            Catch ex As Exception
                AppendResult("ERROR during Burst Folder testing=" & ex.Message)
            End Try
        Else
            ' Bursting Folder not found
            AppendResult("Bursting Folder " & sBurstFolder & " NOT found")
        End If

    End Sub

    ''' <summary>
    ''' Shows the stored SMTP settings, then mails the report built so far and the web folder
    ''' contents to the configured test address.
    ''' </summary>
    Private Sub ProcessSMTPTest()

        Dim oSettings As clsSMTPSettings
        Dim sSource As String

        oSettings = New clsSMTPSettings
        AppendResult("")    ' Blank line

        ' Seek for stored Options
        sSource = SharedFolder() & "SMTPSetting.xml"
        ' Without SMTPSetting.xml in the shared folder, nothing is sent and only the not found
        ' line is added.
        If File.Exists(sSource) Then
            oSettings.LoadFile(sSource)
            ' Display current General Options
            AppendResult("SMTP Processing set to " & oSettings.Processing)
            AppendResult("SMTP Server is " & oSettings.SMTPServer)
            AppendResult("SMTP Port is " & oSettings.SMTPPort.ToString)
            AppendResult("Default Sender is " & oSettings.SMTPFrom)
            If oSettings.SMTPAuthentication Then
                AppendResult("SMTP Authentication is ON for User " & oSettings.SMTPUser)
            Else
                AppendResult("SMTP Authentication is OFF")
            End If
            AppendResult("Shadow Copy to " & oSettings.ShadowCopy)
            AppendResult("Test Address is " & oSettings.TestAddress)
            AppendResult("SMTP Errors to " & oSettings.ErrorAddress)
            AppendResult("Pause between messages " & oSettings.MessagePause.ToString)
            If oSettings.SSL Then
                AppendResult("Use SSL")
            Else
                AppendResult("SSL Not used")
            End If

            ' We attempt to send diagnostic to the test address
            AppendResult("Sending Diagnostics to test address")
            ' The mailed body is the report up to and including the Sending Diagnostics line;
            ' nothing appended after this call is included.
            SendMessage("", oSettings.TestAddress, "", "", "Diagnostics from AlraTro", sResult.ToString, "", False)
            ' The wildcard pattern is built by appending directly to WebFolder, so that value is
            ' expected to end with a separator.
            AttachDirectory(WebFolder() & "*.*", oSettings.TestAddress)
        Else
            AppendResult("SMTP Settings not found")
        End If
    End Sub

End Class
