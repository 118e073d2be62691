Imports Outlook = Microsoft.Office.Interop.Outlook

' The class Outlook's add-in loader calls. There is no VSTO runtime here: the host sets Application
' and calls ThisAddIn_Startup, CreateRibbonExtensibilityObject and ThisAddIn_Shutdown as the loader would.
Public Class ThisAddIn
    Public Application As Outlook.Application

    Public Sub ThisAddIn_Startup()
        Globals.ThisAddIn = Me
        Core.appInfo = New OfficeVersion(Application)
        Core.Initialize()
        InspectorWrapper.ReadXml()
        Core.myApplicationWrapper = New ApplicationWrapper(Application)
    End Sub

    Public Function CreateRibbonExtensibilityObject() As Microsoft.Office.Core.IRibbonExtensibility
        Return New Ribbon1()
    End Function

    Public Sub ThisAddIn_Shutdown()
        Core.cleanup()
    End Sub
End Class

Friend Module Globals
    Friend ThisAddIn As ThisAddIn
End Module
