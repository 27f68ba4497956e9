' Provides file-based signals shared through SharedFolder, remote-folder processing, and expansion
' of brace fields inside text. Busy.xml, Refresh.xml and Suspended.xml act as flags: their
' presence is the signal, and the XML only carries a message. ProcessFields and ProcessTagField
' scan a string for a field, resolve it with a helper chosen by the character after the opening
' brace, and splice the result in with ReplaceString. GetDateValue supplies the date fields and
' shifts them by the offset in timezone.xml when a time zone is given.
Imports System.IO
Imports System.Text
Imports System.Net.Mail
Imports CrystalDecisions.CrystalReports.Engine
Imports CrystalDecisions.Shared

Namespace AlraTro
   Partial Public Class AlraTroShared

#Region "Remote Services"
      ''' <summary>
      ''' Returns the BusyMessage node of Busy.xml, or an empty string when the file does not exist.
      ''' </summary>
      Public Shared Function GetBusyMessage() As String
         Dim xBusySettings As New clsSettingDoc
         If System.IO.File.Exists(SharedFolder() & "Busy.xml") = True Then
            xBusySettings.LoadDoc(SharedFolder() & "Busy.xml", "BusyDoc")
            Return xBusySettings.GetNodeValue("BusyDoc", "BusyMessage", "")
         Else
            Return ""
         End If
      End Function
      ''' <summary>
      ''' Deleting Busy.xml is what clears the flag, and GetBusyMessage then returns an empty
      ''' string. The empty return value carries no meaning.
      ''' </summary>
      Public Shared Function ClearBusy() As String
         Dim FileSpec As String = SharedFolder() & "Busy.xml"
         If System.IO.File.Exists(FileSpec) = True Then System.IO.File.Delete(FileSpec)
         Return ""
      End Function
      ''' <summary>
      ''' Any existing Refresh.xml is overwritten, so only the latest message is kept.
      ''' EngineRefreshRequest only checks that the file exists and never reads the message.
      ''' </summary>
      Public Shared Function SetEngineRefresh(ByVal RefreshMessage As String) As String
         Dim xRefresh As New clsSettingDoc
         xRefresh.ClearXML("RefreshDoc")
         xRefresh.SetNodeValue("RefreshDoc", "RefreshMessage", RefreshMessage)
         xRefresh.SaveFile(SharedFolder() & "Refresh.xml")
         Return "Refresh Set"
      End Function

      ''' <summary>
      ''' Works as a one-shot flag: the first call after SetEngineRefresh deletes the file and
      ''' returns True, and later calls return False until it is set again.
      ''' </summary>
      Public Shared Function EngineRefreshRequest() As Boolean
         Dim FileSpec As String = SharedFolder() & "Refresh.xml"
         If System.IO.File.Exists(FileSpec) = True Then
            System.IO.File.Delete(FileSpec)
            Return True
         Else
            Return False
         End If
      End Function
      ''' <summary>
      ''' Only the file's presence counts. The message written by SetSuspended is not read here.
      ''' </summary>
      Public Shared Function IsSuspended() As Boolean
         If System.IO.File.Exists(SharedFolder() & "Suspended.xml") = True Then
            Return True
         Else
            Return False
         End If
      End Function
      Public Shared Sub SetSuspended()
         Dim xSuspend As New clsSettingDoc
         xSuspend.ClearXML("SuspendDoc")
         xSuspend.SetNodeValue("SuspendDoc", "SuspendMessage", "Scheduler Suspended at " & Now.ToString("dd-MMM-yyyy HH:mm"))
         xSuspend.SaveFile(SharedFolder() & "Suspended.xml")
      End Sub
      Public Shared Sub ClearSuspended()
         If System.IO.File.Exists(SharedFolder() & "Suspended.xml") = True Then System.IO.File.Delete(SharedFolder() & "Suspended.xml")
      End Sub

      ''' <summary>
      ''' When TraceCommon is "Service", the start and end of the run are traced and the whole trace
      ''' is written to ServiceTrace.html after ProcessFolder returns.
      ''' </summary>
      Public Shared Sub ProcessRemote(ByVal myDoc As ReportDocument)
         'Check for remote settings
         'If we are instantiated by the service then log the output in the ServiceTrace.html file.
         Dim RemoteSettings As New clsRemoteDoc
         If TraceCommon = "Service" Then
            TraceSave("Processing Remote Folder")
         End If
         RemoteSettings.ProcessFolder(myDoc, RemoteFolder())
         If TraceCommon = "Service" Then
            TraceSave("Processing Remote Folder Completed")
            SaveWebPage("ServiceTrace.html", "Service Trace Run", TraceString.ToString, False)
         End If
      End Sub
