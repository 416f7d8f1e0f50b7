' Loads a four-piece MD3 character (legs, torso, head, railgun), links the pieces, and runs a
' render loop until Escape is pressed. Each pass draws the scene and overlays the current sequence
' name and frame of the legs and torso. It then polls the keyboard to move the camera, turn parts,
' cycle skins and sequences, or toggle the railgun. The helpers take engine handles and treat 0 as
' a missing object, animation or sequence; switch_skin and write_frame_number keep Static values
' between calls.
Imports System.Text

Namespace md3_console
Module Module1

    Const NULL As Integer = 0
    ''' <summary>
    ''' Win32 virtual-key codes, polled through GetAsyncKeyState in the loop.
    ''' </summary>
    Const KEY_ESCAPE As Integer = &H1B
    Const KEY_LEFT As Integer = &H25
    Const KEY_RIGHT As Integer = &H27
    Const KEY_UP As Integer = &H26
    Const KEY_DOWN As Integer = &H28
    Const KEY_F1 As Integer = &H70
    Const INT_MAX As Integer = &H7FFFFFFF

    Sub Main()

        Dim cam As UInt32 = 0
        Dim legs As UInt32 = 0
        Dim torso As UInt32 = 0
        Dim head As UInt32 = 0
        Dim railgun As UInt32 = 0
        Dim help_bitmap As UInt32 = 0
        Dim vec() As Double
        Dim light As UInt32 = 0
        Dim skins() As UInt32

        ' Legs and torso pass animation.cfg with a different token each, so load_object takes the
        ' MD3 loader; head and railgun pass an empty config and use the plain loader, and the
        ' railgun gets no bitmap set.
        legs = load_object("model\\Lower.md3", "model\\skins\\skin1.jpg", "model\\animation.cfg", "LEGS_")
        torso = load_object("model\\Upper.md3", "model\\skins\\skin1.jpg", "model\\animation.cfg", "TORSO_")
        head = load_object("model\\Head.md3", "model\\skins\\skin1.jpg", "", "")
        railgun = load_object("model\\railgun.md3", "", "", "")

        '//connecting models
        STATE_object_md3_connect_models_automatic(legs, torso)
        ' Runs only after all four loads because it needs their handles; the torso is linked
        ' twice, as child of the legs and as parent of head and railgun.
        STATE_object_md3_connect_models_automatic(torso, head)
        STATE_object_md3_connect_models_automatic(torso, railgun)

        ' //skins
        ReDim skins(3)
        skins(0) = STATE_bitmap_load("model\\skins\\skin1.jpg", -1)
        skins(1) = STATE_bitmap_load("model\\skins\\skin2.jpg", -1)
        skins(2) = STATE_bitmap_load("model\\skins\\skin3.jpg", -1)
        skins(3) = STATE_bitmap_load("model\\skins\\skin4.jpg", -1)

        '//animations (gestures)
        set_animation_sequence(torso, "GESTURE")

        set_animation_sequence(legs, "WALK")

        '//maximize
        STATE_engine_maximize_default_rendering_window()
        STATE_engine_set_background_color(0, 0, 0)

        cam = STATE_camera_get_default_camera()
        ' The camera starts 180 units out on X, aimed at the origin; Up and Down then move it by
        ' 1.0 per pass.
        STATE_camera_set_location(cam, 180, 0, 0)
        STATE_camera_point_at(cam, 0, 0, 0)

        STATE_engine_show_frames_per_second_rate(-1)

        help_bitmap = STATE_bitmap_load("help.jpg", -1)
        STATE_layer_create(65, 2, 98, 45, help_bitmap, 0)
        ' Direction vector for the directional light, given as three components.
        vec = New Double() {-1, -1, 0}

        light = STATE_light2_create_directional_light("my_light", vec)
        ' The low bit of GetAsyncKeyState means pressed since the last query, so Escape and the
        ' toggles (S, F1, W, H, L) fire once per press; the held keys test the sign bit and act on
        ' every pass while down.
        Do While (GetAsyncKeyState(KEY_ESCAPE) And 1) = 0
            STATE_engine_render(NULL, cam)
            write_frame_number("Lower part sequence (Press L to change)", legs, 0, 50)
            write_frame_number("Upper part sequence (Press H to change)", torso, 0, 60)
            If GetAsyncKeyState(KEY_UP) < 0 Then
                STATE_camera_move(cam, 0, 1.0, 0.0, 0.0)
            End If
            If GetAsyncKeyState(KEY_DOWN) < 0 Then
                STATE_camera_move(cam, 0, -1.0, 0.0, 0.0)
            End If
            ' The legs turn 0.5 every pass regardless of input; Left adds 1.0 for a net 1.5, and
            ' Right adds -2.0 for a net -1.5, so both directions turn at the same speed.
            STATE_object_rotate_z(legs, 0.5, 1)
            If GetAsyncKeyState(KEY_LEFT) < 0 Then
                STATE_object_rotate_z(legs, 1.0, 1)
            End If
            If GetAsyncKeyState(KEY_RIGHT) < 0 Then
                STATE_object_rotate_z(legs, -2.0, 1)
            End If
            If (GetAsyncKeyState(&H53) And 1) <> 0 Then 'S
                ' The skin index starts at 0 and is advanced before use, so the first press shows
                ' skin2 and the fourth wraps back to skin1.
                switch_skin(skins, 4, legs, torso, head)
            End If
            If (GetAsyncKeyState(KEY_F1) And 1) <> 0 Then
                help_message()
            End If
            If GetAsyncKeyState(&H30) < 0 Then '0
                STATE_object_rotate_z(head, 1.0, 1)
            End If
            If GetAsyncKeyState(&H39) < 0 Then '9
                STATE_object_rotate_z(head, -1.0, 1)
            End If
            If (GetAsyncKeyState(&H57) And 1) <> 0 Then 'W
                If STATE_object_is_enabled(railgun) = 1 Then
                    STATE_object_disable(railgun)
                Else
                    STATE_object_enable(railgun)
                End If
            End If
            If (GetAsyncKeyState(&H48) And 1) <> 0 Then 'H
                get_next_animation_sequence(torso)
            End If
            ' After the legs advance, the torso looks up a sequence of the same name in its own
            ' animation and switches only when one exists, so both halves play matching sequences
            ' when names line up.
            If (GetAsyncKeyState(&H4C) And 1) <> 0 Then ' L
                Dim seq As UInt32
                seq = get_next_animation_sequence(legs)

                Dim anim As UInt32 = 0
                anim = STATE_object_get_3D_animation(torso)

                Dim torso_seq_name As New StringBuilder(256)
                STATE_entity_get_name(seq, torso_seq_name, 256)
                Dim torso_seq As UInt32 = 0
                torso_seq = STATE_3D_sequence_get_using_name(anim, torso_seq_name.ToString)
                If torso_seq <> 0 Then
                    STATE_object_set_3D_sequence(torso, torso_seq, 350)
                End If
            End If
        Loop
        STATE_engine_close()
    End Sub

    Sub help_message()
        Console.WriteLine("Up / Down: move the camera forward / back")
        Console.WriteLine("Left / Right: turn the model left / right")
        Console.WriteLine("S: next skin")
        Console.WriteLine("F1: this help")
        Console.WriteLine("0 / 9: turn the head")
        Console.WriteLine("W: hide / show the railgun")
        Console.WriteLine("H: next upper part sequence")
        Console.WriteLine("L: next lower part sequence; the upper part follows when it has one of that name")
        Console.WriteLine("Escape: quit")
    End Sub

    ''' <summary>
    ''' Returns 0 only when the model itself fails to load; a missing or unloadable skin still
    ''' returns the model, just without a bitmap set.
    ''' </summary>
    Public Function load_object(ByVal file_name As String, ByVal bmp_file As String, _
                                ByVal cfg_file As String, ByVal token As String) As UInt32
        Dim bmp As UInt32
        Dim obj As UInt32
        If String.IsNullOrEmpty(cfg_file) = False Then
            obj = STATE_object_md3_create_from_file(file_name, cfg_file, token)
        Else
            obj = STATE_object_create_from_file(file_name)
        End If
        If obj = 0 Then
            Return 0
        End If
        If String.IsNullOrEmpty(bmp_file) Then
            Return obj
        End If
        bmp = STATE_bitmap_load(bmp_file, -1)
        If bmp = 0 Then
            Return obj
        End If
        STATE_object_set_bitmap(obj, bmp, 0)
        Return obj
    End Function

    ''' <summary>
    ''' Moves obj to the sequence after its current one and wraps to the first after the last; with
    ''' none set, the first counts as current, so the result is the second. Returns the applied
    ''' handle, or 0 when obj has no animation.
    ''' </summary>
    Function get_next_animation_sequence(ByVal obj As UInt32) As UInt32
        'get 3D animation from object
        Dim anim As UInt32 = 0
        anim = STATE_object_get_3D_animation(obj)
        If anim = 0 Then
            Return 0
        End If
        'get current sequence
        Dim m As UInt32 = 0
        m = STATE_object_get_3D_sequence(obj)
        If m = 0 Then
            m = STATE_3D_sequence_get_first(anim)
        End If
        'get next sequence
        m = STATE_3D_sequence_get_next(m)
        'if not next frames then reset to  first animation frame
        If m = 0 Then
            m = STATE_3D_sequence_get_first(anim)
        End If
        STATE_object_set_3D_sequence(obj, m, 350)
        Return m
    End Function

    ''' <summary>
    ''' Label, sequence name and frame are joined with no separator; with no current sequence the
    ''' text keeps "Error" and -1, as in "...change)Error-1".
    ''' </summary>
    Sub write_frame_number(ByVal str As String, ByVal obj As UInt32, ByVal x As Integer, ByVal Y As Integer)
        Dim sequence_name As New StringBuilder("Error", 256)
        Dim frame As Integer = -1
        Dim m As UInt32 = 0
        'get current sequence
        m = STATE_object_get_3D_sequence(obj)
        If m <> 0 Then
            STATE_entity_get_name(m, sequence_name, 256)
            frame = CInt(STATE_3D_sequence_get_current_frame(m))
        End If

        Dim my_text As New StringBuilder(1000)
        my_text.Append(str)
        my_text.Append(sequence_name)
        my_text.Append(frame.ToString)

        ' Static, so the font is created on the first call and reused by both calls per pass and
        ' every later pass.
        Static font As UInt32 = STATE_font_create("Ariel", 10, 0)
        STATE_font_write_text(font, my_text.ToString, x, Y, 255, 255, 255, 120, 0, INT_MAX)
        Return
    End Sub


    Sub switch_skin(ByVal skins() As UInt32, ByVal num_of_skins As Integer, ByVal obj1 As UInt32, ByVal obj2 As UInt32, ByVal obj3 As UInt32)
        ' num persists between calls as the index of the skin last applied; 0 matches skin1, which
        ' load_object set at startup.
        Static num As Integer = 0
        ' A non-positive count returns before num changes, so the index stays inside the array.
        If num_of_skins <= 0 Then Return
        num += 1
        If num >= num_of_skins Then
            num = 0
        End If
        Dim bmp As UInt32 = skins(num)
        ' A skin that failed to load is skipped and the current bitmap stays, but num has already
        ' advanced, so the next press moves past it.
        If bmp <> 0 Then
            If obj1 <> 0 Then
                STATE_object_set_bitmap(obj1, bmp, 0)
            End If
            If obj2 <> 0 Then
                STATE_object_set_bitmap(obj2, bmp, 0)
            End If
            If obj3 <> 0 Then
                STATE_object_set_bitmap(obj3, bmp, 0)
            End If
        End If
    End Sub
    ''' <summary>
    ''' Looks up sequence_name in obj's animation and applies it with 500 as the third argument;
    ''' returns without change when obj has no animation or the name is absent.
    ''' </summary>
    Sub set_animation_sequence(ByVal obj As UInt32, ByVal sequence_name As String)
        'get 3D animation from object
        Dim anim As UInt32 = 0
        anim = STATE_object_get_3D_animation(obj)
        If anim = 0 Then
            Return
        End If
        'get sequence form animation using name
        Dim m As UInt32 = 0
        m = STATE_3D_sequence_get_using_name(anim, sequence_name)
        If m <> 0 Then
            STATE_object_set_3D_sequence(obj, m, 500)
        End If
    End Sub


End Module
End Namespace
