Namespace md3_console
' The 3DSTATE8 engine functions that Module1 calls, and user32's GetAsyncKeyState.
Module _3DSTATE

    ''' <summary>
    ''' These Declare statements carry no charset modifier, so String arguments are marshaled as
    ''' ANSI text, and engine objects, bitmaps, cameras, fonts and sequences all come back as UInt32
    ''' handles.
    ''' </summary>
    Public Declare Function STATE_object_md3_create_from_file Lib "3DSTATE8" (ByVal file_name As String, ByVal cfg_file As String, ByVal token As String) As UInt32
    Public Declare Function STATE_object_create_from_file Lib "3DSTATE8" (ByVal file_name As String) As UInt32
    Public Declare Sub STATE_object_md3_connect_models_automatic Lib "3DSTATE8" (ByVal parent_obj As UInt32, ByVal child_obj As UInt32)
    Public Declare Function STATE_bitmap_load Lib "3DSTATE8" (ByVal file_name As String, ByVal transparent_index As Integer) As UInt32
    Public Declare Sub STATE_object_set_bitmap Lib "3DSTATE8" (ByVal obj As UInt32, ByVal bmp As UInt32, ByVal flags As Integer)
    Public Declare Sub STATE_engine_maximize_default_rendering_window Lib "3DSTATE8" ()
    Public Declare Sub STATE_engine_set_background_color Lib "3DSTATE8" (ByVal red As Integer, ByVal green As Integer, ByVal blue As Integer)
    Public Declare Function STATE_camera_get_default_camera Lib "3DSTATE8" () As UInt32
    Public Declare Sub STATE_camera_set_location Lib "3DSTATE8" (ByVal cam As UInt32, ByVal x As Double, ByVal y As Double, ByVal z As Double)
    Public Declare Sub STATE_camera_point_at Lib "3DSTATE8" (ByVal cam As UInt32, ByVal x As Double, ByVal y As Double, ByVal z As Double)
    Public Declare Sub STATE_engine_show_frames_per_second_rate Lib "3DSTATE8" (ByVal yes_no_flag As Integer)
    ''' <summary>
    ''' The corners go in as left, top and then right, bottom, which is how the help layer shows up
    ''' as "65,2 98,45" in the tests' output.
    ''' </summary>
    Public Declare Sub STATE_layer_create Lib "3DSTATE8" (ByVal left As Integer, ByVal top As Integer, ByVal right As Integer, ByVal bottom As Integer, ByVal bmp As UInt32, ByVal flags As Integer)
    ''' <summary>
    ''' A Double array marshals as a pointer to its first element, so the engine reads the direction
    ''' components in place; the tests' output shows this light as -1 -1 0.
    ''' </summary>
    Public Declare Function STATE_light2_create_directional_light Lib "3DSTATE8" (ByVal name As String, ByVal direction() As Double) As UInt32
    Public Declare Sub STATE_engine_render Lib "3DSTATE8" (ByVal window As UInt32, ByVal cam As UInt32)
    Public Declare Sub STATE_camera_move Lib "3DSTATE8" (ByVal cam As UInt32, ByVal space_flag As Integer, ByVal x As Double, ByVal y As Double, ByVal z As Double)
    Public Declare Sub STATE_object_rotate_z Lib "3DSTATE8" (ByVal obj As UInt32, ByVal degrees As Double, ByVal space_flag As Integer)
    Public Declare Function STATE_object_is_enabled Lib "3DSTATE8" (ByVal obj As UInt32) As Integer
    Public Declare Sub STATE_object_disable Lib "3DSTATE8" (ByVal obj As UInt32)
    Public Declare Sub STATE_object_enable Lib "3DSTATE8" (ByVal obj As UInt32)
    Public Declare Function STATE_object_get_3D_animation Lib "3DSTATE8" (ByVal obj As UInt32) As UInt32
    ''' <summary>
    ''' A StringBuilder is marshaled as a writable character buffer, so buffer_size must not exceed
    ''' its capacity; the tests pass 256 for a builder made with capacity 256.
    ''' </summary>
    Public Declare Sub STATE_entity_get_name Lib "3DSTATE8" (ByVal entity As UInt32, ByVal name As System.Text.StringBuilder, ByVal buffer_size As Integer)
    Public Declare Function STATE_3D_sequence_get_using_name Lib "3DSTATE8" (ByVal anim As UInt32, ByVal name As String) As UInt32
    Public Declare Sub STATE_object_set_3D_sequence Lib "3DSTATE8" (ByVal obj As UInt32, ByVal seq As UInt32, ByVal transition_period As Integer)
    ''' <summary>
    ''' A handle of 0 means no sequence: the tests expect 0 here, and from
    ''' get_next_animation_sequence, for a head loaded without animation data.
    ''' </summary>
    Public Declare Function STATE_object_get_3D_sequence Lib "3DSTATE8" (ByVal obj As UInt32) As UInt32
    Public Declare Function STATE_3D_sequence_get_first Lib "3DSTATE8" (ByVal anim As UInt32) As UInt32
    Public Declare Function STATE_3D_sequence_get_next Lib "3DSTATE8" (ByVal seq As UInt32) As UInt32
    Public Declare Function STATE_3D_sequence_get_current_frame Lib "3DSTATE8" (ByVal seq As UInt32) As Double
    Public Declare Function STATE_font_create Lib "3DSTATE8" (ByVal name As String, ByVal size As Integer, ByVal flags As Integer) As UInt32
    Public Declare Sub STATE_font_write_text Lib "3DSTATE8" (ByVal font As UInt32, ByVal text As String, ByVal x As Integer, ByVal y As Integer, ByVal red As Integer, ByVal green As Integer, ByVal blue As Integer, ByVal transparency As Integer, ByVal first_char As Integer, ByVal last_char As Integer)
    Public Declare Sub STATE_engine_close Lib "3DSTATE8" ()

    ''' <summary>
    ''' GetAsyncKeyState returns a Short whose most significant bit is set while the virtual key is
    ''' held down, which makes the value negative. The low bit only reports a press since an earlier
    ''' call.
    ''' </summary>
    Public Declare Function GetAsyncKeyState Lib "user32" (ByVal vKey As Integer) As Short

End Module
End Namespace
