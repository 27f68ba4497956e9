' Keeps small XML files in memory behind an XmlDocument: a base class loads, creates, saves and
' reads or writes child elements of a named element, and three subclasses build on it for
' name-value settings, keyed records, and fixed string lists. All of them share the xmlDoc,
' xmlFile, xmlDir and RootNode state of AlraTroClass. LoadDoc, ClearXML or LoadList should run
' first, since several methods use xmlDoc without checking it for Nothing. Edits change only the
' in-memory document until SaveFile, SaveDoc or SaveList writes it out. Header text and element
' creation are delegated to AlraTroShared.
Imports VB = Microsoft.VisualBasic
Imports System.IO
Imports System.Threading
Imports System.Xml

Namespace AlraTro
Public Class AlraTroClass
    ''' <summary>
    ''' Path of the file last loaded or saved; RefreshDoc and RecordCount treat an empty value as no
    ''' document.
    ''' </summary>
    Public xmlFile As String
    ''' <summary>
    ''' Directory part of xmlFile, updated alongside it by LoadDoc and SaveFile.
    ''' </summary>
    Public xmlDir As String
    ''' <summary>
    ''' Name or XPath of the base element that the setting methods and RefreshDoc work against.
    ''' </summary>
    Public RootNode As String
    ''' <summary>
    ''' The single document that every method of the class and its subclasses reads and edits.
    ''' </summary>
    Public xmlDoc As XmlDocument

    ''' <summary>
    ''' Throws away the current document and starts a new one from the header text
    ''' AlraTroShared.XMLHeader builds from xmlFile and sBase, then makes sBase the root used by
    ''' later calls.
    ''' </summary>
    Public Sub ClearXML(ByVal sBase As String)
        xmlDoc = New XmlDocument
        xmlDoc.LoadXml(AlraTroShared.XMLHeader(xmlFile, sBase))
        RootNode = sBase
    End Sub
    Public Sub CreateDoc(ByRef xDoc As XmlDocument, ByVal FileName As String, ByRef Root As String)
        xDoc.LoadXml(AlraTroShared.XMLHeader(xmlFile, Root))
    End Sub
    ''' <summary>
    ''' A missing file is not an error: the document is built from the header instead. Either way
    ''' the path and root are recorded afterwards, so later saves and refreshes go to FileName.
    ''' </summary>
    Public Sub LoadDoc(ByVal FileName As String, ByVal Root As String)
        Dim ex As Exception
        xmlDoc = New XmlDocument
        If File.Exists(FileName) Then
            Try
                ' Clearing the resolver stops the load from fetching external DTDs or entities.
                xmlDoc.XmlResolver = Nothing
                xmlDoc.Load(FileName)
            Catch ex
                ' A load failure is written to two diagnostic files rather than raised, so the
                ' caller carries on with the empty document created above.
                File.WriteAllText(AlraTroShared.SharedFolder + "Diagnostics\LoadDocError.txt", ex.StackTrace.ToString)
                File.WriteAllText(AlraTroShared.SharedFolder + "Diagnostics\LoadDocDetails.txt", "Error Loading XML Document=" + FileName)
            End Try
        Else
            CreateDoc(xmlDoc, FileName, Root)
        End If
        xmlFile = FileName
        xmlDir = System.IO.Path.GetDirectoryName(FileName)
        RootNode = Root
    End Sub

    ''' <summary>
    ''' Writes xmlDoc to sFile and, only once the save succeeds, makes sFile the current file and
    ''' directory.
    ''' </summary>
    Public Sub SaveFile(ByVal sFile As String)
        Dim ex As Exception
        If sFile = "" Then
            Throw New clsKiwiError("No File Name")
        End If
        Try
            xmlDoc.Save(sFile)
        Catch ex
            ' A failed save is retried once after half a second. If it fails again, the
            ' clsKiwiError carries the text of the first exception.
            Thread.Sleep(500)
            Try
                xmlDoc.Save(sFile)
            Catch xx As Exception
                Throw New clsKiwiError("Cannot save XML document: " + ex.ToString)
            End Try
        End Try
        xmlFile = sFile
        xmlDir = System.IO.Path.GetDirectoryName(sFile)
    End Sub

    ''' <summary>
    ''' Reloads the current file from disk and discards any in-memory edits. Nothing happens if no
    ''' file or root is known or the file no longer exists.
    ''' </summary>
    Public Sub RefreshDoc()
        If xmlFile = "" Then Exit Sub
        If RootNode = "" Then Exit Sub

        If File.Exists(xmlFile) Then
            LoadDoc(xmlFile, RootNode)
        End If
    End Sub
    ''' <summary>
    ''' Root is evaluated as an XPath. Only direct children of the first node it selects are
    ''' examined, and the first child whose name equals sElement wins. A missing document, root or
    ''' child all give sDefault.
    ''' </summary>
    Public Function GetNodeValue(ByVal Root As String, ByVal sElement As String, ByVal sDefault As String) As String
        Dim xElement As XmlNode
        Dim xNode As XmlNode

        If xmlDoc Is Nothing Then Return sDefault
        xElement = xmlDoc.SelectSingleNode(Root)
        If xElement Is Nothing Then
            Return sDefault
        End If

        For Each xNode In xElement.ChildNodes
            If xNode.Name = sElement Then Return xNode.InnerText
        Next
        Return sDefault

    End Function
    ''' <summary>
    ''' Updates the first direct child of Root named sElement, or appends a new one through
    ''' AlraTroShared.AddXMLElement. With no document yet, a fresh one is started with Root as its
    ''' base.
    ''' </summary>
    Public Sub SetNodeValue(ByVal Root As String, ByVal sElement As String, ByVal sValue As String)
        Dim xElement As XmlNode
        Dim xNode As XmlNode

        If xmlDoc Is Nothing Then
            xmlDoc = New XmlDocument
            ClearXML(Root)
        End If

        xElement = xmlDoc.SelectSingleNode(Root)
        If xElement Is Nothing Then
            Throw New clsKiwiError("Cannot save field in XML File")
        End If

        For Each xNode In xElement.ChildNodes
            If xNode.Name = sElement Then
                xNode.InnerText = sValue
                Exit Sub
            End If
        Next

        AlraTroShared.AddXMLElement(xmlDoc, xElement, sElement, sValue)
    End Sub
    ''' <summary>
    ''' Like SetNodeValue, but always appends, so repeated calls with the same sElement produce
    ''' duplicate children, as SaveList relies on.
    ''' </summary>
    Public Sub AddElement(ByVal Root As String, ByVal sElement As String, ByVal sValue As String)
        Dim xElement As XmlNode

        If xmlDoc Is Nothing Then
            xmlDoc = New XmlDocument
            ClearXML(Root)
        End If

        xElement = xmlDoc.SelectSingleNode(Root)
        If xElement Is Nothing Then
            Throw New clsKiwiError("Cannot save field in XML File")
        End If

        AlraTroShared.AddXMLElement(xmlDoc, xElement, sElement, sValue)

    End Sub
    ''' <summary>
    ''' Loads DocFile into xmlDoc, replacing the current document, and returns the name of the last
    ''' top-level node. For a file holding an XML declaration followed by one element, that is the
    ''' element's name. A missing file gives "".
    ''' </summary>
    Public Function FindRoot(ByVal DocFile As String) As String
        Dim xChild As XmlNode
        If File.Exists(DocFile) Then
            FindRoot = ""
            xmlDoc = New XmlDocument
            xmlDoc.XmlResolver = Nothing
            xmlDoc.Load(DocFile)
            For Each xChild In xmlDoc.ChildNodes
                FindRoot = xChild.Name
            Next
            Exit Function
        End If

        Return ""
    End Function
    ''' <summary>
    ''' Uses the RootNode parameter, not the field of the same name. Returns the children of the
    ''' first element with that tag anywhere in the document, or Nothing if there is none.
    ''' </summary>
    Public Function SubNodeList(ByVal RootNode As String) As XmlNodeList
        Dim myList As XmlNodeList

        myList = xmlDoc.GetElementsByTagName(RootNode)
        If myList Is Nothing OrElse myList.Count = 0 Then Return Nothing
        Return myList.Item(0).ChildNodes

    End Function

End Class
''' <summary>
''' Exception type raised by these classes for missing file names, missing base elements and failed
''' saves.
''' </summary>
Public Class clsKiwiError
    Inherits Exception
    Public Sub New(ByVal Message As String)
        MyBase.New(Message)
    End Sub
End Class
Public Class clsSettingDoc
    Inherits AlraTroClass
    ''' <summary>
    ''' Sets the first direct child of the RootNode element named sElement, or appends a new child
    ''' if none matches. The base element must already exist or a clsKiwiError is raised.
    ''' </summary>
    Public Sub SaveSettingNode(ByVal sElement As String, ByVal sValue As String)
        Dim bElementMissing As Boolean = True
        Dim xElement As XmlNode = xmlDoc.SelectSingleNode(RootNode)
        Dim xNode As XmlNode
        Dim xChild As XmlElement

        If xElement Is Nothing Then
            Throw New clsKiwiError("Missing Base Document=" + RootNode)
        End If
        For Each xNode In xElement.ChildNodes
            If xNode.Name = sElement Then
                xNode.InnerText = sValue
                bElementMissing = False
                Exit For
            End If
        Next
        If bElementMissing Then
            xChild = xmlDoc.CreateElement(sElement)
            xChild.InnerText = sValue
            xElement.AppendChild(xChild)
        End If
    End Sub
    Public Function GetSettingNode(ByVal sElement As String, ByVal sDefault As String) As String
        Dim xElement As XmlNode
        Dim xNode As XmlNode

        ' With no document this returns Nothing rather than sDefault.
        If xmlDoc Is Nothing Then Return Nothing

        xElement = xmlDoc.SelectSingleNode(RootNode)
        If xElement Is Nothing Then Return sDefault
        For Each xNode In xElement.ChildNodes
            If xNode.Name = sElement Then Return xNode.InnerText
        Next

        Return sDefault

    End Function
    ''' <summary>
    ''' Matches only a direct child of RootNode named sElement that carries the exact
    ''' AttributeCode="AttributeValue" pair. Otherwise a new element with that single attribute is
    ''' appended, so one element name can hold several values told apart by attribute.
    ''' </summary>
    Public Sub SaveSettingNodeWithAttribute(ByVal AttributeCode As String, ByVal AttributeValue As String, ByVal sElement As String, ByVal sValue As String)
        Dim bElementMissing As Boolean = True
        Dim xElement As XmlNode = xmlDoc.SelectSingleNode(RootNode)
        Dim xNode As XmlNode
        Dim xatt As XmlAttribute
        Dim xChild As XmlElement
        Dim xNewAttribute As XmlAttribute
        If xElement Is Nothing Then
            Throw New clsKiwiError("Missing Base Document=" + RootNode)
        End If
        For Each xNode In xElement.ChildNodes
            If xNode.Name = sElement Then
                For Each xatt In xNode.Attributes
                    If xatt.Name = AttributeCode And xatt.Value = AttributeValue Then
                        xNode.InnerText = sValue
                        bElementMissing = False
                        Exit Sub
                    End If
                Next
            End If
        Next
        If bElementMissing Then
            xChild = xmlDoc.CreateElement(sElement)
            xNewAttribute = xmlDoc.CreateAttribute(AttributeCode)
            xNewAttribute.Value = AttributeValue
            xChild.SetAttributeNode(xNewAttribute)
            xChild.InnerText = sValue
            xElement.AppendChild(xChild)
        End If
    End Sub
    Public Function GetSettingNodeWithAttribute(ByVal AttributeCode As String, ByVal AttributeValue As String, ByVal sElement As String, ByVal sDefault As String) As String
        Dim xNode As XmlNode
        Dim xatt As XmlAttribute
        Dim xList As XmlNodeList

        If xmlDoc Is Nothing Then Return sDefault

        ' Unlike the save above, this searches elements named sElement anywhere in the document,
        ' not just under RootNode.
        xList = xmlDoc.GetElementsByTagName(sElement)
        If xList Is Nothing Then Return sDefault

        For Each xNode In xList
            For Each xatt In xNode.Attributes
                If xatt.Name = AttributeCode And xatt.Value = AttributeValue Then Return xNode.InnerText
            Next
        Next

        Return sDefault

    End Function
