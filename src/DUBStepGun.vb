' Turns a hand-held object into a gun that sends a glowing corona at nearby peds and vehicles,
' then makes hit peds dance and hit vehicles bounce while a wav song plays. The constructor reads
' keys and settings, creates the hidden gun and grenade objects, and hooks Tick, KeyDown and
' PerFrameDrawing. keyDown toggles the gun through activate and, on a shot, calls shotDance or
' launches the grenade. shotDance adds each new target to DUBSters and starts the song. On every
' tick, fakeTick moves the grenade and its burst coronas, handles aiming, the camera and the song
' fade-out, and ticks each tDUBster. The nested classes share TRandom, bAudioFix, animSet and the
' dance names.
Imports System.Drawing
Imports System.Windows.Forms
Imports GTA
Imports GTA.Native
Imports System.IO
Imports System.Threading
Imports System.Media


Public Class DUBStepGun
    Inherits Script


	#Region "globals"
    ''' <summary>
    ''' Shared so that tDUBster.tick can read it. When True the song plays through the System.Media
    ''' SoundPlayer instead of the NAudio player, and targets are released on a timer instead of
    ''' when the song fades or ends.
    ''' </summary>
    Shared bAudioFix As Boolean = False

#End Region
#Region "intialization stuff"
    ''' <summary>
    ''' Flipped only by activate. It gates shooting, aiming, the crosshair and the shoulder camera.
    ''' </summary>
    Private bDUBGunEquipped As Boolean
    ''' <summary>
    ''' Read again from the Aim game key on every tick while the gun is equipped, and forced False
    ''' otherwise.
    ''' </summary>
    Private bAimDown As Boolean
    Dim hkActivate As Keys
    Private hkShootMode As Keys
    Private Shared animSet As AnimationSet
    Dim animSetGlock As AnimationSet
    Dim animSetRifle As AnimationSet
    ''' <summary>
    ''' Set to 200 by each shot and counted down while aiming. While it is above zero the idle aim
    ''' pose is not restarted, so the fire animation can play out.
    ''' </summary>
    Dim timeKeepShotAim As Double
    Dim soundFix As SoundPlayer
    ''' <summary>
    ''' Set to 1000 when a shot hits something. The SoundPlayer restarts only while it is at or
    ''' below zero, so it restarts at most once per 100 ticks.
    ''' </summary>
    Dim timePLayingMusic As Double
    ''' <summary>
    ''' Held at 500 on every tick spent aiming. Once aiming stops it counts down, and at zero the
    ''' release or fade-out begins.
    ''' </summary>
    Dim timeStopSong As Double
    ''' <summary>
    ''' Rises by 0.1 per aiming tick up to about 0.5 and falls by 0.01 per tick after timeStopSong
    ''' runs out, clamped at 0.
    ''' </summary>
    Dim songVolume As Double
    Dim bRestoreSound As Boolean
    ''' <summary>
    ''' When bAudioFix is off this mirrors sound.isPlaying on every tick. bWasPlayingSong stays True
    ''' from the song's start so that fakeTick can see the moment playback stops.
    ''' </summary>
    Dim bPlayingSong As Boolean
    Dim bWasPlayingSong As Boolean

    Dim tgrenade As GTA.Object
    ''' <summary>
    ''' Set to 1000 at launch and lowered by Interval on each tick. A value above zero means the
    ''' grenade is in flight, and a new throw is accepted only at zero or below.
    ''' </summary>
    Dim grenadeTimeout As Double
    Dim grenadeLight As Light
    ''' <summary>
    ''' Flipped by hkShootMode while the gun is equipped.
    ''' </summary>
    Dim bGrenadeMode As Boolean

    Dim sound As NAudioPlayer

    Private myCam As Camera
    Private sGunModel As String
    Private mGunModel As Model
    ''' <summary>
    ''' Shared by all nested classes and seeded from the current millisecond.
    ''' </summary>
    Private Shared TRandom As Random = New Random(Now.Millisecond)
    Private Shared DisplayMessage As TDisplayMsg = New TDisplayMsg

    ''' <summary>
    ''' Holds one entry per affected ped or vehicle. fakeTick removes entries by walking backwards,
    ''' so RemoveAt does not shift entries it has yet to visit.
    ''' </summary>
    Private DUBSters As List(Of tDUBster)
    ''' <summary>
    ''' Burst sparks from a grenade impact. Each one is dropped once its tick returns False.
    ''' </summary>
    Private coronas As List(Of TCoronas)
    Private tmpCorona As TCoronas
    Private timeWaitSearch As Double

    Dim DUBStepWeapon As GTA.Object

    Private OH As ObjectsHandler
#End Region

    ''' <summary>
    ''' Uses the sentinel "-666.666.666" to spot a missing key, writes the default in that case, and
    ''' then reads the value back. For example, a missing hkActivate is stored as "F9" and "F9" is
    ''' returned, while an existing value is returned unchanged.
    ''' </summary>
    Private Function settingsGetString(sOption As String, sCategory As String, sDefault As String) As String
        If settings.GetValueString(sOption, sCategory, "-666.666.666") = "-666.666.666" Then
            settings.SetValue(sOption, sCategory, sDefault)
        End If
        Return settings.GetValueString(sOption, sCategory, "")
    End Function

    Dim bUseCustomRes As Boolean
    Dim custom_height As Short
    Dim custom_width As Short
    Shared width_Coef As Double
    Shared height_Coef As Double

    Public Sub New()
        ' The timers below count down by 10 per tick.
        Interval = 10

        ' Enum.Parse needs a Keys member name such as "F9". A name that doesn't parse throws here,
        ' inside the constructor.
        hkActivate = [Enum].Parse(GetType(Keys), settingsGetString("hkActivate", "Keys", "F9"))
        hkShootMode = [Enum].Parse(GetType(Keys), settingsGetString("hkShootMode", "Keys", "F10"))
        ' CBool accepts "True" or "False" as stored in the settings.
        bAudioFix = CBool(settingsGetString("bAudioFix", "Settings", "False"))
        sGunModel = settingsGetString("sGunModel", "Settings", "w_pumpshot")
        bUseCustomRes = CBool(settingsGetString("bUseCustomRes", "Resolution", "False"))
        ' For example, a custom width of 1920 gives width_Coef = 1920 / 1680 ≈ 1.143.
        custom_width = CShort(settingsGetString("custom_width", "Resolution", "1680"))
        custom_height = CShort(settingsGetString("custom_height", "Resolution", "1050"))

        ' Messages are laid out for 1680 x 1050 and scaled to the screen, or to the custom size.
        If bUseCustomRes Then
            width_Coef = custom_width / 1680
            height_Coef = custom_height / 1050
        Else
            width_Coef = Game.Resolution.Width / 1680
            height_Coef = Game.Resolution.Height / 1050
        End If

        DUBSters = New List(Of tDUBster)
        coronas = New List(Of TCoronas)
        OH = New ObjectsHandler
        myCam = New Camera

        ' The NAudio player and the SoundPlayer both open the same wav, found by a path relative
        ' to the working directory.
        Dim songFile As String = Path.Combine("scripts", "DUBStepGun.wav")
        sound = New NAudioPlayer(songFile)
        soundFix = New SoundPlayer(songFile)

        animSet = New AnimationSet("amb@dance")
        animSetGlock = New AnimationSet("gun@glock")
        animSetRifle = New AnimationSet("gun@rifle")

        ' The gun and the grenade stay hidden until the gun is equipped.
        mGunModel = New Model(sGunModel)
        ' Both objects are created once, at the player's position, and reused for every equip and
        ' every throw.
        DUBStepWeapon = World.CreateObject(mGunModel, Player.Character.Position)
        OH.hideObject(DUBStepWeapon)
        tgrenade = World.CreateObject(New Model("w_grenade"), Player.Character.Position)
        OH.hideObject(tgrenade)

        ' Tick drives fakeTick and PerFrameDrawing draws the on-screen message. KeyUp and
        ' ConsoleCommand are given handlers with empty bodies.
        AddHandler Tick, AddressOf general_tick
        AddHandler MyBase.KeyDown, AddressOf keyDown
        AddHandler MyBase.KeyUp, AddressOf keyUp
        AddHandler PerFrameDrawing, AddressOf GraphicsEventHandler
        AddHandler ConsoleCommand, AddressOf console_CMD
        ' Binds the script command name mainMenuShow to a handler that toggles the gun.
        BindScriptCommand("mainMenuShow", AddressOf mainMenuShow)
    End Sub

