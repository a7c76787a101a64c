''' <summary>
''' Sealed class with no members, so it holds no state and nothing can inherit from it.
''' </summary>
Public NotInheritable Class updating

End Class
