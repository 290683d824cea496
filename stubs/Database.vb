' Stands in for AutoCAD's API (Autodesk.AutoCAD.DatabaseServices) so that this library runs without AutoCAD:
' the drawing database, its objects, ids and objectsByHandle, tables, dictionaries and transactions.
' An object is open in the mode that it was last opened, upgraded or downgraded to, and a new one is open for write;
' only AppendEntity checks it. A transaction disposed without Commit keeps its changes.
Namespace Autodesk.AutoCAD.DatabaseServices

    Public Enum OpenMode
        ForRead = 0
        ForWrite = 1
        ForNotify = 2
    End Enum

    Public Enum DxfCode
        Start = 0
        BlockName = 2
    End Enum

    Public Enum AnnotativeStates
        [False] = 0
        [True] = 1
        NotApplicable = 2
    End Enum

    Public Enum UnitsValue
        Undefined = 0
        Inches = 1
        Feet = 2
        Millimeters = 4
        Centimeters = 5
        Meters = 6
    End Enum

    Public Structure Handle
        Public ReadOnly Property Value As Long

        Public Sub New(value As Long)
            Me.Value = value
        End Sub

        Public Overrides Function ToString() As String
            Return Value.ToString("X")
        End Function
    End Structure

    Public Structure ObjectId
        Friend ReadOnly Target As DBObject

        Friend Sub New(target As DBObject)
            Me.Target = target
        End Sub

        Public Shared ReadOnly Property Null As ObjectId
            Get
                Return New ObjectId()
            End Get
        End Property

        Public ReadOnly Property IsNull As Boolean
            Get
                Return Target Is Nothing
            End Get
        End Property

        Public ReadOnly Property IsErased As Boolean
            Get
                Return Target IsNot Nothing AndAlso Target.IsErased
            End Get
        End Property

        Public Shared Operator =(a As ObjectId, b As ObjectId) As Boolean
            Return a.Target Is b.Target
        End Operator

        Public Shared Operator <>(a As ObjectId, b As ObjectId) As Boolean
            Return a.Target IsNot b.Target
        End Operator

        Public Overrides Function Equals(obj As Object) As Boolean
            Return TypeOf obj Is ObjectId AndAlso Me = CType(obj, ObjectId)
        End Function

        Public Overrides Function GetHashCode() As Integer
            Return If(Target Is Nothing, 0, Target.GetHashCode())
        End Function
    End Structure

    Public Class ObjectIdCollection
        Inherits List(Of ObjectId)
    End Class

    Public Class DBObjectCollection
        Inherits List(Of DBObject)
    End Class

    Public Class DBObject
        Implements IDisposable
        Private _xdata As ResultBuffer
        Private contexts As New List(Of ObjectContext)

        Public ReadOnly Property Database As Database
        Public ReadOnly Property Handle As Handle
        Public ReadOnly Property OwnerId As ObjectId
        Public ReadOnly Property IsErased As Boolean
        Public Property Annotative As AnnotativeStates = AnnotativeStates.False
        Friend IsWriteEnabled As Boolean = True

        Public ReadOnly Property ObjectId As ObjectId
            Get
                Return If(Database Is Nothing, ObjectId.Null, New ObjectId(Me))
            End Get
        End Property

        Public Property XData As ResultBuffer
            Get
                Return ResultBuffer.CopyOf(_xdata)
            End Get
            Set(value As ResultBuffer)
                _xdata = ResultBuffer.CopyOf(value)
            End Set
        End Property

        Public Sub UpgradeOpen()
            IsWriteEnabled = True
        End Sub

        Public Sub DowngradeOpen()
            IsWriteEnabled = False
        End Sub

        Public Sub [Erase]()
            _IsErased = True
        End Sub

        Public Sub AddContext(context As ObjectContext)
            contexts.Add(context)
        End Sub

        Public Function HasContext(context As ObjectContext) As Boolean
            Return contexts.Contains(context)
        End Function

        Public Sub Dispose() Implements IDisposable.Dispose
        End Sub

        Friend Sub Attach(data As Database, owner As ObjectId, objHandle As Handle)
            _Database = data : _OwnerId = owner : _Handle = objHandle
        End Sub

        ''' <summary>A copy that belongs to no database.</summary>
        Friend Overridable Function Copy() As DBObject
            Dim c = CType(MemberwiseClone(), DBObject)
            c._Database = Nothing : c._OwnerId = ObjectId.Null : c._Handle = Nothing : c._IsErased = False
            c.contexts = New List(Of ObjectContext)(contexts)
            Return c
        End Function
    End Class

    Public Structure TypedValue
        Public ReadOnly Property TypeCode As Short
        Public ReadOnly Property Value As Object

        Public Sub New(typeCode As Integer, Optional value As Object = Nothing)
            Me.TypeCode = CShort(typeCode) : Me.Value = value
        End Sub
    End Structure

    Public Class ResultBuffer
        Implements IEnumerable(Of TypedValue)
        Private ReadOnly values As New List(Of TypedValue)

        Public Sub New(ParamArray values As TypedValue())
            Me.values.AddRange(values)
        End Sub

        Public Sub Add(value As TypedValue)
            values.Add(value)
        End Sub

        Public Function AsArray() As TypedValue()
            Return values.ToArray()
        End Function

        ''' <summary>XData and Xrecord data are kept and handed out as copies.</summary>
        Friend Shared Function CopyOf(buffer As ResultBuffer) As ResultBuffer
            Return If(buffer Is Nothing, Nothing, New ResultBuffer(buffer.AsArray()))
        End Function

        Public Function GetEnumerator() As IEnumerator(Of TypedValue) Implements IEnumerable(Of TypedValue).GetEnumerator
            Return values.GetEnumerator()
        End Function

        Private Function GetEnumerator1() As IEnumerator Implements IEnumerable.GetEnumerator
            Return GetEnumerator()
        End Function
    End Class

    Public Class Xrecord
        Inherits DBObject
        Private _data As ResultBuffer

        Public Property Data As ResultBuffer
            Get
                Return ResultBuffer.CopyOf(_data)
            End Get
            Set(value As ResultBuffer)
                _data = ResultBuffer.CopyOf(value)
            End Set
        End Property
    End Class

    Public Class DBDictionary
        Inherits DBObject
        Private ReadOnly entries As New Dictionary(Of String, DBObject)(StringComparer.OrdinalIgnoreCase)

        Public Function GetAt(entryName As String) As ObjectId
            Dim entry As DBObject = Nothing
            If entries.TryGetValue(entryName, entry) AndAlso Not entry.IsErased Then Return entry.ObjectId
            Throw New Runtime.Exception(Runtime.ErrorStatus.KeyNotFound, "No entry " & entryName)
        End Function

        Public Function SetAt(searchKey As String, newValue As DBObject) As ObjectId
            Dim old As DBObject = Nothing
            If entries.TryGetValue(searchKey, old) Then old.Erase()
            Database.AddObject(newValue, ObjectId)
            entries(searchKey) = newValue
            Return newValue.ObjectId
        End Function
    End Class

    ''' <summary>Enumerates the ids of the objects that are not erased.</summary>
    Public MustInherit Class IdContainer(Of T As DBObject)
        Inherits DBObject
        Implements IEnumerable(Of ObjectId)
        Friend Items As New List(Of T)

        Public Function GetEnumerator() As IEnumerator(Of ObjectId) Implements IEnumerable(Of ObjectId).GetEnumerator
            Return Items.Where(Function(o) Not o.IsErased).Select(Function(o) o.ObjectId).ToList().GetEnumerator()
        End Function

        Private Function GetEnumerator1() As IEnumerator Implements IEnumerable.GetEnumerator
            Return GetEnumerator()
        End Function
    End Class

    Public Class BlockTable
        Inherits IdContainer(Of BlockTableRecord)

        Public Function Has(key As String) As Boolean
            Return Find(key) IsNot Nothing
        End Function

        Default Public ReadOnly Property Item(key As String) As ObjectId
            Get
                Dim record = Find(key)
                If record Is Nothing Then Throw New Runtime.Exception(Runtime.ErrorStatus.KeyNotFound, "No block " & key)
                Return record.ObjectId
            End Get
        End Property

        ''' <summary>Input: how a drawing gets a new block definition.</summary>
        Public Function Add(value As BlockTableRecord) As ObjectId
            If Has(value.Name) Then Throw New Runtime.Exception(Runtime.ErrorStatus.DuplicateKey, "Block exists: " & value.Name)
            Database.AddObject(value, ObjectId)
            Items.Add(value)
            Return value.ObjectId
        End Function

        Private Function Find(key As String) As BlockTableRecord
            Return Items.FirstOrDefault(Function(r) Not r.IsErased AndAlso String.Equals(r.Name, key, StringComparison.OrdinalIgnoreCase))
        End Function
    End Class

    Public Class BlockTableRecord
        Inherits IdContainer(Of Entity)
        Private drawOrder As DrawOrderTable

        Public Property Name As String = ""
        Public Property Units As UnitsValue

        ''' <summary>Input: the dynamic properties that a dynamic block definition declares, with their starting values.</summary>
        Public ReadOnly Property DynamicProperties As New List(Of DynamicBlockReferenceProperty)

        Public ReadOnly Property IsDynamicBlock As Boolean
            Get
                Return DynamicProperties.Count > 0
            End Get
        End Property

        Friend ReadOnly Property IsLayout As Boolean
            Get
                ' Only these two names count as layouts here. In AutoCAD, IsLayout is public and
                ' is also true for the record of every further paper space layout.
                Return Name.Equals("*Model_Space", StringComparison.OrdinalIgnoreCase) OrElse Name.Equals("*Paper_Space", StringComparison.OrdinalIgnoreCase)
            End Get
        End Property

        Public ReadOnly Property IsAnonymous As Boolean
            Get
                Return Name.StartsWith("*") AndAlso Not IsLayout
            End Get
        End Property

        Public Function AppendEntity(entity As Entity) As ObjectId
            If Not IsWriteEnabled Then Throw New Runtime.Exception(Runtime.ErrorStatus.NotOpenForWrite, "Not open for write: " & Name)
            Return Append(entity)
        End Function

        ''' <summary>What the host appends itself, where it opens the record for write on its own.</summary>
        Friend Function Append(entity As Entity) As ObjectId
            Database.AddObject(entity, ObjectId)
            Items.Add(entity)
            Return entity.ObjectId
        End Function

        ''' <summary>directOnly False adds the references to the blocks that hold this one, nested at any depth.</summary>
        Public Function GetBlockReferenceIds(directOnly As Boolean, forceValidity As Boolean) As ObjectIdCollection
            Dim result As New ObjectIdCollection
            For Each reference In Database.Objects.OfType(Of BlockReference)().Where(Function(r) Not r.IsErased AndAlso r.BlockTableRecord.Target Is Me).ToList()
                result.Add(reference.ObjectId)
                Dim holder = TryCast(reference.OwnerId.Target, BlockTableRecord)
                If Not directOnly AndAlso holder IsNot Nothing AndAlso Not holder.IsLayout Then
                    result.AddRange(holder.GetBlockReferenceIds(False, forceValidity).Where(Function(id) Not result.Contains(id)))
                End If
            Next
            Return result
        End Function

        Public ReadOnly Property DrawOrderTableId As ObjectId
            Get
                If drawOrder Is Nothing Then
                    drawOrder = New DrawOrderTable()
                    Database.AddObject(drawOrder, ObjectId)
                End If
                Return drawOrder.ObjectId
            End Get
        End Property

        Friend Overrides Function Copy() As DBObject
            Dim c = CType(MyBase.Copy(), BlockTableRecord)
            c.Items = New List(Of Entity) : c.drawOrder = Nothing
            c._DynamicProperties = New List(Of DynamicBlockReferenceProperty)(DynamicProperties.Select(Function(p) p.Copy()))
            Return c
        End Function
    End Class

    ''' <summary>The draw order of a record is the order of its entities: the first is drawn at the bottom.</summary>
    Public Class DrawOrderTable
        Inherits DBObject

        Public Sub MoveToBottom(objectIds As ObjectIdCollection)
            Dim record = CType(OwnerId.Target, BlockTableRecord)
            Dim moved = objectIds.Select(Function(id) CType(id.Target, Entity)).ToList()
            record.Items = moved.Concat(record.Items.Except(moved)).ToList()
        End Sub
    End Class

    Public Class ObjectContext
        Public ReadOnly Property Name As String

        Friend Sub New(name As String)
            Me.Name = name
        End Sub
    End Class

    Public Class ObjectContextCollection
        ''' <summary>
        ''' This is always a fixed 1:1 scale, whereas AutoCAD answers the drawing's current
        ''' annotation scale.
        ''' </summary>
        Public ReadOnly Property CurrentContext As New ObjectContext("1:1")
    End Class

    Public Class ObjectContextManager
        Private ReadOnly collections As New Dictionary(Of String, ObjectContextCollection)(StringComparer.OrdinalIgnoreCase) From
            {{"ACDB_ANNOTATIONSCALES", New ObjectContextCollection()}}

        Public Function GetContextCollection(collectionName As String) As ObjectContextCollection
            Dim found As ObjectContextCollection = Nothing
            collections.TryGetValue(collectionName, found)
            Return found
        End Function
    End Class

    Public Class TransactionManager
        Public Function StartTransaction() As Transaction
            Return New Transaction()
        End Function
    End Class

    Public Class Transaction
        Implements IDisposable

        Public Function GetObject(id As ObjectId, mode As OpenMode) As DBObject
            Return GetObject(id, mode, False, False)
        End Function

        Public Function GetObject(id As ObjectId, mode As OpenMode, openErased As Boolean, forceOpenOnLockedLayer As Boolean) As DBObject
            If id.IsNull Then Throw New Runtime.Exception(Runtime.ErrorStatus.NullObjectId, "Null object id")
            If id.IsErased AndAlso Not openErased Then Throw New Runtime.Exception(Runtime.ErrorStatus.WasErased, "Object was erased")
            ' forceOpenOnLockedLayer is ignored because there are no layers here. AutoCAD refuses
            ' to open an entity on a locked layer for write unless that argument is True.
            id.Target.IsWriteEnabled = (mode = OpenMode.ForWrite)
            Return id.Target
        End Function

        ''' <summary>An object enters its database when it is appended or set, so nothing is left to do here.</summary>
        Public Sub AddNewlyCreatedDBObject(obj As DBObject, add As Boolean)
        End Sub

        Public Sub Commit()
        End Sub

        Public Sub Dispose() Implements IDisposable.Dispose
        End Sub
    End Class

    Public NotInheritable Class HostApplicationServices
        Public Shared Property WorkingDatabase As Database
    End Class

    Public NotInheritable Class SymbolUtilityServices
        Public Shared Sub ValidateSymbolName(name As String, allowVerticalBar As Boolean)
            Dim invalid = "<>/\"":;?*,=`" & If(allowVerticalBar, "", "|")
            If String.IsNullOrWhiteSpace(name) OrElse name.Length > 255 OrElse name.IndexOfAny(invalid.ToCharArray()) >= 0 Then
                Throw New Runtime.Exception(Runtime.ErrorStatus.InvalidSymbolTableName, "Invalid symbol name: " & name)
            End If
        End Sub
    End Class

    Partial Public Class Database
        Implements IDisposable
        Private ReadOnly objectsByHandle As New Dictionary(Of Long, DBObject)

        Public ReadOnly Property BlockTableId As ObjectId
        Public ReadOnly Property NamedObjectsDictionaryId As ObjectId
        Public ReadOnly Property CurrentSpaceId As ObjectId
        Public ReadOnly Property TransactionManager As New TransactionManager()
        Public ReadOnly Property ObjectContextManager As New ObjectContextManager()
        Public Property Insunits As UnitsValue
        Public Property AnnotativeDwg As Boolean

        ''' <summary>Every drawing starts with its block table, model and paper space and named objects dictionary.</summary>
        Public Sub New(buildDefaultDrawing As Boolean, noDocument As Boolean)
            ' Both arguments are ignored, so every database starts with the default objects. In
            ' AutoCAD, buildDefaultDrawing False gives an empty database for ReadDwgFile to fill,
            ' but here ReadDwgFile adds to this model space.
            Dim table As New BlockTable()
            AddObject(table, ObjectId.Null)
            _BlockTableId = table.ObjectId
            Dim named As New DBDictionary()
            AddObject(named, ObjectId.Null)
            _NamedObjectsDictionaryId = named.ObjectId
            _CurrentSpaceId = table.Add(New BlockTableRecord With {.Name = "*Model_Space"})
            table.Add(New BlockTableRecord With {.Name = "*Paper_Space"})
        End Sub

        Friend ReadOnly Property Objects As IEnumerable(Of DBObject)
            Get
                Return objectsByHandle.Values
            End Get
        End Property

        Friend ReadOnly Property Blocks As BlockTable
            Get
                Return CType(BlockTableId.Target, BlockTable)
            End Get
        End Property

        Friend Sub AddObject(obj As DBObject, owner As ObjectId)
            Dim objHandle As New Handle(objectsByHandle.Count + 1)
            objectsByHandle.Add(objHandle.Value, obj)
            obj.Attach(Me, owner, objHandle)
        End Sub

        Public Function GetObjectId(createIfNotFound As Boolean, objHandle As Handle, identifier As Integer) As ObjectId
            Dim obj As DBObject = Nothing
            If objectsByHandle.TryGetValue(objHandle.Value, obj) Then Return obj.ObjectId
            Throw New Runtime.Exception(Runtime.ErrorStatus.UnknownHandle, "Unknown handle " & objHandle.ToString())
        End Function

        ''' <summary>A new drawing whose model space holds a copy of the block's entities, with the block's units and annotative state.</summary>
        Public Function Wblock(blockId As ObjectId) As Database
            Dim block = CType(blockId.Target, BlockTableRecord)
            Dim result As New Database(True, True) With {.Insunits = block.Units, .AnnotativeDwg = block.Annotative = AnnotativeStates.True}
            result.CopyEntities(block, CType(result.CurrentSpaceId.Target, BlockTableRecord))
            Return result
        End Function

        ''' <summary>Defines, or redefines in place, the block blockName from the model space of dataBase.</summary>
        Public Function Insert(blockName As String, dataBase As Database, preserveSourceDatabase As Boolean) As ObjectId
            Dim record As BlockTableRecord
            If Blocks.Has(blockName) Then
                record = CType(Blocks(blockName).Target, BlockTableRecord)
                record.Items.ForEach(Sub(e) e.Erase())
                record.Items.Clear()
            Else
                record = New BlockTableRecord With {.Name = blockName}
                Blocks.Add(record)
            End If
            CopyEntities(CType(dataBase.CurrentSpaceId.Target, BlockTableRecord), record)
            Return record.ObjectId
        End Function

        ''' <summary>Copies the entities of source, from any drawing, into target, a record of this drawing, with the
        ''' attributes of references and the definitions they use that this drawing lacks.</summary>
        Private Sub CopyEntities(source As BlockTableRecord, target As BlockTableRecord)
            For Each ent In source.Items.Where(Function(e) Not e.IsErased).ToList()
                Dim entCopy = CType(ent.Copy(), Entity)
                Dim reference = TryCast(ent, BlockReference)
                If reference IsNot Nothing Then
                    Dim definition = CType(reference.BlockTableRecord.Target, BlockTableRecord)
                    If Not Blocks.Has(definition.Name) Then
                        Dim defCopy = CType(definition.Copy(), BlockTableRecord)
                        Blocks.Add(defCopy)
                        CopyEntities(definition, defCopy)
                    End If
                    CType(entCopy, BlockReference).BlockTableRecord = Blocks(definition.Name)
                End If
                target.Append(entCopy)
                If reference IsNot Nothing Then
                    For Each att In reference.AttributeCollection.Items.Where(Function(a) Not a.IsErased)
                        CType(entCopy, BlockReference).AttributeCollection.AppendAttribute(CType(att.Copy(), AttributeReference))
                    Next
                End If
            Next
        End Sub

        Public Sub Dispose() Implements IDisposable.Dispose
        End Sub
    End Class

End Namespace
