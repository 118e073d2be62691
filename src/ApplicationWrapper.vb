Imports Outlook = Microsoft.Office.Interop.Outlook

''' <summary>
''' Only the explorer that is active at construction is registered here; windows opened later are
''' not added by this class.
''' </summary>
Public Class ApplicationWrapper
    Public allExplorerHelper As ExplorerHelperClass

    Public Sub New(ByVal app As Outlook.Application)
        allExplorerHelper = New ExplorerHelperClass
        allExplorerHelper.AddExp(app.ActiveExplorer)
    End Sub
End Class

Public Class ExplorerWrapperCollection
    Inherits DictionaryBase

    Public Sub Add(ByVal myWrap As ExplorerColWrapper, ByVal myKey As String)
        ' A duplicate key makes Dictionary.Add throw, while the Item setter below replaces the
        ' entry instead.
        Dictionary.Add(myKey, myWrap)
    End Sub

    Default Public Property Item(ByVal theKey As String) As ExplorerColWrapper
        Get
            ' A missing key reads as Nothing, because the Hashtable behind DictionaryBase returns
            ' Nothing rather than throwing.
            Return TryCast(Dictionary.Item(theKey), ExplorerColWrapper)
        End Get
        Set(ByVal Value As ExplorerColWrapper)
            Dictionary.Item(theKey) = Value
        End Set
    End Property

    Public Sub Remove(ByVal theKey As String)
        Dictionary.Remove(theKey)
    End Sub
End Class

Public Class ExplorerColWrapper
    Private WithEvents CurrentExpl As Outlook.Explorer
    Public Key As Integer

    Public Property Explorer() As Outlook.Explorer
        Get
            Return CurrentExpl
        End Get
        Set(ByVal value As Outlook.Explorer)
            CurrentExpl = value
        End Set
    End Property

    Private Sub CurrentExpl_Close() Handles CurrentExpl.Close
        ' Core.myApplicationWrapper must be set before any window closes, because this handler
        ' reaches the helper through it.
        Core.myApplicationWrapper.allExplorerHelper.KillExpl(Key, Me)
        ' Clearing a WithEvents field unhooks its handlers, so this wrapper handles no further
        ' events from that window.
        CurrentExpl = Nothing
    End Sub
End Class
