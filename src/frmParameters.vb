' Lets a user view and edit the stored parameter values of one scheduled report item.
' LoadScheduleFile takes the report document and a schedule ID and reads the item's name, file and
' workgroup from schedule.xml. RefreshForm then builds a parameter set from the report's parameter
' names plus the values saved in parameters.xml, and lists the parameters. Selecting a list entry
' first writes the controls back for the previously shown entry (SaveFields) and then loads the
' new one (ShowFields), so CurrentIndex tracks the entry whose values the controls hold. Each
' value is stored as one string: a plain value, "from~to" for ranges, or "a|b|c" for multi-value
' lists, with dates built by BuildDateField from a combo choice, a picker date and an offset
' number.
Imports CrystalDecisions.CrystalReports.Engine

Public Class frmParameters
    ''' <summary>
    ''' Position in lbParameters of the entry whose values the controls currently show; -1 means
    ''' none, so the next selection change has nothing to save.
    ''' </summary>
    Dim CurrentIndex As Integer
    ''' <summary>
    ''' Index of the element of the pipe-separated list in txtMulti that txtParameter is editing; -1
    ''' means no element is being edited, and SaveMultiValue then leaves txtMulti unchanged.
    ''' </summary>
    Private CurrentMulti As Integer
    ''' <summary>
    ''' Parameter set for the current schedule item, replaced with a fresh instance on every
    ''' RefreshForm.
    ''' </summary>
    Dim xParm As AlraTro.clsReportParameters
    ''' <summary>
    ''' Report document supplied by the caller; RefreshForm reads the parameter names from it.
    ''' </summary>
    Dim prmCRDoc As ReportDocument

    ''' <summary>
    ''' Call this before the form is used, because RefreshForm reads lFileName and lScheduleID,
    ''' which LoadScheduleItem fills. CurrentIndex is reset to -1 so the selection RefreshForm makes
    ''' does not try to save controls for a stale index.
    ''' </summary>
    Public Sub LoadScheduleFile(ByRef myCRDoc As ReportDocument, ByVal ItemID As String)
        prmCRDoc = myCRDoc
        LoadScheduleItem(ItemID)
        CurrentIndex = -1
        RefreshForm()
    End Sub

    ''' <summary>
    ''' Looks up the row whose ScheduleID equals ItemId in schedule.xml under the shared folder and
    ''' copies its name, file and workgroup into the labels, with an empty string as the default for
    ''' a missing field. The workgroup copy button is shown only when the item has a workgroup.
    ''' </summary>
    Public Sub LoadScheduleItem(ByVal ItemId As String)
        Dim xDoc As New AlraTro.clsScheduleDoc
        xDoc.LoadDoc(AlraTro.AlraTroShared.SharedFolder() & "schedule.xml", "Schedule")
        lScheduleID.Text = ItemId
        lScheduleName.Text = xDoc.GetField("ScheduleID", ItemId, "ScheduleName", "")
        lFileName.Text = xDoc.GetField("ScheduleID", ItemId, "ScheduleFile", "")
        lWorkGroup.Text = xDoc.GetField("ScheduleID", ItemId, "WorkGroup", "")
        If lWorkGroup.Text = "" Then
            Me.btnWorkGroup.Visible = False
        Else
            Me.btnWorkGroup.Visible = True
        End If
        Me.Text = "Schedule Parameters for Item " & ItemId
    End Sub

    Private Sub btnGo_Click(ByVal sender As System.Object, ByVal e As System.EventArgs)
    End Sub

    ''' <summary>
    ''' Fills cmb for a boolean parameter and preselects True;
    ''' cmbParameterValues_SelectedIndexChanged ignores True and False, so reusing the date combo
    ''' this way triggers no date handling.
    ''' </summary>
    Private Sub LoadBooleanCombo(ByVal cmb As ComboBox)
        cmb.Items.Clear()
        cmb.Items.Add("True")
        cmb.Items.Add("False")
        cmb.SelectedIndex = 0
        cmb.Visible = True
    End Sub

    ''' <summary>
    ''' Rebuilds a date choice list: "Calendar" (a fixed date in the picker), then entries for the
    ''' period family named by Period, then five family names that reload the list for that family
    ''' when picked. "Running" or "RunningQuarter" gives running-quarter entries, "Quarter" gives
    ''' quarter entries with their own year suffix, and any other text is appended to day, week,
    ''' month and year entries, e.g. Period "LastYear" gives "Month End LastYear".
    ''' </summary>
    Private Sub LoadDateCombo(ByVal cmb As ComboBox, ByVal Period As String, _
            ByVal PreviousValue As String)

        cmb.Items.Clear()
        cmb.Items.Add("Calendar")
        If Period = "Running" Or Period = "RunningQuarter" Then
            cmb.Items.Add("PreviousRunningQtr Start")
            cmb.Items.Add("PreviousRunningQtr End")
            cmb.Items.Add("CurrentRunningQtr Start")
            cmb.Items.Add("CurrentRunningQtr End")
            cmb.Items.Add("NextRunningQtr Start")
            cmb.Items.Add("NextRunningQtr End")
        Else
            If Not Period = "Quarter" Then
                cmb.Items.Add("Today " & Period)
                cmb.Items.Add("Week Start " & Period)
                cmb.Items.Add("Week End " & Period)
                cmb.Items.Add("Month Start " & Period)
                cmb.Items.Add("Month End " & Period)
                cmb.Items.Add("PreviousMonth Start " & Period)
                cmb.Items.Add("PreviousMonth End " & Period)
                cmb.Items.Add("NextMonth Start " & Period)
                cmb.Items.Add("NextMonth End " & Period)
                cmb.Items.Add("Calendar Year Start " & Period)
                cmb.Items.Add("Calendar Year End " & Period)
                cmb.Items.Add("Financial Year Start " & Period)
                cmb.Items.Add("Financial Year End " & Period)
            Else
                cmb.Items.Add("Quarter Start ThisYear")
                cmb.Items.Add("Quarter End ThisYear")
                cmb.Items.Add("PreviousQuarter Start ThisYear")
                cmb.Items.Add("PreviousQuarter End ThisYear")
                cmb.Items.Add("NextQuarter Start ThisYear")
                cmb.Items.Add("NextQuarter End ThisYear")
                cmb.Items.Add("Quarter Start LastYear")
                cmb.Items.Add("Quarter End LastYear")
                cmb.Items.Add("PreviousQuarter Start LastYear")
                cmb.Items.Add("PreviousQuarter End LastYear")
                cmb.Items.Add("NextQuarter Start LastYear")
                cmb.Items.Add("NextQuarter End LastYear")
                cmb.Items.Add("Quarter Start NextYear")
                cmb.Items.Add("Quarter End NextYear")
                cmb.Items.Add("PreviousQuarter Start NextYear")
                cmb.Items.Add("PreviousQuarter End NextYear")
                cmb.Items.Add("NextQuarter Start NextYear")
                cmb.Items.Add("NextQuarter End NextYear")
                cmb.Items.Add("FirstQuarter Start ThisYear")
                cmb.Items.Add("FirstQuarter End ThisYear")
                cmb.Items.Add("SecondQuarter Start ThisYear")
                cmb.Items.Add("SecondQuarter End ThisYear")
                cmb.Items.Add("ThirdQuarter Start ThisYear")
                cmb.Items.Add("ThirdQuarter End ThisYear")
                cmb.Items.Add("FourthQuarter Start ThisYear")
                cmb.Items.Add("FourthQuarter End ThisYear")
            End If
        End If
        cmb.Items.Add("ThisYear")
        cmb.Items.Add("NextYear")
        cmb.Items.Add("LastYear")
        cmb.Items.Add("Quarter")
        cmb.Items.Add("RunningQuarter")

        ' With no stored value, index 1 selects the first family entry, e.g. "Today ThisYear" or
        ' "PreviousRunningQtr Start". A stored fixed date selects Calendar, and any other value
        ' selects the entry GetDateField extracts from it. Each selection raises the combo's
        ' SelectedIndexChanged handler.
        If PreviousValue = "" Then
            cmb.SelectedIndex = 1
        Else
            If AlraTro.AlraTroShared.IsInternalDateFormat(PreviousValue) _
                    Or AlraTro.AlraTroShared.IsInternalDateTimeFormat(PreviousValue) Then
                cmb.SelectedItem = "Calendar"
            Else
                cmb.SelectedItem = AlraTro.AlraTroShared.GetDateField(PreviousValue)
            End If
        End If
    End Sub

    Private Sub btnRefresh_Click(ByVal sender As System.Object, ByVal e As System.EventArgs) Handles btnRefresh.Click
        RefreshForm()
    End Sub
    ''' <summary>
    ''' Rebuilds the parameter set from scratch: names come from the report first, then the saved
    ''' values for this schedule ID are loaded from parameters.xml. Unsaved edits to the shown entry
    ''' are not written, because clearing the list makes SaveFields stop at its range check.
    ''' </summary>
    Private Sub RefreshForm()
        xParm = New AlraTro.clsReportParameters
        Me.Cursor = Cursors.WaitCursor
        xParm.LoadNamesFromReportFile(prmCRDoc, lFileName.Text)
        xParm.LoadValuesFromXML(AlraTro.AlraTroShared.SharedFolder _
            & "parameters.xml", "ScheduleParameterDoc", lScheduleID.Text)
        HideControls()
        If xParm.ParameterCount = 0 Then
            Me.Cursor = Cursors.Default
            MsgBox("No Parameters in that report")
            Exit Sub
        End If
        lbParameters.Items.Clear()
        Dim i As Integer
        ' Only parameters whose GetParameterReport is empty are listed, so list positions need not
        ' match xParm indexes; for that reason the other methods look parameters up by name.
        For i = 0 To xParm.ParameterCount - 1
            If xParm.GetParameterReport(i) = "" Then
                lbParameters.Items.Add(xParm.GetParameterName(i))
            End If
        Next
        Me.Cursor = Cursors.Default
        If lbParameters.Items.Count > 0 Then
            CurrentMulti = -1
            ' Setting SelectedIndex raises lbParameters_SelectedIndexChanged, which shows the
            ' first entry.
            lbParameters.SelectedIndex = 0
        Else
            MsgBox("No Active Parameters in that report")
        End If

    End Sub

    ''' <summary>
    ''' Hides every value editor, so only the ones ShowFields turns on for the selected parameter's
    ''' type end up visible.
    ''' </summary>
    Private Sub HideControls()
        btnNewMulti.Visible = False
        udMulti.Visible = False
        txtMulti.Visible = False
        udDate.Visible = False
        udDateTo.Visible = False
        txtParameter.Visible = False
        txtParameterTo.Visible = False
        dtpParameter.Visible = False
        dtpParameterTo.Visible = False
        cmbParameterValues.Visible = False
        cmbParameterValuesTo.Visible = False
        lbRange.Visible = False
    End Sub

    Private Sub btnExit_Click(ByVal sender As System.Object, ByVal e As System.EventArgs) Handles btnExit.Click
        Me.Close()
    End Sub

    Private Sub lbParameters_SelectedIndexChanged(ByVal sender As System.Object, ByVal e As System.EventArgs) Handles lbParameters.SelectedIndexChanged
        ' Saving has to happen before CurrentIndex moves on: SaveFields reads CurrentIndex and the
        ' controls, and both still describe the previously selected entry.
        If Not CurrentIndex < 0 Then
            SaveFields()
        End If
        CurrentIndex = lbParameters.SelectedIndex
        ' A cleared list raises this with nothing selected.
        If CurrentIndex < 0 Then Exit Sub
        ShowFields()
    End Sub

    ''' <summary>
    ''' Encodes the controls' contents into one string for the entry at CurrentIndex and passes it
    ''' to SaveParameterName under the schedule ID. A parameter type not matched by the cases below
    ''' saves nothing.
    ''' </summary>
    Private Sub SaveFields()
        Dim p As String
        Dim FromDate As String
        Dim ToDate As String
        Dim FromDateTime As String
        Dim ToDateTime As String
        Dim type As String
        Dim i As Integer
        Dim pName As String
        ' Stops on an index left over after the list was cleared, as happens during RefreshForm.
        If CurrentIndex >= lbParameters.Items.Count Then Exit Sub
        pName = lbParameters.Items(CurrentIndex).ToString
        i = xParm.GetParameterIndex(pName)
        If i < 0 Then
            'No longer a parameter!
            Exit Sub
        End If
        ' For a multi-value parameter the element being edited is folded into txtMulti first, then
        ' the whole pipe list is saved, e.g. "a|b|c".
        If xParm.GetParameterIsMulti(i) = "Multi" Then
            SaveMultiValue()
            xParm.SaveParameterName(lScheduleID.Text, pName, txtMulti.Text)
            Exit Sub
        End If
        ' Any range kind other than DiscreteValue is saved as start~end, e.g. 5 and 10 give
        ' "5~10"; a BooleanField range matches no case and saves nothing.
        If xParm.GetParameterIsRange(i) <> "DiscreteValue" Then
            'Here for range fields
            Select Case xParm.GetParameterType(i)
                'Multi: value1|value2|value3
                'Range: value1~value2
            Case "StringField", _
                    "NumberField", "CurrencyField"
                'Here for a simple Range Field
                xParm.SaveParameterName(lScheduleID.Text, pName, _
                    txtParameter.Text & "~" & txtParameterTo.Text)
            ' BuildDateField combines the combo choice, the picker date and the offset; the last
            ' argument is False for date-only values and True for date-time values.
            Case "DateField"
                FromDate = AlraTro.AlraTroShared.BuildDateField(cmbParameterValues.Text, _
                    dtpParameter.Value, udDate.Value, False)
                ToDate = AlraTro.AlraTroShared.BuildDateField(cmbParameterValuesTo.Text, _
                    dtpParameterTo.Value, udDateTo.Value, False)
                xParm.SaveParameterName(lScheduleID.Text, pName, FromDate & "~" & ToDate)
            Case "DateTimeField"
                FromDateTime = AlraTro.AlraTroShared.BuildDateField(cmbParameterValues.Text, _
                    dtpParameter.Value, udDate.Value, True)
                ToDateTime = AlraTro.AlraTroShared.BuildDateField(cmbParameterValuesTo.Text, _
                    dtpParameterTo.Value, udDateTo.Value, True)
                xParm.SaveParameterName(lScheduleID.Text, pName, FromDateTime & "~" & ToDateTime)
            End Select
            Exit Sub
        End If
        'Here to save single values
        type = xParm.GetParameterType(i)
        Select Case type
            Case "StringField", "NumberField", "CurrencyField"
                xParm.SaveParameterName(lScheduleID.Text, pName, _
                    txtParameter.Text)
            Case "DateField"
                p = AlraTro.AlraTroShared.BuildDateField(cmbParameterValues.Text, _
                    dtpParameter.Value, udDate.Value, False)
                xParm.SaveParameterName(lScheduleID.Text, pName, p)
            Case "DateTimeField"
                p = AlraTro.AlraTroShared.BuildDateField(cmbParameterValues.Text, _
                    dtpParameter.Value, udDate.Value, True)
                xParm.SaveParameterName(lScheduleID.Text, pName, p)
            ' Stores the combo text, "True" or "False".
            Case "BooleanField"
                xParm.SaveParameterName(lScheduleID.Text, pName, cmbParameterValues.Text)
        End Select
    End Sub

    ''' <summary>
    ''' Sets up the editors for the selected parameter from its stored value. Multi-value parameters
    ''' use txtMulti for the whole list and txtParameter for one element. Ranges are split, with the
    ''' end going into the *To controls and the start into the main controls, which the shared type
    ''' switch at the end then fills.
    ''' </summary>
    Private Sub ShowFields()
        Dim pName As String = lbParameters.SelectedItem.ToString
        Dim Value As String
        Dim ValueTo As String
        Dim i As Integer
        Dim type As String
        Dim adj As Integer
        Dim Max As Integer = 10
        Dim Min As Integer = -10
        Dim MinString, MaxString As String
        ' Optional per-user bounds for the offset spinners. When a setting is absent the spinners
        ' keep their current bounds and the Min and Max defaults go unused. CInt throws if a
        ' setting is not numeric.
        MinString = AlraTro.AlraTroShared.GetUserReg("Software\AlraTro\Explorer\System", _
                "DateFieldMinAdjustment")
        If Not MinString = "" Then
            Min = CInt(MinString)
            udDateTo.Minimum = Min
            udDate.Minimum = Min
        End If
        MaxString = AlraTro.AlraTroShared.GetUserReg("Software\AlraTro\Explorer\System", _
                "DateFieldMaxAdjustment")
        If Not MaxString = "" Then
            Max = CInt(MaxString)
            udDateTo.Maximum = Max
            udDate.Maximum = Max
        End If
        ' The value is fetched by name because list positions differ from parameter indexes.
        Value = xParm.GetValuebyName(pName)
        i = xParm.GetParameterIndex(pName)
        If i < 0 Then 'No longer a parameter
            Exit Sub
        End If

        If xParm.GetParameterIsMulti(i) = "Multi" Then
            cmbParameterValues.Visible = False
            btnNewMulti.Visible = True
            udMulti.Visible = True
            txtMulti.Text = xParm.GetValuebyIndex(i)
            txtMulti.Visible = True
            ' No element of the new list is being edited until ShowMultiValue picks one.
            CurrentMulti = -1
            ' Changing udMulti.Value raises udMulti_ValueChanged. With CurrentMulti at -1,
            ' SaveMultiValue returns 0 there, so the previous parameter's element text is not
            ' written into this new list.
            udMulti.Value = 0
            udDate.Visible = False
            udDateTo.Visible = False
            txtParameter.Visible = True
            ' ShowMultiValue reads udMulti.Value, now 0, so the first element appears and
            ' CurrentMulti becomes 0.
            txtParameter.Text = ShowMultiValue()
            Exit Sub
        End If
        btnNewMulti.Visible = False
        udMulti.Visible = False
        txtMulti.Visible = False
        'Here to deal with single value fields
        If xParm.GetParameterIsRange(i) <> "DiscreteValue" Then
            'Here to deal with range fields
            ValueTo = AlraTro.AlraTroShared.GetEndRange(Value)
            adj = AlraTro.AlraTroShared.GetDateAdj(ValueTo)
            If adj > udDateTo.Maximum Then
                udDateTo.Maximum = adj
            End If
            If adj < udDateTo.Minimum Then
                udDateTo.Minimum = adj
            End If
            udDateTo.Value = adj
            Value = AlraTro.AlraTroShared.GetStartRange(Value)
            adj = AlraTro.AlraTroShared.GetDateAdj(Value)
            If adj > udDate.Maximum Then
                udDate.Maximum = adj
            End If
            If adj < udDate.Minimum Then
                udDate.Minimum = adj
            End If
            udDate.Value = AlraTro.AlraTroShared.GetDateAdj(Value)
            lbRange.Visible = True
            type = xParm.GetParameterType(i)
            Select Case type
            Case "StringField", "NumberField", "CurrencyField"
                    txtParameterTo.Visible = True
                    dtpParameterTo.Visible = False
                    cmbParameterValuesTo.Visible = False
                    txtParameterTo.Text = ValueTo
                    udDateTo.Visible = False
                Case "DateField"
                    txtParameterTo.Visible = False
                    dtpParameterTo.Visible = True
                    cmbParameterValuesTo.Visible = True
                    ' CheckDateCombo picks the period family, so the stored entry exists in the
                    ' rebuilt list and LoadDateCombo can select it.
                    LoadDateCombo(cmbParameterValuesTo, CheckDateCombo(ValueTo), ValueTo)
                    dtpParameterTo.CustomFormat = "dd-MMM-yyyy"
                    ' A fixed date (Calendar, or a value in an internal date format) goes straight
                    ' into the picker; otherwise the picker shows a preview computed from the
                    ' relative entry and the offset as of Now.
                    If cmbParameterValuesTo.Text = "Calendar" OrElse _
                            AlraTro.AlraTroShared.IsInternalDateTimeFormat(ValueTo) OrElse _
                            AlraTro.AlraTroShared.IsInternalDateFormat(ValueTo) Then
                        dtpParameterTo.Value = AlraTro.AlraTroShared.DateExtract(ValueTo)
                        udDateTo.Visible = False
                        cmbParameterValuesTo.SelectedItem = "Calendar"
                    Else
                        dtpParameterTo.Value = AlraTro.AlraTroShared.GetDateValueField _
                            (AlraTro.AlraTroShared.BuildDateField(cmbParameterValuesTo.Text, _
                            Now, udDateTo.Value, False))
                        udDateTo.Visible = True
                    End If
                Case "DateTimeField"
                    txtParameterTo.Visible = False
                    dtpParameterTo.Visible = True
                    cmbParameterValuesTo.Visible = True
                    LoadDateCombo(cmbParameterValuesTo, CheckDateCombo(ValueTo), ValueTo)
                    dtpParameterTo.CustomFormat = "dd-MMM-yyyy HH:mm:ss"
                    If cmbParameterValuesTo.Text = "Calendar" OrElse _
                            AlraTro.AlraTroShared.IsInternalDateTimeFormat(ValueTo) OrElse _
                            AlraTro.AlraTroShared.IsInternalDateFormat(ValueTo) Then
                        dtpParameterTo.Value = AlraTro.AlraTroShared.DateTimeExtract(ValueTo)
                        udDateTo.Visible = False
                        cmbParameterValuesTo.SelectedItem = "Calendar"
                    Else
                        dtpParameterTo.Value = AlraTro.AlraTroShared.GetDateValueField _
                            (AlraTro.AlraTroShared.BuildDateField(cmbParameterValuesTo.Text, _
                            Now, udDateTo.Value, True))
                        udDateTo.Visible = True
                    End If
            End Select
        Else
            ' A single value hides all end-of-range controls.
            lbRange.Visible = False
            txtParameterTo.Visible = False
            dtpParameterTo.Visible = False
            cmbParameterValuesTo.Visible = False
            udDateTo.Visible = False
        End If
        ' This switch serves both single values and range starts, since Value holds the start part
        ' when the parameter is a range.
        type = xParm.GetParameterType(i)
        Select Case type
            Case "StringField", "NumberField", "CurrencyField"
                cmbParameterValues.Visible = False
                txtParameter.Visible = True
                dtpParameter.Visible = False
                cmbParameterValues.Visible = False
                txtParameter.Text = Value
                udDate.Visible = False
            Case "DateField"
                cmbParameterValues.Visible = True
                txtParameter.Visible = False
                dtpParameter.Visible = True
                cmbParameterValues.Visible = True
                LoadDateCombo(cmbParameterValues, CheckDateCombo(Value), Value)
                dtpParameter.CustomFormat = "dd-MMM-yyyy"
                If cmbParameterValues.Text = "Calendar" OrElse _
                        AlraTro.AlraTroShared.IsInternalDateTimeFormat(Value) OrElse _
                        AlraTro.AlraTroShared.IsInternalDateFormat(Value) Then
                    dtpParameter.Value = AlraTro.AlraTroShared.DateExtract(Value)
                    udDate.Visible = False
                    cmbParameterValues.SelectedItem = "Calendar"
                Else
                    ' The preview is built with the spinner's old value. Assigning adj below
                    ' raises udDate_ValueChanged when the value differs, and because udDate is
                    ' already visible, that handler rebuilds the preview with the stored offset.
                    dtpParameter.Value = AlraTro.AlraTroShared.GetDateValueField _
                            (AlraTro.AlraTroShared.BuildDateField(cmbParameterValues.Text, _
                            Now, udDate.Value, False))
                    udDate.Visible = True
                    adj = AlraTro.AlraTroShared.GetDateAdj(Value)
                    If adj > udDate.Maximum Then
                        udDate.Maximum = adj
                    End If
                    If adj < udDate.Minimum Then
                        udDate.Minimum = adj
                    End If
                    udDate.Value = adj
                End If
            Case "DateTimeField"
                cmbParameterValues.Visible = True
                txtParameter.Visible = False
                dtpParameter.Visible = True
                cmbParameterValues.Visible = True
                LoadDateCombo(cmbParameterValues, CheckDateCombo(Value), Value)
                dtpParameter.CustomFormat = "dd-MMM-yyyy HH:mm:ss"
                If cmbParameterValues.Text = "Calendar" OrElse _
                        AlraTro.AlraTroShared.IsInternalDateTimeFormat(Value) OrElse _
                        AlraTro.AlraTroShared.IsInternalDateFormat(Value) Then
                    dtpParameter.Value = AlraTro.AlraTroShared.DateTimeExtract(Value)
                    udDate.Visible = False
                    cmbParameterValues.SelectedItem = "Calendar"
                Else
                    dtpParameter.Value = AlraTro.AlraTroShared.GetDateValueField _
                            (AlraTro.AlraTroShared.BuildDateField(cmbParameterValues.Text, _
                            Now, udDate.Value, True))
                    udDate.Visible = True
                    adj = AlraTro.AlraTroShared.GetDateAdj(Value)
                    If adj > udDate.Maximum Then
                        udDate.Maximum = adj
                    End If
                    If adj < udDate.Minimum Then
                        udDate.Minimum = adj
                    End If
                    udDate.Value = adj
                End If
            Case "BooleanField"
                cmbParameterValues.Visible = True
                LoadBooleanCombo(cmbParameterValues)
                txtParameter.Visible = False
                dtpParameter.Visible = False
                cmbParameterValues.Visible = True
                cmbParameterValues.SelectedItem = Value
                udDate.Visible = False
        End Select
    End Sub

    ''' <summary>
    ''' Maps a stored date value to the period family LoadDateCombo needs, so that the stored entry
    ''' is present in the list. The text is lowercased and reduced by GetDateField; fixed dates and
    ''' unmatched text fall back to ThisYear.
    ''' </summary>
    Private Function CheckDateCombo(ByVal pValue As String) As String
        pValue = AlraTro.AlraTroShared.GetDateField(pValue.ToLower)
        If AlraTro.AlraTroShared.IsInternalDateFormat(pValue) Or _
                AlraTro.AlraTroShared.IsInternalDateTimeFormat(pValue) Then
            Return "ThisYear"
        End If
        ' "runningquarter" must be tested before "quarter", which it contains. A quarter entry is
        ' also matched before its year suffix, e.g. "previousquarter start lastyear" gives
        ' Quarter, not LastYear.
        If pValue.IndexOf("runningquarter") >= 0 Then Return "Running"
        If pValue.IndexOf("quarter") >= 0 Then Return "Quarter"
        If pValue.IndexOf("thisyear") >= 0 Then Return "ThisYear"
        If pValue.IndexOf("lastyear") >= 0 Then Return "LastYear"
        If pValue.IndexOf("nextyear") >= 0 Then Return "NextYear"
        Return "ThisYear"
    End Function

    ''' <summary>
    ''' Writes txtParameter into element CurrentMulti of the pipe list in txtMulti and returns the
    ''' element count. When no element is being edited it returns 0 and changes nothing. E.g. "a|b"
    ''' with CurrentMulti 1 and text "x" becomes "a|x" and returns 2.
    ''' </summary>
    Private Function SaveMultiValue() As Integer
        Dim ListItems() As String
        ListItems = Split(txtMulti.Text, "|")
        If CurrentMulti < 0 Then Return 0
        ListItems(CurrentMulti) = txtParameter.Text
        txtMulti.Text = Join(ListItems, "|")
        Return ListItems.Length
    End Function

    ''' <summary>
    ''' Makes udMulti's value the edited element and returns that element's text. A one-element
    ''' list, including empty text (which Split returns as one empty element), returns the whole
    ''' text and pins CurrentMulti to 0.
    ''' </summary>
    Private Function ShowMultiValue() As String
        Dim ListItems() As String
        ListItems = Split(txtMulti.Text, "|")
        CurrentMulti = udMulti.Value
        If ListItems.Length <= 1 Then
            CurrentMulti = 0
            Return txtMulti.Text
        End If
        Return ListItems(CurrentMulti)
    End Function
    ''' <summary>
    ''' Saves the shown entry without changing the selection; selection changes also save on their
    ''' own.
    ''' </summary>
    Private Sub btnSave_Click(ByVal sender As System.Object, ByVal e As System.EventArgs) Handles btnSave.Click
        SaveFields()
    End Sub

    ''' <summary>
    ''' True and False come from the boolean reuse of this combo and need no date handling. Choosing
    ''' Calendar unlocks the picker and resets it to today; any other choice locks the picker and
    ''' shows the offset spinner.
    ''' </summary>
    Private Sub cmbParameterValues_SelectedIndexChanged(ByVal sender As Object, ByVal e As System.EventArgs) Handles cmbParameterValues.SelectedIndexChanged
        If cmbParameterValues.Text = "True" Or cmbParameterValues.Text = "False" Then Exit Sub
        If cmbParameterValues.Text = "Calendar" Then
            dtpParameter.Enabled = True
            dtpParameter.Value = Today
            udDate.Visible = False
        Else
            dtpParameter.Enabled = False
            udDate.Visible = True
            If (cmbParameterValues.Text = "ThisYear") Or _
                    (cmbParameterValues.Text = "LastYear") Or _
                    (cmbParameterValues.Text = "NextYear") Or _
                    (cmbParameterValues.Text = "Quarter") Or _
                    (cmbParameterValues.Text = "RunningQuarter") Then
                ' Picking a family name reloads the list for that family. LoadDateCombo then
                ' selects index 1, which re-enters this handler with a relative entry that takes
                ' the preview branch.
                LoadDateCombo(cmbParameterValues, cmbParameterValues.Text, "")
            Else
                ' Preview: the relative entry and the offset are resolved against Now and placed
                ' in the picker.
                dtpParameter.Value = AlraTro.AlraTroShared.GetDateValueField _
                        (AlraTro.AlraTroShared.BuildDateField(cmbParameterValues.Text, _
                         Now, udDate.Value, True))
            End If
        End If
    End Sub

    ''' <summary>
    ''' Works like cmbParameterValues_SelectedIndexChanged, but for the end of a range.
    ''' </summary>
    Private Sub cmbParameterValuesTo_SelectedIndexChanged(ByVal sender As Object, ByVal e As System.EventArgs) Handles cmbParameterValuesTo.SelectedIndexChanged
        If cmbParameterValuesTo.Text = "True" Or cmbParameterValuesTo.Text = "False" Then Exit Sub
        If cmbParameterValuesTo.Text = "Calendar" Then
            dtpParameterTo.Enabled = True
            dtpParameterTo.Value = Today
            udDateTo.Visible = False
        Else
            dtpParameterTo.Enabled = False
            udDateTo.Visible = True
            If (cmbParameterValuesTo.Text = "ThisYear") Or _
                    (cmbParameterValuesTo.Text = "LastYear") Or _
                    (cmbParameterValuesTo.Text = "NextYear") Or _
                    (cmbParameterValuesTo.Text = "Quarter") Or _
                    (cmbParameterValuesTo.Text = "RunningQuarter") Then
                LoadDateCombo(cmbParameterValuesTo, cmbParameterValuesTo.Text, "")
            Else
                dtpParameterTo.Value = AlraTro.AlraTroShared.GetDateValueField _
                        (AlraTro.AlraTroShared.BuildDateField(cmbParameterValuesTo.Text, _
                         Now, udDateTo.Value, True))
            End If
        End If
    End Sub

    ''' <summary>
    ''' Moves between elements of a multi-value list. The element being edited is saved first under
    ''' the old CurrentMulti, then the new one is shown. Stepping past the last element wraps to 0:
    ''' with "a|b", going from 1 to 2 sets the value to 0, which re-enters this handler and shows
    ''' "a".
    ''' </summary>
    Private Sub udMulti_ValueChanged(ByVal sender As System.Object, ByVal e As System.EventArgs) Handles udMulti.ValueChanged
        Dim count As Integer
        Dim newCurrentMulti As Integer
        newCurrentMulti = udMulti.Value
        count = SaveMultiValue()
        If newCurrentMulti < 0 Or newCurrentMulti > count - 1 Then
            udMulti.Value = 0
        End If
        txtParameter.Text = ShowMultiValue()
    End Sub

    ''' <summary>
    ''' Adds an empty element and moves to it. With "a|b" the edit is saved, count is 2, the text
    ''' becomes "a|b|", and setting udMulti.Value to 2 selects the new empty element through
    ''' udMulti_ValueChanged.
    ''' </summary>
    Private Sub btnNewMulti_Click(ByVal sender As System.Object, ByVal e As System.EventArgs) Handles btnNewMulti.Click
        Dim count As Integer
        Dim ListItems() As String
        ListItems = Split(txtMulti.Text, "|")
        count = SaveMultiValue()
        txtMulti.Text = txtMulti.Text & "|"
        udMulti.Value = count
        txtParameter.Text = ShowMultiValue()
    End Sub

    ''' <summary>
    ''' The spinner is visible only while a relative entry is chosen, and only then is the picker a
    ''' preview derived from the offset; a fixed Calendar date in the picker is left alone.
    ''' </summary>
    Private Sub udDate_ValueChanged(ByVal sender As System.Object, ByVal e As System.EventArgs) Handles udDate.ValueChanged
        If udDate.Visible Then
            dtpParameter.Value = AlraTro.AlraTroShared.GetDateValueField _
                (AlraTro.AlraTroShared.BuildDateField(cmbParameterValues.Text, _
                        Now, udDate.Value, True))
        End If
    End Sub

    Private Sub udDateTo_ValueChanged(ByVal sender As System.Object, ByVal e As System.EventArgs) Handles udDateTo.ValueChanged
        If udDateTo.Visible Then
            dtpParameterTo.Value = AlraTro.AlraTroShared.GetDateValueField _
                (AlraTro.AlraTroShared.BuildDateField(cmbParameterValuesTo.Text, _
                        Now, udDateTo.Value, True))
        End If
    End Sub

    ''' <summary>
    ''' After a yes/no confirmation, the current parameter set is applied to the workgroup named in
    ''' lWorkGroup; the button is visible only when the item has a workgroup.
    ''' </summary>
    Private Sub btnWorkGroup_Click(ByVal sender As System.Object, ByVal e As System.EventArgs) Handles btnWorkGroup.Click
        If MsgBox("Confirm you want to copy these settings to every member of this workgroup", _
                    MsgBoxStyle.YesNo, "Copy to WorkGroup=" & Me.lWorkGroup.Text) <> MsgBoxResult.Yes Then
            Exit Sub
        End If
        xParm.ApplyWorkGroupValue(Me.lWorkGroup.Text)
    End Sub

End Class
