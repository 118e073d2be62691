''' <summary>
''' Holds connection settings in public fields, and wraps an XML node list so that a node's text can
''' be read by its element name.
''' </summary>
Public Class UserInfo
    Public URL As String
    Public User As String
    Public CompanyID As String
    Public Password As String
End Class

Public Class ZalmeniaServerData
    Private _data As XmlNodeList

    Public Sub New(ByVal data As XmlNodeList)
        _data = data
    End Sub

    Public ReadOnly Property DataList() As XmlNodeList
        Get
            Return _data
        End Get
    End Property

    ''' <summary>
    ''' The first node whose name matches exactly, case included, wins; no match gives an empty
    ''' string.
    ''' </summary>
    Public Function GetValue(ByVal name As String) As String
        For Each node As XmlNode In _data
            If node.Name = name Then Return node.InnerText
        Next
        Return ""
    End Function
End Class
