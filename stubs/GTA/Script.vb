' Stand-in of the game's script host API: the Script base class, its settings file and event
' arguments. The host program in stubs/Host raises the events through the Raise* methods.
Namespace GTA

    Public Delegate Sub ScriptCommandDelegate(sender As Script, Parameter As ObjectCollection)

    Public MustInherit Class Script
        Private ReadOnly commands As New Dictionary(Of String, ScriptCommandDelegate)

        Public Event Tick(sender As Object, e As EventArgs)
        Public Event KeyDown(sender As Object, e As KeyEventArgs)
        Public Event KeyUp(sender As Object, e As KeyEventArgs)
        Public Event PerFrameDrawing(sender As Object, e As GraphicsEventArgs)
        Public Event ConsoleCommand(sender As Object, e As ConsoleEventArgs)

        Public Property Interval As Integer = 100
        Public ReadOnly Property Settings As SettingsFile

        Protected Sub New()
            Settings = New SettingsFile(Path.Combine("scripts", [GetType]().Name & ".ini"))
        End Sub

        Public ReadOnly Property Player As Player
            Get
                Return World.Player
            End Get
        End Property

        ''' <summary>
        ''' Only a null check here, whereas the game's Script.Exists also gives False for an object
        ''' whose game entity has been deleted.
        ''' </summary>
        Public Shared Function Exists(obj As Object) As Boolean
            Return obj IsNot Nothing
        End Function

        ''' <summary>Lets game time pass inside a handler.</summary>
        Public Sub Wait(ms As Integer)
            ' Here Wait returns at once after moving World.Time, whereas in the game it suspends
            ' the script while frames go on.
            World.Time += ms
        End Sub

        Public Sub BindScriptCommand(name As String, handler As ScriptCommandDelegate)
            commands(name) = handler
        End Sub

        Public Sub RaiseTick()
            RaiseEvent Tick(Me, EventArgs.Empty)
        End Sub

        Public Sub RaiseKey(key As Keys)
            ' KeyDown and KeyUp come back to back with no tick between, whereas in the game they
            ' follow the real press and release.
            RaiseEvent KeyDown(Me, New KeyEventArgs(key))
            RaiseEvent KeyUp(Me, New KeyEventArgs(key))
        End Sub

        Public Sub RaiseFrame(e As GraphicsEventArgs)
            RaiseEvent PerFrameDrawing(Me, e)
        End Sub

        ''' <summary>Another script sends a script command; unbound names are ignored.</summary>
        Public Sub RaiseScriptCommand(name As String)
            ' The stub passes Nothing as the sender, whereas the game passes the script that sent
            ' the command.
            If commands.ContainsKey(name) Then commands(name)(Nothing, New ObjectCollection)
        End Sub
    End Class

    ''' <summary>An ini file: [category] sections of name=value lines. SetValue writes at once.</summary>
    Public Class SettingsFile
        Private ReadOnly file As String

        Public Sub New(file As String)
            Me.file = file
        End Sub

        Public Function GetValueString(name As String, category As String, defaultValue As String) As String
            Dim lines As List(Of String) = Read()
            Dim i As Integer = Find(lines, name, category)
            If i < 0 Then Return defaultValue
            Return lines(i).Substring(lines(i).IndexOf("="c) + 1).Trim()
        End Function

        Public Sub SetValue(name As String, category As String, value As String)
            Dim lines As List(Of String) = Read()
            Dim i As Integer = Find(lines, name, category)
            If i >= 0 Then
                lines(i) = name & "=" & value
            Else
                Dim section As Integer = lines.FindIndex(Function(l) l.Trim().Equals("[" & category & "]", StringComparison.OrdinalIgnoreCase))
                If section < 0 Then
                    lines.Add("[" & category & "]")
                    section = lines.Count - 1
                End If
                Dim last As Integer = section
                While last + 1 < lines.Count AndAlso Not lines(last + 1).Trim().StartsWith("[")
                    last += 1
                End While
                lines.Insert(last + 1, name & "=" & value)
            End If
            IO.File.WriteAllLines(file, lines)
        End Sub

        Private Function Read() As List(Of String)
            If Not IO.File.Exists(file) Then Return New List(Of String)
            Return New List(Of String)(IO.File.ReadAllLines(file))
        End Function

        Private Shared Function Find(lines As List(Of String), name As String, category As String) As Integer
            Dim current As String = ""
            For i As Integer = 0 To lines.Count - 1
                Dim l As String = lines(i).Trim()
                If l.StartsWith("[") AndAlso l.EndsWith("]") Then
                    current = l.Substring(1, l.Length - 2)
                ElseIf current.Equals(category, StringComparison.OrdinalIgnoreCase) AndAlso l.Contains("=") AndAlso
                       l.Substring(0, l.IndexOf("="c)).Trim().Equals(name, StringComparison.OrdinalIgnoreCase) Then
                    Return i
                End If
            Next
            Return -1
        End Function
    End Class

    Public Class KeyEventArgs
        Inherits EventArgs
        Public ReadOnly Property Key As Keys

        Public Sub New(key As Keys)
            Me.Key = key
        End Sub
    End Class

    Public Class ConsoleEventArgs
        Inherits EventArgs
    End Class

    Public Class ObjectCollection
        Inherits List(Of Object)
    End Class

    Public Class GraphicsEventArgs
        Inherits EventArgs
        Public ReadOnly Property Graphics As New Graphics
    End Class

    ''' <summary>Draws nothing: keeps what a frame drew, one line an item, for the host to show.</summary>
    Public Class Graphics
        Public ReadOnly Drawn As New List(Of String)

        Public Sub DrawRectangle(x As Single, y As Single, width As Single, height As Single, color As Color)
            Drawn.Add(String.Format(Globalization.CultureInfo.InvariantCulture, "rectangle at ({0:F2}, {1:F2}) size {2:F2} x {3:F2}", x, y, width, height))
        End Sub

        Public Sub DrawText(text As String, x As Single, y As Single, color As Color)
            Drawn.Add(String.Format(Globalization.CultureInfo.InvariantCulture, "text ""{0}"" at ({1:F2}, {2:F2})", text, x, y))
        End Sub
    End Class

End Namespace
