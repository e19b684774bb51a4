''' <summary>
''' Declares a Friend class, InputBox, that has no members of its own.
''' </summary>
Friend Class InputBox

End Class
