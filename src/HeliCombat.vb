' Adds armed helicopters to the game. On each tick, general_tick runs the player's configured
' heli: cabin cannon, mini rockets, homing rockets, flares, extra and gunner cameras, and night or
' thermal vision. It also runs enemyTick for the helicopters that searchForEnemies turns into
' attackers while the player is wanted. Heli layouts come from heli_*.ini files, which
' loadHelicopters reads into HeliList. Entering a vehicle of a listed model makes setHeli bind
' that entry to the vehicle and attach rocket objects, taken from idleRockets and idleMiniRockets
' where possible; leaving the vehicle returns them to those pools. Nothing else runs until the
' timeWaitLoad countdown ends and loadAux has made the helper camera and objects and loaded the
' textures, settings and hotkeys. The heliedit console command plus keyDown form an editor whose
' changes saveHelicopters writes back, and GraphicsEventHandler draws the HUD each frame from the
' state the tick leaves.
Imports System.Text
Imports GTA
Imports GTA.Native
Imports System.Media
Imports System.IO
Imports System.Drawing
Imports System.Windows.Forms
Imports XnaInput = Microsoft.Xna.Framework.Input  'controller pad

''' <summary>
''' The game drives this script through its handlers: general_tick on each Tick, keyDown,
''' console_CMD and GraphicsEventHandler. All of them read and write the fields below, so a value
''' one handler sets is what the next handler sees.
''' </summary>
Public Class HeliCombat
    Inherits Script

#Region "General script variables"

    ''' <summary>
    ''' Screen size used only to scale the HUD. loadAux reads it from the settings but replaces it
    ''' with the game resolution unless bForceCustomResolution is set.
    ''' </summary>
    Dim myWidth As Int16                    'normal user resolution
    Dim myHeight As Int16
    Dim bForceCustomResolution As Boolean = False

    ''' <summary>
    ''' Key codes loaded in loadAux from the HotKeys section of the settings. keyDown compares e.Key
    ''' with them and general_tick polls some of them with Game.isKeyPressed, so a key bound to two
    ''' actions sets off both.
    ''' </summary>
    Dim hkShoot As Integer                  'general shoot hotkey
    Dim hkSwitchGun As Integer              'switch gun
    Dim hkSwitchCam As Integer              'switch cameras
    Dim hkShootCannon As Integer
    Dim hkShootHellFire As Integer
    Dim hkShootRocket As Integer
    Dim hkReleaseFlares As Integer
    Dim hkSwitchGunnerCamMode As Integer
    Dim hkShowSpawnMenu As Integer
    Dim hkSwitchNightVisionMode As Integer
    ''' <summary>
    ''' Shared so that Rocket.fly, a nested class holding no reference to the script, can add the
    ''' static objects that stand in for trains caught in a blast. general_tick pushes each one when
    ''' its timeWaitPush runs out and drops entries whose object is gone.
    ''' </summary>
    Shared fakeTrainList As New List(Of fakeTrain)
    ''' <summary>
    ''' Attach point used for every flare: 1.5 below the vehicle's origin.
    ''' </summary>
    Shared flareOffset As Vector3 = Vector3.WorldDown * 1.5F
    ''' <summary>
    ''' Countdown set to 2000 when flares are released. Rocket.fly lets enemy rockets switch to a
    ''' flare only while it is above 1000. general_tick stops the flare trails below 200 and
    ''' reattaches the flares at 0. A new release is refused until the countdown is back at 0 or
    ''' below.
    ''' </summary>
    Shared flaresReleasedTime As Double = 0

    ''' <summary>
    ''' Night vision state. The arrays hold the last world scan, and the lists hold one light holder
    ''' per marked ped or vehicle. switchNVMode cycles NVMode through 0 night vision, 1 thermal and
    ''' 2 off, and NVTick makes no new holders in mode 2.
    ''' </summary>
    Dim NVFoundPed() As Ped
    Dim NVPedList As New List(Of NVPed)
    Dim NVFoundVeh() As Vehicle
    Dim NVVehList As New List(Of NVVeh)
    Dim timeWaitRefreshNV As Double = 0
    Dim NVMode As Int16 = 0
    ''' <summary>
    ''' Settings that let enemy helis also fire rockets or cannon at a player who is on foot or in a
    ''' vehicle that is not the bound heli. EnemyTimeWaitShootRocket is the per-heli cooldown after
    ''' each enemy rocket.
    ''' </summary>
    Dim EnemyShootRocketOnCar As Boolean = True
    Dim EnemyShootCannonOnCar As Boolean = True
    Dim EnemyTimeWaitShootRocket As Double = 0
    ''' <summary>
    ''' timeSetNoExplode repeats the no-explode setting on the player's vehicle every 300 while
    ''' enemies are tracked. timeRestoreExplodProof counts down from 5000 after an enemy rocket made
    ''' the vehicle explosion proof, and clears the proofing when it ends.
    ''' </summary>
    Dim timeSetNoExplode As Double = 0
    Dim timeRestoreExplodProof As Double = 0

    ''' <summary>
    ''' Set in loadAux as the resolution divided by the 1680x1050 layout that all HUD coordinates
    ''' are written for. At 1920x1080 the two factors are about 1.143 and 1.029.
    ''' </summary>
    Dim width_Coef As Double    'coefficient to transform coordinates on diferent resolutions
    Dim height_Coef As Double   'coefficient to transform coordinates on diferent resolutions

    ''' <summary>
    ''' Editor state. selectedItem picks the row: 0 model name, 1 display name, 2 enemy flag, 3
    ''' cameras, 4 cannons, 5 mini rocket settings, 6 rockets. editItem picks the element in that
    ''' row's list, and maxEditItem holds that list's count.
    ''' </summary>
    Dim bEditMode As Boolean = False
    Dim editItem As Int16 = 0
    Dim selectedItem As Int16 = 0
    Dim maxEditItem As Int16 = 0
    ''' <summary>
    ''' bShowSpawnMenu is toggled by its hotkey. SM_Item is the highlighted index into HeliList, and
    ''' it wraps at both ends.
    ''' </summary>
    Dim bShowSpawnMenu As Boolean
    Dim SM_Item As Int16 = 0
    Shared flaresList As New List(Of Flares)
    ''' <summary>
    ''' Sound id for the lock-on beep on a helicopter target. A value of 0 or below means no id is
    ''' held, so newSoundId fetches a fresh one.
    ''' </summary>
    Shared idSndBeepWarning As Integer = -1

    Dim iniFile As String

    ''' <summary>
    ''' Startup delay. general_tick counts it down before calling loadAux, and keyDown ignores every
    ''' key until it is 0 or below. 500 lasts 50 ticks at 25 FPS.
    ''' </summary>
    Dim timeWaitLoad As Double = 500        'waiting an time before start script
    ''' <summary>
    ''' Rocket lock-on state. The candidate array is refreshed every 350. actualTarget is chosen
    ''' from it each tick and passed to shootRocket; it stays Nothing until timeLockingRocket
    ''' reaches 250.
    ''' </summary>
    Dim possibleTargetsList() As Vehicle = Nothing
    Dim timeSearchTargets As Double = 0
    Dim actualTarget As Vehicle = Nothing   'rocket target
    ''' <summary>
    ''' Shared random source for flare directions and gunner spread, seeded from the current
    ''' millisecond.
    ''' </summary>
    Shared TRandom As New Random(System.DateTime.Now.Millisecond)
    ''' <summary>
    ''' Set by Rocket.fly when a blast throws peds, or pushes cars for the player's own rockets.
    ''' general_tick reads and clears it on its next pass and raises the wanted level one step.
    ''' </summary>
    Shared bIncreaseWanted As Boolean = False 'auxiliar var to increase the wantedLevel

    ''' <summary>
    ''' timeLockingRocket counts up to 250 while the same vehicle stays targeted. bDrawTargetHUD
    ''' flips each tick during that time so the marker blinks, and stays on once the lock holds.
    ''' </summary>
    Dim timeLockingRocket As Double = 0
    Dim bDrawTargetHUD As Boolean = False
    ''' <summary>
    ''' Hidden object without collision. general_tick and drawTargetedHUD put it on the current
    ''' camera with the camera's rotation, so GetOffsetPosition on it gives camera-relative up, left
    ''' and right steps.
    ''' </summary>
    Dim camObjectAux As GTA.Object
    ''' <summary>
    ''' 0 is the game's own camera; a value k above 0 uses myHeli.cameras(k - 1) through camAux.
    ''' With N cameras, mode N - 1 is the first gunner mode and mode N the last. Night vision works
    ''' only in mode N, and shootGun fires only below N - 1.
    ''' </summary>
    Dim camMode As Int16 = 0
    Dim camAux As Camera
    Dim camEaseRotation As Vector3
    ''' <summary>
    ''' Set by enemyTick while an enemy rocket is homing. GraphicsEventHandler draws the alarm once
    ''' and clears the flag, so it shows only as long as enemyTick keeps setting it.
    ''' </summary>
    Dim bDrawMissileAlarm As Boolean
    ''' <summary>
    ''' Counts up to 1000 while the player has a current vehicle but is neither sitting nor in it.
    ''' Past 500, an entry into a helicopter is finished by warping the player to the driver seat.
    ''' </summary>
    Dim timeGettingIntoAVehicle As Double = 0   'wait a bit to be sure that the player is really getting into the vehicle
    ''' <summary>
    ''' Loaded once in loadAux. enemyTick plays it only when the first homing rocket appears.
    ''' </summary>
    Dim sndWarning As New SoundPlayer
    Dim bWarningSounding As Boolean     'an enemy rocket homed on the last tick, so the warning has been started

    ''' <summary>
    ''' All loaded from files under scripts\helifiles in loadAux. GraphicsEventHandler scales and
    ''' draws them.
    ''' </summary>
    Dim texCR As Texture                'draw the helicopter collective ring   
    Dim texMissileAlarm As Texture      'draw an alarm when enemy fire rocket on player
    Dim texHeliIcon As Texture
    Dim texCannon As Texture            'draw HUD icon for better visualization
    Dim texHellFire As Texture
    Dim texRocket As Texture
    Dim texRocketLocked As Texture      'missile locked
    Dim texHUDBack As Texture

    ''' <summary>
    ''' Each cabin shot adds 0.5, so 200 shots reach 100. It then jumps to 200 (150 from a gunner
    ''' camera) and cools by 0.5 per tick once ShootingTime has run out, so from 200 the gun is
    ''' locked for 201 ticks. HellFireUseTime and RocketUseTime hold the launched share of each
    ''' rocket list, for the HUD bar.
    ''' </summary>
    Dim CannonUseTime As Double = 0     'cannon gun warming, if more than 100 gun stop shoot, Player must wait
    Dim HellFireUseTime As Double = 0
    Dim RocketUseTime As Double = 0
    Dim Gunner1UseTime As Double = 0
    Dim Gunner2UseTime As Double = 0
    ''' <summary>
    ''' Every cannon shot sets it to 100. At 25 FPS cooling therefore starts 10 ticks after the last
    ''' shot.
    ''' </summary>
    Dim ShootingTime As Double = 0      'wait to change gun use time base
    Dim timeWaitShootRocket As Double = 0   'wait between rockets of the general shoot key, 150 as for the pad
    Dim timeCheckGunUseTime As Double = 0
    Dim bBlinkGunIcon As Boolean = False

    ''' <summary>
    ''' Model name from the settings for the weapon shown in the gunner cameras. The object is
    ''' created once in loadAux, then moved, shown or hidden rather than created again.
    ''' </summary>
    Dim gunnerWeaponModel As String
    Dim gunnerWeapon As GTA.Object = Nothing    '3d minigun object for gunner cam
    Dim bResetPlayer As Boolean = False     'invisible and no collisional player when in gunner cam
    ''' <summary>
    ''' Gunner camera rotation relative to the heli, in degrees. Mouse and pad input add to it, and
    ''' general_tick clamps it to each gunner mode's limits before adding the heli's rotation.
    ''' </summary>
    Dim gunnerRotation As Vector3
    Dim gunnerIdSnd As Integer = -1
    ''' <summary>
    ''' Cannon fire sets bCheckWantedIncrease. Every 500, general_tick clears it and, if a living
    ''' ped is within 50 of the player, makes sure the wanted level is above 2.
    ''' </summary>
    Dim timeCheckWantedLevel As Double = 0
    Dim bCheckWantedIncrease As Boolean = False

    'XBOX gunner cam controllers variables
    Dim XBOXGunnerCamSensitive As Double = 3
    ''' <summary>
    ''' Strength of the sideways push given to the heli while the gunner camera rests on its yaw
    ''' limit, so holding the aim past the limit turns the aircraft. XBOXGunnerCamSensitive is the
    ''' right stick's degrees per tick at full tilt.
    ''' </summary>
    Dim GunnerTurnMulti As Double = 3

    'xbox controller for helis
    Dim controller As XnaInput.GamePadState
    ''' <summary>
    ''' Debounce shared by the pad buttons. A rocket shot, gun switch, camera switch or vision
    ''' switch sets it to 150, and the buttons that check it are ignored until it falls to 0.
    ''' </summary>
    Dim timeWaitControllerCmd As Double = 0

#End Region

#Region "Helicopters"

    ''' <summary>
    ''' 0 cannon, 1 mini rockets, 2 rockets. switchGun cycles it, and firing a weapon by its own
    ''' hotkey also selects that weapon.
    ''' </summary>
    Dim currentGun As Int16 = 2
    Dim fakeHeliHealth As Double = 1000
    ''' <summary>
    ''' One timer shared by all enemy helis. The first heli that finds it at 0 resets it to 100, so
    ''' in any one pass only that heli runs the aim and fire test.
    ''' </summary>
    Dim timeWaitCheckEnemyAim As Double = 0         'wait so as to enemy aim and fire to player
    ''' <summary>
    ''' Configurations from the ini files plus any made by heliedit, in file name order. myHeli
    ''' points at one of these entries, so edits and the bound vehicle live on the shared entry.
    ''' </summary>
    Dim HeliList As New List(Of Heli)
    Dim myHeli As Heli
    ''' <summary>
    ''' One Heli per enemy vehicle, built by searchForEnemies, each with its own cannons and at most
    ''' two rockets. enemyTick removes an entry when its vehicle is gone or its removal countdown
    ''' ends.
    ''' </summary>
    Dim EnemyHeliList As New List(Of Heli)
    Dim timeWaitSearchEnemyHeli As Double = 0
    Dim idSndMissileAlarm As Integer = 0
    ''' <summary>
    ''' The entry bound last. setHeli uses it after the player has left the vehicle to return that
    ''' entry's rockets to the pools.
    ''' </summary>
    Dim myLastHeli As Heli = Nothing
    ''' <summary>
    ''' Pools of Rocket entries whose game objects can be taken over. setHeli and searchForEnemies
    ''' take the object of the first entry and remove that entry. Leaving a heli, or losing an
    ''' enemy, adds entries back.
    ''' </summary>
    Dim idleRockets As New List(Of Rocket)
    Dim idleMiniRockets As New List(Of Rocket)
    ''' <summary>
    ''' The CustomCamera for the current camMode, Nothing at mode 0. general_tick moves camAux to
    ''' its offset on each tick.
    ''' </summary>
    Dim myCustomCamera As CustomCamera

#End Region
    ''' <summary>
    ''' Only sets a 10 ms tick interval and prints a line. World objects, files and settings are
    ''' left to loadAux, which runs once the start delay in general_tick has passed.
    ''' </summary>
    Public Sub New()
        Me.Interval = 10
        GTA.Game.Console.Print("Heli Combat script v1.2 by PelriRia, loading files...")
    End Sub

    ''' <summary>
    ''' Runs once from general_tick when the start delay ends. It creates the helper objects, then
    ''' loads HeliList, the textures and the warning sound before the HUD or enemyTick can use them.
    ''' Finally it reads settings and hotkeys, writing any missing defaults back before
    ''' Settings.Save.
    ''' </summary>
    Private Sub loadAux()
        'create camera and object and helicopter models that yet not ready
        camObjectAux = World.CreateObject("cj_proc_brick", Player.Character.Position.Around(6.0F) + Vector3.WorldUp * 7.0F)
        camObjectAux.Visible = False
        Native.Function.Call("set_object_collision", camObjectAux, False)
        ' One script camera serves every heli, gunner and editor view. It takes the game camera's
        ' field of view and is activated or deactivated as modes change.
        camAux = New Camera()
        If Exists(Game.DefaultCamera) Then
            camAux.FOV = Game.DefaultCamera.FOV
        End If
        'gunner weapon shown in the gunner cams, hidden and frozen until then
        gunnerWeaponModel = Settings.GetValueString("gunnerWeaponModel", "general", "w_m4")
        ' Created at the world origin, hidden, frozen and without collision. switchCam moves and
        ' shows it only for the gunner modes.
        gunnerWeapon = World.CreateObject(gunnerWeaponModel, Vector3.Zero)
        gunnerWeapon.Visible = False
        gunnerWeapon.FreezePosition = True
        Native.Function.Call("set_object_collision", gunnerWeapon, False)

        loadHelicopters()

        texCR = New Texture(File.ReadAllBytes(".\scripts\helifiles\cr.png"))
        texMissileAlarm = New Texture(File.ReadAllBytes(".\scripts\helifiles\missile_alarm.png"))
        texHeliIcon = New Texture(File.ReadAllBytes(".\scripts\helifiles\HeliIcon.png"))
        texCannon = New Texture(File.ReadAllBytes(".\scripts\helifiles\Minigun.png"))
        texHellFire = New Texture(File.ReadAllBytes(".\scripts\helifiles\HellFireLauncher.png"))
        texRocket = New Texture(File.ReadAllBytes(".\scripts\helifiles\Rocket.png"))
        texRocketLocked = New Texture(File.ReadAllBytes(".\scripts\helifiles\missileLocked.png"))
        texHUDBack = New Texture(File.ReadAllBytes(".\scripts\helifiles\HUDBack.png"))

        ' Reserves a sound id for the gunner at load time.
        newSoundId(gunnerIdSnd)
        sndWarning.SoundLocation = ".\scripts\helifiles\warning.wav"
        sndWarning.Load()

        ' Settings come back as text: flags are compared with "1", and numbers are converted to
        ' Double implicitly when assigned.
        EnemyShootRocketOnCar = SettingsGetValueAny("EnemyShootRocketOnCar", "general", "1") = "1"
        EnemyShootCannonOnCar = SettingsGetValueAny("EnemyShootCannonOnCar", "general", "1") = "1"
        EnemyTimeWaitShootRocket = SettingsGetValueAny("EnemyTimeWaitShootRocket", "general", "3000")
        GunnerTurnMulti = SettingsGetValueAny("GunnerTurnMulti", "general", "3")
        XBOXGunnerCamSensitive = SettingsGetValueAny("XBOXGunnerCamSensitive", "general", "3")
        bForceCustomResolution = SettingsGetValueAny("bForceCustomResolution", "general", "0") = "1"
        ' The stored resolution is parsed even though the game resolution replaces it below,
        ' unless bForceCustomResolution is set.
        myWidth = Int16.Parse(SettingsGetValueAny("myWidth", "general", Game.Resolution.Width))
        myHeight = Int16.Parse(SettingsGetValueAny("myHeight", "general", Game.Resolution.Height))
        If (bForceCustomResolution = False) Then
            'use user resolution
            myWidth = GTA.Game.Resolution.Width
            myHeight = GTA.Game.Resolution.Height
        End If
        ' Worked example: at 1280x720 the factors are about 0.762 and 0.686, so a sprite laid out
        ' at x 840 is drawn near x 640.
        width_Coef = myWidth / 1680
        height_Coef = myHeight / 1050

        'load hotkeys from script settings
        hkShoot = Helper.StringToKey(SettingsGetValueKey("hkShoot", "HotKeys", Keys.LButton), Keys.LButton)
        hkSwitchGun = Helper.StringToKey(SettingsGetValueKey("hkSwitchGun", "HotKeys", Keys.Q), Keys.Q)
        hkSwitchCam = Helper.StringToKey(SettingsGetValueKey("hkSwitchCam", "HotKeys", Keys.X), Keys.X)
        hkShootCannon = Helper.StringToKey(SettingsGetValueKey("hkShootCannon", "HotKeys", Keys.ControlKey), Keys.ControlKey)
        hkShootHellFire = Helper.StringToKey(SettingsGetValueKey("hkShootHellFire", "HotKeys", Keys.NumPad0), Keys.NumPad0)
        hkShootRocket = Helper.StringToKey(SettingsGetValueKey("hkShootRocket", "HotKeys", Keys.ShiftKey), Keys.ShiftKey)
        hkReleaseFlares = Helper.StringToKey(SettingsGetValueKey("hkReleaseFlares", "HotKeys", Keys.E), Keys.E)
        hkSwitchGunnerCamMode = Helper.StringToKey(SettingsGetValueKey("hkSwitchGunnerCamMode", "HotKeys", Keys.T), Keys.T)
        hkShowSpawnMenu = Helper.StringToKey(SettingsGetValueKey("hkShowSpawnMenu", "HotKeys", Keys.Subtract), Keys.Subtract)
        hkSwitchNightVisionMode = Helper.StringToKey(SettingsGetValueKey("hkSwitchNightVisionMode", "HotKeys", Keys.N), Keys.N)
        ' Writes out the defaults that the helpers above added, so after a first run the settings
        ' file lists every option.
        Settings.Save()

        Game.Console.Print("Heli Combat script loaded.")
    End Sub

    ''' <summary>
    ''' Reads with a sentinel default; getting the sentinel back means the key is missing, so the
    ''' default key is written first. In both cases the stored text is then read and returned.
    ''' </summary>
    Private Function SettingsGetValueKey(ByVal hk As String, ByVal section As String, ByVal def As Keys) As String
        'check if in setting file has an valid string among hotkeys, if not, create and save default hotkey
        If Settings.GetValueString(hk, section, "-4894.14654351") = "-4894.14654351" Then
            Settings.SetValue(hk, section, def)
        End If
        Return Settings.GetValueString(hk, section)
    End Function

    ''' <summary>
    ''' Same sentinel pattern for numbers and flags. The default parameter is an Integer, so string
    ''' literals such as "1" from the callers are converted on the way in, and the value comes back
    ''' as text.
    ''' </summary>
    Private Function SettingsGetValueAny(ByVal hk As String, ByVal section As String, ByVal def As Integer) As String
        'check if in setting file has an valid string among values, if not, create and save default value
        If Settings.GetValueString(hk, section, "-4894.14654351") = "-4894.14654351" Then
            Settings.SetValue(hk, section, def)
        End If
        Return Settings.GetValueString(hk, section)
    End Function

    ''' <summary>
    ''' Takes the id by reference and always leaves it at 0, the value this code treats as no
    ''' effect, so a second call does nothing.
    ''' </summary>
    Public Shared Sub stopPTFX(ByRef id As Integer)
        If id <> 0 Then
            Native.Function.Call("stop_ptfx", id)
        End If
        id = 0
    End Sub

    ''' <summary>
    ''' Stops the held sound, then fetches a new id only if stopSound released the old one or none
    ''' was held. A still-playing id, which stopSound keeps, is reused. Returns whether a positive
    ''' id is now held, and callers play a sound only when it is.
    ''' </summary>
    Public Shared Function newSoundId(ByRef id As Integer) As Boolean
        stopSound(id)
        If (id <= 0) Then
            id = Native.Function.Call(Of Integer)("get_sound_id")
        End If
        Return (id > 0)
    End Function

    ''' <summary>
    ''' Releases the id and sets it to -1 only once the game reports the sound finished. Otherwise
    ''' the id stays positive, and the next newSoundId call reuses it.
    ''' </summary>
    Public Shared Sub stopSound(ByRef id As Integer)
        If id > 0 Then
            Native.Function.Call("stop_sound", id)
            If Native.Function.Call(Of Boolean)("HAS_SOUND_FINISHED", id) = True Then
                Native.Function.Call("release_sound_id", id)
                id = -1
            End If
        End If
    End Sub

    ''' <summary>
    ''' Handles each key press in order: the editor while bEditMode is on, the spawn menu toggle and
    ''' its navigation, then the weapon, camera, flare and vision hotkeys while the player sits in
    ''' the bound heli. The branches are not exclusive, so one key can act in several of them.
    ''' </summary>
    Public Sub keyDown(ByVal sender As Object, ByVal e As GTA.KeyEventArgs) Handles MyBase.KeyDown
        If timeWaitLoad > 0 Then    'wait general_tick load first time
            Return
        End If

        'choose item to edit
        If bEditMode Then
            ' The editor flag is off while this block runs, including its Wait calls, and is set
            ' back on at the end of the block.
            bEditMode = False
            ' NumPad0 saves only the bound heli, and only from rows above 1. On the two name rows
            ' the same key types a "0" instead.
            If e.Key = Keys.NumPad0 AndAlso selectedItem > 1 Then
                msg("Saving changes...", 2000)
                saveHelicopters(myHeli)
                Wait(1000)

            End If
            If e.Key = Keys.Up Then             'up
                selectedItem = selectedItem - 1
            End If
            If e.Key = Keys.Down Then           'down
                selectedItem = selectedItem + 1
            End If
            ' Rows wrap around: Up from row 0 goes to row 6, and Down from row 6 goes to row 0.
            If selectedItem > 6 Then
                selectedItem = 0
            End If
            If selectedItem < 0 Then
                selectedItem = 6
            End If
            ' Changing row resets editItem and loads that row's list count, which is 0 for the
            ' name and flag rows, so Left and Right stay inside the list.
            If e.Key = Keys.Up OrElse e.Key = Keys.Down Then
                If selectedItem > 2 Then
                    If selectedItem = 3 Then
                        maxEditItem = myHeli.cameras.Count
                    End If
                    If selectedItem = 4 Then
                        maxEditItem = myHeli.cannons.Count
                    End If
                    If selectedItem = 5 Then
                        maxEditItem = myHeli.miniRocketsSetting.Count
                    End If
                    If selectedItem = 6 Then
                        maxEditItem = myHeli.rockets.Count
                    End If
                    editItem = 0
                Else
                    maxEditItem = 0
                    editItem = 0
                End If
            End If

            ' The player keeps character control only on the camera row. There the tick takes the
            ' rotation of a gunner camera from the game camera.
            If selectedItem = 3 Then
                Player.CanControlCharacter = True
            Else
                Player.CanControlCharacter = False
            End If

            'move pos of another object
            If e.Key = Keys.Left Then           'left
                editItem = editItem - 1
            End If
            If e.Key = Keys.Right Then           'right
                editItem = editItem + 1
            End If
            ' Clamped rather than wrapped: with 5 cameras, editItem stays between 0 and 4. With an
            ' empty list the upper bound is -1, and the second check lifts editItem back to 0.
            If editItem > maxEditItem - 1 Then
                editItem = maxEditItem - 1
            End If
            If editItem < 0 Then
                editItem = 0
            End If
            'edit models names
            If selectedItem < 2 Then
                'avoid wrong typing chars like shift+1 or shift+9, etc., more easy writing
                Dim tmp As String = e.Key.ToString.ToLower
                ' Turns key names into one character: "d5" (top-row 5) becomes "5", "numpad7"
                ' becomes "7", the minus keys "-" and space " ". Any other name longer than one
                ' character, such as "return", is dropped.
                If tmp.Length = 2 AndAlso tmp.Substring(0, 1) = "d" Then
                    tmp = tmp.Substring(1, 1)
                End If
                If tmp.Length = 7 AndAlso tmp.Substring(0, 6) = "numpad" Then
                    tmp = tmp.Substring(6, 1)
                End If
                If tmp = "oemminus" OrElse tmp = "subtract" Then
                    tmp = "-"
                End If
                If tmp = "space" Then
                    tmp = " "
                End If
                If tmp.Length > 1 Then
                    tmp = ""
                End If
                ' Shift turns "-" into "_" and letters into capitals, so Shift with "a" types "A".
                If tmp = "-" AndAlso Game.isKeyPressed(Keys.ShiftKey) Then
                    tmp = "_"
                ElseIf Game.isKeyPressed(Keys.ShiftKey) Then
                    tmp = tmp.ToUpper()
                End If

                'equire model name & display name
                If selectedItem = 0 Then 'model
                    ' Backspace removes the last character and does nothing on an empty name.
                    If e.Key = Keys.Back Then
                        If (myHeli.model_name.Length > 0) Then
                            myHeli.model_name = myHeli.model_name.Remove(myHeli.model_name.Length - 1)
                        End If
                    Else
                        If tmp <> "" Then
                            myHeli.model_name &= tmp
                        End If
                    End If
                ElseIf selectedItem = 1 Then 'display name
                    If e.Key = Keys.Back Then
                        If (myHeli.display_name.Length > 0) Then
                            myHeli.display_name = myHeli.display_name.Remove(myHeli.display_name.Length - 1)
                        End If
                    Else
                        If tmp <> "" Then
                            myHeli.display_name &= tmp
                        End If
                    End If
                End If
            End If

            ' Left, Right or Enter on row 2 flips the enemy flag. searchForEnemies arms only
            ' vehicles whose model entry has this flag set.
            If e.Key = Keys.Left OrElse e.Key = Keys.Right OrElse e.Key = Keys.Enter Then           'left or right
                If selectedItem = 2 Then
                    myHeli.enemy = Not myHeli.enemy
                End If
            End If

            ' C copies the current item's offset, mirrored in X, onto the next item and moves to
            ' it; it never adds items. Example: cannon 0 at (2, 1, 0) makes cannon 1 (-2, 1, 0).
            ' On the last item, editItem is pulled back and nothing changes.
            If e.Key = Keys.C AndAlso selectedItem > 3 Then   'create oposite object (to cannon, minirocket and rocket, easyr create helis this way!)
                Dim tmp As Vector3
                If selectedItem = 4 Then 'cannon
                    tmp = myHeli.cannons(editItem).offset
                    editItem = editItem + 1
                    If editItem > myHeli.cannons.Count - 1 Then  'no more objects to create
                        editItem = myHeli.cannons.Count - 1
                    Else
                        tmp.X = tmp.X * -1
                        myHeli.cannons(editItem).offset = tmp
                        msg("Create opposite cannon, item: " & editItem.ToString(), 2000)
                    End If
                ElseIf selectedItem = 5 Then 'minirocket
                    tmp = myHeli.miniRocketsSetting(editItem).attachOffset
                    editItem = editItem + 1
                    If editItem > myHeli.miniRocketsSetting.Count - 1 Then  'no more objects to create
                        editItem = myHeli.miniRocketsSetting.Count - 1
                    Else
                        tmp.X = tmp.X * -1
                        myHeli.miniRocketsSetting(editItem).attachOffset = tmp
                        msg("Create opposite mini rocket, item: " & editItem.ToString(), 2000)
                    End If
                ElseIf selectedItem = 6 Then 'rocket
                    tmp = myHeli.rockets(editItem).attachOffset
                    editItem = editItem + 1
                    If editItem > myHeli.rockets.Count - 1 Then  'no more objects to create
                        editItem = myHeli.rockets.Count - 1
                    Else
                        tmp.X = tmp.X * -1
                        myHeli.rockets(editItem).attachOffset = tmp
                        msg("Create opposite rocket, item: " & editItem.ToString(), 2000)
                    End If
                Else
                    'cannot create 'opposed' objects
                    msg("This item cannot be cloned...", 2000)
                    Wait(2000)
                End If
            End If

            ' E toggles enabled on the selected element. switchCam skips disabled cameras, setHeli
            ' builds no mini rockets from disabled settings, and searchForEnemies leaves disabled
            ' cannons off enemy helis.
            If e.Key = Keys.E AndAlso selectedItem > 2 Then 'set enabled off
                If selectedItem = 3 Then 'camera
                    myHeli.cameras(editItem).enabled = Not myHeli.cameras(editItem).enabled
                End If
                If selectedItem = 4 Then 'cannon
                    myHeli.cannons(editItem).enabled = Not myHeli.cannons(editItem).enabled
                End If
                If selectedItem = 5 Then 'minirocket
                    myHeli.miniRocketsSetting(editItem).enabled = Not myHeli.miniRocketsSetting(editItem).enabled
                End If
                If selectedItem = 6 Then 'rocket
                    myHeli.rockets(editItem).enabled = Not myHeli.rockets(editItem).enabled
                End If
            End If

            bEditMode = True
        End If


        'extra key presses
        If e.Key = hkShowSpawnMenu Then
            ' The spawn menu will not open while HeliList is empty, because it indexes HeliList
            ' with SM_Item.
            bShowSpawnMenu = Not (bShowSpawnMenu)
            If bShowSpawnMenu AndAlso HeliList.Count = 0 Then
                bShowSpawnMenu = False
                msg("There is no Helicopter installed/configured...", 3000)
            End If
        End If

        ' While the menu is open, Return spawns the selected model five units along the camera's
        ' view, placed on the ground, and closes the menu. Up and Down move the selection with
        ' wrap-around.
        If (bShowSpawnMenu) Then    'spawn selected heli model
            If e.Key = Keys.Return Then
                Dim lastVeh As Vehicle = World.CreateVehicle(HeliList(SM_Item).model_name, (Player.Character.Position + GTA.Game.CurrentCamera.Direction * 5).ToGround())
                Wait(100)
                If Not Exists(lastVeh) Then
                    msg("Erro creating Helicopter...", 3000)
                Else
                    lastVeh.PlaceOnGroundProperly()
                    lastVeh.FreezePosition = True
                    lastVeh.FreezePosition = False
                End If

                bShowSpawnMenu = False
            End If
            If e.Key = Keys.Up Then             'up
                SM_Item = SM_Item - 1
            End If
            If e.Key = Keys.Down Then           'down
                SM_Item = SM_Item + 1
            End If
            If SM_Item > HeliList.Count - 1 Then
                SM_Item = 0
            End If
            If SM_Item < 0 Then
                SM_Item = HeliList.Count - 1
            End If
        End If


        ' Flight hotkeys work only while the player sits in the bound heli. The rocket hotkey
        ' fires one volley per press here, because shootGun passes bSingleShot False; the general
        ' shoot key is polled on each tick instead.
        If isInHeli() Then
            If myHeli.cameras.Count > 0 AndAlso e.Key = hkSwitchCam Then 'SWITCH CAM
                switchCam()
            End If
            If myHeli.rockets.Count > 0 AndAlso e.Key = hkShootRocket Then 'shoot rocket
                shootGun(hkShootRocket)
            End If
            If e.Key = hkSwitchGun Then 'switch between (primary/secondary/third) gun
                switchGun()
            End If
            ' Refused while the last release is still counting down. Each flare gets a direction
            ' of straight down plus random north and east parts between 0 and 1.
            If e.Key = hkReleaseFlares AndAlso flaresReleasedTime <= 0 Then 'release flares from helicopter
                flaresReleasedTime = 2000
                For Each lastFlare As Flares In flaresList
                    lastFlare.release(Vector3.WorldDown + Vector3.WorldNorth * TRandom.NextDouble() + Vector3.WorldEast * TRandom.NextDouble())
                Next
            End If

            ' Vision can be switched only from the last camera mode, the only one in which NVTick
            ' runs.
            If e.Key = hkSwitchNightVisionMode AndAlso camMode = myHeli.cameras.Count Then
                switchNVMode()
            End If

        End If
    End Sub

    Public Sub keyUp(ByVal sender As Object, ByVal e As GTA.KeyEventArgs) Handles MyBase.KeyUp

    End Sub

    ''' <summary>
    ''' Moves to the next vision mode and applies it. On the base GTA IV episode mode 1 (thermal) is
    ''' skipped, so the cycle there is 0, 2, 0. The time-cycle modifier is cleared first so only the
    ''' new mode's look applies; mode 0 uses no modifier, and its tint comes from the HUD overlay.
    ''' </summary>
    Private Sub switchNVMode()
        NVMode = NVMode + 1
        'cannot use thermal vision mode if have no thermal boots ;)
        If Game.CurrentEpisode = GameEpisode.GTAIV AndAlso NVMode = 1 Then
            NVMode = 2
        End If
        'cycle NV modes: 0=night vision,1=thermal,2=no NV
        If NVMode > 2 Then
            NVMode = 0
        End If

        'stop any NV mode
        Native.Function.Call("CLEAR_TIMECYCLE_MODIFIER")
        ' Turning vision off deletes every marker light at once instead of waiting for NVTick's
        ' next refresh.
        If NVMode = 2 Then 'disable vision
            ClearNVLists()
        ElseIf NVMode = 1 Then 'thermal vision
            Native.Function.Call("SET_TIMECYCLE_MODIFIER", "death")
        Else   'night vision

        End If

    End Sub

    ''' <summary>
    ''' Steps 0, 1, 2 and back to 0. The gun is selected even if the heli has none of that kind, in
    ''' which case the HUD greys its icon.
    ''' </summary>
    Private Sub switchGun()
        currentGun = currentGun + 1
        'cycle weapons
        If currentGun > 2 Then
            currentGun = 0
        End If
    End Sub

    ''' <summary>
    ''' Fires the weapon for one key, only from the game camera or the cabin cameras (camMode below
    ''' cameras.Count - 1) and only while the player is alive. The gunner modes fire in general_tick
    ''' instead. Every shot here aims along the heli's nose, from Helper.RotationToDirection of its
    ''' rotation.
    ''' </summary>
    Private Sub shootGun(ByVal key As Keys)
        'shoot from inside the cabin
        If camMode < (myHeli.cameras.Count - 1) AndAlso Player.Character.Health > 0 Then
            If key = hkShootCannon Then
                'shoot nose bullets withou switch gun modes
                If CannonUseTime < 100 Then
                    ' While the gun is under 100 heat it fires and heats by 0.5. Once overheated,
                    ' a press only makes the HUD icon blink red.
                    myHeli.shootCannon(Helper.RotationToDirection(myHeli.heli.Rotation))
                    CannonUseTime = CannonUseTime + 0.5
                    If CannonUseTime >= 100 Then
                        CannonUseTime = 200     'if gun overheating
                    End If
                    ' Holding off cooling for 100 means the heat drops only after the key is
                    ' released. The cannon also becomes the selected gun so the HUD shows its bar.
                    ShootingTime = 100
                    currentGun = 0
                Else
                    bBlinkGunIcon = True
                End If
            End If
            ' Mini rockets have no heat. Heli.shootMiniRocket paces them with its own 20 timer.
            If key = hkShootHellFire Then
                myHeli.shootMiniRocket(Helper.RotationToDirection(myHeli.heli.Rotation))
                currentGun = 1
            End If
            ' Rocket hotkey: fires a volley. actualTarget stays Nothing until the lock completes,
            ' so a rocket fired earlier flies straight along the nose without homing.
            If key = hkShootRocket Then
                myHeli.shootRocket(actualTarget, Helper.RotationToDirection(myHeli.heli.Rotation), False)
                currentGun = 2
            End If
            If key = hkShoot Then
                ' The general key goes to the cannon branch only when it is a different key. If
                ' both are the same key, general_tick already fires through its hkShootCannon
                ' check, and a second call would double the heat.
                If currentGun = 0 AndAlso hkShoot <> hkShootCannon Then  'cannon, with its heat as above
                    shootGun(hkShootCannon)
                End If
                If currentGun = 1 Then  'minirocket
                    myHeli.shootMiniRocket(Helper.RotationToDirection(myHeli.heli.Rotation))
                End If
                ' One rocket per 150 of timer, so holding the key fires a steady stream rather
                ' than a rocket on every tick.
                If currentGun = 2 AndAlso timeWaitShootRocket <= 0 Then  'rocket
                    myHeli.shootRocket(actualTarget, Helper.RotationToDirection(myHeli.heli.Rotation), True)
                    timeWaitShootRocket = 150
                End If
            End If
        End If
    End Sub

    ''' <summary>
    ''' Moves camMode to the next enabled camera, wrapping to 0 after the last. Mode 0 is always
    ''' accepted, so the loop ends even when every camera is disabled. Switching also ends night
    ''' vision, and in the two gunner modes it shows the gunner weapon and hides the player.
    ''' </summary>
    Private Sub switchCam()
        While True
            camMode = camMode + 1    'switch to next camera
            If camMode > myHeli.cameras.Count Then
                camMode = 0
            End If
            If camMode = 0 Then
                Exit While
            ElseIf camMode > 0 AndAlso myHeli.cameras.Item(camMode - 1).enabled Then
                Exit While
            End If
            ' Each disabled camera passed over also resets the rocket lock timer.
            timeLockingRocket = 0
        End While
        If camMode <> 0 Then
            myCustomCamera = myHeli.cameras(camMode - 1)
            ' Entering the last mode cancels any pending explosion-proof restore by zeroing its
            ' timer, so proofing set by an enemy rocket stays on.
            If camMode = myHeli.cameras.Count Then
                timeRestoreExplodProof = 0
            End If
        Else
            myCustomCamera = Nothing
        End If
        ClearNVLists()
        NVMode = 0
        Native.Function.Call("CLEAR_TIMECYCLE_MODIFIER")

        ' camMode at or above cameras.Count - 1 are the gunner modes; with 5 cameras that is 4 and
        ' 5. bResetPlayer records that the player was hidden, so setHeli can show the player again
        ' after leaving the vehicle.
        If camMode >= myHeli.cameras.Count - 1 Then
            gunnerWeapon.Visible = True
            Native.Function.Call("set_object_collision", gunnerWeapon, False)
            gunnerWeapon.FreezePosition = False
            Player.Character.Visible = False
            bResetPlayer = True
            gunnerRotation = Vector3.Zero
            ' Start angles relative to the heli: the first gunner mode is turned -90 in Z and
            ' tilted -20, and the last mode starts at 0 in Z, tilted -40.
            If camMode = myHeli.cameras.Count - 1 Then 'first gun mode, fixed forward fire
                gunnerRotation.Z = -90
                gunnerRotation.X = -20
            Else  '2nd gun mode, machine gun (turret)
                gunnerRotation.X = -40
            End If
        Else
            ' Outside the gunner modes the weapon is parked, frozen and invisible, at the world
            ' origin, and the player is shown again.
            gunnerWeapon.Visible = False
            Native.Function.Call("set_object_collision", gunnerWeapon, False)
            gunnerWeapon.Position = Vector3.Zero
            gunnerWeapon.FreezePosition = True
            Player.Character.Visible = True
        End If
    End Sub

    ''' <summary>
    ''' Main loop. After the start delay it finishes helicopter entry, then runs the editor while
    ''' bEditMode is on. Otherwise it updates fake trains, enemies, the wanted level, the bound
    ''' heli, the enemy search, flares and explosion proofing. Then comes all in-heli work: pad
    ''' input, gun heat, rocket reload and flight, cameras and gunner fire, night vision and rocket
    ''' lock. Later steps read state set by earlier ones in the same tick.
    ''' </summary>
    Private Sub general_tick(ByVal sender As Object, ByVal ev As System.EventArgs) Handles MyBase.Tick
        'wait a bit after load, if directly load will cause too much visual effects in the same time and will cause freezing of about 10 seconds
        If timeWaitLoad > 0 Then
            ' At 25 FPS intervalFix is 10, so the 500 delay ends after 50 ticks. The tick that
            ' calls loadAux returns at once.
            timeWaitLoad = timeWaitLoad - intervalFix()
            If timeWaitLoad <= 0 Then
                loadAux()
                Exit Sub
            End If
        Else

            ' CurrentVehicle is already set while the player is still getting in. This finishes an
            ' entry into a helicopter after 500 by warping the player to the driver seat.
            If Exists(Player.Character.CurrentVehicle) AndAlso Not Player.Character.isSittingInVehicle AndAlso Not Player.Character.isInVehicle Then
                If timeGettingIntoAVehicle < 1000 Then
                    timeGettingIntoAVehicle = timeGettingIntoAVehicle + intervalFix()
                End If
                If timeGettingIntoAVehicle > 500 Then
                    If Player.Character.CurrentVehicle.Model.isHelicopter Then
                        Player.Character.WarpIntoVehicle(Player.Character.CurrentVehicle, VehicleSeat.Driver)
                    End If
                End If
            Else
                timeGettingIntoAVehicle = 0
            End If

            ' Editor movement runs on every tick while keys are held. Any exception inside ends
            ' this tick's editor work without a message.
            If bEditMode Then
                Try
                    ' The phone is closed on every tick while editing.
                    Native.Function.Call("DESTROY_MOBILE_PHONE")
                    ' Each tick a key is held moves the selected offset by 0.05 along the heli's
                    ' own axes.
                    Dim moveStep As Double = 0.05    'standard moviment speed
                    Dim tmpVec As Vector3
                    If selectedItem = 3 Then
                        tmpVec = myHeli.cameras(editItem).offset   'camera
                    End If
                    If selectedItem = 4 Then
                        tmpVec = myHeli.cannons(editItem).offset   'cannon
                    End If
                    If selectedItem = 5 Then    'minirocket
                        tmpVec = myHeli.miniRocketsSetting(editItem).attachOffset
                    End If
                    If selectedItem = 6 Then    'rocket
                        tmpVec = myHeli.rockets(editItem).attachOffset
                    End If

                    ' For cameras past index 2 (the gunner cameras in the default layout), NumPad8
                    ' and NumPad2 move along camAux's view instead of the Y axis. The new value is
                    ' the camera position moved 0.05 along the view, minus the heli position.
                    If selectedItem = 3 AndAlso editItem > 2 Then    'special actions for an gunner cam object
                        If (Game.isKeyPressed(Keys.NumPad8)) Then   'forward
                            tmpVec = camAux.Position + (camAux.Direction * 0.05) - myHeli.heli.Position
                        End If
                        If (Game.isKeyPressed(Keys.NumPad2)) Then   'backward
                            tmpVec = camAux.Position + (camAux.Direction * -0.05) - myHeli.heli.Position
                        End If
                    Else
                        'translation moviment
                        If (Game.isKeyPressed(Keys.NumPad2)) Then   'backward
                            tmpVec.Y = tmpVec.Y - moveStep
                        End If
                        If (Game.isKeyPressed(Keys.NumPad8)) Then   'forward
                            tmpVec.Y = tmpVec.Y + moveStep
                        End If
                        If (Game.isKeyPressed(Keys.NumPad4)) Then   'left
                            tmpVec.X = tmpVec.X - moveStep
                        End If
                        If (Game.isKeyPressed(Keys.NumPad6)) Then   'right
                            tmpVec.X = tmpVec.X + moveStep
                        End If
                    End If

                    ' PageUp and PageDown change Z for every row, the gunner cameras included.
                    If (Game.isKeyPressed(Keys.PageUp)) Then   'up
                        tmpVec.Z = tmpVec.Z + moveStep
                    End If
                    If (Game.isKeyPressed(Keys.PageDown)) Then   'down
                        tmpVec.Z = tmpVec.Z - moveStep
                    End If

                    ' Written back to the selected element, which is the shared HeliList entry, so
                    ' the change shows at once and is saved with NumPad0.
                    If selectedItem = 3 Then
                        myHeli.cameras(editItem).offset = tmpVec    'camera
                    End If
                    If selectedItem = 4 Then
                        myHeli.cannons(editItem).offset = tmpVec    'cannon
                    End If
                    If selectedItem = 5 Then    'minirocket
                        myHeli.miniRocketsSetting(editItem).attachOffset = tmpVec
                    End If
                    If selectedItem = 6 Then    'rocket
                        myHeli.rockets(editItem).attachOffset = tmpVec
                    End If
                    ' The name and flag rows use no script camera. The camera row views from the
                    ' edited camera itself, and gunner cameras turn with the game camera. The
                    ' other rows get a free camera aimed at the edited point.
                    If selectedItem < 3 Then  'nothing, is editing name
                        If camAux.IsActive Then
                            camAux.Deactivate()
                        End If
                        Exit Sub
                    ElseIf selectedItem = 3 Then
                        camAux.Position = myHeli.heli.GetOffsetPosition(tmpVec)
                        If editItem > 2 Then
                            camAux.Rotation = Game.DefaultCamera.Rotation
                        Else
                            camAux.Rotation = myHeli.heli.Rotation
                        End If
                        If Not camAux.IsActive Then
                            camAux.Activate()
                        End If
                        Exit Sub
                    Else

                        ' The first time, camAux is placed 25 behind the heli. Later ticks keep
                        ' its position so the walk keys can move it.
                        If Not camAux.IsActive Then
                            camAux.Position = myHeli.heli.GetOffsetPosition(Vector3.RelativeBack * 25.0F)
                            camAux.Activate()
                        End If
                        ' camObjectAux sits 5 behind the game camera with its rotation, so its
                        ' RelativeLeft or RelativeRight offset minus its position is a one-unit
                        ' sideways step in camera space, used to strafe camAux.
                        camObjectAux.Position = Game.CurrentCamera.Position - Game.CurrentCamera.Direction * 5
                        camObjectAux.Rotation = Game.CurrentCamera.Rotation

                        If Game.isGameKeyPressed(GameKey.MoveForward) Then
                            camAux.Position += camAux.Direction * 0.5F
                        ElseIf Game.isGameKeyPressed(GameKey.MoveBackward) Then
                            camAux.Position -= camAux.Direction * 0.5F
                        ElseIf Game.isGameKeyPressed(GameKey.MoveLeft) Then
                            camAux.Position += camObjectAux.GetOffsetPosition(Vector3.RelativeLeft) - camObjectAux.Position
                        ElseIf Game.isGameKeyPressed(GameKey.MoveRight) Then
                            camAux.Position += camObjectAux.GetOffsetPosition(Vector3.RelativeRight) - camObjectAux.Position
                        End If

                        ' The edited offset becomes a world point; camAux is turned toward it and
                        ' a corona marks it.
                        tmpVec = myHeli.heli.GetOffsetPosition(tmpVec)
                        camAux.Direction = Vector3.Normalize(tmpVec - camAux.Position)
                        Native.Function.Call("draw_corona", tmpVec.X, tmpVec.Y, tmpVec.Z, 100.0, 0, 0, 255, 255, 255)
                    End If
                Catch
                End Try
                'end bEditMode
            Else
                ' While the spawn menu is open, nothing after this point in the tick runs.
                If bShowSpawnMenu Then
                    Native.Function.Call("DESTROY_MOBILE_PHONE")
                    Return
                End If

                For c As Int16 = fakeTrainList.Count - 1 To 0 Step -1
                    If fakeTrainList(c).timeWaitPush > 0 Then   'wait, so as to greate effect
                        fakeTrainList(c).timeWaitPush = fakeTrainList(c).timeWaitPush - intervalFix()
                        If fakeTrainList(c).timeWaitPush <= 0 Then
                            'wait a bit and push train
                            fakeTrainList(c).train.ApplyForce(fakeTrainList(c).pushVector)
                            If fakeTrainList(c).train.Position.DistanceTo(Player.Character.Position) > 300 Then
                                fakeTrainList(c).train.NoLongerNeeded()
                            End If
                        End If
                    End If

                    If (Not Exists(fakeTrainList(c).train)) Then
                        fakeTrainList.RemoveAt(c)
                    End If
                Next

                ' Enemies are updated before setHeli runs this tick, so isInHeli inside enemyTick
                ' reflects the binding from the previous tick.
                enemyTick()


                ' Each request raises the level one step: above 3 asks for 6, above 1 for 4,
                ' otherwise 2. Several blasts in one tick still make a single request.
                If bIncreaseWanted Then
                    bIncreaseWanted = False
                    'increas player's wanted level (if not increased already)
                    If Native.Function.Call(Of Boolean)("IS_WANTED_LEVEL_GREATER", Player, 3) Then
                        Native.Function.Call("ALTER_WANTED_LEVEL", Player, 6)
                        Native.Function.Call("APPLY_WANTED_LEVEL_CHANGE_NOW", Player)
                    ElseIf Native.Function.Call(Of Boolean)("IS_WANTED_LEVEL_GREATER", Player, 1) Then
                        Native.Function.Call("ALTER_WANTED_LEVEL", Player, 4)
                        Native.Function.Call("APPLY_WANTED_LEVEL_CHANGE_NOW", Player)
                    Else
                        Native.Function.Call("ALTER_WANTED_LEVEL", Player, 2)
                        Native.Function.Call("APPLY_WANTED_LEVEL_CHANGE_NOW", Player)
                    End If
                End If

                ' Runs on every tick. It binds or unbinds the heli as the player enters, switches
                ' or leaves vehicles.
                setHeli()   'check if the player is into a custom heli
                searchForEnemies()   'every 1 second

                ' Counts down from the 2000 set at release. Below 200 the flare trails stop, and
                ' at 0 every flare is reattached to its stored vehicle (attach(Nothing) keeps it),
                ' ready for the next release.
                If flaresReleasedTime > 0 Then
                    flaresReleasedTime = flaresReleasedTime - intervalFix()
                    If flaresReleasedTime <= 0 Then
                        For Each lastFlare As Flares In flaresList
                            lastFlare.attach(Nothing)
                        Next
                    ElseIf flaresReleasedTime < 200 Then
                        'warning time for flares dont work
                        For Each lastFlare As Flares In flaresList
                            stopPTFX(lastFlare.ptfx)
                        Next
                    End If
                End If
                ' Every 300, while any enemy heli is tracked and the player is in a vehicle: on
                ' episodes other than base GTA IV a native stops the vehicle exploding from high
                ' explosion damage; on base GTA IV the vehicle is made explosion proof instead.
                If timeSetNoExplode <= 0 Then
                    timeSetNoExplode = 300
                    If EnemyHeliList.Count > 0 AndAlso Exists(Player.Character.CurrentVehicle) Then
                        If Game.CurrentEpisode <> GameEpisode.GTAIV Then
                            Native.Function.Call("SET_VEHICLE_EXPLODES_ON_HIGH_EXPLOSION_DAMAGE", Player.Character.CurrentVehicle, False)
                        Else
                            'set vehice not explodable
                            Player.Character.CurrentVehicle.MakeProofTo(False, False, True, False, False)     '       explosionProof = True
                        End If
                    End If
                Else
                    timeSetNoExplode = timeSetNoExplode - intervalFix()
                End If

                ' Everything below needs the player seated in the bound heli. Otherwise only the
                ' vision lights are cleared.
                If isInHeli() Then

                    'controller support
                    controller = XnaInput.GamePad.GetState(Microsoft.Xna.Framework.PlayerIndex.One)
                    ' Only the first pad is read. Its state stays in the field, so the gunner code
                    ' later in this tick can read its stick and A button.
                    If controller.IsConnected Then
                        If timeWaitControllerCmd > 0 Then
                            timeWaitControllerCmd = timeWaitControllerCmd - intervalFix()
                        End If

                        ' A fires the current gun through shootGun, from the cabin cameras only.
                        ' The cannon and mini rockets fire on every tick A is held; rockets set
                        ' the shared 150 wait, so one volley goes out per 150.
                        If controller.IsButtonDown(XnaInput.Buttons.A) AndAlso camMode < myHeli.cameras.Count - 1 AndAlso Player.Character.Health > 0 Then
                            'shoot
                            If currentGun = 0 AndAlso timeWaitControllerCmd <= 0 Then
                                shootGun(hkShootCannon)
                                timeWaitControllerCmd = 0
                            End If

                            If currentGun = 1 AndAlso timeWaitControllerCmd <= 0 Then
                                shootGun(hkShootHellFire)
                                timeWaitControllerCmd = 0
                            End If

                            If currentGun = 2 AndAlso timeWaitControllerCmd <= 0 Then
                                shootGun(hkShootRocket)
                                timeWaitControllerCmd = 150
                            End If
                        End If

                        If timeWaitControllerCmd <= 0 AndAlso controller.IsButtonDown(XnaInput.Buttons.DPadDown) Then
                            timeWaitControllerCmd = 150
                            switchGun()
                        End If

                        If timeWaitControllerCmd <= 0 AndAlso controller.IsButtonDown(XnaInput.Buttons.B) Then
                            timeWaitControllerCmd = 150
                            switchCam()
                        End If

                        ' The left stick releases flares with no debounce of its own; the flare
                        ' countdown already blocks a second release.
                        If controller.IsButtonDown(XnaInput.Buttons.LeftStick) AndAlso flaresReleasedTime <= 0 Then
                            flaresReleasedTime = 2000
                            For Each lastFlare As Flares In flaresList
                                lastFlare.release(Vector3.WorldDown + Vector3.WorldNorth * TRandom.NextDouble() + Vector3.WorldEast * TRandom.NextDouble())
                            Next
                        End If

                        If timeWaitControllerCmd <= 0 AndAlso controller.IsButtonDown(XnaInput.Buttons.RightStick) Then
                            timeWaitControllerCmd = 150
                            switchNVMode()

                        End If
                    End If

                    'decrease gun warm up if no key is pressed, player can fire again when CannonUseTime is under 100
                    If ShootingTime > 0 Then
                        ShootingTime = ShootingTime - intervalFix()
                    End If
                    If timeWaitShootRocket > 0 Then
                        timeWaitShootRocket = timeWaitShootRocket - intervalFix()
                    End If
                    'only decrese gun warm up if is using cannon and not shooting
                    If currentGun = 0 OrElse camMode >= myHeli.cameras.Count - 1 Then 'if guner cam then always warm cannon dcrease
                        ' Cooling happens only with the cannon selected or in a gunner mode. With
                        ' rockets selected in a cabin view, the heat stays where it is.
                        If ShootingTime <= 0 AndAlso CannonUseTime > 0 Then
                            CannonUseTime = CannonUseTime - 0.5
                            If CannonUseTime < 0 Then
                                CannonUseTime = 0
                            End If
                        End If
                    End If

                    ' Every 50 the HUD values are recomputed as the launched share of each list
                    ' times 100; for example, 3 of 14 mini rockets in flight gives about 21.4.
                    ' This runs only with a rocket weapon selected in a cabin view; otherwise the
                    ' last values stay.
                    If timeCheckGunUseTime <= 0 Then
                        timeCheckGunUseTime = 50
                        If currentGun > 0 AndAlso camMode < myHeli.cameras.Count - 1 Then
                            HellFireUseTime = 0
                            For Each tmpRocket As Rocket In myHeli.miniRockets
                                If tmpRocket.launched Then
                                    HellFireUseTime = HellFireUseTime + (100 / myHeli.miniRockets.Count)
                                End If
                            Next
                            RocketUseTime = 0
                            For Each tmpRocket As Rocket In myHeli.rockets
                                If tmpRocket.launched Then
                                    RocketUseTime = RocketUseTime + (100 / myHeli.rockets.Count)
                                End If
                            Next
                        End If
                    Else
                        timeCheckGunUseTime = timeCheckGunUseTime - intervalFix()
                    End If

                    ' When the 5000 set by an enemy rocket runs out, all proofing on the player's
                    ' current vehicle is cleared.
                    If timeRestoreExplodProof > 0 Then
                        timeRestoreExplodProof = timeRestoreExplodProof - intervalFix()
                        If timeRestoreExplodProof <= 0 AndAlso Exists(Player.Character.CurrentVehicle) Then
                            'set vehice explodable again
                            Player.Character.CurrentVehicle.MakeProofTo(False, False, False, False, False)      '       explosionProof = False
                        End If
                    End If

                    ' Checks at most every 500. Any living ped within 50 counts, and the level is
                    ' lifted to 2 only when it is not already above 2.
                    If timeCheckWantedLevel <= 0 Then
                        timeCheckWantedLevel = 500
                        If bCheckWantedIncrease Then
                            bCheckWantedIncrease = False
                            For Each lastPed As Ped In World.GetPeds(Player.Character.Position, 50)
                                If Exists(lastPed) AndAlso lastPed <> Player.Character AndAlso lastPed.Health > 0 Then

                                    If Not (Native.Function.Call(Of Boolean)("IS_WANTED_LEVEL_GREATER", Player, 2)) Then
                                        Native.Function.Call("ALTER_WANTED_LEVEL", Player, 2)
                                        Native.Function.Call("APPLY_WANTED_LEVEL_CHANGE_NOW", Player)
                                    End If

                                End If
                            Next
                        End If
                    Else
                        timeCheckWantedLevel = timeCheckWantedLevel - intervalFix()
                    End If

#Region "Shoot keypress"
                    ' Polled on every tick, so the cannon and mini rockets repeat while the key is
                    ' held. In the gunner modes shootGun returns at once, and the gunner block
                    ' below handles the same key.
                    If Game.isKeyPressed(hkShoot) Then    'general shoot key for Gunner cam
                        shootGun(hkShoot)
                    End If
#End Region

                    'attach rockets again
                    For c As Int16 = myHeli.rocketReattachList.Count - 1 To 0 Step -1
                        ' Exploded rockets wait here; hide set their timer to 100, and when it
                        ' runs out they are attached again, so the rocket supply never runs out.
                        ' The loop runs backwards so RemoveAt skips no entry.
                        If myHeli.rocketReattachList(c).timeWaitAttach > 0 Then
                            myHeli.rocketReattachList(c).timeWaitAttach = myHeli.rocketReattachList(c).timeWaitAttach - intervalFix()
                            If myHeli.rocketReattachList(c).timeWaitAttach <= 0 Then
                                myHeli.rocketReattachList(c).attach()
                                myHeli.rocketReattachList.RemoveAt(c)
                            End If
                        End If
                    Next

                    'launched rocket moviment
                    For Each tmpR As Rocket In myHeli.rockets
                        ' Launched rockets move only through these calls, once per tick. A rocket
                        ' that explodes inside fly() adds itself to rocketReattachList, not to
                        ' these lists, so the loops are not disturbed.
                        If tmpR.launched Then
                            tmpR.fly()
                        End If
                    Next

                    For Each tmpR As Rocket In myHeli.miniRockets
                        If tmpR.launched Then
                            tmpR.fly()
                        End If
                    Next

                    ' Modes above 0 follow their camera offset on the heli on every tick. The
                    ' gunner modes build the rotation from gunnerRotation plus the heli's
                    ' rotation, clamped for each mode; cabin views copy the heli's rotation.
                    If camMode > 0 Then
                        camAux.Position = myHeli.heli.GetOffsetPosition(myCustomCamera.offset)

                        If camMode >= myHeli.cameras.Count - 1 Then 'gunner mode

                            ' Mouse movement is scaled by 40 for yaw and 20 for pitch, both
                            ' inverted. The pad's right stick adds XBOXGunnerCamSensitive degrees
                            ' per tick at full tilt.
                            gunnerRotation.Z += Game.Mouse.Movement.X * -40
                            gunnerRotation.X += Game.Mouse.Movement.Y * -20

                            'controller moviment support (xbox360)
                            If controller.IsConnected Then
                                gunnerRotation.Z += controller.ThumbSticks.Right.X * XBOXGunnerCamSensitive * -1
                                gunnerRotation.X += controller.ThumbSticks.Right.Y * XBOXGunnerCamSensitive
                            End If

                            ' Last mode: yaw is held within 50 either side and pitch between -70
                            ' and -5, so the view always looks down.
                            If camMode = myHeli.cameras.Count Then  'gun, main gun 180 degrees
                                'check if reached limit, change camera rotation and heli rotation
                                If (gunnerRotation.Z > 50) Then
                                    gunnerRotation.Z = 50
                                    ' At the yaw limit, the heli gets a sideways push of strength
                                    ' GunnerTurnMulti, so it keeps turning while the mouse pushes
                                    ' against the limit.
                                    myHeli.heli.ApplyForceRelative(Vector3.RelativeFront * 0.1F, Vector3.WorldEast * GunnerTurnMulti)
                                End If
                                If (gunnerRotation.Z < -50) Then
                                    gunnerRotation.Z = -50
                                    myHeli.heli.ApplyForceRelative(Vector3.RelativeFront * 0.1F, Vector3.WorldWest * GunnerTurnMulti)
                                End If
                                If (gunnerRotation.X > -5) Then
                                    gunnerRotation.X = -5
                                End If
                                If (gunnerRotation.X < -70) Then
                                    gunnerRotation.X = -70
                                End If
                            Else    'gunner, front gun with simple rotation
                                'check if reached limit, change camera rotation and heli rotation
                                If (gunnerRotation.Z < -145) Then
                                    gunnerRotation.Z = -145
                                    myHeli.heli.ApplyForceRelative(Vector3.RelativeFront * 0.1F, Vector3.WorldWest * GunnerTurnMulti)
                                ElseIf (gunnerRotation.Z > -60) Then
                                    gunnerRotation.Z = -60
                                    myHeli.heli.ApplyForceRelative(Vector3.RelativeFront * 0.1F, Vector3.WorldEast * GunnerTurnMulti)
                                End If
                                ' First gunner mode: yaw is held between -145 and -60, pitch
                                ' between -60 and 40; the yaw limits push the heli the same way as
                                ' in the last mode.
                                If (gunnerRotation.X > 40) Then
                                    gunnerRotation.X = 40
                                End If
                                If (gunnerRotation.X < -60) Then
                                    gunnerRotation.X = -60
                                End If
                            End If

                            camAux.Rotation = myHeli.heli.Rotation + gunnerRotation

                            ' get range distance between 3dvehicle image and 3d fake camera
                            If Exists(gunnerWeapon) Then

                                Dim tmpRange As Double
                                If camMode = myHeli.cameras.Count - 1 Then 'gun, main gun 180 degrees
                                    ' The first gunner mode may fire only when tmpRange is between
                                    ' 1 and 1.9. tmpRange is the distance between the camera's and
                                    ' the nose's unit directions, which is 2 sin of half the angle
                                    ' between them, so only aims about 60 to 144 degrees off the
                                    ' nose pass. The last mode uses 1.5, which always passes.
                                    tmpRange = (camAux.Direction - Helper.RotationToDirection(myHeli.heli.Rotation)).DistanceTo(Vector3.Zero)

                                Else
                                    tmpRange = 1.5    'always can fire
                                End If
                                ' Rotation for the weapon model, built from the camera rotation: Z
                                ' minus 270, Y the negated pitch, X set to 0.
                                Dim traceAux As Vector3 = camAux.Rotation
                                traceAux.Z = traceAux.Z - 270
                                traceAux.Y = traceAux.X * -1
                                traceAux.X = 0

                                If camMode = myHeli.cameras.Count - 1 Then 'gun, main gun 180 degrees
                                    ' In the first gunner mode the weapon is set 0.3 ahead of the
                                    ' camera and 0.4 below it on every tick.
                                    gunnerWeapon.Position = camAux.Position + camAux.Direction * 0.3F + Vector3.WorldDown * 0.4F
                                    gunnerWeapon.Rotation = traceAux
                                End If

                                If tmpRange > 1 AndAlso tmpRange < 1.9 Then    'valid range for ok aim, if None shooting is because of gun warming (very hot gun) 
                                    If CannonUseTime < 100 Then
                                        If Player.Character.Health > 0 Then
                                            ' Gunner fire uses hkShoot, Space or the pad's A
                                            ' button. The heli's timeWaitShootCannon paces the
                                            ' shots, and a tick held back by it only counts it
                                            ' down.
                                            If Game.isKeyPressed(hkShoot) OrElse Game.isKeyPressed(Keys.Space) OrElse (controller.IsConnected AndAlso controller.IsButtonDown(XnaInput.Buttons.A)) Then
                                                'shoot bullets
                                                currentGun = 0
                                                If (myHeli.timeWaitShootCannon <= 0) Then
                                                    myHeli.timeWaitShootCannon = myHeli.timeWaitShoot
                                                    Native.Function.Call("PLAY_SOUND_FROM_vehicle", -1, myHeli.soundShootCannon, myHeli.heli)
                                                    Dim posSrc As Vector3
                                                    Dim posShoot As Vector3

                                                    If camMode = myHeli.cameras.Count - 1 Then 'good trace for main gun
                                                        Native.Function.Call(Of Integer)("TRIGGER_PTFX_ON_obj", "muz_smg", gunnerWeapon, 0.5, 0, 0, 0, 0, 0, 2.0)
                                                        Native.Function.Call(Of Integer)("TRIGGER_PTFX_on_obj", "wpn_bullet_trace", gunnerWeapon, 0.5, 0, 0, 0, 90.0, 0, 3.0)
                                                        ' Each shot moves the weapon back along the view by
                                                        ' a random amount of up to 0.05.
                                                        gunnerWeapon.Position -= camAux.Direction * TRandom.NextDouble * 0.05F

                                                        posSrc = gunnerWeapon.Position + camAux.Direction * 2
                                                    Else
                                                        posSrc = camAux.Position + camAux.Direction
                                                        gunnerWeapon.Position = camAux.Position - camAux.Direction
                                                        gunnerWeapon.Rotation = traceAux
                                                        Native.Function.Call(Of Integer)("TRIGGER_PTFX_on_obj", "wpn_bullet_trace", gunnerWeapon, 0, 0, -1.5 * TRandom.NextDouble, 0, 90.0, 0, 3.0)

                                                    End If

                                                    ' Bullets go from posSrc toward a point 600 ahead,
                                                    ' jittered within 5: three per shot, with damage 25,
                                                    ' 20 and 15.
                                                    posShoot = posSrc + camAux.Direction * 600
                                                    posShoot = posShoot.Around(5.0F)

                                                    Native.Function.Call("FIRE_SINGLE_BULLET", posSrc.X, posSrc.Y, posSrc.Z, posShoot.X, posShoot.Y, posShoot.Z, 25)
                                                    Native.Function.Call("FIRE_SINGLE_BULLET", posSrc.X, posSrc.Y, posSrc.Z, posShoot.X, posShoot.Y, posShoot.Z, 20)
                                                    Native.Function.Call("FIRE_SINGLE_BULLET", posSrc.X, posSrc.Y, posSrc.Z, posShoot.X, posShoot.Y, posShoot.Z, 15)
                                                    bCheckWantedIncrease = True
                                                    ' Adds 0.5 per shot, as the cabin cannon does, but
                                                    ' an overheat sets 150, so the lockout lasts 101
                                                    ' cooling ticks instead of 201.
                                                    CannonUseTime = CannonUseTime + 0.5
                                                    If CannonUseTime >= 100 Then
                                                        CannonUseTime = 150     '50% lighter warmup if gun neverwarms down 
                                                    End If
                                                    ShootingTime = 100
                                                    ' Each shot moves the aim by a small random amount:
                                                    ' 0.002 in the first gunner mode, 0.0035 in the
                                                    ' last.
                                                    If camMode = myHeli.cameras.Count - 1 Then 'good trace for main gun
                                                        camAux.Direction = camAux.Direction.Around(0.002)
                                                    Else
                                                        camAux.Direction = camAux.Direction.Around(0.0035)
                                                    End If


                                                Else
                                                    myHeli.timeWaitShootCannon = myHeli.timeWaitShootCannon - intervalFix()

                                                End If
                                            End If
                                        End If
                                    Else
                                        bBlinkGunIcon = True
                                    End If
                                End If
                            End If
                            'end gunner mode
                        Else
                            ' Cabin views take the heli's rotation, so they look where the nose
                            ' points.
                            camAux.Rotation = myHeli.heli.Rotation
                        End If

                        If Not camAux.IsActive Then
                            camAux.Activate()
                        End If
                    Else
                        If (camAux.IsActive) Then
                            camAux.Deactivate()
                        End If
                    End If

                    ' Vision markers exist only in the last mode. Every other mode deletes them on
                    ' every tick.
                    If camMode = myHeli.cameras.Count Then 'night vision cam & thermal vision cam
                        NVTick()
                    Else
                        ClearNVLists()
                    End If


                    ' Held hotkeys: the cannon and mini rockets fire again on every tick, and each
                    ' shot marks a wanted-level check.
                    If (myHeli.cannons.Count > 0) AndAlso Game.isKeyPressed(hkShootCannon) Then
                        shootGun(hkShootCannon)
                        bCheckWantedIncrease = True
                    End If
                    If (myHeli.miniRockets.Count > 0) AndAlso Game.isKeyPressed(hkShootHellFire) Then
                        shootGun(hkShootHellFire)
                        bCheckWantedIncrease = True
                    End If

                    'check rockets targets
                    If (myHeli.rockets.Count > 0) AndAlso camMode < myHeli.cameras.Count - 1 AndAlso Player.Character.Health > 0 Then

                        ' Lock-on runs only with rockets fitted, from the game camera or a cabin
                        ' view, while the player is alive.
                        If timeSearchTargets <= 0 Then
                            timeSearchTargets = 350
                            ' Candidates are vehicles within 190 of a point 200 ahead of the nose,
                            ' refreshed every 350. Between refreshes the old array is reused, and
                            ' Exists filters out vehicles gone since.
                            possibleTargetsList = World.GetVehicles(myHeli.heli.Position + Helper.RotationToDirection(myHeli.heli.Rotation) * 200, 190)
                        Else
                            timeSearchTargets = timeSearchTargets - intervalFix()
                        End If
                        Dim targetDist As Double = 1000
                        Dim lastActualTarget As Vehicle = actualTarget
                        actualTarget = Nothing
                        If Exists(possibleTargetsList) Then
                            For Each veh As Vehicle In possibleTargetsList
                                If Exists(veh) AndAlso veh.Health > 0 AndAlso veh <> myHeli.heli AndAlso veh.isOnScreen Then
                                    Dim camDist As Double = veh.Position.DistanceTo(Game.CurrentCamera.Position)
                                    Dim raycastPoint As Vector3
                                    ' The aim ray runs along the heli's nose from the game camera
                                    ' at mode 0, or along camAux's view otherwise. It is sampled
                                    ' at the candidate's own distance from the camera.
                                    If camMode = 0 Then
                                        raycastPoint = Game.CurrentCamera.Position + Helper.RotationToDirection(myHeli.heli.Rotation) * camDist
                                    Else
                                        raycastPoint = camAux.Position + camAux.Direction * camDist
                                    End If
                                    Dim fTargetDist As Double = veh.Position.DistanceTo(raycastPoint)

                                    ' A vehicle counts when it is within a quarter of its camera
                                    ' distance from that point; at 120 away it must be within 30.
                                    ' The one closest to the ray wins.
                                    If fTargetDist < camDist / 4 Then     'target near the first raycastPoint
                                        If (Not Exists(actualTarget)) OrElse (Exists(actualTarget) AndAlso fTargetDist < targetDist) Then
                                            targetDist = fTargetDist
                                            actualTarget = veh
                                        End If
                                    End If

                                End If
                            Next
                        End If
                        If Exists(actualTarget) Then
                            If bDrawTargetHUD Then drawTargetedHUD(actualTarget)
                            ' A change of target restarts the lock.
                            If (Exists(lastActualTarget) AndAlso lastActualTarget <> actualTarget) Then
                                timeLockingRocket = 0
                            End If
                            ' Until the timer reaches 250, the target is withheld from shootRocket
                            ' and the marker blinks by flipping on every tick; at 25 FPS that is
                            ' 25 ticks.
                            If timeLockingRocket < 250 Then
                                timeLockingRocket = timeLockingRocket + intervalFix()
                                actualTarget = Nothing
                                bDrawTargetHUD = Not bDrawTargetHUD
                            Else
                                bDrawTargetHUD = True
                                If Exists(actualTarget) Then
                                    ' While locked on a helicopter, the long beep is stopped and
                                    ' started again on every tick.
                                    If actualTarget.Model.isHelicopter Then
                                        stopSound(idSndBeepWarning)
                                        If (newSoundId(idSndBeepWarning)) Then
                                            Native.Function.Call("PLAY_SOUND_FROM_vehicle", idSndBeepWarning, "police_computer_beep_long", Player.Character.CurrentVehicle)
                                        End If
                                    End If
                                End If


                            End If
                        Else
                            timeLockingRocket = 0
                            bDrawTargetHUD = False
                        End If

                    End If

                Else
                    ' Outside the bound heli, vision markers are removed on every tick.
                    ClearNVLists()
                End If

            End If
        End If
    End Sub

    ''' <summary>
    ''' Runs on every tick in the last camera mode. Every 300 it deletes holders whose target is
    ''' gone or whose fade has ended, stops there if vision is off, then scans all peds and vehicles
    ''' and gives each new one a holder. Lights are re-placed on every tick.
    ''' </summary>
    Private Sub NVTick()
        If timeWaitRefreshNV <= 0 Then
            timeWaitRefreshNV = 300
            'delete NVped and NVVeh
            For Each tmp As NVPed In NVPedList
                ' A holder goes when its target no longer exists, or when its death fade has
                ' started and passed 0.
                If Not Exists(tmp.p) OrElse (tmp.removeTime <> -666) AndAlso tmp.removeTime <= 0 Then
                    tmp.delete()
                End If
            Next
            For Each tmp As NVVeh In NVVehList
                If Not Exists(tmp.v) OrElse (tmp.removeTime <> -666) AndAlso tmp.removeTime <= 0 Then
                    tmp.delete()
                End If
            Next

            If NVMode = 2 Then
                Exit Sub    'night vision is off
            End If

            Dim tmpCreated As Boolean = False
            Dim foundInList As Boolean = False
            Dim newNV As NVPed
            Dim newVeh As NVVeh

            ' Every ped except the player is looked up by reference among the holders. A ped with
            ' no holder gets a new one, or takes over the slot of an entry whose ped is gone.
            NVFoundPed = World.GetAllPeds()
            For Each tmpPed As Ped In NVFoundPed
                If Exists(tmpPed) AndAlso tmpPed <> Player.Character Then
                    foundInList = False
                    tmpCreated = False
                    For Each tmpNV As NVPed In NVPedList
                        If tmpNV.p = tmpPed Then
                            foundInList = True
                            Exit For
                        End If
                    Next
                    ' A new ped takes over the place of the first entry whose ped is gone, with
                    ' fresh lights, before a new entry is made.
                    If Not foundInList Then
                        For Each tmpNV As NVPed In NVPedList
                            If Not Exists(tmpNV.p) Then
                                newNV = tmpNV
                                tmpCreated = True
                                Exit For
                            End If
                        Next
                        If Not tmpCreated Then
                            newNV = New NVPed
                            newNV.p = tmpPed
                            NVPedList.Add(newNV)
                        Else
                            NVPedList(NVPedList.IndexOf(newNV)) = New NVPed With {.p = tmpPed}
                        End If
                    End If
                End If
            Next
            ' Runs backwards: holders whose ped is gone lose their lights and are removed.
            For c As Int16 = NVPedList.Count - 1 To 0 Step -1
                If Not Exists(NVPedList(c).p) Then
                    NVPedList(c).delete()
                    NVPedList.RemoveAt(c)
                End If
            Next

            NVFoundVeh = World.GetAllVehicles()
            For Each tmpVeh As Vehicle In NVFoundVeh
                ' Only living vehicles other than the player's own are marked.
                If Exists(tmpVeh) AndAlso tmpVeh.Health > 0 AndAlso tmpVeh <> Player.Character.CurrentVehicle Then
                    foundInList = False
                    For Each tmpNV As NVVeh In NVVehList
                        If tmpNV.v = tmpVeh Then
                            foundInList = True
                            Exit For
                        End If
                    Next
                    If Not foundInList Then
                        tmpCreated = False
                        For Each tmpNV As NVVeh In NVVehList
                            If Not Exists(tmpNV.v) Then
                                newVeh = tmpNV
                                tmpCreated = True
                                Exit For
                            End If
                        Next
                        If Not tmpCreated Then
                            newVeh = New NVVeh
                            newVeh.v = tmpVeh
                            NVVehList.Add(newVeh)
                        Else
                            NVVehList(NVVehList.IndexOf(newVeh)) = New NVVeh With {.v = tmpVeh}
                        End If
                    End If
                End If
            Next
            For c As Int16 = NVVehList.Count - 1 To 0 Step -1
                If Not Exists(NVVehList(c).v) Then
                    NVVehList(c).delete()
                    NVVehList.RemoveAt(c)
                End If
            Next

        Else
            timeWaitRefreshNV = timeWaitRefreshNV - intervalFix()
        End If

        For Each tmp As NVPed In NVPedList
            ' Each holder places and lights its own markers from the current camera.
            tmp.update(Game.CurrentCamera)
        Next
        For Each tmp As NVVeh In NVVehList
            tmp.update(Game.CurrentCamera)
        Next

    End Sub

    ''' <summary>
    ''' Deletes every holder together with its lights. It is called whenever vision should show
    ''' nothing, which outside the last camera mode is on every tick.
    ''' </summary>
    Private Sub ClearNVLists()
        For c As Int16 = NVPedList.Count - 1 To 0 Step -1
            NVPedList(c).delete()
            NVPedList.RemoveAt(c)
        Next
        For c As Int16 = NVVehList.Count - 1 To 0 Step -1
            NVVehList(c).delete()
            NVVehList.RemoveAt(c)
        Next
    End Sub

    ''' <summary>
    ''' Once per 1000, and only with a wanted level above 1, looks within 300 for helicopters that
    ''' have a living driver, are not the player's and are not listed yet. For each configured model
    ''' flagged enemy, it builds a Heli for that vehicle with enabled cannons, up to two rockets and
    ''' a red blip, and disarms its occupants.
    ''' </summary>
    Private Sub searchForEnemies()
        If timeWaitSearchEnemyHeli <= 0 Then
            timeWaitSearchEnemyHeli = 1000
            If Native.Function.Call(Of Boolean)("IS_WANTED_LEVEL_GREATER", Player, 1) Then
                Dim bSkipHeli As Boolean = False
                For Each tmpVeh As Vehicle In World.GetVehicles(Player.Character.Position, 300)
                    If Exists(tmpVeh) Then
                        If tmpVeh.Model.isHelicopter AndAlso tmpVeh <> Player.Character.CurrentVehicle Then
                            If Exists(tmpVeh.GetPedOnSeat(VehicleSeat.Driver)) AndAlso tmpVeh.Health > 0 Then
                                bSkipHeli = False
                                For Each tmpHeli As Heli In EnemyHeliList
                                    If tmpHeli.heli = tmpVeh Then
                                        bSkipHeli = True
                                        Exit For
                                    End If
                                Next
                                If Not bSkipHeli Then
                                    ' A helicopter carrying the player, even as a passenger, is
                                    ' not made an enemy.
                                    For Each lastP As Ped In World.GetPeds(tmpVeh.Position, 20)
                                        If Exists(lastP) AndAlso lastP.CurrentVehicle = tmpVeh AndAlso lastP = Player.Character Then
                                            bSkipHeli = True
                                            Exit For
                                        End If
                                    Next
                                End If
                                If Not bSkipHeli Then
                                    Dim newEnemyHeli As Heli
                                    For Each tmpHeli As Heli In HeliList
                                        If tmpHeli.enemy Then
                                            If tmpHeli.model = tmpVeh.Model Then
                                                newEnemyHeli = New Heli
                                                newEnemyHeli.heli = tmpVeh

                                                For Each tmpC As Cannon In tmpHeli.cannons
                                                    If tmpC.enabled Then
                                                        Dim lastCannon As New Cannon
                                                        lastCannon.offset = tmpC.offset
                                                        ' Enemy cannons always deal 25, whatever damage the
                                                        ' configuration sets.
                                                        lastCannon.damage = 25
                                                        newEnemyHeli.cannons.Add(lastCannon)
                                                    End If
                                                Next

                                                For Each tmpR As Rocket In tmpHeli.rockets
                                                    Dim rocketAux As New Rocket
                                                    ' Takes the object of an idle rocket whose object
                                                    ' still exists; that rocket may still belong to a
                                                    ' configuration, so it keeps none. Otherwise the new
                                                    ' Rocket gets its object created by hide().
                                                    If idleRockets.Count > 0 AndAlso Exists(idleRockets(0).r) Then
                                                        rocketAux.r = idleRockets(0).r
                                                        idleRockets(0).r = Nothing
                                                        idleRockets.RemoveAt(0)
                                                    End If
                                                    ' mineRocket False marks enemy rockets: they switch
                                                    ' to released flares and damage their target on
                                                    ' impact.
                                                    rocketAux.mineRocket = False
                                                    rocketAux.attachOffset = tmpR.attachOffset
                                                    rocketAux.rocket_heli = newEnemyHeli
                                                    ' Enemy rockets get 0.8 of the push, 20 per tick
                                                    ' instead of 25.
                                                    rocketAux.flightSpeedMulti = 0.8
                                                    ' hide creates the object if none was taken from the
                                                    ' pool and resets the state; attach then fixes the
                                                    ' object to the enemy vehicle at the configured
                                                    ' offset.
                                                    rocketAux.hide()
                                                    rocketAux.attach(tmpVeh)
                                                    newEnemyHeli.rockets.Add(rocketAux)
                                                    ' At most two rockets per enemy heli: the loop stops
                                                    ' as soon as two are in the list.
                                                    If newEnemyHeli.rockets.Count > 1 Then Exit For
                                                Next
                                                newEnemyHeli.tblip = tmpVeh.AttachBlip()
                                                If Exists(newEnemyHeli.tblip) Then
                                                    newEnemyHeli.tblip.Friendly = False
                                                    newEnemyHeli.tblip.Color = BlipColor.Red
                                                End If


                                                For Each lastP As Ped In World.GetPeds(tmpVeh.Position, 20)
                                                    If Exists(lastP) AndAlso lastP.CurrentVehicle = tmpVeh Then
                                                        ' Occupants lose their weapons, so the heli fights
                                                        ' only with this script's cannon and rockets.
                                                        lastP.Weapons.RemoveAll()
                                                    End If
                                                Next
                                                EnemyHeliList.Add(newEnemyHeli)
                                            End If
                                        End If
                                    Next
                                End If
                            End If
                        End If
                    End If
                Next
            End If

        Else
            timeWaitSearchEnemyHeli = timeWaitSearchEnemyHeli - intervalFix()
        End If


    End Sub

    ''' <summary>
    ''' Updates every tracked enemy heli. It removes gone or expired ones and pools their rockets,
    ''' starts a removal countdown on death, runs the shared aim test, keeps cannon bursts going,
    ''' reattaches and flies rockets, and raises the missile alarm. Any exception ends the whole
    ''' pass without a message.
    ''' </summary>
    Private Sub enemyTick()
        Dim fDist As Double = 0
        Dim bRocketHoming As Boolean = False
        If timeWaitCheckEnemyAim > 0 Then
            timeWaitCheckEnemyAim = timeWaitCheckEnemyAim - intervalFix()
        End If
        'check removed helis 
        Try
            For i As Int16 = EnemyHeliList.Count - 1 To 0 Step -1
                ' Removal happens when the vehicle is gone or its death countdown has passed 0.
                ' The blip is deleted, every rocket, flying or waiting, is hidden and added once
                ' to idleRockets, and the vehicle is released to the game.
                If (Not Exists(EnemyHeliList(i).heli)) OrElse (EnemyHeliList(i).removeTime <> -666) AndAlso EnemyHeliList(i).removeTime <= 0 Then
                    If Exists(EnemyHeliList(i).tblip) Then
                        EnemyHeliList(i).tblip.Delete()
                    End If
                    For Each lastRocket As Rocket In EnemyHeliList(i).rocketReattachList
                        lastRocket.hide()
                        If idleRockets.IndexOf(lastRocket) < 0 Then
                            idleRockets.Add(lastRocket)
                        End If
                    Next
                    For Each lastRocket As Rocket In EnemyHeliList(i).rockets
                        lastRocket.hide()
                        If idleRockets.IndexOf(lastRocket) < 0 Then
                            idleRockets.Add(lastRocket)
                        End If
                    Next
                    If Exists(EnemyHeliList(i).heli) Then EnemyHeliList(i).heli.NoLongerNeeded()
                    EnemyHeliList.RemoveAt(i)
                Else
                    ' A dead heli's removal countdown starts once, at 5000. The tick it ends skips
                    ' the rest, and the next pass removes the heli.
                    If EnemyHeliList(i).heli.Health <= 0 AndAlso EnemyHeliList(i).removeTime = -666 Then
                        EnemyHeliList(i).removeTime = 5000
                    End If
                    If EnemyHeliList(i).removeTime > 0 Then
                        EnemyHeliList(i).removeTime = EnemyHeliList(i).removeTime - intervalFix()
                        If EnemyHeliList(i).removeTime <= 0 Then
                            Continue For
                        End If
                    End If
                    If timeWaitCheckEnemyAim <= 0 Then
                        timeWaitCheckEnemyAim = 100
                        If EnemyHeliList(i).heli.Health > 0 AndAlso Player.Character.Health > 0 Then
                            ' An attack needs a wanted level above 2 and the player within 300
                            ' when in the bound heli, or within 150 otherwise.
                            If Native.Function.Call(Of Boolean)("IS_WANTED_LEVEL_GREATER", Player, 2) Then 'player is noob, kill anyway
                                fDist = EnemyHeliList(i).heli.Position.DistanceTo(Player.Character.Position)
                                If (isInHeli() AndAlso fDist < 300) OrElse (Not isInHeli() AndAlso fDist < 150) Then
                                    Dim heliPedDriver As Ped = EnemyHeliList(i).heli.GetPedOnSeat(VehicleSeat.Driver)
                                    If Exists(heliPedDriver) AndAlso heliPedDriver.Health > 0 Then
                                        ' fTargetDist is how far the player is from the point
                                        ' fDist along the enemy's facing, so it is small when the
                                        ' heli points at the player. Example: fDist 200 with the
                                        ' player 80 off the line passes the rocket test (under
                                        ' 100) but not the cannon test (under 50).
                                        Dim raycastDirection As Vector3 = Helper.RotationToDirection(EnemyHeliList(i).heli.Rotation)
                                        Dim raycastPoint As Vector3 = EnemyHeliList(i).heli.Position + raycastDirection * fDist   'camDist
                                        Dim fTargetDist As Double = Player.Character.Position.DistanceTo(raycastPoint)
                                        'fire rocket on player (in a car only if EnemyShootRocketOnCar is set)
                                        If Native.Function.Call(Of Boolean)("IS_WANTED_LEVEL_GREATER", Player, 5) _
                                        AndAlso Exists(Player.Character.CurrentVehicle) AndAlso fTargetDist < fDist / 2 _
                                        AndAlso EnemyHeliList(i).timeWaitShootRocketAgain <= 0 Then
                                            ' A rocket needs a wanted level above 5, the player in
                                            ' some vehicle, the aim test and an expired cooldown.
                                            ' At a vehicle that is not the bound heli,
                                            ' EnemyShootRocketOnCar must also be set.
                                            If (EnemyShootRocketOnCar AndAlso Not isInHeli()) OrElse isInHeli() Then
                                                EnemyHeliList(i).shootRocket(Player.Character.CurrentVehicle, raycastDirection, True)
                                                ' The proofing takes effect at once, and
                                                ' timeRestoreExplodProof clears it later in
                                                ' general_tick.
                                                Player.Character.CurrentVehicle.MakeProofTo(False, False, True, False, False)    '   .ExplosionProofForRocket = True
                                                timeRestoreExplodProof = 5000

                                                EnemyHeliList(i).timeWaitShootRocketAgain = EnemyTimeWaitShootRocket
                                            End If
                                        End If
                                        'shoot using cannon (in a car only if EnemyShootCannonOnCar is set)
                                        If (EnemyShootCannonOnCar AndAlso Not isInHeli()) _
                                        OrElse (isInHeli() AndAlso EnemyHeliList(i).cannons.Count > 0) Then
                                            ' The cannon needs a tighter aim: within a sixth of
                                            ' fDist when closer than 30, within a quarter
                                            ' otherwise. Each time the test passes it sets 250 of
                                            ' continuous fire.
                                            If (EnemyHeliList(i).heli.Position.DistanceTo(Player.Character.Position) > 30 _
                                            AndAlso fTargetDist < fDist / 4) _
                                            OrElse (EnemyHeliList(i).heli.Position.DistanceTo(Player.Character.Position) <= 30 _
                                            AndAlso fTargetDist < fDist / 6) Then
                                                EnemyHeliList(i).timeKeepCannonShoot = 250
                                            End If
                                            'try tail player heli to help the aim
                                            If fTargetDist < fDist * 0.7 Then
                                                ' Within 0.7 of fDist the enemy is pushed up or down
                                                ' toward the player's height, harder the further the
                                                ' player is off its line.
                                                If EnemyHeliList(i).heli.Position.Z > Player.Character.Position.Z Then
                                                    EnemyHeliList(i).heli.ApplyForceRelative(Vector3.RelativeFront * 0.5F, Vector3.WorldUp * fTargetDist * 0.1)
                                                Else
                                                    EnemyHeliList(i).heli.ApplyForceRelative(Vector3.RelativeFront * 0.5F, Vector3.WorldDown * fTargetDist * 0.1)
                                                End If
                                            End If
                                        End If
                                    End If
                                End If
                                'end player if WantedLevel>=2 
                            End If
                        End If
                    End If
                    'cooldown rocket wait fire
                    If EnemyHeliList(i).timeWaitShootRocketAgain > 0 Then
                        EnemyHeliList(i).timeWaitShootRocketAgain = EnemyHeliList(i).timeWaitShootRocketAgain - intervalFix()
                    End If
                    'keep shooting with cannon for an time
                    If EnemyHeliList(i).timeKeepCannonShoot > 0 Then
                        ' Fires on every tick while the burst lasts, along the heli's current
                        ' facing rather than at the player.
                        EnemyHeliList(i).timeKeepCannonShoot = EnemyHeliList(i).timeKeepCannonShoot - intervalFix()
                        EnemyHeliList(i).shootCannon(Helper.RotationToDirection(EnemyHeliList(i).heli.Rotation))
                    End If
                    'always reattach all rockets until no more rockets to reattach
                    For c As Int16 = EnemyHeliList(i).rocketReattachList.Count - 1 To 0 Step -1
                        ' Enemy rockets reload the same way as the player's: each exploded rocket
                        ' returns after its 100 wait.
                        If EnemyHeliList(i).rocketReattachList(c).timeWaitAttach > 0 Then
                            EnemyHeliList(i).rocketReattachList(c).timeWaitAttach = EnemyHeliList(i).rocketReattachList(c).timeWaitAttach - intervalFix()
                            If EnemyHeliList(i).rocketReattachList(c).timeWaitAttach <= 0 Then
                                EnemyHeliList(i).rocketReattachList(c).attach()
                                EnemyHeliList(i).rocketReattachList.RemoveAt(c)
                            End If
                        End If
                    Next

                    ' Any enemy rocket still homing (locked) sets off the warning sound and HUD
                    ' alarm, but only while the player is in the custom heli. The sound starts
                    ' once, after the loop, when the first homing rocket shows.
                    Dim rocketLocked As Boolean = False
                    'run enemy rockets moviment and check if the player is the target
                    For Each tmpR As Rocket In EnemyHeliList(i).rockets
                        If tmpR.launched Then
                            tmpR.fly()
                            If tmpR.locked Then
                                rocketLocked = True
                            End If
                        End If
                    Next

                    If isInHeli() Then
                        If rocketLocked Then
                            bRocketHoming = True
                            bDrawMissileAlarm = True
                        End If
                    Else
                        bDrawMissileAlarm = False
                    End If
                    'End rocket attack player
                End If
            Next
            ' The warning sounds only on the change from no homing rocket to one, not on every
            ' tick.
            If bRocketHoming AndAlso Not bWarningSounding Then
                sndWarning.Play()
            End If
            bWarningSounding = bRocketHoming
        Catch
        End Try
    End Sub

    ''' <summary>
    ''' Draws a cross of eight red checkpoints around the target. camObjectAux sits 20 behind the
    ''' camera with its rotation, so its position minus GetOffsetPosition(RelativeTop * 2) is two
    ''' units down in screen terms. The steps leave markers 2 and 4 below, 2 and 4 above, then 2 and
    ''' 4 left and right, each sized distance / 100 (2 at 200 away).
    ''' </summary>
    Private Sub drawTargetedHUD(ByVal target As Vehicle)
        'draw an "fake aim" hud on the target ;)
        camObjectAux.Position = Game.CurrentCamera.Position - Game.CurrentCamera.Direction * 20.0F
        camObjectAux.Rotation = Game.CurrentCamera.Rotation
        Dim distAux As Double = target.Position.DistanceTo(Game.CurrentCamera.Position) / 100
        Dim dst As Vector3 = target.Position
        dst = dst + camObjectAux.Position - camObjectAux.GetOffsetPosition(Vector3.RelativeTop * 2)
        Native.Function.Call("DRAW_CHECKPOINT", dst.X, dst.Y, dst.Z, 1 * distAux, 255, 0, 0)
        dst = dst + camObjectAux.Position - camObjectAux.GetOffsetPosition(Vector3.RelativeTop * 2)
        Native.Function.Call("DRAW_CHECKPOINT", dst.X, dst.Y, dst.Z, 1 * distAux, 255, 0, 0)
        dst = dst + camObjectAux.Position - camObjectAux.GetOffsetPosition(Vector3.RelativeBottom * 6)
        Native.Function.Call("DRAW_CHECKPOINT", dst.X, dst.Y, dst.Z, 1 * distAux, 255, 0, 0)
        dst = dst + camObjectAux.Position - camObjectAux.GetOffsetPosition(Vector3.RelativeBottom * 2)
        Native.Function.Call("DRAW_CHECKPOINT", dst.X, dst.Y, dst.Z, 1 * distAux, 255, 0, 0)

        dst = dst + camObjectAux.Position - camObjectAux.GetOffsetPosition(Vector3.RelativeTop * 4)
        dst = dst + camObjectAux.Position - camObjectAux.GetOffsetPosition(Vector3.RelativeRight * 2)
        Native.Function.Call("DRAW_CHECKPOINT", dst.X, dst.Y, dst.Z, 1 * distAux, 255, 0, 0)
        dst = dst + camObjectAux.Position - camObjectAux.GetOffsetPosition(Vector3.RelativeRight * 2)
        Native.Function.Call("DRAW_CHECKPOINT", dst.X, dst.Y, dst.Z, 1 * distAux, 255, 0, 0)
        dst = dst + camObjectAux.Position - camObjectAux.GetOffsetPosition(Vector3.RelativeLeft * 6)
        Native.Function.Call("DRAW_CHECKPOINT", dst.X, dst.Y, dst.Z, 1 * distAux, 255, 0, 0)
        dst = dst + camObjectAux.Position - camObjectAux.GetOffsetPosition(Vector3.RelativeLeft * 2)
        Native.Function.Call("DRAW_CHECKPOINT", dst.X, dst.Y, dst.Z, 1 * distAux, 255, 0, 0)
    End Sub

    ''' <summary>
    ''' True only when a configuration is bound, its vehicle exists, and the player sits in exactly
    ''' that vehicle. While getting in or out, the player does not count as in the heli.
    ''' </summary>
    Private Function isInHeli() As Boolean
        If Exists(myHeli) AndAlso Exists(myHeli.heli) AndAlso Player.Character.CurrentVehicle = myHeli.heli AndAlso Player.Character.isSittingInVehicle Then
            Return True
        End If
        Return False
    End Function

    ''' <summary>
    ''' Check if pede enter in an custom heli or player exit the vehicle
    ''' </summary>
    ''' <remarks></remarks>
    Private Sub setHeli(Optional ByVal especific_heli As Heli = Nothing)
        ' Entering or switching vehicles binds the matching configuration. Without a current
        ' vehicle, the code goes to the cleanup below.
        If Exists(Player.Character.CurrentVehicle) Then
            If Exists(myHeli) Then
                ' Already in the bound vehicle: all setup is skipped and the code jumps to the
                ' label in the Else branch for the exit checks.
                If Not Exists(myHeli.heli) OrElse myHeli.heli <> Player.Character.CurrentVehicle Then
                Else
                    GoTo SkipSettings
                End If
            End If
            If Not Exists(especific_heli) Then
                ' When switching helis, the old entry's rockets and mini rockets are hidden before
                ' the entry is replaced.
                If Exists(myHeli) Then
                    For Each tmp As Rocket In myHeli.rockets
                        tmp.hide()
                    Next
                    For Each tmp As Rocket In myHeli.miniRockets
                        tmp.hide()
                    Next
                End If
                myHeli = Nothing
                'check if the heli exists in the list of custom helis
                For Each tmpheli As Heli In HeliList
                    ' The first configuration with the vehicle's model wins. A vehicle with no
                    ' configuration leaves myHeli Nothing and returns.
                    If (tmpheli.model = Player.Character.CurrentVehicle.Model) Then
                        myHeli = tmpheli
                        Exit For
                    End If
                Next
                If Exists(myHeli) Then
                    'generate missiles to attach onto it :D
                Else
                    Exit Sub
                End If
            Else
                'set a heli created by heli edit
                myHeli = especific_heli
            End If

            ' The shared HeliList entry now holds this vehicle, so myHeli.heli and the rocket_heli
            ' of its rockets all point here.
            myHeli.heli = Player.Character.CurrentVehicle
            'set each mini rocket and each rocket linked to main heli object and attach rockets

            'default 7 decoy miniRockets if is null
            If (myHeli.miniRockets.Count = 0) Then
                ' Built only once per entry: 7 mini rockets per enabled setting, so 2 settings
                ' give 14. Each copies its setting's look and flight values and takes a pooled
                ' object when one exists.
                For c As Int16 = 1 To 7
                    For Each tmpR As Rocket In myHeli.miniRocketsSetting
                        If tmpR.enabled Then
                            Dim newMR As New Rocket
                            newMR.mineRocket = True
                            If idleMiniRockets.Count > 0 AndAlso Exists(idleMiniRockets(0).r) Then
                                newMR.r = idleMiniRockets(0).r
                                idleMiniRockets.RemoveAt(0)
                            End If
                            newMR.attachOffset = tmpR.attachOffset
                            newMR.SimpleRocket = False
                            newMR.explodeMulti = tmpR.explodeMulti
                            newMR.flightSound = tmpR.flightSound
                            newMR.flightSpeedMulti = tmpR.flightSpeedMulti
                            newMR.shootSound = tmpR.shootSound
                            newMR.trailSize = tmpR.trailSize
                            newMR.visibleWhenFired = tmpR.visibleWhenFired
                            newMR.visibleWhenIdle = tmpR.visibleWhenIdle
                            newMR.rocket_heli = myHeli
                            newMR.hide()
                            newMR.attach(myHeli.heli)
                            myHeli.miniRockets.Add(newMR)
                        End If
                    Next
                Next
            Else
                ' On later bindings the existing mini rockets are kept and only moved onto the new
                ' vehicle.
                For Each tmpminiR As Rocket In myHeli.miniRockets
                    If idleMiniRockets.Count > 0 AndAlso Exists(idleMiniRockets(0).r) Then
                        tmpminiR.r = idleMiniRockets(0).r
                        idleMiniRockets.RemoveAt(0)
                    End If
                    tmpminiR.mineRocket = True
                    tmpminiR.hide()
                    tmpminiR.attach(myHeli.heli)
                Next
            End If

            For Each tmpR As Rocket In myHeli.rockets
                tmpR.rocket_heli = myHeli

                ' Same pooling for rockets, but the object moves: the pooled rocket keeps none,
                ' so no two rockets share one. The pooled rocket may be tmpR itself, so the object
                ' is held aside while it is cleared. Each one is hidden before attach, so attach
                ' starts from a reset state.
                If idleRockets.Count > 0 AndAlso Exists(idleRockets(0).r) Then
                    Dim pooledObject As GTA.Object = idleRockets(0).r
                    idleRockets(0).r = Nothing
                    tmpR.r = pooledObject
                    idleRockets.RemoveAt(0)
                End If
                ' mineRocket True marks the player's rockets: they ignore flares, and their blasts
                ' raise the wanted level.
                tmpR.mineRocket = True
                tmpR.hide()
                tmpR.attach(myHeli.heli)
            Next
            'default 3 flares if is null
            If (flaresList.Count = 0) Then
                ' Flares are shared and made only once, three in all, then attached to whichever
                ' heli is bound.
                For c As Int16 = 1 To 3
                    flaresList.Add(New Flares)
                Next
            End If
            For Each tmpFlares As Flares In flaresList
                tmpFlares.attach(myHeli.heli)
            Next

            If Game.CurrentEpisode <> GameEpisode.GTAIV Then
                Player.Character.Weapons.Item(Weapon.Episodic_21).Ammo = 1
                Player.Character.Weapons.Item(Weapon.Episodic_21).Select()

            End If

            If Exists(gunnerWeapon) Then
                gunnerWeapon.FreezePosition = True
                gunnerWeapon.Visible = False
                Native.Function.Call("set_object_collision", gunnerWeapon, False)
                gunnerWeapon.Position = Vector3.Zero
            End If

            ' Each binding gives the player full armor and records the heli's health.
            Player.Character.Armor = 100

            fakeHeliHealth = myHeli.heli.Health
            myLastHeli = myHeli
        Else
