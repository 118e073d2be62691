' Stores one ribbon button's group label, id and selection mode as read-only values fixed by the
' constructor, and RibbonButtons looks these records up by ID. A private shared function also
' builds an Outlook appointment with fixed text, times and a five-minute reminder, then saves it.
Imports System.ComponentModel
Imports Microsoft.Office.Interop.Outlook
Imports Microsoft.Office.Core

Class RibbonButton
    Private _groupLabel As String = ""
    Private _buttonId As String = ""
    Private _selection As String = ""

    Sub New(ByVal groupLabel As String, ByVal buttonId As String, ByVal selection As String)
        _groupLabel = groupLabel
        _buttonId = buttonId
        _selection = selection
    End Sub
    ''' <summary>
    ''' Returns the group label given to the constructor, which RibbonButtons.IsMemberOf compares
    ''' against a profile name.
    ''' </summary>
    ReadOnly Property Profile As String
        Get
            Return _groupLabel
        End Get
    End Property
    ReadOnly Property ID As String
        Get
            Return _buttonId
        End Get
    End Property
    ReadOnly Property Selection As String
        Get
            Return _selection
        End Get
    End Property

    Private Shared Function CreateAppointmentsFromXml()

        Dim objOL As New Microsoft.Office.Interop.Outlook.Application


        Dim objAppt As AppointmentItem
        objAppt = objOL.CreateItem(Microsoft.Office.Interop.Outlook.OlItemType.olAppointmentItem)
        'set the properties of the Appointment item
        objAppt.Subject = "Create Outlook Appointment Item with VB.NET"
        objAppt.Body = "We can create appointment with the help of vb.net"
        ' MsgBox blocks until the user dismisses it, so the remaining properties are set only
        ' after that.
        MsgBox("enter")
        objAppt.Location = "No Location"
        ' Convert.ToDateTime parses with the current culture, so whether this means September 12
        ' or December 9 depends on the machine's locale.
        objAppt.Start = Convert.ToDateTime("12/09/2014 10:00:00 AM")
        objAppt.End = Convert.ToDateTime("12/09/2014 11:00:00 AM")
        objAppt.ReminderSet = True
        objAppt.ReminderMinutesBeforeStart = 5
        'set the status as Busy 
        objAppt.BusyStatus = OlBusyStatus.olBusy
        objAppt.IsOnlineMeeting = False
        objAppt.Save()
        objOL = Nothing
        objAppt = Nothing

    End Function

End Class
