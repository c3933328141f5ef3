' Stand-in for ScriptHookDotNet's GTA.Vector3, GTA.Vector2, GTA.Helper and GTA.Model (GTA IV cannot run
' here). Angles are in degrees; heading 0 is north (+Y), counting anticlockwise; rotation X is pitch,
' Y roll and Z heading. The ground is flat at height 0.
Namespace GTA
    Public Structure Vector3
        Public X, Y, Z As Single

        Public Shared ReadOnly Zero As New Vector3(0, 0, 0)
        Public Shared ReadOnly WorldUp As New Vector3(0, 0, 1)
        Public Shared ReadOnly WorldDown As New Vector3(0, 0, -1)
        Public Shared ReadOnly WorldEast As New Vector3(1, 0, 0)
        Public Shared ReadOnly RelativeFront As New Vector3(0, 1, 0)
        Public Shared ReadOnly RelativeBack As New Vector3(0, -1, 0)
        Public Shared ReadOnly RelativeLeft As New Vector3(-1, 0, 0)
        Public Shared ReadOnly RelativeRight As New Vector3(1, 0, 0)
        Public Shared ReadOnly RelativeTop As New Vector3(0, 0, 1)
        Public Shared ReadOnly RelativeBottom As New Vector3(0, 0, -1)
        Private Shared ReadOnly rnd As New Random()

        Public Sub New(ByVal x As Single, ByVal y As Single, ByVal z As Single)
            Me.X = x
            Me.Y = y
            Me.Z = z
        End Sub

        Public Function Length() As Single
            Return CSng(Math.Sqrt(X * X + Y * Y + Z * Z))
        End Function

        Public Function DistanceTo(ByVal v As Vector3) As Single
            Return (v - Me).Length()
        End Function

        Public Function DistanceTo2D(ByVal v As Vector3) As Single
            Return New Vector3(v.X - X, v.Y - Y, 0).Length()
        End Function

        ''' <summary>A point at the given distance from this one, in a random direction on the flat.</summary>
        Public Function Around(ByVal distance As Single) As Vector3
            Dim a As Double = rnd.NextDouble() * 2 * Math.PI
            Return Me + New Vector3(CSng(Math.Cos(a)), CSng(Math.Sin(a)), 0) * distance
        End Function

        ''' <summary>The point on the ground below or above this one.</summary>
        Public Function ToGround() As Vector3
            Return New Vector3(X, Y, 0)
        End Function

        Public Shared Function Normalize(ByVal v As Vector3) As Vector3
            Dim l As Single = v.Length()
            If l = 0 Then Return Zero
            Return v / l
        End Function

        Public Shared Function Dot(ByVal a As Vector3, ByVal b As Vector3) As Single
            Return a.X * b.X + a.Y * b.Y + a.Z * b.Z
        End Function

        Public Shared Operator +(ByVal a As Vector3, ByVal b As Vector3) As Vector3
            Return New Vector3(a.X + b.X, a.Y + b.Y, a.Z + b.Z)
        End Operator

        Public Shared Operator -(ByVal a As Vector3, ByVal b As Vector3) As Vector3
            Return New Vector3(a.X - b.X, a.Y - b.Y, a.Z - b.Z)
        End Operator

        Public Shared Operator *(ByVal a As Vector3, ByVal s As Single) As Vector3
            Return New Vector3(a.X * s, a.Y * s, a.Z * s)
        End Operator

        Public Shared Operator *(ByVal s As Single, ByVal a As Vector3) As Vector3
            Return a * s
        End Operator

        Public Shared Operator /(ByVal a As Vector3, ByVal s As Single) As Vector3
            Return New Vector3(a.X / s, a.Y / s, a.Z / s)
        End Operator

        Public Shared Operator =(ByVal a As Vector3, ByVal b As Vector3) As Boolean
            Return a.X = b.X AndAlso a.Y = b.Y AndAlso a.Z = b.Z
        End Operator

        Public Shared Operator <>(ByVal a As Vector3, ByVal b As Vector3) As Boolean
            Return Not a = b
        End Operator

        Public Overrides Function ToString() As String
            Return ToString("0.0")
        End Function

        Public Overloads Function ToString(ByVal format As String) As String
            Return String.Format(Globalization.CultureInfo.InvariantCulture, "({0:" & format & "}, {1:" & format & "}, {2:" & format & "})", X, Y, Z)
        End Function
    End Structure

    Public Structure Vector2
        Public X, Y As Single

        Public Sub New(ByVal x As Single, ByVal y As Single)
            Me.X = x
            Me.Y = y
        End Sub
    End Structure

    Public NotInheritable Class Helper
        ''' <summary>Pitch (X) and heading (Z, 0 to 360) that look along dir.</summary>
        Public Shared Function DirectionToRotation(ByVal dir As Vector3, ByVal roll As Single) As Vector3
            dir = Vector3.Normalize(dir)
            Dim heading As Single = RadianToDegree(CSng(Math.Atan2(-dir.X, dir.Y)))
            If heading < 0 Then heading += 360
            Return New Vector3(RadianToDegree(CSng(Math.Asin(dir.Z))), roll, heading)
        End Function

        Public Shared Function RotationToDirection(ByVal rot As Vector3) As Vector3
            Dim h As Single = DegreeToRadian(rot.Z), p As Single = DegreeToRadian(rot.X)
            Return New Vector3(CSng(-Math.Sin(h) * Math.Cos(p)), CSng(Math.Cos(h) * Math.Cos(p)), CSng(Math.Sin(p)))
        End Function

        Public Shared Function DegreeToRadian(ByVal degree As Single) As Single
            Return CSng(degree * Math.PI / 180)
        End Function

        Public Shared Function RadianToDegree(ByVal radian As Single) As Single
            Return CSng(radian * 180 / Math.PI)
        End Function
    End Class

    ''' <summary>A model by name; Hash is the game's hash of the name (Jenkins one-at-a-time).</summary>
    Public Structure Model
        Public ReadOnly Hash As Integer
        Public ReadOnly Name As String

        Private Shared ReadOnly bikes As String() = {"bati", "bati2", "faggio", "hellfury", "nrg900", "pcj", "policeb", "sanchez", "zombieb"}
        Private Shared ReadOnly boats As String() = {"dinghy", "jetmax", "marquis", "predator", "reefer", "squalo", "tropic", "tuga"}
        Private Shared ReadOnly helicopters As String() = {"annihilator", "buzzard", "maverick", "polmav", "tourmav"}

        Public Sub New(ByVal name As String)
            Me.Name = name.ToLowerInvariant()
            Dim h As ULong = 0
            For Each c As Char In Me.Name
                h = (h + CULng(AscW(c))) And &HFFFFFFFFUL
                h = (h + (h << 10)) And &HFFFFFFFFUL
                h = h Xor (h >> 6)
            Next
            h = (h + (h << 3)) And &HFFFFFFFFUL
            h = h Xor (h >> 11)
            h = (h + (h << 15)) And &HFFFFFFFFUL
            Hash = CInt(If(h > Integer.MaxValue, CLng(h) - &H100000000L, CLng(h)))
        End Sub

        Public Shared Widening Operator CType(ByVal name As String) As Model
            Return New Model(name)
        End Operator

        ''' <summary>
        ''' Only the names in the fixed lists above count, so any other bike, boat or helicopter
        ''' model gives False here, while the game decides from the model's own data.
        ''' </summary>
        Public ReadOnly Property isBike As Boolean
            Get
                Return Array.IndexOf(bikes, Name) >= 0
            End Get
        End Property

        Public ReadOnly Property isBoat As Boolean
            Get
                Return Array.IndexOf(boats, Name) >= 0
            End Get
        End Property

        Public ReadOnly Property isHelicopter As Boolean
            Get
                Return Array.IndexOf(helicopters, Name) >= 0
            End Get
        End Property

        Public Overrides Function ToString() As String
            Return Name
        End Function
    End Structure
End Namespace
