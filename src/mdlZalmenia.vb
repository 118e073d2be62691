Imports System.Xml.XPath 'for Xpath
Imports System.Xml 'for Xml
Imports System.IO
Imports System.Runtime.InteropServices
Imports System.Windows.Forms

Module mdlZalmenia
    Public ShouldBeDelete As Boolean
    Public strComposeZalmeniaName As String
    Public msgId As String

    ''' <summary>
    ''' This is the ANSI entry point of ShellExecute. SW_SHOWMAXIMIZED is the nShowCmd value that
    ''' asks for the target window to open maximized.
    ''' </summary>
    Public Declare Function ShellExecute Lib "shell32.dll" Alias "ShellExecuteA" (ByVal hwnd As Integer, ByVal lpOperation As String, ByVal lpFile As String, ByVal lpParameters As String, ByVal lpDirectory As String, ByVal nShowCmd As Integer) As Integer
    Public Const SW_SHOWMAXIMIZED = 3
    ''' <summary>
    ''' Base directory of the current AppDomain.
    ''' </summary>
    Public AppPath As String = System.AppDomain.CurrentDomain.BaseDirectory.ToString
    ''' <summary>
    ''' GetDirectoryName drops the last segment of the per-user application data path. Addtrace and
    ''' GetCreds then work under that parent folder, appending \Zalmenia.
    ''' </summary>
    Public CUAppDATA As String = IO.Path.GetDirectoryName(My.Computer.FileSystem.SpecialDirectories.CurrentUserApplicationData)
    Public tmpFldr As String = My.Computer.FileSystem.SpecialDirectories.Temp
    Public ZalmeniaMailMessageClass As String = "IPM.Note.Zalmenia1"
    Public logSent As Boolean = False
    Public strUrlFromXml As String = "/zalmenia/outlook/email_in.php?"
    Public SettingsChanged As Integer = 0
    Public DownloadXmlFile As Integer = 0

    Public downloadeventxmlfile As Integer = 0

    Public expCount As Integer
    Public flagFirst As Integer
    Public expId As Integer
    Public userName As String
    Public paswd As String
    Public strUrl As String
    Public uname As String
    Public pkey As String
    Public cmpcd As String
    ''''''''''''''''''''''''''
    Public FrameWidth As String
    Public PHeight As String
    Public PWidth As String
    Public sec_soket As String
    Public theSoket As String
    Public strOLMsg As String
    ''' <summary>
    ''' Passed as the key to Decrypt in GetCreds; only its first eight characters are used.
    ''' </summary>
    Public EncrKey As String = "CHANGE_ME_KEY"
    Public ProfileName As String

    <DebuggerHidden()>
    Public Sub Addtrace(ByVal str As String)
        Try
            If Not My.Computer.FileSystem.DirectoryExists(CUAppDATA & "\Zalmenia") Then My.Computer.FileSystem.CreateDirectory(CUAppDATA & "\Zalmenia")
            IO.File.AppendAllText(CUAppDATA & "\Zalmenia\ZalmeniaTrace.txt", Now & " :- " & str & vbCrLf)
            Debug.WriteLine(Now & " :- " & str)
        Catch ex As Exception
            'Can't log: Disk may be full, but who cares?
        End Try
    End Sub

    'Encrypting Text
    Public Function Encrypt(ByVal strText As String, ByVal strEncrKey As String) As String
        ' DES needs an 8-byte IV and an 8-byte key. Decrypt uses the same IV literal, and the two
        ' must stay identical for a value to decrypt back.
        Dim IV() As Byte = {&H12, &H34, &H56, &H78, &H90, &HAB, &HCD, &HEF}
        Dim byKey() As Byte = Nothing
        Dim cs As Security.Cryptography.CryptoStream
        Dim tdes As Security.Cryptography.DESCryptoServiceProvider
        Dim inputByteArray() As Byte
        Dim ms As MemoryStream
        Try
            ' Left keeps the first eight characters. If their UTF-8 encoding is not exactly eight
            ' bytes, as with a shorter key or non-ASCII characters, CreateEncryptor throws and the
            ' catch returns that message.
            byKey = System.Text.Encoding.UTF8.GetBytes(Left(strEncrKey, 8))
            inputByteArray = System.Text.Encoding.UTF8.GetBytes(strText)
            tdes = New System.Security.Cryptography.DESCryptoServiceProvider()
            ms = New MemoryStream
            cs = New Security.Cryptography.CryptoStream(ms, tdes.CreateEncryptor(byKey, IV), Security.Cryptography.CryptoStreamMode.Write)
            cs.Write(inputByteArray, 0, inputByteArray.Length)
            ' FlushFinalBlock writes the padded last block. Without it, ms would lack the tail and
            ' Decrypt would fail on the result.
            cs.FlushFinalBlock()
            Return Convert.ToBase64String(ms.ToArray)
        Catch ex As Exception
            ' On failure the exception text comes back in place of the Base64 ciphertext, and the
            ' String return type does not tell the two apart.
            Return ex.Message
        End Try
    End Function

    'Decrypting Text
    Public Function Decrypt(ByVal strText As String, ByVal sDecrKey As String) As String
        Dim IV() As Byte = {&H12, &H34, &H56, &H78, &H90, &HAB, &HCD, &HEF}
        Dim inputByteArray As Byte() = New Byte(strText.Length) {}
        Dim byKey() As Byte = Nothing
        Dim ms As MemoryStream
        Dim cs As Security.Cryptography.CryptoStream
        Dim tdes As Security.Cryptography.DESCryptoServiceProvider
        Dim EndConversion As System.Text.Encoding
        Try
            byKey = System.Text.Encoding.UTF8.GetBytes(Left(sDecrKey, 8))
            tdes = New Security.Cryptography.DESCryptoServiceProvider
            ' The input must be Base64 produced by Encrypt with the same first eight key
            ' characters. Invalid Base64 throws here, and a padding mismatch throws in
            ' FlushFinalBlock. In both cases the caller receives the exception message instead of
            ' plain text.
            inputByteArray = Convert.FromBase64String(strText)
            ms = New MemoryStream
            cs = New Security.Cryptography.CryptoStream(ms, tdes.CreateDecryptor(byKey, IV), Security.Cryptography.CryptoStreamMode.Write)
            cs.Write(inputByteArray, 0, inputByteArray.Length)
            cs.FlushFinalBlock()
            EndConversion = System.Text.Encoding.UTF8
            Return EndConversion.GetString(ms.ToArray)
        Catch ex As Exception
            Return ex.Message
        End Try
    End Function

    Public Function EncryptPwd(ByVal inpStr As String) As String
        Dim retStr As String = ""
        If inpStr.Length = 0 Then
            Return ""
        End If
        ' Each character becomes one byte holding its code, and the bytes are then Base64-encoded:
        ' "ab" gives bytes 97 and 98 and the string "YWI=". Convert.ToByte throws for any
        ' character above code 255.
        Dim pwdBytes(inpStr.Length - 1) As Byte
        For i = 0 To inpStr.Length - 1
            pwdBytes(i) = Convert.ToByte(inpStr(i))
        Next
        retStr = Convert.ToBase64String(pwdBytes).ToString
        Return retStr
    End Function

    ''' <summary>
    ''' Reverses EncryptPwd: "YWI=" decodes to bytes 97 and 98 and back to "ab". An empty input
    ''' returns "" before FromBase64String is reached.
    ''' </summary>
    Public Function DecryptPwd(ByVal inpStr As String) As String
        Dim retStr As String = ""
        If inpStr.Length = 0 Then
            Return ""
        End If
        Dim encDataByte As Byte() = Convert.FromBase64String(inpStr)
        Dim decChar As String = ""
        For i = 0 To encDataByte.Length - 1
            decChar += Convert.ToChar(encDataByte(i))
        Next
        retStr = decChar
        Return retStr
    End Function

    ''' <summary>
    ''' Under On Error Resume Next a failed open does not raise, so Err.Number is read afterwards to
    ''' decide the result. The file is opened with a read lock, so a lock held by another process
    ''' makes the open fail.
    ''' </summary>
    Public Function IsFileOpen(ByVal fileName As String) As Boolean
        On Error Resume Next
        Dim fNum As Integer
        Dim errNum As Integer
        'Try to open the file and lock it using OpenShare.LockRead
        fNum = FreeFile()
        FileOpen(fNum, fileName, OpenMode.Input, OpenAccess.Default, OpenShare.LockRead)
        'Close the file
        FileClose(fNum)
        'Get the error number
        errNum = Err.Number
        Addtrace("errnum - " & errNum)
        On Error GoTo 0
        ' Zero means the file counts as free. Every non-zero number returns True, and a missing
        ' file also produces one. Only the Case Else branch writes the extra trace line.
        Select Case errNum
            Case 0
                'No error was returned - the file is not opened by
                'another process.
                Return False
            Case 75
                Return True
            Case Else
                Addtrace("File access error - " & errNum)
                Return True
        End Select
    End Function

    ''' <summary>
    ''' Does nothing when csaddin.xml is absent, leaving the credential globals with whatever they
    ''' held before. Each //-XPath matches the first element of that name anywhere in the file.
    ''' </summary>
    Public Sub GetCreds() 'To get Creds from csaddin.xml
        Dim xdoc As New XmlDocument
        If IO.File.Exists(CUAppDATA & "\Zalmenia\csaddin.xml") Then
            Try
                xdoc.Load(CUAppDATA & "\Zalmenia\csaddin.xml")

                ' If an element is missing, SelectSingleNode returns Nothing and InnerText throws.
                ' The catch then shows the error, and any globals assigned before that point keep
                ' their new values.
                Dim tmpStr As String = xdoc.SelectSingleNode("//URL").InnerText

                strUrl = tmpStr

                ' Changes for adding / removing the hard coded protocol in addin xml file.

                If tmpStr.StartsWith("http://") Then
                    strUrl = tmpStr.Substring(7, tmpStr.Length - 7)
                ElseIf tmpStr.StartsWith("https://") Then
                    strUrl = tmpStr.Substring(8)
                End If


                ' ****** Changes for Encryption ************

                uname = Decrypt(xdoc.SelectSingleNode("//user").InnerText, EncrKey)
                ' Decrypt returns an exception message on failure, so these globals can hold error
                ' text instead of the stored values.
                pkey = Decrypt(xdoc.SelectSingleNode("//Password").InnerText, EncrKey)
                cmpcd = Decrypt(xdoc.SelectSingleNode("//CompanyID").InnerText, EncrKey)


                ' These are stored as the raw element text and are not parsed as numbers here.
                FrameWidth = xdoc.SelectSingleNode("//FrameWidth").InnerText
                PHeight = xdoc.SelectSingleNode("//PopupHeight").InnerText
                PWidth = xdoc.SelectSingleNode("//PopupWidth").InnerText
                ProfileName = xdoc.SelectSingleNode("//Profile").InnerText
            Catch ex As Exception
                Windows.Forms.MessageBox.Show("Error while reading GetCreds: " & ex.Message & vbCrLf & ex.StackTrace, "Zalmenia")
                Addtrace("Error while GetCreds: " & ex.Message)
            End Try
        End If
    End Sub 'GetCreds 


    ' Reference URL - http://www.outlookcode.com/codedetail.aspx?id=1028
    Function GetCurrentUser() As String
        Dim oRDOSafeCurrentUser As New Redemption.SafeCurrentUser
        Dim outString As String
        Dim temp As String = ""
        Try
            Addtrace("Entering GetCurrentUser")
            ' If Redemption cannot be created or read, the catch shows and traces the error, and
            ' the function returns "".
            oRDOSafeCurrentUser = CreateObject("Redemption.SafeCurrentUser")
            temp = oRDOSafeCurrentUser.Name
        Catch ex As Exception
            outString = "Error in GetCurrentUser-" & Err.Number & "->" & Err.Description
            MessageBox.Show(outString, "Zalmenia", MessageBoxButtons.OK, MessageBoxIcon.Error)
            Addtrace(outString)
        Finally
            ' Clear the ocjects references....
            If Not oRDOSafeCurrentUser Is Nothing Then oRDOSafeCurrentUser = Nothing
        End Try
        Return temp
    End Function


    ''' <summary>
    ''' Returns "" unless the sender entry exists and its address type is SMTP or EX. For EX, the
    ''' SMTP address is read from a property of the address entry, not from its Address.
    ''' </summary>
    Function GetSenderEmailAddress(ByVal olMailItem As Microsoft.Office.Interop.Outlook.MailItem) As String
        Dim RdoAddrEntry As Redemption.AddressEntry
        Dim RDoSafeMailItem As Redemption.SafeMailItem
        Dim senderAdd As String = ""
        Dim tempAdd As String = ""
        RdoAddrEntry = Nothing
        RDoSafeMailItem = Nothing
        Try
            RDoSafeMailItem = New Redemption.SafeMailItem
            RDoSafeMailItem.Item = olMailItem
            ' This type string decides which of the two branches below supplies the address; any
            ' other type leaves senderAdd empty.
            tempAdd = RDoSafeMailItem.Fields(&HC1E001E) ' PR_SENDER_ADDRTYPE
            ' if "EX" then we need to extraxt the email address
            RdoAddrEntry = RDoSafeMailItem.Sender
            If Not RdoAddrEntry Is Nothing Then
                If tempAdd = "SMTP" Then
                    'Sender Email address is in proper SMTP form. So simply assign the value to "senderAdd"
                    senderAdd = RdoAddrEntry.Address
                ElseIf tempAdd = "EX" Then
                    ' Sender Email address is in Exchange Server format, Convert it to SMTP before passing it to the webserver.
                    senderAdd = RdoAddrEntry.Fields(&H39FE001E) ' PR_SMTP_ADDRESS
                End If
            End If
        Catch ex As Exception
            Windows.Forms.MessageBox.Show("Error in Redemption." & vbCrLf & ex.Message, "Zalmenia", Windows.Forms.MessageBoxButtons.OK, Windows.Forms.MessageBoxIcon.Error)
            Addtrace("Error while getting sender email. Details: " & ex.Message)
        Finally
            If Not RdoAddrEntry Is Nothing Then
                RdoAddrEntry = Nothing
            End If
            If Not RDoSafeMailItem Is Nothing Then
                RDoSafeMailItem = Nothing
            End If
        End Try
        Return senderAdd
    End Function

    ' Function to Return the email address of the current user who is logged on to Outlook.
    ' Make Use of Redemtion.allx7.dll file, which includes powerful COM Components and this function included the major part of it to get the email id.
    Function getAddress() As String
        'Set Primary network username and Email address to object
        Dim rdoSafeCurrentUser As New Redemption.SafeCurrentUser
        ' Assigning to the function name sets the return value, so any path that skips a later
        ' assignment, including the catch, returns "".
        getAddress = ""

        Try

            If Not rdoSafeCurrentUser Is Nothing Then
                ' An SMTP user already carries the address. Any other type is looked up by entry
                ' ID through MAPIUtils, and its SMTP property is read instead.
                If rdoSafeCurrentUser.Type = "SMTP" Then
                    ' return the current user email from the Redemption.rdoSafecurrent user Address property
                    getAddress = rdoSafeCurrentUser.Address
                Else
                    Dim objAddrEntry As Redemption.AddressEntry
                    Dim objMapiUtils As Redemption.MAPIUtils

                    objMapiUtils = New Redemption.MAPIUtils
                    objAddrEntry = objMapiUtils.GetAddressEntryFromID(rdoSafeCurrentUser.ID)
                    getAddress = objAddrEntry.Fields(&H39FE001E) ' PR_SMTP_ADDRESS
                    If Not objAddrEntry Is Nothing Then
                        objAddrEntry = Nothing
                    End If
                    If Not objMapiUtils Is Nothing Then
                        objMapiUtils = Nothing
                    End If
                End If
            End If
        Catch ex As Exception
            ' There have been times when using the GetAddress method the CurrentUser gets detected but 
            ' the Address of the user comes back as an empty string.
            Windows.Forms.MessageBox.Show("Error in Redemption." & vbCrLf & ex.Message, "Zalmenia", Windows.Forms.MessageBoxButtons.OK, Windows.Forms.MessageBoxIcon.Error)
            ' After an error, getAddress still holds "" unless it was assigned before the throw.
            Addtrace("Error while getting currents user address. Details: " & ex.Message)
        End Try
        Return getAddress

    End Function

End Module