#End Region

#Region "Fields"
      ''' <summary>
      ''' Fields look like {Xname}, where X picks the source. The first closing brace anywhere in
      ''' the string is used, so text with a "}" before the first "{", or with no "}" after it, is
      ''' returned as it stands. Each pass rescans from index 0, so any braces inside a replacement
      ''' value are expanded in turn.
      ''' </summary>
      Public Shared Function ProcessFields(ByVal s As String, ByVal Id As String, ByVal xParameter As clsReportParameters, ByVal TagFile As String, ByVal MyTimeZone As String) As String
         Dim StartPos As Integer
         StartPos = s.IndexOf("{") 'Start of field
         Do While StartPos >= 0
            Dim EndPos As Integer
            EndPos = s.IndexOf("}")
            If EndPos < StartPos Then
               Return s
            End If
            ' For "ab{$x}cd", StartPos is 2 and EndPos is 5, so FieldType is "$" and DataField is
            ' "x".
            Dim FieldType As String = s.Substring(StartPos + 1, 1)
            Dim DataField As String = s.Substring(StartPos + 2, EndPos - StartPos - 2)
            Select Case FieldType

               Case "*"
                  Dim DateValue As DateTime = GetDateValue(DataField, MyTimeZone)
                  ' A date in 1900 or earlier is treated as having no value, and the field becomes
                  ' empty.
                  If DateValue.Year <= 1900 Then
                     s = ReplaceString(s, StartPos, EndPos, "")
                  Else
                     Dim Fld As String = DateValue.ToString("dd-MMM-yyyy")
                     s = ReplaceString(s, StartPos, EndPos, Fld)
                  End If

               Case "?"
                  s = ReplaceString(s, StartPos, EndPos, GetParamValue(xParameter, DataField))
               Case "$"
                  s = ReplaceString(s, StartPos, EndPos, GetTagValue(TagFile, DataField))
               Case "!"
                  s = ReplaceString(s, StartPos, EndPos, GetDateMask(DataField))
               ' Two-part form {{*name}format}: the text between the first and second closing
               ' braces is used as a .NET date format string. For "{{*X}yyyyMMdd}", datafield2 is
               ' "X", newFormat is "yyyyMMdd", and the whole span up to PosExtra is replaced.
               Case "{"
                  If s.Substring(StartPos + 1, 1) = "{" Then
                     Dim fieldtype2 As String = s.Substring(StartPos + 2, 1) 'second format must immediately follow the first
                     Dim datafield2 As String = s.Substring(StartPos + 3, EndPos - StartPos - 3)
                     If fieldtype2 = "*" Then
                        Dim PosExtra As Integer = s.IndexOf("}", EndPos + 1)
                        Dim DateValue As DateTime = GetDateValue(datafield2, MyTimeZone)
                        Dim newFormat As String = s.Substring(EndPos + 1, PosExtra - EndPos - 1)

                        ' This form requires year 2000 or later, while the single "*" form cutoff
                        ' is 1900.
                        If DateValue.Year >= 2000 Then
                           Dim newFieldValue As String = DateValue.ToString(newFormat)
                           s = ReplaceString(s, StartPos, PosExtra, newFieldValue)
                        Else
                           s = ReplaceString(s, StartPos, PosExtra, "")
                        End If
                     Else
                        ' An inner type other than "*" removes only the text up to the first
                        ' closing brace, so the format text and its brace stay in the string.
                        s = ReplaceString(s, StartPos, EndPos, "")
                     End If
                  Else
                     s = ReplaceString(s, StartPos, EndPos, "")
                  End If
               Case "."
                  s = ReplaceString(s, StartPos, EndPos, GetDomain(DataField))
               ' The "+", "&" and "|" cases resolve the name against ListFolder and differ only in
               ' the string passed to GetFileContents.
               Case "+"
                  DataField = ApplyFolder(DataField, ListFolder())
                  s = ReplaceString(s, StartPos, EndPos, GetFileContents(DataField, ";"))
               Case "&"
                  DataField = ApplyFolder(DataField, ListFolder())
                  s = ReplaceString(s, StartPos, EndPos, GetFileContents(DataField, vbCrLf))
               Case "|"
                  DataField = ApplyFolder(DataField, ListFolder())
                  s = ReplaceString(s, StartPos, EndPos, GetFileContents(DataField, "|"))
               Case "="
                  s = ReplaceString(s, StartPos, EndPos, GetReportProperty(DataField, Id))
               ' Unknown field types are dropped so the loop always consumes the field and moves
               ' on.
               Case Else
                  s = ReplaceString(s, StartPos, EndPos, "")
            End Select
            StartPos = s.IndexOf("{")
         Loop
         Return s
      End Function

      ''' <summary>
      ''' Same scanning rules as ProcessFields, but only tag, date-mask and domain fields are
      ''' resolved. Every other type, including dates and parameters, is removed.
      ''' </summary>
      Public Shared Function ProcessTagField(ByVal s As String, ByVal TagFile As String) As String
         Dim StartPos As Integer
         StartPos = s.IndexOf("{") 'Start of field
         Do While StartPos >= 0
            Dim EndPos As Integer
            EndPos = s.IndexOf("}")
            If EndPos < StartPos Then
               Return s
            End If
            Dim FieldType As String = s.Substring(StartPos + 1, 1)
            Dim DataField As String = s.Substring(StartPos + 2, EndPos - StartPos - 2)
            Select Case FieldType
               Case "$"
                  s = ReplaceString(s, StartPos, EndPos, GetTagValue(TagFile, DataField))
               Case "!"
                  s = ReplaceString(s, StartPos, EndPos, GetDateMask(DataField))
               Case "."
                  s = ReplaceString(s, StartPos, EndPos, GetDomain(DataField))
               Case Else
                  s = ReplaceString(s, StartPos, EndPos, "")
            End Select
            StartPos = s.IndexOf("{")
         Loop
         Return s
      End Function

      ''' <summary>
      ''' Replaces the inclusive range StartFieldPos..EndFieldPos. For "ab{$x}cd" with 2 and 5, the
      ''' result is "ab" &amp; ReplacementField &amp; "cd".
      ''' </summary>
      Public Shared Function ReplaceString(ByVal SourceString As String, ByVal StartFieldPos As Integer, ByVal EndFieldPos As Integer, ByVal ReplacementField As String) As String
         Return SourceString.Substring(0, StartFieldPos) & ReplacementField & SourceString.Substring(EndFieldPos + 1)
      End Function

#End Region

#Region "Dates"
      Public Shared Function GetDateValue(ByVal DateField As String, ByVal TimeZone As String) As DateTime
         ' The TimeZone argument is only checked for being empty. The offset itself comes from
         ' timezone.xml, which is reloaded on every call.
         If TimeZone = "" Then Return GetDateValueField(DateField)
         Dim xTZ As New clsTimeZone
         xTZ.LoadDoc(SharedFolder() & "timezone.xml", "TimeZoneDoc")
         Return GetDateValueField(DateField).AddHours(xTZ.TimeZoneHour).AddMinutes(xTZ.TimeZoneMinutes)
      End Function


#End Region

   End Class
End Namespace
