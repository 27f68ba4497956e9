' Stand-in for the CrystalDecisions report engine, which is a renderer and is not rebuilt here.
' It holds only the members that LanmeLin calls, and works from a plain XML report definition of
' its own instead of a real .rpt file:
'
'   <Report SavedData="No">
'     <Table Name="Orders" Server="SRV1" Database="Sales"/>
'     <Parameter Name="Region" Type="String"/>          Type: String, Number, Currency, Date,
'     <Parameter Name="Period" Type="Date" Range="Yes"/>      DateTime, Time or Boolean
'     <Parameter Name="Lines" Type="String" Multi="Yes"><Default>A</Default></Parameter>
'     <Parameter Name="Inner" Type="Number" Report="Detail"/>   (owned by the subreport Detail)
'     <Formula Name="Title">"Sales"</Formula>
'     <RecordSelection>{Orders.Amount} > 0</RecordSelection>
'     <Record>North,100</Record>
'     <Subreport Name="Detail"><Table Name="Lines" Server="SRV1" Database="Sales"/></Subreport>
'   </Report>
'
' ExportToDisk writes a plain text rendition of the report (its parameters' current values, each
' table's logon, the formulas, the selection formulas and the records). PrintToPrinter writes the
' same rendition to "<printer name>.txt" in the folder named by the environment setting
' CrystalStub_PrinterFolder (the temporary folder when it is not set).
Imports System.IO
Imports System.Text
Imports System.Xml.Linq
Imports CrystalDecisions.Shared

