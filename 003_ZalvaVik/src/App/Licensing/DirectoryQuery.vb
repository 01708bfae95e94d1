' Runs a directory search and reports each hit through events, and holds a small name-and-path
' record. A caller sets the connection, filter, page size and attribute properties, subscribes to
' ResultFound and SearchCompleted, then calls StartSearch, often on a worker thread. StartSearch
' binds to RootPath, runs FindAll and raises ResultFound once per result in order. It checks the
' ISThreadStoped flag before each raise so another caller can end the loop early. SearchCompleted
' is raised last.
Imports System.DirectoryServices

Namespace App.Licensing
    Friend Class DirectoryQuery
        Public Event ResultFound As ResultFoundHandler

        Public Event SearchCompleted As SearchCompletedHandler

        Private _filterString As String

#Region "Private variables"
        Private _pageSize As Int32

        Private _rootPath As String

        Private _propertiesToLoad() As String

        Private _integratedAuthentication As Boolean


        Private _userID As String

        Private _password As String

        Private _isThreadStopped As Boolean = False
#End Region

#Region "Properites"
        ''' <summary>
        ''' Integrated authentication
        ''' </summary>
        Public Property IntegratedAuthentication() As Boolean
            Get
                Return _integratedAuthentication
            End Get
            Set(ByVal value As Boolean)
                _integratedAuthentication = value
            End Set
        End Property

        ''' <summary>
        ''' User ID used for impersonation
        ''' </summary>
        Public Property UserID() As String
            Get
                Return _userID
            End Get
            Set(ByVal value As String)
                _userID = value
            End Set
        End Property

        ''' <summary>
        ''' Password for UserID
        ''' </summary>
        Public Property Password() As String
            Get
                Return _password
            End Get
            Set(ByVal value As String)
                _password = value
            End Set
        End Property


        ''' <summary>
        ''' Attributes to load.  To load all attributes pass nothing.
        ''' </summary>
        Public Property PropertiesToLoad() As String()
            Get
                Return _propertiesToLoad
            End Get
            Set(ByVal value As String())
                _propertiesToLoad = value
            End Set
        End Property

        ''' <summary>
        ''' LDAP filter string
        ''' </summary>
        Public Property FilterString() As String
            Get
                Return _filterString
            End Get
            Set(ByVal value As String)
                _filterString = value
            End Set
        End Property

        ''' <summary>
        ''' Page size
        ''' </summary>
        Public Property PageSize() As Int32
            Get
                Return _pageSize
            End Get
            Set(ByVal value As Int32)
                _pageSize = value
            End Set
        End Property

        ''' <summary>
        ''' Root object path for search
        ''' </summary>
        Public Property RootPath() As String
            Get
                Return _rootPath
            End Get
            Set(ByVal value As String)
                _rootPath = value
            End Set
        End Property

        ''' <summary>
        ''' Cooperative stop flag, False on construction. StartSearch reads it before raising each
        ''' result, so setting it True lets the current handler finish and then ends the loop.
        ''' </summary>
        Public Property ISThreadStoped() As Boolean
            Get
                Return _isThreadStopped
            End Get
            Set(ByVal value As Boolean)
                _isThreadStopped = value
            End Set
        End Property
#End Region

        Delegate Sub ResultFoundHandler(ByVal result As SearchResult)

        Delegate Sub SearchCompletedHandler()
#Region "Public function"
        Public Sub StartSearch()
            ' Every failing statement below is skipped and execution continues with the next one,
            ' so no exception reaches the caller of StartSearch.
            On Error Resume Next
            Dim rootItem As New DirectoryEntry(RootPath)

            ' The username and password are applied only when this flag is True. When it is False,
            ' the entry binds without explicit credentials.
            If IntegratedAuthentication Then
                rootItem.Username = UserID
                rootItem.Password = Password
            End If

            Dim searcher As New DirectorySearcher(rootItem)
            ' When PropertiesToLoad is Nothing, AddRange throws, the error is skipped, and the
            ' list stays empty. DirectorySearcher then loads all attributes, which is how the
            ' documented "pass nothing" case works.
            searcher.PropertiesToLoad.AddRange(PropertiesToLoad)
            ' A PageSize of 0, the field's default, turns paging off. A positive value makes
            ' FindAll fetch results in pages of that size.
            searcher.PageSize = PageSize
            searcher.Filter = FilterString
            Dim results As SearchResultCollection
            results = searcher.FindAll
            Dim res As SearchResult
            For Each res In results
                If (Not ISThreadStoped) Then
                    RaiseEvent ResultFound(res)
                Else
                    Exit For
                End If
            Next
            ' The results are disposed before the searcher and the entry they were produced from.
            results.Dispose()
            searcher.Dispose()
            rootItem.Dispose()
            ' Raised after both a full pass and an early stop, so handlers cannot tell the two
            ' apart from this event.
            RaiseEvent SearchCompleted()
        End Sub
#End Region
    End Class

End Namespace

Namespace ZalvaVik
    ''' <summary>
    ''' Pairs a display name with a directory object path. Both values are plain settable strings,
    ''' with no checks applied to them.
    ''' </summary>
    Public Class RecipientSelectionInfo

        Private _name As String

        Private _objectPath As String

        Public Property Name() As String
            Get
                Return _name
            End Get
            Set(ByVal value As String)
                _name = value
            End Set
        End Property


        Public Property ObjectPath() As String
            Get
                Return _objectPath
            End Get
            Set(ByVal value As String)
                _objectPath = value
            End Set
        End Property

    End Class

End Namespace
