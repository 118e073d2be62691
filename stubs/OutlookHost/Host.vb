' Stand-in for Outlook itself, the host program that loads the add-in: no registry serves Outlook,
' so this program does the host's part on the Outlook object model stand-in (stubs/OfficeInterop).
' It fills the Inbox from a mailbox file, loads LanteRa through ThisAddIn as Outlook's add-in
' loader does, shows the main window (the add-in's ribbon tab, the folders and their mails) and a
' window for each opened mail (its ribbon and the inspector's command bars), and ends when
' Application.Quit is called or the main window is closed.
' Run: OutlookHost.exe [mailbox.xml] [Outlook version major: 14 (default), 12 or 11]

Public Module Host
    Friend App As Outlook.Application
    Friend Major As Integer
    Friend RibbonObj As IRibbonExtensibility
    Private ReadXml As String
    Private MainWin As MainWindow
    Private Quitting As Boolean

    <STAThread>
    Public Sub Main(ByVal args As String())
        Dim mailbox As String = If(args.Length > 0 AndAlso args(0) <> "", args(0), Path.Combine(AppDomain.CurrentDomain.BaseDirectory, "mailbox.xml"))
        Major = If(args.Length > 1, CInt(args(1)), 14)
        Application.EnableVisualStyles()
        AddHandler Application.ThreadException, Sub(s, e) Console.Error.WriteLine("Unhandled in a window: " & e.Exception.ToString())
        App = New Outlook.Application
        App.Version = Major & ".0.0.0"
        AddHandler CType(App, Outlook.ApplicationEvents_11_Event).Quit, AddressOf QuitHost
        Dim inbox As Outlook.MAPIFolder = App.Session.GetDefaultFolder(Outlook.OlDefaultFolders.olFolderInbox)
        LoadMailbox(mailbox, inbox)
        Dim explorer As Outlook.Explorer = App.Explorers.Add(inbox)
        MainWin = New MainWindow(explorer)

        ' Outlook's add-in loader: Application, Startup, the ribbon (Outlook 2010 and later have one
        ' in the main window, 2007 only in opened items), then Outlook's own Startup event.
        Dim addin As New LanteRa.ThisAddIn
        Try
            addin.Application = App
            addin.ThisAddIn_Startup()
            RibbonObj = addin.CreateRibbonExtensibilityObject()
            If Major >= 14 Then MainWin.ShowRibbon(RibbonObj.GetCustomUI("Microsoft.Outlook.Explorer"))
            App.RaiseStartup()
        Catch ex As Exception
            Console.Error.WriteLine("LanteRa failed to load: " & ex.ToString())
            MessageBox.Show("LanteRa failed to load and was disabled." & vbCrLf & ex.Message, "Outlook")
        End Try
        If Not Quitting Then Application.Run(MainWin)
        addin.ThisAddIn_Shutdown()
    End Sub

    Private Sub QuitHost()
        Quitting = True
        If MainWin IsNot Nothing AndAlso MainWin.IsHandleCreated Then MainWin.BeginInvoke(New MethodInvoker(AddressOf MainWin.Close))
    End Sub

    ' The read-mail ribbon XML, asked for when the first mail window opens, as Outlook does.
    Friend Function MailReadXml() As String
        If RibbonObj Is Nothing OrElse Major < 12 Then Return ""
        If ReadXml Is Nothing Then ReadXml = RibbonObj.GetCustomUI("Microsoft.Outlook.Mail.Read")
        Return ReadXml
    End Function

    ' mailbox.xml: <mailbox><mail class="" received=""><subject/><from name="" address="" type=""/>
    ' <to name="" address=""/> <cc .../> <headers/> <body/> (HTML) <attachment>file</attachment></mail></mailbox>
    Private Sub LoadMailbox(ByVal file As String, ByVal inbox As Outlook.MAPIFolder)
        Dim dir As String = Path.GetDirectoryName(Path.GetFullPath(file))
        Dim doc As New XmlDocument
        doc.Load(file)
        For Each x As XmlElement In doc.SelectNodes("/mailbox/mail")
            Dim m As Outlook.MailItem = inbox.Items.Add(Outlook.OlItemType.olMailItem)
            m.Subject = x.SelectSingleNode("subject").InnerText
            Dim from As XmlElement = x.SelectSingleNode("from")
            m.SenderName = from.GetAttribute("name")
            m.SenderEmailAddress = from.GetAttribute("address")
            m.SenderEmailType = If(from.GetAttribute("type") = "", "SMTP", from.GetAttribute("type"))
            For Each r As XmlElement In x.SelectNodes("to|cc")
                Dim rcp As Outlook.Recipient = m.Recipients.Add(r.GetAttribute("name"))
                rcp.Address = r.GetAttribute("address")
                rcp.Type = If(r.Name = "cc", Outlook.OlMailRecipientType.olCC, Outlook.OlMailRecipientType.olTo)
            Next
            m.Sent = True
            m.ReceivedTime = Date.Parse(x.GetAttribute("received"), Globalization.CultureInfo.InvariantCulture)
            m.HTMLBody = x.SelectSingleNode("body").InnerText
            If x.GetAttribute("class") <> "" Then m.MessageClass = x.GetAttribute("class")
            Dim headers As XmlNode = x.SelectSingleNode("headers")
            If headers IsNot Nothing Then m.PropertyAccessor.SetProperty("http://schemas.microsoft.com/mapi/proptag/0x007D001E",
                String.Join(vbCrLf, headers.InnerText.Trim().Split({vbCr, vbLf}, StringSplitOptions.RemoveEmptyEntries)) & vbCrLf)
            For Each a As XmlNode In x.SelectNodes("attachment")
                m.Attachments.Add(Path.Combine(dir, a.InnerText))
            Next
            m.Save()
        Next
    End Sub
End Module

' The main window (the explorer): the add-in's ribbon tab, the folders, the mails of the current folder.
Public Class MainWindow
    Inherits Form
    Private ReadOnly Explorer As Outlook.Explorer
    Private ReadOnly Folders As New ListBox With {.Dock = DockStyle.Left, .Width = 120, .IntegralHeight = False}
    Private ReadOnly Mails As New ListView With {.Dock = DockStyle.Fill, .View = View.Details, .FullRowSelect = True, .MultiSelect = True, .HideSelection = False}
    Private ReadOnly Tick As New Timer With {.Interval = 1000}
    Private Listed As String = ""
    Private Loading As Boolean

    Public Sub New(ByVal explorer As Outlook.Explorer)
        Me.Explorer = explorer
        Text = "Inbox - Outlook " & Host.Major
        Size = New Drawing.Size(900, 560)
        Mails.Columns.Add("From", 200) : Mails.Columns.Add("Subject", 380) : Mails.Columns.Add("Received", 150) : Mails.Columns.Add("Att.", 40)
        Folders.Items.AddRange({"Inbox", "Sent Items"})
        Controls.Add(Mails) : Controls.Add(Folders)
        Folders.SelectedIndex = 0
        AddHandler Folders.SelectedIndexChanged, AddressOf FolderClicked
        AddHandler Mails.SelectedIndexChanged, AddressOf MailClicked
        AddHandler Mails.DoubleClick, AddressOf MailOpened
        AddHandler Tick.Tick, Sub() RefreshList()
        AddHandler Host.App.Inspectors.NewInspector, Sub(i) If IsHandleCreated Then BeginInvoke(New MethodInvoker(Sub() MailWindow.Open(i)))
        RefreshList()
        Tick.Start()
    End Sub

    Public Sub ShowRibbon(ByVal xml As String)
        If xml = "" Then Return
        Dim bar As New RibbonBar(Host.RibbonObj, xml, Explorer)
        AddHandler bar.Clicked, Sub() RefreshList()
        Controls.Add(bar)
    End Sub

    Private Function Folder() As Outlook.MAPIFolder
        Return Host.App.Session.GetDefaultFolder(If(Folders.SelectedIndex = 1, Outlook.OlDefaultFolders.olFolderSentMail, Outlook.OlDefaultFolders.olFolderInbox))
    End Function

    Private Sub FolderClicked(ByVal sender As Object, ByVal e As EventArgs)
        Text = Folder().Name & " - Outlook " & Host.Major
        Explorer.CurrentFolder = Folder()
        RefreshList()
    End Sub

    ' Lists the folder's mails again when its contents changed, keeping the selected mail.
    Private Sub RefreshList()
        Dim now As String = Folder().Name
        For Each it As Object In Folder().Items
            now &= "|" & it.EntryID
        Next
        If now = Listed Then Return
        Listed = now
        Dim selected As List(Of Object) = Mails.SelectedItems.Cast(Of ListViewItem).Select(Function(r) r.Tag).ToList()
        Loading = True
        Mails.BeginUpdate()
        Mails.Items.Clear()
        For Each m As Object In Folder().Items
            Dim row As New ListViewItem({m.SenderName, m.Subject, CDate(m.ReceivedTime).ToString("yyyy-MM-dd HH:mm"), If(m.Attachments.Count > 0, CStr(m.Attachments.Count), "")}) With {.Tag = m}
            Mails.Items.Add(row)
            If selected.Contains(m) Then row.Selected = True
        Next
        Mails.EndUpdate()
        Loading = False
        If Mails.SelectedItems.Count < selected.Count Then MailClicked(Nothing, Nothing)
    End Sub

    Private Sub MailClicked(ByVal sender As Object, ByVal e As EventArgs)
        If Loading Then Return
        Explorer.ClearSelection()
        For Each row As ListViewItem In Mails.SelectedItems
            Explorer.AddToSelection(row.Tag)
        Next
    End Sub

    ' Opens the mail under the mouse.
    Private Sub MailOpened(ByVal sender As Object, ByVal e As EventArgs)
        Dim at As Drawing.Point = Mails.PointToClient(Cursor.Position)
        Dim row As ListViewItem = Mails.GetItemAt(at.X, at.Y)
        If row Is Nothing Then Return
        Dim mail As Outlook.MailItem = row.Tag
        mail.Display()
        MailWindow.Open(mail.GetInspector)
    End Sub

    ' Outlook closes its item windows and the main window when it ends.
    Protected Overrides Sub OnFormClosing(ByVal e As FormClosingEventArgs)
        Tick.Stop()
        For Each f As Form In Application.OpenForms.Cast(Of Form).ToArray()
            If TypeOf f Is MailWindow Then f.Close()
        Next
        CType(Explorer, Outlook._Explorer).Close()
        MyBase.OnFormClosing(e)
    End Sub
End Class

' A read-mail window (the inspector): its ribbon, the inspector's command bars and the mail.
Public Class MailWindow
    Inherits Form
    Private ReadOnly Insp As Outlook.Inspector
    Private ReadOnly Bars As CommandBarsPanel
    Private Gone As Boolean

    ' Shows the window of an open inspector, or brings it to the front.
    Public Shared Sub Open(ByVal insp As Outlook.Inspector)
        If Not Host.App.Inspectors.Cast(Of Outlook.Inspector).Contains(insp) Then Return
        For Each f As Form In Application.OpenForms
            If TypeOf f Is MailWindow AndAlso CType(f, MailWindow).Insp Is insp Then f.Activate() : Return
        Next
        Dim w As New MailWindow(insp)
        w.Show()
    End Sub

    Private Sub New(ByVal insp As Outlook.Inspector)
        Me.Insp = insp
        Dim m As Object = insp.CurrentItem
        Text = m.Subject & " - Message"
        Size = New Drawing.Size(820, 520)
        Dim atts As New List(Of String)
        For Each a As Object In m.Attachments
            atts.Add(a.FileName)
        Next
        Dim body As New TextBox With {.Dock = DockStyle.Fill, .Multiline = True, .ReadOnly = True, .ScrollBars = ScrollBars.Vertical, .Text = m.Body}
        AddHandler Shown, Sub() body.Select(0, 0)
        Controls.Add(body)
        Controls.Add(New Label With {.Dock = DockStyle.Top, .AutoSize = True, .Padding = New Padding(4),
            .Text = "From: " & m.SenderName & " <" & m.SenderEmailAddress & ">" & vbCrLf & "To: " & m.To & vbCrLf &
                    "Cc: " & m.CC & vbCrLf & "Subject: " & m.Subject & vbCrLf & "Attachments: " & String.Join("; ", atts)})
        Bars = New CommandBarsPanel(insp.CommandBars)
        AddHandler Bars.Clicked, AddressOf Redraw
        Controls.Add(Bars)
        Dim xml As String = Host.MailReadXml()
        If xml <> "" Then
            Dim rb As New RibbonBar(Host.RibbonObj, xml, insp)
            AddHandler rb.Clicked, AddressOf Redraw
            Controls.Add(rb)
        End If
        AddHandler insp.Close, AddressOf InspectorClosed
    End Sub

    ' A click may rebuild the bars or close the window.
    Private Sub Redraw()
        If Not IsDisposed Then BeginInvoke(New MethodInvoker(AddressOf Bars.Redraw))
    End Sub

    Private Sub InspectorClosed()
        RemoveHandler Insp.Close, AddressOf InspectorClosed
        Gone = True
        If IsHandleCreated AndAlso Not IsDisposed Then BeginInvoke(New MethodInvoker(AddressOf Close))
    End Sub

    ' Closing the window closes the inspector; the item's Close may cancel it.
    Protected Overrides Sub OnFormClosing(ByVal e As FormClosingEventArgs)
        If Not Gone Then CType(Insp, Outlook._Inspector).Close(Outlook.OlInspectorClose.olDiscard)
        e.Cancel = Not Gone
        MyBase.OnFormClosing(e)
    End Sub
End Class
