Imports System.Xml
Imports System.Runtime.InteropServices.Marshal
Imports Microsoft.Office.Interop
Imports Microsoft.Office.Core
Imports System.Net
Imports System.Text
Imports System.IO
Imports System.Threading
Imports System.Windows.Forms
Imports LanteRa.Core
Imports Redemption
Imports System.Runtime.InteropServices
Imports Outlook = Microsoft.Office.Interop.Outlook
Imports System.Security.Cryptography


Partial Public Class InspectorWrapper

    'Declare variables and such
    '------------------------
    Private WithEvents CurrentInsp As Outlook.Inspector
    ''' <summary>
    ''' The mail item shown in this inspector. It must be assigned through MailItem before Inspector
    ''' is set, because the Inspector setter calls CurrentMail.GetInspector. Its Open event drives
    ''' toolbar creation for saved mail.
    ''' </summary>
    Private WithEvents CurrentMail As Outlook.MailItem
    ''' <summary>
    ''' The identifier handed back to KillInsp when the inspector closes. It is stored as Integer
    ''' even though the Key property exposes it as Long.
    ''' </summary>
    Private _intID As Integer
    Private toolbar As Microsoft.Office.Core.CommandBar
    Private toolbarName As String = "Zalmenia Inc."

    Private myActionsButtonsRead() As CommandBarButton

    ''' <summary>
    ''' Shared by every wrapper instance. It holds the button nodes of the active profile, and
    ''' ActionButtonClickIns reads it to map a clicked caption to its content attribute. ReadXml and
    ''' CreateProfileBar overwrite it, so a profile change made in one inspector affects the buttons
    ''' of all of them.
    ''' </summary>
    Private Shared ZalmeniaButtonNavigator As System.Xml.XmlNodeList
    ''' <summary>
    ''' Also shared. CreateProfileBar resets it to Nothing before searching, so a profile with no
    ''' matching node is detected and reported instead of reusing an earlier list.
    ''' </summary>
    Private Shared ProfileButtonNavigator As System.Xml.XmlNodeList
    Private WithEvents OpenedMailItem As Outlook.MailItem
    ''' <summary>
    ''' Link for outgoing mail, built by CreatestrLink.
    ''' </summary>
    Private strLink As String
    ''' <summary>
    ''' Link for received mail. CreateLinkWithAtts clears and rebuilds it, and ActionButtonClickIns
    ''' treats an empty or Nothing value as meaning no URL is configured.
    ''' </summary>
    Private RstrLink As String

    Private WithEvents ProfileDropDown As CommandBarPopup
    Private WithEvents zalmeniaCBControl As CommandBarControl
    Private optionsButton As CommandBarButton
    Private aboutButton As CommandBarButton
    Private actionButtons() As CommandBarButton
    Private profileButtons() As CommandBarButton
    ''' <summary>
    ''' Initialized from appInfo.OutlookApp when each wrapper is constructed, so it holds whatever
    ''' that shared value was at that moment.
    ''' </summary>
    Private Application1 As Outlook.Application = appInfo.OutlookApp
    Private flagCreated As Boolean
    ''' <summary>
    ''' One-shot message id consumed by CreatestrLink, which resets it to "" after building the link
    ''' so it cannot leak into a later link.
    ''' </summary>
    Private apmid1 As String = ""
    ''' <summary>
    ''' ShowProgressBar replaces this with a fresh form on each action click, and the Finally block
    ''' of ActionButtonClickIns closes it.
    ''' </summary>
    Private progress As New theProgress
    ''' <summary>
    ''' Per-attachment save-failure flag. ActionButtonClickIns resets it for each attachment and
    ''' again after reporting, since as a field it would otherwise carry over to the next click.
    ''' </summary>
    Private chkattach As Boolean = False

    Private Const SW_SHOWNORMAL As Integer = 1

    Public Sub New()
        CurrentInsp = Nothing
        CurrentMail = Nothing
    End Sub

    Public Property Key() As Long
        Get
            ' The Integer key widens to Long on the way out.
            Return _intID
        End Get
        Set(ByVal value As Long)
            ' CInt throws OverflowException for values outside the Integer range, so only keys
            ' that fit in 32 bits can be stored.
            _intID = CInt(value)
        End Set
    End Property

    Public Property Inspector() As Outlook.Inspector
        Get
            Return CurrentInsp
        End Get
        Set(ByVal value As Outlook.Inspector)
            ' Assigns the inspector and then builds the read-mail toolbar from
            ' CurrentMail.GetInspector rather than from value. If MailItem has not been assigned
            ' yet, the call dereferences Nothing.
            CurrentInsp = value
            expCount += 1
            CreateToolbarForReadMail(CurrentMail.GetInspector)
        End Set
    End Property

    Public WriteOnly Property MailItem() As Outlook.MailItem
        Set(ByVal value As Outlook.MailItem)
            CurrentMail = value
        End Set
    End Property

    Private Sub CurrentInsp_Activate()

    End Sub

    ''' <summary>
    ''' Runs when the inspector window closes and tears this wrapper down.
    ''' </summary>
    Private Sub CurrentInsp_Close() Handles CurrentInsp.Close
        ' On Error Resume Next lets each cleanup step run even if an earlier one fails, so
        ' KillInsp is still reached when removing the toolbar throws.
        On Error Resume Next
        RemoveToolbar()
        If Not CurrentMail Is Nothing Then
            CurrentMail = Nothing
        End If
        ' Hands this wrapper and its key back to the inspector helper so it can be dropped from
        ' tracking. This comes last, after the toolbar and mail references are released.
        myApplicationWrapper.allExplorerHelper.allInspHelper.KillInsp(_intID, Me)
    End Sub

    Private Sub ShowAbout()
        Dim aboutForm As New ZalmeniaAbout
        aboutForm.ShowDialog()
    End Sub

    ''' <summary>
    ''' Switches the active profile. It finds the profile node whose second attribute equals the
    ''' given name and takes its button nodes. It persists the name into csaddin.xml so ReadXml
    ''' selects the same profile next time, then builds the profile buttons. Errors are traced, not
    ''' raised.
    ''' </summary>
    Public Sub CreateProfileBar(ByVal profile As String)
        Dim configDoc As New System.Xml.XmlDocument
        Dim settingsDoc As New System.Xml.XmlDocument
        ProfileButtonNavigator = Nothing
        Try
            Dim profiles As System.Xml.XmlNodeList
            Try
                configDoc.Load(CUAppDATA & "\Zalmenia\zalmenia_config.xml")
                profiles = configDoc.SelectNodes("//outlookProfiles/profile")
                If profiles.Count > 0 Then
                    For i As Integer = 0 To profiles.Count - 1
                        ' Compares the attribute at index 1, so each profile element needs at
                        ' least two attributes, or the indexer throws and the catch below traces
                        ' it. The first match wins because of Exit For.
                        If profiles(i).Attributes(1).Value = profile Then
                            ZalmeniaButtonNavigator = profiles(i).SelectNodes("button")
                            ProfileButtonNavigator = profiles(i).SelectNodes("button")
                            Exit For
                        End If
                    Next
                End If
                settingsDoc.Load(CUAppDATA & "\Zalmenia\csaddin.xml")
                ' If csaddin.xml has no Profile element, SelectSingleNode returns Nothing and this
                ' line throws. The profile is then not saved and no buttons are generated.
                settingsDoc.SelectSingleNode("//Profile").InnerText = profile
                settingsDoc.Save(CUAppDATA & "\Zalmenia\csaddin.xml")
                settingsDoc = Nothing
                configDoc = Nothing
                ' The shared button list is not reset when nothing matches, so it keeps the
                ' previous profile's buttons while the user is told there are none.
                If Not ProfileButtonNavigator Is Nothing Then
                    GenerateProfileButtons(ProfileButtonNavigator)
                Else
                    MsgBox("There are no buttons for this profile", MsgBoxStyle.Information, "Zalmenia")
                End If
            Catch ex As Exception
                Addtrace("Error while changing profile - " & ex.Message)
            End Try
        Finally
            settingsDoc = Nothing
            configDoc = Nothing
        End Try
    End Sub

    ''' <summary>
    ''' Returns 1 when an FTP name listing of thePath plus FolderName comes back non-empty, and 0
    ''' otherwise. Any failure also yields 0, after a message box and a trace entry, so callers
    ''' cannot tell a missing folder from an error.
    ''' </summary>
    Public Function CheckDir(ByVal FolderName As String, ByVal thePath As String) As Integer

        ' The parts are joined with no separator. strUrl is the host and path with the scheme
        ' already stripped by ReadXml, thePath must supply the surrounding slashes, and FolderName
        ' is appended as-is.
        Dim theFTP As String = "ftp://" + strUrl + thePath + FolderName

        Try
            Dim strResult As String
            Dim objresstream As Stream
            Dim objReq As FtpWebRequest = FtpWebRequest.Create(New Uri(theFTP))

            ' NLST asks for a bare list of names. Any non-empty text is taken to mean the target
            ' exists and has content.
            objReq.Method = "NLST"
            objReq.KeepAlive = False
            objReq.Proxy = Nothing
            objReq.UsePassive = True

            ' Uses the shared userName and paswd credentials for every request.
            objReq.Credentials = New NetworkCredential(userName, paswd)

            Dim objResp As FtpWebResponse = objReq.GetResponse()
            objresstream = objResp.GetResponseStream()
            Dim objsr As New StreamReader(objresstream, System.Text.Encoding.Default)
            strResult = objsr.ReadToEnd()
            ' Closing the response also releases the underlying FTP connection, since KeepAlive is
            ' off.
            objResp.Close()

            If strResult Is Nothing Or strResult = "" Then
                Return 0
            Else
                Return 1
            End If

        Catch ex As Exception

            ' A server that rejects the listing, for example for a missing directory, lands here
            ' too, so the user sees a dialog even in the normal "not found" case.
            MessageBox.Show("Could not process(CD) mail message/attachment(s)." & vbNewLine & ex.Message)
            Addtrace("Error while Checking Dir. Details: " & ex.Message)
        End Try
        Return 0
    End Function

    ''' <summary>
    ''' Masks the shared pkey in text before it is traced. It replaces both the raw value and its
    ''' URI-escaped form, because the links embed Uri.EscapeDataString(pkey). Text is returned
    ''' unchanged when either the text or pkey is null or empty.
    ''' </summary>
    Private Shared Function HidePkey(ByVal text As String) As String
        If String.IsNullOrEmpty(text) OrElse String.IsNullOrEmpty(pkey) Then Return text
        Return text.Replace(pkey, "****").Replace(Uri.EscapeDataString(pkey), "****")
    End Function

    ''' <summary>
    ''' Maps an attachment name to a file inside the temp folder's subdirectory. Spaces become
    ''' underscores and Path.GetFileName drops any directory part. For example, "..\my doc.pdf"
    ''' becomes "my_doc.pdf" under the base folder. An IOException is thrown if the resolved path
    ''' would leave the base folder or equal it, as with an empty name.
    ''' </summary>
    Private Shared Function AttachmentTempPath(ByVal fileName As String) As String
        Dim baseDir As String = Path.GetFullPath(tmpFldr & "\Zalmenia\")
        Dim fullPath As String = Path.GetFullPath(Path.Combine(baseDir, Path.GetFileName(fileName.Replace(" ", "_"))))
        ' The length test rejects a name that resolves to the base directory itself. Path.Combine
        ' with an empty file name returns baseDir unchanged.
        If Not fullPath.StartsWith(baseDir, StringComparison.OrdinalIgnoreCase) OrElse fullPath.Length = baseDir.Length Then
            Throw New IOException("Invalid attachment file name: " & fileName)
        End If
        Return fullPath
    End Function

    ''' <summary>
    ''' Escapes a value for a single-quoted PHP string literal, and Nothing becomes "". Backslashes
    ''' are doubled before quotes are escaped. Otherwise the backslash added for a quote would
    ''' itself be doubled: O'Brien becomes O\'Brien, and a\b becomes a\\b.
    ''' </summary>
    Private Shared Function PhpQuote(ByVal value As String) As String
        If value Is Nothing Then Return ""
        Return value.Replace("\", "\\").Replace("'", "\'")
    End Function

    ''' <summary>
    ''' This function creates the URL for the Recieved Email which is then called with the strLink variable.
    ''' </summary>
    ''' <param name="Ctlid"></param>
    ''' <remarks></remarks>

    Private Sub CreateRecievedstrLink(ByVal Ctlid As String)
        ' Builds RstrLink for an incoming mail from the active inspector's item, with Ctlid as
        ' apmid. It adds the sender address and name, the subject, and the attachment names joined
        ' by "^". No scheme is prefixed, unlike CreateLinkWithAtts.
        Dim emode As String
        Dim apmid As String
        Dim theAddress As String
        Dim theUserName As String
        Dim theAttachList As String = ""
        Dim msgSubject As String
        Try

            emode = "IN"
            apmid = Ctlid
            ' Reads from ActiveInspector, which is whichever inspector has focus, not necessarily
            ' CurrentInsp.
            Dim currMail As Object = appInfo.OutlookApp.ActiveInspector.CurrentItem

            msgSubject = currMail.Subject
            theAddress = currMail.SenderEmailAddress
            theUserName = currMail.SenderName
            currMail = Nothing

            ' Only single quotes in the subject are backslash-escaped. Apart from that, the
            ' subject goes into the query string without URI escaping.
            If msgSubject.Contains("'") = True Then
                msgSubject = msgSubject.Replace("'", "\'")
            End If

            ' Attachment names have spaces turned into underscores and are joined with "^". For
            ' example, "a b.pdf" and "c.doc" give "a_b.pdf^c.doc".
            For Each Atmnts As Outlook.Attachment In appInfo.OutlookApp.ActiveInspector.CurrentItem.Attachments

                If theAttachList = "" Then
                    theAttachList = Atmnts.FileName.Replace(" ", "_")
                Else

                    theAttachList = theAttachList & "^" & Atmnts.FileName.Replace(" ", "_")
                End If


            Next

            'Put the url in the string

            If strUrlFromXml Is Nothing Then
                ' Default page path used when ReadXml has not set one. Because the assignment is
                ' to the shared value, later links reuse it.
                strUrlFromXml = "/zalmenia/outlook/email_in.php?"
            End If

            ' Only cmpcd, uname, pkey and the sender name are URI-escaped. apmid, the address, the
            ' subject and the attachment list are inserted as they are.
            RstrLink = strUrl & strUrlFromXml & "emode=" & emode & "&cmpcd=" & Uri.EscapeDataString(cmpcd) & "&uname=" & Uri.EscapeDataString(uname) & "&pkey=" & Uri.EscapeDataString(pkey) & "&apmid=" & apmid & "&email=" & theAddress & "&sname=" & Uri.EscapeDataString(theUserName) & "&subj=" & msgSubject & "&atmnts=" & theAttachList

        Catch ex As Exception
            ' On failure the inputs are traced for diagnosis. pkey is masked both on its own line
            ' and inside the partial link.
            MessageBox.Show("Error occurred while building link.", "Zalmenia", MessageBoxButtons.OK, MessageBoxIcon.Warning)
            Addtrace("Exception occurred while CreateRecievedstrLink - " & ex.Message)
            Addtrace("strUrl :- " & strUrl)
            Addtrace("uname :- " & uname)
            Addtrace("pkey :- " & HidePkey(pkey))
            Addtrace("cmpcd :- " & cmpcd)
            Addtrace("atmnts :- " & theAttachList)
            Addtrace("strLink :- " & HidePkey(RstrLink))
        End Try
    End Sub

    ''' <summary>
    ''' This function creates the URL that will be opened on the clicking of the Action Buttons.
    ''' </summary>
    ''' <remarks></remarks>
    Private Sub CreatestrLink()
        ' Builds strLink for an outgoing mail in OUT mode. It uses apmid1 when set, plus the
        ' address from getAddress and the name from GetCurrentUser. The link is built only when
        ' strUrl is non-empty; otherwise strLink keeps its previous value.
        Dim emode As String
        Dim apmid As String
        Dim theCurrentUser As String
        Dim theAddress As String
        Dim theAttachList As String = ""
        Try

            emode = "OUT"
            Addtrace("emode :- " & emode)

            ' apmid1 is read once here and cleared at the end of the Try, so a value set for one
            ' link is not reused by the next.
            If apmid1 <> "" Then
                apmid = apmid1
            Else
                apmid = ""
            End If
            theAddress = getAddress()
            theCurrentUser = GetCurrentUser()

            ' Each attachment name is traced with spaces replaced by underscores.
            For Each Atmnts As Outlook.Attachment In appInfo.OutlookApp.ActiveInspector.CurrentItem.Attachments
                Addtrace("Attachment is - " & Atmnts.FileName.Replace(" ", "_"))
                If theAttachList = "" Then
                    theAttachList = Atmnts.FileName.Replace(" ", "_")
                Else

                    theAttachList = theAttachList & "^" & Atmnts.FileName.Replace(" ", "_")
                End If


            Next


            ' The link starts with strUrl, which ReadXml has stripped of its scheme, followed by
            ' the page path from the config.
            If Not strUrl Is Nothing And strUrl <> "" Then
                strLink = strUrl & strUrlFromXml & "emode=" & emode & "&cmpcd=" & Uri.EscapeDataString(cmpcd) & "&uname=" & Uri.EscapeDataString(uname) & "&pkey=" & Uri.EscapeDataString(pkey) & "&apmid=" & apmid & "&email=" & theAddress & "&sname=" & Uri.EscapeDataString(theCurrentUser)
            End If
            Addtrace("strLink :- " & HidePkey(strLink))

            apmid1 = ""

        Catch ex As Exception
            MessageBox.Show("Error occurred while building link.", "Zalmenia", MessageBoxButtons.OK, MessageBoxIcon.Warning)
            Addtrace("Exception occurred while CreatestrLink - " & ex.Message)
        End Try
    End Sub

    ''' <summary>
    ''' Shows the options dialog modally. If it flagged SettingsChanged as 1, the toolbar is
    ''' rebuilt: it is removed, the configuration is reread, then the toolbar is created again. The
    ''' order matters because ReadXml refreshes the shared button list and URL settings that the new
    ''' toolbar uses.
    ''' </summary>
    Private Sub OptionButton_Click(ByVal Ctrl As Microsoft.Office.Core.CommandBarButton, ByRef CancelDefault As Boolean)
        Try
            Dim optFm As New frmOptions

            optFm.ShowDialog()
            optFm = Nothing

            If SettingsChanged = 1 Then
                If RemoveToolbar() Then
                    ' If ReadXml fails after the toolbar was removed, no toolbar is recreated for
                    ' this inspector.
                    If ReadXml() Then
                        CreateToolbarForReadMail(CurrentInsp)
                    Else
                        'Error thrown within the ReadXML function
                        Addtrace("Config.xml read file error thrown by wrapper.")
                    End If
                End If
                ' Resetting the flag means the next dialog close rebuilds only if settings change
                ' again.
                SettingsChanged = 0
            End If
        Catch ex As Exception
            Addtrace("ERROR OCCURED WHILE OptionButton_Click" & ex.Message)
        End Try
    End Sub


    ''' <summary>
    ''' Loads shared configuration. It first makes sure the per-user config exists; if not, it
    ''' copies the default from AppPath and quits Outlook. From csaddin.xml it reads the URL,
    ''' decrypted credentials and frame sizes, and selects the active profile's buttons. Finally it
    ''' reads the socket flag, the page path and the compose button name. It returns True on success
    ''' and False when Outlook is quitting or the config could not be read.
    ''' </summary>
    Public Shared Function ReadXml() As Boolean

        Dim configDoc As New System.Xml.XmlDocument
        Dim slctProfile As String
        Dim settingsDoc As System.Xml.XmlDocument
        Dim profiles As System.Xml.XmlNodeList
        Dim aUrl As String
        Try
            ' A missing per-user config is replaced with the installed default. Outlook is then
            ' told to quit and False is returned, so the user restarts with a fresh file.
            If Not File.Exists(CUAppDATA & "\Zalmenia\zalmenia_config.xml") Then
                My.Computer.FileSystem.CopyFile(AppPath & "zalmenia_config.xml", CUAppDATA & "\Zalmenia\zalmenia_config.xml", True)
                MsgBox("Technical problem occured. " + vbNewLine + "Outlook is closing. Please open it again.", MsgBoxStyle.Critical, "Zalmenia Inc")
                CType(appInfo.OutlookApp, Outlook._Application).Quit()
                Return False
            Else


                slctProfile = ""
                Try
                    configDoc.Load(CUAppDATA & "\Zalmenia\zalmenia_config.xml")
                    profiles = configDoc.SelectNodes("//outlookProfiles/profile")
                    settingsDoc = New XmlDocument

                    If File.Exists(CUAppDATA & "\Zalmenia\csaddin.xml") Then
                        Try
                            settingsDoc.Load(CUAppDATA & "\Zalmenia\csaddin.xml")
                            aUrl = settingsDoc.SelectSingleNode("//URL").InnerText
                            strUrl = aUrl
                            If aUrl.StartsWith("http://", StringComparison.Ordinal) Then
                                strUrl = aUrl.Substring(7, aUrl.Length - 7)
                            ElseIf aUrl.StartsWith("https://", StringComparison.Ordinal) Then
                                strUrl = aUrl.Substring(8)
                            End If
                            ' Credentials are decrypted with EncrKey. If any node is missing, the
                            ' exception stops the remaining assignments, and the later fields keep
                            ' their earlier values.
                            uname = Decrypt(settingsDoc.SelectSingleNode("//user").InnerText, EncrKey)
                            pkey = Decrypt(settingsDoc.SelectSingleNode("//Password").InnerText, EncrKey)
                            cmpcd = Decrypt(settingsDoc.SelectSingleNode("//CompanyID").InnerText, EncrKey)
                            FrameWidth = settingsDoc.SelectSingleNode("//FrameWidth").InnerText
                            PHeight = settingsDoc.SelectSingleNode("//PopupHeight").InnerText
                            PWidth = settingsDoc.SelectSingleNode("//PopupWidth").InnerText
                        Catch ex As Exception
                            Addtrace("ERROR OCCURED WHILE READING USER XML IN READXML - " & ex.Message)
                        End Try
                        ' An empty Profile makes the button list every profile node and returns
                        ' True straight away. This skips the sec_soket, url and ComposeButton
                        ' reads at the end of the method.
                        If settingsDoc.SelectSingleNode("//Profile").InnerText = "" Or settingsDoc.SelectSingleNode("//Profile").InnerText = Nothing Then
                            ZalmeniaButtonNavigator = configDoc.SelectNodes("//outlookProfiles/profile")

                            Return True
                        Else
                            slctProfile = settingsDoc.SelectSingleNode("//Profile").InnerText
                        End If
                        If slctProfile = Nothing Or slctProfile = "" Then
                            My.Computer.FileSystem.CopyFile(AppPath & "zalmenia_config.xml", CUAppDATA & "\Zalmenia\zalmenia_config.xml", True)
                        Else
                            If profiles.Count > 0 Then
                                For i As Integer = 0 To profiles.Count - 1
                                    If profiles(i).Attributes.Count > 0 Then
                                        ' There is no Exit For, so if several profiles share the
                                        ' name, the last match wins. Profiles with no attributes
                                        ' are skipped before the index-1 lookup.
                                        If profiles(i).Attributes(1).Value = slctProfile Then
                                            ZalmeniaButtonNavigator = profiles(i).SelectNodes("button")
                                        End If
                                    End If
                                Next
                            Else
                                ' With no profile nodes, the list is set to the same empty
                                ' selection.
                                ZalmeniaButtonNavigator = configDoc.SelectNodes("//outlookProfiles/profile")
                            End If
                        End If
                    Else
                        ' Without csaddin.xml, no credentials are loaded and every profile node is
                        ' used as the button list.
                        ZalmeniaButtonNavigator = configDoc.SelectNodes("//outlookProfiles/profile")
                    End If

                Catch ex As Exception
                    ' A bad config or settings file is reported here, but execution continues to
                    ' the reads below, which may throw to the outer catch.
                    MessageBox.Show("Couldn't read profiles." & vbNewLine & "Please download the profiles from Options popup.")
                    Addtrace("Error while reading user credentials xml: " & ex.Message & ex.StackTrace)
                End Try

                'Retreive all the application information from the XML
                sec_soket = configDoc.SelectSingleNode("//sec_soket").InnerText
                ' The "/" prefix makes strUrlFromXml a root-relative path that is appended
                ' directly after the host in every link. A missing url node throws to the outer
                ' catch.
                strUrlFromXml = "/" & configDoc.SelectSingleNode("//url").InnerText

                If strUrlFromXml Is Nothing OrElse strUrlFromXml = "" Then
                    strUrlFromXml = "/zalmenia/outlook/email_in.php?"
                End If
                ' The compose button caption is read from the config.
                strComposeZalmeniaName = configDoc.SelectSingleNode("//ComposeButton").InnerText
                Return True
            End If
        Catch ex As Exception
            ' Any unhandled failure restores the installed default config over the user's copy,
            ' when the default exists, and returns False. The next ReadXml therefore starts from
            ' defaults.
            Addtrace("Exception while reading configuration xml file - " & ex.Message)
            If File.Exists(AppPath & "zalmenia_config.xml") Then
                My.Computer.FileSystem.CopyFile(AppPath & "zalmenia_config.xml", CUAppDATA & "\Zalmenia\zalmenia_config.xml", True)
                Addtrace("DEFAULT CONFIG FILE RESTORED")
            Else
                MessageBox.Show("Configuration file is missing the the installed folder." & vbNewLine & " Please try reinstalling the add-in.", "Zalmenia", MessageBoxButtons.OK, MessageBoxIcon.Error)
                Addtrace("Config file missing in the AppPath.")
            End If
            Return False
        Finally
            configDoc = Nothing
        End Try
    End Function

    'Delete the TempMail when it is closed
    Private Sub TempMailItem_Close(ByRef Cancel As Boolean)
        ' Runs only for an unsent temporary item. Saving first gives it an EntryID that the
        ' Redemption session can look up before deleting it.
        If Not OpenedMailItem.Sent Then
            Try
                OpenedMailItem.Save()

                Dim x As Object
                Dim AppRDO As Object

                ' The RDOSession shares Outlook's logged-on MAPI session through MAPIOBJECT, so
                ' GetItemFromID sees the same store.
                AppRDO = CreateObject("Redemption.RDOSession")

                AppRDO.MAPIOBJECT = appInfo.OutlookApp.Session.MAPIOBJECT
                ' The item is deleted through Redemption by EntryID, not through the Outlook
                ' object.
                x = AppRDO.GetItemFromID(OpenedMailItem.EntryID)
                If Not x Is Nothing Then
                    Addtrace("Closing TempMailItem - sender name : " & x.SenderName)
                    'Delete the COPY
                    x.Delete()
                End If
                x = Nothing
            Catch ex As Exception
                Addtrace("Error while deleting mailitem - " & ex.Message)
            End Try
        End If
    End Sub

    Private Sub TempMailItem_Send(ByRef Cancel As Boolean)

    End Sub


    Private Sub CurrentMail_Open(ByRef Cancel As Boolean) Handles CurrentMail.Open

        Dim outlookVersion As String

        ' Adds the toolbar only to saved mail, which has an EntryID. Only two Outlook major
        ' versions are handled, each tied to a specific editor type.
        If TypeOf CurrentMail Is Outlook.MailItem Then
            If Not CurrentMail.EntryID Is Nothing Then

                ' The major version is the first two characters of Version. For example, "12.0.x"
                ' gives "12". For any version other than "11" or "12", no toolbar is created here.
                outlookVersion = appInfo.OutlookApp.Version.Substring(0, 2)

                If outlookVersion = "11" Then
                    If CurrentInsp.EditorType = Microsoft.Office.Interop.Outlook.OlEditorType.olEditorHTML Then
                        CreateToolbarForReadMail(CurrentMail.GetInspector)
                    End If
                ElseIf outlookVersion = "12" Then
                    If CurrentInsp.EditorType = Microsoft.Office.Interop.Outlook.OlEditorType.olEditorWord Then
                        CreateToolbarForReadMail(CurrentMail.GetInspector)
                    End If
                End If
            End If
        End If
    End Sub
    Private Sub ShowProgressBar()
        Try
            ' A fresh form is created on each call, so a previously closed form is never shown
            ' again.
            progress = New theProgress
            progress.Show()
        Catch ex As Exception
            Addtrace("Err ShwPrgBar: " & ex.Message)
        End Try
    End Sub
    'On User click on the Action Buttons
    Private Sub ActionButtonClickIns(ByVal Ctrl As Microsoft.Office.Core.CommandBarButton, ByRef CancelDefault As Boolean)

        ' theSoket is read fresh from the per-user config on each click. "1" selects https for
        ' every URL built below, and anything else selects http.
        If File.Exists(CUAppDATA & "\Zalmenia\zalmenia_config.xml") Then

            Try
                Dim configDoc As New XmlDocument
                configDoc.Load(CUAppDATA & "\Zalmenia\zalmenia_config.xml")
                theSoket = configDoc.SelectSingleNode("//sec_soket").InnerText
            Catch ex As Exception
                MessageBox.Show("Error while reading GetCreds: " & ex.Message & vbNewLine & ex.StackTrace, "Zalmenia")
                Addtrace("Error while GetCreds: " & ex.Message)
            End Try

        End If

        Dim aUrl As String
        Dim ifFldrErr As Boolean = False
        Dim ifUpldErr As Boolean = False
        Dim ifAttErr As Boolean = False
        Dim buttonContent As String = ""
        Dim browserForm As frmBrowser = Nothing
        Dim mailId As String = ""

        Dim theEmailID As String = ""

        If Not Initialized() Then
            Initialize()
        End If
        ' Non-delivery reports are refused before any work is done.
        If CurrentInsp.CurrentItem.MessageClass = "REPORT.IPM.Note.NDR" Then
            MessageBox.Show("Processing this email is not allowed. This is not standard email message.", "Zalmenia")
            Exit Sub
        End If

        Dim redSafeMail As Object
        redSafeMail = CreateObject("Redemption.SafeMailItem")
        redSafeMail.Item = CurrentInsp.CurrentItem
        Dim PR_SENT_REPRESENTING_EMAIL_ADDRESS As Integer = &H65001E

        ' The sender address is read through a Redemption SafeMailItem property and sent as
        ' emailid on the content-2 path.
        theEmailID = redSafeMail.Fields(PR_SENT_REPRESENTING_EMAIL_ADDRESS)

        Try
            For t As Integer = 0 To ZalmeniaButtonNavigator.Count - 1


                ' Finds the button node whose label equals the clicked caption and takes its
                ' content attribute. Without a match, buttonContent stays "".
                If ZalmeniaButtonNavigator(t).Attributes.GetNamedItem("label").Value = Ctrl.Caption Then

                    buttonContent = ZalmeniaButtonNavigator(t).Attributes.GetNamedItem("content").Value
                    Exit For
                End If

            Next

            Dim theSepFields() As String
            ' The tag's first colon-separated part is the button id. For example, "1002:x" gives
            ' "1002", and that id is also sent as apmid.
            theSepFields = Ctrl.Tag.ToString.Split(New Char() {CChar(":")})

            ' Ids 1001 to 1003 force content 1 and id 1004 forces content 2, overriding the XML
            ' value. Assigning the integer to a String stores "1" or "2".
            If theSepFields(0) = "1001" OrElse theSepFields(0) = "1002" OrElse theSepFields(0) = "1003" Then
                buttonContent = 1
            End If
            If theSepFields(0) = "1004" Then
                buttonContent = 2
            End If


            If buttonContent = "2" Then

                theSepFields = Ctrl.Tag.ToString.Split(New Char() {CChar(":")})
                RstrLink = ""

                If Not strUrl Is Nothing AndAlso Not strUrl = "" Then
                    ' The query is built without a scheme. The next line prefixes one based on
                    ' theSoket.
                    Dim pageUrl As String = strUrl & strUrlFromXml & "emode=IN&cmpcd=" & Uri.EscapeDataString(cmpcd) & "&uname=" & Uri.EscapeDataString(uname) & "&pkey=" & Uri.EscapeDataString(pkey) & "&apmid=" & theSepFields(0) & "&cntFlag=" & buttonContent & "&emailid=" & theEmailID
                    RstrLink = If(theSoket = "1", "https://", "http://") & pageUrl
                    If Not RstrLink = "" And Not RstrLink Is Nothing Then

                        ' msgId keeps the link so the outer catch can trace it, masked by
                        ' HidePkey.
                        msgId = RstrLink
                        browserForm = New frmBrowser
                        browserForm.RedirectToUrl = RstrLink
                        ' The form is shown and then hidden before NavigateBrowser is called, so
                        ' navigation happens without a visible window.
                        browserForm.Show()
                        browserForm.Visible = False
                        browserForm.NavigateBrowser()
                    End If
                Else
                    MsgBox("Please specify the URL in option dialog.", MsgBoxStyle.Information, "Zalmenia")
                    Exit Sub

                End If

            Else
                If appInfo.OutlookApp.ActiveInspector.CurrentItem.messageclass = "REPORT.IPM.Note.NDR" Then

                    MsgBox("This is not standard email message.", MsgBoxStyle.Information, "Zalmenia")
                    Exit Sub
                End If
                ShowProgressBar()
                ' mailId is still "" at this point, so mailId.Length / 2 is 0 and Substring(0)
                ' keeps the whole EntryID as the mail id.
                mailId = CurrentInsp.CurrentItem.EntryID.ToString.Substring((mailId.Length / 2))

                Dim getFolderExists As String = ""
                Dim web As New Net.WebClient
                Try
                    If Not strUrl = "" Then

                        If theSoket = "1" Then
                            aUrl = "https://" & strUrl & "/zalmenia/outlook/file_upload.php?mailId=" & mailId & "&fileCheck=1"
                        Else
                            aUrl = "http://" & strUrl & "/zalmenia/outlook/file_upload.php?mailId=" & mailId & "&fileCheck=1"
                        End If
                        web.Headers.Add("Content-Type", "binary/octet-stream")

                        Dim result() As Byte
                        Dim postData() As Byte

                        ' The fileCheck request sends the same pair in the query and in the POST
                        ' body. The trimmed ASCII reply decides what happens next.
                        postData = System.Text.Encoding.ASCII.GetBytes("mailId=" & mailId & "&fileCheck=1")
                        result = web.UploadData(aUrl, "POST", postData)
                        getFolderExists = System.Text.Encoding.ASCII.GetString(result).Trim()

                    Else
                        MessageBox.Show("Please provide valid URL in the Options pop-up", "Zalmenia", MessageBoxButtons.OK, MessageBoxIcon.Information)
                        Exit Sub

                    End If
                Catch ex As Exception
                    Addtrace("ERROR OCCURED WHILE SENDING REQUEST TO CHECK FOR FOLDER IN SERVER - " & ex.Message)
                    Addtrace("Web Output: " & getFolderExists)
                    ' A failed check leaves getFolderExists empty, so no uploads happen, and the
                    ' flag adds a line to the final summary.
                    ifFldrErr = True
                Finally
                    web.Dispose()
                    web = Nothing
                End Try

                ' Uploads happen only when the reply is exactly "0". For any other reply the
                ' uploads are skipped, but the link below is still built and opened.
                If getFolderExists = "0" Then


                    Dim saveFileName As String = ""

                    For Each Attachment As Outlook.Attachment In appInfo.OutlookApp.ActiveInspector.CurrentItem.Attachments

                        ' The flag is reset for each attachment so one failed save does not block
                        ' uploading the next.
                        chkattach = False
                        Dim attPath As String = ""
                        Try
                            attPath = AttachmentTempPath(Attachment.FileName)
                            If System.IO.File.Exists(attPath) = True Then

                                ' An existing temp copy that is open elsewhere cannot be replaced.
                                ' The user is warned and GoTo jumps past saving. Otherwise the old
                                ' copy is deleted so SaveAsFile writes a fresh one.
                                If IsFileOpen(attPath) Then

                                    MessageBox.Show("Please close file - """ & Attachment.FileName.Replace(" ", "_") & """ before proceed.", "Zalmenia", MessageBoxButtons.OK, MessageBoxIcon.Information)
                                    GoTo attSkip
                                Else

                                    File.Delete(attPath)
                                End If


                            End If

                            saveFileName = attPath

                            Attachment.SaveAsFile(saveFileName)

                        Catch ex As Exception
                            ' A save failure marks this attachment as not uploadable and adds a
                            ' line to the final summary.
                            chkattach = True
                            ifAttErr = True
                            Addtrace("IW200 - Error occured while saving attachment: " & Attachment.FileName & " - Path: " & saveFileName & "  " & ex.Message)
                        End Try
attSkip:

                        Dim webread As New Net.WebClient
                        Dim uploadUrl As String = ""

                        If chkattach = False Then
                            Try

                                If Not saveFileName = "" And System.IO.File.Exists(saveFileName) Then

                                    getFolderExists = ""
                                    If Not strUrl = "" Then

                                        If theSoket = "1" Then
                                            uploadUrl = "https://" & strUrl & "/zalmenia/outlook/file_upload.php?mailId=" & mailId

                                        Else
                                            uploadUrl = "http://" & strUrl & "/zalmenia/outlook/file_upload.php?mailId=" & mailId

                                        End If

                                        webread.Headers.Add("Content-Type", "binary/octet-stream")
                                        Dim result() As Byte
                                        ' Each attachment is posted as a file to the upload page
                                        ' with the mail id. A reply other than "1" is only traced
                                        ' and does not stop the loop.
                                        result = webread.UploadFile(uploadUrl, "POST", saveFileName)
                                        getFolderExists = System.Text.Encoding.ASCII.GetString(result).Trim()
                                        If Not getFolderExists.Trim = "1" Then

                                            Addtrace("Attachments not processed. Upload check: " & getFolderExists)

                                        End If
                                    Else
                                        MessageBox.Show("Please provide valid URL in the Options pop-up", "Zalmenia", MessageBoxButtons.OK, MessageBoxIcon.Information)

                                    End If

                                End If
                            Catch ex As Exception
                                Addtrace("ERROR OCCURED WHILE UPLOADING ATTACHMENTS - " & ex.Message)
                                Addtrace("Web Output: " & getFolderExists)
                                ifUpldErr = True

                            Finally
                                Try
                                    ' The temp copy is deleted whether or not the upload
                                    ' succeeded, so files do not accumulate in the temp folder.
                                    If attPath <> "" AndAlso System.IO.File.Exists(attPath) Then
                                        My.Computer.FileSystem.DeleteFile(attPath)
                                    End If
                                    webread.Dispose()
                                Catch ex As Exception
                                    Addtrace("Error while deleting att - " & ex.Message)
                                End Try
                            End Try
                        End If
                    Next

                    'Send attachment list
                    SendAttList(CurrentInsp.CurrentItem, mailId)


                    ' Content "1" also uploads the whole mail as a Unicode .msg file and its HTML
                    ' body, each to the same upload page.
                    If buttonContent = "1" Then
                        Try
                            Dim webMsg As New Net.WebClient

                            Dim tempDir = tmpFldr & "\Zalmenia\"

                            ' Characters that are unsafe in file names are replaced with "_". For
                            ' example, the subject "Re: Q&A (1)" becomes "Re__Q_A__1_.msg" in the
                            ' temp subfolder.
                            strOLMsg = tempDir & CurrentInsp.CurrentItem.Subject.Replace(" ", "_").Replace("%", "_").Replace("#", "_").Replace("#", "_").Replace("$", "_").Replace("&", "_").Replace("*", "_").Replace("!", "_").Replace(":", "_").Replace("/", "_").Replace("\", "_").Replace("|", "_").Replace("@", "_").Replace("<", "_").Replace(">", "_").Replace("+", "_").Replace("-", "_").Replace("'", "_").Replace("(", "_").Replace(")", "_").Replace("{", "_").Replace("}", "_").Replace("[", "_").Replace("]", "_").Replace("?", "_").Replace("""", "_") & ".msg"

                            CurrentInsp.CurrentItem.SaveAs(strOLMsg, Outlook.OlSaveAsType.olMSGUnicode)

                            If theSoket = "1" Then
                                aUrl = "https://" & strUrl & "/zalmenia/outlook/file_upload.php?mailId=" & mailId
                            Else
                                aUrl = "http://" & strUrl & "/zalmenia/outlook/file_upload.php?mailId=" & mailId
                            End If

                            webMsg.Headers.Add("Content-Type", "binary/octet-stream")
                            Dim response As Byte() = webMsg.UploadFile(aUrl, "POST", strOLMsg)
                            getFolderExists = System.Text.Encoding.UTF8.GetString(response, 0, response.Length).Trim()
                            webMsg.Dispose()
                            ' The .msg file is deleted only after a successful upload. On failure
                            ' the catch shows the message and the file stays.
                            File.Delete(strOLMsg)

                        Catch ex As Exception
                            MsgBox("ex :" & ex.Message)
                        End Try

                        Try

                            ' The HTML body goes to a fixed temp file, which the Finally below
                            ' always deletes after the upload attempt.
                            Dim sw As StreamWriter = File.CreateText(tmpFldr & "\Zalmenia\message.html")

                            sw.WriteLine(appInfo.OutlookApp.ActiveInspector.CurrentItem.HTMLBody)

                            sw.Close()


                        Catch ex As Exception
                            MsgBox("Error occured while saving mail content. ")
                        End Try

                        Dim uploadUrl As String = ""
                        Dim webread As New Net.WebClient

                        Try
                            ' This refuses to upload only when both strUrl and the page path are
                            ' empty.
                            If strUrl = "" AndAlso strUrlFromXml = "" Then
                                MessageBox.Show("Please provide valid URL in the Options pop-up", "Zalmenia")
                            Else

                                If theSoket = "1" Then
                                    uploadUrl = "https://" & strUrl & "/zalmenia/outlook/file_upload.php?mailId=" & mailId

                                Else
                                    uploadUrl = "http://" & strUrl & "/zalmenia/outlook/file_upload.php?mailId=" & mailId

                                End If
                                webread.Headers.Add("Content-Type", "binary/octet-stream")
                                Dim response As Byte() = webread.UploadFile(uploadUrl, "POST", tmpFldr & "\Zalmenia\message.html")
                                Dim msgOutput As String = System.Text.Encoding.UTF8.GetString(response, 0, response.Length).Trim()

                            End If

                        Catch ex As Exception
                            Addtrace("ERROR OCCURED WHILE UPLOADING MAIL CONTENT : " & ex.Message)
                        Finally
                            Try
                                If System.IO.File.Exists(tmpFldr & "\Zalmenia\message.html") Then
                                    My.Computer.FileSystem.DeleteFile(tmpFldr & "\Zalmenia\message.html")
                                End If
                                webread.Dispose()

                            Catch ex As Exception
                                Addtrace("Error while deleting msg file: " & ex.Message)
                            End Try
                        End Try
                    End If

                End If
                Try

                    ' The item is checked again because ActiveInspector may now point at a
                    ' different window than when the click started.
                    If appInfo.OutlookApp.ActiveInspector.CurrentItem.messageclass = "REPORT.IPM.Note.NDR" Then

                        MsgBox("This is not standard email message.", MsgBoxStyle.Information, "Zalmenia")
                        Exit Sub
                    End If
                    theSepFields = Ctrl.Tag.ToString.Split(New Char() {CChar(":")})

                    ' Rebuilds RstrLink from the button id and the active item. An empty result
                    ' means no URL is configured, and the Else branch below reports it.
                    CreateLinkWithAtts(theSepFields(0))
                    If Not RstrLink = "" And Not RstrLink Is Nothing Then
                        ' The mail id and content flag are appended so the server page can find
                        ' the files uploaded above.
                        Dim atUrl As String = RstrLink & "&mailId=" & mailId & "&cntFlag=" & buttonContent
                        If buttonContent = "1" Then
                            ' Empty settings fall back to defaults: a frame width of 60 and popup
                            ' height and width of 800.
                            If FrameWidth <> "" Then
                                atUrl = atUrl & "&frameWidth=" & FrameWidth
                            Else
                                atUrl = atUrl & "&frameWidth=60"
                            End If

                            If PHeight <> "" Then
                                atUrl = atUrl & "&PHeight=" & PHeight
                            Else
                                atUrl = atUrl & "&PHeight=800"
                            End If
                            If PWidth <> "" Then
                                atUrl = atUrl & "&PWidth=" & PWidth
                            Else
                                atUrl = atUrl & "&PWidth=800"
                            End If
                            Try
                                ' The old file is deleted first because AppendAllText appends, and
                                ' a leftover file would carry another mail's details.
                                If System.IO.File.Exists(tmpFldr & "\Zalmenia\mail_details.php") Then
                                    System.IO.File.Delete(tmpFldr & "\Zalmenia\mail_details.php")
                                End If

                                'Wrtie file infromation to the mail_details.php
                                File.AppendAllText(tmpFldr & "\Zalmenia\mail_details.php", "<?php " & vbNewLine)

                                ' Adds the PHP assignments for To, Cc, received time and subject
                                ' built by GetRecipientsFromMail. It is skipped when that returns
                                ' "".
                                Dim mailToCcStr As String = GetRecipientsFromMail(appInfo.OutlookApp.ActiveInspector.CurrentItem)
                                If Not mailToCcStr = "" Then
                                    File.AppendAllText(tmpFldr & "\Zalmenia\mail_details.php", mailToCcStr)
                                End If

                                Dim currentUserAddress As String = CurrentInsp.Session.CurrentUser.AddressEntry.Address

                                Dim senderName As String

                                senderName = appInfo.OutlookApp.ActiveInspector.CurrentItem.SenderName

                                If Not senderName = "" Then
                                    ' The sender's display name is passed escaped in the URL, not
                                    ' in the PHP file.
                                    atUrl &= "&email_fname=" & Uri.EscapeDataString(senderName)
                                End If

                                If Not currentUserAddress = "" Then
                                    ' The current user's address is written as a quoted PHP
                                    ' string, escaped by PhpQuote.
                                    File.AppendAllText(tmpFldr & "\Zalmenia\mail_details.php", "$email_rcpts='" & PhpQuote(currentUserAddress) & "';")
                                End If

                                File.AppendAllText(tmpFldr & "\Zalmenia\mail_details.php", vbNewLine & "?> ")

                                Dim uploadUrl As String = ""
                                Dim webread As New Net.WebClient
                                Dim detailsOutput As String = ""

                                Try
                                    If Not strUrl = "" Then

                                        If theSoket = "1" Then
                                            uploadUrl = "https://" & strUrl & "/zalmenia/outlook/file_upload.php?mailId=" & mailId

                                        Else
                                            uploadUrl = "http://" & strUrl & "/zalmenia/outlook/file_upload.php?mailId=" & mailId
                                        End If
                                        webread.Headers.Add("Content-Type", "binary/octet-stream")
                                        ' The finished PHP snippet is uploaded like any other
                                        ' file, and the Finally deletes it afterwards.
                                        Dim response As Byte() = webread.UploadFile(uploadUrl, "POST", tmpFldr & "\Zalmenia\mail_details.php")
                                        detailsOutput = System.Text.Encoding.UTF8.GetString(response, 0, response.Length).Trim()
                                    Else
                                        MsgBox("Please provide valid URL in the Options pop-up", MsgBoxStyle.Information, "Zalmenia")
                                    End If

                                Catch ex As Exception
                                    MessageBox.Show("Error while sending emails to server." & vbNewLine & "Details: " & ex.Message, "Zalmenia")
                                    Addtrace("Error while sending emails addrs. Details: " & ex.Message)
                                    If Not detailsOutput = "" Then
                                        Addtrace("WebClient Output: " & detailsOutput)
                                    End If
                                Finally
                                    Try
                                        If System.IO.File.Exists(tmpFldr & "\Zalmenia\mail_details.php") Then
                                            My.Computer.FileSystem.DeleteFile(tmpFldr & "\Zalmenia\mail_details.php")
                                        End If
                                        webread.Dispose()
                                    Catch ex As Exception
                                        Addtrace("Error while deleting emails file. Details: " & ex.Message)
                                    End Try
                                End Try
                            Catch ex As Exception
                                MessageBox.Show("Couldn't add Cc." & vbNewLine & ex.Message, "Zalmenia")
                                Addtrace("Couldn't add Cc. Details: " & ex.Message)
                            End Try

                        End If

                        Try

                            ' The raw internet headers are read through a Redemption SafeMailItem,
                            ' using the property tag given below.
                            Dim olmail As Outlook.MailItem = appInfo.OutlookApp.ActiveInspector.CurrentItem

                            Dim safeMail As Redemption.SafeMailItem
                            safeMail = CreateObject("Redemption.SafeMailItem")
                            safeMail.Item = olmail

                            Dim internetHeader As String = ""

                            Try

                                internetHeader = safeMail.Fields(8192030)

                            Catch ex As Exception
                                MessageBox.Show("Redemption libraries might not have registered correctly." & vbNewLine & "Please try after reinstalling.", "Zalmenia", MessageBoxButtons.OK, MessageBoxIcon.Information)
                                Addtrace("Error while getting internet headers. Details: " & ex.Message)
                                ' If the headers cannot be read, GoTo skips the header parsing,
                                ' but the browser is still opened with the link built so far.
                                GoTo attSkip4
                            End Try

                            If Not internetHeader = "" Then

                                ' Header lines are split on carriage returns. A line such as
                                ' "JOBID: 42" splits on ":" and adds "&JBCID=42". RECID lines add
                                ' "&RECID=" in the same way. Only the text between the first and
                                ' second colon is used.
                                Dim headerLines() As String = internetHeader.Split(vbCr)
                                Dim headerLine As String
                                Dim headerParts() As String

                                For Each headerLine In headerLines
                                    If headerLine.Contains("JOBID") OrElse headerLine.Contains("RECID") Then
                                        headerParts = headerLine.Split(CChar(":"))
                                        If headerParts(0).Trim = "JOBID" Then
                                            atUrl = atUrl & "&JBCID=" & Uri.EscapeDataString(headerParts(1).Trim)
                                        ElseIf headerParts(0).Trim = "RECID" Then
                                            atUrl = atUrl & "&RECID=" & Uri.EscapeDataString(headerParts(1).Trim)
                                        End If

                                    End If
                                Next


                            End If

                        Catch ex As Exception
                            Addtrace("Error while getting headers - " & ex.Message)
                        End Try

attSkip4:
                        ' This is the same hidden-browser sequence as the content-2 path, now
                        ' using the enriched atUrl.
                        browserForm = New frmBrowser
                        browserForm.RedirectToUrl = atUrl
                        browserForm.Show()
                        browserForm.Visible = False
                        browserForm.NavigateBrowser()

                    Else
                        MsgBox("Please specify the URL in option dialog.", MsgBoxStyle.Information, "Zalmenia")
                        Exit Sub

                    End If
                Catch ex As Exception

                    MsgBox("Error occured while opening Browser. Please try again. " & vbNewLine & ex.Message, MsgBoxStyle.Information, "Zalmenia")
                    Addtrace("aUrl : " & HidePkey(msgId))
                End Try
            End If

        Catch ex As Exception
            Addtrace("Exception occurred while ActionButtonClick - " & ex.Message)
        Finally

            Try

                ' The progress form is closed on every path that reaches this Try, including early
                ' Exit Sub exits.
                progress.Close()

            Catch ex As Exception
                MessageBox.Show("Unble to open Zalmenia popup: " & ex.Message, "Zalmenia")
                Addtrace("ERR_ABORT_THRD: " & ex.Message)
            End Try
            If Not browserForm Is Nothing Then
                browserForm = Nothing
            End If
            ' Collects the failures recorded during the click into one message box, so several
            ' attachment errors produce a single dialog.
            Dim logMessage As String = ""
            If ifFldrErr = True Then
                logMessage = logMessage & "Error occured while checking for folder in server." & vbNewLine
            End If
            If chkattach = True OrElse ifAttErr Then
                logMessage = logMessage & "Error occured while getting attachments" & vbNewLine
            End If
            If ifUpldErr = True Then
                logMessage = logMessage & "Error occured while uploading attachments." & vbNewLine
            End If
            If Not logMessage = "" Then
                MessageBox.Show(logMessage, "Zalmenia")
            End If

            ' chkattach is a field, so it is reset here to avoid reporting this click's failures
            ' on the next one.
            ifFldrErr = False
            chkattach = False
            ifUpldErr = False

        End Try

    End Sub

    ''' <summary>
    ''' Writes the attachment names into a temporary PHP file and uploads it under theEntryId, then
    ''' deletes the file. Names have spaces turned into "_" and single quotes into "$$$". For
    ''' example, "my file.pdf" and "O'Neil.doc" give $atmnts='my_file.pdf^O$$$Neil.doc'. With no
    ''' attachments, an empty file is written and uploaded.
    ''' </summary>
    Private Function SendAttList(ByVal olMail As Outlook.MailItem, ByVal theEntryId As String) As String
        Dim filePath As String = tmpFldr & "\Zalmenia\atmt_details.php"
        Dim thetext As String = ""
        For Each Att As Outlook.Attachment In olMail.Attachments
            If thetext = "" Then
                thetext = "<?php" & vbNewLine & "$atmnts='" & Att.FileName.Replace(" ", "_").Replace("'", "$$$")
            Else
                thetext = thetext & "^" & Att.FileName.Replace(" ", "_").Replace("'", "$$$")
            End If
        Next

        If Not thetext = "" Then

            ' The closing quote and PHP end tag are added only when at least one name was written.
            thetext = thetext & "';" & vbNewLine & "?>"
        End If


        Try
            ' An old file is removed first because AppendAllText appends. If it cannot be removed,
            ' the method returns "" without uploading.
            If File.Exists(filePath) Then
                File.Delete(filePath)
            End If
        Catch ex As Exception
            MessageBox.Show("Unable to delete files from Temp. Please clean Temp Folder.", "Zalmenia")
            Return ""
        End Try

        File.AppendAllText(filePath, thetext)
        Dim uploadUrl As String = ""
        Dim web As New Net.WebClient
        Try
            If theSoket = "1" Then
                uploadUrl = "https://" & strUrl & "/zalmenia/outlook/file_upload.php?mailId=" & theEntryId

            Else
                uploadUrl = "http://" & strUrl & "/zalmenia/outlook/file_upload.php?mailId=" & theEntryId

            End If

            web.Headers.Add("Content-Type", "binary/octet-stream")
            ' The reply is read but not checked. Upload failures are only traced.
            Dim response As Byte() = web.UploadFile(uploadUrl, "POST", filePath)
            Dim outputAtt As String = System.Text.Encoding.UTF8.GetString(response, 0, response.Length).Trim()

        Catch ex As Exception
            Addtrace("ERROR OCCURED WHILE UPLOADING MAIL CONTENT : " & ex.Message)
        Finally
            Try
                If System.IO.File.Exists(filePath) Then
                    My.Computer.FileSystem.DeleteFile(filePath)
                End If
                web.Dispose()
            Catch ex As Exception
                Addtrace("Error while deleting file: " & ex.Message)
            End Try
        End Try

        ' Returns the path even though the Finally has already deleted the file.
        Return filePath


    End Function

    ''' <summary>
    ''' Builds PHP assignment lines for a mail's To and Cc addresses, received time and subject, for
    ''' the mail_details upload. To recipients use the address entry's address, and Cc recipients
    ''' use the recipient's own Address. On error it shows and traces the exception and returns the
    ''' lines built so far.
    ''' </summary>
    Private Function GetRecipientsFromMail(ByVal olMail As Outlook.MailItem) As String

        Dim Email_cc As String = ""
        Dim Email_to As String = ""
        Dim mailToCcStr As String = ""
        Dim Email_time As String = ""
        Dim Email_subj As String = ""
        Try
            With olMail.Recipients

                ' Outlook recipient collections are 1-based, so the loop runs from 1 to Count.
                For i = 1 To .Count

                    If .Item(i).Type = Outlook.OlMailRecipientType.olTo Then

                        Email_to += .Item(i).AddressEntry.Address & ";"
                    ElseIf .Item(i).Type = Outlook.OlMailRecipientType.olCC Then

                        Email_cc += .Item(i).Address & ";"

                    End If

                Next

                If Not Email_to = "" Then

                    ' Each address is followed by ";", so the trailing separator is cut. For
                    ' example, "r1;r2;" becomes "r1;r2", written as $email_to='r1;r2';.
                    If Email_to(Email_to.Length - 1) = ";" Then
                        Email_to = Email_to.Substring(0, Email_to.Length - 1)
                    End If
                    mailToCcStr = "$email_to='" & PhpQuote(Email_to) & "'; " & vbNewLine
                End If

                If Not Email_cc = "" Then
                    If Email_cc(Email_cc.Length - 1) = ";" Then
                        Email_cc = Email_cc.Substring(0, Email_cc.Length - 1)
                    End If
                    mailToCcStr &= "$email_cc='" & PhpQuote(Email_cc) & "'; " & vbNewLine
                End If

                ' The long-date "D" and short-time "t" formats follow the current culture. This
                ' value is not passed through PhpQuote.
                Dim dateStr As String = olMail.ReceivedTime.ToString("D")
                Dim timeStr As String = olMail.ReceivedTime.ToString("t")
                Email_time = dateStr & " " & timeStr & ";"
                mailToCcStr &= "$email_time='" & Email_time & "'; " & vbNewLine

                Dim mailsub As String = olMail.Subject
                Email_subj = mailsub
                ' Only the subject and the address lists are escaped with PhpQuote.
                mailToCcStr &= "$subject='" & PhpQuote(mailsub) & "';" & vbNewLine
            End With
        Catch ex As Exception
            MessageBox.Show("Error in GetRecipientsFromMail:" & ex.Message & vbNewLine & ex.StackTrace, "Zalmenia")
            Addtrace("Error in GetCcFromMail:" & ex.Message & vbNewLine & ex.StackTrace)
        End Try
        Return mailToCcStr
    End Function

    ''' <summary>
    ''' Builds RstrLink for an incoming mail with the given button id as apmid. The sender address
    ''' comes from Redemption and the display name and subject from the active item. The subject is
    ''' encoded with placeholder tokens, and the scheme comes from theSoket. RstrLink is cleared
    ''' first, so any failure leaves it empty for the caller's check.
    ''' </summary>
    Private Sub CreateLinkWithAtts(ByVal Ctlid As String)

        Dim emode As String = "IN"
        Dim apmid As String
        Dim theAddress As String = ""
        Dim theSenderName As String = ""
        Dim theSubject As String = ""
        Try
            ' Clearing the link up front lets ActionButtonClickIns treat "" as a failure after an
            ' exception or with no URL configured.
            RstrLink = ""
            apmid = ""
            Dim redSafeMail As Object
            redSafeMail = CreateObject("Redemption.SafeMailItem")
            redSafeMail.Item = CurrentInsp.CurrentItem
            Dim PR_SENT_REPRESENTING_EMAIL_ADDRESS As Integer = &H65001E
            theAddress = redSafeMail.Fields(PR_SENT_REPRESENTING_EMAIL_ADDRESS)

            With appInfo.OutlookApp.ActiveInspector.CurrentItem
                theSubject = .Subject
                theSenderName = .SenderName
            End With

            ' Special characters in the subject are replaced with fixed tokens in this order. None
            ' of the tokens contains a character replaced by a later step, so each character is
            ' mapped once. For example, "A&B (x)" becomes "A$*^B *@*x@*@".
            If theSubject.Contains("'") = True Then
                theSubject = theSubject.Replace("'", "/@$")
            End If
            If theSubject.Contains("#") = True Then
                theSubject = theSubject.Replace("#", "@*$")
            End If
            If theSubject.Contains("(") = True Then
                theSubject = theSubject.Replace("(", "*@*")
            End If
            If theSubject.Contains(")") = True Then
                theSubject = theSubject.Replace(")", "@*@")
            End If
            If theSubject.Contains("&") = True Then
                theSubject = theSubject.Replace("&", "$*^")
            End If
            If theSubject.Contains("#") = True Then
                theSubject = theSubject.Replace("#", "@*$")
            End If
            If theSubject.Contains("%") = True Then
                theSubject = theSubject.Replace("%", "@**$")
            End If
            If theSubject.Contains("+") = True Then
                theSubject = theSubject.Replace("+", "/$@")
            End If
            If theSubject.Contains("\") = True Then
                theSubject = theSubject.Replace("\", "$@*")
            End If
            If theSubject.Contains("""") = True Then
                theSubject = theSubject.Replace("""", "$qt$")
            End If
            ' Without a URL, RstrLink stays "", and the caller shows the "specify the URL"
            ' message.
            If Not strUrl Is Nothing AndAlso Not strUrl = "" Then
                If theSoket = "1" Then
                    ' The two branches differ only in the scheme. cmpcd, uname, pkey and the
                    ' sender name are URI-escaped, while the address and the tokenized subject are
                    ' inserted as they are.
                    RstrLink = "https://" & strUrl & strUrlFromXml & "emode=" & emode & "&cmpcd=" & Uri.EscapeDataString(cmpcd) & "&uname=" & Uri.EscapeDataString(uname) & "&pkey=" & Uri.EscapeDataString(pkey) & "&apmid=" & Ctlid & "&email=" & theAddress & "&sname=" & Uri.EscapeDataString(theSenderName) & "&subj=" & theSubject
                Else
                    RstrLink = "http://" & strUrl & strUrlFromXml & "emode=" & emode & "&cmpcd=" & Uri.EscapeDataString(cmpcd) & "&uname=" & Uri.EscapeDataString(uname) & "&pkey=" & Uri.EscapeDataString(pkey) & "&apmid=" & Ctlid & "&email=" & theAddress & "&sname=" & Uri.EscapeDataString(theSenderName) & "&subj=" & theSubject
                End If


            End If

        Catch ex As Exception
            ' The trace masks pkey in whatever part of the link was built before the failure.
            MsgBox("Exception occurred while creating link for Zalmenia. ", MsgBoxStyle.Exclamation)
            Addtrace("Exception occurred in CreateLinkWithAtts - " & ex.Message)
            Addtrace("CREATED LINK : " & HidePkey(RstrLink))
        Finally
        End Try

    End Sub

End Class
