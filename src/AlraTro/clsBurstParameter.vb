Namespace AlraTro

''' <summary>
''' Holds the name and value pairs parsed from a burst string written as {?Name}Value pairs.
''' </summary>
Public Class clsBurstParameter
    ' Parameter names and values extracted from a burst line
    Public myParameterName() As String
    Public myParameterValue() As String
    Public MaxCount As Integer

    ''' <summary>
    ''' ReDim with MaxLines gives MaxLines + 1 slots, indexed 0 to MaxLines, and clears earlier
    ''' contents. It must be called before ExtractBurst.
    ''' </summary>
    Public Sub SetSize(ByVal MaxLines As Integer)
        ReDim myParameterName(MaxLines)
        ReDim myParameterValue(MaxLines)
        MaxCount = MaxLines
    End Sub

    ' ExtractBurst extracts the burst parameters from the line and load into arrays
    Public Sub ExtractBurst(ByVal BurstString As String)
        Dim [ParamArray]() As String
        Dim BurstCount As Integer
        Dim ParamString As String
        Dim ExtractPos As Integer

        ' For example, "{?Region}North{?Dept}Sales" splits into "", "Region}North" and
        ' "Dept}Sales". The first piece has no "}" and is skipped, and each value runs up to the
        ' next "{?".
        [ParamArray] = Split(BurstString, "{?")
        BurstCount = 0
        ' Now go and extract the parameter name and values from the substrings
        For Each ParamString In [ParamArray]
            ExtractPos = ParamString.IndexOf("}")
            ' Each piece is split at its first "}", so a name cannot contain "}". A value may
            ' contain "}", though. More than MaxLines + 1 pairs will overrun the arrays.
            If ExtractPos >= 0 Then
                myParameterName(BurstCount) = ParamString.Substring(0, ExtractPos)
                myParameterValue(BurstCount) = ParamString.Substring(ExtractPos + 1)
                BurstCount = BurstCount + 1
            End If
        Next
    End Sub
    Public Function BurstList() As String
        ' Slots that no pair filled are left out.
        Return Join(myParameterValue.Where(Function(v) v IsNot Nothing).ToArray, ". ")
    End Function
    Public Function ParameterName(ByVal Index As Integer) As String
        Return myParameterName(Index)
    End Function
    Public Function ParameterValue(ByVal Index As Integer) As String
        Return myParameterValue(Index)
    End Function

    ''' <summary>
    ''' The name must match exactly and is case-sensitive. The first match wins, and "" is returned
    ''' when no slot matches.
    ''' </summary>
    Public Function GetParameterValue(ByVal ParmName As String) As String
        For c = 0 To MaxCount
            If myParameterName(c) = ParmName Then Return myParameterValue(c)
        Next
        Return ""
    End Function
    ''' <summary>
    ''' An unknown name is ignored. No new slot is added.
    ''' </summary>
    Public Sub SetParameterValue(ByVal ParmName As String, ByVal ParmValue As String)
        For c = 0 To MaxCount
            If myParameterName(c) = ParmName Then
                myParameterValue(c) = ParmValue
                Return
            End If
        Next
    End Sub

End Class
End Namespace
