<Assembly: CollectionBehavior(DisableTestParallelization:=True)>

' What the tests share: the host's state is one, so they run one at a time.
Module Drawings
    ' A new drawing made the active document, with a transaction open on it
    Function NewDrawing() As AcadDrawing
        Dim data = Application.DocumentManager.Add("acad.dwt").Database
        Return New AcadDrawing(data, data.TransactionManager.StartTransaction())
    End Function

    ' Runs action and answers the error number that it raised, 0 for none
    Function ErrorNumber(action As Action) As Integer
        Try
            action()
        Catch ex As Exception
            Return Err.Number
        End Try
        Return 0
    End Function
End Module
