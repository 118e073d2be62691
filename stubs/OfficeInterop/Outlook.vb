' Stand-in for the Outlook object model (Microsoft.Office.Interop.Outlook); the real interop
' assemblies need COM, which Mono lacks. Only the members the add-in calls, plus the host's side:
' Explorers.Add (open the main window), Items.Add + Save (fill a folder), Explorer.AddToSelection,
' MailItem.Display (open a mail), Application.RaiseStartup / ResetSession.
' Where Outlook has a method and an event of one name, the add-in's use decides which one the class
' shows; the other is reached through the interface, as with the real assemblies:
' CType(app, _Application).Quit / ApplicationEvents_11_Event.Quit, CType(insp, _Inspector).Close,
' CType(expl, _Explorer).Close, ItemEvents_10_Event.Send.

Namespace Microsoft.Office.Interop.Outlook

    Public Enum OlItemType
        olMailItem = 0
        olAppointmentItem = 1
        olContactItem = 2
        olTaskItem = 3
    End Enum

    Public Enum OlDefaultFolders
        olFolderDeletedItems = 3
        olFolderOutbox = 4
        olFolderSentMail = 5
        olFolderInbox = 6
        olFolderCalendar = 9
        olFolderContacts = 10
        olFolderTasks = 13
        olFolderDrafts = 16
    End Enum

    Public Enum OlMailRecipientType
        olOriginator = 0
        olTo = 1
        olCC = 2
        olBCC = 3
    End Enum

    Public Enum OlEditorType
        olEditorText = 1
        olEditorHTML = 2
        olEditorRTF = 3
        olEditorWord = 4
    End Enum

    Public Enum OlSaveAsType
        olTXT = 0
        olRTF = 1
        olMSG = 3
        olHTML = 5
        olMSGUnicode = 9
    End Enum

    Public Enum OlBusyStatus
        olFree = 0
        olTentative = 1
        olBusy = 2
        olOutOfOffice = 3
    End Enum

    Public Enum OlUserPropertyType
        olText = 1
        olNumber = 3
        olDateTime = 5
        olYesNo = 6
        olInteger = 20
    End Enum

    Public Enum OlInspectorClose
        olSave = 0
        olDiscard = 1
        olPromptForSave = 2
    End Enum

    Public Delegate Sub ApplicationEvents_11_StartupEventHandler()
    Public Delegate Sub ApplicationEvents_11_QuitEventHandler()
    Public Delegate Sub ExplorersEvents_NewExplorerEventHandler(ByVal Explorer As Explorer)
    Public Delegate Sub InspectorsEvents_NewInspectorEventHandler(ByVal Inspector As Inspector)
    Public Delegate Sub ExplorerEvents_10_SelectionChangeEventHandler()
    Public Delegate Sub ExplorerEvents_10_FolderSwitchEventHandler()
    Public Delegate Sub ExplorerEvents_10_CloseEventHandler()
    Public Delegate Sub InspectorEvents_10_ActivateEventHandler()
    Public Delegate Sub InspectorEvents_10_CloseEventHandler()
    Public Delegate Sub ItemEvents_10_OpenEventHandler(ByRef Cancel As Boolean)
    Public Delegate Sub ItemEvents_10_CloseEventHandler(ByRef Cancel As Boolean)
    Public Delegate Sub ItemEvents_10_SendEventHandler(ByRef Cancel As Boolean)

    Public Interface _Application
        Sub Quit()
    End Interface

    Public Interface ApplicationEvents_11_Event
        Event Startup As ApplicationEvents_11_StartupEventHandler
        Event Quit As ApplicationEvents_11_QuitEventHandler
    End Interface

    Public Interface _Explorer
        Sub Close()
    End Interface

    Public Interface _Inspector
        Sub Close(ByVal SaveMode As OlInspectorClose)
    End Interface

    Public Interface ItemEvents_10_Event
        Event Open As ItemEvents_10_OpenEventHandler
        Event Close As ItemEvents_10_CloseEventHandler
        Event Send As ItemEvents_10_SendEventHandler
    End Interface

    ' The running Outlook: every Application object attaches to the current one.
    Friend Class OutlookSession
        Friend Shared Current As New OutlookSession
        Friend Version As String = "14.0.0.0"
        Friend ReadOnly Explorers As New Explorers(Me)
        Friend ReadOnly Inspectors As New Inspectors(Me)
        Friend ReadOnly Ns As New [NameSpace](Me)
        Friend ActiveExplorer As Explorer
        Friend ActiveInspector As Inspector
        Friend Startup As ApplicationEvents_11_StartupEventHandler
        Friend Quit As ApplicationEvents_11_QuitEventHandler

        Friend Shared Function NewID() As String
            Return "00000000" & Guid.NewGuid().ToString("N").ToUpperInvariant()
        End Function

        Friend Function NewItem(ByVal type As OlItemType, ByVal folder As MAPIFolder) As ItemBase
            Select Case type
                Case OlItemType.olAppointmentItem : Return New AppointmentItem(Me, folder)
                Case OlItemType.olContactItem : Return New ContactItem(Me, folder)
                Case OlItemType.olTaskItem : Return New TaskItem(Me, folder)
                Case Else : Return New MailItem(Me, folder)
            End Select
        End Function
    End Class

    Public Class Application
        Implements _Application, ApplicationEvents_11_Event
        Private ReadOnly S As OutlookSession = OutlookSession.Current

        ' Host: a fresh Outlook session (folders, windows, event handlers) for the next Application.
        Public Shared Sub ResetSession()
            OutlookSession.Current = New OutlookSession
        End Sub

        Public ReadOnly Property Name As String = "Outlook"

        ''' <summary>
        ''' Settable here, which changes the version for the whole session and so the EditorType
        ''' that every inspector reports; Outlook's Version is read-only.
        ''' </summary>
        Public Property Version As String
            Get
                Return S.Version
            End Get
            Set(ByVal value As String)
                S.Version = value
            End Set
        End Property

        Public ReadOnly Property Explorers As Explorers
            Get
                Return S.Explorers
            End Get
        End Property

        Public ReadOnly Property Inspectors As Inspectors
            Get
                Return S.Inspectors
            End Get
        End Property

        Public ReadOnly Property Session As [NameSpace]
            Get
                Return S.Ns
            End Get
        End Property

        Public Function ActiveExplorer() As Explorer
            Return S.ActiveExplorer
        End Function

        Public Function ActiveInspector() As Inspector
            Return S.ActiveInspector
        End Function

        Public Function CreateItem(ByVal ItemType As OlItemType) As Object
            Return S.NewItem(ItemType, Nothing)
        End Function

        Public Sub Quit() Implements _Application.Quit
            ' Only raises the Quit event; unlike Outlook, no window closes and the session keeps
            ' running.
            RaiseEvent ApplicationEvents_11_Event_Quit()
        End Sub

        ' Host: Outlook has started and loaded its add-ins.
        Public Sub RaiseStartup()
            RaiseEvent Startup()
        End Sub

        Public Custom Event Startup As ApplicationEvents_11_StartupEventHandler Implements ApplicationEvents_11_Event.Startup
            AddHandler(ByVal value As ApplicationEvents_11_StartupEventHandler)
                S.Startup = CType([Delegate].Combine(S.Startup, value), ApplicationEvents_11_StartupEventHandler)
            End AddHandler
            RemoveHandler(ByVal value As ApplicationEvents_11_StartupEventHandler)
                S.Startup = CType([Delegate].Remove(S.Startup, value), ApplicationEvents_11_StartupEventHandler)
            End RemoveHandler
            RaiseEvent()
                If S.Startup IsNot Nothing Then S.Startup.Invoke()
            End RaiseEvent
        End Event

        Public Custom Event ApplicationEvents_11_Event_Quit As ApplicationEvents_11_QuitEventHandler Implements ApplicationEvents_11_Event.Quit
            AddHandler(ByVal value As ApplicationEvents_11_QuitEventHandler)
                S.Quit = CType([Delegate].Combine(S.Quit, value), ApplicationEvents_11_QuitEventHandler)
            End AddHandler
            RemoveHandler(ByVal value As ApplicationEvents_11_QuitEventHandler)
                S.Quit = CType([Delegate].Remove(S.Quit, value), ApplicationEvents_11_QuitEventHandler)
            End RemoveHandler
            RaiseEvent()
                If S.Quit IsNot Nothing Then S.Quit.Invoke()
            End RaiseEvent
        End Event
    End Class

    Public Class [NameSpace]
        Private ReadOnly S As OutlookSession
        Private ReadOnly Folders As New Dictionary(Of OlDefaultFolders, MAPIFolder)

        Friend Sub New(ByVal s As OutlookSession)
            Me.S = s
            ' The current user is made from the system login name and a local address, not from a
            ' mail account as in Outlook.
            CurrentUser = New Recipient(Environment.UserName, Environment.UserName & "@localhost")
        End Sub

        Public ReadOnly Property CurrentUser As Recipient

        Public ReadOnly Property MAPIOBJECT As Object
            Get
                ' Gives this object itself, where Outlook gives the underlying MAPI session as a
                ' COM object.
                Return Me
            End Get
        End Property

        Public Function GetDefaultFolder(ByVal FolderType As OlDefaultFolders) As MAPIFolder
            If Not Folders.ContainsKey(FolderType) Then Folders(FolderType) = New MAPIFolder(S, FolderType)
            Return Folders(FolderType)
        End Function

        Public Function GetAddressEntryFromID(ByVal ID As String) As AddressEntry
            ' Only the current user's ID is found; any other ID, even a recipient's, throws, while
            ' Outlook looks up any address entry.
            If CurrentUser.AddressEntry.ID = ID Then Return CurrentUser.AddressEntry
            Throw New COMException("Could not find the address entry " & ID & ".")
        End Function
    End Class

    Public Class MAPIFolder
        Friend ReadOnly S As OutlookSession

        Friend Sub New(ByVal s As OutlookSession, ByVal kind As OlDefaultFolders)
            Me.S = s
            Items = New Items(Me)
            Select Case kind
                Case OlDefaultFolders.olFolderInbox : Name = "Inbox"
                Case OlDefaultFolders.olFolderSentMail : Name = "Sent Items"
                Case OlDefaultFolders.olFolderDeletedItems : Name = "Deleted Items"
                Case OlDefaultFolders.olFolderCalendar : Name = "Calendar" : DefaultItemType = OlItemType.olAppointmentItem
                Case OlDefaultFolders.olFolderContacts : Name = "Contacts" : DefaultItemType = OlItemType.olContactItem
                Case OlDefaultFolders.olFolderTasks : Name = "Tasks" : DefaultItemType = OlItemType.olTaskItem
                Case Else : Name = kind.ToString().Substring(8)
            End Select
        End Sub

        Public Property Name As String
        Public ReadOnly Property Items As Items
        Public ReadOnly Property DefaultItemType As OlItemType
    End Class

    Public Class Items
        Implements IEnumerable
        Private ReadOnly Folder As MAPIFolder
        Friend ReadOnly L As New List(Of ItemBase)

        Friend Sub New(ByVal folder As MAPIFolder)
            Me.Folder = folder
        End Sub

        Public ReadOnly Property Count As Integer
            Get
                Return L.Count
            End Get
        End Property

        ' 1-based, or the Subject of the item.
        Default Public ReadOnly Property Item(ByVal Index As Object) As Object
            Get
                If TypeOf Index Is String Then Return L.Find(Function(i) i.Subject = CStr(Index))
                Return L(CInt(Index) - 1)
            End Get
        End Property

        ' As in Outlook: a new item of the folder's kind (or of the given OlItemType / message
        ' class) that enters the folder when it is saved.
        Public Function Add(Optional ByVal Type As Object = Nothing) As Object
            Dim kind As OlItemType = Folder.DefaultItemType
            Dim cls As String = TryCast(Type, String)
            If cls IsNot Nothing Then
                ' Any other class, such as "IPM.Post", gives a MailItem carrying that class, where
                ' Outlook makes the item type that the class belongs to.
                kind = If(cls.StartsWith("IPM.Appointment"), OlItemType.olAppointmentItem,
                       If(cls.StartsWith("IPM.Contact"), OlItemType.olContactItem,
                       If(cls.StartsWith("IPM.Task"), OlItemType.olTaskItem, OlItemType.olMailItem)))
            ElseIf Given(Type) Then
                kind = CType(Type, OlItemType)
            End If
            Dim it As ItemBase = Folder.S.NewItem(kind, Folder)
            If cls IsNot Nothing Then it.MessageClass = cls
            Return it
        End Function

        Public Function GetEnumerator() As IEnumerator Implements IEnumerable.GetEnumerator
            Return L.ToArray().GetEnumerator()
        End Function
    End Class

    Public Class Explorers
        Implements IEnumerable
        Private ReadOnly S As OutlookSession
        Friend ReadOnly L As New List(Of Explorer)

        Friend Sub New(ByVal s As OutlookSession)
            Me.S = s
        End Sub

        Public Event NewExplorer As ExplorersEvents_NewExplorerEventHandler

        Public ReadOnly Property Count As Integer
            Get
                Return L.Count
            End Get
        End Property

        Default Public ReadOnly Property Item(ByVal Index As Object) As Explorer
            Get
                Return L(CInt(Index) - 1)
            End Get
        End Property

        ' Host: opens a main window on the folder; it becomes the active explorer.
        Public Function Add(ByVal Folder As Object, Optional ByVal DisplayMode As Object = Nothing) As Explorer
            Dim e As New Explorer(S, CType(Folder, MAPIFolder))
            L.Add(e)
            RaiseEvent NewExplorer(e)
            ' The window becomes active at once, and DisplayMode is ignored; in Outlook an added
            ' explorer is neither shown nor active until its Display is called.
            S.ActiveExplorer = e
            Return e
        End Function

        Public Function GetEnumerator() As IEnumerator Implements IEnumerable.GetEnumerator
            Return L.ToArray().GetEnumerator()
        End Function
    End Class

    Public Class Explorer
        Implements _Explorer
        Private ReadOnly S As OutlookSession
        Private Folder As MAPIFolder
        Private ReadOnly Sel As New List(Of Object)

        Friend Sub New(ByVal s As OutlookSession, ByVal folder As MAPIFolder)
            Me.S = s
            Me.Folder = folder
        End Sub

        Public Event SelectionChange As ExplorerEvents_10_SelectionChangeEventHandler
        Public Event FolderSwitch As ExplorerEvents_10_FolderSwitchEventHandler
        Public Event Close As ExplorerEvents_10_CloseEventHandler

        ' Switching folders empties the selection (SelectionChange follows FolderSwitch then).
        Public Property CurrentFolder As MAPIFolder
            Get
                Return Folder
            End Get
            Set(ByVal value As MAPIFolder)
                Folder = value
                Dim hadSelection As Boolean = Sel.Count > 0
                Sel.Clear()
                RaiseEvent FolderSwitch()
                If hadSelection Then RaiseEvent SelectionChange()
            End Set
        End Property

        Public ReadOnly Property Selection As Selection
            Get
                Return New Selection(Sel)
            End Get
        End Property

        Public ReadOnly Property Session As [NameSpace]
            Get
                Return S.Ns
            End Get
        End Property

        Public Sub AddToSelection(ByVal Item As Object)
            If Not Sel.Contains(Item) Then Sel.Add(Item)
            RaiseEvent SelectionChange()
        End Sub

        Public Sub ClearSelection()
            Sel.Clear()
            RaiseEvent SelectionChange()
        End Sub

        Private Sub CloseWindow() Implements _Explorer.Close
            RaiseEvent Close()
            S.Explorers.L.Remove(Me)
            ' The session keeps running after the last window closes; Outlook would exit once no
            ' explorer or inspector is left.
            If S.ActiveExplorer Is Me Then S.ActiveExplorer = If(S.Explorers.L.Count > 0, S.Explorers.L(S.Explorers.L.Count - 1), Nothing)
        End Sub

        Public Overrides Function ToString() As String
            Return "Microsoft.Office.Interop.Outlook.ExplorerClass"
        End Function
    End Class

    Public Class Selection
        Implements IEnumerable
        Private ReadOnly L As List(Of Object)

        Friend Sub New(ByVal items As List(Of Object))
            L = New List(Of Object)(items)
        End Sub

        Public ReadOnly Property Count As Integer
            Get
                Return L.Count
            End Get
        End Property

        Default Public ReadOnly Property Item(ByVal Index As Object) As Object
            Get
                Return L(CInt(Index) - 1)
            End Get
        End Property

        Public Function GetEnumerator() As IEnumerator Implements IEnumerable.GetEnumerator
            Return L.GetEnumerator()
        End Function
    End Class

    Public Class Inspectors
        Implements IEnumerable
        Private ReadOnly S As OutlookSession
        Friend ReadOnly L As New List(Of Inspector)

        Friend Sub New(ByVal s As OutlookSession)
            Me.S = s
        End Sub

        Public Event NewInspector As InspectorsEvents_NewInspectorEventHandler

        Friend Sub Opened(ByVal i As Inspector)
            L.Add(i)
            RaiseEvent NewInspector(i)
        End Sub

        Public ReadOnly Property Count As Integer
            Get
                Return L.Count
            End Get
        End Property

        Default Public ReadOnly Property Item(ByVal Index As Object) As Inspector
            Get
                Return L(CInt(Index) - 1)
            End Get
        End Property

        Public Function GetEnumerator() As IEnumerator Implements IEnumerable.GetEnumerator
            Return L.ToArray().GetEnumerator()
        End Function
    End Class

    Public Class Inspector
        Implements _Inspector
        Private ReadOnly S As OutlookSession

        Friend Sub New(ByVal s As OutlookSession, ByVal item As Object)
            Me.S = s
            CurrentItem = item
        End Sub

        Public Event Activate As InspectorEvents_10_ActivateEventHandler
        Public Event Close As InspectorEvents_10_CloseEventHandler

        Public ReadOnly Property CurrentItem As Object
        ''' <summary>
        ''' Each window starts with no bars at all, where Outlook's inspectors also hold built-in
        ''' ones.
        ''' </summary>
        Public ReadOnly Property CommandBars As New Microsoft.Office.Core.CommandBars

        ' Outlook 2003 edits mail in its HTML editor, 2007 and later in Word.
        Public ReadOnly Property EditorType As OlEditorType
            Get
                ' Only the major version decides here, and a part below 12 gives HTML; Outlook
                ' 2003 also picks the editor by the mail's format and by whether Word is set as
                ' the editor.
                Return If(CInt(S.Version.Split("."c)(0)) < 12, OlEditorType.olEditorHTML, OlEditorType.olEditorWord)
            End Get
        End Property

        Public ReadOnly Property Session As [NameSpace]
            Get
                Return S.Ns
            End Get
        End Property

        Friend Sub Activated()
            S.ActiveInspector = Me
            RaiseEvent Activate()
        End Sub

        ' The item's Close comes first and may cancel; then the window's Close, and it is gone.
        Private Sub CloseWindow(ByVal SaveMode As OlInspectorClose) Implements _Inspector.Close
            Dim mail As MailItem = TryCast(CurrentItem, MailItem)
            If mail IsNot Nothing AndAlso mail.Closing() Then Return
            ' olPromptForSave shows no prompt and saves nothing here, the same as olDiscard;
            ' Outlook asks the user when the item has changed.
            If mail IsNot Nothing AndAlso SaveMode = OlInspectorClose.olSave Then mail.Save()
            RaiseEvent Close()
            S.Inspectors.L.Remove(Me)
            If mail IsNot Nothing Then mail.Insp = Nothing
            If S.ActiveInspector Is Me Then S.ActiveInspector = If(S.Inspectors.L.Count > 0, S.Inspectors.L(S.Inspectors.L.Count - 1), Nothing)
        End Sub

        Public Overrides Function ToString() As String
            Return "Microsoft.Office.Interop.Outlook.InspectorClass"
        End Function
    End Class

    ' What all items share: identity, folder, user properties, Save and Delete.
    Public MustInherit Class ItemBase
        Friend ReadOnly S As OutlookSession
        Friend Folder As MAPIFolder
        Private ReadOnly Props As New List(Of UserProperty)

        Friend Sub New(ByVal s As OutlookSession, ByVal folder As MAPIFolder, ByVal messageClass As String)
            Me.S = s
            Me.Folder = folder
            Me.MessageClass = messageClass
            UserProperties = New UserProperties(Props)
            ItemProperties = New ItemProperties(Props)
        End Sub

        Friend MustOverride ReadOnly Property HomeFolder As OlDefaultFolders

        Public Property Subject As String = ""
        Public Overridable Property Body As String = ""
        Public Property MessageClass As String
        Public ReadOnly Property EntryID As String
        Public ReadOnly Property UserProperties As UserProperties
        Public ReadOnly Property ItemProperties As ItemProperties

        Public ReadOnly Property Parent As Object
            Get
                Return Folder
            End Get
        End Property

        ' Gives the item its EntryID and puts it in its folder (the default one for its kind if none).
        Public Sub Save()
            If _EntryID Is Nothing Then _EntryID = OutlookSession.NewID()
            If Folder Is Nothing Then Folder = S.Ns.GetDefaultFolder(HomeFolder)
            If Not Folder.Items.L.Contains(Me) Then Folder.Items.L.Add(Me)
        End Sub

        ''' <summary>
        ''' The item only leaves its folder and keeps its Folder, so a later Save puts it back;
        ''' Outlook moves a deleted item to Deleted Items.
        ''' </summary>
        Public Sub Delete()
            If Folder IsNot Nothing Then Folder.Items.L.Remove(Me)
        End Sub

        Friend Sub MoveTo(ByVal f As MAPIFolder)
            Delete()
            Folder = f
            Save()
        End Sub
    End Class

    Public Class MailItem
        Inherits ItemBase
        Implements ItemEvents_10_Event
        Private Text As String = ""
        Private Html As String = ""
        Friend Insp As Inspector
        Private Shared ReadOnly Tags As New Dictionary(Of String, String) From {
            {"0037001E", "Subject"}, {"1000001E", "Body"}, {"1013001E", "HTMLBody"}, {"001A001E", "MessageClass"},
            {"0042001E", "SenderName"}, {"0C1A001E", "SenderName"},
            {"0065001E", "SenderEmailAddress"}, {"0C1F001E", "SenderEmailAddress"},
            {"0064001E", "SenderEmailType"}, {"0C1E001E", "SenderEmailType"},
            {"0E04001E", "To"}, {"0E03001E", "CC"}}

        Friend Sub New(ByVal s As OutlookSession, ByVal folder As MAPIFolder)
            MyBase.New(s, folder, "IPM.Note")
            PropertyAccessor = New PropertyAccessor(Me, Tags)
        End Sub

        Friend Overrides ReadOnly Property HomeFolder As OlDefaultFolders
            Get
                Return OlDefaultFolders.olFolderDrafts
            End Get
        End Property

        Public Event Open As ItemEvents_10_OpenEventHandler Implements ItemEvents_10_Event.Open
        Public Event Close As ItemEvents_10_CloseEventHandler Implements ItemEvents_10_Event.Close
        Public Event ItemEvents_10_Event_Send As ItemEvents_10_SendEventHandler Implements ItemEvents_10_Event.Send

        Public ReadOnly Property Recipients As New Recipients
        Public ReadOnly Property Attachments As New Attachments
        Public ReadOnly Property PropertyAccessor As PropertyAccessor
        Public ReadOnly Property Sender As New AddressEntry("", "", "")
        ''' <summary>
        ''' ReceivedTime and Sent can be written here; in Outlook both are read-only.
        ''' </summary>
        Public Property ReceivedTime As Date = #1/1/4501#
        Public Property Sent As Boolean

        ''' <summary>
        ''' This property and the next two can be written here, and all three change the one Sender
        ''' entry; in Outlook they are read-only.
        ''' </summary>
        Public Property SenderName As String
            Get
                Return Sender.Name
            End Get
            Set(ByVal value As String)
                Sender.Name = value
            End Set
        End Property

        Public Property SenderEmailAddress As String
            Get
                Return Sender.Address
            End Get
            Set(ByVal value As String)
                Sender.Address = value
            End Set
        End Property

        Public Property SenderEmailType As String
            Get
                Return Sender.Type
            End Get
            Set(ByVal value As String)
                Sender.Type = value
            End Set
        End Property

        Public Property [To] As String
            Get
                Return Recipients.Names(OlMailRecipientType.olTo)
            End Get
            Set(ByVal value As String)
                Recipients.SetNames(OlMailRecipientType.olTo, value)
            End Set
        End Property

        Public Property CC As String
            Get
                Return Recipients.Names(OlMailRecipientType.olCC)
            End Get
            Set(ByVal value As String)
                Recipients.SetNames(OlMailRecipientType.olCC, value)
            End Set
        End Property

        ' Body and HTMLBody are two views of one text, as in Outlook.
        Public Overrides Property Body As String
            Get
                Return Text
            End Get
            Set(ByVal value As String)
                Text = If(value, "")
                Html = ""
            End Set
        End Property

        Public Property HTMLBody As String
            Get
                ' Built from the plain text when no HTML was set: Body "a<b" reads back as a bare
                ' page holding <pre>a&lt;b</pre>, not the markup Outlook generates.
                If Html = "" AndAlso Text <> "" Then Return "<html><body><pre>" & WebUtility.HtmlEncode(Text) & "</pre></body></html>"
                Return Html
            End Get
            Set(ByVal value As String)
                Html = If(value, "")
                ' The text is derived by dropping head, style and script blocks, turning line
                ' breaks and paragraph or div ends into CRLF, removing the remaining tags and
                ' decoding entities; "<p>Hi &amp; bye</p>" gives "Hi & bye" once the trailing CRLF
                ' is trimmed. Outlook derives Body its own way.
                Dim t As String = Regex.Replace(Html, "(?is)<(head|style|script)[^>]*>.*?</\1>", "")
                t = Regex.Replace(t, "(?i)<br\s*/?>|</p>|</div>", vbCrLf)
                Text = WebUtility.HtmlDecode(Regex.Replace(t, "<[^>]*>", "")).Trim()
            End Set
        End Property

        ' The item's window, made when first asked for (shown only by Display).
        Public ReadOnly Property GetInspector As Inspector
            Get
                If Insp Is Nothing Then Insp = New Inspector(S, Me)
                Return Insp
            End Get
        End Property

        ' Host: opens the mail in a window: NewInspector, then the item's Open, then Activate.
        Public Sub Display(Optional ByVal Modal As Object = Nothing)
            ' Modal is ignored here; the call never blocks the way a modal Outlook window does.
            Dim i As Inspector = GetInspector
            If Not S.Inspectors.L.Contains(i) Then
                S.Inspectors.Opened(i)
                Dim cancel As Boolean
                RaiseEvent Open(cancel)
                If cancel Then
                    S.Inspectors.L.Remove(i)
                    Insp = Nothing
                    Return
                End If
            End If
            i.Activated()
        End Sub

        Friend Function Closing() As Boolean
            Dim cancel As Boolean
            RaiseEvent Close(cancel)
            Return cancel
        End Function

        ' Sends from the current user: the window closes and the item moves to Sent Items.
        Public Sub Send()
            Dim cancel As Boolean
            ' Only the item's Send event is raised; there is no Application-level ItemSend here as
            ' there is in Outlook.
            RaiseEvent ItemEvents_10_Event_Send(cancel)
            If cancel Then Return
            If SenderEmailAddress = "" Then
                Dim u As AddressEntry = S.Ns.CurrentUser.AddressEntry
                SenderName = u.Name : SenderEmailAddress = u.Address : SenderEmailType = u.Type
            End If
            Sent = True
            ReceivedTime = Now
            If Insp IsNot Nothing AndAlso S.Inspectors.L.Contains(Insp) Then CType(Insp, _Inspector).Close(OlInspectorClose.olDiscard)
            ' Nothing is transmitted: the item keeps its EntryID and goes straight to Sent Items,
            ' where Outlook passes it through the Outbox.
            MoveTo(S.Ns.GetDefaultFolder(OlDefaultFolders.olFolderSentMail))
        End Sub

        ' Text for olTXT, the HTML for olHTML, otherwise a MIME message with the attachments.
        Public Sub SaveAs(ByVal Path As String, Optional ByVal Type As Object = Nothing)
            ' olMSG is the default, and every type except olTXT and olHTML, olRTF included, writes
            ' the MIME text below rather than the MSG or RTF file Outlook writes.
            Dim kind As OlSaveAsType = If(Given(Type), CType(Type, OlSaveAsType), OlSaveAsType.olMSG)
            If kind = OlSaveAsType.olHTML Then File.WriteAllText(Path, HTMLBody) : Return
            Dim sb As New StringBuilder()
            Dim from As String = If(SenderName <> "", """" & SenderName & """ <" & SenderEmailAddress & ">", SenderEmailAddress)
            If kind = OlSaveAsType.olTXT Then
                sb.AppendLine("From:" & vbTab & from).AppendLine("Sent:" & vbTab & ReceivedTime.ToString("F")).AppendLine("To:" & vbTab & [To])
                If CC <> "" Then sb.AppendLine("Cc:" & vbTab & CC)
                sb.AppendLine("Subject:" & vbTab & Subject).AppendLine().Append(Body)
                File.WriteAllText(Path, sb.ToString()) : Return
            End If
            Const b As String = "=_LanteRa_part"
            sb.AppendLine("From: " & from).AppendLine("To: " & [To])
            If CC <> "" Then sb.AppendLine("Cc: " & CC)
            sb.AppendLine("Subject: " & Subject).AppendLine("Date: " & ReceivedTime.ToString("r"))
            sb.AppendLine("MIME-Version: 1.0").AppendLine("Content-Type: multipart/mixed; boundary=""" & b & """").AppendLine()
            sb.AppendLine("--" & b).AppendLine("Content-Type: text/html; charset=utf-8").AppendLine().AppendLine(HTMLBody)
            For Each a As Attachment In Attachments
                sb.AppendLine("--" & b).AppendLine("Content-Type: application/octet-stream; name=""" & a.FileName & """")
                sb.AppendLine("Content-Transfer-Encoding: base64").AppendLine("Content-Disposition: attachment; filename=""" & a.FileName & """").AppendLine()
                sb.AppendLine(Convert.ToBase64String(a.Data, Base64FormattingOptions.InsertLineBreaks))
            Next
            sb.AppendLine("--" & b & "--")
            File.WriteAllText(Path, sb.ToString())
        End Sub
    End Class

    Public Class AppointmentItem
        Inherits ItemBase

        Friend Sub New(ByVal s As OutlookSession, ByVal folder As MAPIFolder)
            MyBase.New(s, folder, "IPM.Appointment")
        End Sub

        Friend Overrides ReadOnly Property HomeFolder As OlDefaultFolders
            Get
                Return OlDefaultFolders.olFolderCalendar
            End Get
        End Property

        Public Property Location As String = ""
        Public Property Start As Date
        Public Property [End] As Date
        Public Property ReminderSet As Boolean
        Public Property ReminderMinutesBeforeStart As Integer
        Public Property BusyStatus As OlBusyStatus = OlBusyStatus.olBusy
        Public Property IsOnlineMeeting As Boolean
    End Class

    Public Class ContactItem
        Inherits ItemBase

        Friend Sub New(ByVal s As OutlookSession, ByVal folder As MAPIFolder)
            MyBase.New(s, folder, "IPM.Contact")
        End Sub

        Friend Overrides ReadOnly Property HomeFolder As OlDefaultFolders
            Get
                Return OlDefaultFolders.olFolderContacts
            End Get
        End Property

        Public Property FirstName As String = ""
        Public Property LastName As String = ""
        Public Property MiddleName As String = ""
        Public Property Title As String = ""
        Public Property BusinessTelephoneNumber As String = ""
        Public Property MobileTelephoneNumber As String = ""
        Public Property HomeTelephoneNumber As String = ""
        Public Property BusinessFaxNumber As String = ""
        Public Property Email1Address As String = ""
        Public Property BusinessAddressStreet As String = ""
        Public Property BusinessAddressCity As String = ""
        Public Property BusinessAddressState As String = ""
        Public Property BusinessAddressPostalCode As String = ""
        Public Property BusinessAddressCountry As String = ""
    End Class

    Public Class TaskItem
        Inherits ItemBase

        Friend Sub New(ByVal s As OutlookSession, ByVal folder As MAPIFolder)
            MyBase.New(s, folder, "IPM.Task")
        End Sub

        Friend Overrides ReadOnly Property HomeFolder As OlDefaultFolders
            Get
                Return OlDefaultFolders.olFolderTasks
            End Get
        End Property
    End Class

    Public Class UserProperty
        Public Property Name As String
        Public Property Type As OlUserPropertyType
        Public Property Value As Object
    End Class

    ' UserProperties and ItemProperties are two views of the item's one list of custom properties.
    Public Class UserProperties
        Implements IEnumerable
        Private ReadOnly L As List(Of UserProperty)

        Friend Sub New(ByVal list As List(Of UserProperty))
            L = list
        End Sub

        Public ReadOnly Property Count As Integer
            Get
                Return L.Count
            End Get
        End Property

        ' 1-based, or the property's name (Nothing when there is none).
        Default Public ReadOnly Property Item(ByVal Index As Object) As UserProperty
            Get
                If TypeOf Index Is String Then Return Find(CStr(Index))
                Return L(CInt(Index) - 1)
            End Get
        End Property

        Public Function Find(ByVal Name As String) As UserProperty
            Return L.Find(Function(p) String.Equals(p.Name, Name, StringComparison.OrdinalIgnoreCase))
        End Function

        ''' <summary>
        ''' AddToFolderFields and DisplayFormat are ignored, so no folder field is made; an existing
        ''' name, matched in any case, returns that property instead of a new one.
        ''' </summary>
        Public Function Add(ByVal Name As String, ByVal Type As OlUserPropertyType, Optional ByVal AddToFolderFields As Object = Nothing, Optional ByVal DisplayFormat As Object = Nothing) As UserProperty
            Dim p As UserProperty = Find(Name)
            If p Is Nothing Then
                p = New UserProperty With {.Name = Name, .Type = Type}
                L.Add(p)
            End If
            Return p
        End Function

        Public Function GetEnumerator() As IEnumerator Implements IEnumerable.GetEnumerator
            Return L.ToArray().GetEnumerator()
        End Function
    End Class

    Public Class ItemProperty
        Private ReadOnly P As UserProperty

        Friend Sub New(ByVal p As UserProperty)
            Me.P = p
        End Sub

        Public ReadOnly Property Name As String
            Get
                Return P.Name
            End Get
        End Property

        Public Property Value As Object
            Get
                Return P.Value
            End Get
            Set(ByVal value As Object)
                P.Value = value
            End Set
        End Property
    End Class

    Public Class ItemProperties
        Private ReadOnly Users As UserProperties
        Private ReadOnly L As List(Of UserProperty)

        Friend Sub New(ByVal list As List(Of UserProperty))
            L = list
            Users = New UserProperties(list)
        End Sub

        Public ReadOnly Property Count As Integer
            Get
                Return L.Count
            End Get
        End Property

        ' 0-based, as in Outlook, or the property's name.
        Default Public ReadOnly Property Item(ByVal Index As Object) As ItemProperty
            Get
                ' Only custom properties are listed, so a built-in name such as "Subject" gives
                ' Nothing; Outlook's ItemProperties also holds the item's built-in properties.
                Dim p As UserProperty = If(TypeOf Index Is String, Users.Find(CStr(Index)), L(CInt(Index)))
                Return If(p Is Nothing, Nothing, New ItemProperty(p))
            End Get
        End Property

        Public Function Add(ByVal Name As String, ByVal Type As OlUserPropertyType, Optional ByVal AddToFolderFields As Object = Nothing, Optional ByVal DisplayFormat As Object = Nothing) As ItemProperty
            Return New ItemProperty(Users.Add(Name, Type))
        End Function
    End Class

    Public Class Recipients
        Implements IEnumerable
        Private ReadOnly L As New List(Of Recipient)

        Public ReadOnly Property Count As Integer
            Get
                Return L.Count
            End Get
        End Property

        Default Public ReadOnly Property Item(ByVal Index As Object) As Recipient
            Get
                Return L(CInt(Index) - 1)
            End Get
        End Property

        Public Function Add(ByVal Name As String) As Recipient
            ' The name is taken at once as an SMTP address, with no address book lookup such as
            ' Outlook's Resolve performs.
            Dim r As New Recipient(Name, Name)
            L.Add(r)
            Return r
        End Function

        Public Function GetEnumerator() As IEnumerator Implements IEnumerable.GetEnumerator
            Return L.ToArray().GetEnumerator()
        End Function

        Friend Function Names(ByVal type As OlMailRecipientType) As String
            Return String.Join("; ", L.FindAll(Function(r) r.Type = type).ConvertAll(Function(r) r.Name))
        End Function

        Friend Sub SetNames(ByVal type As OlMailRecipientType, ByVal value As String)
            L.RemoveAll(Function(r) r.Type = type)
            For Each n As String In If(value, "").Split(";"c, ","c)
                If n.Trim() <> "" Then Add(n.Trim()).Type = type
            Next
        End Sub
    End Class

    Public Class Recipient
        Friend Sub New(ByVal name As String, ByVal address As String)
            AddressEntry = New AddressEntry(name, address, "SMTP")
        End Sub

        Public ReadOnly Property AddressEntry As AddressEntry
        Public Property Type As Integer = OlMailRecipientType.olTo

        Public Property Name As String
            Get
                Return AddressEntry.Name
            End Get
            Set(ByVal value As String)
                AddressEntry.Name = value
            End Set
        End Property

        Public Property Address As String
            Get
                Return AddressEntry.Address
            End Get
            Set(ByVal value As String)
                AddressEntry.Address = value
            End Set
        End Property
    End Class

    Public Class AddressEntry
        Private Shared ReadOnly Tags As New Dictionary(Of String, String) From {
            {"3001001E", "Name"}, {"3002001E", "Type"}, {"3003001E", "Address"}}

        Friend Sub New(ByVal name As String, ByVal address As String, ByVal type As String)
            Me.Name = name
            Me.Address = address
            Me.Type = type
            PropertyAccessor = New PropertyAccessor(Me, Tags)
        End Sub

        Public Property Name As String
        Public Property Address As String
        Public Property Type As String
        Public ReadOnly Property ID As String = OutlookSession.NewID()
        Public ReadOnly Property PropertyAccessor As PropertyAccessor
    End Class

    Public Class Attachments
        Implements IEnumerable
        Private ReadOnly L As New List(Of Attachment)

        Public ReadOnly Property Count As Integer
            Get
                Return L.Count
            End Get
        End Property

        Default Public ReadOnly Property Item(ByVal Index As Object) As Attachment
            Get
                Return L(CInt(Index) - 1)
            End Get
        End Property

        ' Keeps a copy of the file, as Outlook does.
        Public Function Add(ByVal Source As Object, Optional ByVal Type As Object = Nothing, Optional ByVal Position As Object = Nothing, Optional ByVal DisplayName As Object = Nothing) As Attachment
            ' Source must be a file path, and "docs\a.txt" is stored as "a.txt"; an Outlook item,
            ' which Outlook also accepts, fails the CStr. Type and Position are ignored.
            Dim src As String = CStr(Source)
            Dim a As New Attachment(src.Substring(src.LastIndexOfAny({"/"c, "\"c}) + 1), File.ReadAllBytes(src))
            If Given(DisplayName) Then a.DisplayName = CStr(DisplayName)
            L.Add(a)
            Return a
        End Function

        Public Function GetEnumerator() As IEnumerator Implements IEnumerable.GetEnumerator
            Return L.ToArray().GetEnumerator()
        End Function
    End Class

    Public Class Attachment
        Friend ReadOnly Data As Byte()

        Friend Sub New(ByVal fileName As String, ByVal data As Byte())
            Me.FileName = fileName
            DisplayName = fileName
            Me.Data = data
        End Sub

        Public ReadOnly Property FileName As String
        Public Property DisplayName As String

        Public ReadOnly Property Size As Integer
            Get
                Return Data.Length
            End Get
        End Property

        Public Sub SaveAsFile(ByVal Path As String)
            File.WriteAllBytes(Path, Data)
        End Sub
    End Class

    ' MAPI properties by schema name ("http://schemas.microsoft.com/mapi/proptag/0x007D001E"):
    ' tags that are properties of the object read and write those; any other keeps what was set.
    Public Class PropertyAccessor
        Private ReadOnly Owner As Object
        Private ReadOnly Tags As Dictionary(Of String, String)
        Private ReadOnly Values As New Dictionary(Of String, Object)(StringComparer.OrdinalIgnoreCase)

        Friend Sub New(ByVal owner As Object, ByVal tags As Dictionary(Of String, String))
            Me.Owner = owner
            Me.Tags = tags
        End Sub

        ' The 8-digit tag, with Unicode (001F) strings taken as their 001E twins.
        Private Shared Function Key(ByVal SchemaName As String) As String
            Dim i As Integer = SchemaName.IndexOf("/proptag/0x", StringComparison.OrdinalIgnoreCase)
            If i < 0 Then Return SchemaName
            Dim tag As String = SchemaName.Substring(i + 11).ToUpperInvariant()
            Return If(tag.EndsWith("001F"), tag.Substring(0, tag.Length - 4) & "001E", tag)
        End Function

        Public Function GetProperty(ByVal SchemaName As String) As Object
            Dim k As String = Key(SchemaName)
            If Tags.ContainsKey(k) Then Return CallByName(Owner, Tags(k), CallType.Get)
            If Values.ContainsKey(k) Then Return Values(k)
            Throw New COMException("The property """ & SchemaName & """ is unknown or cannot be found.")
        End Function

        Public Sub SetProperty(ByVal SchemaName As String, ByVal Value As Object)
            Dim k As String = Key(SchemaName)
            If Tags.ContainsKey(k) Then CallByName(Owner, Tags(k), CallType.Let, Value) Else Values(k) = Value
        End Sub
    End Class

End Namespace
