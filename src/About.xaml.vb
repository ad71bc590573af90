''' <summary>
''' Declares an empty About class that adds no members, state or behavior.
''' </summary>
Class About
End Class
