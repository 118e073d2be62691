Imports System.Windows.Forms
Imports System.Xml
Imports System.Xml.XPath

''' <summary>
''' Keeps the credentials, server URL, profile and pop-up sizes in an XML settings file under
''' CUAppDATA, showing them in the form's controls and writing them back. Load fills the controls
''' from the file, decrypting the three credential fields with EncrKey. OK first confirms the
''' credentials through CheckUser, then rebuilds the file from the controls. Download Profiles saves
''' the same way and opens a hidden frmBrowser to fetch the profile list; it also sets populate so
''' the next ComboBox1 click reloads the list through PopulateProfiles. Shared module values such as
''' strURL, uname, pkey, cmpcd, PHeight, PWidth and SettingsChanged are set here for other code to
''' read.
''' </summary>
Public Class frmOptions
    ''' <summary>
    ''' 1 after a download has been started; ComboBox1_Click reloads the profile list once and then
    ''' resets it to 0.
    ''' </summary>
    Dim populate As Integer = 0
    ''' <summary>
    ''' Only when this is True does the OK handler write the chosen profile to the ribbon.
    ''' </summary>
    Dim profileChanged As Boolean = False
    Public myarr() As String
    Private Sub frmOptions_Load(ByVal sender As Object, ByVal e As System.EventArgs) Handles MyBase.Load
        Try
            profileChanged = False
            ' Index defaults are set before the file is read, so they remain when the file is
            ' missing or a size element is empty.
            frameWidthCombo.SelectedIndex = 2
            popupHeightCombo.SelectedIndex = 6
            popupWidthCombo.SelectedIndex = 6
            Dim doc As New XmlDocument
            If System.IO.File.Exists(CUAppDATA + "\Zalmenia\csaddin.xml") Then
                doc.Load(CUAppDATA + "\Zalmenia\csaddin.xml")
                ' Each field is decrypted only when its element has text; an empty element leaves
                ' its text box blank.
                If doc.SelectSingleNode("//user").InnerText <> "" Then
                    txtUserName.Text = Decrypt(doc.SelectSingleNode("//user").InnerText, EncrKey)
                End If
                If doc.SelectSingleNode("//Password").InnerText <> "" Then
                    txtPassword.Text = Decrypt(doc.SelectSingleNode("//Password").InnerText, EncrKey)
                End If
                If doc.SelectSingleNode("//CompanyID").InnerText <> "" Then
                    txtCompanyID.Text = Decrypt(doc.SelectSingleNode("//CompanyID").InnerText, EncrKey)
                End If
                If doc.SelectSingleNode("//URL").InnerText <> "" Then
                    txtZalmeniaURL.Text = doc.SelectSingleNode("//URL").InnerText
                End If
                If doc.SelectSingleNode("//FrameWidth").InnerText <> "" Then
                    frameWidthCombo.SelectedItem = doc.SelectSingleNode("//FrameWidth").InnerText
                Else
                    ' The default is written into the in-memory document only, and this document
                    ' is never saved, so the file itself is not changed here.
                    doc.SelectSingleNode("//FrameWidth").InnerText = "20"
                End If
                If doc.SelectSingleNode("//PopupHeight").InnerText <> "" Then
                    popupHeightCombo.SelectedItem = doc.SelectSingleNode("//PopupHeight").InnerText
                Else
                    doc.SelectSingleNode("//PopupHeight").InnerText = "800"
                End If
                If doc.SelectSingleNode("//PopupWidth").InnerText <> "" Then
                    popupWidthCombo.SelectedItem = doc.SelectSingleNode("//PopupWidth").InnerText
                Else
                    doc.SelectSingleNode("//PopupWidth").InnerText = "800"
                End If

                ' Profiles are loaded before the saved profile is selected, because SelectedItem
                ' can only match an item already in ComboBox1.
                If System.IO.File.Exists(CUAppDATA + "\Zalmenia\zalmenia_config.xml") Then
                    PopulateProfiles()
                End If

                If doc.SelectSingleNode("//Profile").InnerText <> "" Then
                    ' Selecting the saved profile can raise SelectedIndexChanged, which sets
                    ' profileChanged to True even though the user made no change.
                    ComboBox1.SelectedItem = doc.SelectSingleNode("//Profile").InnerText
                End If
            End If

            ' ComboBox1 is enabled only when all four fields are filled; otherwise the download
            ' button and ComboBox1 are disabled.
            If txtUserName.Text = "" OrElse txtPassword.Text = "" OrElse txtCompanyID.Text = "" OrElse txtZalmeniaURL.Text = "" Then
                DownloadProfilesBtn.Enabled = False
                ComboBox1.Enabled = False
            Else
                ComboBox1.Enabled = True
            End If
            doc = Nothing
        Catch ex As Exception
            Addtrace("Exception while getting values for option from registry - " & ex.Message)
            MsgBox("Exception while getting values for option from XML File - " & ex.Message, vbCritical Or vbSystemModal)
        End Try

    End Sub

    Private Sub OK_Button_Click(ByVal sender As System.Object, ByVal e As System.EventArgs) Handles OK_Button.Click

        Dim doc As New XmlDocument
        ' When DownloadProfilesBtn_Click calls this handler, it has already run CheckUser, so
        ' passing that button as sender avoids a second web request.
        If sender Is DownloadProfilesBtn OrElse CheckUser() Then
            Dim FrameWidth As Integer
            Dim PopupHeight As Integer
            Dim PopupWidth As Integer
            ' If nothing is selected, SelectedItem is Nothing, which compares equal to "" here, so
            ' the handler shows a message and returns before saving anything.
            If frameWidthCombo.SelectedItem <> "" AndAlso popupHeightCombo.SelectedItem <> "" AndAlso popupWidthCombo.SelectedItem <> "" Then
                FrameWidth = frameWidthCombo.SelectedItem
                PopupHeight = popupHeightCombo.SelectedItem
                PopupWidth = popupWidthCombo.SelectedItem
            Else
                MsgBox("Please enter valid values in Pop-up Settings", , "Zalmenia")
                Return
            End If
            Try
                ' The profile is written into the existing file, and the ribbon is refreshed, only
                ' when the profile changed and the host flags match. Errors are only traced, so
                ' the save below still runs.
                If profileChanged And (Core.appInfo.IsOffice2010 = True Or Core.appInfo.IsOffice2013 = True Or Core.appInfo.IsOffice2016 = True) And Core.appInfo.IsOutlook Then

                    doc.Load(CUAppDATA + "\Zalmenia\csaddin.xml")
                    doc.SelectSingleNode("//Profile").InnerText = ComboBox1.SelectedItem.ToString
                    doc.Save(CUAppDATA + "\Zalmenia\csaddin.xml")

                    Ribbon1.ProfileName = ComboBox1.SelectedItem.ToString
                    Ribbon1.ribbon.Invalidate()
                End If
                ' A fresh document is used so the rebuild below starts empty rather than from the
                ' file just loaded.
                doc = New XmlDocument
            Catch ex As Exception
                Addtrace("Error" + ex.Message)
            End Try
            Try
                If Not My.Computer.FileSystem.DirectoryExists(CUAppDATA + "\Zalmenia") Then
                    My.Computer.FileSystem.CreateDirectory(CUAppDATA + "\Zalmenia")
                End If
                ' The file is rebuilt entirely from the controls, so any element not created here
                ' is absent after the save.
                doc.LoadXml("<userdata> </userdata>")
                Dim USERNAME, USERKEY, COMPANY_ID, FW, PH, PW As XmlNode

                USERNAME = doc.CreateNode(XmlNodeType.Element, "user", "")

                USERNAME.InnerText = Encrypt(txtUserName.Text, EncrKey)

                USERKEY = doc.CreateNode(XmlNodeType.Element, "Password", "")
                USERKEY.InnerText = Encrypt(txtPassword.Text, EncrKey)

                COMPANY_ID = doc.CreateNode(XmlNodeType.Element, "CompanyID", "")
                COMPANY_ID.InnerText = Encrypt(txtCompanyID.Text, EncrKey)
                Dim LOGIN_URL As XmlNode
                LOGIN_URL = doc.CreateNode(XmlNodeType.Element, "URL", "")
                LOGIN_URL.InnerText = txtZalmeniaURL.Text

                Dim OUTLOOK_PROFILE As XmlNode
                OUTLOOK_PROFILE = doc.CreateNode(XmlNodeType.Element, "Profile", "")
                ' With no selection the Profile element stays empty, which Load treats as no saved
                ' profile.
                If ComboBox1.Items.Count > 0 And ComboBox1.SelectedIndex >= 0 Then
                    OUTLOOK_PROFILE.InnerText = ComboBox1.SelectedItem
                End If
                FW = doc.CreateNode(XmlNodeType.Element, "FrameWidth", "")
                FW.InnerText = frameWidthCombo.SelectedItem
                PH = doc.CreateNode(XmlNodeType.Element, "PopupHeight", "")
                PH.InnerText = popupHeightCombo.SelectedItem
                PW = doc.CreateNode(XmlNodeType.Element, "PopupWidth", "")
                PW.InnerText = popupWidthCombo.SelectedItem

                Dim root As XmlElement = doc.DocumentElement
                root.AppendChild(USERNAME)
                root.AppendChild(USERKEY)
                root.AppendChild(COMPANY_ID)
                root.AppendChild(LOGIN_URL)
                root.AppendChild(OUTLOOK_PROFILE)
                root.AppendChild(FW)
                root.AppendChild(PH)
                root.AppendChild(PW)
                doc.Save(CUAppDATA + "\Zalmenia\csaddin.xml")
                DownloadProfilesBtn.Enabled = True

                ' Plain-text credentials are copied into shared variables for other code; only the
                ' file holds the encrypted forms.
                uname = txtUserName.Text
                pkey = txtPassword.Text
                cmpcd = txtCompanyID.Text

                mdlZalmenia.FrameWidth = frameWidthCombo.SelectedItem
                SettingsChanged = 1
                PHeight = popupHeightCombo.SelectedItem
                PWidth = popupWidthCombo.SelectedItem

                ' Only the OK button closes the dialog; when called from the download button, the
                ' form stays open.
                If sender Is OK_Button Then
                    DialogResult = Windows.Forms.DialogResult.OK
                    Close()
                End If

            Catch ex As Exception
                Addtrace("Exception while saving user credentials in XML File(OK BUTTON) - " & ex.Message)
                MsgBox("Exception while saving the user credentials" & ex.StackTrace)
            Finally
                doc = Nothing
            End Try
        Else
            MessageBox.Show("Please enter valid credentials", "Zalmenia")
        End If

    End Sub

    Private Sub Cancel_Button_Click(ByVal sender As System.Object, ByVal e As System.EventArgs) Handles Cancel_Button.Click
        DialogResult = Windows.Forms.DialogResult.Cancel
        Close()
    End Sub

    ''' <summary>
    ''' Verifies the credentials, saves through the OK handler, then builds the download URL from
    ''' the shared values and starts the download in a hidden browser form.
    ''' </summary>
    Private Sub DownloadProfilesBtn_Click(ByVal sender As System.Object, ByVal e As System.EventArgs) Handles DownloadProfilesBtn.Click


        If CheckUser() Then
            ' Passing the download button as sender makes the OK handler skip CheckUser and keeps
            ' the form open.
            OK_Button_Click(sender, e)
            If txtUserName.Text = "" OrElse txtPassword.Text = "" OrElse txtCompanyID.Text = "" OrElse txtZalmeniaURL.Text = "" Then
                MessageBox.Show("Please provide valid credentials and try again")
            Else
                uname = txtUserName.Text
                pkey = txtPassword.Text
                cmpcd = txtCompanyID.Text

                Dim ConfigDownloadURL As String = ""
                Try
                    'to check whether url is set
                    If strUrl = "" OrElse strUrlFromXml = "" Then
                        MessageBox.Show("Please provide valid login credentials in Options")
                        Exit Sub
                    Else
                        ConfigDownloadURL = If(sec_soket = "1", "https://", "http://") & strUrl & strUrlFromXml & "emode=XML" & "&cmpcd=" & Uri.EscapeDataString(cmpcd) & "&uname=" & Uri.EscapeDataString(uname) & "&pkey=" & Uri.EscapeDataString(pkey) & "&olk_profile=1"
                    End If
                    DownloadXmlFile = 1

                    ' The browser form is shown and then hidden at once; track receives this form.
                    Dim frm As frmBrowser = New frmBrowser()
                    frm.NavToXmlPage(ConfigDownloadURL)
                    frm.track(Me)
                    frm.Show()
                    frm.Visible = False
                    SettingsChanged = 1
                Catch ex As Exception
                    MessageBox.Show("Error occured while downloading XML file . ")
                    Addtrace("ConfDwnld URL : " & "http://" & strUrl & strUrlFromXml)
                    Addtrace("Error occured while downloading XML file - " & ex.Message)
                    Exit Sub
                Finally
                End Try
                ' Reached only when no exception occurred, so a failed attempt does not trigger a
                ' reload on the next combo click.
                populate = 1
            End If


        Else
            MessageBox.Show("Please Enter valid Credentials.", "Zalmenia")
        End If
    End Sub
    ''' <summary>
    ''' Adds the second attribute's value of each profile element (under outlookProfiles) that has
    ''' child nodes. It appends without clearing, so ComboBox1_Click clears first. When the config
    ''' file is missing, ComboBox1 is disabled instead.
    ''' </summary>
    Public Sub PopulateProfiles()

        If System.IO.File.Exists(CUAppDATA + "\Zalmenia\zalmenia_config.xml") Then
            Dim doc As New XmlDocument()
            Try
                doc.Load(CUAppDATA + "\Zalmenia\zalmenia_config.xml")
                Dim nodelist As XmlNodeList = doc.SelectNodes("//outlookProfiles/profile")
                For Each node As XmlNode In nodelist
                    If node.ChildNodes.Count > 0 Then

                        ' Attributes(1) is the second attribute by position. A profile with fewer
                        ' attributes throws, which ends the loop and keeps the items already
                        ' added.
                        ComboBox1.Items.Add(node.Attributes(1).Value)
                    End If
                Next
            Catch ex As Exception
                MessageBox.Show("Couldn't populate profiles." & vbNewLine & ex.Message, "Zalmenia")
                Addtrace("ERR_POPULATE_PROFILES: " & ex.Message)
            Finally
                doc = Nothing
            End Try
        Else
            ComboBox1.Enabled = False
        End If

    End Sub

    ''' <summary>
    ''' Accepts digits and backspace until the box holds 3 characters; after that only backspace
    ''' passes. Example: with "80" typed, "0" is accepted to give "800", and a further digit is
    ''' rejected. Length is checked without regard to any selection, so a full box cannot be
    ''' overwritten by typing.
    ''' </summary>
    Private Sub AllowOnlyNumbers(ByVal sender As Object, ByVal e As KeyPressEventArgs)

        If sender.Text.Length < 3 Then
            If Char.IsNumber(e.KeyChar) Or e.KeyChar = vbBack Then
                e.Handled = False
            Else
                e.Handled = True
            End If
        Else
            If e.KeyChar <> vbBack Then
                e.Handled = True
            End If
        End If

    End Sub

    ''' <summary>
    ''' Runs after every key or mouse release in the four fields, so the download button and
    ''' ComboBox1 follow whether all of them are filled.
    ''' </summary>
    Private Sub ValidateOptionsForm() Handles txtUserName.MouseUp, txtUserName.KeyUp, txtPassword.MouseUp, txtPassword.KeyUp, txtCompanyID.MouseUp, txtCompanyID.KeyUp, txtZalmeniaURL.MouseUp, txtZalmeniaURL.KeyUp
        If txtZalmeniaURL.Text = "" OrElse txtUserName.Text = "" OrElse txtPassword.Text = "" OrElse txtCompanyID.Text = "" Then
            DownloadProfilesBtn.Enabled = False
            ComboBox1.Enabled = False
        Else
            DownloadProfilesBtn.Enabled = True
            ComboBox1.Enabled = True
        End If
    End Sub

    Private Sub ComboBox1_Click(ByVal sender As Object, ByVal e As System.EventArgs) Handles ComboBox1.Click
        ' Reloads the list only on the first click after a download started, then selects the
        ' first profile if there is one.
        If populate = 1 Then
            ComboBox1.Items.Clear()
            PopulateProfiles()
            populate = 0
            If ComboBox1.Items.Count > 0 Then
                ComboBox1.SelectedIndex = 0
            End If
        End If
    End Sub
    ''' <summary>
    ''' Strips a leading scheme from the URL text into the shared strURL, then calls the
    ''' account-check page with the escaped credentials. It returns True only when the response is
    ''' exactly "1"; any exception returns False. The scheme used comes from sec_soket, not from the
    ''' text entered.
    ''' </summary>
    Public Function CheckUser() As Boolean
        Dim result As String = ""
        Dim checkUrl As String
        Dim wc As New System.Net.WebClient()

        strURL = Me.txtZalmeniaURL.Text
        If strURL.Length > 7 Then
            If strURL.Substring(0, 7) = "http://" Then
                strURL = (Me.txtZalmeniaURL.Text).Substring(7, strURL.Length - 7) 'to remove 'http://'
            ElseIf strURL.StartsWith("https://") Then
                strURL = strURL.Substring(8) 'to remove 'https://'
            End If
        End If

        Try
            checkUrl = If(sec_soket = "1", "https://", "http://") & strURL & "/zalmenia/outlook/file_upload.php?accountCheck=1&userAccount=1" & "&user=" & Uri.EscapeDataString(Me.txtUserName.Text) & "&okey=" & Uri.EscapeDataString(Me.txtPassword.Text) & "&cmpcd=" & Uri.EscapeDataString(Me.txtCompanyID.Text)
            wc.Headers.Add("Content-Type", "text/html")
            result = wc.DownloadString(checkUrl)
        Catch ex As Exception
            Addtrace("Output from CheckUser: " & result)
            Addtrace("Error in ChkUsr: " & ex.Message & ex.StackTrace)
            Return False
        Finally
            wc.Dispose()
        End Try
        If result = "1" Then
            Return True
        Else
            Return False
        End If

    End Function

    Private Sub Version_Click(ByVal sender As System.Object, ByVal e As System.EventArgs) Handles Version.Click
        Core.Upgrade()
    End Sub

    Private Sub ComboBox1_SelectedIndexChanged(ByVal sender As Object, ByVal e As EventArgs) Handles ComboBox1.SelectedIndexChanged
        ' Set on every index change, including changes made in code during Load and
        ' ComboBox1_Click.
        profileChanged = True
    End Sub
End Class
