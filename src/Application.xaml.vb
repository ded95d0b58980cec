''' <summary>
''' Declares the application class with an empty body and no code of its own.
''' </summary>
Class Application

End Class
