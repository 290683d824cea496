' Stands in for AutoCAD's API (Autodesk.AutoCAD.EditorInput) so that this library runs without AutoCAD:
' the prompts are answered by what the user types on standard input.
Namespace Autodesk.AutoCAD.EditorInput

    Public Enum PromptStatus
        [Error] = -5001
        Cancel = -5002
        None = 5000
        OK = 5100
    End Enum

    Public Class PromptPointOptions
        Public Property Message As String
        Public Property AllowNone As Boolean
        Public Property BasePoint As Point3d
        Public Property UseBasePoint As Boolean

        Public Sub New(message As String)
            Me.Message = message
        End Sub
    End Class

    Public Class PromptPointResult
        Public ReadOnly Property Status As PromptStatus
        Public ReadOnly Property Value As Point3d

        Friend Sub New(status As PromptStatus, value As Point3d)
            Me.Status = status : Me.Value = value
        End Sub
    End Class

    Public Class PromptSelectionOptions
        Public Property MessageForAdding As String
        Public Property RejectObjectsOnLockedLayers As Boolean
    End Class

    Public Class SelectionSet
        Private ReadOnly ids As ObjectId()

        Friend Sub New(ids As ObjectId())
            Me.ids = ids
        End Sub

        Public ReadOnly Property Count As Integer
            Get
                Return ids.Length
            End Get
        End Property

        Public Function GetObjectIds() As ObjectId()
            Return ids
        End Function
    End Class

    Public Class PromptSelectionResult
        Public ReadOnly Property Status As PromptStatus
        Public ReadOnly Property Value As SelectionSet

        Friend Sub New(status As PromptStatus, value As SelectionSet)
            Me.Status = status : Me.Value = value
        End Sub
    End Class

    ''' <summary>Keeps the entities that pass its -4 AND/OR groups, 0 entity names and 2 block-name wildcards.</summary>
    Public Class SelectionFilter
        Private ReadOnly values As TypedValue()

        Public Sub New(value As TypedValue())
            values = value
        End Sub

        Friend Function Passes(ent As Entity) As Boolean
            Return Group(ent, 0, "AND", False)
        End Function

        ''' <summary>Joins the items from position to the group's closing marker, or to the end where not nested, by op.</summary>
        Private Function Group(ent As Entity, ByRef position As Integer, op As String, nested As Boolean) As Boolean
            Dim result = (op = "AND")
            While position < values.Length
                Dim item = values(position)
                position += 1
                Dim pass As Boolean
                Select Case item.TypeCode
                    Case -4
                        Dim marker = CStr(item.Value).ToUpperInvariant()
                        If nested AndAlso marker = op & ">" Then Return result
                        ' Any -4 marker but <AND and <OR, such as <NOT, <XOR or a relational
                        ' operator, throws here, and GetSelection then reports Error; AutoCAD's
                        ' selection filters accept those markers.
                        If marker <> "<AND" AndAlso marker <> "<OR" Then Throw New Runtime.Exception(Runtime.ErrorStatus.InvalidInput, "Bad filter marker " & marker)
                        pass = Group(ent, position, marker.Substring(1), True)
                    Case 0
                        pass = Matches(DxfName(ent), CStr(item.Value))
                    Case 2
                        pass = TypeOf ent Is BlockReference AndAlso Matches(CType(ent, BlockReference).Name, CStr(item.Value))
                    Case Else
                        ' Every group code but 0 and 2, such as 8 for the layer, throws here,
                        ' while AutoCAD filters on many more codes.
                        Throw New Runtime.Exception(Runtime.ErrorStatus.InvalidInput, "Unsupported filter code " & item.TypeCode)
                End Select
                result = If(op = "AND", result And pass, result Or pass)
            End While
            If nested Then Throw New Runtime.Exception(Runtime.ErrorStatus.InvalidInput, "Unbalanced filter")
            Return result
        End Function

        Private Shared Function DxfName(ent As Entity) As String
            Select Case ent.GetType().Name
                Case "Polyline" : Return "LWPOLYLINE"
                Case "DBText" : Return "TEXT"
                Case "BlockReference" : Return "INSERT"
                Case "AttributeDefinition" : Return "ATTDEF"
                Case Else : Return ent.GetType().Name.ToUpperInvariant()
            End Select
        End Function

        ''' <summary>AutoCAD wildcards, case ignored: comma-separated patterns with * ? # @ [...] and ` to escape.</summary>
        Private Shared Function Matches(name As String, wildcards As String) As Boolean
            ' A leading ~ (every name but the pattern) and . (a non-alphanumeric character), which
            ' AutoCAD wildcards accept, are compared as literal characters by Like here, and ~
            ' inside brackets is a member rather than a negation.
            For Each pattern In wildcards.ToUpperInvariant().Split(","c)
                Dim likePattern As New Text.StringBuilder()
                For i = 0 To pattern.Length - 1
                    If pattern(i) = "`"c AndAlso i < pattern.Length - 1 Then
                        i += 1
                        likePattern.Append("[" & pattern(i) & "]")
                    Else
                        likePattern.Append(If(pattern(i) = "@"c, "[A-Z]", pattern(i)))
                    End If
                Next
                If name.ToUpperInvariant() Like likePattern.ToString() Then Return True
            Next
            Return False
        End Function
    End Class

    Public Class Editor
        Private ReadOnly document As Document

        Friend Sub New(document As Document)
            Me.document = document
        End Sub

        Public Property CurrentUserCoordinateSystem As Matrix3d = Matrix3d.Identity

        Public Sub WriteMessage(message As String, ParamArray parameter As Object())
            Console.Write(If(parameter.Length = 0, message, String.Format(message, parameter)))
        End Sub

        ''' <summary>Reads x,y[,z] in the UCS; a blank line gives None where AllowNone, the end of input Cancel.</summary>
        Public Function GetPoint(options As PromptPointOptions) As PromptPointResult
            Do
                Console.Write(options.Message & If(options.UseBasePoint, " <base " & options.BasePoint.ToString() & ">", "") & ": ")
                Dim answer = Console.ReadLine()
                If answer Is Nothing Then Return New PromptPointResult(PromptStatus.Cancel, Nothing)
                If answer.Trim() = "" AndAlso options.AllowNone Then Return New PromptPointResult(PromptStatus.None, Nothing)
                Dim c(2) As Double
                Dim parts = answer.Split(","c)
                If parts.Length >= 2 AndAlso parts.Length <= 3 AndAlso Enumerable.Range(0, parts.Length).All(
                        Function(i) Double.TryParse(parts(i), Globalization.NumberStyles.Float, Globalization.CultureInfo.InvariantCulture, c(i))) Then
                    Return New PromptPointResult(PromptStatus.OK, New Point3d(c(0), c(1), c(2)))
                End If
                Console.WriteLine("Invalid point.")
            Loop
        End Function

        ''' <summary>Reads ALL, every entity of the current space that passes the filter; anything else selects nothing.</summary>
        Public Function GetSelection(options As PromptSelectionOptions, filter As SelectionFilter) As PromptSelectionResult
            Console.Write(options.MessageForAdding & ": ")
            Dim answer = Console.ReadLine()
            ' Only a typed ALL selects here; AutoCAD lets the user pick objects, windows and other
            ' modes at this prompt.
            If answer Is Nothing OrElse Not answer.Trim().Equals("ALL", StringComparison.OrdinalIgnoreCase) Then Return New PromptSelectionResult(PromptStatus.Error, Nothing)
            Dim space = CType(document.Database.CurrentSpaceId.Target, BlockTableRecord)
            Try
                Dim ids = space.Items.Where(Function(e) Not e.IsErased AndAlso (filter Is Nothing OrElse filter.Passes(e))).Select(Function(e) e.ObjectId).ToArray()
                If ids.Length = 0 Then Return New PromptSelectionResult(PromptStatus.Error, Nothing)
                Return New PromptSelectionResult(PromptStatus.OK, New SelectionSet(ids))
            Catch ex As Runtime.Exception
                Return New PromptSelectionResult(PromptStatus.Error, Nothing)
            End Try
        End Function
    End Class

End Namespace
