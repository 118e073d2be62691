Imports System.IO
Imports System.Net
Imports Outlook = Microsoft.Office.Interop.Outlook

''' <summary>
''' About dialog that shows the application title and version, mails the trace log through Outlook,
''' and checks for a newer build by comparing the running version with a downloaded version text
''' file.
''' </summary>
Public Class ZalmeniaAbout

    ''' <summary>
    ''' The caption falls back to the assembly name when the assembly title is empty;
    ''' GetFileNameWithoutExtension drops the text after the last dot, so "Zalmenia.Addin" would
    ''' become "Zalmenia".
    ''' </summary>
    Private Sub ZalmeniaAbout_Load(ByVal sender As System.Object, ByVal e As System.EventArgs) Handles MyBase.Load
        Dim ApplicationTitle As String
        If My.Application.Info.Title <> "" Then
            ApplicationTitle = My.Application.Info.Title
        Else
            ApplicationTitle = System.IO.Path.GetFileNameWithoutExtension(My.Application.Info.AssemblyName)
        End If
        Me.Text = String.Format("About {0}", ApplicationTitle)
        ' Version.ToString gives all four parts, for example 2.4.0.0.
        Me.Label5.Text = My.Application.Info.Version.ToString
    End Sub

    Private Sub OKButton_Click(ByVal sender As System.Object, ByVal e As System.EventArgs) Handles OKButton.Click
        Me.Close()
    End Sub

    Private Sub TableLayoutPanel_Paint(ByVal sender As System.Object, ByVal e As System.Windows.Forms.PaintEventArgs)

    End Sub

    ''' <summary>
    ''' The button stays disabled while the mail is built and sent; the Finally block re-enables it
    ''' on every path, including the early Exit Sub when the user declines a resend.
    ''' </summary>
    Private Sub Send_log_Click(ByVal sender As System.Object, ByVal e As System.EventArgs) Handles Send_log.Click
        Send_log.Enabled = False
        Dim outlookApp As Outlook.Application = New Outlook.Application
        Try
            Dim TraceFileName As String = CUAppDATA & "\Zalmenia\ZalmeniaTrace.txt"
            MsgBox("TraceFile :" & TraceFileName)
            ' logSent is set only after Send returns, so the resend question appears only after an
            ' earlier successful send.
            If logSent = True Then
                Dim dr As DialogResult = MessageBox.Show("You just sent the log file." & vbCrLf _
                                    & "Do you want to send it again?", _
                                    "Zalmenia", _
                                    MessageBoxButtons.YesNo, _
                                    MessageBoxIcon.Question)
                MsgBox("dr :" & dr)
                If dr = Windows.Forms.DialogResult.No Then
                    MsgBox("dr inner")
                    Exit Sub
                End If
            End If
            ' If the trace file is missing, the user gets a message and no mail item is created.
            If File.Exists(TraceFileName) Then
                MessageBox.Show("A pop-up will be shown saying that other program is trying to send a mail on your behalf. Please click on Allow to send the Log file to Zalmenia.", _
                            "Zalmenia", _
                            MessageBoxButtons.OK, _
                            MessageBoxIcon.Information)
                Dim mail As Outlook.MailItem
                ' Any exception from creating, addressing, attaching or sending the item goes to
                ' the Catch block below.
                mail = outlookApp.CreateItem(Outlook.OlItemType.olMailItem)
                mail.Subject = "Zalmenia Plug-in Log"
                Dim mailBody As String = "Hi" & vbCrLf & "Please find the attached log file after this mail."
                mail.Body = mailBody
                mail.To = "addin-logs@vendor.example"
                mail.Attachments.Add(TraceFileName)
                mail.Send()
                ' Because this is set after Send, a send that throws leaves the flag unchanged,
                ' and the next click does not ask about resending.
                logSent = True
                MessageBox.Show("Log file sent to Zalmenia Team." & vbCrLf & "We will get back to you ASAP. Thank you!", _
                                "Zalmenia", _
                                MessageBoxButtons.OK, _
                                MessageBoxIcon.Information)
            Else
                MessageBox.Show("Sorry, No log exists.", _
                                "Zalmenia", _
                                MessageBoxButtons.OK, _
                                MessageBoxIcon.Information)

            End If
        Catch ex As Exception
            ' On failure, the user is shown the same trace path for sending it by hand, and the
            ' error text goes to Addtrace.
            MessageBox.Show("Couldn't send the log file from your Outlook. Please send it manually from the following path." _
                            & vbCrLf & CUAppDATA & "\Zalmenia\ZalmeniaTrace.txt", _
                            "Zalmenia", _
                            MessageBoxButtons.OK, _
                            MessageBoxIcon.Error)
            Addtrace("Error while sending trace file - " & ex.Message)
        Finally
            Send_log.Enabled = True
        End Try
    End Sub

    ''' <summary>
    ''' Downloads a version file into tmpFldr, compares it with the running version, and on request
    ''' downloads and launches the installer.
    ''' </summary>
    Private Sub Version_Click(ByVal sender As System.Object, ByVal e As System.EventArgs) Handles Version.Click
        Dim webClient As New WebClient
        Dim verString As String
        Dim ver As Version 'Supposed to be build version
        Dim checkVer As Version 'Supposed to be New build
        Dim currVer As String = My.Application.Info.Version.ToString 'Current version
        Dim verUrl As String = "http://downloads.vendor.example/support/downloads/version2010.txt"
        ' The version file is deleted before the download and again after the Try block, so a copy
        ' exists only while the check runs.
        If File.Exists(tmpFldr & "\Zalmenia\version2010.txt") Then
            File.Delete(tmpFldr & "\Zalmenia\version2010.txt")
        End If
        Try
            webClient.DownloadFile(verUrl, tmpFldr & "\Zalmenia\version2010.txt")
            verString = File.ReadAllText(tmpFldr & "\Zalmenia\version2010.txt") 'Get the build from the website

            ' Trim strips the surrounding whitespace or trailing newline that the downloaded text
            ' may carry, and malformed text makes the Version constructor throw into the Catch
            ' block.
            checkVer = New Version(verString.Trim()) 'Returns 2.4.0.0 for verString = 2.4.0.0
            ver = New Version(currVer) 'Returns 2.4.0.0 for currVer = 2.4.0.0
            If checkVer > ver Then
                Dim dr As DialogResult = MessageBox.Show("There is an update available for the add-in." & vbCrLf _
                                        & "Do you want to install it?", _
                                        "Zalmenia", _
                                        MessageBoxButtons.YesNo, _
                                        MessageBoxIcon.Question)
                If dr = Windows.Forms.DialogResult.Yes Then
                    Dim installerUrl As String = "http://downloads.vendor.example/support/downloads/ZalmeniaTest2010.msi"
                    webClient.DownloadFile(installerUrl, tmpFldr & "\Zalmenia\ZalmeniaSetup.msi")
                    ' Process.Start opens the .msi with its associated handler and does not wait
                    ' for the install to finish.
                    Process.Start(tmpFldr & "\Zalmenia\ZalmeniaSetup.msi")
                End If
            Else
                MessageBox.Show("Your add-in is upto date", _
                                "Zalmenia", _
                                MessageBoxButtons.OK, _
                                MessageBoxIcon.Information)
            End If
        Catch ex As Exception
            MessageBox.Show("Couldn't check for updates." & vbCrLf & ex.Message, "Zalmenia", MessageBoxButtons.OK, MessageBoxIcon.Error)
            Addtrace("Error while checking for updates - " & ex.Message)
        End Try

        ' This cleanup sits outside the Try block, so it runs after both success and handled
        ' errors.
        If File.Exists(tmpFldr & "\Zalmenia\version2010.txt") Then
            File.Delete(tmpFldr & "\Zalmenia\version2010.txt")
        End If
    End Sub
End Class
