' Stand-in for the Word and Excel object models (Microsoft.Office.Interop.Word / .Excel); the real
' interop assemblies need COM, which Mono lacks. Only what Core's "Save to Zalmenia" for Word and
' Excel compiles against; that part has no place in this program.

Namespace Microsoft.Office.Interop.Word

    Public Class Application
        Public ReadOnly Property Name As String = "Microsoft Word"
        ''' <summary>
        ''' Version can be set here, unlike Word, where it is read-only.
        ''' </summary>
        Public Property Version As String = "14.0"
        Public ReadOnly Property CommandBars As New Microsoft.Office.Core.CommandBars
        Public ReadOnly Property Documents As New Documents

        Public ReadOnly Property ActiveDocument As Document
            Get
                Return Documents.L(Documents.L.Count - 1)
            End Get
        End Property
    End Class

    Public Class Documents
        Friend ReadOnly L As New List(Of Document)

        Friend Sub New()
        End Sub

        Public ReadOnly Property Count As Integer
            Get
                Return L.Count
            End Get
        End Property

        Default Public ReadOnly Property Item(ByVal Index As Object) As Document
            Get
                ' Only a number works as the index here; Word also accepts a document's name.
                Return L(CInt(Index) - 1)
            End Get
        End Property

        Public Function Add() As Document
            Dim d As New Document("Document" & (L.Count + 1))
            L.Add(d)
            Return d
        End Function
    End Class

    ' An unsaved document's FullName is its bare Name; SaveAs gives it a file.
    Public Class Document
        Friend Sub New(ByVal name As String)
            FullName = name
        End Sub

        Public ReadOnly Property FullName As String
        Public Property Saved As Boolean

        Public ReadOnly Property Name As String
            Get
                Return FullName.Substring(FullName.LastIndexOfAny({"/"c, "\"c}) + 1)
            End Get
        End Property

        Public Sub Save()
            ' Writes an empty file, unlike Word, which saves the document's contents.
            File.WriteAllText(FullName, "")
            Saved = True
        End Sub

        Public Sub SaveAs(ByVal FileName As Object)
            _FullName = CStr(FileName)
            Save()
        End Sub
    End Class

    Public Class Window
        Friend Sub New(ByVal app As Application)
            Application = app
        End Sub

        Public ReadOnly Property Application As Application
    End Class

End Namespace

Namespace Microsoft.Office.Interop.Excel

    Public Class Application
        Public ReadOnly Property Name As String = "Microsoft Excel"
        Public Property Version As String = "14.0"
        Public ReadOnly Property CommandBars As New Microsoft.Office.Core.CommandBars
        Public ReadOnly Property Workbooks As New Workbooks

        Public ReadOnly Property ActiveWorkbook As Workbook
            Get
                Return Workbooks.L(Workbooks.L.Count - 1)
            End Get
        End Property
    End Class

    Public Class Workbooks
        Friend ReadOnly L As New List(Of Workbook)

        Friend Sub New()
        End Sub

        Public ReadOnly Property Count As Integer
            Get
                Return L.Count
            End Get
        End Property

        Default Public ReadOnly Property Item(ByVal Index As Object) As Workbook
            Get
                ' Only a number works as the index here; Excel also accepts a workbook's name.
                Return L(CInt(Index) - 1)
            End Get
        End Property

        Public Function Add() As Workbook
            Dim w As New Workbook("Book" & (L.Count + 1))
            L.Add(w)
            Return w
        End Function
    End Class

    ' An unsaved workbook's FullName is its bare Name; SaveAs gives it a file.
    Public Class Workbook
        Friend Sub New(ByVal name As String)
            FullName = name
        End Sub

        Public ReadOnly Property FullName As String
        Public Property Saved As Boolean

        Public ReadOnly Property Name As String
            Get
                Return FullName.Substring(FullName.LastIndexOfAny({"/"c, "\"c}) + 1)
            End Get
        End Property

        Public Sub Save()
            ' Writes an empty file, unlike Excel, which saves the workbook's contents.
            File.WriteAllText(FullName, "")
            Saved = True
        End Sub

        Public Sub SaveAs(ByVal Filename As Object)
            _FullName = CStr(Filename)
            Save()
        End Sub
    End Class

    Public Class Window
        Friend Sub New(ByVal app As Application)
            Application = app
        End Sub

        Public ReadOnly Property Application As Application
    End Class

End Namespace
