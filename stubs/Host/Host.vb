' Stand-in of the game's script host: builds the stand-in world, creates the script through New()
' and raises its events from typed commands, one a line (see README). Tests drive it the same way.
Public Class Host
    Public ReadOnly Script As Script
    Private lastFrame As New List(Of String)

    ''' <summary>The game's folder is the program's own; the script finds its files under scripts/.</summary>
    Public Sub New()
        Directory.SetCurrentDirectory(AppDomain.CurrentDomain.BaseDirectory)
        World.Reset()
        ' Only this one script is created, whereas the game's host loads each script found in the
        ' scripts folder.
        Script = New DUBStepGun()
    End Sub

    Public Function Execute(line As String) As String
        Dim words() As String = line.Split(New Char() {" "c}, StringSplitOptions.RemoveEmptyEntries)
        If words.Length = 0 Then Return ""
        Select Case words(0)
            Case "ped"
                World.Peds.Add(New Ped With {.Position = Place(words)})
            Case "vehicle"
                World.Vehicles.Add(New Vehicle With {.Position = Place(words)})
            Case "key"
                Script.RaiseKey(CType([Enum].Parse(GetType(Keys), words(1), True), Keys))
            Case "hold"
                World.HeldKeys.Add(CType([Enum].Parse(GetType(GameKey), words(1), True), GameKey))
            Case "free"
                World.HeldKeys.Remove(CType([Enum].Parse(GetType(GameKey), words(1), True), GameKey))
            Case "tick"
                For i As Integer = 1 To Integer.Parse(words(1))
                    World.Time += Script.Interval
                    Script.RaiseTick()
                    ' One drawing frame follows each Tick here, whereas the game draws every
                    ' frame, usually several between Ticks.
                    Dim frame As New GraphicsEventArgs
                    Script.RaiseFrame(frame)
                    lastFrame = frame.Graphics.Drawn
                Next
            Case "collide"
                World.Collide = True
            Case "command"
                Script.RaiseScriptCommand(words(1))
            Case "health"
                World.Player.Character.Health = Integer.Parse(words(1))
            Case "show"
                Return Show()
            Case Else
                Return "unknown command: " & words(0)
        End Select
        Return ""
    End Function

    Private Shared Function Place(words() As String) As Vector3
        Dim c As Globalization.CultureInfo = Globalization.CultureInfo.InvariantCulture
        Return New Vector3(Single.Parse(words(1), c), Single.Parse(words(2), c), Single.Parse(words(3), c))
    End Function

    Private Function Show() As String
        Dim c As Globalization.CultureInfo = Globalization.CultureInfo.InvariantCulture
        Dim out As New List(Of String)
        out.Add("time " & World.Time & " ms")
        out.Add("player anim " & Anim(World.Player.Character))
        For Each obj As GTA.Object In World.Objects
            Dim attached As String = "none"
            If obj.AttachedPed IsNot Nothing Then attached = If(obj.AttachedPed Is World.Player.Character, "player ", "ped ") & obj.AttachedBone.ToString()
            If obj.AttachedObject IsNot Nothing Then attached = "object " & obj.AttachedObject.Model.Name
            out.Add("object " & obj.Model.Name & " visible " & obj.Visible & " attached " & attached & " at " & obj.Position.ToString())
        Next
        For i As Integer = 0 To World.Peds.Count - 1
            Dim p As Ped = World.Peds(i)
            out.Add(String.Format(c, "ped {0} at {1} anim {2} speed {3:F2} pushes {4}", i + 1, p.Position, Anim(p), p.AnimSpeed, p.Pushes))
        Next
        For i As Integer = 0 To World.Vehicles.Count - 1
            out.Add("vehicle " & (i + 1) & " at " & World.Vehicles(i).Position.ToString() & " pushes " & World.Vehicles(i).Pushes)
        Next
        out.Add("lights on " & World.Lights.FindAll(Function(l) l.Enabled).Count)
        out.Add("script camera active " & (World.ActiveCamera IsNot Nothing))
        out.AddRange(lastFrame)
        For Each native As KeyValuePair(Of String, Integer) In World.Natives
            out.Add("native " & native.Key & " x" & native.Value)
        Next
        World.Natives.Clear()
        Return String.Join(Environment.NewLine, out)
    End Function

    Private Shared Function Anim(p As Ped) As String
        If Not p.Animation.isPlaying(New AnimationSet(p.Animation.SetName), p.Animation.Name) Then Return "none"
        Return p.Animation.SetName & " " & p.Animation.Name
    End Function
End Class

Module Program
    Sub Main()
        Dim host As New Host()
        Dim line As String = Console.ReadLine()
        While line IsNot Nothing
            Dim answer As String = host.Execute(line)
            If answer <> "" Then Console.WriteLine(answer)
            line = Console.ReadLine()
        End While
    End Sub
End Module
