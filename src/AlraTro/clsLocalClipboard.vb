' Two unrelated helpers. clsReMap collects name pairs with NewEntry and then uses them in ModifyDB
' to rewrite the server and database names in a Crystal Reports document's table logon info,
' covering its subreports, and saves an HTML trace through AlraTroShared.SaveWebPage.
' clsLocalClipboard moves three optional groups of settings (notification, schedule, destination)
' between its public fields and a "LocalClipboardDoc" XML document, using its base class's node
' helpers. Each group is read or written only when its "Yes" flag is set. LoadFile fills the
' fields and SaveNodes writes them back and saves.
Imports System.Xml
Namespace AlraTro
Public Class clsReMap
    ''' <summary>
    ''' Rows 0 to 200 give room for 201 pairs; column 0 holds the lowercased key and column 1 the
    ''' replacement as given; only the first MapCount rows are filled.
    ''' </summary>
    Dim Mapping(200, 1) As String
    ''' <summary>
    ''' Count of filled rows, which is also the index where NewEntry puts the next new key.
    ''' </summary>
    Public MapCount As Integer = 0
    ''' <summary>
    ''' Rebuilt on each ModifyDB call that has entries, and only written out at its end.
    ''' </summary>
    Dim MapDiag As System.Text.StringBuilder
    Public Sub New()

    End Sub
    ''' <summary>
    ''' Keys match without regard to case, and a repeated key replaces the earlier target instead of
    ''' adding a row: NewEntry("PROD","Test") then NewEntry("prod","QA") leaves one row "prod" to
    ''' "QA" with MapCount 1.
    ''' </summary>
    Public Sub NewEntry(ByVal MapFrom As String, ByVal MapTo As String)
        If MapCount > 0 Then
            For i = 0 To MapCount - 1
                If Mapping(i, 0) = MapFrom.ToLower Then
                    Mapping(i, 1) = MapTo
                    Exit Sub
                End If
            Next
        End If
        ' No existing key matched, so the pair is appended.
        Mapping(MapCount, 0) = MapFrom.ToLower
        Mapping(MapCount, 1) = MapTo
        MapCount += 1
    End Sub
    ''' <summary>
    ''' With no entries it returns before any diagnostics page is written. Entries are tried in
    ''' order against the current name, so a replaced name can be matched again by a later entry:
    ''' with "a" to "B" then "b" to "c", a server named "A" ends up as "c".
    ''' </summary>
    Public Sub ModifyDB(ByRef myDoc As CrystalDecisions.CrystalReports.Engine.ReportDocument)
        If MapCount = 0 Then
            Exit Sub
        End If
        MapDiag = New System.Text.StringBuilder
        MapDiag.Append("Table Mapping Diagnostics</br>Report=" & myDoc.FileName & "</p>Current Table Mappings</br>")
        For i = 0 To MapCount - 1
            MapDiag.Append(Mapping(i, 0) & " to " & Mapping(i, 1) & "</br>")
        Next
        MapDiag.Append("</br></bold>Examining Tables</bold></br>")
        For Each myTab As CrystalDecisions.CrystalReports.Engine.Table In myDoc.Database.Tables
            Dim DidChange As Boolean = False
            ' Name changes are made on myLogon and reach the table only through ApplyLogOnInfo.
            Dim myLogon As CrystalDecisions.Shared.TableLogOnInfo = myTab.LogOnInfo
            ' Each table's names are logged before any change, so the page shows the old values
            ' next to the "Change" lines.
            MapDiag.Append("Table=" & myTab.Name & " Server=" & myLogon.ConnectionInfo.ServerName & " Database=" & myLogon.ConnectionInfo.DatabaseName & "</br>")
            For i = 0 To MapCount - 1
                If myLogon.ConnectionInfo.ServerName.ToLower = Mapping(i, 0) Then
                    myLogon.ConnectionInfo.ServerName = Mapping(i, 1)
                    MapDiag.Append("Change Server to " & Mapping(i, 1) & "</br>")
                    DidChange = True
                End If
                If myLogon.ConnectionInfo.DatabaseName.ToLower = Mapping(i, 0) Then
                    myLogon.ConnectionInfo.DatabaseName = Mapping(i, 1)
                    MapDiag.Append("Change Database to " & Mapping(i, 1) & "</br>")
                    DidChange = True
                End If
                ' DidChange is set once per table here, so after the first match the logon info is
                ' applied again on every later entry of the loop.
                If DidChange Then
                    myTab.ApplyLogOnInfo(myLogon)
                End If
            Next
        Next
        ' Only subreport objects placed in the main report's own sections are visited; each is
        ' opened by name and given the same matching as the main tables.
        For Each mySection As CrystalDecisions.CrystalReports.Engine.Section In myDoc.ReportDefinition.Sections
            For Each myRptOb As CrystalDecisions.CrystalReports.Engine.ReportObject In mySection.ReportObjects
                If myRptOb.Kind = CrystalDecisions.Shared.ReportObjectKind.SubreportObject Then
                    Dim myRSub As CrystalDecisions.CrystalReports.Engine.SubreportObject = myRptOb
                    Dim mySubrpt As CrystalDecisions.CrystalReports.Engine.ReportDocument = myRSub.OpenSubreport(myRSub.SubreportName)
                    MapDiag.Append("</br><bold>Examining Subreport= " & mySubrpt.Name & "</bold></br>")
                    For Each myTab As CrystalDecisions.CrystalReports.Engine.Table In mySubrpt.Database.Tables
                        Dim myLogon As CrystalDecisions.Shared.TableLogOnInfo = myTab.LogOnInfo
                        MapDiag.Append("Table=" & myTab.Name & " Server=" & myLogon.ConnectionInfo.ServerName & " Database=" & myLogon.ConnectionInfo.DatabaseName & "</br>")
                        For i = 0 To MapCount - 1
                            ' Unlike the main-table loop, the flag resets for each entry, so
                            ' ApplyLogOnInfo runs only right after an entry that matched.
                            Dim DidChange As Boolean = False
                            If myLogon.ConnectionInfo.ServerName.ToLower = Mapping(i, 0) Then
                                myLogon.ConnectionInfo.ServerName = Mapping(i, 1)
                                MapDiag.Append("Change Server to " & Mapping(i, 1) & "</br>")
                                DidChange = True
                            End If
                            If myLogon.ConnectionInfo.DatabaseName.ToLower = Mapping(i, 0) Then
                                myLogon.ConnectionInfo.DatabaseName = Mapping(i, 1)
                                MapDiag.Append("Change Database to " & Mapping(i, 1) & "</br>")
                                DidChange = True
                            End If
                            If DidChange Then
                                myTab.ApplyLogOnInfo(myLogon)
                            End If
                        Next
                    Next
                End If
            Next
        Next
        ' The trace is saved as TableMap.html whether or not any name was changed.
        AlraTroShared.SaveWebPage("TableMap.html", "Table Mapping", MapDiag.ToString, False)
    End Sub
