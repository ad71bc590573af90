''' <summary>
''' This window's members and handlers are in the partial class in Button_Click.vb.
''' </summary>
Class MainWindow 
End Class