SkipSettings:
            ' In another vehicle or on foot: the script camera is left, and the camera mode,
            ' vision and lock are reset.
            If Exists(myHeli) AndAlso Exists(myHeli.heli) AndAlso Player.Character.CurrentVehicle <> myHeli.heli Then
                If (camAux.IsActive) Then
                    camAux.Deactivate()
                    camMode = 0
                    ClearNVLists()
                    NVMode = 0
                    timeLockingRocket = 0
                    Native.Function.Call("CLEAR_TIMECYCLE_MODIFIER")
                End If
            End If
        End If


        ' The previously bound heli, once the player is out of it, loses any proofing it got in
        ' flight.
        If Exists(myHeli) AndAlso Exists(myHeli.heli) AndAlso myHeli.heli <> Player.Character.CurrentVehicle Then
            myHeli.heli.MakeProofTo(False, False, False, False, False)   '           .ExplosionProof = False
        End If

        If Exists(Player.Character.CurrentVehicle) Then
            If Game.CurrentEpisode <> GameEpisode.GTAIV Then
                Native.Function.Call("SET_VEHICLE_EXPLODES_ON_HIGH_EXPLOSION_DAMAGE", Player.Character.CurrentVehicle, False)
            End If
        Else
            'reset gunner cam
            If bResetPlayer Then
                ' On foot only: the player is shown again after a gunner mode, and the last heli's
                ' rockets and mini rockets go back to the pools, each added once.
                bResetPlayer = False
                gunnerWeapon.Visible = False
                Native.Function.Call("set_object_collision", gunnerWeapon, False)
                gunnerWeapon.Position = Vector3.Zero
                gunnerWeapon.FreezePosition = True

                Player.Character.Visible = True

            End If
            If Exists(myLastHeli) Then
                For Each tmpR As Rocket In myLastHeli.rockets
                    tmpR.hide()
                    If idleRockets.IndexOf(tmpR) < 0 Then
                        idleRockets.Add(tmpR)
                    End If
                Next
                For Each tmpR As Rocket In myLastHeli.miniRockets
                    tmpR.hide()
                    If idleMiniRockets.IndexOf(tmpR) < 0 Then
                        idleMiniRockets.Add(tmpR)
                    End If
                Next
                myLastHeli = Nothing
            End If
            myHeli = Nothing
        End If
    End Sub

    ''' <summary>
    ''' Console commands. heliedit turns the editor on or off; helispawn followed by a model name
    ''' creates that vehicle and warps the player into it.
    ''' </summary>
    Private Sub console_CMD(ByVal sender As Object, ByVal e As GTA.ConsoleEventArgs) Handles MyBase.ConsoleCommand
        If e.Command = "heliedit" Then
            ' Entering or leaving heliedit clears the wanted level and the enemy list, with the
            ' enemies' blips and rockets.
            Native.Function.Call("ALTER_WANTED_LEVEL", Player, 6)
            Native.Function.Call("APPLY_WANTED_LEVEL_CHANGE_NOW", Player)
            Player.WantedLevel = 0
            Player.Character.WantedByPolice = False
            For Each tmpHeli As Heli In EnemyHeliList
                If Exists(tmpHeli.tblip) Then tmpHeli.tblip.Delete()
                For Each lastRocket As Rocket In tmpHeli.rockets
                    lastRocket.hide()
                    idleRockets.Add(lastRocket)
                Next
            Next
            EnemyHeliList.Clear()
            bEditMode = Not bEditMode
            If bEditMode Then
                selectedItem = 0
                editItem = 0
                If Not Exists(Player.Character.CurrentVehicle) Then
                    myHeli = Nothing
                    Game.Console.Print("Enter in an helicopter first...")

                    bEditMode = False
                Else
                    ' With no configuration for this helicopter, a default is built: 5 cameras, 4
                    ' cannons, 2 mini rocket settings and 8 rockets. It is added to HeliList and
                    ' bound through setHeli. The last two cameras, at Y 1 and -1, become the two
                    ' gunner modes.
                    If Not Exists(myHeli) Then   'create new heli configurations
                        If Player.Character.CurrentVehicle.Model.isHelicopter Then
                            'create new heli with default value for easy edit
                            Game.Console.Print("creating heli")
                            myHeli = New Heli
                            myHeli.model_name = Player.Character.CurrentVehicle.Model.ToString
                            myHeli.model = Player.Character.CurrentVehicle.Model
                            myHeli.display_name = "my_new_heli"
                            'configure cameras
                            Game.Console.Print("creating cameras")
                            Dim lastCam As CustomCamera = New CustomCamera
                            lastCam.enabled = True
                            lastCam.offset.Y = -15
                            lastCam.offset.Z = 6
                            myHeli.cameras.Add(lastCam)
                            lastCam = New CustomCamera
                            lastCam.enabled = True
                            lastCam.offset.X = 2
                            myHeli.cameras.Add(lastCam)
                            lastCam = New CustomCamera
                            lastCam.enabled = True
                            lastCam.offset.Y = 3
                            lastCam.offset.Z = 1.8
                            myHeli.cameras.Add(lastCam)
                            lastCam = New CustomCamera
                            lastCam.enabled = True
                            lastCam.offset.Y = 1
                            lastCam.offset.Z = 1.8
                            myHeli.cameras.Add(lastCam)
                            lastCam = New CustomCamera
                            lastCam.enabled = True
                            lastCam.offset.Y = -1
                            lastCam.offset.Z = 1.8
                            myHeli.cameras.Add(lastCam)

                            'configure cannons
                            Game.Console.Print("creating cannons")

                            For c As Int16 = 1 To 4
                                Dim lastCannon As New Cannon
                                lastCannon.enabled = True
                                ' Odd c gives X 2 and even c gives X -2, so the cannons form left
                                ' and right pairs.
                                If (c Mod 2 = 0) Then
                                    lastCannon.offset.X = -2
                                Else
                                    lastCannon.offset.X = 2
                                End If
                                myHeli.cannons.Add(lastCannon)
                            Next
                            'configure minirockets
                            Game.Console.Print("creating mini rockets")

                            Dim lastR As Rocket = New Rocket
                            lastR.mineRocket = True
                            lastR.enabled = True
                            lastR.attachOffset.X = 3
                            lastR.explodeMulti = 0.5
                            lastR.trailSize = 0.5
                            lastR.SimpleRocket = False
                            lastR.flightSound = ""
                            myHeli.miniRocketsSetting.Add(lastR)

                            lastR = New Rocket
                            lastR.mineRocket = True
                            lastR.enabled = True
                            lastR.attachOffset.X = -3
                            lastR.explodeMulti = 0.5
                            lastR.SimpleRocket = False
                            lastR.flightSound = ""
                            myHeli.miniRocketsSetting.Add(lastR)
                            'configure rockets
                            Game.Console.Print("creating rockets")

                            For c As Int16 = 0 To 7
                                lastR = New Rocket
                                lastR.mineRocket = True
                                lastR.enabled = True
                                ' c of 0, 2, 4 and 6 gets X 4 and odd c gets -4. All eight keep
                                ' launchOrder 0, so a volley fires two of them.
                                If ((c + 1) Mod 2 = 0) Then
                                    lastR.attachOffset.X = -4
                                Else
                                    lastR.attachOffset.X = 4
                                End If
                                myHeli.rockets.Add(lastR)
                            Next
                            HeliList.Add(myHeli)
                            setHeli(myHeli)
                            Game.Console.Print("This helicopter don't have an config, an new config was created: " & myHeli.display_name)
                        Else
                            Game.Console.Print("Enter in an helicopter first...")
                            bEditMode = False
                        End If
                    End If
                    If bEditMode AndAlso Exists(myHeli) Then
                        Game.Console.Print("Edit mode ON...")
                        ' The heli is moved 100 above the ground at a random spot within 50, then
                        ' frozen, proofed and set level, with the player attached to it.
                        myHeli.heli.Position = (myHeli.heli.Position.ToGround + Vector3.WorldUp * 100.0F).Around(50)
                        myHeli.heli.FreezePosition = True
                        myHeli.heli.MakeProofTo(True, False, True, False, False)    'MakeProof = True
                        Player.Character.Task.ClearAllImmediately()
                        Player.Character.AttachTo(myHeli.heli, Vector3.Zero)
                        myHeli.heli.Rotation = Vector3.Zero
                    End If
                End If
            Else
                ' Leaving the editor: the heli is unfrozen and unproofed, the player goes back to
                ' the driver seat, and setHeli binds the entry again.
                Player.CanControlCharacter = True
                If Exists(myHeli) AndAlso Exists(myHeli.heli) Then
                    myHeli.heli.FreezePosition = False
                    myHeli.heli.MakeProofTo(False, False, False, False, False)      'MakeProof = False
                    Player.Character.Detach()
                    Player.Character.WarpIntoVehicle(myHeli.heli, VehicleSeat.Driver)
                    setHeli()
                    GTA.Game.Console.Print("Edit mode OFF...")
                End If
            End If

        ElseIf e.Command = "helispawn" Then
            If e.ParameterCount = 0 Then
                GTA.Game.Console.Print("Set the name of the model, example: helispawn polmav")
            Else
                ' Created five units along the camera's view, then placed on the ground before the
                ' player is warped in.
                Dim lastVeh As Vehicle = World.CreateVehicle(e.Parameter.Item(0), Player.Character.Position + GTA.Game.CurrentCamera.Direction * 5)
                Wait(100)
                If Not Exists(lastVeh) Then
                    GTA.Game.Console.Print("Error creating helicopter...")
                Else
                    lastVeh.PlaceOnGroundProperly()
                    lastVeh.FreezePosition = True
                    Player.Character.Task.ClearAllImmediately()
                    Player.Character.Task.WarpIntoVehicle(lastVeh, VehicleSeat.Driver)
                    lastVeh.FreezePosition = False
                End If
            End If
        End If

    End Sub

    ''' <summary>
    ''' Scales HUD coordinates from the 1680x1050 layout. With square set, the height is w scaled by
    ''' height_Coef, so at 1920x1080 a 100 square is drawn about 114 by 103 pixels.
    ''' </summary>
    Private Sub drawSpriteAux(ByVal e As GraphicsEventArgs, ByVal tex As Texture, ByVal x As Double, ByVal y As Double, ByVal w As Double, ByVal h As Double, ByVal rot As Double, ByVal col As Color, Optional ByVal square As Boolean = False)
        'auxiliar function to transform coordinates on other resolutions
        If Not square Then
            e.Graphics.DrawSprite(tex, x * width_Coef, y * height_Coef, w * width_Coef, h * height_Coef, rot, col)
        Else
            e.Graphics.DrawSprite(tex, x * width_Coef, y * height_Coef, w * width_Coef, w * height_Coef, rot, col) 'repeat w so as to make a square
        End If
    End Sub

    ''' <summary>
    ''' Only the width factor scales the line thickness.
    ''' </summary>
    Private Sub drawLineAux(ByVal e As GraphicsEventArgs, ByVal xIni As Double, ByVal yIni As Double, ByVal xFin As Double, ByVal yFin As Double, ByVal w As Double, ByVal col As Color)
        'auxiliar function to transform coordinates on other resolutions
        e.Graphics.DrawLine(xIni * width_Coef, yIni * height_Coef, xFin * width_Coef, yFin * height_Coef, w * width_Coef, col)
    End Sub

    Private Sub drawRectangleAux(ByVal e As GraphicsEventArgs, ByVal xIni As Double, ByVal yIni As Double, ByVal width As Double, ByVal height As Double, ByVal col As Color)
        'auxiliar function to transform coordinates on other resolutions
        e.Graphics.DrawRectangle(xIni * width_Coef, yIni * height_Coef, width * width_Coef, height * height_Coef, col)
    End Sub

    ''' <summary>
    ''' HUD handler
    ''' </summary>
    ''' <remarks></remarks>
    Private Sub GraphicsEventHandler(ByVal sender As Object, ByVal e As GTA.GraphicsEventArgs) Handles MyBase.PerFrameDrawing

        ' Editor text is drawn at fixed pixel positions without scaling. The row marker sits at
        ' 155 plus 30 per row, just under the row text at 130 plus 30 per row.
        If bEditMode Then  'draw editmode info
            e.Graphics.DrawText("Helicopter edit mode", 12.0F, 52.0F, System.Drawing.Color.FromArgb(255, 0, 0, 100))
            e.Graphics.DrawText("Helicopter edit mode", 10.0F, 50.0F)
            e.Graphics.DrawText("Model name: " & myHeli.model_name, 20.0F, 50.0F + 80)
            e.Graphics.DrawText("Display name: " & myHeli.display_name, 20.0F, 50.0F + 110)
            e.Graphics.DrawText("Can be enemy: " & myHeli.enemy.ToString(), 20.0F, 50.0F + 140)
            e.Graphics.DrawText("Edit camera: " & (editItem + 1).ToString, 20.0F, 50.0F + 170)
            e.Graphics.DrawText("Edit cannon: " & (editItem + 1).ToString, 20.0F, 50.0F + 200)
            e.Graphics.DrawText("Edit ''mini rocket'': " & (editItem + 1).ToString, 20.0F, 50.0F + 230)
            e.Graphics.DrawText("Edit rocket: " & (editItem + 1).ToString, 20.0F, 50.0F + 260)
            If selectedItem = 3 AndAlso myHeli.cameras.Count > 0 Then e.Graphics.DrawText("Current camera offset: " & myHeli.cameras(editItem).offset.ToString & " - Enabled: " & myHeli.cameras(editItem).enabled.ToString, 20.0F, 50.0F + 300)
            If selectedItem = 4 AndAlso myHeli.cannons.Count > 0 Then e.Graphics.DrawText("Current cannon offset: " & myHeli.cannons(editItem).offset.ToString & " - Enabled: " & myHeli.cannons(editItem).enabled.ToString, 20.0F, 50.0F + 300)
            If selectedItem = 5 AndAlso myHeli.miniRocketsSetting.Count > 0 Then e.Graphics.DrawText("Current mini rocket offset: " & myHeli.miniRocketsSetting(editItem).attachOffset.ToString & " - Enabled: " & myHeli.miniRocketsSetting(editItem).enabled.ToString, 20.0F, 50.0F + 300)
            If selectedItem = 6 AndAlso myHeli.rockets.Count > 0 Then e.Graphics.DrawText("Current rocket offset: " & myHeli.rockets(editItem).attachOffset.ToString & " - Enabled: " & myHeli.rockets(editItem).enabled.ToString, 20.0F, 50.0F + 300)

            e.Graphics.DrawText("Up/Down: Select menu item, Left/Right: Change object number to edit (camera/cannon/mini rocket/rocket)", 10, 700, System.Drawing.Color.FromArgb(255, 200, 200, 200))
            e.Graphics.DrawText("Use numpads 2, 4, 6 and 8 to move object, Page Up and Page Down to move up or down", 10, 750, System.Drawing.Color.FromArgb(255, 200, 200, 200))
            e.Graphics.DrawText("Use C to clone the actual object to an ''oposite'' object", 10, 800, System.Drawing.Color.FromArgb(255, 200, 200, 200))
            e.Graphics.DrawText("Use E to toggle item enabled On/Off", 10, 850, System.Drawing.Color.FromArgb(255, 200, 200, 200))

            ' The marker line is drawn twice, white then black one pixel lower, for contrast on
            ' any background.
            e.Graphics.DrawLine(25, 155 + (30 * selectedItem), 300, 155 + (30 * selectedItem), 1, Color.White)
            e.Graphics.DrawLine(25, 156 + (30 * selectedItem), 300, 156 + (30 * selectedItem), 1, Color.Black)
            Exit Sub
        Else
            ' Menu names are 30 apart, and the selector sits at 105 plus 31 per item, scaled. A
            ' preview is drawn only if loadHelicopters found the image file.
            If bShowSpawnMenu Then    'spawn selected heli model
                e.Graphics.DrawText("Select your helicopter:", 20.0F, 30.0F)
                For Each h As Heli In HeliList
                    e.Graphics.DrawText(h.display_name, 30.0F, 80 + (HeliList.IndexOf(h) * 30))
                Next
                drawLineAux(e, 30, 105 + (31 * SM_Item), 300, 105 + (31 * SM_Item), 1, Color.White) 'draw small seletor
                drawLineAux(e, 30, 106 + (31 * SM_Item), 300, 106 + (31 * SM_Item), 1, Color.Black)
                If HeliList(SM_Item).drawSprite Then
                    drawSpriteAux(e, HeliList(SM_Item).texPreview, 550, 160, 500, 300, 0, Color.White)
                End If
            End If
        End If

        If isInHeli() Then
            'camIcon
            If camMode <> 0 Then
                ' The ring is rotated by the heli's Y rotation, negated and turned into radians.
                drawSpriteAux(e, Me.texCR, 840, 525, 200, 100, Helper.DegreeToRadian(myHeli.heli.Rotation.Y * -1), Color.White)
            End If

            ' Drawn only on frames that follow enemyTick setting the flag; clearing it here makes
            ' the alarm vanish once homing ends.
            If bDrawMissileAlarm Then
                bDrawMissileAlarm = False
                drawSpriteAux(e, Me.texMissileAlarm, 840, 70, 200, 40, 0, Color.White)
            End If

            drawSpriteAux(e, texHUDBack, 1450, 900, 400, 300, 0, Color.White) 'backplace for aircrafts hud

            'draw heli icon with helidamage tint  
            Dim heliHealthColorDrop As Int16 = (255 - (255 * (myHeli.heli.EngineHealth / 1000)))
            ' Engine health 1000 gives 0 and no tint. 600 gives 102: the icon is drawn as (255,
            ' 153, 153) and the health bar ends at 1600 - 315 * 0.4 = 1474. The value is clamped
            ' to 0 to 255 for negative or very high engine health.
            If heliHealthColorDrop < 0 Then
                heliHealthColorDrop = 0
            End If
            If heliHealthColorDrop > 255 Then
                heliHealthColorDrop = 255
            End If
            drawSpriteAux(e, Me.texHeliIcon, 1450, 860, 360, 135, 0, Color.FromArgb(255, 255, 255 - heliHealthColorDrop, 255 - heliHealthColorDrop))
            'draw life bar 
            drawLineAux(e, 1285, 938, 1600 - (315 * (heliHealthColorDrop / 255)), 938, 10, Color.FromArgb(200, 255, 255, 255))

            'draw current gun + gun warm up bar
            Dim gunUseTime As Double
            ' The gunner modes always show cannon heat. Otherwise the bar shows the selected gun's
            ' heat or launched share, capped at 100.
            If currentGun = 0 OrElse camMode >= myHeli.cameras.Count - 1 Then   'if cannon for galm attack
                gunUseTime = CannonUseTime
            ElseIf currentGun = 1 Then
                gunUseTime = HellFireUseTime
            ElseIf currentGun = 2 Then
                gunUseTime = RocketUseTime
            End If

            If gunUseTime > 100 Then 'empty ammo
                gunUseTime = 100
            End If

            Dim iconUseColor As Color
            Dim iconTex As Texture
            ' The icon is grey when the heli has none of that weapon. A failed cannon press makes
            ' it blink red for one frame instead.
            If camMode >= myHeli.cameras.Count - 1 Then 'if cannon for galm attack
                iconTex = Me.texCannon
                If myHeli.cannons.Count = 0 Then
                    iconUseColor = Color.Gray
                Else
                    iconUseColor = Color.White
                End If
            ElseIf currentGun = 0 Then
                iconTex = Me.texCannon
                If myHeli.cannons.Count = 0 Then
                    iconUseColor = Color.Gray
                Else
                    iconUseColor = Color.White
                End If
            ElseIf currentGun = 1 Then
                iconTex = Me.texHellFire
                If myHeli.miniRockets.Count = 0 Then
                    iconUseColor = Color.Gray
                Else
                    iconUseColor = Color.White
                End If
            ElseIf currentGun = 2 Then
                iconTex = Me.texRocket
                If myHeli.rockets.Count = 0 Then
                    iconUseColor = Color.Gray
                Else
                    iconUseColor = Color.White
                End If
            End If

            If bBlinkGunIcon Then
                bBlinkGunIcon = False
                drawSpriteAux(e, iconTex, 1570, 978, 100, 100, 0, Color.FromArgb(100, 255, 0, 0), True)
            Else
                drawSpriteAux(e, iconTex, 1570, 978, 100, 100, 0, iconUseColor, True)
            End If
            ' The bar shrinks from 1500 toward 1285 as use grows; at 50 it ends at 1392.5.
            drawLineAux(e, 1285, 978, 1500 - (215 * (gunUseTime / 100)), 978, 10, Color.FromArgb(200, 255, 255, 255))

            'draw icon for locked target
            If timeLockingRocket >= 250 Then
                drawSpriteAux(e, Me.texRocketLocked, 840, 130, 200, 40, 0, Color.White)
            End If

            ' The vision tint is drawn only while marker holders exist: green in mode 0, grey
            ' otherwise. 840, 525 is half of the 1680x1050 reference size.
            If NVPedList.Count > 0 OrElse NVVehList.Count > 0 Then 'NV HUD normal "NV mode"
                If NVMode = 0 Then
                    drawRectangleAux(e, 840, 525, 1680, 1050, System.Drawing.Color.FromArgb(150, 0, 75, 0))

                Else
                    drawRectangleAux(e, 840, 525, 1680, 1050, System.Drawing.Color.FromArgb(150, 75, 75, 75))
                End If
            End If
        End If

    End Sub

    ''' <summary>
    ''' Shows a text message at once for the given time, using the game's literal-string print.
    ''' </summary>
    Private Sub msg(ByVal sMsg As String, ByVal time As Integer)
        'auxiliar function to draw msg on screen
        Native.Function.Call("PRINT_STRING_WITH_LITERAL_STRING_NOW", "STRING", sMsg, time, 1)
    End Sub

    ''' <summary>
    ''' Scales each timer step by frame rate. At 25 FPS it returns 10, at 50 FPS 5. Every
    ''' countdown here subtracts this once per tick, so a 500 timer lasts 50 ticks at 25 FPS and
    ''' 100 ticks at 50 FPS, the same time. At 0 FPS no countdown moves.
    ''' </summary>
    Public Shared Function intervalFix() As Double
        'this function fix some action durability if fps will be limited to 30/60 
        If Game.FPS = 0 Then Return 0
        ' At 60 FPS the step is 10 * 25 / 60, about 4.17.
        Return (10 * (25.0F / Game.FPS))
    End Function

    ''' <summary>
    ''' load the heli configurations from the ini files saveHelicopters writes
    ''' </summary>
    ''' <remarks></remarks>
    Private Sub loadHelicopters()
        ' Sections are read from 1 while they are there. Mini rocket sections fill
        ' miniRocketsSetting and rocket sections fill rockets.
        Dim path As String = ".\Scripts\HeliFiles\Helicopters\"
        ' Each heli_*.ini in the folder becomes one HeliList entry, in sorted file name order,
        ' which is also the spawn menu order. iniFile is set first because ReadINI reads whichever
        ' file that field names.
        Dim files() As String = IO.Directory.GetFiles(path, "heli_*.ini")
        Array.Sort(files)
        For Each tmpFile As String In files
            iniFile = tmpFile
            Dim tmpHeli As New Heli
            tmpHeli.model_name = ReadINI("model_name", "general", "")
            ' The Model is made from the name text.
            tmpHeli.model = tmpHeli.model_name
            tmpHeli.display_name = ReadINI("display_name", "general", "")
            tmpHeli.soundShootCannon = ReadINI("soundShootCannon", "general", tmpHeli.soundShootCannon)
            tmpHeli.img_file = ReadINI("img_file", "general", "")
            tmpHeli.enemy = ReadINI("enemy", "general", "0") = "1"
            ' A preview image is looked for beside the ini file.
            Dim imgPath As String = IO.Path.GetDirectoryName(tmpFile) & "\" & tmpHeli.img_file
            If tmpHeli.img_file <> "" AndAlso IO.File.Exists(imgPath) Then
                tmpHeli.texPreview = New Texture(File.ReadAllBytes(imgPath))
                tmpHeli.drawSprite = True
            End If
            ' Sections are numbered from 1, and reading stops at the first number whose section
            ' has no enabled key, so a gap hides every later section. Text values are converted to
            ' the field types implicitly, and each default is the field's own starting value.
            Dim c As Int16 = 1
            While ReadINI("enabled", "camera_" & c.ToString(), "") <> ""
                Dim lastCam As New CustomCamera
                lastCam.enabled = ReadINI("enabled", "camera_" & c.ToString(), "1") = "1"
                lastCam.offset = ReadINIOffset("camera_" & c.ToString())
                tmpHeli.cameras.Add(lastCam)
                c = c + 1
            End While
            c = 1
            While ReadINI("enabled", "cannon_" & c.ToString(), "") <> ""
                Dim lastCannon As New Cannon
                lastCannon.enabled = ReadINI("enabled", "cannon_" & c.ToString(), "1") = "1"
                lastCannon.offset = ReadINIOffset("cannon_" & c.ToString())
                lastCannon.damage = ReadINI("damage", "cannon_" & c.ToString(), lastCannon.damage)
                lastCannon.shootFXSize = ReadINI("shootFXSize", "cannon_" & c.ToString(), lastCannon.shootFXSize)
                lastCannon.shootOrder = ReadINI("shootOrder", "cannon_" & c.ToString(), lastCannon.shootOrder)
                lastCannon.traceFXSize = ReadINI("traceFXSize", "cannon_" & c.ToString(), lastCannon.traceFXSize)
                tmpHeli.cannons.Add(lastCannon)
                c = c + 1
            End While
            c = 1
            While ReadINI("enabled", "minirocket_" & c.ToString(), "") <> ""
                tmpHeli.miniRocketsSetting.Add(ReadINIRocket("minirocket_" & c.ToString()))
                c = c + 1
            End While
            c = 1
            While ReadINI("enabled", "rocket_" & c.ToString(), "") <> ""
                tmpHeli.rockets.Add(ReadINIRocket("rocket_" & c.ToString()))
                c = c + 1
            End While
            HeliList.Add(tmpHeli)
        Next
    End Sub

    ''' <summary>
    ''' Missing x, y or z keys read as 0.
    ''' </summary>
    Private Function ReadINIOffset(ByVal section_name As String) As Vector3
        Return New Vector3(ReadINI("x", section_name, "0"), ReadINI("y", section_name, "0"), ReadINI("z", section_name, "0"))
    End Function

    ''' <summary>
    ''' Reads one rocket or mini rocket section. A missing key keeps the Rocket's starting value.
    ''' </summary>
    Private Function ReadINIRocket(ByVal section_name As String) As Rocket
        Dim lastR As New Rocket
        lastR.enabled = ReadINI("enabled", section_name, "1") = "1"
        lastR.attachOffset = ReadINIOffset(section_name)
        lastR.explodeMulti = ReadINI("explodeMulti", section_name, lastR.explodeMulti)
        lastR.flightSpeedMulti = ReadINI("flightSpeedMulti", section_name, lastR.flightSpeedMulti)
        ' SimpleRocket defaults to on, which gives homing and the longer timeout.
        lastR.SimpleRocket = ReadINI("SimpleRocket", section_name, "1") = "1"
        lastR.model_name = ReadINI("model_name", section_name, lastR.model_name)
        lastR.trailSize = ReadINI("trailSize", section_name, lastR.trailSize)
        lastR.visibleWhenIdle = ReadINI("visibleWhenIdle", section_name, lastR.visibleWhenIdle)
        lastR.visibleWhenFired = ReadINI("visibleWhenFired", section_name, lastR.visibleWhenFired)
        lastR.flightSound = ReadINI("flightSound", section_name, lastR.flightSound)
        lastR.shootSound = ReadINI("shootSound", section_name, lastR.shootSound)
        Return lastR
    End Function

    ''' <summary>
    ''' save the heli changes to ini files
    ''' </summary>
    ''' <param name="especific_heli"></param>
    ''' <remarks></remarks>
    Private Sub saveHelicopters(Optional ByVal especific_heli As Heli = Nothing)
        ' Writes every HeliList entry, or only especific_heli when given, to
        ' heli_<display_name>.ini. The file name comes from display_name, so after a rename the
        ' entry goes to a new file. Existing keys are overwritten in place.
        Dim path As String = ".\Scripts\HeliFiles\Helicopters\"
        For Each tmpHeli As Heli In HeliList
            If Not Exists(especific_heli) OrElse (Exists(especific_heli) AndAlso tmpHeli Is especific_heli) Then
                iniFile = path & "heli_" & tmpHeli.display_name & ".ini"
                checkIniExists()
                WriteINI("model_name", "general", tmpHeli.model_name)
                WriteINI("display_name", "general", tmpHeli.display_name)
                WriteINI("soundShootCannon", "general", tmpHeli.soundShootCannon)
                ' img_file is written empty only when the file has none, so a preview set by hand
                ' is kept.
                If ReadINI("img_file", "general", "") = "" Then
                    WriteINI("img_file", "general", "")
                End If
                If tmpHeli.enemy Then
                    WriteINI("enemy", "general", "1")
                Else
                    WriteINI("enemy", "general", "0")
                End If
                ' Separator sections between the groups; the loader never reads them.
                WriteINI("div", "div1", "---------------------------------------=div")
                Dim c As Int16
                For c = 1 To tmpHeli.cameras.Count
                    If tmpHeli.cameras(c - 1).enabled Then
                        WriteINI("enabled", "camera_" & c.ToString(), "1")
                    Else
                        WriteINI("enabled", "camera_" & c.ToString(), "0")
                    End If
                    WriteINI("x", "camera_" & c.ToString(), tmpHeli.cameras(c - 1).offset.X.ToString)
                    WriteINI("y", "camera_" & c.ToString(), tmpHeli.cameras(c - 1).offset.Y.ToString)
                    WriteINI("z", "camera_" & c.ToString(), tmpHeli.cameras(c - 1).offset.Z.ToString)
                Next
                WriteINI("div", "div2", "---------------------------------------=div")

                For c = 1 To tmpHeli.cannons.Count
                    If tmpHeli.cannons(c - 1).enabled Then
                        WriteINI("enabled", "cannon_" & c.ToString(), "1")
                    Else
                        WriteINI("enabled", "cannon_" & c.ToString(), "0")
                    End If
                    WriteINI("x", "cannon_" & c.ToString(), tmpHeli.cannons(c - 1).offset.X.ToString)
                    WriteINI("y", "cannon_" & c.ToString(), tmpHeli.cannons(c - 1).offset.Y.ToString)
                    WriteINI("z", "cannon_" & c.ToString(), tmpHeli.cannons(c - 1).offset.Z.ToString)
                    WriteINI("damage", "cannon_" & c.ToString(), tmpHeli.cannons(c - 1).damage.ToString)
                    WriteINI("shootFXSize", "cannon_" & c.ToString(), tmpHeli.cannons(c - 1).shootFXSize.ToString)
                    WriteINI("shootOrder", "cannon_" & c.ToString(), tmpHeli.cannons(c - 1).shootOrder.ToString)
                    WriteINI("traceFXSize", "cannon_" & c.ToString(), tmpHeli.cannons(c - 1).traceFXSize.ToString)
                Next

                WriteINI("div", "div3", "---------------------------------------=div")

                For c = 1 To tmpHeli.miniRocketsSetting.Count
                    ' Only mini rocket settings with SimpleRocket off are written; the section
                    ' numbers follow list position.
                    If Not tmpHeli.miniRocketsSetting(c - 1).SimpleRocket Then
                        If tmpHeli.miniRocketsSetting(c - 1).enabled Then
                            WriteINI("enabled", "minirocket_" & c.ToString(), "1")
                        Else
                            WriteINI("enabled", "minirocket_" & c.ToString(), "0")
                        End If
                        WriteINI("x", "minirocket_" & c.ToString(), tmpHeli.miniRocketsSetting(c - 1).attachOffset.X.ToString)
                        WriteINI("y", "minirocket_" & c.ToString(), tmpHeli.miniRocketsSetting(c - 1).attachOffset.Y.ToString)
                        WriteINI("z", "minirocket_" & c.ToString(), tmpHeli.miniRocketsSetting(c - 1).attachOffset.Z.ToString)

                        WriteINI("explodeMulti", "minirocket_" & c.ToString(), tmpHeli.miniRocketsSetting(c - 1).explodeMulti.ToString)
                        WriteINI("flightSpeedMulti", "minirocket_" & c.ToString(), tmpHeli.miniRocketsSetting(c - 1).flightSpeedMulti.ToString)
                        WriteINI("SimpleRocket", "minirocket_" & c.ToString(), "0")
                        WriteINI("model_name", "minirocket_" & c.ToString(), tmpHeli.miniRocketsSetting(c - 1).model_name)
                        WriteINI("trailSize", "minirocket_" & c.ToString(), tmpHeli.miniRocketsSetting(c - 1).trailSize.ToString)
                        WriteINI("visibleWhenIdle", "minirocket_" & c.ToString(), tmpHeli.miniRocketsSetting(c - 1).visibleWhenIdle.ToString)
                        WriteINI("visibleWhenFired", "minirocket_" & c.ToString(), tmpHeli.miniRocketsSetting(c - 1).visibleWhenFired.ToString)
                        WriteINI("flightSound", "minirocket_" & c.ToString(), tmpHeli.miniRocketsSetting(c - 1).flightSound)
                        WriteINI("shootSound", "minirocket_" & c.ToString(), tmpHeli.miniRocketsSetting(c - 1).shootSound)
                    End If
                Next
                WriteINI("div", "div4", "---------------------------------------=div")

                For c = 1 To tmpHeli.rockets.Count
                    ' Only rockets with SimpleRocket on are written, matching the SimpleRocket
                    ' value of 1 stored with them.
                    If tmpHeli.rockets(c - 1).SimpleRocket Then
                        If tmpHeli.rockets(c - 1).enabled Then
                            WriteINI("enabled", "rocket_" & c.ToString(), "1")
                        Else
                            WriteINI("enabled", "rocket_" & c.ToString(), "0")
                        End If
                        WriteINI("x", "rocket_" & c.ToString(), tmpHeli.rockets(c - 1).attachOffset.X.ToString)
                        WriteINI("y", "rocket_" & c.ToString(), tmpHeli.rockets(c - 1).attachOffset.Y.ToString)
                        WriteINI("z", "rocket_" & c.ToString(), tmpHeli.rockets(c - 1).attachOffset.Z.ToString)
                        WriteINI("explodeMulti", "rocket_" & c.ToString(), tmpHeli.rockets(c - 1).explodeMulti.ToString)
                        WriteINI("flightSpeedMulti", "rocket_" & c.ToString(), tmpHeli.rockets(c - 1).flightSpeedMulti.ToString)
                        WriteINI("SimpleRocket", "rocket_" & c.ToString(), "1")
                        WriteINI("model_name", "rocket_" & c.ToString(), tmpHeli.rockets(c - 1).model_name)
                        WriteINI("trailSize", "rocket_" & c.ToString(), tmpHeli.rockets(c - 1).trailSize.ToString)
                        WriteINI("visibleWhenIdle", "rocket_" & c.ToString(), tmpHeli.rockets(c - 1).visibleWhenIdle.ToString)
                        WriteINI("visibleWhenFired", "rocket_" & c.ToString(), tmpHeli.rockets(c - 1).visibleWhenFired.ToString)
                        WriteINI("flightSound", "rocket_" & c.ToString(), tmpHeli.rockets(c - 1).flightSound)
                        WriteINI("shootSound", "rocket_" & c.ToString(), tmpHeli.rockets(c - 1).shootSound)

                    End If
                Next
                ' When a single heli was asked for, the loop stops once it is written.
                If Exists(especific_heli) Then
                    Exit For
                End If
            End If
        Next
    End Sub

    ''' <summary>
    ''' Reads one key through the Windows profile API from the file named by iniFile, up to 500
    ''' characters. The default comes back when the key or the file is missing.
    ''' </summary>
    Private Function ReadINI(ByVal key_name As String, ByVal section_name As String, ByVal default_value As String) As String
        'read ini content
        Dim sSave As New StringBuilder(500) : GetPrivateProfileString(section_name, key_name, default_value, sSave, 500, iniFile) : Return sSave.ToString
    End Function

    ''' <summary>
    ''' Writes through the Windows profile API, which adds the section and key when they are absent.
    ''' </summary>
    Private Sub WriteINI(ByVal key_name As String, ByVal section_name As String, ByVal value As String)
        'write ini key and content
        WritePrivateProfileString(section_name, key_name, value, iniFile)
    End Sub

    ''' <summary>
    ''' Makes an empty file so the profile writes have a file to update, then waits 100 ms.
    ''' </summary>
    Private Sub checkIniExists()
        If Not IO.File.Exists(iniFile) Then
            IO.File.CreateText(iniFile).Dispose()
            Wait(100)
        End If
    End Sub

