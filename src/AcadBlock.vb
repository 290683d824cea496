Imports System.Collections.Generic
Imports Autodesk.AutoCAD.Geometry
Imports Autodesk.AutoCAD.ApplicationServices.Core.Application
Imports Autodesk.AutoCAD.DatabaseServices
Imports System.IO
Public Class AcadBlock
    '---------------------------------------------------------------
    ' Main constructor
    Sub New(ByVal iniBlock As BlockTableRecord, ByVal iniDwg As AcadDrawing)
        ' Construction stops with error 2411 unless IsActivated is true, so every instance
        ' belongs to an activated library.
        If IsActivated = False Then Err.Raise(2411, , My.Resources.AcadLibraryClosed) : Exit Sub
        Block = iniBlock
        '---------------------------------------------------
        ' Store Drawing Property
        Drawing = iniDwg
        ' Store transaction object reference
        Transaction = iniDwg.Transaction
    End Sub

    ' Get EffectiveName of Anonymous Dynamic blocks i.e. the name shown on their contextual tab in the ribbon
    Public Function EffectiveName() As String
        ' Only anonymous blocks are looked up in XData. Named blocks, and anonymous blocks
        ' with no XData, return their own name.
        If Block.IsAnonymous Then
            Dim res As ResultBuffer = Nothing
            Dim bFound As Boolean
            Dim nTypeCode As Integer
            Dim hHandle As Handle
            res = Block.XData
            If res Is Nothing Then
                Return Block.Name
            Else
                ' The XData is one flat list in which each 1001 entry (application name)
                ' starts a new group. bFound marks whether the current group belongs to one of
                ' the two resource application names.
                For Each element As TypedValue In res
                    nTypeCode = element.TypeCode
                    ' bFound is reset at every 1001 entry, so a 1005 handle counts only inside
                    ' the group of a matching application.
                    If nTypeCode = 1001 Then
                        If element.Value = My.Resources.AcadLibXAppName OrElse element.Value = My.Resources.AcadLibOXXAppName Then
                            bFound = True
                        Else
                            bFound = False
                        End If
                    End If
                    ' The first handle resource after the Data application
                    If bFound And nTypeCode = 1005 Then
                        hHandle = New Handle(My.Resources.AcadLibLargeHandValue & element.Value)
                        Dim owner As ObjectId
                        Try
                            owner = Handent(hHandle, Drawing)
                            ' The cast fails for any object that is not a block definition.
                            ' Then the scan stops and the anonymous name is returned at the
                            ' end.
                            Return CType(Transaction.GetObject(owner, OpenMode.ForRead), BlockTableRecord).Name
                        Catch ex As Exception
                            Exit For
                        End Try
                    End If
                Next
            End If
        End If
        Return Block.Name
    End Function
    ' Get all other Dynamic blocks effectively bound to this block
    Public Function AllLinkedUnnamedBlocks(Optional ByVal res As List(Of String) = Nothing) As List(Of String)
        ' For a non-dynamic block the argument comes back unchanged, so a call without a list
        ' returns Nothing.
        If Block.IsDynamicBlock = False Then Return res
        ' Names are appended to a list passed in by the caller. Nothing checks for duplicates,
        ' so reusing a list across calls can repeat names.
        If res Is Nothing Then res = New List(Of String)
        Dim curId As ObjectId
        Dim curBlock As BlockTableRecord
        Dim curName As String
        For Each curId In Drawing.Blocks(OpenMode.ForRead)
            ' Skips this block so it is never listed as linked to itself.
            If curId <> Block.ObjectId Then
                curBlock = Transaction.GetObject(curId, OpenMode.ForRead)
                If curBlock.IsAnonymous Then
                    curName = curBlock.Name
                    ' Guards Substring(0, 2) against one-character names.
                    If curName.Length <> 1 Then
                        If curName.Substring(0, 2) = My.Resources.AcadLibUnnBlkBaseName Then
                            ' A match means the anonymous block's effective name equals this
                            ' block's own name, so call this on the named dynamic definition.
                            If New AcadBlock(curBlock, Drawing).EffectiveName = Block.Name Then
                                res.Add(curName)
                            End If
                        End If
                    End If
                End If
            End If
        Next
        Return res
    End Function

    Public ReadOnly Property Drawing As AcadDrawing
    Public ReadOnly Property Database() As Database
        Get
            Return Block.Database
        End Get
    End Property
    ''' <summary>
    ''' Taken from the drawing at construction, and every GetObject here goes through it.
    ''' Objects returned by this class belong to that transaction.
    ''' </summary>
    Public ReadOnly Property Transaction() As Transaction
    ' PLEASE DON'T USE THIS PROPERTY IF IT ISN'T DEFINED IN ANOTHER WAY
    Public Property Block() As BlockTableRecord
    '--------------------------------------------------------------------------
    '--------------------------------------------------------------------------
    '   Funzione InsertBlock
    '--------------------------------------------------------------------------
    '   serve ad inserire un altro blocco all'interno del blocco corrente
    '--------------------------------------------------------------------------

    ' This will insert a block, importing it if necessary
    Public Function InsertBlock(insP() As Double, _
                                ByVal BlockName As String, _
                                ByVal xScale As Double, _
                                ByVal yScale As Double, _
                                ByVal zScale As Double, _
                                ByVal rotation As Double, _
                                Optional ByVal RenameIfDwgHasBlockOfSimilarName As Boolean = False) As ObjectId
        ' The working database is switched to the target drawing for the whole insertion. Both
        ' the success path and the Catch set it back, and any new exit must do the same.
        Dim DwgDB As Database        ' the working database
        DwgDB = HostApplicationServices.WorkingDatabase
        ' set the working database to be destination dwg database
        HostApplicationServices.WorkingDatabase = Drawing.Database
        Try
            ' Variables destinate alle transazioni AutoCAD
            ' creo il riferimento al blocco                          
            Dim acBlkRef As BlockReference
            ' Get a reference to the blocks table
            Dim acBlkTbl As BlockTable = Drawing.Blocks(OpenMode.ForWrite)
            Dim blockDefId As ObjectId
            Dim FileName As String
            ' Lookup order: the exact name, then the name without path and extension (for
            ' example "Door.dwg" becomes "Door"), then an import from the file.
            If acBlkTbl.Has(BlockName) = False Then
                ' Put in a variable the filename in order not to loose it if we change its value
                FileName = BlockName
                ' Try to see if it' an already imported block in this dwg
                ' The block table contains the file that was imported without its extension
                ' clearly we have to truncate the file extension to have this name
                BlockName = System.IO.Path.GetFileNameWithoutExtension(FileName)
                If acBlkTbl.Has(BlockName) = False Then
                    ' We need to import this block in the target dwg
                    blockDefId = ImportBlock(FileName, Database, True, False, RenameIfDwgHasBlockOfSimilarName)
                Else
                    ' Block yet imported, get the objectId
                    blockDefId = acBlkTbl(BlockName)
                End If
            Else
                blockDefId = acBlkTbl(BlockName)
            End If
            ' Open the container block for write
            Me.Block.UpgradeOpen()
            ' This is the definition being inserted. Its Annotative state and its attribute
            ' definitions drive everything below.
            Dim blockDef As BlockTableRecord = Transaction.GetObject(blockDefId, OpenMode.ForRead)
            ' create the block reference
            acBlkRef = New BlockReference(New Point3d(insP(0), insP(1), insP(2)), blockDefId)
            ' Rotation is in radians, like every AutoCAD angle.
            acBlkRef.Rotation = rotation
            ' Rotation and scale are set before the attributes are built, because
            ' SetAttributeFromBlock reads BlockTransform.
            acBlkRef.ScaleFactors = New Scale3d(xScale, yScale, zScale)
            ' PATCH ANNOTATIVE OBJECTS
            Dim OContex As ObjectContextCollection = Database.ObjectContextManager.GetContextCollection(My.Resources.AcadLibAnnotationScaleContextName)
            ' Append the object into the external master block                 
            Block.AppendEntity(acBlkRef)
            ' The reference is appended and registered before any attribute is added to its
            ' collection.
            Transaction.AddNewlyCreatedDBObject(acBlkRef, True)
            acBlkRef.UpgradeOpen()
            Try
                ' The current annotation scale is added only when the definition is not
                ' annotative. A failure here is ignored and the insertion goes on.
                If blockDef.Annotative = AnnotativeStates.False Then
                    ' ANNOTATIVE MASTER BLOCK MUST TO BOTH ADD THE CONTEXT AND MUST SET THE ANNOTATIVE WHEN APPENDED TO THE CONTAINER MODEL OR LAYOUT TO BE INSERTED
                    ' IT HAS NO EFFECT ON ADDED
                    acBlkRef.AddContext(OContex.CurrentContext)
                End If
            Catch ex As Exception
            End Try
            ' Reset for each non-constant attribute, to true only when this code made the
            ' definition annotative.
            Dim FoundAnnotative As Boolean = False
            For Each AttId In blockDef
                Dim AttRefDef As AttributeDefinition = TryCast(Transaction.GetObject(AttId, OpenMode.ForRead), AttributeDefinition)
                ' ----------------------------------------------------------------
                ' Add an attribute reference and set
                ' its properties from the attribute 
                ' definition
                If AttRefDef IsNot Nothing Then
                    ' Constant attributes get no reference. Their value stays in the
                    ' definition.
                    If AttRefDef.Constant = False Then
                        Dim attRef As New AttributeReference
                        ' The definition is made annotative only for the moment the reference
                        ' is created from it.
                        If AttRefDef.Annotative = AnnotativeStates.False Then
                            ' Set Definition to be annotative
                            AttRefDef.UpgradeOpen()
                            AttRefDef.Annotative = AnnotativeStates.True
                            FoundAnnotative = True
                        Else
                            FoundAnnotative = False
                        End If
                        Try
                            ' Maps the definition into place using the reference's insertion
                            ' point, scale and rotation.
                            attRef.SetAttributeFromBlock(AttRefDef, acBlkRef.BlockTransform)
                            acBlkRef.AttributeCollection.AppendAttribute(attRef)
                            Transaction.AddNewlyCreatedDBObject(attRef, True)
                            attRef.UpgradeOpen()
                            If FoundAnnotative Then
                                ' Adds the current scale context to the Attribute
                                ' and sets back the Definition
                                attRef.Annotative = AnnotativeStates.False
                                attRef.AddContext(OContex.CurrentContext)
                                ' Runs only after the reference has been created from the
                                ' definition, so it must stay after SetAttributeFromBlock.
                                AttRefDef.Annotative = AnnotativeStates.False
                            End If
                            ' The MText adjustment runs when the definition was made
                            ' annotative here, or when the whole block definition is not
                            ' annotative.
                            If FoundAnnotative Or (blockDef.Annotative = AnnotativeStates.False) Then
                                If attRef.IsMTextAttribute Then
                                    ' PATCH EXTERNAL MASTER BLOCK IS ANNOTATIVE THAT HERE IS ANONYMOUS
                                    Dim mtx As MText = attRef.MTextAttribute
                                    ' Places the multiline text at the attribute's transformed
                                    ' position.
                                    mtx.Location = attRef.Position
                                    If FoundAnnotative Then
                                        mtx.Annotative = AnnotativeStates.False
                                        mtx.AddContext(OContex.CurrentContext)
                                    End If
                                    attRef.MTextAttribute = mtx
                                End If
                            End If
                        Catch ex As Exception
                            ' An error on one attribute is reported and the loop goes on, so
                            ' the reference can hold fewer attributes than the definition.
                            If FoundAnnotative Then AttRefDef.Annotative = AnnotativeStates.False
                            ThisEditor.WriteMessage(My.Resources.AcadLibBlockError & ex.Message)
                        End Try

                    End If
                End If
            Next
            ' Set working database back
            HostApplicationServices.WorkingDatabase = DwgDB
            ' return the value
            Return acBlkRef.ObjectId
        Catch ex As Exception
            '-----------------------------------------------------------------
            ' Change working database name
            ' set the working database to be previous database
            HostApplicationServices.WorkingDatabase = DwgDB
            '-----------------------------------------------------------------
            ' RIALZA ECCEZIONE
            Throw ex
        End Try
    End Function

    ' This will import the block if necessary 
    Public Function InsertBlock(ByVal Bname As String, _
                                ParentDwgData As Database, _
                                ByVal Position As Point3d, _
                                Optional ByVal Scale As Double = 1, _
                                Optional ByVal Rotation As Double = 0) As ObjectId
        ' Imports only when the name is missing. The call below looks the name up again.
        If Drawing.Blocks(OpenMode.ForRead).Has(Bname) = False Then ImportBlock(Bname, ParentDwgData, Database, True, False)
        ' One scale value is used for X, Y and Z.
        Return InsertBlock(Position.ToArray, Bname, Scale, Scale, Scale, Rotation)
    End Function

    '---------------------------------------------------------------------
    ' Insert work on the current space owner of the block
    ' but does not work for block in block because
    ' autocad thinks that's ok to add a block in database 
    ' you can get these values by using the Editor after you have find them through 
    ' the functions AllBlockReferencesOf
    Public Function InsertBlock(ByVal Bname As String, _
                                ByVal Position As Point3d, _
                                Optional ByVal Scale As Double = 1, _
                                Optional ByVal Rotation As Double = 0, _
                                Optional ByVal OpenMode As OpenMode = OpenMode.ForRead, _
                                Optional ByVal RenameIfDwgHasBlockOfSimilarName As Boolean = False) As BlockReference
        ' The new reference is opened again, in the requested mode, through the same
        ' transaction.
        Return Transaction.GetObject(InsertBlock(Position.ToArray, Bname, Scale, Scale, Scale, Rotation, RenameIfDwgHasBlockOfSimilarName), OpenMode)
    End Function
    '--------------------------------------------------------------------------------------
    Public Function AllBlockReferences(Optional ByVal OwnerID As ObjectId = Nothing) As ObjectIdCollection
        ' Includes nested references (directOnly False) and forces the reference list to be
        ' rebuilt first.
        Dim colid As ObjectIdCollection = Block.GetBlockReferenceIds(False, True)
        ' With no owner, a default null ObjectId, every reference is returned.
        If OwnerID = Nothing Then Return colid
        Dim colnew As New ObjectIdCollection
        For Each Id As ObjectId In colid
            ' Get blockreference
            Dim BR As BlockReference = Transaction.GetObject(Id, OpenMode.ForRead, False, True)
            ' BlockId is the record that holds the reference, so only references placed
            ' directly in that owner are kept.
            If BR.BlockId = OwnerID Then colnew.Add(Id)
        Next
        Return colnew
    End Function
    '---------------------------------------------------------------------
    ' Function to add a line
    Public Function AddLine(ByVal startpoint As Point3d, ByVal endpoint As Point3d) As Line
        ' Crea linea
        Dim Toadd As New Line(startpoint, endpoint)
        ' The definition must be open for write before an entity can be appended to it.
        Block.UpgradeOpen()
        ' Aggiungilo al blocco
        Block.AppendEntity(Toadd)
        ' Aggiungilo alle transazioni
        Transaction.AddNewlyCreatedDBObject(Toadd, True)
        Return Toadd
    End Function

    ' Add Polyline
    Public Function AddPolyline(point2ds As List(Of Point2d)) As Polyline
        ' Creiamo la polyline
        Dim pLine As New Polyline(point2ds.Count)
        ' The index starts at zero and grows by one, so vertices keep the list order. Zero
        ' bulge and widths give straight, thin segments.
        Dim intVertex As Integer, point2D As Point2d
        For Each point2D In point2ds
            pLine.AddVertexAt(intVertex, point2D, 0.0, 0.0, 0.0)
            intVertex += 1
        Next
        ' The polyline goes into the drawing's current space, not into Block as AddLine does.
        ' An empty list still appends a polyline, with no vertices.
        Drawing.CurSpace(OpenMode.ForWrite).AppendEntity(pLine)
        Drawing.Transaction.AddNewlyCreatedDBObject(pLine, True)
        ' Return pLine
        Return pLine
    End Function

    '-------------------------------------------------------------------
End Class
