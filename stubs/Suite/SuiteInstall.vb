' Stand-in for the suite's installer, the part of it PriceUpdate reads at start: the registry value
' HKCU\Software\Evvevo RPOS7PATH naming the folder of localdata.ini, and localdata.ini's LOCAL
' section with each value encrypted by the program's own fnencrypt (modEncrypt.vb, linked in).
' Usage: SuiteInstall.exe <folder> <datasource> <user> <password>
Public Module SuiteInstall
    Sub Main(ByVal args As String())
        Install(args(0), args(1), args(2), args(3))
    End Sub

    Public Sub Install(ByVal folder As String, ByVal dataSource As String, ByVal user As String, ByVal password As String)
        folder = System.IO.Path.GetFullPath(folder)
        System.IO.Directory.CreateDirectory(folder)
        Using key = Microsoft.Win32.Registry.CurrentUser.CreateSubKey("Software\Evvevo")
            key.SetValue("RPOS7PATH", folder)
        End Using
        Dim ini As New System.Text.StringBuilder("[LOCAL]" & vbLf)
        For Each pair As String() In {({"username", user}), ({"pwassword", password}), ({"datasourcename", dataSource}), ({"sqltype", "sqlserver"}), ({"instype", "server"})}
            ini.Append(pair(0) & "=" & ModEncrypt.fnencrypt(pair(1), "lambent") & vbLf)
        Next
        System.IO.File.WriteAllText(System.IO.Path.Combine(folder, "localdata.ini"), ini.ToString())
    End Sub
End Module
