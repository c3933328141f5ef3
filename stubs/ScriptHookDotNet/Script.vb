' Stand-in for ScriptHookDotNet's GTA.Script, its settings, event arguments, drawing and enums (GTA IV and
' ScriptHookDotNet cannot run here). The host raises the events as ScriptHookDotNet does.
Namespace GTA
    Public Delegate Sub KeyEventHandler(ByVal sender As Object, ByVal e As KeyEventArgs)
    Public Delegate Sub ConsoleEventHandler(ByVal sender As Object, ByVal e As ConsoleEventArgs)
    Public Delegate Sub GraphicsEventHandler(ByVal sender As Object, ByVal e As GraphicsEventArgs)

    Public Class Script
        Public Property Interval As Integer = 100
        Public ReadOnly Settings As ScriptSettings
        Public Event Tick As EventHandler
        Public Event KeyDown As KeyEventHandler
        Public Event KeyUp As KeyEventHandler
        Public Event ConsoleCommand As ConsoleEventHandler
        Public Event PerFrameDrawing As GraphicsEventHandler

        ''' <summary>The settings are the .ini file beside the script's assembly.</summary>
        Public Sub New()
            Settings = New ScriptSettings(IO.Path.ChangeExtension(Me.GetType().Assembly.Location, ".ini"))
        End Sub

        Public ReadOnly Property Player As Player
            Get
                Return Game.LocalPlayer
            End Get
        End Property

        ''' <summary>False for Nothing and for a removed entity, True for any other object.</summary>
        Public Shared Function Exists(ByVal obj As Object) As Boolean
            If TypeOf obj Is HandleObject Then Return Not DirectCast(obj, HandleObject).removed
            Return obj IsNot Nothing
        End Function

        Public Sub Wait(ByVal ms As Integer)
            ' This only sleeps the thread, so no game time passes and the world stays still until
            ' the host calls World.Advance; in ScriptHookDotNet the game keeps running while a
            ' script waits.
            Threading.Thread.Sleep(ms)
        End Sub

        ' Raised by the host.
        Public Sub RaiseTick()
            RaiseEvent Tick(Me, EventArgs.Empty)
        End Sub

        Public Sub RaiseKey(ByVal key As Keys, ByVal down As Boolean)
            If down Then RaiseEvent KeyDown(Me, New KeyEventArgs(key)) Else RaiseEvent KeyUp(Me, New KeyEventArgs(key))
        End Sub

        Public Sub RaiseConsoleCommand(ByVal e As ConsoleEventArgs)
            RaiseEvent ConsoleCommand(Me, e)
        End Sub

        Public Sub RaisePerFrameDrawing(ByVal e As GraphicsEventArgs)
            RaiseEvent PerFrameDrawing(Me, e)
        End Sub
    End Class

    ''' <summary>An .ini file: [category] then name=value lines.</summary>
    Public Class ScriptSettings
        Private ReadOnly file As String
        Private ReadOnly values As New Dictionary(Of String, Dictionary(Of String, String))(StringComparer.OrdinalIgnoreCase)

        Friend Sub New(ByVal path As String)
            file = path
            If Not IO.File.Exists(path) Then Exit Sub
            Dim category As String = ""
            For Each line As String In IO.File.ReadAllLines(path)
                line = line.Trim()
                If line.StartsWith("[") AndAlso line.EndsWith("]") Then
                    category = line.Substring(1, line.Length - 2)
                ElseIf line.Contains("=") Then
                    SetValue(line.Substring(0, line.IndexOf("=")).Trim(), category, line.Substring(line.IndexOf("=") + 1).Trim())
                End If
            Next
        End Sub

        Public Function GetValueString(ByVal name As String, ByVal category As String, ByVal defaultValue As String) As String
            Dim c As Dictionary(Of String, String) = Nothing
            If values.TryGetValue(category, c) AndAlso c.ContainsKey(name) Then Return c(name)
            Return defaultValue
        End Function

        Public Sub SetValue(ByVal name As String, ByVal category As String, ByVal value As String)
            If Not values.ContainsKey(category) Then values(category) = New Dictionary(Of String, String)(StringComparer.OrdinalIgnoreCase)
            values(category)(name) = value
        End Sub

        Public Sub Save()
            IO.File.WriteAllLines(file, values.SelectMany(Function(c) {"[" & c.Key & "]"}.Concat(c.Value.Select(Function(v) v.Key & "=" & v.Value))))
        End Sub
    End Class

    Public Class KeyEventArgs
        Inherits EventArgs
        Public ReadOnly Key As Keys

        Public Sub New(ByVal key As Keys)
            Me.Key = key
        End Sub
    End Class

    Public Class ConsoleEventArgs
        Inherits EventArgs
        Public ReadOnly Command As String
        Private ReadOnly parameters As String()

        ''' <summary>line is the command, then its parameters, split by spaces.</summary>
        Public Sub New(ByVal line As String)
            Dim words As String() = line.Split({" "c}, StringSplitOptions.RemoveEmptyEntries)
            Command = words(0)
            parameters = words.Skip(1).ToArray()
        End Sub

        Public ReadOnly Property ParameterCount As Integer
            Get
                Return parameters.Length
            End Get
        End Property

        Public ReadOnly Property Parameter(ByVal index As Integer) As String
            Get
                Return parameters(index)
            End Get
        End Property
    End Class

    Public Class GraphicsEventArgs
        Inherits EventArgs
        Public ReadOnly Graphics As New Graphics()
    End Class

    ''' <summary>Keeps the frame's draw calls in World.Frame. Rectangles are given by their centre.</summary>
    Public Class Graphics
        Private Shared Function N(ByVal x As Single) As String
            Return x.ToString("0.#", Globalization.CultureInfo.InvariantCulture)
        End Function

        Public Sub DrawText(ByVal text As String, ByVal x As Single, ByVal y As Single, ByVal color As Color)
            World.Frame.Add("text """ & text & """ at " & N(x) & "," & N(y) & " " & color.Name)
        End Sub

        Public Sub DrawRectangle(ByVal x As Single, ByVal y As Single, ByVal width As Single, ByVal height As Single, ByVal color As Color)
            World.Frame.Add("rectangle " & N(width) & "x" & N(height) & " centred at " & N(x) & "," & N(y) & " " & color.Name)
        End Sub

        Public Sub DrawSprite(ByVal texture As Texture, ByVal x As Single, ByVal y As Single, ByVal width As Single, ByVal height As Single, ByVal rotation As Single)
            ' rotation is not recorded in the frame, so a check of World.Frame cannot see it;
            ' ScriptHookDotNet draws the sprite turned by it.
            World.Frame.Add("sprite (" & texture.Data.Length & " bytes) " & N(width) & "x" & N(height) & " at " & N(x) & "," & N(y))
        End Sub
    End Class

    Public Class Texture
        Friend ReadOnly Data As Byte()

        Public Sub New(ByVal data As Byte())
            Me.Data = data
        End Sub
    End Class

    Public Class ObjectCollection
    End Class

    Public Enum GameKey
        MoveForward
        MoveBackward
        Attack
        Aim
    End Enum

    Public Enum ExplosionType
        Rocket = 4
    End Enum

    Public Enum BlipDisplay
        Hidden = 0
        ArrowOnly = 1
        MapOnly = 2
        ArrowAndMap = 3
    End Enum

    Public Enum VehicleSeat
        AnyPassenger = -2
        Driver = -1
        RightFront = 0
        LeftRear = 1
        RightRear = 2
    End Enum

    Public Enum PedType
        CivMale = 4
        Cop = 6
    End Enum

    Public Enum GroundType
        Closest
        NextBelowCurrent
        NextAboveCurrent
    End Enum

    Public Enum AnimationFlags
        None = 0
    End Enum
End Namespace
