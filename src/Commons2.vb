' Shared AutoCAD helpers for commands and AutoLISP: storing a path in an Xrecord under the named
' objects dictionary, building and running block-reference selection filters, resolving hex
' handles, saving and restoring system variables, converting points between UCS and WCS, importing
' block definitions from a database or drawing file, and exploding block references, optionally
' recursively. Database work runs either in the transaction of a passed AcadDrawing or in a
' transaction the method starts and commits itself. Filter building, block import and exploding
' return Nothing until Activate has set the shared IsActivated flag. ReSetVars undoes every SetVar
' recorded since the previous ReSetVars, using two parallel shared lists.
Imports System.IO
Imports System.Runtime.InteropServices
Imports Autodesk.AutoCAD.Runtime
Imports Autodesk.AutoCAD.ApplicationServices
Imports Autodesk.AutoCAD.ApplicationServices.Core
Imports Autodesk.AutoCAD.DatabaseServices
Imports Autodesk.AutoCAD.EditorInput
Imports Autodesk.AutoCAD.Geometry
Imports App.Strings

Public Class Commons2

  ''' <summary>
  ''' Parallel lists: the value at index i is what the variable named at index i held before SetVar
  ''' changed it. Both are Nothing until the first successful SetVar and again after ReSetVars.
  ''' </summary>
  Private Shared _SysVarNames As List(Of String)
  Private Shared _SysVarValues As List(Of Object)

  ''' <summary>
  ''' Set only by Activate; nothing in this class clears it, so once set it stays set for the
  ''' process.
  ''' </summary>
  Friend Shared IsActivated As Boolean

  ''' <summary>
  ''' A password that does not match leaves the flag as it was rather than clearing it.
  ''' </summary>
  Public Shared Sub Activate(Password As String)
    If Password = StringTable.CachedString10() Then IsActivated = True
  End Sub
  ''' <summary>
  ''' AutoLISP entry point: the first argument, if present, becomes setnewpath; with no arguments
  ''' the exception is swallowed and setnewpath stays Nothing, so the call only reads. A Nothing
  ''' result is returned to LISP as nil.
  ''' </summary>
  <LispFunction("l+GetAssociatedSheetSetPath")>
  Public Shared Function lispGetAssSheetSetPath(args As ResultBuffer) As TypedValue
    Dim setnewpath As String = Nothing
    Try
      setnewpath = args.AsArray()(0).Value.ToString
    Catch
    End Try
    Dim path As String = GetAssociatedSheetSetPath(Application.DocumentManager.MdiActiveDocument.Database, setnewpath)
    If path Is Nothing Then
      Return New TypedValue(LispDataType.Nil)
    Else
      Return New TypedValue(LispDataType.Text, path)
    End If
  End Function
  ''' <summary>
  ''' Reads, and optionally replaces, the type-1 text stored in an Xrecord inside a sub-dictionary
  ''' of the named objects dictionary, returning the previous text.
  ''' </summary>
  Public Shared Function GetAssociatedSheetSetPath(data As Database, Optional setnewpath As String = Nothing) As String
    If data.NamedObjectsDictionaryId = ObjectId.Null Then
      Return StringTable.CachedString11()
    Else
      Dim trans As Transaction = data.TransactionManager.StartTransaction()
      Dim dictName As String = StringTable.CachedString12()
      ' setnewpath may carry its own dictionary name: if the separator first appears at index 3,
      ' the first three characters name the dictionary and the text after the separator becomes
      ' the path to store.
      If setnewpath <> StringTable.CachedString11() Then
        Dim pos As Integer = setnewpath.IndexOf(StringTable.CachedString13())
        ' A separator at index 0 is not treated as a split, so the default dictionary name is kept
        ' and the whole text is the path.
        If pos > 0 Then
          dictName = setnewpath.Substring(0, pos)
          setnewpath = setnewpath.Substring(pos + 1)
          If setnewpath = StringTable.CachedString11() Then
            setnewpath = Nothing
          End If
        End If
      End If
      Using trans
        With trans
          Dim dic As DBDictionary = .GetObject(data.NamedObjectsDictionaryId, OpenMode.ForRead)
          Dim partnerId As ObjectId
          Try
            ' GetAt throws when the key is absent; the exception is swallowed, leaving partnerId
            ' as ObjectId.Null.
            partnerId = dic.GetAt(dictName)
          Catch ex As Autodesk.AutoCAD.Runtime.Exception
          End Try
          ' The dictionary and Xrecord are created only when a path is being written; a read of a
          ' missing entry returns early without changing the drawing.
          If partnerId = ObjectId.Null Then
            If setnewpath IsNot Nothing Then
              dic.UpgradeOpen()
              Dim partner As New DBDictionary()
              partnerId = dic.SetAt(dictName, partner)
              trans.AddNewlyCreatedDBObject(partner, True)
            Else
              Return StringTable.CachedString11()
            End If
          End If
          Dim partnerDic As DBDictionary = TryCast(.GetObject(partnerId, OpenMode.ForRead), DBDictionary)
          Dim xrecId As ObjectId
          Try
            xrecId = partnerDic.GetAt(StringTable.CachedString14())
          Catch
          End Try
          If xrecId = ObjectId.Null Then
            If setnewpath IsNot Nothing Then
              Dim xrec As New Xrecord()
              partnerDic.UpgradeOpen()
              xrecId = partnerDic.SetAt(StringTable.CachedString14(), xrec)
              trans.AddNewlyCreatedDBObject(xrec, True)
            Else
              ' A missing Xrecord returns Nothing, whereas a missing dictionary returned the
              ' cached string above.
              Return Nothing
            End If
          End If
          Dim xrecord As Xrecord = TryCast(.GetObject(xrecId, OpenMode.ForRead), Xrecord)
          Dim newdata As New ResultBuffer
          Dim olddata As String = Nothing
          ' The new path goes first in the rebuilt buffer; every non-text value from the old data
          ' is copied after it, so only type-1 entries are replaced.
          If setnewpath IsNot Nothing Then
            newdata.Add(New TypedValue(1, setnewpath))
          End If
          If xrecord.Data IsNot Nothing Then
            For Each t As TypedValue In xrecord.Data
              If t.TypeCode = 1 Then
                olddata = t.Value.ToString
                ' When only reading, the first type-1 value is the result; when writing, the loop
                ' continues so all other values are copied, and olddata ends as the last type-1
                ' value.
                If setnewpath Is Nothing Then
                  Exit For
                End If
              Else
                newdata.Add(t)
              End If
            Next
          End If
          ' Data is written and the transaction committed only when setnewpath differs from the
          ' cached string; otherwise the Using block disposes the transaction uncommitted.
          If setnewpath <> StringTable.CachedString11() Then
            xrecord.UpgradeOpen()
            xrecord.Data = newdata
            trans.Commit()
          End If
          Return olddata
        End With
      End Using
    End If
  End Function

  ''' <summary>
  ''' Appends one filter group to arTypeValues for blocks whose name matches the wildcard bname,
  ''' including the unnamed block names gathered from every matching definition; because the array
  ''' is ByRef the caller's array is resized too.
  ''' </summary>
  Public Shared Function CreateSelectBlockFilter(bname As String, ByRef arTypeValues() As TypedValue, mDwg As AcadDrawing) As TypedValue()
    If Not IsActivated Then Return Nothing
    Dim obj As ObjectId
    Dim abr As AcadBlock
    Dim listBlNamesInGrRef As New List(Of String)
    For Each obj In mDwg.Blocks(OpenMode.ForRead)
      abr = New AcadBlock(mDwg.Transaction.GetObject(obj, OpenMode.ForRead), mDwg)
      ' Both sides are uppercased, so the Like wildcard match ignores case.
      If abr.Block.Name.ToUpper Like bname.ToUpper Then
        listBlNamesInGrRef = abr.AllLinkedUnnamedBlocks(listBlNamesInGrRef)
      End If
    Next
    Dim i As Integer = arTypeValues.Length
    ' The array grows by the linked-name count plus six: with an empty array and two linked names
    ' the new length is 8, indices 0 to 3 holding the opening entries, 4 and 5 the names, 6 and 7
    ' the closing operators.
    ReDim Preserve arTypeValues(i - 1 + listBlNamesInGrRef.Count + 6)
    arTypeValues.SetValue(New TypedValue(-4, StringTable.CachedString15()), i)
    arTypeValues.SetValue(New TypedValue(DxfCode.Start, StringTable.CachedString16()), i + 1)
    arTypeValues.SetValue(New TypedValue(-4, StringTable.CachedString17()), i + 2)
    arTypeValues.SetValue(New TypedValue(DxfCode.BlockName, bname), i + 3)
    i += 3
    For Each blName As String In listBlNamesInGrRef
      i += 1
      ' Each linked unnamed block name is added with the cached prefix in front of it.
      arTypeValues.SetValue(New TypedValue(DxfCode.BlockName, StringTable.CachedString18() & blName), i)
    Next
    i += 1
    arTypeValues.SetValue(New TypedValue(-4, StringTable.CachedString19()), i)
    arTypeValues.SetValue(New TypedValue(-4, StringTable.CachedString20()), i + 1)
    Return arTypeValues
  End Function
  Public Shared Function SelectBlockRefs(mDwg As AcadDrawing, prompt As String, includedlockedlayers As Boolean, ParamArray bnamewildcards() As String) As SelectionSet
    ' Starts as an empty array; with several wildcards the per-name groups are wrapped in one
    ' outer operator pair, while a single wildcard gets no wrapper.
    Dim arTypeValues(-1) As TypedValue
    If bnamewildcards.Length > 1 Then
      ReDim Preserve arTypeValues(0)
      arTypeValues(0) = New TypedValue(-4, StringTable.CachedString17())
    End If
    For Each s As String In bnamewildcards
      arTypeValues = CreateSelectBlockFilter(s, arTypeValues, mDwg)
    Next
    If bnamewildcards.Length > 1 Then
      Dim n As Integer = arTypeValues.Length
      ReDim Preserve arTypeValues(n)
      arTypeValues(n) = New TypedValue(-4, StringTable.CachedString19())
    End If
    Dim filterList As New SelectionFilter(arTypeValues)
    Dim acOptions As New PromptSelectionOptions
    acOptions.MessageForAdding = prompt
    acOptions.RejectObjectsOnLockedLayers = Not includedlockedlayers
    ' A cancelled or empty selection returns Nothing rather than an empty set.
    Dim promptSelRes As PromptSelectionResult = Commons1.ThisEditor().GetSelection(acOptions, filterList)
    If promptSelRes.Status = PromptStatus.OK Then
      Return promptSelRes.Value
    Else
      Return Nothing
    End If
  End Function
  ''' <summary>
  ''' Returns Nothing when the handle has no object in the database or the object cannot be opened.
  ''' </summary>
  Public Shared Function Handent(handleText As String, Adwg As AcadDrawing) As DBObject
    ' Parsed as hexadecimal, so "1F" gives 31; this parse is outside the Try, so malformed text
    ' throws instead of returning Nothing.
    Dim handleValue As Int64 = Convert.ToInt64(handleText, 16)
    Dim objHandle As Handle = New Handle(handleValue)
    Dim objId As ObjectId
    Try
      objId = Adwg.Database.GetObjectId(False, objHandle, 0)
      Return Adwg.Transaction.GetObject(objId, OpenMode.ForRead)
    Catch ex As System.Exception
      Return Nothing
    End Try
  End Function
  ''' <summary>
  ''' On failure Nothing converts to the default ObjectId, which is ObjectId.Null.
  ''' </summary>
  Public Shared Function Handent(handle As Handle, Adwg As AcadDrawing) As ObjectId
    Try
      Return Adwg.Database.GetObjectId(False, handle, 0)
    Catch ex As System.Exception
      Return Nothing
    End Try
  End Function
  ''' <summary>
  ''' The old value is read before setting, and the pair is recorded only after SetSystemVariable
  ''' succeeds, so an unknown name or rejected value is silently skipped and never restored.
  ''' </summary>
  Public Shared Sub SetVar(Varname As String, PreferValue As Object)
    Try
      Dim pSysVarValue = Application.GetSystemVariable(Varname)
      Application.SetSystemVariable(Varname, PreferValue)
      If _SysVarNames Is Nothing Then
        _SysVarNames = New List(Of String)
        _SysVarValues = New List(Of Object)
      End If
      ' A variable set twice is recorded twice. ReSetVars restores in reverse order, so the value
      ' left is the one captured by the first call.
      _SysVarNames.Add(Varname)
      _SysVarValues.Add(pSysVarValue)
    Catch
    End Try
  End Sub
  Public Shared Sub ReSetVars()
    If _SysVarNames IsNot Nothing Then
      ' Restores newest first; a failure on one variable does not stop the others.
      For i As Integer = _SysVarNames.Count - 1 To 0 Step -1
        Try
          Application.SetSystemVariable(_SysVarNames(i), _SysVarValues(i))
        Catch
        End Try
      Next
      ' Clearing the lists makes a second ReSetVars do nothing and lets the next SetVar start a
      ' fresh record.
      _SysVarNames = Nothing
      _SysVarValues = Nothing
    End If
  End Sub

  ''' <summary>
  ''' CurrentUserCoordinateSystem is the UCS-to-WCS matrix, so applying it maps a UCS point to WCS.
  ''' </summary>
  Public Shared Function ToWCS(po As Point3d) As Point3d
    Dim acEditor As Editor = Commons1.ThisEditor()
    Dim ucs2wcs As Matrix3d = acEditor.CurrentUserCoordinateSystem
    Return po.TransformBy(ucs2wcs) 'return by default the wcs!
  End Function
  Public Shared Function ToUCS(po As Point3d) As Point3d
    ' The inverse matrix maps WCS back to the current UCS.
    Dim wcs2ucs As Matrix3d = Commons1.ThisEditor().CurrentUserCoordinateSystem.Inverse
    Return po.TransformBy(wcs2ucs) ' return by definition the UCS!
  End Function
  ''' <summary>
  ''' Returns a new list; the input list is left unchanged.
  ''' </summary>
  Public Shared Function ToWCS(poList As List(Of Point3d)) As List(Of Point3d)
    Dim new_poList As New List(Of Point3d)
    For Each Po As Point3d In poList
      new_poList.Add(ToWCS(Po))
    Next
    Return new_poList
  End Function
  Public Shared Function ToUCS(poList As List(Of Point3d)) As List(Of Point3d)
    Dim new_poList As New List(Of Point3d)
    For Each Po As Point3d In poList
      new_poList.Add(ToUCS(Po))
    Next
    Return new_poList
  End Function
  ''' <summary>
  ''' Prompts for a point, returning Nothing when the user cancels or presses Enter, since AllowNone
  ''' accepts an empty reply.
  ''' </summary>
  Public Shared Function GetPointQuick(msg As String, Optional toWCS As Boolean = False, Optional flatten As Boolean = False, Optional basePo As Point3d? = Nothing) As Point3d?
    Dim pPOptions As New PromptPointOptions(msg)
    pPOptions.AllowNone = True
    ' With toWCS the caller's base point is treated as WCS and converted to UCS, the system the
    ' prompt's base point is given in.
    If basePo IsNot Nothing Then
      If toWCS Then
        pPOptions.BasePoint = ToUCS(basePo.Value)
      Else
        pPOptions.BasePoint = basePo.Value
      End If
      pPOptions.UseBasePoint = True
    End If
    Dim Res As PromptPointResult = Commons1.ThisEditor().GetPoint(pPOptions)
    If Res.Status = PromptStatus.OK Then
      Dim RetPo As Point3d = Res.Value
      If toWCS Then RetPo = Commons2.ToWCS(RetPo)
      ' Flattening happens after the WCS conversion, so Z is zeroed in the returned system.
      If flatten Then RetPo = New Point3d(RetPo.X, RetPo.Y, 0)
      Return RetPo
    Else
      Return Nothing
    End If
  End Function
  ''' <summary>
  ''' Returns blockID or existing BlockId or Null
  ''' </summary>
  Public Shared Function ImportBlock(BlockName As String, SourceData As Database, DestinationData As Database, NoOverride As Boolean, Optional UpdateAllBlockReferences As Boolean = False) As ObjectId
    ' Copies a block definition from SourceData into DestinationData, replacing a same-named
    ' definition unless NoOverride is set.
    If Not IsActivated Then Return Nothing
    Using Tr2 As Transaction = Commons1.NewTrans(DestinationData)
      Dim Bt2 As BlockTable = New AcadDrawing(DestinationData, Tr2).Blocks(OpenMode.ForRead)
      If Bt2.Has(BlockName) And NoOverride Then Return Bt2(BlockName)
      '.....continue Overriding or insert not existing...............
      Dim db As Database = Nothing
      Dim BlIDs As New ObjectId
      Using Tr As Transaction = Commons1.NewTrans(SourceData)
        Dim Bt As BlockTable = CType(Tr.GetObject(SourceData.BlockTableId, OpenMode.ForRead), BlockTable)
        Try
          Dim rtnId As ObjectId = Bt(BlockName)
          ' Wblock writes the source block into a new side database, which Insert then brings in
          ' under BlockName.
          db = SourceData.Wblock(rtnId)
          Dim Btr As BlockTableRecord = CType(Tr.GetObject(rtnId, OpenMode.ForWrite), BlockTableRecord)
          db.Insunits = Btr.Units
          ' With preserveSourceDatabase True the side database stays usable, so its Insunits and
          ' AnnotativeDwg can still be read below.
          BlIDs = DestinationData.Insert(BlockName, db, True)
          Btr = CType(Tr2.GetObject(BlIDs, OpenMode.ForWrite), BlockTableRecord)
          Btr.Units = db.Insunits
          If db.AnnotativeDwg Then
            Btr.Annotative = AnnotativeStates.True
          Else
            Btr.Annotative = AnnotativeStates.False
          End If
          If UpdateAllBlockReferences Then Commons2.UpdateAllBlockReferences(DestinationData, BlIDs)
        Catch ex As System.Exception
          ' Any failure, including a name missing in SourceData, is rethrown as an AutoCAD
          ' InvalidInput exception carrying the original message.
          Throw New Autodesk.AutoCAD.Runtime.Exception(ErrorStatus.InvalidInput, StringTable.CachedString21() & ex.Message)
        Finally
          If db IsNot Nothing Then db.Dispose()
        End Try
      End Using
      ' The destination transaction is committed only after the source transaction has ended
      ' without throwing.
      Tr2.Commit()
      Return BlIDs
    End Using
  End Function
  Public Shared Function ImportBlock(BlockDwgPath As String, DestData As Database, NoOverride As Boolean, Optional UpdateAllBlockReferences As Boolean = False) As ObjectId
    ' Forwards to the overload below with renaming of a same-named block inside the file switched
    ' off.
    Return ImportBlock(BlockDwgPath, DestData, NoOverride, UpdateAllBlockReferences, False)
  End Function
  ''' <summary>
  ''' Inserts a drawing file as a block named after the file without its extension, so a path ending
  ''' in Door.dwg gives the block Door.
  ''' </summary>
  Public Shared Function ImportBlock(BlockDwgPath As String, DestData As Database, NoOverride As Boolean, Optional UpdateAllBlockReferences As Boolean = False, Optional RenameIfDwgHasBlockOfSimilarName As Boolean = False) As ObjectId
    If Not IsActivated Then Return Nothing
    Dim Tr As Transaction = Commons1.NewTrans(DestData)
    Dim DestAdwg As New AcadDrawing(DestData, Tr)
    Using Tr
      Dim BlName As String = System.IO.Path.GetFileNameWithoutExtension(BlockDwgPath)
      Dim Bt As Autodesk.AutoCAD.DatabaseServices.BlockTable = DestAdwg.Blocks(OpenMode.ForWrite)
      Dim hostDB As Autodesk.AutoCAD.DatabaseServices.Database = Nothing
      Dim newBtrID As ObjectId
      ' Work is done when the block is absent or overriding is allowed; otherwise the existing
      ' definition's id is returned.
      If Not Bt.Has(BlName) Or Not NoOverride Then
        If Bt.Has(BlName) Then newBtrID = Bt(BlName) 'Old block ID will change
        If Not FileIO.FileSystem.FileExists(BlockDwgPath) Then Throw New System.Exception(StringTable.CachedString22() + BlockDwgPath)
        Dim doc As Autodesk.AutoCAD.ApplicationServices.Document = Nothing
        Dim docLock As Autodesk.AutoCAD.ApplicationServices.DocumentLock = Nothing
        Try
          ' The helper may also return an open document through doc; in that case its database is
          ' locked rather than disposed afterwards.
          hostDB = Commons1.OpenDwgAsHiddenDatabase(BlockDwgPath, doc)
        Catch ex As System.Exception
          Throw New System.Exception(StringTable.CachedString23() + BlockDwgPath + StringTable.CachedString24())
        End Try
        If doc IsNot Nothing Then
          docLock = doc.LockDocument()
        End If
        ' The side database is disposed, or the document's lock released, however the insert ends.
        Try
          ' Throws for a file name that is not a valid symbol name, before anything is inserted.
          Autodesk.AutoCAD.DatabaseServices.SymbolUtilityServices.ValidateSymbolName(BlName, False)
          Using Tr2 As Transaction = hostDB.TransactionManager.StartTransaction
            Dim BtSource As Autodesk.AutoCAD.DatabaseServices.BlockTable = Tr2.GetObject(hostDB.BlockTableId, OpenMode.ForRead)
            ' A block inside the file that already has the file's name is renamed with the cached
            ' separator and a counter starting at 2, trying Door plus 2, then 3, until a free name
            ' is found; without renaming the import fails.
            If BtSource.Has(BlName) Then
              If RenameIfDwgHasBlockOfSimilarName Then
                Dim i As Integer = 1
                Dim Obj As ObjectId = BtSource(BlName)
                Dim BtrSource As BlockTableRecord = Tr2.GetObject(Obj, OpenMode.ForWrite)
                Dim newName As String
                Do
                  i += 1
                  newName = BlName & StringTable.CachedString25() & i.ToString
                Loop While BtSource.Has(newName)
                BtrSource.Name = newName
              Else
                Throw New System.Exception(StringTable.CachedString26() & BlName)
              End If
            End If
            Try
              ' Insert replaces any existing definition of this name, which is why the id captured
              ' above is overwritten.
              newBtrID = DestData.Insert(BlName, hostDB, True) 'note that the ID of old Btr has changed
              Dim Btr As BlockTableRecord = Tr.GetObject(newBtrID, OpenMode.ForWrite)
              Btr.Units = hostDB.Insunits
              If hostDB.AnnotativeDwg Then
                Btr.Annotative = AnnotativeStates.True
              Else
                Btr.Annotative = AnnotativeStates.False
              End If
            Catch ex As Autodesk.AutoCAD.Runtime.Exception
              Throw New System.Exception(StringTable.CachedString27() + BlName)
            End Try
          End Using
        Finally
          ' A database opened only in memory is disposed; one belonging to an open document is
          ' left open and only its lock released.
          If doc Is Nothing Then
            hostDB.Dispose()
          Else
            docLock.Dispose()
          End If
        End Try
        ' References are refreshed after the side database is released, in a separate committed
        ' transaction.
        If UpdateAllBlockReferences Then Commons2.UpdateAllBlockReferences(DestData, newBtrID)
      Else 'Bt.Has(BlName) = True
        newBtrID = Bt(BlName) : End If
      Tr.Commit()
      Return newBtrID
    End Using
  End Function
  ''' <summary>
  ''' Marks every reference to the definition, including references nested inside other blocks, as
  ''' graphically modified so it is redrawn with the current definition.
  ''' </summary>
  Public Shared Sub UpdateAllBlockReferences(Data As Database, BlockID As ObjectId)
    Using Tr As Transaction = Commons1.NewTrans(Data)
      Dim BtrSource As BlockTableRecord = Tr.GetObject(BlockID, OpenMode.ForRead)
      Dim IdColl As ObjectIdCollection = BtrSource.GetBlockReferenceIds(False, True)
      For Each Id As ObjectId In IdColl
        ' Opens references on locked layers as well, so none is skipped.
        Dim Bre As BlockReference = Tr.GetObject(Id, OpenMode.ForWrite, False, True)
        Bre.RecordGraphicsModified(True)
      Next
      Tr.Commit()
    End Using
  End Sub

  ''' <summary>
  ''' Explodes bref into its owner space, erases it, and returns the ids of the visible new
  ''' entities; nested references whose effective name matches one of the semicolon-separated
  ''' wildcards are exploded recursively instead of being returned.
  ''' </summary>
  Public Shared Function ExplodeBlockToEntities(bref As BlockReference, mDwg As AcadDrawing, Optional wildcardfordeepX As String = "") As List(Of ObjectId)
    If Not IsActivated Then Return Nothing
    ' BlockId is the owner space of the reference, the record the exploded entities are appended
    ' to.
    Dim bt As BlockTableRecord = mDwg.Transaction.GetObject(bref.BlockId, OpenMode.ForRead)
    Dim id As Autodesk.AutoCAD.DatabaseServices.ObjectId
    Dim colID As Autodesk.AutoCAD.DatabaseServices.ObjectId
    Dim BTRObjCount As Long
    For Each id In bt
      BTRObjCount += 1
    Next

    wildcardfordeepX = wildcardfordeepX.ToUpper
    ' "DOOR*;WIN?" gives two patterns, each matched with Like against the uppercased effective
    ' name.
    Dim wildcardfordeepXstrings() As String = wildcardfordeepX.Split(";"c)

    ' After the counting loop id holds the last entity that existed before the explode; every
    ' entity after it in the record is new.
    colID = id
    bref.UpgradeOpen()
    Try
      bref.ExplodeToOwnerSpace()
    Catch ex As System.Exception
      ' When exploding to owner space fails, the fallback explodes to memory and appends only the
      ' visible pieces; if that fails too, both messages are reported.
      Try
        Dim explodedObjs As New DBObjectCollection
        bref.Explode(explodedObjs)
        bt.UpgradeOpen()
        For Each obj As DBObject In explodedObjs
          If CType(obj, Entity).Visible = True Then
            bt.AppendEntity(obj)
            mDwg.Transaction.AddNewlyCreatedDBObject(obj, True)
          End If
        Next
      Catch exx As System.Exception
        Throw New System.Exception(StringTable.CachedString28() & ex.Message & StringTable.CachedString29() & exx.Message)
      End Try
    End Try
    Dim ok As Boolean
    Dim newEntList As New List(Of ObjectId)
    Dim nestedBrList As New List(Of BlockReference)
    Dim objColl As New ObjectIdCollection
    For Each id In bt
      Dim ent As Entity
      ' ok becomes true only after colID has been passed, so entities that existed before the
      ' explode are skipped.
      If ok Then
        ent = mDwg.Transaction.GetObject(id, OpenMode.ForRead)
        If ent.Visible Then
          Dim hatch As Hatch = TryCast(ent, Hatch)
          If hatch IsNot Nothing Then objColl.Add(hatch.ObjectId)
        End If

        If ent.Visible Then
          If wildcardfordeepX <> StringTable.CachedString11() Then
            Dim bre As BlockReference = TryCast(ent, BlockReference)
            If bre IsNot Nothing Then
              Dim aBlRef As New AcadBlockReference(bre, mDwg)
              Dim effName As String = aBlRef.EffectiveName()
              Dim IsOK As Boolean = False
              For Each s As String In wildcardfordeepXstrings
                If effName.ToUpper Like s Then
                  IsOK = True
                  Exit For
                End If
              Next
              If IsOK Then nestedBrList.Add(bre) Else newEntList.Add(id)
            Else
              newEntList.Add(id)
            End If
          Else
            newEntList.Add(id)
          End If
        End If
      End If
      If id = colID Then ok = True
    Next
    ' Hatches produced by this explosion are moved to the bottom of the owner's draw order so they
    ' draw beneath the other new entities.
    If objColl.Count > 0 Then
      Dim drawOrdTab As Autodesk.AutoCAD.DatabaseServices.DrawOrderTable = mDwg.Transaction.GetObject(bt.DrawOrderTableId, OpenMode.ForWrite)
      drawOrdTab.MoveToBottom(objColl)
      drawOrdTab.DowngradeOpen()
    End If
    Try
      ' A failure to erase the original reference is ignored; the new entities stay in place.
      bref.Erase()
    Catch
    End Try
    For Each br As BlockReference In nestedBrList
      ' Nested results are appended after this level's entities, and the already uppercased
      ' wildcard string is passed down unchanged.
      Dim newRes As List(Of ObjectId) = ExplodeBlockToEntities(br, mDwg, wildcardfordeepX)
      newEntList.AddRange(newRes)
    Next

    Return newEntList
  End Function
End Class
