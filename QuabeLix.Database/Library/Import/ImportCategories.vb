Imports QuabeLix.Database.Lexicon

Namespace Library.Import

    ''' <summary>
    ''' Sorts the category names of an imported recipe into lexicon categories and user category
    ''' (tag) names.
    ''' </summary>
    Friend NotInheritable Class ImportCategories

        Private Sub New()
        End Sub

        ''' <summary>
        ''' A name whose lower case is a selectable lexicon category gives that CategoryID; every
        ''' other name becomes a tag name. Blank names and "none" are dropped.
        ''' </summary>
        Friend Shared Sub Sort(ByVal names As IEnumerable(Of String), ByRef categoryIDs As HashSet(Of Integer), ByRef tagNames As IEnumerable(Of String))
            categoryIDs = New HashSet(Of Integer)
            Dim tags As New List(Of String)
            For Each name In names
                Dim trimmed = name.Trim()
                Dim categoryID As Integer
                If trimmed.Length = 0 OrElse trimmed.ToLower() = "none" Then
                    Continue For
                End If
                ' Grouping nodes such as "cuisine" cannot hold recipes, so they become tags.
                If Category.Lookup.TryGetValue(trimmed.ToLower(), categoryID) AndAlso Category.Categories(categoryID).IsSelectable Then
                    categoryIDs.Add(categoryID)
                Else
                    tags.Add(trimmed)
                End If
            Next
            tagNames = tags
        End Sub

    End Class

End Namespace
