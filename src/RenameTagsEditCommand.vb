' Renames tags as an undoable edit by swapping names. Execute writes each stored name to its tag
' and keeps the tag's old name in the same slot. Running Execute again therefore swaps the names
' back, which is why Unexecute simply calls it.
Imports System.Collections.Generic
Imports QuabeLix.Database.Library

Public Class RenameTagsEditCommand
    Implements IEditCommand

    Public Property Description As String Implements IEditCommand.Description
    Private TagIDs As New List(Of Integer)
    Private Names As New List(Of String)

    Public Sub New(items As IEnumerable(Of EditTagItem))
        Me.Description = "Rename User Categories"

        For Each tagItem In items
            ' Only saved tags whose name actually differs are kept, so unchanged items produce no
            ' update.
            If tagItem.TagID > 0 Then
                Dim existingTag = Tag.Tags(tagItem.TagID)
                If existingTag.Name <> tagItem.Name Then
                    TagIDs.Add(tagItem.TagID)
                    Names.Add(tagItem.Name)
                End If
            End If
        Next
    End Sub

    Public Sub Execute() Implements IEditCommand.Execute
        For i = 0 To TagIDs.Count - 1
            Dim existingTag = Tag.Tags(TagIDs(i))
            Dim oldName = existingTag.Name
            existingTag.Update(Names(i))
            ' For example, if a tag named "Soup" is renamed "Soups", Names(i) now holds "Soup" for
            ' the next call to reverse.
            Names(i) = oldName
        Next
    End Sub

    Public Sub Unexecute() Implements IEditCommand.Unexecute
        Execute()
    End Sub

End Class
