' Shared helpers that turn a field-value request into text: the current date or a given date under
' a format mask, a report parameter, a tag from settings files, a domain description, a file's
' contents, or a schedule property. The domain and schedule lookups reload their XML file from the
' shared folder on every call.
Imports CrystalDecisions.CrystalReports.Engine
Imports CrystalDecisions.Shared
Imports System
Imports System.IO
Imports System.Security
Imports System.Xml.Linq

Namespace AlraTro
Partial Public Class AlraTroShared
    Public Shared Function GetDateMask(ByVal SourceMask As String) As String
        Return Now.ToString(SourceMask)
    End Function
    Public Shared Function GetDateMaskAsAt(ByVal FormatString As String) As String
        ' Text before the first double quote is the date and text after it is the mask; with no
        ' quote the result is empty.
        Dim sPos As Integer = FormatString.IndexOf(Chr(34))
        Dim myAsAtDate As Date = Now
        Dim myMask As String
        Dim sDate As String

        If sPos < 0 Then
            Return ""
        End If
        myMask = FormatString.Substring(sPos + 1)
        sDate = FormatString.Substring(0, sPos)
        ' The general date parse is tried first, then the internal date format; text matching
        ' neither gives an empty result.
        If IsDate(sDate) Then
            myAsAtDate = CDate(sDate)
        Else
            If IsInternalDateFormat(sDate) Then
                myAsAtDate = DateExtract(sDate)
            Else
                Return ""
            End If
        End If
        Return myAsAtDate.ToString(myMask)
    End Function
    Public Shared Function GetParamValue(xParameter As clsReportParameters, ParmName As String) As String
        Return xParameter.GetValuebyName(ParmName)
    End Function
    Public Shared Function GetTagValue(ByVal TagFiles As String, ByVal myTag As String) As String
        Dim myValue As String
        Dim myDoc As New clsSettingDoc
        Dim I As Integer
        Dim xFiles() As String
        Dim xFile As String

        If TagFiles = "" Or myTag = "" Then Return ""

        ' Files are tried in list order and missing ones are skipped; the first non-empty value
        ' wins, so an empty tag in one file falls through to the next.
        xFiles = Split(TagFiles, ";")
        For I = 0 To xFiles.Length - 1
            xFile = xFiles(I)
            If File.Exists(xFile) Then
                myDoc.LoadDoc(xFile, "TagDoc")
                myValue = myDoc.GetSettingNode(myTag, "")
                If myValue <> "" Then Return myValue
            End If
        Next

        Return ""

    End Function
    Public Shared Function GetDomain(ByVal DomainCode As String) As String
        Dim myDomain As String
        Dim myDoc As New clsRecordDoc
        myDoc.LoadDoc(AlraTroShared.SharedFolder() + "domain.xml", "DomainDoc")
        myDomain = myDoc.GetField("DomainID", DomainCode, "DomainDescription", "")
        Return myDomain
    End Function
    Public Shared Function GetFileContents(ByVal SourceFile As String, ByVal Separator As String) As String
        If File.Exists(SourceFile) Then
            ' The lines are joined with Separator, so the line breaks are replaced and no trailing
            ' separator is added.
            Dim infoline() As String = File.ReadAllLines(SourceFile)
            Return Join(infoline, Separator)
        Else
            Return ""
        End If
    End Function
    Public Shared Function GetReportProperty(ByVal SourceProperty As String, ByVal ReportID As String) As String
        Dim myValue As String
        Dim myDoc As New clsRecordDoc
        Dim myGuid As Guid

        ' A "guid" request in any letter case returns a new GUID on each call, even with an empty
        ' ReportID.
        If SourceProperty.ToLower = "guid" Then
            myGuid = System.Guid.NewGuid
            Return myGuid.ToString
        End If

        If ReportID = "" Then Return ""

        myDoc.LoadDoc(AlraTroShared.SharedFolder() + "schedule.xml", "Schedule")
        myValue = myDoc.GetField("ScheduleID", ReportID, SourceProperty, "")
        Return myValue
    End Function
End Class
End Namespace
