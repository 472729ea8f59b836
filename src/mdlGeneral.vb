Imports System.Data.SqlClient
Imports System.Text.RegularExpressions
Imports Microsoft.Win32
Imports System.Net
Imports System.Net.NetworkInformation

Namespace PosSync
''' <summary>
''' Every public member here can be called from anywhere in the project without qualification. The
''' two private fields below are the only state the module keeps between calls.
''' </summary>
Module mdlGeneral

    ''' <summary>
    ''' Shared command object, written only by isPatchExistTrialMarkEntry. Other methods declare a
    ''' local cmd that hides this field, so they never touch it.
    ''' </summary>
    Private cmd As New SqlCommand
    ''' <summary>
    ''' Shared query text, assigned only by isPatchExistTrialMarkEntry. Methods with a local strQry
    ''' do not change it.
    ''' </summary>
    Private strQry As String
    ''' <summary>
    ''' To check a valid mobile no 
    ''' </summary>
    Public Function checkMobileValid(strMobileNo As String) As Boolean


        'check text boxes
        If Not Regex.IsMatch(strMobileNo, "^((\d{10}|0\d{10}|91\d{10})((,(\d{10}|0\d{10}|91\d{10}))+)?)$") Then
            ' Each comma-separated entry must be exactly 10 digits, or 0 followed by 10 digits, or
            ' 91 followed by 10 digits. Spaces around commas, a trailing comma and an empty string
            ' all fail the match.
            Return False
        Else
            Return True
        End If

    End Function
    ''' <summary>
    ''' To check a validation of country mobile code
    ''' </summary>
    Public Function checkMobileCodeValid(strMobileNo As String) As Boolean
        'check text boxes
        If Not Regex.IsMatch(strMobileNo, "^((91\d{10})((,(91\d{10}))+)?)$") Then
            ' Stricter than checkMobileValid: every comma-separated entry must be 91 followed by
            ' exactly 10 digits. For example, "919876543210,911234567890" passes and "9876543210"
            ' fails.
            Return False
        Else
            Return True
        End If

    End Function
    ''' <summary>
    ''' removes unwanted enter in the text
    ''' </summary>
    Public Function removeEnter(txt As String) As String
        ' One Replace pass can leave pairs behind, so the loop repeats until no double break
        ' remains. Four breaks become two on the first pass and one on the second.
        While InStr(txt, vbCrLf & vbCrLf, CompareMethod.Text) > 0
            txt = Replace(txt, vbCrLf & vbCrLf, vbCrLf)
        End While
        Return txt
    End Function
    ''' <summary>
    ''' function will remove leading and trailing enters
    ''' </summary>
    Public Function removeSpace(txt As String) As String

        ' Every CR/LF pair is removed first, then any lone CR or LF, wherever it sits in the text.
        ' Line breaks in the middle are removed as well as leading and trailing ones, so "a" &
        ' vbCrLf & "b" becomes "ab".
        If InStr(txt, vbCrLf, CompareMethod.Text) > 0 Then txt = txt.Replace(vbCrLf, "")
        If InStr(txt, vbCr, CompareMethod.Text) > 0 Then txt = txt.Replace(vbCr, "")
        If InStr(txt, vbLf, CompareMethod.Text) > 0 Then txt = txt.Replace(vbLf, "")
        Return txt

    End Function
    ''' <summary>
    ''' used to format any given varibale to currency format
    ''' </summary>
    Public Function formatToCurrency(ByVal Amt) As String
        ' Always two decimal places, with the leading zero suppressed (TriState.False), so 0.5
        ' gives ".50". Grouping follows the default, so large amounts may contain group
        ' separators.
        Return FormatNumber(Amt, 2, , , TriState.False)
    End Function

    ''' <summary>
    ''' rounds off a digit if the fraction is more than or greater than 0.5. For e.g. 99.5=100; 99.4=99
    ''' </summary>
    Public Function ourRound(ByVal fig As Double) As String
        With fig


            ' Int floors toward negative infinity, so this is round-half-up even for negatives.
            ' For -2.5, Int gives -3 and the fraction is 0.5, so the result is "-2". For 99.5, Int
            ' gives 99 and the fraction is 0.5, so the result is "100".
            Return CStr(Int(fig) + If(fig - Int(fig) >= 0.5, 1, 0))
        End With
    End Function
    ''' <summary>
    ''' Rounds of whole number to next integer. For e.g. 99.1=100; 99.9=100
    ''' </summary>
    Public Function RoundNextInt(ByVal fig As Double) As String
        With fig

            ' Any positive fraction lifts the value to the next integer; exact integers are
            ' unchanged. 99.0 stays "99", and -2.3 floors to -3 with fraction 0.7, so it gives
            ' "-2".
            Return CStr(Int(fig) + If(fig - Int(fig) > 0, 1, 0))
        End With
    End Function
    ''' <summary>
    ''' Cutsoff string after a specified length
    ''' </summary>
    Public Function cutString(str As String, length As Integer, Optional ByVal cutBy As String = vbLf) As String

        Dim strText As String = str

        Dim strSmall As String

        Dim intCount As Integer = 0
        Dim strNew As String = String.Empty


        ' Each pass emits one line of at most length characters followed by cutBy, breaking at the
        ' last space inside the window. Example with length 10 and "the quick brown fox": the 11th
        ' character is "b", and the last space at or before position 10 is at 10. The first pass
        ' therefore emits "the quick " plus cutBy, and the remainder "brown fox" ends the loop.
        Do While Len(strText) > length

            strSmall = Left(strText, length)
            ' When the character just past the window is a space, the window already ends on a
            ' word boundary. That space is kept at the start of the remaining text.
            If Mid(strText, length + 1, 1) = " " Then
                strNew = strNew & strSmall & cutBy
                strText = Right(strText, Len(strText) - length)
            Else
                ' If the window holds no space, InStrRev returns 0, nothing is emitted and strText
                ' does not shrink. The loop then spins until the counter guard below stops it.
                strNew = strNew & Mid(strText, 1, InStrRev(strText, " ", length)) & cutBy
                strText = Mid(strText, InStrRev(strText, " ", length) + 1)
            End If


            intCount += 1

            ' The guard ends the loop after 201 passes and returns the input unchanged. This
            ' covers a word longer than length, or text that needs more than 200 breaks.
            If intCount > 200 Then
                Return str
            End If

        Loop

        If Not Len(strText) = 0 Then strNew += strText

        Return strNew

    End Function

    ''' <summary>
    ''' adds single quotes before and after a string variable
    ''' </summary>
    Public Function strSQL(str) As String
        ' Doubles embedded single quotes, trims the result and wraps it in quotes, so " O'Brien "
        ' becomes 'O''Brien'. The trim happens after escaping, so it only strips the outer spaces.
        Return "'" & Trim(Replace(str, "'", "''")) & "'"
    End Function
    ''' <summary>
    ''' if string is empty then returns ''
    ''' </summary>
    Public Function strSQL1(str) As String

        ' Same escaping and trimming as strSQL but without the surrounding quotes. Appending ""
        ' makes the result a String, so the Nothing check after it does not change the value.
        Dim retVal As String = Trim(Replace(str, "'", "''")) & ""
        If retVal Is Nothing Then retVal = ""

        Return retVal

    End Function

    ''' <summary>
    ''' adds commas in between a number of strings
    ''' </summary>
    Public Function strCSV(ParamArray strValues() As Object) As String
        Dim str As Object
        strCSV = ""
        For Each str In strValues
            ' Each value is concatenated using its string form and followed by a comma. The
            ' trailing comma is then cut off.
            strCSV = strCSV & str & ","
        Next
        ' With no arguments the text is empty, so Left receives a length of -1 and raises
        ' ArgumentException.
        strCSV = Left(strCSV, Len(strCSV) - 1)
    End Function

    ''' <summary>
    ''' adds AND condition in query
    ''' </summary>
    Public Function uStrAND(str, fldname) As String
        Dim tStr As String = ""
        ' A blank or whitespace-only value adds no condition. Otherwise the value becomes a prefix
        ' match: ("ab", "Name") gives " AND Name LIKE 'ab%'". Only quotes are escaped, so % or _
        ' in the value keep their LIKE meaning.
        If Len(Trim(str)) > 0 Then
            tStr = " AND " & fldname & " LIKE '" & Replace(str, "'", "''") & "%'"
        End If

        uStrAND = tStr
    End Function


    ''' <summary>
    ''' removes the variable Operator from a string
    ''' </summary>
    Public Function uStrCut(str) As String
        Dim tStr As String = ""
        If Len(Trim(str)) > 0 Then
            ' Drops the first four characters. This strips " AND" from a clause built by uStrAND,
            ' or "  OR" (two spaces) from a clause built by uStrOR, leaving the single space
            ' before the field name. Input shorter than four characters makes Right receive a
            ' negative length.
            tStr = Right(str, Len(str) - 4)
        End If

        uStrCut = tStr
    End Function

    ''' <summary>
    ''' adds OR condition in query
    ''' </summary>
    Public Function uStrOR(str, fldname) As String
        Dim tStr As String = ""
        If Len(Trim(str)) > 0 Then
            ' Two leading spaces give this prefix the same width as uStrAND's " AND ". That is why
            ' uStrCut can remove either operator by cutting four characters.
            tStr = "  OR " & fldname & " LIKE '" & Replace(str, "'", "''") & "%'"
        End If
        uStrOR = tStr
    End Function

    ''' <summary>
    ''' function is used to check invalid character in text
    ''' </summary>
    Public Function isInvalidChr(ByVal Key As Integer) As Boolean

        ' Returns True only for these four characters. Any other key code leaves the function at
        ' its default of False.
        Select Case Chr(Key)
            Case "#", "'", "_", "["
                isInvalidChr = True
        End Select

    End Function
    ''' <summary>
    ''' hides or unhides control
    ''' </summary>
    Public Sub uVisibleControls(ByVal tVisible As Boolean, ParamArray Ctrls() As Control)

        For Each C As Object In Ctrls
            ' Late binding through Object sets Visible on each control passed, in order.
            C.Visible = tVisible
        Next

    End Sub
    ''' <summary>
    ''' enables or disables control
    ''' </summary>
    Public Sub uEnableControls(ByVal tEnable As Boolean, ParamArray Ctrls() As Control)

        For Each C As Object In Ctrls
            ' Late binding through Object sets Enabled on each control passed, in order.
            C.Enabled = tEnable
        Next

    End Sub
    ''' <summary>
    ''' returns a function as types of data ie string,number or date
    ''' </summary>
    Public Function uEmptyToNull(ByVal value As Object, Optional ByVal returnDataType As String = "N") As Object
        Dim retVal As Object = Nothing
        ' DBNull, Nothing and empty text all become the bare text Null, so the caller can drop the
        ' result straight into SQL.
        If IsDBNull(value) Then
            retVal = "Null"
            Return retVal
        End If
        If IsNothing(value) Then
            retVal = "Null"
            Return retVal
        End If
        If value.ToString = "" Then
            retVal = "Null"
            Return retVal
        End If

        ' "N" passes the value through unchanged, "S" quotes it with strSQL and "D" formats it
        ' with sqlDate. Any other code returns Nothing.
        Select Case returnDataType
            Case "N"
                retVal = value
            Case "S"
                retVal = strSQL(value)
            Case "D"
                retVal = sqlDate(value)

        End Select

        Return retVal

    End Function

    Public Function sqlDate(ByVal varDate As Object, Optional ByVal isDateIdentifier As Boolean = True) As String

        If isDateIdentifier Then
            ' The format writes the day, the abbreviated month name and a four-digit year,
            ' separated by slashes. By default it is wrapped in single quotes as a SQL literal;
            ' pass False to get the bare text.
            Return "'" & Format(varDate, "dd/MMM/yyyy") & "'"
        Else
            Return Format(varDate, "dd/MMM/yyyy")
        End If

    End Function

    ''' <summary>
    ''' Reads the value named sKeyName directly from the key HKCU\Software\sKey. The Software key is
    ''' opened with write access. If the sKey subkey is missing, the literal text "nothing" is
    ''' returned instead of a value.
    ''' </summary>
    Private Function GetRegistryValue(ByVal sKey As String, ByVal sKeyName As String) As String


        'get the sub key 
        Dim regKey As RegistryKey = Registry.CurrentUser.OpenSubKey("Software", True).OpenSubKey(sKey)

        'Check whether the sub key opened or not variable set to nothing
        If (Not IsNothing(regKey)) Then
            ' The key returned by this call is not kept, so the read below still uses the sKey key
            ' itself.
            regKey.OpenSubKey(sKeyName)
            ' Check whether the key opened or not variable set to nothing
            Dim value As String
            If (Not regKey Is Nothing) Then

                ' A missing value gives Nothing, which is returned as is.
                value = regKey.GetValue(sKeyName)
                regKey.Close()

            End If

            Return value
        Else

            Return "nothing"

        End If

    End Function

    ''' <summary>
    ''' function to return the value of system password
    ''' </summary>
    Public Function sysPwd() As String

        ' Delegates to GetRegistryValue with the same name for both the subkey and the value.
        ' sysActivationPwd makes the identical call.
        Dim value As String = GetRegistryValue(sKey:="WIN32DRIVER", sKeyName:="WIN32DRIVER")

        Return value

    End Function

    Public Function ActivationsmsCheck() As Boolean
        ' Returns True on every call; no check is made.
        Dim isValid As Boolean = True
        Return isValid
    End Function
    'None of the network interface found as Ethernet in the Network Interface Types.
    'So for XP users it should handle the 'NullReferenceException'.
    Public Function getMacAddress()
        Try

            Dim mac As String = ""
            ' Walks the adapters in the order the system reports them. The first Ethernet adapter
            ' with a non-empty hardware address wins, and its address comes back as hex digits
            ' without separators. With no such adapter, the function ends with its default of
            ' Nothing.
            For Each nic As NetworkInterface In NetworkInterface.GetAllNetworkInterfaces()
                mac = nic.GetPhysicalAddress().ToString
                If nic.NetworkInterfaceType = NetworkInterfaceType.Ethernet AndAlso mac <> "" Then
                    Return mac
                End If
            Next
        Catch ex As Exception
            ' Any exception is shown in a message box, and the function then returns Nothing.
            MsgBox(ex.ToString)
        End Try
    End Function
    Public Function GetRegistryValues() As Array

        Dim records As New DataTable
        Dim strOrg() As String
        'get the sub key 
        Dim regKey As RegistryKey = Registry.CurrentUser.OpenSubKey("Software", True).OpenSubKey("WIN32SECURITY")

        'Check whether the sub key opened or not variable set to nothing
        If (Not IsNothing(regKey)) Then
            Dim regSubKey As RegistryKey = regKey.OpenSubKey("SECURITYINFO")
            Dim keyNames() As String

            ' Check whether the sub  key opened or not variable set to nothing
            If (Not regSubKey Is Nothing) Then
                keyNames = regSubKey.GetValueNames
                ' intKeys is the last index, not the count. The array is filled only when two or
                ' more value names exist; with zero or one name, strOrg stays Nothing.
                Dim intKeys As Integer = keyNames.Count - 1
                If intKeys > 0 Then
                    ReDim strOrg(0 To intKeys)
                    For i As Integer = 0 To intKeys
                        ' Values are stored in the order GetValueNames reports them, each at the
                        ' same index as its name.
                        strOrg(i) = regSubKey.GetValue(keyNames(i))
                    Next

                End If
                regSubKey.Close()
                GetRegistryValues = strOrg
            End If

        Else

            ' Reached when the WIN32SECURITY key is missing. strOrg has never been assigned here,
            ' so Nothing is returned.
            GetRegistryValues = strOrg

        End If

    End Function
    ''' <summary>
    ''' function to return the value of system activation password
    ''' </summary>
    Public Function sysActivationPwd() As String

        Dim value As String = GetRegistryValue(sKey:="WIN32DRIVER", sKeyName:="WIN32DRIVER")

        Return value

    End Function
    ''' <summary>
    ''' regular expression to validate email id
    ''' </summary>
    Public Function isEmailValid(ByVal strEmail As String) As String

        Dim pattern As New Regex("^[a-zA-Z][\w\.-]*[a-zA-Z0-9]@[a-zA-Z0-9][\w\.-]*[a-zA-Z0-9]\.[a-zA-Z][a-zA-Z\.]*[a-zA-Z]$")
        Dim strEmails() As String = strEmail.Split(",")

        Dim lngCount As Integer = strEmails.Length

        Dim strMessage As String = String.Empty
        For i As Integer = 0 To lngCount - 1


            With strEmails(i)

                If Trim(strEmails(i)).Length > 0 Then

                    If Not pattern.IsMatch(Trim(strEmails(i))) Then
                        If i = 0 Then
                            strMessage = "Invalid Email"
                        Else
                            strMessage = "Invalid Email" & "-" & CStr(i + 1)
                        End If
                        Return strMessage
                    Else
                        strMessage = String.Empty
                    End If

                End If

            End With

        Next

        Return strMessage

    End Function


    Public Sub nextControlOnKeyDown(ByVal e As System.Windows.Forms.KeyEventArgs, _
                                        ByVal frmObj As Form)

        'Focus to next control on enter KeyPress Event
        If e.KeyCode = Keys.Enter Then

            ' Enter moves focus to the next tab stop, wrapping around and including nested
            ' containers. A multiline TextBox is the exception: it keeps the key so it can insert
            ' a new line.
            If TypeOf frmObj.ActiveControl Is TextBox Then
                If Not CType(frmObj.ActiveControl, TextBox).Multiline Then
                    frmObj.SelectNextControl(frmObj.ActiveControl, True, True, True, True)
                End If
            Else
                frmObj.SelectNextControl(frmObj.ActiveControl, True, True, True, True)

            End If


        End If

    End Sub

    Public Function specialchar(ByVal str As String) As String

    End Function

    Public Function resultActivationCheck(ByVal strResult As String) As Boolean

        ' The negative codes -1 to -5 each produce their own message through uMsgE and return
        ' False.
        Select Case strResult
            Case "-1"
                uMsgE("Invalid Key")
                Return False
            Case "-2"
                uMsgE("Inactive Client")
                Return False
            Case "-3"
                uMsgE("Inactive Key")
                Return False
            Case "-4"
                uMsgE("Key Expired")
                Return False
            Case "-5"
                uMsgE("Invalid System")
                Return False

            Case Else

                ' Any other numeric result above zero means success. Zero, other negative numbers
                ' and non-numeric text all produce "Invalid System".
                If IsNumeric(strResult) Then
                    If Val(strResult) > 0 Then

                        Return True

                    Else
                        uMsgE("Invalid System")
                        Return False
                    End If
                Else
                    uMsgE("Invalid System")
                    Return False

                End If


        End Select

    End Function

    Public Function checkValidEmail(ByVal strEmail As String) As Boolean


        ' Case-insensitive match. The address must end in a dot followed by two to four letters,
        ' and the local part may contain underscores and hyphens.
        Dim pattern As New Regex("^[_a-z0-9-]+(\.[a-z0-9-]+)*@[a-z0-9-]+(\.[a-z0-9-]+)*(\.[a-z]{2,4})$", RegexOptions.IgnoreCase)

        If pattern.IsMatch(Trim(strEmail)) Then
            Return True
        Else
            Return False
        End If


    End Function

    ''' <summary>
    ''' function to get form level settings
    ''' </summary>
    Public Function getFormSettings(formName As String, settingsName As String, conVal As SqlConnection,
                                    Optional ByVal sqlTran As SqlTransaction = Nothing)

        'To get the form level setttings value
        Dim strQuery As String = "SELECT SValue FROM SystemSettings WHERE APPName = " & strSQL("eSS_Sync") & " AND FormName = " & strSQL(formName) & " AND Settings = " & strSQL(settingsName)
        ' The query runs twice: once to test for a value and once to return it. Both runs use the
        ' caller's connection, and the transaction if one is given.
        Using cmd As New SqlCommand(strQuery, conVal, sqlTran)
            ' No row gives Nothing, not DBNull: both are not found.
            If Not IsDBNull(If(cmd.ExecuteScalar(), DBNull.Value)) Then
                getFormSettings = cmd.ExecuteScalar()
            Else
                ' A missing row or a NULL value raises error number -9999, with the settings name
                ' in the description.
                Err.Raise(-9999, "", settingsName & "not found contact Software vendor", MsgBoxStyle.Critical)
            End If
        End Using

    End Function

    ''' <summary>
    ''' function to save form level settings
    ''' </summary>
    Public Sub SaveFormSettings(ByVal formName As String, ByVal SettingsName As String, ByVal value As String, conVal As SqlConnection,
                                    Optional ByVal sqlTran As SqlTransaction = Nothing)

        'To set the form level settings value
        Dim strQuery As String = "SELECT 1 FROM SystemSettings WHERE APPName = " & strSQL("eSS_Sync") & " AND FormName = " & strSQL(formName) & " AND Settings = " & strSQL(SettingsName)
        ' Like getFormSettings, this looks up the row keyed by the application name "eSS_Sync",
        ' the form name and the setting name. It then either inserts or updates that row.
        Dim cmd As New SqlCommand(strQuery, conVal, sqlTran)

        ' No row, or a NULL result, leads to an insert. Otherwise the existing row's value is
        ' overwritten. Or does not short-circuit, so the probe query runs twice.
        If IsDBNull(cmd.ExecuteScalar()) Or cmd.ExecuteScalar() = Nothing Then
            strQuery = "INSERT INTO SystemSettings (APPName, FormName, Settings, SValue) " & _
                     "VALUES (" & strCSV(strSQL("eSS_Sync"), strSQL(formName), strSQL(SettingsName), strSQL(value)) & ")"
        Else
            strQuery = "UPDATE SystemSettings SET SValue = " & strSQL(value) & " WHERE APPName = " & strSQL("eSS_Sync") & " AND FormName = " & strSQL(formName) & " AND Settings = " & strSQL(SettingsName)
        End If
        ' A new command is built for the write, so it runs on the same connection and transaction
        ' as the probe.
        cmd = New SqlCommand(strQuery, conVal, sqlTran)
        cmd.ExecuteNonQuery()

    End Sub

    ''' <summary>
    ''' function to get performance finalised
    ''' </summary>
    Public Function getUserPowerFinal(courseSubjectTrialId As Long, courseSubjectId As Long, divisionId As Long, Optional ByVal sqlTran As SqlTransaction = Nothing)
        ' Reads only a row that is not locked (LockDate IS NULL). Runs on conSchool rather than on
        ' a passed connection, inside sqlTran when one is supplied.
        Dim strQry As String = "SELECT USAUserPowerFinal.Finalised From USAUserPowerFinal Where  USAUserPowerFinal.CourseSubjectId =" & courseSubjectId & " And USAUserPowerFinal.DivisionId =" & divisionId & _
          " And USAUserPowerFinal.CourseSubjectTrialId =" & courseSubjectTrialId & " And LockDate IS NULL"
        Dim cmd As SqlCommand
        If sqlTran Is Nothing Then
            cmd = New SqlCommand(strQry, conSchool)
        Else
            cmd = New SqlCommand(strQry, conSchool, sqlTran)
        End If

        ' The result is returned as an Object. No matching row gives Nothing; a NULL value gives
        ' DBNull.
        getUserPowerFinal = cmd.ExecuteScalar()

    End Function

    ''' <summary>
    ''' function to update performance finalised
    ''' </summary>
    Public Sub updateUserPowerFinal(courseSubjectTrialId As Long, courseSubjectId As Long, divisionId As Long, Optional ByVal sqlTran As SqlTransaction = Nothing)
        Dim strQry As String
        Dim cmd As SqlCommand

        strQry = "SELECT USAUserPowerFinal.FinalId From USAUserPowerFinal Where  USAUserPowerFinal.CourseSubjectId =" & courseSubjectId & " And USAUserPowerFinal.DivisionId =" & divisionId & _
          " And USAUserPowerFinal.CourseSubjectTrialId =" & courseSubjectTrialId & " And LockDate IS NULL"

        If sqlTran Is Nothing Then
            cmd = New SqlCommand(strQry, conSchool)
        Else
            cmd = New SqlCommand(strQry, conSchool, sqlTran)
        End If

        ' Converting to Long turns a missing row into 0, so the update that follows then targets
        ' FinalId 0.
        Dim performanceFinalId As Long = cmd.ExecuteScalar()

        ' Marks only the single row whose id the lookup returned, using the same connection and
        ' transaction.
        strQry = "UPDATE USAUserPowerFinal SET Finalised='Y' WHERE USAUserPowerFinal.FinalId=" & performanceFinalId
        If sqlTran Is Nothing Then
            cmd = New SqlCommand(strQry, conSchool)
        Else
            cmd = New SqlCommand(strQry, conSchool, sqlTran)
        End If
        cmd.ExecuteNonQuery()

    End Sub

    ''' <summary>
    ''' function to get course id by confirm course
    ''' </summary>
    Public Function getCourseId(cn As SqlConnection, strConfirmCourse As String) As Long

        Dim strSQL As String = "SELECT CourseID From Courses  WHERE ConfirmCourse=@ConfirmCourse"
        Dim cmd As New SqlCommand(strSQL, cn)
        ' A Nothing argument is sent as an empty string, so the parameter is never left unset.
        cmd.Parameters.AddWithValue("@ConfirmCourse", If(strConfirmCourse, ""))

        ' Coalescing Nothing to DBNull makes "no row" and "NULL value" both fall through to -1.
        ' The second ExecuteScalar fetches the id for the result.
        If Not IsDBNull(If(cmd.ExecuteScalar(), DBNull.Value)) Then
            getCourseId = cmd.ExecuteScalar()
        Else

            getCourseId = -1
        End If
    End Function

    ''' <summary>
    ''' function to get course part id by course id and part id
    ''' </summary>
    Public Function getCoursePartId(cn As SqlConnection, CourseId As Long, PartId As Long) As Long

        ' -1 means no matching course part. A NULL value also gives -1.
        Dim strSQL As String = "SELECT CoursePartId From USACoursePart  WHERE CourseId=" & CourseId & " AND PartId =" & PartId
        Dim cmd As New SqlCommand(strSQL, cn)

        If Not IsDBNull(If(cmd.ExecuteScalar(), DBNull.Value)) Then
            getCoursePartId = cmd.ExecuteScalar()
        Else

            getCoursePartId = -1
        End If
    End Function

    ''' <summary>
    ''' function to get course subject id by course and part and subject id
    ''' </summary>
    Public Function getCourseSubjectId(cn As SqlConnection, CourseId As Long, partId As Long, subjectId As Long) As Long

        ' The course part id comes from a scalar subquery. If that subquery returns more than one
        ' row, SQL Server raises an error; if it returns none, the outer match fails and the
        ' result is -1.
        Dim strSQL As String = "SELECT USACourseSubject.CourseSubjectId FROM USACourseSubject" & vbCrLf &
                               "WHERE USACourseSubject.CoursePartId=(SELECT CoursePartId FROM  USACoursePart WHERE CourseId=" & CourseId & " and Partid=" & partId & ") AND (USACourseSubject.SubjectId=" & subjectId & ")"

        Dim cmd As New SqlCommand(strSQL, cn)

        If Not IsDBNull(If(cmd.ExecuteScalar(), DBNull.Value)) Then
            getCourseSubjectId = cmd.ExecuteScalar()
        Else

            getCourseSubjectId = -1
        End If
    End Function

    ''' <summary>
    ''' function to get course subject assessment id by course and part and subject and assessment id
    ''' </summary>
    Public Function getCourseSubjectAssessmentId(cn As SqlConnection, CourseId As Long, partId As Long, subjectId As Long, assessmentId As Long) As Long

        ' The course subject id comes from two nested scalar subqueries, and the assessment id is
        ' then matched against it. A missing link at any level gives -1; a level that returns
        ' multiple rows raises a SQL error.
        Dim strSQL As String = "SELECT USACourseSubjectAssessment.CourseSubjectAssessmentId FROM USACourseSubjectAssessment " & _
                               " WHERE USACourseSubjectAssessment.CourseSubjectId= (" &
                               "  SELECT USACourseSubject.CourseSubjectId FROM USACourseSubject " &
                               " WHERE USACourseSubject.CoursePartId=(SELECT CoursePartId FROM  USACoursePart WHERE CourseId=" & CourseId & " and Partid=" & partId & ") " &
                                " And (USACourseSubject.SubjectId=" & subjectId & ")) AND USACourseSubjectAssessment.AssessmentId=" & assessmentId


        Dim cmd As New SqlCommand(strSQL, cn)

        If Not IsDBNull(If(cmd.ExecuteScalar(), DBNull.Value)) Then
            getCourseSubjectAssessmentId = cmd.ExecuteScalar()
        Else

            getCourseSubjectAssessmentId = -1
        End If
    End Function

    ''' <summary>
    ''' rounds a figure with a fraction to two decimals
    ''' </summary>
    Public Function getTwoDecimals(fig As Decimal) As Decimal

        Dim tempFig As Double = CDbl(fig)
        ' Only values with a fractional part are rounded. 3.14159 passes through formatToCurrency
        ' as ".." text "3.14" and is converted back to Decimal 3.14, while 7 returns unchanged. A
        ' value such as 0.5 formats as ".50" because the leading zero is suppressed.
        If tempFig - Int(tempFig) > 0 Then

            Return formatToCurrency(tempFig)

        Else

            Return tempFig

        End If

    End Function
    ''' <summary>
    ''' rounds a figure with a fraction to one decimal
    ''' </summary>
    Public Function getOneDecimals(fig As Decimal) As Decimal

        Dim tempFig As Double = CDbl(fig)
        ' Same approach as getTwoDecimals with one decimal place: 3.14159 becomes 3.1.
        If tempFig - Int(tempFig) > 0 Then

            Return FormatNumber(tempFig, 1, , , TriState.False)

        Else

            Return tempFig

        End If

    End Function

    Public Sub setOptionals()
        Dim strQuery As String
        Dim dtParamValues As New DataTable

        ' The row is found by the encrypted form of the menu name. Encryption must therefore
        ' produce the same text each time for the lookup to match.
        strQuery = "SELECT Menu,MenuValue FROM Settings WHERE Menu = " & strSQL(Encrypt("SMS OPTION"))
        dtParamValues = New DataTable
        dtParamValues = getDataTable(strQuery, conReg, Nothing)
        If dtParamValues.Rows.Count > 0 Then
            ' A DBNull MenuValue is turned into "", which isMenuAvailable treats as not available.
            ' With no row at all, gISSMSOption is False.
            gISSMSOption = isMenuAvailable("SMS OPTION", IIf(IsDBNull(dtParamValues.Rows(0)("MenuValue")), "", dtParamValues.Rows(0)("MenuValue")))
        Else
            gISSMSOption = False
        End If


    End Sub


    Public Function checkNetConnection(strSite As String) As Boolean
        Try
            ' Success only means the address could be opened. Any exception, of any kind, gives
            ' False.
            Using client = New WebClient()

                Using stream = client.OpenRead(strSite)
                    Return True
                End Using
            End Using

        Catch
            checkNetConnection = False
        End Try
    End Function
    ''' <summary>
    ''' check whether internet connection available
    ''' </summary>
    Public Function isNetwork() As Boolean

        ' On failure the message is shown and the function returns its default of False.
        If Not checkNetConnection("http://www.google.com") Then
            uMsgE("Check your internet connection.")
        Else
            Return True
        End If

    End Function

    ''' <summary>
    ''' to check whether the required package is installed to run current version of the ESS
    ''' </summary>
    Public Function isSchoolVersionCheckPassed() As Boolean
        Dim strVersion As String = String.Empty
        Dim lngMajor As Integer
        Dim lngMinor As Integer
        Dim lngRelease As Integer

        ' Expects three dot-separated numbers. The first and last dots split major, minor and
        ' release, so "1.8.211" gives 1, 8 and 211.
        strVersion = Trim(getParams("VERSION", conReg, Nothing))
        If strVersion = String.Empty Then
            'No version set, earlier patches were not set with islands exe
            'Need to have atleast this version to run the current version of ESS
            Return False
        Else
            Dim intPos As Integer = InStr(1, strVersion, ".", CompareMethod.Binary)
            lngMajor = CInt(Left(strVersion, intPos - 1))
            Dim intPos2 As Integer = InStrRev(strVersion, ".", -1, CompareMethod.Binary)

            lngMinor = CInt(Mid(strVersion, intPos + 1, intPos2 - 1 - intPos))
            lngRelease = CInt(Right(strVersion, Len(strVersion) - intPos2))

            ' And binds tighter than Or here. The test therefore reads as major above 1, or major
            ' 1 with minor above 8, or version 1.8 with release at least 211. So "1.9.0" passes
            ' and "1.8.210" fails.
            If lngMajor > 1 Or lngMajor = 1 And lngMinor > 8 Or lngMajor = 1 And lngMinor = 8 And lngRelease >= 211 Then
                Return True
            Else
                Return False
            End If
        End If
    End Function

    Public Sub checkVersion()
        ' Any error below is skipped silently. A field that fails to convert keeps the value 0 and
        ' the comparison goes ahead.
        On Error Resume Next
        'software version
        Dim mustMajor As Integer
        Dim mustMinor As Integer
        Dim mustRelease As Integer
        Dim mustRevision As Integer
        'software version
        Dim appMajor As Integer
        Dim appMinor As Integer
        Dim appRelease As Integer
        Dim appRevision As Integer
        Dim strMustVersion As String
        Dim strAppVersion As String
        Dim Fields() As String

        parameterNewEntry("UAS-VERSION", "1.0.0.12", "", "U", "UAS", conReg)
        strMustVersion = getParams("UAS-VERSION", conReg, Nothing)

        Dim temp() As String = strMustVersion.Split(".")
        mustMajor = temp(0)
        mustMinor = temp(1)
        mustRelease = temp(2)
        mustRevision = temp(3)

        With My.Application.Info.Version
            ' The running assembly's version is built as Major.Minor.Build.Revision, so it splits
            ' into four parts like the stored value.
            strAppVersion = .Major & "." & .Minor & "." & .Build & "." & .Revision
        End With


        Fields = strAppVersion.Split(".")
        'software version
        appMajor = Fields(0)
        appMinor = Fields(1)
        appRelease = Fields(2)
        appRevision = Fields(3)


        ' The four parts are compared from the most significant down. The first part that differs
        ' decides whether the required version is newer than the running one.
        If mustMajor > appMajor Or (mustMajor = appMajor And mustMinor > appMinor) Or _
           (mustMajor = appMajor And mustMinor = appMinor And mustRelease > appRelease) Or _
           (mustMajor = appMajor And mustMinor = appMinor And mustRelease = appRelease And mustRevision > appRevision) Then

            uMsgE("You are trying to execute 'UAS' (" & strAppVersion & ") which is older than your current Version(" & strMustVersion & "). Contact Software Vendor.")

            End
        ElseIf strMustVersion <> strAppVersion Then
            ' Reached when the versions differ but the running one is not older. This includes a
            ' running version newer than the stored one, since the comparison is on the full text.
            System.Windows.Forms.Application.DoEvents()
            uMsgI("Version mismatch. A Patch will execute automatically.This may take long time")


        End If

    End Sub

    ''' <summary>
    ''' Upload pdf to tabulation web file folder
    ''' </summary>
    Public Sub toWeb(strWebService As String, Optional ByVal pdfFileName As String = "", Optional ByVal uploadArgs As String = "")

        Dim strPdfFileName As String
        Dim webHostName As String, orgID As String
        Dim strGetFileName As String

        ' The host and id are read from parameters on conReg, and both are placed directly into
        ' each URL.
        webHostName = getParams("WEBSITE-HOST", conReg, Nothing)
        orgID = getParams("WEBSITE-ID", conReg, Nothing)

        Dim wc As New System.Net.WebClient()
        wc.Credentials = CredentialCache.DefaultCredentials

        Try

            ' The service is chosen by exact text. Any name other than the four below does
            ' nothing.
            If strWebService = "Mark Entry Upload" Then
                If FileIO.FileSystem.DirectoryExists("C:\LORRATRA\TOWEB\UAS\markUpload") Then
                    strPdfFileName = pdfFileName
                    strGetFileName = "uploadmarkentry.php"
                    Dim method As String = "POST"
                    ' Posts the file to the upload script, with ORGID and any extra uploadArgs
                    ' appended to the query string. This happens only when the local markUpload
                    ' folder exists.
                    Dim responseArray As Byte() = wc.UploadFile("http://" & webHostName & "/AdministrativeTools/" & strGetFileName & "?ORGID=" & orgID & uploadArgs, method, strPdfFileName)
                    Dim str As String = System.Text.Encoding.ASCII.GetString(responseArray)
                    If str.Contains("upload successfully") Then

                    End If
                End If
            ElseIf strWebService = "Mark Entry Import" Then
                strPdfFileName = pdfFileName
                strGetFileName = "downloadmarkentry.php"
                ' The pdfFileName argument is appended straight after the ORGID value, so it must
                ' carry its own separator text.
                wc.DownloadData("http://" & webHostName & "/AdministrativeTools/" & strGetFileName & "?ORGID=" & orgID & pdfFileName)

            ElseIf strWebService = "Mark Entry Upload Cancel" Then
                strGetFileName = "deletemarkentry.php"
                strPdfFileName = pdfFileName
                Dim wx As New System.Net.WebClient()
                ' Uses its own WebClient for the delete request, with the file argument appended
                ' after ORGID as in the import branch.
                Dim responseString As String = wx.DownloadString("http://" & webHostName & "/AdministrativeTools/" & strGetFileName & "?ORGID=" & orgID & pdfFileName)
                If responseString.Contains("Deleted successfully") Then

                End If
                wx.Dispose()

            ElseIf strWebService = "Assessment Mark Entry Upload" Then
                'upload
                If FileIO.FileSystem.DirectoryExists("C:\LORRATRA\TOWEB") Then
                    strPdfFileName = pdfFileName
                    strGetFileName = "uploadUASAssessmentEntry.php"
                    Dim method As String = "POST"
                    ' Unlike the mark entry upload, no uploadArgs are appended. The check is on
                    ' the TOWEB folder rather than a subfolder.
                    Dim responseArray As Byte() = wc.UploadFile("http://" & webHostName & "/AdministrativeTools/" & strGetFileName & "?ORGID=" & orgID, method, strPdfFileName)
                    Dim str As String = System.Text.Encoding.ASCII.GetString(responseArray)
                    If str.Contains("File Uploaded Successfully") Then

                    End If
                End If

            End If

        Catch ex As Exception
            ' Errors from any branch are reported through uMsgE. wc is disposed in Finally whether
            ' or not an error occurred.
            uMsgE("Error while uploading" & ex.Message)
        Finally
            wc.Dispose()
        End Try


    End Sub

    Public Function getOriginalVal(fig As Double) As String

        With fig


            'If int(number) = number:number is an integer
            'If int(number) <> number: number is not an integer


            If fig - Int(fig) = 0 Then

                ' Whole values come back without decimals: 5.0 gives "5".
                Return CStr(Int(fig))

            ElseIf fig - Int(fig) > 0 Then

                ' Because Int floors, the fraction is never negative. Negative non-integers
                ' therefore also land here: 3.14159 gives "3.14", and -2.5 gives "-2.50" formatted
                ' then converted to "-2.5".
                Return CStr(CDec(formatToCurrency(fig)))
            Else

                ' Reached only when the subtraction yields NaN, for example when fig is NaN.
                Return fig

            End If

        End With

    End Function

    Public Sub rbnChecked(chkValue As Boolean, ParamArray radiobuttons() As RadioButton)

        For Each rbn As Object In radiobuttons
            ' Sets Checked on each radio button passed.
            rbn.Checked = chkValue
        Next

    End Sub

    Public Function isActionAvailable(ByVal formName As String, ByVal ActionId As gEnumAction) As Boolean

    End Function

    Public Function getCourseId(cn As SqlConnection, strConfirmCourse As String, tranObj As SqlTransaction) As Long

        Dim strSQL As String = "SELECT CourseID From Courses  WHERE ConfirmCourse=@ConfirmCourse"
        Dim cmd As New SqlCommand(strSQL, cn, tranObj)
        ' Same lookup as the overload without a transaction, but it runs inside tranObj.
        cmd.Parameters.AddWithValue("@ConfirmCourse", If(strConfirmCourse, ""))

        If Not IsDBNull(If(cmd.ExecuteScalar(), DBNull.Value)) Then
            getCourseId = cmd.ExecuteScalar()
        Else

            getCourseId = -1
        End If
    End Function

    Public Function getCoursePartId(cn As SqlConnection, CourseId As Long, PartId As Long, tranObj As SqlTransaction) As Long

        ' Same as the earlier getCoursePartId, with the command enlisted in tranObj.
        Dim strSQL As String = "SELECT CoursePartId From USACoursePart  WHERE CourseId=" & CourseId & " AND PartId =" & PartId
        Dim cmd As New SqlCommand(strSQL, cn, tranObj)

        If Not IsDBNull(If(cmd.ExecuteScalar(), DBNull.Value)) Then
            getCoursePartId = cmd.ExecuteScalar()
        Else

            getCoursePartId = -1
        End If
    End Function

    Public Function getCourseSubjectId(cn As SqlConnection, CourseId As Long, partId As Long, subjectId As Long, tranObj As SqlTransaction) As Long

        ' Same nested lookup as the earlier getCourseSubjectId, run inside tranObj.
        Dim strSQL As String = "SELECT USACourseSubject.CourseSubjectId FROM USACourseSubject" & vbCrLf &
                               "WHERE USACourseSubject.CoursePartId=(SELECT CoursePartId FROM  USACoursePart WHERE CourseId=" & CourseId & " and Partid=" & partId & ") AND (USACourseSubject.SubjectId=" & subjectId & ")"

        Dim cmd As New SqlCommand(strSQL, cn, tranObj)

        If Not IsDBNull(If(cmd.ExecuteScalar(), DBNull.Value)) Then
            getCourseSubjectId = cmd.ExecuteScalar()
        Else

            getCourseSubjectId = -1
        End If
    End Function

    Public Function getCourseSubjectAssessmentId(cn As SqlConnection, CourseId As Long, partId As Long, subjectId As Long, assessmentId As Long, tranObj As SqlTransaction) As Long

        ' Same query as the earlier getCourseSubjectAssessmentId, run inside tranObj.
        Dim strSQL As String = "SELECT USACourseSubjectAssessment.CourseSubjectAssessmentId FROM USACourseSubjectAssessment " & _
                               " WHERE USACourseSubjectAssessment.CourseSubjectId= (" &
                               "  SELECT USACourseSubject.CourseSubjectId FROM USACourseSubject " &
                               " WHERE USACourseSubject.CoursePartId=(SELECT CoursePartId FROM  USACoursePart WHERE CourseId=" & CourseId & " and Partid=" & partId & ") " &
                                " And (USACourseSubject.SubjectId=" & subjectId & ")) AND USACourseSubjectAssessment.AssessmentId=" & assessmentId


        Dim cmd As New SqlCommand(strSQL, cn, tranObj)

        If Not IsDBNull(If(cmd.ExecuteScalar(), DBNull.Value)) Then
            getCourseSubjectAssessmentId = cmd.ExecuteScalar()
        Else

            getCourseSubjectAssessmentId = -1
        End If
    End Function

    Public Function isPatchExistTrialMarkEntry(ByVal CourseId As Long, ByVal cn As SqlConnection, Optional ByVal tranObj As SqlTransaction = Nothing) As Boolean
        ' Writes the module-level strQry and cmd fields. Returns whether any trial mark entry
        ' exists under any subject of any part of the course.
        strQry = "SELECT DISTINCT 1 FROM ((Courses INNER JOIN USACoursePart ON Courses.CourseId = USACoursePart.CourseId)  INNER JOIN USACourseSubject ON USACoursePart.CoursePartId = USACourseSubject.CoursePartId)  INNER JOIN USATrialMarkEntry ON USACourseSubject.CourseSubjectId = USATrialMarkEntry.CourseSubjectId  WHERE (((USACoursePart.CourseId)=" & CourseId & "));"


        If tranObj Is Nothing Then
            cmd = New SqlCommand(strQry, cn)
        Else
            cmd = New SqlCommand(strQry, cn, tranObj)
        End If
        ' DISTINCT 1 yields either 1 or no row, so Nothing here means no entries. The query runs
        ' twice because Or evaluates both sides.
        If IsDBNull(cmd.ExecuteScalar()) Or cmd.ExecuteScalar() = Nothing Then
            Return False
        Else
            Return True
        End If

    End Function

    Public Sub activateUpload(ByVal frm As Form)

    End Sub

    Public Function getUserPowerId(userId As Long) As Long

        Dim dt As New DataTable
        ' The user row is read through conReg.
        dt = getDataTable("SELECT UserPowerId FROM Users  Where Users.UserId =" & userId, conReg, Nothing)
        If dt.Rows.Count > 0 Then
            Return dt.Rows(0)("UserPowerId")
        Else
            ' An unknown user falls back to power id 1.
            Return 1

        End If

    End Function

    Private Function isMenuAvailable(ByVal MenuName As String, ByVal menuValue As String) As Boolean

        If menuValue = String.Empty Then
            Return False
        Else
            ' The last two characters of the decrypted value must equal the menu name's length
            ' rounded down to an even number, minus two. For "SMS OPTION", which has 10
            ' characters, the expected number is 8. An odd length of 11 would expect 10.
            ' Non-numeric text evaluates to 0.
            If Len(MenuName) Mod 2 = 0 Then
                If Val(Right(Decrypt(menuValue), 2)) = Len(MenuName) - 2 Then
                    Return True
                Else
                    Return False
                End If
            Else
                If Val(Right(Decrypt(menuValue), 2)) = Len(MenuName) - 1 Then
                    Return True
                Else
                    Return False
                End If
            End If
        End If

    End Function

    Public Function CheckForInternetConnection() As Boolean
        Try
            ' Same probe as checkNetConnection, but with a fixed address.
            Using client = New WebClient()
                Using stream = client.OpenRead("http://www.google.com")
                    Return True
                End Using
            End Using

        Catch
            CheckForInternetConnection = False
        End Try
    End Function

    Public Sub UpdatePassword(pwd As String)
        ' The password is stored under a key chosen by gTabulationType. Any other type stores
        ' nothing.
        If gTabulationType = "STATE" Then
            setParams("STATE_ESS_ONLINE_AUTH_PWD", pwd, conReg, Nothing)
        ElseIf gTabulationType = "PBT" Then
            setParams("PBT_ESS_ONLINE_AUTH_PWD", pwd, conReg, Nothing)
        ElseIf gTabulationType = "CCE" Then
            setParams("CCE_ESS_ONLINE_AUTH_PWD", pwd, conReg, Nothing)
        End If
    End Sub

    Public Sub UpdateParamsFeesUpload(status As String)
        ' Stores the status text as the fees-upload parameter on conReg, without a transaction.
        setParams("ESS_ONLINE_FEES_UPLOAD", status, conReg, Nothing)
    End Sub

End Module
End Namespace