#Region "simple and stupid stuff "
    ''' <summary>
    ''' Shared so that tDUBster.dance can choose among them by actualDance, which runs from 1 to 4.
    ''' </summary>
    Private Shared dance_1 As String = "dance1"
    Private Shared dance_2 As String = "dance2"
    Private Shared dance_3 As String = "dance3"
    Private Shared dance_4 As String = "dance4"

#End Region

#Region "events methods"
    Private Sub mainMenuShow(ByVal sender As Script, ByVal Parameter As ObjectCollection)
        activate()
    End Sub

    ''' <summary>
    ''' Shared so that code without a DUBStepGun instance can show text through the single shared
    ''' TDisplayMsg.
    ''' </summary>
    Public Shared Sub msg(smsg As String, time As Integer)
        DisplayMessage.Display(smsg, time)
    End Sub


    ''' <summary>
    ''' Refuses to run while the player is ragdolled or dead, or while the unholster animation is
    ''' still playing. That last check also blocks a second call during the Wait loop below.
    ''' </summary>
    Private Sub activate()
        If Player.Character.isRagdoll Then Return
        If (Player.Character.Health <= 0) Then Return
        If Player.Character.Animation.isPlaying(animSetGlock, "unholster") Then Return


        ' The flag flips before the animation, so equipping and unequipping both play the same
        ' unholster move.
        bDUBGunEquipped = Not bDUBGunEquipped

        'play unholster anim and attach obj to hand
        Player.Character.Animation.Play(animSetGlock, "unholster", 8, AnimationFlags.Unknown11 Or AnimationFlags.Unknown09)
        Wait(10)

        ' Waits until the animation reaches 0.8 of its length or stops early, and only then swaps
        ' the objects, so the gun appears or vanishes late in the move.
        While Player.Character.Animation.isPlaying(animSetGlock, "unholster") AndAlso Player.Character.Animation.GetCurrentAnimationTime(animSetGlock, "unholster") < 0.8
            Wait(10)
        End While

        If bDUBGunEquipped Then
            OH.releaseObject(DUBStepWeapon, True, True)
            DUBStepWeapon.AttachToPed(Player.Character, Bone.RightHand, New Vector3(0.265, 0.03, -0.01), New Vector3)
            OH.releaseObject(tgrenade, True, False)
            ' The grenade rides on the gun until it is thrown. fakeTick re-attaches it with the
            ' same call after it goes off.
            Native.Function.Call("ATTACH_OBJECT_TO_OBJECT", tgrenade, DUBStepWeapon, False, 0.5, 0, 0, 0, 0, 0)
        Else
            DUBStepWeapon.Detach()
            OH.hideObject(DUBStepWeapon)
            tgrenade.Detach()
            OH.hideObject(tgrenade)
        End If
    End Sub

    ''' <summary>
    ''' Handles three things in order: the shoot-mode toggle, a shot, and the activate key. A shot
    ''' blocks this handler in Wait calls until the fire animation reaches its trigger point.
    ''' </summary>
    Private Sub keyDown(sender As Object, e As GTA.KeyEventArgs)
        If bDUBGunEquipped Then
            If e.Key = hkShootMode Then
                bGrenadeMode = Not bGrenadeMode
                If bGrenadeMode Then
                    msg("Grenade mode", 3000)
                Else
                    msg("Normal mode", 3000)
                End If
            End If
        End If
        If bDUBGunEquipped Then
            ' A shot counts if the key that went down is LButton, or if the Attack game key is
            ' held at that moment.
            If (e.Key = Keys.LButton OrElse Game.isGameKeyPressed(GameKey.Attack)) Then

                Player.Character.Animation.Play(animSetRifle, "fire", 15, AnimationFlags.Unknown01)
                ' 200 means 20 ticks at Interval 10 before the idle aim pose may replace the fire
                ' animation.
                timeKeepShotAim = 200

                If Not Exists(Player.Character.CurrentVehicle) Then
                    If Exists(Game.DefaultCamera) Then
                        ' On foot, the player is turned to face the camera so that the shot
                        ' follows the view.
                        Player.Character.Heading = Game.DefaultCamera.Heading
                    End If
                End If
                Wait(20)

                ' Holds the effect until the fire animation reaches 0.07 of its length, keeping
                ' the player turned to the camera meanwhile.
                While Player.Character.Animation.isPlaying(animSetRifle, "fire") AndAlso Player.Character.Animation.GetCurrentAnimationTime(animSetRifle, "fire") < 0.07
                    Wait(10)
                    If Not Exists(Player.Character.CurrentVehicle) Then
                        If Exists(Game.DefaultCamera) Then
                            Player.Character.Heading = Game.DefaultCamera.Heading
                        End If
                    End If
                End While
                ' If the animation stopped before 0.07, no shot effect happens.
                If Player.Character.Animation.isPlaying(animSetRifle, "fire") AndAlso Player.Character.Animation.GetCurrentAnimationTime(animSetRifle, "fire") >= 0.07 Then
                    If Not Exists(Player.Character.CurrentVehicle) Then
                        If Exists(Game.DefaultCamera) Then
                            Player.Character.Heading = Game.DefaultCamera.Heading
                        End If
                    End If
                    If Not bGrenadeMode Then
                        ' In normal mode the targets come from the 10-unit radius around the
                        ' player and from the camera's aim line.
                        shotDance(Player.Character.Position, Player.Character.Direction, 10)
                    Else
                        ' A throw is ignored while the last grenade is still in flight.
                        If grenadeTimeout <= 0 Then
                            tgrenade.Detach()
                            ' Collision recording is turned off around the push and on again, so
                            ' fakeTick's has_object_collided_with_anything check starts once the
                            ' grenade is under way.
                            Native.Function.Call("set_object_records_collisions", tgrenade, False)
                            ' The launch force is the camera direction times 40 plus one unit
                            ' straight up.
                            tgrenade.ApplyForce(Game.CurrentCamera.Direction * 40 + Vector3.WorldUp)
                            Native.Function.Call("set_object_records_collisions", tgrenade, True)
                            ' If nothing is hit, the grenade goes off after 1000, which is 100
                            ' ticks at Interval 10.
                            grenadeTimeout = 1000
                            Native.Function.Call("play_sound_from_ped", -1, "slo_mo_ak47_lazerlayer2_mt", Player.Character)
                        End If
                    End If
                End If
            End If
        End If

        ' Checked whether or not the gun is equipped, so this key both equips and unequips.
        If e.Key = hkActivate Then
            activate()
        End If
    End Sub


    ''' <summary>
    ''' Scans peds and vehicles within 75 units of pos. A candidate becomes a new tDUBster, starting
    ''' at pos and heading along dir, if it is closer than maxDist, or, outside grenade mode, if it
    ''' lies near the camera's aim line (3 units for peds, 5 for vehicles). Candidates already in
    ''' the list are skipped. If anything new was added, the song starts and a hit sound plays.
    ''' </summary>
    Private Sub shotDance(pos As Vector3, dir As Vector3, maxDist As Double)
        Dim bInRange As Boolean = False
        Dim dist As Double
        Dim tDuber As tDUBster
        Dim bDuberFound As Boolean = False
        Dim vWithinTarget As Vector3

        For Each tped As Ped In World.GetPeds(pos, 75)
            ' Every other ped in the 75-unit radius is flagged SET_CHAR_NEVER_TARGETTED, whether
            ' or not it is picked.
            If Exists(tped) AndAlso tped <> Player.Character Then

                Native.Function.Call("SET_CHAR_NEVER_TARGETTED", tped, True)

                ' Only uninjured, on-screen peds on foot can be picked.
                If Not tped.isInjured AndAlso tped.Health >= 0 AndAlso Not Exists(tped.CurrentVehicle) AndAlso tped.isOnScreen Then
                    bDuberFound = False
                    ' A ped already held in an entry without a vehicle counts as found and is not
                    ' added again.
                    For Each tdub As tDUBster In DUBSters
                        If Not Exists(tdub.v) AndAlso Exists(tdub.p) AndAlso tdub.p = tped Then
                            bDuberFound = True
                            Exit For
                        End If
                    Next

                    If Not bDuberFound Then
                        tDuber = Nothing

                        If tped.Position.DistanceTo(pos) < maxDist Then
                            tDuber = New tDUBster(pos, dir)
                            tDuber.p = tped
                            DUBSters.Add(tDuber)
                            bInRange = True
                        End If

                        ' Aim-line test: find the point on the camera ray at the same distance as
                        ' the ped, then measure how far the ped is from it.
                        If Not bGrenadeMode Then
                            dist = tped.Position.DistanceTo(Game.CurrentCamera.Position)
                            ' For example, with the camera at the origin looking along (0,1,0) and
                            ' a ped at (2,20,0), dist ≈ 20.1, so the point is about (0,20.1,0).
                            ' The ped is about 2 units from it, under 3, so it is hit.
                            vWithinTarget = Game.CurrentCamera.Position + Game.CurrentCamera.Direction * dist
                            If tped.Position.DistanceTo(vWithinTarget) < 3.0 Then
                                ' Reuses the entry made by the distance test, if there is one. The
                                ' Contains check then keeps it from being added twice.
                                If Not Exists(tDuber) Then
                                    tDuber = New tDUBster(pos, dir)
                                End If
                                tDuber.p = tped
                                If Not DUBSters.Contains(tDuber) Then
                                    DUBSters.Add(tDuber)
                                    bInRange = True
                                End If
                            End If
                        End If
                    End If
                End If
            End If
        Next

        For Each tvehicle As Vehicle In World.GetVehicles(pos, 75)
            ' The player's own vehicle and vehicles off screen are skipped.
            If Exists(tvehicle) AndAlso tvehicle <> Player.Character.CurrentVehicle AndAlso tvehicle.isOnScreen Then
                bDuberFound = False

                For Each tdub As tDUBster In DUBSters
                    If Not Exists(tdub.p) AndAlso Exists(tdub.v) AndAlso tdub.v = tvehicle Then
                        bDuberFound = True
                        Exit For
                    End If
                Next

                If Not bDuberFound Then
                    tDuber = Nothing
                    If tvehicle.Position.DistanceTo(pos) < maxDist Then
                        tDuber = New tDUBster(pos, dir)
                        tDuber.v = tvehicle
                        DUBSters.Add(tDuber)
                        bInRange = True
                    End If

                    If Not bGrenadeMode Then

                        dist = tvehicle.Position.DistanceTo(Game.CurrentCamera.Position)
                        vWithinTarget = Game.CurrentCamera.Position + Game.CurrentCamera.Direction * dist
                        If tvehicle.Position.DistanceTo(vWithinTarget) < 5.0 Then
                            If Not Exists(tDuber) Then
                                tDuber = New tDUBster(pos, dir)
                            End If
                            tDuber.v = tvehicle
                            If Not DUBSters.Contains(tDuber) Then
                                DUBSters.Add(tDuber)
                                bInRange = True
                            End If
                        End If
                    End If

                End If
            End If
        Next


        ' Only targets added by this call start the music. Shots that find nothing new stay
        ' silent.
        If bInRange Then
            If timePLayingMusic <= 0 Then
                If bAudioFix Then
                    soundFix.Play()
                End If
                timePLayingMusic = 1000
            End If
            If Not bAudioFix AndAlso Not bPlayingSong Then
                ' play() does nothing at volume 0, and the fade-out can leave songVolume at 0,
                ' so the volume is raised to at least 0.2 first.
                If songVolume < 0.2 Then
                    songVolume = 0.2
                End If
                sound.volume(songVolume)
                sound.play()
                bPlayingSong = True
                bWasPlayingSong = True
            End If
            Native.Function.Call("play_sound_from_ped", -1, "slo_mo_ak47_lazerlayer2_mt", Player.Character)

        End If


    End Sub

    Private Sub keyUp(ByVal sender As Object, ByVal e As GTA.KeyEventArgs)

    End Sub

    ''' <summary>
    ''' Runs on every tick from general_tick. It advances the burst coronas and the grenade, reads
    ''' the aim state, runs the camera and the song volume, and then ticks each target. shootKeyDown
    ''' is taken first, so it reflects the fire animation before this tick changes anything.
    ''' </summary>
    Private Sub fakeTick()

        ' Walks backwards so that RemoveAt does not skip the next entry.
        For i As Short = coronas.Count - 1 To 0 Step -1
            If Not coronas(i).tick Then
                coronas.RemoveAt(i)
            End If
        Next
        If grenadeTimeout > 0 Then
            grenadeTimeout -= Interval
            ' The grenade goes off when its timer runs out or when it hits something, whichever
            ' comes first.
            If grenadeTimeout <= 0 OrElse Native.Function.Call(Of Boolean)("has_object_collided_with_anything", tgrenade) Then
                Dim col As Vector3 = tgrenade.Position
                Dim collDir As Vector3 = tgrenade.Direction
                Native.Function.Call("set_object_records_collisions", tgrenade, False)
                grenadeLight.Enabled = False
                Native.Function.Call("ATTACH_OBJECT_TO_OBJECT", tgrenade, DUBStepWeapon, False, 0.5, 0, 0, 0, 0, 0)
                ' The direction is zero, so each new corona starts at the impact point itself and
                ' is steered only toward its target. The 20-unit radius is twice that of a direct
                ' shot.
                shotDance(col, Vector3.Zero, 20)
                grenadeTimeout = 0

                ' Ten sparks, each turned 30 degrees further in heading, so they fan over 300
                ' degrees around the impact direction.
                For i As Short = 1 To 10
                    tmpCorona = New TCoronas(col, collDir)
                    ' Next(5, 7) returns 5 or 6, because the upper bound is exclusive.
                    tmpCorona.upForce = TRandom.Next(5, 7)
                    collDir = Helper.HeadingToDirection(Helper.DirectionToHeading(collDir) + 30)
                    coronas.Add(tmpCorona)
                Next
            Else
                Dim pos As Vector3 = tgrenade.Position
                ' Next(1, 3) returns 1 or 2, so each effect has an even chance.
                If TRandom.Next(1, 3) Mod 2 = 0 Then
                    Native.Function.Call("trigger_ptfx", "break_sparks", pos.X, pos.Y, pos.Z, 0, 0, 0, 0.2 + 0.3 * TRandom.NextDouble())
                Else
                    Native.Function.Call("trigger_ptfx", "dest_lightbulb_on", pos.X, pos.Y, pos.Z, 0, 0, 0, 0.2 + 0.3 * TRandom.NextDouble())
                End If
                ' Next(100, 200) gives 100–199 and Next(1, 50) gives 1–49, so each channel falls
                ' in 101–248, inside the 0–255 that FromArgb accepts.
                Dim tred As Short = TRandom.Next(100, 200) + TRandom.Next(1, 50)
                Dim tgreen As Short = TRandom.Next(100, 200) + TRandom.Next(1, 50)
                Dim tblue As Short = TRandom.Next(100, 200) + TRandom.Next(1, 50)
                Native.Function.Call("draw_corona", pos.X, pos.Y, pos.Z, 20 + 10 * TRandom.NextDouble(), 0, 0, tred, tgreen, tblue)
                grenadeLight.Color = Color.FromArgb(255, tred, tgreen, tblue)
                grenadeLight.Position = pos
                grenadeLight.Intensity = 50
                grenadeLight.Enabled = True

            End If
        End If

        '******************************************************************
        Dim shootKeyDown As Boolean = bDUBGunEquipped AndAlso Player.Character.Animation.isPlaying(animSetRifle, "fire") AndAlso Player.Character.Animation.GetCurrentAnimationTime(animSetRifle, "fire") > 0.05

        ' bAimDown still holds last tick's value here, because it is read again just below.
        If Not bAimDown AndAlso Player.Character.Animation.isPlaying(animSetRifle, "fire") Then
            Player.Character.Animation.Play(animSetRifle, "", 8)
        End If
        ' In audio-fix mode bPlayingSong is left as it is, so the song-ended check below does not
        ' fire from the SoundPlayer.
        If Not bAudioFix Then
            bPlayingSong = sound.isPlaying()
        End If

        If bDUBGunEquipped Then
            bAimDown = Game.isGameKeyPressed(GameKey.Aim)

            If bAimDown Then
                ' Two thin rectangles at the screen centre, in normalized screen coordinates, form
                ' the crosshair.
                Native.Function.Call("draw_rect", 0.5, 0.5, 0.015, 0.0015, 0, 200, 200, 200)
                Native.Function.Call("draw_rect", 0.5, 0.5, 0.0012, 0.015, 0, 200, 200, 200)
            End If
        Else
            bAimDown = False
        End If

        If timePLayingMusic > 0 Then
            timePLayingMusic -= Interval
        End If


        If bDUBGunEquipped AndAlso bAimDown AndAlso Not Exists(Player.Character.CurrentVehicle) Then
            ' When the default camera is missing, the player's tasks are cleared and nearby peds
            ' are flagged again.
            If Not Exists(Game.DefaultCamera) Then
                Player.Character.Task.ClearAll()
                For Each tped As Ped In World.GetPeds(Player.Character.Position, 15)
                    If Exists(tped) AndAlso tped <> Player.Character Then
                        Native.Function.Call("SET_CHAR_NEVER_TARGETTED", tped, True)        'this makes peds that were targetted by your character initially go back to their original state
                    End If
                Next
            End If
            ' The volume climbs 0.1 per tick while aiming. From the 0.2 floor set in shotDance it
            ' reaches about 0.5 in three ticks.
            If songVolume < 0.5 Then
                songVolume = songVolume + 0.1
                If bPlayingSong Then
                    sound.volume(songVolume)
                End If
            End If

            ' The player is turned to the camera only when no movement key is held, so walking
            ' while aiming is left to the game.
            If Exists(Game.DefaultCamera) AndAlso Not Exists(Player.Character.CurrentVehicle) AndAlso Not Game.isGameKeyPressed(GameKey.MoveUpOnly) AndAlso Not Game.isGameKeyPressed(GameKey.MoveUpDown) AndAlso Not Game.isGameKeyPressed(GameKey.MoveLeftRight) Then
                Player.Character.Heading = Game.DefaultCamera.Heading
            End If

            If Player.Character.Weapons.Current <> Weapon.Unarmed Then       'gta has keys bound to shoot no matter the weapon; reset it to unarmed on each tick so it doesn't fire at all
                Player.Character.Weapons.Unarmed.Select()
            End If

            ' The idle aim pose is restarted only once the shot window has passed and it is not
            ' already playing.
            If timeKeepShotAim <= 0 AndAlso Not Player.Character.Animation.isPlaying(animSetRifle, "wall_block_idle") Then
                Player.Character.Animation.Play(animSetRifle, "wall_block_idle", 8.0F, AnimationFlags.Unknown11 Or AnimationFlags.Unknown09 Or AnimationFlags.Unknown05)
            End If

            If timeKeepShotAim > 0 Then
                timeKeepShotAim -= Interval
            End If

            If Exists(Game.DefaultCamera) Then
                myCam.Direction = Game.DefaultCamera.Direction
                ' Over-the-shoulder view: 0.7 units to the player's right, 2 units back along the
                ' view direction and 0.5 units up, looking the same way as the default camera.
                myCam.Position = Player.Character.GetOffsetPosition(Vector3.RelativeRight * 0.7F) - Game.DefaultCamera.Direction * 2 + Vector3.WorldUp * 0.5F
                If myCam.isActive = False Then
                    myCam.Activate()
                End If
            End If
            ' Gives a 500 grace period, 50 ticks, after aiming stops.
            timeStopSong = 500
        Else


            ' Not aiming: the aim pose is dropped.
            If Player.Character.Animation.isPlaying(animSetRifle, "wall_block_idle") Then
                Player.Character.Task.ClearAll()
            End If

            If timeStopSong > 0 Then
                timeStopSong -= Interval
                ' In audio-fix mode the grace period ending stops the SoundPlayer and releases
                ' every target at once.
                If timeStopSong <= 0 AndAlso bAudioFix Then
                    soundFix.Stop()
                    ' Releasing a target clears its tasks, starts a balance reaction, nudges it
                    ' forward and turns off its light. The same steps appear in the two release
                    ' loops below.
                    For k As Short = DUBSters.Count - 1 To 0 Step -1
                        If Exists(DUBSters(k).p) Then
                            DUBSters(k).p.Task.ClearAllImmediately()
                            DUBSters(k).p.Euphoria.BodyBalance.Start(1000)
                            DUBSters(k).p.ApplyForce(DUBSters(k).p.Direction)
                        End If

                        If Exists(DUBSters(k).coronaLight) Then
                            DUBSters(k).coronaLight.Enabled = False
                        End If
                        DUBSters.RemoveAt(k)
                    Next
                End If
            End If
            ' Fade-out: 0.01 per tick, so a full 0.5 takes about 50 ticks. The clamp makes the
            ' value exactly 0 even when repeated subtraction leaves a tiny remainder.
            If timeStopSong <= 0 Then
                If songVolume > 0 Then
                    songVolume = songVolume - 0.01
                    If songVolume < 0 Then
                        songVolume = 0
                    End If
                    sound.volume(songVolume)
                    ' Once the volume reaches zero, every target is released and playback pauses.
                    If songVolume = 0 Then
                        For k As Short = DUBSters.Count - 1 To 0 Step -1
                            If Exists(DUBSters(k).p) Then
                                DUBSters(k).p.Task.ClearAllImmediately()
                                DUBSters(k).p.Euphoria.BodyBalance.Start(1000)
                                DUBSters(k).p.ApplyForce(DUBSters(k).p.Direction)
                            End If

                            If Exists(DUBSters(k).coronaLight) Then
                                DUBSters(k).coronaLight.Enabled = False
                            End If
                            DUBSters.RemoveAt(k)
                        Next
                        ' Pause stops DirectSound output. The next play() call rewinds to the
                        ' start.
                        sound.Pause()
                    End If
                End If
            End If
            If myCam.isActive Then
                myCam.Deactivate()
            End If

        End If

        If bWasPlayingSong AndAlso Not bPlayingSong Then           'the song ended, start consequences and end
            bWasPlayingSong = False
            bPlayingSong = False

            For k As Short = DUBSters.Count - 1 To 0 Step -1
                If Exists(DUBSters(k).p) Then
                    DUBSters(k).p.Task.ClearAllImmediately()
                    DUBSters(k).p.Euphoria.BodyBalance.Start(1000)
                    DUBSters(k).p.ApplyForce(DUBSters(k).p.Direction)
                End If

                If Exists(DUBSters(k).coronaLight) Then
                    DUBSters(k).coronaLight.Enabled = False
                End If
                DUBSters.RemoveAt(k)
            Next
        End If


        ' Per-target update. A target that is gone, dead, or a vehicle whose petrol tank is
        ' burning throws to the outer Catch, which turns off its light and removes it. Errors
        ' inside tick itself are swallowed and the entry is kept.
        For i As Short = DUBSters.Count - 1 To 0 Step -1
            Try
                If Not Exists(DUBSters(i).p) AndAlso Not Exists(DUBSters(i).v) Then Throw New Exception("")      'if ped no longer exists
                If Exists(DUBSters(i).p) AndAlso DUBSters(i).p.Health <= 0 Then Throw New Exception("")          'if ped has no more health left
                If Exists(DUBSters(i).v) AndAlso DUBSters(i).v.PetrolTankHealth <= 0 Then Throw New Exception("") 'vehicle petrol tank is burning

                Try
                    ' Passes True while no shot is under way, which lets tDUBster count toward its
                    ' audio-fix release.
                    DUBSters(i).tick(Not shootKeyDown)

                Catch
                    'avoids a crash when the tick fails

                End Try

            Catch
                ' Wrapped in its own Try so that a failure on the light does not stop the entry
                ' from being removed.
                Try
                    DUBSters(i).coronaLight.Enabled = False
                Catch

                End Try
                DUBSters.RemoveAt(i)
            End Try
        Next
    End Sub

    ''' <summary>
    ''' Creates grenadeLight on the first tick, before fakeTick touches it.
    ''' </summary>
    Private Sub general_tick(sender As Object, e As EventArgs)
        If grenadeLight Is Nothing Then
            grenadeLight = New Light(Color.Wheat, 5, 100)
        End If
        fakeTick()
    End Sub

    Private Sub console_CMD(sender As Object, e As ConsoleEventArgs)

    End Sub

#End Region

#Region "simple and stupid subs and functions"

    ''' <summary>
    ''' Yields in 5 ms waits until the given number of milliseconds of wall-clock time has passed.
    ''' </summary>
    Private Sub waitEx(time As Short)
        Dim tstart As Date = Now
        Dim tdiff As TimeSpan = Now.Subtract(tstart)
        While tdiff.TotalMilliseconds < time
            Wait(5)
            tdiff = Now.Subtract(tstart)
        End While

    End Sub
    ''' <summary>
    ''' Draws the current message on every frame. TDisplayMsg decides whether anything shows.
    ''' </summary>
    Private Sub GraphicsEventHandler(sender As Object, e As GraphicsEventArgs)
        DisplayMessage.Tick(e)
    End Sub
    ''' <summary>
    ''' Takes coordinates in the 1680 x 1050 layout and scales them by the shared coefficients. It
    ''' draws a translucent dark band (840 is half of 1680 and the width is the full 1680), then the
    ''' text twice: red 2 units down and right, light blue on top.
    ''' </summary>
    Public Shared Sub drawTextWithEffect(e As GraphicsEventArgs, text As String, x As Double, y As Double)
        e.Graphics.DrawRectangle(840 * width_Coef, (y + 11) * height_Coef, 1680 * width_Coef, 29 * height_Coef, Color.FromArgb(100, 0, 0, 0))

        e.Graphics.DrawText(text, (x + 2) * width_Coef, (y + 2) * height_Coef, Color.Red)
        e.Graphics.DrawText(text, x * width_Coef, y * height_Coef, Color.LightBlue)

    End Sub

