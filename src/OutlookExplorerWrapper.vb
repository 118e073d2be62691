' Abstract base for wrapping one Outlook Explorer window, holding the wrapped Explorer and a Guid
' identity. It exposes a Closed event whose handler receives that Guid, so a listener can tell
' which wrapper closed. It also offers empty overridable hooks named after Explorer events. A
' subclass overrides only the hooks it needs, and the rest do nothing.
Imports Microsoft.Office.Interop.Outlook

Friend Delegate Sub ExplorerWrapperClosedEventHandler(id As Guid)

   ''' <summary> Base class for Explorer Wrapper </summary>
Friend MustInherit Class OutlookExplorerWrapper
	''' <summary>
	''' Always returns Nothing, so a caller gets no wrapper from this base class and must handle a
	''' Nothing result.
	''' </summary>
	Public Shared Function GetWrapperFor(explorer As Explorer) As OutlookExplorerWrapper
		Return Nothing
	End Function

	Public Event Closed As ExplorerWrapperClosedEventHandler
	''' <summary>
	''' The setter is private, so only code inside this class can assign the Id; subclasses and
	''' callers can only read it.
	''' </summary>
	Public Property Id() As Guid
		Get
			Return m_Id
		End Get
		Private Set
			m_Id = Value
		End Set
	End Property
	Private m_Id As Guid

	Protected Overridable Sub Initialize()
	End Sub
	''' <summary>
	''' The arguments are ByRef, so an override can write back to the caller's variables, for
	''' example by setting Cancel to True.
	''' </summary>
	Protected Overridable Sub BeforeFolderSwitch(ByRef NewFolder As Object, ByRef Cancel As Boolean)
	End Sub
	Protected Overridable Sub FolderSwitch()
	End Sub
	Protected Overridable Sub ViewSwitch()
	End Sub
	Protected Overridable Sub SelectionChange()
	End Sub
	Protected Overridable Sub BeforeItemCopy(ByRef Cancel As Boolean)
	End Sub
	Protected Overridable Sub BeforeItemCut(ByRef Cancel As Boolean)
	End Sub
	Protected Overridable Sub BeforeItemPaste(ByRef ClipboardContent As Object, ByRef Target As MAPIFolder, ByRef Cancel As Boolean)
	End Sub
	Protected Overridable Sub BeforeMaximize(ByRef Cancel As Boolean)
	End Sub
	Protected Overridable Sub BeforeMinimize(ByRef Cancel As Boolean)
	End Sub
	Protected Overridable Sub BeforeMove(ByRef Cancel As Boolean)
	End Sub
	Protected Overridable Sub BeforeSize(ByRef Cancel As Boolean)
	End Sub
	Protected Overridable Sub Deactivate()
	End Sub
	Protected Overridable Sub Activate()
	End Sub
	Protected Overridable Sub BeforeViewSwitch(ByRef NewView As Object, ByRef Cancel As Boolean)
	End Sub
	Protected Overridable Sub [Close]()
	End Sub

	''' <summary>
	''' Like Id, this has a private setter, so subclasses read the wrapped Explorer but cannot
	''' replace it.
	''' </summary>
	Public Property Explorer() As Explorer
		Get
			Return m_Explorer
		End Get
		Private Set
			m_Explorer = Value
		End Set
	End Property
	Private m_Explorer As Explorer
End Class
