''' <summary>
''' Checks the AcadBlock and AcadBlockReference wrappers and Commons2.ExplodeBlockToEntities on
''' drawings built from the stubbed AutoCAD types. xUnit makes a new instance for each Fact, so
''' every test gets its own drawing in dwg. Helper functions add block records, some with dynamic
''' properties or with XData that names another object's handle. They then place references and
''' append attributes, which the tests read back and change through the wrappers.
''' </summary>
Public Class BlockTests
    Private ReadOnly dwg As AcadDrawing = NewDrawing()
    ''' <summary>
    ''' Never assigned, so it is the default Point3d, 0,0,0.
    ''' </summary>
    Private ReadOnly origin As Point3d

    Sub New()
        Commons2.IsActivated = True
    End Sub

    Function Define(name As String, ParamArray entities As Entity()) As BlockTableRecord
        Define = New BlockTableRecord With {.Name = name}
        dwg.Blocks(OpenMode.ForWrite).Add(Define)
        For Each ent In entities : Define.AppendEntity(ent) : Next
    End Function

    ' Properties: a Double, a Short, an Integer
    Function Dynamic(name As String) As BlockTableRecord
        Dynamic = Define(name)
        ' Each value's type is the one the property accepts, since the stub's Value setter rejects
        ' any other.
        Dynamic.DynamicProperties.AddRange({New DynamicBlockReferenceProperty("Width", 1, 1.0), New DynamicBlockReferenceProperty("Count", 3, 1S), New DynamicBlockReferenceProperty("Steps", 2, 3)})
    End Function

    ' Its XData names target's handle
    Function Anon(name As String, target As DBObject, Optional appName As String = "AcDbBlockRepBTag") As BlockTableRecord
        Anon = Define(name)
        ' Group 1001 holds the application name and 1005 the target's handle as text, which the
        ' stub parses in base 16.
        Anon.XData = New ResultBuffer(New TypedValue(1001, appName), New TypedValue(1005, target.Handle.ToString()))
    End Function

    Function Place(record As BlockTableRecord, Optional space As BlockTableRecord = Nothing, Optional x As Double = 0) As BlockReference
        Place = New BlockReference(New Point3d(x, 0, 0), record.ObjectId)
        Call If(space, dwg.CurSpace(OpenMode.ForWrite)).AppendEntity(Place)
    End Function

    Function Att(ref As BlockReference, tag As String, Optional text As String = "", Optional locked As Boolean = False) As AttributeReference
        Att = New AttributeReference With {.Tag = tag, .TextString = text, .LockPositionInBlock = locked}
        ref.AttributeCollection.AppendAttribute(Att)
    End Function

    <Fact>
    Sub AddLineAndPolyline()
        Dim door = Define("Door"), block As New AcadBlock(door, dwg)
        Dim points As New List(Of Point2d) From {New Point2d(4, 0), New Point2d(4, 3)}
        Dim line = block.AddLine(origin, origin), pline = block.AddPolyline(points)
        Assert.Equal({line.ObjectId}, door)
        Assert.Equal({pline.ObjectId}, dwg.CurSpace(OpenMode.ForRead))
        Assert.Equal(points, Enumerable.Range(0, pline.NumberOfVertices).Select(Function(i) pline.GetPoint2dAt(i)))
    End Sub

    <Fact>
    Sub AllReferencesOrThoseOfAnOwner()
        Dim door = Define("Door"), wing = Define("Wing")
        Dim inWing = Place(door, wing), wingRef = Place(wing), inModel = Place(door)
        Dim block As New AcadBlock(door, dwg)
        ' Door sits in Wing and in the current space, and wingRef places Wing, which holds Door,
        ' so three references count; naming an owner keeps those it holds.
        Assert.Equal(3, block.AllBlockReferences().Count)
        Assert.Equal({inWing.ObjectId}, block.AllBlockReferences(wing.ObjectId))
        Assert.Equal({wingRef.ObjectId, inModel.ObjectId}, block.AllBlockReferences(dwg.Database.CurrentSpaceId))
    End Sub

    <Fact>
    Sub BlockEffectiveNameFromXDataHandle()
        Dim door = Define("Door")
        Dim blocks = {Anon("*U1", door), Anon("*U2", door, "AcDbBlockRepETag"), Anon("*U3", door, "Other"), Anon("*U4", Place(door)), Define("*U5"), Anon("Wall", door)}
        ' *U1 and *U2 name Door under either application, while *U3 has another application, *U4
        ' names a reference rather than a record, *U5 has no XData and Wall isn't anonymous, so
        ' those keep their own names.
        Assert.Equal({"Door", "Door", "*U3", "*U4", "*U5", "Wall"}, blocks.Select(Function(b) New AcadBlock(b, dwg).EffectiveName()))
    End Sub

    <Fact>
    Sub DynamicBlockListsLinkedBlocks()
        Dim door = Dynamic("Door"), wall = Define("Wall")
        Anon("*U1", door) : Anon("*D2", door) : Anon("*U3", wall) : Anon("*U4", door, "AcDbBlockRepETag")
        Dim list As New List(Of String) From {"Gate"}
        ' Names go after Gate in the given list: *U1 and *U4 link to Door, *D2 is left out though
        ' it links there too, and *U3 links to Wall.
        Assert.Equal({"Gate", "*U1", "*U4"}, New AcadBlock(door, dwg).AllLinkedUnnamedBlocks(list))
        Assert.Same(list, New AcadBlock(wall, dwg).AllLinkedUnnamedBlocks(list))
        Assert.Equal(3, list.Count)
    End Sub

    <Fact>
    Sub DynamicReferenceNamesDefinition()
        Dim refs = {Place(Anon("*U1", Dynamic("Door"))), Place(Anon("*U2", Define("Wall")))}
        Assert.Equal({"Door", "*U2"}, refs.Select(Function(r) New AcadBlockReference(r, dwg).EffectiveName()))
    End Sub

    <Fact>
    Sub DynPropsSetAsDoubleShortOrGiven()
        Dim ref As New AcadBlockReference(Place(Dynamic("Door")), dwg)
        ' Names match without case and the value takes the property's type: 2 becomes the Double
        ' 2.0, 4 the Short 4S, 7 stays Integer; with no value the current one is read, and an
        ' unknown name gives Nothing.
        Assert.Equal(Of Object)(2.0, ref.GetDynProp("width", 2))
        Assert.Equal(Of Object)(4S, ref.GetDynProp("COUNT", 4))
        Assert.Equal(Of Object)(7, ref.GetDynProp("Steps", 7))
        Assert.Equal(Of Object)(2.0, ref.GetDynProp("Width"))
        Assert.Null(ref.GetDynProp("Height", 1.0))
    End Sub

    <Fact>
    Sub AttributesFoundAndSet()
        Dim door = Place(Define("Door"))
        Dim atts = {Att(door, "NUMBER", "12"), Att(door, "NOTE1", "%<\AcVar Date>%"), Att(door, "NOTE2", "b")}
        Dim ref As New AcadBlockReference(door, dwg)
        Assert.Equal("12", ref.GetAttString("number"))
        ' note? matches NOTE1 and NOTE2, so both, the field one too, get done and their ids
        ' return, while NUMBER keeps 12.
        Assert.Equal({atts(1).ObjectId, atts(2).ObjectId}, ref.GetAtts("note?", "done"))
        Assert.Equal({"12", "done", "done"}, atts.Select(Function(a) a.TextString))
        Assert.Null(ref.GetAttString("SIZE"))
        Assert.Empty(ref.GetAtts("SIZE", "x"))
    End Sub

    <Fact>
    Sub TransformSkipsLockedAttributes()
        Dim door = Place(Define("Door"), x:=1)
        Dim free = Att(door, "A"), locked = Att(door, "B", , True)
        Call New AcadBlockReference(door, dwg).TransformBy(Matrix3d.Displacement(New Point3d(10, 0, 0)) * Matrix3d.Rotation(Math.PI / 2, origin) * Matrix3d.Scaling(2, origin))
        ' Traced: the door at (1,0,0) is scaled to (2,0,0), turned 90 degrees to (0,2,0), then
        ' moved to (10,2,0); the free attribute at 0,0,0 goes to (10,0,0), the locked one stays.
        Assert.Equal(New Point3d(10, 2, 0), door.Position)
        Assert.Equal(Math.PI / 2, door.Rotation, 9)
        Assert.Equal(2.0, door.ScaleFactors.Y)
        Assert.Equal(New Point3d(10, 0, 0), free.Position)
        Assert.Equal(origin, locked.Position)
    End Sub

    <Fact>
    Sub ExplodeIntoCurrentSpace()
        Dim door = Define("Door", New Line(origin, New Point3d(1, 0, 0)))
        Dim first = Place(door, x:=5), kept = Place(door)
        first.Rotation = Math.PI / 2 : first.ScaleFactors = New Scale3d(2, 2, 2)
        Dim line As Line = New AcadBlockReference(first, dwg).Explode().Single()
        ' BlockTransform takes the line's end (1,0,0) to (2,0,0) by scale, (0,2,0) by rotation and
        ' (5,2,0) by the x of 5; Explode with no argument also erases the reference.
        Assert.Equal(New Point3d(5, 2, 0), line.EndPoint)
        Assert.True(first.IsErased)
        Call New AcadBlockReference(kept, dwg).Explode(True)
        Assert.Equal(3, dwg.CurSpace(OpenMode.ForRead).Count())
    End Sub

    <Fact>
    Sub ExplodeToEntitiesGoesDeep()
        Dim door = Define("Door", New Line(origin, New Point3d(0, 1, 0)), New Hatch())
        Dim room = Define("Room", New Line(origin, origin), New Hatch())
        Place(door, room, 2) : Place(Define("Window"), room)
        Dim roomRef = Place(room, x:=10)
        Dim ids = Commons2.ExplodeBlockToEntities(roomRef, dwg, "win;do*")
        Dim ents = ids.Select(Function(id) dwg.Transaction.GetObject(id, OpenMode.ForRead)).ToList()
        ' Door matches do* and is taken apart, while Window stays a reference because win has no
        ' wildcard; the door line's end (0,1,0) moves by 2 in the room and 10 in the space to
        ' (12,1,0).
        Assert.Equal({"Line", "Hatch", "BlockReference", "Line", "Hatch"}, ents.Select(Function(e) e.GetType().Name))
        Assert.Equal(New Point3d(12, 1, 0), CType(ents(3), Line).EndPoint)
        Assert.True(roomRef.IsErased)
        Assert.Equal({ids(4), ids(1)}, dwg.CurSpace(OpenMode.ForRead).Take(2))
    End Sub
End Class