#End Region

    ''' <summary>
    ''' Wraps one wav file in a chain: WaveFileReader feeds WaveChannel32, which carries the volume,
    ''' and that feeds DirectSoundOut.
    ''' </summary>
    Private Class NAudioPlayer
        Private wfr As NAudio.Wave.WaveFileReader
        Private wc As NAudio.Wave.WaveChannel32
        Private dso As NAudio.Wave.DirectSoundOut
        ''' <summary>
        ''' The reader position from the last isPlaying call, used to tell whether playback moved.
        ''' </summary>
        Private oldPos As Long = 0
        ''' <summary>
        ''' Grows by 10 on each isPlaying call without progress, capped at 100.
        ''' </summary>
        Public stoppedTime As Double = 0

        Public Sub New(s As String)
            wfr = New NAudio.Wave.WaveFileReader(s)
            wc = New NAudio.Wave.WaveChannel32(wfr)
            dso = New NAudio.Wave.DirectSoundOut
            dso.Init(wc)
        End Sub


        Public Sub volume(dVolumeMulti As Double)
            wc.Volume = CSng(dVolumeMulti)
        End Sub

        ''' <summary>
        ''' Starts only if the volume is above zero, and rewinds to the beginning first. It resets
        ''' the stall counter either way.
        ''' </summary>
        Public Sub play()
            If wc.Volume > 0 Then
                wc.Seek(0, SeekOrigin.Begin)
                dso.Play()
            End If
            stoppedTime = 0
        End Sub

        Public Sub Pause()
            dso.Stop()
        End Sub

        ''' <summary>
        ''' Infers playback from the reader's position moving between calls. A position of 0 or an
        ''' unchanged position counts as a stall, and the result turns False after ten stalled calls
        ''' in a row. fakeTick calls it once per tick, so the end of a song shows about ten ticks
        ''' later.
        ''' </summary>
        Public Function isPlaying() As Boolean
            Dim tmpBool As Boolean = Not (wfr.Position = 0 OrElse wfr.Position = oldPos)
            oldPos = wfr.Position
            If Not tmpBool Then
                If stoppedTime < 100 Then
                    stoppedTime += 10
                End If
            Else
                stoppedTime = 0
            End If
            Return stoppedTime < 100
        End Function

    End Class

