Imports Inventor
Imports SolnoFen.Common
Imports Xunit

''' <summary>Rules of the helper library that need no drawing: sorting and filtering lists.</summary>
Public Class InventorHelpersListRulesTests
    Private ReadOnly helpers As New InventorHelpers

    <Fact>
    Public Sub OrderBy_sorts_by_the_key_either_way_and_gives_an_empty_list_for_none()
        Dim names As New List(Of String) From {"bb", "a", "ccc"}
        Assert.Equal({"a", "bb", "ccc"}, helpers.f_List_OrderBy(names, Function(s) s.Length))
        Assert.Equal({"ccc", "bb", "a"}, helpers.f_List_OrderBy(names, Function(s) s.Length, True))
        Assert.Empty(helpers.f_List_OrderBy(Of String, Integer)(Nothing, Function(s) s.Length))
    End Sub

    <Fact>
    Public Sub Sort_Universal_takes_the_first_rule_as_main_order_and_the_next_to_break_ties()
        Dim items As New List(Of String) From {"b2", "a1", "b1", "a2"}
        Dim rules As New List(Of InventorHelpers.SortRule(Of String)) From {
            New InventorHelpers.SortRule(Of String)(Function(s) s(0), True),
            New InventorHelpers.SortRule(Of String)(Function(s) s(1))}
        Assert.Equal({"a2", "a1", "b2", "b1"}, helpers.f_List_Sort_Universal(items, rules))
        Assert.Same(items, helpers.f_List_Sort_Universal(items, New List(Of InventorHelpers.SortRule(Of String))))
    End Sub

    <Fact>
    Public Sub Add_skips_a_duplicate_only_when_asked_and_Intersect_keeps_each_common_item_once()
        Dim list As New List(Of Integer) From {1, 2}
        Assert.False(helpers.f_List_Add(list, 2))
        Assert.True(helpers.f_List_Add(list, 2, False))
        Assert.Equal({1, 2, 2}, list)
        Assert.Equal({2, 3}, helpers.f_List_Intersect({1, 2, 2, 3}, {2, 3, 4}))
        Assert.Empty(helpers.f_List_Intersect(Of Integer)(Nothing, {1}))
    End Sub
End Class

''' <summary>Rules for texts, paths and file names.</summary>
Public Class InventorHelpersPathRulesTests
    Private ReadOnly helpers As New InventorHelpers

    <Fact>
    Public Sub Compare_ignores_case_unless_asked_and_never_matches_a_blank()
        Assert.True(helpers.f_String_Compare_2Value("Front", "front"))
        Assert.False(helpers.f_String_Compare_2Value("Front", "front", True))
        Assert.False(helpers.f_String_Compare_2Value("", ""))
        Assert.False(helpers.f_String_Compare_2Value(Nothing, "a"))
    End Sub

    <Fact>
    Public Sub Previous_path_drops_the_last_part_after_a_backslash()
        Assert.Equal("C:\a", helpers.f_String_Get_Previous_Path("C:\a\b"))
        Assert.Equal("C:\a", helpers.f_String_Get_Previous_Path("C:\a\"))
        Assert.Equal("", helpers.f_String_Get_Previous_Path("a"))
    End Sub

    <Fact>
    Public Sub File_name_rules_drop_only_the_last_extension()
        Assert.Equal("b.part", helpers.f_FileNameWithoutExtension("b.part.ipt"))
        Assert.Equal(".ipt", helpers.f_File_extension("b.part.ipt"))
        Assert.Equal("", helpers.f_File_extension("readme"))
        Assert.Equal("dir/b.part", helpers.f_File_FullFileNameWithoutExtension("dir/b.part.ipt"))
    End Sub

    <Fact>
    Public Sub A_move_over_a_file_replaces_it_and_a_failed_move_keeps_it()
        Dim dir = IO.Directory.CreateDirectory(IO.Path.Combine(IO.Path.GetTempPath(), IO.Path.GetRandomFileName())).FullName
        Dim source = IO.Path.Combine(dir, "a.ipt"), dest = IO.Path.Combine(dir, "b.ipt")
        IO.File.WriteAllText(dest, "old")
        Assert.False(helpers.f_AI_File_MoveOverwrite(source, dest))
        Assert.Equal("old", IO.File.ReadAllText(dest))
        IO.File.WriteAllText(source, "new")
        Assert.True(helpers.f_AI_File_MoveOverwrite(source, dest))
        Assert.Equal("new", IO.File.ReadAllText(dest))
        Assert.False(IO.File.Exists(source))
        IO.Directory.Delete(dir, True)
    End Sub

    <Fact>
    Public Sub The_most_relevant_drawing_lies_in_the_model_folder_before_one_in_a_subfolder()
        Dim dir As String = IO.Path.Combine(IO.Path.GetTempPath(), IO.Path.GetRandomFileName())
        Dim model As String = IO.Path.Combine(dir, "p.ipt"), inSub As String = IO.Path.Combine(dir, "sub", "p.idw"), beside As String = IO.Path.Combine(dir, "p.idw")
        IO.Directory.CreateDirectory(IO.Path.Combine(dir, "sub"))
        For Each f In {model, inSub, beside}
            IO.File.WriteAllText(f, "")
        Next
        Dim doc As New Document With {.FullFileName = model}
        Assert.Equal(beside, helpers.f_Drawing_Get_theMostrelevantDrawingPathOFMoreDrawings(doc, {inSub, beside}))
        IO.Directory.Delete(dir, True)
    End Sub

    <Fact>
    Public Sub A_hole_note_in_the_compact_quantity_form_shows_the_quantity_once()
        Dim note As New HoleThreadNote With {.FormattedHoleThreadNote = "<qty>x <HDIA>", .Text = New DimensionText With {.Text = "2 x 8"}}
        Assert.True(helpers.f_Sheet_DrawingNotes_HoleThreadNote_AddQTY(note))
        Assert.Equal("<qty>   x <HDIA>", note.FormattedHoleThreadNote)
    End Sub
End Class

''' <summary>Rules that map names to property sets, sides and view orientations.</summary>
Public Class InventorHelpersNameRulesTests
    Private ReadOnly helpers As New InventorHelpers

    <Fact>
    Public Sub Property_set_names_by_number_and_nothing_outside_one_to_five()
        Assert.Equal({"Users", "Inventor User Defined Properties"}, helpers.f_PropertySetNameAndIName(4))
        Assert.Null(helpers.f_PropertySetNameAndIName(6))
    End Sub

    <Fact>
    Public Sub A_custom_property_is_found_by_name_in_set_four_and_made_only_with_a_default()
        Dim doc As New Document
        doc.PropertySets.Add("Inventor User Defined Properties")
        Assert.Null(helpers.f_PropertySet_Custom_Property(doc, "Material"))
        Dim made As [Property] = helpers.f_PropertySet_Custom_Property(doc, "Material", "Steel")
        Assert.Equal("Steel", made.Value)
        Assert.Same(made, helpers.f_PropertySet_Custom_Property(doc, "Material"))
    End Sub

    <Fact>
    Public Sub Each_length_unit_is_named_by_its_own_symbol()
        Dim units = {UnitsTypeEnum.kCentimeterLengthUnits, UnitsTypeEnum.kMeterLengthUnits, UnitsTypeEnum.kMicronLengthUnits, UnitsTypeEnum.kFootLengthUnits,
                     UnitsTypeEnum.kMileLengthUnits, UnitsTypeEnum.kMilLengthUnits, UnitsTypeEnum.kYardLengthUnits}
        Assert.Equal({"cm", "m", "µm", "ft", "mi", "mil", "yd"}, units.Select(Function(u) helpers.f_UOM_GetUnitName(u)))
    End Sub

    <Fact>
    Public Sub The_part_number_is_read_from_set_three_the_design_tracking_properties()
        Dim doc As New Document
        doc.PropertySets.Add("Design Tracking Properties").Add("P-100", "Part Number")
        Assert.Equal("P-100", helpers.f_Doc_PropSet_StandardIV_IProp(doc).Value)
    End Sub

    <Fact>
    Public Sub Enum_names_lose_only_the_given_prefix_and_get_spaces_before_capitals()
        Assert.Equal("Bom Structure", helpers.f_Enum_ConvertEnumToString(InventorHelpers.Enum_BOM_Property.kBomStructure))
        Assert.Equal("Bottom Left", helpers.f_Enum_ConvertEnumToString(Enum_Corner.BottomLeft, ""))
    End Sub

    <Fact>
    Public Sub A_view_name_is_a_face_a_corner_or_else_the_front()
        Assert.Equal(ViewOrientationTypeEnum.kRightViewOrientation, helpers.f_Camera_FP_ViewOrientationTypeEnum("RIGHT"))
        Assert.Equal(CType(10768, ViewOrientationTypeEnum), helpers.f_Camera_FP_ViewOrientationTypeEnum("TopLeft"))
        Assert.Equal(ViewOrientationTypeEnum.kFrontViewOrientation, helpers.f_Camera_FP_ViewOrientationTypeEnum("nowhere"))
    End Sub

    Public Class Named
        Public Taken As New List(Of String) From {"Axis"}
        Private _name As String
        Public Property Name As String
            Get
                Return _name
            End Get
            Set(value As String)
                If Taken.Contains(value) Then Throw New ArgumentException(value)
                _name = value
            End Set
        End Property
    End Class

    <Fact>
    Public Sub A_taken_name_gets_the_first_free_index_in_brackets()
        Dim obj As Object = New Named
        Assert.True(helpers.f_Object_Rename(obj, "Axis"))
        Assert.Equal("Axis (1)", obj.Name)
    End Sub
End Class

''' <summary>Rules for the sides of a view that dimensions are placed on.</summary>
Public Class InventorHelpersSideRulesTests
    Private ReadOnly helpers As New InventorHelpers

    <Fact>
    Public Sub A_corner_gives_its_two_sides_and_an_unknown_corner_bottom_left()
        Assert.Equal({Enum_Side.Right, Enum_Side.Top}, helpers.f_Enums_Corners_GetSidesFromCorner(Enum_Corner.TopRight))
        Assert.Equal({Enum_Side.Left, Enum_Side.Bottom}, helpers.f_Enums_Corners_GetSidesFromCorner(CType(-1, Enum_Corner)))
    End Sub

    <Fact>
    Public Sub The_points_on_a_side_are_all_those_at_its_extreme_coordinate()
        Dim at = Function(x As Double, y As Double) New GeometryIntent With {.PointOnSheet = New Point2d With {.X = x, .Y = y}}
        Dim intents As New List(Of GeometryIntent) From {at(0, 0), at(0, 5), at(3, 1)}
        Assert.Equal({intents(0), intents(1)}, helpers.f_Sheet_GeometryIntent_GetAllPointsOnSide(intents, Enum_Side.Left))
        Assert.Equal({intents(1)}, helpers.f_Sheet_GeometryIntent_GetAllPointsOnSide(intents, Enum_Side.Top))
        Assert.Null(helpers.f_Sheet_GeometryIntent_GetAllPointsOnSide(New List(Of GeometryIntent) From {New GeometryIntent}, Enum_Side.Right))
    End Sub
End Class

''' <summary>Rules for notes placed on drawing curves.</summary>
Public Class InventorHelpersNoteRulesTests
    Private ReadOnly helpers As New InventorHelpers

    <Fact>
    Public Sub A_hole_note_is_added_at_the_centre_of_a_circular_edge()
        Dim sheet As New Sheet
        Dim circle As New Curve(0, 0, 0, 0) With {.EdgeType = CType(82689, DrawingEdgeTypeEnum), .CenterPoint = New Point2d With {.X = 5, .Y = 5}}
        Dim note As HoleThreadNote = helpers.f_HoleAndThreadNotes_HoleThreadNote(sheet, circle)
        Assert.NotNull(note)
        Assert.Equal({note}, sheet.DrawingNotes.HoleThreadNotes.Items)
    End Sub
End Class

''' <summary>Rules that read a part and leave it as it was.</summary>
Public Class InventorHelpersModelRulesTests
    Private ReadOnly helpers As New InventorHelpers

    <Fact>
    Public Sub Reading_the_faces_of_a_sheet_metal_part_makes_no_flat_pattern()
        g_inventorApplication = New Application
        Dim definition As New SheetMetalComponentDefinition
        helpers.f_Faces_GetAllOrFilteredFaces(New PartDocument With {.SubType = "SM_COMPONENT_VERSION", .ComponentDefinition = definition})
        Assert.False(definition.HasFlatPattern)
    End Sub
End Class
