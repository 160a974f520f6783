' Stand-in for the game and its .NET scripting host (namespace GTA), which can't be had here. Written
' from the calls that src/extremeSpoilerAdder.vb makes, it holds those members only: a small world
' of the player, vehicles and objects, the keys held now, the frame's text and the on-screen message.
Namespace GTA

    Public Structure Vector3
        Public X As Single
        Public Y As Single
        Public Z As Single

        Public Sub New(ByVal x As Single, ByVal y As Single, ByVal z As Single)
            Me.X = x
            Me.Y = y
            Me.Z = z
        End Sub

        Public Shared Operator +(ByVal a As Vector3, ByVal b As Vector3) As Vector3
            Return New Vector3(a.X + b.X, a.Y + b.Y, a.Z + b.Z)
        End Operator
    End Structure

    ''' <summary>
    ''' Base class of every script. The host creates it, raises Tick every Interval ms, passes it
    ''' the keys pressed and raises PerFrameDrawing on every frame.
    ''' </summary>
    Public Class Script
        Public Event Tick(ByVal sender As Object, ByVal e As EventArgs)
        Public Event KeyDown(ByVal sender As Object, ByVal e As KeyEventArgs)
        Public Event KeyUp(ByVal sender As Object, ByVal e As KeyEventArgs)
        Public Event PerFrameDrawing(ByVal sender As Object, ByVal e As GraphicsEventArgs)

        Public Property Interval As Integer
        ''' <summary>scripts\NAME.ini beside the host, NAME being the script's class.</summary>
        Public ReadOnly Property Settings As SettingsFile

        Public Sub New()
            Settings = New SettingsFile(Path.Combine(Application.StartupPath, "scripts", Me.GetType().Name & ".ini"))
        End Sub

        Public ReadOnly Property Player As Player
            Get
                Return Game.LocalPlayer
            End Get
        End Property

        Public Sub Wait(ByVal ms As Integer)
            Threading.Thread.Sleep(ms)
        End Sub

        ''' <summary>False for Nothing, a deleted object and a False flag such as Ped.isInVehicle.</summary>
        Public Function Exists(ByVal thing As Object) As Boolean
            If TypeOf thing Is Boolean Then Return CBool(thing)
            If TypeOf thing Is [Object] Then Return Not DirectCast(thing, [Object]).Deleted
            Return thing IsNot Nothing
        End Function

        Friend Sub RaiseTick()
            RaiseEvent Tick(Me, EventArgs.Empty)
        End Sub

        Friend Sub RaiseKey(ByVal down As Boolean, ByVal key As Keys)
            If down Then RaiseEvent KeyDown(Me, New KeyEventArgs(key)) Else RaiseEvent KeyUp(Me, New KeyEventArgs(key))
        End Sub

        Friend Sub RaiseFrame(ByVal graphics As Graphics)
            RaiseEvent PerFrameDrawing(Me, New GraphicsEventArgs(graphics))
        End Sub
    End Class

    ''' <summary>A script's ini file: [category] sections of name=value lines, those with no category first.</summary>
    Public Class SettingsFile
        Private ReadOnly file As String
        Private ReadOnly values As New Dictionary(Of String, Dictionary(Of String, String))(StringComparer.OrdinalIgnoreCase)

        Friend Sub New(ByVal file As String)
            Me.file = file
            If Not IO.File.Exists(file) Then Return
            Dim category As String = ""
            For Each line As String In IO.File.ReadAllLines(file)
                Dim entry As String = line.Trim()
                If entry.StartsWith("[") AndAlso entry.EndsWith("]") Then
                    category = entry.Substring(1, entry.Length - 2)
                ElseIf entry.Contains("=") Then
                    Dim parts() As String = entry.Split({"="c}, 2)
                    SetValue(parts(0).Trim(), category, parts(1).Trim())
                End If
            Next
        End Sub

        Public Function GetValueString(ByVal name As String, ByVal category As String, ByVal defaultValue As String) As String
            Dim section As Dictionary(Of String, String) = Nothing
            Dim value As String = Nothing
            If values.TryGetValue(category, section) AndAlso section.TryGetValue(name, value) Then Return value
            Return defaultValue
        End Function

        Public Function GetValueFloat(ByVal name As String, ByVal category As String, ByVal defaultValue As Single) As Single
            Dim value As Single
            If Single.TryParse(GetValueString(name, category, Nothing), NumberStyles.Float, CultureInfo.InvariantCulture, value) Then Return value
            Return defaultValue
        End Function

        Public Function GetValueKey(ByVal name As String, ByVal category As String, ByVal defaultValue As Keys) As Keys
            Dim value As Keys
            If [Enum].TryParse(GetValueString(name, category, Nothing), True, value) Then Return value
            Return defaultValue
        End Function

        Public Sub SetValue(ByVal name As String, ByVal category As String, ByVal value As Object)
            If Not values.ContainsKey(category) Then values(category) = New Dictionary(Of String, String)(StringComparer.OrdinalIgnoreCase)
            values(category)(name) = Convert.ToString(value, CultureInfo.InvariantCulture)
        End Sub

        Public Sub SetValue(ByVal name As String, ByVal value As Object)
            SetValue(name, "", value)
        End Sub

        Public Sub Save()
            Dim lines As New List(Of String)
            For Each section In values.OrderBy(Function(s) s.Key <> "")
                If section.Key <> "" Then lines.Add("[" & section.Key & "]")
                lines.AddRange(section.Value.Select(Function(entry) entry.Key & "=" & entry.Value))
            Next
            Directory.CreateDirectory(Path.GetDirectoryName(file))
            IO.File.WriteAllLines(file, lines)
        End Sub
    End Class

    Public Class Game
        Friend Shared ReadOnly LocalPlayer As New Player()
        Friend Shared ReadOnly HeldKeys As New HashSet(Of Keys)
        Friend Shared Message As String
        Friend Shared MessageUntil As DateTime

        Public Shared Function isKeyPressed(ByVal key As Keys) As Boolean
            Return HeldKeys.Contains(key)
        End Function
    End Class

    Public Class Player
        Public ReadOnly Property Character As New Ped()
    End Class

    Public Class Ped
        Public Property CurrentVehicle As Vehicle
        Public Property Heading As Single

        Public ReadOnly Property isInVehicle As Boolean
            Get
                Return CurrentVehicle IsNot Nothing
            End Get
        End Property
    End Class

    Public Class Vehicle
        Public Property Name As String
        Public Property Position As Vector3
    End Class

    Public Class [Object]
        Friend Model As String
        Friend AttachedTo As Vehicle
        Friend Offset As Vector3
        Friend Deleted As Boolean
        Public Property Collision As Boolean = True
        Public Property Heading As Single
        Public Property Position As Vector3

        ''' <summary>
        ''' The rotation argument is ignored, so only the vehicle and offset are kept. In the real
        ''' game the attached object is also turned by that rotation.
        ''' </summary>
        Public Sub AttachToVehicle(ByVal vehicle As Vehicle, ByVal offset As Vector3, ByVal rotation As Vector3)
            AttachedTo = vehicle
            Me.Offset = offset
        End Sub

        ''' <summary>Hands the object to the game to clean up when it likes; this world keeps it.</summary>
        Public Sub NoLongerNeeded()
        End Sub

        Public Sub Delete()
            Deleted = True
            World.Objects.Remove(Me)
        End Sub
    End Class

    Public Class World
        Friend Shared ReadOnly Objects As New List(Of [Object])

        Public Shared Function CreateObject(ByVal model As String, ByVal position As Vector3) As [Object]
            Dim made As New [Object] With {.Model = model, .Position = position}
            Objects.Add(made)
            Return made
        End Function
    End Class

    Public Enum FontScaling
        Pixel
    End Enum

    ''' <summary>One frame: the text drawn on it.</summary>
    Public Class Graphics
        Friend ReadOnly Texts As New List(Of String)
        Public Property Scaling As FontScaling

        ''' <summary>
        ''' Only the text is recorded. The x and y arguments are ignored, while the real host draws
        ''' the text at that position on screen.
        ''' </summary>
        Public Sub DrawText(ByVal text As String, ByVal x As Single, ByVal y As Single)
            Texts.Add(text)
        End Sub
    End Class

    Public Class GraphicsEventArgs
        Inherits EventArgs
        Public ReadOnly Property Graphics As Graphics

        Friend Sub New(ByVal graphics As Graphics)
            Me.Graphics = graphics
        End Sub
    End Class

    Public Class KeyEventArgs
        Inherits EventArgs
        Public ReadOnly Property Key As Keys

        Friend Sub New(ByVal key As Keys)
            Me.Key = key
        End Sub
    End Class

End Namespace

Namespace GTA.Native

    Public Class [Function]
        ''' <summary>Carries out PRINT_STRING_WITH_LITERAL_STRING_NOW: "STRING", text, milliseconds on screen, 1.</summary>
        Public Shared Sub [Call](ByVal name As String, ByVal ParamArray args As Object())
            ' Every other native name does nothing in this stub, unlike the real Function.Call,
            ' which runs whichever game native it is named.
            If name = "PRINT_STRING_WITH_LITERAL_STRING_NOW" Then
                Game.Message = CStr(args(1))
                Game.MessageUntil = DateTime.Now.AddMilliseconds(CInt(args(2)))
            End If
        End Sub
    End Class

End Namespace
