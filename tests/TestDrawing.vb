Imports System.Globalization
Imports System.IO
Imports System.Reflection
Imports Autodesk.AutoCAD.ApplicationServices
Imports Autodesk.AutoCAD.ApplicationServices.Core
Imports Autodesk.AutoCAD.DatabaseServices
Imports TORTERIO.TORTERIOAcadConn

' The tests share the host's active document and the console, so they run one after another.
<Assembly: CollectionBehavior(DisableTestParallelization:=True)>

''' <summary>
''' Drawings for the tests: opened through the host stand-in as the active document, read back
''' from its model space; console in- and output of the command line; private members by reflection.
''' </summary>
Friend Module TestDrawing

    Friend Function OpenDrawing(ByVal ParamArray Records() As String) As Document
        CultureInfo.CurrentUICulture = New CultureInfo("en-US")
        Dim DrawingFile As String = Path.GetTempFileName()
        File.WriteAllLines(DrawingFile, Records)
        Return Application.DocumentManager.Open(DrawingFile)
    End Function

    Friend Function Entities(ByVal Doc As Document) As List(Of Entity)
        Dim ret As New List(Of Entity)
        Using TrAct As Transaction = Doc.TransactionManager.StartTransaction()
            For Each EntId As ObjectId In TORTERIOAcTools.getModelSpace(TrAct, Doc.Database, OpenMode.ForRead)
                ret.Add(TrAct.GetObject(EntId, OpenMode.ForRead))
            Next
            TrAct.Commit()
        End Using
        Return ret
    End Function

    Friend Function SavedText(ByVal Doc As Document) As String
        Dim DrawingFile As String = Path.GetTempFileName()
        Doc.Database.SaveAs(DrawingFile)
        Return File.ReadAllText(DrawingFile)
    End Function

    ''' <summary>Runs Work with Input as standard input and returns what it wrote to standard output.</summary>
    Friend Function CommandLine(ByVal Work As Action, Optional ByVal Input As String = "") As String
        Dim OldIn As TextReader = Console.In, OldOut As TextWriter = Console.Out
        Dim Output As New StringWriter
        Console.SetIn(New StringReader(Input))
        Console.SetOut(Output)
        Try
            Work()
        Finally
            Console.SetIn(OldIn)
            Console.SetOut(OldOut)
        End Try
        Return Output.ToString
    End Function

    Friend Function CallPrivate(ByVal Target As Object, ByVal Name As String, ByVal ParamArray Args() As Object) As Object
        Return Target.GetType.GetMethod(Name, BindingFlags.NonPublic Or BindingFlags.Instance).Invoke(Target, Args)
    End Function

    ''' <summary>Layer and attribute texts of the one marker block in the drawing.</summary>
    Friend Function MarkerTexts(ByVal Doc As Document) As String()
        Dim BlkRef As BlockReference = Entities(Doc).OfType(Of BlockReference).Single
        Dim ret As New List(Of String) From {BlkRef.Layer}
        Using TrAct As Transaction = Doc.TransactionManager.StartTransaction()
            For Each AttId As ObjectId In BlkRef.AttributeCollection
                ret.Add(CType(TrAct.GetObject(AttId, OpenMode.ForRead), AttributeReference).TextString)
            Next
            TrAct.Commit()
        End Using
        Return ret.ToArray
    End Function

    Friend Function CirclePoints(ByVal Cx As Double, ByVal Cy As Double, ByVal Radius As Double, ByVal Count As Integer) As String
        Return String.Join(" ", Enumerable.Range(0, Count).Select(Function(I) String.Format(CultureInfo.InvariantCulture, "{0},{1}",
            Cx + Radius * Math.Cos(I * 2 * Math.PI / Count), Cy + Radius * Math.Sin(I * 2 * Math.PI / Count))))
    End Function

End Module
