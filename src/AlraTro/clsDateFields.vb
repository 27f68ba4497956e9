Namespace AlraTro
''' <summary>
''' Extends clsSettingDoc and keeps a private clsSettingDoc field, xDateFile.
''' </summary>
Public Class clsDateFields
    Inherits clsSettingDoc
    Private xDateFile As clsSettingDoc

End Class
End Namespace
