Imports Microsoft.Office.Interop
Imports System.Runtime.InteropServices
Imports Microsoft.Office.Core
Imports System.Windows.Forms
Imports System.IO
Imports System.Xml
Imports System.Net
Imports Microsoft.Office.Interop.Excel
Imports Microsoft.Office.Interop.Word
Imports System.ComponentModel
Imports Microsoft.Office.Tools.Ribbon

Public Class Core
    ''' <summary>
    ''' Shared wrapper field; nothing in this class reads or writes it.
    ''' </summary>
    Public Shared myApplicationWrapper As ApplicationWrapper
    ''' <summary>
    ''' Office host facade used throughout the class to read host flags (IsWord, IsExcel, IsOutlook,
    ''' version flags) and to reach the Word, Excel or Outlook application objects. cleanup sets it
    ''' to Nothing, so calls made after cleanup cannot use it.
    ''' </summary>
    Public Shared appInfo As OfficeVersion
    ''' <summary>
    ''' The Word command bar that AddMenu creates and AddMenuBarItems fills. SaveBarPosition reads
    ''' its layout, and RestoreBarPosition falls back to it when no bar is passed in. cleanup clears
    ''' it after the bars are deleted.
    ''' </summary>
    Public Shared ZalmeniaBar As CommandBar = Nothing
    Public Shared ZalmeniaBarSaveContact As CommandBar = Nothing
    ''' <summary>
    ''' System temp directory, not the add-in's own subfolder under tmpFldr. The contact XML files
    ''' staged for upload are written here.
    ''' </summary>
    Public Shared TempFolderPath As String = My.Computer.FileSystem.SpecialDirectories.Temp
    ''' <summary>
    ''' Holds the save button. AddMenuBarItems sets it when it builds the bar, and
    ''' WordWindowActivated sets it again when it finds the button by its caption.
    ''' </summary>
    Public Shared WithEvents cmbSaveToZalmenia As CommandBarButton = Nothing
    Public Shared WithEvents cmbSaveToZalmeniaContacts As CommandBarButton = Nothing
    ''' <summary>
    ''' Icon-only button with an empty caption, so WordWindowActivated finds it by its tooltip text
    ''' rather than by its caption.
    ''' </summary>
    Public Shared WithEvents cmbAboutAddin As CommandBarButton = Nothing
    Public Shared ProfileName As String
    Public Shared userInformation As UserInfo
    Shared progress As theProgress = Nothing
    Shared chkattach As Boolean = False
    Shared rMail As Redemption.SafeMailItem
    Shared myActionsButtons() As RibbonButton
    Shared ZalmeniaButtonNavigator As XmlNodeList
    ''' <summary>
    ''' Name of the workbook or document most recently opened or activated. ExcelSheetOpen and
    ''' WordDocOpen set it just before they invalidate the ribbon save control.
    ''' </summary>
    Public Shared openOfficeDocWbk As String = ""
    ''' <summary>
    ''' Ribbon handle that must be assigned before ExcelSheetOpen or WordDocOpen runs on Office 2007
    ''' or later, because both call InvalidateControl on it without a null check.
    ''' </summary>
    Public Shared wordexcelRibbon As IRibbonUI = Nothing
    ''' <summary>
    ''' True once the per-session subfolder under tmpFldr exists. Initialize deletes and recreates
    ''' that folder on each start.
    ''' </summary>
    Public Shared Function Initialized() As Boolean
        Return My.Computer.FileSystem.DirectoryExists(tmpFldr & "\Zalmenia")
    End Function
    ''' <summary>
    ''' Plain substring test, so a path that contains the tmpFldr text anywhere, not only as a
    ''' prefix, counts as coming from temp.
    ''' </summary>
    Public Shared Function IsFromTemp(ByVal filepath As String) As Boolean
        Return filepath.Contains(tmpFldr)
    End Function
    ''' <summary>
    ''' Startup sequence: normalise the install and documents paths, reset the session temp folder,
    ''' make sure the per-user folder and config file exist, then remove stale toolbars. Every
    ''' failure ends in the outer Catch, which shows a message and traces it; nothing is rethrown to
    ''' the host.
    ''' </summary>
    Public Shared Sub Initialize()
        Try
            Dim ex As Exception
            AppPath = Path.GetDirectoryName(System.Reflection.Assembly.GetExecutingAssembly.Location)
            ' AppPath is later joined directly to a bare file name, so it is forced to end with a
            ' backslash.
            If Not AppPath.Substring(AppPath.Length - 1, 1) = "\" Then AppPath += "\"
            CUAppDATA = My.Computer.FileSystem.SpecialDirectories.MyDocuments
            ' CUAppDATA is later joined to strings that start with a backslash, so a trailing
            ' backslash is removed to avoid doubled separators.
            If CUAppDATA.Substring(CUAppDATA.Length - 1, 1) = "\" Then CUAppDATA = CUAppDATA.Substring(0, CUAppDATA.Length - 1)
            ' Wipes the session folder left by a previous run, including downloaded version files
            ' and installers. If the delete fails, the failure is only traced and CreateDirectory
            ' still runs on the existing folder.
            If My.Computer.FileSystem.DirectoryExists(tmpFldr + "\Zalmenia") Then
                Try
                    My.Computer.FileSystem.DeleteDirectory(tmpFldr + "\Zalmenia", FileIO.DeleteDirectoryOption.DeleteAllContents)
                Catch ex
                    Addtrace("ERR: Couldn't delete temp folder - " + ex.Message)
                End Try
            End If
            My.Computer.FileSystem.CreateDirectory(tmpFldr + "\Zalmenia")
            If Not My.Computer.FileSystem.DirectoryExists(CUAppDATA + "\Zalmenia") Then My.Computer.FileSystem.CreateDirectory(CUAppDATA + "\Zalmenia")
            ' The user's copy of the config file is seeded from the install folder only when it is
            ' missing, so later edits to the user copy survive restarts. If neither file exists,
            ' no config is created here.
            If Not My.Computer.FileSystem.FileExists(CUAppDATA + "\Zalmenia\zalmenia_config.xml") Then
                If My.Computer.FileSystem.FileExists(AppPath + "zalmenia_config.xml") Then
                    My.Computer.FileSystem.CopyFile(AppPath + "zalmenia_config.xml", CUAppDATA + "\Zalmenia\zalmenia_config.xml")
                End If
            End If
            ' Deletes any command bars already carrying the add-in's bar name before a new one can
            ' be added. Needs appInfo to be set already; otherwise the exception is swallowed
            ' inside RemoveMenuBars.
            RemoveMenuBars()
        Catch xcp As Exception
            MessageBox.Show("Zalmenia Add-in faced some problem while startup. Please refer log for more details." & vbNewLine & xcp.Message, "Zalmenia", MessageBoxButtons.OK, MessageBoxIcon.Exclamation)
            Addtrace("ERR_StartUp: " & xcp.Message)
        End Try
    End Sub
    ''' <summary>
    ''' Shutdown order matters: the bar's layout is saved while the bar still exists, then the bars
    ''' are deleted, then appInfo is released. The forced collection and the wait for finalizers let
    ''' COM wrappers drop their references to the Office objects.
    ''' </summary>
    Public Shared Sub cleanup()
        If (Not ZalmeniaBar Is Nothing) Then SaveBarPosition()
        RemoveMenuBars()
        ZalmeniaBar = Nothing
        appInfo.Cleanup()
        appInfo = Nothing
        GC.Collect()
        GC.WaitForPendingFinalizers()
    End Sub
    ''' <summary>
    ''' Looks the bar up by name and deletes it repeatedly, so duplicate bars with the same name are
    ''' all removed. The loop ends when the lookup yields Nothing or throws; the empty Catch absorbs
    ''' either case.
    ''' </summary>
    Public Shared Sub RemoveMenuBars()
        Try
            While Not appInfo.WordApp.CommandBars("Zalmenia") Is Nothing
                appInfo.WordApp.CommandBars("Zalmenia").Delete()
            End While
        Catch ex As Exception
        End Try
    End Sub

    ''' <summary>
    ''' Walks every command bar and every control with 1-based COM indexes. Only the control whose
    ''' caption is exactly the save caption is disabled; the About button keeps its state. Errors
    ''' are swallowed.
    ''' </summary>
    Public Shared Sub DisableMenuBar()
        Try
            For i As Integer = 1 To appInfo.WordApp.CommandBars.Count
                If (appInfo.WordApp.CommandBars(i).Name = "Zalmenia") Then
                    For k As Integer = 1 To appInfo.WordApp.CommandBars(i).Controls.Count
                        If (appInfo.WordApp.CommandBars(i).Controls(k).Caption = "Save to Zalmenia") Then appInfo.WordApp.CommandBars(i).Controls(k).Enabled = False
                    Next
                End If
            Next
        Catch ex As Exception
        End Try
    End Sub
    ''' <summary>
    ''' Update check: downloads a version string into the session temp folder, compares it with the
    ''' running assembly version, and on consent downloads an installer and starts it through the
    ''' shell. Exceptions are not caught here, so a network or parse failure reaches the caller and
    ''' leaves version.txt in place.
    ''' </summary>
    Public Shared Sub Upgrade()
        Dim myWebClient As New WebClient()
        Dim url As String
        Dim currentVersion As String
        Dim newVersion As String
        With My.Application.Info
            currentVersion = .Version.ToString


            url = "http://updates.example/support/downloads/Version.txt"

            ' Removes a leftover version file from an earlier check so the text read on the next
            ' lines comes from this download.
            If (System.IO.File.Exists(tmpFldr & "\Zalmenia\version.txt")) Then
                System.IO.File.Delete(tmpFldr & "\Zalmenia\version.txt")
            End If
            myWebClient.DownloadFile(url, tmpFldr & "\Zalmenia\version.txt")
            Dim myFile As String = System.IO.File.ReadAllText(tmpFldr & "\Zalmenia\version.txt")

            newVersion = myFile

            Dim nVersion As Version = New Version(newVersion.Trim())
            Dim cVersion As Version = New Version(currentVersion)

            If (nVersion > cVersion) Then
                Dim diag As DialogResult
                diag = MessageBox.Show("There is an update available for the add-in." & vbNewLine & _
                                "Do you want to install it?", "Zalmenia", MessageBoxButtons.YesNo, MessageBoxIcon.Question)
                If (diag = DialogResult.Yes) Then
                    url = "http://updates.example/support/downloads/ZalmeniaTest4.msi"
                    myWebClient.DownloadFile(url, tmpFldr & "\Zalmenia\ZalmeniaSetup.msi")
                    ' Process.Start opens the installer through its file association and returns
                    ' at once; the add-in does not wait for the install to finish.
                    System.Diagnostics.Process.Start(tmpFldr & "\Zalmenia\ZalmeniaSetup.msi")
                End If
            Else
                MessageBox.Show("Your add-in is upto date", "Zalmenia", MessageBoxButtons.OK, MessageBoxIcon.Information)

            End If
            If (System.IO.File.Exists(tmpFldr & "\Zalmenia\version.txt")) Then
                System.IO.File.Delete(tmpFldr & "\Zalmenia\version.txt")
            End If
        End With
    End Sub
    ''' <summary>
    ''' Converts the bitmap resource into an OLE picture for Office UI. On failure it shows the
    ''' exception text and returns Nothing.
    ''' </summary>
    Public Shared Function getImage_Outlook() As stdole.IPictureDisp
        Dim oImage As stdole.IPictureDisp = Nothing
        Try
            oImage = ConvertImage.Convert(My.Resources.ZalmeniaLogo2)

        Catch ex As Exception
            MessageBox.Show(ex.Message)
        End Try

        Return oImage
    End Function

    ''' <summary>
    ''' The icon is first added to an ImageList so that it comes back as an Image at the list's
    ''' default 16x16 size before conversion. Returns Nothing after showing the error if anything
    ''' fails.
    ''' </summary>
    Public Shared Function getImage() As stdole.IPictureDisp
        Dim oImage As stdole.IPictureDisp = Nothing
        Try
            Dim icon As Drawing.Icon = My.Resources.zalmenia_logo
            Dim myImageList As ImageList = New ImageList()
            myImageList.Images.Add(icon)
            oImage = ConvertImage.Convert(myImageList.Images(0))

        Catch ex As Exception
            MessageBox.Show(ex.Message)
        End Try

        Return oImage
    End Function

    ''' <summary>
    ''' Same path as getImage, but for the mask icon resource.
    ''' </summary>
    Public Shared Function getImage1() As stdole.IPictureDisp
        Dim oImage As stdole.IPictureDisp = Nothing
        Try
            Dim icon As Drawing.Icon = My.Resources.zalmenia_logo_Mask
            Dim myImageList As ImageList = New ImageList()
            myImageList.Images.Add(icon)
            oImage = ConvertImage.Convert(myImageList.Images(0))

        Catch ex As Exception
            MessageBox.Show(ex.Message)
        End Try

        Return oImage
    End Function

    Public Shared Sub AddMenu_ContactSave(ByRef inspector As Outlook.Inspector)
        If appInfo.IsOutlook And appInfo.IsOffice2010 And appInfo.IsOffice2013 And appInfo.IsOffice2016 Then

        Else
            Exit Sub
        End If
    End Sub
    ''' <summary>
    ''' True only when the name is longer than six characters and its first six characters pass VB
    ''' IsNumeric. "123456_report.docx" passes, while "123456" fails on length. IsNumeric also
    ''' accepts forms such as a leading sign or a decimal point, not only digits.
    ''' </summary>
    Public Shared Function IsZalmeniaDoc(ByVal filename As String) As Boolean
        Dim bl As Boolean = False
        If filename.Length > 6 Then
            If IsNumeric(filename.Substring(0, 6)) Then
                bl = True
            End If
        End If
        Return bl
    End Function
    ''' <summary>
    ''' Records the workbook name first, so anything the ribbon refreshes already sees it.
    ''' InvalidateControl then makes Office call the save button's callbacks again. Ribbons exist
    ''' only from Office 2007 on, hence the version guard.
    ''' </summary>
    Public Shared Sub ExcelSheetOpen(ByVal Workbook As Microsoft.Office.Interop.Excel.Workbook)
        openOfficeDocWbk = Workbook.Name
        If appInfo.IsOffice2007 Or appInfo.IsOffice2010 Or appInfo.IsOffice2013 Or appInfo.IsOffice2016 Then
            wordexcelRibbon.InvalidateControl("btnZalmeniaSave")
        End If
    End Sub
    ''' <summary>
    ''' Word counterpart of ExcelSheetOpen; it records the document name and refreshes the same
    ''' ribbon control.
    ''' </summary>
    Public Shared Sub WordDocOpen(ByVal Doc As Microsoft.Office.Interop.Word.Document)
        openOfficeDocWbk = Doc.Name
        If appInfo.IsOffice2007 Or appInfo.IsOffice2010 Or appInfo.IsOffice2013 Or appInfo.IsOffice2016 Then
            wordexcelRibbon.InvalidateControl("btnZalmeniaSave")
        End If
    End Sub

    ''' <summary>
    ''' Window activation is routed to ExcelSheetOpen, so switching workbooks refreshes the ribbon
    ''' the same way opening one does. The window argument is not used.
    ''' </summary>
    Public Shared Sub ExcelActivated(ByVal wkb As Microsoft.Office.Interop.Excel.Workbook, ByVal Wn As Microsoft.Office.Interop.Excel.Window)
        If appInfo.IsOffice2007 Or appInfo.IsOffice2010 Or appInfo.IsOffice2013 Or appInfo.IsOffice2016 Then
            ExcelSheetOpen(wkb)
        End If
    End Sub
    ''' <summary>
    ''' Word counterpart of ExcelActivated; the window argument is ignored.
    ''' </summary>
    Public Shared Sub WordActivated(ByVal Doc As Microsoft.Office.Interop.Word.Document, ByVal Wn As Microsoft.Office.Interop.Word.Window)
        If appInfo.IsOffice2007 Or appInfo.IsOffice2010 Or appInfo.IsOffice2013 Or appInfo.IsOffice2016 Then
            WordDocOpen(Doc)
        End If
    End Sub
    ''' <summary>
    ''' Command-bar path for Word: it makes sure the toolbar exists and is visible, restores its
    ''' saved layout, then enables the buttons only for documents whose name has a six-character
    ''' numeric prefix. For any other document it disables the save button.
    ''' </summary>
    Private Shared Sub WordWindowActivated(ByVal Doc As Microsoft.Office.Interop.Word.Document, ByVal Wn As Microsoft.Office.Interop.Word.Window)
        Try
            Dim fname As String = Doc.Name
            ' This local variable shadows the shared ZalmeniaBar field. When AddMenu has to create
            ' the bar, the shared field is copied in on the next lines.
            Dim ZalmeniaBar As Microsoft.Office.Core.CommandBar = Nothing
            ZalmeniaBar = Wn.Application.CommandBars("Zalmenia")
            If (ZalmeniaBar Is Nothing) Then
                AddMenu()
                ZalmeniaBar = Core.ZalmeniaBar
            End If
            ZalmeniaBar.Visible = True
            RestoreBarPosition()

            ' Same prefix rule as IsZalmeniaDoc, checked inline here. AndAlso matters because
            ' Substring(0, 6) would throw on shorter names.
            If fname.Length > 6 AndAlso IsNumeric(fname.Substring(0, 6)) Then
                ' Fetches the bar again by name so the controls are read from the live bar,
                ' whichever branch above supplied it.
                ZalmeniaBar = Wn.Application.CommandBars("Zalmenia")
                For i As Integer = 1 To ZalmeniaBar.Controls.Count
                    ' Buttons are found by their caption and tooltip text, so these strings must
                    ' stay identical to the ones AddMenuBarItems sets.
                    If ZalmeniaBar.Controls(i).Caption = "Save to Zalmenia" Then
                        cmbSaveToZalmenia = ZalmeniaBar.Controls(i)
                        cmbSaveToZalmenia.Enabled = True
                    ElseIf ZalmeniaBar.Controls(i).TooltipText = "About the LanteRa" Then
                        cmbAboutAddin = ZalmeniaBar.Controls(i)
                        cmbAboutAddin.Enabled = True
                    End If
                Next
            Else
                DisableMenuBar()
            End If
        Catch ex As Exception
            ShowMessage(ex.Message, True)
        End Try
    End Sub
    ''' <summary>
    ''' Adds the bar with MenuBar False and Temporary True, so Office does not persist it between
    ''' sessions; RemoveMenuBars clears any copies regardless. The click handlers are attached after
    ''' AddMenuBarItems because that method is what assigns the two button fields.
    ''' </summary>
    Private Shared Sub AddMenu()
        ZalmeniaBar = appInfo.WordApp.CommandBars.Add("Zalmenia", MsoBarPosition.msoBarTop, False, True)
        AddMenuBarItems()
        AddHandler cmbSaveToZalmenia.Click, AddressOf OnZalmeniaSave_Click
        AddHandler cmbAboutAddin.Click, AddressOf cmbAbout_Click
    End Sub
    Private Shared Sub AddMenuBarItems(Optional ByVal cmb1 As CommandBar = Nothing)
        Try
            ' The final True argument makes the control temporary, matching the temporary bar it
            ' lives on.
            cmbSaveToZalmenia = ZalmeniaBar.Controls.Add(MsoControlType.msoControlButton, Type.Missing, Type.Missing, Type.Missing, True)
            With cmbSaveToZalmenia
                .Caption = "Save to Zalmenia"
                .Style = MsoButtonStyle.msoButtonIconAndCaption
                .FaceId = 3
                .Enabled = True
            End With

            ' The caption is left empty and the style is icon only, so the tooltip is the only
            ' text that identifies this button later.
            cmbAboutAddin = ZalmeniaBar.Controls.Add(MsoControlType.msoControlButton, Type.Missing, Type.Missing, Type.Missing, True)
            With cmbAboutAddin
                .Caption = ""
                .TooltipText = "About the LanteRa"
                .Style = MsoButtonStyle.msoButtonIcon
                .FaceId = 984
                .Enabled = True
            End With


        Catch ex As Exception
            ShowMessage(ex.Message, True)
        End Try
    End Sub

    ''' <summary>
    ''' Stores the layout as five comma-separated fields: position, row index, top, left and width.
    ''' The position is written as its enum name, for example "msoBarTop,1,0,0,300", which is the
    ''' form RestoreBarPosition matches. The file is overwritten on each save, and any error is
    ''' ignored.
    ''' </summary>
    Private Shared Sub SaveBarPosition()
        Try
            Dim lastPos As String = ZalmeniaBar.Position.ToString() & ","
            lastPos &= ZalmeniaBar.RowIndex.ToString() & ","
            lastPos &= ZalmeniaBar.Top.ToString() & ","
            lastPos &= ZalmeniaBar.Left.ToString() & ","
            lastPos &= ZalmeniaBar.Width.ToString()
            My.Computer.FileSystem.WriteAllText(CUAppDATA + "\Zalmenia\barposition.txt", lastPos, False)
        Catch ex As Exception
        End Try
    End Sub

    ''' <summary>
    ''' Reads the saved layout back and applies it to the given bar, or to the shared bar when none
    ''' is given. Without a saved file, the bar is simply docked at the top.
    ''' </summary>
    Private Shared Sub RestoreBarPosition(Optional ByRef bar As CommandBar = Nothing)
        If My.Computer.FileSystem.FileExists(CUAppDATA + "\Zalmenia\barposition.txt") Then
            Dim contents As String = My.Computer.FileSystem.ReadAllText(CUAppDATA + "\Zalmenia\barposition.txt")
            Dim lastPos As String() = contents.Split(",")
            Dim barpos As Microsoft.Office.Core.MsoBarPosition = MsoBarPosition.msoBarTop
            ' Matches the enum names written by SaveBarPosition. "msoBarTop" or any unrecognised
            ' text keeps the top default.
            Select Case lastPos(0)
                Case "msoBarBottom" : barpos = MsoBarPosition.msoBarBottom
                Case "msoBarLeft" : barpos = MsoBarPosition.msoBarLeft
                Case "msoBarMenuBar" : barpos = MsoBarPosition.msoBarMenuBar
                Case "msoBarPopup" : barpos = MsoBarPosition.msoBarPopup
                Case "msoBarRight" : barpos = MsoBarPosition.msoBarRight
                Case "msoBarFloating" : barpos = MsoBarPosition.msoBarFloating
            End Select

            If bar Is Nothing Then
                bar = ZalmeniaBar
            End If

            With bar
                ' Each property is applied in its own Try, so a missing field (IndexOutOfRange), a
                ' value outside Int16 range, or a property the bar refuses skips only that
                ' setting. Position and RowIndex share one Try, so if setting Position fails,
                ' RowIndex is skipped as well.
                Try : .Position = barpos : .RowIndex = Convert.ToInt16(lastPos(1).Trim()) : Catch ex As Exception : End Try
                Try : .Top = Convert.ToInt16(lastPos(2).Trim()) : Catch ex As Exception : End Try
                Try : .Left = Convert.ToInt16(lastPos(3).Trim()) : Catch ex As Exception : End Try
                Try : .Width = Convert.ToInt16(lastPos(4).Trim()) : Catch ex As Exception : End Try
            End With

        Else
            If Not bar Is Nothing Then
                bar.Position = MsoBarPosition.msoBarTop
            Else
                ZalmeniaBar.Position = MsoBarPosition.msoBarTop
            End If
        End If
    End Sub

    ''' <summary>
    ''' Maps the enum to one of two ribbon XML resources; any other value yields an empty string.
    ''' </summary>
    Public Shared Function GetResourceText(ByVal resource As RibbonXML) As String
        Dim ribbonText As String = ""
        If resource = RibbonXML.WordExcelSave Then
            ribbonText = My.Resources.WordExcelRibbon
        ElseIf resource = RibbonXML.ContactSave Then
            ribbonText = My.Resources.ZalmeniaSave
        End If
        Return ribbonText
    End Function

    ''' <summary>
    ''' Contact inspector windows get the contact-save ribbon. Otherwise Word or Excel on Office
    ''' 2007 and later get the document-save ribbon. Every other host or ribbon ID gets an empty
    ''' string.
    ''' </summary>
    Public Shared Function GetRibbon(ByVal ribbonID As String) As String
        Dim result As String = ""
        If ribbonID = "Microsoft.Outlook.Contact" Then
            result = GetResourceText(RibbonXML.ContactSave)
        ElseIf (appInfo.IsOffice2007 Or appInfo.IsOffice2010 Or appInfo.IsOffice2013 Or appInfo.IsOffice2016) And (appInfo.IsWord Or appInfo.IsExcel) Then
            result = GetResourceText(RibbonXML.WordExcelSave)
        End If
        Return result
    End Function
    ''' <summary>
    ''' Returns the button nodes of the profile element whose second attribute, by position and not
    ''' by name, equals the given profile. The loop does not stop at a match, so with duplicates the
    ''' last match wins. Returns Nothing when nothing matches or when loading fails; a failure is
    ''' also shown to the user.
    ''' </summary>
    Private Shared Function GetProfileNode(ByVal profile As String) As XmlNodeList
        Dim configDoc As New XmlDocument
        Dim result As XmlNodeList = Nothing
        Try
            configDoc.Load(CUAppDATA + "\Zalmenia\zalmenia_config.xml")
            Dim nodes As XmlNodeList = configDoc.SelectNodes("//outlookProfiles/profile")
            If (nodes.Count > 0) Then
                For i As Integer = 0 To nodes.Count - 1
                    If nodes(i).Attributes(1).Value = profile Then
                        result = nodes(i).SelectNodes("button")
                    End If
                Next
            End If
        Catch ex As Exception
            MessageBox.Show("Error occured while creating profile buttons. " & ex.Message & ex.StackTrace, "Zalmenia")
        End Try
        Return result
    End Function
    ''' <summary>
    ''' Strips each listed punctuation character and the space from the name. For example, "Work
    ''' Profile (2)" becomes "WorkProfile2". The comma is listed twice; the second pass finds
    ''' nothing left to remove.
    ''' </summary>
    Private Shared Function RemoveSpecialChars(ByVal strProfileName As String) As String
        Dim strChars() As String = {",", ".", "/", "!", "@", "#", "$", "%", "^", "&", "*", "'", "\", ",", "-", "_", "(", ")", ":", "|", "[", "]", " "}
        For i As Integer = 0 To strChars.Length - 1
            If strProfileName.Contains(strChars(i)) Then
                strProfileName = strProfileName.Replace(strChars(i), "")
            End If
        Next
        Return strProfileName
    End Function
    ''' <summary>
    ''' Signature matches the CommandBarButton Click event: the button plus a ByRef cancel flag,
    ''' which is left untouched.
    ''' </summary>
    Public Shared Sub OnZalmeniaSave_Click(ByVal ctrl As Microsoft.Office.Core.CommandBarButton, ByRef cancelDefault As Boolean)
        SaveCurrentDocument()


    End Sub
    Public Shared Sub OnZalmeniaSaveOutlook_Click(ByVal ctrl As Microsoft.Office.Core.CommandBarButton, ByRef cancelDefault As Boolean)
        SaveCurrentContact()


    End Sub

    ''' <summary>
    ''' Shown modally, so the host window is blocked until the About dialog closes.
    ''' </summary>
    Public Shared Sub cmbAbout_Click(ByVal ctrl As Microsoft.Office.Core.CommandBarButton, ByRef cancelDefault As Boolean)
        Dim dlgAbout As New ZalmeniaAbout()
        dlgAbout.ShowDialog()
    End Sub
    ''' <summary>
    ''' Uploads the contact open in the active inspector as a one-contact XML file, then removes
    ''' that contact from Outlook once the server confirms. Credentials are checked before any XML
    ''' is built.
    ''' </summary>
    Public Shared Sub SaveCurrentContact()
        Dim myContact As Outlook.ContactItem
        myContact = appInfo.OutlookApp.ActiveInspector.CurrentItem
        If (userInformation Is Nothing) Then
            Throw New Exception("Authentication data is missing. You need to save the application authentication settings first.")
        End If
        Dim userData As UserInfo = userInformation
        ' The scheme follows sec_soket: "1" selects https and anything else selects http. The
        ' query names the file contact.xml, which matches the temp file name written below.
        Dim uploadUrl As String = If(sec_soket = "1", "https://", "http://") & userData.URL & "/zalmenia/outlook/file_upload.php?user=" & Uri.EscapeDataString(userData.User) & "&cmpcd=" & Uri.EscapeDataString(userData.CompanyID) & "&okey=" & Uri.EscapeDataString(userData.Password) & _
                        "&populate_contacts=1&contacts_xml=contact.xml"
        ' Only this local reference is cleared; userInformation itself keeps the credentials.
        userData = Nothing

        Dim xmlstr As String = ""
        xmlstr &= vbTab & "<contact>" & vbNewLine
        Dim contactFields As String() = {"FirstName", "LastName", "MiddleName", "BusinessTelephoneNumber", "MobileTelephoneNumber", "HomeTelephoneNumber", _
                                        "BusinessFaxNumber", "Email1Address", "BusinessAddressStreet", "BusinessAddressCity", _
                                           "BusinessAddressCountry", "BusinessAddressState", "BusinessAddressPostalCode", "Title"}

        ' The server-side ID element is sent empty because this contact has never been
        ' synchronised.
        xmlstr &= vbTab & vbTab & "<ZalmeniaID></ZalmeniaID>" & vbNewLine
        For i As Integer = 0 To contactFields.Length - 1
            xmlstr &= vbTab & vbTab & "<" & contactFields(i) & ">"
            ' Reads each property by name through late-bound reflection on the COM object, so
            ' every entry in contactFields must be a real ContactItem property name.
            ' SecurityElement.Escape replaces characters such as & and < with their XML entities,
            ' turning "A&B" into "A&amp;B".
            xmlstr &= System.Security.SecurityElement.Escape(myContact.GetType().InvokeMember(contactFields(i), System.Reflection.BindingFlags.GetProperty, Nothing, myContact, Nothing).ToString())
            xmlstr &= "</" & contactFields(i) & ">" & vbNewLine
        Next
        xmlstr &= vbTab & "</contact>" & vbNewLine

        If Not xmlstr.Trim() = "" Then
            xmlstr = "<contacts>" & vbNewLine & xmlstr & "</contacts>"
            Dim tempfile As String = TempFolderPath & "\contact.xml"
            My.Computer.FileSystem.WriteAllText(tempfile, xmlstr, False)
            Dim wc As New WebClient()
            ' WebClient.UploadFile sends the file as a multipart form POST and returns the raw
            ' response body.
            Dim bytes As Byte() = wc.UploadFile(uploadUrl, "POST", tempfile)
            Dim res As String = System.Text.Encoding.ASCII.GetString(bytes).Trim()
            ' The server answers "1" on success. Any other text is shown as the reason, and the
            ' method returns before the local contact is touched.
            If Not res = "1" Then
                ShowMessage("Could not Save the contact to Zalmenia: " & res, True)
                Exit Sub
            End If
            ' Saves the item and then deletes it from Outlook, so after a successful upload the
            ' contact no longer exists locally.
            myContact.Save()
            myContact.Delete()
            ShowMessage("Contact saved to Zalmenia!", False)
        End If

    End Sub
    ''' <summary>
    ''' Uploads the active Word document or Excel workbook. It refreshes the protocol setting from
    ''' config, saves the file to disk if needed, copies it into the per-user folder, posts that
    ''' copy, and finally deletes the copy. Any failure, including a server reply other than "1", is
    ''' shown as an error message.
    ''' </summary>
    Public Shared Sub SaveCurrentDocument()
        Dim url, location, tempFilename, servertempfilename As String
        servertempfilename = ""
        'get the url to upload the file

        Dim resp As String
        Dim bytes As Byte()
        Dim orgfilename As String = ""
        Dim newFilename As String = ""
        Dim wc As New WebClient()
        url = ""
        resp = ""
        location = ""
        Try
            ' Reads credentials and the protocol flag. A failure here is shown and traced but does
            ' not stop the upload, which then uses whatever values theSoket and strUrl already
            ' hold.
            If System.IO.File.Exists(CUAppDATA & "\Zalmenia\zalmenia_config.xml") Then
                Try

                    'getting the https upload file
                    GetCreds()
                    Dim configDoc As New XmlDocument
                    configDoc.Load(mdlZalmenia.CUAppDATA & "\Zalmenia\zalmenia_config.xml")
                    theSoket = configDoc.SelectSingleNode("//sec_soket").InnerText
                Catch ex As Exception
                    MessageBox.Show("Error while reading GetCreds: " & ex.Message & vbNewLine & ex.StackTrace, "Zalmenia")
                    Addtrace("Error while GetCreds: " & ex.Message)
                End Try
            End If
            'end get https url
            If userInformation Is Nothing Then
                ' Missing credentials go to the shared Catch below and are shown as an error, so
                ' no upload is attempted.
                Throw New Exception("Authentication data is missing. You need to save the application authentication settings first.")
            End If
            Dim userData As UserInfo = userInformation

            If theSoket = "1" Then
                url = "https://" & strUrl & "/zalmenia/actions/tempdocs/update_doc.php?file=file&cmpcd=" & userData.CompanyID & "&usrid=" & userData.User
            Else
                url = "http://" & strUrl & "/zalmenia/actions/tempdocs/update_doc.php?file=file&cmpcd=" & userData.CompanyID & "&usrid=" & userData.User
            End If
            userData = Nothing

            ' Every upload from this WebClient carries this Content-Type header.
            wc.Headers.Add("Content-Type", "binary/octet-stream")

            If appInfo.IsWord Then
                location = "document"
                If appInfo.WordApp.Documents.Count > 0 Then
                    tempFilename = appInfo.WordApp.ActiveDocument.FullName
                    ' A document that has never been saved has a FullName without any backslash,
                    ' for example "Document1". It is saved into My Documents under that name plus
                    ' the extension from GetExtension, giving "Document1.docx" on version 12 or
                    ' later.
                    If (Not IsSavedToFileSystem(tempFilename)) Then
                        tempFilename = My.Computer.FileSystem.SpecialDirectories.MyDocuments & "\" & tempFilename & "." & GetExtension()
                        ' Any file already at the target path is deleted first, so SaveAs writes a
                        ' fresh file there.
                        If (System.IO.File.Exists(tempFilename)) Then
                            System.IO.File.Delete(tempFilename)
                        End If
                        appInfo.WordApp.ActiveDocument.SaveAs(tempFilename)
                    Else
                        ' Only unsaved changes trigger a Save, so the file on disk matches what
                        ' the user sees before it is copied.
                        If Not appInfo.WordApp.ActiveDocument.Saved Then
                            appInfo.WordApp.ActiveDocument.Save()
                        End If

                    End If

                    'the temp file to upload to the
                    newFilename = SecondaryTemp(tempFilename)
                    If (System.IO.File.Exists(newFilename)) Then
                        System.IO.File.Delete(newFilename)
                    End If
                    System.IO.File.Copy(tempFilename, newFilename, True)
                    servertempfilename = SecondaryTemp(tempFilename, True)
                    ' Word uploads always ask the server to replace the file and pass its bare
                    ' name, escaped for the query string.
                    url &= "&replacestr=1&filename=" & Uri.EscapeDataString(servertempfilename)
                    bytes = wc.UploadFile(url, "POST", newFilename)
                    resp = System.Text.Encoding.ASCII.GetString(bytes).Trim()

                End If
            ElseIf appInfo.IsExcel Then

                ' The location word only feeds the error message built further down.
                location = "spreadsheet"

                If appInfo.ExcelApp.Workbooks.Count > 0 Then
                    tempFilename = appInfo.ExcelApp.ActiveWorkbook.FullName
                    If (Not IsSavedToFileSystem(tempFilename)) Then
                        tempFilename = My.Computer.FileSystem.SpecialDirectories.MyDocuments & "\" & tempFilename & "." & GetExtension()
                        If (System.IO.File.Exists(tempFilename)) Then
                            System.IO.File.Delete(tempFilename)
                        End If
                        appInfo.ExcelApp.ActiveWorkbook.SaveAs(tempFilename)
                    Else
                        If Not appInfo.ExcelApp.ActiveWorkbook.Saved Then
                            appInfo.ExcelApp.ActiveWorkbook.Save()
                        End If

                    End If

                    'the temp file to upload to the
                    newFilename = SecondaryTemp(tempFilename)
                    If (System.IO.File.Exists(newFilename)) Then
                        System.IO.File.Delete(newFilename)
                    End If
                    System.IO.File.Copy(tempFilename, newFilename, True)
                    servertempfilename = SecondaryTemp(tempFilename, True)

                    'the url has to be modified
                    'but if document is from temp and first time
                    If IsFromTemp(tempFilename) Then
                        url &= "&replacestr=1&filename=" & Uri.EscapeDataString(servertempfilename)
                    End If

                    bytes = wc.UploadFile(url, "POST", newFilename)
                    resp = System.Text.Encoding.ASCII.GetString(bytes).Trim()

                End If

            End If

            ' If no document or workbook was open, resp is still empty, so the user sees a failure
            ' message ending with an empty reply.
            If (resp = "1") Then
                ShowMessage("The file has been successfully saved to the Zalmenia Server", False)
            Else
                Throw New Exception("Could not save the " & location & " to Zalmenia: " & resp)
            End If

        Catch ex As Exception
            ShowMessage(ex.Message, True)
        Finally
            ' Runs on success and on failure alike. The read-only flag is cleared first because
            ' File.Delete throws on read-only files. When no copy was made, newFilename is still
            ' "", File.Exists returns False, and nothing is deleted.
            If (System.IO.File.Exists(newFilename)) Then
                RemoveReadOnly(newFilename)
                System.IO.File.Delete(newFilename)
            End If
        End Try
    End Sub
    ''' <summary>
    ''' Clears only the read-only bit and leaves every other attribute as it was. SetAttributes is
    ''' called only when that bit is actually set.
    ''' </summary>
    Public Shared Sub RemoveReadOnly(ByVal filename As String)
        Dim attribute As System.IO.FileAttributes
        attribute = System.IO.File.GetAttributes(filename)

        If (attribute And System.IO.FileAttributes.ReadOnly) = System.IO.FileAttributes.ReadOnly Then
            attribute = RemoveAttribute(attribute, System.IO.FileAttributes.ReadOnly)
            System.IO.File.SetAttributes(filename, attribute)
        End If
    End Sub

    ''' <summary>
    ''' Bitwise mask. ReadOnly|Archive (1|32 = 33) with ReadOnly removed gives 32, which is Archive
    ''' alone.
    ''' </summary>
    Public Shared Function RemoveAttribute(attributes As System.IO.FileAttributes, attributesToRemove As System.IO.FileAttributes) As System.IO.FileAttributes
        Return attributes And Not attributesToRemove
    End Function
    ''' <summary>
    ''' Returns the last backslash-separated segment with spaces changed to underscores, so "C:\a\My
    ''' File.docx" becomes "My_File.docx".
    ''' </summary>
    Private Shared Function GetFileName(ByVal tempFilename As String) As String
        Dim slashedfile As String = tempFilename
        Dim splitstring() As String = slashedfile.Split("\")
        Dim nonEscapeFile As String = splitstring(splitstring.Length - 1).Replace(" ", "_")
        Return nonEscapeFile
    End Function
    ''' <summary>
    ''' Takes the part after the last backslash. For a string with no backslash, LastIndexOf gives
    ''' -1, so the whole string is used. "C:\Docs\Report.xlsx" yields "Report.xlsx" when
    ''' justfilename is True, otherwise CUAppDATA\Zalmenia\Report.xlsx.
    ''' </summary>
    Private Shared Function SecondaryTemp(ByVal currentFileLocation As String, Optional ByVal justfilename As Boolean = False) As String
        Dim lastoccur As Int32 = currentFileLocation.LastIndexOf("\") + 1
        Dim strLen As Int32 = currentFileLocation.Length
        Dim newfilename As String = currentFileLocation.Substring(lastoccur, strLen - lastoccur)
        If (justfilename) Then
            Return newfilename
        Else
            Dim NewFile = CUAppDATA & "\Zalmenia\" & newfilename
            Return NewFile
        End If

    End Function
    ''' <summary>
    ''' Joins every dot-separated part except the last with no separator, then appends "." and the
    ''' last part. "a.b.xlsx" becomes "ab.xlsx", and a name with no dot, "x", becomes ".x".
    ''' </summary>
    Private Shared Function SecondaryTemp2(ByVal tempFilename As String) As String
        Dim slashedfile As String = tempFilename
        Dim splitstring() As String = slashedfile.Split(".")
        Dim nonsecondExtfile As String = ""
        Dim i As Integer = 0
        For i = 0 To splitstring.Length - 2
            nonsecondExtfile &= splitstring(i)
        Next
        nonsecondExtfile &= "." & splitstring(splitstring.Length - 1)
        Return nonsecondExtfile
    End Function
    ''' <summary>
    ''' Chooses the base extension from the host and adds "x" for version numbers above 11. Version
    ''' 11 gives "doc", 15 gives "docx", and a host that is neither Word nor Excel gives "" or "x".
    ''' </summary>
    Private Shared Function GetExtension() As String
        Dim ext As String = ""
        If appInfo.IsWord Then
            ext = "doc"
        ElseIf appInfo.IsExcel Then
            ext = "xls"
        End If
        If appInfo.VersionNumber > 11 Then
            ext &= "x"
        End If
        Return ext
    End Function
    ''' <summary>
    ''' Office reports a never-saved file's FullName as a bare name, so the presence of a backslash
    ''' is used as the test for a file on disk.
    ''' </summary>
    Private Shared Function IsSavedToFileSystem(ByVal filename As String) As Boolean
        Return filename.Contains("\")
    End Function
    Public Shared Sub ShowMessage(ByVal message As String, Optional ByVal isError As Boolean = False)
        If (isError) Then
            MessageBox.Show(message, "LanteRa", MessageBoxButtons.OK, MessageBoxIcon.Error)
        Else
            MessageBox.Show(message, "LanteRa", MessageBoxButtons.OK, MessageBoxIcon.Information)
        End If
    End Sub
    ''' <summary>
    ''' Outlook-only sync, run in a fixed order: calendar exchange, then scheduled server events
    ''' into Outlook, then contacts. A failure in the first or third step shows a message and
    ''' returns False. A failure in the middle step is only shown. The step results stored in res
    ''' are never read, so reaching the end always returns True.
    ''' </summary>
    Public Shared Function Sync() As Boolean
        If Not appInfo.IsOutlook Then Return False
        If userInformation Is Nothing Then Return False
        Dim res As Boolean = False
        Try
            res = SyncAppointments() 'Sync the appointments
        Catch ex As Exception
            ShowMessage("Could not synchronize Appointments: " + ex.Message, True)
            Return False
        End Try
        Try
            res = SyncZalmeniaToOutlook()
        Catch ex As Exception
            ShowMessage("Could not synchronize zalmenia to outlook appointments :" + ex.Message, True)
        End Try
        Try
            res = SyncContacts()
        Catch ex As Exception
            ShowMessage("Could not synchronize Contacts: " + ex.Message, True)
            Return False
        End Try
        ShowMessage("Sync done!", False)
        Return True
    End Function
    ''' <summary>
    ''' Builds the check and fetch URLs with escaped credentials and passes an empty upload URL.
    ''' SyncGeneric uploads only when the element name is "contact", so no appointment upload
    ''' happens. Items are matched against the default calendar folder.
    ''' </summary>
    Private Shared Function SyncAppointments() As Boolean
        Dim uploadURL As String = ""
        Dim syncCheckURL As String = ""
        Dim syncURL As String = ""
        Dim userData As UserInfo = userInformation
        ' The check_first_sync value is 1 here and 2 in SyncContacts.
        syncCheckURL = If(sec_soket = "1", "https://", "http://") & userData.URL & "/zalmenia/outlook/file_upload.php?user=" & Uri.EscapeDataString(userData.User) & "&cmpcd=" & Uri.EscapeDataString(userData.CompanyID) & "&okey=" & Uri.EscapeDataString(userData.Password) & "&check_first_sync=1"
        syncURL = If(sec_soket = "1", "https://", "http://") & userData.URL & "/zalmenia/outlook/file_upload.php?user=" & Uri.EscapeDataString(userData.User) & "&cmpcd=" & Uri.EscapeDataString(userData.CompanyID) & "&okey=" & Uri.EscapeDataString(userData.Password) & "&get_appointments=1"
        uploadURL = ""
        userData = Nothing
        Return SyncGeneric(syncURL, uploadURL, syncCheckURL, "appointment", "ZalmeniaID", appInfo.OutlookApp.Session.GetDefaultFolder(Outlook.OlDefaultFolders.olFolderCalendar), OperationMode.Appointments)
    End Function
    'Function to try to sync zalmenia events to outlook
    Private Shared Function SyncZalmeniaToOutlook()
        Dim url As String
        url = If(sec_soket = "1", "https://", "http://") & strUrl & strUrlFromXml & "emode=SCHEDULED_EVENTS&cmpcd=" & Uri.EscapeDataString(cmpcd) & "&uname=" & Uri.EscapeDataString(uname) & "&pkey=" & Uri.EscapeDataString(pkey) & "&olk_profile=1"
        ' Both shared flags are set before NavToXmlPage runs.
        downloadeventxmlfile = 1
        SettingsChanged = 1
        Dim browser As New LanteRa.frmBrowser
        browser.NavToXmlPage(url)

        Dim outlookApplication As Outlook.Application
        Dim outlookAppointmentItem As Outlook.AppointmentItem
        Dim xmlEventDocument As XmlDocument
        Dim xmlAppointmentsNodes As XmlNodeList
        ' Uses a separate Outlook.Application instance rather than the one held by appInfo.
        outlookApplication = New Outlook.Application
        If (IO.File.Exists(CUAppDATA + "\Zalmenia\Scheduled_events.xml")) Then
            xmlEventDocument = New XmlDocument()
            xmlEventDocument.XmlResolver = Nothing
            xmlEventDocument.Load(CUAppDATA + "\Zalmenia\Scheduled_events.xml")
            xmlAppointmentsNodes = xmlEventDocument.SelectNodes("//appointments/appointment")
            Try
                For Each eventNode As XmlNode In xmlAppointmentsNodes
                    'note the various indexes of the nodes in the next set of code
                    'note also the child nodes need to be inserted before the parent nodes
                    outlookAppointmentItem = outlookApplication.CreateItem(Outlook.OlItemType.olAppointmentItem)
                    ' Children are read by position: index 1 subject, 2 body, 3 location, 4 start,
                    ' 5 end, 6 action; index 0 is not read. A node with fewer than seven children
                    ' throws, and the Catch below stops the whole loop.
                    If (eventNode.ChildNodes(6).InnerText = "add") Then
                        outlookAppointmentItem.Subject = eventNode.ChildNodes(1).InnerText
                        outlookAppointmentItem.Body = eventNode.ChildNodes(2).InnerText
                        outlookAppointmentItem.Location = eventNode.ChildNodes(3).InnerText
                        ' CDate parses with the current culture, so the date text must be in a
                        ' form that culture accepts.
                        outlookAppointmentItem.Start = CDate(eventNode.ChildNodes(4).InnerText)
                        outlookAppointmentItem.End = CDate(eventNode.ChildNodes(5).InnerText)
                    ElseIf (eventNode.ChildNodes(6).InnerText = "update") Then
                        outlookAppointmentItem.Subject = eventNode.ChildNodes(1).InnerText
                        outlookAppointmentItem.Body = eventNode.ChildNodes(2).InnerText
                        outlookAppointmentItem.Location = eventNode.ChildNodes(3).InnerText
                        outlookAppointmentItem.Start = CDate(eventNode.ChildNodes(4).InnerText)
                        outlookAppointmentItem.End = CDate(eventNode.ChildNodes(5).InnerText)
                    Else
                        ' Nodes with any other action value are skipped without creating an item.
                        Continue For
                    End If
                    outlookAppointmentItem.Save()
                    outlookAppointmentItem = Nothing
                Next

                outlookApplication = Nothing
            Catch ex As Exception
                MsgBox(ex.Message)
            End Try
        End If
    End Function
    ''' <summary>
    ''' Creates and saves one appointment filled only with fixed literal values, including a
    ''' five-minute reminder and busy status; it reads no XML. Nothing shown in this class calls it.
    ''' </summary>
    Private Shared Function CreateAppointmentsFromXml()
        Dim outlookApplication As Outlook.Application

        Dim outlookAppointmentItem As Outlook.AppointmentItem


        outlookApplication = New Outlook.Application

        outlookAppointmentItem = outlookApplication.CreateItem(Outlook.OlItemType.olAppointmentItem)
        outlookAppointmentItem.Subject = "Create Outlook Appointment Item with VB.NET"
        outlookAppointmentItem.Body = "We can create appointment with the help of vb.net"
        MsgBox("enter")
        outlookAppointmentItem.Location = "No Location"
        outlookAppointmentItem.Start = Convert.ToDateTime("12/09/2014 10:00:00 AM")
        outlookAppointmentItem.End = Convert.ToDateTime("12/09/2014 11:00:00 AM")
        outlookAppointmentItem.ReminderSet = True
        outlookAppointmentItem.ReminderMinutesBeforeStart = 5
        outlookAppointmentItem.BusyStatus = Outlook.OlBusyStatus.olBusy
        outlookAppointmentItem.IsOnlineMeeting = False
        outlookAppointmentItem.Save()

        outlookApplication = Nothing
        outlookAppointmentItem = Nothing
    End Function
    ''' <summary>
    ''' Like SyncAppointments, but for contacts. It also supplies the upload URL, so SyncGeneric
    ''' first pushes the local contacts before pulling changes from the server. Items are matched
    ''' against the default contacts folder.
    ''' </summary>
    Private Shared Function SyncContacts() As Boolean
        Dim uploadURL As String = ""
        Dim syncCheckURL As String = ""
        Dim syncURL As String = ""
        Dim userData As UserInfo = userInformation
        syncCheckURL = If(sec_soket = "1", "https://", "http://") & userData.URL & "/zalmenia/outlook/file_upload.php?user=" & Uri.EscapeDataString(userData.User) & "&cmpcd=" & Uri.EscapeDataString(userData.CompanyID) & "&okey=" & Uri.EscapeDataString(userData.Password) & "&check_first_sync=2"
        syncURL = If(sec_soket = "1", "https://", "http://") & userData.URL & "/zalmenia/outlook/file_upload.php?user=" & Uri.EscapeDataString(userData.User) & "&cmpcd=" & Uri.EscapeDataString(userData.CompanyID) & "&okey=" & Uri.EscapeDataString(userData.Password) & "&get_contacts=1"
        uploadURL = If(sec_soket = "1", "https://", "http://") & userData.URL & "/zalmenia/outlook/file_upload.php?user=" & Uri.EscapeDataString(userData.User) & "&cmpcd=" & Uri.EscapeDataString(userData.CompanyID) & "&okey=" & Uri.EscapeDataString(userData.Password) & _
                        "&populate_contacts=1&contacts_xml=contact.xml"
        userData = Nothing
        Return SyncGeneric(syncURL, uploadURL, syncCheckURL, "contact", "ZalmeniaID", appInfo.OutlookApp.Session.GetDefaultFolder(Outlook.OlDefaultFolders.olFolderContacts), OperationMode.Contacts)
    End Function
    ''' <summary>
    ''' Two phases. For contacts only, it first uploads every local ContactItem with a stable ID and
    ''' writes any IDs the server returns back onto the matching contacts. Then, for both modes, it
    ''' downloads the server's change list and applies each entry to the folder as an add, update or
    ''' delete.
    ''' </summary>
    Private Shared Function SyncGeneric(ByVal syncURL As String, ByVal zalmeniaServerUploadURL As String, ByVal syncCheckURL As String, ByVal xmlElementName As String, ByVal zalmeniaServerDataKey As String, ByRef outlookClientDataFolder As Outlook.MAPIFolder, ByVal opMode As OperationMode) As Boolean
        Dim pushDataToZalmenia As Boolean = False
        Dim resps As New ArrayList
        Dim uploadFile As String = ""
        Dim zalmeniaServerData() As ZalmeniaServerData
        Dim appointmentNodes As XmlNodeList
        If xmlElementName = "contact" Then
            'Local Contacts to Zalmenia logic
            Dim xmlFromProgram As String = ""
            ' Outlook Items collections are 1-based. Items that are not ContactItem, such as
            ' distribution lists, are skipped.
            For i As Integer = 1 To outlookClientDataFolder.Items.Count()
                If Not TypeOf outlookClientDataFolder.Items(i) Is Outlook.ContactItem Then Continue For
                xmlFromProgram &= vbTab & "<contact>" & vbNewLine
                Dim zalmeniaID As String = ""
                Dim outlookcontact As Outlook.ContactItem = outlookClientDataFolder.Items(i)
                Try
                    'Grab original sync value
                    zalmeniaID = outlookcontact.UserProperties(zalmeniaServerDataKey).Value
                Catch ex As Exception

                End Try
                If zalmeniaID = "" Then 'Item is probably new
                    Dim cdt As DateTime = DateTime.Now()
                    ' New contacts get an ID built from the user, the company and the current time
                    ' parts, with no zero padding. Month 1 day 11 and month 11 day 1 therefore
                    ' both contribute "111".
                    zalmeniaID = "CONTACT" & userInformation.User & userInformation.CompanyID & cdt.Year() & cdt.Month() & cdt.Day() & cdt.Hour() & cdt.Minute() & cdt.Second() & cdt.Millisecond()
                End If
                xmlFromProgram += vbTab & vbTab & "<ZalmeniaID>" & zalmeniaID & "</ZalmeniaID>" & vbNewLine 'Add ZalmeniaID Field
                Dim contactFields As String() = {"FirstName", "LastName", "MiddleName", "BusinessTelephoneNumber", "MobileTelephoneNumber", "HomeTelephoneNumber", _
                                        "BusinessFaxNumber", "Email1Address", "BusinessAddressStreet", "BusinessAddressCity", _
                                           "BusinessAddressCountry", "BusinessAddressState", "BusinessAddressPostalCode", "Title"}

                For j As Integer = 0 To contactFields.Length - 1
                    xmlFromProgram &= vbTab & vbTab & "<" & contactFields(j) & ">"
                    Try
                        xmlFromProgram &= System.Security.SecurityElement.Escape(outlookcontact.GetType().InvokeMember(contactFields(j), System.Reflection.BindingFlags.GetProperty, Nothing, outlookcontact, Nothing).ToString())
                    Catch ex As Exception
                        'Property does not exists...skip it
                        Addtrace("Contact Sync: Missing Property - " + contactFields(j))
                    End Try
                    xmlFromProgram &= "</" & contactFields(j) & ">" & vbNewLine
                Next
                xmlFromProgram &= vbTab & "</contact>" & vbNewLine
                Try
                    'Persist sync value
                    outlookcontact.UserProperties.Add("TempID", Outlook.OlUserPropertyType.olText).Value = zalmeniaID
                    outlookcontact.Save()
                Catch ex As Exception

                End Try

            Next
            If Not xmlFromProgram.Trim() = "" Then
                xmlFromProgram = "<contacts>" & vbNewLine & xmlFromProgram & "</contacts>"
                uploadFile = TempFolderPath & "\" & xmlElementName & ".xml"
                My.Computer.FileSystem.WriteAllText(uploadFile, xmlFromProgram, False)
                Dim wc As New WebClient()
                Dim bytes As Byte() = wc.UploadFile(zalmeniaServerUploadURL, "POST", uploadFile)
                Dim res As String = System.Text.Encoding.ASCII.GetString(bytes).Trim()
                ' Reply codes: "1" means accepted with nothing to map, "0" is raised as an error,
                ' an empty reply is ignored, and any other text is treated as XML that maps each
                ' contact's OutlookId to its server ID.
                If res = "1" Then
                ElseIf res = "0" Then
                    Throw New Exception(res)
                ElseIf Not res = "" Then
                    Try
                        Dim returnXmlDoc As New XmlDocument()
                        returnXmlDoc.XmlResolver = Nothing
                        returnXmlDoc.LoadXml(res)
                        Dim returnContactNodes As XmlNodeList = returnXmlDoc.SelectNodes("contacts/contact")
                        If (Not returnContactNodes Is Nothing) Then
                            For j As Integer = 0 To returnContactNodes.Count - 1
                                Dim zalmeniaID As String = ""
                                Dim outlookID As String = ""
                                For k As Integer = 0 To returnContactNodes.Item(j).ChildNodes.Count - 1
                                    If returnContactNodes.Item(j).ChildNodes(k).Name = "ZalmeniaID" Then
                                        zalmeniaID = returnContactNodes.Item(j).ChildNodes(k).InnerText
                                    ElseIf returnContactNodes.Item(j).ChildNodes(k).Name = "OutlookId" Then
                                        outlookID = returnContactNodes.Item(j).ChildNodes(k).InnerText
                                    End If
                                Next
                                'Now match the OutlookID with corresponding contact
                                For k As Integer = 1 To outlookClientDataFolder.Items.Count()
                                    Dim existingContact As Outlook.ContactItem = outlookClientDataFolder.Items(k)
                                    Try
                                        Dim curZalmeniaID As String = existingContact.UserProperties("TempID").Value
                                        If curZalmeniaID = outlookID Then
                                            existingContact.UserProperties.Add(zalmeniaServerDataKey, Outlook.OlUserPropertyType.olText).Value = zalmeniaID
                                            existingContact.Save()
                                            Exit For
                                        End If
                                    Catch ex As Exception

                                    End Try
                                Next
                            Next
                        End If
                    Catch ex As Exception
                        ' Any failure while parsing or applying the reply is replaced by this
                        ' single generic message.
                        Throw New Exception("Could not process the XML fetched from Zalmenia!")
                    End Try
                End If

            End If
        End If


        Dim xmlFromRemote As XmlDocument = New XmlDocument
        xmlFromRemote.XmlResolver = Nothing
        ' The change list is read directly from syncURL. GetElementsByTagName returns every
        ' element with that name at any depth, not only the direct children of the root.
        xmlFromRemote.Load(syncURL)
        appointmentNodes = xmlFromRemote.GetElementsByTagName(xmlElementName)
        ' With zero matching nodes, ReDim to -1 produces an empty array and the apply loop below
        ' does nothing.
        ReDim zalmeniaServerData(appointmentNodes.Count - 1)
        For i As Integer = 0 To appointmentNodes.Count - 1
            Dim childNodes As XmlNodeList = appointmentNodes.Item(i).ChildNodes
            zalmeniaServerData(i) = New ZalmeniaServerData(childNodes)
        Next

        For i As Integer = 0 To zalmeniaServerData.Length - 1
            Dim operation As String = zalmeniaServerData(i).GetValue("operation")
            Dim appointment As Outlook.AppointmentItem = Nothing
            Dim task As Outlook.TaskItem = Nothing
            Dim contact As Outlook.ContactItem = Nothing
            ' For "add", a new item of the mode's type is created. Every child element except
            ' "operation" is applied to it, and the item is then saved.
            If operation = "add" Then 'the element is to be added
                If opMode = OperationMode.Appointments Then
                    appointment = appInfo.OutlookApp.CreateItem(Outlook.OlItemType.olAppointmentItem)
                ElseIf opMode = OperationMode.Contacts Then
                    contact = appInfo.OutlookApp.CreateItem(Outlook.OlItemType.olContactItem)
                End If
                Dim dataList As XmlNodeList = zalmeniaServerData(i).DataList
                For j As Integer = 0 To dataList.Count - 1
                    Dim field As String = dataList.Item(j).Name
                    Dim args() As [Object] = New [Object](0) {dataList.Item(j).InnerText}
                    If Not field = "operation" Then
                        ' The key element is stored as a user-defined property instead of a
                        ' built-in one. For contacts, the third argument True also adds it to the
                        ' folder's fields.
                        If field = zalmeniaServerDataKey Then
                            Dim it As Outlook.ItemProperty = Nothing
                            If opMode = OperationMode.Appointments Then
                                it = appointment.ItemProperties.Add(zalmeniaServerDataKey, Outlook.OlUserPropertyType.olText)
                            ElseIf opMode = OperationMode.Contacts Then
                                it = contact.ItemProperties.Add(zalmeniaServerDataKey, Outlook.OlUserPropertyType.olText, True)
                            End If
                            it.Value = args(0)
                        Else
                            If opMode = OperationMode.Appointments Then
                                ' Sets the Outlook property whose name equals the element name
                                ' through late binding. For example, <Subject>Review</Subject>
                                ' sets Subject. Element names must therefore match real property
                                ' names, and the text must convert to the property's type.
                                appointment.GetType.InvokeMember(field, System.Reflection.BindingFlags.SetProperty, Nothing, appointment, args)
                            ElseIf opMode = OperationMode.Contacts Then
                                contact.GetType.InvokeMember(field, System.Reflection.BindingFlags.SetProperty, Nothing, contact, args)
                            End If
                        End If
                    End If
                Next
                If opMode = OperationMode.Appointments Then
                    appointment.Save()
                ElseIf opMode = OperationMode.Contacts Then
                    contact.Save()
                End If
            ElseIf operation = "update" Then
                Dim eventID As String = zalmeniaServerData(i).GetValue(zalmeniaServerDataKey)
                ' GetPosition returns a 1-based index or -1. An update whose ID is not found
                ' locally is skipped without any error.
                Dim pos As Integer = GetPosition(outlookClientDataFolder, eventID, zalmeniaServerDataKey, opMode)
                Dim id As String = zalmeniaServerData(i).GetValue(zalmeniaServerDataKey)
                If pos > 0 Then
                    If opMode = OperationMode.Appointments Then
                        appointment = outlookClientDataFolder.Items(pos)
                    ElseIf opMode = OperationMode.Contacts Then
                        contact = outlookClientDataFolder.Items(pos)
                    End If
                    ' Applies the fields exactly as the add branch does, but to the existing item
                    ' found at pos.
                    For j As Integer = 0 To zalmeniaServerData(i).DataList.Count - 1
                        Dim field As String = zalmeniaServerData(i).DataList.Item(j).Name
                        Dim args() As [Object] = New [Object](0) {zalmeniaServerData(i).DataList.Item(j).InnerText}
                        If Not field = "operation" Then
                            If field = zalmeniaServerDataKey Then
                                Dim it As Outlook.ItemProperty = Nothing
                                If opMode = OperationMode.Appointments Then
                                    it = appointment.ItemProperties.Add(zalmeniaServerDataKey, Outlook.OlUserPropertyType.olText)
                                ElseIf opMode = OperationMode.Contacts Then
                                    it = contact.ItemProperties.Add(zalmeniaServerDataKey, Outlook.OlUserPropertyType.olText, True)
                                End If
                                it.Value = args(0)
                            Else
                                If opMode = OperationMode.Appointments Then
                                    appointment.GetType.InvokeMember(field, System.Reflection.BindingFlags.SetProperty, Nothing, appointment, args)
                                ElseIf opMode = OperationMode.Contacts Then
                                    contact.GetType.InvokeMember(field, System.Reflection.BindingFlags.SetProperty, Nothing, contact, args)
                                End If
                            End If
                        End If
                    Next
                    If opMode = OperationMode.Appointments Then
                        appointment.Save()
                    ElseIf opMode = OperationMode.Contacts Then
                        contact.Save()
                    End If
                End If
            ElseIf operation = "delete" Then
                Dim appointmentID As String = zalmeniaServerData(i).GetValue(zalmeniaServerDataKey)
                Dim pos As Integer = GetPosition(outlookClientDataFolder, appointmentID, zalmeniaServerDataKey, opMode)
                ' GetPosition never returns 0, so this test passes only when the item was found.
                ' The item is cast to the mode's type and deleted.
                If pos >= 0 Then
                    If opMode = OperationMode.Contacts Then
                        CType(outlookClientDataFolder.Items(pos), Outlook.ContactItem).Delete()
                    ElseIf opMode = OperationMode.Appointments Then
                        CType(outlookClientDataFolder.Items(pos), Outlook.AppointmentItem).Delete()
                    End If
                End If
            End If
        Next
        ' Reaching the end always yields True; failures surface only as exceptions.
        Return True
    End Function

    ''' <summary>
    ''' Linear scan of the folder for the first item whose property named keyField has the text
    ''' value id. Returns that item's 1-based index, or -1 when there is none. Every item is cast to
    ''' the mode's item type before its properties are read.
    ''' </summary>
    Private Shared Function GetPosition(ByRef itemFolder As Outlook.MAPIFolder, ByVal id As String, ByVal keyField As String, ByVal mode As OperationMode) As Integer
        Dim prop As Outlook.ItemProperties = Nothing
        For i As Integer = 1 To itemFolder.Items.Count
            If mode = OperationMode.Appointments Then
                Dim outlookAppt As Outlook.AppointmentItem = itemFolder.Items(i)
                prop = outlookAppt.ItemProperties
            ElseIf mode = OperationMode.Contacts Then
                Dim outlookCon As Outlook.ContactItem = itemFolder.Items(i)
                prop = outlookCon.ItemProperties
            End If
            If mode = OperationMode.Appointments Or mode = OperationMode.Contacts Then
                ' ItemProperties is indexed from zero here, while the folder's Items are indexed
                ' from 1. Each call costs roughly the number of items times the number of
                ' properties, and SyncGeneric makes one call per update or delete entry.
                For j As Integer = 0 To prop.Count - 1
                    If prop(j).Name = keyField Then
                        If prop(j).Value.ToString() = id Then
                            Return i
                        End If
                    End If
                Next
            End If
        Next
        Return -1
    End Function

    ''' <summary>
    ''' Downloads the URL's body as a string. The parameter has no declared type, so it arrives as
    ''' Object.
    ''' </summary>
    Private Shared Function GetData(ByVal url) As String
        Dim xmlData As String = ""
        Dim wc As New WebClient()
        xmlData = wc.DownloadString(url)
        Return xmlData
    End Function

End Class
