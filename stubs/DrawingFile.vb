' Stand-in for the CAD host's API (the host program can't be had here and is not rebuilt):
' the drawing file, a plain text stand-in for the host's drawing files. One record a line, numbers
' in the invariant culture, angles in degrees, z optional:
'   LAYER name | BLOCK name [TAG ...] | LINE layer x,y[,z] x,y[,z] | ARC layer cx,cy[,cz] r startDeg endDeg
'   CIRCLE layer cx,cy[,cz] r | LWPOLYLINE layer OPEN|CLOSED x,y ... | POLYLINE layer OPEN|CLOSED x,y ...
'   POINT layer x,y[,z] | INSERT layer block x,y[,z], followed by its ATTRIB TAG text lines
Imports System.Globalization
Imports System.IO
Imports System.Text
Imports Autodesk.AutoCAD.Geometry

Namespace Autodesk.AutoCAD.DatabaseServices

    Friend Module DrawingFile
        Private ReadOnly Inv As CultureInfo = CultureInfo.InvariantCulture

        ''' <summary>
        ''' Unlike Database.ReadDwgFile in AutoCAD, which reads binary DWG drawings, this reads only
        ''' the line records listed above. Any other record, or a malformed one, throws a
        ''' FormatException that names the file and the 1-based line number.
        ''' </summary>
        Friend Function Read(fileName As String) As Database
            Dim db As New Database()
            Dim ms = db.ModelSpaceRecord()
            Dim lastRef As BlockReference = Nothing
            Dim lines = File.ReadAllLines(fileName)
            For n = 0 To lines.Length - 1
                Dim f = lines(n).Split({" "c, ControlChars.Tab}, StringSplitOptions.RemoveEmptyEntries)
                If f.Length = 0 OrElse f(0).StartsWith("#") Then Continue For
                Try
                    Dim kind = f(0).ToUpperInvariant()
                    If kind = "ATTRIB" Then
                        If lastRef Is Nothing Then Throw New FormatException("ATTRIB without INSERT.")
                        Dim rest = lines(n).TrimStart().Substring(6).TrimStart()
                        Dim sp = rest.IndexOf(" "c)
                        lastRef.AttributeCollection.AppendAttribute(New AttributeReference With {
                            .Tag = If(sp < 0, rest, rest.Substring(0, sp)), .TextString = If(sp < 0, "", rest.Substring(sp + 1)),
                            .Position = lastRef.Position, .LayerId = lastRef.LayerId})
                        Continue For
                    End If
                    lastRef = Nothing
                    If kind = "LAYER" Then
                        LayerOf(db, f(1))
                    ElseIf kind = "BLOCK" Then
                        Dim b As New BlockTableRecord With {.Name = f(1)}
                        db.Blocks().Add(b)
                        For i = 2 To f.Length - 1
                            b.AppendEntity(New AttributeDefinition With {.Tag = f(i)})
                        Next
                    Else
                        Dim e = MakeEntity(db, kind, f)
                        e.LayerId = LayerOf(db, f(1))
                        ms.AppendEntity(e)
                        lastRef = TryCast(e, BlockReference)
                    End If
                Catch ex As Exception
                    Throw New FormatException(fileName & ", line " & (n + 1) & ": " & ex.Message, ex)
                End Try
            Next
            Return db
        End Function

        Private Function MakeEntity(db As Database, kind As String, f() As String) As Entity
            Select Case kind
                Case "LINE"
                    Return New Line(Pt(f(2)), Pt(f(3)))
                Case "ARC"
                    Return New Arc(Pt(f(2)), Vector3d.ZAxis, Num(f(3)), Num(f(4)) * Math.PI / 180, Num(f(5)) * Math.PI / 180)
                Case "CIRCLE"
                    Return New Circle(Pt(f(2)), Vector3d.ZAxis, Num(f(3)))
                Case "LWPOLYLINE"
                    Return New Polyline With {.Closed = IsClosed(f(2)), .Verts = f.Skip(3).Select(AddressOf Pt).ToList()}
                Case "POLYLINE"
                    Dim pts As New Point3dCollection
                    For Each s In f.Skip(3)
                        pts.Add(Pt(s))
                    Next
                    Return New Polyline2d(pts, IsClosed(f(2)))
                Case "POINT"
                    Return New DBPoint(Pt(f(2)))
                Case "INSERT"
                    Return New BlockReference(Pt(f(3)), db.Blocks()(f(2)))
            End Select
            Throw New FormatException("Unknown record '" & kind & "'.")
        End Function

        Private Function IsClosed(s As String) As Boolean
            If s.ToUpperInvariant() = "CLOSED" Then Return True
            If s.ToUpperInvariant() = "OPEN" Then Return False
            Throw New FormatException("OPEN or CLOSED expected.")
        End Function

        Private Function LayerOf(db As Database, name As String) As ObjectId
            Dim lt = db.Layers()
            If lt.Has(name) Then Return lt(name)
            Return lt.Add(New LayerTableRecord With {.Name = name})
        End Function

        Private Function Num(s As String) As Double
            Return Double.Parse(s, NumberStyles.Float, Inv)
        End Function

        Private Function Pt(s As String) As Point3d
            Dim c = s.Split(","c)
            If c.Length < 2 OrElse c.Length > 3 Then Throw New FormatException("Point x,y[,z] expected: '" & s & "'.")
            Return New Point3d(Num(c(0)), Num(c(1)), If(c.Length = 3, Num(c(2)), 0))
        End Function

        ''' <summary>
        ''' Unlike Database.SaveAs in AutoCAD, which keeps the whole drawing, this writes only some
        ''' of it: the layer names, each block with its attribute tags, and the model-space entities
        ''' of the listed kinds with the attributes of each reference. Paper space and any other
        ''' block contents are dropped, and so are colours and linetypes. Any other entity type
        ''' throws NotSupportedException.
        ''' </summary>
        Friend Sub Write(db As Database, fileName As String)
            Dim sb As New StringBuilder
            For Each id In db.Layers()
                sb.AppendLine("LAYER " & DirectCast(id.Obj, LayerTableRecord).Name)
            Next
            For Each id In db.Blocks()
                Dim b = DirectCast(id.Obj, BlockTableRecord)
                If b.Name = BlockTableRecord.ModelSpace Then Continue For
                sb.AppendLine("BLOCK " & b.Name & String.Concat(b.Select(Function(i) i.Obj).OfType(Of AttributeDefinition).Select(Function(a) " " & a.Tag)))
            Next
            For Each id In db.ModelSpaceRecord()
                Dim e = DirectCast(id.Obj, Entity)
                sb.AppendLine("# handle " & e.Handle.ToString())
                sb.AppendLine(Record(e))
                If TypeOf e Is BlockReference Then
                    For Each a In DirectCast(e, BlockReference).AttributeCollection.Where(Function(i) Not i.IsErased)
                        Dim ar = DirectCast(a.Obj, AttributeReference)
                        sb.AppendLine("ATTRIB " & ar.Tag & " " & ar.TextString)
                    Next
                End If
            Next
            File.WriteAllText(fileName, sb.ToString())
        End Sub

        Private Function Record(e As Entity) As String
            Dim head = " " & e.Layer & " "
            If TypeOf e Is Line Then
                Dim l = DirectCast(e, Line)
                Return "LINE" & head & FmtPt(l.StartPoint) & " " & FmtPt(l.EndPoint)
            ElseIf TypeOf e Is Arc Then
                Dim a = DirectCast(e, Arc)
                Return "ARC" & head & FmtPt(a.Center) & " " & Fmt(a.Radius) & " " & Fmt(a.StartAngle * 180 / Math.PI) & " " & Fmt(a.EndAngle * 180 / Math.PI)
            ElseIf TypeOf e Is Circle Then
                Dim c = DirectCast(e, Circle)
                Return "CIRCLE" & head & FmtPt(c.Center) & " " & Fmt(c.Radius)
            ElseIf TypeOf e Is Polyline OrElse TypeOf e Is Polyline2d Then
                Dim c = DirectCast(e, Curve)
                Return If(TypeOf e Is Polyline, "LWPOLYLINE", "POLYLINE") & head & If(c.Closed, "CLOSED", "OPEN") & String.Concat(c.Verts.Select(Function(v) " " & FmtPt(v)))
            ElseIf TypeOf e Is DBPoint Then
                Return "POINT" & head & FmtPt(DirectCast(e, DBPoint).Position)
            ElseIf TypeOf e Is BlockReference Then
                Dim b = DirectCast(e, BlockReference)
                Return "INSERT" & head & b.Name & " " & FmtPt(b.Position)
            End If
            Throw New NotSupportedException("No drawing file record for " & e.GetType().Name & ".")
        End Function

        Private Function Fmt(v As Double) As String
            Dim r = Math.Round(v, 10)
            If r = 0 Then r = 0
            Return r.ToString("0.##########", Inv)
        End Function

        Private Function FmtPt(v As Point3d) As String
            Return Fmt(v.X) & "," & Fmt(v.Y) & If(v.Z <> 0, "," & Fmt(v.Z), "")
        End Function
    End Module

End Namespace
