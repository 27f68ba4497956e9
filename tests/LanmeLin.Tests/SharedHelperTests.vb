Imports System.Threading.Tasks
Imports CrystalDecisions.CrystalReports.Engine
Imports CrystalDecisions.Shared

''' <summary>The shared helpers that settings, lists, records and lookups rest on.</summary>
Public Class SharedHelperTests
    Inherits SharedFolderTest

    <Fact>
    Public Sub XmlValuesKeepUnicodeAndPassOverAnUnendedReference()
        Dim text = "Price " & ChrW(8364) & " 5, caf" & ChrW(233)
        ' The expected text shows each non-ASCII character written as a numeric character
        ' reference, with code points below 1000 padded to four digits: 8364 stays as is, while
        ' 233 becomes 0233.
        Assert.Equal("Price &#8364; 5, caf&#0233;", CheckXML(text))
        ' Decoding the encoded text must give back the original string, so the two helpers are
        ' exact inverses for these characters.
        Assert.Equal(text, ConvertXMLValue(CheckXML(text)))
        ' The decode runs on a separate task with a five-second wait, so if an "&#" with no
        ' closing semicolon makes it loop, the test fails instead of hanging the run.
        Dim decode = Task.Run(Function() ConvertXMLValue("&#0065; fish &# chips"))
        Assert.True(decode.Wait(5000))
        ' "&#0065;" decodes to "A", while the unended "&#" is passed over and kept as literal
        ' text.
        Assert.Equal("A fish &# chips", decode.Result)
    End Sub

    <Fact>
    Public Sub SortKeepsTheTimeOfAnInternalDateTime()
        ' A value that has a time part keeps it, here 08:30.
        Assert.Equal(New Date(2026, 12, 15, 8, 30, 0), SortDateField("2026/12/15 08:30:00"))
        ' A date with no time part comes back at midnight.
        Assert.Equal(New Date(2026, 12, 15), SortDateField("2026/12/15"))
    End Sub

    <Fact>
    Public Sub EmptyListFileCountsItsOneBlankEntry()
        Dim list As New clsListDoc
        list.LoadList(WriteFile("full.xml", "<PrinterDoc><Printer>A</Printer><Printer>B</Printer></PrinterDoc>"), "PrinterDoc", "Printer")
        ' Loading the second file replaces the two entries from the first file rather than adding
        ' to them.
        list.LoadList(WriteFile("empty.xml", "<PrinterDoc/>"), "PrinterDoc", "Printer")
        ' A root with no Printer elements still gives a count of one, not zero.
        Assert.Equal(1, list.Count)
        Assert.Equal("", list.GetItem(list.Count - 1))
    End Sub

    <Fact>
    Public Sub RemovingAnItemRemovesEveryRecordWithItsID()
        ' Two of the three records share ID 4, so removal must drop every match, not just the
        ' first one.
        Call New XDocument(New XElement("Schedule",
            <ScheduleRecord><ScheduleID>4</ScheduleID></ScheduleRecord>, <ScheduleRecord><ScheduleID>5</ScheduleID></ScheduleRecord>,
            <ScheduleRecord><ScheduleID>4</ScheduleID></ScheduleRecord>)).Save(Folder & "schedule.xml")
        Dim schedule As New clsScheduleDoc
        schedule.LoadDoc(Folder & "schedule.xml", "Schedule")
        schedule.RemoveItem("4")
        ' The file is read back from disk, so RemoveItem must also save the change.
        Assert.Equal({"5"}, XDocument.Load(Folder & "schedule.xml").Descendants("ScheduleID").Select(Function(e) e.Value))
    End Sub

    <Fact>
    Public Sub PrintingTakesTheAskedOrientation()
        ' The printer folder variable points at this test's folder only while printing and is
        ' cleared right after, so later tests do not inherit it.
        Environment.SetEnvironmentVariable("CrystalStub_PrinterFolder", Folder)
        Dim doc As New ReportDocument
        doc.Load(WriteFile("sales.xml", "<Report/>"))
        Assert.Equal("Printed to Office", PrintReport(doc, "Office", "Landscape"))
        Environment.SetEnvironmentVariable("CrystalStub_PrinterFolder", Nothing)
        ' The orientation is checked on the document after the print call has returned.
        Assert.Equal(PaperOrientation.Landscape, doc.PrintOptions.PaperOrientation)
    End Sub
End Class

''' <summary>Parameter values read back from a loaded report, and the local clipboard's sections.</summary>
Public Class ReportDocumentTests
    Inherits SharedFolderTest

    <Fact>
    Public Sub ValuesAreReadFromTheMainReportFieldsOfEachKind()
        Dim doc As New ReportDocument
        ' "Inner" belongs to the Detail report, so only "Region" and "Lines" count as main report
        ' fields.
        doc.Load(WriteFile("r.xml", "<Report><Parameter Name=""Inner"" Type=""String"" Report=""Detail""/>" &
                           "<Parameter Name=""Region"" Type=""String""/><Parameter Name=""Lines"" Type=""Number""/></Report>"))
        Dim fields = doc.DataDefinition.ParameterFields
        fields(0).CurrentValues.Add(New ParameterDiscreteValue With {.Value = "inner"})
        fields(1).CurrentValues.Add(New ParameterDiscreteValue With {.Value = "North"})
        ' The field must allow both discrete and range values before it can hold one of each.
        fields(2).DiscreteOrRangeKind = DiscreteOrRangeKind.DiscreteAndRangeValue
        fields(2).CurrentValues.Add(New ParameterDiscreteValue With {.Value = 7})
        fields(2).CurrentValues.Add(New ParameterRangeValue With {.StartValue = 1, .EndValue = 5})
        Dim values As New clsReportParameters
        values.LoadNamesFromDoc(doc)
        values.LoadValuesFromDoc(doc)
        Assert.Equal("North", values.GetValuebyName("Region"))
        ' A range is written as start~end, and values are joined by "|". The range comes first
        ' even though it was added after the discrete 7.
        Assert.Equal("1~5|7", values.GetValuebyName("Lines"))
    End Sub

    <Fact>
    Public Sub ClipboardSectionsTurnedOffStayOff()
        Dim file = WriteFile("clip.xml", "<LocalClipboardDoc><SaveWhenClipboard>Yes</SaveWhenClipboard><SaveWhereClipboard>Yes</SaveWhereClipboard></LocalClipboardDoc>")
        Dim clip As New clsLocalClipboard
        clip.LoadFile(file)
        clip.SaveWhenClipboard = False
        clip.SaveWhereClipboard = False
        clip.SaveNodes(file)
        ' Reloading from the saved file proves the off state was written out, not just held in
        ' memory.
        clip.LoadFile(file)
        Assert.False(clip.SaveWhenClipboard)
        Assert.False(clip.SaveWhereClipboard)
    End Sub
End Class
