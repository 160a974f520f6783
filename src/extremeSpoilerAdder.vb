' Lets the player attach one spoiler prop to the vehicle they are driving, nudge it up, down,
' forward and back with held keys, and keep an offset for each vehicle name in a text file. The
' constructor seeds the script's settings with default keys and step sizes, then loads them into
' the fields the handlers compare against. MenuCoupeKey and MenuHatchBackKey switch between two
' exclusive modes; the mode chooses which set of ten models the number keys create and which title
' DrawMenu shows each frame. Script_KeyDown deletes and recreates the single spoiler, resets its
' offsets and saves them through savePos. general_tick records the current vehicle in veh, which
' every attach uses, and then either pins the spoiler from spoilerpos.ini or applies the held move
' keys.
Imports GTA
Imports System.Windows.Forms
Imports GTA.Native
Imports System.IO

Public Class extremeSpoilerAdder
    Inherits Script

    ''' <summary>
    ''' Mode flags. Script_KeyDown never leaves both true after a key press. DrawMenu also resolves
    ''' the case where both are true, keeping MenuOn. MenuOn makes the number keys create the sp
    ''' models, and HMenuOn makes them create the hsp models.
    ''' </summary>
    Dim MenuOn As Boolean = False
    Dim HMenuOn As Boolean = False
    ''' <summary>
    ''' The one spoiler the script tracks. Each spawn replaces it, and every use is guarded by
    ''' Exists(spoiler), so a deleted or removed object simply stops the nudging and saving.
    ''' </summary>
    Public spoiler As GTA.Object = Nothing
    ''' <summary>
    ''' Step added to the z or y offset on each tick that a move key is held. It is loaded from the
    ''' settings in the constructor, with a default of 0.001.
    ''' </summary>
    Dim spoiler_zmovements As Double
    Dim spoiler_ymovements As Double
    Dim spoiler_yrot As Double
    Dim spoiler_zrot As Double
    ''' <summary>
    ''' Key codes kept as Integer. They are compared with e.Key in Script_KeyDown and passed to
    ''' Game.isKeyPressed in general_tick.
    ''' </summary>
    Dim SaveSatingsKey As Integer
    Dim MenuCoupeKey As Integer
    Dim MenuHatchBackKey As Integer
    Dim SpoilerDeleteKey As Integer
    Dim SpoilerMoveUpKey As Integer
    Dim SpoilerMoveDownKey As Integer
    Dim SpoilerMoveForwardKey As Integer
    Dim SpoilerMoveBackKey As Integer
    Dim Spoiler1Key As Integer
    Dim Spoiler2Key As Integer
    Dim Spoiler3Key As Integer
    Dim Spoiler4Key As Integer
    Dim Spoiler5Key As Integer
    Dim Spoiler6Key As Integer
    Dim Spoiler7Key As Integer
    Dim Spoiler8Key As Integer
    Dim Spoiler9Key As Integer
    Dim Spoiler10Key As Integer

    Dim Version As String

    ''' <summary>
    ''' Shows sMsg as on-screen text through a native print call, with time passed straight through.
    ''' Both callers pass 5000.
    ''' </summary>
    Sub msg(ByVal sMsg As String, ByVal time As Integer)
        Native.Function.Call("PRINT_STRING_WITH_LITERAL_STRING_NOW", "STRING", sMsg, time, 1)
    End Sub

    ''' <summary>
    ''' Works in two passes. First, each setting is read with a sentinel default, and the real
    ''' default is written only when the sentinel comes back, so existing user values survive. The
    ''' settings are then saved, and every value is read into its field. For example, if
    ''' SpoilerMoveUpKey is absent, GetValueKey returns the sentinel, NumPad9 is written, and the
    ''' second pass loads NumPad9.
    ''' </summary>
    Sub New()
        ' Tick fires every 10 ms, and each held move key applies its step once per tick. With the
        ' default step of 0.001, holding a key gives up to 0.1 units per second.
        Interval = 10
        ' Version lives in its own section. An empty string means it is absent, and only then is
        ' 1.0 written.
        Dim vReturn As String = Settings.GetValueString("Version", "Solnevia spoiler tunning V1.0", "")
        If vReturn = "" Then
            Settings.SetValue("Version", "Solnevia spoiler tunning V1.0", "1.0")
        End If

        ' -1.0 is the sentinel for a missing step. A user who stores exactly -1 gets it replaced
        ' with 0.001.
        Dim spoiler_zmovementsVal As Single = Settings.GetValueFloat("spoiler_zmovements", "spoiler adder V1.0", -1.0F)
        If spoiler_zmovementsVal = -1.0F Then
            Settings.SetValue("spoiler_zmovements", "spoiler adder V1.0", "0.001")
        End If

        Dim spoiler_ymovementsVal As Single = Settings.GetValueFloat("spoiler_ymovements", "spoiler adder V1.0", -1.0F)
        If spoiler_ymovementsVal = -1.0F Then
            Settings.SetValue("spoiler_ymovements", "spoiler adder V1.0", "0.001")
        End If

        ' Keys.KeyCode Or Keys.Modifiers is the sentinel for a missing key setting. It is not an
        ' ordinary key binding, so a stored key never matches it.
        Dim SaveSatingsKeyKey As Keys = Settings.GetValueKey("SaveSatingsKey", "spoiler adder V1.0", Keys.KeyCode Or Keys.Modifiers)
        If SaveSatingsKeyKey = (Keys.KeyCode Or Keys.Modifiers) Then
            Settings.SetValue("SaveSatingsKey", "spoiler adder V1.0", Keys.NumPad5)
        End If

        Dim MenuCoupeKeyKey As Keys = Settings.GetValueKey("MenuCoupeKey", "spoiler adder V1.0", Keys.KeyCode Or Keys.Modifiers)
        If MenuCoupeKeyKey = (Keys.KeyCode Or Keys.Modifiers) Then
            Settings.SetValue("MenuCoupeKey", "spoiler adder V1.0", Keys.F5)
        End If

        Dim MenuHatchBackKeyKey As Keys = Settings.GetValueKey("MenuHatchBackKey", "spoiler adder V1.0", Keys.KeyCode Or Keys.Modifiers)
        If MenuHatchBackKeyKey = (Keys.KeyCode Or Keys.Modifiers) Then
            Settings.SetValue("MenuHatchBackKey", "spoiler adder V1.0", Keys.F6)
        End If

        Dim SpoilerDeleteKeyKey As Keys = Settings.GetValueKey("SpoilerDeleteKey", "spoiler adder V1.0", Keys.KeyCode Or Keys.Modifiers)
        If SpoilerDeleteKeyKey = (Keys.KeyCode Or Keys.Modifiers) Then
            Settings.SetValue("SpoilerDeleteKey", "spoiler adder V1.0", Keys.M)
        End If

        Dim SpoilerMoveUpKeyKey As Keys = Settings.GetValueKey("SpoilerMoveUpKey", "spoiler adder V1.0", Keys.KeyCode Or Keys.Modifiers)
        If SpoilerMoveUpKeyKey = (Keys.KeyCode Or Keys.Modifiers) Then
            Settings.SetValue("SpoilerMoveUpKey", "spoiler adder V1.0", Keys.NumPad9)
        End If

        Dim SpoilerMoveDownKeyKey As Keys = Settings.GetValueKey("SpoilerMoveDownKey", "spoiler adder V1.0", Keys.KeyCode Or Keys.Modifiers)
        If SpoilerMoveDownKeyKey = (Keys.KeyCode Or Keys.Modifiers) Then
            Settings.SetValue("SpoilerMoveDownKey", "spoiler adder V1.0", Keys.NumPad7)
        End If

        Dim SpoilerMoveForwardKeyKey As Keys = Settings.GetValueKey("SpoilerMoveForwardKey", "spoiler adder V1.0", Keys.KeyCode Or Keys.Modifiers)
        If SpoilerMoveForwardKeyKey = (Keys.KeyCode Or Keys.Modifiers) Then
            Settings.SetValue("SpoilerMoveForwardKey", "spoiler adder V1.0", Keys.NumPad3)
        End If

        Dim SpoilerMoveBackKeyKey As Keys = Settings.GetValueKey("SpoilerMoveBackKey", "spoiler adder V1.0", Keys.KeyCode Or Keys.Modifiers)
        If SpoilerMoveBackKeyKey = (Keys.KeyCode Or Keys.Modifiers) Then
            Settings.SetValue("SpoilerMoveBackKey", "spoiler adder V1.0", Keys.NumPad1)
        End If

        ' The ten spawn keys use a separate section from the other settings. They default to D1
        ' through D9, and D0 for the tenth.
        Dim Spoiler1KeyKey As Keys = Settings.GetValueKey("Spoiler1Key", "spoiler add keys", Keys.KeyCode Or Keys.Modifiers)
        If Spoiler1KeyKey = (Keys.KeyCode Or Keys.Modifiers) Then
            Settings.SetValue("Spoiler1Key", "spoiler add keys", Keys.D1)
        End If

        Dim Spoiler2KeyKey As Keys = Settings.GetValueKey("Spoiler2Key", "spoiler add keys", Keys.KeyCode Or Keys.Modifiers)
        If Spoiler2KeyKey = (Keys.KeyCode Or Keys.Modifiers) Then
            Settings.SetValue("Spoiler2Key", "spoiler add keys", Keys.D2)
        End If

        Dim Spoiler3KeyKey As Keys = Settings.GetValueKey("Spoiler3Key", "spoiler add keys", Keys.KeyCode Or Keys.Modifiers)
        If Spoiler3KeyKey = (Keys.KeyCode Or Keys.Modifiers) Then
            Settings.SetValue("Spoiler3Key", "spoiler add keys", Keys.D3)
        End If

        Dim Spoiler4KeyKey As Keys = Settings.GetValueKey("Spoiler4Key", "spoiler add keys", Keys.KeyCode Or Keys.Modifiers)
        If Spoiler4KeyKey = (Keys.KeyCode Or Keys.Modifiers) Then
            Settings.SetValue("Spoiler4Key", "spoiler add keys", Keys.D4)
        End If

        Dim Spoiler5KeyKey As Keys = Settings.GetValueKey("Spoiler5Key", "spoiler add keys", Keys.KeyCode Or Keys.Modifiers)
        If Spoiler5KeyKey = (Keys.KeyCode Or Keys.Modifiers) Then
            Settings.SetValue("Spoiler5Key", "spoiler add keys", Keys.D5)
        End If

        Dim Spoiler6KeyKey As Keys = Settings.GetValueKey("Spoiler6Key", "spoiler add keys", Keys.KeyCode Or Keys.Modifiers)
        If Spoiler6KeyKey = (Keys.KeyCode Or Keys.Modifiers) Then
            Settings.SetValue("Spoiler6Key", "spoiler add keys", Keys.D6)
        End If

        Dim Spoiler7KeyKey As Keys = Settings.GetValueKey("Spoiler7Key", "spoiler add keys", Keys.KeyCode Or Keys.Modifiers)
        If Spoiler7KeyKey = (Keys.KeyCode Or Keys.Modifiers) Then
            Settings.SetValue("Spoiler7Key", "spoiler add keys", Keys.D7)
        End If

        Dim Spoiler8KeyKey As Keys = Settings.GetValueKey("Spoiler8Key", "spoiler add keys", Keys.KeyCode Or Keys.Modifiers)
        If Spoiler8KeyKey = (Keys.KeyCode Or Keys.Modifiers) Then
            Settings.SetValue("Spoiler8Key", "spoiler add keys", Keys.D8)
        End If

        Dim Spoiler9KeyKey As Keys = Settings.GetValueKey("Spoiler9Key", "spoiler add keys", Keys.KeyCode Or Keys.Modifiers)
        If Spoiler9KeyKey = (Keys.KeyCode Or Keys.Modifiers) Then
            Settings.SetValue("Spoiler9Key", "spoiler add keys", Keys.D9)
        End If

        Dim Spoiler10KeyKey As Keys = Settings.GetValueKey("Spoiler10Key", "spoiler add keys", Keys.KeyCode Or Keys.Modifiers)
        If Spoiler10KeyKey = (Keys.KeyCode Or Keys.Modifiers) Then
            Settings.SetValue("Spoiler10Key", "spoiler add keys", Keys.D0)
        End If

        ' Writes the seeded defaults out, so the settings file holds every key and step for the
        ' user to edit.
        Settings.Save()

        ' Second pass. Every value was seeded above, so the fallbacks here (0.0 for steps, Keys.A
        ' for keys) matter only if a value is still missing after the save.
        Version = Settings.GetValueString("Version", "Solnevia spoiler tunning V1.0", "1.0")
        spoiler_zmovements = Settings.GetValueFloat("spoiler_zmovements", "spoiler adder V1.0", 0.0F)
        spoiler_ymovements = Settings.GetValueFloat("spoiler_ymovements", "spoiler adder V1.0", 0.0F)
        ' The Keys value is stored as its Integer code.
        SaveSatingsKey = Settings.GetValueKey("SaveSatingsKey", "spoiler adder V1.0", Keys.A)
        MenuCoupeKey = Settings.GetValueKey("MenuCoupeKey", "spoiler adder V1.0", Keys.A)
        MenuHatchBackKey = Settings.GetValueKey("MenuHatchBackKey", "spoiler adder V1.0", Keys.A)
        SpoilerDeleteKey = Settings.GetValueKey("SpoilerDeleteKey", "spoiler adder V1.0", Keys.A)
        SpoilerMoveUpKey = Settings.GetValueKey("SpoilerMoveUpKey", "spoiler adder V1.0", Keys.A)
        SpoilerMoveDownKey = Settings.GetValueKey("SpoilerMoveDownKey", "spoiler adder V1.0", Keys.A)
        SpoilerMoveForwardKey = Settings.GetValueKey("SpoilerMoveForwardKey", "spoiler adder V1.0", Keys.A)
        SpoilerMoveBackKey = Settings.GetValueKey("SpoilerMoveBackKey", "spoiler adder V1.0", Keys.A)
        Spoiler1Key = Settings.GetValueKey("Spoiler1Key", "spoiler add keys", Keys.A)
        Spoiler2Key = Settings.GetValueKey("Spoiler2Key", "spoiler add keys", Keys.A)
        Spoiler3Key = Settings.GetValueKey("Spoiler3Key", "spoiler add keys", Keys.A)
        Spoiler4Key = Settings.GetValueKey("Spoiler4Key", "spoiler add keys", Keys.A)
        Spoiler5Key = Settings.GetValueKey("Spoiler5Key", "spoiler add keys", Keys.A)
        Spoiler6Key = Settings.GetValueKey("Spoiler6Key", "spoiler add keys", Keys.A)
        Spoiler7Key = Settings.GetValueKey("Spoiler7Key", "spoiler add keys", Keys.A)
        Spoiler8Key = Settings.GetValueKey("Spoiler8Key", "spoiler add keys", Keys.A)
        Spoiler9Key = Settings.GetValueKey("Spoiler9Key", "spoiler add keys", Keys.A)
        Spoiler10Key = Settings.GetValueKey("Spoiler10Key", "spoiler add keys", Keys.A)
    End Sub

    ''' <summary>
    ''' Runs every frame and draws the title of the active mode. If both flags are somehow true, the
    ''' first block clears HMenuOn and draws the MenuOn title, so the second block is skipped that
    ''' frame.
    ''' </summary>
    Private Sub DrawMenu(ByVal sender As Object, ByVal e As GraphicsEventArgs) Handles MyBase.PerFrameDrawing
        If (MenuOn = True) Then
            If (HMenuOn = True) Then
                HMenuOn = False
                ' Text position is read in pixels under this scaling, so (0.1, 0.1) puts the title
                ' at the top-left corner.
                e.Graphics.Scaling = FontScaling.Pixel
                e.Graphics.DrawText("Extreme Spoiler Adder V1", 0.1, 0.1)

            Else

                e.Graphics.Scaling = FontScaling.Pixel
                e.Graphics.DrawText("Extreme Spoiler Adder V1", 0.1, 0.1)

            End If
        End If

        ' Mirrors the block above for HMenuOn. It can only draw here when MenuOn is already false,
        ' because the first block cleared HMenuOn whenever both were set.
        If (HMenuOn = True) Then
            If (MenuOn = True) Then
                MenuOn = False
                e.Graphics.Scaling = FontScaling.Pixel
                e.Graphics.DrawText("Extreme HatchBack Spoiler Adder V1", 0.1, 0.1)

            Else

                e.Graphics.Scaling = FontScaling.Pixel
                e.Graphics.DrawText("Extreme HatchBack Spoiler Adder V1", 0.1, 0.1)

            End If
        End If
    End Sub

    ''' <summary>
    ''' The vehicle recorded by general_tick. Every AttachToVehicle call uses it, so a spoiler
    ''' attaches to whichever vehicle the last tick saw, and that vehicle is kept after the player
    ''' leaves it.
    ''' </summary>
    Dim veh As Vehicle
    ''' <summary>
    ''' Offsets saved per vehicle, one line name,x,y,z each: read on every tick, written by a save.
    ''' </summary>
    Dim posFile As String = Application.StartupPath & "\scripts\spoilerpos.ini"
    Dim xpos As Double
    Dim ypos As Double
    Dim zpos As Double

    ''' <summary>
    ''' The two toggle keys are handled first, then the spawn, delete and save keys of whichever
    ''' mode is on. Every check is a separate If, so a key bound to two settings runs both actions
    ''' in order. For example, if SpoilerDeleteKey equals Spoiler1Key, the press creates a spoiler
    ''' and then deletes it.
    ''' </summary>
    Private Sub Script_KeyDown(ByVal sender As Object, ByVal e As GTA.KeyEventArgs) Handles MyBase.KeyDown

        ' Toggles MenuOn. Turning it on clears HMenuOn, so only one mode is active.
        If (e.Key = MenuCoupeKey) Then
            If (MenuOn = False) Then


                If HMenuOn = True Then
                    HMenuOn = False
                End If

                MenuOn = True


            Else
                MenuOn = False

            End If
        End If

        ' Toggles HMenuOn and clears MenuOn when turning on, the mirror of the block above.
        If (e.Key = MenuHatchBackKey) Then
            If (HMenuOn = False) Then

                If MenuOn = True Then
                    MenuOn = False
                End If

                HMenuOn = True

            Else
                HMenuOn = False
            End If
        End If

        ' In this mode, Spoiler1Key through Spoiler10Key create the models sp1 through sp10. Each
        ' requires the player to be in a vehicle.
        If (MenuOn = True) Then
            If e.Key = Spoiler1Key AndAlso Exists(Player.Character.CurrentVehicle) Then
                ' Only one spoiler is kept. Any previous one is deleted before its replacement is
                ' created, and spoiler is then repointed.
                If Exists(spoiler) Then
                    spoiler.Delete()
                End If
                ' Pauses this script for 100 ms between deleting the old spoiler and creating the
                ' new one.
                Wait(100)

                ' The new object is placed at the vehicle's position, with collision switched off
                ' and the player's heading. The attach call below then sets its place relative to
                ' veh.
                Dim Position2 As Vector3 = Player.Character.CurrentVehicle.Position
                spoiler = World.CreateObject("sp1", Position2)
                spoiler.Collision = False
                spoiler.Heading = Player.Character.Heading

                ' A fresh spoiler starts at offset zero from veh. If spoilerpos.ini has a line for
                ' this vehicle name, the next tick moves it to the saved offset.
                xAttach = 0.0
                yAttach = 0.0
                zAttach = 0.0
                spoiler.AttachToVehicle(veh, New Vector3(xAttach, yAttach, zAttach), New Vector3(0.0, 0.0, 0.0))
                ' Marks the object as no longer needed by the script and leaves its cleanup to the
                ' game. spoiler still refers to it, and later use is guarded by Exists(spoiler).
                spoiler.NoLongerNeeded()


            End If

            ' Spoiler2Key through Spoiler10Key repeat the Spoiler1Key steps, differing only in the
            ' model name.
            If e.Key = Spoiler2Key AndAlso Exists(Player.Character.CurrentVehicle) Then
                If Exists(spoiler) Then
                    spoiler.Delete()
                End If
                Wait(100)

                Dim Position2 As Vector3 = Player.Character.CurrentVehicle.Position
                spoiler = World.CreateObject("sp2", Position2)
                spoiler.Collision = False
                spoiler.Heading = Player.Character.Heading

                xAttach = 0.0
                yAttach = 0.0
                zAttach = 0.0
                spoiler.AttachToVehicle(veh, New Vector3(xAttach, yAttach, zAttach), New Vector3(0.0, 0.0, 0.0))
                spoiler.NoLongerNeeded()
            End If

            If e.Key = Spoiler3Key AndAlso Exists(Player.Character.CurrentVehicle) Then
                If Exists(spoiler) Then
                    spoiler.Delete()
                End If
                Wait(100)

                Dim Position2 As Vector3 = Player.Character.CurrentVehicle.Position
                spoiler = World.CreateObject("sp3", Position2)
                spoiler.Collision = False
                spoiler.Heading = Player.Character.Heading


                xAttach = 0.0
                yAttach = 0.0
                zAttach = 0.0
                spoiler.AttachToVehicle(veh, New Vector3(xAttach, yAttach, zAttach), New Vector3(0.0, 0.0, 0.0))
                spoiler.NoLongerNeeded()
            End If

            If e.Key = Spoiler4Key AndAlso Exists(Player.Character.CurrentVehicle) Then
                If Exists(spoiler) Then
                    spoiler.Delete()
                End If
                Wait(100)

                Dim Position2 As Vector3 = Player.Character.CurrentVehicle.Position
                spoiler = World.CreateObject("sp4", Position2)
                spoiler.Collision = False
                spoiler.Heading = Player.Character.Heading

                xAttach = 0.0
                yAttach = 0.0
                zAttach = 0.0
                spoiler.AttachToVehicle(veh, New Vector3(xAttach, yAttach, zAttach), New Vector3(0.0, 0.0, 0.0))
                spoiler.NoLongerNeeded()
            End If

            If e.Key = Spoiler5Key AndAlso Exists(Player.Character.CurrentVehicle) Then
                If Exists(spoiler) Then
                    spoiler.Delete()
                End If
                Wait(100)

                Dim Position2 As Vector3 = Player.Character.CurrentVehicle.Position
                spoiler = World.CreateObject("sp5", Position2)
                spoiler.Collision = False
                spoiler.Heading = Player.Character.Heading

                xAttach = 0.0
                yAttach = 0.0
                zAttach = 0.0
                spoiler.AttachToVehicle(veh, New Vector3(xAttach, yAttach, zAttach), New Vector3(0.0, 0.0, 0.0))
                spoiler.NoLongerNeeded()
            End If

            If e.Key = Spoiler6Key AndAlso Exists(Player.Character.CurrentVehicle) Then
                If Exists(spoiler) Then
                    spoiler.Delete()
                End If
                Wait(100)

                Dim Position2 As Vector3 = Player.Character.CurrentVehicle.Position
                spoiler = World.CreateObject("sp6", Position2)
                spoiler.Collision = False
                spoiler.Heading = Player.Character.Heading

                xAttach = 0.0
                yAttach = 0.0
                zAttach = 0.0
                spoiler.AttachToVehicle(veh, New Vector3(xAttach, yAttach, zAttach), New Vector3(0.0, 0.0, 0.0))
                spoiler.NoLongerNeeded()
            End If

            If e.Key = Spoiler7Key AndAlso Exists(Player.Character.CurrentVehicle) Then
                If Exists(spoiler) Then
                    spoiler.Delete()
                End If
                Wait(100)

                Dim Position2 As Vector3 = Player.Character.CurrentVehicle.Position
                spoiler = World.CreateObject("sp7", Position2)
                spoiler.Collision = False
                spoiler.Heading = Player.Character.Heading

                xAttach = 0.0
                yAttach = 0.0
                zAttach = 0.0
                spoiler.AttachToVehicle(veh, New Vector3(xAttach, yAttach, zAttach), New Vector3(0.0, 0.0, 0.0))
                spoiler.NoLongerNeeded()
            End If

            If e.Key = Spoiler8Key AndAlso Exists(Player.Character.CurrentVehicle) Then
                If Exists(spoiler) Then
                    spoiler.Delete()
                End If
                Wait(100)

                Dim Position2 As Vector3 = Player.Character.CurrentVehicle.Position
                spoiler = World.CreateObject("sp8", Position2)
                spoiler.Collision = False
                spoiler.Heading = Player.Character.Heading

                xAttach = 0.0
                yAttach = 0.0
                zAttach = 0.0
                spoiler.AttachToVehicle(veh, New Vector3(xAttach, yAttach, zAttach), New Vector3(0.0, 0.0, 0.0))
                spoiler.NoLongerNeeded()
            End If

            If e.Key = Spoiler9Key AndAlso Exists(Player.Character.CurrentVehicle) Then
                If Exists(spoiler) Then
                    spoiler.Delete()
                End If
                Wait(100)

                Dim Position2 As Vector3 = Player.Character.CurrentVehicle.Position
                spoiler = World.CreateObject("sp9", Position2)
                spoiler.Collision = False
                spoiler.Heading = Player.Character.Heading

                xAttach = 0.0
                yAttach = 0.0
                zAttach = 0.0
                spoiler.AttachToVehicle(veh, New Vector3(xAttach, yAttach, zAttach), New Vector3(0.0, 0.0, 0.0))
                spoiler.NoLongerNeeded()
            End If

            If e.Key = Spoiler10Key AndAlso Exists(Player.Character.CurrentVehicle) Then
                If Exists(spoiler) Then
                    spoiler.Delete()
                End If
                Wait(100)

                Dim Position2 As Vector3 = Player.Character.CurrentVehicle.Position
                spoiler = World.CreateObject("sp10", Position2)
                spoiler.Collision = False
                spoiler.Heading = Player.Character.Heading


                xAttach = 0.0
                yAttach = 0.0
                zAttach = 0.0
                spoiler.AttachToVehicle(veh, New Vector3(xAttach, yAttach, zAttach), New Vector3(0.0, 0.0, 0.0))
                spoiler.NoLongerNeeded()
            End If

            ' After the delete, Exists(spoiler) turns false, which also stops the nudging in
            ' general_tick.
            If e.Key = SpoilerDeleteKey AndAlso Exists(Player.Character.CurrentVehicle) AndAlso Exists(spoiler) Then
                spoiler.Delete()
            End If

            ' Saving needs both a vehicle and a spoiler. It stores the current offsets and then
            ' writes the settings file again.
            If e.Key = SaveSatingsKey AndAlso Exists(Player.Character.CurrentVehicle) AndAlso Exists(spoiler) Then

                ' Once this line is written, the next tick finds it and pins the spoiler there.
                ' From then on, the move keys do nothing for any vehicle with this name until the
                ' line is removed from the file.
                savePos()

                Settings.Save()
                msg("Settings saved", 5000)

            End If
        End If

        ' The same key handling as the MenuOn block, but the spawn keys create hsp1 through hsp10.
        ' At most one of the two blocks runs for a press, because the toggles above leave only one
        ' flag set.
        If (HMenuOn = True) Then
            If e.Key = Spoiler1Key AndAlso Exists(Player.Character.CurrentVehicle) Then
                If Exists(spoiler) Then
                    spoiler.Delete()
                End If
                Wait(100)

                Dim Position2 As Vector3 = Player.Character.CurrentVehicle.Position
                spoiler = World.CreateObject("hsp1", Position2)
                spoiler.Collision = False
                spoiler.Heading = Player.Character.Heading


                xAttach = 0.0
                yAttach = 0.0
                zAttach = 0.0
                spoiler.AttachToVehicle(veh, New Vector3(xAttach, yAttach, zAttach), New Vector3(0.0, 0.0, 0.0))
                spoiler.NoLongerNeeded()
            End If

            If e.Key = Spoiler2Key AndAlso Exists(Player.Character.CurrentVehicle) Then
                If Exists(spoiler) Then
                    spoiler.Delete()
                End If
                Wait(100)

                Dim Position2 As Vector3 = Player.Character.CurrentVehicle.Position
                spoiler = World.CreateObject("hsp2", Position2)
                spoiler.Collision = False
                spoiler.Heading = Player.Character.Heading


                xAttach = 0.0
                yAttach = 0.0
                zAttach = 0.0
                spoiler.AttachToVehicle(veh, New Vector3(xAttach, yAttach, zAttach), New Vector3(0.0, 0.0, 0.0))
                spoiler.NoLongerNeeded()
            End If

            If e.Key = Spoiler3Key AndAlso Exists(Player.Character.CurrentVehicle) Then
                If Exists(spoiler) Then
                    spoiler.Delete()
                End If
                Wait(100)

                Dim Position2 As Vector3 = Player.Character.CurrentVehicle.Position
                spoiler = World.CreateObject("hsp3", Position2)
                spoiler.Collision = False
                spoiler.Heading = Player.Character.Heading

                xAttach = 0.0
                yAttach = 0.0
                zAttach = 0.0
                spoiler.AttachToVehicle(veh, New Vector3(xAttach, yAttach, zAttach), New Vector3(0.0, 0.0, 0.0))
                spoiler.NoLongerNeeded()
            End If

            If e.Key = Spoiler4Key AndAlso Exists(Player.Character.CurrentVehicle) Then
                If Exists(spoiler) Then
                    spoiler.Delete()
                End If
                Wait(100)

                Dim Position2 As Vector3 = Player.Character.CurrentVehicle.Position
                spoiler = World.CreateObject("hsp4", Position2)
                spoiler.Collision = False
                spoiler.Heading = Player.Character.Heading

                xAttach = 0.0
                yAttach = 0.0
                zAttach = 0.0
                spoiler.AttachToVehicle(veh, New Vector3(xAttach, yAttach, zAttach), New Vector3(0.0, 0.0, 0.0))
                spoiler.NoLongerNeeded()
            End If

            If e.Key = Spoiler5Key AndAlso Exists(Player.Character.CurrentVehicle) Then
                If Exists(spoiler) Then
                    spoiler.Delete()
                End If
                Wait(100)

                Dim Position2 As Vector3 = Player.Character.CurrentVehicle.Position
                spoiler = World.CreateObject("hsp5", Position2)
                spoiler.Collision = False
                spoiler.Heading = Player.Character.Heading

                xAttach = 0.0
                yAttach = 0.0
                zAttach = 0.0
                spoiler.AttachToVehicle(veh, New Vector3(xAttach, yAttach, zAttach), New Vector3(0.0, 0.0, 0.0))
                spoiler.NoLongerNeeded()
            End If

            If e.Key = Spoiler6Key AndAlso Exists(Player.Character.CurrentVehicle) Then
                If Exists(spoiler) Then
                    spoiler.Delete()
                End If
                Wait(100)

                Dim Position2 As Vector3 = Player.Character.CurrentVehicle.Position
                spoiler = World.CreateObject("hsp6", Position2)
                spoiler.Collision = False
                spoiler.Heading = Player.Character.Heading


                xAttach = 0.0
                yAttach = 0.0
                zAttach = 0.0
                spoiler.AttachToVehicle(veh, New Vector3(xAttach, yAttach, zAttach), New Vector3(0.0, 0.0, 0.0))
                spoiler.NoLongerNeeded()
            End If

            If e.Key = Spoiler7Key AndAlso Exists(Player.Character.CurrentVehicle) Then
                If Exists(spoiler) Then
                    spoiler.Delete()
                End If
                Wait(100)

                Dim Position2 As Vector3 = Player.Character.CurrentVehicle.Position
                spoiler = World.CreateObject("hsp7", Position2)
                spoiler.Collision = False
                spoiler.Heading = Player.Character.Heading

                xAttach = 0.0
                yAttach = 0.0
                zAttach = 0.0
                spoiler.AttachToVehicle(veh, New Vector3(xAttach, yAttach, zAttach), New Vector3(0.0, 0.0, 0.0))
                spoiler.NoLongerNeeded()
            End If

            If e.Key = Spoiler8Key AndAlso Exists(Player.Character.CurrentVehicle) Then
                If Exists(spoiler) Then
                    spoiler.Delete()
                End If
                Wait(100)

                Dim Position2 As Vector3 = Player.Character.CurrentVehicle.Position
                spoiler = World.CreateObject("hsp8", Position2)
                spoiler.Collision = False
                spoiler.Heading = Player.Character.Heading

                xAttach = 0.0
                yAttach = 0.0
                zAttach = 0.0
                spoiler.AttachToVehicle(veh, New Vector3(xAttach, yAttach, zAttach), New Vector3(0.0, 0.0, 0.0))
                spoiler.NoLongerNeeded()
            End If

            If e.Key = Spoiler9Key AndAlso Exists(Player.Character.CurrentVehicle) Then
                If Exists(spoiler) Then
                    spoiler.Delete()
                End If
                Wait(100)

                Dim Position2 As Vector3 = Player.Character.CurrentVehicle.Position
                spoiler = World.CreateObject("hsp9", Position2)
                spoiler.Collision = False
                spoiler.Heading = Player.Character.Heading

                xAttach = 0.0
                yAttach = 0.0
                zAttach = 0.0
                spoiler.AttachToVehicle(veh, New Vector3(xAttach, yAttach, zAttach), New Vector3(0.0, 0.0, 0.0))
                spoiler.NoLongerNeeded()
            End If

            If e.Key = Spoiler10Key AndAlso Exists(Player.Character.CurrentVehicle) Then
                If Exists(spoiler) Then
                    spoiler.Delete()
                End If
                Wait(100)

                Dim Position2 As Vector3 = Player.Character.CurrentVehicle.Position
                spoiler = World.CreateObject("hsp10", Position2)
                spoiler.Collision = False
                spoiler.Heading = Player.Character.Heading


                xAttach = 0.0
                yAttach = 0.0
                zAttach = 0.0
                spoiler.AttachToVehicle(veh, New Vector3(xAttach, yAttach, zAttach), New Vector3(0.0, 0.0, 0.0))
                spoiler.NoLongerNeeded()
            End If

            ' Same delete as in the MenuOn block. The next tick then finds no spoiler and does
            ' nothing more.
            If e.Key = SpoilerDeleteKey AndAlso Exists(Player.Character.CurrentVehicle) AndAlso Exists(spoiler) Then
                spoiler.Delete()
            End If

            ' Same save as in the MenuOn block, with its own confirmation text.
            If e.Key = SaveSatingsKey AndAlso Exists(Player.Character.CurrentVehicle) AndAlso Exists(spoiler) Then

                savePos()

                Settings.Save()
                msg("Settings saved for HackBack", 5000)

            End If
        End If

    End Sub

    ''' <summary>
    ''' Writes the current offset to spoilerpos.ini as the line name,x,y,z with a decimal point, in
    ''' place of any line for this vehicle, so general_tick pins it there. No key moves x, so it is 0
    ''' unless a pin set it.
    ''' </summary>
    Sub savePos()
        ' Holds the whole file in memory so one vehicle's line can be replaced and the rest kept
        ' in their original order.
        Dim positions As New List(Of String)
        If File.Exists(posFile) Then positions.AddRange(File.ReadAllLines(posFile))
        ' Drops every line whose first comma field equals the vehicle name, duplicates included. A
        ' line with no comma is compared whole. For example, with lines "a,0,1,2" and "b,0,0,0",
        ' saving b with y 0.05 and z 0.1 leaves "a,0,1,2" and appends "b,0,0.05,0.1".
        positions.RemoveAll(Function(line) line.Split(",")(0) = Player.Character.CurrentVehicle.Name.ToString)
        positions.Add(Player.Character.CurrentVehicle.Name.ToString & "," & xAttach.ToString(CultureInfo.InvariantCulture) & "," _
                      & yAttach.ToString(CultureInfo.InvariantCulture) & "," & zAttach.ToString(CultureInfo.InvariantCulture))
        ' Rewrites the whole file, with the new line always last.
        File.WriteAllLines(posFile, positions)
    End Sub

    Dim myVeh As Vehicle
    ''' <summary>
    ''' Offsets of the spoiler from veh. They are reset to zero on every spawn and changed only by
    ''' a pin and the y and z move keys in general_tick.
    ''' </summary>
    Public xAttach As Double = 0
    Public yAttach As Double = 0
    Public zAttach As Double = 0
    Public xRotAttach As Double
    Public yRotAttach As Double
    Public zRotAttach As Double

    ''' <summary>
    ''' Key releases need no handling, because general_tick polls the move keys on each tick.
    ''' </summary>
    Private Sub Script_KeyUp(ByVal sender As Object, ByVal e As GTA.KeyEventArgs) Handles MyBase.KeyUp

    End Sub
    ''' <summary>
    ''' Runs every Interval. A failure only skips the rest of that tick; one reading spoilerpos.ini
    ''' is shown on screen, the others are swallowed.
    ''' </summary>
    Private Sub general_tick(ByVal sender As Object, ByVal e As System.EventArgs) Handles MyBase.Tick
        ' While the player is in a vehicle, veh is refreshed each tick. Otherwise the empty Else
        ' leaves veh on the last vehicle seen, and that is where a spoiler would attach.
        If Exists(Player.Character.isInVehicle) Then
            Try


                veh = Player.Character.CurrentVehicle
            Catch ex As Exception

            End Try

        Else
            Try
            Catch ex As Exception

            End Try
        End If


        ' With no spoiler, the tick does nothing beyond tracking veh. The file is not read and the
        ' move keys are ignored.
        If Exists(spoiler) Then
            Try


                ' spoilerpos.ini is read from disk on every tick while a spoiler exists; a missing file
                ' holds no lines. Each line is taken as name,x,y,z, and a line whose first field equals
                ' the current vehicle's name pins the spoiler at that offset, which a save then writes
                ' back. If the file can't be read, the error is shown on screen.
                Dim pinned As Boolean = False
                ' Every matching line is applied in file order, so if the file holds duplicate
                ' lines for one name, the last one sets the final offset.
                For Each line As String In If(File.Exists(posFile), File.ReadAllLines(posFile), New String() {})
                    Dim info() = line.Split(",")

                    If info(0) = Player.Character.CurrentVehicle.Name.ToString Then
                        If Player.Character.CurrentVehicle.Name.ToString = info(0) Then

                            ' The three fields are read with a decimal point, whatever the culture. A
                            ' matching line with fewer than four fields or a non-numeric field
                            ' throws, and the Catch below swallows it, which ends this tick's loop
                            ' early.
                            xAttach = Double.Parse(info(1), CultureInfo.InvariantCulture)
                            yAttach = Double.Parse(info(2), CultureInfo.InvariantCulture)
                            zAttach = Double.Parse(info(3), CultureInfo.InvariantCulture)
                            ' Reattaches on every tick, holding the spoiler at the saved offset
                            ' however the keys are pressed.
                            spoiler.AttachToVehicle(veh, New Vector3(xAttach, yAttach, zAttach), New Vector3(0.0, 0.0, 0.0))
                            pinned = True
                        End If

                    End If

                Next line

                ' When no line names the vehicle, each held move key moves the spoiler once per tick.
                If Not pinned Then
                    ' Moves the spoiler's world position, updates zAttach and reattaches with x
                    ' passed as 0. For example, with zAttach at 0.2 and a step of 0.001, holding
                    ' the key for 50 ticks gives 0.25. Holding up and down together cancels out
                    ' within one tick.
                    If Game.isKeyPressed(SpoilerMoveUpKey) Then
                        spoiler.Position += New Vector3(0.0, 0.0, spoiler_zmovements)
                        zAttach += spoiler_zmovements
                        spoiler.AttachToVehicle(veh, New Vector3(0.0, yAttach, zAttach), New Vector3(0.0, 0.0, 0.0))
                    End If

                    If Game.isKeyPressed(SpoilerMoveDownKey) Then
                        spoiler.Position += New Vector3(0.0, 0.0, -spoiler_zmovements)
                        zAttach -= spoiler_zmovements
                        spoiler.AttachToVehicle(veh, New Vector3(0.0, yAttach, zAttach), New Vector3(0.0, 0.0, 0.0))
                    End If

                    ' Forward and back change yAttach in the same way, positive for forward. The
                    ' attach also passes x as 0.
                    If Game.isKeyPressed(SpoilerMoveForwardKey) Then
                        spoiler.Position += New Vector3(0.0, spoiler_ymovements, 0.0)
                        yAttach += spoiler_ymovements
                        spoiler.AttachToVehicle(veh, New Vector3(0.0, yAttach, zAttach), New Vector3(0.0, 0.0, 0.0))
                    End If

                    If Game.isKeyPressed(SpoilerMoveBackKey) Then
                        spoiler.Position += New Vector3(0.0, -spoiler_ymovements, 0.0)
                        yAttach -= spoiler_ymovements
                        spoiler.AttachToVehicle(veh, New Vector3(0.0, yAttach, zAttach), New Vector3(0.0, 0.0, 0.0))
                    End If
                End If
            Catch ex As Exception When TypeOf ex Is IOException OrElse TypeOf ex Is UnauthorizedAccessException
                msg(ex.Message, 5000)
            Catch ex As Exception

            End Try
        End If

    End Sub

    ''' <summary>
    ''' Rotates vec about the Z axis by angle degrees, counter-clockwise in the X-Y plane, and
    ''' leaves Z unchanged. It declares no return type, so the result comes back as Object. For
    ''' example, (1, 0) at 90 degrees gives about (0.00005, 1), because pi is taken as 3.1415.
    ''' </summary>
    Function rotateVec(ByVal vec As Vector3, ByVal angle As Double)
        ' Converts degrees to radians with 3.1415 standing for pi, which adds a small error to
        ' large angles.
        angle *= 3.1415 / 180
        Dim sin As Double = Math.Sin(angle)
        Dim cos As Double = Math.Cos(angle)
        ' The original X is kept because X is overwritten before the Y formula needs it.
        Dim oldX As Double = vec.X
        vec.X = ((oldX * cos) - (vec.Y * sin))
        vec.Y = ((oldX * sin) + (vec.Y * cos))
        rotateVec = vec
    End Function

End Class
