' Replacement for the Redemption library (namespace Redemption), a third-party COM library that
' cannot be had here. It reads the MAPI properties that the Outlook stand-in's items and address
' entries carry, through their PropertyAccessor. The classes are Public with public parameterless
' constructors, so CreateObject("Redemption.SafeMailItem") finds them by full name under Mono.
Imports Outlook = Microsoft.Office.Interop.Outlook

Namespace Redemption

    Friend Module MapiTags
        ' A property tag as Outlook's PropertyAccessor names it; Nothing when the object lacks it.
        Friend Function Read(ByVal accessor As Outlook.PropertyAccessor, ByVal PropTag As Integer) As Object
            Try
                Return accessor.GetProperty("http://schemas.microsoft.com/mapi/proptag/0x" & PropTag.ToString("X8"))
            Catch ex As Exception
                Return Nothing
            End Try
        End Function
    End Module

    Public Class SafeMailItem
        ' The Outlook item this one reads.
        Public Property Item As Object

        Default Public ReadOnly Property Fields(ByVal PropTag As Integer) As Object
            Get
                Return Read(Item.PropertyAccessor, PropTag)
            End Get
        End Property

        Public ReadOnly Property Sender As AddressEntry
            Get
                Return New AddressEntry(Item.Sender)
            End Get
        End Property
    End Class

    Public Class AddressEntry
        Private ReadOnly Entry As Outlook.AddressEntry

        Friend Sub New(ByVal entry As Outlook.AddressEntry)
            Me.Entry = entry
        End Sub

        Public ReadOnly Property Name As String
            Get
                Return Entry.Name
            End Get
        End Property

        Public ReadOnly Property Address As String
            Get
                Return Entry.Address
            End Get
        End Property

        Public ReadOnly Property Type As String
            Get
                Return Entry.Type
            End Get
        End Property

        Public ReadOnly Property ID As String
            Get
                Return Entry.ID
            End Get
        End Property

        Default Public ReadOnly Property Fields(ByVal PropTag As Integer) As Object
            Get
                Return Read(Entry.PropertyAccessor, PropTag)
            End Get
        End Property
    End Class

    ' The running Outlook session's current user.
    Public Class SafeCurrentUser
        Inherits AddressEntry

        Public Sub New()
            MyBase.New(New Outlook.Application().Session.CurrentUser.AddressEntry)
        End Sub
    End Class

    Public Class MAPIUtils
        Public Function GetAddressEntryFromID(ByVal ID As Object) As AddressEntry
            Return New AddressEntry(New Outlook.Application().Session.GetAddressEntryFromID(CStr(ID)))
        End Function
    End Class

End Namespace
