' Stands in for AutoCAD's API (Autodesk.AutoCAD.Runtime) so that this library runs without AutoCAD.
Namespace Autodesk.AutoCAD.Runtime

    ''' <summary>
    ''' Only nine of the statuses, unlike AutoCAD's ErrorStatus, which has many more.
    ''' </summary>
    Public Enum ErrorStatus
        InvalidInput = 3
        KeyNotFound = 52
        NotOpenForWrite = 62
        UnknownHandle = 63
        WasErased = 84
        InvalidSymbolTableName = 101
        FileNotFound = 125
        DuplicateKey = 140
        NullObjectId = 161
    End Enum

    Public Enum LispDataType
        Text = 5005
        Nil = 5019
    End Enum

    Public Class Exception
        Inherits System.Exception
        Public ReadOnly Property ErrorStatus As ErrorStatus

        Public Sub New(status As ErrorStatus, message As String)
            MyBase.New(message)
            ErrorStatus = status
        End Sub
    End Class

    <AttributeUsage(AttributeTargets.Method)>
    Public Class LispFunctionAttribute
        Inherits Attribute
        Public ReadOnly Property GlobalName As String

        Public Sub New(globalName As String)
            Me.GlobalName = globalName
        End Sub
    End Class

End Namespace
