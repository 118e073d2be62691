Module mdlZalmenia
    Public AppPath As String = System.AppDomain.CurrentDomain.BaseDirectory.ToString
    Public CUAppDATA As String = My.Computer.FileSystem.SpecialDirectories.CurrentUserApplicationData.ToString.Substring(0, My.Computer.FileSystem.SpecialDirectories.CurrentUserApplicationData.ToString.LastIndexOf("\"))
    Public tmpFldr As String = My.Computer.FileSystem.SpecialDirectories.Temp

    Public logSent As Boolean = False
    Public strUrlFromXml As String = "/zalmenia/outlook/email_in.php?"
    Public DownloadXmlFile As Integer = 0
    Public EncrKey As String = "<ENCRYPTION_KEY>"


    Sub Addtrace(ByVal str As String)
        Try
            If My.Computer.FileSystem.DirectoryExists(mdlZalmenia.CUAppDATA & "\Zalmenia") = False Then
                My.Computer.FileSystem.CreateDirectory(mdlZalmenia.CUAppDATA & "\Zalmenia")
            End If
            System.IO.File.AppendAllText(mdlZalmenia.CUAppDATA & "\Zalmenia\ZalmeniaTrace.txt", Date.Now() & " :- " & str & Chr(13) & Chr(10))
        Catch ex As Exception

        End Try
    End Sub
    Public expCount As Integer
    Public flagFirst As Integer
    Public expId As Integer
    Public strUrl, uname, pkey, cmpcd As String
    Public FrameWidth, PHeight, PWidth As String
    Public sec_soket As String
    Public theSoket As String

    Public Declare Ansi Function ShellExecute Lib "shell32.dll" Alias "ShellExecuteA" (ByVal hwnd As Integer, ByVal lpOperation As String, ByVal lpFile As String, ByVal lpParameters As String, ByVal lpDirectory As String, ByVal nShowCmd As Integer) As Integer

    Sub GetCreds()
        Dim xDoc As New Xml.XmlDocument
        Dim ver As String
        If IO.File.Exists(CUAppDATA & "\Zalmenia\csaddin.xml") = True Then
            Try
                xDoc.Load(CUAppDATA & "\Zalmenia\csaddin.xml")
                ver = xDoc.SelectSingleNode("//URL").InnerText
                strUrl = ver
                If ver.Substring(0, 7) = "http://" Then
                    strUrl = ver.Substring(7, ver.Length - 7)
                End If
                uname = Decrypt(xDoc.SelectSingleNode("//user").InnerText, EncrKey)
                pkey = Decrypt(xDoc.SelectSingleNode("//Password").InnerText, EncrKey)
                cmpcd = Decrypt(xDoc.SelectSingleNode("//CompanyID").InnerText, EncrKey)
                FrameWidth = xDoc.SelectSingleNode("//FrameWidth").InnerText
                PHeight = xDoc.SelectSingleNode("//PopupHeight").InnerText
                PWidth = xDoc.SelectSingleNode("//PopupWidth").InnerText
            Catch ex As Exception
                MessageBox.Show("Error while reading GetCreds: " & ex.Message & Chr(13) & Chr(10) & ex.StackTrace, "Zalmenia")
                Addtrace("Error while GetCreds: " & ex.Message)
            End Try
        End If
    End Sub

    Public Function Encrypt(ByVal strText As String, ByVal strEncrKey As String) As String
        Dim byKey() As Byte
        Dim IV() As Byte = New Byte() {&H1, &H2, &H3, &H4, &H5, &H6, &H7, &H8}
        Try
            byKey = System.Text.Encoding.UTF8.GetBytes(Left(strEncrKey, 8))
            Dim inputByteArray() As Byte = Text.Encoding.UTF8.GetBytes(strText)
            Dim des As New System.Security.Cryptography.DESCryptoServiceProvider()
            Dim ms As New System.IO.MemoryStream()
            Dim cs As New System.Security.Cryptography.CryptoStream(ms, des.CreateEncryptor(byKey, IV), System.Security.Cryptography.CryptoStreamMode.Write)
            cs.Write(inputByteArray, 0, inputByteArray.Length)
            cs.FlushFinalBlock()
            Return Convert.ToBase64String(ms.ToArray())
        Catch e As Exception
            Return e.Message
        End Try
    End Function

    Public Function Decrypt(ByVal strText As String, ByVal sDecrKey As String) As String
        Dim IV() As Byte = New Byte() {&H1, &H2, &H3, &H4, &H5, &H6, &H7, &H8}
        Dim inputByteArray(strText.Length) As Byte
        Try
            Dim byKey() As Byte
            byKey = System.Text.Encoding.UTF8.GetBytes(Left(sDecrKey, 8))
            Dim des As New System.Security.Cryptography.DESCryptoServiceProvider()
            inputByteArray = Convert.FromBase64String(strText)
            Dim ms As New System.IO.MemoryStream()
            Dim cs As New System.Security.Cryptography.CryptoStream(ms, des.CreateDecryptor(byKey, IV), System.Security.Cryptography.CryptoStreamMode.Write)
            cs.Write(inputByteArray, 0, inputByteArray.Length)
            cs.FlushFinalBlock()
            Dim encoding As System.Text.Encoding = System.Text.Encoding.UTF8
            Return encoding.GetString(ms.ToArray)
        Catch e As Exception
            Return e.Message
        End Try
    End Function

    Function IsFileOpen(fileName As String) As Boolean
        'Determine if file is Open
        On Error Resume Next
        Dim fileNum As Integer, errNum As Integer
        fileNum = FreeFile() ' Get a free file handle
        ' Try to open the file and lock it.
        FileOpen(fileNum, fileName, OpenMode.Input, OpenAccess.Default, OpenShare.LockRead)
        FileClose(fileNum) ' Close the file.
        errNum = Err.Number 'if an error, the file locked.
        MsgBox("errnum - " & errNum)
        On Error GoTo 0
        ' Select Case the error number that occured.
        Select Case errNum
            Case 0 'No Error, file is NOT open
                IsFileOpen = False
            Case 75 'Error = file locked, file is already open
                IsFileOpen = True
            Case Else 'Another error occured
                MsgBox("File access error - " & errNum)
                IsFileOpen = True
        End Select
    End Function


    Function G_F_GetCurrentUser() As String

        Dim rdoCurrentUser As Redemption.SafeCurrentUser
        Dim sMsg As String
        Dim strCurrentUser As String
        rdoCurrentUser = New Redemption.SafeCurrentUser
        strCurrentUser = ""
        Try
            MsgBox("Entering GetCurrentUser")
            rdoCurrentUser = CreateObject("Redemption.SafeCurrentUser")
            strCurrentUser = rdoCurrentUser.Name
        Catch ex As Exception
            sMsg = "Error in GetCurrentUser-" & Err.Number & "->" & Err.Description
            MessageBox.Show(sMsg, "Zalmenia", MessageBoxButtons.OK, MessageBoxIcon.Error)

            MsgBox(sMsg)
        Finally
            If Not rdoCurrentUser Is Nothing Then
                rdoCurrentUser = Nothing
            End If
        End Try
        Return strCurrentUser
    End Function


    Public Function GetSenderEmailAddress(ByVal olMailItem As Microsoft.Office.Interop.Outlook.MailItem) As String
        Dim strType As String
        Dim strSender As String

        strType = ""
        strSender = ""
        Dim AE As Redemption.AddressEntry = Nothing
        Dim SafeMailItem As Redemption.SafeMailItem = New Redemption.SafeMailItem

        Try
            SafeMailItem.Item = olMailItem
            strType = SafeMailItem.Fields(&H6702001E)
            AE = SafeMailItem.Sender
            If AE IsNot Nothing Then
                If UCase(strType) = "SMTP" Then
                    strSender = AE.Address
                ElseIf UCase(strType) = "EX" Then
                    strSender = AE.Fields(&H39FE001E)
                End If
            End If
        Catch ex As Exception
            MessageBox.Show("Error in Redemption." & vbCrLf & ex.Message, "Zalmenia", MessageBoxButtons.OK, MessageBoxIcon.Error)
            MsgBox("Error while getting sender email. Details: " & ex.Message)
        Finally
            If Not (AE Is Nothing) Then AE = Nothing
            If Not (SafeMailItem Is Nothing) Then SafeMailItem = Nothing
        End Try
        Return strSender

    End Function
    Function getAddress() As String
        Dim email As String = ""
        Dim rdoCurUser As New Redemption.SafeCurrentUser
        Dim rdoAddressEntry As Redemption.AddressEntry
        Dim rdoMAPIUtils As Redemption.MAPIUtils

        Try
            If Not (rdoCurUser Is Nothing) Then
                If rdoCurUser.Type = "SMTP" Then
                    email = rdoCurUser.Address
                    Return email
                Else
                    rdoMAPIUtils = New Redemption.MAPIUtils
                    rdoAddressEntry = rdoMAPIUtils.GetAddressEntryFromID(rdoCurUser.ID)
                    email = rdoAddressEntry.Fields(&H39FE001E)

                    If Not (rdoAddressEntry Is Nothing) Then
                        rdoAddressEntry = Nothing
                    End If

                    If Not (rdoMAPIUtils Is Nothing) Then
                        rdoMAPIUtils = Nothing
                    End If

                End If
            End If
        Catch ex As Exception
            MessageBox.Show("Error in Redemption." & vbCrLf & ex.Message, "Zalmenia", MessageBoxButtons.OK, MessageBoxIcon.Error)
            MsgBox("Error while getting currents user address. Details: " & ex.Message)
        End Try
        Return email

    End Function

End Module
