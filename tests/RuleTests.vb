''' <summary>The rules of firing that the jobs rest on.</summary>
Public Class RuleTests

    <Fact>
    Public Sub AimLine_CatchesPedsWithinThreeUnitsAndVehiclesWithinFive()
        ' Each pair straddles a cutoff by 0.1 on either side: peds at 2.9 and 3.1, vehicles at 4.9
        ' and 5.1.
        Dim host As Host = Start(AudioFix, "ped 2.9 20 0", "ped 3.1 20 0", "vehicle 4.9 25 0", "vehicle 5.1 25 0", "key F9", "tick 100", "key LButton", "tick 60")
        Dim show As String = Run(host, "show")
        Assert.Contains("anim amb@dance", Row(show, "ped 1 "))
        Assert.Contains("anim none", Row(show, "ped 2 "))
        Assert.DoesNotContain("pushes 0", Row(show, "vehicle 1 "))
        Assert.Contains("pushes 0", Row(show, "vehicle 2 "))
    End Sub

    <Fact>
    Public Sub APedNearAndOnTheAimLine_ShotTwice_HasOneEntry()
        ' Two shots one tick apart at the same ped must leave the light count at 1, not 2.
        Dim host As Host = Start(AudioFix, "ped 0 5 0", "key F9", "tick 100", "key LButton", "tick 1", "key LButton", "tick 10")
        Assert.Contains("lights on 1", Run(host, "show"))
        ' One more tick must then show the anim speed call with x1.
        Assert.Contains("native set_char_all_anims_speed x1", Run(host, "tick 1", "show"))
    End Sub

    <Fact>
    Public Sub Grenade_OnlyOneInFlight_ASecondShotDoesNotRestartIt()
        Dim host As Host = Start(AudioFix, "key F9", "tick 100", "key F10", "key LButton", "tick 50", "key LButton", "tick 50")
        ' The grenade row must keep its w_pumpshot attachment after the second shot.
        Assert.Contains("attached object w_pumpshot", Row(Run(host, "show"), "object w_grenade"))
    End Sub

End Class
