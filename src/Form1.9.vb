' Turns a menu command string into a call on the form's matching handler, so one string-keyed
' entry point can drive every file, edit, view, selection, snap, drafting, 3D modeling,
' measurement, drawing and assembly action. ProgramMenu lowercases the incoming key and matches it
' against a fixed table of literal strings in a single Select Case. Most keys call a parameterless
' handler of nearly the same name, and a few pass a flag or set viewport state first. After any
' command other than exit, keyboard focus goes back to viewportLayout1.
Imports Eyeshot.Control
Imports Eyeshot
Imports devDept.Eyeshot
Imports devDept.Eyeshot.Translators
Imports devDept.Eyeshot.Entities
Imports devDept.Eyeshot.Control
Imports devDept.Geometry
Imports devDept.Graphics
Imports devDept.Serialization
Imports System
Imports System.Math

Partial Public Class Form1
    Inherits System.Windows.Forms.Form

    ''' <summary>
    ''' Dispatches one command key to its handler. Any string can be passed: a key that matches no
    ''' Case does nothing except return focus to the viewport, and there is no error or message for
    ''' an unknown command.
    ''' </summary>
    Private Sub ProgramMenu(ByVal sMenuCommand As String)
        ' With Resume Next active, an error raised inside a called handler that the handler does
        ' not catch itself comes back here and is silently dropped. Execution goes on past the
        ' failing call, so a broken command still ends with the Focus call and the caller never
        ' learns that it failed.
        On Error Resume Next
        ' LCase makes matching case-insensitive, so "File_Open" and "FILE_OPEN" both reach
        ' file_open. Every Case label is written in lowercase for this reason, and any new label
        ' containing an uppercase letter could never match. Keys are compared literally, so
        ' senders must use the exact spellings shown, such as "file_color_pallete",
        ' "information_lenght" and "p_3d_editing_tools_chamfer_egdes".
        Select Case LCase(sMenuCommand)
            Case "file_new" : file_new()
            Case "file_open" : file_open()
            Case "file_save" : file_save()
            Case "file_save_as" : file_save_as()
            Case "file_import" : file_import()
            Case "file_export" : file_export()
            Case "file_color_pallete" : file_color_pallete()
            Case "file_page_setup" : file_page_setup()
            Case "file_print" : file_print()
            Case "file_print_preview" : file_print_preview()
            ' Exit Sub runs right after Me.Close(), so the final viewportLayout1.Focus() is
            ' skipped for this command only. Every other branch falls through to End Select and
            ' then to the focus call.
            Case "file_exit" : Me.Close() : Exit Sub

            Case "edit_undo" : edit_undo()
            Case "edit_redo" : edit_redo()
            Case "edit_copy" : edit_copy()
            Case "edit_paste" : edit_paste()
            Case "edit_cut" : edit_cut()
            Case "edit_delete" : edit_delete()
            Case "edit_hide" : edit_hide()
            Case "edit_show_all" : edit_show_all()
            Case "edit_cancel" : edit_cancel()

            Case "view_zoom_in" : view_zoom_in()
            Case "view_zoom_out" : view_zoom_out()
            Case "view_zoom_window" : view_zoom_window()
            Case "view_pan" : view_pan()
            Case "view_zoom_fit" : view_zoom_fit()
            Case "view_rotate" : view_rotate()

            Case "view_grid" : view_grid()
            Case "view_origin" : view_origin()

            ' The on and off keys share one handler and pass 1 or 0 as its argument. A new on/off
            ' pair can follow the same pattern instead of adding two separate methods.
            Case "view_wireframe_on" : view_wireframe(1)
            Case "view_wireframe_off" : view_wireframe(0)

            Case "set_color" : set_color()

            ' This branch puts its call on its own line instead of after a colon. The effect is
            ' the same, because a Case block runs every statement up to the next Case.
            Case "view_plane_xy"
                view_plane_xy()
            Case "view_plane_yz" : view_plane_yz()
            Case "view_plane_zx" : view_plane_zx()
            Case "view_plane_by_face" : view_plane_by_face()
            Case "view_zoom_face" : view_zoom_face()
            Case "select_select_all" : select_select_all()
            Case "select_unselect" : select_unselect()
            Case "select_invert_selection" : select_invert_selection()
            Case "select_by_pick" : select_by_pick()
            Case "select_by_box" : select_by_box()
            Case "select_by_poly" : select_by_poly()
            Case "select_by_box_enclosed" : select_by_box_enclosed()

            Case "select_by_poly_enclosed" : select_by_poly_enclosed()

            Case "select_select_edge" : select_select_edge()
            Case "select_select_face" : select_select_face()

            Case "snap_object_snap" : snap_object_snap()
            Case "snap_end" : snap_end()
            Case "snap_mid" : snap_mid()
            Case "snap_cen" : snap_cen()
            Case "snap_point" : snap_point()
            Case "snap_quadrant" : snap_quadrant()
            Case "snap_tangent" : snap_tangent()
            Case "snap_intersection" : snap_intersection()
            Case "snap_perpendicular" : snap_perpendicular()
            Case "snap_grid_snap" : snap_grid_snap()


            'TOOLS 2d DRAFTING
            Case "p_2d_drafting_new_sketch" : p_2d_drafting_new_sketch()
            ' The handler name here differs in letter case from the key, which still works because
            ' Visual Basic identifiers are case-insensitive. The key itself still has to arrive in
            ' lowercase after LCase.
            Case "p_2d_drafting_new_offset_angle_sketch" : p_2d_drafting_New_Offset_Angle_Sketch()
            Case "p_2d_view_sketch" : p_2d_view_sketch()
            Case "p_2d_move_origin" : p_2d_Move_origin()
            Case "p_2d_drafting_points" : p_2d_drafting_points()
            ' The section comments only group the table visually. This 2D-section key calls a 3D
            ' line handler, and the assembly keys further down sit in the same group, so a key's
            ' position in the list says nothing about what it runs.
            Case "p_3d_drafting_line" : p_3d_drafting_line()
            Case "p_2d_drafting_polyline" : p_2d_drafting_polyline()
            Case "p_2d_drafting_single_line" : p_2d_drafting_single_line()
            Case "p_2d_drafting_rectangle" : p_2d_drafting_rectangle()
            Case "p_2d_drafting_circle" : p_2d_drafting_circle()
            Case "p_2d_drafting_arc" : p_2d_drafting_arc()
            Case "p_2d_drafting_spline" : p_2d_drafting_spline()
            Case "p_2d_drafting_elipse" : p_2d_drafting_elipse()
            Case "p_2d_drafting_elipticalarc" : p_2d_drafting_elipticalarc()
            Case "p_2d_drafting_dimensions_linear" : p_2d_drafting_dimensions_linear()
            Case "p_2d_drafting_dimensions_aligned" : p_2d_drafting_dimensions_aligned()
            Case "p_2d_drafting_dimensions_radial" : p_2d_drafting_dimensions_radial()
            Case "p_2d_drafting_dimensions_diametric" : p_2d_drafting_dimensions_diametric()
            Case "p_2d_drafting_dimensions_angular" : p_2d_drafting_dimensions_angular()
            Case "p_2d_text" : p_2d_text()
            Case "p_2d_editing_tools_trim" : p_2d_editing_tools_trim()
            Case "p_2d_editing_tools_fillet" : p_2d_editing_tools_fillet()
            Case "p_2d_editing_tools_extend" : p_2d_editing_tools_extend()
            Case "p_2d_editing_tools_arc_fillet" : p_2d_editing_tools_arc_fillet()
            Case "p_2d_editing_tools_chamfer" : p_2d_editing_tools_chamfer()
            Case "p_2d_editing_tools_offset" : p_2d_editing_tools_offset()
            Case "p_2d_editing_tools_rectangular_arrays" : p_2d_editing_tools_rectangular_arrays()
            Case "p_2d_editing_tools_polar_arrays" : p_2d_editing_tools_polar_arrays()
            Case "p_2d_editing_tools_mirror" : p_2d_editing_tools_mirror()
            Case "p_2d_editing_tools_move" : p_2d_editing_tools_move()
            Case "p_2d_editing_tools_scale" : p_2d_editing_tools_scale()
            Case "p_2d_editing_tools_rotate" : p_2d_editing_tools_rotate()
            ' These three assembly-tool keys are listed among the 2D editing tools, but they
            ' dispatch like any other entry. Moving them to another position would not change what
            ' they do, because each Case is matched independently.
            Case "p_3d_assembly_tools_mate_faces" : p_3d_assembly_tools_mate_faces()
            Case "p_3d_assembly_tools_align_faces" : p_3d_assembly_tools_align_faces()
            Case "p_3d_assembly_tools_align_axes" : p_3d_assembly_tools_align_axes()
            Case "p_2d_editing_tools_align_top_left" : p_2d_editing_tools_align_top_left()
            Case "p_2d_editing_tools_align_top_middle" : p_2d_editing_tools_align_top_middle()
            Case "p_2d_editing_tools_align_top_right" : p_2d_editing_tools_align_top_right()
            Case "p_2d_editing_tools_align_left_middle" : p_2d_editing_tools_align_left_middle()
            Case "p_2d_editing_tools_align_center" : p_2d_editing_tools_align_center()
            Case "p_2d_editing_tools_align_right_middle" : p_2d_editing_tools_align_right_middle()
            Case "p_2d_editing_tools_align_bottom_left" : p_2d_editing_tools_align_bottom_left()
            Case "p_2d_editing_tools_align_bottom_middle" : p_2d_editing_tools_align_bottom_middle()
            Case "p_2d_editing_tools_align_bottom_right" : p_2d_editing_tools_align_bottom_right()
            Case "p_2d_editing_tools_copy" : p_2d_editing_tools_copy()
            Case "p_2d_editing_tools_copy_in" : p_2d_editing_tools_copy_in()
            Case "p_2d_editing_tools_copy_out" : p_2d_editing_tools_copy_out()
            Case "p_2d_editing_tools_explode" : p_2d_editing_tools_explode()
            Case "p_2d_editing_tools_pedit" : p_2d_editing_tools_pedit()
            Case "p_2d_editing_tools_split" : p_2d_editing_tools_split()
            Case "p_3d_editing_tools_delete_face" : p_3d_editing_tools_delete_face()
            Case "p_3d_editing_tools_split_face" : p_3d_editing_tools_split_face()
            Case "p_2d_editing_tools_project" : p_2d_editing_tools_project()
            Case "p_3d_tools_align_edges" : p_3d_tools_align_edges()

            'TOOLS 3d DRAFTING
            Case "p_3d_drafting_box" : p_3d_drafting_box()
            ' The 3D drafting and modeling keys follow the same one-key-to-one-handler pattern.
            ' Each handler has to gather its own input, because nothing is passed from here.
            Case "p_3d_drafting_cylinder" : p_3d_drafting_cylinder()
            Case "p_3d_drafting_cone" : p_3d_drafting_cone()
            Case "p_3d_drafting_sphere" : p_3d_drafting_sphere()
            Case "p_3d_drafting_torus" : p_3d_drafting_torus()
            Case "p_3d_drafting_arrow" : p_3d_drafting_arrow()
            Case "p_3d_drafting_spring" : p_3d_drafting_spring()
            Case "p_3d_drafting_spread" : p_3d_drafting_spread()
            Case "p_3d_tools_extrude_solid_add" : p_3d_tools_extrude_solid_add()
            Case "p_3d_tools_extrude_solid_cut" : p_3d_tools_extrude_solid_cut()
            Case "p_3d_tools_extrude_solid_both_sides" : p_3d_tools_extrude_solid_both_sides()
            Case "p_3d_tools_extrude_surface_add" : p_3d_tools_extrude_surface_add()
            Case "p_3d_tools_extrude_surface_cut" : p_3d_tools_extrude_surface_cut()
            Case "p_3d_tools_extrude_surface_both_sides" : p_3d_tools_extrude_surface_both_sides()
            Case "p_3d_tools_extrude_surface_patch" : p_3d_tools_extrude_surface_patch()
            Case "p_3d_tools_revolve_solid_add" : p_3d_tools_revolve_solid_add()
            Case "p_3d_tools_revolve_solid_cut" : p_3d_tools_revolve_solid_cut()
            Case "p_3d_tools_revolve_surface_add" : p_3d_tools_revolve_surface_add()
            Case "p_3d_tools_revolve_surface_cut" : p_3d_tools_revolve_surface_cut()
            Case "p_3d_tools_solid_to_surface" : p_3d_tools_solid_to_surface()
            Case "p_3d_tools_sweep_solid" : p_3d_tools_sweep_solid()
            Case "p_3d_tools_sweep_surface" : p_3d_tools_sweep_surface()
            Case "p_3d_tools_loft" : p_3d_tools_loft()
            Case "p_3d_tools_surface_to_solid" : p_3d_tools_surface_to_solid()
            Case "p_3d_editing_tools_fillet_edges" : p_3d_editing_tools_fillet_edges()
            Case "p_3d_editing_tools_chamfer_egdes" : p_3d_editing_tools_chamfer_egdes()
            Case "p_3d_editing_tools_section" : p_3d_editing_tools_section()
            Case "p_3d_editing_tools_section_by_plane" : p_3d_editing_tools_section_by_plane()
            Case "p_3d_editing_tools_split_by_plane" : p_3d_editing_tools_split_by_plane()
            Case "p_3d_editing_tools_remove_holes" : p_3d_editing_tools_remove_holes()
            Case "p_3d_editing_tools_union" : p_3d_editing_tools_union()
            Case "p_3d_editing_tools_subtract" : p_3d_editing_tools_subtract()
            Case "p_3d_editing_tools_intersect" : p_3d_editing_tools_intersect()
            Case "p_3d_editing_tools_align_3d" : p_3d_editing_tools_align_3d()
            Case "p_3d_editing_tools_modify_extruded" : p_3d_editing_tools_modify_extruded()
            Case "p_3d_editing_tools_object_manipulator" : p_3d_editing_tools_object_manipulator()
            Case "p_3d_editing_tools_move_by_mouse" : p_3d_editing_tools_move_by_mouse()
            Case "p_3d_editing_tools_duplicate" : p_3d_editing_tools_duplicate()
            Case "p_3d_editing_tools_mirror" : p_3d_editing_tools_mirror()

            'TOOLS 3D MEASURE INFORMATION
            Case "information_coordinates" : information_coordinates()
            Case "information_distance" : information_distance()
            ' The measurement keys each map directly to a handler of the same name. A missing
            ' handler would fail to compile, but an error thrown inside one at run time is
            ' swallowed by the Resume Next above.
            Case "information_lenght" : information_lenght()
            Case "information_area" : information_area()
            Case "information_volume" : information_volume()
            Case "information_mass" : information_mass()
            Case "information_diameter" : information_diameter()
            Case "information_angle" : information_angle()
            Case "information_entity_data" : information_entity_data()
            Case "information_about" : information_about()
            Case "information_info" : information_info()

            'DRAWING
            Case "p_drawing_select_datum" : p_drawing_select_datum()
            Case "p_drawing_generate_drawing" : p_drawing_generate_drawing()
            ' The show on and show off keys share p_drawing_show and pass 1 or 0 to it.
            Case "p_drawing_show_on" : p_drawing_show(1)
            ' Order matters for the off case. viewportLayout1.MyViewType is set to Isometric
            ' before p_drawing_show(0) runs, so that handler already sees the isometric view type.
            ' The on case sets no view type before its call.
            Case "p_drawing_show_off" : viewportLayout1.MyViewType = devDept.Eyeshot.viewType.Isometric : p_drawing_show(0)

            'ASSEMBLY
            Case "p_assembly_import" : p_assembly_import()
            ' The assembly keys call their handlers with no arguments. The two orient entries are
            ' separate handlers, not one handler given a step number.
            Case "p_assembly_orient_1" : p_assembly_orient_1()
            Case "p_assembly_orient_2" : p_assembly_orient_2()
            Case "p_assembly_move" : p_assembly_move()
            Case "p_assembly_copy" : p_assembly_copy()

        End Select
        ' Runs after every matched and unmatched key except file_exit, and after errors swallowed
        ' by Resume Next. This returns keyboard focus to the viewport, so key input after a menu
        ' command goes to the 3D view instead of the control that sent the command.
        viewportLayout1.Focus()
    End Sub


End Class
