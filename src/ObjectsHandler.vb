''' <summary>
''' Declared by TankVStyle (OH) and not used yet.
''' </summary>
Public Class ObjectsHandler
End Class
