' Holds the parameter list of a Crystal Reports document in parallel arrays and moves parameter
' values between the report, plain strings, a burst string and the XML document inherited from the
' base class. LoadNamesFromDoc, or LoadNamesFromReportFile which loads the report file first, must
' run before the other methods, because it sizes the arrays and sets ParameterCount. The value
' loaders then fill ParameterValue from the report, from a name=value string, from a burst string
' or from XML. The save methods write ParameterRecord elements, keyed by a ParameterName attribute
' and an optional ScheduleID attribute, into xmlDoc and then save it to disk. TraceString collects
' a log with HTML line breaks during the name and XML loads.
Option Strict On

Imports CrystalDecisions.CrystalReports.Engine
Imports CrystalDecisions.Shared
Imports VB = Microsoft.VisualBasic
Imports System.IO
Imports System.Text 
Namespace AlraTro
Public Class clsReportParameters
    Inherits clsRecordDoc

    ''' <summary>
    ''' The arrays run in parallel, so slot k of each one describes the same parameter. Only slots
    ''' below ParameterCount are read by the loops in this class.
    ''' </summary>
    Private ParameterValue() As String
    Private ParameterName() As String
    Private ParameterType() As String
    Private ParameterReport() As String
    ''' <summary>
    ''' isMulti holds "Multi" or "Single". isRange holds the DiscreteOrRangeKind name, which
    ''' LoadValuesFromDoc compares with "DiscreteValue" and "RangeValue".
    ''' </summary>
    Private isMulti() As String
    Private isRange() As String
    Private UseCount() As Short
    ''' <summary>
    ''' Every loop in this class is bounded by ParameterCount rather than by the array length, so
    ''' slots at or above it are ignored even when they hold data.
    ''' </summary>
    Public ParameterCount As Integer
    ''' <summary>
    ''' TraceString is rebuilt at the start of LoadNamesFromDoc and of LoadValuesFromXML, so it only
    ''' holds the log of the most recent of those two calls.
    ''' </summary>
    Public TraceString As StringBuilder

    Public Function GetParameterType(ByVal Index As Integer) As String


        ' An out-of-range index gives an empty string here. The other index getters read the
        ' arrays directly, so a bad index makes them throw.
        If Index < 0 Or Index > ParameterCount - 1 Then
            GetParameterType = ""
        Else
            GetParameterType = ParameterType(Index)
        End If
    End Function

    ''' <summary>
    ''' A missing file, or any exception while loading or reading names, sets ParameterCount to 0
    ''' and is not passed to the caller. The arrays keep whatever they held before.
    ''' </summary>
    Public Sub LoadNamesFromReportFile(ByVal myDoc As CrystalDecisions.CrystalReports.Engine.ReportDocument, ByVal crFile As String)
        'Only get primary parameters (those not in sub reports with no use count

        If Not System.IO.File.Exists(crFile) Then
            ParameterCount = 0
        Else
            Try
                ' The report must be loaded before LoadNamesFromDoc runs, because that method
                ' reads the report's DataDefinition.
                myDoc.Load(crFile)
                LoadNamesFromDoc(myDoc)
            Catch e As Exception
                ParameterCount = 0
            End Try

        End If

    End Sub

    ''' <summary>
    ''' Fields that belong to subreports are skipped and the kept fields are packed from slot 0. For
    ''' example, with 5 fields where fields 1 and 3 belong to subreports, J ends at 3, slots 0 to 2
    ''' are filled, slots 3 and 4 stay Nothing, and ParameterCount becomes 3.
    ''' </summary>
    Public Sub LoadNamesFromDoc(ByVal crDoc As CrystalDecisions.CrystalReports.Engine.ReportDocument)
        'Called to interrogate a report after it is loaded.

        TraceString = New StringBuilder(1000)
        TraceString.Append("LoadNamesFromDoc</br>")
        'Only get primary parameters (those not in sub reports with no use count

        ParameterCount = crDoc.DataDefinition.ParameterFields.Count
        TraceString.Append("Parameter Count=" & ParameterCount.ToString & "</br>")

        ' With no parameters, each array is still created with indexes 0 and 1, so no array is
        ' Nothing. ParameterCount stays 0, so no loop reads these slots.
        If ParameterCount = 0 Then
            ReDim ParameterName(1)
            ReDim ParameterType(1)
            ReDim ParameterValue(1)
            ReDim ParameterReport(1)
            ReDim isMulti(1)
            ReDim isRange(1)
            ReDim UseCount(1)
        Else

            Dim sReportName As String

            ' ReDim without Preserve discards every value loaded earlier, so values must be loaded
            ' after this method, not before it.
            ReDim ParameterName(ParameterCount - 1)
            ReDim ParameterType(ParameterCount - 1)
            ReDim ParameterValue(ParameterCount - 1)
            ReDim ParameterReport(ParameterCount - 1)
            ReDim isMulti(ParameterCount - 1)
            ReDim isRange(ParameterCount - 1)
            ReDim UseCount(ParameterCount - 1)
            Dim J As Integer = 0
            Dim i As Integer
            For i = 0 To ParameterCount - 1
                TraceString.Append("Parameter (" & i.ToString & ")</br>")
                sReportName = crDoc.DataDefinition.ParameterFields(i).ReportName
                TraceString.Append("Parameter Name=" & crDoc.DataDefinition.ParameterFields(i).Name & "</br>")
                TraceString.Append("Report Name=" & sReportName & "</br>")
                ' An empty ReportName marks a field of the main report. Subreport fields are
                ' neither stored nor counted.
                If sReportName = "" Then
                    ParameterReport(J) = sReportName
                    ParameterName(J) = crDoc.DataDefinition.ParameterFields(i).Name
                    ' ValueType.ToString gives the enum member name, such as "DateField", which
                    ' LoadValuesFromDoc tests to decide on date formatting.
                    ParameterType(J) = crDoc.DataDefinition.ParameterFields(i).ValueType.ToString
                    If crDoc.DataDefinition.ParameterFields.Item(i).EnableAllowMultipleValue Then
                        isMulti(J) = "Multi"
                    Else
                        isMulti(J) = "Single"
                    End If
                    UseCount(J) = crDoc.DataDefinition.ParameterFields(i).UseCount
                    isRange(J) = crDoc.DataDefinition.ParameterFields(i).DiscreteOrRangeKind.ToString
                    TraceString.Append("Type=" & crDoc.DataDefinition.ParameterFields(i).ValueType.ToString & _
                                                                "</br>IsMulti=" & isMulti(J) & _
                                                                "</br>Use Count=" & UseCount(J) & _
                                                                "</br>Is Range=" & isRange(J) & _
                                                                "</br>Saved at position " & J.ToString & "</p>")
                    J = J + 1
                End If
            Next
            ' ParameterCount now counts only the kept main-report fields, not every field in the
            ' report.
            ParameterCount = J
            TraceString.Append("Adjusted Parameter Count=" & ParameterCount.ToString & "</br>")

        End If
    End Sub

    ''' <summary>
    ''' Values are joined with "|" and a range is written as start~end. For example, a field with
    ''' range 1 to 5 and discrete value 7 gives "1~5|7". Text already in a slot is kept in front of
    ''' the new values, so after a fresh LoadNamesFromDoc the slot holds only the report's values.
    ''' </summary>
    Public Sub LoadValuesFromDoc(ByVal crDoc As CrystalDecisions.CrystalReports.Engine.ReportDocument)
        'Called to interrogate a report after it is loaded.

        If ParameterCount = 0 Then
        Else
            Dim StartValue As String
            Dim EndValue As String

            Dim discreteParameters As CrystalDecisions.Shared.ParameterDiscreteValue
            Dim rangeParameters As CrystalDecisions.Shared.ParameterRangeValue
            Dim currentValues As CrystalDecisions.Shared.ParameterValues
            Dim sValue As String
            ' Slot i holds the i-th main-report field; subreport fields are not packed.
            Dim MainReportFields = crDoc.ParameterFields.Cast(Of CrystalDecisions.Shared.ParameterField).Where(Function(f) f.ReportName = "").ToList

            For i = 0 To ParameterCount - 1
                ' Slot i is paired with the i-th entry of the filtered list of main-report fields.
                currentValues = MainReportFields(i).CurrentValues
                ' A discrete-and-range field goes through both loops, ranges first.
                If isRange(i) <> "DiscreteValue" Then
                    For Each rangeParameters In currentValues.OfType(Of CrystalDecisions.Shared.ParameterRangeValue)
                        ' Dates are passed through InternalDateTimeFormat, so they are stored in
                        ' the format it produces rather than by the default ToString.
                        If ParameterType(i) = "DateField" Or ParameterType(i) = "DateTimeField" Then
                            StartValue = InternalDateTimeFormat(CDate(rangeParameters.StartValue))
                            EndValue = InternalDateTimeFormat(CDate(rangeParameters.EndValue))
                            sValue = StartValue & "~" & EndValue
                        Else
                            sValue = rangeParameters.StartValue.ToString & "~" & rangeParameters.EndValue.ToString

                        End If
                        ' The first value is stored as it is and later ones are appended after
                        ' "|". The VB string comparison treats Nothing the same as "", so an unset
                        ' slot also counts as empty.
                        If ParameterValue(i) = "" Then
                            ParameterValue(i) = sValue
                        Else
                            ParameterValue(i) = ParameterValue(i) & "|" & sValue
                        End If
                    Next
                End If
                If isRange(i) <> "RangeValue" Then
                    ' Any kind other than "RangeValue" goes through this discrete loop. Discrete
                    ' values 1, 2, 3 give "1|2|3".
                    For Each discreteParameters In currentValues.OfType(Of CrystalDecisions.Shared.ParameterDiscreteValue)
                        If ParameterType(i) = "DateField" Or ParameterType(i) = "DateTimeField" Then
                            StartValue = InternalDateTimeFormat(CDate(discreteParameters.Value.ToString))
                        Else
                            StartValue = discreteParameters.Value.ToString
                        End If
                        If ParameterValue(i) = "" Then
                            ParameterValue(i) = StartValue
                        Else
                            ParameterValue(i) = ParameterValue(i) & "|" & StartValue
                        End If
                    Next
                End If
                Debug.Print(ParameterValue(i))
            Next
        End If

    End Sub

    ''' <summary>
    ''' There is no bounds check, so an index outside the arrays throws. Neither ByRef argument is
    ''' changed.
    ''' </summary>
    Public Sub LoadValueByIndex(ByRef Index As Integer, ByRef ParamValue As String)
        'Loads a value
        ParameterValue(Index) = ParamValue
    End Sub

    ''' <summary>
    ''' Matching ignores case and accepts either the bare name or the Crystal form "{?Name}". For
    ''' example, "region" and "{?REGION}" both match Region. The loop does not stop at the first
    ''' match, and a name that matches nothing is ignored without error.
    ''' </summary>
    Public Sub LoadValueByName(ByRef ParamName As String, ByRef ParamValue As String)
        'Loads a value
        For w = 0 To ParameterCount - 1
            If ParameterName(w).ToLower = ParamName.ToLower _
                                Or ParamName.ToLower = "{?" & ParameterName(w).ToLower & "}" _
                            Then ParameterValue(w) = ParamValue
        Next
    End Sub

    ''' <summary>
    ''' SetSize must be called before ExtractBurst. Every slot is then overwritten with what
    ''' GetParameterValue returns for its name, including slots whose names the burst string does
    ''' not mention.
    ''' </summary>
    Public Sub LoadValuesFromBurstString(ByVal BurstString As String)
        'Distributes the burst string values to the correct parameter
        'input is string separated by characters using \0 as separator and \-1 as end of string and nested with \0

        Dim PName As String
        Dim PValue As New clsBurstParameter
        PValue.SetSize(ParameterCount)
        PValue.ExtractBurst(BurstString)

        For i As Integer = 0 To ParameterCount - 1
            PName = ParameterName(i)
            ParameterValue(i) = PValue.GetParameterValue(PName)
        Next

    End Sub

    ''' <summary>
    ''' Each line is split at its first "=", so a value may itself contain "=". For example,
    ''' "From=1" &amp; vbCrLf &amp; "To=a=b" sets From to "1" and To to "a=b". A line with no "=" or
    ''' starting with "=" is skipped. This reads the format that ParameterString writes.
    ''' </summary>
    Public Sub LoadValueFromString(ByVal ParameterString As String)
        'Loads the parameter collection using a string where each parameter
        'is separated by crlf and contains the name = value pair

        Dim nIndex As Integer
        Dim sName As String
        Dim sValue As String

        For Each sPair As String In Split(ParameterString, vbCrLf)
            If sPair <> "" Then
                nIndex = sPair.IndexOf("=")
                If nIndex > 0 Then
                    sName = sPair.Substring(0, nIndex)
                    sValue = sPair.Substring(nIndex + 1)
                    LoadValueByName(sName, sValue)
                End If
            End If
        Next


    End Sub

    Public Function GetParameterName(ByVal Index As Integer) As String
        'Return a value
        GetParameterName = ParameterName(Index)
    End Function

    ''' <summary>
    ''' The name match is exact and case-sensitive, unlike LoadValueByName. It returns the first
    ''' matching slot, or -1 when none matches.
    ''' </summary>
    Public Function GetParameterIndex(ByVal ParmName As String) As Integer
        'Find a matching index
        For w = 0 To ParameterCount - 1
            If ParameterName(w) = ParmName And ParameterReport(w) = "" Then
                GetParameterIndex = w
                Exit Function
            End If
        Next w
        GetParameterIndex = -1
    End Function

    Public Function GetParameterIsMulti(ByVal Index As Integer) As String
        'Return a value
        GetParameterIsMulti = isMulti(Index)
    End Function

    Public Function GetParameterIsRange(ByVal Index As Integer) As String
        'Return a value
        GetParameterIsRange = isRange(Index)
    End Function

    Public Function GetParameterUseCount(ByVal Index As Integer) As Short
        'Return a value
        GetParameterUseCount = UseCount(Index)
    End Function

    Public Function GetParameterReport(ByVal Index As Integer) As String
        'Return a value
        GetParameterReport = ParameterReport(Index)
    End Function

    ''' <summary>
    ''' An unset slot returns Nothing here, while GetValuebyName returns "" for the same slot.
    ''' </summary>
    Public Function GetValuebyIndex(ByRef Index As Integer) As String
        'Returns the value based on the index


        GetValuebyIndex = ParameterValue(Index)

    End Function

    ''' <summary>
    ''' Matching is case-sensitive. An unknown name and a slot holding Nothing both give "".
    ''' </summary>
    Public Function GetValuebyName(ByRef ParmName As String) As String
        'Return a value

        For w = 0 To ParameterCount - 1
            If ParameterName(w) = ParmName And ParameterReport(w) = "" Then
                If ParameterValue(w) Is Nothing Then
                    GetValuebyName = ""
                Else
                    GetValuebyName = ParameterValue(w)
                End If
                Exit Function
            End If
        Next w
        GetValuebyName = ""

    End Function

    ''' <summary>
    ''' If the file is missing, ClearXML runs and the current values are left unchanged. Otherwise
    ''' every slot is replaced by the stored value for its name, or by "" when no matching record
    ''' exists.
    ''' </summary>
    Public Sub LoadValuesFromXML(ByVal xmlFile As String, ByVal RootNode As String, ByVal ItemId As String)
        'Load values Filename = UserName.xml
        'ScheduleID is empty for dialog values
        'GroupID needed for Schedule values
        TraceString = New StringBuilder(1000)
        TraceString.Append("LoadValuesFromXML</br>")

        If Not System.IO.File.Exists(xmlFile) Then
            ClearXML(RootNode)
        Else
            LoadDoc(xmlFile, RootNode)
            TraceString.Append("XML DocumentLoaded=" & xmlFile & "</br>")

            For i As Integer = 0 To ParameterCount - 1
                ' With an empty ItemId, GetParameterField searches "Parameter" elements. Otherwise
                ' it searches "ParameterRecord" elements that carry that ScheduleID.
                ParameterValue(i) = GetParameterValue(ParameterName(i), ItemId)
                TraceString.Append("Parameter " & i.ToString & " loaded with " & ParameterValue(i) & "</br>")
            Next

        End If
        TraceString.Append("LoadValuesFromXML completed</br>")
    End Sub

    ''' <summary>
    ''' Slots with empty values are left out. For example, From="1", To="" and Sort="A" give
    ''' "From=1" &amp; vbCrLf &amp; "Sort=A", which LoadValueFromString can read back.
    ''' </summary>
    Public Function ParameterString() As String
        'Returns a string of parameter values where each parameter is separated by vbcrlf


        ParameterString = ""
        If ParameterCount = 0 Then Return ""

        For i As Integer = 0 To ParameterCount - 1
            If ParameterValue(i) <> "" Then
                If ParameterString = "" Then
                    ParameterString = ParameterName(i) & "=" & ParameterValue(i)
                Else
                    ParameterString = ParameterString & vbCrLf & ParameterName(i) & "=" & ParameterValue(i)
                End If
            End If
        Next
    End Function


    ''' <summary>
    ''' The method starts from the existing file, or from XMLHeader when there is no file. It writes
    ''' only main-report parameters whose UseCount is above zero, then saves the whole document once
    ''' at the end.
    ''' </summary>
    Public Sub SaveAllParametersInDoc(ByVal xFile As String, ByVal RootName As String, ByVal Id As String)
        'Saves all parameter values to xml
        'this is only for parameters entered by a user
        'report/job parameters are handled elsewhere.

        If ParameterCount = 0 Then Exit Sub

        xmlDoc = New System.Xml.XmlDocument
        ' With no resolver set, Load does not fetch external DTDs or entities referenced by the
        ' file.
        xmlDoc.XmlResolver = Nothing
        If System.IO.File.Exists(xFile) Then
            xmlDoc.Load(xFile)
        Else
            xmlDoc.LoadXml(XMLHeader(xFile, RootName))
        End If
        For i As Integer = 0 To ParameterCount - 1
            If ParameterReport(i) = "" And UseCount(i) > 0 Then SaveParameterNode(Id, ParameterName(i), ParameterValue(i), RootName)
        Next

        xmlDoc.Save(xFile)

    End Sub

    ''' <summary>
    ''' The method does nothing when the value is unchanged, and it handles only the first slot with
    ''' a matching name. It uses the inherited xmlDoc and RootNode, so a document must already be
    ''' loaded. An empty xmlFile defaults to parameters.xml in SharedFolder.
    ''' </summary>
    Public Sub SaveParameterName(ByVal ScheduleID As String, _
                                    ByVal ParmName As String, _
                                    ByVal sValue As String)

        'Save a record

        For w = 0 To ParameterCount - 1
            If ParameterName(w) = ParmName Then
                If ParameterValue(w) = sValue Then
                    Exit Sub
                Else
                    ParameterValue(w) = sValue
                    SaveParameterNode(ScheduleID, ParameterName(w), sValue, RootNode)
                    If xmlFile = "" Then xmlFile = SharedFolder() & "parameters.xml"
                    xmlDoc.Save(xmlFile)
                    Exit Sub
                End If

            End If
        Next

    End Sub

    ''' <summary>
    ''' The method updates the ParameterValue child of a matching record, or adds that child if it
    ''' is missing. If no record matches, it appends a new ParameterRecord. It only changes xmlDoc
    ''' in memory, so the caller must save the document. A missing root node raises clsKiwiError.
    ''' </summary>
    Public Sub SaveParameterNode(ByVal ScheduleID As String, _
                                    ByVal ParmName As String, _
                                    ByVal sValue As String, _
                                    ByVal RootNode As String)

        Dim ScheduleMatch As Boolean
        Dim ParameterNameMatch As Boolean
        Dim xBaseNode As System.Xml.XmlNode = xmlDoc.SelectSingleNode(RootNode)
        If xBaseNode Is Nothing Then
            Throw New clsKiwiError("Missing Base Document=" & RootNode)
        End If

        For Each xReportNode As System.Xml.XmlNode In xBaseNode.ChildNodes
            If xReportNode.Name = "ParameterRecord" Then
                ScheduleMatch = False
                ParameterNameMatch = False
                For Each xAttribute As System.Xml.XmlAttribute In xReportNode.Attributes
                    If xAttribute.Name = "ParameterName" And _
                            xAttribute.Value = ParmName Then
                        'must all match
                        ParameterNameMatch = True
                    End If

                    ' When ScheduleID is empty, every attribute sets ScheduleMatch, so the
                    ' parameter name alone decides the match.
                    If ScheduleID = "" Then
                        ScheduleMatch = True
                    Else
                        If xAttribute.Name = "ScheduleID" And _
                        xAttribute.Value = ScheduleID Then ScheduleMatch = True
                    End If
                    'replace value
                    If ScheduleMatch And ParameterNameMatch Then
                        ' Both flags are checked after each attribute, so a match is found as soon
                        ' as both attributes have been seen, in either order.
                        For Each xElement As System.Xml.XmlNode In xReportNode.ChildNodes
                            If xElement.Name = "ParameterValue" Then
                                xElement.InnerText = sValue
                                Exit Sub
                            End If
                        Next
                        'did not find value so add it
                        AddXMLElement(xmlDoc, xReportNode, "ParameterValue", sValue)
                        Exit Sub
                    End If
                Next
            End If
        Next

        'Attribute not found, add it to contents
        'type, range, multi, count

        Dim xNewNode As System.Xml.XmlElement = xmlDoc.CreateElement("ParameterRecord")
        Dim xAttNode As System.Xml.XmlAttribute

        'Add the child node to the reports node

        xAttNode = xmlDoc.CreateAttribute("ParameterName")
        xAttNode.Value = ParmName
        xNewNode.SetAttributeNode(xAttNode)

        ' A record created without a ScheduleID has no ScheduleID attribute at all, rather than an
        ' empty one.
        If ScheduleID <> "" Then
            xAttNode = xmlDoc.CreateAttribute("ScheduleID")
            xAttNode.Value = ScheduleID
            xNewNode.SetAttributeNode(xAttNode)
        End If

        Dim xChildNode As System.Xml.XmlNode = xBaseNode.AppendChild(xNewNode)

        'Child node has been added, now add details

        AddXMLElement(xmlDoc, xChildNode, "ParameterValue", sValue)

        ' The metadata is copied from the first slot with this name. A name that is not a known
        ' slot gets a record holding only ParameterValue.
        For w = 0 To ParameterCount - 1
            If ParameterName(w) = ParmName Then
                AddXMLElement(xmlDoc, xChildNode, "ParameterType", ParameterType(w))
                AddXMLElement(xmlDoc, xChildNode, "MultiValue", isMulti(w))
                AddXMLElement(xmlDoc, xChildNode, "RangeType", isRange(w))
                AddXMLElement(xmlDoc, xChildNode, "UseCount", UseCount(w).ToString)

                Exit Sub
            End If
        Next
    End Sub

    Public Function GetParameterValue(ByVal ParameterName As String, _
                                        ByVal ScheduleID As String) As String
        Return GetParameterField(ParameterName, ScheduleID, "ParameterValue")
    End Function

    ''' <summary>
    ''' There are two modes. With an empty ScheduleID, it returns the whole InnerText of the first
    ''' "Parameter" element whose ParameterName matches, and sField is not used. Otherwise it needs
    ''' both attributes to match on a "ParameterRecord" element and returns the text of its child
    ''' named sField. For example, ScheduleID "12" with sField "UseCount" returns the UseCount text
    ''' of that record. Without a match it returns "".
    ''' </summary>
    Public Function GetParameterField(ByVal ParameterName As String, _
                                        ByVal ScheduleID As String, _
                                        ByVal sField As String) As String
        'Get parameter Value if scheduleID or return ""

        Dim ScheduleMatch As Boolean
        Dim ParameterNameMatch As Boolean

        Dim parmList As Xml.XmlNodeList
        If ScheduleID = "" Then
            parmList = xmlDoc.GetElementsByTagName("Parameter")
        Else
            parmList = xmlDoc.GetElementsByTagName("ParameterRecord")
        End If

        If parmList Is Nothing Then Return ""

        For Each xReportNode As System.Xml.XmlNode In parmList
            ScheduleMatch = False
            ParameterNameMatch = False
            For Each xAttribute As System.Xml.XmlAttribute In xReportNode.Attributes
                If xAttribute.Name = "ParameterName" And xAttribute.Value = ParameterName Then ParameterNameMatch = True
                If xAttribute.Name = "ScheduleID" And xAttribute.Value = ScheduleID Then ScheduleMatch = True
                If ParameterNameMatch And ScheduleID = "" Then
                    'matches a parameter selected by the user 
                    Return xReportNode.InnerText
                End If
                If ScheduleMatch And ParameterNameMatch Then
                    For Each xElement As System.Xml.XmlNode In xReportNode.ChildNodes
                        If xElement.Name = sField Then
                            Return xElement.InnerText
                        End If
                    Next
                End If
            Next

        Next
        Return ""

    End Function

    ''' <summary>
    ''' Each removal restarts the scan from the root, because removing a node changes the ChildNodes
    ''' collection being enumerated. The loop ends after a full pass finds no match. The inherited
    ''' xmlFile is saved only if at least one record was removed.
    ''' </summary>
    Public Sub RemoveParametersFromReport(ByVal RootID As String, ByVal ScheduleID As String)
        'Removes the record

        Dim recNo As Integer = 0

        Dim moreNodes As Boolean = True
        Dim xReport As System.Xml.XmlNode
        Do While moreNodes
            xReport = xmlDoc.SelectSingleNode(RootID)
            If xReport Is Nothing Then Exit Do
            If xReport.ChildNodes.Count = 0 Then Exit Do

            For Each xElement As System.Xml.XmlNode In xReport.ChildNodes
                For Each xAttribute As System.Xml.XmlAttribute In xElement.Attributes
                    If xAttribute.Name = "ScheduleID" And _
                        xAttribute.Value = ScheduleID Then
                        xReport.RemoveChild(xElement)
                        recNo = recNo + 1
                        GoTo nextLoop
                    End If
                Next
            Next
            ' This line is reached only when a complete pass over the children found no record to
            ' remove.
            moreNodes = False
nextLoop:
        Loop
        If recNo > 0 Then
            xmlDoc.Save(xmlFile)
        End If
    End Sub

    ''' <summary>
    ''' The method only touches records whose ScheduleID is one of the group members and whose name
    ''' matches a main-report slot with a non-empty value; the matching ParameterValue children are
    ''' overwritten. The group members are fetched before the ParameterCount check. The file in
    ''' SharedFolder is saved even when nothing changed.
    ''' </summary>
    Public Sub ApplyWorkGroupValue(ByVal WorkGroup As String)
        'This applies the values in work group parameter to all users with the group


        'Retreive the group members
        Dim sGroupMembers() As String = GetWorkGroupMembers(WorkGroup)

        If ParameterCount = 0 Then Exit Sub

        Dim sScheduleID As String
        Dim ParmName As String
        Dim GroupMember As Boolean
        Dim BaseFound As Boolean
        Dim sValue As String
        Dim sReport As String

        Dim parmList As Xml.XmlNodeList
        parmList = xmlDoc.GetElementsByTagName("ParameterRecord")
        If parmList Is Nothing Then Exit Sub

        For Each xReportNode As System.Xml.XmlNode In parmList
            sScheduleID = ""
            ParmName = ""
            GroupMember = False
            BaseFound = False
            sValue = ""
            sReport = ""
            For Each xAttribute As System.Xml.XmlAttribute In xReportNode.Attributes
                If xAttribute.Name = "ParameterName" Then ParmName = xAttribute.Value
                If xAttribute.Name = "ScheduleID" Then sScheduleID = xAttribute.Value
            Next
            For i = 0 To ParameterCount - 1
                If ParmName = ParameterName(i) Then
                    BaseFound = True
                    sValue = ParameterValue(i)
                    sReport = ParameterReport(i)
                    Exit For
                End If
            Next

            If BaseFound And sValue <> "" And sReport = "" Then

                ' An empty member array has an upper bound of -1, so this loop is skipped and no
                ' record counts as a group member.
                For j As Integer = 0 To UBound(sGroupMembers)
                    If sScheduleID = sGroupMembers(j) Then
                        GroupMember = True
                        Exit For
                    End If
                Next

                If GroupMember Then
                    'replace dialog value
                    For Each xElement As System.Xml.XmlNode In xReportNode.ChildNodes
                        If xElement.Name = "ParameterValue" Then
                            xElement.InnerText = sValue
                        End If
                    Next
                End If
            End If
        Next

        xmlDoc.Save(SharedFolder() & "parameters.xml")
        Return

    End Sub

    ''' <summary>
    ''' For each parameter, including subreport ones, the method looks up a "&lt;Name&gt;.prm" file
    ''' with SearchTree. Each line that is not empty and does not start with "%" becomes a default
    ''' value, and a tab separates the value from its description. For example, "NZ" &amp; vbTab
    ''' &amp; "New Zealand" adds "NZ" described as "New Zealand". Defaults are cleared only when a
    ''' file is found, and any error skips that parameter only.
    ''' </summary>
    Public Sub LoadDefaults(ByRef crDoc As ReportDocument, ByVal ReportFolder As String)
        'Rebuild default parameter values if needed from the tree


        If crDoc.ParameterFields.Count = 0 Then Exit Sub
        Dim sLine As String
        For Each oParameter As ParameterField In crDoc.ParameterFields
            Dim sFile As String = SearchTree(ReportFolder & "\" & oParameter.Name & ".prm")
            Try
                If Not sFile = "" Then
                    Dim defValues As String() = IO.File.ReadAllLines(sFile)
                    oParameter.DefaultValues.Clear()

                    ' Index follows the position of the value just added, so Item(Index) addresses
                    ' it. It starts at -1 so the first added value is 0.
                    Dim Index As Integer = -1
                    For Each sLine In defValues
                        If Not sLine.StartsWith("%") And Not sLine = "" Then
                            Index = Index + 1
                            Dim iPlace As Integer = sLine.IndexOf(vbTab)
                            If iPlace < 0 Then
                                oParameter.DefaultValues.AddValue(sLine)

                            Else
                                oParameter.DefaultValues.AddValue( _
                                    sLine.Substring(0, iPlace))
                                oParameter.DefaultValues.Item(Index).Description = sLine.Substring(iPlace + 1)
                            End If
                        End If
                    Next
                End If

            Catch ex As Exception
                'do nothing, skip default values
            End Try
        Next

    End Sub

    ''' <summary>
    ''' The method tests the file name in each folder from the root down to the given folder and
    ''' returns the first path that exists, so shallower copies win. For example,
    ''' "C:\Reports\Sales\X.prm" tests "C:\X.prm", then "C:\Reports\X.prm", then
    ''' "C:\Reports\Sales\X.prm". It returns "" when no copy is found or when the name contains "|".
    ''' </summary>
    Public Function SearchTree(ByVal FileName As String) As String
        'Get the name(s) of the run file or report


        If FileName = "" Then Return ""

        If FileName.IndexOf("|") >= 0 Then Return ""

        Dim iPlace1, iPlace2 As Integer
        Dim sFolders() As String
        Dim FromRoot As String
        ' For a UNC path, the search starts at "\\server" and never tests the server level alone.
        ' For example, "\\srv\share\dir\X.prm" tests "\\srv\share\X.prm" and then
        ' "\\srv\share\dir\X.prm".
        If FileName.Substring(0, 2) = "\\" Then
            'folder is entered as \\z:\folder\folder\file.ext
            'result should be \\server\sharedfolder
            iPlace1 = FileName.IndexOf("\", 3)
            'find next \
            iPlace2 = FileName.IndexOf("\", iPlace1 + 1)
            sFolders = Split(FileName.Substring(iPlace1 + 1), "\")
            FromRoot = FileName.Substring(0, iPlace1)
        Else
            sFolders = Split(FileName, "\")
            FromRoot = ""
        End If
        Dim TestName As String
        Dim SearchPath As String = Path.GetFileName(FileName)
        ' The last segment is the file name itself, so the loop stops one short of UBound.
        For i As Integer = 0 To UBound(sFolders) - 1
            If FromRoot = "" Then
                FromRoot = sFolders(i)
            Else
                FromRoot = FromRoot & "\" & sFolders(i)
            End If
            TestName = FromRoot & "\" & SearchPath
            If File.Exists(TestName) Then
                Return TestName
            End If
        Next
        Return ""
    End Function
End Class
End Namespace
