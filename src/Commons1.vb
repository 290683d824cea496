Public Class Commons1
    ' The editor of the active document
    Public Shared Function ThisEditor() As Editor
        Return Application.DocumentManager.MdiActiveDocument.Editor
    End Function

    Public Shared Function NewTrans(ByVal data As Database) As Transaction
        Return data.TransactionManager.StartTransaction()
    End Function

    ''' <summary>
    ''' When the file is open as a document, that document's database, with doc set to it.
    ''' Else a new database read from the file, with doc set to Nothing.
    ''' </summary>
    Public Shared Function OpenDwgAsHiddenDatabase(ByVal path As String, ByRef doc As Document) As Database
        doc = Nothing
        For Each openDoc As Document In Application.DocumentManager
            If String.Equals(IO.Path.GetFullPath(openDoc.Name), IO.Path.GetFullPath(path), StringComparison.OrdinalIgnoreCase) Then
                doc = openDoc
                Return openDoc.Database
            End If
        Next
        Dim data As New Database(False, True)
        data.ReadDwgFile(path, IO.FileShare.Read, True, "")
        Return data
    End Function
End Class
