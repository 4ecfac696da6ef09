''' <summary>
''' Declares the application class and adds no members or startup logic of its own.
''' </summary>
Class Application

End Class
