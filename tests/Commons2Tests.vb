Imports App.Strings

Public Class Commons2Tests
    <Fact>
    Sub LicenceCheckStaysClosedWithoutTheKey()
        ' IsActivated is shared state, so it is cleared first and then given a wrong key, which
        ' must leave it closed. Every gated call below then refuses in its own way: the two
        ' EffectiveName calls raise error 2411, both ImportBlock overloads answer ObjectId.Null,
        ' and the filter and explode calls answer Nothing.
        Commons2.IsActivated = False
        Commons2.Activate("not the key")
        Dim dwg = NewDrawing()
        Dim space = dwg.CurSpace(OpenMode.ForWrite)
        Dim reference As New BlockReference(New Point3d(0, 0, 0), dwg.Database.CurrentSpaceId)
        space.AppendEntity(reference)
        ' EffectiveName is wrapped in a Sub so that ErrorNumber can catch the raised error and
        ' read its number from Err.
        Assert.Equal(2411, ErrorNumber(Sub() Call New AcadBlock(space, dwg).EffectiveName()))
        Assert.Equal(2411, ErrorNumber(Sub() Call New AcadBlockReference(reference, dwg).EffectiveName()))
        Assert.Equal(ObjectId.Null, Commons2.ImportBlock("*Model_Space", dwg.Database, dwg.Database, False))
        Assert.Equal(ObjectId.Null, Commons2.ImportBlock("missing.dwg", dwg.Database, False, False, False))
        Assert.Null(Commons2.CreateSelectBlockFilter("*", {}, dwg))
        Assert.Null(Commons2.ExplodeBlockToEntities(reference, dwg))
    End Sub

    <Fact>
    Sub SheetSetPathIsSetReadAndReplaced()
        Dim data = NewDrawing().Database
        ' On a drawing with no stored path, setting one answers Nothing because there is no
        ' earlier value. A later set answers the path it replaces, so the getter doubles as a
        ' swap.
        Assert.Null(Commons2.GetAssociatedSheetSetPath(data, "C:/Sets/Plant.dst"))
        Assert.Equal("C:/Sets/Plant.dst", Commons2.GetAssociatedSheetSetPath(data))
        Assert.Equal("C:/Sets/Plant.dst", Commons2.GetAssociatedSheetSetPath(data, "C:/Sets/Yard.dst"))
        ' The Lisp entry ignores its argument and reads the active document, which NewDrawing made
        ' this one. It therefore sees the second path as a Text value.
        Dim result = Commons2.lispGetAssSheetSetPath(Nothing)
        Assert.Equal(CShort(LispDataType.Text), result.TypeCode)
        Assert.Equal("C:/Sets/Yard.dst", CStr(result.Value))
    End Sub

    <Fact>
    Sub MissingDictionaryAndMissingRecordAnswerDifferently()
        Dim dwg = NewDrawing()
        ' A fresh drawing lacks the dictionary and answers a cached string, still Text to Lisp.
        ' Adding an empty dictionary under the key leaves the record missing, which answers
        ' Nothing and reaches Lisp as Nil.
        Assert.Equal(StringTable.CachedString11(), Commons2.GetAssociatedSheetSetPath(dwg.Database))
        Assert.Equal(CShort(LispDataType.Text), Commons2.lispGetAssSheetSetPath(Nothing).TypeCode)
        Dim named As DBDictionary = dwg.Transaction.GetObject(dwg.Database.NamedObjectsDictionaryId, OpenMode.ForWrite)
        named.SetAt(StringTable.CachedString12(), New DBDictionary())
        Assert.Null(Commons2.GetAssociatedSheetSetPath(dwg.Database))
        Assert.Equal(CShort(LispDataType.Nil), Commons2.lispGetAssSheetSetPath(Nothing).TypeCode)
    End Sub

    <Fact>
    Sub HandentFindsObjectsByHandle()
        Dim dwg = NewDrawing()
        Dim line As New Line(New Point3d(0, 0, 0), New Point3d(1, 1, 0))
        dwg.CurSpace(OpenMode.ForWrite).AppendEntity(line)
        ' The string overload answers the object itself, and the Handle overload answers its
        ' ObjectId. An unknown handle gives Nothing or ObjectId.Null instead of throwing.
        Assert.Same(line, Commons2.Handent(line.Handle.ToString(), dwg))
        Assert.Equal(line.ObjectId, Commons2.Handent(line.Handle, dwg))
        Assert.Null(Commons2.Handent("FFFF", dwg))
        Assert.Equal(ObjectId.Null, Commons2.Handent(New Handle(&HFFFF), dwg))
    End Sub

    <Fact>
    Sub VariablesThatWereSetGoBack()
        ' A value of the wrong type and an unknown name must both pass without throwing and leave
        ' the variables as they were. ReSetVars then puts back the values held before the first
        ' SetVar, which here are the template's 4133 and "0".
        Commons2.SetVar("OSMODE", 0S)
        Commons2.SetVar("CLAYER", "Walls")
        Commons2.SetVar("OSMODE", "wrong type")
        Commons2.SetVar("NOSUCHVARIABLE", 1S)
        Assert.Equal(Of Object)(0S, Application.GetSystemVariable("OSMODE"))
        Assert.Equal(Of Object)("Walls", Application.GetSystemVariable("CLAYER"))
        Commons2.ReSetVars()
        Assert.Equal(Of Object)(4133S, Application.GetSystemVariable("OSMODE"))
        Assert.Equal(Of Object)("0", Application.GetSystemVariable("CLAYER"))
    End Sub
End Class
