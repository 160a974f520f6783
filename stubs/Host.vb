' The scripting host's part of the stand-in for the game and its host, a console program. It loads
' each class that inherits GTA.Script from the script assembly named on its command line, creates it
' (its constructor runs as on load in the game) and reads one command a line from standard input:
'   KEY          a name from System.Windows.Forms.Keys: presses it, KeyDown then KeyUp
'   hold KEY N   keeps KEY pressed for N ticks, Interval ms apart
'   enter NAME   seats the player in a vehicle named NAME; leave takes him out
' After each command the game goes on for a tick and a frame, and the screen is printed.
Imports GTA

Module Host

    Private ReadOnly scripts As New List(Of Script)

    Sub Main(ByVal args As String())
        For Each type As Type In Reflection.Assembly.LoadFrom(args(0)).GetTypes()
            If type.IsSubclassOf(GetType(Script)) Then scripts.Add(CType(Activator.CreateInstance(type), Script))
        Next
        Dim player As Ped = Game.LocalPlayer.Character
        Dim line As String = Console.ReadLine()
        Do While line IsNot Nothing
            Dim words() As String = line.Split(New Char() {" "c}, StringSplitOptions.RemoveEmptyEntries)
            Dim key As Keys
            Console.WriteLine("> " & line)
            If words.Length = 2 AndAlso words(0) = "enter" Then
                player.CurrentVehicle = New Vehicle With {.Name = words(1)}
            ElseIf words.Length = 1 AndAlso words(0) = "leave" Then
                player.CurrentVehicle = Nothing
            ElseIf words.Length = 3 AndAlso words(0) = "hold" AndAlso [Enum].TryParse(words(1), key) Then
                Press(key, CInt(words(2)))
            ElseIf words.Length = 1 AndAlso [Enum].TryParse(words(0), key) Then
                Press(key, 0)
            Else
                Console.WriteLine("unknown command")
            End If
            GoOn()
            Dim frame As New Graphics()
            scripts.ForEach(Sub(s) s.RaiseFrame(frame))
            frame.Texts.ForEach(Sub(text) Console.WriteLine("drawn: " & text))
            If DateTime.Now < Game.MessageUntil Then Console.WriteLine("message: " & Game.Message)
            Console.WriteLine("vehicle: " & If(player.CurrentVehicle Is Nothing, "none", player.CurrentVehicle.Name))
            For Each o As GTA.Object In World.Objects
                Console.WriteLine(String.Format(CultureInfo.InvariantCulture, "object: {0} attached to {1} at {2}, {3}, {4}, collision {5}", o.Model,
                                  If(o.AttachedTo Is Nothing, "none", o.AttachedTo.Name), o.Offset.X, o.Offset.Y, o.Offset.Z, If(o.Collision, "on", "off")))
            Next
            line = Console.ReadLine()
        Loop
    End Sub

    ''' <summary>KeyDown, the key held for the given ticks, then KeyUp.</summary>
    Private Sub Press(ByVal key As Keys, ByVal ticks As Integer)
        Game.HeldKeys.Add(key)
        scripts.ForEach(Sub(s) s.RaiseKey(True, key))
        For tick As Integer = 1 To ticks
            GoOn()
        Next
        Game.HeldKeys.Remove(key)
        scripts.ForEach(Sub(s) s.RaiseKey(False, key))
    End Sub

    ''' <summary>One tick of every script, each after its Interval.</summary>
    Private Sub GoOn()
        For Each s As Script In scripts
            Threading.Thread.Sleep(s.Interval)
            s.RaiseTick()
        Next
    End Sub

End Module
