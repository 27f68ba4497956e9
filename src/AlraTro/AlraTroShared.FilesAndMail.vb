' Shared helpers that carry out file commands on wildcard matches, send mail through settings read
' from the shared folder, prepare HTML for mailing, and read and write the event log, registry and
' XML text. The copy, move, rename and delete commands each expand their source through
' FileWildCardNames with a ";" separator, walk the resulting list, and report the outcome as a
' status string instead of throwing. SendDirectory, AttachDirectory and any other mail goes
' through SendMessage, which reloads SMTPSetting.xml on every call, so edits to that file take
' effect on the next message.
Option Strict Off
Option Explicit On

Imports System.IO
Imports Microsoft.Win32
Imports System.Text.RegularExpressions
Imports System.Text
Imports System.Net.Mail

Namespace AlraTro
Partial Public Class AlraTroShared

    ''' <summary>
    ''' Copies every file matched by DiskFileFrom into the DiskFileTo folder under its own file name
    ''' and returns a status line beginning "ERROR:" on failure or "Completed" on success.
    ''' </summary>
    Public Shared Function ProcessCopyCommand(DiskFileFrom As String, DiskFileTo As String, DiskRule As String) As String
        Dim ReturnString As String
        Dim sFile, sNewFile As String
        sFile = ""
        sNewFile = ""

        If DiskFileTo = "" Then
            Return "ERROR: No destination folder specified"
        End If

        ' The folder and file name are joined by plain concatenation, so a missing trailing
        ' backslash is added, e.g. "C:\Out" becomes "C:\Out\" and "C:\In\a.txt" is copied to
        ' "C:\Out\a.txt".
        If Not DiskFileTo.EndsWith("\") Then
            DiskFileTo = DiskFileTo + "\"
        End If

        Dim sAll As String
        sAll = FileWildCardNames(DiskFileFrom, ";")
        If sAll = "" Then
            ReturnString = "ERROR: No File to Copy.  Name= " & DiskFileFrom
        Else
            Try
                Dim sFiles = Split(sAll, ";")
                Dim iCount As Integer
                iCount = 0
                While iCount < sFiles.Length
                    sFile = sFiles(iCount)
                    sNewFile = DiskFileTo + Path.GetFileName(sFile)
                    If File.Exists(sNewFile) Then
                        ' Only the exact rule text "Replace Duplicates" overwrites; any other rule
                        ' stops at the first existing target, and files copied before that point
                        ' stay copied.
                        If DiskRule = "Replace Duplicates" Then
                            File.Delete(sNewFile)
                            File.Copy(sFile, sNewFile)
                        Else
                            ReturnString = "ERROR: Cannot copy to " & sNewFile & " as file already exists"
                            Return ReturnString
                        End If
                    Else
                        File.Copy(sFile, sNewFile)
                    End If
                    iCount = iCount + 1
                End While
                ReturnString = "Completed copy of " & DiskFileFrom & " to " & DiskFileTo
            Catch ex As Exception
                ' sFile and sNewFile hold the pair being worked on when the exception happened, so
                ' the message names the file that failed rather than the whole pattern.
                ReturnString = "ERROR: Cannot Copy File= " & sFile & " to " & sNewFile & " (Error=" & ex.Message & ")"
            End Try
        End If
        Return ReturnString
    End Function

    ''' <summary>
    ''' Moves every file matched by DiskFileFrom into the DiskFileTo folder, following the same
    ''' matching, duplicate and status rules as ProcessCopyCommand.
    ''' </summary>
    Public Shared Function ProcessMoveCommand(DiskFileFrom As String, DiskFileTo As String, DiskRule As String) As String
        Dim ReturnString As String
        Dim sMatch As String
        Dim sFile As String
        Dim sNewFile As String

        If DiskFileTo = "" Then
            Return "ERROR: No destination folder specified"
        End If

        If Not DiskFileTo.EndsWith("\") Then
            DiskFileTo = DiskFileTo + "\"
        End If

        sMatch = FileWildCardNames(DiskFileFrom, ";")
        If sMatch = "" Then
            ReturnString = "ERROR: No File to Move.  Name= " & DiskFileFrom
        Else
            Try
                Dim sFiles = Split(sMatch, ";")
                Dim iCount As Integer
                iCount = 0
                While iCount < sFiles.Length
                    sFile = sFiles(iCount)
                    sNewFile = DiskFileTo + Path.GetFileName(sFile)
                    If File.Exists(sNewFile) Then
                        If DiskRule = "Replace Duplicates" Then
                            File.Delete(sNewFile)
                            File.Move(sFile, sNewFile)
                        Else
                            ' A clash with an existing file is reported with "Warning:" rather
                            ' than "ERROR:", so callers that test for the "ERROR:" prefix will not
                            ' treat it as a failure.
                            ReturnString = "Warning: Cannot move to " & sNewFile & " as file already exists"
                            Return ReturnString
                        End If
                    Else
                        File.Move(sFile, sNewFile)
                    End If
                    iCount = iCount + 1
                End While

                ReturnString = "Completed move of " & DiskFileFrom & " to " & DiskFileTo
            Catch ex As Exception
                ReturnString = "ERROR: Cannot move File= " & DiskFileFrom & " (Error=" & ex.Message & ")"
            End Try
        End If
        Return ReturnString
    End Function

    ''' <summary>
    ''' Renames each matched file by replacing the DiskFileFrom text inside its full path with
    ''' DiskFileTo.
    ''' </summary>
    Public Shared Function ProcessRenameCommand(DiskFileFrom As String, DiskFileTo As String, DiskRule As String) As String
        Dim ReturnString As String
        Dim sFile As String
        Dim sNewFile As String
        sFile = ""
        sNewFile = ""

        If DiskFileFrom = "" Or DiskFileTo = "" Then
            Return "ERROR: Missing rename value"
        End If

        Dim sMatch As String
        sMatch = FileWildCardNames(DiskFileFrom, ";")
        If sMatch = "" Then
            ReturnString = "No File to rename.  Name= " & DiskFileFrom
        Else
            Try
                Dim sFiles = Split(sMatch, ";")
                Dim iCount As Integer
                iCount = 0
                While iCount < sFiles.Length
                    sFile = sFiles(iCount)
                    ' The new name comes from a literal text replacement, e.g. DiskFileFrom
                    ' "C:\In\a.txt" and DiskFileTo "C:\In\b.txt" turn the matched path
                    ' "C:\In\a.txt" into "C:\In\b.txt"; a matched path that does not contain
                    ' DiskFileFrom keeps its name.
                    sNewFile = sFile.Replace(DiskFileFrom, DiskFileTo)
                    If File.Exists(sNewFile) Then
                        If DiskRule = "Replace Duplicates" Then
                            File.Delete(sNewFile)
                            File.Move(sFile, sNewFile)
                        Else
                            ReturnString = "ERROR: Cannot rename to " & sNewFile & " as file already exists"
                            Return ReturnString
                        End If
                    Else
                        File.Move(sFile, sNewFile)
                    End If
                    iCount = iCount + 1
                End While
                ReturnString = "Completed rename of " & DiskFileFrom
            Catch ex As Exception
                ReturnString = "ERROR: Cannot rename File= " & sFile & " to " & sNewFile & " (Error=" & ex.Message & ")"
            End Try
        End If
        Return ReturnString
    End Function

    ''' <summary>
    ''' Deletes every file matched by DiskFileFrom; the first failure ends the loop, so files later
    ''' in the list are left in place.
    ''' </summary>
    Public Shared Function ProcessDeleteCommand(DiskFileFrom As String) As String
        Dim ReturnString, sFile As String
        Dim sMatch = FileWildCardNames(DiskFileFrom, ";")
        If sMatch = "" Then
            Return "ERROR: No File to Delete.  Name= " & DiskFileFrom
        End If

        Try
            Dim sFiles = Split(sMatch, ";")
            Dim iCount As Integer
            iCount = 0
            While iCount < sFiles.Length
                sFile = sFiles(iCount)
                File.Delete(sFile)
                iCount = iCount + 1
            End While
            ReturnString = "Completed Delete of " & DiskFileFrom
        Catch ex As Exception
            ReturnString = "ERROR: Cannot Delete File= " & DiskFileFrom & " (Error=" & ex.Message & ")"
        End Try
        Return ReturnString
    End Function

    Public Shared Function SendDirectory(DiskFileFrom As String, EMailReportTo As String) As String
        ' Listing names are joined with line breaks here so that each file appears on its own line
        ' in the plain text body.
        Dim sResult = FileWildCardNames(DiskFileFrom, vbCrLf)
        SendMessage("", EMailReportTo, "", "", "File Listing of " & DiskFileFrom, sResult, "", False)
        Return "Directory listing sent to " & EMailReportTo
    End Function

    Public Shared Function AttachDirectory(DiskFileFrom As String, EMailReportTo As String) As String
        ' Joining with ";" gives the attachment list format SendMessage expects, so every matched
        ' file is attached rather than listed.
        Dim sResult = FileWildCardNames(DiskFileFrom, ";")
        Dim sBody As String
        sBody = "Save these files to a folder and the links on the HTML pages will all cross reference"
        SendMessage("", EMailReportTo, "", "", "File Listing of " & DiskFileFrom, sBody, sResult, False)
        Return "Directory listing sent to " & EMailReportTo
    End Function

    ''' <summary>
    ''' Builds the default output path in the shared Output folder from the report's base name, e.g.
    ''' "C:\Rep\Sales.rpt" becomes SharedFolder() &amp; "Output\Sales." followed by SelectOutputExt
    ''' of the format; an empty format gives "".
    ''' </summary>
    Public Shared Function DefaultOutputFile(ReportFile As String, Format As String) As String
        Dim sFile As String
        sFile = Path.GetFileNameWithoutExtension(ReportFile)
        If Format = "" Then
            Return ""
        Else
            Return SharedFolder() & "Output\" & sFile & "." & SelectOutputExt(Format)
        End If
    End Function

    ''' <summary>
    ''' Returns the text up to and including the first colon, e.g. "H:\x" gives "H:", or "" when
    ''' there is no colon.
    ''' </summary>
    Public Shared Function MappedDriveVol(MappedDrive As String) As String
        Dim iPos As Integer
        iPos = MappedDrive.IndexOf(":")
        If iPos = -1 Then
            Return ""
        Else
            Return MappedDrive.Substring(0, iPos + 1)
        End If
    End Function

    Public Shared Function MappedDrivePath(MappedDrive As String) As String
        Dim iPos As Integer
        iPos = MappedDrive.IndexOf(":")
        If iPos = -1 Then
            Return ""
        Else
            ' Skips the colon and the one character after it, e.g. "H: path" with the colon at
            ' index 1 returns from index 3, giving "path".
            Return MappedDrive.Substring(iPos + 2)
        End If
    End Function

    ''' <summary>
    ''' Adds myVal to the combo list only when no existing item's text equals it, so repeated calls
    ''' never create duplicates.
    ''' </summary>
    Public Shared Sub CheckComboBox(ByRef cmb As ComboBox, myVal As String)
        For Each itm As Object In cmb.Items
            If itm.ToString = myVal Then
                Exit Sub
            End If
        Next
        cmb.Items.Add(myVal)
    End Sub

    ''' <summary>
    ''' Maps the display names offered to the user onto real folders; any other value is taken to be
    ''' a path already and is returned unchanged.
    ''' </summary>
    Public Shared Function GetEnvironmentFolder(FolderName As String) As String
        Select Case FolderName
            Case ""
                Return ""
            Case "Desktop"
                Return Environment.GetFolderPath(System.Environment.SpecialFolder.DesktopDirectory) & "\"
            Case "My Documents"
                Return Environment.GetFolderPath(System.Environment.SpecialFolder.MyDocuments) & "\"
            Case "Temp Folder"
                Return Path.GetTempPath & "\"
            Case "Shared Folder"
                Return SharedFolder() & "Output\"
            Case Else
                Return FolderName
        End Select
    End Function

    ''' <summary>
    ''' Sends one message through the SMTP settings in SMTPSetting.xml; a missing server, sender or
    ''' recipient ends the call silently, and send errors are written to the event log instead of
    ''' being raised.
    ''' </summary>
    Public Shared Sub SendMessage(MsgFrom As String, MsgTo As String, ToCC As String, toBCC As String, Subject As String, Body As String, Attachments As String, IsHTML As Boolean)
        Dim SmtpServer As String
        Dim UserPWD As Boolean
        Dim UserId As String
        Dim UserPassword As String

        Dim SMTPSettings As New clsSMTPSettings()
        SMTPSettings.LoadFile(SharedFolder() & "SMTPSetting.xml")

        ' When processing is "Suspended" nothing is sent, but the message pause below still
        ' applies.
        If Not SMTPSettings.Processing = "Suspended" Then
            'Get the SMTP server address
            SmtpServer = SMTPSettings.SMTPServer
            If MsgFrom = "" Then
                ' An empty sender falls back to the configured From address.
                MsgFrom = SMTPSettings.SMTPFrom
            End If
            UserPWD = SMTPSettings.SMTPAuthentication
            UserId = SMTPSettings.SMTPUser
            UserPassword = SMTPSettings.SMTPPassword

            'check for the existence of the smtp server
            If SmtpServer = "" Then Exit Sub
            If MsgFrom = "" Then
                Exit Sub
            End If
            'check for the existence of the toemailbox
            If MsgTo = "" Then
                Exit Sub
            End If

            'creates an instance of the mail message class
            Dim strAttach As String
            Dim mail As New MailMessage
            mail.From() = New MailAddress(MsgFrom)
            ' In "Use Test Address" mode every message goes only to the test address, and the CC
            ' and BCC lists are dropped.
            If SMTPSettings.Processing = "Use Test Address" Then
                mail.[To].Add(SMTPSettings.TestAddress)
            Else
                ' Each recipient list is ";"-separated and every part is added as its own address.
                For Each strAttach In Split(MsgTo, ";")
                    mail.[To].Add(strAttach)
                Next
                If Not ToCC = "" Then
                    For Each strAttach In Split(ToCC, ";")
                        mail.CC.Add(strAttach)
                    Next
                End If
                If Not toBCC = "" Then
                    For Each strAttach In Split(toBCC, ";")
                        mail.Bcc.Add(strAttach)
                    Next
                End If
            End If
            mail.Subject = Subject
            mail.Body = Body
            mail.IsBodyHtml = IsHTML

            'make a new instance of the SMTP class and connect to the Smtp mail server
            Dim smtp As New SmtpClient
            smtp.Host = SmtpServer
            ' SmtpClient already uses port 25 by default, so the port is only set when the
            ' settings name a different one.
            If Not SMTPSettings.SMTPPort = 25 Then
                smtp.Port = SMTPSettings.SMTPPort
            End If
            If SMTPSettings.SSL = True Then
                smtp.EnableSsl = True
            Else
                smtp.EnableSsl = False
            End If
            ' Explicit credentials replace the default Windows credentials only when
            ' authentication is turned on in the settings.
            If UserPWD = True Then
                Dim ntcd As New System.Net.NetworkCredential(UserId, UserPassword)
                smtp.UseDefaultCredentials = False
                smtp.Credentials = ntcd
            End If

            mail.Attachments.Clear()
            'Add the attachment
            AddAttachments(mail, Attachments)
            'send the message
            Try
                smtp.Send(mail)
            Catch ex As System.Exception
                ' The original recipient list is logged so a failed message can be traced even
                ' though no exception reaches the caller.
                WriteEventError("AlraTro Explorer", "Error Sending Email: " & ex.Message & " when sending message to " & MsgTo)
            Finally
                ' Disposing the message releases the attachment files it opened.
                mail.Dispose()
            End Try

            'Shadow copy email
            If Not SMTPSettings.ShadowCopy = "" And Not SMTPSettings.Processing = "Use Test Address" Then
                mail = New MailMessage
                mail.From() = New MailAddress(MsgFrom)
                mail.[To].Add(SMTPSettings.ShadowCopy)
                mail.Subject = Subject & " (Sent to " & MsgTo & ")"
                mail.Body = Body

                ' The shadow copy goes through the same server, port, SSL and logon as the message.
                mail.Attachments.Clear()
                'Add the attachment
                AddAttachments(mail, Attachments)
                'send the message
                smtp.Send(mail)
                mail.Dispose()
            End If
        End If

        ' The pause is counted in tenths of a second, e.g. a MessagePause of 5 waits 500 ms before
        ' returning, which spaces out messages sent in a row.
        If SMTPSettings.MessagePause > 0 Then
            Threading.Thread.Sleep(SMTPSettings.MessagePause * 100)
        End If

        SMTPSettings = Nothing

    End Sub

    ''' <summary>
    ''' Each entry of the ";" list is split into folder and name pattern, so wildcards in an entry
    ''' attach every matching file.
    ''' </summary>
    Private Shared Sub AddAttachments(ByVal mail As MailMessage, ByVal Attachments As String)
        If Attachments = "" Then Exit Sub
        For Each sAtch In Split(Attachments, ";")
            ' The folder part and the file name part of each entry become the folder and search
            ' pattern, e.g. "C:\Out\*.htm" attaches every .htm file in C:\Out.
            For Each sFileName As String In Directory.EnumerateFiles(Path.GetDirectoryName(sAtch), Path.GetFileName(sAtch))
                mail.Attachments.Add(New Attachment(sFileName))
            Next
        Next
    End Sub

    ''' <summary>
    ''' Runs nslookup for the MX records of sDomain and returns the first mail exchanger host name
    ''' it prints, or "" when there is none or the name is refused.
    ''' </summary>
    Public Shared Function NSLookup(sDomain As String) As String
        'only pass plain domain names to the lookup tool
        If Not Regex.IsMatch(sDomain.Trim(), "^[A-Za-z0-9][A-Za-z0-9.-]*$") Then
            Return ""
        End If

        Dim psi As New ProcessStartInfo()
        psi.UseShellExecute = False
        psi.RedirectStandardInput = True
        psi.RedirectStandardOutput = True
        'nslookup.exe is assumed to be in your %PATH%
        psi.FileName = "nslookup"
        ' Building the arguments from the checked name keeps anything other than a plain domain
        ' off the command line.
        psi.Arguments = "-type=MX " & sDomain.ToUpper().Trim()

        Dim ps As Process = Process.Start(psi)
        Dim sr As StreamReader = ps.StandardOutput

        'Now read output from nslookup
        'NOTE: I might have expected multiple lines of output, but 'nslookup' gives me an empty line before the line I        'want, so I'll just check for the 'real' data.
        Dim regexObj As New Regex("mail exchanger = (?<server>[^\\\s]+)")
        'Set the default result to an empty string
        Dim sMailServer As String = ""
        ' line of output from 'nslookup.exe'
        Dim sLine As String = ""
        Do While Not sr.EndOfStream
            sLine = sr.ReadLine()
            'Check for a match within the current line of output
            Dim matchResult As Match = regexObj.Match(sLine)
            If matchResult.Success Then
                'found a mail exchanger.
                sMailServer = matchResult.Groups.Item("server").Value
                'Exit the loop.  Just return the first exchanger encountered.
                Return sMailServer
            End If
        Loop
        'No mail exchanger returned.
        Return ""

    End Function

    ''' <summary>
    ''' Returns True when the address fails any of the checks below and False when all pass; an
    ''' empty address is invalid unless AllowBlanks is True.
    ''' </summary>
    Public Shared Function InvalidEmail(EmailAddress As String, AllowBlanks As Boolean) As Boolean
        If EmailAddress = "" Then
            If AllowBlanks Then
                Return False
            Else
                Return True
            End If
        End If

        'dont allow spaces
        If EmailAddress.IndexOf(" ") >= 0 Then
            Return True
        End If

        'must have @ in it
        If EmailAddress.IndexOf("@") < 0 Then
            Return True
        End If

        'must have period in it
        If EmailAddress.IndexOf(".") < 0 Then
            Return True
        End If

        'no period, @ together
        If EmailAddress.IndexOf("..") >= 0 Then
            Return True
        End If

        'no @@
        If EmailAddress.IndexOf("@@") >= 0 Then
            Return True
        End If

        'no @. or .@
        If EmailAddress.IndexOf(".@") >= 0 Then
            Return True
        End If
        If EmailAddress.IndexOf("@.") >= 0 Then
            Return True
        End If

        'cant start or end with "."
        If EmailAddress.Substring(0, 1) = "." Then
            Return True
        End If

        'cant start or end with "@"
        If EmailAddress.Substring(0, 1) = "@" Then
            Return True
        End If

        If EmailAddress.Substring(EmailAddress.Length - 1, 1) = "." Then
            Return True
        End If

        If EmailAddress.Substring(EmailAddress.Length - 1, 1) = "@" Then
            Return True
        End If

        ' The listed characters are passed to InvalidCharCheck, and a True result marks the
        ' address invalid.
        If InvalidCharCheck(EmailAddress, "%$#!&^*()<?>"":}{|\][") Then
            Return True
        End If

        Return False

    End Function

    ''' <summary>
    ''' Rewrites image paths for mailing, e.g. src="images/logo.png" becomes src="cid:logo.png", so
    ''' the HTML points at embedded images by content ID.
    ''' </summary>
    Public Shared Function ModHTMLFile(FileContents As String) As String
        Dim sBody As New StringBuilder
        sBody.Append(FileContents)
        sBody = sBody.Replace("images/", "cid:")
        Debug.Print(sBody.ToString)
        Return sBody.ToString
    End Function

    ''' <summary>
    ''' Returns a ";"-separated list of full paths for the images referenced by each "&lt;img " tag,
    ''' with a ";" before every entry including the first.
    ''' </summary>
    Public Shared Function GetHTMLImages(FileContents As String, SourcePath As String) As String
        Dim lPos1, lPos2, lPos3, lPos4 As Integer
        Dim sImage As String
        Dim sImageSource As New StringBuilder("")
        lPos4 = FileContents.IndexOf("<img ")
        While lPos4 >= 0
            'find end of this statement
            lPos1 = FileContents.IndexOf("src=", lPos4)
            ' The value is taken to start five characters after "src=", just past the opening
            ' double quote, and to end at the next double quote, so only double-quoted src values
            ' are read correctly.
            lPos2 = FileContents.IndexOf("""", lPos1 + 5)
            lPos3 = FileContents.IndexOf(">", lPos4)
            sImage = FileContents.Substring(lPos1 + 5, lPos2 - lPos1 - 5)
            ' Each image path is joined to SourcePath, e.g. SourcePath "C:\Web" and src
            ' "images/a%20b.png" give "C:\Web\images\a b.png" after the replacements below.
            sImageSource.Append(";" & SourcePath & "\" & sImage)
            ' The next search starts past this tag's "<img " so the loop always moves forward and
            ' ends when no further tag is found.
            lPos4 = FileContents.IndexOf("<img ", lPos4 + 6)
        End While
        'replace %20 with spaces and "/" with "\"
        sImageSource = sImageSource.Replace("%20", " ")
        sImageSource = sImageSource.Replace("/", "\")
        Return sImageSource.ToString
    End Function

    ''' <summary>
    ''' Writes an information entry to the Windows Application log under the source sApp; if that
    ''' fails, the reason and stack trace are appended to EventError.log in the shared folder.
    ''' </summary>
    Public Shared Sub WriteEventLog(sApp As String, sMessage As String)
        Dim oLog As EventLog
        oLog = New EventLog("Application")
        oLog.Source = sApp
        Try
            oLog.WriteEntry(sMessage)
        Catch ex As Exception
            File.AppendAllText(SharedFolder() & "EventError.log", "Error writing to Windows Event log. " & ex.Message & vbCrLf & ex.StackTrace)
        End Try
    End Sub

    ''' <summary>
    ''' Same as WriteEventLog but writes the entry with the Error type.
    ''' </summary>
    Public Shared Sub WriteEventError(sApp As String, sMessage As String)
        Dim oLog As EventLog
        oLog = New EventLog("Application")
        oLog.Source = sApp
        Try
            oLog.WriteEntry(sMessage, EventLogEntryType.Error)
        Catch ex As Exception
            File.AppendAllText(SharedFolder() & "EventError.log", "Error writing to Windows Event log. " & ex.Message & vbCrLf & ex.StackTrace)
        End Try
    End Sub

    ''' <summary>
    ''' Appends a time-stamped line to sBody and returns the result, e.g. sBody "A" and sNew "B"
    ''' give "A", a line break, the formatted time, a space and "B"; the file is written only when
    ''' bWrite is True.
    ''' </summary>
    Public Shared Function WriteLogMessage(sFile As String, sBody As String, sNew As String, bWrite As Boolean) As String
        Dim sLogMessage As String
        sLogMessage = sBody & vbCrLf & InternalDateTimeFormat(Now) & " " & sNew
        If bWrite Then
            File.AppendAllText(sFile, sLogMessage)
        End If
        Return sLogMessage
    End Function

    ''' <summary>
    ''' Runs history processing and returns the next scheduled run; with ShowForm set, processing is
    ''' skipped while that run is still in the future and a splash form is shown while it works.
    ''' </summary>
    Public Shared Function CheckHistory(ShowForm As Boolean) As DateTime
        Dim oComplete As New clsHistoryProcessing
        Try
            oComplete.LoadSettings(SharedFolder() + "HistorySettings.xml")
            If ShowForm Then
                If oComplete.NextRun > Now Then
                Else
                    Dim frmHist As New frmSplash
                    frmHist.Show()
                    frmHist.SetTitle("History Processing", "The History Files are now being processed.  Please be patient")
                    oComplete.ProcessHistory(True)
                    frmHist.Close()
                    frmHist = Nothing
                End If
            Else
                ' Without a form the history is processed on every call, whatever the schedule
                ' says.
                oComplete.ProcessHistory(True)
            End If
            Return oComplete.NextRun
        Catch ex As Exception
            WriteEventError("AlraTro Explorer", "ERROR in processing history files: " & ex.Message)
        End Try
        ' Reached only after an error, so a failed run reports Now as the next run time.
        Return Now
    End Function

    Public Shared Function GetUserReg(sKey As String, sName As String) As String
        'opens HKCU for current user. if you want to open another user's HKCU you have to use
        'Registry.Users method and find their SID.  SID needs to be known ahead of time.
        Dim rk As RegistryKey = Registry.CurrentUser.OpenSubKey(sKey, False)
        Dim sValue As String
        Try
            ' A missing key leaves rk as Nothing and a missing value makes GetValue return
            ' Nothing; either way the call throws and the Catch returns "".
            sValue = rk.GetValue(sName).ToString
        Catch
            sValue = ""
        End Try
        Return sValue
    End Function

    Public Shared Sub SetUserReg(sKey As String, sName As String, sVal As String)
        'opens HKCU for current user. if you want to open another user's HKCU you have to use
        'Registry.Users method and find their SID.  SID needs to be known ahead of time.
        Dim rk As RegistryKey = Registry.CurrentUser.OpenSubKey(sKey, True)
        'only creates subkey if doesn't exist, otherwise opens subkey
        If (rk Is Nothing) Then rk = Registry.CurrentUser.CreateSubKey(sKey)
        ' The key is opened writable or created just above, so the value is stored as a string
        ' under sName.
        rk.SetValue(sName, sVal)
    End Sub

    ''' <summary>
    ''' Stores a string value under
    ''' HKEY_CURRENT_USER\Software\AlraTro\&lt;ApplicationName()&gt;\Node; Registry.SetValue creates
    ''' the key if it does not exist yet.
    ''' </summary>
    Public Shared Sub SaveReg(Node As String, Key As String, sValue As String)
        Dim sReg As String
        sReg = "HKEY_CURRENT_USER\Software\AlraTro\" & ApplicationName() & "\" & Node
        Registry.SetValue(sReg, Key, sValue, RegistryValueKind.String)
    End Sub

    ''' <summary>
    ''' Reads a string from the same per-application node SaveReg writes to, returning sDefault when
    ''' the key or value is absent.
    ''' </summary>
    Public Shared Function GetReg(Node As String, Key As String, sDefault As String) As String
        Dim sReg As String
        sReg = "HKEY_CURRENT_USER\Software\AlraTro\" & ApplicationName() & "\" & Node
        Try
            ' Registry.GetValue returns Nothing when the key path does not exist, and returns
            ' sDefault only when the key exists but the value does not. Both give sDefault.
            Return If(Registry.GetValue(sReg, Key, sDefault), sDefault).ToString
        Catch ex As Exception
            WriteEventError(ApplicationName(), "Error Retrieving from Node='HKEY_CURRENT" & _
                            "USER\Software\AlraTro\" & ApplicationName() & "\" & Node & "', Key=" & Key)
        End Try

        ' Only reached after an error, so a failed read gives "" rather than sDefault.
        Return ""

    End Function

    Public Shared Sub SetTraceCommon(TraceString As String)
        ' The value is kept in a shared field, so it is seen by every caller in the process until
        ' it is set again.
        AlraTroShared.TraceCommon = TraceString
    End Sub

    ''' <summary>
    ''' Removes at most one leading and one trailing double quote, each on its own, e.g. "abc" in
    ''' quotes and "abc with only an opening quote both become abc, and a single quote character
    ''' becomes "".
    ''' </summary>
    Public Shared Function StripQuotes(ByVal s As String) As String
        StripQuotes = s
        If Left(StripQuotes, 1) = """" Then StripQuotes = Mid(StripQuotes, 2)
        If Right(StripQuotes, 1) = """" Then StripQuotes = Left(StripQuotes, Len(StripQuotes) - 1)
    End Function

    Public Shared Function CheckXML(sVal As String) As String
        Dim FixValue As String
        Dim PrepValue As Integer
        Dim ValueLen As Integer
        Dim iCount As Integer

        FixValue = sVal

        ' "&" must be escaped first. Otherwise the "&" in every entity added below would be
        ' escaped a second time, e.g. "<" would end up as "&amp;lt;".
        If FixValue.IndexOf("&") >= 0 Then
            FixValue = FixValue.Replace("&", "&amp;")
        End If
        If FixValue.IndexOf(vbCrLf) >= 0 Then
            ' Only a CR LF pair is encoded; a lone CR or LF passes through unchanged.
            FixValue = FixValue.Replace(vbCrLf, "&#0013;&#0010;")
        End If
        If FixValue.IndexOf(">") >= 0 Then
            FixValue = FixValue.Replace(">", "&gt;")
        End If
        If FixValue.IndexOf("<") >= 0 Then
            FixValue = FixValue.Replace("<", "&lt;")
        End If
        If FixValue.IndexOf("'") >= 0 Then
            FixValue = FixValue.Replace("'", "&apos;")
        End If
        If FixValue.IndexOf("""") >= 0 Then
            FixValue = FixValue.Replace("""", "&quot;")
        End If

        ValueLen = Len(FixValue)
        iCount = 1
        While iCount <= ValueLen
            PrepValue = AscW(Mid$(FixValue, iCount, 1))
            If PrepValue > 126 Then
                ' A character above code 126 becomes a numeric reference to its Unicode code point,
                ' at least four digits, e.g. code 233 becomes "&#0233;". The string grows, so the length is read again. The scan then
                ' passes over the inserted digits, which are all 126 or below.
                FixValue = Left(FixValue, iCount - 1) + "&#" + Format(PrepValue, "0000") + ";" + Mid$(FixValue, iCount + 1)
                ValueLen = Len(FixValue)
            End If
            iCount = iCount + 1
        End While
        Return FixValue
    End Function

End Class
End Namespace
