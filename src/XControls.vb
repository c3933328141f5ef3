''' <summary>
''' Reads the pad through the game's own pad natives.
''' </summary>
Public Class XControls
    ''' <summary>
    ''' The right stick, -128 to 127, as UpdateAnalogueSticksData last read it.
    ''' </summary>
    Public rightStick_x As New GTA.Native.Pointer(GetType(Integer))
    Public rightStick_y As New GTA.Native.Pointer(GetType(Integer))

    Public Function usingController() As Boolean
        Return Native.Function.Call(Of Boolean)("IS_USING_CONTROLLER")
    End Function

    Public Sub UpdateAnalogueSticksData(ByVal pad As Integer)
        Native.Function.Call("GET_POSITION_OF_ANALOGUE_STICKS", pad, New GTA.Native.Pointer(GetType(Integer)), New GTA.Native.Pointer(GetType(Integer)), rightStick_x, rightStick_y)
    End Sub

    Public Function isButtonDown(ByVal button As Integer, ByVal pad As Integer) As Boolean
        Return Native.Function.Call(Of Boolean)("IS_BUTTON_PRESSED", pad, button)
    End Function
End Class