End Class
Public Class clsRecordDoc
    Inherits AlraTroClass

    ''' <summary>
    ''' One-based position of the key element examined last by GetField, or -1 when that lookup had
    ''' no list.
    ''' </summary>
    Public CurrentRecord As Integer
    ''' <summary>
    ''' Key values filled in by GetIndex in document order.
    ''' </summary>
    Public CurrentIndex() As String
    ''' <summary>
    ''' Save failures are logged through AlraTroShared.WriteEventError and not raised, so callers
    ''' cannot tell whether the write happened.
    ''' </summary>
    Public Sub SaveDoc(ByVal FileName As String)
        Try
            xmlDoc.Save(FileName)
        Catch ex As Exception
            AlraTroShared.WriteEventError("AlraTro", "Cannot Save Document=" + FileName)
        End Try
    End Sub
    Public Sub SaveField(ByVal Root As String, ByVal RecordField As String, ByVal KeyField As String, ByVal RecordKey As String, ByVal sElement As String, ByVal sValue As String)
        ' Search for the matching KeyField
        ' if not found, then create two new elements - the KeyField and the record field
        ' if found, then  search the children for the sElement
        ' If Matching element found, then save value
        ' if no element, then create new sElement
        Dim xRoot As XmlNode
        ' bAllocate stays True until a key element with RecordKey is found. bCreate stays True
        ' until that record already holds sElement.
        Dim bCreate As Boolean = True
        Dim bAllocate As Boolean = True
        Dim xKeys As XmlNode = Nothing
        Dim xKeylist As XmlNodeList
        Dim xNode As XmlNode
        Dim xNew As XmlElement
        Dim xChild As XmlElement
        xRoot = xmlDoc.SelectSingleNode(Root)

        ' Key elements are searched across the whole document, and a record is whatever element is
        ' the key's parent.
        xKeylist = xmlDoc.GetElementsByTagName(KeyField)

        If xKeylist Is Nothing Then
            Throw New clsKiwiError("Missing Base Document=" + Root)
        End If
        For Each xKeys In xKeylist
            If xKeys.InnerText = RecordKey Then
                bAllocate = False
                For Each xNode In xKeys.ParentNode.ChildNodes
                    If xNode.Name = sElement Then
                        xNode.InnerText = sValue
                        bCreate = False
                        Exit For
                    End If
                Next
            End If
            If Not bAllocate Then Exit For
        Next
        If bAllocate Then
            ' No match: builds <RecordField><KeyField>RecordKey</KeyField></RecordField> under
            ' Root. For example, key "7" creates <Person><ID>7</ID></Person> and the step below
            ' then adds <Name>.
            xNew = xmlDoc.CreateElement(KeyField)
            xNew.InnerText = RecordKey
            xKeys = xmlDoc.CreateElement(RecordField)
            xKeys.AppendChild(xNew)
            xRoot.AppendChild(xKeys)
        Else
            ' A match leaves xKeys on the key element, so it moves up to the record before any new
            ' field is appended.
            xKeys = xKeys.ParentNode
        End If
        If bCreate Then
            xChild = xmlDoc.CreateElement(sElement)
            xChild.InnerText = sValue
            xKeys.AppendChild(xChild)
        End If
    End Sub

    ''' <summary>
    ''' Deletes every record, the parent of an IDTag element whose text equals IDValue, and writes
    ''' the file to xmlFile after each deletion.
    ''' </summary>
    Public Sub RemoveRecord(ByVal RootID As String, ByVal IDTag As String, ByVal IDValue As String)
        Dim xKeyList As XmlNodeList
        Dim xKey As XmlNode
        Dim xParent As XmlNode
        Dim xSubParent As XmlNode

        xKeyList = xmlDoc.GetElementsByTagName(IDTag)
        If xKeyList.Count < 1 Then Exit Sub

        ' The list is live, so the walk goes over a copy of it.
        For Each xKey In xKeyList.Cast(Of XmlNode).ToList
            If xKey.InnerText = IDValue Then
                xParent = xKey.ParentNode
                xSubParent = xParent.ParentNode
                xSubParent.RemoveChild(xParent)
                SaveDoc(xmlFile)
            End If
        Next

    End Sub
    ''' <summary>
    ''' Finds the first key element whose text equals RecordKey and returns the value of the first
    ''' sibling named sElement. On a miss, CurrentRecord ends equal to the number of keys examined.
    ''' </summary>
    Public Function GetField(ByVal KeyField As String, ByVal RecordKey As String, ByVal sElement As String, ByVal sDefault As String) As String
        ' Search for record matching RecordKey
        ' if found, extract element value
        Dim xKeyList As XmlNodeList
        Dim xKey As XmlNode
        Dim xNode As XmlNode
        xKeyList = xmlDoc.GetElementsByTagName(KeyField)
        If xKeyList Is Nothing Then
            CurrentRecord = -1
            Return sDefault
        End If
        CurrentRecord = 0
        For Each xKey In xKeyList
            CurrentRecord += 1
            If xKey.InnerText = RecordKey Then
                For Each xNode In xKey.ParentNode.ChildNodes
                    If xNode.Name = sElement Then
                        Return xNode.InnerText
                    End If
                Next
                Return sDefault
            End If

        Next

        Return sDefault

    End Function
    ''' <summary>
    ''' Returns the distinct text values of every FieldName element, in first-seen order. Values
    ''' "a", "b", "a" give {"a", "b"}. No elements give {""}, since splitting an empty string yields
    ''' one empty item.
    ''' </summary>
    Public Function GetFieldList(ByVal FieldName As String) As String()
        Dim xKeyList As XmlNodeList
        Dim xsb As System.Text.StringBuilder = New System.Text.StringBuilder
        Dim xKey As XmlNode
        Dim xItem As String
        Dim xList() As String

        xKeyList = xmlDoc.GetElementsByTagName(FieldName)
        If xKeyList Is Nothing Then
            ReDim xList(0)
            xList(0) = ""
            Return xList
        End If
        For Each xKey In xKeyList
            xItem = xKey.InnerText
            If xsb.ToString = "" Then
                xsb.Append(xItem)
            Else
                ' Duplicates are found by splitting the text built so far on ";", so a value that
                ' itself contains ";" is stored as separate items.
                If Array.IndexOf(Split(xsb.ToString, ";"), xItem) < 0 Then
                    xsb.Append(";" + xItem)
                End If
            End If

        Next

        Return Split(xsb.ToString, ";")
    End Function
    ''' <summary>
    ''' Counts KeyField elements anywhere in the document, and returns 0 when no file has been
    ''' loaded or saved.
    ''' </summary>
    Public Function RecordCount(ByVal KeyField As String) As Integer
        Dim xKeyList As XmlNodeList

        If xmlFile = "" Then Return 0

        xKeyList = xmlDoc.GetElementsByTagName(KeyField)
        If xKeyList Is Nothing Then Return 0

        Return xKeyList.Count

    End Function
    Public Sub GetIndex(ByVal KeyField As String)
        Dim xKeyList As XmlNodeList
        Dim xKey As XmlNode
        Dim xIndex As String

        If xmlFile = "" Then
            ' An empty array, so GetNextIndex sees no keys.
            ReDim CurrentIndex(-1)
            Exit Sub
        End If
        xIndex = ""
        xKeyList = xmlDoc.GetElementsByTagName(KeyField)
        If xKeyList Is Nothing Then
            ReDim CurrentIndex(-1)
        Else
            For Each xKey In xKeyList
                If xIndex = "" Then
                    xIndex = xKey.InnerText
                Else
                    xIndex = xIndex + ";" + xKey.InnerText
                End If
            Next
        End If
        ' With no key elements, xIndex stays "" and the split gives one empty item.
        CurrentIndex = Split(xIndex, ";")
    End Sub
    ''' <summary>
    ''' Returns one more than the largest numeric key and skips non-numeric ones. Keys "3", "7", "x"
    ''' give "8", and no keys give "1". GetIndex runs first, so CurrentIndex is refreshed as a side
    ''' effect.
    ''' </summary>
    Public Function GetNextIndex(ByVal KeyField As String) As String
        Dim KeyValue As Integer
        Dim myIndex As Integer
        Dim I As Integer
        myIndex = 0
        GetIndex(KeyField)
        For I = 0 To VB.UBound(CurrentIndex, 1)
            If IsNumeric(CurrentIndex(I)) Then
                KeyValue = CInt(CurrentIndex(I))
                If KeyValue > myIndex Then
                    myIndex = KeyValue
                End If
            End If
        Next
        Return (myIndex + 1).ToString
    End Function

    Public Function GetNodeList(ByVal NodeName As String) As XmlNodeList
        Return xmlDoc.GetElementsByTagName(NodeName)
    End Function

End Class
Public Class clsListDoc
    Inherits AlraTroClass
    ''' <summary>
    ''' Held outside the XML document. The list is built in memory and only turned into XML by
    ''' SaveList.
    ''' </summary>
    Private InternalList() As String
    Public Count As Integer = 0
    ''' <summary>
    ''' The argument is the highest index, not the length: NewList(4) makes five empty items, 0 to
    ''' 4, and sets Count to 5.
    ''' </summary>
    Public Sub NewList(ByVal ListLength As Integer)
        Dim I As Integer
        ReDim InternalList(ListLength)
        For I = 0 To ListLength
            InternalList(I) = ""
        Next
        Count = ListLength + 1
    End Sub

    Public Sub SaveItem(ByVal ListIndex As Integer, ByVal ListValue As String)
        InternalList(ListIndex) = ListValue
    End Sub

    Public Function GetItem(ByVal ListIndex As Integer) As String
        Return InternalList(ListIndex)
    End Function

    Public Function FullList() As String()
        Return InternalList
    End Function

    ''' <summary>
    ''' Rebuilds the document from scratch, with one ItemNode element per list entry under RootNode
    ''' in list order, then writes it to FileName.
    ''' </summary>
    Public Sub SaveList(ByVal FileName As String, ByVal RootNode As String, ByVal ItemNode As String)
        Dim myItem As String
        xmlDoc = New XmlDocument

        ClearXML(RootNode)
        For Each myItem In InternalList
            AddElement(RootNode, ItemNode, myItem)
        Next
        SaveFile(FileName)
    End Sub

    Public Sub LoadList(ByVal FileName As String, ByVal RootNode As String, ByVal ItemNode As String)
        Dim xNodeList As XmlNodeList
        Dim I As Integer

        xmlDoc = New XmlDocument

        ' A missing file leaves only the header document, so the list below becomes a single empty
        ' item.
        LoadDoc(FileName, RootNode)
        xNodeList = xmlDoc.GetElementsByTagName(ItemNode)
        If xNodeList Is Nothing Then Exit Sub
        If xNodeList.Count = 0 Then
            ' An empty file still gives a one-item list holding "", which keeps GetItem(0) and
            ' FullList valid.
            ReDim InternalList(0)
            InternalList(0) = ""
            Me.Count = 1
            Exit Sub
        End If
        ReDim InternalList(xNodeList.Count - 1)
        Me.Count = xNodeList.Count
        For I = 0 To xNodeList.Count - 1
            InternalList(I) = xNodeList.Item(I).InnerText

        Next
    End Sub

End Class

End Namespace
