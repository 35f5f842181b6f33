''' <summary>
''' Declares the Application class, which adds no members or behavior here.
''' </summary>
Class Application

End Class