End Class
''' <summary>
''' The settings are held in clsSettingDoc's document and reached through GetNodeValue,
''' SetNodeValue, ClearXML and SaveFile from that base class.
''' </summary>
Public Class clsLocalClipboard
    Inherits clsSettingDoc
    'Notification
    Public SaveNotifyClipboard As Boolean = False
    ''' <summary>
    ''' The notification fields are loaded and saved only while SaveNotifyClipboard is True;
    ''' otherwise they keep whatever they already held.
    ''' </summary>
    Public SaveSuccess As String = ""
    Public SaveSuccessMsg As String = ""
    Public SaveFail As String = ""
    Public SaveFailMsg As String = ""
    Public SaveBurst As String = ""
    Public SaveBurstMsg As String = ""
    'When
    Public SaveWhenClipboard As Boolean = False
    ''' <summary>
    ''' The schedule fields depend on SaveWhenClipboard. WhenMultiplier reads as "1" when its node
    ''' is absent.
    ''' </summary>
    Public WhenFrequency As String = ""
    Public WhenMultiplier As String = ""
    Public WhenNextRun As String = ""
    Public WhenDaysOfWeek As String = ""
    Public WhenDaysOfMonth As String = ""
    Public WhenCustomCalendar As String = ""
    'Where
    Public SaveWhereClipboard As Boolean = False
    ''' <summary>
    ''' The destination fields depend on SaveWhereClipboard. WhereTo through WhereMessage are used
    ''' only when WhereDestination is exactly "EMail".
    ''' </summary>
    Public WhereDestination As String = ""
    Public WhereFormat As String = ""
    Public WhereTo As String = ""
    Public WhereCC As String = ""
    Public WhereBCC As String = ""
    Public WhereFrom As String = ""
    Public WhereSubject As String = ""
    Public WhereMessage As String = ""


    ''' <summary>
    ''' A missing file is not an error: the document is reset under the root name and the fields are
    ''' left untouched.
    ''' </summary>
    Public Sub LoadFile(ByVal FileName As String)
        If System.IO.File.Exists(FileName) = True Then
            xmlDoc = New XmlDocument
            Try
                xmlDoc.Load(FileName)
            Catch ex As Exception
                ' The original exception is not passed on; callers see a clsKiwiError naming the
                ' file, and ParseNodes is not reached.
                Throw New clsKiwiError("Error loading " & FileName)
            End Try

            ParseNodes()
        Else
            ClearXML("LocalClipboardDoc")
        End If
    End Sub

    ''' <summary>
    ''' Each flag is True only for the exact value "Yes"; "No", any other text or a missing node
    ''' (default "") leave the section off without clearing its fields.
    ''' </summary>
    Private Sub ParseNodes()
        Dim WorkValue As String
        WorkValue = GetNodeValue("LocalClipboardDoc", "SaveNotifyClipboard", "")
        If WorkValue = "Yes" Then
            SaveNotifyClipboard = True
            SaveSuccess = GetNodeValue("LocalClipboardDoc", "SaveSuccess", "")
            SaveSuccessMsg = GetNodeValue("LocalClipboardDoc", "SaveSuccessMsg", "")
            SaveFail = GetNodeValue("LocalClipboardDoc", "SaveFail", "")
            SaveFailMsg = GetNodeValue("LocalClipboardDoc", "SaveFailMsg", "")
            SaveBurst = GetNodeValue("LocalClipboardDoc", "SaveBurst", "")
            SaveBurstMsg = GetNodeValue("LocalClipboardDoc", "SaveBurstMsg", "")
        Else
            SaveNotifyClipboard = False
        End If

        WorkValue = GetNodeValue("LocalClipboardDoc", "SaveWhenClipboard", "")
        If WorkValue = "Yes" Then
            SaveWhenClipboard = True
            WhenFrequency = GetNodeValue("LocalClipboardDoc", "WhenFrequency", "")
            WhenMultiplier = GetNodeValue("LocalClipboardDoc", "WhenMultiplier", "1")
            WhenNextRun = GetNodeValue("LocalClipboardDoc", "WhenNextRun", "")
            WhenDaysOfWeek = GetNodeValue("LocalClipboardDoc", "WhenDaysOfWeek", "")
            WhenDaysOfMonth = GetNodeValue("LocalClipboardDoc", "WhenDaysOfMonth", "")
            WhenCustomCalendar = GetNodeValue("LocalClipboardDoc", "WhenCustomCalendar", "")
        Else
            SaveWhenClipboard = False
        End If
        WorkValue = GetNodeValue("LocalClipboardDoc", "SaveWhereClipboard", "")
        If WorkValue = "Yes" Then
            SaveWhereClipboard = True
            WhereDestination = GetNodeValue("LocalClipboardDoc", "WhereDestination", "")
            WhereFormat = GetNodeValue("LocalClipboardDoc", "WhereFormat", "")
            ' The e-mail fields are skipped for every other destination value, so they keep their
            ' previous contents.
            If WhereDestination = "EMail" Then
                WhereTo = GetNodeValue("LocalClipboardDoc", "WhereTo", "")
                WhereCC = GetNodeValue("LocalClipboardDoc", "WhereCC", "")
                WhereBCC = GetNodeValue("LocalClipboardDoc", "WhereBCC", "")
                WhereFrom = GetNodeValue("LocalClipboardDoc", "WhereFrom", "")
                WhereSubject = GetNodeValue("LocalClipboardDoc", "WhereSubject", "")
                WhereMessage = GetNodeValue("LocalClipboardDoc", "WhereMessage", "")
            End If
        Else
            SaveWhereClipboard = False
        End If
    End Sub
    ''' <summary>
    ''' It writes the same layout ParseNodes reads. A section that is off writes only its flag, and
    ''' nothing here removes the nodes it wrote before.
    ''' </summary>
    Public Sub SaveNodes(ByVal FileName As String)
        If SaveNotifyClipboard Then
            SetNodeValue("LocalClipboardDoc", "SaveNotifyClipboard", "Yes")
            SetNodeValue("LocalClipboardDoc", "SaveSuccess", SaveSuccess)
            SetNodeValue("LocalClipboardDoc", "SaveSuccessMsg", SaveSuccessMsg)
            SetNodeValue("LocalClipboardDoc", "SaveFail", SaveFail)
            SetNodeValue("LocalClipboardDoc", "SaveFailMsg", SaveFailMsg)
            SetNodeValue("LocalClipboardDoc", "SaveBurst", SaveBurst)
            SetNodeValue("LocalClipboardDoc", "SaveBurstMsg", SaveBurstMsg)
        Else
            ' A section that is off writes an explicit "No", so it stays off when loaded again.
            SetNodeValue("LocalClipboardDoc", "SaveNotifyClipboard", "No")
        End If

        If SaveWhenClipboard Then
            SetNodeValue("LocalClipboardDoc", "SaveWhenClipboard", "Yes")
            SetNodeValue("LocalClipboardDoc", "WhenFrequency", WhenFrequency)
            SetNodeValue("LocalClipboardDoc", "WhenMultiplier", WhenMultiplier)
            SetNodeValue("LocalClipboardDoc", "WhenNextRun", WhenNextRun)
            ' Only the day list that matches the frequency text is written; "Days Of Month", for
            ' example, saves WhenDaysOfMonth alone. ParseNodes still reads all three lists.
            If WhenFrequency = "Days Of Week" Then SetNodeValue("LocalClipboardDoc", "WhenDaysOfWeek", WhenDaysOfWeek)
            If WhenFrequency = "Days Of Month" Then SetNodeValue("LocalClipboardDoc", "WhenDaysOfMonth", WhenDaysOfMonth)
            If WhenFrequency = "Custom Calendar" Then SetNodeValue("LocalClipboardDoc", "WhenCustomCalendar", WhenCustomCalendar)
        Else
            SetNodeValue("LocalClipboardDoc", "SaveWhenClipboard", "No")
        End If

        If SaveWhereClipboard Then
            SetNodeValue("LocalClipboardDoc", "SaveWhereClipboard", "Yes")
            SetNodeValue("LocalClipboardDoc", "WhereDestination", WhereDestination)
            SetNodeValue("LocalClipboardDoc", "WhereFormat", WhereFormat)
            If WhereDestination = "EMail" Then
                SetNodeValue("LocalClipboardDoc", "WhereTo", WhereTo)
                SetNodeValue("LocalClipboardDoc", "WhereCC", WhereCC)
                SetNodeValue("LocalClipboardDoc", "WhereBCC", WhereBCC)
                SetNodeValue("LocalClipboardDoc", "WhereFrom", WhereFrom)
                SetNodeValue("LocalClipboardDoc", "WhereSubject", WhereSubject)
                SetNodeValue("LocalClipboardDoc", "WhereMessage", WhereMessage)
            End If
        Else
            SetNodeValue("LocalClipboardDoc", "SaveWhereClipboard", "No")
        End If
        ' The document is saved to the given path only after all three sections are set.
        SaveFile(FileName)
    End Sub
End Class
End Namespace
