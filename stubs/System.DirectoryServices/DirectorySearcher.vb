'## Stand-in for Windows' System.DirectoryServices (ADSI): searching under a DirectoryEntry. See DirectoryEntry.vb.

Public Class DirectorySearcher
    Implements IDisposable

    Private ReadOnly searchRoot As DirectoryEntry

    Public Property Filter As String
    Public Property SearchScope As SearchScope
    Public Property PageSize As Integer

    Public Sub New(ByVal entry As DirectoryEntry)
        searchRoot = entry
    End Sub

    '## Every attribute of each entry found; with a PageSize the search is paged by the paged-results control.
    Public Function FindAll() As SearchResultCollection
        Dim request As New SearchRequest(searchRoot.DistinguishedName(), Filter, CType(SearchScope, Protocols.SearchScope), Nothing)
        Dim pageRequest As PageResultRequestControl = Nothing
        If PageSize > 0 Then
            pageRequest = New PageResultRequestControl(PageSize)
            request.Controls.Add(pageRequest)
        End If

        Dim listResults As New List(Of SearchResult)
        Do
            Dim response As SearchResponse = CType(searchRoot.Send(request), SearchResponse)
            For Each entry As SearchResultEntry In response.Entries
                listResults.Add(New SearchResult(searchRoot.PathOf(entry.DistinguishedName), entry))
            Next

            If pageRequest Is Nothing Then Exit Do
            Dim pageResponse As PageResultResponseControl = response.Controls.OfType(Of PageResultResponseControl)().FirstOrDefault()
            If pageResponse Is Nothing OrElse pageResponse.Cookie.Length = 0 Then Exit Do
            pageRequest.Cookie = pageResponse.Cookie
        Loop

        Return New SearchResultCollection(listResults)
    End Function

    Public Sub Dispose() Implements IDisposable.Dispose
    End Sub
End Class

Public Class SearchResultCollection
    Inherits ReadOnlyCollection(Of SearchResult)
    Implements IDisposable

    Friend Sub New(ByVal listResults As IList(Of SearchResult))
        MyBase.New(listResults)
    End Sub

    '## The results are read whole by FindAll, so there is no search handle to release.
    Public Sub Dispose() Implements IDisposable.Dispose
    End Sub
End Class

Public Class SearchResult
    Public ReadOnly Property Path As String
    Public ReadOnly Property Properties As New ResultPropertyCollection()

    Friend Sub New(ByVal sPath As String, ByVal entry As SearchResultEntry)
        Path = sPath
        For Each attr As DirectoryAttribute In entry.Attributes.Values
            Dim listValues As New List(Of Object)
            For i As Integer = 0 To attr.Count - 1
                listValues.Add(attr(i))     'A string, or a byte array where the value is not text
            Next
            Properties(attr.Name) = listValues
        Next
    End Sub
End Class

'## The attributes of a SearchResult, keyed case-insensitively.
Public Class ResultPropertyCollection
    Inherits Dictionary(Of String, List(Of Object))

    Public Sub New()
        MyBase.New(StringComparer.OrdinalIgnoreCase)
    End Sub

    Public ReadOnly Property PropertyNames As ICollection
        Get
            Return Keys
        End Get
    End Property
End Class
