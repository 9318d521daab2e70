''' <summary>
''' Declares the application class but adds no code, handlers or state of its own.
''' </summary>
Class Application

End Class
