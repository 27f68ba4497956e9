Imports System.Net
Imports System.Net.Sockets
Imports System.Threading

<Assembly: CollectionBehavior(DisableTestParallelization:=True)>

''' <summary>
''' Each test runs on its own temporary shared folder, named by AlraTro_SharedFolder as the
''' README says: a Unix path that ends in a backslash, which MONO_IOMAP=all maps.
''' </summary>
Public MustInherit Class SharedFolderTest
    Implements IDisposable

    ''' <summary>
    ''' Ends in a backslash, so callers append file names directly.
    ''' </summary>
    Protected ReadOnly Folder As String

    Protected Sub New()
        ' A new GUID per instance gives each test its own folder, in the backslash-ended form
        ' AlraTro_SharedFolder expects.
        Folder = Path.GetTempPath() & "AlraTroTest" & Guid.NewGuid.ToString("N") & "\"
        Directory.CreateDirectory(Folder)
        ' Set before CheckPublicFolder so the code under test works in this folder; Dispose clears
        ' it.
        Environment.SetEnvironmentVariable("AlraTro_SharedFolder", Folder)
        AlraTroShared.CheckPublicFolder()
    End Sub

    ''' <summary>
    ''' Returns the full path so it can go straight into a schedule field or control file.
    ''' </summary>
    Protected Function WriteFile(ByVal name As String, ByVal text As String) As String
        File.WriteAllText(Folder & name, text)
        Return Folder & name
    End Function

    ''' <summary>The file names in the shared folder as stored (MONO_IOMAP=all would find another case too).</summary>
    Protected Function StoredNames() As List(Of String)
        Return Directory.GetFiles(Folder).Select(Function(f) Path.GetFileName(f)).ToList
    End Function

    ''' <summary>
    ''' Loads the file each time, so it reflects what the engine last wrote; it throws when the file
    ''' is missing, which Starts avoids.
    ''' </summary>
    Protected Function HistoryRecords(ByVal name As String) As List(Of XElement)
        Return XDocument.Load(Folder & name).Descendants("HistoryRecord").ToList
    End Function

    ''' <summary>A report definition for the report-engine stand-in.</summary>
    Protected Function WriteReport(ByVal name As String, Optional ByVal records As Integer = 2) As String
        ' Orders is a top-level table and Lines sits in the Detail subreport, both on SRV1/Sales;
        ' Region is a string, Period a date range, and Inner a number belonging to Detail; records
        ' gives Row1 to RowN, and none when it is 0.
        Return WriteFile(name, "<Report><Table Name=""Orders"" Server=""SRV1"" Database=""Sales""/>" &
            "<Parameter Name=""Region"" Type=""String""/><Parameter Name=""Period"" Type=""Date"" Range=""Yes""/>" &
            "<Parameter Name=""Inner"" Type=""Number"" Report=""Detail""/><Formula Name=""Title"">""Sales""</Formula>" &
            String.Concat(Enumerable.Range(1, records).Select(Function(i) "<Record>Row" & i & "</Record>")) &
            "<Subreport Name=""Detail""><Table Name=""Lines"" Server=""SRV1"" Database=""Sales""/></Subreport></Report>")
    End Function

    ''' <summary>
    ''' processing defaults to "SMTP Server" mode; extra is raw XML placed inside the document, used
    ''' for ShadowCopy, TestAddress and SSL; MessagePause 0 keeps sends back to back.
    ''' </summary>
    Protected Sub WriteSmtpSettings(ByVal port As Integer, Optional ByVal extra As String = "", Optional ByVal processing As String = "SMTP Server")
        WriteFile("SMTPSetting.xml", "<SMTPSettingsDoc><Processing>" & processing & "</Processing><SMTPServer>127.0.0.1</SMTPServer>" &
                  "<SMTPFrom>engine@example.com</SMTPFrom><SMTPPort>" & port & "</SMTPPort><MessagePause>0</MessagePause>" & extra & "</SMTPSettingsDoc>")
    End Sub

    Protected Sub WriteSchedule(ByVal ParamArray records() As XElement)
        ' Replaces schedule.xml with the given records under a Schedule root.
        Call New XDocument(New XElement("Schedule", records)).Save(Folder & "schedule.xml")
    End Sub

    Protected Function ScheduleField(ByVal id As String, ByVal field As String) As String
        ' Takes the first record with that ID; ?.Value gives Nothing when the field is absent.
        Return XDocument.Load(Folder & "schedule.xml").Descendants("ScheduleRecord").
            First(Function(r) r.Element("ScheduleID").Value = id).Element(field)?.Value
    End Function

    ''' <summary>One tick of the engine's timer.</summary>
    Protected Shared Sub Tick(ByVal engine As clsScheduleEngine)
        ' ProcessTrigger is non-public, so it is found and called by reflection on the given
        ' instance.
        GetType(clsScheduleEngine).GetMethod("ProcessTrigger", Reflection.BindingFlags.NonPublic Or Reflection.BindingFlags.Instance).Invoke(engine, Nothing)
    End Sub

    Public Overridable Sub Dispose() Implements IDisposable.Dispose
        ' The variable is cleared before the folder and everything in it are deleted.
        Environment.SetEnvironmentVariable("AlraTro_SharedFolder", Nothing)
        Directory.Delete(Folder, True)
    End Sub
End Class

''' <summary>A shared folder whose SMTPSetting.xml points at a local SMTP listener, and schedule items.</summary>
Public MustInherit Class MailedTest
    Inherits SharedFolderTest

    ''' <summary>
    ''' Field initializers run after the base constructor and before the body of New, so the port is
    ''' ready when the settings are written.
    ''' </summary>
    Protected ReadOnly Smtp As New SmtpListener

    Protected Sub New()
        WriteSmtpSettings(Smtp.Port)
    End Sub

    Public Overrides Sub Dispose()
        ' The listener is stopped before the base class deletes the folder.
        Smtp.Dispose()
        MyBase.Dispose()
    End Sub

    Protected Function Item(ByVal id As String, ByVal application As String, ByVal ParamArray fields() As XElement) As XElement
        ' Adds ScheduleName "Item <id>" and places the extra fields after Application in the order
        ' given.
        Return <ScheduleRecord>
                   <ScheduleID><%= id %></ScheduleID>
                   <ScheduleName>Item <%= id %></ScheduleName>
                   <Application><%= application %></Application>
                   <%= fields %>
               </ScheduleRecord>
    End Function

    ''' <summary>Runs a schedule item as the engine does and gives its LastRunMsg.</summary>
    Protected Function Run(ByVal id As String) As String
        ' Each run gets a new ReportDocument, and the result is read back from schedule.xml rather
        ' than returned.
        ProcessScheduleItem(New CrystalDecisions.CrystalReports.Engine.ReportDocument, id)
        Return ScheduleField(id, "LastRunMsg")
    End Function
End Class

''' <summary>A local SMTP listener on 127.0.0.1 that keeps each message it is given.</summary>
Public Class SmtpListener
    Implements IDisposable

    ''' <summary>
    ''' Filled on the listener thread under a lock on the list; each entry is added before the SMTP
    ''' reply is sent, so it is present once the client's send returns.
    ''' </summary>
    Public ReadOnly Messages As New List(Of String)
    ''' <summary>
    ''' Port 0 lets the system pick a free loopback port, which Port reads after Start.
    ''' </summary>
    Private ReadOnly Listener As New TcpListener(IPAddress.Loopback, 0)

    Public Sub New()
        Listener.Start()
        ' A background thread does not keep the test process alive.
        Dim t As New Thread(AddressOf Serve) With {.IsBackground = True}
        t.Start()
    End Sub

    Public ReadOnly Property Port As Integer
        Get
            Return CType(Listener.LocalEndpoint, IPEndPoint).Port
        End Get
    End Property

    ''' <summary>The envelope recipients and the data of each message, in one text.</summary>
    Private Sub Serve()
        Try
            Do
                ' Clients are served one at a time, and each connection is disposed after QUIT or
                ' end of stream.
                Using client = Listener.AcceptTcpClient(), stream = client.GetStream(),
                      reader As New StreamReader(stream), writer As New StreamWriter(stream) With {.AutoFlush = True, .NewLine = vbCrLf}
                    writer.WriteLine("220 localhost")
                    Dim message As New Text.StringBuilder
                    Do
                        Dim line = reader.ReadLine()
                        If line Is Nothing Then Exit Do
                        ' The verb is the first word in upper case, so commands match in any case.
                        Dim verb = line.Split(" "c)(0).ToUpper
                        ' DATA collects lines up to the lone "." and adds them after the RCPT
                        ' lines already gathered; the builder is cleared so a second message on
                        ' the same connection starts empty.
                        If verb = "DATA" Then
                            writer.WriteLine("354 go on")
                            Do
                                line = reader.ReadLine()
                                If line Is Nothing OrElse line = "." Then Exit Do
                                message.AppendLine(line)
                            Loop
                            SyncLock Messages
                                Messages.Add(message.ToString)
                            End SyncLock
                            message.Clear()
                            writer.WriteLine("250 kept")
                        ElseIf verb = "STARTTLS" Then
                            SyncLock Messages
                                Messages.Add("STARTTLS")
                            End SyncLock
                            writer.WriteLine("454 no TLS here")
                        ElseIf verb = "QUIT" Then
                            writer.WriteLine("221 bye")
                            Exit Do
                        Else
                            ' Only RCPT lines are kept with the data, so each message text starts
                            ' with its envelope recipients; MAIL FROM is not kept.
                            If verb = "RCPT" Then message.AppendLine(line)
                            writer.WriteLine("250 ok")
                        End If
                    Loop
                End Using
            Loop
        Catch ex As Exception
            ' the listener was stopped
        End Try
    End Sub

    Public Sub Dispose() Implements IDisposable.Dispose
        ' Stopping the listener makes the pending AcceptTcpClient throw, which ends Serve.
        Listener.Stop()
    End Sub
End Class