#Region "file readings api calls"
    ''' <summary>
    ''' Auto selects the Unicode or ANSI entry point for the platform.
    ''' </summary>
    Private Declare Auto Function GetPrivateProfileString Lib "Kernel32" (ByVal lpAppName As String, _
                                                                        ByVal lpKeyName As String, _
                                                                        ByVal lpDefault As String, _
                                                                        ByVal lpReturnedString As StringBuilder, _
                                                                        ByVal nSize As Integer, _
                                                                        ByVal lpFileName As String) As Integer

    Private Declare Auto Function WritePrivateProfileString Lib "Kernel32" (ByVal lpAppName As String, _
                                                                          ByVal lpKeyName As String, _
                                                                          ByVal lpString As String, _
                                                                          ByVal lpFileName As String) As Integer
#End Region

    ''' <summary>
    ''' Night vision lights that mark a ped
    ''' </summary>
    ''' <remarks></remarks>
    Private Class NVPed
        ''' <summary>
        ''' Two green lights per ped: l at the upper body and l2 near the feet, the feet light only
        ''' while the ped is on foot.
        ''' </summary>
        Public p As Ped = Nothing
        Private l As GTA.Light = New Light(System.Drawing.Color.Green, 1, 1000)
        Private l2 As GTA.Light = New Light(System.Drawing.Color.Green, 1, 1000)
        ''' <summary>
        ''' Keeps its starting value until the ped is seen dead; then a 7000 fade starts.
        ''' </summary>
        Public removeTime As Double = -666
        ''' <summary>
        ''' update night vision for specific ped
        ''' </summary>
        ''' <remarks></remarks>
        Public Sub update(ByVal cam As Camera)
            ' Works only while the ped is on screen. For a dead ped the intensity is multiplied by
            ' removeTime / 7000 on every tick, so the fade compounds. When the countdown ends, p
            ' is cleared and the lights go off, and NVTick deletes the holder at its next refresh.
            ' Any error switches the lights off the same way.
            Try
                If Not p Is Nothing AndAlso p.isOnScreen Then
                    If Not l Is Nothing Then
                        If removeTime > 0 Then
                            l.Intensity = l.Intensity * (removeTime / 7000)
                        End If
                        ' The light is set half a unit toward the camera and 0.3 up from the ped's
                        ' position.
                        l.Position = p.Position - (cam.Direction * 0.5) + Vector3.WorldUp * 0.3F
                        l.Enabled = True
                    End If
                    If Not l2 Is Nothing AndAlso p.CurrentVehicle Is Nothing Then
                        l2.Position = p.Position - (cam.Direction * 0.5) + Vector3.WorldDown * 0.5F
                        l2.Enabled = True
                    End If
                    If p.Health <= 0 AndAlso removeTime = -666 Then
                        removeTime = 7000
                    End If
                    If removeTime > 0 Then
                        removeTime = removeTime - HeliCombat.intervalFix()
                        If removeTime <= 0 Then
                            p = Nothing
                            If Not l Is Nothing Then
                                l.Enabled = False
                            End If
                            If Not l2 Is Nothing Then
                                l2.Enabled = False
                            End If
                        End If

                    End If
                End If
            Catch
                p = Nothing
                If Not l Is Nothing Then
                    l.Enabled = False
                End If
                If Not l2 Is Nothing Then
                    l2.Enabled = False
                End If
            End Try
        End Sub
        ''' <summary>
        ''' disable light, but keep light back object (for easy respawn when necessary)
        ''' </summary>
        ''' <remarks></remarks>
        Public Sub hide()
            ' Keeps the light objects and only switches them off. delete, below, disables them and
            ' drops the references.
            p = Nothing
            If Not l Is Nothing Then
                l.Enabled = False
            End If
            If Not l2 Is Nothing Then
                l2.Enabled = False
            End If

        End Sub
        ''' <summary>
        ''' dispose and set as nothing item
        ''' </summary>
        ''' <remarks></remarks>
        Public Sub delete()
            ' Used by NVTick and ClearNVLists; after this the holder has no lights and is removed
            ' from its list.
            p = Nothing
            If Not l Is Nothing Then
                l.Disable()
                l = Nothing
            End If
            If Not l2 Is Nothing Then
                l2.Disable()
                l2 = Nothing
            End If
        End Sub
    End Class

    ''' <summary>
    ''' Night vision lights that mark a vehicle
    ''' </summary>
    ''' <remarks></remarks>
    Private Class NVVeh
        ''' <summary>
        ''' Lights along the vehicle's length. The dimensions, the spacing and the centre index are
        ''' worked out on the first visible update, while vehZ is still 0, and kept after that.
        ''' </summary>
        Public v As Vehicle = Nothing
        Private lights As New List(Of Light)
        Public removeTime As Double = -666
        Private vehZ As Double = 0
        Private vehX As Double = 0
        Private vehY As Double = 0
        Private space As Double
        Private half As Double
        ''' <summary>
        ''' update night vision for specific vehicle
        ''' </summary>
        ''' <remarks></remarks>
        Public Sub update(ByVal cam As Camera)
            Try
                If Not v Is Nothing AndAlso v.isOnScreen Then
                    ' The model's dimensions are read once. For helicopters X is quartered before
                    ' the light count is chosen.
                    If vehZ = 0 Then
                        Dim lastDim As Vector3 = v.Model.GetDimensions()
                        vehZ = lastDim.Z
                        vehX = lastDim.X
                        vehY = lastDim.Y
                        If v.Model.isHelicopter Then vehX = vehX / 4
                        'determine how many lights small is the bodywork length
                        Dim c2 As Int16
                        ' One light per unit of X plus one, capped at 6 and raised to at least 3.
                        ' Example: X 2.2 and Y 5 give 3 lights, space (5 + 2) / 3 * 0.9 = 2.1 and
                        ' half 1.5, so the lights sit 3.15, 1.05 and -1.05 back from the centre.
                        ' Helicopters use half 5 and space 0.7 instead.
                        For c2 = 0 To vehX
                            lights.Add(New Light(System.Drawing.Color.Green, vehZ * 1.7, 1000))
                            If lights.Count > 5 Then
                                Exit For
                            End If
                        Next
                        'if only 1 or 2 lights less, create 3 rd light to show a big vehicle if player is near but the vehicle light is back
                        If lights.Count < 3 Then

                            lights.Add(New Light(System.Drawing.Color.Green, vehZ * 1.7, 1000))

                        End If
                        space = (vehY + 2) / lights.Count * 0.9
                        half = lights.Count / 2
                        If v.Model.isHelicopter Then half = 5 : space = 0.7
                    End If
                    Dim c As Int16
                    For c = 0 To lights.Count - 1
                        If Not lights.Item(c) Is Nothing Then
                            If removeTime > 0 Then
                                lights.Item(c).Intensity = lights.Item(c).Intensity * (removeTime / 7000)
                            End If
                            ' RelativeBack times (half - c) times space: positive values lie
                            ' behind the centre, negative ones ahead. Every light sits vehZ above
                            ' that point.
                            lights.Item(c).Position = v.GetOffsetPosition(Vector3.RelativeBack * (half - c) * space) + Vector3.WorldUp * vehZ
                            lights.Item(c).Enabled = True
                        End If
                    Next
                    ' A dead vehicle starts the same 7000 compounding fade as a ped, after which v
                    ' is cleared and the lights go off.
                    If v.Health <= 0 AndAlso removeTime = -666 Then
                        removeTime = 7000
                    End If
                    If removeTime > 0 Then
                        removeTime = removeTime - HeliCombat.intervalFix()
                        If removeTime <= 0 Then
                            v = Nothing
                            For Each lastLight As Light In lights
                                If Not lastLight Is Nothing Then
                                    lastLight.Enabled = False
                                End If
                            Next
                        End If

                    End If
                End If
            Catch
                v = Nothing
                For Each lastLight As Light In lights
                    If Not lastLight Is Nothing Then
                        lastLight.Enabled = False
                    End If
                Next
            End Try
        End Sub
        ''' <summary>
        ''' disable light, but keep light back object (for easy respawn when necessary)
        ''' </summary>
        ''' <remarks></remarks>
        Public Sub hide()
            v = Nothing
            For Each lastLight As Light In lights
                If Not lastLight Is Nothing Then
                    lastLight.Enabled = False
                End If
            Next

        End Sub
        ''' <summary>
        ''' dispose and set as nothing item
        ''' </summary>
        ''' <remarks></remarks>
        Public Sub delete()
            v = Nothing
            For Each lastLight As Light In lights
                If Not lastLight Is Nothing Then
                    lastLight.Disable()
                    lastLight = Nothing
                End If
            Next
        End Sub
    End Class

    ''' <summary>
    ''' Fake moving train object 
    ''' </summary>
    ''' <remarks></remarks>
    Private Class fakeTrain
        ''' <summary>
        ''' A static object standing in for a train removed by a blast. general_tick counts
        ''' timeWaitPush down and then applies pushVector once.
        ''' </summary>
        Public train As GTA.Object = Nothing
        Public timeWaitPush As Double = 0
        Public pushVector As Vector3
    End Class

    ''' <summary>
    ''' Flares released from the helicopter to decoy enemy rockets
    ''' </summary>
    ''' <remarks></remarks>
    Private Class Flares
        ''' <summary>
        ''' ptfx is the trail effect id, 0 when none. released is what enemy rockets look for when
        ''' picking a flare. veh is the last vehicle the flare was attached to.
        ''' </summary>
        Public flareObject As GTA.Object = Nothing
        Public ptfx As Integer = 0
        Public released As Boolean = False
        Dim veh As Vehicle = Nothing
        ''' <summary>
        ''' create flares
        ''' </summary>
        ''' <remarks></remarks>
        Public Sub New()
            ' The flare object is made hidden at the world origin and shown only through its trail
            ' effect after release.
            flareObject = World.CreateObject("cj_dart_1", Vector3.Zero)
            If Not flareObject Is Nothing Then
                flareObject.Visible = False
            End If
        End Sub

        ''' <summary>
        ''' release and launch the flares from the vehicle
        ''' </summary>
        ''' <param name="direction"></param>
        ''' <remarks></remarks>
        Public Sub release(ByVal direction As Vector3)
            ' Detaches the flare, throws it with a force of 50 times the direction and plays a
            ' sound. Marking it released lets enemy rockets pick it.
            released = True
            flareObject.Detach()
            flareObject.ApplyForce(direction * 50)
            Native.Function.Call("play_sound_from_object", -1, "distant_gun_explosion_sweetner", flareObject)
            ' A trail is started only if none is running; attach stops it.
            If ptfx <= 0 Then
                ptfx = Native.Function.Call(Of Integer)("START_PTFX_ON_OBJ", "weap_rocket_player", flareObject, 0, 0, 0, 0, 0, 0, 1.0)
            End If
        End Sub

        ''' <summary>
        ''' stop fire and make visible and buit flares on helicopter
        ''' </summary>
        ''' <param name="v"></param>
        ''' <remarks></remarks>
        Public Sub attach(ByVal v As Vehicle)
            ' Passing Nothing keeps the stored vehicle, which is how general_tick reattaches the
            ' flares after release. The gravel sound plays only when the vehicle has a driver.
            released = False
            stopPTFX(ptfx)
            If Not flareObject Is Nothing Then
                If v IsNot Nothing Then
                    veh = v
                End If
                If veh IsNot Nothing Then
                    flareObject.AttachToVehicle(veh, flareOffset, Vector3.Zero)
                    If veh.GetPedOnSeat(VehicleSeat.Driver) IsNot Nothing Then
                        Native.Function.Call("play_sound_from_object", -1, "general_explosions_gravel_particle_7", flareObject)
                    End If
                End If
            End If
        End Sub
    End Class

    ''' <summary>
    ''' One configured helicopter type and, once bound, its live state: the vehicle, the mini
    ''' rockets built from miniRocketsSetting, weapon timers, sounds, and the blip and removal
    ''' countdown used for enemies. The same class serves the player's entries in HeliList and the
    ''' per-vehicle enemies built in searchForEnemies.
    ''' </summary>
    Private Class Heli
        Public heli As Vehicle = Nothing  'vehicle reference
        Public tblip As Blip    'enemy blip on radar
        Public display_name As String = ""  'name as it will be displayed
        Public model As Model   'model reference
        Public model_name As String = ""    'real model name
        Public img_file As String = ""  'some heli has img files thats preview the image of the helicopter to help chosing
        Public texPreview As Texture    'the texture of the preview
        Public drawSprite As Boolean = False    'draw sprite or not in menu spawn helicopter
        Public rockets As New List(Of Rocket) 'rockets list
        Public miniRocketsSetting As New List(Of Rocket) 'minirockets as default item prefab...
        'prefab is what script will load, so use prefab and create objects each request
        Public miniRockets As New List(Of Rocket)
        Public cannons As New List(Of Cannon) 'cannons list
        Public cameras As New List(Of CustomCamera) 'cameras list
        Public enemy As Boolean = False 'is an enemy helicopter
        Public idSndShootCannon As Integer
        Public idSndShootRocket As Integer
        ''' <summary>
        ''' timeWaitShootRocketAgain and timeKeepCannonShoot are enemy timers counted down by
        ''' enemyTick. timeWaitShootCannon paces the cannons and the gunner guns, and is reset to
        ''' timeWaitShoot; that is 0 by default, so a gun fires on every call.
        ''' </summary>
        Public timeWaitShootRocketAgain As Double = 0
        Public timeKeepCannonShoot As Double = 0
        Public timeWaitShootCannon As Double = 0

        Private timeWaitShootMiniRocket As Double = 0
        Private timeWaitShootRocket As Double = 0
        ''' <summary>
        ''' Rockets that exploded and are waiting for timeWaitAttach to run out before being
        ''' attached again.
        ''' </summary>
        Public rocketReattachList As New List(Of Rocket)
        ''' <summary>
        ''' The 1-based index of the last rocket slot tried; the next shot starts from the slot
        ''' after it.
        ''' </summary>
        Private actualRocket As Int16 = 0
        Public actualMiniRocket As Int16 = 0
        Public soundShootCannon As String = "heli_minigun_shot"
        ''' <summary>
        ''' Keeps its starting value while the heli is alive; enemyTick sets 5000 on death and
        ''' removes the heli when it passes 0.
        ''' </summary>
        Public removeTime As Double = -666
        Public timeWaitShoot As Double = 0

        ''' <summary>
        ''' shoot (horrible minigun for enemys and gun cams...)
        ''' </summary>
        ''' <remarks></remarks>
        Public Sub shootCannon(ByVal direction As Vector3)
            ' Fires every cannon once along the direction when the pacing timer is clear, with one
            ' sound for the volley. Otherwise it only counts the timer down, so with a gap set the
            ' shots come every few calls.
            If cannons.Count = 0 Then Exit Sub
            If timeWaitShootCannon <= 0 Then
                timeWaitShootCannon = timeWaitShoot
                'shoot all cannons
                HeliCombat.stopSound(idSndShootCannon)
                If HeliCombat.newSoundId(idSndShootCannon) AndAlso soundShootCannon <> "" Then
                    Native.Function.Call("PLAY_SOUND_FROM_vehicle", idSndShootCannon, soundShootCannon, heli)
                End If
                For Each lastCannon As Cannon In cannons
                    lastCannon.shoot(direction, heli)
                Next
            Else
                timeWaitShootCannon = timeWaitShootCannon - HeliCombat.intervalFix()
            End If
        End Sub

        ''' <summary>
        ''' launch the next minirocket "avaiable"
        ''' </summary>
        ''' <param name="direction"></param>
        ''' <remarks></remarks>
        Public Sub shootMiniRocket(ByVal direction As Vector3)
            ' Launches two mini rockets per volley, the next two ready slots after
            ' actualMiniRocket, then waits 20, which is 2 ticks at 25 FPS. Each search scans
            ' forward and ends after wrapping to slot 1, so a volley may fire one rocket or none.
            If miniRockets.Count = 0 Then Exit Sub
            If timeWaitShootMiniRocket <= 0 Then
                timeWaitShootMiniRocket = 20 'next wait time for other one minirocket
                Dim jumpDisabledRockets As Boolean = False
                Dim lastRocketFired As Boolean = False
                'minirocket all rockets, but one after other
                'first launch
                While True
                    actualMiniRocket = actualMiniRocket + 1
                    If actualMiniRocket > miniRockets.Count Then
                        actualMiniRocket = 1
                        jumpDisabledRockets = True
                    End If
                    ' Ready means attached by attach and not in flight. The muzzle flash starts on
                    ' the rocket object, and fly() launches it with fixedFlightDir as its course.
                    If Not miniRockets(actualMiniRocket - 1).launched AndAlso miniRockets(actualMiniRocket - 1).readyToLaunch Then
                        Native.Function.Call(Of Integer)("TRIGGER_PTFX_ON_obj", "muz_shotgun", miniRockets(actualMiniRocket - 1).r, 0, 0, 0, 0, 0, 90.0, 1.5)

                        miniRockets(actualMiniRocket - 1).fixedFlightDir = direction
                        miniRockets(actualMiniRocket - 1).fly()
                        lastRocketFired = True
                        Exit While
                    End If
                    If jumpDisabledRockets Then
                        Exit While
                    End If
                End While
                'last minirocket launch
                If lastRocketFired Then
                    ' The second search starts after the slot just fired, so the two rockets of a
                    ' volley come from consecutive ready slots.
                    jumpDisabledRockets = False
                    While True
                        actualMiniRocket = actualMiniRocket + 1
                        If actualMiniRocket > miniRockets.Count Then
                            actualMiniRocket = 1
                            jumpDisabledRockets = True
                        End If
                        If Not miniRockets(actualMiniRocket - 1).launched AndAlso miniRockets(actualMiniRocket - 1).readyToLaunch Then
                            Native.Function.Call(Of Integer)("TRIGGER_PTFX_ON_obj", "muz_shotgun", miniRockets(actualMiniRocket - 1).r, 0, 0, 0, 0, 0, 90.0, 1.5)
                            miniRockets(actualMiniRocket - 1).fixedFlightDir = direction
                            miniRockets(actualMiniRocket - 1).fly()
                            Exit While
                        End If
                        If jumpDisabledRockets Then
                            Exit While
                        End If
                    End While
                End If
            Else

                timeWaitShootMiniRocket = timeWaitShootMiniRocket - HeliCombat.intervalFix()

            End If
        End Sub


        ''' <summary>
        ''' launch the next rocket "avaiable"
        ''' </summary>
        ''' <param name="direction"></param>
        ''' <remarks></remarks>
        Public Sub shootRocket(ByVal target As Vehicle, ByVal direction As Vector3, ByVal bSingleShot As Boolean)
            ' Fires the first ready rocket after actualRocket at target; with target Nothing it
            ' flies straight along direction. Example: with 8 rockets and actualRocket at 3, slot
            ' 4 fires first.
            If rockets.Count = 0 Then Exit Sub
            Dim lastRocketFired As Int16 = -1
            Dim jumpDisabledRockets As Boolean = False
            'fire rockets, all with same launchOrder
            'first launch
            While True
                actualRocket = actualRocket + 1
                If actualRocket > rockets.Count Then
                    actualRocket = 1
                    jumpDisabledRockets = True
                End If
                If Not rockets(actualRocket - 1).launched AndAlso rockets.Item(actualRocket - 1).readyToLaunch Then
                    rockets.Item(actualRocket - 1).fixedFlightDir = direction
                    rockets.Item(actualRocket - 1).target = target
                    rockets.Item(actualRocket - 1).fly()
                    lastRocketFired = rockets(actualRocket - 1).launchOrder
                    Exit While
                End If
                If jumpDisabledRockets Then
                    Exit While
                End If
            End While
            'next rockets launch
            If Not bSingleShot AndAlso lastRocketFired > -1 Then
                ' Unless bSingleShot is set, a second ready rocket with the same launchOrder
                ' follows; in the default layout that is slot 5, so volleys come in pairs.
                jumpDisabledRockets = False
                While True
                    actualRocket = actualRocket + 1
                    If actualRocket > rockets.Count Then
                        actualRocket = 1
                        jumpDisabledRockets = True
                    End If
                    If Not rockets(actualRocket - 1).launched AndAlso rockets.Item(actualRocket - 1).launchOrder = lastRocketFired AndAlso rockets.Item(actualRocket - 1).readyToLaunch Then
                        rockets.Item(actualRocket - 1).fixedFlightDir = direction
                        rockets.Item(actualRocket - 1).target = target
                        rockets.Item(actualRocket - 1).fly()
                        Exit While
                    End If
                    If jumpDisabledRockets Then
                        Exit While
                    End If
                End While
            End If

        End Sub
    End Class

    ''' <summary>
    ''' Simple camera position offset on the helicopter
    ''' </summary>
    ''' <remarks></remarks>
    Private Class CustomCamera
        ''' <summary>
        ''' A camera position given as an offset from the heli. Disabled cameras are skipped when
        ''' cycling.
        ''' </summary>
        Public enabled As Boolean = True
        Public offset As Vector3    'camera position offset
    End Class

    ''' <summary>
    ''' Nose helicopter minigun
    ''' </summary>
    ''' <remarks></remarks>
    Private Class Cannon
        ''' <summary>
        ''' offset is in the heli's own axes. damage is per bullet, 100 by default, and enemy copies
        ''' get 25. The FX sizes scale the muzzle flash and tracer.
        ''' </summary>
        Public enabled As Boolean = True
        Dim PTFXShoot As Integer
        Dim PTFXTrace As Integer
        Public shootOrder As Int16 = 0 'ordines sequence to shoot, cannnon to enemys! (1 = left, 2 = right)
        Public offset As Vector3    'offset numbers (X = left/right, Y = front/rear, Z = up/down)
        Public damage As Int16 = 100
        Public shootFXSize As Double = 0.5
        Public traceFXSize As Double = 2
        Dim iniPos As Vector3
        Dim finPos As Vector3
        ''' <summary>
        ''' shoot (horrible minigun for enemys and gun cams...)
        ''' </summary>
        Public Sub shoot(ByVal direction As Vector3, ByVal vehOrigin As Vehicle)
            ' Plays the muzzle and tracer effects at the cannon's offset, then fires one bullet
            ' from two units ahead of it to a point 600 further on, jittered within 5. With no
            ' source vehicle nothing happens.
            If vehOrigin Is Nothing Then Exit Sub

            stopPTFX(PTFXShoot)
            stopPTFX(PTFXTrace)
            Native.Function.Call(Of Integer)("TRIGGER_PTFX_ON_veh", "muz_minigun", vehOrigin, offset.X, offset.Y, offset.Z, 0, 0, 0, shootFXSize)
            Native.Function.Call(Of Integer)("TRIGGER_PTFX_ON_veh", "wpn_bullet_trace", vehOrigin, offset.X, offset.Y, offset.Z, -90.0, 0, 0, traceFXSize)
            iniPos = vehOrigin.GetOffsetPosition(offset) + direction * 2
            finPos = (iniPos + direction * 600).Around(5.0F)
            Native.Function.Call("FIRE_SINGLE_BULLET", iniPos.X, iniPos.Y, iniPos.Z, finPos.X, finPos.Y, finPos.Z, damage)
        End Sub


    End Class

    ''' <summary>
    ''' Stinger 9K39, IGLA:
    ''' A modern shoulder-fired rocket launcher produced in the Soviet Union, designed for low-altitude short-range air defence. 
    ''' While optimised against airborne attacks, it can also be used against ground targets.
    ''' Height Limit	3,500 m (11,500 ft)
    ''' Length	1.61 m (5 ft 3.5 in)
    ''' Diameter	9 cm (3.5 in)
    ''' Warhead	1.2 kg (2.6 lb)
    ''' Engine	Solid fuel booster &amp; sustainer rocket
    ''' Operational range	5 km (3.1 mi)
    ''' Flight ceiling	2,300 m (7,500 ft)
    ''' Maximum speed 1,200 km/h (750 mph)
    ''' Guidance 
    ''' system	Optical-infra-red (IR sensing of the target) 
    ''' 
    ''' Genera missile for helicopters:
    ''' 
    ''' Max speed	78 m/s
    ''' (Mach 2.2)	Warhead 20kg high explosive	Guidance system	Fire and forget
    ''' length 2.1 m	
    ''' diameter 85 mm
    ''' </summary>
    ''' <remarks></remarks>
    Private Class Rocket
        ''' <summary>
        ''' One rocket slot: the object r, its attach offset and flight settings, and its flight
        ''' state. mineRocket True marks the player's rockets and mini rockets, False enemy rockets.
        ''' SimpleRocket selects homing with a 2000 timeout; when off, as for mini rockets, the
        ''' rocket flies straight with a 1000 timeout.
        ''' </summary>
        Public enabled As Boolean = True
        Public mineRocket As Boolean = False
        Public r As GTA.Object = Nothing
        Public model_name As String = "cj_rpg_rocket"
        Public launched As Boolean = False
        Public target As Vehicle = Nothing
        Public targetFlare As GTA.Object = Nothing
        Private flightDir As Vector3
        Public attachOffset As Vector3
        Public visibleWhenIdle As Boolean = False
        Public visibleWhenFired As Boolean = True
        Private attachedVeh As Vehicle = Nothing
        Private readyToExplode As Boolean = False
        Public flightSpeedMulti As Double = 1 'rocket speed multipliyer
        Public explodeMulti As Double = 1 'explosion size multipliyer
        Public SimpleRocket As Boolean = True
        Public fixedFlightDir As Vector3
        Private PTFXFlight As Integer = 0
        Private PTFXExplode As Integer = 0
        Dim timeOut As Double = 0 'when this miss, delete the rocket (if timeout reached!)
        Public trailSize As Double = 1.0F
        ''' <summary>
        ''' Delay before an exploded rocket is attached again; hide sets it back to 100.
        ''' </summary>
        Public timeWaitAttach As Double = 100
        Public launchOrder As Int16 = 0 'ordines sequence to shoot, rocket to helis! (1 = left, 2 = right, etc)
        Private idSndFlight As Integer = 0
        Public shootSound As String = "general_explosions_main_grenade_explosion_2_r"
        Public flightSound As String = "GENERAL_WEAPONS_ROCKET_LOOP"
        ''' <summary>
        ''' True only after attach. Launching clears it, and so does hide.
        ''' </summary>
        Public readyToLaunch As Boolean = False
        ''' <summary>
        ''' Set at launch from SimpleRocket. fly clears it once the rocket passes the lock distance,
        ''' after which the rocket stops steering. enemyTick reads it to sound the missile warning.
        ''' </summary>
        Public locked As Boolean = False
        Public rocket_heli As Heli   'heli source
        Public isBomb As Boolean = False
        Public isNapalm As Boolean = False
        Public TBlip As Blip = Nothing
        ''' <summary>
        ''' make the prefab object and memory object and attach the rocket to heli
        ''' </summary>
        ''' <remarks></remarks>
        Public Sub attach(Optional ByVal v As Vehicle = Nothing)
            ' Remembers the vehicle when one is given. With none known it only hides the rocket.
            ' Any failure, such as a missing object, also leaves the rocket hidden.
            Try
                If v IsNot Nothing Then
                    attachedVeh = v
                End If
                launched = False
                readyToExplode = False
                timeOut = 0
                If attachedVeh Is Nothing Then
                    hide()
                    Exit Sub
                End If

                ' Collision is turned on so a launched rocket can hit things, but collision
                ' recording stays off until fly() arms the rocket.
                Native.Function.Call("set_object_collision", r, True)
                r.FreezePosition = False
                r.Visible = visibleWhenIdle
                r.AttachToVehicle(attachedVeh, attachOffset, Vector3.Zero)
                Native.Function.Call("SET_OBJECT_RECORDS_COLLISIONS", r, False)
                readyToLaunch = True
                target = Nothing
                targetFlare = Nothing
                If Not TBlip Is Nothing Then
                    TBlip.Delete()
                    TBlip = Nothing
                End If
            Catch
                hide()
            End Try
        End Sub

        ''' <summary>
        ''' Hide the rocket without fire, putting outside the mapp
        ''' </summary>
        ''' <remarks></remarks>
        Public Sub hide()
            ' Takes the rocket out of play: stops its sound and trail, detaches it and freezes it
            ' hidden, and resets every flag. It is also how a Rocket first gets its object.
            If r Is Nothing Then
                ' The object is created from model_name only when none is held, so a new Rocket,
                ' or one whose object was taken by the pool, gets a fresh object here.
                r = World.CreateObject(model_name, Vector3.Zero)
            End If
            If Not r Is Nothing Then
                HeliCombat.stopSound(idSndFlight)
                stopPTFX(PTFXFlight)
                r.Detach()
                Native.Function.Call("SET_OBJECT_RECORDS_COLLISIONS", r, False)
                Native.Function.Call("set_object_collision", r, False)
                r.FreezePosition = True
                r.Visible = False
                timeOut = 0
                timeWaitAttach = 100
                launched = False
                readyToExplode = False
                readyToLaunch = False
                target = Nothing
                targetFlare = Nothing
            End If
            If Not TBlip Is Nothing Then
                TBlip.Delete()
                TBlip = Nothing
            End If
        End Sub


        ''' <summary>
        ''' fire and run moviment and effects, when hit a wall explod and if is a vehicle, the vehicle reset when the explosion reach close to bullet damage
        ''' </summary>
        Public Sub fly()
            ' Called once to launch a ready rocket and then on every tick while it flies. Each
            ' call picks a target point, arms the rocket, steers it, pushes it, and on impact or
            ' timeout explodes it, applies the blast effects, hides it and queues it for
            ' reattachment. An exception hides and queues it the same way.
            Try
                If rocket_heli Is Nothing OrElse rocket_heli.heli Is Nothing Then Exit Sub
                If Not launched AndAlso readyToLaunch Then
                    stopPTFX(PTFXExplode)
                    stopPTFX(PTFXFlight)
                    PTFXFlight = Native.Function.Call(Of Integer)("START_PTFX_ON_OBJ", "weap_rocket_player", r, 0, 0, 0, 0, 0, 0, trailSize)
                    r.Detach()
                    r.Visible = visibleWhenFired
                    launched = True
                    readyToExplode = False
                    readyToLaunch = False
                    stopSound(rocket_heli.idSndShootRocket)
                    stopSound(idSndFlight)
                    If shootSound <> "" AndAlso newSoundId(rocket_heli.idSndShootRocket) Then
                        Native.Function.Call("PLAY_SOUND_FROM_vehicle", rocket_heli.idSndShootRocket, shootSound, rocket_heli.heli)
                    End If
                    If flightSound <> "" AndAlso SimpleRocket AndAlso newSoundId(idSndFlight) Then
                        Native.Function.Call("PLAY_SOUND_FROM_OBJECT", idSndFlight, flightSound, r)
                    End If
                    'create fake blip on missile
                    If Not mineRocket AndAlso Not target Is Nothing AndAlso Not target.Model.isHelicopter Then
                        If TBlip Is Nothing Then
                            TBlip = r.AttachBlip()
                        End If
                        If Not TBlip Is Nothing Then
                            TBlip.Color = BlipColor.Orange
                        End If
                    End If
                    ' Only homing rockets start locked; mini rockets never steer.
                    locked = Me.SimpleRocket
                End If

                'check if the moved missile is the player's ou enemy missile (if missile from enemy if the player don't release the flares, the missile move to heli, if player release flares missile move to the most near flare)
                If Not mineRocket AndAlso targetFlare Is Nothing AndAlso HeliCombat.flaresReleasedTime > 1000 Then
                    ' Enemy rockets take the first released flare while flaresReleasedTime is
                    ' above 1000, that is in the first 1000 after a release. Once taken, the flare
                    ' stays the target until the rocket is reset.
                    For Each tmpFlare As Flares In HeliCombat.flaresList
                        If Not tmpFlare.flareObject Is Nothing AndAlso tmpFlare.released Then
                            targetFlare = tmpFlare.flareObject
                            Exit For
                        End If
                    Next
                End If
                'calculate distance between rocket and target
                Dim targetDist As Double
                If Not mineRocket AndAlso Not targetFlare Is Nothing Then
                    targetDist = r.Position.DistanceTo(targetFlare.Position)
                ElseIf Not target Is Nothing Then
                    targetDist = r.Position.DistanceTo(target.Position)
                Else
                    targetDist = 100
                End If
                ' The rocket is armed once it is more than 6 from its launcher or within 6 of its
                ' target. Before that no collision can set off the explosion.
                If Not attachedVeh Is Nothing Then

                    If r.Position.DistanceTo(attachedVeh.Position) > 6 OrElse targetDist < 6 Then  'rocket is 6 meters of origin veh or targed near 6 meter 

                        If Not readyToExplode Then
                            readyToExplode = True
                            Native.Function.Call("SET_OBJECT_RECORDS_COLLISIONS", r, True)
                        End If
                    End If
                End If

                ' The rocket flies straight along fixedFlightDir when it has no target or is not a
                ' simple rocket. A simple rocket farther than 10 from its target steers at the
                ' flare or target while locked. The lock holds while the rocket is nearer its
                ' launcher than a point 10 short of the target is, so with a target 200 away it
                ' ends near 190 out.
                If target Is Nothing OrElse Not SimpleRocket Then
                    'if target destroyed
                    flightDir = fixedFlightDir
                ElseIf targetDist > 10 AndAlso SimpleRocket Then
                    If Not mineRocket AndAlso Not targetFlare Is Nothing Then
                        'the rocket is close the player's helicopter so is locked can't change locked
                        If locked Then
                            locked = r.Position.DistanceTo(rocket_heli.heli.Position) < (targetFlare.Position - (flightDir * 10)).DistanceTo(rocket_heli.heli.Position)
                        End If

                        If locked Then
                            'the target was launched as an flare, so it use same expetation as it was an air plane
                            flightDir = Vector3.Normalize(targetFlare.Position - r.Position)
                        End If
                    Else
                        'the rocket is close the player's helicopter so is locked can't change locked
                        If locked Then
                            locked = r.Position.DistanceTo(rocket_heli.heli.Position) < (target.Position - (flightDir * 10)).DistanceTo(rocket_heli.heli.Position)
                        End If

                        If locked Then
                            'the target is an vehicle so, the moviment try change direction to target
                            flightDir = Vector3.Normalize(target.Position - r.Position)
                        End If

                    End If

                End If
                ' Each tick the rocket is pushed 25 times flightSpeedMulti along its course, plus
                ' 2 upward, and turned to face the course.
                r.ApplyForce((flightDir * 25 * flightSpeedMulti) + Vector3.WorldUp * 2)
                r.Rotation = Helper.DirectionToRotation(flightDir, 0)

                ' Within 2 of its target, a simple rocket's timeOut jumps to 1001. That alone does
                ' not pass the 2000 limit, so the rocket explodes on contact or about 1000 later.
                If SimpleRocket AndAlso Not target Is Nothing Then
                    If r.Position.DistanceTo(target.Position) < 2 Then
                        timeOut = 1001
                    End If
                End If
                If SimpleRocket AndAlso Not targetFlare Is Nothing Then
                    If r.Position.DistanceTo(targetFlare.Position) < 2 Then
                        timeOut = 1001
                    End If
                End If


                ' Explodes only when launched and armed: on any recorded collision, or once
                ' timeOut passes 2000 (simple) or 1000 (other). timeOut grows by intervalFix on
                ' each call, so 2000 is 200 ticks at 25 FPS.
                If launched AndAlso readyToExplode AndAlso (Native.Function.Call(Of Boolean)("HAS_OBJECT_COLLIDED_WITH_ANYTHING", r) OrElse (Me.SimpleRocket AndAlso timeOut > 2000) OrElse (Not Me.SimpleRocket AndAlso timeOut > 1000)) Then
                    ' The explosion size is 10 times explodeMulti; the same 10 times explodeMulti
                    ' is the radius used below for pushing vehicles, peds and fake trains.
                    World.AddExplosion(r.Position, ExplosionType.Rocket, 10 * explodeMulti, True, False, 1 * explodeMulti)
                    stopSound(idSndFlight)
                    stopPTFX(PTFXExplode)
                    Native.Function.Call(Of Integer)("TRIGGER_PTFX", "exp_ship_destroy", r.Position.X, r.Position.Y, r.Position.Z, 0, 0, 0, explodeMulti * 0.3)
                    For Each tmpV As Vehicle In World.GetVehicles(r.Position, 25)
                        If Not tmpV Is Nothing Then
                            ' An on-screen train within 25 is deleted and replaced by a static
                            ' object of its model at the same place. general_tick pushes it 100
                            ' later, along the line from the blast, with a force of the blast
                            ' radius minus its distance.
                            If tmpV.Model.isTrain Then
                                If tmpV.isOnScreen Then 'delete and create fake object to avoid physics bug while train derailing
                                    Dim fT As New fakeTrain
                                    Dim tmpPos As Vector3 = tmpV.Position
                                    Dim tmpRot As Vector3 = tmpV.Rotation
                                    fT.train = World.CreateObject(tmpV.Model, tmpV.Position)
                                    If Not fT.train Is Nothing Then
                                        fT.pushVector = (Vector3.Normalize(tmpV.Position - r.Position) * (10 * explodeMulti - tmpV.Position.DistanceTo(r.Position)))
                                        tmpV.Delete()
                                        fT.train.Position = tmpPos
                                        fT.train.Rotation = tmpRot
                                        fT.timeWaitPush = 100
                                        HeliCombat.fakeTrainList.Add(fT)
                                    End If
                                End If
                            Else
                                'move any other vehicle
                                If tmpV.Position.DistanceTo(r.Position) < 10 * explodeMulti Then 'range sphere explosion
                                    ' Inside the radius, cars are pushed with half of the radius
                                    ' minus their distance, and bikes within half the radius
                                    ' explode. Helicopters get only a small fixed push. Only the
                                    ' player's rockets raise the wanted level through cars.
                                    If Not tmpV.Model.isHelicopter Then
                                        tmpV.ApplyForce((Vector3.Normalize(tmpV.Position - r.Position) * (10 * explodeMulti - tmpV.Position.DistanceTo(r.Position))) * 0.5F, Vector3.WorldNorth + Vector3.WorldEast)
                                        bIncreaseWanted = mineRocket

                                        If tmpV.Model.isBike AndAlso tmpV.Position.DistanceTo(r.Position) < 5 * explodeMulti Then
                                            tmpV.MakeProofTo(False, False, False, False, False)    '        .ExplosionProofForRocket = False
                                            tmpV.Explode()
                                        End If
                                    Else
                                        'heli movinng little
                                        tmpV.ApplyForce((Vector3.Normalize(tmpV.Position - r.Position) * 2))
                                    End If
                                End If
                            End If
                        End If

                    Next

                    ' Peds on foot within the radius are forced to ragdoll for 5000, then pushed
                    ' away with half of 12 times explodeMulti minus their distance. Any such ped
                    ' raises the wanted level, whoever fired. Two passes ensure every ped is
                    ' ragdolled before any is pushed.
                    Dim pedsList() As Ped = World.GetPeds(r.Position, 10 * explodeMulti)
                    For Each tmpP As Ped In pedsList
                        If Not tmpP Is Nothing AndAlso tmpP.CurrentVehicle Is Nothing Then
                            'put ped in ragdoll
                            tmpP.PreventRagdoll = False
                            tmpP.ForceRagdoll(5000, True)
                            bIncreaseWanted = True
                        End If
                    Next
                    For Each tmpP As Ped In pedsList
                        If Not tmpP Is Nothing AndAlso tmpP.CurrentVehicle Is Nothing Then
                            tmpP.ApplyForce(Vector3.Normalize(tmpP.Position - r.Position) * ((12 * explodeMulti) - tmpP.Position.DistanceTo(r.Position)) * 0.5, Vector3.WorldNorth)
                        End If
                    Next
                    ' An enemy rocket hurts its target: within the radius the target loses 200
                    ' health. A helicopter target also gets petrol tank and engine health set to
                    ' 500, the tank set to -1 below 150 health, and is blown up at 0.
                    If (Not mineRocket AndAlso target.Position.DistanceTo(r.Position) < 10 * explodeMulti) Then
                        If target.Health > 0 Then
                            target.Health = target.Health - 200
                        End If
                        If target.Model.isHelicopter Then
                            target.PetrolTankHealth = 500.0F
                            target.EngineHealth = 500.0F
                            If target.Health < 150 Then target.PetrolTankHealth = -1
                            If target.Health <= 0 Then
                                target.MakeProofTo(False, False, False, False, False)      '        .ExplosionProof = False
                                World.AddExplosion(target.Position, ExplosionType.Rocket, 1 * explodeMulti, True, False, 1 * explodeMulti)
                                target.Explode()
                            End If
                        End If
                    End If
                    ' Fake trains near the blast get the same half-strength radial push.
                    For Each tmpT As fakeTrain In HeliCombat.fakeTrainList
                        If tmpT.train.Position.DistanceTo(r.Position) < 10 * explodeMulti Then 'range sphere explosion
                            tmpT.train.ApplyForce((Vector3.Normalize(tmpT.train.Position - r.Position) * (10 * explodeMulti - tmpT.train.Position.DistanceTo(r.Position)) * 0.5))
                        End If
                    Next
                    ' The rocket is hidden right away and queued on its heli; general_tick or
                    ' enemyTick attaches it again after its 100 wait.
                    hide()
                    rocket_heli.rocketReattachList.Add(Me)
                End If
                timeOut = timeOut + HeliCombat.intervalFix()
            Catch
                hide()
                If Not rocket_heli Is Nothing Then
                    rocket_heli.rocketReattachList.Add(Me)
                End If
            End Try
        End Sub

    End Class

End Class
