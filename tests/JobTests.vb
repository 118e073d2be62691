Imports Outlook = Microsoft.Office.Interop.Outlook

' One short test for each job of the add-in, through the add-in as Outlook starts it.
Public Class JobTests

    ''' <summary>
    ''' A stale file is written into the temp folder before start so the test can show that startup
    ''' empties the folder and does not merely create it. Account is called before Start, so the
    ''' user name and address asserted below come from what startup reads.
    ''' </summary>
    <Fact> Public Sub Startup_PreparesFoldersCopiesConfigReadsSettingsWiresExplorer()
        Run(Sub()
                Directory.CreateDirectory(Tmp)
                File.WriteAllText(Tmp & "/stale.txt", "x")
                Account()
                Dim o As Olk = New Olk().Start()
                Assert.False(File.Exists(Tmp & "/stale.txt"))
                Assert.True(Directory.Exists(Tmp))
                ' The copied configuration is compared as whole text with the file beside the test
                ' binaries, so both a missing copy and a partial one fail here.
                Assert.Equal(File.ReadAllText(Path.Combine(AppDomain.CurrentDomain.BaseDirectory, "zalmenia_config.xml")), File.ReadAllText(Home & "/zalmenia_config.xml"))
                ' The expected address has host and port but no scheme, because reading the
                ' settings strips the scheme prefix, as the settings test also shows.
                Assert.Equal("127.0.0.1:" & Port, LanteRa.mdlZalmenia.strUrl)
                Assert.Equal("demo", LanteRa.mdlZalmenia.uname)
                ' The first explorer is kept under key 0, and both the explorer list and the
                ' ribbon must hold that very object, which is why Assert.Same is used and not
                ' equality.
                Assert.Same(o.Expl, LanteRa.ExplorerHelperClass.ExplorerList("0").Explorer)
                Assert.Same(o.Expl, o.Ribbon.CurrentExplorer)
                ' No message may be shown during a normal start with a stored account.
                Assert.Empty(Said)
            End Sub)
    End Sub

    ''' <summary>
    ''' The action tag 11:1 splits into 11 for apmid and 1 for cntFlag in the popup link asserted
    ''' below.
    ''' </summary>
    <Fact> Public Sub ActionButton_Content1_UploadsMailAndOpensPageWithItsLink()
        Run(Sub()
                Config() : Account()
                Dim o As New Olk()
                ' The second attachment name has a space, so the test can show that uploaded names
                ' get underscores, both as file names and in the attachment list joined with ^.
                Dim m As Outlook.MailItem = o.Mail(atts:={"quote.pdf", "price list.xls"})
                o.Start().Act(m, "11:1")
                Assert.Empty(Said)
                Dim up = Uploaded(m)
                Assert.Equal("data of quote.pdf", up("quote.pdf"))
                Assert.Equal("data of price list.xls", up("price_list.xls"))
                Assert.Contains("$atmnts='quote.pdf^price_list.xls'", up("atmt_details.php"))
                Assert.Contains("<p>Hello Bob</p>", up("message.html"))
                Dim det As String = up("mail_details.php")
                Assert.Contains("$email_to='bob@corp.example'", det)
                Assert.Contains("$email_cc='cat@corp.example'", det)
                Assert.Contains("$subject='Offer 7'", det)
                ' The recipients field is expected to be the local user name at localhost, so this
                ' value depends on the machine running the test.
                Assert.Contains("$email_rcpts='" & Environment.UserName & "@localhost'", det)
                Dim link As String = PopupLink()
                ' Only the leading part of the link has a fixed order: server, mode, company, user
                ' and key. The remaining parameters are checked one by one because their order is
                ' not pinned.
                Assert.StartsWith("http://127.0.0.1:" & Port & "/zalmenia/outlook/email_in.php?emode=IN&cmpcd=100&uname=demo&pkey=secret&apmid=11&", link)
                ' Contact fields are URL-encoded, so the space in the first name arrives as %20.
                For Each part As String In {"&mailId=" & m.EntryID, "&cntFlag=1", "&PHeight=700", "&PWidth=900", "&frameWidth=40", "&JBCID=77", "&RECID=88", "&email=ann@client.example", "&email_fname=Ann%20Lee"}
                    Assert.Contains(part, link)
                Next
            End Sub)
    End Sub

    ''' <summary>
    ''' The read-mail ribbon must be the same XML as the explorer ribbon. Its tab extends the
    ''' built-in add-ins tab by idMso rather than adding a new one.
    ''' </summary>
    <Fact> Public Sub Ribbon_ExplorerAndReadMail_TabWithProfilesSettingsAboutAndProfileActions()
        Run(Sub()
                Config() : Account()
                Dim o As Olk = New Olk().Start()
                Assert.Equal(o.Xml, o.Ribbon.GetCustomUI("Microsoft.Outlook.Mail.Read"))
                Dim d As New XmlDocument
                d.LoadXml(o.Xml)
                Assert.Equal("TabAddIns", d.GetElementsByTagName("tab")(0).Attributes("idMso").Value)
                ' Each button is flattened to label|tag|onAction|getEnabled, so one equality
                ' checks order and wiring together. Profile, settings and about buttons have an
                ' empty getEnabled, while each action button goes through EnableStatus.
                Dim btns = d.GetElementsByTagName("button").Cast(Of XmlElement)().Select(Function(b) b.GetAttribute("label") & "|" & b.GetAttribute("tag") & "|" & b.GetAttribute("onAction") & "|" & b.GetAttribute("getEnabled"))
                Assert.Equal({"Sales|Sales|ProfileButtonClick|", "Support|Support|ProfileButtonClick|", "Settings...|Zalmenia Add-in Settings|OnSettingsBtn|",
                              "About Zalmenia Add-in|About|OnAboutBtn|", "New Lead|11:1|ActionButtonClick|EnableStatus",
                              "Quick Note|12:0|ActionButtonClick|EnableStatus", "Open Record|13:2|ActionButtonClick|EnableStatus"}, btns)
                ' The fifth button is the first action button, and its parent group must carry the
                ' label checked here.
                Assert.Equal("Action Buttons", d.GetElementsByTagName("button")(4).ParentNode.Attributes("label").Value)
                Assert.True(o.Ribbon.OnVisibleButton(New Ctl("11:1", o.Expl)))
            End Sub)
    End Sub

    <Fact> Public Sub SelectionAndFolderChange_EnableOrDisableActionButtons()
        Run(Sub()
                Config() : Account()
                Dim o As New Olk()
                Dim m1 As Outlook.MailItem = o.Mail(), m2 As Outlook.MailItem = o.Mail()
                Dim one As Outlook.MAPIFolder = o.App.Session.GetDefaultFolder(Outlook.OlDefaultFolders.olFolderSentMail)
                ' One saved item in Sent Mail sets up the later case where nothing is selected but
                ' the current folder holds a single item.
                one.Items.Add(Outlook.OlItemType.olMailItem).Save()
                o.Start()
                Dim c As New Ctl("11:1", o.Expl)
                o.Expl.AddToSelection(m1)
                Assert.True(o.Ribbon.EnableStatus(c))
                ' Each selection change invalidates the ribbon once, so the count goes from 1 to 2
                ' across the two additions.
                Assert.Equal(1, o.UI.Invalidated)
                o.Expl.AddToSelection(m2)
                ' With two mails selected the action button is disabled, so the button is enabled
                ' only for a single selected mail.
                Assert.False(o.Ribbon.EnableStatus(c))
                Assert.Equal(2, o.UI.Invalidated)
                o.Expl.ClearSelection()
                o.Expl.CurrentFolder = one
                ' With an empty selection, the one-item Sent Mail folder enables the button, while
                ' Drafts disables it.
                Assert.True(o.Ribbon.EnableStatus(c))
                o.Expl.CurrentFolder = o.App.Session.GetDefaultFolder(Outlook.OlDefaultFolders.olFolderDrafts)
                Assert.False(o.Ribbon.EnableStatus(c))
                ' A second explorer that selects one mail enables the button again, so the state
                ' is recomputed for that explorer's selection as well.
                Dim e2 As Outlook.Explorer = o.App.Explorers.Add(o.Inbox)
                e2.AddToSelection(m2)
                Assert.True(o.Ribbon.EnableStatus(c))
            End Sub)
    End Sub

    <Fact> Public Sub ProfileSwitch_WritesProfileAndAsksForRestart()
        Run(Sub()
                Config() : Account()
                Dim o As Olk = New Olk().Start()
                ' Switching profile saves it and asks for a restart without quitting. After one
                ' ribbon invalidation, the regenerated XML already carries the new profile's
                ' action tag 21:1.
                o.Ribbon.ProfileButtonClick(New Ctl("Support", o.Expl, "Support"))
                Assert.Equal("Support", Setting("Profile"))
                Assert.StartsWith("Please restart Outlook", Said.Single())
                Assert.Equal(0, o.Quits)
                Assert.Equal(1, o.UI.Invalidated)
                Assert.Contains("tag=""21:1""", o.Ribbon.GetCustomUI("Microsoft.Outlook.Explorer"))
            End Sub)
    End Sub

    <Fact> Public Sub Settings_OkSavesAccountThatGetCredsReads_DownloadStoresServerProfiles()
        Run(Sub()
                Dim o As Olk = New Olk().Start()
                ' The form hook fills the settings form and presses OK. The module fields are
                ' cleared before GetCreds so the asserted values must come back from storage and
                ' not from memory.
                OnForm = Function(f)
                             Find(Of TextBox)(f, "txtUserName").Text = "demo"
                             Find(Of TextBox)(f, "txtPassword").Text = "secret"
                             Find(Of TextBox)(f, "txtCompanyID").Text = "100"
                             Find(Of TextBox)(f, "txtZalmeniaURL").Text = "http://127.0.0.1:" & Port
                             Find(Of Button)(f, "OK_Button").PerformClick()
                             Return True
                         End Function
                o.Ribbon.OnSettingsBtn(New Ctl("", o.Expl, "Settings"))
                Assert.Equal("http://127.0.0.1:" & Port, Setting("URL"))
                LanteRa.mdlZalmenia.uname = "" : LanteRa.mdlZalmenia.strUrl = ""
                LanteRa.mdlZalmenia.GetCreds()
                Assert.Equal("demo|secret|100|127.0.0.1:" & Port, String.Join("|", LanteRa.mdlZalmenia.uname, LanteRa.mdlZalmenia.pkey, LanteRa.mdlZalmenia.cmpcd, LanteRa.mdlZalmenia.strUrl))
                ' Splitting the server log on accountCheck gives the number of checks plus one.
                ' Only the difference from this count matters later.
                Dim checks As Integer = ServerLog().Split({"accountCheck"}, StringSplitOptions.None).Length, open As DialogResult
                OnForm = Function(f)
                             Find(Of Button)(f, "DownloadProfilesBtn").PerformClick()
                             ' The dialog result read right after Download must still be None, so
                             ' downloading leaves the form open.
                             open = f.DialogResult
                             Find(Of TextBox)(f, "txtUserName").Text = "ann"
                             ' The ampersand in this password must survive saving and encryption,
                             ' as the Decrypt check at the end shows.
                             Find(Of TextBox)(f, "txtPassword").Text = "p&ss"
                             Find(Of Button)(f, "OK_Button").PerformClick()
                             Return True
                         End Function
                o.Ribbon.OnSettingsBtn(New Ctl("", o.Expl, "Settings"))
                Assert.Equal(Profiles, File.ReadAllText(Home & "/zalmenia_config.xml"))
                Assert.Equal(DialogResult.None, open)
                ' The second settings round must add exactly two account checks.
                Assert.Equal(checks + 2, ServerLog().Split({"accountCheck"}, StringSplitOptions.None).Length)
                ' Said holds only the download message, so saving with OK shows nothing here.
                Assert.Equal({"Outlook Profiles downloaded successfully."}, Said)
                Assert.Equal("p&ss", LanteRa.mdlZalmenia.Decrypt(Setting("Password"), LanteRa.mdlZalmenia.EncrKey))
            End Sub)
    End Sub

    <Fact> Public Sub About_SendLogMailsTraceFile_CheckForUpdatesReadsVersionThroughProxy()
        Run(Sub()
                Dim o As Olk = New Olk().Start()
                File.WriteAllText(Home & "/ZalmeniaTrace.txt", "trace line")
                ' The version file holds a value the add-in must report as an update. Both buttons
                ' are clicked inside the form hook before it closes the form.
                File.WriteAllText(Data & "/downloads/version2010.txt", "9.9.0.0")
                OnForm = Function(f)
                             Find(Of Button)(f, "Send_log").PerformClick()
                             Find(Of Button)(f, "Version").PerformClick()
                             f.Close()
                             Return True
                         End Function
                o.Ribbon.OnAboutBtn(New Ctl("", o.Expl, "About"))
                ' Sending the log leaves exactly one mail in Sent Mail, with the trace file
                ' attached under its own name.
                Dim sent As Outlook.Items = o.App.Session.GetDefaultFolder(Outlook.OlDefaultFolders.olFolderSentMail).Items
                Dim m As Outlook.MailItem = sent.Cast(Of Outlook.MailItem)().Single()
                Assert.Equal("Zalmenia Plug-in Log|addin-logs@vendor.example|ZalmeniaTrace.txt", m.Subject & "|" & m.To & "|" & m.Attachments(1).FileName)
                Assert.Contains(Said, Function(s) s.StartsWith("Log file sent"))
                Assert.Contains(Said, Function(s) s.StartsWith("There is an update available"))
                ' The GET line in the server log shows that the version file was fetched from the
                ' test server's support path.
                Assert.Contains("GET /support/downloads/version2010.txt", ServerLog())
            End Sub)
    End Sub

    <Fact> Public Sub OpenedMailToolbar_MadeOnOpen_ActionButtonUploads_RemovedOnClose()
        Run(Sub()
                Config() : Account()
                ' The version passed here selects the command-bar path checked below, not the
                ' ribbon.
                Dim o As New Olk("12.0.0.0")
                Dim m As Outlook.MailItem = o.Mail(atts:={"quote.pdf"})
                ' The question mark in the subject must become an underscore in the uploaded .msg
                ' file name.
                m.Subject = "Offer 7?"
                o.Start()
                ' Displaying the mail opens the inspector, and the toolbar is looked up on that
                ' inspector.
                m.Display()
                Dim insp As Outlook.Inspector = m.GetInspector
                Dim bar As CommandBar = insp.CommandBars("Zalmenia Inc.")
                Assert.True(bar.Visible)
                Assert.Equal({"New Lead", "Quick Note", "Open Record", "Profiles", "Options", "About"}, bar.Controls.Cast(Of CommandBarControl)().Select(Function(c) c.Caption))
                ' New Lead uploads the same files as the ribbon action, plus the mail saved as a
                ' .msg file.
                CType(bar.Controls("New Lead"), CommandBarButton).Execute()
                Dim up = Uploaded(m)
                Assert.Equal("data of quote.pdf", up("quote.pdf"))
                Assert.Contains("$atmnts='quote.pdf'", up("atmt_details.php"))
                Assert.Contains("<p>Hello Bob</p>", up("message.html"))
                Assert.Contains("Subject: Offer 7?", up("Offer_7_.msg"))
                Assert.Contains("$email_to='bob@corp.example'", up("mail_details.php"))
                Dim link As String = PopupLink()
                For Each part As String In {"&apmid=11&", "&mailId=" & m.EntryID, "&cntFlag=1", "&frameWidth=40", "&PHeight=700", "&PWidth=900", "&JBCID=77", "&RECID=88", "&email_fname=Ann%20Lee"}
                    Assert.Contains(part, link)
                Next
                CType(bar.Controls("Open Record"), CommandBarButton).Execute()
                ' Open Record with tag 13:2 gives cntFlag 2 and passes the contact address as
                ' emailid, so this whole link is matched exactly.
                Assert.Equal("http://127.0.0.1:" & Port & "/zalmenia/outlook/email_in.php?emode=IN&cmpcd=100&uname=demo&pkey=secret&apmid=13&cntFlag=2&emailid=ann@client.example", PopupLink())
                CType(insp, Outlook._Inspector).Close(Outlook.OlInspectorClose.olDiscard)
                ' Closing the inspector with discard must remove the toolbar from its command
                ' bars.
                Assert.Null(insp.CommandBars("Zalmenia Inc."))
            End Sub)
    End Sub
End Class
