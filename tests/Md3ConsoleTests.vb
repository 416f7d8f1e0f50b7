' Each job runs the built program under Mono in the folder holding model/ and help.jpg, one line
' of held keys a frame on standard input, and reads the frames that the engine stand-in prints.
Public Class Md3ConsoleTests
    ''' <summary>
    ''' md3_console.exe is expected in this same folder (see Run).
    ''' </summary>
    Shared ReadOnly Here As String = Path.GetDirectoryName(GetType(Md3ConsoleTests).Assembly.Location)
    ''' <summary>
    ''' This path climbs four folders from the test output folder to src/md3_console, where model/
    ''' and help.jpg sit.
    ''' </summary>
    Shared ReadOnly Data As String = Path.GetFullPath(Path.Combine(Here, "../../../../src/md3_console"))

    ' A blank line is added last, so the keys of the last given line show in one more frame.
    Shared Function Run(dir As String, ParamArray keys() As String) As String
        ' The executable path is quoted so that mono takes a path containing spaces as one
        ' argument.
        Dim start As New ProcessStartInfo("mono", """" & Path.Combine(Here, "md3_console.exe") & """") With {
            .WorkingDirectory = dir, .UseShellExecute = False, .RedirectStandardInput = True, .RedirectStandardOutput = True}
        Using p = Process.Start(start)
            ' For example, Up, Down, Down becomes "Up\nDown\nDown\n\n", which gives four frames
            ' with the camera at 180.0, then 179.0 after Up, and 180.0 and 181.0 after each Down.
            p.StandardInput.Write(String.Join(vbLf, keys) & vbLf & vbLf)
            ' ReadToEnd returns only once the program closes its output, so the input is closed
            ' first to give the program an end of file after the last line.
            p.StandardInput.Close()
            ' All output is read before WaitForExit, because waiting first could block for good
            ' once the output pipe fills.
            Dim output = p.StandardOutput.ReadToEnd()
            p.WaitForExit()
            Return output
        End Using
    End Function

    ' What the pattern's group matches, in each rendered frame.
    Shared Function Values(output As String, pattern As String) As String
        ' Only lines the pattern matches contribute, so the result holds one capture per frame
        ' that prints a matching line, joined by spaces.
        Return String.Join(" ", Regex.Matches(output, pattern).Cast(Of Match).Select(Function(m) m.Groups(1).Value))
    End Function

    ' One field of an object's line in each rendered frame.
    Shared Function Track(output As String, file As String, field As String) As String
        ' The greedy ".*" lets the field skip ahead. With field "z" the value after z is captured,
        ' such as "0.0". With "z \S+" the word after z's value is captured, which is enabled or
        ' disabled.
        Return Values(output, "  model/" & file & " on .* " & field & " (\S+)")
    End Function

    <Fact>
    Sub Start_loads_the_model_writes_the_sequences_and_Escape_closes()
        ' The Up line after Esc never reaches a frame, so output ends with "engine closed" after
        ' frame 1.
        Assert.Equal("window maximized
background 0 0 0
frames per second shown
layer help.jpg at 65,2 98,45
directional light my_light -1 -1 0
frame 1 camera 180.0 0.0 0.0
  model/Lower.md3 on - bitmap model/skins/skin1.jpg z 0.0 enabled sequence WALK
  model/Upper.md3 on model/Lower.md3 bitmap model/skins/skin1.jpg z 0.0 enabled sequence GESTURE
  model/Head.md3 on model/Upper.md3 bitmap model/skins/skin1.jpg z 0.0 enabled sequence -
  model/railgun.md3 on model/Upper.md3 bitmap - z 0.0 enabled sequence -
text ""Lower part sequence (Press L to change)WALK169"" at 0,50
text ""Upper part sequence (Press H to change)GESTURE91"" at 0,60
engine closed
", Run(Data, "", "Esc", "Up"))
    End Sub

    <Fact>
    Sub Up_and_Down_move_the_camera_to_and_from_the_model()
        Assert.Equal("180.0 179.0 180.0 181.0", Values(Run(Data, "Up", "Down", "Down"), "camera (\S+)"))
    End Sub

    <Fact>
    Sub Legs_turn_by_themselves_and_Left_and_Right_turn_them_more()
        ' Each frame the legs gain 0.5 by themselves. Left adds 1.0 more (0.0 to 1.5), Right takes
        ' 2.0 off (1.5 to 0.0), and the blank line leaves just the 0.5.
        Assert.Equal("0.0 1.5 0.0 0.5", Track(Run(Data, "Left", "Right", ""), "Lower.md3", "z"))
    End Sub

    <Fact>
    Sub S_puts_the_next_skin_on_legs_torso_and_head()
        Dim output = Run(Data, "S", "S", "S", "S")
        For Each part In {"Lower.md3", "Upper.md3", "Head.md3"}
            ' Four presses make five frames, and the fourth press wraps from skin4 back to skin1
            ' on all three parts.
            Assert.Equal("model/skins/skin1.jpg model/skins/skin2.jpg model/skins/skin3.jpg model/skins/skin4.jpg model/skins/skin1.jpg", Track(output, part, "bitmap"))
        Next
    End Sub

    <Fact>
    Sub F1_writes_the_help()
        Dim output = Run(Data, "", "F1")
        Assert.Single(Regex.Matches(output, "^Escape: quit$", RegexOptions.Multiline))
        ' The help text appears exactly once, and only after frame 2, which is the frame that
        ' follows the F1 line.
        Assert.True(output.IndexOf("Escape: quit") > output.IndexOf("frame 2"))
    End Sub

    <Fact>
    Sub Keys_0_and_9_turn_the_head()
        ' Key 0 adds 1.0 and each 9 takes 1.0 off, giving 0.0, 1.0, 0.0 and -1.0.
        Assert.Equal("0.0 1.0 0.0 -1.0", Track(Run(Data, "0", "9", "9"), "Head.md3", "z"))
    End Sub

    <Fact>
    Sub W_hides_and_shows_the_railgun()
        Assert.Equal("enabled disabled enabled", Track(Run(Data, "W", "W"), "railgun.md3", "z \S+"))
    End Sub

    <Fact>
    Sub H_steps_the_torso_and_wraps_after_the_last()
        ' STAND is the last torso sequence, so the third H brings DEATH1.
        Assert.Equal("GESTURE ATTACK STAND DEATH1", Track(Run(Data, "H", "H", "H"), "Upper.md3", "sequence"))
    End Sub

    <Fact>
    Sub L_steps_the_legs_and_the_torso_follows_only_to_a_name_it_has()
        Dim output = Run(Data, "L", "L")
        Assert.Equal("WALK RUN DEATH1", Track(output, "Lower.md3", "sequence"))
        ' The first L moves the legs to RUN while the torso stays on GESTURE, because the torso
        ' has no RUN. The second L takes both parts to DEATH1.
        Assert.Equal("GESTURE GESTURE DEATH1", Track(output, "Upper.md3", "sequence"))
    End Sub

    <Fact>
    Sub Licence_is_refused_and_needs_a_password()
        Assert.Equal(0, _3DSTATE_license.STATE_register_license("text", "name", "password", "company", "product", 5860200.7))
        ' With an empty password the call throws IndexOutOfRangeException instead of returning.
        Assert.Throws(Of IndexOutOfRangeException)(Sub() _3DSTATE_license.STATE_register_license("text", "name", "", "company", "product", 5860200.7))
    End Sub

    ' Without animation.cfg legs and torso fail to load; without skin1 the head loads bare, and S
    ' passes over skin1 when it comes round.
    <Fact>
    Sub Missing_files_leave_parts_out_and_skins_skipped()
        Dim dir = Path.Combine(Path.GetTempPath(), Path.GetRandomFileName())
        For Each source In Directory.GetFiles(Data, "*", SearchOption.AllDirectories)
            ' Appending the remainder of each source path after Data rebuilds the same tree under
            ' dir, and each folder is created before its file is copied.
            Directory.CreateDirectory(Path.GetDirectoryName(dir & source.Substring(Data.Length)))
            File.Copy(source, dir & source.Substring(Data.Length))
        Next
        File.Delete(Path.Combine(dir, "model/animation.cfg"))
        File.Delete(Path.Combine(dir, "model/skins/skin1.jpg"))
        ' "S H L" holds three keys in one frame. The head starts bare, takes skin2 to skin4, and
        ' then keeps skin4, since the next press would reach the missing skin1.
        Dim output = Run(dir, "S", "S", "S", "S H L")
        Assert.Equal("- model/skins/skin2.jpg model/skins/skin3.jpg model/skins/skin4.jpg model/skins/skin4.jpg", Track(output, "Head.md3", "bitmap"))
        Assert.Contains("  model/Head.md3 on - bitmap - z", output)
        Assert.DoesNotContain("Lower.md3 on", output)
        Assert.Contains("text ""Upper part sequence (Press H to change)Error-1"" at 0,60", output)
        Directory.Delete(dir, True)
    End Sub

    Shared Function Name(entity As UInt32) As String
        Dim text As New StringBuilder(256)
        STATE_entity_get_name(entity, text, 256)
        Return text.ToString
    End Function

    <Fact>
    Sub Sequence_calls_keep_to_the_animation_the_object_has()
        Dim legs = load_object(Data & "/model/Lower.md3", "", Data & "/model/animation.cfg", "LEGS_")
        ' Straight after loading, the next sequence of the legs is DEAD1.
        Assert.Equal("DEAD1", Name(get_next_animation_sequence(legs)))
        set_animation_sequence(legs, "WALK")
        set_animation_sequence(legs, "GESTURE")
        ' GESTURE is not found in the legs' animation, so the legs keep WALK.
        Assert.Equal("WALK", Name(STATE_object_get_3D_sequence(legs)))
        Dim head = load_object(Data & "/model/Head.md3", Data & "/model/skins/skin1.jpg", "", "")
        set_animation_sequence(head, "WALK")
        ' A head loaded without animation.cfg has no animation, so both calls give 0.
        Assert.Equal(0UI, get_next_animation_sequence(head))
        Assert.Equal(0UI, STATE_object_get_3D_sequence(head))
    End Sub
End Class
