''' <summary>
''' A drawing's database with the transaction that every object of it is opened through.
''' </summary>
Public Class AcadDrawing
    Sub New(ByVal iniData As Database, ByVal iniTrans As Transaction)
        Database = iniData
        Transaction = iniTrans
    End Sub

    Public ReadOnly Property Database As Database
    Public ReadOnly Property Transaction As Transaction

    ' The block table, opened through the drawing's transaction
    Public Function Blocks(ByVal mode As Autodesk.AutoCAD.DatabaseServices.OpenMode) As BlockTable
        Return Transaction.GetObject(Database.BlockTableId, mode)
    End Function

    ' The record of the current space, model space or a layout
    Public Function CurSpace(ByVal mode As Autodesk.AutoCAD.DatabaseServices.OpenMode) As BlockTableRecord
        Return Transaction.GetObject(Database.CurrentSpaceId, mode)
    End Function
End Class
