' Stand-in of the game's script host API: the vector type, heading maths and the enums that the
' script names. Headings are in degrees, 0 facing +Y and growing counter-clockwise.
Namespace GTA

    Public Structure Vector3
        Public X As Single
        Public Y As Single
        Public Z As Single

        Public Shared ReadOnly Zero As New Vector3(0, 0, 0)
        Public Shared ReadOnly WorldUp As New Vector3(0, 0, 1)
        Public Shared ReadOnly WorldDown As New Vector3(0, 0, -1)
        Public Shared ReadOnly RelativeRight As New Vector3(1, 0, 0)
        Public Shared ReadOnly RelativeLeft As New Vector3(-1, 0, 0)
        Public Shared ReadOnly RelativeFront As New Vector3(0, 1, 0)

        Public Sub New(x As Single, y As Single, z As Single)
            Me.X = x
            Me.Y = y
            Me.Z = z
        End Sub

        Public Shared Operator +(a As Vector3, b As Vector3) As Vector3
            Return New Vector3(a.X + b.X, a.Y + b.Y, a.Z + b.Z)
        End Operator

        Public Shared Operator -(a As Vector3, b As Vector3) As Vector3
            Return New Vector3(a.X - b.X, a.Y - b.Y, a.Z - b.Z)
        End Operator

        Public Shared Operator *(a As Vector3, f As Single) As Vector3
            Return New Vector3(a.X * f, a.Y * f, a.Z * f)
        End Operator

        Public Function DistanceTo(other As Vector3) As Single
            Dim d As Vector3 = Me - other
            Return CSng(Math.Sqrt(d.X * d.X + d.Y * d.Y + d.Z * d.Z))
        End Function

        Public Shared Function Normalize(v As Vector3) As Vector3
            Dim length As Single = v.DistanceTo(Zero)
            If length = 0 Then Return v
            Return v * (1 / length)
        End Function

        ''' <summary>The ground of the stand-in world is the plane Z = 0.</summary>
        Public Function ToGround() As Vector3
            Return New Vector3(X, Y, 0)
        End Function

        Public Overrides Function ToString() As String
            Return String.Format(Globalization.CultureInfo.InvariantCulture, "({0:F2}, {1:F2}, {2:F2})", X, Y, Z)
        End Function
    End Structure

    Public NotInheritable Class Helper
        Public Shared Function HeadingToDirection(heading As Single) As Vector3
            Dim radians As Double = heading * Math.PI / 180
            Return New Vector3(CSng(-Math.Sin(radians)), CSng(Math.Cos(radians)), 0)
        End Function

        Public Shared Function DirectionToHeading(direction As Vector3) As Single
            Dim heading As Double = Math.Atan2(-direction.X, direction.Y) * 180 / Math.PI
            If heading < 0 Then heading += 360
            Return CSng(heading)
        End Function
    End Class

    Public Enum Bone
        Head
        RightHand
    End Enum

    <Flags>
    Public Enum AnimationFlags
        Unknown01 = 1
        Unknown05 = 16
        Unknown09 = 256
        Unknown11 = 1024
    End Enum

    Public Enum GameKey
        Attack
        Aim
        MoveUpOnly
        MoveUpDown
        MoveLeftRight
    End Enum

    Public Enum Weapon
        Unarmed
    End Enum

End Namespace

Namespace GTA.Native

    ''' <summary>
    ''' Natives are counted by name in World.Natives, not carried out, but for the three whose
    ''' effect the host shows: has_object_collided_with_anything answers World.Collide once,
    ''' ATTACH_OBJECT_TO_OBJECT attaches, set_char_all_anims_speed sets the ped's anim speed.
    ''' </summary>
    Public NotInheritable Class [Function]
        Public Shared Sub [Call](name As String, ParamArray args() As Object)
            [Call](Of Object)(name, args)
        End Sub

        Public Shared Function [Call](Of T)(name As String, ParamArray args() As Object) As T
            Dim count As Integer = 0
            World.Natives.TryGetValue(name, count)
            World.Natives(name) = count + 1
            Select Case name.ToLowerInvariant()
                Case "has_object_collided_with_anything"
                    Dim collided As Boolean = World.Collide
                    World.Collide = False
                    Return CType(CObj(collided), T)
                Case "attach_object_to_object"
                    CType(args(0), GTA.Object).AttachTo(CType(args(1), GTA.Object), New Vector3(args(3), args(4), args(5)))
                Case "set_char_all_anims_speed"
                    CType(args(0), Ped).AnimSpeed = CSng(args(1))
            End Select
            ' Any other native returns T's default here (False, 0 or Nothing), whereas the game
            ' returns what the native gives.
            Return Nothing
        End Function
    End Class

End Namespace
