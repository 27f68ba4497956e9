Namespace AlraTro
''' <summary>
''' The formula counterpart of clsReMap: holds the {@Name}=text lines of a batch file and sets
''' the text of those formula fields in a report.
''' </summary>
Public Class clsReportFormulas
    Dim Formulas(200, 1) As String
    Public FormulaCount As Integer = 0
    ''' <summary>
    ''' Names are kept lower-cased in the "{@Name}" form the batch line gives. Re-adding a name (in
    ''' any case) replaces its text and does not use a new row.
    ''' </summary>
    Public Sub NewEntry(ByVal FormulaName As String, ByVal FormulaText As String)
        For i = 0 To FormulaCount - 1
            If Formulas(i, 0) = FormulaName.ToLower Then
                Formulas(i, 1) = FormulaText
                Exit Sub
            End If
        Next
        Formulas(FormulaCount, 0) = FormulaName.ToLower
        Formulas(FormulaCount, 1) = FormulaText
        FormulaCount += 1
    End Sub
    ''' <summary>Sets the text of each named formula field of the report.</summary>
    Public Sub ModifyFormulas(ByRef myDoc As CrystalDecisions.CrystalReports.Engine.ReportDocument)
        For Each myFormula As CrystalDecisions.CrystalReports.Engine.FormulaFieldDefinition In myDoc.DataDefinition.FormulaFields
            For i = 0 To FormulaCount - 1
                If myFormula.FormulaName.ToLower = Formulas(i, 0) Then myFormula.Text = Formulas(i, 1)
            Next
        Next
    End Sub
End Class
End Namespace
