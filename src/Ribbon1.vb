Imports Outlook = Microsoft.Office.Interop.Outlook
Imports Microsoft.Office.Interop
Imports Microsoft.Office.Core
Imports System.Runtime.InteropServices
Imports stdole
Imports Word = Microsoft.Office.Interop.Word
Imports System.Windows.Forms
Imports Microsoft.Office.Interop.Outlook
Imports System.Xml
Imports System.Threading
Imports LanteRa.mdlZalmenia

<ComVisible(True)>
Public Class Ribbon1
    Implements Microsoft.Office.Core.IRibbonExtensibility
    ''' <summary>
    ''' Assigned in the constructor so the WithEvents binding attaches Application_Startup.
    ''' expCollection and CurrentExplorer are WithEvents too, so assigning a new object to either
    ''' moves its handlers to that object.
    ''' </summary>
    Private WithEvents Application As Microsoft.Office.Interop.Outlook.Application
    Public WithEvents expCollection As Microsoft.Office.Interop.Outlook.Explorers
    ''' <summary>
    ''' Shared by ActionButtonClick and CreateLink. It is reset to False at the start of each
    ''' attachment in the upload loop, so after the loop it reflects only the last attachment. When
    ''' True, CreateLink leaves the attachment names out of the popup URL.
    ''' </summary>
    Dim chkattach As Boolean = False
    ''' <summary>
    ''' Redemption wrapper used while building the popup URL; ActionButtonClick creates a new one
    ''' each time and points it at the current mail.
    ''' </summary>
    Private rMail As Redemption.SafeMailItem
    Friend WithEvents CurrentExplorer As Microsoft.Office.Interop.Outlook.Explorer
    Private myActionsButtons() As Microsoft.Office.Tools.Ribbon.RibbonButton
    ''' <summary>
    ''' Filled by ReadXml. It holds the button nodes of the stored profile, or every profile node
    ''' when no profile is stored or the config lists none.
    ''' </summary>
    Shared ZalmeniaButtonNavigator As XmlNodeList
    ''' <summary>
    ''' Shared so the selection handler and ProfileButtonClick can call Invalidate, which makes
    ''' Office call getEnabled and getVisible again. It stays Nothing until Office calls OnLoad.
    ''' </summary>
    Friend Shared ribbon As Microsoft.Office.Core.IRibbonUI
    ''' <summary>
    ''' Set by CreateDynamicXML from the Profile node of csaddin.xml each time the ribbon XML is
    ''' built.
    ''' </summary>
    Public Shared ProfileName As String
    ''' <summary>
    ''' Opened by ShowProgressBar before the network steps of ActionButtonClick. It is closed in
    ''' that method's Finally, or earlier when the server cannot be reached.
    ''' </summary>
    Dim progress As theProgress

    ''' <summary>
    ''' Load callback named by the onLoad attribute of the generated customUI. It keeps the ribbon
    ''' for later invalidation and loads credentials through mdlZalmenia.GetCreds. It also captures
    ''' the active explorer, so selection and folder events start driving the enable state of the
    ''' action buttons.
    ''' </summary>
    Public Sub OnLoad(ByVal ribbonUI As Microsoft.Office.Core.IRibbonUI)

        ribbon = ribbonUI

        mdlZalmenia.GetCreds()
        CurrentExplorer = Globals.ThisAddIn.Application.ActiveExplorer


    End Sub
    Const SW_SHOWMAXIMIZED As Integer = 3
    Const SW_SHOWNORMAL As Integer = 1
    ''' <summary>
    ''' When True, EnableStatus reports every action button as disabled. Only the explorer selection
    ''' and folder-switch handlers set it.
    ''' </summary>
    Private disableButtons As Boolean

    ''' <summary>
    ''' getVisible callback given to every generated action button. The buttons always stay visible;
    ''' only their enabled state changes.
    ''' </summary>
    Public Function OnVisibleButton(ByVal control As Microsoft.Office.Core.IRibbonControl) As Boolean
        Return True
    End Function

    Function VisibilityStatus(ByVal control As Microsoft.Office.Core.IRibbonControl) As Boolean

        Return True

    End Function
    ''' <summary>
    ''' getEnabled callback given to each action button by CreateDynamicXML. Office calls it again
    ''' only after ribbon.Invalidate, so a change to disableButtons shows only from then on.
    ''' </summary>
    Public Function EnableStatus(ByVal control As Microsoft.Office.Core.IRibbonControl) As Boolean

        If disableButtons Then Return False

        Return True


    End Function



    ''' <summary>
    ''' getImage callback of the Options menu. PictureConverter turns the embedded icon into the
    ''' IPictureDisp the ribbon requires.
    ''' </summary>
    Function GetImage(ByVal control As Microsoft.Office.Core.IRibbonControl) As stdole.IPictureDisp
        Return PictureConverter.IconToPictureDisp(My.Resources.zalmenia_logo)
    End Function

    ''' <summary>
    ''' onAction of the Settings button. It opens the options form modally, so Outlook waits until
    ''' the form closes.
    ''' </summary>
    Sub OnSettingsBtn(ByVal control As Microsoft.Office.Core.IRibbonControl)
        Dim frmopt As New frmOptions()
        frmopt.ShowDialog()
    End Sub
    Sub OnAboutBtn(ByVal control As Microsoft.Office.Core.IRibbonControl)
        Dim frmabt As New ZalmeniaAbout()
        frmabt.ShowDialog()
    End Sub

    ''' <summary>
    ''' onAction of each profile button in the Options menu; control.Tag is the raw profile name
    ''' that CreateDynamicXML wrote. The choice is saved to csaddin.xml, but the ribbon XML is built
    ''' only when Office calls GetCustomUI. The new action buttons therefore appear only after
    ''' Outlook restarts, which is why the user is offered to quit.
    ''' </summary>
    Public Sub ProfileButtonClick(ByVal control As Microsoft.Office.Core.IRibbonControl)
        Dim selChoice As Windows.Forms.DialogResult
        Dim settingsDoc As New XmlDocument
        settingsDoc.XmlResolver = Nothing
        Dim theApp As Outlook.Application
        Try

            settingsDoc.Load(CUAppDATA & "\Zalmenia\csaddin.xml")
            settingsDoc.SelectSingleNode("//Profile").InnerText = control.Tag
            settingsDoc.Save(CUAppDATA & "\Zalmenia\csaddin.xml")
            ' Outlook runs as a single instance, so this attaches to the running session, and Quit
            ' closes it.
            theApp = New Outlook.Application
            selChoice = MessageBox.Show("Please restart Outlook for the changes to take effect.." & vbCrLf & "Do you want to close it?", "Zalmenia", MessageBoxButtons.YesNo, MessageBoxIcon.Question)
            If selChoice = Windows.Forms.DialogResult.Yes Then
                theApp.Quit()
            End If
            ' Leaving from inside the Try still runs the Finally, so the ribbon is invalidated on
            ' success and on error alike.
            Exit Sub

        Catch ex As Exception
            MessageBox.Show("Err ProfileBtnClick: " & ex.Message & ex.StackTrace)
        Finally
            settingsDoc = Nothing
            ribbon.Invalidate()


        End Try

    End Sub

    ''' <summary>
    ''' onAction of every generated action button. Its tag has the form "id:content", for example
    ''' "1002:0". Content "2" only opens a browser popup. Any other content first asks the server
    ''' about the mail, may upload the attachments, their name list, the HTML body and the recipient
    ''' details, then builds the popup URL with CreateLink and opens it in frmBrowser.
    ''' </summary>
    Public Sub ActionButtonClick(ByVal control As Microsoft.Office.Core.IRibbonControl)

        ' The protocol flag is read again from the config on every click. theSoket "1" makes every
        ' URL below use https; any other value uses http.
        If System.IO.File.Exists(CUAppDATA & "\Zalmenia\zalmenia_config.xml") Then
            Try
                Dim configDoc As New XmlDocument
                configDoc.XmlResolver = Nothing
                configDoc.Load(CUAppDATA & "\Zalmenia\zalmenia_config.xml")
                theSoket = configDoc.SelectSingleNode("//sec_soket").InnerText
            Catch ex As Exception
                MessageBox.Show("Error while reading GetCreds: " & ex.Message & vbCrLf & ex.StackTrace, "Zalmenia")
                Addtrace("Error while GetCreds: " & ex.Message)
            End Try
        End If
        Dim chkerr As Boolean = False
        Dim chkerrU As Boolean = False
        Dim chkerrA As Boolean = False
        Dim mailId As String = ""
        Dim buttonContent As String = ""
        Dim theEmailID As String = ""
        Dim popframe As frmBrowser
        Dim mail As Microsoft.Office.Interop.Outlook.MailItem
        ' Context is an Explorer for clicks in the main window and an Inspector for an opened
        ' mail. Explorer clicks use the first selected item; the selection handler enables the
        ' buttons only when exactly one IPM.Note item is selected.
        If control.Context.ToString = "Microsoft.Office.Interop.Outlook.ExplorerClass" Then
            Dim myExplorer As Microsoft.Office.Interop.Outlook.Explorer
            myExplorer = control.Context
            mail = myExplorer.Selection(1)
        Else
            Dim myInspector As Microsoft.Office.Interop.Outlook.Inspector
            myInspector = control.Context
            mail = myInspector.CurrentItem
        End If

        ' Non-delivery reports are rejected before any upload or popup.
        If mail.MessageClass = "REPORT.IPM.Note.NDR" Then
            MessageBox.Show("Processing this email is not allowed. This is not standard email message.", "Zalmenia")
            Exit Sub
        End If

        ' strUrl is the host-and-path text that ReadXml stored without a scheme. Every request
        ' below adds a scheme in front of it.
        If strUrl = "" Then
            MessageBox.Show("URL in Options should not be empty.", "Zalmenia")
            Exit Sub
        End If

        ' Redemption is created late-bound by ProgID. The sender's representing address is read
        ' through the property tag named on the next line and sent unescaped as emailid.
        Dim safeMail = CreateObject("Redemption.SafeMailItem")

        safeMail.Item = mail
        Dim PR_SENT_REPRESENTING_EMAIL_ADDRESS As Integer = &H65001E
        theEmailID = safeMail.Fields(PR_SENT_REPRESENTING_EMAIL_ADDRESS)
        Try
            ' Split puts the button id in part(0) and the content flag in part(1). A tag without
            ' ":" makes part(1) throw, which ends in the outer Catch.
            Dim part As String() = control.Tag.ToString.Split(":")
            buttonContent = part(1)
            Dim chk As Boolean = False
            ' Ids 1001 to 1004 are forced to content "1" and set chk, so the recipient-details
            ' upload runs even if the server check does not return "0". Example: tag "1003:2"
            ' becomes content "1" and never takes the direct-popup branch.
            If part(0) = "1001" OrElse part(0) = "1002" OrElse part(0) = "1003" OrElse part(0) = "1004" Then
                buttonContent = 1 ' When Profile is Inbox.No use of Zalmenia number in build call
                chk = True

            End If
            ' Content "2" skips the progress form, the server check and all uploads. It opens the
            ' page given by strUrlFromXml with the escaped credentials, the button id and the
            ' sender address, then exits.
            If buttonContent = "2" Then
                If strUrl IsNot Nothing OrElse strUrl <> "" Then
                    popframe = New frmBrowser
                    Dim pageUrl As String = strUrl & strUrlFromXml & "emode=IN&cmpcd=" & Uri.EscapeDataString(cmpcd) & "&uname=" & Uri.EscapeDataString(uname) & "&pkey=" & Uri.EscapeDataString(pkey) & "&apmid=" & part(0) & "&cntFlag=" & buttonContent & "&emailid=" & theEmailID
                    ' pageUrl carries no scheme; theSoket chooses it here.
                    popframe.RedirectToUrl = If(mdlZalmenia.theSoket = "1", "https://", "http://") & pageUrl
                    popframe.Show()
                    popframe.Visible = False
                    popframe.NavigateBrowser()
                Else
                    MessageBox.Show("Please specify the URL in option dialog.", "Zalmenia")
                    Exit Sub
                End If

                Exit Sub

            End If
            ' Shown only on the paths that call the server. The outer Finally closes it however
            ' the method exits.
            ShowProgressBar()


            ' mailId is still empty here, so the start index is 0 and the whole EntryID becomes
            ' the mail key used in every upload URL below.
            mailId = mail.EntryID.ToString.Substring(mailId.Length / 2)
            Dim theResp As String = ""
            Dim chkClient As New System.Net.WebClient
            Try
                Dim chkUrl As String
                ' The first request asks the server about this mail key. fileCheck=1 is sent both
                ' in the query string and in the POST body.
                If mdlZalmenia.theSoket = "1" Then
                    chkUrl = "https://" & mdlZalmenia.strUrl & "/zalmenia/outlook/file_upload.php?mailId=" & mailId & "&fileCheck=1"
                Else
                    chkUrl = "http://" & mdlZalmenia.strUrl & "/zalmenia/outlook/file_upload.php?mailId=" & mailId & "&fileCheck=1"
                End If
                chkClient.Headers.Add("Content-Type", "binary/octet-stream")
                Dim postData As Byte() = System.Text.Encoding.ASCII.GetBytes("mailId=" & mailId & "&fileCheck=1")
                Dim chkData As Byte() = chkClient.UploadData(chkUrl, "POST", postData)
                theResp = System.Text.Encoding.ASCII.GetString(chkData).Trim
            Catch ex As Exception
                ' Compares against the exact WebClient message for an unreachable host and closes
                ' the progress form early in that case. The Exit Sub below still runs the outer
                ' Finally, which adds the chkerr line to the summary.
                If ex.Message = "Unable to connect to the remote server" Then
                    MessageBox.Show("Please check your internet connection.", "Zalmenia")
                    Try
                        progress.Close()
                    Catch ex1 As Exception
                        Addtrace("Err_Abrt_Thrd: " & ex1.Message)
                    End Try
                Else
                    MessageBox.Show("Couldn't connect to Zalmenia." & vbCrLf & ex.Message)
                End If
                Addtrace("ERROR WHILE CHK_FLDR - " & ex.Message)
                Addtrace("Web Output: " & theResp)
                chkerr = True
                Exit Sub

            Finally
                chkClient.Dispose()
                chkClient = Nothing
            End Try

            ' Only a "0" from the check starts the uploads. Any other answer goes straight to
            ' building the popup, and chk stays False unless the id is between 1001 and 1004.
            If theResp = "0" Then
                chk = True
                Dim saveFileName As String = ""

                ' Each attachment is saved as a copy in the temp folder, uploaded under the mail
                ' key, and the copy is deleted. chkerrA records a failure on any attachment, while
                ' chkattach is reset on every pass.
                For Each attachment As Outlook.Attachment In mail.Attachments
                    chkattach = False
                    ' GetAttachmentTempPath reduces the name to a bare file name with underscores
                    ' for spaces, so every copy lands directly in the temp subfolder.
                    Dim attPath As String = GetAttachmentTempPath(attachment.FileName)
                    Try
                        If System.IO.File.Exists(attPath) Then
                            ' A leftover copy that IsFileOpen reports as open cannot be replaced.
                            ' The user is told, and the jump to SkipIt skips the delete and the
                            ' save.
                            If IsFileOpen(attPath) Then
                                MessageBox.Show("Please close file - """ & attachment.FileName.Replace(" ", "_") & """ before proceed.", "Zalmenia", MessageBoxButtons.OK, MessageBoxIcon.Information)
                                GoTo SkipIt
                            End If
                            System.IO.File.Delete(attPath)

                        End If
                        saveFileName = attPath
                        attachment.SaveAsFile(saveFileName)
                    Catch ex As Exception
                        chkattach = True
                        chkerrA = True
                        Addtrace("Error occured while saving attachment: " & attachment.FileName & ex.Message)
                        GoTo GotoNextAtt
                    End Try
SkipIt:
                    ' A new WebClient is made for each attachment and disposed in the Finally,
                    ' together with the deletion of the temp copy.
                    Dim c As New System.Net.WebClient
                    Dim url As String = ""
                    If chkattach = False Then

                        Try
                            If saveFileName <> "" And System.IO.File.Exists(saveFileName) Then
                                theResp = ""

                                If mdlZalmenia.theSoket = "1" Then
                                    url = "https://" & strUrl & "/zalmenia/outlook/file_upload.php?mailId=" & mailId
                                Else
                                    url = "http://" & strUrl & "/zalmenia/outlook/file_upload.php?mailId=" & mailId
                                End If

                                c.Headers.Add("Content-Type", "binary/octet-stream")
                                Dim mdata As Byte() = c.UploadFile(url, "POST", saveFileName)
                                theResp = System.Text.Encoding.ASCII.GetString(mdata).Trim
                                ' A reply of "1" means the server accepted the file. Any other
                                ' reply is only written to the trace, not shown to the user.
                                If theResp.Trim <> "1" Then
                                    Addtrace("Attachments not processed. Upload check: " & theResp)
                                End If
                            End If

                        Catch ex As Exception
                            Addtrace("ERROR OCCURED WHILE UPLOADING ATTACHMENTS - " & ex.Message & vbCrLf & "Web Output: " & theResp)
                            chkerrU = True
                        Finally
                            Try
                                If System.IO.File.Exists(attPath) Then
                                    My.Computer.FileSystem.DeleteFile(attPath)
                                End If
                                c.Dispose()
                            Catch ex As Exception
                                Addtrace("Error while deleting atmt - " & ex.Message)
                            End Try
                        End Try

                    End If

GotoNextAtt:
                Next
                ' The attachment name list is sent after the loop, whatever each single upload
                ' returned.
                Call SendAttList(mail, mailId)
                ' Content "1" saves the HTML body to message.html, uploads it under the same mail
                ' key and deletes it. The server reply is read but nothing acts on it.
                If buttonContent = "1" Then
                    Try
                        Dim tmpSW As System.IO.StreamWriter
                        ' CreateText replaces any earlier message.html and writes UTF-8, so only
                        ' one body file exists at a time.
                        tmpSW = System.IO.File.CreateText(mdlZalmenia.tmpFldr & "\Zalmenia\message.html")
                        tmpSW.WriteLine(mail.HTMLBody)
                        tmpSW.Close()
                    Catch ex As Exception
                        MessageBox.Show("Error occured while saving mail content. ", "Zalmenia")
                    End Try
                    Dim url As String = ""
                    Dim c As New System.Net.WebClient
                    Dim theRes As String
                    Try
                        If mdlZalmenia.theSoket = "1" Then
                            url = "https://" & strUrl & "/zalmenia/outlook/file_upload.php?mailId=" & mailId
                        Else
                            url = "http://" & strUrl & "/zalmenia/outlook/file_upload.php?mailId=" & mailId
                        End If
                        c.Headers.Add("Content-Type", "binary/octet-stream")
                        Dim mdata As Byte() = c.UploadFile(url, "POST", mdlZalmenia.tmpFldr & "\Zalmenia\message.html")
                        theRes = System.Text.Encoding.UTF8.GetString(mdata, 0, mdata.Length).Trim
                    Catch ex As Exception
                        Addtrace("ERROR OCCURED WHILE UPLOADING MAIL CONTENT : " & ex.Message)

                    Finally
                        Try
                            If System.IO.File.Exists(mdlZalmenia.tmpFldr & "\Zalmenia\message.html") Then
                                My.Computer.FileSystem.DeleteFile(mdlZalmenia.tmpFldr & "\Zalmenia\message.html")
                            End If
                            c.Dispose()
                        Catch ex As Exception
                            Addtrace("Error while deleting msg file: " & ex.Message)

                        End Try

                    End Try

                End If

                ' Same steps as the content "1" branch. Ids 1001 to 1004 never reach it, because
                ' their content was forced to "1".
                If buttonContent = "0" Then
                    Try
                        Dim tmpSW As System.IO.StreamWriter
                        tmpSW = System.IO.File.CreateText(mdlZalmenia.tmpFldr & "\Zalmenia\message.html")
                        tmpSW.WriteLine(mail.HTMLBody)
                        tmpSW.Close()
                    Catch ex As Exception
                        MessageBox.Show("Error occured while saving mail content. ", "Zalmenia")
                    End Try
                    Dim url As String = ""
                    Dim c As New System.Net.WebClient
                    Dim theRes As String
                    Try
                        If mdlZalmenia.theSoket = "1" Then
                            url = "https://" & strUrl & "/zalmenia/outlook/file_upload.php?mailId=" & mailId
                        Else
                            url = "http://" & strUrl & "/zalmenia/outlook/file_upload.php?mailId=" & mailId
                        End If
                        c.Headers.Add("Content-Type", "binary/octet-stream")
                        Dim mdata As Byte() = c.UploadFile(url, "POST", mdlZalmenia.tmpFldr & "\Zalmenia\message.html")
                        theRes = System.Text.Encoding.UTF8.GetString(mdata, 0, mdata.Length).Trim
                    Catch ex As Exception
                        Addtrace("ERROR OCCURED WHILE UPLOADING MAIL CONTENT : " & ex.Message)
                    Finally
                        Try
                            If System.IO.File.Exists(mdlZalmenia.tmpFldr & "\Zalmenia\message.html") Then
                                My.Computer.FileSystem.DeleteFile(mdlZalmenia.tmpFldr & "\Zalmenia\message.html")
                            End If
                            c.Dispose()
                        Catch ex As Exception
                            Addtrace("Error while deleting msg file: " & ex.Message)

                        End Try
                    End Try

                End If

            End If

            Try

                Dim popupStr As String = ""
                ' The popup is built only for items whose class contains IPM.Note; other items
                ' finish here without a message.
                If mail.MessageClass.Contains("IPM.Note") Then

                    ' CreateLink returns the base URL with credentials, sender, coded subject and
                    ' attachment names. The mail key and the content flag are added here.
                    popupStr = CreateLink(part(0), mail)


                    If popupStr <> "" And popupStr IsNot Nothing Then
                        popupStr = popupStr & "&mailId=" & mailId & "&cntFlag=" & buttonContent
                        If buttonContent = "1" Then


                            ' FrameWidth comes from csaddin.xml through ReadXml; when it is empty
                            ' the popup gets 60.
                            If mdlZalmenia.FrameWidth <> "" Then
                                popupStr = popupStr & "&frameWidth=" & FrameWidth
                            Else
                                popupStr = popupStr + "&frameWidth=60"
                            End If

                            Try
                                ' chk is True when the check returned "0" or the id is between
                                ' 1001 and 1004. mail_details.php is then rebuilt from scratch as
                                ' a PHP block with To, CC, time, subject and the current user's
                                ' address. It is uploaded under the mail key and deleted.
                                If chk Then
                                    If System.IO.File.Exists(mdlZalmenia.tmpFldr & "\Zalmenia\mail_details.php") Then
                                        System.IO.File.Delete(mdlZalmenia.tmpFldr & "\Zalmenia\mail_details.php")
                                    End If
                                    System.IO.File.AppendAllText(mdlZalmenia.tmpFldr & "\Zalmenia\mail_details.php", "<?php " & vbCrLf)
                                    Dim mailToCcStr As String = GetRecipientsFromMail(mail)

                                    If mailToCcStr <> "" Then
                                        System.IO.File.AppendAllText(mdlZalmenia.tmpFldr & "\Zalmenia\mail_details.php", mailToCcStr)
                                    End If
                                    ' The address of the profile's own user is taken through
                                    ' CurrentExplorer even when the click came from an inspector.
                                    ' It is written as $email_rcpts.
                                    Dim currentUserAddress As String = CurrentExplorer.Session.CurrentUser.AddressEntry.Address
                                    Dim senderName = mail.SenderName

                                    If senderName <> "" Then

                                        ' The sender's display name goes into the popup URL,
                                        ' escaped, not into the uploaded file.
                                        popupStr = popupStr & "&email_fname=" & Uri.EscapeDataString(senderName)

                                    End If
                                    If currentUserAddress <> "" Then
                                        ' EscapePhpString keeps the address inside the
                                        ' single-quoted PHP literal.
                                        System.IO.File.AppendAllText(mdlZalmenia.tmpFldr & "\Zalmenia\mail_details.php", "$email_rcpts='" & EscapePhpString(currentUserAddress) & "';")
                                    End If
                                    System.IO.File.AppendAllText(mdlZalmenia.tmpFldr & "\Zalmenia\mail_details.php", vbCrLf & "?> ")

                                    Dim url As String = ""
                                    Dim c As New System.Net.WebClient
                                    Dim detailsOutput As String = ""
                                    Try

                                        ' An empty URL shows a message here, and Exit Try jumps to
                                        ' the Finally, which still deletes the details file.
                                        If strUrl <> "" Then
                                            If mdlZalmenia.theSoket = "1" Then
                                                url = "https://" & mdlZalmenia.strUrl & "/zalmenia/outlook/file_upload.php?mailId=" & mailId
                                            Else
                                                url = "http://" & mdlZalmenia.strUrl & "/zalmenia/outlook/file_upload.php?mailId=" & mailId
                                            End If
                                            c.Headers.Add("Content-Type", "binary/octet-stream")
                                            Dim mdata As Byte() = c.UploadFile(url, "POST", mdlZalmenia.tmpFldr & "\Zalmenia\mail_details.php")
                                            detailsOutput = System.Text.Encoding.UTF8.GetString(mdata, 0, mdata.Length).Trim
                                        Else
                                            MsgBox("Please provide valid URL in the Options pop-up", MsgBoxStyle.Information, "Zalmenia")
                                            Exit Try
                                        End If
                                    Catch ex As Exception
                                        MessageBox.Show("Error while sending emails to server." & vbCrLf & "Details: " & ex.Message, "Zalmenia")
                                        Addtrace("Error while sending emails addrs. Details: " & ex.Message)
                                        If detailsOutput <> "" Then Addtrace("WebClient Output: " & detailsOutput)
                                    Finally
                                        Try
                                            If System.IO.File.Exists(mdlZalmenia.tmpFldr & "\Zalmenia\mail_details.php") Then
                                                My.Computer.FileSystem.DeleteFile(mdlZalmenia.tmpFldr & "\Zalmenia\mail_details.php")
                                            End If
                                            c.Dispose()
                                        Catch ex As Exception
                                            Addtrace("Error while deleting emails file. Details: " & ex.Message)
                                        End Try
                                    End Try

                                End If

                            Catch ex As Exception
                                MessageBox.Show("Couldn't add Cc." & vbCrLf & ex.Message, "Zalmenia")
                                Addtrace("Couldn't add Cc. Details: " & ex.Message)
                            End Try

                        End If


                        ' The message's header text is read through Redemption, and its JOBID and
                        ' RECID lines are passed on in the popup URL.
                        Try
                            rMail = New Redemption.SafeMailItem
                            rMail.Item = mail
                            Dim internetHeader = ""
                            Try
                                ' On failure the user is told Redemption may not be registered.
                                ' internetHeader then stays empty and the header loop is skipped.
                                internetHeader = rMail(8192030)
                            Catch ex As Exception
                                MessageBox.Show("Redemption libraries might not have registered correctly." & vbCrLf & "Please try after reinstalling.", "Zalmenia", MessageBoxButtons.OK, MessageBoxIcon.Information)
                                Addtrace("Error while getting internet headers. Details: " & ex.Message)
                            End Try
                            If internetHeader <> "" Then

                                ' Splitting on CR leaves a leading LF on the following lines,
                                ' which Trim removes. Example: "JOBID: 4711" gives name "JOBID"
                                ' and value "4711". Only the text between the first and second
                                ' colon is kept.
                                Dim headerLines As String() = internetHeader.Split(vbCr)

                                For Each headerLine In headerLines

                                    If headerLine.Contains("JOBID") OrElse headerLine.Contains("RECID") Then
                                        Dim headerParts As String() = headerLine.Split(":")

                                        If headerParts(0).Trim = "JOBID" Then
                                            popupStr = popupStr & "&JBCID=" & Uri.EscapeDataString(headerParts(1).Trim)
                                        ElseIf headerParts(0).Trim = "RECID" Then
                                            popupStr = popupStr & "&RECID=" & Uri.EscapeDataString(headerParts(1).Trim)
                                        End If
                                    End If
                                Next
                            End If

                        Catch ex As Exception
                            MessageBox.Show("Couldn't get JOBID and RECID." & vbCrLf & ex.Message & vbCrLf & ex.StackTrace, "Zalmenia")
                            Addtrace("Error while accessing headers - " & ex.Message)
                        End Try

                        ' Show followed by Visible = False makes the form create its window
                        ' without leaving it on screen before NavigateBrowser loads the URL.
                        popframe = New frmBrowser
                        popframe.RedirectToUrl = popupStr
                        popframe.Show()
                        popframe.Visible = False
                        popframe.NavigateBrowser()
                    Else
                        ' Reached when CreateLink returned an empty string, for example when
                        ' building the link failed before the URL was set.
                        MsgBox("Please specify the URL in option dialog.", MsgBoxStyle.Information, "Zalmenia")
                        Exit Sub
                    End If

                End If

            Catch ex As Exception
                MessageBox.Show("Error occured while opening Browser. Please try again. " & vbCrLf & ex.Message & vbCrLf & ex.StackTrace, "Zalmenia")
            End Try

        Catch ex As Exception
            ' Catches errors outside the inner blocks, such as a tag without ":" or a failed
            ' Redemption read of the sender address.
            MessageBox.Show("Error while performing Action (Expl): " & ex.Message & ex.StackTrace, "Zalmenia")
            Addtrace("Err ExplBtnClk- " & ex.Message)
        Finally

            Try
                ' Closing the form in the Finally covers every exit, including the Exit Sub paths
                ' above.
                If progress IsNot Nothing Then progress.Close()
            Catch ex As Exception
                Addtrace("EXPL_ERR_ABORT_THRD: " & ex.Message)
            End Try

            ' The failure flags become one summary message. chkattach is a field and must be
            ' cleared, otherwise the next click's CreateLink would leave out the attachment names.
            Dim report As String = ""
            If chkerr Then
                report += "Error occured while checking for folder in server." & vbCrLf
            End If
            If chkattach OrElse chkerrA Then
                report += "Error occured while getting attachments" & vbCrLf
            End If
            If chkerrU Then
                report += "Error occured while uploading attachments." & vbCrLf
            End If
            If report <> "" Then
                MessageBox.Show(report, "Zalmenia")
            End If
            chkerr = False
            chkattach = False
            chkerrU = False

        End Try

    End Sub

    ''' <summary>
    ''' Finds an embedded resource by a case-insensitive name match and returns its text, or Nothing
    ''' when no resource matches. GetCustomUI uses it as the fallback ribbon XML.
    ''' </summary>
    Private Shared Function GetResourceText(ByVal resourceName As String) As String
        Dim asmb As System.Reflection.Assembly = System.Reflection.Assembly.GetExecutingAssembly()
        Dim resourceNames() As String = asmb.GetManifestResourceNames()
        For i As Integer = 0 To resourceNames.Length - 1
            If [String].Compare(resourceName, resourceNames(i), StringComparison.OrdinalIgnoreCase) = 0 Then
                Using resourceReader As System.IO.StreamReader = New System.IO.StreamReader(asmb.GetManifestResourceStream(resourceNames(i)))
                    If resourceReader IsNot Nothing Then
                        Return resourceReader.ReadToEnd()
                    End If
                End Using
            End If
        Next
        Return Nothing
    End Function

#Region "Ribbon Callbacks"

    Private Sub GetCurProfileNode()
        Dim settingsDoc As New XmlDocument
        Dim configDoc As New XmlDocument

        If settingsDoc.SelectSingleNode("//Profile").InnerText = "" Or settingsDoc.SelectSingleNode("//Profile").InnerText = Nothing Then


            ZalmeniaButtonNavigator = configDoc.SelectNodes("//outlookProfiles/profile")
        End If


    End Sub

    ''' <summary>
    ''' Returns the button nodes of the profile whose attribute at index 1 equals the given name. If
    ''' several profiles match, the last one wins. It returns Nothing when none matches or the
    ''' config cannot be read; the error is also shown.
    ''' </summary>
    Private Function GetProfileNode(ByVal profile As String) As XmlNodeList
        Dim configDoc As New XmlDocument
        configDoc.XmlResolver = Nothing
        Dim btnsOfCurrProf As XmlNodeList = Nothing
        Try
            configDoc.Load(CUAppDATA & "\Zalmenia\zalmenia_config.xml")
            Dim profiles As XmlNodeList = configDoc.SelectNodes("//outlookProfiles/profile")
            If profiles.Count > 0 Then
                For i As Integer = 0 To profiles.Count - 1
                    If profiles(i).Attributes(1).Value = profile Then
                        btnsOfCurrProf = profiles(i).SelectNodes("button")
                    End If
                Next
            End If
        Catch ex As Exception
            MessageBox.Show("Error occured while creating profile buttons. " & ex.Message & ex.StackTrace, "Zalmenia")
        End Try


        Return btnsOfCurrProf
    End Function

#End Region

#Region "Helpers"

    ''' <summary>
    ''' Runs when the add-in creates the ribbon object. Assigning Application here binds its
    ''' WithEvents Startup handler.
    ''' </summary>
    Public Sub New()
        Application = Globals.ThisAddIn.Application
    End Sub


#End Region

    ''' <summary>
    ''' Assigning expCollection hooks NewExplorer, which keeps CurrentExplorer pointed at the newest
    ''' explorer window.
    ''' </summary>
    Private Sub Application_Startup() Handles Application.Startup

        Me.expCollection = Application.Explorers


    End Sub


    ''' <summary>
    ''' Office asks for XML once per ribbon type; only the main explorer and the mail read inspector
    ''' get this tab. The dynamic XML is tried first. If it comes back empty, which it does after an
    ''' error, the embedded Ribbon1.xml is served instead. Other ribbon IDs get an empty string,
    ''' meaning no customization.
    ''' </summary>
    Public Function GetCustomUI(ByVal ribbonID As String) As String Implements Microsoft.Office.Core.IRibbonExtensibility.GetCustomUI
        If ribbonID = "Microsoft.Outlook.Explorer" OrElse ribbonID = "Microsoft.Outlook.Mail.Read" Then

            Dim tmpXML As String = CreateDynamicXML()
            If tmpXML <> "" Then
                Return tmpXML
            End If

            Return Ribbon1.GetResourceText("OutlookAddIn1.Ribbon1.xml")
        End If
        Return ""
    End Function

    ''' <summary>
    ''' Builds the nesting customUI, ribbon, tabs, tab, group, menu by moving tmpNode down one level
    ''' after each append. The menu gets one button per profile that has child nodes, then Settings
    ''' and About. If a profile is stored and found, a second group of action buttons follows. Each
    ''' callback attribute names a method of this class, so renaming a method means changing its
    ''' string here.
    ''' </summary>
    Private Function CreateDynamicXML() As String
        Dim tmpNode As XmlNode
        Dim tmpNode1 As XmlNode
        Dim tmpAttr As XmlAttribute
        Dim tmpDoc As XmlDocument

        Try
            tmpDoc = New XmlDocument
            tmpNode = tmpDoc.CreateElement("customUI")
            tmpAttr = tmpDoc.CreateAttribute("xmlns")
            ' Office accepts the customUI only when the root element carries this namespace.
            tmpAttr.Value = "http://schemas.microsoft.com/office/2006/01/customui"
            tmpNode.Attributes.Append(tmpAttr)
            tmpAttr = Nothing
            tmpAttr = tmpDoc.CreateAttribute("onLoad")
            tmpAttr.Value = "onLoad"
            tmpNode.Attributes.Append(tmpAttr)
            tmpAttr = Nothing

            tmpDoc.AppendChild(tmpNode)

            tmpNode1 = tmpDoc.CreateElement("ribbon")
            tmpNode.AppendChild(tmpNode1)
            tmpNode = tmpNode1

            tmpNode1 = tmpDoc.CreateElement("tabs")
            tmpNode.AppendChild(tmpNode1)
            tmpNode = tmpNode1

            tmpNode1 = tmpDoc.CreateElement("tab")
            tmpAttr = tmpDoc.CreateAttribute("idMso")
            tmpAttr.Value = "TabAddIns"
            tmpNode1.Attributes.Append(tmpAttr)
            tmpAttr = Nothing
            tmpAttr = tmpDoc.CreateAttribute("label")
            tmpAttr.Value = "Zalmenia"
            tmpNode1.Attributes.Append(tmpAttr)
            tmpAttr = Nothing
            tmpNode.AppendChild(tmpNode1)
            tmpNode = tmpNode1

            tmpNode1 = tmpDoc.CreateElement("group")
            tmpAttr = tmpDoc.CreateAttribute("id")
            tmpAttr.Value = "ZalmeniaSettings"
            tmpNode1.Attributes.Append(tmpAttr)
            tmpAttr = Nothing
            tmpAttr = tmpDoc.CreateAttribute("label")
            tmpAttr.Value = "Settings"
            tmpNode1.Attributes.Append(tmpAttr)
            tmpAttr = Nothing
            tmpNode.AppendChild(tmpNode1)
            tmpNode = tmpNode1


            ' A menu rather than separate buttons, so the profiles, Settings and About drop down
            ' from one large Options control whose image comes from GetImage.
            tmpNode1 = tmpDoc.CreateElement("menu")
            tmpAttr = tmpDoc.CreateAttribute("id")
            tmpAttr.Value = "optButton"
            tmpNode1.Attributes.Append(tmpAttr)
            tmpAttr = Nothing
            tmpAttr = tmpDoc.CreateAttribute("showImage")
            tmpAttr.Value = "false"
            tmpNode1.Attributes.Append(tmpAttr)
            tmpAttr = Nothing
            tmpAttr = tmpDoc.CreateAttribute("tag")
            tmpAttr.Value = "Options"
            tmpNode1.Attributes.Append(tmpAttr)
            tmpAttr = Nothing
            tmpAttr = tmpDoc.CreateAttribute("size")
            tmpAttr.Value = "large"
            tmpNode1.Attributes.Append(tmpAttr)

            tmpAttr = Nothing

            tmpAttr = tmpDoc.CreateAttribute("label")
            tmpAttr.Value = "Options"
            tmpNode1.Attributes.Append(tmpAttr)
            tmpAttr = Nothing
            tmpAttr = tmpDoc.CreateAttribute("getImage")
            tmpAttr.Value = "GetImage"
            tmpNode1.Attributes.Append(tmpAttr)
            tmpAttr = Nothing
            tmpNode.AppendChild(tmpNode1)
            tmpNode = tmpNode1

            Dim configDoc As New XmlDocument
            configDoc.XmlResolver = Nothing
            configDoc.Load(CUAppDATA & "\Zalmenia\zalmenia_config.xml")

            Dim profiles As XmlNodeList = configDoc.SelectNodes("//outlookProfiles/profile")
            ' Profiles without child nodes are skipped. The id has spaces and the listed special
            ' characters removed, while label and tag keep the raw name that ProfileButtonClick
            ' stores. Example: "Sales Team" becomes id "SalesTeam".
            For Each xn As XmlNode In profiles
                If xn.ChildNodes.Count > 0 Then
                    tmpNode1 = tmpDoc.CreateElement("button")
                    tmpAttr = tmpDoc.CreateAttribute("id")
                    tmpAttr.Value = RemoveSpecialChars(xn.Attributes(1).Value.Replace(" ", "_"))
                    tmpNode1.Attributes.Append(tmpAttr)
                    tmpAttr = Nothing

                    tmpAttr = tmpDoc.CreateAttribute("label")
                    tmpAttr.Value = xn.Attributes(1).Value
                    tmpNode1.Attributes.Append(tmpAttr)
                    tmpAttr = Nothing
                    tmpAttr = tmpDoc.CreateAttribute("tag")
                    tmpAttr.Value = xn.Attributes(1).Value
                    tmpNode1.Attributes.Append(tmpAttr)
                    tmpAttr = Nothing
                    tmpAttr = tmpDoc.CreateAttribute("onAction")
                    tmpAttr.Value = "ProfileButtonClick"
                    tmpNode1.Attributes.Append(tmpAttr)
                    tmpAttr = Nothing
                    tmpNode.AppendChild(tmpNode1)
                    tmpNode1 = Nothing
                End If

            Next
            tmpNode1 = tmpDoc.CreateElement("button")
            tmpAttr = tmpDoc.CreateAttribute("id")
            tmpAttr.Value = "Settings"
            tmpNode1.Attributes.Append(tmpAttr)
            tmpAttr = Nothing
            tmpAttr = tmpDoc.CreateAttribute("label")
            tmpAttr.Value = "Settings..."
            tmpNode1.Attributes.Append(tmpAttr)
            tmpAttr = Nothing
            tmpAttr = tmpDoc.CreateAttribute("tag")
            tmpAttr.Value = "Zalmenia Add-in Settings"
            tmpNode1.Attributes.Append(tmpAttr)
            tmpAttr = Nothing
            tmpAttr = tmpDoc.CreateAttribute("onAction")
            tmpAttr.Value = "OnSettingsBtn"
            tmpNode1.Attributes.Append(tmpAttr)
            tmpAttr = Nothing
            tmpNode.AppendChild(tmpNode1)
            tmpNode1 = Nothing

            tmpNode1 = tmpDoc.CreateElement("button")
            tmpAttr = tmpDoc.CreateAttribute("id")
            tmpAttr.Value = "About"
            tmpNode1.Attributes.Append(tmpAttr)
            tmpAttr = Nothing
            tmpAttr = tmpDoc.CreateAttribute("label")
            tmpAttr.Value = "About Zalmenia Add-in"
            tmpNode1.Attributes.Append(tmpAttr)
            tmpAttr = Nothing
            tmpAttr = tmpDoc.CreateAttribute("tag")
            tmpAttr.Value = "About"
            tmpNode1.Attributes.Append(tmpAttr)
            tmpAttr = Nothing
            tmpAttr = tmpDoc.CreateAttribute("onAction")
            tmpAttr.Value = "OnAboutBtn"
            tmpNode1.Attributes.Append(tmpAttr)
            tmpAttr = Nothing
            tmpNode.AppendChild(tmpNode1)
            tmpNode1 = Nothing


            Dim actionButtonNodes As XmlNodeList
            ' Action buttons need both csaddin.xml and a profile that GetProfileNode finds.
            ' Otherwise only the settings group is emitted.
            If System.IO.File.Exists(CUAppDATA & "\Zalmenia\csaddin.xml") Then
                Dim settingsDoc As New XmlDocument
                settingsDoc.XmlResolver = Nothing
                settingsDoc.Load(CUAppDATA & "\Zalmenia\csaddin.xml")
                ProfileName = settingsDoc.SelectSingleNode("//Profile").InnerText

                actionButtonNodes = GetProfileNode(ProfileName)
                If Not actionButtonNodes Is Nothing Then


                    '' ----------------------------------------------------------------
                    ''            Zalmenia Action buttons from Zalmenia XML file.
                    '' ----------------------------------------------------------------
                    tmpNode = tmpNode.ParentNode.ParentNode

                    ' tmpNode was moved up from the menu, past the settings group, to the tab, so
                    ' this group becomes a sibling of the settings group.
                    tmpNode1 = tmpDoc.CreateElement("group")
                    tmpAttr = tmpDoc.CreateAttribute("id")
                    tmpAttr.Value = "ZalmeniaButtons"
                    tmpNode1.Attributes.Append(tmpAttr)
                    tmpAttr = Nothing
                    tmpAttr = tmpDoc.CreateAttribute("label")
                    tmpAttr.Value = "Action Buttons"
                    tmpNode1.Attributes.Append(tmpAttr)
                    tmpAttr = Nothing
                    tmpNode.AppendChild(tmpNode1)
                    tmpNode = tmpNode1

                    For i As Integer = 0 To actionButtonNodes.Count - 1

                        tmpNode1 = tmpDoc.CreateElement("button")
                        tmpAttr = tmpDoc.CreateAttribute("size")
                        tmpAttr.Value = "large"
                        tmpNode1.Attributes.Append(tmpAttr)
                        tmpAttr = Nothing
                        tmpAttr = tmpDoc.CreateAttribute("id")
                        ' The id is the label with the special characters removed, so two labels
                        ' that differ only in those characters produce the same id. A missing
                        ' label, id or content attribute makes GetNamedItem return Nothing, and
                        ' the whole build fails into the Catch.
                        tmpAttr.Value = RemoveSpecialChars(actionButtonNodes(i).Attributes.GetNamedItem("label").Value)
                        tmpNode1.Attributes.Append(tmpAttr)
                        tmpAttr = Nothing
                        tmpAttr = tmpDoc.CreateAttribute("label")
                        tmpAttr.Value = actionButtonNodes(i).Attributes.GetNamedItem("label").Value
                        tmpNode1.Attributes.Append(tmpAttr)
                        tmpAttr = Nothing
                        tmpAttr = tmpDoc.CreateAttribute("tag")
                        ' Packs the button id and the content flag as "id:content", which
                        ' ActionButtonClick splits on the colon.
                        tmpAttr.Value = actionButtonNodes(i).Attributes.GetNamedItem("id").Value & ":" & actionButtonNodes(i).Attributes.GetNamedItem("content").Value
                        tmpNode1.Attributes.Append(tmpAttr)
                        tmpAttr = Nothing
                        tmpAttr = tmpDoc.CreateAttribute("onAction")
                        tmpAttr.Value = "ActionButtonClick"
                        tmpNode1.Attributes.Append(tmpAttr)
                        tmpAttr = Nothing
                        tmpAttr = tmpDoc.CreateAttribute("getVisible")
                        tmpAttr.Value = "OnVisibleButton"
                        tmpNode1.Attributes.Append(tmpAttr)
                        tmpAttr = Nothing
                        tmpAttr = tmpDoc.CreateAttribute("getEnabled")
                        tmpAttr.Value = "EnableStatus"
                        tmpNode1.Attributes.Append(tmpAttr)
                        tmpAttr = Nothing
                        tmpNode.AppendChild(tmpNode1)
                        tmpNode1 = Nothing

                    Next

                    settingsDoc = Nothing


                End If
            End If
            ' Reached only when every step succeeded; the Catch path falls through to the empty
            ' return below.
            Return tmpDoc.OuterXml

        Catch ex As Exception
            MessageBox.Show("Ribbon XML Creation failed - " & ex.Message & vbCrLf & ex.StackTrace)
        Finally
            tmpNode1 = Nothing
            tmpNode = Nothing
            tmpAttr = Nothing
            tmpDoc = Nothing

        End Try
        Return ""
    End Function
    ''' <summary>
    ''' Removes every occurrence of each listed character. The list includes "_", so underscores put
    ''' in for spaces disappear as well. Example: "R&amp;D_Team (EU)" becomes "RDTeamEU".
    ''' </summary>
    Private Function RemoveSpecialChars(ByVal strProfileName As String) As String
        Dim arr() As String = {",", ".", "/", "!", "@", "#", "$", "%", "^", "&", "*", "'", "\", ",", "-", "_", "(", ")", ":", "|", "[", "]", "+", " "}
        For i As Integer = 0 To arr.Length - 1
            If strProfileName.Contains(arr(i)) Then
                strProfileName = strProfileName.Replace(arr(i), "")
            End If
        Next
        Return strProfileName
    End Function
    ''' <summary>
    ''' Writes the attachment names as a PHP assignment, uploads it under the mail key and deletes
    ''' it. Example: "a b.pdf" and "x.doc" give $atmnts='a_b.pdf^x.doc'; with an apostrophe written
    ''' as $$$. With no attachments an empty file is still written and uploaded. Returns the file
    ''' path, or an empty string when an old file cannot be removed.
    ''' </summary>
    Private Function SendAttList(ByVal olMail As Outlook.MailItem, ByVal theEntryId As String) As String
        Dim attFile As String = mdlZalmenia.tmpFldr & "\Zalmenia\atmt_details.php"
        Dim attStr As String = ""
        'Write mail info in attach_details.xml,
        '-- info - email details for POP-UP, attached files listing for attachments tab and fetching current record in BuildCall

        For Each myatt As Outlook.Attachment In olMail.Attachments
            If attStr = "" Then
                attStr = "<?php" & vbCrLf & "$atmnts='" & myatt.FileName.Replace(" ", "_").Replace("'", "$$$")
            Else
                attStr = attStr & "^" & myatt.FileName.Replace(" ", "_").Replace("'", "$$$")
            End If
        Next
        If attStr <> "" Then
            attStr = attStr & "';" & vbCrLf & "?>"
        End If

        Try
            If System.IO.File.Exists(attFile) Then System.IO.File.Delete(attFile)
        Catch ex As Exception
            MessageBox.Show("Unable to delete files from Temp. Please clean Temp Folder.", "Zalmenia")
            Return ""
        End Try

        ' AppendAllText creates the file, since any earlier one was deleted just above.
        System.IO.File.AppendAllText(attFile, attStr)

        Dim theResp1 As String
        Dim url As String = ""
        Dim c As New System.Net.WebClient
        Try
            If mdlZalmenia.theSoket = "1" Then
                url = "https://" & mdlZalmenia.strUrl & "/zalmenia/outlook/file_upload.php?mailId=" & theEntryId
            Else
                url = "http://" & mdlZalmenia.strUrl & "/zalmenia/outlook/file_upload.php?mailId=" & theEntryId
            End If
            c.Headers.Add("Content-Type", "binary/octet-stream")
            Dim mdata As Byte() = c.UploadFile(url, "POST", attFile)
            theResp1 = System.Text.Encoding.UTF8.GetString(mdata, 0, mdata.Length).Trim

        Catch ex As Exception
            Addtrace("ERROR OCCURED WHILE UPLOADING MAIL CONTENT : " & ex.Message)
        Finally
            Try
                If System.IO.File.Exists(attFile) Then My.Computer.FileSystem.DeleteFile(attFile)
                c.Dispose()
            Catch ex As Exception
                Addtrace("Error while deleting file: " & ex.Message)
            End Try

        End Try

        SendAttList = attFile
    End Function

    ''' <summary>
    ''' Keeps only the final name segment. "/" is turned into "\" first so both separators count;
    ''' for example "docs/my file.pdf" becomes "my_file.pdf". "." or ".." become empty, so the
    ''' result is the folder path itself.
    ''' </summary>
    Private Shared Function GetAttachmentTempPath(ByVal fileName As String) As String
        Dim namePart As String = System.IO.Path.GetFileName(fileName.Replace(" ", "_").Replace("/", "\"))
        If namePart = "." OrElse namePart = ".." Then namePart = ""
        Return mdlZalmenia.tmpFldr & "\Zalmenia\" & namePart
    End Function

    ''' <summary>
    ''' Backslashes are doubled before apostrophes are escaped; the other order would double the
    ''' backslash added for each apostrophe. Example: O'Brien\x becomes O\'Brien\\x. Nothing is
    ''' passed through unchanged.
    ''' </summary>
    Private Shared Function EscapePhpString(ByVal value As String) As String
        If value Is Nothing Then Return value
        Return value.Replace("\", "\\").Replace("'", "\'")
    End Function

    ''' <summary>
    ''' Builds PHP assignment lines for To, CC, received time and subject. To entries use the
    ''' AddressEntry address and CC entries the recipient's Address; each list is joined with ";"
    ''' and its trailing ";" is cut. On error, whatever was built so far is returned.
    ''' </summary>
    Private Function GetRecipientsFromMail(ByVal olMail As Outlook.MailItem) As String
        Dim toList As String = ""
        Dim tmpTime As String = ""
        Dim tmpSub As String = ""
        Dim tmpRcvTime1 As String = ""
        Dim tmpRcvTime2 As String = ""
        Dim tmpRecord As String = ""
        Dim ccList As String = ""
        ' "#################   Getting to addresses  ########################"

        ' "#################   Getting CC addresses  ########################"
        Dim olRcp As Outlook.Recipients
        olRcp = olMail.Recipients
        Try
            ' Outlook's Recipients collection is 1-based, so the loop runs from 1 to Count.
            ' Recipients of other types, such as BCC, are ignored.
            For i As Integer = 1 To olRcp.Count
                If olRcp.Item(i).Type = Outlook.OlMailRecipientType.olTo Then
                    toList += olRcp.Item(i).AddressEntry.Address & ";"
                ElseIf olRcp.Item(i).Type = Outlook.OlMailRecipientType.olCC Then
                    ccList += olRcp.Item(i).Address & ";"
                End If
            Next
            If toList <> "" Then

                If toList(toList.Length - 1) = ";" Then
                    toList = toList.Substring(0, toList.Length - 1)
                End If
                tmpRecord = "$email_to='" & EscapePhpString(toList) & "'; " & vbCrLf


            End If
            If ccList <> "" Then
                If ccList(ccList.Length - 1) = ";" Then
                    ccList = ccList.Substring(0, ccList.Length - 1)
                End If
                tmpRecord += "$email_cc='" & EscapePhpString(ccList) & "'; " & vbCrLf

            End If
            ' The long date "D" and short time "t" follow the current culture. The stored value
            ' ends with ";" inside the quotes and is not passed through EscapePhpString.
            tmpRcvTime1 = olMail.ReceivedTime.ToString("D")
            tmpRcvTime2 = olMail.ReceivedTime.ToString("t")
            tmpTime = tmpRcvTime1 & " " & tmpRcvTime2 & ";"

            tmpRecord += "$email_time='" & tmpTime & "'; " & vbCrLf

            tmpSub = olMail.Subject
            tmpRecord += "$subject='" & EscapePhpString(tmpSub) & "';" & vbCrLf

        Catch ex As Exception
            MessageBox.Show("Error in GetRecipientsFromMail:" & ex.Message & vbCrLf & ex.StackTrace, "Zalmenia")

        End Try
        Return tmpRecord
    End Function


    ''' <summary>
    ''' Returns the popup URL. It is built from the scheme chosen by theSoket, strUrl, the page path
    ''' strUrlFromXml, the escaped credentials and button id, the raw sender address, the escaped
    ''' sender name, the coded subject and the attachment names. The popup size defaults to 800 by
    ''' 800.
    ''' </summary>
    Private Function CreateLink(ByVal Ctlid As String, ByVal mailItem As Outlook.MailItem) As String
        Dim urltosend As String = ""
        Dim attchmnts As String = ""
        Dim emode As String = "IN"
        Dim tmpEmail As String = ""
        Dim tmpSName As String = ""
        Dim tmpSUBJ As String = ""
        Try

            Dim safeMail = CreateObject("Redemption.SafeMailItem")
            safeMail.Item = mailItem
            Dim PR_SENT_REPRESENTING_EMAIL_ADDRESS As Integer = &H65001E
            tmpEmail = safeMail.Fields(PR_SENT_REPRESENTING_EMAIL_ADDRESS)
            With mailItem
                tmpSUBJ = .Subject
                tmpSName = .SenderName
            End With
            ' Subject characters that would break the query are replaced by marker sequences
            ' instead of percent-encoding. Example: "Q&A (v2)" becomes "Q$*^A *@*v2@*@". None of
            ' the markers contains a character handled by a later step, so the order of the steps
            ' does not change the result. Spaces pass through unchanged.
            If tmpSUBJ.Contains("'") Then
                tmpSUBJ = tmpSUBJ.Replace("'", "/@$")
            End If
            If tmpSUBJ.Contains("#") Then
                tmpSUBJ = tmpSUBJ.Replace("#", "@*$")
            End If

            If tmpSUBJ.Contains("(") Then
                tmpSUBJ = tmpSUBJ.Replace("(", "*@*")
            End If
            If tmpSUBJ.Contains(")") Then
                tmpSUBJ = tmpSUBJ.Replace(")", "@*@")
            End If
            If tmpSUBJ.Contains("&") Then
                tmpSUBJ = tmpSUBJ.Replace("&", "$*^")
            End If

            If tmpSUBJ.Contains("%") Then
                tmpSUBJ = tmpSUBJ.Replace("%", "@**$")
            End If
            If tmpSUBJ.Contains("+") Then
                tmpSUBJ = tmpSUBJ.Replace("+", "/$@")
            End If
            If tmpSUBJ.Contains("\") Then
                tmpSUBJ = tmpSUBJ.Replace("\", "$@*")
            End If
            If tmpSUBJ.Contains("""") Then
                tmpSUBJ = tmpSUBJ.Replace("""", "$qt$")
            End If
            ' chkattach reflects only the last saved attachment; when it is True the list stays
            ' empty.
            If chkattach = False Then
                For Each atmt As Outlook.Attachment In mailItem.Attachments
                    If attchmnts = "" Then
                        attchmnts = atmt.FileName.Replace(" ", "_").Replace("'", "$$$")
                    Else
                        attchmnts = attchmnts & "^" & atmt.FileName.Replace(" ", "_").Replace("'", "$$$")
                    End If
                Next
            End If
            If strUrl IsNot Nothing OrElse strUrl <> "" Then
                urltosend = If(mdlZalmenia.theSoket = "1", "https://", "http://") & strUrl & strUrlFromXml & "emode=" & emode & "&cmpcd=" & Uri.EscapeDataString(cmpcd) & "&uname=" & Uri.EscapeDataString(uname) & "&pkey=" & Uri.EscapeDataString(pkey) & "&apmid=" & Ctlid & "&email=" & tmpEmail & "&sname=" & Uri.EscapeDataString(tmpSName) & "&subj=" & tmpSUBJ & "&atmnts=" & attchmnts
            End If
            ' PHeight and PWidth come from csaddin.xml through ReadXml; empty values fall back to
            ' 800.
            If PHeight <> "" Then
                urltosend = urltosend & "&PHeight=" & PHeight
            Else
                urltosend = urltosend & "&PHeight=800"
            End If
            If PWidth <> "" Then
                urltosend = urltosend & "&PWidth=" & PWidth
            Else
                urltosend = urltosend & "&PWidth=800"
            End If

        Catch ex As Exception
            MsgBox("Exception occurred while creating link for Zalmenia. " & ex.StackTrace, MsgBoxStyle.Exclamation)
        End Try
        Return urltosend
    End Function


    ''' <summary>
    ''' Creates a new progress form on each call and keeps it in progress, so ActionButtonClick can
    ''' close it later.
    ''' </summary>
    Sub ShowProgressBar()

        progress = New theProgress
        progress.Show()

    End Sub

    ''' <summary>
    ''' Loads the configuration into mdlZalmenia fields. If the user config is missing, it restores
    ''' the default and quits Outlook. It then reads the URL, the decrypted credentials and the
    ''' popup sizes from csaddin.xml, selects the stored profile's button nodes and sets the page
    ''' path strUrlFromXml. It returns False only after restoring the default config on an outer
    ''' failure.
    ''' </summary>
    Public Shared Function ReadXml() As Boolean
        Dim configDoc As New XmlDocument
        configDoc.XmlResolver = Nothing
        Try

            If Not System.IO.File.Exists(CUAppDATA & "\Zalmenia\zalmenia_config.xml") Then
                My.Computer.FileSystem.CopyFile(AppPath & "zalmenia_config.xml", CUAppDATA & "\Zalmenia\zalmenia_config.xml", True)
                MsgBox("Technical problem occured. " & vbCrLf & "Outlook is closing. Please open it again.", MsgBoxStyle.Critical, "Zalmenia Inc")
                Globals.ThisAddIn.Application.Quit()
            End If

            Dim tmpProf As String = ""
            Try

                configDoc.Load(CUAppDATA & "\Zalmenia\zalmenia_config.xml")
                Dim profiles As XmlNodeList = configDoc.SelectNodes("//outlookProfiles/profile")
                Dim settingsDoc As New XmlDocument
                settingsDoc.XmlResolver = Nothing
                If System.IO.File.Exists(CUAppDATA & "\Zalmenia\csaddin.xml") Then
                    Try
                        settingsDoc.Load(CUAppDATA & "\Zalmenia\csaddin.xml")
                        Dim strLoad As String = settingsDoc.SelectSingleNode("//URL").InnerText
                        MsgBox(strLoad)
                        mdlZalmenia.strUrl = strLoad

                        If strLoad.StartsWith("http://") Then
                            mdlZalmenia.strUrl = strLoad.Substring(7, strLoad.Length - 7)
                        ElseIf strLoad.StartsWith("https://") Then
                            mdlZalmenia.strUrl = strLoad.Substring(8)
                        End If

                        ' Credentials are stored encrypted and are decrypted with EncrKey by
                        ' mdlZalmenia.Decrypt.
                        mdlZalmenia.uname = mdlZalmenia.Decrypt(settingsDoc.SelectSingleNode("//user").InnerText, EncrKey)
                        mdlZalmenia.pkey = mdlZalmenia.Decrypt(settingsDoc.SelectSingleNode("//Password").InnerText, EncrKey)
                        mdlZalmenia.cmpcd = mdlZalmenia.Decrypt(settingsDoc.SelectSingleNode("//CompanyID").InnerText, EncrKey)
                        mdlZalmenia.FrameWidth = settingsDoc.SelectSingleNode("//FrameWidth").InnerText

                        mdlZalmenia.PHeight = settingsDoc.SelectSingleNode("//PopupHeight").InnerText
                        mdlZalmenia.PWidth = settingsDoc.SelectSingleNode("//PopupWidth").InnerText

                    Catch ex As Exception
                        MessageBox.Show("ERROR OCCURED WHILE READING USER XML IN READXML - " & ex.Message)
                    End Try
                    ' With no profile chosen, all profile nodes are kept and the method returns
                    ' here, before strUrlFromXml is set at the end.
                    If settingsDoc.SelectSingleNode("//Profile").InnerText = "" Or settingsDoc.SelectSingleNode("//Profile").InnerText = Nothing Then

                        ZalmeniaButtonNavigator = configDoc.SelectNodes("//outlookProfiles/profile")
                        Return True
                    End If

                    tmpProf = settingsDoc.SelectSingleNode("//Profile").InnerText
                    If tmpProf = Nothing Or tmpProf = "" Then
                        My.Computer.FileSystem.CopyFile(AppPath & "zalmenia_config.xml", CUAppDATA & "\Zalmenia\zalmenia_config.xml", True)
                    Else
                        If profiles.Count > 0 Then

                            For i As Integer = 0 To profiles.Count - 1

                                If profiles(i).Attributes.Count > 0 Then

                                    ' Attribute index 1 is the profile name, as in GetProfileNode
                                    ' and CreateDynamicXML. A profile with only one attribute
                                    ' throws here and ends in the inner Catch.
                                    If (profiles(i).Attributes(1).Value = tmpProf) Then
                                        ZalmeniaButtonNavigator = profiles(i).SelectNodes("button")

                                    End If

                                End If
                            Next

                        Else
                            ZalmeniaButtonNavigator = configDoc.SelectNodes("//outlookProfiles/profile")

                        End If
                    End If

                Else
                    ' Without csaddin.xml, every profile node is kept and no URL or credentials
                    ' are loaded here.
                    ZalmeniaButtonNavigator = configDoc.SelectNodes("//outlookProfiles/profile")
                End If

            Catch ex As Exception
                MessageBox.Show("Couldn't read profiles." & vbCrLf & "Please download the profiles from Options popup.")
                MsgBox("Error while reading user credentials xml: " & ex.Message & ex.StackTrace)
            End Try


            ' Prefixes "/" to the config's url node. An empty node leaves just "/", which is
            ' replaced by the default page; that page ends in "?" so query parameters can follow
            ' at once.
            strUrlFromXml = "/" & configDoc.SelectSingleNode("//url").InnerText
            If strUrlFromXml = "/" Then strUrlFromXml = "/zalmenia/outlook/email_in.php?"

            Return True
        Catch ex As Exception
            MsgBox("Exception while reading configuration xml file - " & ex.Message)
            MsgBox("DEFAULT CONFIG FILE RESTORED")
            ' On an outer failure the user copy is overwritten from the install folder, so the
            ' next start reads the default file.
            My.Computer.FileSystem.CopyFile(AppPath & "zalmenia_config.xml", CUAppDATA & "\Zalmenia\zalmenia_config.xml", True)
            MsgBox("Exception while reading configuration xml file." & vbCrLf & "Please restart Outlook", MsgBoxStyle.Critical + MsgBoxStyle.OkOnly + MsgBoxStyle.SystemModal)
            Return False
        Finally
            configDoc = Nothing

        End Try
    End Function

    ''' <summary>
    ''' Enables the action buttons only when exactly one item is selected and its class contains
    ''' IPM.Note, then invalidates so Office calls EnableStatus again. Item(1) is read late-bound;
    ''' an item without MessageClass throws into the Catch, which leaves the flag unchanged.
    ''' </summary>
    Private Sub CurrentExplorer_SelectionChange() Handles CurrentExplorer.SelectionChange
        Try
            Dim mySel As Selection = Me.CurrentExplorer.Selection
            Dim oneMailSelected As Boolean = mySel.Count = 1 AndAlso mySel.Item(1).MessageClass.Contains("IPM.Note")
            disableButtons = Not oneMailSelected
            ribbon.Invalidate()

        Catch ex As Exception
            Addtrace("Err in ExpSelChng: " & ex.Message)
        End Try


    End Sub

    ''' <summary>
    ''' Applies the same rule to the new folder's items: the buttons stay enabled only when the
    ''' folder holds exactly one mail. The flag is read the next time the ribbon calls EnableStatus.
    ''' </summary>
    Private Sub CurrentExplorer_FolderSwitch() Handles CurrentExplorer.FolderSwitch

        Dim oneMailInFolder As Boolean = CurrentExplorer.CurrentFolder.Items.Count = 1 AndAlso CurrentExplorer.CurrentFolder.Items.Item(1).MessageClass.Contains("IPM.Note")
        disableButtons = Not oneMailInFolder

    End Sub

    ''' <summary>
    ''' Follows the newest explorer window so its selection and folder events drive the buttons;
    ''' OnLoad set the first one.
    ''' </summary>
    Private Sub expCollection_NewExplorer(ByVal Explorer As Outlook.Explorer) Handles expCollection.NewExplorer
        Me.CurrentExplorer = Explorer
    End Sub


End Class
