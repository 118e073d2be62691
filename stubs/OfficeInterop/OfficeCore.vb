' Stand-in for the shared Office library (Microsoft.Office.Core: command bars and the ribbon
' interfaces) and for the VSTO ribbon type (Microsoft.Office.Tools.Ribbon); the real assemblies
' need COM and Office, which Mono lacks. Command bars hold their controls; a button's Execute
' raises its Click, which is how the host clicks a bar button. The host implements IRibbonUI and
' IRibbonControl when it renders the ribbon XML.

' Optional arguments of the Office methods come as Nothing or Type.Missing when not given.
Friend Module StubArgs
    Friend Function Given(ByVal arg As Object) As Boolean
        Return arg IsNot Nothing AndAlso Not TypeOf arg Is System.Reflection.Missing
    End Function
End Module

Namespace Microsoft.Office.Core

    Public Enum MsoControlType
        msoControlCustom = 0
        msoControlButton = 1
        msoControlEdit = 2
        msoControlDropdown = 3
        msoControlComboBox = 4
        msoControlPopup = 10
    End Enum

    Public Enum MsoButtonStyle
        msoButtonAutomatic = 0
        msoButtonIcon = 1
        msoButtonCaption = 2
        msoButtonIconAndCaption = 3
    End Enum

    Public Enum MsoBarPosition
        msoBarLeft = 0
        msoBarTop = 1
        msoBarRight = 2
        msoBarBottom = 3
        msoBarFloating = 4
        msoBarPopup = 5
        msoBarMenuBar = 6
    End Enum

    Public Interface IRibbonUI
        Sub Invalidate()
        Sub InvalidateControl(ByVal ControlID As String)
    End Interface

    Public Interface IRibbonControl
        ReadOnly Property Id As String
        ReadOnly Property Context As Object
        ReadOnly Property Tag As String
    End Interface

    Public Interface IRibbonExtensibility
        Function GetCustomUI(ByVal RibbonID As String) As String
    End Interface

    Public Class CommandBars
        Implements IEnumerable
        Friend ReadOnly L As New List(Of CommandBar)

        Friend Sub New()
        End Sub

        Public ReadOnly Property Count As Integer
            Get
                Return L.Count
            End Get
        End Property

        ' 1-based, or the bar's name (Nothing when there is no such bar).
        Default Public ReadOnly Property Item(ByVal Index As Object) As CommandBar
            Get
                ' An unknown name gives Nothing here, while Office raises an error.
                If TypeOf Index Is String Then Return L.Find(Function(b) String.Equals(b.Name, CStr(Index), StringComparison.OrdinalIgnoreCase))
                Return L(CInt(Index) - 1)
            End Get
        End Property

        ' A new bar is hidden until made Visible, and floats unless given a Position.
        Public Function Add(Optional ByVal Name As Object = Nothing, Optional ByVal Position As Object = Nothing, Optional ByVal MenuBar As Object = Nothing, Optional ByVal Temporary As Object = Nothing) As CommandBar
            Dim bar As New CommandBar(Me)
            bar.Name = If(Given(Name), CStr(Name), "Custom " & (L.Count + 1))
            ' MenuBar and Temporary are ignored here; in Office a temporary bar is dropped when
            ' the application closes, and MenuBar True makes the new bar the active menu bar.
            If Given(Position) Then bar.Position = CType(Position, MsoBarPosition)
            L.Add(bar)
            Return bar
        End Function

        Public Function GetEnumerator() As IEnumerator Implements IEnumerable.GetEnumerator
            Return L.ToArray().GetEnumerator()
        End Function
    End Class

    Public Class CommandBar
        Private ReadOnly Bars As CommandBars

        Friend Sub New(ByVal bars As CommandBars)
            Me.Bars = bars
        End Sub

        Public Property Name As String
        Public Property Visible As Boolean
        Public Property Enabled As Boolean = True
        Public Property Position As MsoBarPosition = MsoBarPosition.msoBarFloating
        Public Property RowIndex As Integer
        Public Property Top As Integer
        Public Property Left As Integer
        Public Property Width As Integer
        Public ReadOnly Property Controls As New CommandBarControls

        Public Sub Delete()
            Bars.L.Remove(Me)
        End Sub
    End Class

    Public Class CommandBarControls
        Implements IEnumerable
        Friend ReadOnly L As New List(Of CommandBarControl)

        Friend Sub New()
        End Sub

        Public ReadOnly Property Count As Integer
            Get
                Return L.Count
            End Get
        End Property

        ' 1-based, or the control's caption or tag (Nothing when there is none).
        Default Public ReadOnly Property Item(ByVal Index As Object) As CommandBarControl
            Get
                If TypeOf Index Is String Then Return If(L.Find(Function(c) c.Caption = CStr(Index)), L.Find(Function(c) c.Tag = CStr(Index)))
                Return L(CInt(Index) - 1)
            End Get
        End Property

        ' A CommandBarButton for msoControlButton (the default), a CommandBarPopup for
        ' msoControlPopup; Before is the 1-based place to insert it.
        Public Function Add(Optional ByVal Type As Object = Nothing, Optional ByVal Id As Object = Nothing, Optional ByVal Parameter As Object = Nothing, Optional ByVal Before As Object = Nothing, Optional ByVal Temporary As Object = Nothing) As CommandBarControl
            ' Id and Temporary are ignored here, so an Id never adds a built-in command as it does
            ' in Office.
            Dim kind As MsoControlType = If(Given(Type), CType(Type, MsoControlType), MsoControlType.msoControlButton)
            Dim c As CommandBarControl
            Select Case kind
                Case MsoControlType.msoControlButton : c = New CommandBarButton(Me)
                Case MsoControlType.msoControlPopup : c = New CommandBarPopup(Me)
                Case Else : c = New CommandBarControl(Me, kind)
            End Select
            If Given(Parameter) Then c.Parameter = CStr(Parameter)
            If Given(Before) Then L.Insert(CInt(Before) - 1, c) Else L.Add(c)
            Return c
        End Function

        Public Function GetEnumerator() As IEnumerator Implements IEnumerable.GetEnumerator
            Return L.ToArray().GetEnumerator()
        End Function
    End Class

    Public Class CommandBarControl
        Private ReadOnly Owner As CommandBarControls

        Friend Sub New(ByVal owner As CommandBarControls, ByVal type As MsoControlType)
            Me.Owner = owner
            Me.Type = type
        End Sub

        Public ReadOnly Property Type As MsoControlType
        Public Property Caption As String = ""
        Public Property Tag As String = ""
        Public Property TooltipText As String = ""
        Public Property Parameter As String = ""
        Public Property Visible As Boolean = True
        Public Property Enabled As Boolean = True
        Public Property BeginGroup As Boolean

        Public Sub Delete(Optional ByVal Temporary As Object = Nothing)
            Owner.L.Remove(Me)
        End Sub

        ''' <summary>
        ''' Does nothing here for controls that are not buttons; in Office, Execute runs the
        ''' control's action.
        ''' </summary>
        Public Overridable Sub Execute()
        End Sub
    End Class

    Public Delegate Sub _CommandBarButtonEvents_ClickEventHandler(ByVal Ctrl As CommandBarButton, ByRef CancelDefault As Boolean)

    Public Class CommandBarButton
        Inherits CommandBarControl

        Friend Sub New(ByVal owner As CommandBarControls)
            MyBase.New(owner, MsoControlType.msoControlButton)
        End Sub

        Public Event Click As _CommandBarButtonEvents_ClickEventHandler
        Public Property Style As MsoButtonStyle
        Public Property FaceId As Integer

        ' Host: clicks the button (a disabled button does nothing).
        Public Overrides Sub Execute()
            If Not Enabled Then Return
            Dim cancel As Boolean
            RaiseEvent Click(Me, cancel)
        End Sub
    End Class

    Public Class CommandBarPopup
        Inherits CommandBarControl

        Friend Sub New(ByVal owner As CommandBarControls)
            MyBase.New(owner, MsoControlType.msoControlPopup)
        End Sub

        Public ReadOnly Property Controls As New CommandBarControls
    End Class

End Namespace

Namespace Microsoft.Office.Tools.Ribbon
    ''' <summary>
    ''' Empty here: none of the ribbon button's members exist in this stub.
    ''' </summary>
    Public Class RibbonButton
    End Class
End Namespace
