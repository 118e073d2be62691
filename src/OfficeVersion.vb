Imports System.Runtime.InteropServices
Imports Microsoft.Office.Interop

Public Class OfficeVersion

#Region "Private Members"
    ''' <summary>
    ''' Holds the late-bound Version value read in the constructor; VersionNumber and Version format
    ''' it only when asked.
    ''' </summary>
    Private _appVersion As Object
    Private _appName As Object
    ''' <summary>
    ''' Set True only after Name and Version are read without error. Every accessor checks it and
    ''' returns Nothing, "", 0 or False when it is False, and that includes after Cleanup.
    ''' </summary>
    Private _good As Boolean
    Public WithEvents _wordRef As Word.Application
    Private WithEvents _excelRef As Excel.Application
    '[Add-In] - Added Outlook Reference
    Private WithEvents _outlookRef As Outlook.Application

    Private m_inspectors As Outlook.Inspectors
    ''' <summary>
    ''' Keyed by each wrapper's Id so that wrapper_Closed can remove the entry. It is created only
    ''' in the Outlook branch of the constructor, which is also the only place WrapInspector gets
    ''' hooked up.
    ''' </summary>
    Private m_wrappedInspectors As Dictionary(Of Guid, OutlookInspectorWrapper)

#End Region

    ''' <summary>
    ''' Name and Version are read late-bound from whatever Office object is passed. If either read
    ''' throws, or the Outlook Inspectors lookup does, the catch leaves _good False and the object
    ''' reports nothing. At most one of the three typed references is set, chosen by the runtime
    ''' type.
    ''' </summary>
    Public Sub New(ByVal application As Object)
        Try
            _appName = application.Name
            _appVersion = application.Version
            _good = True
            If TypeOf application Is Outlook.Application Then
                _outlookRef = application
                m_inspectors = _outlookRef.Inspectors
                m_wrappedInspectors = New Dictionary(Of Guid, OutlookInspectorWrapper)
                ' Outlook raises NewInspector only for inspectors opened after this handler is
                ' attached, and each of those then passes through WrapInspector.
                AddHandler m_inspectors.NewInspector, AddressOf WrapInspector
            ElseIf TypeOf application Is Word.Application Then
                _wordRef = application
            ElseIf TypeOf application Is Excel.Application Then
                _excelRef = application
            End If
        Catch ex As Exception
            _good = False
        End Try
    End Sub

    Public Sub Cleanup()
        ' The handler must be detached before m_inspectors is cleared, because RemoveHandler needs
        ' the same Inspectors object. The null check covers instances built for Word or Excel, and
        ' those whose constructor failed.
        If m_inspectors IsNot Nothing Then RemoveHandler m_inspectors.NewInspector, AddressOf WrapInspector
        m_inspectors = Nothing
        m_wrappedInspectors = Nothing
        _outlookRef = Nothing
        _wordRef = Nothing
        _excelRef = Nothing
        ' Clearing _good makes every property behave as after a failed constructor, so callers get
        ' Nothing or empty values instead of the cleared references.
        _good = False
    End Sub

    Public ReadOnly Property ExcelApp() As Excel.Application
        Get
            If _good Then
                Return _excelRef
            Else
                Return Nothing
            End If
        End Get
    End Property

    Public ReadOnly Property WordApp() As Word.Application
        Get
            If _good Then
                Return _wordRef
            Else
                Return Nothing
            End If
        End Get
    End Property

    Public ReadOnly Property OutlookApp() As Outlook.Application
        Get
            If _good Then
                Return _outlookRef
            Else
                Return Nothing
            End If
        End Get
    End Property

    Public ReadOnly Property Name() As String
        Get
            If _good Then
                ' Removes the word Microsoft and the spaces around it, so "Microsoft Outlook"
                ' becomes "Outlook", the exact string IsOutlook compares against.
                Return _appName.ToString.Replace("Microsoft", "").Trim
            Else
                Return ""
            End If
        End Get
    End Property

    Public ReadOnly Property VersionNumber() As Double
        Get
            If _good Then
                ' Only the part before the first dot is kept. For example, "15.0" splits into
                ' {"15", "0"}, and Val turns "15" into 15, which IsOffice2013 matches. Val yields
                ' 0 for a non-numeric leading part, which matches none of the IsOffice checks.
                Dim s() As String = Split(_appVersion.ToString, ".")
                Return Val(s(0))
            Else
                Return 0
            End If
        End Get
    End Property

    Public ReadOnly Property Version() As String
        Get
            If _good Then
                Return _appVersion.ToString
            Else
                Return ""
            End If
        End Get
    End Property

#Region "Office Version Numbers & Names"


    ''' <summary>Returns TRUE if the current Add-In is running in Microsoft Word</summary>
    Public ReadOnly Property IsWord() As Boolean
        Get
            ' And evaluates both sides, but Name already returns "" when _good is False, so the
            ' Name comparison alone would give the same result.
            If _good And Name = "Word" Then
                Return True
            Else
                Return False
            End If
        End Get
    End Property

    ''' <summary>Returns TRUE if the current Add-In is running in Microsoft Outlook</summary>
    Public ReadOnly Property IsOutlook() As Boolean
        Get
            If _good And Name = "Outlook" Then
                Return True
            Else
                Return False
            End If
        End Get
    End Property

    ''' <summary>Returns TRUE if the current Add-In is running in Microsoft Excel</summary>
    Public ReadOnly Property IsExcel() As Boolean
        Get
            If _good And Name = "Excel" Then
                Return True
            Else
                Return False
            End If
        End Get
    End Property

    ''' <summary>Returns TRUE if the current Add-In is running in Microsoft Office 2007</summary>
    Public ReadOnly Property IsOffice2007() As Boolean
        Get
            ' Compares only the major number taken from VersionNumber; the minor parts of the
            ' version string have no effect here or in the other IsOffice checks.
            If _good And VersionNumber = 12 Then
                Return True
            Else
                Return False
            End If
        End Get
    End Property

    ''' <summary>Returns TRUE if the current Add-In is running in Microsoft Office 2010</summary>
    Public ReadOnly Property IsOffice2010() As Boolean
        Get
            If _good And VersionNumber = 14 Then
                Return True
            Else
                Return False
            End If
        End Get
    End Property

    ''' <summary>Returns TRUE if the current Add-In is running in Microsoft Office 2013</summary>
    Public ReadOnly Property IsOffice2013() As Boolean
        Get
            If _good And VersionNumber = 15 Then
                Return True
            Else
                Return False
            End If
        End Get
    End Property

    ''' <summary>Returns TRUE if the current Add-In is running in Microsoft Office 2016</summary>
    Public ReadOnly Property IsOffice2016() As Boolean
        Get
            If _good And VersionNumber = 16 Then
                Return True
            Else
                Return False
            End If
        End Get
    End Property

    ''' <summary>Returns TRUE if the current Add-In is running in Microsoft Office 2003</summary>
    Public ReadOnly Property IsOffice2003() As Boolean
        Get
            If _good And VersionNumber = 11 Then
                Return True
            Else
                Return False
            End If
        End Get
    End Property

#End Region

#Region "Inspector Wrapping"

    ''' <summary>Wrap an inspector</summary>
    Private Sub WrapInspector(ByVal inspector As Outlook.Inspector)
        ' GetWrapperFor may return Nothing. In that case the inspector stays untracked and no
        ' Closed handler is attached.
        Dim wrapper As OutlookInspectorWrapper = OutlookInspectorWrapper.GetWrapperFor(inspector)
        If wrapper IsNot Nothing Then
            AddHandler wrapper.Closed, AddressOf wrapper_Closed
            ' Assigning through the indexer replaces an entry with the same Id, where Add would
            ' throw.
            m_wrappedInspectors(wrapper.Id) = wrapper
        End If
    End Sub

    ''' <summary>Wrap an explorer</summary>
    Private Sub WrapExplorer(ByVal explorer As Outlook.Explorer)

    End Sub

    ''' <summary>Event handler to cleanup when an inspector is destroyed</summary>
    Private Sub wrapper_Closed(ByVal id As Guid)
        ' Dictionary.Remove returns False without error when the Id is not present.
        m_wrappedInspectors.Remove(id)
    End Sub

#End Region

End Class
