Imports Microsoft.Office.Core
Imports Outlook = Microsoft.Office.Interop.Outlook

'The "Zalmenia Inc." bar on opened mails (Outlook 2003/2007, which have no ribbon there).
Partial Public Class InspectorWrapper

    Private Sub CreateToolbarForReadMail(ByVal inspector As Outlook.Inspector)
        If flagCreated Then Exit Sub
        tempComandBar = inspector.CommandBars.Add(strZalmeNia, MsoBarPosition.msoBarTop, False, True)
        'No profile chosen, or the chosen one is not in the config: no action buttons, as on the ribbon
        If ZalmeniaButtonNavigator IsNot Nothing AndAlso ZalmeniaButtonNavigator.Count > 0 AndAlso ZalmeniaButtonNavigator(0).Name = "button" Then GenerateProfileButtons1(ZalmeniaButtonNavigator)

        OptionDropDown = tempComandBar.Controls.Add(MsoControlType.msoControlPopup, , , , True)
        OptionDropDown.Caption = "Profiles"
        Dim profDoc As New XmlDocument
        profDoc.Load(CUAppDATA & "\Zalmenia\zalmenia_config.xml")
        Dim profiles As XmlNodeList = profDoc.SelectNodes("//outlookProfiles/profile")
        ReDim profileButtons1(profiles.Count - 1)
        For i As Integer = 0 To profiles.Count - 1
            If profiles(i).ChildNodes.Count > 0 Then
                profileButtons1(i) = OptionDropDown.Controls.Add(MsoControlType.msoControlButton, , , , True)
                profileButtons1(i).Caption = profiles(i).Attributes(1).Value
                profileButtons1(i).Tag = profiles(i).Attributes(1).Value
                AddHandler profileButtons1(i).Click, Sub(Ctrl As CommandBarButton, ByRef CancelDefault As Boolean) CreateProfileBar(Ctrl.Tag)
            End If
        Next

        customizeBtn1 = tempComandBar.Controls.Add(MsoControlType.msoControlButton, , , , True)
        customizeBtn1.Caption = "Options"
        AddHandler customizeBtn1.Click, AddressOf OptionButton_Click
        Shwabtbtn = tempComandBar.Controls.Add(MsoControlType.msoControlButton, , , , True)
        Shwabtbtn.Caption = "About"
        AddHandler Shwabtbtn.Click, AddressOf showabout
        tempComandBar.Visible = True
        flagCreated = True
    End Sub

    'Puts the profile's action buttons in place of the old ones
    Private Sub GenerateProfileButtons1(ByVal nodes As XmlNodeList)
        If myActionsButtons1 IsNot Nothing Then
            For Each oldBtn As CommandBarButton In myActionsButtons1
                oldBtn.Delete()
            Next
        End If
        ReDim myActionsButtons1(nodes.Count - 1)
        For i As Integer = 0 To nodes.Count - 1
            myActionsButtons1(i) = tempComandBar.Controls.Add(MsoControlType.msoControlButton, , , i + 1, True)
            myActionsButtons1(i).Caption = nodes(i).Attributes.GetNamedItem("label").Value
            myActionsButtons1(i).Tag = nodes(i).Attributes.GetNamedItem("id").Value & ":" & nodes(i).Attributes.GetNamedItem("content").Value
            myActionsButtons1(i).Style = MsoButtonStyle.msoButtonCaption
            AddHandler myActionsButtons1(i).Click, AddressOf ActionButtonClickIns
        Next
    End Sub

    'Tells whether there was a bar to remove
    Private Function JustRemoveToolbar1() As Boolean
        If tempComandBar Is Nothing Then Return False
        tempComandBar.Delete()
        tempComandBar = Nothing
        myActionsButtons1 = Nothing
        flagCreated = False
        Return True
    End Function

    Private Sub RemoveToolbar1()
        JustRemoveToolbar1()
    End Sub
End Class
