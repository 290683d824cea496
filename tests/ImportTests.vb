' Block import and insertion, through drawings and drawing files made here
Public Class ImportTests
    ' A stand-in drawing file of these lines in a new temp folder
    Private Shared Function DrawingFile(name As String, ParamArray lines As String()) As String
        ' Every file gets its own new temp folder, so equal names in separate calls never collide.
        Dim path = IO.Path.Combine(IO.Directory.CreateTempSubdirectory().FullName, name)
        IO.File.WriteAllLines(path, lines)
        Return path
    End Function

    <Fact>
    Sub BlockIsCopiedFromADatabaseOrKept()
        Commons2.IsActivated = True
        Dim src = NewDrawing(), dest = NewDrawing()
        Dim knob = src.Blocks(OpenMode.ForWrite).Add(New BlockTableRecord With {.Name = "Knob"})
        Dim door As New BlockTableRecord With {.Name = "Door", .Units = UnitsValue.Meters, .Annotative = AnnotativeStates.True}
        src.Blocks(OpenMode.ForWrite).Add(door)
        door.AppendEntity(New BlockReference(New Point3d(0, 0, 0), knob))
        ' With True, a second import after Door gains a Line keeps the block already in dest. The
        ' same id comes back, and the block still holds one entity.
        Dim id = Commons2.ImportBlock("Door", src.Database, dest.Database, True, False)
        door.AppendEntity(New Line(New Point3d(0, 0, 0), New Point3d(1, 0, 0)))
        Assert.Equal(id, Commons2.ImportBlock("Door", src.Database, dest.Database, True, False))
        Assert.Single(CType(dest.Transaction.GetObject(id, OpenMode.ForRead), BlockTableRecord))
        ' With False, Door is copied again, now holding two entities. Its nested reference points
        ' at Knob brought into dest, and Units and Annotative carry over.
        Dim copy As BlockTableRecord = dest.Transaction.GetObject(Commons2.ImportBlock("Door", src.Database, dest.Database, False, False), OpenMode.ForRead)
        Dim nested As BlockReference = dest.Transaction.GetObject(copy.First(), OpenMode.ForRead)
        Assert.Equal(dest.Blocks(OpenMode.ForRead)("Knob"), nested.BlockTableRecord)
        Assert.Equal((2, UnitsValue.Meters, AnnotativeStates.True), (copy.Count(), copy.Units, copy.Annotative))
    End Sub

    <Fact>
    Sub BlockIsMadeFromADrawingFile()
        Commons2.IsActivated = True
        Dim dwg = NewDrawing()
        ' The lambda fixes the destination and the fourth flag, so only the no-override and rename
        ' flags vary below.
        Dim import = Function(path As String, noOverride As Boolean, rename As Boolean) Commons2.ImportBlock(path, dwg.Database, noOverride, False, rename)
        Dim door = DrawingFile("Door.txt", "INSUNITS 4", "ANNOTATIVE 1", "BLOCK Door", "END", "INSERT Door 0,0")
        ' The file's own block Door clashes with the name taken from the file, so importing
        ' without rename throws. With rename, the inner block becomes Door2, and INSUNITS 4 gives
        ' Millimeters.
        Assert.ThrowsAny(Of Exception)(Sub() import(door, False, False))
        Dim block As BlockTableRecord = dwg.Transaction.GetObject(import(door, False, True), OpenMode.ForRead)
        Dim inner As BlockReference = dwg.Transaction.GetObject(block.Single(), OpenMode.ForRead)
        Assert.Equal(("Door2", UnitsValue.Millimeters, AnnotativeStates.True), (inner.Name, block.Units, block.Annotative))
        ' The folder does not exist, so the existing Door block must be answered by name alone
        ' without reading the file.
        Assert.Equal(block.ObjectId, import("Missing/Door.txt", True, False))
        Assert.ThrowsAny(Of Exception)(Sub() import("Missing.txt", False, False))
        Assert.ThrowsAny(Of Exception)(Sub() import(DrawingFile("Bad.txt", "CIRCLE 0,0 1"), False, False))
        ' The document is opened first, so the failed import must add no block and must leave the
        ' document's lock count back at 0.
        Dim badName = Application.DocumentManager.Open(DrawingFile("a;b.txt", "LINE 0,0 1,0"), False)
        Assert.ThrowsAny(Of Exception)(Sub() import(badName.Name, False, False))
        Assert.Equal((False, 0), (dwg.Blocks(OpenMode.ForRead).Has("a;b"), badName.Locks))
        Dim wall = DrawingFile("Wall.txt", "LINE 0,0 1,0")
        ' Units are set only on the open document, and the block takes Feet from it, so the import
        ' reads the already open document rather than the file.
        Application.DocumentManager.Open(wall, False).Database.Insunits = UnitsValue.Feet
        Assert.Equal(UnitsValue.Feet, CType(dwg.Transaction.GetObject(import(wall, False, False), OpenMode.ForRead), BlockTableRecord).Units)
    End Sub

    <Fact>
    Sub BlockIsInsertedAndImportedWhenMissing()
        Commons2.IsActivated = True
        Dim src = NewDrawing()
        Dim door As New BlockTableRecord With {.Name = "Door", .Annotative = AnnotativeStates.True}
        src.Blocks(OpenMode.ForWrite).Add(door)
        door.AppendEntity(New AttributeDefinition With {.Tag = "NO", .Constant = True})
        Dim dwg = NewDrawing()
        ' The working database is pointed elsewhere, and the final assert checks that InsertBlock
        ' puts it back.
        HostApplicationServices.WorkingDatabase = src.Database
        Dim space As New AcadBlock(dwg.CurSpace(OpenMode.ForWrite), dwg)
        ' The attribute definition at (0,2) scales by 2 to (0,4), rotates a quarter turn to (-4,0)
        ' and moves by (5,5) to (1,5).
        Dim tag = space.InsertBlock(DrawingFile("Tag.txt", "ATTDEF 0,2 NO 1"), New Point3d(5, 5, 0), 2, Math.PI / 2)
        Dim att As AttributeReference = dwg.Transaction.GetObject(tag.AttributeCollection.Single(), OpenMode.ForRead)
        Assert.Equal(("NO", "1", New Point3d(1, 5, 0)), (att.Tag, att.TextString, att.Position))
        Dim context = dwg.Database.ObjectContextManager.GetContextCollection("ACDB_ANNOTATIONSCALES").CurrentContext
        Assert.True(tag.HasContext(context) And att.HasContext(context))
        ' The block is found by its file name, so another folder and extension reuse it without
        ' opening any file.
        Assert.Equal(tag.BlockTableRecord, space.InsertBlock("Elsewhere/Tag.dwg", New Point3d(0, 0, 0)).BlockTableRecord)
        ' A constant attribute definition yields no attribute reference. This reference also gets
        ' no annotation scale context, although Door is annotative in src.
        Dim doorRef As BlockReference = dwg.Transaction.GetObject(space.InsertBlock("Door", src.Database, New Point3d(0, 0, 0)), OpenMode.ForRead)
        Assert.Empty(doorRef.AttributeCollection)
        Assert.False(doorRef.HasContext(context))
        ' The coordinate-array overload takes position, three scales and rotation, and it appends
        ' to this space's block.
        Dim scaled As BlockReference = dwg.Transaction.GetObject(space.InsertBlock({1.0, 2, 3}, "Door", 1, 2, 3, 0.5), OpenMode.ForRead)
        Assert.Equal((New Point3d(1, 2, 3), New Scale3d(1, 2, 3), 0.5, space.Block.ObjectId), (scaled.Position, scaled.ScaleFactors, scaled.Rotation, scaled.BlockId))
        Assert.ThrowsAny(Of Exception)(Sub() space.InsertBlock("Missing.txt", New Point3d(0, 0, 0)))
        Assert.Same(src.Database, HostApplicationServices.WorkingDatabase)
    End Sub

    <Fact>
    Sub EveryReferenceToABlockIsMarkedForRedraw()
        Dim dwg = NewDrawing()
        Dim blocks = dwg.Blocks(OpenMode.ForWrite)
        Dim room As New BlockTableRecord With {.Name = "Room"}
        Dim door = blocks.Add(New BlockTableRecord With {.Name = "Door"}), window = blocks.Add(New BlockTableRecord With {.Name = "Window"})
        blocks.Add(room)
        Dim nested As New BlockReference(New Point3d(0, 0, 0), door)
        room.AppendEntity(nested)
        ' refs(0) lives inside Room, not the current space, so the loop skips it.
        Dim refs = {nested, New BlockReference(New Point3d(0, 0, 0), door), New BlockReference(New Point3d(0, 0, 0), room.ObjectId), New BlockReference(New Point3d(0, 0, 0), window)}
        For Each r In refs.Skip(1)
            dwg.CurSpace(OpenMode.ForWrite).AppendEntity(r)
        Next
        Commons2.UpdateAllBlockReferences(dwg.Database, door)
        ' Door's direct reference, its nested reference and the Room reference that contains it
        ' are all marked. Window is not.
        Assert.Equal({True, True, True, False}, refs.Select(Function(r) r.GraphicsModified))
    End Sub
End Class
