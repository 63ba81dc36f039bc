Imports System.Windows.Controls
Imports System.Windows.Controls.Primitives

Public Class SearchFilterPopup

#Region " Events "

    Public Shadows Event SearchOnField(ByVal sf As String)
    Public Event AddFilter(ByVal filter As RecipeFilter)

#End Region

#Region " Property Accessors "

#End Region

#Region " Form-specific Methods "

#End Region

#Region " Inherited Methods "

#End Region

#Region " Private Methods "

    ''' <summary>
    ''' The WrapPanel handles Click bubbling up from any button inside it, so OriginalSource is the
    ''' clicked button and its Tag is passed on as the search field. Anything else raising Click in
    ''' that panel fails the Button cast.
    ''' </summary>
    Private Sub SearchFieldButton_Click(ByVal sender As Object, e As System.Windows.RoutedEventArgs)
        ' Raise event
        RaiseEvent SearchOnField(CType(e.OriginalSource, Button).Tag)
    End Sub

#End Region

#Region " Public Methods "

    Private _currentRecipeIDs As HashSet(Of Integer)

    ''' <summary>
    ''' The set is kept by reference for the panels created later. Clearing the stack panel drops
    ''' any panels from the previous session.
    ''' </summary>
    Public Sub Initialize(ByVal currentRecipeIDs As HashSet(Of Integer))
        ' Record current recipe IDs
        _currentRecipeIDs = currentRecipeIDs

        'Clear filter panel
        MainFilterPanelBorder.Child = New FilterPanel(Nothing, currentRecipeIDs) With {
            .Width = Double.NaN
        }
        FilterPanelStackPanel.Children.Clear()
    End Sub

    Private Sub FilterPanel_SelectedItemChanged(ByVal sender As Object, e As System.Windows.RoutedEventArgs)

        ' Cache the filter panel that raised the event
        Dim senderFilterPanel As FilterPanel = CType(e.OriginalSource, FilterPanel)

        ' Find the index of the sender filter panel
        Dim filterPanelIndex As Integer
        ' The count is taken before any removal, because the slide check below depends on the
        ' original number of panels.
        Dim filterPanelCount As Integer = FilterPanelStackPanel.Children.Count
        ' The main panel sits in its own Border, not in the stack panel. An index of -1 makes the
        ' loop below remove every child panel.
        If senderFilterPanel.Equals(MainFilterPanelBorder.Child) Then
            filterPanelIndex = -1
        Else
            For i As Integer = 0 To FilterPanelStackPanel.Children.Count - 1
                If senderFilterPanel.Equals(FilterPanelStackPanel.Children(i)) Then
                    filterPanelIndex = i
                End If
            Next
        End If

        ' Remove all filter panels to the right (children) of the sender filter panel
        For i As Integer = filterPanelCount - 1 To filterPanelIndex + 1 Step -1
            ' Removing from the highest index down keeps the lower indexes valid while the list
            ' shrinks.
            FilterPanelStackPanel.Children.RemoveAt(i)
        Next

        ' Add a new FilterPanel, if there are any options in the selected menu item
        If senderFilterPanel.SelectedItem.HasChildren Then
            ' Every new panel gets the same ID set that Initialize stored, so all panels in one
            ' session filter against the same recipes.
            Dim newFilterPanel = New FilterPanel(senderFilterPanel.SelectedItem, _currentRecipeIDs)
            FilterPanelStackPanel.Children.Add(newFilterPanel)

            ' Slide popup to the left if panel was added
            If FilterPanelStackPanel.Children.Count <> filterPanelCount Then newFilterPanel.SlideOut()
        End If

    End Sub

    Private Sub FilterPanel_AddFilter(ByVal sender As Object, e As System.Windows.RoutedEventArgs)
        Dim originalSender = CType(e.OriginalSource, FilterPanel)
        ' Raise an AddFilter event for the caller
        RaiseEvent AddFilter(originalSender.SelectedItem.Filter)
    End Sub

#End Region

End Class
