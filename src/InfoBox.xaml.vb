''' <summary>
''' Closes this info window whenever its routed-event handler CloseBox is raised.
''' </summary>
Public Class InfoBox
    Private Sub CloseBox(sender As Object, e As RoutedEventArgs)
        Close()
    End Sub
End Class
