' Gives the player telekinesis-style powers, driven by a 100 ms tick, key events, a console
' command and a per-frame draw. Key handlers start the one-shot powers: auto-throw, floating,
' warping and hydraulics. Geral_Tick runs the continuous work each tick: keeping floated peds and
' vehicles aloft, throwing them while the throw key is held, slow motion, warp previews, healing
' and nitro. Floated entities sit in two fixed-size ring arrays and carry their state in
' per-entity Metadata flags, which FloatThings sets, the tick and ThrowThings read, and the key-up
' release clears. Long powers wait through waitEx, which keeps calling Geral_Tick so floating and
' healing continue meanwhile.
Imports System
Imports System.Text
Imports GTA
Imports GTA.Native
Imports System.Drawing
Imports Keys = System.Windows.Forms.Keys

''' <summary>
''' Runs as a script whose tick interval is set to 100 ms in the constructor. All per-tick rates
''' below, such as healing, hover climb and waitEx steps, count in those ticks.
''' </summary>
Public Class TelekinesisPowers
    Inherits Script

    ''' <summary>
    ''' Master switch flipped by the TK console command. The key handlers, the tick and the draw
    ''' handler all return at once while it is False.
    ''' </summary>
    Dim SOn As Boolean = True 'Script ON/OFF
    ''' <summary>
    ''' Read once at construction. On the GTA IV episode, the warp powers use a single 800 ms wait
    ''' after the jump animation instead of two 200 ms waits around an upward push.
    ''' </summary>
    Dim GTAIVVersion As Boolean = GTA.Game.CurrentEpisode = GameEpisode.GTAIV 'version for GTA IV

    ''' <summary>
    ''' When True, KeyDown prints the numeric code of each pressed key, which is the form the
    ''' Hotkeys settings store.
    ''' </summary>
    Dim showKeyCode As Boolean = False 'show codes for key settings

    'Globals
    Dim vehFloatArray() As Vehicle
    ''' <summary>
    ''' Ring index into vehFloatArray. FloatThings advances it before writing, so the first floated
    ''' vehicle lands in slot 1 and slot 0 is reached only after wrapping.
    ''' </summary>
    Dim vehFloatCont As Integer = 0

    Dim pedFloatArray() As Ped
    ''' <summary>
    ''' Same ring scheme as vehFloatCont, for pedFloatArray.
    ''' </summary>
    Dim pedFloatCont As Integer = 0

    Dim oFakeCR As GTA.Object
    Dim vecOFakeCR As Vector3

    ''' <summary>
    ''' Throw target chosen on key-down of the throw-floating key. ThrowThings aims at this vehicle
    ''' first and uses pedAlvoThrow only when this one does not exist.
    ''' </summary>
    Dim vehAlvoThrow As Vehicle
    ''' <summary>
    ''' Ped throw target, set alongside vehAlvoThrow and cleared by the key-up release.
    ''' </summary>
    Dim pedAlvoThrow As Ped
    ''' <summary>
    ''' Set by ThrowThings once something has actually been pushed. Key-up of the throw key empties
    ''' the float arrays only when it is set, so a press that threw nothing keeps the floating set.
    ''' </summary>
    Dim bClearArray As Boolean = False

    ''' <summary>
    ''' Single marker shared by the warp preview in WarpToGround and by targetedFloor; most key
    ''' releases hide it.
    ''' </summary>
    Dim chkWarp As Checkpoint
    ''' <summary>
    ''' True from key-down of the warp-anywhere key (with aim held) until a key release clears it.
    ''' While it is set, each tick reruns WarpToGround in preview mode, which moves the marker
    ''' instead of warping.
    ''' </summary>
    Dim bPreviewWarpPos As Boolean = False
    ''' <summary>
    ''' Cleared by WarpToGround; the next telToWayPoint call then only sets it back and returns
    ''' without flying.
    ''' </summary>
    Dim bTelToWaypoint As Boolean = True
    ''' <summary>
    ''' Set when the waypoint key is held during a flight; the next telToWayPoint call clears it and
    ''' returns instead of starting another flight.
    ''' </summary>
    Dim bTelToWaypointInProgress As Boolean = False

    'Settings
    Dim bAutoHeal As Boolean = True
    ''' <summary>
    ''' Float mode. True makes floated things trail the player, False makes them hover above the
    ''' spot where they were picked up. Tab toggles it and saves the choice.
    ''' </summary>
    Dim bFloatThingsFollowPl As Boolean = True
    ''' <summary>
    ''' True enters the vehicle through a warp task after clearing the player's tasks; False sets
    ''' the player into the seat directly.
    ''' </summary>
    Dim bSafeWarpToVehicle As Boolean = False
    ''' <summary>
    ''' Hotkeys are held as integer key codes and compared with KeyEventArgs.Key and isKeyPressed.
    ''' </summary>
    Dim hkThrowAuto, hkFloatThings, hkThrowFloatThings, hkWarpVehicle, hkWarpAnywhere, hkWarpWaypoint As Integer
    Dim keyNitro, keyHidraulics, keySlowMotion, keyAim, keyHelp, keyNitroBoatBike As Integer
    ''' <summary>
    ''' Highest array index, not a count: the stored maximum minus one, so ReDim gives exactly the
    ''' stored number of slots.
    ''' </summary>
    Dim maxFloatPed, maxFloatVehicle As Integer
    Dim vecNitro As Vector3

    'Skill Variables
    Dim animSetJump_Std As AnimationSet = New AnimationSet("jump_std")
    ''' <summary>
    ''' Search radius around each ray sample when aiming at vehicles, read from
    ''' getTargeted_Vehicle_around.
    ''' </summary>
    Dim DistTargetVehicle As Double
    Dim DistTargetPed As Double
    Dim DistTargetObj As Double
    ''' <summary>
    ''' Search radius for helicopter targets; its default is 3, while the other radii default to 1.
    ''' </summary>
    Dim DistTargetHelicopter As Double
    Dim bShowHelp As Boolean = False
    ''' <summary>
    ''' Upward force applied when the hydraulics key is pressed.
    ''' </summary>
    Dim HidraulicsForce As Double
    ''' <summary>
    ''' Current search length of targetedVehicle. It grows after misses and is reset to the caller's
    ''' distMax after a hit.
    ''' </summary>
    Dim TargetedVehAutoIncDist As Double
    ''' <summary>
    ''' Whether the last targetedVehicle call found anything; it decides whether
    ''' TargetedVehAutoIncDist grows or resets.
    ''' </summary>
    Dim bAchouVeh As Boolean = True


    ''' <summary>
    ''' Sets the tick interval, builds the hidden warp marker, writes any missing settings, saves,
    ''' then reads every setting into fields. Defaults are written before the reads, so each read
    ''' finds a stored value, and the float arrays are sized last from the maximums just read.
    ''' </summary>
    Sub New()

        ' Here we can set our Interval. I prefer to 100ms but you can change this if you want
        Me.Interval = 100


        'Init globals
        chkWarp = New Checkpoint
        ' Stays hidden until a warp preview or targetedFloor places it.
        chkWarp.Visible = False
        ' Alpha 100 out of 255 makes the marker semi-transparent red.
        chkWarp.Color = Color.FromArgb(100, System.Drawing.Color.Red)
        chkWarp.Position = Player.Character.Position
        chkWarp.Diameter = 2.0F

        ' Loading Settings
        Settings.Load()

        'Set the initial values if they do not exists
        If Settings.GetValueKey("Skill_ThrowAuto", "Hotkeys", Keys.KeyCode Or Keys.Modifiers) = (Keys.KeyCode Or Keys.Modifiers) Then
            Settings.SetValue("Skill_ThrowAuto", "Hotkeys", Keys.D1)
        End If
        If Settings.GetValueKey("Skill_FloatThings", "Hotkeys", Keys.KeyCode Or Keys.Modifiers) = (Keys.KeyCode Or Keys.Modifiers) Then
            Settings.SetValue("Skill_FloatThings", "Hotkeys", Keys.D2)
        End If
        If Settings.GetValueKey("Skill_ThrowFloatingThings", "Hotkeys", Keys.KeyCode Or Keys.Modifiers) = (Keys.KeyCode Or Keys.Modifiers) Then
            Settings.SetValue("Skill_ThrowFloatingThings", "Hotkeys", Keys.D3)
        End If
        If Settings.GetValueKey("Skill_WarpToVehicle", "Hotkeys", Keys.KeyCode Or Keys.Modifiers) = (Keys.KeyCode Or Keys.Modifiers) Then
            Settings.SetValue("Skill_WarpToVehicle", "Hotkeys", Keys.D4)
        End If
        If Settings.GetValueKey("Skill_WarpToAnywhere", "Hotkeys", Keys.KeyCode Or Keys.Modifiers) = (Keys.KeyCode Or Keys.Modifiers) Then
            Settings.SetValue("Skill_WarpToAnywhere", "Hotkeys", Keys.D5)
        End If
        If Settings.GetValueKey("Skill_WarpToWaypoint", "Hotkeys", Keys.KeyCode Or Keys.Modifiers) = (Keys.KeyCode Or Keys.Modifiers) Then
            Settings.SetValue("Skill_WarpToWaypoint", "Hotkeys", Keys.D6)
        End If
        If Settings.GetValueKey("SlowMotion", "Hotkeys", Keys.KeyCode Or Keys.Modifiers) = (Keys.KeyCode Or Keys.Modifiers) Then
            Settings.SetValue("SlowMotion", "Hotkeys", Keys.LMenu)
        End If
        If Settings.GetValueKey("Aim", "Hotkeys", Keys.KeyCode Or Keys.Modifiers) = (Keys.KeyCode Or Keys.Modifiers) Then
            Settings.SetValue("Aim", "Hotkeys", Keys.RButton)
        End If
        If Settings.GetValueKey("Nitro", "Hotkeys", Keys.KeyCode Or Keys.Modifiers) = (Keys.KeyCode Or Keys.Modifiers) Then
            Settings.SetValue("Nitro", "Hotkeys", Keys.LShiftKey)
        End If
        If Settings.GetValueKey("Nitro_boat_bike", "Hotkeys", Keys.KeyCode Or Keys.Modifiers) = (Keys.KeyCode Or Keys.Modifiers) Then
            Settings.SetValue("Nitro_boat_bike", "Hotkeys", Keys.MButton)
        End If
        If Settings.GetValueKey("SuperHidraulics", "Hotkeys", Keys.KeyCode Or Keys.Modifiers) = (Keys.KeyCode Or Keys.Modifiers) Then
            Settings.SetValue("SuperHidraulics", "Hotkeys", Keys.LControlKey)
        End If
        If Settings.GetValueKey("ShowHelp", "Hotkeys", Keys.KeyCode Or Keys.Modifiers) = (Keys.KeyCode Or Keys.Modifiers) Then
            Settings.SetValue("ShowHelp", "Hotkeys", Keys.F1)
        End If




        ' The numeric General settings use the same sentinel check even though they hold counts,
        ' flags and distances, because GetValueKey reads any stored integer as a Keys value.
        If Settings.GetValueKey("Max_floating_peds", "General", Keys.KeyCode Or Keys.Modifiers) = (Keys.KeyCode Or Keys.Modifiers) Then
            Settings.SetValue("Max_floating_peds", "General", 20)
        End If
        If Settings.GetValueKey("Max_floating_vehicles", "General", Keys.KeyCode Or Keys.Modifiers) = (Keys.KeyCode Or Keys.Modifiers) Then
            Settings.SetValue("Max_floating_vehicles", "General", 20)
        End If
        If Settings.GetValueKey("AutoHeal", "General", Keys.KeyCode Or Keys.Modifiers) = (Keys.KeyCode Or Keys.Modifiers) Then
            ' Boolean settings are stored as 1 or 0 and turned into flags further down.
            Settings.SetValue("AutoHeal", "General", 1)
        End If
        If Settings.GetValueKey("FloatThings_follow_player", "General", Keys.KeyCode Or Keys.Modifiers) = (Keys.KeyCode Or Keys.Modifiers) Then
            Settings.SetValue("FloatThings_follow_player", "General", 1)
        End If
        If Settings.GetValueKey("Safe_Warp_to_Vehicle", "General", Keys.KeyCode Or Keys.Modifiers) = (Keys.KeyCode Or Keys.Modifiers) Then
            Settings.SetValue("Safe_Warp_to_Vehicle", "General", 0)
        End If
        If Settings.GetValueKey("getTargeted_Vehicle_around", "General", Keys.KeyCode Or Keys.Modifiers) = (Keys.KeyCode Or Keys.Modifiers) Then
            Settings.SetValue("getTargeted_Vehicle_around", "General", 1)
        End If
        If Settings.GetValueKey("getTargeted_Ped_around", "General", Keys.KeyCode Or Keys.Modifiers) = (Keys.KeyCode Or Keys.Modifiers) Then
            Settings.SetValue("getTargeted_Ped_around", "General", 1)
        End If
        If Settings.GetValueKey("getTargeted_Object_around", "General", Keys.KeyCode Or Keys.Modifiers) = (Keys.KeyCode Or Keys.Modifiers) Then
            Settings.SetValue("getTargeted_Object_around", "General", 1)
        End If
        If Settings.GetValueKey("getTargeted_Helicopter_around", "General", Keys.KeyCode Or Keys.Modifiers) = (Keys.KeyCode Or Keys.Modifiers) Then
            ' The helicopter search radius defaults to 3, the other targeting radii to 1.
            Settings.SetValue("getTargeted_Helicopter_around", "General", 3)
        End If
        If Settings.GetValueKey("Hidraulics_Force", "General", Keys.KeyCode Or Keys.Modifiers) = (Keys.KeyCode Or Keys.Modifiers) Then
            Settings.SetValue("Hidraulics_Force", "General", 7)
        End If


        'Saving Settings
        Settings.Save()


        'Getting Settings
        hkThrowAuto = CType(Settings.GetValueKey("Skill_ThrowAuto", "Hotkeys", Keys.D1), Integer)
        ' Each key setting is converted to its integer code so the handlers can compare it with
        ' e.Key and pass it to isKeyPressed.
        hkFloatThings = CType(Settings.GetValueKey("Skill_FloatThings", "Hotkeys", Keys.D2), Integer)
        hkThrowFloatThings = CType(Settings.GetValueKey("Skill_ThrowFloatingThings", "Hotkeys", Keys.D3), Integer)
        hkWarpVehicle = CType(Settings.GetValueKey("Skill_WarpToVehicle", "Hotkeys", Keys.D4), Integer)
        hkWarpAnywhere = CType(Settings.GetValueKey("Skill_WarpToAnywhere", "Hotkeys", Keys.D5), Integer)
        hkWarpWaypoint = CType(Settings.GetValueKey("Skill_WarpToWaypoint", "Hotkeys", Keys.D6), Integer)

        ' The nitro, hydraulics, slow-motion, aim and help keys are read the same way. keyAim
        ' gates most of the skills.
        keyNitro = CType(Settings.GetValueKey("Nitro", "Hotkeys", Keys.LShiftKey), Integer)
        keyNitroBoatBike = CType(Settings.GetValueKey("Nitro_boat_bike", "Hotkeys", Keys.MButton), Integer)
        keyHidraulics = CType(Settings.GetValueKey("SuperHidraulics", "Hotkeys", Keys.LControlKey), Integer)
        keySlowMotion = CType(Settings.GetValueKey("SlowMotion", "Hotkeys", Keys.LMenu), Integer)
        keyAim = CType(Settings.GetValueKey("Aim", "Hotkeys", Keys.RButton), Integer)
        keyHelp = CType(Settings.GetValueKey("ShowHelp", "Hotkeys", Keys.F1), Integer)


        'vars
        maxFloatPed = CType(Settings.GetValueKey("Max_floating_peds", "General", Keys.Capital), Integer) - 1
        ' Keys.Capital has the value 20, so a missing entry gives 20 - 1 = 19, which is the upper
        ' index for 20 slots.
        maxFloatVehicle = CType(Settings.GetValueKey("Max_floating_vehicles", "General", Keys.Capital), Integer) - 1
        ' Flags are compared with Keys.LButton, whose value is 1. A stored 1 reads as True, a
        ' stored 0 as False, and a missing entry falls back to the default and so reads as True.
        bAutoHeal = Settings.GetValueKey("AutoHeal", "General", Keys.LButton) = Keys.LButton
        bFloatThingsFollowPl = Settings.GetValueKey("FloatThings_follow_player", "General", Keys.LButton) = Keys.LButton
        ' The default here is Keys.None (0), so a missing entry reads as False, unlike the two
        ' flags above.
        bSafeWarpToVehicle = Settings.GetValueKey("Safe_Warp_to_Vehicle", "General", Keys.None) = Keys.LButton


        ' Distances are stored as integers and widened to Double. The Keys.LButton default gives a
        ' radius of 1.
        DistTargetVehicle = CType(Settings.GetValueKey("getTargeted_Vehicle_around", "General", Keys.LButton), Integer)
        DistTargetPed = CType(Settings.GetValueKey("getTargeted_Ped_around", "General", Keys.LButton), Integer)
        DistTargetObj = CType(Settings.GetValueKey("getTargeted_Object_around", "General", Keys.LButton), Integer)
        ' Keys.Cancel has the value 3, matching the helicopter default written above.
        DistTargetHelicopter = CType(Settings.GetValueKey("getTargeted_Helicopter_around", "General", Keys.Cancel), Integer)
        ' LButton Or RButton Or MButton is 1 Or 2 Or 4 = 7, the same default force written above.
        HidraulicsForce = CType(Settings.GetValueKey("Hidraulics_Force", "General", Keys.LButton Or Keys.RButton Or Keys.MButton), Integer)

        ' ReDim with upper bound maxFloatPed gives maxFloatPed + 1 slots, all Nothing until
        ' FloatThings fills them.
        ReDim pedFloatArray(maxFloatPed)
        ReDim vehFloatArray(maxFloatVehicle)
    End Sub

    ''' <summary>
    ''' Shows smsg at once on the game's text line for duracao milliseconds through the
    ''' literal-string print native. Every status message in the script goes through here.
    ''' </summary>
    Private Sub msg(ByVal smsg As String, ByVal duracao As Integer)
        Native.Function.Call("PRINT_STRING_WITH_LITERAL_STRING_NOW", "STRING", smsg, duracao, 1)
    End Sub

    ''' <summary>
    ''' Returns an integer from min up to, but not including, max, so randomNumber(1, 5) yields 1 to
    ''' 4. A new generator seeded from the current millisecond is built on each call, so calls
    ''' within the same millisecond return the same value.
    ''' </summary>
    Private Function randomNumber(ByVal min As Integer, ByVal max As Integer)
        Dim rnd As Random = New Random(DateTime.Now.Millisecond)
        Return rnd.Next(min, max)
    End Function

    ''' <summary>
    ''' Typing TK in the script console toggles SOn and reports the new state.
    ''' </summary>
    Private Sub console_CMD(ByVal sender As Object, ByVal e As ConsoleEventArgs) Handles MyBase.ConsoleCommand
        'TK Command
        If e.Command = "TK" Then
            SOn = Not SOn
            If Not SOn Then
                msg("Telekinesis powers OFF", 3000)
            Else
                msg("Telekinesis powers ON", 3000)
            End If
        End If
    End Sub

    ''' <summary>
    ''' Waits in Interval-sized steps and calls Geral_Tick after each one, so floating, throwing,
    ''' healing and nitro keep running during long powers. The counter grows by 1.5 times Interval
    ''' per step, so the actual wait is shorter than time. With Interval 100, waitEx(500) counts
    ''' 150, 300, 450, 600 and waits four times (400 ms), while waitEx(100) waits once.
    ''' </summary>
    Private Sub waitEx(ByVal time As Integer)
        Dim j As Double = 0
        While j < time
            j += Interval * 1.5
            Script.Wait(Interval)
            Me.Geral_Tick(Nothing, Nothing)
        End While
    End Sub

    ''' <summary>
    ''' Starts the powers on key-down. Everything except Tab, hydraulics and help needs the aim key,
    ''' checked with isKeyPressed at the moment of the press rather than through the event's
    ''' modifiers.
    ''' </summary>
    Private Sub TelekinesisPowers_KeyDown(ByVal sender As Object, ByVal e As KeyEventArgs) Handles MyBase.KeyDown
        If Not SOn Then
            Exit Sub
        End If


        ' Tab flips the float mode and saves it, so the choice persists in the settings file.
        If e.Key = Keys.Tab Then
            If bFloatThingsFollowPl Then
                bFloatThingsFollowPl = False
                msg("FloatThings dont follow player...", 3000)
                Settings.SetValue("FloatThings_follow_player", "General", 0)
            Else
                bFloatThingsFollowPl = True
                msg("FloatThings will follow player...", 3000)
                Settings.SetValue("FloatThings_follow_player", "General", 1)
            End If

            'Saving Settings
            Settings.Save()
        End If


        ' Only arms the preview; the warp itself happens on key-up of the same key.
        If e.Key = hkWarpAnywhere And GTA.Game.isKeyPressed(keyAim) Then
            bPreviewWarpPos = True
        End If


        'auto hidraulics
        If e.Key = keyHidraulics Then
            ' Hydraulics push the current vehicle up by HidraulicsForce. Boats are skipped, and so
            ' is any vehicle not resting on all wheels, so repeated presses cannot stack in
            ' mid-air.
            If Exists(Player.Character.CurrentVehicle) Then
                If Not Player.Character.CurrentVehicle.Model.isBoat() Then
                    If Player.Character.CurrentVehicle.isOnAllWheels Then
                        msg("Hidraulics? Yeah", 3000)

                        Native.Function.Call("Apply_Force_To_Car", Player.Character.CurrentVehicle, True, 0, 0, HidraulicsForce, 0, 0, 0, False, False, False, True)
                    End If
                End If
            End If
        End If


        'throw any targeted vehicle or ped
        If e.Key = hkThrowAuto And GTA.Game.isKeyPressed(keyAim) Then
            ' Each Throw function returns True once it has found its kind of target. The chain
            ' therefore stops at the first kind found: a ped, then a ground vehicle, then a
            ' helicopter.
            If Not ThrowAutoPed() Then
                If Not ThrowAutoVeh() Then
                    'throw heli veh
                    ThrowAutoHeli()
                End If
            End If
        End If


        ' FloatThings keeps looping inside this handler until either the float key or aim is
        ' released.
        If e.Key = hkFloatThings And GTA.Game.isKeyPressed(keyAim) Then
            FloatThings()
        End If

        ' Only records the targets; the throwing runs from Geral_Tick while this key and aim stay
        ' held. Targets must be at least 2 m away, on screen and not floating themselves, since
        ' floating things are the projectiles.
        If e.Key = hkThrowFloatThings And GTA.Game.isKeyPressed(keyAim) Then
            vehAlvoThrow = targetedVehicle(2, 200, DistTargetVehicle, True)
            If Exists(vehAlvoThrow) AndAlso (vehAlvoThrow.isOnScreen And Not vehAlvoThrow.Metadata.float) Then
            Else
                vehAlvoThrow = Nothing
            End If

            ' With inCarToo False, peds inside vehicles are skipped; mode 0 does not require the
            ' player to be targeting the ped.
            pedAlvoThrow = targetedPed(2, 100, DistTargetPed, False, 0)
            If Exists(pedAlvoThrow) AndAlso (pedAlvoThrow.isOnScreen And Not pedAlvoThrow.Metadata.float) Then
            Else
                pedAlvoThrow = Nothing
            End If
        End If

        If e.Key = hkWarpVehicle And GTA.Game.isKeyPressed(keyAim) Then
            myWarpToVehicle()
        End If

        ' Toggles the help text drawn by Draw.
        If e.Key = keyHelp Then
            bShowHelp = Not bShowHelp
        End If

        If showKeyCode Then
            msg("key: " & System.Convert.ToInt32(e.KeyWithModifiers), 1000)
        End If
    End Sub

    ''' <summary>
    ''' Finishes the press-and-release powers: the warp-anywhere flight, the waypoint flight and the
    ''' release of thrown things.
    ''' </summary>
    Private Sub TelekinesisPowers_KeyUp(ByVal sender As Object, ByVal e As KeyEventArgs) Handles MyBase.KeyUp
        If Not SOn Then
            Exit Sub
        End If


        ' Releasing the warp key while aim is still held performs the warp. If aim was let go
        ' first, this check fails and the release only hides the preview below.
        If e.Key = hkWarpAnywhere And GTA.Game.isKeyPressed(keyAim) Then
            bPreviewWarpPos = False
            WarpToGround(1, 1000, 1)
        End If

        ' The waypoint flight starts on release; while the key was held, Geral_Tick was already
        ' lifting the player.
        If e.Key = hkWarpWaypoint And Not GTA.Game.isKeyPressed(keyAim) Then
            telToWayPoint()
        End If

        ' True unless the warp key is still down and the released key is the aim key. Nearly every
        ' key release therefore hides the marker and stops the preview.
        If Not GTA.Game.isKeyPressed(hkWarpAnywhere) Or e.Key <> keyAim Then
            bPreviewWarpPos = False
            chkWarp.Visible = False

        End If


        ' After a throw, releasing the throw key frees every floated and targeted entity. Their
        ' flags are cleared, they are unfrozen and nudged up, and both arrays are emptied so the
        ' ring slots can be refilled.
        If e.Key = hkThrowFloatThings Then
            If bClearArray Then 'pressed and release
                bClearArray = False

                Try
                    If Exists(vehAlvoThrow) Then
                        ' NoLongerNeeded releases the script's hold on the target before its flags
                        ' are reset.
                        vehAlvoThrow.NoLongerNeeded()
                        vehAlvoThrow.Metadata.float = False
                        vehAlvoThrow.Metadata.launched = False
                    End If
                    If Exists(pedAlvoThrow) Then
                        pedAlvoThrow.NoLongerNeeded()
                        pedAlvoThrow.Metadata.float = False
                        pedAlvoThrow.Metadata.launched = False
                    End If

                    vehAlvoThrow = Nothing
                    pedAlvoThrow = Nothing

                    Dim contVeh As Integer

                    ' Walks every slot, empty ones included, so leftover references are also set
                    ' to Nothing.
                    For contVeh = 0 To maxFloatVehicle
                        If Exists(vehFloatArray(contVeh)) Then
                            vehFloatArray(contVeh).NoLongerNeeded()
                            vehFloatArray(contVeh).Metadata.float = False
                            vehFloatArray(contVeh).Metadata.launched = False
                            vehFloatArray(contVeh).FreezePosition = False
                            vehFloatArray(contVeh).ApplyForce(Vector3.RelativeTop)
                        End If
                        vehFloatArray(contVeh) = Nothing
                    Next


                    Dim contPed As Integer

                    For contPed = 0 To maxFloatPed
                        If Exists(pedFloatArray(contPed)) Then
                            pedFloatArray(contPed).NoLongerNeeded()
                            pedFloatArray(contPed).Metadata.float = False
                            pedFloatArray(contPed).Metadata.launched = False
                            pedFloatArray(contPed).FreezePosition = False
                            pedFloatArray(contPed).ApplyForce(Vector3.RelativeTop)
                        End If

                        pedFloatArray(contPed) = Nothing
                    Next
                Catch
                End Try
            End If
        End If

    End Sub

    ''' <summary>
    ''' Flies the player to the map waypoint. On foot, the player is first thrown toward a raised
    ''' midpoint and then steered at the waypoint; in a vehicle, only the second phase runs, using
    ''' forces on the car. Each phase ends when the distance to its goal starts to grow, unless the
    ''' waypoint key is held. Holding the key changes the vertical push and suppresses that exit.
    ''' </summary>
    Private Sub telToWayPoint()
        ' After a warp-anywhere, the first call only re-arms the flag and does nothing else.
        If Not bTelToWaypoint Then
            bTelToWaypoint = True
            Exit Sub
        End If

        ' A flight during which the key was held makes this call only clear the mark.
        If bTelToWaypointInProgress Then
            bTelToWaypointInProgress = False
            Exit Sub
        End If

        'slow down to avoit fall off the map....
        Dim mod1 As Integer = 1

        ' Without a waypoint, only the hint message is shown.
        If Exists(Game.GetWaypoint()) Then
            Dim OMGGoFlying As Vector3 = Game.GetWaypoint().Position
            ' Aims 2 m above the waypoint.
            OMGGoFlying.Z = OMGGoFlying.Z + 2

            'invencible
            Player.Character.Invincible = True

            ' Makes the car undamageable and keeps the player from leaving through the windscreen
            ' during the hard pushes.
            If Exists(Player.Character.CurrentVehicle) Then
                Player.Character.CurrentVehicle.CanBeDamaged = False
                Player.Character.WillFlyThroughWindscreen = False
            End If

            ' Takes the midpoint of the straight line to the target and raises it by a fifth of
            ' the total distance. For a waypoint 500 m away, onMyWay sits 250 m along the way and
            ' 100 m above the player.
            Dim onMyWay As Vector3 = Player.Character.Position + (OMGGoFlying - Player.Character.Position) / 2
            onMyWay.Z = Player.Character.Position.Z + OMGGoFlying.DistanceTo(Player.Character.Position) / 5

            Dim distLastTime As Object
            Dim leg As Vector3 = Player.Character.Position
            leg.Z += 5

            If Not Exists(Player.Character.CurrentVehicle) Then
                ' 100000 exceeds any real distance here, so the first step can never end the loop.
                distLastTime = 100000

                Player.Character.ForceRagdoll(2000, True)
                Do
                    Script.Wait(20)

                    ' Stops once the player starts moving away from the midpoint, just after
                    ' passing closest to it. The check is skipped while the key is held.
                    If mod1 = 1 And Player.Character.Position.DistanceTo(onMyWay) > distLastTime Then
                        Exit Do
                    End If

                    ' Holding the waypoint key multiplies the vertical part by 20 and marks the
                    ' flight, so the next key release is ignored.
                    If GTA.Game.isKeyPressed(hkWarpWaypoint) Then
                        bTelToWaypointInProgress = True
                        mod1 = 20
                    Else
                        mod1 = 1
                    End If

                    leg = (onMyWay - Player.Character.Position) / 2
                    leg.Z *= mod1

                    If Exists(Player.Character.CurrentVehicle) Then
                        Native.Function.Call("Apply_Force_To_Car", Player.Character.CurrentVehicle, True, leg.X, leg.Y, leg.Z, 0, 0, 0, False, False, False, True)
                    Else
                        ' The two loops keep the on-foot speed in a band. First it shrinks by 1.2
                        ' until at most 450, then it grows by 1.2 until at least 400, so it ends
                        ' between 400 and 480.
                        While leg.DistanceTo(Vector3.Zero) > 450
                            leg = leg / 1.2
                        End While

                        While leg.DistanceTo(Vector3.Zero) < 400
                            leg = leg * 1.2
                        End While

                        Player.Character.Velocity = leg

                        ' Adds a small upward push to the velocity just set.
                        Native.Function.Call("Apply_Force_To_Ped", Player.Character, True, 0, 0, 1.0F, 0, 0, 1.0F, False, False, False, True)
                    End If


                    ' Remembered for the passing check on the next step.
                    distLastTime = Player.Character.Position.DistanceTo(onMyWay)
                    msg("Hold tight... you will fly", 3000)
                Loop
            End If

            ' Second phase, in a vehicle or after the on-foot arc: steers straight at the raised
            ' waypoint.
            distLastTime = 100000

            Player.Character.ForceRagdoll(2000, True)
            Do
                Script.Wait(20)

                If mod1 = 1 And Player.Character.Position.DistanceTo(OMGGoFlying) > distLastTime Then
                    Exit Do
                End If

                ' Here holding the key flips and enlarges the vertical part (-20), driving the
                ' player down toward the target.
                If GTA.Game.isKeyPressed(hkWarpWaypoint) Then
                    bTelToWaypointInProgress = True
                    mod1 = -20
                Else
                    mod1 = 1
                End If

                leg = (OMGGoFlying - Player.Character.Position) / 2
                leg.Z *= mod1

                If Exists(Player.Character.CurrentVehicle) Then
                    Native.Function.Call("Apply_Force_To_Car", Player.Character.CurrentVehicle, True, leg.X, leg.Y, leg.Z, 0.0F, 0.0F, 5.0F, False, False, False, True)
                Else
                    ' Same banding as the first phase but narrower: after the two loops the speed
                    ' lies between 200 and 350.
                    While leg.DistanceTo(Vector3.Zero) > 350
                        leg = leg / 1.2
                    End While

                    While leg.DistanceTo(Vector3.Zero) < 200
                        leg = leg * 1.2
                    End While

                    Player.Character.Velocity = leg
                End If


                ' In a vehicle less than 5 m above the ground, vehicles within 10 m are flung. The
                ' flying tag makes sure each one is pushed only once across later steps.
                If Exists(Player.Character.CurrentVehicle) AndAlso Player.Character.Position.DistanceTo(GTA.World.GetGroundPosition(Player.Character.Position)) < 5 Then
                    'find vehicle to float and smash..
                    For Each i In World.GetVehicles(Player.Character.Position, 10)
                        If Exists(i) AndAlso Not i.Metadata.flying AndAlso i <> Player.Character.CurrentVehicle Then
                            'ignore my vehicle
                            i.Metadata.flying = True

                            ' The push points from just ahead of the player's car toward the other
                            ' vehicle, times 3.
                            leg = (i.Position - (Player.Character.CurrentVehicle.Position + Game.CurrentCamera.Direction)) * 3

                            i.PetrolTankHealth = -1
                            Native.Function.Call("Apply_Force_To_Car", i, True, leg.X, leg.Y, 5.0F, 5.0F, 5.0F, 0, False, False, False, True)
                        End If

                    Next


                    msg("Hold tight...", 3000)
                Else
                    msg("Hold more tight... you will fall", 3000)
                End If

                distLastTime = Player.Character.Position.DistanceTo(OMGGoFlying)
            Loop


            ' Landing: the car is frozen and released, given a small fixed push, and kept
            ' undamageable.
            If Exists(Player.Character.CurrentVehicle) Then
                Player.Character.CurrentVehicle.FreezePosition = True
                Player.Character.CurrentVehicle.FreezePosition = False

                Native.Function.Call("Apply_Force_To_Car", Player.Character.CurrentVehicle, True, 2.0F, 2.0F, 3.0F, 0, 0, 0, False, False, False, True)
                Player.Character.CurrentVehicle.CanBeDamaged = False
            Else
                ' On foot, the windscreen flag is restored, a small push is applied and ragdoll
                ' ends.
                Player.Character.WillFlyThroughWindscreen = True
                Player.Character.FreezePosition = True
                Player.Character.FreezePosition = False

                Native.Function.Call("Apply_Force_To_Ped", Player.Character, True, 2.0F, 2.0F, 3.0F, 0, 0, 0, False, False, False, True)

                Player.Character.isRagdoll = False
            End If

            Player.Character.Invincible = False
            ' The message depends only on whether a waypoint still exists after the flight.
            If Not Exists(GTA.Game.GetWaypoint()) Then
                msg("Here we are", 3000)
            Else
                msg("D'OH. There is something in the way...", 3000)
            End If

        Else

            msg("Set the waypoint...", 3000)

        End If

    End Sub

    ''' <summary>
    ''' While the float key and aim are both held, picks one new target per pass: a ped first, and a
    ''' vehicle only when no ped was found. The target is tagged as floating, given a hover point
    ''' above it and stored in the next ring slot. The first pass uses the configured search radii
    ''' and later passes use 3. The lifting itself is done by Geral_Tick, which waitEx keeps calling
    ''' between passes.
    ''' </summary>
    Private Sub FloatThings()
        'float Vehicle/Ped
        Dim DistTargetVehicle2 As Double = DistTargetVehicle
        Dim DistTargetPed2 As Double = DistTargetPed

        While GTA.Game.isKeyPressed(hkFloatThings) AndAlso GTA.Game.isKeyPressed(keyAim)
            Dim pedAlvoThings As Ped = targetedPed(1, 100, DistTargetPed2, False, 0)
            If Exists(pedAlvoThings) AndAlso Not pedAlvoThings.Metadata.float Then

                ' Advances before writing. With maxFloatPed 19, the counter runs 1 to 19, the 20th
                ' float goes to slot 0, and the 21st reuses slot 1, replacing the first.
                If pedFloatCont < maxFloatPed Then
                    pedFloatCont += 1 'init with 0
                Else
                    pedFloatCont = 0
                End If

                Dim pedPos As Vector3 = pedAlvoThings.Position
                ' Hover point 7 m above the ped; hover mode steers toward it.
                pedPos.Z = pedPos.Z + 7
                pedAlvoThings.Metadata.pos = pedPos
                pedAlvoThings.Metadata.float = True

                pedAlvoThings.DropCurrentWeapon()
                pedAlvoThings.Weapons.RemoveAll()

                ' The ped being replaced in this slot stops floating, because Geral_Tick only
                ' lifts entries whose float flag is set.
                If Exists(pedFloatArray(pedFloatCont)) Then
                    pedFloatArray(pedFloatCont).Metadata.float = False
                End If

                pedFloatArray(pedFloatCont) = pedAlvoThings

                msg("Float my dear", 3000)
            Else

                ' Vehicles are tried only when no free ped was found on this pass.
                Dim vehAlvoThings As Vehicle = targetedVehicle(1, 200, DistTargetVehicle2, True)
                If Exists(vehAlvoThings) AndAlso Not vehAlvoThings.Metadata.float Then

                    If vehFloatCont < maxFloatVehicle Then
                        vehFloatCont += 1 'init with 0
                    Else
                        vehFloatCont = 0
                    End If

                    Dim vehPos As Vector3 = vehAlvoThings.Position
                    ' Vehicles hover 15 m up; Geral_Tick later raises this point by 0.1 per tick
                    ' up to 40.
                    vehPos.Z = vehPos.Z + 15
                    vehAlvoThings.Metadata.pos = vehPos
                    vehAlvoThings.Metadata.float = True

                    vehAlvoThings.CanBeDamaged = False

                    vehAlvoThings.Metadata.FloatzPos = 100

                    If Exists(vehFloatArray(vehFloatCont)) Then
                        vehFloatArray(vehFloatCont).Metadata.float = False
                    End If

                    vehFloatArray(vehFloatCont) = vehAlvoThings

                    ' Every ped within 3 m of the vehicle except the player is told to leave it.
                    For Each i In World.GetPeds(vehAlvoThings.Position, 3)
                        If i <> Player.Character Then
                            i.Task.LeaveVehicleImmediately(vehAlvoThings)
                        End If
                    Next

                    msg("Float my dear", 3000)
                End If
            End If

            ' waitEx keeps the tick running, so the new target starts rising straight away.
            If GTA.Game.isKeyPressed(hkFloatThings) And GTA.Game.isKeyPressed(keyAim) Then
                waitEx(500)
                DistTargetVehicle2 = 3
                DistTargetPed2 = 3
            End If
        End While

    End Sub

    ''' <summary>
    ''' Called each tick while the throw key and aim are held. Pushes each floating,
    ''' not-yet-launched vehicle and then each such ped toward the chosen target, and the vehicle
    ''' target wins over the ped target. An entity counts as launched once it is close enough: 10 m
    ''' for vehicles, 3 m for peds aimed at a vehicle, 2 m for peds aimed at a ped. Launched
    ''' entities are no longer pushed. With no target at all, it shows a hint and returns at the
    ''' first candidate.
    ''' </summary>
    Private Sub ThrowThings()

        For Each i In vehFloatArray
            If Exists(i) AndAlso Not i.Metadata.launched Then
                Dim leg As Vector3
                If Exists(vehAlvoThrow) Then
                    ' The force is 15 times the offset, so a vehicle 20 m from its target gets a
                    ' push of 300 along that line.
                    leg = (vehAlvoThrow.Position - i.Position) * 15
                    ' The projectile can burn and take damage again; FloatThings made it
                    ' undamageable.
                    i.PetrolTankHealth = -1
                    i.CanBeDamaged = True

                    If i.Position.DistanceTo(vehAlvoThrow.Position) < 10 Then
                        i.Metadata.launched = True
                    End If

                    msg("Throwing to targeted vehicle", 3000)
                ElseIf Exists(pedAlvoThrow) Then
                    leg = (pedAlvoThrow.Position - i.Position) * 15

                    i.PetrolTankHealth = -1
                    i.CanBeDamaged = True

                    If i.Position.DistanceTo(pedAlvoThrow.Position) < 10 Then
                        ' Within contact range, the target ped is stopped, nudged up and
                        ' ragdolled.
                        pedAlvoThrow.FreezePosition = True
                        pedAlvoThrow.FreezePosition = False
                        pedAlvoThrow.ApplyForce(Vector3.RelativeTop)
                        pedAlvoThrow.isRagdoll = True
                        i.Metadata.launched = True
                    End If

                    msg("Throwing to targeted ped", 3000)
                Else
                    msg("Set the target...", 3000)
                    Exit Sub
                End If

                bClearArray = True

                ' The freeze toggle runs only once per entity, on its first throw tick.
                If Not i.Metadata.prelaunched Then
                    i.Metadata.prelaunched = True
                    i.FreezePosition = True
                    i.FreezePosition = False
                End If

                ' Clearing float makes Geral_Tick stop lifting it, so only the throw force acts.
                i.Metadata.float = False

                i.FreezePosition = False

                ' The vertical part is lowered by 3 so the projectile dips toward the target.
                Native.Function.Call("Apply_Force_To_Car", i, True, leg.X, leg.Y, leg.Z - 3, 0, 5.0F, 0, False, False, False, True)
            End If
        Next

        For Each i In pedFloatArray
            If Exists(i) AndAlso Not i.Metadata.launched Then
                Dim leg As Vector3
                If Exists(vehAlvoThrow) Then
                    leg = (vehAlvoThrow.Position - i.Position) * 15

                    If i.Position.DistanceTo(vehAlvoThrow.Position) < 3 Then
                        i.Metadata.launched = True
                    End If

                    msg("Throwing to targeted vehicle", 3000)
                ElseIf Exists(pedAlvoThrow) Then
                    leg = (pedAlvoThrow.Position - i.Position) * 15

                    If i.Position.DistanceTo(pedAlvoThrow.Position) < 2 Then
                        pedAlvoThrow.FreezePosition = True
                        pedAlvoThrow.FreezePosition = False
                        pedAlvoThrow.ApplyForce(Vector3.RelativeBottom)
                        pedAlvoThrow.isRagdoll = True
                        i.Metadata.launched = True
                    End If

                    msg("Throwing to targeted ped", 3000)
                Else
                    msg("Set the target...", 3000)
                    Exit Sub
                End If

                bClearArray = True

                If Not i.Metadata.prelaunched Then
                    i.Metadata.prelaunched = True
                    i.FreezePosition = True
                    i.FreezePosition = False

                    ' Peds also get a small upward nudge on their first throw tick.
                    i.ApplyForce(Vector3.RelativeTop)
                End If

                i.Metadata.float = False

                i.ForceRagdoll(1000, True)

                i.FreezePosition = False

                Native.Function.Call("Apply_Force_To_Ped", i, True, leg.X, leg.Y, leg.Z - 2, 0, 0, 0, False, False, False, True)
            End If
        Next

    End Sub

    ''' <summary>
    ''' Flies the player into the aimed vehicle. The player leaves any current car through the
    ''' windscreen, or jumps when on foot, and is then steered by velocity toward the target every
    ''' 50 ms. Meanwhile the target's driver is thrown out and killed, and finally the player is put
    ''' into the driver seat. Any exception restores ragdoll and invincibility and reports an error.
    ''' </summary>
    Private Sub myWarpToVehicle()
        Try
            Dim newcar As Vehicle = targetedVehicle(1, 200, DistTargetVehicle, True)
            If Exists(newcar) Then

                'invencible
                Player.Character.Invincible = True

                'passageiros saem
                newcar.PassengersLeaveVehicle(True)

                msg("''myWarp'' to vehicle", 3000)

                'leave vehicle
                Dim myCount As Integer = 0

                Dim myPed As Ped
                Dim newPed As Ped

                Dim force As Vector3

                If Exists(Player.Character.CurrentVehicle) Then
                    Native.Function.Call("SET_PED_FORCE_FLY_THROUGH_WINDSCREEN", Player.Character)

                    ' Waits for the windscreen exit. myCount grows by 300 per waitEx(100), which
                    ' waits one 100 ms step, so the wait gives up after 17 steps.
                    While Exists(Player.Character.CurrentVehicle) AndAlso myCount < 5000
                        myCount += 300
                        waitEx(100)
                    End While

                    'fly away my dog
                    Native.Function.Call("Apply_Force_To_Ped", Player.Character, True, 0, 0, 7.0F, 0, 0.0F, 0, False, False, False, True)
                    Script.Wait(500)
                    Player.Character.FreezePosition = True
                    Player.Character.FreezePosition = False

                Else
                    'GTA IV not respond as well as GTA V for Apply_Force_To_Ped
                    Player.Character.Animation.Play(animSetJump_Std, "jump_on_spot", 10, CType(1, AnimationFlags))

                    ' On the GTA IV episode, only the jump animation and an 800 ms wait are used;
                    ' otherwise an upward push follows the jump.
                    If GTAIVVersion Then
                        waitEx(800)
                    Else
                        waitEx(200)
                        'fly away my dog
                        Native.Function.Call("Apply_Force_To_Ped", Player.Character, True, 0, 0, 7.0F, 0, 0, 0, False, False, False, True)

                        waitEx(200)
                    End If

                End If

                myCount = 0

                'move to vehicle
                While Exists(newcar) AndAlso (Player.Character.Position.DistanceTo(newcar.Position) > 5 And myCount < 10000)
                    myCount += 200
                    Player.Character.isRagdoll = True

                    If Exists(newcar) Then
                        ' Aims where the car is heading by adding half its velocity, then
                        ' multiplies by 3. Forces under 5 are boosted by 1.5, and large ones are
                        ' shrunk by 1.2 until at most 250.
                        force = (newcar.Position - Player.Character.Position + newcar.Velocity / 2) * 3
                        If force.DistanceTo(Vector3.Zero) < 5 Then
                            force = force * 1.5
                        Else
                            While force.DistanceTo(Vector3.Zero) > 250
                                force = force / 1.2
                            End While
                        End If

                        Player.Character.Velocity = force

                        ' Within 30 m the driver is forced through the windscreen and killed. If a
                        ' driver is still seated afterwards, a ped of the same model is spawned 5
                        ' m above, the seated one is deleted, and the new ped is ragdolled, pushed
                        ' and killed.
                        If newcar.Position.DistanceTo(Player.Character.Position) < 30 Then
                            newPed = newcar.GetPedOnSeat(VehicleSeat.Driver)

                            If Exists(newPed) Then
                                Native.Function.Call("SET_PED_FORCE_FLY_THROUGH_WINDSCREEN", newPed)
                                waitEx(500)

                                If Exists(newPed) Then
                                    newPed.Die()
                                End If


                                newPed = newcar.GetPedOnSeat(VehicleSeat.Driver)

                                If Exists(newPed) Then
                                    Dim criarped As Vector3 = newcar.Position
                                    criarped.Z = criarped.Z + 5
                                    myPed = World.CreatePed(newPed.Model, criarped)

                                    newPed.Delete()

                                    Script.Wait(200)

                                    If Exists(myPed) Then
                                        myPed.ForceRagdoll(3000, False)
                                        myPed.ApplyForce(myPed.Position - newcar.Position)
                                        myPed.Die()
                                    End If
                                End If
                            End If

                        End If
                    End If

                    Wait(50)
                End While

                Player.Character.isRagdoll = False
                Player.Character.Invincible = False

                If Exists(newcar) Then
                    ' Any driver still seated is deleted so the seat is free.
                    newPed = newcar.GetPedOnSeat(VehicleSeat.Driver)

                    If Exists(newPed) Then
                        newPed.Delete()
                    End If

                    If bSafeWarpToVehicle Then
                        Player.Character.FreezePosition = True
                        Player.Character.FreezePosition = False
                        Player.Character.isRagdoll = False

                        Script.Wait(50)

                        'enter car
                        Player.Character.Task.ClearAllImmediately()
                        Script.Wait(50)

                        Player.Character.Task.WarpIntoVehicle(newcar, VehicleSeat.Driver)
                    Else
                        Player.Character.WarpIntoVehicle(newcar, VehicleSeat.Driver) 'nace dentro
                    End If

                    ' Nearby peds are ordered out, and those whose PedType is not 2 also flee from
                    ' the player.
                    If Exists(newcar) Then
                        For Each i In World.GetPeds(newcar.Position, 3)
                            If Exists(i) AndAlso i <> Player.Character Then
                                i.Task.LeaveVehicleImmediately(newcar)

                                If i.PedType <> CType(2, PedType) Then
                                    i.Task.FleeFromChar(Player.Character)
                                End If
                            End If
                        Next
                    End If

                    ' Failure is reported only for the direct warp.
                    If Not Player.Character.isInVehicle() And Not bSafeWarpToVehicle Then
                        msg("D'OH!!! Fail", 3000)
                        newcar.PassengersLeaveVehicle(True)
                    End If
                Else
                    msg("Too late to warp, it's gone", 3000)
                End If
            End If

        Catch ex As Exception
            Player.Character.isRagdoll = False
            Player.Character.Invincible = False
            msg("D'OH, an error occurred...", 3000)
        End Try
    End Sub


    ''' <summary>
    ''' Kills the aimed ped with a vehicle. It looks for an on-screen vehicle near the ped, first
    ''' within 20 m and then within 50 m. The vehicle is lifted and spun, then either blown up (when
    ''' the ped was in a car or is gone) or hurled at the ped. With no vehicle nearby, a spawned
    ''' object is dropped from 30 m instead. Returns True whenever a living ped was aimed at, so the
    ''' caller does not fall back to vehicles.
    ''' </summary>
    Private Function ThrowAutoPed()
        Dim alvoPed As Ped = Nothing
        Dim NoMyCarPed As Boolean = False
        Dim myFreeVeh As Vehicle = Nothing
        'find ped
        alvoPed = targetedPed(1, 100, DistTargetPed, False, 0)

        If Exists(alvoPed) AndAlso alvoPed.isAlive Then
            msg("Your ride", 2000)

            ' A candidate must not be used by an earlier throw, not be a helicopter, not be the
            ' ped's own vehicle, and be on screen. The player's own car is not excluded and is
            ' protected below instead.
            For Each i In World.GetVehicles(alvoPed.Position, 20)
                If Exists(i) AndAlso Not i.Metadata.used AndAlso Not i.Model.isHelicopter AndAlso i <> alvoPed.CurrentVehicle AndAlso i.isOnScreen Then
                    myFreeVeh = i
                    Exit For
                Else
                    myFreeVeh = Nothing
                End If
            Next

            ' Widens the search to 50 m only when nothing was found within 20 m.
            If Not Exists(myFreeVeh) Then
                For Each i In World.GetVehicles(alvoPed.Position, 50)
                    If Exists(i) AndAlso Not i.Metadata.used AndAlso Not i.Model.isHelicopter AndAlso i <> alvoPed.CurrentVehicle AndAlso i.isOnScreen Then
                        myFreeVeh = i
                        Exit For
                    Else
                        myFreeVeh = Nothing
                    End If
                Next
            End If


            ' With no vehicle, an object is spawned 30 m above the ped and pushed at the ped's
            ' position plus its velocity.
            If Not Exists(myFreeVeh) AndAlso Exists(alvoPed) Then
                'create an oBj to smash the ped's face
                Dim vecMyObj As Vector3 = alvoPed.Position
                vecMyObj.Z = vecMyObj.Z + 30
                Dim oFakeObj As GTA.Object = World.CreateObject(CType(-70421333, Model), vecMyObj)

                Script.Wait(200)

                If Exists(oFakeObj) AndAlso Exists(alvoPed) Then
                    oFakeObj.ApplyForce(alvoPed.Position - oFakeObj.Position + alvoPed.Velocity)

                    'smash the head
                    While Exists(alvoPed) AndAlso Exists(oFakeObj)
                        ' Starts a fire at the object every 5 ms until it is within 2 m of the
                        ' ground below it, then explodes there and kills the ped. Fires within 100
                        ' m of the object are put out afterwards.
                        If oFakeObj.Position.DistanceTo(oFakeObj.Position.ToGround()) <= 2 Then
                            World.AddExplosion(oFakeObj.Position)
                            alvoPed.Die()
                            Exit While
                        End If
                        World.StartFire(oFakeObj.Position)
                        Script.Wait(5)
                    End While
                    World.ExtinguishFire(oFakeObj.Position, 100)
                End If

                If Exists(oFakeObj) Then
                    oFakeObj.NoLongerNeeded()
                End If

            Else
                If Exists(myFreeVeh) Then

                    ' The player's own car is made undamageable for the show and repaired at the
                    ' end. Any other vehicle is tagged used, so later throws pick a different one.
                    If myFreeVeh = Player.Character.CurrentVehicle Then
                        myFreeVeh.CanBeDamaged = False
                    Else
                        myFreeVeh.Metadata.used = True
                    End If


                    If Exists(alvoPed) Then
                        ' A ped in a vehicle either leaves it or dies with even chance:
                        ' randomNumber(1, 5) gives 1 to 4, and values below 3 mean leave.
                        If alvoPed.isInVehicle Then
                            NoMyCarPed = True

                            If randomNumber(1, 5) < 3 Then
                                alvoPed.LeaveVehicle()
                            Else
                                alvoPed.Die()
                            End If
                        End If
                    End If
                    ' A small explosion, then the same three pushes as ThrowAutoVeh: up 10, a
                    ' spin, then up 2, each about 400 ms apart through waitEx(500).
                    World.AddExplosion(myFreeVeh.Position, 1, 0.001)
                    Script.Wait(100)

                    If myFreeVeh <> Player.Character.CurrentVehicle Then
                        myFreeVeh.PetrolTankHealth = -1
                    End If

                    'smash the wheels

                    myFreeVeh.FreezePosition = False
                    Native.Function.Call("Apply_Force_To_Car", myFreeVeh, True, 0, 0, 10.0F, 0, 0, 0, False, False, False, True)
                    waitEx(500)

                    If Exists(myFreeVeh) Then
                        Native.Function.Call("Apply_Force_To_Car", myFreeVeh, True, 0, 0, 0, 0, 5.0F, 0, False, False, False, True)
                    End If


                    waitEx(500)
                    If Exists(myFreeVeh) Then
                        Native.Function.Call("Apply_Force_To_Car", myFreeVeh, True, 0, 0, 2.0F, 0, 0, 0, False, False, False, True)
                    End If

                    waitEx(500)
                    If Exists(myFreeVeh) Then
                        ' Blast branch, taken when the ped was in a vehicle or no longer exists.
                        If NoMyCarPed OrElse Not Exists(alvoPed) Then
                            If Exists(myFreeVeh) Then
                                myFreeVeh.CanBeDamaged = False

                                Native.Function.Call("BREAK_CAR_DOOR", myFreeVeh, 0, False)
                                Native.Function.Call("BREAK_CAR_DOOR", myFreeVeh, 1, False)
                                Native.Function.Call("BREAK_CAR_DOOR", myFreeVeh, 2, False)
                                Native.Function.Call("BREAK_CAR_DOOR", myFreeVeh, 3, False)
                                Native.Function.Call("BREAK_CAR_DOOR", myFreeVeh, 4, False)
                                Native.Function.Call("BREAK_CAR_DOOR", myFreeVeh, 5, False)

                                ' (100 - d * 100 / 60) / 550 falls from about 0.18 at 0 m to about
                                ' 0.09 at 30 m and 0 at 60 m, and goes negative beyond that. It is
                                ' passed as the explosion's last argument.
                                Dim disttoBomb As Double = myFreeVeh.Position.DistanceTo(Player.Character.Position)

                                disttoBomb = (100 - ((disttoBomb * 100) / 60)) / 550

                                If Exists(alvoPed) Then
                                    If NoMyCarPed Then
                                        alvoPed.isOnFire = True
                                    End If
                                End If

                                World.AddExplosion(myFreeVeh.Position, 2, 1, True, False, disttoBomb)

                                ' Upward push of 30 to 59 plus random secondary components,
                                ' followed by another tank rupture unless it is the player's car.
                                Native.Function.Call("Apply_Force_To_Car", myFreeVeh, True, Convert.ToDouble(randomNumber(1, 2)), Convert.ToDouble(randomNumber(1, 2)), Convert.ToDouble(randomNumber(30, 60)), Convert.ToDouble(randomNumber(5, 10)), _
                                                     Convert.ToDouble(randomNumber(5, 10)), Convert.ToDouble(randomNumber(5, 10)), False, False, False, True)
                                Script.Wait(100)

                                If myFreeVeh <> Player.Character.CurrentVehicle Then
                                    myFreeVeh.PetrolTankHealth = -1
                                End If

                                waitEx(400)
                            End If

                            If Exists(myFreeVeh) And myFreeVeh <> Player.Character.CurrentVehicle Then
                                myFreeVeh.CanBeDamaged = True
                            End If
                        ElseIf Exists(alvoPed) Then
                            Dim legX As Double
                            Dim legY As Double
                            Dim legZ As Double

                            ' Throw branch for a ped on foot. The force is the ped's offset from
                            ' the vehicle times 15 horizontally and 13 vertically, so a ped 10 m
                            ' east of the vehicle gives 150 in X.
                            legX = (myFreeVeh.Position.X - alvoPed.Position.X) * -15
                            legY = (myFreeVeh.Position.Y - alvoPed.Position.Y) * -15
                            legZ = (myFreeVeh.Position.Z - alvoPed.Position.Z) * -13

                            'send the vehicle to the ped...
                            If Exists(myFreeVeh) Then
                                ' The vehicle is wrecked before being thrown.
                                myFreeVeh.Health = -1
                                myFreeVeh.EngineHealth = -1
                                If myFreeVeh <> Player.Character.CurrentVehicle Then
                                    myFreeVeh.PetrolTankHealth = -1
                                End If

                                Native.Function.Call("Apply_Force_To_Car", myFreeVeh, True, legX, legY, legZ, 0, 0.0F, 0.0F, False, False, False, True)
                            Else
                                msg("Too far...", 1000)
                            End If
                        Else
                            msg("Too far...", 1000)
                        End If
                    End If
                Else
                    msg("Too far...", 1000)
                End If

                ' Final cleanup: the player's own car gets engine and tank health back to 1000,
                ' and the chosen vehicle becomes damageable again.
                If Exists(myFreeVeh) Then
                    If myFreeVeh = Player.Character.CurrentVehicle Then
                        myFreeVeh.EngineHealth = 1000
                        myFreeVeh.PetrolTankHealth = 1000
                    End If

                    myFreeVeh.CanBeDamaged = True
                End If
            End If

            Return True
        Else
            Return False
        End If

    End Function

    ''' <summary>
    ''' Lifts, spins and blows up the aimed vehicle, which must be 2 to 200 m away, not the player's
    ''' own and not a helicopter. It uses the same timed sequence as the blast branch of
    ''' ThrowAutoPed and returns True when such a vehicle was aimed at.
    ''' </summary>
    Private Function ThrowAutoVeh()
        Dim alvoVeh As Vehicle = Nothing

        alvoVeh = targetedVehicle(2, 200, DistTargetVehicle, True)
        If Exists(alvoVeh) AndAlso alvoVeh <> Player.Character.CurrentVehicle AndAlso Not alvoVeh.Model.isHelicopter Then

        Else
            alvoVeh = Nothing
        End If

        If Exists(alvoVeh) Then
            msg("Rise and burn", 2000)

            World.AddExplosion(alvoVeh.Position, 1, 0.001)
            Script.Wait(100)

            alvoVeh.PetrolTankHealth = -1

            alvoVeh.FreezePosition = False
            ' Three pushes separated by waitEx(500), about 400 ms each: up 10, a rotation push,
            ' then up 2. Each one is skipped if the vehicle has vanished meanwhile.
            Native.Function.Call("Apply_Force_To_Car", alvoVeh, True, 0, 0, 10.0F, 0, 0, 0, False, False, False, True)
            waitEx(500)

            If Exists(alvoVeh) Then
                Native.Function.Call("Apply_Force_To_Car", alvoVeh, True, 0, 0, 0, 0, 5.0F, 0, False, False, False, True)
            End If

            waitEx(500)
            If Exists(alvoVeh) Then
                Native.Function.Call("Apply_Force_To_Car", alvoVeh, True, 0, 0, 2.0F, 0, 0, 0, False, False, False, True)
            End If

            waitEx(500)
            If Exists(alvoVeh) Then
                ' Undamageable while its doors are broken off and the blast plays, then damageable
                ' again about 400 ms later.
                alvoVeh.CanBeDamaged = False

                Native.Function.Call("BREAK_CAR_DOOR", alvoVeh, 0, False)
                Native.Function.Call("BREAK_CAR_DOOR", alvoVeh, 1, False)
                Native.Function.Call("BREAK_CAR_DOOR", alvoVeh, 2, False)
                Native.Function.Call("BREAK_CAR_DOOR", alvoVeh, 3, False)
                Native.Function.Call("BREAK_CAR_DOOR", alvoVeh, 4, False)
                Native.Function.Call("BREAK_CAR_DOOR", alvoVeh, 5, False)

                Dim disttoBomb As Double = alvoVeh.Position.DistanceTo(Player.Character.Position)

                disttoBomb = (100 - ((disttoBomb * 100) / 60)) / 550

                World.AddExplosion(alvoVeh.Position, 2, 1, True, False, disttoBomb)

                Native.Function.Call("Apply_Force_To_Car", alvoVeh, True, Convert.ToDouble(randomNumber(1, 2)), Convert.ToDouble(randomNumber(1, 2)), Convert.ToDouble(randomNumber(30, 60)), Convert.ToDouble(randomNumber(5, 10)), _
                                     Convert.ToDouble(randomNumber(5, 10)), Convert.ToDouble(randomNumber(5, 10)), False, False, False, True)
                Script.Wait(100)

                alvoVeh.PetrolTankHealth = -1

                waitEx(400)


                If Exists(alvoVeh) Then
                    alvoVeh.CanBeDamaged = True
                End If

            Else
                ' Reached only when the vehicle vanished during the lift.
                msg("Too far...", 1000)
            End If


            Return True
        Else
            Return False
        End If

    End Function

    ''' <summary>
    ''' Brings down an aimed helicopter by ramming it with another vehicle. It takes a living
    ''' vehicle within 60 m that is not the target, not the player's own and not an earlier
    ''' projectile, or spawns one behind the player. The projectile is wrecked, the ped nearest to
    ''' it is killed, and it is lifted for a moment and then driven at the helicopter every 50 ms.
    ''' Returns False only when no helicopter is aimed at.
    ''' </summary>
    Private Function ThrowAutoHeli()
        Dim vehSpawnHeli As Vehicle = Nothing
        Dim AlvoPedLocal As Ped = Nothing
        Dim leg As Vector3

        Dim vehenemy As Vehicle = Nothing
        Dim PreventLoop As Integer = 5
        If Not Exists(vehenemy) Then
            ' The longest reach of the three auto-throws, 300 m, using the helicopter search
            ' radius.
            vehenemy = targetedVehicle(2, 300, DistTargetHelicopter, True)
        End If

        ' Rejects the player's own vehicle and anything that is not a helicopter.
        If Exists(vehenemy) AndAlso (vehenemy = Player.Character.CurrentVehicle OrElse Not vehenemy.Model.isHelicopter) Then
            vehenemy = Nothing
        End If


        If Not Exists(vehenemy) Then
            Return False
        End If

        For Each i In World.GetVehicles(Player.Character.Position, 60)
            If Exists(i) AndAlso i <> vehenemy AndAlso i.isAlive AndAlso i <> Player.Character.CurrentVehicle AndAlso Not i.Metadata.isHeliKiller Then
                vehSpawnHeli = i
                Exit For
            End If
        Next
        If Not Exists(vehSpawnHeli) Then
            ' Spawn point 5 m behind the player, opposite the direction the player faces.
            leg = Player.Character.Direction
            leg.X = leg.X * -5 + Player.Character.Position.X
            leg.Y = leg.Y * -5 + Player.Character.Position.Y
            leg.Z = leg.Z + Player.Character.Position.Z

            vehSpawnHeli = World.CreateVehicle(leg)
        End If
        If Exists(vehSpawnHeli) Then
            ' Tagged so later calls do not pick it again.
            vehSpawnHeli.Metadata.isHeliKiller = True
            msg("Heli down?", 2000)

            vehSpawnHeli.Health = -1
            vehSpawnHeli.EngineHealth = -1
            vehSpawnHeli.PetrolTankHealth = -1

            ' Kills the closest ped within 1 m of the projectile.
            AlvoPedLocal = World.GetClosestPed(vehSpawnHeli.Position, 1)

            If Exists(AlvoPedLocal) Then
                AlvoPedLocal.Die()
            End If

            vehSpawnHeli.FreezePosition = False
            ' Lift of 20, then waitEx(1000), which waits seven 100 ms steps, before a small
            ' explosion.
            Native.Function.Call("Apply_Force_To_Car", vehSpawnHeli, True, 0, 0, 20.0F, 0, 0.0F, 0.0F, False, False, False, True)
            waitEx(1000)

            If Exists(vehSpawnHeli) Then
                World.AddExplosion(vehSpawnHeli.Position, 0, 0.01)
            End If


            If Exists(vehenemy) Then
                ' The loop budget is the distance to the helicopter, lowered by 10 each 50 ms
                ' step, so a helicopter 150 m away gets 15 pushes. If the helicopter is gone, the
                ' start value of 5 allows one pass, which exits at once.
                PreventLoop = CType(vehenemy.Position.DistanceTo(Player.Character.Position), Integer)
            End If
            msg("They have a Helicopter, i have telekinesis", 3000)
            While PreventLoop > 0
                If Not Exists(vehenemy) Then
                    Exit While
                End If

                ' The force is 230 times the current offset and is recomputed each step, so it
                ' follows the moving helicopter.
                leg = vehenemy.Position - vehSpawnHeli.Position
                leg.X = leg.X * 230
                leg.Y = leg.Y * 230
                leg.Z = leg.Z * 230
                Native.Function.Call("Apply_Force_To_Car", vehSpawnHeli, True, leg.X, leg.Y, leg.Z, 0, 0.0F, 0.0F, False, False, False, True)
                PreventLoop -= 10

                Script.Wait(50)
            End While
        End If

        Return True
    End Function


    'Target light for all objects
    Private Function targetedObj(ByVal distMin As Double, ByVal distMax As Double, ByVal dist As Double, Optional ByVal ignoreTaged As Boolean = True)
        ' Marches along the camera direction in half-vector steps. At each sample, the first
        ' existing object within dist of the point, between distMin and distMax from the player
        ' and not tagged ignored is returned; Nothing comes back when the march passes distMax.
        ' Unlike the vehicle and ped searches, it scans one list of all objects fetched up front.
        Dim oObj As GTA.Object = Nothing
        Dim objArray() As GTA.Object = World.GetAllObjects()

        Dim vecProcura As Vector3

        ' Each step is half the camera direction, which sets the spacing between samples.
        vecProcura = Game.CurrentCamera.Direction / 2

        'setup fixes
        If Exists(Player.Character.CurrentVehicle) Then
            ' In a helicopter or more than 3 m above the ground, the ray tilts up by 0.12 per step
            ' and the radius grows by 2; in a ground car other than a bike, it tilts up by 0.02
            ' only.
            If Player.Character.CurrentVehicle.Model.isHelicopter OrElse Player.Character.CurrentVehicle.Position.DistanceTo(Player.Character.CurrentVehicle.Position.ToGround()) > 3 Then
                vecProcura.Z = vecProcura.Z + 0.12
                dist = dist + 2
            ElseIf Not Player.Character.CurrentVehicle.Model.isBike() Then
                vecProcura.Z = vecProcura.Z + 0.02
            End If
        End If

        Dim findOBJ As Vector3
        ' From a vehicle the march starts 7 steps out, past the player's own car.
        If Exists(Player.Character.CurrentVehicle) Then
            findOBJ = Game.CurrentCamera.Position + (vecProcura * 7)
        Else
            findOBJ = Game.CurrentCamera.Position + vecProcura
        End If
        ' incremento is the length of one step and distAtual counts path length from the start, so
        ' the march takes about distMax / incremento samples, such as 400 samples for 200 m with a
        ' 0.5 step.
        Dim incremento As Double = findOBJ.DistanceTo(findOBJ + vecProcura)
        Dim distAtual As Double = incremento
        While distAtual <= distMax
            findOBJ = findOBJ + vecProcura
            distAtual = distAtual + incremento

            For Each i In objArray
                If (Exists(i) AndAlso i.Position.DistanceTo(findOBJ) <= dist AndAlso i.Position.DistanceTo(Player.Character.Position) >= distMin AndAlso i.Position.DistanceTo(Player.Character.Position) <= distMax AndAlso i.Position.DistanceTo(Player.Character.Position) >= distMin) AndAlso (Not ignoreTaged OrElse (ignoreTaged AndAlso Not i.Metadata.ignored)) Then
                    oObj = i
                    Exit For
                End If
            Next

            If Exists(oObj) Then
                Exit While
            End If
        End While

        Return oObj
    End Function


    'Target light for all vehicles
    Private Function targetedVehicle(ByVal distMin As Double, ByVal distMax As Double, ByVal dist As Double, Optional ByVal ignoreTaged As Boolean = True)
        ' Same ray march as targetedObj, but it queries vehicles near each sample and skips the
        ' player's own vehicle. After a miss, the next call replaces the caller's distMax with a
        ' length 50 greater than last time, up to 500, and a hit resets the length to the caller's
        ' distMax. Calls with 200 that keep missing search 200, 250, 300 and so on up to 500.
        Dim veh As Vehicle = Nothing
        Dim vecProcura As Vector3

        If bAchouVeh Then
            TargetedVehAutoIncDist = distMax
        Else
            If TargetedVehAutoIncDist < 500 Then
                TargetedVehAutoIncDist += 50
            End If
            distMax = TargetedVehAutoIncDist
        End If

        vecProcura = Game.CurrentCamera.Direction / 2

        'setup fixes
        If Exists(Player.Character.CurrentVehicle) Then
            If Player.Character.CurrentVehicle.Model.isHelicopter OrElse Player.Character.CurrentVehicle.Position.DistanceTo(Player.Character.CurrentVehicle.Position.ToGround()) > 3 Then
                vecProcura.Z = vecProcura.Z + 0.12
                dist = dist + 2
            ElseIf Not Player.Character.CurrentVehicle.Model.isBike() Then
                vecProcura.Z = vecProcura.Z + 0.02
            End If
        End If

        Dim findVeh As Vector3
        If Exists(Player.Character.CurrentVehicle) Then
            findVeh = Game.CurrentCamera.Position + (vecProcura * 7)
        Else
            findVeh = Game.CurrentCamera.Position + vecProcura
        End If
        Dim incremento As Double = findVeh.DistanceTo(findVeh + vecProcura)
        Dim distAtual As Double = incremento
        While distAtual <= distMax
            findVeh = findVeh + vecProcura
            distAtual = distAtual + incremento

            ' Takes the vehicles within dist of the sample point; the first acceptable one wins.
            For Each i In World.GetVehicles(findVeh, dist)
                If Not Exists(i) OrElse i = Player.Character.CurrentVehicle Then
                    Continue For
                End If

                If (Not ignoreTaged OrElse (ignoreTaged AndAlso Not i.Metadata.ignore)) AndAlso i.Position.DistanceTo(Player.Character.Position) >= distMin Then
                Else
                    Continue For
                End If

                veh = i
                Exit For
            Next

            If Exists(veh) Then
                Exit While
            End If
        End While

        bAchouVeh = Exists(veh)

        Return veh
    End Function


    'Target light for all peds
    Private Function targetedPed(ByVal distMin As Double, ByVal distMax As Double, ByVal dist As Double, ByVal inCarToo As Boolean, ByVal mode As Integer, Optional ByVal aliveOnly As Boolean = True, Optional ByVal ignoreTaged As Boolean = True)
        ' Same ray march, querying peds near each sample. A ped qualifies when it is not the
        ' player, is at least distMin away, is on foot unless inCarToo is set, is alive unless
        ' aliveOnly is False, and is not tagged ignore. When mode is not 0, the player must also
        ' be targeting it.
        Dim foundPed As Ped = Nothing
        Dim vecProcura As Vector3

        vecProcura = Game.CurrentCamera.Direction / 2

        'setup fixes
        If Exists(Player.Character.CurrentVehicle) Then
            If Player.Character.CurrentVehicle.Model.isHelicopter OrElse Player.Character.CurrentVehicle.Position.DistanceTo(Player.Character.CurrentVehicle.Position.ToGround()) > 3 Then
                vecProcura.Z = vecProcura.Z + 0.12
                dist = dist + 2
            ElseIf Not Player.Character.CurrentVehicle.Model.isBike() Then
                vecProcura.Z = vecProcura.Z + 0.02
            End If
        End If

        Dim findPed As Vector3
        If Exists(Player.Character.CurrentVehicle) Then
            findPed = Game.CurrentCamera.Position + (vecProcura * 7)
        Else
            findPed = Game.CurrentCamera.Position + vecProcura
        End If
        Dim incremento As Double = findPed.DistanceTo(findPed + vecProcura)
        Dim distAtual As Double = incremento
        While distAtual <= distMax
            findPed = findPed + vecProcura
            distAtual = distAtual + incremento

            For Each i In World.GetPeds(findPed, dist)
                If Not Exists(i) OrElse i = Player.Character Then
                    Continue For
                End If


                If (inCarToo OrElse Not i.isInVehicle()) AndAlso i.Position.DistanceTo(Player.Character.Position) >= distMin AndAlso (mode = 0 OrElse Player.isTargetting(i)) AndAlso (Not aliveOnly OrElse (aliveOnly AndAlso i.isAlive)) AndAlso (Not ignoreTaged OrElse (ignoreTaged AndAlso Not i.Metadata.ignore)) Then
                Else
                    Continue For
                End If

                foundPed = i
                Exit For
            Next

            If Exists(foundPed) Then
                Exit While
            End If
        End While

        Return foundPed
    End Function

    'from vehicle or foot
    Private Function WarpToGround(ByVal distMin As Double, ByVal distMax As Double, ByVal dist As Double)
        ' Marches along the camera ray for a surface point that is within 1 m of the ground, more
        ' than 10 m from the player, and over ground higher than 1. In preview mode it only places
        ' the marker there. Otherwise it launches the player or the car upward, flies them to a
        ' spot slightly past the hit and 2 m above it, then settles the final position. Returns
        ' True at the first hit and False if none is found within distMax.
        bTelToWaypoint = False


        Dim vecProcura As Vector3
        vecProcura = Game.CurrentCamera.Direction / 2

        'setup fixes
        If Exists(Player.Character.CurrentVehicle) Then
            If Player.Character.CurrentVehicle.Model.isHelicopter OrElse Player.Character.CurrentVehicle.Position.DistanceTo(Player.Character.CurrentVehicle.Position.ToGround()) > 3 Then
                vecProcura.Z = vecProcura.Z + 0.12
                dist = dist + 2
            ElseIf Not Player.Character.CurrentVehicle.Model.isBike() Then
                vecProcura.Z = vecProcura.Z + 0.02
            End If
        End If


        Dim vec_findHoleWarp As Vector3
        If Exists(Player.Character.CurrentVehicle) Then
            vec_findHoleWarp = Game.CurrentCamera.Position + (vecProcura * 7)
        Else
            vec_findHoleWarp = Game.CurrentCamera.Position + vecProcura
        End If

        'go to direction creating waypoint
        vec_findHoleWarp = Game.CurrentCamera.Position + vecProcura
        ' The march ends once the sample is distMax from the player.
        Dim findHole As Vector3 = vec_findHoleWarp
        While findHole.DistanceTo(Player.Character.Position) < distMax

            findHole = findHole + vecProcura

            ' A sample counts as a hit only when all three conditions hold; samples within 10 m of
            ' the player are skipped even if they touch ground.
            If findHole.DistanceTo(World.GetGroundPosition(findHole, CType(4, GroundType))) < 1.0 AndAlso findHole.DistanceTo(Player.Character.Position) > 10 AndAlso World.GetGroundZ(findHole) > 1.0 Then
                If bPreviewWarpPos Then
                    chkWarp.Position = findHole
                    chkWarp.Visible = True

                    ' The marker is drawn larger beyond 200 m.
                    If findHole.DistanceTo(Player.Character.Position) > 200 Then
                        chkWarp.Diameter = 4
                    Else
                        chkWarp.Diameter = 2
                    End If
                Else
                    Dim disTulocation As Integer
                    If Exists(Player.Character.CurrentVehicle) Then
                        ' The landing point moves further along the ray horizontally, by four step
                        ' lengths from a vehicle and two on foot, and is raised 2 m.
                        vecProcura = vecProcura * 4
                    Else
                        vecProcura = vecProcura * 2
                    End If

                    findHole.X = findHole.X + vecProcura.X
                    findHole.Y = findHole.Y + vecProcura.Y

                    findHole.Z = findHole.Z + 2

                    disTulocation = 0
                    Player.Character.Invincible = True

                    Player.Character.FreezePosition = False
                    If Exists(Player.Character.CurrentVehicle) Then
                        Player.Character.CurrentVehicle.FreezePosition = False
                    End If

                    If Exists(Player.Character.CurrentVehicle) Then
                        Player.Character.CurrentVehicle.CanBeDamaged = False
                    End If

                    msg("''myWarp'' to anywhere", 5000)

                    Dim leg As Vector3

                    'GTA IV not respond as well as GTA V for Apply_Force_To_Ped

                    leg.X = 0
                    leg.Y = 0
                    leg.Z = 10

                    ' Initial lift: a velocity of 10 straight up.
                    If Player.Character.isInVehicle() Then
                        Player.Character.CurrentVehicle.Velocity = leg
                        waitEx(1000)
                    Else
                        ' The jump animation plays only when the player is not already ragdolled.
                        If Not Player.Character.isRagdoll Then
                            Player.Character.Animation.Play(animSetJump_Std, "jump_on_spot", 10, CType(1, AnimationFlags))

                            If GTAIVVersion Then
                                waitEx(800)
                            Else
                                waitEx(200)
                                'fly away my dog
                                Native.Function.Call("Apply_Force_To_Ped", Player.Character, True, 0, 0, 7.0F, 0, 0, 0, False, False, False, True)

                                waitEx(200)
                            End If

                        End If

                        Player.Character.Velocity = leg
                    End If

                    ' Ragdoll for up to 10 s, so the velocity set in the loop carries the body.
                    Player.Character.ForceRagdoll(10000, True)

                    Dim distLocateAtual As Integer = 10000

                    ' The flight loop runs every 100 ms. It ends within 1 m of the target, when
                    ' the distance starts growing, or when disTulocation reaches 10000 at 120 per
                    ' step, which is after 84 steps.
                    While Player.Character.Position.DistanceTo(findHole) >= 1 AndAlso disTulocation < 10000
                        If distLocateAtual < Player.Character.Position.DistanceTo(findHole) Then
                            Exit While
                        End If

                        distLocateAtual = Player.Character.Position.DistanceTo(findHole)

                        If Player.Character.isInVehicle() Then
                            ' A car is pushed by the raw offset. On foot, the velocity is five
                            ' times the offset, boosted by 1.5 when under 5 and otherwise shrunk
                            ' to at most 250.
                            Player.Character.CurrentVehicle.ApplyForce(findHole - Player.Character.Position)
                        Else
                            leg = (findHole - Player.Character.Position) * 5
                            If leg.DistanceTo(Vector3.Zero) < 5 Then
                                leg = leg * 1.5
                            Else
                                While leg.DistanceTo(Vector3.Zero) > 250
                                    leg = leg / 1.2
                                End While
                            End If

                            Player.Character.Velocity = leg

                        End If


                        disTulocation += 120
                        Player.Character.isRagdoll = True
                        Script.Wait(100)

                    End While

                    ' Landing: a car near the point is stopped and pressed down, otherwise moved
                    ' onto it. On foot, within 2 m the velocity is zeroed, otherwise the position
                    ' is set.
                    If Exists(Player.Character.CurrentVehicle) Then
                        If Player.Character.CurrentVehicle.Position.DistanceTo2D(findHole + vecProcura) < 5 Then
                            Player.Character.CurrentVehicle.FreezePosition = True
                            Player.Character.CurrentVehicle.FreezePosition = False
                            Player.Character.CurrentVehicle.ApplyForce(Vector3.RelativeBottom)
                        Else
                            Player.Character.CurrentVehicle.Position = findHole
                        End If
                    Else
                        If Player.Character.Position.DistanceTo(findHole) < 2 Then
                            Player.Character.Velocity = Vector3.Zero
                        Else
                            Player.Character.Position = findHole
                        End If
                    End If

                    chkWarp.Visible = False
                    Player.Character.isRagdoll = False
                    Player.Character.Invincible = False
                    If Exists(Player.Character.CurrentVehicle) Then
                        Player.Character.CurrentVehicle.CanBeDamaged = True
                    End If
                End If

                Return True
            Else
                ' Each miss hides the marker, so it disappears when no sample hits the ground.
                chkWarp.Visible = False
            End If
        End While

        Return False
    End Function

    ''' <summary>
    ''' Runs each tick. While aim is held in a helicopter or a vehicle more than 3 m up, it marches
    ''' the camera ray, tilted 0.12 per step, up to 250 m. The marker is shown 1 m below the first
    ''' sample that is near either of two ground queries. It only shows the marker; key releases
    ''' hide it.
    ''' </summary>
    Private Sub targetedFloor()
        If GTA.Game.isKeyPressed(keyAim) Then
            If Exists(Player.Character.CurrentVehicle) Then
                If Player.Character.CurrentVehicle.Model.isHelicopter OrElse Player.Character.CurrentVehicle.Position.DistanceTo(Player.Character.CurrentVehicle.Position.ToGround()) > 3 Then
                    'Definindo valor inicial Aim Point
                    Dim vecProcura As Vector3
                    vecProcura = Game.CurrentCamera.Direction / 2

                    vecProcura.Z = vecProcura.Z + 0.12

                    'go to direction creating waypoint
                    Dim findHole As Vector3 = Game.CurrentCamera.Position + vecProcura
                    While findHole.DistanceTo(Player.Character.Position) < 250
                        findHole = findHole + vecProcura

                        If findHole.DistanceTo(World.GetGroundPosition(findHole, CType(3, GroundType))) < 1.0 OrElse findHole.DistanceTo(World.GetGroundPosition(findHole, CType(4, GroundType))) < 1.0 Then
                            findHole.Z = findHole.Z - 1
                            chkWarp.Position = findHole
                            chkWarp.Visible = True
                            Exit While
                        End If
                    End While
                End If

            End If
        End If
    End Sub

    ''' <summary>
    ''' The per-tick driver, also called by waitEx during long powers. Each tick runs the floor
    ''' marker, slow motion, warp preview, throwing, keeping floated peds and vehicles aloft, the
    ''' waypoint pre-lift, healing and nitro, in that order. Exceptions from ThrowThings are
    ''' swallowed so the rest of the tick still runs.
    ''' </summary>
    Private Sub Geral_Tick(ByVal sender As Object, ByVal e As EventArgs) Handles MyBase.Tick

        If Not SOn Then
            Exit Sub
        End If


        targetedFloor()

        If GTA.Game.isKeyPressed(keySlowMotion) Then
            ' Slow motion lasts only while the key is held; any tick without it resets the time
            ' scale to 1.
            GTA.Game.TimeScale = 0.3
            msg("Hey, slow down...", 500)
        Else
            GTA.Game.TimeScale = 1
        End If

        ' Preview-only call, which moves the marker without warping.
        If bPreviewWarpPos Then
            WarpToGround(1, 1000, 1)
        End If


        'throw floating ped/veh
        Try
            If GTA.Game.isKeyPressed(hkThrowFloatThings) And GTA.Game.isKeyPressed(keyAim) Then
                ThrowThings()
            End If
        Catch
        End Try


        'Ped float
        Dim alvoPed As Ped
        ' Only entries still tagged float are driven. Replaced and thrown peds keep their slot
        ' until it is overwritten, but they are skipped.
        For Each alvoPed In pedFloatArray
            If Exists(alvoPed) AndAlso alvoPed.Metadata.float Then
                Dim leg As Vector3
                Dim objPos As Vector3
                If bFloatThingsFollowPl Then


                    ' A unit vector toward the player, times 1.5.
                    leg = (Player.Character.Position - alvoPed.Position) / alvoPed.Position.DistanceTo(Player.Character.Position)
                    leg = leg * 1.5

                    'ground pos
                    objPos = Player.Character.Position.ToGround()

                    ' objPos combines the ground height under the player with the ped's X and Y,
                    ' giving a point directly below the ped at the player's ground level.
                    objPos.X = alvoPed.Position.ToGround().X
                    objPos.Y = alvoPed.Position.ToGround().Y

                    ' Lift depends on the ped's height above that point: under 10 m adds 3, under
                    ' 15 m adds 1.2, and higher only keeps a minimum upward part. A ped 8 m up
                    ' gets leg.Z + 3.
                    If alvoPed.Position.DistanceTo(objPos) < 10 Then
                        leg.Z = leg.Z + 3
                    ElseIf alvoPed.Position.DistanceTo(objPos) < 15 Then
                        leg.Z = leg.Z + 1.2
                    Else
                        If leg.Z < 0 Then
                            leg.Z = 1.1
                        ElseIf alvoPed.Position.Z < Player.Character.Position.Z Then
                            leg.Z = 1.2
                        End If
                    End If


                Else
                    ' Hover mode steers toward the stored hover point; only the vertical part is
                    ' used below.
                    leg = (CType(alvoPed.Metadata.pos, Vector3) - alvoPed.Position) / 2

                End If

                ' Ragdoll is forced on every tick. From the second tick on, a living ped that is
                ' still not ragdolled is killed.
                alvoPed.isRagdoll = True
                If Not alvoPed.Metadata.ragDoll Then
                    alvoPed.Metadata.ragDoll = True
                Else
                    If Not alvoPed.isRagdoll And alvoPed.isAlive Then
                        'no ragdoll?
                        alvoPed.Die()
                    End If
                End If

                If bFloatThingsFollowPl Then
                    ' The flag is set within 30 m horizontally and used under 10 m in the same
                    ' tick. The stop-and-nudge therefore repeats on every tick while the ped is
                    ' that close.
                    If alvoPed.Position.DistanceTo2D(Player.Character.Position) <= 30 AndAlso Not alvoPed.Metadata.freezewhenclose Then
                        alvoPed.Metadata.freezewhenclose = True
                    End If

                    'free when close
                    If alvoPed.Metadata.freezewhenclose AndAlso alvoPed.Position.DistanceTo2D(Player.Character.Position) < 10 Then
                        alvoPed.Metadata.freezewhenclose = False

                        alvoPed.FreezePosition = True
                        alvoPed.FreezePosition = False
                        alvoPed.ApplyForce(Vector3.RelativeTop)

                    End If

                    ' The horizontal force is halved and the vertical force kept.
                    Native.Function.Call("Apply_Force_To_Ped", alvoPed, True, leg.X / 2, leg.Y / 2, leg.Z, 0, 0, 0, False, False, False, True)

                    ' A ped more than 3 m above the player and over 20 m from objPos also gets a
                    ' pull of 1/100 of its offset toward the player.
                    If alvoPed.Position.Z - Player.Character.Position.Z > 3 Then
                        If alvoPed.Position.DistanceTo(objPos) > 20 Then
                            alvoPed.ApplyForce((Player.Character.Position - alvoPed.Position) / 100)
                        End If
                    End If
                Else
                    ' Hover-mode lift: negative values become 1 and values over 2 become 1.5, so
                    ' the push is always upward.
                    If leg.Z < 0 Then
                        leg.Z = 1
                    ElseIf leg.Z > 2 Then
                        leg.Z = 1.5
                    End If

                    Native.Function.Call("Apply_Force_To_Ped", alvoPed, True, 0, 0, leg.Z, 0, 0, 0, False, False, False, True)
                End If


            End If
        Next


        Dim alvoVeh As Vehicle
        ' Vehicles follow the same pattern as peds, with their own heights and forces.
        For Each alvoVeh In vehFloatArray
            If Exists(alvoVeh) AndAlso alvoVeh.Metadata.float Then
                Dim leg As Vector3

                If bFloatThingsFollowPl Then
                    ' The target point is 5 m above the player, and the force is one twentieth of
                    ' the offset, so a vehicle 100 m away gets 5.
                    leg = Player.Character.Position
                    leg.Z = leg.Z + 5
                    leg = (leg - alvoVeh.Position) / 20

                    Dim objPos As Vector3
                    ' The reference height is 15 m above the player's ground, or above the
                    ' player's own position when flying a helicopter.
                    If Exists(Player.Character.CurrentVehicle) AndAlso Player.Character.CurrentVehicle.Model.isHelicopter Then
                        objPos = Player.Character.Position
                    Else
                        objPos = Player.Character.Position.ToGround()
                    End If

                    objPos.Z = objPos.Z + 15

                    objPos.X = alvoVeh.Position.ToGround().X
                    objPos.Y = alvoVeh.Position.ToGround().Y

                    ' A vehicle between 3 m below and 4 m above the player is stopped, nudged up
                    ' and given lift 5, which keeps it off the player's level. Below the reference
                    ' height the lift is 2; otherwise only a downward value is replaced by 1.
                    If alvoVeh.Position.Z - Player.Character.Position.Z < 4 AndAlso alvoVeh.Position.Z - Player.Character.Position.Z > -3 Then
                        alvoVeh.FreezePosition = True
                        alvoVeh.FreezePosition = False
                        alvoVeh.ApplyForce(Vector3.RelativeTop)

                        leg.Z = 5
                    ElseIf alvoVeh.Position.Z < objPos.Z Then
                        leg.Z = 2
                    ElseIf leg.Z < 0 Then
                        leg.Z = 1
                    End If

                    ' Same set-and-use scheme as for peds, with 20 m and 10 m. Close vehicles get
                    ' a push of -15 along their own direction.
                    If alvoVeh.Position.DistanceTo2D(Player.Character.Position) <= 20 AndAlso Not alvoVeh.Metadata.freezewhenclose Then
                        alvoVeh.Metadata.freezewhenclose = True
                    End If

                    If alvoVeh.Metadata.freezewhenclose AndAlso alvoVeh.Position.DistanceTo2D(Player.Character.Position) < 10 Then
                        alvoVeh.Metadata.freezewhenclose = False
                        alvoVeh.ApplyForceRelative(alvoVeh.Direction * -15)
                    End If

                    Native.Function.Call("Apply_Force_To_Car", alvoVeh, True, leg.X, leg.Y, leg.Z, 0.1, 0, 0, False, False, False, True)

                    leg = Player.Character.Position
                    leg.Z = leg.Z + 5
                    If alvoVeh.Position.Z - leg.Z > 3 Then
                        If alvoVeh.Position.DistanceTo(objPos) > 30 Then
                            alvoVeh.ApplyForce((Player.Character.Position - alvoVeh.Position) / 100)
                        End If
                    End If
                Else
                    ' Hover mode uses one sixth of the rise still needed to the stored point and
                    ' never pushes down.
                    leg = (CType(alvoVeh.Metadata.pos, Vector3) - alvoVeh.Position) / 6
                    If leg.Z < 0 Then
                        leg.Z = 0
                    End If

                    Native.Function.Call("Apply_Force_To_Car", alvoVeh, True, 0, 0, leg.Z, 0.1, 0, 0, False, False, False, True)
                End If

                ' In both modes the stored hover point climbs 0.1 per tick until its height passes
                ' 40, about 1 m per second at the 100 ms tick. The point keeps rising in follow
                ' mode as well, so switching to hover mode later uses the raised point.
                If alvoVeh.Metadata.pos.z < 40 Then
                    leg = alvoVeh.Metadata.pos
                    leg.Z = leg.Z + 0.1

                    alvoVeh.Metadata.pos = leg
                End If

            End If
        Next


        'Warp to waypoint
        If GTA.Game.isKeyPressed(hkWarpWaypoint) And Exists(Game.GetWaypoint()) And Not GTA.Game.isKeyPressed(keyAim) Then

            ' Pre-lift while the waypoint key is held without aim and a waypoint exists. A car
            ' gets an upward push of 15 each tick. On foot, the player is ragdolled, made
            ' invincible and pushed along the camera, and the freeze tag records this. The flight
            ' itself starts on key-up in telToWayPoint.
            If Exists(Player.Character.CurrentVehicle) Then
                Native.Function.Call("Apply_Force_To_Car", Player.Character.CurrentVehicle, True, 0, 0, 15.0F, 0, 0, 0, False, False, False, True)
            Else
                Player.Character.isRagdoll = True

                Player.Character.Invincible = True

                Player.Character.ApplyForce(Game.CurrentCamera.Direction * 10)

                If Not Player.Character.Metadata.freeze Then
                    Player.Character.Metadata.freeze = True
                End If
            End If
        Else
            ' Once the key is let go, a single freeze toggle stops the on-foot pre-lift and the
            ' tag is cleared.
            If Player.Character.Metadata.freeze Then
                Player.Character.Metadata.freeze = False

                Player.Character.FreezePosition = True
                Player.Character.FreezePosition = False

            End If

        End If


        HealthAndArmorRegeneration()
        Nitro()

    End Sub

    ''' <summary>
    ''' Adds 1 health and 1 armor per tick while either is below 100, about 10 points a second at
    ''' the 100 ms interval.
    ''' </summary>
    Private Sub HealthAndArmorRegeneration()
        If bAutoHeal Then
            If Player.Character.Health < 100 Then
                Player.Character.Health += 1
            End If

            If Player.Character.Armor < 100 Then
                Player.Character.Armor += 1
            End If
        End If

    End Sub

    ''' <summary>
    ''' Each tick while a nitro key is held, aim is not held and the vehicle is on all wheels,
    ''' pushes the vehicle along its own velocity by one sixth; a car moving at 30 along X gets 5 in
    ''' X. Cars react to either key, with a -0.2 rotation part. Bikes and boats need the boat/bike
    ''' key, bikes with no rotation part and boats with -1.0. Exceptions are swallowed.
    ''' </summary>
    Private Sub Nitro()
        Try
            If Player.Character.isInVehicle() Then
                'nitro
                If GTA.Game.isKeyPressed(keyNitro) OrElse GTA.Game.isKeyPressed(keyNitroBoatBike) Then

                    If Not GTA.Game.isKeyPressed(keyAim) AndAlso Player.Character.CurrentVehicle.isOnAllWheels Then
                        If Not Player.Character.CurrentVehicle.Model.isBike AndAlso Not Player.Character.CurrentVehicle.Model.isBoat() Then
                            Native.Function.Call("Apply_Force_To_car", Player.Character.CurrentVehicle, True, Player.Character.CurrentVehicle.Velocity.X / 6, Player.Character.CurrentVehicle.Velocity.Y / 6, 0, 0, 0, -0.2, False, False, False, True)
                        ElseIf Not GTA.Game.isKeyPressed(keyNitroBoatBike) Then
                            Exit Sub
                        Else
                            If Player.Character.CurrentVehicle.Model.isBike Then
                                Native.Function.Call("Apply_Force_To_car", Player.Character.CurrentVehicle, True, Player.Character.CurrentVehicle.Velocity.X / 6, Player.Character.CurrentVehicle.Velocity.Y / 6, 0, 0, 0, 0, False, False, False, True)
                            Else
                                Native.Function.Call("Apply_Force_To_car", Player.Character.CurrentVehicle, True, Player.Character.CurrentVehicle.Velocity.X / 6, Player.Character.CurrentVehicle.Velocity.Y / 6, 0, 0, 0, -1.0, False, False, False, True)
                            End If
                        End If
                        msg("Supernatural Nitro? Yeah", 250)
                    End If
                End If
            End If


        Catch
        End Try

    End Sub

    ''' <summary>
    ''' Draws the help text at fixed screen offsets on each frame while help is toggled on. The
    ''' lines describe the six skill keys in their default order.
    ''' </summary>
    Private Sub Draw(ByVal sender As Object, ByVal g As GraphicsEventArgs) Handles MyBase.PerFrameDrawing

        If Not SOn Then
            Exit Sub
        End If

        If bShowHelp Then
            g.Graphics.DrawText("Hold Aim key and press the skill key...", 10, 10)
            g.Graphics.DrawText("  Skill Key 1: Throw targeted ped/vehicle automatically", 10, 40)
            g.Graphics.DrawText("  Skill Key 2: Put ped/vehicle to float", 10, 65)
            g.Graphics.DrawText("  Skill Key 3: Throw floating things into a target", 10, 90)
            g.Graphics.DrawText("  Skill Key 4: Warp into targeted vehicle", 10, 115)
            g.Graphics.DrawText("  Skill Key 5: Hold to see the target, release to warp to targeted floor/ceil/whatever", 10, 140)
            g.Graphics.DrawText("  *Skill Key 6: Warp to waypoint, this don't need the Aim key pressed", 10, 165)
            g.Graphics.DrawText("To switch the float mode press Tab", 10, 200)
        End If

    End Sub

End Class
