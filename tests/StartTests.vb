''' <summary>
''' Starts the script with one setting changed, takes over a tank and checks in the shown output the
''' turret placed on it, the drawn rectangle, the enemy tank console line and the crosshair size
''' under the custom resolution.
''' </summary>
Public Class StartTests
    <Fact>
    Public Sub StartsWithItsSettingsAndEvents()
        Dim game As Host = Start("bUseTextures=False")
        Dim shown As String = game.Run(TakeOver & "show
enemytank")

        Assert.Contains("object #3 tank_turret at (5.0, 0.0, 2.6) heading 0 health 1000, attached to #2", shown)
        Assert.Contains("drawn: rectangle 2x2 centred at", shown)
        Assert.Contains("console: Creating enemy tank", shown)
    End Sub

    <Fact>
    Public Sub ScalesTheDrawingToTheCustomResolution()
        Assert.Contains("drawn: sprite (141 bytes) 125x125 at", Start("bUseCustomRes=True").Run(TakeOver & "show"))
    End Sub
End Class
