Imports Microsoft.Office.Interop.Outlook
Public Class InspectorWrapperCollection
    Inherits DictionaryBase

    ''' <summary>
    ''' Argument order is wrapper then key; a duplicate key makes Dictionary.Add throw.
    ''' </summary>
    Public Sub Add(ByVal myWrap As InspectorWrapper, ByVal myKey As String)
        Dictionary.Add(myKey, myWrap)
    End Sub

    Default Public Property item(ByVal theKey As String) As InspectorWrapper
        Get

            ' A missing key gives Nothing rather than an error, which AddInsp relies on to find a
            ' free number.
            Return TryCast(Dictionary.Item(theKey), InspectorWrapper)

        End Get

        Set(ByVal Value As InspectorWrapper)

            ' Adds the key when absent and replaces the wrapper when present.
            Dictionary.Item(theKey) = Value

        End Set

    End Property

    Public ReadOnly Property values() As ICollection

        Get
            Return Dictionary.Values
        End Get
    End Property
    Public Sub Remove(ByVal theKey As String)

        ' Remove items from the Dictionary class.
        Dictionary.Remove(theKey)

    End Sub

End Class
Public Class InspectorHelperClass
    REM ----------------------------------------------------------------------------------------
    REM Manage InspectorsList & events
    REM ----------------------------------------------------------------------------------------
    Public Shared InspectorsList As New InspectorWrapperCollection()

    REM contains unique ID you can use to reference this Inspector 

    Dim intID As Integer

    Public Sub New()

        intID = 1

    End Sub
    Public Function AddInsp(ByVal Inspector As Inspector) As String

        On Error Resume Next

        Dim strKey As String

        Dim objWrapper As InspectorWrapper

        Dim objTempInsp As InspectorWrapper
        Dim objCurrentItem As Object

        ' The Integer becomes a String key, the same text CStr(intID) gives below; for example, 3
        ' becomes "3".
        objTempInsp = InspectorsList.Item(intID)
        If IsNothing(objTempInsp) Then

            REM Create InspectorWrapper

            objWrapper = New InspectorWrapper

            REM Add info to wrapper
            On Error Resume Next

            objWrapper.Inspector = Inspector
            objCurrentItem = Inspector.CurrentItem

            ' Only mail items are kept; other item types leave MailItem unset.
            If TypeOf objCurrentItem Is MailItem Then

                objWrapper.MailItem = objCurrentItem

            End If
            objCurrentItem = Nothing
            REM New Object created here -
            REM if you were going to persist the data, you would want to now clear the memory and write the 
            REM data currently held in it as appropriate.

            If intID = 0 Then
                On Error Resume Next
                Inspector.CommandBars.Item("Zalmenia Inc.").Delete()
            End If


            REM Add wrapper to InspectorsList and set pointer to it

            strKey = CStr(intID)
            objWrapper.Key = intID
            InspectorsList.Add(objWrapper, strKey)
            InspectorsList(strKey) = objWrapper

            REM Increment numbering for next inspector wrapper
            intID = intID + 1

            AddInsp = strKey

        Else

            objTempInsp = Nothing

        End If

        REM Clean up
        objWrapper = Nothing

        objCurrentItem = Nothing

    End Function

    Public Sub KillInsp(ByVal intID As Integer, ByVal inspWrap As InspectorWrapper)

        Dim objTempInsp As InspectorWrapper

        On Error Resume Next

        objTempInsp = InspectorsList.Item(intID)
        If IsNothing(objTempInsp) Then

        Else

            ' Compared by reference, so a wrapper removes only its own entry, never another stored
            ' under the same number.
            If objTempInsp Is inspWrap Then

                REM if you were going to persist the data, now would be the time to create the new object 
                REM and save the data with it.

                InspectorsList.Remove(intID)

            End If

        End If

        objTempInsp = Nothing

    End Sub
End Class
