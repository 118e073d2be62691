Imports System.Xml
Imports System.IO
Public Class frmOptions
    Dim populate As Integer = 0
    Private Sub frmOptions_Load(ByVal sender As System.Object, ByVal e As System.EventArgs) Handles Me.Load
        Try
            frameWidthCombo.SelectedIndex = 2
            popupHeightCombo.SelectedIndex = 6
            popupWidthCombo.SelectedIndex = 6
            Dim xDoc As New XmlDocument()
            xDoc.XmlResolver = Nothing
            If File.Exists(mdlZalmenia.CUAppDATA & "\Zalmenia\csaddin.xml") Then
                xDoc.Load(mdlZalmenia.CUAppDATA & "\Zalmenia\csaddin.xml")
                If xDoc.SelectSingleNode("//user").InnerText <> "" Then
                    txtUserName.Text = Decrypt(xDoc.SelectSingleNode("//user").InnerText, "<encryption-key>")
                End If
                If xDoc.SelectSingleNode("//Password").InnerText <> "" Then
                    txtPassword.Text = Decrypt(xDoc.SelectSingleNode("//Password").InnerText, "<encryption-key>")
                End If
                If xDoc.SelectSingleNode("//CompanyID").InnerText <> "" Then
                    txtCompanyID.Text = Decrypt(xDoc.SelectSingleNode("//CompanyID").InnerText, "<encryption-key>")
                End If
                If xDoc.SelectSingleNode("//URL").InnerText <> "" Then
                    txtZalmeniaURL.Text = xDoc.SelectSingleNode("//URL").InnerText
                End If
                If xDoc.SelectSingleNode("//FrameWidth").InnerText <> "" Then
                    frameWidthCombo.SelectedItem = xDoc.SelectSingleNode("//FrameWidth").InnerText
                Else
                    xDoc.SelectSingleNode("//FrameWidth").InnerText = "20"
                End If
                If xDoc.SelectSingleNode("//PopupHeight").InnerText <> "" Then
                    popupHeightCombo.SelectedItem = xDoc.SelectSingleNode("//PopupHeight").InnerText
                Else
                    xDoc.SelectSingleNode("//PopupHeight").InnerText = "800"
                End If
                If xDoc.SelectSingleNode("//PopupWidth").InnerText <> "" Then
                    popupWidthCombo.SelectedItem = xDoc.SelectSingleNode("//PopupWidth").InnerText
                Else
                    xDoc.SelectSingleNode("//PopupWidth").InnerText = "800"
                End If
                If File.Exists(mdlZalmenia.CUAppDATA & "\Zalmenia\zalmenia_config.xml") Then
                    PopulateProfiles()
                End If
                If Not xDoc.SelectSingleNode("//Profile").InnerText = "" Then
                    ComboBox1.SelectedItem = xDoc.SelectSingleNode("//Profile").InnerText
                End If
            End If
            If txtUserName.Text = "" OrElse txtPassword.Text = "" OrElse txtCompanyID.Text = "" OrElse txtZalmeniaURL.Text = "" Then
                DownloadProfilesBtn.Enabled = False
                ComboBox1.Enabled = False
            Else
                ComboBox1.Enabled = True
            End If

            xDoc = Nothing
        Catch ex As Exception
            MessageBox.Show("Exception while getting values for option from XML File - " + ex.Message, "Zalmenia")
        End Try
    End Sub

    Private Sub OK_Button_Click(ByVal sender As System.Object, ByVal e As System.EventArgs) Handles OK_Button.Click
        If CheckUser() Then
            Dim frmWidth As Integer
            Dim popupHeightValue As Integer
            Dim popupWidthValue As Integer
            If frameWidthCombo.SelectedItem <> "" OrElse popupHeightCombo.SelectedItem <> "" OrElse popupWidthCombo.SelectedItem <> "" Then
                frmWidth = CInt(frameWidthCombo.SelectedItem)
                popupHeightValue = CInt(popupHeightCombo.SelectedItem)
                popupWidthValue = CInt(popupWidthCombo.SelectedItem)
            Else
                MessageBox.Show("Please enter valid values in Pop-up Settings", "Zalmenia")
                Exit Sub
            End If
            Dim xDoc As New XmlDocument
            Try

                If Not My.Computer.FileSystem.DirectoryExists(mdlZalmenia.CUAppDATA & "\Zalmenia") Then
                    My.Computer.FileSystem.CreateDirectory(mdlZalmenia.CUAppDATA & "\Zalmenia")
                End If

                'Add all the records to XML file.
                xDoc.LoadXml("<userdata> </userdata>")
                Dim userNode As XmlNode = xDoc.CreateNode(XmlNodeType.Element, "user", "")
                Dim x As String = txtUserName.Text
                userNode.InnerText = Encrypt(x, EncrKey)

                Dim pwdNode As XmlNode = xDoc.CreateNode(XmlNodeType.Element, "Password", "")
                Dim y As String = txtPassword.Text
                pwdNode.InnerText = Encrypt(y, EncrKey)

                Dim cmpcNode As XmlNode = xDoc.CreateNode(XmlNodeType.Element, "CompanyID", "")
                Dim c As String = txtCompanyID.Text
                cmpcNode.InnerText = Encrypt(c, EncrKey)

                Dim urlNode As XmlNode = xDoc.CreateNode(XmlNodeType.Element, "URL", "")
                urlNode.InnerText = txtZalmeniaURL.Text

                Dim profileNode As XmlNode = xDoc.CreateNode(XmlNodeType.Element, "Profile", "")
                If ComboBox1.Items.Count > 0 And ComboBox1.SelectedIndex >= 0 Then
                    profileNode.InnerText = CStr(ComboBox1.SelectedItem)
                End If

                Dim frameWidthNode As XmlNode = xDoc.CreateNode(XmlNodeType.Element, "FrameWidth", "")
                frameWidthNode.InnerText = CStr(frameWidthCombo.SelectedItem)

                Dim PopupHeightNode As XmlNode = xDoc.CreateNode(XmlNodeType.Element, "PopupHeight", "")
                PopupHeightNode.InnerText = CStr(popupHeightCombo.SelectedItem)

                Dim PopupWidthNode As XmlNode = xDoc.CreateNode(XmlNodeType.Element, "PopupWidth", "")
                PopupWidthNode.InnerText = CStr(popupWidthCombo.SelectedItem)

                Dim element As XmlElement = CType(xDoc.DocumentElement, XmlElement)
                element.AppendChild(userNode)
                element.AppendChild(pwdNode)
                element.AppendChild(cmpcNode)
                element.AppendChild(urlNode)
                element.AppendChild(profileNode)
                element.AppendChild(frameWidthNode)
                element.AppendChild(PopupHeightNode)
                element.AppendChild(PopupWidthNode)

                xDoc.Save(mdlZalmenia.CUAppDATA & "\Zalmenia\csaddin.xml")
                DownloadProfilesBtn.Enabled = True
                uname = txtUserName.Text
                pkey = txtPassword.Text
                cmpcd = txtCompanyID.Text
                FrameWidth = CStr(frameWidthCombo.SelectedItem)
                PHeight = CStr(popupHeightCombo.SelectedItem)
                PWidth = CStr(popupWidthCombo.SelectedItem)
                MessageBox.Show("Please restart Outlook for the changes to take effect.", "Zalmenia")
                Me.DialogResult = Windows.Forms.DialogResult.OK
                Me.Close()
            Catch ex As Exception
                MessageBox.Show("Exception while saving the user credentials" + ex.StackTrace)
                Addtrace("Err while FrmOk: " + ex.Message)
            Finally
                xDoc = Nothing
            End Try
        Else
            MessageBox.Show("Please enter valid credentials", "Zalmenia")
        End If
    End Sub

    Private Sub Cancel_Button_Click(ByVal sender As System.Object, ByVal e As System.EventArgs) Handles Cancel_Button.Click
        Me.DialogResult = Windows.Forms.DialogResult.Cancel
        Me.Close()
    End Sub

    '---PURPOSE: Download Profile xmls and save to appdata.---
    Private Sub DownloadProfilesBtn_Click(ByVal sender As System.Object, ByVal e As System.EventArgs) Handles DownloadProfilesBtn.Click
        If CheckUser() Then
            If txtUserName.Text = "" OrElse txtPassword.Text = "" OrElse txtCompanyID.Text = "" OrElse txtZalmeniaURL.Text = "" Then
                MessageBox.Show("Please provide valid credentials and try again")
            Else
                uname = txtUserName.Text
                pkey = txtPassword.Text
                cmpcd = txtCompanyID.Text
                Dim accessUrl As String = ""
                Dim strLoad As String
                Try
                    If strUrl = "" Then
                        MessageBox.Show("Please provide valid login credentials in Options")
                        Exit Sub
                    Else
                        accessUrl = "http://" & strUrl & strUrlFromXml & "emode=XML&cmpcd=" & cmpcd & "&uname=" & uname & "&pkey=" & pkey & "&olk_profile=1"
                        Dim wClient As New Net.WebClient
                        wClient.Headers.Add("Content-Type", "text/html")
                        strLoad = wClient.DownloadString(accessUrl).Replace("&amp;amp;", "and")
                        If Not strLoad.Contains("<config>") Then
                            MessageBox.Show("You have entered wrong credentials in Options. XML not downloaded.")
                        Else
                            Using fs As FileStream = File.Create(CUAppDATA & "\Zalmenia\" & "zalmenia_config.xml")
                                Using sw As New StreamWriter(fs)
                                    sw.Write(strLoad)
                                    sw.Close()
                                End Using
                                fs.Close()
                            End Using
                            MsgBox("Outlook Profiles downloaded successfully.", MsgBoxStyle.Information, "Zalmenia")
                        End If
                    End If
                Catch ex As Exception
                    MessageBox.Show("Error occured while downloading XML file." & vbNewLine & "Details: " & ex.Message, "Zalmenia")
                    Exit Sub
                End Try
                populate = 1
            End If
        Else
            MessageBox.Show("Please Enter valid Credentials.", "Zalmenia")
        End If
    End Sub

    Private Sub AllowOnlyNumbers(ByVal sender As Object, ByVal e As KeyPressEventArgs)
        If sender.Text.Length < 3 Then
            If Char.IsNumber(e.KeyChar) Or e.KeyChar = vbBack Then
                e.Handled = False
            Else
                e.Handled = True 'If user enters non numeric character then it won't display the character on the key
            End If
        Else
            If e.KeyChar <> vbBack Then
                e.Handled = True
            End If
        End If
    End Sub

    Private Sub ValidateOptionsForm()
        If txtZalmeniaURL.Text = "" OrElse txtUserName.Text = "" OrElse txtPassword.Text = "" OrElse txtCompanyID.Text = "" Then
            DownloadProfilesBtn.Enabled = False
            ComboBox1.Enabled = False
        Else
            DownloadProfilesBtn.Enabled = True
            ComboBox1.Enabled = True
        End If
    End Sub
    Private Sub ComboBox1_Click(ByVal sender As Object, ByVal e As System.EventArgs) Handles ComboBox1.Click
        If populate = 1 Then
            ComboBox1.Items.Clear()
            PopulateProfiles()
            populate = 0
            If ComboBox1.Items.Count > 1 Then
                ComboBox1.SelectedIndex = 0
            End If
            populate = 0
        End If
    End Sub
    Private Function CheckUser() As Boolean
        Dim result As String = ""
        Dim wclient As New Net.WebClient
        Dim strUrl As String = Me.txtZalmeniaURL.Text
        mdlZalmenia.strUrl = strUrl
        If strUrl.Length > 7 Then
            If mdlZalmenia.strUrl.Substring(0, 7) = "http://" Then
                mdlZalmenia.strUrl = strUrl.Substring(7, strUrl.Length - 7)
            End If
        End If
        Dim WebPAge As String
        Try
            WebPAge = "http://" & mdlZalmenia.strUrl & "/zalmenia/outlook/file_upload.php?accountCheck=1&userAccount=1" & "&user=" & Me.txtUserName.Text & "&okey=" & Me.txtPassword.Text & "&cmpcd=" & Me.txtCompanyID.Text
            wclient.Headers.Add("Content-Type", "text/html")
            result = wclient.DownloadString(WebPAge)
        Catch ex As Exception
            MessageBox.Show("Error in ChkUsr: " & ex.Message & ex.StackTrace, "Zalmenia")
            Addtrace("Error in ChkUsr: " & ex.Message & ex.StackTrace)
            Return False
        End Try
        If result = "1" Then
            Return True
        Else
            Return False
        End If
    End Function

    Private Sub PopulateProfiles()
        If IO.File.Exists(CUAppDATA & "\Zalmenia\zalmenia_config.xml") Then
            Dim proDoc As New XmlDocument
            proDoc.XmlResolver = Nothing
            Try
                proDoc.Load(CUAppDATA & "\Zalmenia\zalmenia_config.xml")
                Dim profNodes As XmlNodeList = proDoc.SelectNodes("//outlookProfiles/profile")

                For Each xN As XmlNode In profNodes
                    If xN.ChildNodes.Count > 0 Then
                        ComboBox1.Items.Add(xN.Attributes(1).Value)
                    End If
                Next
            Catch ex As Exception
                MessageBox.Show("Couldn't populate profiles." & vbNewLine & ex.Message, "Zalmenia")
            Finally
                proDoc = Nothing
            End Try
        Else
            ComboBox1.Enabled = False
        End If
    End Sub


    Private Sub txtUserName_MouseUp(ByVal sender As Object, ByVal e As System.Windows.Forms.MouseEventArgs) Handles txtUserName.MouseUp
        ValidateOptionsForm()
    End Sub

    Private Sub txtUserName_KeyUp(ByVal sender As Object, ByVal e As System.Windows.Forms.KeyEventArgs) Handles txtUserName.KeyUp
        ValidateOptionsForm()
    End Sub

    Private Sub txtPassword_MouseUp(ByVal sender As Object, ByVal e As System.Windows.Forms.MouseEventArgs) Handles txtPassword.MouseUp
        ValidateOptionsForm()
    End Sub

    Private Sub txtPassword_KeyUp(ByVal sender As Object, ByVal e As System.Windows.Forms.KeyEventArgs) Handles txtPassword.KeyUp
        ValidateOptionsForm()
    End Sub

    Private Sub txtCompanyID_MouseUp(ByVal sender As Object, ByVal e As System.Windows.Forms.MouseEventArgs) Handles txtCompanyID.MouseUp
        ValidateOptionsForm()
    End Sub
    Private Sub txtCompanyID_KeyUp(ByVal sender As Object, ByVal e As System.Windows.Forms.KeyEventArgs) Handles txtCompanyID.KeyUp
        ValidateOptionsForm()
    End Sub

    Private Sub txtZalmeniaURL_MouseUp(ByVal sender As Object, ByVal e As System.Windows.Forms.MouseEventArgs) Handles txtZalmeniaURL.MouseUp
        ValidateOptionsForm()
    End Sub
    Private Sub txtZalmeniaURL_KeyUp(ByVal sender As Object, ByVal e As System.Windows.Forms.KeyEventArgs) Handles txtZalmeniaURL.KeyUp
        ValidateOptionsForm()
    End Sub

End Class
