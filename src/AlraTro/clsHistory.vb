Imports System.Xml

Namespace AlraTro
Public Class clsHistory
    Inherits clsRecordDoc

    ''' <summary>
    ''' Appends one HistoryRecord under the HistoryDoc root and saves the whole document back to
    ''' FileName on every call; ID, FileName, Statistic and StatisticField are written only when
    ''' their values are non-empty.
    ''' </summary>
    Public Sub AddItem(ByVal FileName As String, ByVal Machine As String, ByVal App As String, _
        ByVal Task As String, ByVal ID As String, ByVal User As String, _
            ByVal FileRef As String, ByVal dtStart As Date, ByVal dtEnd As Date, ByVal Comment As String, ByVal Stat As String, ByVal StatField As String)
        Dim xNode As XmlNode
        Dim xRoot As XmlNode
        'Load the doc if needed
        If xmlDoc Is Nothing Then
            ' Loads only when no document is held yet, so a later call with another FileName adds
            ' to the document already in memory.
            LoadDoc(FileName, "HistoryDoc")
        End If
        xRoot = xmlDoc.SelectSingleNode("HistoryDoc")
        xNode = AddXMLElement(xmlDoc, xRoot, "HistoryRecord", "")
        AddXMLElement(xmlDoc, xNode, "Machine", Machine)
        AddXMLElement(xmlDoc, xNode, "App", App)
        AddXMLElement(xmlDoc, xNode, "Task", Task)
        If Not (ID = "") Then
            AddXMLElement(xmlDoc, xNode, "ID", ID)
        End If
        AddXMLElement(xmlDoc, xNode, "User", User)
        If Not (FileRef = "") Then
            AddXMLElement(xmlDoc, xNode, "FileName", FileRef)
        End If
        ' Both times pass through InternalDateTimeFormat.
        AddXMLElement(xmlDoc, xNode, "Start", InternalDateTimeFormat(dtStart))
        AddXMLElement(xmlDoc, xNode, "Finish", InternalDateTimeFormat(dtEnd))
        AddXMLElement(xmlDoc, xNode, "Comment", Comment)
        ' A Stat of "0" counts as empty, so a zero statistic adds no element.
        If Not (Stat = "") And Not (Stat = "0") Then
            AddXMLElement(xmlDoc, xNode, "Statistic", Stat)
        End If
        If Not (StatField = "") Then
            AddXMLElement(xmlDoc, xNode, "StatisticField", StatField)
        End If

        xmlDoc.Save(FileName)
    End Sub

End Class
End Namespace
