' Opens the program's database connections. getPath reads a local Access settings database to get
' the server machine name and the SQL Server name, stores them in globals, and records whether
' this machine is the server. setConnection builds an SA login to a named catalog, adding a Data
' Source only when mdlStart.gSQLServerName is set. The small parsing helpers split comma- or
' dash-separated text into its parts.
Imports System.Data.OleDb
Imports System.Data.SqlClient

Namespace PosSync
Module mdlConnection

    Public conReg As New SqlClient.SqlConnection
    Public conSchool As New SqlConnection
    Public conAccounts As New SqlConnection
    Public conCompany As SqlConnection
    Private dt As New DataTable
    Private con As New OleDbConnection
    Private cmd As New SqlCommand
    Private strQry As String
    Private exePath As String
    Private strComputerName As String
    Private serverName As String
    Private strDBPath As String
    Private strCompName As String

    ''' <summary>
    ''' conval is ByRef Object, so the caller's variable receives the new open connection. If it
    ''' held an open connection before, that one is closed first. State and Close are called on it
    ''' late bound.
    ''' </summary>
    Public Sub setConnection(ByVal strDBName As String, ByRef conval As Object)

        Dim strConnection As String

        If mdlStart.gSQLServerName = "" Then
            strConnection = "Persist Security Info=True; Password=" & Decrypt("Ž€…‹j|‰") & "; User ID=SA; Initial Catalog = " & strDBName
        Else
            strConnection = "Persist Security Info=True; Password=" & Decrypt("Ž€…‹j|‰") & "; User ID=SA; Initial Catalog = " & strDBName & "; Data SOURCE = " & mdlStart.gSQLServerName
        End If

        If Not conval Is Nothing Then
            If conval.state = ConnectionState.Open Then
                conval.Close()
            End If
        End If

        conval = New SqlConnection(strConnection)
        conval.Open()

    End Sub
    ''' <summary>
    ''' Returns the first comma-separated field, so "SRV1,42,3" gives "SRV1".
    ''' </summary>
    Public Function getLoginAccountsServerName(ByVal str As String) As String
        Dim strArr() As String
        strArr = Split(str, ",")

        If UBound(strArr) <> -1 Then
            getLoginAccountsServerName = strArr(0)
        Else
            getLoginAccountsServerName = ""
        End If

    End Function

    ''' <summary>
    ''' Returns the second comma-separated field, "42" for "SRV1,42,3", or "" when the text has no
    ''' comma.
    ''' </summary>
    Public Function getLoginAccountsId(ByVal str As String) As String
        Dim strArr() As String
        strArr = Split(str, ",")
        If UBound(strArr) > 0 Then
            getLoginAccountsId = strArr(1)
        Else
            getLoginAccountsId = ""
        End If

    End Function

    ''' <summary>
    ''' Returns the third comma-separated field as an integer, 3 for "SRV1,42,3", or 0 when there
    ''' are fewer than three fields. CInt throws if that field is not numeric.
    ''' </summary>
    Public Function getKeyType(ByVal str As String) As Integer
        Dim strArr() As String
        strArr = Split(str, ",")
        If UBound(strArr) > 1 Then
            getKeyType = CInt(strArr(2))
        Else
            getKeyType = 0
        End If

    End Function

    ''' <summary>
    ''' Joins the last two characters of the first two dash-separated parts, so "AB12-CD34" gives
    ''' "1234". Desc needs at least one dash, or srvInfo(1) is out of range.
    ''' </summary>
    Public Function getConShort(ByVal Desc As String) As String
        Dim srvInfo() As String
        srvInfo = Split(Desc, "-")
        getConShort = Right(srvInfo(0), 2) & Right(srvInfo(1), 2)
    End Function

    '----------------------------------------------------------------------------------------------
    'FUNCTION: getPath
    'PURPOSE : to get path from database depending on the computer
    '          we are working on. 
    '-----------------------------------------------------------------------------------------------
    Public Function getPath() As String

        exePath = Application.StartupPath
        strComputerName = Environment.MachineName

        strQry = "Provider=Microsoft.Jet.OLEDB.4.0;" & _
                 "Data Source=" & exePath & "\DEFAULTS\winServer;" & _
                 "Persist Security Info=False;Jet OLEDB:Database Password=" & Decrypt("›¦¥^«™œ¦§«" & ChrW(160) & "¤" & ChrW(160) & "ª«" & ChrW(160) & "š")

        If Not con Is Nothing Then
            If con.State = ConnectionState.Open Then
                con.Close()
            End If
        End If

        ' con is a module-level connection and stays open after getPath returns.
        con.ConnectionString = strQry
        con.Open()

        ' Check if machine is in our server
        strCompName = UCase(Trim(Replace(strComputerName, Chr(0), "")))
        gMachineName = strCompName

        strQry = "SELECT * FROM PathSettings"
        dt = getDataTableAccess(strQry, con)

        If dt.Rows.Count > 0 Then
            gServerName = Decrypt(dt.Rows(0).Item("SERVERNAME"))
            gSQLServerName = Decrypt(uNullStr(dt.Rows(0).Item("DataBasePath")))

            'THIS IS TO add protection to user that own Access DB
            If InStr(gSQLServerName, ":") Then
                uMsgI("Database Mismatch!!!" & vbCrLf & _
                    "This Application is Compatible with SQL Database." & vbCrLf & _
                    "Contact Software vendor.")
                End
            End If

            ' Only the first PathSettings row is read. The comparison ignores case and any spaces
            ' around the stored server name.
            If UCase(gMachineName) = UCase(Trim(gServerName)) Then
                gIsServer = True
            Else
                gIsServer = False
            End If
            getPath = exePath & "\DATA\"
        Else
            ' With no PathSettings rows the program stops, so getPath returns only when a row was
            ' found.
            MsgBox("Server Path is not found in Server Settings.", MsgBoxStyle.Critical + MsgBoxStyle.OkOnly)
            End
        End If


    End Function


End Module
End Namespace
