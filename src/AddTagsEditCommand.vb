' Adds tags as an undoable edit, in one of two ways. Built from edit items, it creates a tag for
' each unsaved name; built from Tag objects, it re-inserts those tags under their existing IDs.
' Execute inserts the tags, and Unexecute deletes them by the IDs held in TagIDs.
Imports System.Collections.Generic
Imports QuabeLix.Database.Library

Public Class AddTagsEditCommand
    Implements IEditCommand

    Public Property Description As String Implements IEditCommand.Description

    Private Names As New List(Of String)
    Private TagIDs As New List(Of Integer)

    Public Sub New(items As IEnumerable(Of EditTagItem))
        Me.Description = "Add User Categories"

        For Each tagItem In items
            ' Only items with TagID 0 are collected here, and their IDs are left for Execute to
            ' fill in.
            If tagItem.TagID = 0 Then
                Names.Add(tagItem.Name)
            End If
        Next
    End Sub

    Public Sub New(tags As IEnumerable(Of Tag))
        Me.Description = "Add User Categories"

        For Each currentTag In tags
            If currentTag.TagID <> 0 Then
                TagIDs.Add(currentTag.TagID)
                Names.Add(currentTag.Name)
            End If
        Next
    End Sub

    Public Sub Execute() Implements IEditCommand.Execute
        ' An empty TagIDs means nothing has been inserted yet, so each new tag's TagID is recorded
        ' after Insert. A later redo then takes the Else branch and reuses those same IDs.
        If TagIDs.Count = 0 Then
            For i = 0 To Names.Count - 1
                Dim newTag As New Tag(Names(i))
                newTag.Insert()
                TagIDs.Add(newTag.TagID)
            Next
        Else
            For i = 0 To Names.Count - 1
                Dim newTag As New Tag(TagIDs(i), Names(i))
                newTag.Insert()
            Next
        End If
    End Sub

    Public Sub Unexecute() Implements IEditCommand.Unexecute
        For i = 0 To TagIDs.Count - 1
            Tag.Tags(TagIDs(i)).Delete()
        Next
    End Sub

End Class
