''' <summary>
''' Checks the helpers by what they return, what they throw and what they write to disk. Tests that
''' touch files work in a new random folder under the temp path and delete it in Finally. The net
''' test also switches the process's current directory there and restores it afterwards.
''' </summary>
Public Class Module1Tests

    <Fact>
    Public Sub PathSplit()
        Assert.Equal("C:\a\b\", PathGet("C:\a\b\job.config"))
        Assert.Equal("job.config", StrTrimX("C:\a\b\job.config"))
        Assert.Equal("job", StrTrim("C:\a\b\job.config"))
    End Sub

    <Fact>
    Public Sub BytesLastIndexOfFindsLastMatchInAnyCase()
        Dim bytes() As Byte = Text.Encoding.ASCII.GetBytes("xx Hello hELLo yy")
        ' The search ignores case and returns the last match. In "xx Hello hELLo yy", "Hello"
        ' starts at 3 and "hELLo" at 9, so the result is 9.
        Assert.Equal(9, BytesLastIndexOf(bytes, bytes.Length, "hello"))
        Assert.Equal(-1, BytesLastIndexOf(bytes, bytes.Length, "world"))
        ' An empty buffer with length 0 gives -1 rather than throwing.
        Assert.Equal(-1, BytesLastIndexOf(New Byte() {}, 0, "hello"))
    End Sub

    <Fact>
    Public Sub DesRoundTrip()
        Assert.Equal("hello world", DecryptDes(EncryptDes("hello world")))
        Dim code As String = EncryptDes("hello world", "Key12345", "Ivy12345")
        Assert.NotEqual(EncryptDes("hello world"), code)
        Assert.Equal("hello world", DecryptDes(code, "Key12345", "Ivy12345"))
        Assert.Equal("", DecryptDes(""))
    End Sub

    <Fact>
    Public Sub AesRoundTripAndEmptyArguments()
        Assert.Equal("hello world", AESDecrypt(AESEncrypt("hello world", "key", "iv"), "key", "iv"))
        ' Empty text, and equally an empty key, throws ArgumentNullException.
        Assert.Throws(Of ArgumentNullException)(Function() AESEncrypt("", "key", "iv"))
        Assert.Throws(Of ArgumentNullException)(Function() AESDecrypt("abc", "", "iv"))
    End Sub

    <Fact>
    Public Sub NetCommandsWriteNetshLine()
        Dim before As String = Environment.CurrentDirectory
        Dim folder As String = Path.Combine(Path.GetTempPath(), Path.GetRandomFileName())
        Directory.CreateDirectory(folder)
        Environment.CurrentDirectory = folder
        Try
            ' commander.bat must already exist in the current directory and be executable before
            ' startnet runs.
            File.WriteAllText("commander.bat", "")
            Diagnostics.Process.Start("chmod", "+x commander.bat").WaitForExit()
            ' Quotes, CR, LF and & are removed from the name. So LAN "1", CRLF, "& del x" becomes
            ' "LAN 1 del x".
            startnet("LAN ""1""" & vbCrLf & "& del x")
            Assert.Equal("netsh interface set interface ""LAN 1 del x"" admin=enabled" & vbCrLf, File.ReadAllText("commander.bat"))
            ' "|" and "%" are also removed, and the file is overwritten each time, so it holds a
            ' single line.
            stopnet("LAN|2%")
            Assert.Equal("netsh interface set interface ""LAN2"" admin=disabled" & vbCrLf, File.ReadAllText("commander.bat"))
        Finally
            Environment.CurrentDirectory = before
            Directory.Delete(folder, True)
        End Try
    End Sub

    <Fact>
    Public Sub MachineCodeOfBootDisk()
        ' Each code has a fixed length, 14 or 20 characters, with no "/", "+" or "=". Repeated
        ' calls give the same code.
        Dim code As String = GetSUID(False)
        Dim runDiskCode As String = GetSUID(True)
        Assert.Matches("^[^/+=]{14}$", code)
        Assert.Matches("^[^/+=]{20}$", runDiskCode)
        Assert.Equal(code, GetSUID(False))
        Assert.Equal(runDiskCode, GetSUID(True))
        Assert.NotEqual(code, runDiskCode.Substring(0, 14))
    End Sub

    <Fact>
    Public Sub IniSettingsWrittenAndReadBack()
        Dim folder As String = Path.Combine(Path.GetTempPath(), Path.GetRandomFileName())
        Directory.CreateDirectory(folder)
        Dim ini As String = folder & "\SuperTaskAID.ini"
        Try
            Assert.Equal(1, WriteStrINI("Main", "Name", "abc def", ini))
            Assert.Equal(1, WriteStrINI("Main", "Count", "12", ini))
            Assert.Equal(1, WriteStrINI("Other", "Name", "x", ini))
            ' Section and key match regardless of case, so this replaces "abc def".
            Assert.Equal(1, WriteStrINI("main", "NAME", "new", ini))
            Assert.Equal("new", GetStrFromINI("Main", "Name", "", ini))
            ' The stored "12" is returned instead of the default 7.
            Assert.Equal(12, GetIntFromINI("Main", "Count", 7, ini))
            Assert.Equal("x", GetStrFromINI("Other", "Name", "", ini))
            Assert.Equal("none", GetStrFromINI("Main", "Missing", "none", ini))
            ' A missing section gives the default.
            Assert.Equal(7, GetIntFromINI("Third", "Count", 7, ini))
            Assert.NotEqual(0L, WriteOneString("Other", "Path", "C:\a", ini))
            Assert.Equal("C:\a", ReadOneString("Other", "Path", ini))
            Assert.Equal("", ReadOneString("Other", "Missing", ini))
            ' A folder that doesn't exist makes the write return 0.
            Assert.Equal(0, WriteStrINI("Main", "Name", "x", folder & "\no\SuperTaskAID.ini"))
        Finally
            Directory.Delete(folder, True)
        End Try
    End Sub

End Class
