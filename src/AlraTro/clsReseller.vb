Namespace AlraTro
    Public Class clsReseller
        Inherits clsSettingDoc

        ''' <summary>
        ''' Each call loads the reseller file into a new clsSettingDoc rather than using this
        ''' instance, so nothing is kept between calls, and each of the two methods reads the file
        ''' again.
        ''' </summary>
        Public Function ResellerName(ByVal ResellerFile As String) As String
            Dim bProperty As New clsSettingDoc
            bProperty.LoadDoc(ResellerFile, "ResellerDoc")
            Return bProperty.GetSettingNode("ResellerName", "AlraTro")
        End Function

        Public Function ResellerSite(ByVal ResellerFile As String) As String

            Dim bProperty As New clsSettingDoc
            bProperty.LoadDoc(ResellerFile, "ResellerDoc")
            Return bProperty.GetSettingNode("ResellerSite", "www.alratro.com")
        End Function
    End Class
End Namespace
