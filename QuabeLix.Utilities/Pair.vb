''' <summary>
''' Two values kept together.
''' </summary>
Public Class Pair(Of TFirst, TSecond)

    Public ReadOnly Property First As TFirst
    Public ReadOnly Property Second As TSecond

    Public Sub New(first As TFirst, second As TSecond)
        Me.First = first
        Me.Second = second
    End Sub

End Class
