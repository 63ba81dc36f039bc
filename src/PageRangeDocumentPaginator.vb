''' <summary>
''' Shows only the pages PageFrom to PageTo (1-based, as the print dialog gives them) of another
''' paginator, so that a user page range prints just those pages of the preview.
''' </summary>
Public Class PageRangeDocumentPaginator
    Inherits DocumentPaginator

    Private _paginator As DocumentPaginator

    ''' <summary>Zero-based indexes of the first and last page of the range in the inner paginator.</summary>
    Private _startIndex As Integer
    Private _endIndex As Integer

    Public Sub New(ByVal paginator As DocumentPaginator, ByVal pageRange As PageRange)
        _paginator = paginator
        _startIndex = pageRange.PageFrom - 1
        _endIndex = pageRange.PageTo - 1
    End Sub

    Public Overrides Function GetPage(ByVal pageNumber As Integer) As DocumentPage
        Return _paginator.GetPage(_startIndex + pageNumber)
    End Function

    Public Overrides ReadOnly Property IsPageCountValid As Boolean
        Get
            Return _paginator.IsPageCountValid
        End Get
    End Property

    ''' <summary>The pages of the range that the inner paginator has; a range past its end is cut there.</summary>
    Public Overrides ReadOnly Property PageCount As Integer
        Get
            Return Math.Max(0, Math.Min(_endIndex, _paginator.PageCount - 1) - _startIndex + 1)
        End Get
    End Property

    Public Overrides Property PageSize As Size
        Get
            Return _paginator.PageSize
        End Get
        Set(ByVal value As Size)
            _paginator.PageSize = value
        End Set
    End Property

    Public Overrides ReadOnly Property Source As IDocumentPaginatorSource
        Get
            Return _paginator.Source
        End Get
    End Property

End Class
