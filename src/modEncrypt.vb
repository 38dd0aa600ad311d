Imports System.Data.SqlClient

Module ModEncrypt
    Public Clssublic As Object
    Public Const MSGERR_ERROR = 1
    Public Const KEY_ALL_ACCESS = &H3F
    Public Const REG_DWORD As Long = 4
    Public strname As String, cmdvalue As Object, cmdpatch As Object
    Public dbvalue, patchvalue As Integer
    Public hKey As Long

    'function to decript the text with the help of pasword given as arguments
    Public Function fndecript(ByVal strtext As String, Optional ByVal strpwd As String = "lambent")
        Dim stroutput, strletter As String
        Dim li_times, li_len_pwd, li_pos, li_asc As Integer
        stroutput = ""

        'Convert string into UpperCase
        strpwd = UCase(strpwd)

        'Check if password is given or else alert..
        If Len(strpwd) > 0 Then
            For li_times = 1 To Len(strtext)    'to loop till end of text
                li_asc = Asc(Mid$(strtext, li_times, 1))  'Get ASCII value
                li_asc = li_asc - Asc(Mid$(strpwd, (li_times Mod Len(strpwd)) + 1, 1)) 'to decript
                stroutput = stroutput + ChrW(li_asc And &HFF) '' to avoid overflow
            Next
        Else
            stroutput = strtext
        End If

        fndecript = stroutput
    End Function

    'function to encript the text with the help of pasword given as arguments
    Public Function fnencrypt(ByVal strtext As String, ByVal strpwd As String)
        Dim stroutput, strletter As String
        Dim li_times, li_len_pwd, li_pos, li_asc As Integer

        stroutput = ""

        '' if password is empty give default password value
        If Len(strpwd) = 0 Then
            strpwd = "lambent"
        End If

        'Convert string into UpperCase
        strpwd = UCase(strpwd)

        'Check if password is given or else alert..
        If Len(strpwd) > 0 Then
            For li_times = 1 To Len(strtext)    'to loop till end of text
                li_asc = Asc(Mid$(strtext, li_times, 1))    'Get ASCII value
                li_asc = li_asc + Asc(Mid$(strpwd, (li_times Mod Len(strpwd)) + 1, 1))  'to encript
                stroutput = stroutput + Chr(li_asc And &HFF).ToString '' to avoid overflow
            Next
        Else
            stroutput = strtext
        End If

        fnencrypt = stroutput
    End Function

End Module
