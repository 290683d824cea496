' Stands in for AutoCAD's API (Autodesk.AutoCAD.DatabaseServices) so that this library runs without AutoCAD:
' reads the stand-in's own plain text drawing format, which the README describes, in place of a DWG file.
Namespace Autodesk.AutoCAD.DatabaseServices

    Partial Public Class Database

        ''' <summary>
        ''' mode, allowCPConversion and password are ignored. Unlike AutoCAD, which reads a DWG
        ''' file, this reads text lines into the database's existing model space. Any failing line,
        ''' including an INSERT of an undefined block, becomes one InvalidInput exception naming the
        ''' file and line.
        ''' </summary>
        Public Sub ReadDwgFile(fileName As String, mode As IO.FileShare, allowCPConversion As Boolean, password As String)
            If Not IO.File.Exists(fileName) Then Throw New Runtime.Exception(Runtime.ErrorStatus.FileNotFound, "No drawing " & fileName)
            Dim model = CType(CurrentSpaceId.Target, BlockTableRecord)
            Dim space = model
            Dim lineNumber = 0
            For Each fileLine In IO.File.ReadLines(fileName)
                lineNumber += 1
                Dim line = fileLine.Trim()
                If line = "" OrElse line.StartsWith("#") Then Continue For
                Dim words = line.Split(" "c, StringSplitOptions.RemoveEmptyEntries)
                Dim rest = Function(n As Integer) line.Split(" "c, n + 1, StringSplitOptions.RemoveEmptyEntries).ElementAtOrDefault(n)
                Try
                    Select Case words(0).ToUpperInvariant()
                        Case "INSUNITS" : Insunits = CType(Integer.Parse(words(1)), UnitsValue)
                        Case "ANNOTATIVE" : AnnotativeDwg = (words(1) = "1")
                        Case "BLOCK"
                            space = New BlockTableRecord With {.Name = words(1)}
                            Blocks.Add(space)
                        Case "END" : space = model
                        Case "LINE" : space.AppendEntity(New Line(ParsePoint(words(1)), ParsePoint(words(2))))
                        Case "POLYLINE"
                            Dim pline As New Polyline(words.Length - 1)
                            For i = 1 To words.Length - 1
                                Dim p = ParsePoint(words(i))
                                pline.AddVertexAt(i - 1, New Point2d(p.X, p.Y), 0, 0, 0)
                            Next
                            space.AppendEntity(pline)
                        Case "TEXT" : space.AppendEntity(New DBText With {.Position = ParsePoint(words(1)), .TextString = If(rest(2), "")})
                        Case "ATTDEF" : space.AppendEntity(New AttributeDefinition With {.Position = ParsePoint(words(1)), .Tag = words(2), .TextString = If(rest(3), "")})
                        Case "INSERT"
                            Dim reference As New BlockReference(ParsePoint(words(2)), Blocks(words(1)))
                            If words.Length > 3 Then reference.ScaleFactors = New Scale3d(Number(words(3)), Number(words(3)), Number(words(3)))
                            If words.Length > 4 Then reference.Rotation = Number(words(4))
                            space.AppendEntity(reference)
                        Case "HATCH" : space.AppendEntity(New Hatch())
                        Case Else : Throw New FormatException("Unknown record " & words(0))
                    End Select
                Catch ex As Exception
                    Throw New Runtime.Exception(Runtime.ErrorStatus.InvalidInput, fileName & ":" & lineNumber & ": " & ex.Message)
                End Try
            Next
        End Sub

        Private Shared Function Number(text As String) As Double
            Return Double.Parse(text, Globalization.CultureInfo.InvariantCulture)
        End Function

        Private Shared Function ParsePoint(text As String) As Point3d
            Dim c = text.Split(","c).Select(AddressOf Number).ToArray()
            Return New Point3d(c(0), c(1), If(c.Length > 2, c(2), 0))
        End Function
    End Class

End Namespace
