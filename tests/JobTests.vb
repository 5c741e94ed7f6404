''' <summary>One test for each job of the script, driven as the host drives it.</summary>
Public Class JobTests

    <Fact>
    Public Sub Start_WritesDefaultSettings_AndTakesOtherHotkeysFromTheIni()
        ' Start(Nothing) deletes scripts/DUBStepGun.ini under the program folder, which Host makes
        ' the current directory and Settings opens, so every setting the file holds afterwards was
        ' written by the script at start-up.
        Start(Nothing)
        Dim ini As String = File.ReadAllText(IniFile)
        ' SettingsFile.SetValue writes each setting as name=value with no spaces around the sign,
        ' which is the exact form these substrings expect.
        For Each setting As String In {"hkActivate=F9", "hkShootMode=F10", "bAudioFix=False", "sGunModel=w_pumpshot", "bUseCustomRes=False", "custom_width=1680", "custom_height=1050"}
            Assert.Contains(setting, ini)
        Next

        ' With only hkActivate=F5 in the ini, F9 must leave the gun hidden and F5 must show it, so
        ' the value read from the ini overrides the default.
        Dim host As Host = Start("[Keys]" & vbLf & "hkActivate=F5", "key F9", "tick 100")
        Assert.Contains("visible False", Row(Run(host, "show"), "object w_pumpshot"))
        Assert.Contains("visible True attached player RightHand", Row(Run(host, "key F5", "tick 100", "show"), "object w_pumpshot"))
    End Sub

    <Fact>
    Public Sub ActivateKey_EquipsThenHolsters_AndDoesNothingForADeadPlayer()
        Dim host As Host = Start("", "key F9", "tick 100")
        Dim show As String = Run(host, "show")
        ' The player stands at the origin with heading 0, so GetOffsetPosition maps the attach
        ' offset (X right, Y front, Z up) onto itself. The printed place is that offset rounded to
        ' two decimals.
        Assert.Equal("object w_pumpshot visible True attached player RightHand at (0.27, 0.03, -0.01)", Row(show, "object w_pumpshot"))
        ' Equipping also shows the grenade and hangs it on the gun object.
        Assert.Contains("visible True attached object w_pumpshot", Row(show, "object w_grenade"))

        show = Run(host, "key F9", "tick 100", "show")
        ' A second F9 hides both objects and detaches them again.
        Assert.Contains("visible False attached none", Row(show, "object w_pumpshot"))
        Assert.Contains("visible False attached none", Row(show, "object w_grenade"))

        ' health 0 makes isInjured true (Health <= 0), and F9 then leaves the gun hidden.
        Assert.Contains("visible False", Row(Run(host, "health 0", "key F9", "tick 100", "show"), "object w_pumpshot"))
    End Sub

    <Fact>
    Public Sub ScriptCommand_mainMenuShow_Equips()
        ' Only a name bound through BindScriptCommand reaches the script, because
        ' RaiseScriptCommand drops any other name.
        Dim host As Host = Start("", "command mainMenuShow", "tick 100")
        Assert.Contains("visible True attached player RightHand", Row(Run(host, "show"), "object w_pumpshot"))
    End Sub

    <Fact>
    Public Sub ShootModeKey_ShowsTheModeScaledToTheResolution_OnlyWhileEquipped()
        ' The stand-in screen is 1920 x 1080: coefficients 1920/1680 and 1080/1050.
        Dim host As Host = Start("", "key F10", "tick 1")
        ' show ends with the lines of the last frame, so no text there means F10 drew nothing
        ' while the gun was holstered.
        Assert.DoesNotContain("text", Run(host, "show"))

        Dim show As String = Run(host, "key F9", "tick 100", "key F10", "tick 1", "show")
        ' Worked example: 780 × 1920 / 1680 = 891.43 and 950 × 1080 / 1050 = 977.14 give the
        ' scaled place of the mode text.
        Assert.Contains("text ""Grenade mode    "" at (891.43, 977.14)", show)
        ' The same scaling turns 840 into 960, 961 into 988.46, 1680 into 1920 and 29 into 29.83.
        Assert.Contains("rectangle at (960.00, 988.46) size 1920.00 x 29.83", show)
        ' F10 again switches back, and the normal label sits at 785 before scaling instead of 780.
        Assert.Contains("text ""Normal mode    "" at (897.14, 977.14)", Run(host, "key F10", "tick 1", "show"))

        ' With bUseCustomRes the 840 x 525 from the ini replaces the screen size, which halves
        ' every value: 780 becomes 390, 950 becomes 475, 961 becomes 480.5 and 29 becomes 14.5.
        host = Start("[Resolution]" & vbLf & "bUseCustomRes=True" & vbLf & "custom_width=840" & vbLf & "custom_height=525", "key F9", "tick 100", "key F10", "tick 1")
        show = Run(host, "show")
        Assert.Contains("text ""Grenade mode    "" at (390.00, 475.00)", show)
        Assert.Contains("rectangle at (420.00, 480.50) size 840.00 x 14.50", show)
    End Sub

    <Fact>
    Public Sub NormalFire_CatchesWhatIsNearOrOnTheAimLine()
        ' The game camera looks along +Y from the origin. Ped 1 and ped 2 stand on that line, ped
        ' 3 is 10 units off it, and the vehicle is 3 units off it.
        Dim host As Host = Start(AudioFix, "ped 0 5 0", "ped 0 20 0", "ped 10 20 0", "vehicle 3 3 0", "key F9", "tick 100", "key LButton", "tick 10")
        Dim show As String = Run(host, "show")
        Assert.Contains("anim amb@dance", Row(show, "ped 1 "))
        ' speed 0.20 comes through the set_char_all_anims_speed native, which the stub turns into
        ' Ped.AnimSpeed.
        Assert.Contains("speed 0.20", Row(show, "ped 1 "))
        ' The corona starts 2 units down the shot and drifts along it: it reaches ped 2, 20 units
        ' away, on the 11th tick, where a pull alone takes 22.
        Assert.Contains("pushes 1", Row(Run(host, "tick 1", "show"), "ped 2 "))

        ' 70 ticks after the shot, ped 1 still dances at another speed, ped 2 has been caught, ped
        ' 3 never was, and the vehicle has been pushed at least once.
        show = Run(host, "tick 59", "show")
        Assert.Contains("anim amb@dance", Row(show, "ped 1 "))
        Assert.DoesNotContain("speed 0.20", Row(show, "ped 1 "))
        Assert.Contains("anim amb@dance", Row(show, "ped 2 "))
        Assert.Contains("anim none", Row(show, "ped 3 "))
        Assert.DoesNotContain("pushes 0", Row(show, "vehicle 1 "))
    End Sub

    <Fact>
    Public Sub GrenadeMode_GoesOffOnCollisionOrAfterASecond_CatchingWhatIsNearIt()
        ' F10 before the shot switches to grenade mode, and one tick after LButton the grenade has
        ' left the gun.
        Dim host As Host = Start(AudioFix, "ped 0 50 0", "ped 0 5 0", "key F9", "tick 100", "key F10", "key LButton", "tick 1")
        Assert.Contains("attached none", Row(Run(host, "show"), "object w_grenade"))
        ' collide makes the next has_object_collided_with_anything call answer True once, and the
        ' grenade then goes back onto the gun.
        Assert.Contains("attached object w_pumpshot", Row(Run(host, "collide", "tick 1", "show"), "object w_grenade"))

        ' Show clears World.Natives, so this count covers only the single tick since the previous
        ' show.
        Dim sparks As String = Row(Run(host, "tick 1", "show"), "native draw_corona x")
        Assert.True(Integer.Parse(sparks.Substring(sparks.LastIndexOf("x"c) + 1)) >= 10, sparks)
        ' Ped 1, 50 units out, dances while ped 2, 5 units from the player, does not, so what is
        ' caught does not depend on nearness to the player.
        Dim show As String = Run(host, "tick 60", "show")
        Assert.Contains("anim amb@dance", Row(show, "ped 1 "))
        Assert.Contains("anim none", Row(show, "ped 2 "))

        ' Without a collision the grenade stays off the gun for 99 ticks and is back on the 100th.
        Assert.Contains("attached none", Row(Run(host, "key LButton", "tick 99", "show"), "object w_grenade"))
        Assert.Contains("attached object w_pumpshot", Row(Run(host, "tick 1", "show"), "object w_grenade"))
    End Sub

    <Fact>
    Public Sub Aim_ShowsCrosshairAndCamera_ThenLetsDancersGoHalfASecondAfter()
        ' hold Aim puts GameKey.Aim into World.HeldKeys, which isGameKeyPressed sees on every tick
        ' until free Aim.
        Dim host As Host = Start(AudioFix, "ped 0 5 0", "key F9", "tick 100", "hold Aim", "tick 10", "key LButton", "tick 30")
        Dim show As String = Run(host, "show")
        Assert.Contains("script camera active True", show)
        Assert.Contains("native draw_rect x80", show) ' two bars in each of the 40 aiming ticks
        Assert.Equal("player anim gun@rifle wall_block_idle", Row(show, "player anim"))
        Assert.Contains("anim amb@dance", Row(show, "ped 1 "))

        ' After free Aim the script camera is off within 49 ticks while the light still burns.
        show = Run(host, "free Aim", "tick 49", "show")
        Assert.Contains("script camera active False", show)
        ' lights on counts the entries of World.Lights whose Enabled is set.
        Assert.Contains("lights on 1", show)
        ' The 50th tick after the release puts the light out and lets ped 1 go.
        show = Run(host, "tick 1", "show")
        Assert.Contains("lights on 0", show)
        Assert.Contains("anim none", Row(show, "ped 1 "))
    End Sub

    <Fact>
    Public Sub SongEnd_LetsTheDancersGoAfterTenStalledChecks()
        ' DirectSound can't play under Mono, so the song's reader never advances.
        Dim host As Host = Start("", "ped 0 5 0", "key F9", "tick 100", "key LButton", "tick 9")
        ' With an empty ini bAudioFix is False, and after nine ticks the light and the dance still
        ' hold.
        Dim show As String = Run(host, "show")
        Assert.Contains("lights on 1", show)
        Assert.Contains("anim amb@dance", Row(show, "ped 1 "))
        ' The tenth tick ends both.
        show = Run(host, "tick 1", "show")
        Assert.Contains("lights on 0", show)
        Assert.Contains("anim none", Row(show, "ped 1 "))
    End Sub

End Class
