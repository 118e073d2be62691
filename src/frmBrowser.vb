''' <summary>
''' Shows a page in its WebBrowser control and saves downloaded XML under CUAppDATA. Callers choose
''' the target file by setting DownloadXmlFile or downloadeventxmlfile to 1 before calling
''' NavToXmlPage, which resets the flag it used back to 0.
''' </summary>
Public Class frmBrowser
    Public RedirectToUrl As String

    Public Sub NavigateBrowser()
        WebBrowser1.Navigate(RedirectToUrl)
    End Sub

    Public Sub track(ByVal frm As Form)
        Me.Owner = frm
    End Sub

    'Download the page and keep it as zalmenia_config.xml or Scheduled_events.xml
    Public Sub NavToXmlPage(ByVal url As String)
        Try
            Dim wClient As New Net.WebClient
            wClient.Headers.Add("Content-Type", "text/html")
            Dim strLoad As String = wClient.DownloadString(url).Replace("&amp;amp;", "and")
            ' The config flag wins when both flags are 1, which leaves the event flag set for a
            ' later call.
            If DownloadXmlFile = 1 Then
                DownloadXmlFile = 0
                ' Text without <config> is not written, so any earlier config file stays in place.
                If Not strLoad.Contains("<config>") Then
                    MessageBox.Show("You have entered wrong credentials in Options. XML not downloaded.")
                Else
                    IO.File.WriteAllText(CUAppDATA & "\Zalmenia\" & "zalmenia_config.xml", strLoad)
                    MsgBox("Outlook Profiles downloaded successfully.", MsgBoxStyle.Information, "Zalmenia")
                End If
            ElseIf downloadeventxmlfile = 1 Then
                downloadeventxmlfile = 0
                IO.File.WriteAllText(CUAppDATA & "\Zalmenia\" & "Scheduled_events.xml", strLoad)
            End If
        Catch ex As Exception
            MessageBox.Show("Error occured while downloading XML file." & vbNewLine & "Details: " & ex.Message, "Zalmenia")
            Addtrace("Error occured while downloading XML file - " & ex.Message)
        End Try
    End Sub
End Class
