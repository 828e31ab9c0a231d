''' <summary>
''' Module exposing AEERegistry, a procedure with an empty body.
''' </summary>
Module Utilities

    Public Sub AEERegistry()

    End Sub

End Module
