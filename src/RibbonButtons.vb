Class RibbonButtons
    Private _buttons As ArrayList

    Sub New()
        _buttons = New ArrayList
    End Sub
    ''' <summary>
    ''' There is no duplicate check, so one id may be added under several labels. The label
    ''' becomes the button's Profile.
    ''' </summary>
    Sub Add(label As String, id As String, Optional mode As String = "s")
        _buttons.Add(New RibbonButton(label, id, mode))

    End Sub

    Sub Clear()
        'clears out the buttons arraylist
        _buttons.Clear()

    End Sub
    ''' <summary>
    ''' Returns "s" when no button has the id. When an id was added more than once, the first
    ''' entry added wins.
    ''' </summary>
    Function Selection(controlID As String) As String
        'The function returns the selection mode in which the button 
        'was stored. 

        Dim retVal As String = "s" 'need sometihng to work with

        For i As Integer = 0 To _buttons.Count - 1
            If DirectCast(_buttons(i), RibbonButton).ID = controlID Then
                retVal = DirectCast(_buttons(i), RibbonButton).Selection
                Exit For
            End If
        Next
        Return retVal
    End Function
    ''' <summary>
    ''' An id added under several profiles matches if any one of its entries carries
    ''' profileName.
    ''' </summary>
    Function IsMemberOf(ByVal controlID As String, ByVal profileName As String) As Boolean
        'This checks to see if the button is part of the profile
        Dim isMember As Boolean = False

        For i As Integer = 0 To _buttons.Count - 1
            If DirectCast(_buttons(i), RibbonButton).ID = controlID Then

                If DirectCast(_buttons(i), RibbonButton).Profile = profileName Then
                    isMember = True
                    Exit For
                End If
            End If
        Next

        Return isMember

    End Function
End Class
