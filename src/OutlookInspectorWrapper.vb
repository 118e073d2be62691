Imports Microsoft.Office.Interop.Outlook

''' <summary>
''' Gets the closed wrapper's Id so listeners can drop whatever they keep under that Guid.
''' </summary>
Friend Delegate Sub InspectorWrapperClosedEventHandler(id As Guid)

   ''' <summary> Base class for Inspector Wrapper </summary>
Friend MustInherit Class OutlookInspectorWrapper

	''' <summary> Gets appropriate wrapper for given inspector </summary>
	Public Shared Function GetWrapperFor(inspector As Inspector) As OutlookInspectorWrapper
		Return Nothing
	End Function

	''' <summary> When instance is closed this event is thrown </summary>
	Public Event Closed As InspectorWrapperClosedEventHandler

	''' <summary> Instance Id, fixed in time when instance is being created </summary>
	Public Property Id() As Guid
		Get
			Return m_Id
		End Get
		Private Set
			m_Id = Value
		End Set
	End Property
	''' <summary>
	''' The Id setter is private, so derived wrappers can read Id but cannot assign it.
	''' </summary>
	Private m_Id As Guid

	''' <summary> Same as constructor, loads startup information that is being initialized after class is being constructed </summary>
	Protected Overridable Sub Initialize()
	End Sub
	''' <summary> Wrapper method for PageChange event </summary>
	Protected Overridable Sub PageChange(ByRef ActivePageName As String)
	End Sub
	''' <summary> Wrapper method for BeforeSize event </summary>
	Protected Overridable Sub BeforeSize(ByRef Cancel As Boolean)
	End Sub
	''' <summary> Wrapper method for BeforeMove event </summary>
	Protected Overridable Sub BeforeMove(ByRef Cancel As Boolean)
	End Sub
	''' <summary> Wrapper method for BeforeMinimize event </summary>
	Protected Overridable Sub BeforeMinimize(ByRef Cancel As Boolean)
	End Sub
	''' <summary> Wrapper method for BeforeMaximize event </summary>
	Protected Overridable Sub BeforeMaximize(ByRef Cancel As Boolean)
	End Sub
	''' <summary> Wrapper method for Deactivate event </summary>
	Protected Overridable Sub Deactivate()
	End Sub
	''' <summary> Wrapper method for Activate event </summary>
	Protected Overridable Sub Activate()
	End Sub
	''' <summary> Wrapper method for Close event </summary>
	Protected Overridable Sub [Close]()
	End Sub

	''' <summary> Instance that is being wrapped </summary>
	Public Property Inspector() As Inspector
		Get
			Return m_Inspector
		End Get
		Private Set
			' This setter is private, so derived wrappers can read the Inspector but never
			' replace it.
			m_Inspector = Value
		End Set
	End Property
	Private m_Inspector As Inspector
End Class
