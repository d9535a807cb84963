''' <summary>
''' Declares a memberless class, visible only inside its own assembly.
''' </summary>
Friend Class LocalDatabaseManager

End Class
