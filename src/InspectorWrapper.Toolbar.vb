Imports Microsoft.Office.Core
Imports Outlook = Microsoft.Office.Interop.Outlook

'The "Zalmenia Inc." bar on opened mails (Outlook 2003/2007, which have no ribbon there).
Partial Public Class InspectorWrapper

    Private Sub CreateToolbarForReadMail(ByVal inspector As Outlook.Inspector)
        ' The flag stops a second call from putting another bar on the same window; RemoveToolbar
        ' clears it.
        If flagCreated Then Exit Sub
        ' The arguments are name, top position, not a menu bar, and temporary, so Office drops the
        ' bar when the application closes.
        toolbar = inspector.CommandBars.Add(toolbarName, MsoBarPosition.msoBarTop, False, True)
        'No profile chosen, or the chosen one is not in the config: no action buttons, as on the ribbon
        If ZalmeniaButtonNavigator IsNot Nothing AndAlso ZalmeniaButtonNavigator.Count > 0 AndAlso ZalmeniaButtonNavigator(0).Name = "button" Then GenerateProfileButtons(ZalmeniaButtonNavigator)

        ProfileDropDown = toolbar.Controls.Add(MsoControlType.msoControlPopup, , , , True)
        ProfileDropDown.Caption = "Profiles"
        Dim profDoc As New XmlDocument
        ' The profile list is read from disk each time a bar is built; a missing or malformed file
        ' makes Load throw out of this method.
        profDoc.Load(CUAppDATA & "\Zalmenia\zalmenia_config.xml")
        Dim profiles As XmlNodeList = profDoc.SelectNodes("//outlookProfiles/profile")
        ' With no profile nodes this ReDims to -1, which gives an empty array, and the loop does
        ' not run.
        ReDim profileButtons(profiles.Count - 1)
        For i As Integer = 0 To profiles.Count - 1
            ' A profile without child nodes gets no menu entry and leaves Nothing in its slot of
            ' the array.
            If profiles(i).ChildNodes.Count > 0 Then
                profileButtons(i) = ProfileDropDown.Controls.Add(MsoControlType.msoControlButton, , , , True)
                ' Attributes(1) is the second attribute by position, so the config file must keep
                ' that order.
                profileButtons(i).Caption = profiles(i).Attributes(1).Value
                profileButtons(i).Tag = profiles(i).Attributes(1).Value
                ' The handler reads Ctrl.Tag when clicked, so each entry opens its own profile
                ' without capturing i.
                AddHandler profileButtons(i).Click, Sub(Ctrl As CommandBarButton, ByRef CancelDefault As Boolean) CreateProfileBar(Ctrl.Tag)
            End If
        Next

        optionsButton = toolbar.Controls.Add(MsoControlType.msoControlButton, , , , True)
        optionsButton.Caption = "Options"
        AddHandler optionsButton.Click, AddressOf OptionButton_Click
        aboutButton = toolbar.Controls.Add(MsoControlType.msoControlButton, , , , True)
        aboutButton.Caption = "About"
        AddHandler aboutButton.Click, AddressOf ShowAbout
        toolbar.Visible = True
        flagCreated = True
    End Sub

    'Puts the profile's action buttons in place of the old ones
    Private Sub GenerateProfileButtons(ByVal nodes As XmlNodeList)
        If actionButtons IsNot Nothing Then
            For Each oldBtn As CommandBarButton In actionButtons
                oldBtn.Delete()
            Next
        End If
        ReDim actionButtons(nodes.Count - 1)
        For i As Integer = 0 To nodes.Count - 1
            ' Before i + 1 puts button 0 at place 1, button 1 at place 2 and so on, ahead of the
            ' popup, Options and About.
            actionButtons(i) = toolbar.Controls.Add(MsoControlType.msoControlButton, , , i + 1, True)
            actionButtons(i).Caption = nodes(i).Attributes.GetNamedItem("label").Value
            ' Id and content are joined by a colon; for example, id "4" and content "abc" give
            ' "4:abc".
            actionButtons(i).Tag = nodes(i).Attributes.GetNamedItem("id").Value & ":" & nodes(i).Attributes.GetNamedItem("content").Value
            actionButtons(i).Style = MsoButtonStyle.msoButtonCaption
            AddHandler actionButtons(i).Click, AddressOf ActionButtonClickIns
        Next
    End Sub

    'Tells whether there was a bar to remove
    Private Function RemoveToolbar() As Boolean
        If toolbar Is Nothing Then Return False
        toolbar.Delete()
        toolbar = Nothing
        actionButtons = Nothing
        flagCreated = False
        Return True
    End Function
End Class
