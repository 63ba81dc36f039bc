Namespace Lexicon

    ''' <summary>
    ''' A recipe category of the lexicon's category tree. The Shared dictionaries hold the whole
    ''' tree, loaded by Initialize.
    ''' </summary>
    Public Class Category

        Private Shared _categories As New Dictionary(Of Integer, Category)
        Private Shared _children As New Dictionary(Of Integer, List(Of Integer))
        Private Shared _descendants As New Dictionary(Of Integer, HashSet(Of Integer))
        Private Shared _lookup As New Dictionary(Of String, Integer)

        Public Property CategoryID As Integer

        Public Property Name As String

        ''' <summary>
        ''' False for grouping nodes, which can be browsed into but not chosen as a category.
        ''' </summary>
        Public Property IsSelectable As Boolean

        Public ReadOnly Property HasChildren As Boolean
            Get
                Return _children(CategoryID).Count > 0
            End Get
        End Property

        ''' <summary>
        ''' CategoryID to Category.
        ''' </summary>
        Public Shared ReadOnly Property Categories As Dictionary(Of Integer, Category)
            Get
                Return _categories
            End Get
        End Property

        ''' <summary>
        ''' Parent CategoryID to the child IDs, in name order. Key 0 holds the top level; every
        ''' category has an entry, empty for a leaf.
        ''' </summary>
        Public Shared ReadOnly Property Children As Dictionary(Of Integer, List(Of Integer))
            Get
                Return _children
            End Get
        End Property

        ''' <summary>
        ''' CategoryID to the category itself and all categories below it.
        ''' </summary>
        Public Shared ReadOnly Property Descendants As Dictionary(Of Integer, HashSet(Of Integer))
            Get
                Return _descendants
            End Get
        End Property

        ''' <summary>
        ''' Lower-case name to CategoryID.
        ''' </summary>
        Public Shared ReadOnly Property Lookup As Dictionary(Of String, Integer)
            Get
                Return _lookup
            End Get
        End Property

        ''' <summary>
        ''' Clears the caches and loads them from the Category table.
        ''' </summary>
        Public Shared Sub Initialize()
            _categories.Clear()
            _children.Clear()
            _descendants.Clear()
            _lookup.Clear()

            Dim parents = New Dictionary(Of Integer, Integer)
            _children.Add(0, New List(Of Integer))
            Using cmd = Common.LexiconDatabase.GetSqliteCommand("SELECT CategoryID, ParentID, Name, IsSelectable FROM Category ORDER BY Name")
                Using rdr = cmd.ExecuteReader()
                    While rdr.Read()
                        Dim c = New Category With {
                            .CategoryID = rdr.GetInt32(0),
                            .Name = rdr.GetString(2),
                            .IsSelectable = (rdr.GetString(3) = "True")}
                        _categories.Add(c.CategoryID, c)
                        parents.Add(c.CategoryID, rdr.GetInt32(1))
                        _lookup(c.Name.ToLower()) = c.CategoryID
                    End While
                End Using
            End Using

            For Each id In _categories.Keys
                _children.Add(id, New List(Of Integer))
                _descendants.Add(id, New HashSet(Of Integer) From {id})
            Next

            ' Rows come in name order, so every child list is in name order too.
            For Each pair In parents
                _children(pair.Value).Add(pair.Key)
                Dim ancestorID = pair.Value
                While ancestorID <> 0
                    _descendants(ancestorID).Add(pair.Key)
                    ancestorID = parents(ancestorID)
                End While
            Next
        End Sub

    End Class

End Namespace
