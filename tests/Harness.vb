Imports Outlook = Microsoft.Office.Interop.Outlook

<Assembly: CollectionBehavior(DisableTestParallelization:=True)>

' The ribbon control and ribbon UI that Office hands to the callbacks.
Public Class Ctl
    Implements IRibbonControl
    ''' <summary>
    ''' These fields hold the values Office would pass, returned as they are by the three
    ''' properties.
    ''' </summary>
    Private ReadOnly ControlId, ControlTag As String, ControlContext As Object
    ''' <summary>
    ''' The id defaults to "btn"; the settings and about tests pass their own ids.
    ''' </summary>
    Public Sub New(ByVal tag As String, ByVal context As Object, Optional ByVal id As String = "btn")
        ControlId = id : ControlTag = tag : ControlContext = context
    End Sub
    Public ReadOnly Property Id As String Implements IRibbonControl.Id
        Get
            Return ControlId
        End Get
    End Property
    Public ReadOnly Property Tag As String Implements IRibbonControl.Tag
        Get
            Return ControlTag
        End Get
    End Property
    Public ReadOnly Property Context As Object Implements IRibbonControl.Context
        Get
            Return ControlContext
        End Get
    End Property
End Class

Public Class RibbonUI
    Implements IRibbonUI
    ''' <summary>
    ''' Counts both full and single-control invalidations.
    ''' </summary>
    Public Invalidated As Integer
    Public Sub Invalidate() Implements IRibbonUI.Invalidate
        Invalidated += 1
    End Sub
    Public Sub InvalidateControl(ByVal id As String) Implements IRibbonUI.InvalidateControl
        Invalidated += 1
    End Sub
End Class

' Outlook with the add-in loaded, as Office does it: mails first, then the main window, the
' add-in's start, its ribbon, OnLoad and Outlook's Startup.
Public Class Olk
    Public App As Outlook.Application, Inbox As Outlook.MAPIFolder, Expl As Outlook.Explorer
    Public Addin As LanteRa.ThisAddIn, Ribbon As LanteRa.Ribbon1, UI As New RibbonUI, Xml As String
    ''' <summary>
    ''' Counts Quit events raised by the application.
    ''' </summary>
    Public Quits As Integer

    Public Sub New(Optional ByVal version As String = Nothing)
        ' ResetSession is called before the application is created, so each Olk starts from its
        ' own session.
        Outlook.Application.ResetSession()
        App = New Outlook.Application
        If version IsNot Nothing Then App.Version = version
        Inbox = App.Session.GetDefaultFolder(Outlook.OlDefaultFolders.olFolderInbox)
        AddHandler CType(App, Outlook.ApplicationEvents_11_Event).Quit, Sub() Quits += 1
    End Sub

    ''' <summary>
    ''' Each mail is saved in the inbox with fixed values that the tests assert on: subject Offer 7,
    ''' sender Ann Lee, body Hello Bob.
    ''' </summary>
    Public Function Mail(Optional ByVal cls As String = "IPM.Note", Optional ByVal atts As String() = Nothing) As Outlook.MailItem
        Dim m As Outlook.MailItem = Inbox.Items.Add(Outlook.OlItemType.olMailItem)
        m.MessageClass = cls : m.Subject = "Offer 7" : m.HTMLBody = "<p>Hello Bob</p>"
        m.SenderName = "Ann Lee" : m.SenderEmailAddress = "ann@client.example" : m.SenderEmailType = "SMTP"
        m.To = "bob@corp.example" : m.CC = "cat@corp.example" : m.ReceivedTime = #3/5/2024 10:30:00 AM#
        ' These header lines carry JOBID 77 and RECID 88, which appear as JBCID and RECID in the
        ' page links.
        m.PropertyAccessor.SetProperty("http://schemas.microsoft.com/mapi/proptag/0x007D001E", "Received: x" & vbCrLf & "JOBID: 77" & vbCrLf & "RECID: 88")
        For Each a As String In If(atts, {})
            ' Attachment sources are written into the server data folder with content "data of
            ' <name>", which Uploaded is later compared against.
            Dim p As String = Path.Combine(Data, a)
            File.WriteAllText(p, "data of " & a)
            m.Attachments.Add(p)
        Next
        m.Save()
        Return m
    End Function

    ''' <summary>
    ''' Start returns Me so tests can chain .Act on it.
    ''' </summary>
    Public Function Start() As Olk
        Expl = App.Explorers.Add(Inbox)
        Addin = New LanteRa.ThisAddIn
        Addin.Application = App
        Addin.ThisAddIn_Startup()
        Ribbon = CType(Addin.CreateRibbonExtensibilityObject(), LanteRa.Ribbon1)
        ' Xml keeps the explorer ribbon markup for assertions.
        Xml = Ribbon.GetCustomUI("Microsoft.Outlook.Explorer")
        Ribbon.OnLoad(UI)
        App.RaiseStartup()
        Return Me
    End Function

    ' Selects the mail in the main window and clicks the action button with this tag.
    Public Sub Act(ByVal m As Outlook.MailItem, ByVal tag As String)
        ' The selection is cleared first so the clicked button sees only this mail.
        Expl.ClearSelection()
        Expl.AddToSelection(m)
        Ribbon.ActionButtonClick(New Ctl(tag, Expl))
    End Sub
