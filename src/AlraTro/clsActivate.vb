Imports System.IO
Imports System.Xml

Namespace AlraTro
    ''' <summary>
    ''' Keeps the license state in public fields and moves it to and from the activation XML file.
    ''' Load reads the file through ParseActivateFile, or writes a new one on first run. ApplyCode
    ''' validates a code with FailCheckDigits, stores it and saves. SaveXMLFile builds its output in
    ''' the inherited xmlDoc using ClearXML and SaveFile.
    ''' </summary>
    Public Class clsActivate
        Inherits AlraTroClass

        ''' <summary>
        ''' The date fields start three years back, so any valid date read from the file passes the
        ''' newer-date tests in ParseActivateFile.
        ''' </summary>
        Public LicenseName As String = "Trial Version for evaluation purposes"
        Public LicenseDate As Date = Today.AddYears(-3)
        Public ActivationCode As String = ""
        ''' <summary>
        ''' Reset does not touch ActivationDate. Unless the file or ApplyCode sets it, ExpiredDate
        ''' (this date plus 40 days) is already in the past.
        ''' </summary>
        Public ActivationDate As Date = Today.AddYears(-3)
        Public ExtendCode As String = ""
        Public MaintenanceDate As Date = Today.AddYears(-3)

        Public Trial As Boolean

        ''' <summary>
        ''' The file name is appended directly to SharedFolder, so SharedFolder needs to end with a
        ''' path separator.
        ''' </summary>
        Public ActivateFile As String = AlraTroShared.SharedFolder & "activate.xml"

        Public Sub New()

        End Sub

        ''' <summary>
        ''' Reset restores only the name and the license date. ActivationCode, ExtendCode and the
        ''' other dates keep what they held, so calling Load again keeps codes unless the file
        ''' replaces them.
        ''' </summary>
        Public Sub Reset()
            LicenseName = "Trial Version for evaluation purposes"
            ' Because this sets LicenseDate to today before parsing, a stored LicenseDate can only
            ' replace it if it is later than today. That later date is then clamped to yesterday.
            LicenseDate = Today
        End Sub

        ''' <summary>
        ''' On first run, when no file exists, today becomes both the license date and the
        ''' activation date, and the file is written at once. This starts the 40-day trial that
        ''' ExpiredDate measures.
        ''' </summary>
        Public Sub Load()
            Reset()
            Dim xFile As New XmlDocument
            If File.Exists(ActivateFile) Then
                xFile.Load(ActivateFile)
                ParseActivateFile(xFile)
            Else
                LicenseDate = Today
                ActivationDate = Today
                SaveXMLFile(ActivateFile)
            End If
        End Sub

        ''' <summary>
        ''' Reads the children of the ActivationDoc root in document order. Elements it does not
        ''' know, such as Machine and User, are ignored. Order matters: the ExtendCode test reads
        ''' ActivationCode, which is only set if that element comes first, as SaveXMLFile writes it.
        ''' </summary>
        Private Sub ParseActivateFile(ByVal xFile As XmlDocument)
            Dim xParent As XmlNode
            Dim checkDate As Date 'used to check a date to see which date should be used (newer date)
            Dim checkDateString As String


            xParent = xFile.SelectSingleNode("ActivationDoc")
            If xParent Is Nothing Then
                'must be a v1.1 or earlier file
            Else
                Dim xChild As XmlNode
                Dim CheckString As String
                For Each xChild In xParent.ChildNodes
                    CheckString = xChild.Name
                    If CheckString = "LicenseName" Then
                        LicenseName = xChild.InnerText
                    ElseIf CheckString = "ActivationCode" Then
                        ' If any one code in the semicolon list fails its check digits, the whole
                        ' element is blanked. So "good;bad" leaves ActivationCode empty. The loop
                        ' still checks the rest of the codes, because xCodes was split before the
                        ' text was cleared.
                        Dim xCodes() As String = Split(xChild.InnerText, ";")
                        Dim xCode As String
                        For Each xCode In xCodes
                            If FailCheckDigits(xCode) Then
                                xChild.InnerText = "" 'not a valid code so delete it
                            End If
                        Next
                        ActivationCode = xChild.InnerText
                    ElseIf CheckString = "ActivationDate" Then
                        'activation date should be the newest one that is not later than today
                        checkDateString = xChild.InnerText
                        If IsDate(checkDateString) Then
                            checkDate = CDate(checkDateString)
                            If checkDate > ActivationDate Then
                                'then this is a newer one
                                ActivationDate = checkDate
                            End If
                            ' A future stored date is clamped to yesterday. With the 40-day rule
                            ' in ExpiredDate, the trial then ends 39 days from today.
                            If ActivationDate > Today Then
                                ActivationDate = Today.AddDays(-1)
                            End If
                        End If
                    ElseIf CheckString = "LicenseDate" Then
                        'license date should be the newest one that is not later than today
                        checkDateString = xChild.InnerText
                        If IsDate(checkDateString) Then
                            checkDate = CDate(checkDateString)
                            If checkDate > LicenseDate Then
                                'then this is a newer one
                                LicenseDate = checkDate
                            End If
                            If LicenseDate > Today Then
                                LicenseDate = Today.AddDays(-1)
                            End If
                        End If
                    ElseIf CheckString = "ExpiredDate" Then
                        checkDateString = xChild.InnerText
                        If IsDate(checkDateString) Then
                            checkDate = CDate(checkDateString)
                            If checkDate > LicenseDate Then
                                'then this is a newer one
                                LicenseDate = checkDate
                            End If
                            If LicenseDate > Today Then
                                LicenseDate = Today.AddDays(-40)
                            End If
                        End If
                    ElseIf CheckString = "ExtendCode" Then
                        ' An extend code is dropped when any activation code is present or its
                        ' check digits fail. If it lacks an EX segment or its month has passed,
                        ' ExtendCode keeps its earlier value.
                        If ActivationCode <> "" Then
                            ExtendCode = ""
                        ElseIf FailCheckDigits(xChild.InnerText) Then
                            ExtendCode = ""
                        ElseIf ProductCheck(xChild.InnerText, "EX") Then
                            If GetExtendDate(xChild.InnerText) >= Today Then
                                ExtendCode = xChild.InnerText
                            End If
                        End If
                    ElseIf CheckString = "MaintenanceDate" Then
                        checkDateString = xChild.InnerText
                        If IsDate(checkDateString) Then
                            checkDate = CDate(checkDateString)
                            If checkDate > LicenseDate Then
                                'then this is a newer one
                                LicenseDate = checkDate
                            End If
                            If LicenseDate > Today Then
                                LicenseDate = Today.AddDays(-40)
                            End If
                        End If
                    End If
                Next
            End If
        End Sub

        ''' <summary>
        ''' Rebuilds the whole document from the current fields. The ActivationDate element gets Now
        ''' rather than the field, so every save records the save time, and the newest-date rule in
        ''' ParseActivateFile picks it up on the next Load. Dates pass through InternalDateFormat
        ''' and must be readable by IsDate when read back.
        ''' </summary>
        Public Sub SaveXMLFile(ByVal sFile As String)
            ClearXML("ActivationDoc")
            Dim xParent As XmlNode
            xParent = xmlDoc.SelectSingleNode("ActivationDoc")
            AlraTroShared.AddXMLElement(xmlDoc, xParent, "LicenseName", LicenseName)
            AlraTroShared.AddXMLElement(xmlDoc, xParent, "LicenseDate", AlraTroShared.InternalDateFormat(LicenseDate))
            AlraTroShared.AddXMLElement(xmlDoc, xParent, "ActivationCode", ActivationCode)
            AlraTroShared.AddXMLElement(xmlDoc, xParent, "ActivationDate", AlraTroShared.InternalDateFormat(Now))
            AlraTroShared.AddXMLElement(xmlDoc, xParent, "ExtendCode", ExtendCode)
            AlraTroShared.AddXMLElement(xmlDoc, xParent, "MaintenanceDate", AlraTroShared.InternalDateFormat(MaintenanceDate))
            AlraTroShared.AddXMLElement(xmlDoc, xParent, "Machine", My.Computer.Name)
            AlraTroShared.AddXMLElement(xmlDoc, xParent, "User", My.User.Name)
            SaveFile(sFile)
        End Sub

        ''' <summary>
        ''' Without an extend code the trial lasts 40 days from ActivationDate; for example, the 1st
        ''' of a 31-day month gives the 10th of the next month. With an extend code, it ends on the
        ''' first of the month encoded in that code.
        ''' </summary>
        Public Function ExpiredDate() As Date
            If ExtendCode = "" Then
                Return ActivationDate.AddDays(40)
            Else
                Return GetExtendDate(ExtendCode)
            End If

        End Function

        ''' <summary>
        ''' Builds a multi-line report. A pending extend code replaces everything else. An empty
        ''' ActivationCode splits into a single empty entry, which produces the trial line. An empty
        ''' entry anywhere, such as after a trailing semicolon, ends the report at that point.
        ''' </summary>
        Public Function StatusMessage() As String
            Dim TrialMsg As String
            Dim xCodes() As String = Split(ActivationCode, ";")
            StatusMessage = "Activation Code Status"
            If ExtendCode <> "" Then
                StatusMessage &= vbCrLf & "Extended Trial will continue until " & GetExtendDatestring(ExtendCode)
                Exit Function
            End If
            Dim Code As String
            For Each Code In xCodes
                If Code = "" Then
                    If ExpiredDate() < Today Then
                        StatusMessage &= vbCrLf & "Trial Version has expired"
                    Else
                        StatusMessage &= vbCrLf & "Trial Version will expire on " & ExpiredDate.ToString("dd-MMM-yyyy")
                    End If
                    Exit Function
                End If

                ' The first two characters are the product prefix. Codes that passed
                ' FailCheckDigits are 26 characters long, so this Substring has enough length.
                TrialMsg = Code.Substring(0, 2)

                ' write a line for every product activated, if extended we show the date to extend too!
                ' if PM, we show the PM date
                Select Case TrialMsg
                    Case "EX"
                        StatusMessage &= vbCrLf & "Extended Trial will continue until " & GetExtendDatestring(Code)
                    Case "PM"
                        StatusMessage &= vbCrLf & "Maintenance Period Extended on " & MaintenanceDate.ToString("dd-MMM-yyyy")
                    Case Else
                        ' Any other prefix gives the full code, then the product name from
                        ' ProductName and the user label from UsersMsg.
                        StatusMessage &= vbCrLf & Code & vbCrLf & ProductName(TrialMsg) & UsersMsg(Code) & vbCrLf
                End Select
            Next
        End Function

        ''' <summary>
        ''' Adds the three-character user field at index 17 of every code whose prefix matches. Two
        ''' SM codes holding 005 and 010 give 15. Fields that are not numeric add nothing.
        ''' </summary>
        Public Function ProductUserCount(ByVal ProductCode As String) As Integer
            'used to give a count of the number of users for a product based on the values in the code

            'number of users is positions 17-19 and can be up to 999
            Dim xCodes() As String = Split(ActivationCode, ";")

            Dim sTemp As String
            Dim sCount As String
            Dim sName As String
            ProductUserCount = 0

            ' Returning early also keeps Substring from running on the single empty string that
            ' Split returns for empty input.
            If ActivationCode = "" Then
                Return 0
            End If

            For Each sTemp In xCodes
                'pull out the number of users, 3 digits
                sName = sTemp.Substring(0, 2)
                If sName = ProductCode Then
                    sCount = sTemp.Substring(17, 3)
                    If IsNumeric(sCount) Then
                        ProductUserCount += CInt(sCount)
                    End If
                End If
            Next
        End Function

        Public Function ProductUserCountMessage(ByVal ProductCode As String, ByVal OtherProducts As Integer) As String
            ' OtherProducts is added as given, so callers can combine counts from several prefixes
            ' into one total.
            Dim iCount As Integer = ProductUserCount(ProductCode) + OtherProducts
            Return vbCrLf & ProductName(ProductCode) & " Total users = " & iCount.ToString
        End Function

        ''' <summary>
        ''' Maps a two-character prefix to a display name. Any prefix not listed shows as "Invalid
        ''' Product".
        ''' </summary>
        Private Function ProductName(ByVal ProdCode As String) As String
            Select Case ProdCode
                Case ""
                    Return ""
                Case "SM"
                    Return "Schedule Management UFL"
                Case "EX"
                    Return "Extend Trial"
                Case "PM"
                    Return "Product Maintenance"
                Case "XU"
                    Return "Export UFL"
                Case "CC"
                    Return "Crystal Calendar"
                Case "CE"
                    Return "Crystal Earth"
                Case "KV"
                    Return "AlraTro Explorer"
                Case "KB"
                    Return "AlraTro Bursting"
                Case "KS"
                    Return "AlraTro Scheduler"
                Case "IT"
                    Return "iT-lyzer"
                Case "CU"
                    Return "Table of Contents UFL"
                Case "UP"
                    Return "User Profiles"
                Case Else
                    Return "Invalid Product"
            End Select
        End Function

        ''' <summary>
        ''' 999 and 998 are reserved for site and global licenses. Every other count is shown as a
        ''' plain number. UserCount is computed again for each branch tested.
        ''' </summary>
        Private Function UsersMsg(ByVal SplitCode As String) As String
            If UserCount(SplitCode) = 1 Then
                UsersMsg = " [1 User]"
            ElseIf UserCount(SplitCode) = 999 Then
                UsersMsg = " [Site License]"
            ElseIf UserCount(SplitCode) = 998 Then
                UsersMsg = " [Global License]"
            Else
                UsersMsg = " [" & UserCount(SplitCode).ToString & " Users]"
            End If
        End Function

        ''' <summary>
        ''' Falls back to one user when the code is empty or the field at index 17 is not numeric.
        ''' </summary>
        Private Function UserCount(ByVal SplitCode As String) As Integer
            'ignoring check digits as we know these are valid
            'number of users is positions 17-19 and can be up to 999
            If SplitCode = "" Then Return 1
            Dim iCount As String = SplitCode.Substring(17, 3)   'the 18th, 19th and 20th digits
            If IsNumeric(iCount) Then
                Return CInt(iCount)
            End If
            Return 1
        End Function
        ''' <summary>
        ''' Returns True when the code is invalid. Each of the first 25 characters, indexes 0 to 24,
        ''' is multiplied by a weight that cycles 1, 3, 7. A digit counts as its value and a letter
        ''' as its ASCII code. The hyphens and any other character count 0. The code passes only
        ''' when the sum is divisible by 11. For example, "12A..." starts the sum at 1*1 + 2*3 +
        ''' 65*7 = 462. The last character, index 25, is not part of the sum.
        ''' </summary>
        Public Function FailCheckDigits(ByVal s As String) As Boolean
            'all codes will be 26 digits with a hyphen in positions 11 and 21

            If s.Length <> 26 Then Return True
            If s.Substring(10, 1) <> "-" Then Return True
            If s.Substring(20, 1) <> "-" Then Return True

            Dim iDigit As Integer
            Dim avNum As Integer
            Dim vNum As Long = 0
            Dim iCurrent As String
            Dim weight As Integer = 1 'start with first number first

            For iDigit = 0 To 24 '25 digits, check digits are part of the check
                iCurrent = s.Substring(iDigit, 1).ToUpper

                If IsNumeric(iCurrent) Then
                    avNum = CInt(iCurrent)
                ElseIf iCurrent >= "A" And iCurrent <= "Z" Then
                    avNum = Asc(iCurrent)
                Else
                    'invalid data may have been entered
                    avNum = 0
                End If
                vNum += avNum * weight
                weight = GetWeight(weight)
            Next

            If vNum Mod 11 <> 0 Then Return True
            Return False

        End Function

        ''' <summary>
        ''' Moves the weight through the cycle 1 to 3 to 7 and back to 1. Any value outside that
        ''' cycle restarts at 1.
        ''' </summary>
        Private Function GetWeight(ByVal iCurrent As Integer) As Integer
            Select Case iCurrent
                Case 1
                    Return 3
                Case 3
                    Return 7
                Case 7
                    Return 1
                Case Else
                    Return 1
            End Select
        End Function

        ''' <summary>
        ''' The test is a substring search in the joined list, so an empty NewCode always counts as
        ''' a duplicate, since IndexOf("") returns 0. So does a code that only matches part of an
        ''' entry.
        ''' </summary>
        Public Function isDuplicateCode(ByVal NewCode As String) As Boolean
            'code invalid can also occur if the license number matches one that is entered
            If NewCode = ExtendCode Then
                Return True
            ElseIf ActivationCode.IndexOf(NewCode) >= 0 Then
                'check to see if it matches any of the existing activation codes
                Return True
            End If
            Return False
        End Function
        ''' <summary>
        ''' An invalid code is ignored without a message. An EX code replaces any earlier extend
        ''' code without checking its date. Other codes are appended with a semicolon, and a
        ''' duplicate returns before anything changes. Only when a code is stored does
        ''' ActivationDate become today and the file get saved.
        ''' </summary>
        Public Sub ApplyCode(ByVal NewCode As String)
            If FailCheckDigits(NewCode) Then Exit Sub
            'we have a valid code
            If NewCode.Substring(0, 2) = "EX" Then
                ExtendCode = NewCode
            Else
                If ActivationCode = "" Then
                    ActivationCode = NewCode
                Else
                    Dim iCheck As Integer = ActivationCode.IndexOf(NewCode)
                    If iCheck >= 0 Then
                        'already entered, skip
                        Exit Sub
                    End If
                    ActivationCode &= ";" & NewCode
                End If
            End If
            ActivationDate = Today
            SaveXMLFile(ActivateFile)
        End Sub

        ''' <summary>
        ''' Compares the first two characters of each semicolon-separated segment. For example,
        ''' "SM...;EX..." with "EX" gives True. A segment shorter than two characters makes
        ''' Substring throw.
        ''' </summary>
        Public Function ProductCheck(ByVal LookIn As String, ByVal LookFor As String) As Boolean
            If LookIn = "" Then Return False
            Dim xCodes As String() = Split(LookIn, ";")
            Dim SearchString As String
            For Each SearchString In xCodes
                If SearchString.Substring(0, 2) = LookFor Then Return True
            Next
            Return False
        End Function

        ''' <summary>
        ''' The zero-based indexes 3-4 hold the month and 5-6 a two-digit year added to 2000, so a
        ''' year field of 30 gives 2030. A month outside 1 to 12, a year below 11 or an empty code
        ''' returns yesterday. Callers that compare this with today therefore treat such codes as
        ''' expired.
        ''' </summary>
        Private Function GetExtendDate(ByVal SearchString As String) As Date
            'month is read from positions 3-4 and year from positions 5-6, always 1st of month
            Dim month As Integer = 0
            Dim year As Integer = 0
            Dim itemp As String
            If SearchString = "" Then Return Today.AddDays(-1)
            itemp = SearchString.Substring(3, 2)
            If IsNumeric(itemp) Then month = CInt(itemp)
            itemp = SearchString.Substring(5, 2)
            If IsNumeric(itemp) Then year = CInt(itemp)

            If month >= 1 And month <= 12 And year >= 11 Then
                Return DateSerial(2000 + year, month, 1)
            Else
                Return Today.AddDays(-1)
            End If
        End Function
        ''' <summary>
        ''' The month abbreviation in dd-MMM-yyyy follows the current culture.
        ''' </summary>
        Private Function GetExtendDatestring(ByVal SearchString As String) As String
            Return GetExtendDate(SearchString).ToString("dd-MMM-yyyy")
        End Function

    End Class
End Namespace
