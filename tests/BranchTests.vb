Imports Outlook = Microsoft.Office.Interop.Outlook

' The branches and error paths the jobs rest on.
Public Class BranchTests

    ''' <summary>
    ''' Tags join a button id and its content value with a colon, as in the Sales profile of
    ''' Harness.Profiles. Here 12 is Quick Note with content 0 and 13 is Open Record with content 2.
    ''' The test checks that content 0 uploads the body while content 2 only opens the record page.
    ''' </summary>
    <Fact> Public Sub ActionButton_Content0_UploadsBodyWithoutDetails_Content2_OpensRecordPageWithoutUpload()
        Run(Sub()
                Config() : Account()
                Dim o As New Olk()
                Dim m0 As Outlook.MailItem = o.Mail(), m2 As Outlook.MailItem = o.Mail()
                o.Start().Act(m0, "12:0")
                Assert.Empty(Said)
                Dim up = Uploaded(m0)
                ' Sorting the keys makes the check independent of the order Directory.GetFiles
                ' returns. Content 0 leaves exactly these two files on the server, and no
                ' mail_details.php.
                Assert.Equal({"atmt_details.php", "message.html"}, up.Keys.OrderBy(Function(k) k))
                Assert.Contains("<p>Hello Bob</p>", up("message.html"))
                Dim link As String = PopupLink()
                Assert.Contains("&apmid=12&", link)
                ' JBCID 77 and RECID 88 come from the JOBID and RECID header lines that Olk.Mail
                ' stores in the mail's property.
                Assert.Contains("&cntFlag=0&JBCID=77&RECID=88", link)
                ' The content 0 link has no frameWidth, while the content 1 link in the next test
                ' carries frameWidth=40 from the FrameWidth that Account writes.
                Assert.DoesNotContain("frameWidth", link)
                o.Act(m2, "13:2")
                Assert.Equal("http://127.0.0.1:" & Port & "/zalmenia/outlook/email_in.php?emode=IN&cmpcd=100&uname=demo&pkey=secret&apmid=13&cntFlag=2&emailid=ann@client.example", PopupLink())
                Assert.Empty(Uploaded(m2))
                ' server.log records every request's path and query, so the absence of the EntryID
                ' shows that no request named this mail.
                Assert.DoesNotContain(m2.EntryID, ServerLog())
            End Sub)
    End Sub

    <Fact> Public Sub ActionButton_MailAlreadyOnServer_OpensPageWithoutSendingAgain()
        Run(Sub()
                Config() : Account()
                Dim o As New Olk()
                Dim m As Outlook.MailItem = o.Mail(atts:={"quote.pdf"})
                o.Start().Act(m, "11:1")
                ' Counts log lines after the first send. Each request adds one line ending in
                ' vbLf, so Split also yields one trailing empty entry.
                Dim before As Integer = ServerLog().Split(vbLf).Length
                ' Disposing the first page window means PopupLink, which takes the last open
                ' frmBrowser, reads the window opened by the second click.
                Application.OpenForms.OfType(Of LanteRa.frmBrowser)().Single().Dispose()
                o.Act(m, "11:1")
                Assert.Empty(Said)
                ' Only one more request reaches the server on the second click, so none of the
                ' mail's files are uploaded again.
                Assert.Equal(before + 1, ServerLog().Split(vbLf).Length)
                Assert.Contains("&mailId=" & m.EntryID & "&cntFlag=1&frameWidth=40&JBCID=77", PopupLink())
            End Sub)
    End Sub

    <Fact> Public Sub ActionButton_ReadMailWindowWhileOtherMailSelected_SendsOpenedMail_HttpsUrlInSettings()
        Run(Sub()
                Config() : Account("https://127.0.0.1:" & Port)
                Dim o As New Olk()
                Dim m As Outlook.MailItem = o.Mail(), other As Outlook.MailItem = o.Mail()
                ' The other mail gets a different subject and sender, so the checks below show
                ' which mail was sent.
                other.Subject = "Other" : other.SenderName = "Bo Ek" : other.Save()
                o.Start()
                o.Expl.AddToSelection(other)
                m.Display()
                ' The control's context is the opened mail's inspector, not the explorer, whose
                ' selection holds the other mail.
                o.Ribbon.ActionButtonClick(New Ctl("11:1", m.GetInspector))
                Assert.Empty(Said)
                Assert.Contains("$subject='Offer 7'", Uploaded(m)("mail_details.php"))
                ' Settings hold an https URL, yet both the upload and the link go over plain http,
                ' which is all the stub server speaks.
                Assert.StartsWith("http://127.0.0.1:" & Port & "/", PopupLink())
                ' The sender name is URL-encoded (space as %20) while the subject's space is left
                ' as it is.
                Assert.Contains("&sname=Ann%20Lee&subj=Offer 7&", PopupLink())
            End Sub)
    End Sub

    ''' <summary>
    ''' No Config or Account call is made here, so no settings exist and the URL is empty.
    ''' </summary>
    <Fact> Public Sub ActionButton_RefusesReportAndEmptyUrl_WithoutServerCall()
        Run(Sub()
                Dim o As New Olk()
                Dim ndr As Outlook.MailItem = o.Mail("REPORT.IPM.Note.NDR"), m As Outlook.MailItem = o.Mail()
                o.Start().Act(ndr, "11:1")
                o.Act(m, "11:1")
                ' Said keeps message boxes in order: the report mail is refused for its message
                ' class, then the normal mail for the empty URL.
                Assert.Equal({"Processing this email is not allowed. This is not standard email message.", "URL in Options should not be empty."}, Said)
                ' The server creates server.log on its first request, so an empty result means no
                ' request was made.
                Assert.Equal("", ServerLog())
                Assert.Null(PopupLink())
            End Sub)
    End Sub

    <Fact> Public Sub ActionButton_ServerUnreachable_ReportsFolderCheckError()
        Run(Sub()
                ' FreePort stops its listener before returning, so nothing listens on this port
                ' and every connection to it fails.
                Config() : Account("127.0.0.1:" & FreePort())
                Dim o As New Olk()
                Dim m As Outlook.MailItem = o.Mail(atts:={"quote.pdf"})
                o.Start().Act(m, "11:1")
                ' The first message is not checked. The second, the folder check error, ends with
                ' vbCrLf.
                Assert.Equal(2, Said.Count)
                Assert.Equal("Error occured while checking for folder in server." & vbCrLf, Said(1))
                Assert.Null(PopupLink())
            End Sub)
    End Sub

    <Fact> Public Sub ActionButton_AttachmentFileLeftOpen_AsksToCloseItAndSendsTheOthers()
        Run(Sub()
                Config() : Account()
                Dim o As New Olk()
                Dim m As Outlook.MailItem = o.Mail(atts:={"quote.pdf", "price list.xls"})
                o.Start()
                ' Holding Tmp/quote.pdf with FileShare.None keeps the add-in from writing that
                ' attachment there while Act runs.
                Using held As New FileStream(Tmp & "/quote.pdf", FileMode.Create, FileAccess.ReadWrite, FileShare.None)
                    o.Act(m, "11:1")
                End Using
                Assert.Equal({"Please close file - ""quote.pdf"" before proceed."}, Said)
                Dim up = Uploaded(m)
                Assert.False(up.ContainsKey("quote.pdf"))
                ' The space in "price list.xls" becomes an underscore in the stored name. The
                ' content is what Olk.Mail wrote.
                Assert.Equal("data of price list.xls", up("price_list.xls"))
                Assert.Contains("&mailId=" & m.EntryID, PopupLink())
            End Sub)
    End Sub

    <Fact> Public Sub Settings_WrongAccount_RefusedOnOkAndOnDownloadProfiles()
        Run(Sub()
                Account(pass:="wrong")
                ' Both files are read before the dialog opens, to show that neither OK nor
                ' Download Profiles changes them for an account the server refuses.
                Dim saved As String = File.ReadAllText(Home & "/csaddin.xml")
                Dim o As Olk = New Olk().Start()
                Dim config As String = File.ReadAllText(Home & "/zalmenia_config.xml")
                ' Harness.Answer hands the settings dialog to OnForm. Returning True keeps Answer
                ' from closing it, and the timer still answers the message boxes that each click
                ' raises.
                OnForm = Function(f)
                             Find(Of Button)(f, "OK_Button").PerformClick()
                             Find(Of Button)(f, "DownloadProfilesBtn").PerformClick()
                             Find(Of Button)(f, "Cancel_Button").PerformClick()
                             Return True
                         End Function
                o.Ribbon.OnSettingsBtn(New Ctl("", o.Expl, "Settings"))
                ' The two texts differ in case: the first comes from OK and the second from
                ' Download Profiles.
                Assert.Equal({"Please enter valid credentials", "Please Enter valid Credentials."}, Said)
                Assert.Equal(saved, File.ReadAllText(Home & "/csaddin.xml"))
                Assert.Equal(config, File.ReadAllText(Home & "/zalmenia_config.xml"))
            End Sub)
    End Sub

    <Fact> Public Sub About_NoLogToSend_UpToDateOrNewerBuildOffered_UpdateServerUnreachable()
        Run(Sub()
                Dim o As Olk = New Olk().Start()
                File.WriteAllText(Data & "/downloads/version2010.txt", "0.1.0.0")
                Dim v As Version = GetType(LanteRa.Ribbon1).Assembly.GetName().Version
                OnForm = Function(f)
                             ' Deleting the trace file inside the dialog makes Send_log find no
                             ' log.
                             File.Delete(Home & "/ZalmeniaTrace.txt")
                             Find(Of Button)(f, "Send_log").PerformClick()
                             Find(Of Button)(f, "Version").PerformClick()
                             ' Raising the build number by one makes the served version newer.
                             ' Reply stays No from Reset, so the Yes/No update prompt is declined.
                             File.WriteAllText(Data & "/downloads/version2010.txt", New Version(v.Major, v.Minor, v.Build + 1, 0).ToString())
                             Find(Of Button)(f, "Version").PerformClick()
                             ' With the file deleted the server answers 404, giving the "Couldn't
                             ' check for updates." message.
                             File.Delete(Data & "/downloads/version2010.txt")
                             Find(Of Button)(f, "Version").PerformClick()
                             f.Close()
                             Return True
                         End Function
                o.Ribbon.OnAboutBtn(New Ctl("", o.Expl, "About"))
                Assert.Equal({"Sorry, No log exists.", "Your add-in is upto date", "There is an update available for the add-in." & vbCrLf & "Do you want to install it?"}, Said.Skip(1).Take(3))
                Assert.StartsWith("Couldn't check for updates.", Said.Last())
                ' An empty Sent Items folder shows that no log mail was sent.
                Assert.Equal(0, o.App.Session.GetDefaultFolder(Outlook.OlDefaultFolders.olFolderSentMail).Items.Count)
            End Sub)
    End Sub

    <Fact> Public Sub OpenedMailToolbar_ProfileDropDown_ReplacesActionButtonsAndSavesProfile()
        Run(Sub()
                Config() : Account()
                ' With Outlook version 12 the opened mail window gets the "Zalmenia Inc." command
                ' bar that this test reads.
                Dim o As New Olk("12.0.0.0")
                Dim m As Outlook.MailItem = o.Mail()
                o.Start()
                m.Display()
                Dim bar As CommandBar = m.GetInspector.CommandBars("Zalmenia Inc.")
                CType(CType(bar.Controls("Profiles"), CommandBarPopup).Controls("Support"), CommandBarButton).Execute()
                Assert.Equal({"New Ticket", "Profiles", "Options", "About"}, bar.Controls.Cast(Of CommandBarControl)().Select(Function(c) c.Caption))
                ' Controls is 1-based, so this is the first control, New Ticket, tagged with
                ' Support's button id 21 and content 1.
                Assert.Equal("21:1", bar.Controls(1).Tag)
                Assert.Equal("Support", Setting("Profile"))
                ' Closing with discard leaves no inspector open for the next test.
                CType(m.GetInspector, Outlook._Inspector).Close(Outlook.OlInspectorClose.olDiscard)
            End Sub)
    End Sub

    <Fact> Public Sub OpenedMailToolbar_ChosenProfileMissingOrNoSettings_BarKeepsProfilesOptionsAbout()
        Run(Sub()
                ' Only settings are written, with no zalmenia_config.xml, so the chosen Sales
                ' profile cannot be found.
                Account()
                For Each newUser As Boolean In {False, True}
                    Dim o As New Olk("12.0.0.0")
                    Dim m As Outlook.MailItem = o.Mail()
                    o.Start()
                    m.Display()
                    Dim bar As CommandBar = m.GetInspector.CommandBars("Zalmenia Inc.")
                    Assert.Equal({"Profiles", "Options", "About"}, bar.Controls.Cast(Of CommandBarControl)().Select(Function(c) c.Caption))
                    If Not newUser Then
                        ' Picking Inbox adds the "Save to Zalmenia" button at the front and stores
                        ' Inbox as the profile.
                        CType(CType(bar.Controls("Profiles"), CommandBarPopup).Controls("Inbox"), CommandBarButton).Execute()
                        Assert.Equal("Save to Zalmenia", bar.Controls(1).Caption)
                        Assert.Equal("Inbox", Setting("Profile"))
                        ' Deleting csaddin.xml makes the second pass, newUser True, start with no
                        ' settings at all.
                        File.Delete(Home & "/csaddin.xml")
                    End If
                    CType(m.GetInspector, Outlook._Inspector).Close(Outlook.OlInspectorClose.olDiscard)
                Next
            End Sub)
    End Sub

    <Fact> Public Sub Ribbon_NoAccountHasNoActionButtons_BrokenConfigFallsBackToStaticXml()
        Run(Sub()
                Dim o As Olk = New Olk().Start()
                ' Without an account the explorer ribbon still carries the Inbox label but no
                ' action buttons.
                Assert.Contains("label=""Inbox""", o.Xml)
                Assert.DoesNotContain("ActionButtonClick", o.Xml)
                ' The config is cut off mid-element, so the next GetCustomUI fails to parse it and
                ' returns the embedded Ribbon1.xml unchanged.
                File.WriteAllText(Home & "/zalmenia_config.xml", "<config><broken")
                Dim x As String = o.Ribbon.GetCustomUI("Microsoft.Outlook.Mail.Read")
                Assert.StartsWith("Ribbon XML Creation failed", Said.Single())
                Using r As New StreamReader(GetType(LanteRa.Ribbon1).Assembly.GetManifestResourceStream("OutlookAddIn1.Ribbon1.xml"))
                    Assert.Equal(r.ReadToEnd(), x)
                End Using
            End Sub)
    End Sub
End Class
