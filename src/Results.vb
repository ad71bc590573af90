''' <summary>
''' Holds one result-table row: a test name and its status text.
''' </summary>
Public Class Results
    Sub New(test As String, result As String)
        Me.Test = test
        Me.Result = result
    End Sub

    Public Property Test() As String
    Public Property Result As String

End Class