Namespace CrystalDecisions.CrystalReports.Engine

    Public Class ReportDocument
        Public Property FileName As String = ""
        Public Property Name As String = ""
        Public Property DataDefinition As New DataDefinition
        Public Property Database As New Database
        Public Property ReportDefinition As New ReportDefinition
        Public Property PrintOptions As New PrintOptions
        Public Property Rows As New List(Of String)
        Public Property HasSavedData As Boolean

        Public ReadOnly Property ParameterFields As ParameterFields
            Get
                Dim all As New ParameterFields
                all.AddRange(DataDefinition.ParameterFields)
                Return all
            End Get
        End Property

        Public ReadOnly Property HasRecords As Boolean
            Get
                Return Rows.Count > 0
            End Get
        End Property

        Public Sub Load(ByVal file As String)
            Dim root As XElement = XDocument.Load(file).Root
            FileName = file
            Name = Path.GetFileNameWithoutExtension(file)
            DataDefinition = New DataDefinition
            ReportDefinition = New ReportDefinition
            ReadDefinition(root)
            HasSavedData = CStr(root.Attribute("SavedData")) = "Yes"
            DataDefinition.RecordSelectionFormula = CStr(root.Element("RecordSelection"))
            For Each p In root.Elements("Parameter")
                Dim field As New ParameterFieldDefinition With {
                    .Name = CStr(p.Attribute("Name")),
                    .ReportName = If(CStr(p.Attribute("Report")), ""),
                    .EnableAllowMultipleValue = CStr(p.Attribute("Multi")) = "Yes",
                    .DiscreteOrRangeKind = If(CStr(p.Attribute("Range")) = "Yes", DiscreteOrRangeKind.RangeValue, DiscreteOrRangeKind.DiscreteValue),
                    .ValueType = CType([Enum].Parse(GetType(FieldValueType), If(CStr(p.Attribute("Type")), "String") & "Field"), FieldValueType)}
                For Each d In p.Elements("Default")
                    field.DefaultValues.AddValue(d.Value)
                Next
                DataDefinition.ParameterFields.Add(field)
            Next
            For Each f In root.Elements("Formula")
                DataDefinition.FormulaFields.Add(New FormulaFieldDefinition With {.Name = CStr(f.Attribute("Name")), .Text = f.Value})
            Next
            Dim section As New Section
            For Each s In root.Elements("Subreport")
                Dim subreport As New ReportDocument With {.FileName = file, .Name = CStr(s.Attribute("Name"))}
                subreport.ReadDefinition(s)
                section.ReportObjects.Add(New SubreportObject With {.SubreportName = subreport.Name, .Report = subreport})
            Next
            ReportDefinition.Sections.Add(section)
        End Sub

        Private Sub ReadDefinition(ByVal root As XElement)
            Database = New Database
            For Each t In root.Elements("Table")
                Dim logon As New TableLogOnInfo
                logon.ConnectionInfo.ServerName = If(CStr(t.Attribute("Server")), "")
                logon.ConnectionInfo.DatabaseName = If(CStr(t.Attribute("Database")), "")
                Database.Tables.Add(New Table With {.Name = CStr(t.Attribute("Name")), .Logon = logon})
            Next
            Rows = root.Elements("Record").Select(Function(r) r.Value).ToList()
        End Sub

        ''' <summary>Drops saved data by reading the definition again.</summary>
        Public Sub Refresh()
            Load(FileName)
        End Sub

        Public Sub ExportToDisk(ByVal formatType As ExportFormatType, ByVal file As String)
            ' The format type only labels the text, unlike the library, which writes the file in
            ' the chosen format (PDF, Excel and so on).
            IO.File.WriteAllText(file, Rendition(formatType.ToString))
        End Sub

        ''' <summary>
        ''' Copies, collation and the page range are ignored, and nothing reaches a printer. This
        ''' stub writes the same text rendition to a file instead of printing as the library does.
        ''' </summary>
        Public Sub PrintToPrinter(ByVal copies As Integer, ByVal collated As Boolean, ByVal startPage As Integer, ByVal endPage As Integer)
            If String.IsNullOrEmpty(PrintOptions.PrinterName) Then Throw New ArgumentException("No printer is selected")
            Dim folder As String = If(Environment.GetEnvironmentVariable("CrystalStub_PrinterFolder"), Path.GetTempPath())
            Dim printerFile As String = String.Join("_", PrintOptions.PrinterName.Split(Path.GetInvalidFileNameChars()))
            IO.File.WriteAllText(Path.Combine(folder, printerFile & ".txt"), Rendition("Printer " & PrintOptions.PrinterName))
        End Sub

        Private Function Rendition(ByVal format As String) As String
            Dim text As New StringBuilder
            text.AppendLine("Report: " & FileName)
            text.AppendLine("Format: " & format)
            For Each p In DataDefinition.ParameterFields
                Dim values = p.CurrentValues.Cast(Of ParameterValue).Select(Function(v) v.ToString())
                text.AppendLine("Parameter " & p.Name & If(p.ReportName = "", "", " (" & p.ReportName & ")") & ": " & String.Join("; ", values))
            Next
            Dim reports As New List(Of ReportDocument) From {Me}
            reports.AddRange(ReportDefinition.Sections.SelectMany(Function(s) s.ReportObjects.OfType(Of SubreportObject)).Select(Function(o) o.Report))
            For Each report In reports
                For Each t In report.Database.Tables
                    Dim c = t.Logon.ConnectionInfo
                    text.AppendLine("Table " & t.Name & ": Server=" & c.ServerName & " Database=" & c.DatabaseName &
                                    If(c.IntegratedSecurity, " Integrated Security", " User=" & c.UserID))
                Next
            Next
            For Each f In DataDefinition.FormulaFields
                text.AppendLine("Formula " & f.Name & ": " & f.Text)
            Next
            text.AppendLine("Record Selection: " & DataDefinition.RecordSelectionFormula)
            text.AppendLine("Group Selection: " & DataDefinition.GroupSelectionFormula)
            text.AppendLine("Saved Data Selection: " & DataDefinition.SavedDataSelectionFormula)
            For Each r In Rows
                text.AppendLine("Record: " & r)
            Next
            Return text.ToString
        End Function
    End Class

    Public Class DataDefinition
        Public Property ParameterFields As New ParameterFieldDefinitions
        Public Property FormulaFields As New List(Of FormulaFieldDefinition)
        Public Property RecordSelectionFormula As String = ""
        Public Property GroupSelectionFormula As String = ""
        Public Property SavedDataSelectionFormula As String = ""
    End Class

    Public Class ParameterFieldDefinitions
        Inherits List(Of ParameterFieldDefinition)
    End Class

    Public Class ParameterFieldDefinition
        Inherits ParameterField
        Public Property EnableAllowMultipleValue As Boolean
        Public Property DiscreteOrRangeKind As DiscreteOrRangeKind
        Public Property ValueType As FieldValueType
        ''' <summary>
        ''' Fixed at 1 in this stub, whereas the library reports how many times the parameter is
        ''' used in the report.
        ''' </summary>
        Public ReadOnly Property UseCount As Short = 1

        Public ReadOnly Property ParameterValueKind As ParameterValueKind
            Get
                Return CType([Enum].Parse(GetType(ParameterValueKind), ValueType.ToString.Replace("Field", "Parameter")), ParameterValueKind)
            End Get
        End Property

        Public Sub ApplyCurrentValues(ByVal values As ParameterValues)
            CurrentValues = New ParameterValues
            CurrentValues.AddRange(values)
        End Sub
    End Class

    Public Class FormulaFieldDefinition
        Public Property Name As String
        Public Property Text As String

        Public ReadOnly Property FormulaName As String
            Get
                Return "{@" & Name & "}"
            End Get
        End Property
    End Class

    Public Class Database
        Public Property Tables As New List(Of Table)
    End Class

    Public Class Table
        Public Property Name As String
        Friend Logon As TableLogOnInfo

        ''' <summary>A copy of the table's logon: changes take effect through ApplyLogOnInfo.</summary>
        Public ReadOnly Property LogOnInfo As TableLogOnInfo
            Get
                Return Logon.Copy()
            End Get
        End Property

        Public Sub ApplyLogOnInfo(ByVal info As TableLogOnInfo)
            Logon = info.Copy()
        End Sub
    End Class

    Public Class ReportDefinition
        Public Property Sections As New List(Of Section)
    End Class

    Public Class Section
        Public Property ReportObjects As New List(Of ReportObject)
    End Class

    Public Class ReportObject
        Public Overridable ReadOnly Property Kind As ReportObjectKind = ReportObjectKind.FieldObject
    End Class

    Public Class SubreportObject
        Inherits ReportObject
        Public Property SubreportName As String
        Friend Report As ReportDocument

        Public Overrides ReadOnly Property Kind As ReportObjectKind = ReportObjectKind.SubreportObject

        ''' <summary>
        ''' The name argument is ignored: the report kept by this object is returned whatever name
        ''' is passed. The library instead opens the subreport of that name.
        ''' </summary>
        Public Function OpenSubreport(ByVal subreportName As String) As ReportDocument
            Return Report
        End Function
    End Class

    Public Class PrintOptions
        Public Property PrinterName As String = ""
        Public Property PaperOrientation As PaperOrientation
    End Class

End Namespace
