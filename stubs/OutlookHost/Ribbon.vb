' Stand-in for Outlook's ribbon and command bars, part of the host program that loads the add-in:
' the add-in's ribbon XML drawn as buttons (a tab's groups as labelled panels, a menu as a drop-down
' button) whose callbacks are found by name on the ribbon object, and an inspector's command bars
' drawn as buttons whose click runs the control's Execute.

' What a ribbon callback is given: the control's id and tag, and the window (explorer or inspector).
Public Class RibbonControl
    Implements IRibbonControl

    Public Sub New(ByVal idText As String, ByVal tagText As String, ByVal window As Object)
        Id = idText : Tag = tagText : Context = window
    End Sub

    Public ReadOnly Property Id As String Implements IRibbonControl.Id
    Public ReadOnly Property Tag As String Implements IRibbonControl.Tag
    Public ReadOnly Property Context As Object Implements IRibbonControl.Context
End Class

' One window's ribbon. Invalidate redraws it in every window, as Office asks all of them again.
Public Class RibbonBar
    Inherits FlowLayoutPanel
    Implements IRibbonUI
    Private Shared ReadOnly All As New List(Of RibbonBar)
    Private ReadOnly Obj As Object
    Private ReadOnly Ui As XmlElement
    Private ReadOnly Window As Object
    Public Event Clicked()

    Public Sub New(ByVal ribbonObject As Object, ByVal xml As String, ByVal window As Object)
        Obj = ribbonObject : Me.Window = window
        Dock = DockStyle.Top : AutoSize = True
        Dim doc As New XmlDocument
        doc.LoadXml(xml)
        Ui = doc.DocumentElement
        All.Add(Me)
        If Ui.GetAttribute("onLoad") <> "" Then Run(Ui.GetAttribute("onLoad"), Me)
    End Sub

    ' A callback by name, any case, public or not; it may throw.
    Private Function CallBack(ByVal name As String, ByVal arg As Object) As Object
        Dim m As MethodInfo = Obj.GetType().GetMethod(name, BindingFlags.Instance Or BindingFlags.Static Or BindingFlags.Public Or BindingFlags.NonPublic Or BindingFlags.IgnoreCase)
        If m Is Nothing Then Throw New MissingMethodException(Obj.GetType().Name, name)
        Try
            Return m.Invoke(Obj, {arg})
        Catch ex As TargetInvocationException
            Throw ex.InnerException
        End Try
    End Function

    ' onLoad and onAction: a failure is reported on the console only, as Office keeps it quiet.
    Private Sub Run(ByVal name As String, ByVal arg As Object)
        Try
            CallBack(name, arg)
        Catch ex As Exception
            Console.Error.WriteLine("Ribbon callback " & name & " failed: " & ex.ToString())
        End Try
    End Sub

    ' get* callbacks: Nothing when not given or when they throw.
    Private Function Ask(ByVal el As XmlElement, ByVal attr As String, ByVal ctl As RibbonControl) As Object
        If el.GetAttribute(attr) = "" Then Return Nothing
        Try
            Return CallBack(el.GetAttribute(attr), ctl)
        Catch ex As Exception
            Return Nothing
        End Try
    End Function

    Protected Overrides Sub OnHandleCreated(ByVal e As EventArgs)
        MyBase.OnHandleCreated(e)
        Redraw()
    End Sub

    Private Sub Redraw()
        If IsDisposed Then Return
        SuspendLayout()
        For Each c As Control In Controls.Cast(Of Control).ToArray()
            c.Dispose()
        Next
        For Each tab As XmlElement In Ui.SelectNodes("//*[local-name()='tab']")
            Controls.Add(New Label With {.Text = tab.GetAttribute("label"), .AutoSize = True, .Font = New Drawing.Font(Font, Drawing.FontStyle.Bold), .Margin = New Padding(6, 12, 6, 0)})
            For Each grp As XmlElement In tab.SelectNodes("*[local-name()='group']")
                Dim strip As New ToolStrip With {.GripStyle = ToolStripGripStyle.Hidden, .Dock = DockStyle.None, .AutoSize = True, .Location = New Drawing.Point(4, 18), .RenderMode = ToolStripRenderMode.System}
                For Each el As XmlElement In grp.SelectNodes("*")
                    Dim it As ToolStripItem = Item(el, False)
                    If it IsNot Nothing Then strip.Items.Add(it)
                Next
                Dim box As New GroupBox With {.Text = grp.GetAttribute("label"), .AutoSize = True, .AutoSizeMode = AutoSizeMode.GrowAndShrink, .MinimumSize = New Drawing.Size(80, 0)}
                box.Controls.Add(strip)
                Controls.Add(box)
            Next
        Next
        ResumeLayout()
    End Sub

    ' A button (a menu item inside a menu) or a menu as a drop-down button.
    Private Function Item(ByVal el As XmlElement, ByVal inMenu As Boolean) As ToolStripItem
        If el.LocalName <> "button" AndAlso el.LocalName <> "menu" Then Return Nothing
        Dim ctl As New RibbonControl(If(el.GetAttribute("id") <> "", el.GetAttribute("id"), el.GetAttribute("idMso")), el.GetAttribute("tag"), Window)
        Dim shown As Object = Ask(el, "getVisible", ctl)
        If Not If(shown Is Nothing, el.GetAttribute("visible") <> "false", CBool(shown)) Then Return Nothing
        Dim it As ToolStripItem
        If el.LocalName = "menu" Then
            Dim dd As ToolStripDropDownItem = If(inMenu, New ToolStripMenuItem(), New ToolStripDropDownButton())
            For Each sub_ As XmlElement In el.SelectNodes("*")
                Dim si As ToolStripItem = Item(sub_, True)
                If si IsNot Nothing Then dd.DropDownItems.Add(si)
            Next
            it = dd
        Else
            it = If(inMenu, New ToolStripMenuItem(), New ToolStripButton())
            Dim action As String = el.GetAttribute("onAction")
            AddHandler it.Click, Sub()
                                     If action <> "" Then Run(action, ctl)
                                     RaiseEvent Clicked()
                                 End Sub
        End If
        it.Text = el.GetAttribute("label")
        it.AutoToolTip = False
        Dim enabled As Object = Ask(el, "getEnabled", ctl)
        it.Enabled = If(enabled Is Nothing, el.GetAttribute("enabled") <> "false", CBool(enabled))
        it.Image = TryCast(Ask(el, "getImage", ctl), Drawing.Image)
        it.DisplayStyle = ToolStripItemDisplayStyle.ImageAndText
        Return it
    End Function

    ' Redraws later, on the window's thread, so a callback may invalidate from anywhere.
    Private Sub InvalidateRibbon() Implements IRibbonUI.Invalidate
        For Each b As RibbonBar In All.ToArray()
            If b.IsDisposed Then All.Remove(b) Else If b.IsHandleCreated Then b.BeginInvoke(New MethodInvoker(AddressOf b.Redraw))
        Next
    End Sub

    Private Sub InvalidateRibbonControl(ByVal ControlID As String) Implements IRibbonUI.InvalidateControl
        InvalidateRibbon()
    End Sub
End Class

' An inspector's visible command bars, each a row of buttons; a popup is a drop-down menu.
Public Class CommandBarsPanel
    Inherits FlowLayoutPanel
    Private ReadOnly Bars As CommandBars
    Public Event Clicked()

    Public Sub New(ByVal bars As CommandBars)
        Me.Bars = bars
        Dock = DockStyle.Top : AutoSize = True
        Redraw()
    End Sub

    Public Sub Redraw()
        If IsDisposed Then Return
        SuspendLayout()
        For Each c As Control In Controls.Cast(Of Control).ToArray()
            c.Dispose()
        Next
        For Each bar As CommandBar In Bars
            If Not bar.Visible Then Continue For
            Dim strip As New ToolStrip With {.GripStyle = ToolStripGripStyle.Hidden, .Dock = DockStyle.None, .AutoSize = True, .RenderMode = ToolStripRenderMode.System}
            strip.Items.Add(New ToolStripLabel(bar.Name) With {.Font = New Drawing.Font(Font, Drawing.FontStyle.Bold)})
            For Each c As CommandBarControl In bar.Controls
                Dim it As ToolStripItem = Item(c, False)
                If it IsNot Nothing Then strip.Items.Add(it)
            Next
            Controls.Add(strip)
        Next
        ResumeLayout()
    End Sub

    Private Function Item(ByVal c As CommandBarControl, ByVal inMenu As Boolean) As ToolStripItem
        If Not c.Visible Then Return Nothing
        Dim it As ToolStripItem
        If TypeOf c Is CommandBarPopup Then
            Dim dd As ToolStripDropDownItem = If(inMenu, New ToolStripMenuItem(), New ToolStripDropDownButton())
            For Each sc As CommandBarControl In CType(c, CommandBarPopup).Controls
                Dim si As ToolStripItem = Item(sc, True)
                If si IsNot Nothing Then dd.DropDownItems.Add(si)
            Next
            it = dd
        Else
            it = If(inMenu, New ToolStripMenuItem(), New ToolStripButton())
            AddHandler it.Click, Sub()
                                     Try
                                         c.Execute()
                                     Catch ex As Exception
                                         Console.Error.WriteLine("Command bar button " & c.Caption & " failed: " & ex.ToString())
                                     End Try
                                     RaiseEvent Clicked()
                                 End Sub
        End If
        it.Text = c.Caption
        it.AutoToolTip = False
        it.ToolTipText = c.TooltipText
        it.Enabled = c.Enabled
        Return it
    End Function
End Class