#Region "dud class declarations"

    ''' <summary>
    ''' Tracks one target, either a ped in p or a vehicle in v. First a corona flies from the shot
    ''' and homes in on the target. After it touches, the target dances or bumps on every tick until
    ''' fakeTick or the audio-fix timer releases it.
    ''' </summary>
    Private Class tDUBster
        Public p As Ped = Nothing
        Public v As Vehicle = Nothing
        Public bDancing As Boolean = True
        Public bBumping As Boolean = False
        ''' <summary>
        ''' Each entry owns its light. fakeTick turns it off whenever it removes the entry.
        ''' </summary>
        Public coronaLight As Light = New Light
        Private bumpTimeWait As Double = 0
        ''' <summary>
        ''' Next(1, 5) gives 1–4, one value for each dance name.
        ''' </summary>
        Private actualDance As Short = TRandom.Next(1, 5)
        Private timeDancing As Double = 0
        Private timeStopAnim As Double = 0
        ''' <summary>
        ''' 300–499 of slowed animation, counted down 10 per tick.
        ''' </summary>
        Private timeSlowMo As Double = TRandom.Next(300, 500)
        ''' <summary>
        ''' An animation speed from 1.0 to 1.5, used once the slow phase ends.
        ''' </summary>
        Private speed As Double = 1 + TRandom.NextDouble() * 0.5
        Private bTouchedByCorona As Boolean = False
        Private coronaPos As Vector3
        Private coronaDir As Vector3
        ''' <summary>
        ''' Base colour channels of 50–199. Adding 1–49 on each tick keeps them within 51–248.
        ''' </summary>
        Private cRValue As Short = TRandom.Next(50, 200)
        Private cGValue As Short = TRandom.Next(50, 200)
        Private cBValue As Short = TRandom.Next(50, 200)
        ''' <summary>
        ''' Grows by 0.02 per tick, so the corona speeds up the longer it flies.
        ''' </summary>
        Private speedMulti As Double = 0.7
        Private timePushDown As Double = 0

        Public Sub New(iniPos As Vector3, dir As Vector3)
            ' The corona starts 2 units along the shot direction and drifts on along it.
            coronaDir = dir
            coronaPos = iniPos + coronaDir * 2
            coronaLight.Color = Color.FromArgb(255, cRValue, cGValue, cBValue)
            coronaLight.Position = coronaPos
            coronaLight.Intensity = 20
            coronaLight.Enabled = True
        End Sub

        ''' <summary>
        ''' bNotActive is True while the player is not shooting. Homing and the effect on the target
        ''' happen here, then the release timer and the dance or bump.
        ''' </summary>
        Public Sub tick(bNotActive As Boolean)


            Dim vpos As Vector3

            ' vpos is the ped's head or the vehicle's position, taken again on every tick so that
            ' the corona follows a moving target.
            If Not bTouchedByCorona Then
                If p IsNot Nothing Then
                    vpos = p.GetBonePosition(Bone.Head)
                ElseIf v IsNot Nothing Then
                    vpos = v.Position
                End If

                Dim rgb As Short
                Dim rgg As Short
                Dim rgr As Short

                If TRandom.Next(1, 3) Mod 2 = 0 Then
                    Native.Function.Call("trigger_ptfx", "break_sparks", coronaPos.X, coronaPos.Y, coronaPos.Z, 0, 0, 0, 0.2 + 0.3 * TRandom.NextDouble())
                Else
                    Native.Function.Call("trigger_ptfx", "dest_lightbulb_on", coronaPos.X, coronaPos.Y, coronaPos.Z, 0, 0, 0, 0.2 + 0.3 * TRandom.NextDouble())
                End If

                rgr = cRValue + TRandom.Next(1, 50)
                rgg = cGValue + TRandom.Next(1, 50)
                rgb = cBValue + TRandom.Next(1, 50)

                Native.Function.Call("draw_corona", coronaPos.X, coronaPos.Y, coronaPos.Z, 20 + 10 * TRandom.NextDouble(), 0, 0, rgr, rgg, rgb)
                Dim tcPos As Vector3 = coronaPos + coronaDir * 0.2F
                Native.Function.Call("draw_corona", tcPos.X, tcPos.Y, tcPos.Z, 20 + 10 * TRandom.NextDouble(), 0, 0, rgr, rgg, rgb)
                coronaLight.Position = coronaPos
                coronaLight.Color = Color.FromArgb(255, rgr, rgg, rgb)

                ' Each step adds the decaying shot direction plus a unit step toward the target,
                ' both scaled by speedMulti. On the first tick, 0.7 toward the target; after ten
                ' ticks, 0.9.
                coronaPos += coronaDir * speedMulti + Vector3.Normalize(vpos - coronaPos) * speedMulti

                coronaDir = coronaDir * 0.99F
                speedMulti += 0.02


                ' Within 1 unit of the target counts as a touch, which ends homing for good.
                If coronaPos.DistanceTo(vpos) < 1 Then
                    bTouchedByCorona = True
                    If TRandom.Next(1, 3) Mod 2 = 0 Then
                        Native.Function.Call("trigger_ptfx", "break_sparks", vpos.X, vpos.Y, vpos.Z - 0.5, 0, 0, 0, 1.0)
                    Else
                        Native.Function.Call("trigger_ptfx", "dest_lightbulb_on", vpos.X, vpos.Y, vpos.Z - 0.5, 0, 180.0, 0, 1.0)
                    End If
                    Native.Function.Call("draw_corona", coronaPos.X, coronaPos.Y, coronaPos.Z, 200.0, 0, 0, rgr, rgg, rgb)

                    If p IsNot Nothing Then
                        ' Assigning Nothing to a Vector3 gives the zero vector, so the ped stops
                        ' before the balance reaction and the push along the camera.
                        p.Velocity = Nothing
                        p.Euphoria.BodyBalance.Start(2000)


                        p.ApplyForce(Game.CurrentCamera.Direction * TRandom.Next(3, 5))

                        Native.Function.Call("SAY_AMBIENT_SPEECH_WITH_VOICE", p, "PANIC_SHORT", "PAIN_VOICE", 1, 1, 2)
                    ElseIf v IsNot Nothing Then
                        If Not v.isOnAllWheels Then
                            v.ApplyForce(Vector3.WorldUp * CType(1 + TRandom.NextDouble(), Single), Vector3.RelativeFront + Vector3.RelativeLeft)
                        End If
                    End If

                End If
            End If

            If bTouchedByCorona Then
                If bNotActive Then
                    timeStopAnim += 10
                    ' Only in audio-fix mode: after 5000 of accumulated non-shooting time (500
                    ' ticks), the target is released. Clearing p and v makes fakeTick's existence
                    ' check drop the entry on its next pass.
                    If bAudioFix AndAlso timeStopAnim > 5000 Then
                        If p IsNot Nothing Then
                            p.Euphoria.BodyBalance.Start(2000)
                            p.ApplyForce(p.Direction * 2)
                            p = Nothing
                        End If
                        v = Nothing
                        coronaLight.Enabled = False
                        Return
                    End If
                Else
                    ' Any shot resets the release timer.
                    timeStopAnim = 0
                End If
                If v IsNot Nothing Then
                    bump()
                ElseIf p IsNot Nothing Then
                    dance()
                End If
            End If
        End Sub

        ''' <summary>
        ''' Every 75–99 units of time, a grounded or nearly stopped vehicle gets a random upward
        ''' shove at an offset, followed 50 later by a push down. In between, its lights and alarm
        ''' flicker at random.
        ''' </summary>
        Private Sub bump()
            If bumpTimeWait <= 0 Then
                bumpTimeWait = TRandom.Next(75, 100)
                If v.isOnAllWheels OrElse v.Speed <= 0.5 Then

                    ' Next(1, 51) gives 1–50. The cases cover 1–9, 10–19, 20–29 and 30–39, and
                    ' Else takes the 11 values 40–50.
                    Select Case TRandom.Next(1, 51)
                        Case Is < 10
                            v.ApplyForce(Vector3.WorldUp * TRandom.Next(2, 5), Vector3.RelativeFront + Vector3.WorldUp)
                        Case Is < 20
                            v.ApplyForce(Vector3.WorldUp * CType(1 + TRandom.NextDouble(), Single), Vector3.RelativeFront + Vector3.RelativeLeft + Vector3.WorldUp)
                        Case Is < 30
                            v.ApplyForce(Vector3.WorldUp * CType(0.25 + TRandom.NextDouble(), Single), Vector3.RelativeLeft + Vector3.WorldUp)
                        Case Is < 40
                            v.ApplyForce(Vector3.WorldUp * CType(0.25 + TRandom.NextDouble(), Single), Vector3.RelativeRight + Vector3.WorldUp)
                        Case Else
                            v.ApplyForce(Vector3.WorldUp * TRandom.Next(2, 5))
                    End Select

                    ' Each bump also adds a plain upward force and starts the 50 countdown to the
                    ' downward push.
                    v.ApplyForce(Vector3.WorldUp, Vector3.WorldUp)
                    timePushDown = 50
                End If
            Else
                bumpTimeWait -= 10
                If timePushDown > 0 Then
                    timePushDown -= 10
                    If timePushDown <= 0 Then
                        v.ApplyForce(Vector3.WorldDown * 3)
                    End If
                End If
                ' A coin flip on every waiting tick switches the indicators, alarm, interior light
                ' and hazards on or off together.
                If TRandom.NextDouble > 0.5 Then

                    Native.Function.Call("SET_VEH_INDICATORLIGHTS", v, True)
                    Native.Function.Call("SET_VEH_ALARM", v, True)
                    Native.Function.Call("SET_VEH_INTERIORLIGHT", v, True)
                    Native.Function.Call("SET_VEH_HAZARDLIGHTS", v, True)
                Else
                    Native.Function.Call("SET_VEH_INDICATORLIGHTS", v, False)
                    Native.Function.Call("SET_VEH_ALARM", v, False)
                    Native.Function.Call("SET_VEH_INTERIORLIGHT", v, False)
                    Native.Function.Call("SET_VEH_HAZARDLIGHTS", v, False)
                End If
            End If

            Dim rgr As Short = cRValue + TRandom.Next(1, 50)
            Dim rgg As Short = cGValue + TRandom.Next(1, 50)
            Dim rgb As Short = cBValue + TRandom.Next(1, 50)


            ' The light sits 0.3 units under the vehicle and is brighter than a dancer's light.
            coronaLight.Position = v.Position + Vector3.WorldDown * 0.3F
            coronaLight.Intensity = 50
            coronaLight.Color = Color.FromArgb(255, rgr, rgg, rgb)
        End Sub


        Private Sub dance()
            ' During the slow phase the ped is held still with every animation at 0.2 speed. After
            ' that the per-target speed applies.
            If timeSlowMo > 0 Then
                timeSlowMo -= 10
                If timeSlowMo > 0 Then
                    p.Velocity = Nothing
                    Native.Function.Call("set_char_all_anims_speed", p, 0.2)
                End If
            Else
                Native.Function.Call("set_char_all_anims_speed", p, speed)
            End If

            ' The chosen dance is restarted whenever it is not playing, and permanent events are
            ' blocked so the ped doesn't walk off.
            If actualDance = 1 AndAlso Not p.Animation.isPlaying(DUBStepGun.animSet, DUBStepGun.dance_1) Then
                p.BlockPermanentEvents = True
                p.Animation.Play(DUBStepGun.animSet, DUBStepGun.dance_1, 8, AnimationFlags.Unknown05 Or AnimationFlags.Unknown01)
            ElseIf actualDance = 2 AndAlso Not p.Animation.isPlaying(DUBStepGun.animSet, DUBStepGun.dance_2) Then
                p.BlockPermanentEvents = True
                p.Animation.Play(DUBStepGun.animSet, DUBStepGun.dance_2, 8, AnimationFlags.Unknown05 Or AnimationFlags.Unknown01)
            ElseIf actualDance = 3 AndAlso Not p.Animation.isPlaying(DUBStepGun.animSet, DUBStepGun.dance_3) Then
                p.BlockPermanentEvents = True
                p.Animation.Play(DUBStepGun.animSet, DUBStepGun.dance_3, 8, AnimationFlags.Unknown05 Or AnimationFlags.Unknown01)
            ElseIf actualDance = 4 AndAlso Not p.Animation.isPlaying(DUBStepGun.animSet, DUBStepGun.dance_4) Then
                p.BlockPermanentEvents = True
                p.Animation.Play(DUBStepGun.animSet, DUBStepGun.dance_4, 8, AnimationFlags.Unknown05 Or AnimationFlags.Unknown01)
            End If

            Dim rgr As Short = cRValue + TRandom.Next(1, 50)
            Dim rgg As Short = cGValue + TRandom.Next(1, 50)
            Dim rgb As Short = cBValue + TRandom.Next(1, 50)


            coronaLight.Position = p.Position + Vector3.WorldDown * 0.3F
            coronaLight.Color = Color.FromArgb(255, rgr, rgg, rgb)
            coronaLight.Intensity = 30

            ' After about 2000 (200 ticks) a new dance is drawn, which may be the same one again.
            If timeDancing > 2000 Then
                actualDance = TRandom.Next(1, 5)
                timeDancing = 0
            Else
                timeDancing += 10
            End If
        End Sub

    End Class

    ''' <summary>
    ''' One spark from a grenade burst. It flies outward and arcs up and down until it falls back to
    ''' its start height or runs out of time.
    ''' </summary>
    Private Class TCoronas
        Private l As Light
        Private dir As Vector3
        Private coronaPos As Vector3
        ''' <summary>
        ''' Lifetime of 1000, lowered 10 per tick, so 100 ticks at most.
        ''' </summary>
        Private timeOut As Double = 1000
        Public upForce As Double = 5
        Private iniZ As Double
        Private tmpResult As Boolean = True
        Public Sub New(ppos As Vector3, pdir As Vector3)
            coronaPos = ppos
            dir = pdir
            ' Light colour channels of 100–249. The corona drawn in tick reuses them.
            l = New Light(Color.FromArgb(255, TRandom.Next(100, 250), TRandom.Next(100, 250), TRandom.Next(100, 250)), 5, 50)
            iniZ = coronaPos.Z
        End Sub

        ''' <summary>
        ''' Returns a boxed Boolean. fakeTick removes the spark when it is False.
        ''' </summary>
        Public Function tick() As Object
            ' The vertical step is 0.1 × upForce − 0.1, and upForce drops 0.5 per tick. With
            ' upForce 5 the steps run 0.4, 0.35, … and turn negative after about eight ticks, so
            ' the spark is back at its start height after about 17 ticks.
            coronaPos = coronaPos + dir * 0.3F + Vector3.WorldUp * 0.1F * upForce + Vector3.WorldDown * 0.1F

            If TRandom.Next(1, 3) Mod 2 = 0 Then
                Native.Function.Call("trigger_ptfx", "break_sparks", coronaPos.X, coronaPos.Y, coronaPos.Z, 0, 0, 0, 0.2 + 0.3 * TRandom.NextDouble())
            Else
                Native.Function.Call("trigger_ptfx", "dest_lightbulb_on", coronaPos.X, coronaPos.Y, coronaPos.Z, 0, 0, 0, 0.2 + 0.3 * TRandom.NextDouble())
            End If

            Native.Function.Call("draw_corona", coronaPos.X, coronaPos.Y, coronaPos.Z, 20 + 10 * TRandom.NextDouble(), 0, 0, CInt(l.Color.R), CInt(l.Color.G), CInt(l.Color.B))
            l.Position = coronaPos
            timeOut -= 10
            upForce -= 0.5
            ' Ends when time runs out or the spark sinks to or below its start height.
            tmpResult = timeOut > 0 AndAlso coronaPos.Z > iniZ
            If Not tmpResult Then
                ' A final, larger spark at ground level below the spark's position marks the end,
                ' and its light is turned off.
                Dim toGround As Vector3 = coronaPos.ToGround()

                Native.Function.Call("trigger_ptfx", "break_sparks", coronaPos.X, coronaPos.Y, toGround.Z + 0.2, 0, 0, 0, 2.0)
                l.Enabled = False
            End If

            Return tmpResult

        End Function


    End Class

    ''' <summary>
    ''' Shows one message at a time near the bottom of the screen. A new message replaces the
    ''' current one and restarts its timer.
    ''' </summary>
    Private Class TDisplayMsg
        Private sMsg As String = ""
        Private time As Double = 3000
        Private timeCount As Double = 0
        Private bDisplay As Boolean = False
        Private x As Short
        Public Sub Display(sMessage As String, Optional display_time As Double = 3000)
            bDisplay = False
            time = display_time
            timeCount = 0
            ' Four spaces are appended, but the centring uses the trimmed length at an assumed 10
            ' units per character. For example, "Grenade mode" has 12 characters, so x = 840 − 60
            ' = 780.
            sMsg = sMessage & "    "
            bDisplay = sMsg.Trim.Length > 0
            x = CShort(840 - (sMsg.Trim.Length / 2 * 10))
        End Sub

        ''' <summary>
        ''' Adds 20 per drawn frame, not per millisecond, so a time of 3000 lasts 150 frames.
        ''' </summary>
        Public Sub Tick(e As GTA.GraphicsEventArgs)
            If bDisplay AndAlso sMsg.Length > 0 AndAlso timeCount < time Then
                timeCount += 20
                drawTextWithEffect(e, sMsg, x, 950)
            End If
        End Sub

    End Class

#End Region

End Class
