' Stands in for AutoCAD's API (Autodesk.AutoCAD.DatabaseServices) so that this library runs without AutoCAD:
' the entities, block references with their attributes and dynamic properties.
Namespace Autodesk.AutoCAD.DatabaseServices

    Public Class Entity
        Inherits DBObject
        Public Property Visible As Boolean = True

        ''' <summary>The record that holds the entity.</summary>
        Public ReadOnly Property BlockId As ObjectId
            Get
                Return OwnerId
            End Get
        End Property

        ''' <summary>
        ''' The base body does nothing, so an entity without its own override, such as Hatch, stays
        ''' where it was when transformed or exploded out of a block; AutoCAD's Hatch does move.
        ''' </summary>
        Public Overridable Sub TransformBy(transform As Matrix3d)
        End Sub
    End Class

    Public Class Hatch
        Inherits Entity
    End Class

    Public Class Line
        Inherits Entity
        Public Property StartPoint As Point3d
        Public Property EndPoint As Point3d

        Public Sub New(pointer1 As Point3d, pointer2 As Point3d)
            StartPoint = pointer1 : EndPoint = pointer2
        End Sub

        Public Overrides Sub TransformBy(transform As Matrix3d)
            StartPoint = StartPoint.TransformBy(transform) : EndPoint = EndPoint.TransformBy(transform)
        End Sub
    End Class

    Public Class Polyline
        Inherits Entity
        Private vertices As New List(Of Point2d)

        Public Sub New(vertices As Integer)
        End Sub

        ''' <summary>Bulge and widths are not kept: every segment is straight.</summary>
        Public Sub AddVertexAt(index As Integer, pt As Point2d, bulge As Double, startWidth As Double, endWidth As Double)
            vertices.Insert(index, pt)
        End Sub

        Public ReadOnly Property NumberOfVertices As Integer
            Get
                Return vertices.Count
            End Get
        End Property

        Public Function GetPoint2dAt(index As Integer) As Point2d
            Return vertices(index)
        End Function

        Public Overrides Sub TransformBy(transform As Matrix3d)
            ' Each vertex is mapped at Z 0 and its Z dropped, with no elevation or normal kept;
            ' AutoCAD's Polyline carries both and updates them.
            vertices = vertices.Select(Function(v) New Point3d(v.X, v.Y, 0).TransformBy(transform)).Select(Function(p) New Point2d(p.X, p.Y)).ToList()
        End Sub

        Friend Overrides Function Copy() As DBObject
            Dim c = CType(MyBase.Copy(), Polyline)
            c.vertices = New List(Of Point2d)(vertices)
            Return c
        End Function
    End Class

    Public Class MText
        Inherits Entity
        Public Property Location As Point3d
        Public Property Contents As String = ""

        Public Overrides Sub TransformBy(transform As Matrix3d)
            ' Only Location moves; AutoCAD's MText also turns its direction and scales its height.
            Location = Location.TransformBy(transform)
        End Sub
    End Class

    Public Class DBText
        Inherits Entity
        Public Property TextString As String = ""
        Public Property Position As Point3d

        Public Overrides Sub TransformBy(transform As Matrix3d)
            ' Only Position moves; in AutoCAD the rotation, height and alignment point follow the
            ' transform too.
            Position = Position.TransformBy(transform)
        End Sub
    End Class

    Public Class AttributeDefinition
        Inherits DBText
        Public Property Tag As String = ""
        Public Property Constant As Boolean

        ''' <summary>Input: set for a multiline attribute definition.</summary>
        Public Property MTextAttributeDefinition As MText
    End Class

    Public Class AttributeReference
        Inherits DBText
        Private _mtext As MText

        Public Property Tag As String = ""
        Public Property LockPositionInBlock As Boolean

        ''' <summary>A field stands in the text as %&lt;code&gt;%.</summary>
        Public ReadOnly Property HasFields As Boolean
            Get
                Return TextString.Contains("%<")
            End Get
        End Property

        ''' <summary>The stand-in evaluates no field: each shows as ####, as one that can't be evaluated.</summary>
        Public Sub ConvertFieldToText()
            TextString = Text.RegularExpressions.Regex.Replace(TextString, "%<.*?>%", "####")
        End Sub

        Public ReadOnly Property IsMTextAttribute As Boolean
            Get
                Return _mtext IsNot Nothing
            End Get
        End Property

        Public Property MTextAttribute As MText
            Get
                Return If(_mtext Is Nothing, Nothing, CType(_mtext.Copy(), MText))
            End Get
            Set(value As MText)
                _mtext = CType(value.Copy(), MText)
                TextString = value.Contents
            End Set
        End Property

        Public Sub SetAttributeFromBlock(attDef As AttributeDefinition, blockTransform As Matrix3d)
            ' AutoCAD's SetAttributeFromBlock also copies the height, rotation, style and other
            ' text properties of the definition; here only these, the position and the multiline
            ' text are taken.
            Tag = attDef.Tag : TextString = attDef.TextString : Annotative = attDef.Annotative
            Position = attDef.Position.TransformBy(blockTransform)
            If attDef.MTextAttributeDefinition IsNot Nothing Then
                _mtext = CType(attDef.MTextAttributeDefinition.Copy(), MText)
                _mtext.TransformBy(blockTransform)
            End If
        End Sub
    End Class

    Public Class AttributeCollection
        Implements IEnumerable(Of ObjectId)
        Private ReadOnly owner As BlockReference
        Friend ReadOnly Items As New List(Of AttributeReference)

        Friend Sub New(owner As BlockReference)
            Me.owner = owner
        End Sub

        Public Function AppendAttribute(attributeToAdd As AttributeReference) As ObjectId
            owner.Database.AddObject(attributeToAdd, owner.ObjectId)
            Items.Add(attributeToAdd)
            Return attributeToAdd.ObjectId
        End Function

        ''' <summary>Erased attributes are enumerated too.</summary>
        Public Function GetEnumerator() As IEnumerator(Of ObjectId) Implements IEnumerable(Of ObjectId).GetEnumerator
            Return Items.Select(Function(a) a.ObjectId).ToList().GetEnumerator()
        End Function

        Private Function GetEnumerator1() As IEnumerator Implements IEnumerable.GetEnumerator
            Return GetEnumerator()
        End Function
    End Class

    Public Class DynamicBlockReferenceProperty
        Private _value As Object
        Public ReadOnly Property PropertyName As String
        Public ReadOnly Property PropertyTypeCode As Short

        ''' <summary>Input: a property as a dynamic block definition declares it; its value's type is the one it takes.</summary>
        Public Sub New(propertyName As String, propertyTypeCode As Short, value As Object)
            Me.PropertyName = propertyName : Me.PropertyTypeCode = propertyTypeCode : _value = value
        End Sub

        Public Property Value As Object
            Get
                Return _value
            End Get
            Set(value As Object)
                If value Is Nothing OrElse value.GetType() IsNot _value.GetType() Then
                    Throw New Runtime.Exception(Runtime.ErrorStatus.InvalidInput, PropertyName & " takes a " & _value.GetType().Name)
                End If
                _value = value
            End Set
        End Property

        Friend Function Copy() As DynamicBlockReferenceProperty
            Return New DynamicBlockReferenceProperty(PropertyName, PropertyTypeCode, _value)
        End Function
    End Class

    Public Class DynamicBlockReferencePropertyCollection
        Inherits List(Of DynamicBlockReferenceProperty)
    End Class

    Public Class BlockReference
        Inherits Entity
        Private _attributes As New AttributeCollection(Me)
        Private dynamicProperties As DynamicBlockReferencePropertyCollection

        Public Property Position As Point3d
        Public Property Rotation As Double
        Public Property ScaleFactors As New Scale3d(1, 1, 1)
        Public Property BlockTableRecord As ObjectId
        ''' <summary>Set by RecordGraphicsModified, so that a caller can see it.</summary>
        Public ReadOnly Property GraphicsModified As Boolean

        Public Sub New(position As Point3d, blockTableRecord As ObjectId)
            Me.Position = position : Me.BlockTableRecord = blockTableRecord
        End Sub

        Private ReadOnly Property Definition As BlockTableRecord
            Get
                Return CType(BlockTableRecord.Target, BlockTableRecord)
            End Get
        End Property

        Public ReadOnly Property Name As String
            Get
                Return Definition.Name
            End Get
        End Property

        Public ReadOnly Property AttributeCollection As AttributeCollection
            Get
                Return _attributes
            End Get
        End Property

        Public ReadOnly Property BlockTransform As Matrix3d
            Get
                ' AutoCAD's BlockTransform also brings in the reference's normal; this one, with
                ' no Normal, always turns about Z.
                Return Matrix3d.Displacement(Position) * Matrix3d.Rotation(Rotation, New Point3d(0, 0, 0)) * Matrix3d.Scaling(ScaleFactors)
            End Get
        End Property

        ''' <summary>For a reference to an anonymous record, the definition that the record's XData handle (1005) names.</summary>
        Public ReadOnly Property DynamicBlockTableRecord As ObjectId
            Get
                If Definition.IsAnonymous AndAlso Definition.XData IsNot Nothing Then
                    For Each value In Definition.XData.Where(Function(v) v.TypeCode = 1005)
                        Try
                            Dim id = Definition.Database.GetObjectId(False, New Handle(Convert.ToInt64(CStr(value.Value), 16)), 0)
                            If TypeOf id.Target Is BlockTableRecord Then Return id
                        Catch ex As Runtime.Exception
                        End Try
                    Next
                End If
                Return BlockTableRecord
            End Get
        End Property

        Public ReadOnly Property IsDynamicBlock As Boolean
            Get
                Return CType(DynamicBlockTableRecord.Target, BlockTableRecord).IsDynamicBlock
            End Get
        End Property

        ''' <summary>The reference's own values, taken at first from its dynamic definition.</summary>
        Public ReadOnly Property DynamicBlockReferencePropertyCollection As DynamicBlockReferencePropertyCollection
            Get
                If dynamicProperties Is Nothing Then
                    dynamicProperties = New DynamicBlockReferencePropertyCollection()
                    dynamicProperties.AddRange(CType(DynamicBlockTableRecord.Target, BlockTableRecord).DynamicProperties.Select(Function(p) p.Copy()))
                End If
                Return dynamicProperties
            End Get
        End Property

        ''' <summary>Moves, rotates about Z and scales uniformly, as the transform does to the X axis.</summary>
        Public Overrides Sub TransformBy(transform As Matrix3d)
            Dim axis = transform.Apply(New Point3d(1, 0, 0), 0)
            Dim factor = Math.Sqrt(axis.X * axis.X + axis.Y * axis.Y + axis.Z * axis.Z)
            Position = Position.TransformBy(transform)
            Rotation += Math.Atan2(axis.Y, axis.X)
            ScaleFactors = New Scale3d(ScaleFactors.X * factor, ScaleFactors.Y * factor, ScaleFactors.Z * factor)
        End Sub

        ''' <summary>Copies of the definition's entities, placed by BlockTransform, in no database.</summary>
        Public Sub Explode(entitySet As DBObjectCollection)
            For Each ent In Definition.Items.Where(Function(e) Not e.IsErased)
                Dim entCopy = CType(ent.Copy(), Entity)
                entCopy.TransformBy(BlockTransform)
                entitySet.Add(entCopy)
            Next
        End Sub

        Public Sub ExplodeToOwnerSpace()
            Dim entitySet As New DBObjectCollection()
            Explode(entitySet)
            For Each ent As Entity In entitySet
                CType(OwnerId.Target, BlockTableRecord).Append(ent)
            Next
        End Sub

        Public Sub RecordGraphicsModified(setModified As Boolean)
            _GraphicsModified = setModified
        End Sub

        Friend Overrides Function Copy() As DBObject
            Dim c = CType(MyBase.Copy(), BlockReference)
            c._attributes = New AttributeCollection(c) : c.dynamicProperties = Nothing : c._GraphicsModified = False
            Return c
        End Function
    End Class

End Namespace
