''' <summary>
''' Declares an empty Application class that adds no members, state or behavior.
''' </summary>
Class Application
End Class
