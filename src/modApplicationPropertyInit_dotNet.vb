Imports Microsoft.Win32
Imports System.Runtime.InteropServices
Imports System.Text
Imports System.IO
Module modApplicationPropertyInit_dotNet
    ''' <summary>
    ''' Shared by the registry lookups in OverRideDealerinfo and closed after each use.
    ''' </summary>
    Private regKey As RegistryKey
    ''' <summary>
    ''' BaseDirectory minus its last five characters: for C:\App\bin\ this gives C:\App, so the ini
    ''' and cfg files are found in the folder above bin.
    ''' </summary>
    Private prodpath As String = AppDomain.CurrentDomain.BaseDirectory.Substring(0, (AppDomain.CurrentDomain.BaseDirectory.Length - 5))

    Private Declare Auto Function GetPrivateProfileString Lib "kernel32" (ByVal lpAppName As String, _
    ByVal lpKeyName As String, _
    ByVal lpDefault As String, _
    ByVal lpReturnedString As StringBuilder, _
    ByVal nSize As Integer, _
    ByVal lpFileName As String) _
    As Integer

    ''' <summary>
    ''' Late-bound COM object created by InitApplicationPrep and released by DestroyApplicationPrep;
    ''' initializeConnectionObject reads its flags, so it must exist before that call.
    ''' </summary>
    Public objAP As Object

    Public Sub InitApplicationPrep(ByVal propProdName As Object)
        Dim ds As String = Trim(FileVersionInfo.GetVersionInfo(System.Reflection.Assembly.GetExecutingAssembly().Location).CompanyName)
        Dim prdName As String = ""
        Dim prdName2 As String = ""
        ' Maps the product name to the ProgID part and to the name OverRideDealerinfo expects;
        ' RPOS6.5 and RPOS both map to RPOS6. Unmatched names leave both empty.
        Select Case propProdName.ToString().ToUpper()
            Case Is = "RPOS7"
                prdName = "Retail"
                prdName2 = "RPOS7"
            Case Is = "RPOS6", "RPOS6.5", "RPOS"
                prdName = "FNB"
                prdName2 = "RPOS6"
            Case Is = "DE", "DE6"
                prdName = "Dist"
                prdName2 = "DE"
            Case Else
        End Select


        ' For RPOS7 the ProgID is AppPropRetail followed by the company name and .clsInit; the
        ' empty second argument asks for the object on the local machine.
        objAP = CreateObject("AppProp" & prdName & ds & ".clsInit", "")

        ' AppProp Object Intitalisation
        objAP.Class_Initialize()

        'overrides information read from license if its reseller
        If (objAP.IsDealerShipProgram) Then
            ' An unmatched product name passes an empty string here, which makes
            ' OverRideDealerinfo read auth.cfg under prodpath.
            OverRideDealerinfo(prdName2)
        End If
    End Sub
    Public Sub DestroyApplicationPrep()
        objAP = Nothing
    End Sub
    Public Function GetPrdName_AppProperty() As String
        ' The product name is returned as stored, without the modEncrypt.fndecript step applied to
        ' the connection settings.
        Dim iniPath As String = prodpath + "\localdata.ini"
        Dim PrdName As String = readIniValue(iniPath, "LOCAL", "ProductName")
        Return PrdName
    End Function
    ''' <summary>
    ''' Same buffer handling and password key substitution as common_connection.readIniValue; calls
    ''' in this module resolve to this private copy.
    ''' </summary>
    Private Function readIniValue(ByVal iniPath As String, _
    ByVal section As String, _
    ByVal key As String) As String
        Dim i As Integer
        ' Sized up front so the buffer is one piece, as in common_connection.readIniValue.
        Dim temp As New StringBuilder(255)
        temp.Append(Space(255))
        i = temp.Capacity
        If (key.ToUpper = "PASSWORD") Then
            key = "pwassword"
        End If
        GetPrivateProfileString(section, _
        key, _
        "", _
        temp, i, iniPath)
        Return Trim(Microsoft.VisualBasic.Left(temp.ToString, i))
    End Function
    Public Sub OverRideDealerinfo(ByVal pname As String)
        Dim iniPath, DealerID, DealerName, ContactNo, ContactMailID, Website, HelpDocLink, ShortName As String
        iniPath = ""
        Dim ds As String = Trim(FileVersionInfo.GetVersionInfo(System.Reflection.Assembly.GetExecutingAssembly().Location).CompanyName)
        ' Every branch here, NT and DE included, opens the registry key named after the company
        ' name, and names are compared exactly, so rpos7 in lower case falls through.
        If (pname = "") Then
            iniPath = prodpath + "\auth.cfg"
        ElseIf pname = "RPOS7" Then
            regKey = Registry.CurrentUser.OpenSubKey("Software\" & ds, True)
            If Not regKey Is Nothing Then
                iniPath = regKey.GetValue("RPOS7PATH") & "\auth.cfg"
                regKey.Close()
            End If

        ElseIf pname = "RPOS6" Then
            regKey = Registry.CurrentUser.OpenSubKey("Software\" & ds, True)
            If Not regKey Is Nothing Then
                iniPath = regKey.GetValue("RPOSPATH") & "\auth.cfg"
                regKey.Close()
            End If
        ElseIf pname = "NT" Then
            regKey = Registry.CurrentUser.OpenSubKey("Software\" & ds, True)
            If Not regKey Is Nothing Then
                iniPath = regKey.GetValue("NTPATH") & "\auth.cfg"
                regKey.Close()
            End If

        ElseIf pname = "DE" Then
            regKey = Registry.CurrentUser.OpenSubKey("Software\" & ds, True)
            If Not regKey Is Nothing Then
                iniPath = regKey.GetValue("DEPATH") & "\auth.cfg"
                regKey.Close()
            End If
        End If
        ' When no branch matches or the registry key is missing, iniPath stays empty and no dealer
        ' data is applied.
        If System.IO.File.Exists(iniPath) Then
            ' Missing keys come back as empty strings and are still passed to objAP, in this fixed
            ' order.
            DealerID = readIniValue(iniPath, "DEALER", "DealerId")
            DealerName = readIniValue(iniPath, "DEALER", "DealerName")
            ContactNo = readIniValue(iniPath, "DEALER", "ContactNumber")
            ContactMailID = readIniValue(iniPath, "DEALER", "ContactMailId")
            Website = readIniValue(iniPath, "DEALER", "Website")
            HelpDocLink = readIniValue(iniPath, "DEALER", "HelpDocumentLink")
            ShortName = readIniValue(iniPath, "DEALER", "ShortName")
            objAP.OverRideDealerContactInfo(DealerID, DealerName, ContactNo, ContactMailID, Website, HelpDocLink, ShortName)
        End If
    End Sub

End Module
