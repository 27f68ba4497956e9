' Stand-in for the CrystalDecisions report engine (see Engine.vb): the shared value types, logon
' and parameter value classes that LanmeLin calls.
Namespace CrystalDecisions.Shared

    Public Enum ExportFormatType
        NoFormat
        CrystalReport
        RichText
        WordForWindows
        Excel
        PortableDocFormat
        HTML32
        HTML40
        ExcelRecord
        Text
        CharacterSeparatedValues
        TabSeperatedText
        EditableRTF
        Xml
        RPTR
        ExcelWorkbook
    End Enum

    Public Enum FieldValueType
        NumberField
        CurrencyField
        BooleanField
        DateField
        TimeField
        StringField
        DateTimeField
    End Enum

    Public Enum ParameterValueKind
        NumberParameter
        CurrencyParameter
        BooleanParameter
        DateParameter
        StringParameter
        DateTimeParameter
        TimeParameter
    End Enum

    Public Enum DiscreteOrRangeKind
        DiscreteValue
        RangeValue
        DiscreteAndRangeValue
    End Enum

    Public Enum PaperOrientation
        DefaultPaperOrientation
        Portrait
        Landscape
    End Enum

    Public Enum ReportObjectKind
        FieldObject
        TextObject
        SubreportObject
    End Enum

    Public Class ConnectionInfo
        Public Property ServerName As String = ""
        Public Property DatabaseName As String = ""
        Public Property UserID As String = ""
        Public Property Password As String = ""
        Public Property IntegratedSecurity As Boolean
        Public Property Attributes As New DbConnectionAttributes

        Friend Function Clone() As ConnectionInfo
            Return DirectCast(MemberwiseClone(), ConnectionInfo)
        End Function
    End Class

    Public Class DbConnectionAttributes
        Public Property Collection As New NameValuePairs2
    End Class

    Public Class NameValuePairs2
        Inherits ArrayList
    End Class

    Public Class TableLogOnInfo
        Public Property ConnectionInfo As New ConnectionInfo

        Friend Function Copy() As TableLogOnInfo
            Return New TableLogOnInfo With {.ConnectionInfo = ConnectionInfo.Clone()}
        End Function
    End Class

    Public MustInherit Class ParameterValue
        Public Property Description As String
    End Class

    Public Class ParameterDiscreteValue
        Inherits ParameterValue
        Public Property Value As Object

        Public Overrides Function ToString() As String
            Return CStr(Value)
        End Function
    End Class

    ''' <summary>
    ''' Holds only the two ends, without the lower and upper bound types (inclusive, exclusive or
    ''' none) that the library's range value carries.
    ''' </summary>
    Public Class ParameterRangeValue
        Inherits ParameterValue
        Public Property StartValue As Object
        Public Property EndValue As Object

        Public Overrides Function ToString() As String
            Return CStr(StartValue) & "~" & CStr(EndValue)
        End Function
    End Class

    Public Class ParameterValues
        Inherits List(Of ParameterValue)

        Public Sub AddValue(ByVal value As Object)
            Add(New ParameterDiscreteValue With {.Value = value})
        End Sub
    End Class

    Public Class ParameterField
        Public Property Name As String
        Public Property ReportName As String = ""
        Public Property CurrentValues As New ParameterValues
        Public Property DefaultValues As New ParameterValues
    End Class

    Public Class ParameterFields
        Inherits List(Of ParameterField)
    End Class

End Namespace
