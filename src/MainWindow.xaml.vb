''' <summary>
''' This window's members and handlers are in the partial class in MainWindow.vb.
''' </summary>
Class MainWindow 
End Class
