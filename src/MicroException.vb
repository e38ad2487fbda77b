''' <summary>
''' Exception type that declares no members of its own.
''' </summary>
Public Class MicroException
    Inherits Exception
End Class
