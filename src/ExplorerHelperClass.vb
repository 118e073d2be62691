''' <summary>
''' Tracks open Outlook explorers in a shared keyed collection and passes each new mail inspector to
''' an inspector helper. AddExp wraps an explorer under a string key taken from a per-instance
''' counter, and KillExpl removes an entry only when the stored wrapper is the same object that
''' closed. The constructor subscribes to the Inspectors collection so that NewInspector runs for
''' each inspector Outlook opens.
''' </summary>
Public Class ExplorerHelperClass
    Private intID As Integer
    Public allInspHelper As New InspectorHelperClass
    Private WithEvents myInspectors As Microsoft.Office.Interop.Outlook.Inspectors
    Public Shared ExplorerList As New ExplorerWrapperCollection


    Sub New()

        myInspectors = Core.appInfo.OutlookApp.Inspectors

    End Sub

    Public Function AddExp(ByVal Explorer As Microsoft.Office.Interop.Outlook.Explorer) As String

        Dim explWrap As New ExplorerColWrapper
        Dim sRetVal As String

        On Error Resume Next

        explWrap.Explorer = Explorer
        explWrap.Key = intID

        sRetVal = CStr(intID)

        ExplorerList.Add(explWrap, sRetVal)

        ExplorerList.Item(sRetVal) = explWrap

        AddExp = sRetVal

        ' The counter is advanced after use, so the first explorer gets key "0" and the next gets
        ' "1".
        intID = intID + 1
        explWrap = Nothing
    End Function

    Public Sub KillExpl(ByVal intID As Integer, ByVal closedWrap As ExplorerColWrapper)

        Dim explWrap As ExplorerColWrapper

        Try

            explWrap = ExplorerList.Item(CStr(intID))

            If Not explWrap Is Nothing Then

                ' Reference comparison: a wrapper stored under the same key but a different object
                ' is left in the list.
                If explWrap Is closedWrap Then

                    ExplorerList.Remove(CStr(intID))

                End If

            End If

            explWrap = Nothing

        Catch ex As Exception
            mdlZalmenia.Addtrace("Error while Killing Explorer. Details: " & ex.Message)

        End Try

    End Sub

    Private Sub myInspectors_NewInspector(Inspector As Microsoft.Office.Interop.Outlook.Inspector) Handles myInspectors.NewInspector

        On Error Resume Next
        Dim strID As String
        Dim objItem As Object = Inspector.CurrentItem

        'Only MailItems are registered
        If TypeOf objItem Is Microsoft.Office.Interop.Outlook.MailItem Then
            strID = allInspHelper.AddInsp(Inspector)
        End If

        objItem = Nothing

    End Sub
End Class
