' Stands in for AutoCAD's API (Autodesk.AutoCAD.ApplicationServices) so that this library runs without AutoCAD:
' the application with its documents and system variables.
Namespace Autodesk.AutoCAD.ApplicationServices

    Public Class Document
        Public ReadOnly Property Database As Database
        Public ReadOnly Property Editor As Editor
        Public ReadOnly Property Name As String
        ''' <summary>Raised by LockDocument and lowered when its lock is disposed, so that a caller can see it.</summary>
        Public ReadOnly Property Locks As Integer

        Friend Sub New(name As String, data As Database)
            Me.Name = name : Database = data : Editor = New Editor(Me)
        End Sub

        Public Function LockDocument() As DocumentLock
            _Locks += 1
            Return New DocumentLock(Sub() _Locks -= 1)
        End Function
    End Class

    Public Class DocumentLock
        Implements IDisposable
        Private release As Action

        Friend Sub New(release As Action)
            Me.release = release
        End Sub

        Public Sub Dispose() Implements IDisposable.Dispose
            If release IsNot Nothing Then release()
            release = Nothing
        End Sub
    End Class

    Public Class DocumentCollection
        Implements IEnumerable(Of Document)
        Private ReadOnly documents As New List(Of Document)

        Public ReadOnly Property MdiActiveDocument As Document

        ''' <summary>Input, the host's part: a new drawing becomes the active document.</summary>
        Public Function Add(templateFileName As String) As Document
            Return Activate(New Document("Drawing" & (documents.Count + 1) & ".dwg", New Database(True, False)))
        End Function

        ''' <summary>Input, the host's part: a stand-in drawing file becomes the active document.</summary>
        Public Function Open(fileName As String, forReadOnly As Boolean) As Document
            Dim data As New Database(False, False)
            data.ReadDwgFile(fileName, IO.FileShare.ReadWrite, True, "")
            Return Activate(New Document(IO.Path.GetFullPath(fileName), data))
        End Function

        Private Function Activate(doc As Document) As Document
            documents.Add(doc)
            _MdiActiveDocument = doc
            HostApplicationServices.WorkingDatabase = doc.Database
            Return doc
        End Function

        Public Function GetEnumerator() As IEnumerator(Of Document) Implements IEnumerable(Of Document).GetEnumerator
            Return documents.GetEnumerator()
        End Function

        Private Function GetEnumerator1() As IEnumerator Implements IEnumerable.GetEnumerator
            Return GetEnumerator()
        End Function
    End Class

End Namespace

Namespace Autodesk.AutoCAD.ApplicationServices.Core

    Public NotInheritable Class Application
        Public Shared ReadOnly Property DocumentManager As New DocumentCollection()

        ''' <summary>A few of the host's system variables, each with the type that it takes.</summary>
        Private Shared ReadOnly variables As New Dictionary(Of String, Object)(StringComparer.OrdinalIgnoreCase) From {
            {"ATTREQ", 1S}, {"CMDECHO", 1S}, {"FILEDIA", 1S}, {"ORTHOMODE", 0S}, {"OSMODE", 4133S}, {"CLAYER", "0"}, {"TEXTSIZE", 2.5}}

        Public Shared Function GetSystemVariable(name As String) As Object
            If Not variables.ContainsKey(name) Then Throw New Runtime.Exception(Runtime.ErrorStatus.InvalidInput, "Unknown variable " & name)
            Return variables(name)
        End Function

        Public Shared Sub SetSystemVariable(name As String, value As Object)
            If value Is Nothing OrElse value.GetType() IsNot GetSystemVariable(name).GetType() Then
                Throw New Runtime.Exception(Runtime.ErrorStatus.InvalidInput, "Wrong value for " & name)
            End If
            variables(name) = value
        End Sub
    End Class

End Namespace
