''' <summary>
''' Routes the first command-line argument, used as a verb, to the helper of the same name and
''' prints what it returns. The next three arguments are passed on as that helper's parameters. The
''' INI verbs also pass inifile as the file path. The net verbs print nothing.
''' </summary>
Module Program

    Sub Main(ByVal args() As String)
        ' Pads the arguments to four entries so that any left out read as "" and don't go past the
        ' array's end; Array.Copy takes at most four, so extra arguments are ignored. For example,
        ' "StrTrim" alone calls StrTrim("").
        Dim a() As String = {"", "", "", ""}
        Array.Copy(args, a, Math.Min(args.Length, 4))
        Select Case a(0)
            Case "WriteStrINI" : Console.WriteLine(WriteStrINI(a(1), a(2), a(3), inifile))
            Case "GetStrFromINI" : Console.WriteLine(GetStrFromINI(a(1), a(2), a(3), inifile))
            Case "GetIntFromINI" : Console.WriteLine(GetIntFromINI(a(1), a(2), a(3), inifile))
            Case "startnet" : startnet(a(1))
            Case "stopnet" : stopnet(a(1))
            Case "PathGet" : Console.WriteLine(PathGet(a(1)))
            Case "StrTrimX" : Console.WriteLine(StrTrimX(a(1)))
            Case "StrTrim" : Console.WriteLine(StrTrim(a(1)))
            ' Only the exact text "True" selects True; "true" or a missing argument gives False.
            Case "GetSUID" : Console.WriteLine(GetSUID(a(1) = "True"))
            Case "BytesLastIndexOf"
                ' The whole file is read into memory, and its full length is passed as the search
                ' bound.
                Dim bytes() As Byte = IO.File.ReadAllBytes(a(1))
                Console.WriteLine(BytesLastIndexOf(bytes, bytes.Length, a(2)))
            Case "EncryptDes" : Console.WriteLine(EncryptDes(a(1), a(2), a(3)))
            Case "DecryptDes" : Console.WriteLine(DecryptDes(a(1), a(2), a(3)))
            Case "AESEncrypt" : Console.WriteLine(AESEncrypt(a(1), a(2), a(3)))
            Case "AESDecrypt" : Console.WriteLine(AESDecrypt(a(1), a(2), a(3)))
            ' This also runs when no arguments are given, because a(0) is then "".
            Case Else
                Console.WriteLine("WriteStrINI SECTION KEY VALUE | GetStrFromINI SECTION KEY [DEFAULT] | GetIntFromINI SECTION KEY DEFAULT" & vbNewLine &
                                  "startnet NAME | stopnet NAME | PathGet PATH | StrTrimX PATH | StrTrim PATH | GetSUID [True]" & vbNewLine &
                                  "BytesLastIndexOf FILE TEXT | EncryptDes TEXT [KEY IV] | DecryptDes TEXT [KEY IV] | AESEncrypt TEXT KEY IV | AESDecrypt TEXT KEY IV")
        End Select
    End Sub

End Module
