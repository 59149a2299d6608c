''' <summary>
''' An empty class body; no members or startup code are added here.
''' </summary>
Class Application

End Class
