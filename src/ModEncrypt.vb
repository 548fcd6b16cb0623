''' <summary>
''' Applies a repeating-key character shift to strings: fnencrypt adds the code of a key character
''' to each text character, and fndecrypt subtracts it, each keeping only the low 8 bits. The key is
''' upper-cased first, so keys that differ only in case behave the same. fnencrypt replaces an empty
''' key with a built-in one, while fndecrypt uses that key only when the argument is omitted and
''' returns the text unchanged for an empty key. common_connection reads its ini settings through
''' fndecrypt with the default key.
''' </summary>
Module ModEncrypt
    Public hKey As Long
    Public Const MSGERR_ERROR = 1
    Public Const KEY_ALL_ACCESS As Integer = &H3F
    Public Const REG_DWORD As Long = 4

    Public strname As String, cmdvalue, cmdpatch
    Public dbvalue As Integer
    Public patchvalue As Integer
    Public Clssublic

    Public Function fndecrypt(ByVal strtext As String, Optional ByVal strpwd As String = "lambent")
        Dim i As Integer
        Dim intasc As Integer
        Dim strresult As String = ""

        strpwd = UCase(strpwd)

        If Len(strpwd) <> 0 Then

            For i = 1 To Len(strtext)
                intasc = Asc(Mid(strtext, i, 1))
                ' The key index is i Mod keyLength + 1, so with a 3-character key, text characters
                ' 1, 2 and 3 use key characters 2, 3 and 1.
                intasc = intasc - Asc(Mid(strpwd, i Mod Len(strpwd) + 1, 1))
                ' The And 255 wraps the value: encrypting gives 200 + 100 = 300, which keeps 44,
                ' and decrypting gives 44 - 100 = -56, which keeps 200.
                strresult = strresult & ChrW(intasc And 255)
            Next
        Else
            strresult = strtext
        End If

        fndecrypt = strresult
    End Function

    'Function for Encryption
    Public Function fnencrypt(ByVal strtext As String, ByVal strpwd As String)
        Dim i As Integer
        Dim intasc As Integer
        Dim strresult As String = ""

        If Len(strpwd) = 0 Then strpwd = "lambent"
        strpwd = UCase(strpwd)

        If Len(strpwd) <> 0 Then

            For i = 1 To Len(strtext)
                intasc = Asc(Mid$(strtext, i, 1))
                intasc = intasc + Asc(Mid$(strpwd, (i Mod Len(strpwd)) + 1, 1))
                strresult = strresult + Chr(intasc And 255).ToString
            Next
        Else
            strresult = strtext
        End If

        fnencrypt = strresult

    End Function
End Module
