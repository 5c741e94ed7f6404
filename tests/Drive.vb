' The world and the script's shared state are one per process, so the tests run one at a time.
<Assembly: CollectionBehavior(DisableTestParallelization:=True)>

''' <summary>Starts the stand-in host as the start command does and reads what `show` prints.</summary>
Module Drive
    Public ReadOnly IniFile As String = Path.Combine(AppDomain.CurrentDomain.BaseDirectory, "scripts", "DUBStepGun.ini")
    Public ReadOnly AudioFix As String = "[Settings]" & vbLf & "bAudioFix=True"

    ''' <summary>Writes the script's ini (Nothing: no ini at all), starts the host, runs the commands.</summary>
    Public Function Start(ini As String, ParamArray commands() As String) As Host
        If ini Is Nothing Then File.Delete(IniFile) Else File.WriteAllText(IniFile, ini)
        Dim host As New Host()
        Run(host, commands)
        Return host
    End Function

    ''' <summary>Runs the commands; returns what the last one printed.</summary>
    Public Function Run(host As Host, ParamArray commands() As String) As String
        Dim answer As String = ""
        For Each command As String In commands
            answer = host.Execute(command)
        Next
        Return answer
    End Function

    ''' <summary>The line of a `show` that starts with the prefix.</summary>
    Public Function Row(show As String, prefix As String) As String
        Return Array.Find(show.Split(ControlChars.Lf), Function(l) l.StartsWith(prefix))
    End Function
End Module
