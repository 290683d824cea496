' What the user types at the editor's prompts, and the coordinate systems that points go through.
Public Class EditorTests
    ' A UCS turned a quarter left about the origin of the WCS, then moved to 10,20
    Private Shared Sub SetUcs()
        ' Rotation is applied before displacement, so UCS (1,0,0) turns to (0,1,0) and then moves
        ' to WCS (10,21,0).
        Application.DocumentManager.MdiActiveDocument.Editor.CurrentUserCoordinateSystem =
            Matrix3d.Displacement(New Point3d(10, 20, 0)) * Matrix3d.Rotation(Math.PI / 2, New Point3d(0, 0, 0))
    End Sub

    Private Shared Sub Near(x As Double, y As Double, z As Double, p As Point3d)
        ' The comparison uses nine decimals because a rotation by PI/2 leaves tiny rounding
        ' residues in the coordinates.
        Assert.Equal(x, p.X, 9) : Assert.Equal(y, p.Y, 9) : Assert.Equal(z, p.Z, 9)
    End Sub

    ' Runs action with typed as the user's input, and answers what the prompts showed
    Private Shared Function Typing(typed As String, action As Action) As String
        ' Both console streams are swapped so the prompts can be read back, and Finally restores
        ' output even when the action throws.
        Dim screen = Console.Out, shown As New IO.StringWriter()
        Console.SetIn(New IO.StringReader(typed))
        Console.SetOut(shown)
        Try
            action()
        Finally
            Console.SetOut(screen)
        End Try
        Return shown.ToString()
    End Function

    <Fact>
    Sub PointsGoBetweenUcsAndWcs()
        NewDrawing()
        SetUcs()
        Near(10, 21, 0, Commons2.ToWCS(New Point3d(1, 0, 0)))
        Near(1, 0, 0, Commons2.ToUCS(New Point3d(10, 21, 0)))
        ' Each point of the list is converted like a single point. UCS (0,1,5) rotates to (-1,0,5)
        ' and then moves to (9,20,5), keeping Z.
        Dim wcs = Commons2.ToWCS(New List(Of Point3d) From {New Point3d(0, 0, 0), New Point3d(0, 1, 5)})
        Near(10, 20, 0, wcs(0)) : Near(9, 20, 5, wcs(1))
        Dim ucs = Commons2.ToUCS(wcs)
        Near(0, 0, 0, ucs(0)) : Near(0, 1, 5, ucs(1))
    End Sub

    <Fact>
    Sub PointQuickTakesTheTypedPoint()
        NewDrawing()
        SetUcs()
        Dim flat, asTyped, blank As Point3d?
        ' Three lines feed the three prompts in order: two points and then an empty line.
        Dim shown = Typing("1,2,3" & vbLf & "1,2,3" & vbLf & vbLf,
            Sub()
                ' With both flags True, the typed 1,2,3 loses its Z to become (1,2,0), then
                ' rotates to (-2,1,0) and moves to (8,21,0). The WCS base (10,21,0) appears in the
                ' prompt in UCS terms as 1,0,0.
                flat = Commons2.GetPointQuick("Door corner", True, True, New Point3d(10, 21, 0))
                ' With the defaults, the typed coordinates come back unconverted.
                asTyped = Commons2.GetPointQuick("Hinge")
                ' An empty line answers Nothing rather than a point.
                blank = Commons2.GetPointQuick("Handle")
            End Sub)
        Near(8, 21, 0, flat.Value)
        Assert.Equal(New Point3d(1, 2, 3), asTyped.Value)
        Assert.Null(blank)
        Assert.Contains("Door corner <base 1,0,0>", shown)
        Assert.Contains("Hinge", shown)
    End Sub

    <Fact>
    Sub BlockFilterLinksAnonymousBlocksAndSelectionAsksTheUser()
        ' Building the filter needs activation, and the test sets it because another test may have
        ' cleared it.
        Commons2.IsActivated = True
        Dim dwg = NewDrawing()
        Dim blocks = dwg.Blocks(OpenMode.ForWrite)
        Dim door As New BlockTableRecord With {.Name = "Door"}
        door.DynamicProperties.Add(New DynamicBlockReferenceProperty("Width", 1, 1.0))
        blocks.Add(door)
        blocks.Add(New BlockTableRecord With {.Name = "Window"})
        Dim linked As New BlockTableRecord With {.Name = "*U7"}
        blocks.Add(linked)
        ' The XData names Door's handle, which ties *U7 to Door, while *U8 has no tie and must
        ' stay out of the filter.
        linked.XData = New ResultBuffer(New TypedValue(1001, "AcDbBlockRepBTag"), New TypedValue(1005, door.Handle.ToString()))
        blocks.Add(New BlockTableRecord With {.Name = "*U8"})
        dwg.CurSpace(OpenMode.ForWrite).AppendEntity(New BlockReference(New Point3d(0, 0, 0), door.ObjectId))

        Dim filter = Commons2.CreateSelectBlockFilter("do*", {}, dwg)
        ' The codes follow the DXF selection-filter layout. The name pattern sits at index 3, and
        ' the linked anonymous block, prefixed by a cached string, sits at index 4.
        Assert.Equal({-4S, 0S, -4S, 2S, 2S, -4S, -4S}, filter.Select(Function(v) v.TypeCode))
        Assert.Equal(Of Object)("do*", filter(3).Value)
        Assert.Equal(Of Object)(App.Strings.StringTable.CachedString18() & "*U7", filter(4).Value)
        ' Passing an earlier filter merges it with the new pattern, giving 13 values with Win* at
        ' index 10.
        Dim both = Commons2.CreateSelectBlockFilter("Win*", filter, dwg)
        Assert.Equal(13, both.Length)
        Assert.Equal(Of Object)("Win*", both(10).Value)

        Dim chosen As Autodesk.AutoCAD.EditorInput.SelectionSet = Nothing
        ' The prompt is written before any input is read, and for this input the selection answers
        ' Nothing.
        Dim shown = Typing("ALL" & vbLf, Sub() chosen = Commons2.SelectBlockRefs(dwg, "Select doors", False, "Door", "Win*"))
        Assert.StartsWith("Select doors", shown)
        Assert.Null(chosen)
    End Sub
End Class
