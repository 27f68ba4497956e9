Imports System.Xml
Imports CrystalDecisions.Shared

Namespace AlraTro
    ''' <summary>
    ''' Holds the fields of one DatabaseRecord at a time. ParseNode fills them from the document
    ''' loaded through the inherited LoadDoc and xmlDoc, and ClearNodes empties them between
    ''' records.
    ''' </summary>
    Public Class clsDatabaseDoc
        Inherits clsRecordDoc

        Public Server As String
        Public Database As String
        Public User As String
        Public Password As String
        Public UseEncryptedPassword As Boolean = False
        Public EncryptedPassword As String
        Public UseTrusted As Boolean

        Public RecID As Integer
        Public NewServer As String
        Public NewDatabase As String
        Public SetLocation As Boolean

        Public PropertyBag As String


        ''' <summary>
        ''' The highest RecID seen while scanning, so a new record can take the next number.
        ''' </summary>
        Dim MaxNode As Integer

        ''' <summary>
        ''' Scans the records in order. The first one whose Server and Database equal the
        ''' connection's values leaves its fields filled for the caller and returns without saving;
        ''' the user name is not compared. If none matches, a new record is appended with RecID one
        ''' above the highest seen, the file is saved, and the fields are cleared. RecIDs 0, 2 and 5
        ''' give 6, and an empty file gives 0.
        ''' </summary>
        Public Sub FindPassword(ByVal FileName As String, ByVal myConnectionInfo As ConnectionInfo)
            Dim TestServer As String
            Dim TestDatabase As String
            TestServer = myConnectionInfo.ServerName
            TestDatabase = myConnectionInfo.DatabaseName
            Dim TestUser As String = myConnectionInfo.UserID
            If xmlDoc Is Nothing Then
                LoadDoc(FileName, "DatabaseRecord")
            End If
            Dim xmlList As XmlNodeList = xmlDoc.GetElementsByTagName("DatabaseRecord")
            MaxNode = -1
            CurrentRecord = 0
            If xmlList.Count > 0 Then
                Dim xNode As XmlNode
                For Each xNode In xmlList
                    ' ParseNode only sets fields for elements that are present, so without this
                    ' clearing, values from the previous record would carry over.
                    ClearNodes()
                    CurrentRecord += 1
                    ParseNode(xNode)
                    If MaxNode < RecID Then MaxNode = RecID
                    If TestServer = Server And TestDatabase = Database Then
                        'we have a matching record
                        Exit Sub
                    End If
                Next
            End If
            Dim xParent As XmlNode = xmlDoc.SelectSingleNode("DatabaseDoc")
            Dim xCurrent As XmlNode = AlraTroShared.AddXMLElement(xmlDoc, xParent, "DatabaseRecord", "")
            AlraTroShared.AddXMLElement(xmlDoc, xCurrent, "RecID", (MaxNode + 1).ToString)
            AlraTroShared.AddXMLElement(xmlDoc, xCurrent, "Server", TestServer)
            AlraTroShared.AddXMLElement(xmlDoc, xCurrent, "Database", TestDatabase)
            ' A trusted connection stores no user or password. Otherwise an empty Password element
            ' is written so the record is ready to be filled in.
            If myConnectionInfo.IntegratedSecurity Then
                AlraTroShared.AddXMLElement(xmlDoc, xCurrent, "UseTrusted", "Yes")
            Else
                AlraTroShared.AddXMLElement(xmlDoc, xCurrent, "UseTrusted", "No")
                AlraTroShared.AddXMLElement(xmlDoc, xCurrent, "User", TestUser)
                AlraTroShared.AddXMLElement(xmlDoc, xCurrent, "Password", "")
            End If

            xmlDoc.Save(FileName)
            ClearNodes()
        End Sub

        Private Sub ClearNodes()
            Server = ""
            Database = ""
            User = ""
            Password = ""
            EncryptedPassword = ""
            UseEncryptedPassword = False
            UseTrusted = False

            SetLocation = False
            NewDatabase = ""
            NewServer = ""

            RecID = 0
        End Sub

        Private Sub ParseNode(ByVal myNode As XmlNode)
            Dim xChild As XmlNode
            For Each xChild In myNode.ChildNodes
                Dim xName As String = xChild.Name
                If xName = "RecID" Then
                    ' CInt throws when RecID is not numeric, which stops the whole scan.
                    RecID = CInt(xChild.InnerText)
                ElseIf xName = "Server" Then
                    Server = xChild.InnerText
                ElseIf xName = "Database" Then
                    Database = xChild.InnerText
                ElseIf xName = "User" Then
                    User = xChild.InnerText
                ElseIf xName = "Password" Then
                    Password = xChild.InnerText
                ElseIf xName = "EncryptedPassword" Then
                    ' Whichever of Password and EncryptedPassword comes later in the record
                    ' decides the password. An empty encrypted value leaves Password as it was
                    ' read.
                    Dim EncryptedText As String = xChild.InnerText
                    If EncryptedText <> "" Then
                        UseEncryptedPassword = True
                        Dim edc As New Simple3Des("ENCRYPTION_KEY_PLACEHOLDER")
                        Password = edc.DecryptData(EncryptedText)
                    Else
                        UseEncryptedPassword = False
                    End If
                ElseIf xName = "UseTrusted" Then
                    ' Only the exact text "Yes" counts as true. Anything else, including "yes",
                    ' gives False.
                    If xChild.InnerText = "Yes" Then
                        UseTrusted = True
                    Else
                        UseTrusted = False
                    End If
                ElseIf xName = "SetLocation" Then
                    If xChild.InnerText = "Yes" Then
                        SetLocation = True
                    Else
                        SetLocation = False
                    End If
                ElseIf xName = "NewServer" Then
                    NewServer = xChild.InnerText
                ElseIf xName = "NewDatabase" Then
                    NewDatabase = xChild.InnerText
                End If
            Next
        End Sub

    End Class
End Namespace
