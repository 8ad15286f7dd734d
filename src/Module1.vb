Imports System.Security.Cryptography
Imports System.Text
Imports System.IO
Imports System.Management

Module Module1

    ''' <summary>
    ''' timercount, finishflag and tasktempname are shared module-level state with no reads or
    ''' writes inside this module.
    ''' </summary>
    Public timercount As Integer
    Public finishflag As Boolean
    Public tasktempname As String
    ''' <summary>
    ''' Machno holds 18 entries, indices 0 through 17.
    ''' </summary>
    Public Machno(17) As String


    Public pcMemoryB As Int64 = 100


    ''' <summary>
    ''' GetSUID passes the constant named IOCTL_STORAGE_GET_DEVICE_NUMBER so the call fills a
    ''' StorageDeviceNumber for an open volume handle.
    ''' </summary>
    Public Declare Function DeviceIoControl Lib "kernel32" (ByVal hDevice As IntPtr, ByVal dwIoControlCode As Integer, ByRef lpInBuffer As Object, ByVal nInBufferSize As Integer, ByRef lpOutBuffer As StorageDeviceNumber, ByVal nOutBufferSize As Integer, ByRef lpBytesReturned As Integer, ByVal lpOverlapped As Integer) As Integer
    ''' <summary>
    ''' Of these three fields, GetSUID reads only DeviceNumber, which it matches against the Index
    ''' of a Win32_DiskDrive entry.
    ''' </summary>
    Public Structure StorageDeviceNumber
        Public DeviceType As UInt32
        Public DeviceNumber As UInt32
        Public PartitionNumber As UInt32
    End Structure
    ''' <summary>
    ''' This is the ANSI entry point; GetSUID opens a volume path of the form \\.\X: with it.
    ''' </summary>
    Public Declare Function CreateFile Lib "kernel32" Alias "CreateFileA" (ByVal lpFileName As String, ByVal dwDesiredAccess As Int32, ByVal dwShareMode As Int32, ByVal lpSecurityAttributes As IntPtr, ByVal dwCreationDisposition As Int32, ByVal dwFlagsAndAttributes As Int32, ByVal hTemplateFile As Int32) As Int32
    Public Declare Function CloseHandle Lib "kernel32" (ByVal hObject As IntPtr) As Int32

    Private Declare Function GetPrivateProfileString Lib "kernel32" Alias "GetPrivateProfileStringA" (ByVal lpApplicationName As String, ByVal lpKeyName As String, ByVal lpDefault As String, ByVal lpReturnedString As String, ByVal nSize As Integer, ByVal lpFileName As String) As Long

    Public AddMode As String = "NEW"

    Public mtask As String
    ''' <summary>
    ''' The path is built once, when the module is first used, from the current directory at that
    ''' moment, so later changes of the current directory do not move it.
    ''' </summary>
    Public inifile As String = System.Environment.CurrentDirectory & "\SuperTaskAID.ini"


    Public Flag1 As Integer = 0
    Private Declare Function GetWindowsDirectory Lib "kernel32" Alias _
    "GetWindowsDirectoryA" (ByVal lpBuffer As String, ByVal nSize As Long) As _
    Long
    Private Declare Function GetPrivateProfileString Lib "kernel32" Alias _
    "GetPrivateProfileStringA" (ByVal lpApplicationName As String, ByVal _
    lpKeyName As String, ByVal lpDefault As String, ByVal lpReturnedString As _
    String, ByVal nSize As Long, ByVal lpFileName As String) As Long

    Private Declare Function WritePrivateProfileString Lib "kernel32" Alias _
    "WritePrivateProfileStringA" (ByVal lpApplicationName As String, ByVal _
    lpKeyName As String, ByVal lpString As String, ByVal lpFileName As String) _
    As Long

    Private Declare Function GetPrivateProfileInt Lib "kernel32" Alias "GetPrivateProfileIntA" (ByVal lpAppName As String, ByVal lpKeyName As String, ByVal nDefault As Integer, ByVal lpFileName As String) As Integer


    ''' <summary>
    ''' GetPrivateProfileInt returns defaultValue when the section or key is missing.
    ''' </summary>
    Public Function GetIntFromINI(ByVal sectionName As String, ByVal keyName As String, ByVal defaultValue As Integer, ByVal iniPath As String) As Integer
        GetIntFromINI = GetPrivateProfileInt(sectionName, keyName, defaultValue, iniPath)

    End Function

    ''' <summary>
    ''' Reads into a 256-space buffer that the API fills with the value followed by a null
    ''' character, so longer values are cut to fit.
    ''' </summary>
    Public Function GetStrFromINI(ByVal sectionName As String, ByVal keyName As String, ByVal defaultValue As String, ByVal iniPath As String) As String
        Dim buffer As String
        buffer = Space$(256)
        GetPrivateProfileString(sectionName, keyName, defaultValue, buffer, Len(buffer), iniPath)
        ' The result keeps everything before the first null; for the value "abc" the buffer starts
        ' "abc" plus a null, InStr gives 4, and Left takes 3 characters.
        GetStrFromINI = Left(buffer, InStr(buffer, Chr(0)) - 1)
    End Function
    ''' <summary>
    ''' Any nonzero API result is mapped to 1, so the caller gets 1 on success and 0 on failure.
    ''' </summary>
    Public Function WriteStrINI(ByVal sectionName As String, ByVal keyName As String, ByVal setValue As String, ByVal iniPath As String) As Integer
        Dim i As Long
        i = WritePrivateProfileString(sectionName, keyName, setValue, iniPath)
        If i <> 0 Then
            i = 1
        End If
        WriteStrINI = i

    End Function

    ''' <summary>
    ''' Drops double quotes, &amp;, |, &lt;, &gt;, ^, %, CR and LF from the text; Nothing becomes an
    ''' empty string. For example, the input Wi-Fi "2"&amp;x becomes Wi-Fi 2x.
    ''' </summary>
    Private Function CommandSafe(ByVal text As String) As String
        Dim result As String = ""
        For Each c As Char In If(text, "")
            If InStr(Chr(34) & "&|<>^%" & vbCr & vbLf, c) = 0 Then
                result = result & c
            End If
        Next
        Return result
    End Function

    ''' <summary>
    ''' Writes a one-line netsh command into commander.bat and starts that batch file through the
    ''' shell with the runas verb, which asks for elevation. Any start failure, such as a cancelled
    ''' elevation prompt, is shown in a message box instead of being thrown.
    ''' </summary>
    Public Function startnet(ByVal netname As String)
        Dim cmds As String
        cmds = "netsh interface set interface " & Chr(34) & CommandSafe(netname) & Chr(34) & " admin=enabled"
        ' The relative file name puts commander.bat in the current directory, and the False flag
        ' overwrites it; startnet and stopnet share this same file.
        My.Computer.FileSystem.WriteAllText("commander.bat", cmds & vbNewLine, False, System.Text.Encoding.ASCII)

        Dim strHostName As String = "commander.bat"
        Dim myProcess1 As ProcessStartInfo = New ProcessStartInfo()
        myProcess1.UseShellExecute = True
        myProcess1.FileName = strHostName
        ' An empty WorkingDirectory leaves the relative FileName to be resolved against the
        ' process's current directory, where the batch file was just written.
        myProcess1.WorkingDirectory = ""
        myProcess1.Verb = "runas"
        Try
            System.Diagnostics.Process.Start(myProcess1)
        Catch ex As Exception
            MessageBox.Show(ex.Message)
        End Try


    End Function

    ''' <summary>
    ''' Mirrors startnet exactly, but the command sets the interface to admin=disabled.
    ''' </summary>
    Public Function stopnet(ByVal netname As String)
        Dim cmds As String
        cmds = "netsh interface set interface " & Chr(34) & CommandSafe(netname) & Chr(34) & " admin=disabled"
        My.Computer.FileSystem.WriteAllText("commander.bat", cmds & vbNewLine, False, System.Text.Encoding.ASCII)

        Dim strHostName As String = "commander.bat"
        Dim myProcess1 As ProcessStartInfo = New ProcessStartInfo()
        myProcess1.UseShellExecute = True
        myProcess1.FileName = strHostName
        myProcess1.WorkingDirectory = ""
        myProcess1.Verb = "runas"
        Try
            System.Diagnostics.Process.Start(myProcess1)
        Catch ex As Exception
            MessageBox.Show(ex.Message)
        End Try


    End Function

    ''' <summary>
    ''' Returns the directory part of a path, keeping the trailing backslash; for example,
    ''' C:\a\b.txt gives C:\a\. An empty argument shows a message and ends the whole application.
    ''' </summary>
    Public Function PathGet(ByVal xcStr1 As String)
        Dim xcValue1 As String
        If xcStr1 = "" Then
            MsgBox("文件名及路径不能为空！")
            End
        End If


        ' Removes one character from the end per pass and stops after removing a backslash or when
        ' nothing is left. A string with no backslash, such as abc, therefore ends as an empty
        ' string.
        Do
            xcValue1 = Right(xcStr1, 1)
            xcStr1 = Left(xcStr1, Len(xcStr1) - 1)
        Loop While xcValue1 <> "\" And xcStr1 <> ""
        ' The backslash removed in the last pass is put back here.
        If xcValue1 = "\" Then xcStr1 = xcStr1 & "\"
        PathGet = xcStr1
    End Function

    ''' <summary>
    ''' Keeps only the text after the last backslash, then drops its final 7 characters;
    ''' C:\a\abcdefghij leaves abcdefghij, which is 10 characters, so the result is abc. Names of 7
    ''' characters or fewer give an empty string through Math.Max.
    ''' </summary>
    Public Function StrTrim(ByVal xcStr2 As String)
        Dim i As Integer
        If xcStr2 = "" Then
            MsgBox("文件名及路径不能为空！")
            End
        End If

        i = 1
        ' Each pass cuts the string just after its first backslash. When none is left, InStr
        ' returns 0, so i becomes 1, which is then forced to 0 to end the loop.
        Do While i <> 0
            xcStr2 = Mid(xcStr2, i)
            i = InStr(xcStr2, "\") + 1
            If i = 1 Then i = 0
        Loop
        StrTrim = Mid(xcStr2, 1, Math.Max(Len(xcStr2) - 7, 0))
    End Function


    ''' <summary>
    ''' Uses the same loop as StrTrim but returns the whole last path segment without trimming it.
    ''' </summary>
    Public Function StrTrimX(ByVal xcStr2 As String)
        Dim i As Integer
        If xcStr2 = "" Then
            MsgBox("文件名及路径不能为空！")
            End
        End If

        i = 1
        Do While i <> 0
            xcStr2 = Mid(xcStr2, i)
            i = InStr(xcStr2, "\") + 1
            If i = 1 Then i = 0
        Loop

        StrTrimX = xcStr2
    End Function

    ''' <summary>
    ''' The value is sent with an explicit null terminator, and the space-filled initial string is
    ''' replaced before use. Because ret is Boolean, success converts to -1 in the Long result,
    ''' unlike WriteStrINI, which returns 1.
    ''' </summary>
    Function WriteOneString(ByVal section As String, ByVal key As String, ByVal value As String, ByVal filename As String) As Long
        Dim str As String = New String(CChar(" "), 1000)
        Dim ret As Boolean
        str = value & vbNullChar
        ret = WritePrivateProfileString(section, key, str, filename)
        WriteOneString = ret
    End Function

    ''' <summary>
    ''' Passes an empty default, so a missing key yields an empty string. The 1000-character buffer
    ''' is cut at the first null, and surrounding spaces are trimmed.
    ''' </summary>
    Function ReadOneString(ByVal section As String, ByVal key As String, ByVal Filename As String) As String
        Dim str As String = New String(CChar(" "), 1000)
        Dim strvalue As String = ""
        Dim ret = GetPrivateProfileString(section, key, strvalue, str, 1000, Filename)
        Dim leng As Integer
        leng = InStr(str, vbNullChar)
        ReadOneString = Trim(Left(str, leng - 1))
    End Function

    ''' <summary>
    ''' Builds a machine code from the serial number, model and size of one physical disk. With
    ''' udiskflag True, the disk is the one holding the current directory's drive; if that lookup
    ''' fails, or when udiskflag is False, it is the disk of the partition that WMI reports as the
    ''' boot partition. The text is DES-encrypted, and the start of the Base64 output becomes the
    ''' code.
    ''' </summary>
    Public Function GetSUID(ByVal udiskflag As Boolean) As String


        Dim diskInfo As String
        Dim driveid As Int32 = 0

        If udiskflag = True Then
            Dim udiskdriveid As String
            ' Takes the drive letter from the root of the current directory, for example E from
            ' E:\.
            udiskdriveid = Mid(System.IO.Path.GetPathRoot(System.IO.Directory.GetCurrentDirectory), 1, 1)

            Try
                Dim s As String = "\\.\" & udiskdriveid & ":"
                Const IOCTL_STORAGE_GET_DEVICE_NUMBER As Int32 = 2953344
                Dim handle As IntPtr = CreateFile(s, 12, 3, IntPtr.Zero, 3, 0, Nothing)
                ' A handle of -1 marks a failed open; throwing here sends control to the WMI
                ' fallback in the Catch block.
                If handle = CType(-1, IntPtr) Then
                    Throw New System.Exception("错误 - 获取句柄失败")
                End If
                Dim sdn As StorageDeviceNumber = New StorageDeviceNumber
                Dim bytesReturned As Int32 = 0
                Dim success As Boolean = (DeviceIoControl(handle, IOCTL_STORAGE_GET_DEVICE_NUMBER, 0, 0, sdn, 122, bytesReturned, 0) <> 0)
                ' The handle is closed before the result is checked, so it is released whether or
                ' not the query worked.
                CloseHandle(handle)
                If (success = False) Then
                    Throw New System.Exception("错误 - 获取物理磁盘号失败")
                End If
                If (bytesReturned = 0) Then
                    Throw New System.Exception("错误 - 返回值为空")
                End If
                driveid = sdn.DeviceNumber
            Catch ex As Exception
                ' Every exception raised in the Try, including the three thrown above, falls back
                ' to the boot-partition lookup. If no partition is flagged as the boot partition,
                ' driveid stays 0.
                Dim wmiSearcher As New ManagementObjectSearcher("SELECT * FROM Win32_DiskPartition")
                For Each partition As ManagementObject In wmiSearcher.Get()
                    If partition("BootPartition") = True Then
                        driveid = partition("DiskIndex")
                        Exit For
                    End If
                Next
            End Try
        Else
            Dim wmiSearcher As New ManagementObjectSearcher("SELECT * FROM Win32_DiskPartition")
            For Each partition As ManagementObject In wmiSearcher.Get()
                If partition("BootPartition") = True Then
                    driveid = partition("DiskIndex")
                    Exit For
                End If
            Next
        End If

        ' Only the first disk whose Index equals driveid contributes. If none matches, diskInfo
        ' stays Nothing, and VB string concatenation treats that as empty, so only the suffix is
        ' encrypted.
        Dim wmiSearcher2 As New ManagementObjectSearcher("SELECT * FROM Win32_DiskDrive")
        For Each disk As ManagementObject In wmiSearcher2.Get()

            If disk("Index") = driveid Then
                diskInfo = disk("serialnumber")
                diskInfo = diskInfo & disk("Model")
                diskInfo = diskInfo + disk("Size").ToString()
                Exit For
            End If
        Next

        diskInfo = diskInfo + "dgeryooo"
        Dim diskInfoEncoded As String
        Dim machineCode As String
        ' The two modes use different key/IV pairs and lengths, so removable-drive codes are 20
        ' characters and boot-disk codes are 14.
        If udiskflag = True Then
            diskInfoEncoded = EncryptDes(diskInfo, "DOPN7G0Z", "12084652")
            machineCode = Mid(diskInfoEncoded, 1, 20)
        Else
            diskInfoEncoded = EncryptDes(diskInfo, "EMSPZ4N0", "65317892")
            machineCode = Mid(diskInfoEncoded, 1, 14)
        End If
        ' Replaces the Base64 symbols /, + and = with letters; for example, ab/+= becomes abAcf.
        Return machineCode.Replace("/", "A").Replace("+", "c").Replace("=", "f")
    End Function

    ''' <summary>
    ''' Returns the start index of the last case-insensitive match of Search within the first length
    ''' bytes of buffer, or -1 if there is none. Search is upper-cased and encoded with the system
    ''' default encoding. The value of length must not exceed buffer.Length.
    ''' </summary>
    Public Function BytesLastIndexOf(ByVal buffer As Byte(), ByVal length As Integer, ByVal Search As String) As Integer
        If buffer Is Nothing Then
            Return -1
        End If
        If buffer.Length <= 0 Then
            Return -1
        End If

        Dim searchbyte() As Byte = System.Text.Encoding.Default.GetBytes(Search.ToUpper)

        ' Scanning starts at the last position where the whole pattern fits. With buffer xxABcab,
        ' length 7 and Search ab, i starts at 5, where a and b upper-case to AB, so 5 is returned.
        ' If Search is longer than length, the loop never runs.
        For i As Integer = length - searchbyte.Length To 0 Step -1
            Dim flag = True

            For j = 0 To searchbyte.Length - 1
                If ByteUpper(buffer(i + j)) <> searchbyte(j) Then
                    flag = False
                    Exit For
                End If
            Next
            If flag Then
                Return i
            End If
        Next
        Return -1
    End Function

    ''' <summary>
    ''' Only bytes from a to z are shifted down by 32 to upper case; for example, 97 becomes 65. All
    ''' other bytes are returned unchanged.
    ''' </summary>
    Public Function ByteUpper(ByVal byteValue As Byte) As Byte
        Dim charValue As Char = Convert.ToChar(byteValue)
        If (charValue < "a") Or (charValue > "z") Then
            Return byteValue
        Else
            Return Convert.ToByte(byteValue - 32)
        End If
    End Function

    ''' <summary>
    ''' Empty key or IV arguments are replaced with built-in defaults. Both are used as raw UTF-8
    ''' bytes, so each must encode to exactly the 8 bytes DES requires, or setting them throws.
    ''' </summary>
    Public Function EncryptDes(ByVal SourceStr As String, Optional ByVal myKey As String = "", Optional ByVal myIV As String = "") As String
        If String.IsNullOrEmpty(myKey) Then
            myKey = "JMKey888"
        End If
        If String.IsNullOrEmpty(myIV) Then
            myIV = "JMIvy999"
        End If

        Dim des = New DESCryptoServiceProvider()
        des.Key = ASCIIEncoding.UTF8.GetBytes(myKey)
        des.IV = ASCIIEncoding.UTF8.GetBytes(myIV)
        Dim ms = New System.IO.MemoryStream()
        Dim cs = New CryptoStream(ms, des.CreateEncryptor(), CryptoStreamMode.Write)
        Dim sw = New StreamWriter(cs)
        sw.Write(SourceStr)
        sw.Flush()
        ' FlushFinalBlock writes the padded last block; without it, the final partial block would
        ' be missing from the stream.
        cs.FlushFinalBlock()
        ms.Flush()
        ' GetBuffer can return an array longer than the data written, so only the first ms.Length
        ' bytes are encoded.
        Return Convert.ToBase64String(ms.GetBuffer(), 0, ms.Length)

    End Function


    ''' <summary>
    ''' Reverses EncryptDes and needs the same key and IV, with the same defaults, to recover the
    ''' text. Null or empty input is returned unchanged, and input that is not Base64 makes
    ''' FromBase64String throw.
    ''' </summary>
    Public Function DecryptDes(ByVal SourceStr As String, Optional ByVal myKey As String = "", Optional ByVal myIV As String = "") As String
        If (String.IsNullOrEmpty(SourceStr)) Then
            Return SourceStr
        End If
        If (SourceStr = "") Then
            Return SourceStr
        End If

        If String.IsNullOrEmpty(myKey) Then
            myKey = "JMKey888"
        End If

        If String.IsNullOrEmpty(myIV) Then
            myIV = "JMIvy999"
        End If

        Dim des = New DESCryptoServiceProvider()
        des.Key = ASCIIEncoding.UTF8.GetBytes(myKey)
        des.IV = ASCIIEncoding.UTF8.GetBytes(myIV)
        Dim bytes = Convert.FromBase64String(SourceStr)
        Dim ms = New MemoryStream(bytes)
        Dim cs = New CryptoStream(ms, des.CreateDecryptor(), CryptoStreamMode.Read)
        Dim sr = New StreamReader(cs)

        Dim str = sr.ReadToEnd()
        Return str
    End Function


    ''' <summary>
    ''' Any non-empty passphrase works, because MD5 turns the key and IV strings into 16 bytes each,
    ''' giving a 128-bit key and an IV that matches Rijndael's default 128-bit block. Null or empty
    ''' arguments raise ArgumentNullException.
    ''' </summary>
    Public Function AESEncrypt(ByVal sText As String, ByVal sKey As String, ByVal sIV As String) As String
        If (sText Is Nothing) OrElse (sText.Length <= 0) Then
            Throw New ArgumentNullException("sText")
        End If
        If (sKey Is Nothing) OrElse (sKey.Length <= 0) Then
            Throw New ArgumentNullException("sKey")
        End If
        If (sIV Is Nothing) OrElse (sIV.Length <= 0) Then
            Throw New ArgumentNullException("sIV")
        End If
        Dim EncryptedText() As Byte
        Using Aes As New RijndaelManaged()
            Using Hash As New MD5CryptoServiceProvider()
                Aes.Key = Hash.ComputeHash(Encoding.UTF8.GetBytes(sKey))
                Aes.IV = Hash.ComputeHash(Encoding.UTF8.GetBytes(sIV))
                Dim Encryptor As ICryptoTransform = Aes.CreateEncryptor(Aes.Key, Aes.IV)
                Using ms As New MemoryStream()
                    Using cs As New CryptoStream(ms, Encryptor, CryptoStreamMode.Write)
                        Using sw As New StreamWriter(cs)
                            sw.Write(sText)
                        End Using
                        ' The read happens after the StreamWriter is disposed. That also disposes
                        ' the CryptoStream and writes the final padded block, so ToArray, which
                        ' still works on the closed MemoryStream, returns the complete ciphertext.
                        EncryptedText = ms.ToArray()
                    End Using
                End Using
            End Using
        End Using
        Return Convert.ToBase64String(EncryptedText)
    End Function


    ''' <summary>
    ''' Inverse of AESEncrypt; it needs the same sKey and sIV strings, because both are hashed with
    ''' MD5 in the same way before decrypting.
    ''' </summary>
    Public Function AESDecrypt(ByVal sWord As String, ByVal sKey As String, ByVal sIV As String) As String
        If (sWord Is Nothing) OrElse (sWord.Length <= 0) Then
            Throw New ArgumentNullException("sWord")
        End If
        If (sKey Is Nothing) OrElse (sKey.Length <= 0) Then
            Throw New ArgumentNullException("sKey")
        End If
        If (sIV Is Nothing) OrElse (sIV.Length <= 0) Then
            Throw New ArgumentNullException("sIV")
        End If
        Dim cipherText = Convert.FromBase64String(sWord)
        Dim plaintext As String = Nothing
        Using AES As New RijndaelManaged()
            Using Hash As New MD5CryptoServiceProvider()
                AES.Key = Hash.ComputeHash(Encoding.UTF8.GetBytes(sKey))
                AES.IV = Hash.ComputeHash(Encoding.UTF8.GetBytes(sIV))
                Dim decryptor As ICryptoTransform = AES.CreateDecryptor(AES.Key, AES.IV)
                Using ms As New MemoryStream(cipherText)
                    Using cs As New CryptoStream(ms, decryptor, CryptoStreamMode.Read)
                        Using sr As New StreamReader(cs)
                            plaintext = sr.ReadToEnd()
                        End Using
                    End Using
                End Using
            End Using
        End Using
        Return plaintext
    End Function
End Module
