' Wraps one AutoCAD block reference together with the drawing and transaction it was opened in, so
' callers can explode it, transform it, and read or write its dynamic properties and attributes.
' Every object access goes through the drawing's transaction captured at construction, so an
' instance must be used while that transaction is still open. GetAttString builds on GetAtts,
' which both finds matching attributes and optionally rewrites them.
Imports System.Runtime.InteropServices

Imports Aec = Autodesk.AutoCAD.Colors
Imports Agi = Autodesk.AutoCAD.GraphicsInterface
Imports Ag = Autodesk.AutoCAD.Geometry
Imports Ade = Autodesk.AutoCAD.EditorInput
Imports Adg = Autodesk.AutoCAD.DatabaseServices
Imports Adr = Autodesk.AutoCAD.Runtime
Imports Adw = Autodesk.AutoCAD.Windows 'Windows (and datagrid)
Imports Acw = Autodesk.AutoCAD.Internal.Windows 'Used only to allow modeless dialogs.
Imports Winforms = System.Windows.Forms 'For the dialog

Imports Ap = Autodesk.AutoCAD.ApplicationServices

Imports App.Strings


Public Class AcadBlockReference

   Dim tr As Adg.Transaction
   Dim dwg As AcadDrawing
   Dim Bref As Adg.BlockReference


   ''' <summary>
   ''' Construction is refused with error 2411 unless Commons2.IsActivated is true; otherwise the
   ''' drawing's current transaction is stored for all later calls.
   ''' </summary>
   Sub New(initBref As Adg.BlockReference, iniDwg As AcadDrawing)
      If Commons2.IsActivated Then
      Else
         Err.Raise(2411, Nothing, StringTable.CachedString00())
         Exit Sub
      End If

      Me.dwg = iniDwg
      Me.tr = Me.dwg.Transaction
      Me.Bref = initBref
   End Sub

   ReadOnly Property Drawing As AcadDrawing
      Get
         Return Me.dwg
      End Get
   End Property


   Property BlockReference As Adg.BlockReference
      Get
         Return Bref
      End Get
      Set(value As Adg.BlockReference)
         Bref = value
      End Set
   End Property

   ReadOnly Property Database As Adg.Database
      Get
         Return Bref.Database
      End Get
   End Property

   ReadOnly Property Transaction As Adg.Transaction
      Get
         Return Me.tr
      End Get
   End Property

   ''' <summary>
   ''' Returns the exploded entities after adding them to the drawing's current space and
   ''' registering them with the transaction. The reference itself is erased unless NoErase is True.
   ''' </summary>
   Function Explode(Optional NoErase As Boolean = False) As Adg.DBObjectCollection
      Dim dbT As New Adg.DBObjectCollection
      Bref.Explode(dbT)
      If Not NoErase Then
         Bref.UpgradeOpen()
         Bref.Erase()
      End If

      For Each dbO As Adg.DBObject In dbT
         ' Explode results are assumed to be entities; any other object type makes DirectCast
         ' throw before it is appended.
         Dim ent As Adg.Entity = DirectCast(dbO, Adg.Entity)
         Me.dwg.CurSpace(Adg.OpenMode.ForWrite).AppendEntity(ent)
         Me.dwg.Transaction.AddNewlyCreatedDBObject(dbO, True)
      Next

      Return dbT
   End Function


   ''' <summary>
   ''' The reference is moved by the matrix, and its attributes follow, except those with
   ''' LockPositionInBlock set.
   ''' </summary>
   Sub TransformBy(matrix As Ag.Matrix3d)
      ' UpgradeOpen failures are ignored, so a reference already open for write still proceeds to
      ' the transform.
      Try
         Bref.UpgradeOpen()
      Catch
      End Try

      Bref.TransformBy(matrix)

      If Bref.AttributeCollection Is Nothing Then Exit Sub
      For Each entId As Adg.ObjectId In Bref.AttributeCollection
         Dim attRef As Adg.AttributeReference
         ' An attribute that cannot be opened for write is skipped silently rather than aborting
         ' the remaining attributes.
         Try
            attRef = Me.dwg.Transaction.GetObject(entId, Adg.OpenMode.ForWrite)
            If attRef.LockPositionInBlock Then
               'don't transform
            Else
               attRef.TransformBy(matrix)
            End If
         Catch
         End Try
      Next
   End Sub

   ''' <summary>
   ''' For a dynamic block, the name comes from its dynamic block table record rather than from the
   ''' reference itself. On any failure it falls back to the reference's own name.
   ''' </summary>
   Function EffectiveName() As String
      Try
         If Bref.IsDynamicBlock Then
            Return TryCast(Me.tr.GetObject(Bref.DynamicBlockTableRecord, Adg.OpenMode.ForRead), Adg.BlockTableRecord).Name
         Else
            Return Bref.Name
         End If
      Catch ex As Exception
         Return Bref.Name
      End Try
   End Function

   ''' <summary>
   ''' Property names match case-insensitively, and only the first match is used. A NewValue of
   ''' Nothing means read only, so this method cannot set a property to Nothing. It returns the
   ''' property's value after any write, or Nothing if the reference has no readable property
   ''' collection or no property matches.
   ''' </summary>
   Function GetDynProp(PropName As String, Optional NewValue As Object = Nothing) As Object
      PropName = PropName.ToUpper
      Dim dynProps As Adg.DynamicBlockReferencePropertyCollection
      Try
         dynProps = Bref.DynamicBlockReferencePropertyCollection
      Catch ex As Exception
         Return Nothing
      End Try

      For Each dynProp As Adg.DynamicBlockReferenceProperty In dynProps
         If dynProp.PropertyName.ToUpper = PropName Then
            If NewValue IsNot Nothing Then
               Try
                  Bref.UpgradeOpen()
               Catch
               End Try
               ' For type codes 1 to 3, conversion to Double is tried first, then Short, then the
               ' raw value.
               Select Case dynProp.PropertyTypeCode
                  Case 1, 2, 3
                     Try
                        dynProp.Value = CDbl(NewValue)
                     Catch
                        Try
                           dynProp.Value = CShort(NewValue)
                        Catch
                           dynProp.Value = NewValue
                        End Try
                     End Try

                  Case Else
                     dynProp.Value = NewValue
               End Select

            End If
            Return dynProp.Value

         End If
      Next

      Return Nothing

   End Function


   ''' <summary>
   ''' Returns the text of the first attribute GetAtts matches, or Nothing if none match.
   ''' </summary>
   Function GetAttString(Tag As String) As String

      Dim AttIdList As List(Of Adg.ObjectId) = GetAtts(Tag)
      If AttIdList.Count = 0 Then Return Nothing
      Dim AttId As Adg.ObjectId = AttIdList(0)

      Return DirectCast(Transaction.GetObject(AttId, Adg.OpenMode.ForRead), Adg.AttributeReference).TextString

   End Function


   ''' <summary>
   ''' Collects the IDs of all non-erased attributes whose tag matches. When NewValue is given, it
   ''' overwrites the text of each match.
   ''' </summary>
   Function GetAtts(Tag As String, Optional NewValue As String = Nothing) As List(Of Adg.ObjectId)

      Dim looksLike As Boolean
      Dim attIdList As New List(Of Adg.ObjectId)
      Dim AttId As Adg.ObjectId
      Dim attRef As Adg.AttributeReference = Nothing

      For Each AttId In Bref.AttributeCollection 'Bref.AttributeCollection() returns the object ids of the contained attributes.   
         If AttId.IsErased Then Continue For
         'Inner try block in case the BRef has just been converted from Static to Dynamic
         Try
            attRef = Me.tr.GetObject(AttId, Adg.OpenMode.ForWrite)
         Catch ex As Exception
            attRef = Me.tr.GetObject(AttId, Adg.OpenMode.ForRead)
         End Try
         looksLike = False
         ' Tags are compared in upper case. For example, "title" matches an attribute tagged
         ' "TITLE". When the tag contains any of three StringTable strings, it is also tried as a
         ' Like pattern after the exact comparison.
         If Tag.Contains(StringTable.CachedString07()) OrElse Tag.Contains(StringTable.CachedString08()) OrElse Tag.Contains(StringTable.CachedString09()) Then
            If attRef.Tag.ToUpper = Tag.ToUpper OrElse attRef.Tag.ToUpper Like Tag.ToUpper Then looksLike = True
         ElseIf attRef.Tag.ToUpper = Tag.ToUpper Then
            looksLike = True
         End If

         If looksLike Then
            attIdList.Add(AttId)
            If NewValue IsNot Nothing Then
               ' Fields are converted to plain text first, so the new string is not tied to a
               ' field.
               If attRef.HasFields Then attRef.ConvertFieldToText()
               attRef.TextString = NewValue
            End If
         End If


      Next


      Return attIdList

   End Function

End Class
