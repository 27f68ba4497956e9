' Shared static helpers that resolve the program's folder layout, build simple HTML status pages,
' list ODBC data sources and printers, and manage burst, remote and output files. Nearly every
' path starts from SharedFolder, which is recomputed on each call from the drive root, an
' environment variable or the common application-data folder. The folder helpers feed BuildFolder,
' which creates the missing parents of a file path, and CheckPublicFolder uses it to lay out the
' whole tree. Web pages are assembled as WebHeading, then the caller's contents, then WebTail, and
' written by SaveWebPage. TraceString holds a trace log that NewTrace must create before TraceSave
' appends to it.
Option Strict On
Option Explicit On

Imports System.Text
Imports System.IO
Imports System.Drawing.Printing
Namespace AlraTro
Partial Public Class AlraTroShared
    ''' <summary>
    ''' Return code from the ODBC calls that keeps FetchDSNs looping.
    ''' </summary>
    Const SQL_SUCCESS As Integer = 0
    ''' <summary>
    ''' Direction argument that asks SQLDataSources for the next data source in the list.
    ''' </summary>
    Const SQL_FETCH_NEXT As Integer = 1

    ''' <summary>
    ''' Stays Nothing until NewTrace runs, so TraceSave throws if called first.
    ''' </summary>
    Public Shared TraceString As StringBuilder
    'Some common variables for Version 9 development
    Private Declare Function SQLDataSources Lib "ODBC32.DLL" _
      (ByVal henv As Int32, _
      ByVal fDirection As Int16, _
      ByVal szDSN As String, _
      ByVal cbDSNMax As Int16, _
      ByRef pcbDSN As Int16, _
      ByVal szDescription As String, _
      ByVal cbDescriptionMax As Int16, _
      ByRef pcbDescription As Int16) As Int16
    ' Declaration for SQLAllocEnv
    Private Declare Function SQLAllocEnv Lib "ODBC32.DLL" _
      (ByRef env As Int32) As Int16

    Public Shared TraceCommon As String = ""

    Public Shared Function ApplicationName() As String
        ' Comes from the assembly's product name, so DataFolder changes if that attribute changes.
        ApplicationName = My.Application.Info.ProductName
    End Function

    Public Shared Function ApplicationFolder() As String
        ApplicationFolder = My.Application.Info.DirectoryPath & "\"
    End Function
    Public Shared Function ApplicationVersion() As String
        ApplicationVersion = My.Application.Info.Version.ToString
    End Function
    Public Shared Function SharedFolder() As String
        ' Checks three sources in a fixed order and returns the first that applies;
        ' SharedFolderSource must keep the same order to report the right source.
        Dim sSharedFolder As String
        'See if a 'AlraTro\Shared folder exists in the root of the shared drive - if so this is used
        sSharedFolder = Path.GetPathRoot(My.Application.Info.DirectoryPath) & "AlraTro\Shared\"
        If Directory.Exists(sSharedFolder) Then
            SharedFolder = sSharedFolder
            Exit Function
        End If
        'Now check for a machine level shared folder variable set up by the user...
        sSharedFolder = System.Environment.GetEnvironmentVariable("AlraTro_SharedFolder")
        If sSharedFolder <> "" Then
            SharedFolder = sSharedFolder
            Exit Function
        End If
        'Final resort, use the default shared folder
        SharedFolder = PublicDataFolder() & "AlraTro\Shared\"
    End Function

    Public Shared Function SharedFolderSource() As String
        ' Repeats SharedFolder's checks but returns a text label of which rule matched, for
        ' display on the platform page.
        Dim sSharedFolder As String
        'See if a 'AlraTro\Shared folder exists in the root of the shared drive - if so this is used
        sSharedFolder = Path.GetPathRoot(My.Application.Info.DirectoryPath) & "AlraTro\Shared\"
        If Directory.Exists(sSharedFolder) Then
            SharedFolderSource = "Local Folder=" & sSharedFolder
            Exit Function
        End If
        'Now check for a machine level shared folder variable set up by the user...
        sSharedFolder = System.Environment.GetEnvironmentVariable("AlraTro_SharedFolder")
        If sSharedFolder <> "" Then
            SharedFolderSource = "Environment Variable = AlraTro_SharedFolder"
            Exit Function
        End If
        'Final resort, use the default shared folder
        SharedFolderSource = "Default=" & PublicDataFolder() & "AlraTro\Shared\"
    End Function

    Public Shared Function OutputFolder() As String
        ' An environment variable overrides the output location; otherwise output sits under the
        ' shared folder.
        Dim sOutputFolder As String
        sOutputFolder = System.Environment.GetEnvironmentVariable("AlraTro_OutputFolder")
        If sOutputFolder <> "" Then
            OutputFolder = sOutputFolder
            Exit Function
        End If
        OutputFolder = SharedFolder() & "Output\"
    End Function

    Public Shared Function RemoteFolder() As String
        RemoteFolder = SharedFolder() & "Remote\"
    End Function

    Public Shared Function ListFolder() As String
        ListFolder = SharedFolder() & "List\"
    End Function

    ''' <summary>
    ''' Any backslash in SourceFile is taken to mean it already has a folder, so it is returned
    ''' unchanged; a bare name such as "Sales.rpt" becomes FolderName &amp; "Sales.rpt".
    ''' </summary>
    Public Shared Function ApplyFolder(ByVal SourceFile As String, ByVal FolderName As String) As String
        'Check to see if the source file contains a '/' only the file name is stored (like report files)
        If SourceFile.IndexOf("\") >= 0 Then
            'Return the full pathand filename of the SourceFile
            ApplyFolder = SourceFile
            Exit Function
        Else
            ApplyFolder = FolderName & SourceFile
        End If
    End Function

    Public Shared Function DataFolder() As String
        ' Per-application folder under the common data folder, keyed by ApplicationName.
        DataFolder = PublicDataFolder() & "AlraTro\" & ApplicationName() & "\"
    End Function

    Public Shared Function HelpFolder() As String
        'Look for a separate application help folder first
        If Directory.Exists(ApplicationFolder() & "\Help") Then
            Return ApplicationFolder() & "\Help\"
        End If
        'Return the common shared folder help folder
        Return SharedFolder() & "Help\"
    End Function

    Public Shared Function IsVista() As Boolean
        ' Any major version of 6 or above counts as true.
        If System.Environment.OSVersion.Version.Major < 6 Then
            IsVista = False
        Else
            IsVista = True
        End If
    End Function

    Public Shared Function PublicDataFolder() As String
        PublicDataFolder = System.Environment.GetFolderPath(System.Environment.SpecialFolder.CommonApplicationData) & "\"
    End Function

    ''' <summary>
    ''' Fills an array of ODBC data source names, one per SQLDataSources call, until the call stops
    ''' returning SQL_SUCCESS.
    ''' </summary>
    Public Shared Function FetchDSNs() As String()
        Dim DSN As String
        Dim DSNLength As Short
        Dim DSNDesc As String
        Dim DSNDescLength As Short
        Dim retcode As Short
        Dim henv As Int32
        Dim DSNAvailable As String
        DSNAvailable = ""
        ' Nothing is listed if the environment handle cannot be allocated; the result is then a
        ' single empty entry.
        If SQLAllocEnv(henv) <> -1 Then
            ' retcode starts at zero, which equals SQL_SUCCESS, so the first fetch always happens.
            Do Until retcode <> SQL_SUCCESS
                ' Fixed 1024-character buffers are passed in and trimmed to the lengths the call
                ' reports back.
                DSN = Space(1024)
                DSNDesc = Space(1024)
                retcode = SQLDataSources(henv, SQL_FETCH_NEXT, DSN, 1024, DSNLength, _
                  DSNDesc, 1024, DSNDescLength)
                DSN = Left(DSN, DSNLength)
                DSNDesc = Left(DSNDesc, DSNDescLength)
                ' Skips entries whose reported name is empty, since Left and Space both give an
                ' empty string for a length of zero.
                If DSN <> Space(DSNLength) Then
                    'Note System DSNs preceeded with an underscore
                    DSNAvailable = DSNAvailable & "|" & DSN
                End If
            Loop
        End If
        ' Each name was added after a leading "|", so the split array starts with an empty entry,
        ' for example "|A|B" gives "", "A", "B".
        FetchDSNs = Split(DSNAvailable, "|")
    End Function

    ''' <summary>
    ''' Writes the installed printer names to printers.xml in the shared folder; any failure is
    ''' logged to the event log rather than thrown.
    ''' </summary>
    Public Shared Sub RebuildPrinterList()
        Dim printers As New clsListDoc()
        Dim index As Integer = 0
        Try
            ' The list is sized from the installed count less one before the items are stored by
            ' index from zero.
            printers.NewList(PrinterSettings.InstalledPrinters.Count - 1)
            For Each printer In PrinterSettings.InstalledPrinters
                printers.SaveItem(index, printer.ToString)
                index = index + 1
            Next
            printers.SaveList(SharedFolder() & "printers.xml", "PrinterDoc", "Printer")
        Catch ex As Exception
            WriteEventError("AlraTro Explorer", "ERROR in building Printer List: " & ex.Message)
        End Try
    End Sub

    ''' <summary>
    ''' Starts a fresh trace, throwing away any earlier text, and stamps it with the start time.
    ''' </summary>
    Public Shared Sub NewTrace(ByVal TraceName As String)
        TraceString = New StringBuilder(3000)
        TraceString.Append(TraceName & " Trace started at " & Now.ToString("dd-MMM-yyyy HH:mm") & "</p>")
    End Sub

    Public Shared Sub TraceSave(ByVal NewLine As String)
        ' Each entry is prefixed with the hour and minute only, so entries within one minute share
        ' a time stamp.
        TraceString.Append(Now.ToString("HH:mm") & " " & NewLine & "</br>")
    End Sub

    Public Shared Sub SetEngineDebug(ByVal DebugMessage As String)
        ' Replaces debug.xml in the shared folder with a document that holds only this message.
        Dim settingfile As New clsSettingDoc
        settingfile.ClearXML("DebugDoc")
        settingfile.SetNodeValue("DebugDoc", "DebugValue", DebugMessage)
        settingfile.SaveFile(SharedFolder() & "debug.xml")
    End Sub

    ''' <summary>
    ''' Fills the combo with the eight wizard pages in a fixed order; ComboIndex must be -1 or
    ''' between 0 and 7, or setting SelectedIndex throws.
    ''' </summary>
    Public Shared Sub LoadWizardCombo(ByVal cmbWizard As System.Windows.Forms.ComboBox, ByVal myApp As String, ByVal ComboIndex As Integer)
        cmbWizard.Items.Clear()
        cmbWizard.Items.Add("Properties")
        cmbWizard.Items.Add("Where")
        cmbWizard.Items.Add("Options")
        cmbWizard.Items.Add("Filter")
        cmbWizard.Items.Add("Notify")
        cmbWizard.Items.Add("When")
        cmbWizard.Items.Add("Statistics")
        cmbWizard.Items.Add("Parameters")
        cmbWizard.SelectedIndex = ComboIndex
    End Sub

    Public Shared Function WebFolder() As String
        WebFolder = SharedFolder() & "Web\"
    End Function
    ''' <summary>
    ''' Writes heading, contents and tail to a file in the Web folder; write errors go to the event
    ''' log and the Finally block closes the stream either way.
    ''' </summary>
    Public Shared Sub SaveWebPage(ByVal PageFile As String, ByVal PageHeading As String, ByVal PageContents As String, ByVal WithoutLinks As Boolean)
        Dim WebFile As StreamWriter = Nothing
        Try
            WebFile = New StreamWriter(WebFolder() & PageFile)
            WebFile.WriteLine(WebHeading(PageHeading, WithoutLinks))
            WebFile.WriteLine(PageContents)
            WebFile.WriteLine(WebTail())
        Catch ex As Exception
            WriteEventError("AlraTro Explorer", "Could not write to web file=" & PageFile & " Error=" & ex.Message)
        Finally
            If WebFile IsNot Nothing Then WebFile.Close()
        End Try
    End Sub

    Public Shared Function WebHeading(ByVal PageHeading As String, ByVal NoLinks As Boolean) As String
        Dim newstring As New StringBuilder(2000)
        ' The page title carries the host name and the current date and time.
        newstring.Append("<html>" & StyleSheet() & "<body><h1>" & System.Net.Dns.GetHostName & ": " & PageHeading & "</h1><h2>" & Now.ToString("dd-MMM-yyyy HH:mm") & "</h2>")
        ' Without a Web folder or when links are turned off, only the heading and date are
        ' returned.
        If Not System.IO.Directory.Exists(WebFolder()) Then Return newstring.ToString
        If NoLinks Then Return newstring.ToString
        'Build the menu system with the web links folder
        Dim aryFiles As String()
        ' Every .html file in the Web folder becomes a menu link, so each saved page links to the
        ' others, including itself.
        aryFiles = System.IO.Directory.GetFiles(WebFolder(), "*.html")
        If aryFiles.Count <= 0 Then
            Return newstring.ToString
        End If
        Dim sFile As String
        newstring.Append("<p class=""menu"">")
        For Each sFile In aryFiles
            newstring.Append("<a href=""" & Path.GetFileName(sFile) & """>" & Path.GetFileNameWithoutExtension(sFile) & "</a> ")
        Next sFile
        newstring.Append("</p>")
        ' Debug.Print only writes in debug builds.
        System.Diagnostics.Debug.Print(newstring.Length.ToString)
        Return newstring.ToString
    End Function

    Public Shared Function StyleSheet() As String
        ' Inline styles shared by every generated page; class names such as cell, boldcell and
        ' whitecell are used by the page builders.
        StyleSheet = "<head><style type=""text/css"">" & vbNewLine & _
           "body {color:#000;font-size: x-small;font-family: Verdana, Arial, Helvetica, sans-serif;font-style: normal;}" & vbNewLine & _
           "h1 {color:#FFFFFF;font-size: medium;font-family: Verdana, Arial, Helvetica, sans-serif;font-weight:bold;background-color:#800080;}" & vbNewLine & _
           "h2 {font-size: x-small;font-family: Verdana, Arial, Helvetica, sans-serif;font-weight:bold}" & vbNewLine & _
           ".boldheading {color:#000;font-size: x-small;font-family: Verdana, Arial, Helvetica, sans-serif;font-weight:bold}" & vbNewLine & _
           ".tail {font-size: xx-small;font-family: Verdana, Arial, Helvetica, sans-serif;font-weight:bold}" & vbNewLine & _
           ".cell {font-size: xx-small;font-family: Verdana, Arial, Helvetica, sans-serif;}" & vbNewLine & _
           ".boldcell {font-size: xx-small;font-family: Verdana, Arial, Helvetica, sans-serif;font-weight:bold}" & vbNewLine & _
           ".whitecell {font-size: xx-small;font-family: Verdana, Arial, Helvetica, sans-serif;font-weight:bold;color:#FFFFFF;}" & vbNewLine & _
           ".menu {color:#FFFFFF;font-style:bold;background-color=""#C0C0C0"";}" & vbNewLine & _
           "</style></head>" & vbNewLine
    End Function
    Public Shared Function WebTail() As String
        WebTail = "<hr><p class=""tail"">AlraTro Explorer (c) " & Today.Year.ToString & " AlraTro Ltd</p></body></html>"
    End Function

    ''' <summary>
    ''' With no link the text is left-aligned plain text; with a link the text is centred inside the
    ''' anchor.
    ''' </summary>
    Public Shared Function WhiteCell(ByVal sText As String, ByVal sWidth As String, ByVal hRef As String) As String
        If hRef = "" Then
            WhiteCell = "<td width=""" & sWidth & """> <p align=""left"" class=""whitecell"">" & sText & "</td>"
        Else
            WhiteCell = "<td width=""" & sWidth & """><a href=""" & hRef & """> <p align=""center"" class=""whitecell"">" & sText & "</a></td>"
        End If
    End Function

    ''' <summary>
    ''' Reports true only if a full request to the fixed site returns a response; any exception,
    ''' including timeouts, yields false.
    ''' </summary>
    Public Shared Function IsConnectionAvailable() As Boolean
        ' Checks for an internet connection
        Dim objUrl As New System.Uri("http://www.reportexplorer.example")
        ' Setup WebRequest
        Dim objWebReq As System.Net.WebRequest
        objWebReq = System.Net.WebRequest.Create(objUrl)
        Dim objResp As System.Net.WebResponse
        Try
            ' Get Response
            objResp = objWebReq.GetResponse
            ' Close Response
            objResp.Close()
            objResp = Nothing
            Return True
        Catch ex As Exception
            ' Error, exit
            objResp = Nothing
            objWebReq = Nothing
            Return False
        End Try

    End Function

    ''' <summary>
    ''' Overwrites webdata.xml in the shared folder, and only does so after the connection check
    ''' succeeds.
    ''' </summary>
    Public Shared Sub DownloadBlackList()
        If IsConnectionAvailable() Then
            My.Computer.Network.DownloadFile("http://www.reportexplorer.example/download/blacklist.xml", SharedFolder() & "webdata.xml")
        End If
    End Sub

    ''' <summary>
    ''' Builds a diagnostic page of application folders, machine details, shared XML files, drives
    ''' and printers, then saves it through SaveWebPage with menu links.
    ''' </summary>
    Public Shared Sub SavePlatformWebPage(ByVal HTMLFile As String, ByVal PageTitle As String)
        Dim FileContents As New StringBuilder(3000)

        FileContents.Append("Application: " & ApplicationName() & "</br>" & vbNewLine)
        FileContents.Append("Version: " & ApplicationVersion() & "</br>" & vbNewLine)
        FileContents.Append("Data Folder: " & DataFolder() & "</br>" & vbNewLine)
        FileContents.Append("Shared Folder: " & SharedFolder() & "</p>" & vbNewLine)
        FileContents.Append("Shared Folder Source:" & SharedFolderSource() & "</p>" & vbNewLine)
        FileContents.Append("Machine: " & My.Computer.Name & "</br>" & vbNewLine)
        FileContents.Append("Operating System: " & My.Computer.Info.OSFullName & "</br>" & vbNewLine)
        FileContents.Append("Processor Count: " & System.Environment.ProcessorCount & "</br>" & vbNewLine)
        FileContents.Append("Total Physical Memory: " & SizeString(My.Computer.Info.TotalPhysicalMemory) & "</br>" & vbNewLine)
        FileContents.Append("Available Physical Memory: " & SizeString(My.Computer.Info.AvailablePhysicalMemory) & "</br>" & vbNewLine)
        FileContents.Append("Total Virtual Memory: " & SizeString(My.Computer.Info.TotalVirtualMemory) & "</br>" & vbNewLine)
        FileContents.Append("Available Virtual Memory: " & SizeString(My.Computer.Info.AvailableVirtualMemory) & "</br>" & vbNewLine)

        FileContents.Append("Timezone: " & TimeZone.CurrentTimeZone.StandardName & "</br>" & vbNewLine)
        FileContents.Append("User Domain: " & System.Environment.UserDomainName & "</br>" & vbNewLine)
        FileContents.Append("UserName: " & System.Environment.UserName & "</p>" & vbNewLine)
        ' The links use "../" because the page is written to the Web subfolder while the XML files
        ' sit one level up in the shared folder.
        FileContents.Append("<p class=""boldheading"">Shared Files in " & SharedFolder() & "</p>" & vbNewLine)
        Dim sShortName As String
        For Each sFileName In System.IO.Directory.EnumerateFiles(SharedFolder(), "*.xml")
            sShortName = Path.GetFileName(sFileName)
            FileContents.Append("<a href=""../" & sShortName & """>" & sShortName & "</a><br>" & vbNewLine)
        Next
        FileContents.Append("<p class=""boldheading"">Logical Drives</p>" & vbNewLine)
        For Each sFileName In System.Environment.GetLogicalDrives()
            FileContents.Append(sFileName & ", ")
        Next
        FileContents.Append("</br><p class=""boldheading"">Available Printers</p>" & vbNewLine)
        For Each myPrinter In System.Drawing.Printing.PrinterSettings.InstalledPrinters
            FileContents.Append(myPrinter.ToString & "</br>" & vbNewLine)
        Next
        SaveWebPage(HTMLFile, PageTitle, FileContents.ToString, False)
    End Sub

    ''' <summary>
    ''' Creates every missing folder in a path except its last segment, so callers pass a file name
    ''' or a folder ending in "\".
    ''' </summary>
    Public Shared Sub BuildFolder(ByVal sName As String)
        Dim aryFolderParts() As String
        Dim sSearchName As String
        Dim index As Integer
        Dim UNCPosition As Integer
        Dim FolderPosition As Integer
        If sName = "" Then Exit Sub
        'Can ony extract the folder part of the file name...
        If sName.IndexOf("|") >= 0 Then Exit Sub
        If Directory.Exists(sName) Then Exit Sub
        ' For a UNC path the server and share are kept as the starting point, since they cannot be
        ' created; for "\\srv\share\x\y.txt" the start is "\\srv\share" and the parts are "x" and
        ' "y.txt".
        If sName.Substring(0, 2) = "\\" Then
            UNCPosition = sName.IndexOf("\", 3)
            FolderPosition = sName.IndexOf("\", UNCPosition + 1)
            aryFolderParts = Split(sName.Substring(FolderPosition + 1), "\")
            sSearchName = sName.Substring(0, FolderPosition)
        Else
            ' For a local path such as "C:\A\B\f.txt" the parts are "C:", "A", "B", "f.txt", and
            ' the loop builds "C:", "C:\A" and "C:\A\B".
            aryFolderParts = Split(sName, "\")
            sSearchName = ""
        End If
        ' Stops one short of the last part, which is the file name; with a trailing "\" the last
        ' part is empty so every folder is built.
        For index = 0 To UBound(aryFolderParts) - 1
            If sSearchName = "" Then
                sSearchName = aryFolderParts(index)
            Else
                sSearchName = sSearchName & "\" & aryFolderParts(index)
            End If
            If Not Directory.Exists(sSearchName) Then
                Try
                    Directory.CreateDirectory(sSearchName)
                Catch ex As Exception
                    ' A creation failure overwrites CallStack.txt in the shared Diagnostics folder
                    ' with the stack trace and the loop carries on.
                    System.IO.File.WriteAllText(LanmeLin.AlraTro.AlraTroShared.SharedFolder() & "Diagnostics\CallStack.txt", ex.StackTrace.ToString)
                End Try
            End If
        Next index
    End Sub

    ''' <summary>
    ''' Empties the folder that holds sFile and returns how many files were deleted; subfolders are
    ''' removed but not counted.
    ''' </summary>
    Public Shared Function CreateEmptyFolder(ByVal sFile As String, ByVal sPattern As String) As Integer
        Dim sFilename As String
        Dim sEmptyFolder As String
        Dim RecordsCount As Integer
        Dim aryFiles() As String
        Dim aryTemp() As String
        ' Only the folder part of sFile is used, so any file name in that folder works as the
        ' argument.
        sEmptyFolder = Path.GetDirectoryName(sFile)
        RecordsCount = 0
        If sPattern = "" Then sPattern = "*.*"
        If Directory.Exists(sEmptyFolder) Then
            'Delete any sub folders first...
            aryTemp = Directory.GetDirectories(sEmptyFolder)
            If Not aryTemp Is Nothing Then
                For Each sFilename In aryTemp
                    ' Recurses with a dummy file name so GetDirectoryName yields the subfolder
                    ' itself; the subfolder can only be removed once the recursive call has left
                    ' it empty.
                    RecordsCount += CreateEmptyFolder(sFilename & "\a.txt", sPattern)
                    Directory.Delete(sFilename)
                Next sFilename
            End If
            'Delete any files that match the pattern
            aryFiles = Directory.GetFiles(sEmptyFolder, sPattern)
            If Not aryFiles Is Nothing Then
                For Each sFilename In aryFiles
                    File.Delete(sFilename)
                    RecordsCount += 1
                Next sFilename
            End If
        End If
        CreateEmptyFolder = RecordsCount
    End Function

    ''' <summary>
    ''' Works out where an exported burst file goes and makes sure its folder exists before
    ''' returning the full path.
    ''' </summary>
    Public Shared Function BurstFileName(ByVal FileName As String, ByVal BurstIndex As Integer, ByVal BurstFormat As String) As String
        Dim sBurstFileName As String
        Dim sBurstName As String
        'First, check of the File Name contains a fully qualified path
        If FileName.IndexOf("\") >= 0 Then
            sBurstFileName = Path.GetDirectoryName(FileName) & "\"
            sBurstName = Path.GetFileName(FileName)
        Else
            ' A bare or empty name goes into a numbered run folder; BurstIndex 42 gives
            ' "Burst\Run_000042\", and an empty name becomes "Export".
            sBurstFileName = SharedFolder() & "Burst\Run_" & BurstIndex.ToString("000000") & "\"
            If FileName = "" Then
                sBurstName = "Export"
            Else
                sBurstName = FileName
            End If
        End If
        ' For example "Export" with format "Acrobat File" becomes "Export.pdf".
        sBurstName = CheckExtension(sBurstName, BurstFormat)
        ' The folder ends in "\", so BuildFolder creates every level of it.
        BuildFolder(sBurstFileName)
        BurstFileName = sBurstFileName & sBurstName
    End Function

    Public Shared Sub EmptyBurstFolder()
        Dim aryDir() As String
        Dim aryFiles() As String
        Dim FileName As String
        Dim FolderName As String
        ' Lists the run folders outside the Try, so a missing Burst folder throws to the caller.
        aryDir = Directory.GetDirectories(SharedFolder() & "Burst")
        Try
            ' Deletes the files in each run folder, then the folder; the first error stops the
            ' rest and is only logged.
            For Each FolderName In aryDir
                aryFiles = Directory.GetFiles(FolderName, "*.*")
                If Not aryFiles Is Nothing Then
                    For Each FileName In aryFiles
                        File.Delete(FileName)
                    Next
                End If
                Directory.Delete(FolderName)
            Next
        Catch ex As Exception
            WriteEventError("Bursting", "Error when clearing bursting folder=" & SharedFolder() & "Burst")
        End Try
    End Sub


    Public Shared Function CheckExtension(ByVal FileName As String, _
        ByVal FileFormat As String) As String
        Dim sFileFormat As String

        ' Format names are matched without regard to case; an unknown format returns the name
        ' unchanged.
        sFileFormat = FileFormat.ToLower
        Select Case sFileFormat
            Case "acrobat file"
                ' ChangeExtension replaces any existing extension or adds one if there is none.
                CheckExtension = Path.ChangeExtension(FileName, "pdf")
            Case "crystal report"
                CheckExtension = Path.ChangeExtension(FileName, "rpt")
            Case "rptr locked crystal report"
                CheckExtension = Path.ChangeExtension(FileName, "rptr")
            Case "excel", "excel record", "excel data only"
                CheckExtension = Path.ChangeExtension(FileName, "xls")
            Case "excel workbook"
                CheckExtension = Path.ChangeExtension(FileName, "xlsx")
            Case "rich text", "editable rich text"
                CheckExtension = Path.ChangeExtension(FileName, "rtf")
            Case "text file"
                CheckExtension = Path.ChangeExtension(FileName, "txt")
            Case "csv file"
                CheckExtension = Path.ChangeExtension(FileName, "csv")
            Case "tab file"
                CheckExtension = Path.ChangeExtension(FileName, "tab")
            Case "html document"
                CheckExtension = Path.ChangeExtension(FileName, "html")
            Case "dhtml document"
                CheckExtension = Path.ChangeExtension(FileName, "html")
            Case "ms word"
                CheckExtension = Path.ChangeExtension(FileName, "doc")
            Case "xml"
                CheckExtension = Path.ChangeExtension(FileName, "xml")
            Case Else
                CheckExtension = FileName
        End Select
    End Function
    Public Shared Function ServerMsgCount() As Integer
        Dim RemoteFiles() As String
        Dim sRemoteFolder As String
        sRemoteFolder = RemoteFolder()
        If Not Directory.Exists(sRemoteFolder) Then Return 0
        RemoteFiles = Directory.GetFiles(sRemoteFolder)
        ' UBound of an empty array is -1, so an empty folder gives 0.
        ServerMsgCount = UBound(RemoteFiles) + 1
    End Function

    Public Shared Function SharedXMLCount() As Integer
        Dim SharedFiles() As String
        If Not Directory.Exists(LanmeLin.AlraTro.AlraTroShared.SharedFolder()) Then Return 0
        SharedFiles = Directory.GetFiles(LanmeLin.AlraTro.AlraTroShared.SharedFolder(), "*.xml")
        ' Counts only the XML files directly in the shared folder, returning 0 when the folder
        ' does not exist.
        SharedXMLCount = UBound(SharedFiles) + 1
    End Function

    ''' <summary>
    ''' Returns the first unused file name Remote0000.xml to Remote9999.xml in the remote folder,
    ''' not a folder.
    ''' </summary>
    Public Shared Function NextRemoteFolder() As String
        Dim RemoteFile As String
        Dim RemoteIndex As Integer
        If Not Directory.Exists(RemoteFolder) Then
            ' The dummy file name makes BuildFolder create the Remote folder itself.
            BuildFolder(RemoteFolder() & "Remotexx.xml")
        End If
        ' Checks names in order, so a gap left by a deleted file is reused before higher numbers.
        For RemoteIndex = 0 To 9999
            RemoteFile = RemoteFolder() & "Remote" & RemoteIndex.ToString("0000") & ".xml"
            If Not File.Exists(RemoteFile) Then
                Return RemoteFile
            End If
        Next RemoteIndex
        ' Returned once all 10,000 numbered names exist.
        Return RemoteFolder() & "RemoteLimitReached.xml"

    End Function

    Public Shared Sub CheckPublicFolder()
        Dim sPublicFolder As String
        'This sub called from multiple processes when app loads so it is critical
        'that each function uses it's own return value are not corrupted
        sPublicFolder = SharedFolder()
        Try
            ' Each dummy file name makes BuildFolder create the folder it sits in: the shared
            ' root, Web, Burst, Remote, Diagnostics, the output folder and the application data
            ' folder.
            BuildFolder(sPublicFolder & "Schedule.xml")
            BuildFolder(sPublicFolder & "Web\Platform.html")
            BuildFolder(sPublicFolder & "Burst\Me.bst")
            BuildFolder(sPublicFolder & "Remote\Command.xml")
            BuildFolder(sPublicFolder & "Diagnostics\CallStack.txt")
            BuildFolder(OutputFolder() & "myReport.pdf")
            BuildFolder(DataFolder() & "Me.xml")
        Catch ex As Exception
            WriteEventError("AlraTro Explorer", "ERROR in building Shared Folders: " & ex.Message)
        End Try
    End Sub

    ''' <summary>
    ''' Expands a separated list of wildcard paths into the matching file names, joined with the
    ''' same separator.
    ''' </summary>
    Public Shared Function FileWildCardNames(ByVal sFind As String, ByVal Seperator As String) As String
        Dim aryParts() As String
        Dim aryFiles() As String
        Dim sPlainFile As String
        Dim sFolder As String
        Dim sWildCardPart As String

        aryParts = Split(sFind, Seperator)
        FileWildCardNames = ""
        For Each sWildCardPart In aryParts
            ' Each part must hold a folder and a file pattern, such as "C:\Reports\*.pdf"; the
            ' folder is searched without subfolders.
            sPlainFile = sWildCardPart.Trim()
            If Not sPlainFile = "" Then
                sFolder = Path.GetDirectoryName(sPlainFile)
                sPlainFile = Path.GetFileName(sPlainFile)
                aryFiles = Directory.GetFiles(sFolder, sPlainFile)
                ' If any non-blank part matches nothing, the whole result is empty, even if
                ' earlier parts matched.
                If aryFiles.Length = 0 Then
                    FileWildCardNames = ""
                    Exit Function
                End If
                If FileWildCardNames = "" Then
                    FileWildCardNames = Join(aryFiles, Seperator)
                Else
                    ' Matches within one part and separate parts are both joined with Seperator.
                    FileWildCardNames = FileWildCardNames & Seperator & Join(aryFiles, Seperator)
                End If
            End If
        Next sWildCardPart
    End Function

End Class
End Namespace