End Class

Public Module Harness
    Public ReadOnly Home As String = FileIO.SpecialDirectories.MyDocuments & "/Zalmenia"
    ''' <summary>
    ''' Tmp is where tests expect the add-in to write attachment files; one test locks a file there.
    ''' </summary>
    Public ReadOnly Tmp As String = LanteRa.mdlZalmenia.tmpFldr & "/Zalmenia"
    Public Data As String, Port As Integer
    ''' <summary>
    ''' Said holds every message box text, in the order the boxes appeared.
    ''' </summary>
    Public ReadOnly Said As New List(Of String)
    ''' <summary>
    ''' Reply answers Yes/No boxes; Reset sets it to No.
    ''' </summary>
    Public Reply As DialogResult
    Public OnForm As Func(Of Form, Boolean)
    ''' <summary>
    ''' Stuck is set once a test times out, so later Run calls fail at once instead of queuing
    ''' behind the blocked UI thread.
    ''' </summary>
    Private Ui As Control, Stuck As Boolean
    ''' <summary>
    ''' Done holds forms already handed to Answer, so each dialog is answered once although Tick
    ''' fires every 40 ms.
    ''' </summary>
    Private ReadOnly Done As New HashSet(Of Form)

    ''' <summary>
    ''' The Sales profile has buttons 11, 12 and 13 with content 1, 0 and 2; Support has button 21
    ''' with content 1. Tests build tags such as "11:1" from these.
    ''' </summary>
    Public Const Profiles As String = "<?xml version=""1.0""?><config><url>zalmenia/outlook/email_in.php?</url><sec_soket>0</sec_soket>" &
        "<ComposeButton>Zalmenia</ComposeButton><outlookProfiles><profile id=""1"" name=""Sales"">" &
        "<button label=""New Lead"" id=""11"" content=""1""/><button label=""Quick Note"" id=""12"" content=""0""/>" &
        "<button label=""Open Record"" id=""13"" content=""2""/></profile><profile id=""2"" name=""Support"">" &
        "<button label=""New Ticket"" id=""21"" content=""1""/></profile></outlookProfiles></config>"

    Public Function FreePort() As Integer
        ' Binding port 0 makes the system pick a free port, which is read and then released.
        Dim l As New Sockets.TcpListener(IPAddress.Loopback, 0)
        l.Start()
        FreePort = CType(l.LocalEndpoint, IPEndPoint).Port
        l.Stop()
    End Function

    ' Once a run: the server replacement on a free port with its data, a proxy as http_proxy
    ' would give, and the UI thread whose timer answers every dialog.
    Private Sub Init()
        ' Setup runs once per process: a non-null Ui means it is done.
        If Ui IsNot Nothing Then Return
        Port = FreePort()
        ' The data folder lies under the user profile and outlives runs. Reset clears its mails
        ' and log before each test.
        Data = Path.Combine(Environment.GetFolderPath(Environment.SpecialFolder.UserProfile), "zalmenia-server")
        Directory.CreateDirectory(Data & "/profiles")
        Directory.CreateDirectory(Data & "/downloads")
        ' The second account's password is escaped as &amp; in the XML.
        File.WriteAllText(Data & "/accounts.xml", "<accounts><account user=""demo"" password=""secret"" company=""100""/><account user=""ann"" password=""p&amp;ss"" company=""100""/></accounts>")
        File.WriteAllText(Data & "/profiles/100.xml", Profiles)
        ' Main loops forever, so the server runs on a background thread that ends with the
        ' process.
        Dim srv As New Thread(Sub() ZalmeniaServer.Main({CStr(Port), Data})) With {.IsBackground = True}
        srv.Start()
        WebRequest.DefaultWebProxy = New WebProxy("http://127.0.0.1:" & Port, True, {"127\.0\.0\.1", "localhost"})
        Dim ready As New ManualResetEvent(False)
        Dim t As New Thread(Sub()
                                Ui = New Control()
                                ' Reading Handle creates the control's window, which BeginInvoke
                                ' needs before Application.Run starts pumping.
                                Dim hwnd As IntPtr = Ui.Handle
                                Dim tm As New System.Windows.Forms.Timer With {.Interval = 40}
                                AddHandler tm.Tick, AddressOf Tick
                                tm.Start()
                                ready.Set()
                                Application.Run()
                            End Sub) With {.IsBackground = True}
        ' Windows Forms needs a single-threaded apartment.
        t.SetApartmentState(ApartmentState.STA)
        t.Start()
        ' The event is only set once the window and timer exist, so a wait of 30 s means the UI
        ' could not start.
        If Not ready.WaitOne(30000) Then Throw New TimeoutException("no UI thread (X display?)")
        ' Polls up to 100 times, 50 ms apart, until the server accepts connections.
        For i As Integer = 1 To 100
            Try
                Using c As New Sockets.TcpClient("127.0.0.1", Port)
                End Using
                Exit For
            Catch ex As Exception
                Thread.Sleep(50)
            End Try
        Next
    End Sub

    Private Sub Tick(ByVal sender As Object, ByVal e As EventArgs)
        Try
            For Each f As Form In Application.OpenForms.Cast(Of Form)().ToArray()
                ' Done.Add is False for forms already seen. Forms owned by another thread are
                ' skipped.
                If f.Visible AndAlso f.Modal AndAlso Not f.InvokeRequired AndAlso Done.Add(f) Then
                    ' The answer is queued rather than called, so the timer tick returns first.
                    Ui.BeginInvoke(New Action(Sub() Answer(f)))
                End If
            Next
        Catch ex As InvalidOperationException
        End Try
    End Sub

    ' A message box: its text is kept and Yes/No gets Reply, others OK. Another dialog goes to
    ' OnForm, or is closed.
    Private Sub Answer(ByVal f As Form)
        ' A message box's text and buttons are read from private fields of its form type via
        ' reflection.
        If f.GetType().Name = "MessageBoxForm" Then
            Dim fl As BindingFlags = BindingFlags.NonPublic Or BindingFlags.Instance
            Said.Add(CStr(f.GetType().GetField("msgbox_text", fl).GetValue(f)))
            Dim b As MessageBoxButtons = f.GetType().GetField("msgbox_buttons", fl).GetValue(f)
            ' Setting DialogResult ends the modal box with that result.
            f.DialogResult = If(b = MessageBoxButtons.YesNo, Reply, DialogResult.OK)
        ElseIf OnForm Is Nothing OrElse Not OnForm(f) Then
            f.Close()
        End If
    End Sub

    ' Runs a test on the UI thread from a clean state: no forms, no settings, no uploads.
    Public Sub Run(ByVal body As Action)
        Init()
        If Stuck Then Throw New TimeoutException("an earlier test left the UI thread stuck")
        Dim err As Exception = Nothing
        ' Reset and the test body run on the UI thread, so forms and Outlook objects belong to it
        ' and the timer can answer their dialogs.
        Dim r As IAsyncResult = Ui.BeginInvoke(New Action(
            Sub()
                Try
                    Reset()
                    body()
                Catch ex As Exception
                    err = ex
                End Try
            End Sub))
        ' After 60 s the test fails with the message box texts seen so far, and Stuck blocks later
        ' tests.
        If Not r.AsyncWaitHandle.WaitOne(60000) Then Stuck = True : Throw New TimeoutException("test did not finish: " & String.Join(" | ", Said))
        ' ExceptionDispatchInfo rethrows the test's exception with its original stack trace.
        If err IsNot Nothing Then ExceptionDispatchInfo.Capture(err).Throw()
    End Sub

    Private Sub Reset()
        For Each f As Form In Application.OpenForms.Cast(Of Form)().ToArray()
            ' Only forms owned by this thread are disposed.
            If Not f.InvokeRequired Then f.Dispose()
        Next
        Said.Clear() : Done.Clear() : Reply = DialogResult.No : OnForm = Nothing
        If Directory.Exists(Home) Then Directory.Delete(Home, True)
        If Directory.Exists(Data & "/mails") Then Directory.Delete(Data & "/mails", True)
        File.Delete(Data & "/server.log")
        ' The add-in keeps this state in shared fields, including a private static one cleared by
        ' reflection, which would otherwise carry over between tests.
        LanteRa.mdlZalmenia.strUrl = "" : LanteRa.mdlZalmenia.logSent = False
        LanteRa.InspectorHelperClass.InspectorsList.Clear()
        GetType(LanteRa.InspectorWrapper).GetField("ZalmeniaButtonNavigator", BindingFlags.NonPublic Or BindingFlags.Static).SetValue(Nothing, Nothing)
    End Sub

    ' csaddin.xml as Settings writes it.
    Public Sub Account(Optional ByVal url As String = Nothing, Optional ByVal pass As String = "secret", Optional ByVal profile As String = "Sales")
        ' User, password and company are encrypted with the add-in's own Encrypt and key. The URL
        ' defaults to the stub without a scheme.
        Dim k As String = LanteRa.mdlZalmenia.EncrKey
        Directory.CreateDirectory(Home)
        File.WriteAllText(Home & "/csaddin.xml", "<userdata><user>" & LanteRa.mdlZalmenia.Encrypt("demo", k) &
            "</user><Password>" & LanteRa.mdlZalmenia.Encrypt(pass, k) & "</Password><CompanyID>" & LanteRa.mdlZalmenia.Encrypt("100", k) &
            "</CompanyID><URL>" & If(url, "127.0.0.1:" & Port) & "</URL><Profile>" & profile &
            "</Profile><FrameWidth>40</FrameWidth><PopupHeight>700</PopupHeight><PopupWidth>900</PopupWidth></userdata>")
    End Sub

    ' The profiles as Download Profiles leaves them.
    Public Sub Config()
        Directory.CreateDirectory(Home)
        File.WriteAllText(Home & "/zalmenia_config.xml", Profiles)
    End Sub

    ''' <summary>
    ''' Returns the inner text of the first element with this name anywhere in csaddin.xml; it
    ''' throws if there is none.
    ''' </summary>
    Public Function Setting(ByVal name As String) As String
        Dim d As New XmlDocument
        d.Load(Home & "/csaddin.xml")
        Return d.SelectSingleNode("//" & name).InnerText
    End Function

    ' What the server holds for a mail: file name -> content.
    Public Function Uploaded(ByVal m As Outlook.MailItem) As Dictionary(Of String, String)
        ' The server stores uploads under mails/<mailId>, and the add-in sends the EntryID as
        ' mailId. A missing folder gives an empty dictionary.
        Dim dir As String = Data & "/mails/" & m.EntryID
        If Not Directory.Exists(dir) Then Return New Dictionary(Of String, String)
        Return Directory.GetFiles(dir).ToDictionary(Function(f) Path.GetFileName(f), Function(f) File.ReadAllText(f))
    End Function

    Public Function ServerLog() As String
        Return If(File.Exists(Data & "/server.log"), File.ReadAllText(Data & "/server.log"), "")
    End Function

    ' The link of the page frame the add-in left open.
    Public Function PopupLink() As String
        ' LastOrDefault takes the most recently opened page window, and the result is Nothing when
        ' none is open.
        Dim f As LanteRa.frmBrowser = Application.OpenForms.OfType(Of LanteRa.frmBrowser)().LastOrDefault()
        Return If(f Is Nothing, Nothing, f.RedirectToUrl)
    End Function

    Public Function Find(Of T As Control)(ByVal f As Form, ByVal name As String) As T
        ' Searches nested controls too. A missing name fails on index 0 of the empty result.
        Return CType(f.Controls.Find(name, True)(0), T)
    End Function
End Module
