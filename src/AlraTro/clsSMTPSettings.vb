Imports System.Xml

Namespace AlraTro
''' <summary>
''' Class to provide functions that manage the settings file
''' </summary>
''' <remarks>Inherits from the <see cref="AlraTroClass">base class</see>. 
''' Used by the Help Files but can be 
''' used in general.
''' </remarks>
Public Class clsSMTPSettings
    Inherits AlraTroClass
    Public Processing As String = "SMTP Server"
    Public SMTPServer As String = ""
    Public SMTPFrom As String = ""
    Public SMTPAuthentication As Boolean = False
    Public SMTPUser As String = ""
    Public SMTPPassword As String = ""
    Public SMTPEncryptPassword As Boolean = False
    Public SMTPPort As Integer = 25
    Public ShadowCopy As String = ""
    Public TestAddress As String = ""
    Public ErrorAddress As String = ""
    Public MessagePause As Integer = 1
    Public SSL As Boolean = False

    ''' <summary>
    ''' Loads in an XML setting file
    ''' </summary>
    ''' <param name="FileName">File name, including the complete path</param>
    ''' <remarks></remarks>
    Public Sub LoadFile(ByVal FileName As String)
        'Remove all existing nodes
        If System.IO.File.Exists(FileName) Then
            xmlDoc = New XmlDocument
            Try
                'Attempt to load the XML file
                xmlDoc.Load(FileName)
            Catch e As Exception
                Throw New clsKiwiError("Error loading " & FileName)
            End Try
            'Pull out the data from the nodes
            ParseNodes()
        Else
            ClearXML("SMTPSettingsDoc")
        End If
    End Sub

#Region "Parse Nodes"
    Private Sub ParseNodes()
        Dim Val As String, PortVal As String, SSLVal As String

        Processing = GetNodeValue("SMTPSettingsDoc", "Processing", "SMTP Server")
        SMTPServer = GetNodeValue("SMTPSettingsDoc", "SMTPServer", "")
        SMTPFrom = GetNodeValue("SMTPSettingsDoc", "SMTPFrom", "")
        'Default value for Authentication is False
        Dim AuthenticationNotSet = Not (GetNodeValue("SMTPSettingsDoc", "SMTPUseAuthentication", "") = "Set")
        If AuthenticationNotSet = True Then
            SMTPAuthentication = False
        Else
            SMTPAuthentication = True
        End If
        SMTPUser = GetNodeValue("SMTPSettingsDoc", "SMTPUser", "")
        SMTPPassword = GetNodeValue("SMTPSettingsDoc", "SMTPPassword", "")
        If SMTPPassword = "" Then
            'If password is blank, then check if there is in encrypted password
            SMTPEncryptPassword = False
            Dim SMTPEncryptPasswordValue As String = GetNodeValue("SMTPSettingsDoc", "SMTPEncryptedPassword", "")
            If SMTPEncryptPasswordValue = "" Then
                'There is no encrypted password so this is false
            Else
                'There is an encrypted password
                SMTPEncryptPassword = True
                Dim Des As New Simple3Des("SMTP_PASSWORD_KEY_PLACEHOLDER")
                SMTPPassword = Des.DecryptData(SMTPEncryptPasswordValue)
            End If
        End If

        'Folder then file name for a copy of the email to be sent to this folder
        ShadowCopy = GetNodeValue("SMTPSettingsDoc", "ShadowCopy", "")
        TestAddress = GetNodeValue("SMTPSettingsDoc", "TestAddress", "")
        ErrorAddress = GetNodeValue("SMTPSettingsDoc", "ErrorAddress", "")

        'Default value for Port is 25
        PortVal = GetNodeValue("SMTPSettingsDoc", "SMTPPort", "")
        If Not (PortVal = "") And IsNumeric(PortVal) Then
            SMTPPort = CInt(PortVal)
        End If

        Val = GetNodeValue("SMTPSettingsDoc", "MessagePause", "")
        If Not (Val = "") And IsNumeric(Val) Then
            MessagePause = CInt(Val)
        End If

        'Default value for SSL is False
        SSLVal = GetNodeValue("SMTPSettingsDoc", "SSL", "")
        If SSLVal = "True" Then
            SSL = True
        Else
            SSL = False
        End If

    End Sub
#End Region

#Region "Save Nodes"
    Public Sub SaveNodes(ByVal FileName As String)

        SetNodeValue("SMTPSettingsDoc", "Processing", Processing)
        SetNodeValue("SMTPSettingsDoc", "SMTPServer", SMTPServer)
        SetNodeValue("SMTPSettingsDoc", "SMTPFrom", SMTPFrom)
        If SMTPAuthentication Then
            SetNodeValue("SMTPSettingsDoc", "SMTPUseAuthentication", "Set")
        Else
            'Clear the value
            SetNodeValue("SMTPSettingsDoc", "SMTPUseAuthentication", "")
        End If
        SetNodeValue("SMTPSettingsDoc", "SMTPUser", SMTPUser)
        'Save either the encrypted or the unencrypted password and clear the other
        If SMTPEncryptPassword Then
            Dim Des As New Simple3Des("SMTP_PASSWORD_KEY_PLACEHOLDER")
            Dim SMTPEncryptedPassword As String = Des.EncryptData(SMTPPassword)
            SetNodeValue("SMTPSettingsDoc", "SMTPEncryptedPassword", SMTPEncryptedPassword)
            SetNodeValue("SMTPSettingsDoc", "SMTPPassword", "")
        Else
            SetNodeValue("SMTPSettingsDoc", "SMTPEncryptedPassword", "")
            SetNodeValue("SMTPSettingsDoc", "SMTPPassword", SMTPPassword)
        End If

        'Folder then file name for a copy of the email to be sent to this folder
        SetNodeValue("SMTPSettingsDoc", "ShadowCopy", ShadowCopy)
        SetNodeValue("SMTPSettingsDoc", "TestAddress", TestAddress)
        SetNodeValue("SMTPSettingsDoc", "ErrorAddress", ErrorAddress)

        SetNodeValue("SMTPSettingsDoc", "SMTPPort", SMTPPort.ToString)
        SetNodeValue("SMTPSettingsDoc", "MessagePause", MessagePause.ToString)
        If SSL Then
            SetNodeValue("SMTPSettingsDoc", "SSL", "True")
        Else
            SetNodeValue("SMTPSettingsDoc", "SSL", "False")
        End If

        SaveFile(FileName)

    End Sub
#End Region

End Class
End Namespace
