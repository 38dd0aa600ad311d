''' <summary>
''' Loads database settings from a localdata.ini file and turns them into open connections or
''' connection strings. initializeConnectionObject must run first: it locates the ini file, passes
''' each LOCAL value through modEncrypt.fndecript and stores it in the module fields that
''' getConnection, getConnectionString and OverrideDatasourceName then use. The same ini path serves
''' getLocalData and setLocalData, which handle values as stored. A sql type of localdb selects a
''' Windows-authenticated local instance; otherwise the stored SQL login is used.
''' </summary>
Module common_connection

    ''' <summary>
    ''' Set only by initializeConnectionObject; it stays Nothing until then and keeps its earlier
    ''' value when no registry path is found.
    ''' </summary>
    Dim iniPath As String

    Dim sql_username As String
    Dim sql_password As String
    Dim sql_datasource_name As String
    Dim sql_type As String
    Dim installation_type As String
    Dim connection_string As String
    ''' <summary>
    ''' Data source used by getConnection when offline is True, in place of sql_datasource_name.
    ''' </summary>
    Dim Client_datasource_name As String

    Private Declare Auto Function GetPrivateProfileString Lib "kernel32" (ByVal lpAppName As String, ByVal lpKeyName As String, ByVal lpDefault As String, ByVal lpReturnedString As System.Text.StringBuilder, ByVal nSize As Integer, ByVal lpFileName As String) As Integer
    Private Declare Unicode Function WritePrivateProfileString Lib "kernel32" Alias "WritePrivateProfileStringW" (ByVal lpApplicationName As String, ByVal lpKeyName As String, ByVal lpString As String, ByVal lpFileName As String) As Integer

    ''' <summary>
    ''' con comes back as a late-bound OleDbConnection or SqlConnection that is already open; the
    ''' caller owns it and must close it.
    ''' </summary>
    Public Function getConnection(ByVal dbName As String, ByRef con As Object, Optional ByVal offline As Boolean = False, Optional ByVal ApplicationName As String = "") As Boolean
        Try
            Dim sqlserver_datasource_name As String
            If offline Then
                sqlserver_datasource_name = Client_datasource_name
            Else
                sqlserver_datasource_name = sql_datasource_name
            End If
            con = Nothing

            ' Needs initializeConnectionObject to have filled sql_type; if it is Nothing, ToLower
            ' throws and the Catch logs the error and ends the process. The localdb branch ignores
            ' offline, ApplicationName and the stored login.
            If sql_type.ToLower = "localdb" Then
                con = New System.Data.OleDb.OleDbConnection
                con.connectionString = "Provider=SQLNCLI11;Data Source=(localdb)\alrevio;Initial Catalog=" & dbName & ";Integrated Security=SSPI"
            Else
                con = New System.Data.SqlClient.SqlConnection

                If ApplicationName = "" Then
                    con.connectionstring = "User id=" + sql_username + ";password=" + sql_password + ";Initial Catalog=" + dbName + ";data source=" + sqlserver_datasource_name + ""
                Else
                    con.connectionstring = "User id=" & sql_username & ";password=" & sql_password & ";Initial Catalog=" & dbName & ";data source=" & sqlserver_datasource_name & ";Application Name=" & ApplicationName & ""
                End If
            End If

            If Not (con Is Nothing) Then
                con.open()
            End If

            Return True
        Catch ex As Exception
            ' stoprun is True, so any failure to open a connection terminates the application
            ' after logging.
            ErrorHandler.WriteErrorLog(ex.Message, True, "common_connection", "getConnection", True)
            Return False
        End Try
    End Function
    ''' <summary>
    ''' env is trimmed and compared case-insensitively: VB.NET yields a string with no Provider
    ''' entry for SqlClient, VB (the default) yields an OLE DB string, and anything else returns a
    ''' text message instead of a connection string.
    ''' </summary>
    Public Function getConnectionString(ByVal DB_name As String, Optional ByVal env As String = "VB") As String
        Try
            Dim conString As String
            If Trim(UCase(env)) = "VB.NET" Then
                If sql_type = "localdb" Then
                    conString = "Data Source=(localdb)\alrevio;Integrated Security=SSPI;Initial Catalog=" & DB_name
                Else
                    conString = "User ID=" + sql_username + "; Password=" + sql_password + ";Initial Catalog=" + DB_name + ";Data Source=" + sql_datasource_name + ""
                End If
            ElseIf Trim(UCase(env)) = "VB" Then
                If sql_type = "localdb" Then
                    conString = "Provider=SQLNCLI11;Data Source=(localdb)\alrevio;Integrated Security=SSPI" & _
                        ";Initial Catalog=" & DB_name
                Else
                    conString = "Provider=sqloledb.1;Persist Security Info=true" & _
                        "; User id=" & sql_username & ";password=" & sql_password & ";Initial Catalog=" & DB_name & ";data source=" & sql_datasource_name & ""
                End If
            Else
                conString = "environment variable is not valid"
            End If
            Return conString
        Catch ex As Exception
            MsgBox(ex.Message)
            Return ""
        End Try
    End Function
    Public Function initializeConnectionObject(Optional pname As String = "") As Boolean
        Dim ds As String

        Dim mailGroup As String 'only for mail group
        Dim subkey As String 'only for xml
        Dim insType As String

        ' objAP is late-bound and must already exist from InitApplicationPrep. For
        ' marketing-partner or dealership builds the registry key is named after this assembly's
        ' company name; otherwise a fixed name is used.
        If objAP.isMarketingPartner Or objAP.IsDealerShipProgram Then
            ds = Trim(FileVersionInfo.GetVersionInfo(System.Reflection.Assembly.GetExecutingAssembly().Location).CompanyName)
        Else
            ds = "Evvevo"
        End If

        ' An empty pname uses localdata.ini beside the executable; a known product name reads its
        ' folder from a value under HKEY_CURRENT_USER\Software. For example " rpos6.5 " trims and
        ' upper-cases to RPOS6.5 and takes RPOSPATH, while NT and DE always use the fixed key
        ' name.
        If (pname = "") Then
            iniPath = My.Application.Info.DirectoryPath & "\localdata.ini"
        Else
            If Trim(UCase(pname)) = "RPOS7" Then
                Dim regKey As Microsoft.Win32.RegistryKey
                regKey = Microsoft.Win32.Registry.CurrentUser.OpenSubKey("Software\" & ds, True)
                If Not regKey Is Nothing Then
                    iniPath = regKey.GetValue("RPOS7PATH") & "\localdata.ini"
                    regKey.Close()
                End If
            ElseIf Trim(UCase(pname)) = "RPOS6" Or Trim(UCase(pname)) = "RPOS6.5" Then
                Dim regKey As Microsoft.Win32.RegistryKey
                regKey = Microsoft.Win32.Registry.CurrentUser.OpenSubKey("Software\" & ds, True)
                If Not regKey Is Nothing Then
                    iniPath = regKey.GetValue("RPOSPATH") & "\localdata.ini"
                    regKey.Close()
                End If
            ElseIf Trim(UCase(pname)) = "NT" Then
                Dim regKey As Microsoft.Win32.RegistryKey
                regKey = Microsoft.Win32.Registry.CurrentUser.OpenSubKey("Software\Evvevo", True)
                If Not regKey Is Nothing Then
                    iniPath = regKey.GetValue("NTPATH") & "\localdata.ini"
                    regKey.Close()
                End If
            ElseIf Trim(UCase(pname)) = "DE" Or Trim(UCase(pname)) = "DE6" Then
                Dim regKey As Microsoft.Win32.RegistryKey
                regKey = Microsoft.Win32.Registry.CurrentUser.OpenSubKey("Software" & _
                "\Evvevo", True)
                If Not regKey Is Nothing Then
                    iniPath = regKey.GetValue("DEPATH") & "\localdata.ini"
                    regKey.Close()
                End If
            End If
        End If

        ' An unrecognized pname or a missing registry key leaves iniPath unchanged, so this may
        ' test a path from an earlier call, or Nothing, which File.Exists treats as absent.
        If System.IO.File.Exists(iniPath) Then
            sql_username = modEncrypt.fndecript(readIniValue(iniPath, "LOCAL", "username"))
            sql_password = modEncrypt.fndecript(readIniValue(iniPath, "LOCAL", "password"))
            sql_datasource_name = modEncrypt.fndecript(readIniValue(iniPath, "LOCAL", "datasourcename"))
            sql_type = modEncrypt.fndecript(readIniValue(iniPath, "LOCAL", "sqltype"))
            installation_type = modEncrypt.fndecript(readIniValue(iniPath, "LOCAL", "instype"))

            Client_datasource_name = modEncrypt.fndecript(readIniValue(iniPath, "LOCAL", "clientdatasourcename"))
            Return True
        Else
            MsgBox("Product license information not available!")
            Return False
        End If

    End Function
    Public Function getLocalData(ByVal key As String, Optional ByVal section As String = "LOCAL") As Object
        Try
            Return readIniValue(iniPath, section, key)
        Catch ex As Exception
            MsgBox(ex.Message)
            Return Nothing
        End Try
    End Function
    ''' <summary>
    ''' Returns the value with its space padding trimmed, or an empty string when the key or file is
    ''' absent; values longer than the buffer are cut short.
    ''' </summary>
    Public Function readIniValue(ByVal iniPath As String, ByVal section As String, ByVal key As String) As String
        Dim r As Integer
        ' Sized up front so the buffer is one piece: Mono copies the native result back into a
        ' StringBuilder only when its text is held in one piece.
        Dim s As New System.Text.StringBuilder(255)
        s.Append(Space(255))
        r = s.Capacity
        ' Any casing of PASSWORD is looked up under the key pwassword instead.
        If (key.ToUpper = "PASSWORD") Then
            key = "pwassword"
        End If
        GetPrivateProfileString(section, key, "", s, r, iniPath)
        Return Trim(Microsoft.VisualBasic.Left(s.ToString, r))
    End Function
    Public Function writeIniValue(ByVal iniPath As String, ByVal section As String, ByVal key As String, ByVal value As String) As String
        WritePrivateProfileString(section, key, value, iniPath)
    End Function
    ''' <summary>
    ''' The Win32 result converts to Boolean, so any nonzero success code returns True and zero
    ''' returns False.
    ''' </summary>
    Public Function setLocalData(ByVal key As String, ByVal value As String, Optional ByVal section As String = "LOCAL") As Boolean
        Return WritePrivateProfileString(section, key, value, iniPath)
    End Function
    ''' <summary>
    ''' Only the online data source changes; the offline client data source and localdb connections
    ''' are unaffected, and a later initializeConnectionObject call reloads it from the ini file.
    ''' </summary>
    Public Sub OverrideDatasourceName(ByVal insname As String)
        sql_datasource_name = insname
    End Sub
End Module
