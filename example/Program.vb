Imports System.Reflection
Imports Autodesk.AutoCAD.ApplicationServices.Core
Imports Autodesk.AutoCAD.Runtime

''' <summary>
''' The CAD host's part: opens the drawing named first as the active document, loads the plug-in,
''' runs the commands read from standard input, then writes the drawing to the file named second,
''' else to standard output.
''' </summary>
Module Program

    <STAThread>
    Sub Main(ByVal Args() As String)
        Dim Doc = Application.DocumentManager.Open(Args(0))
        Dim PlugIn As Assembly = GetType(TORTERIO.CBox.CBoxApplication).Assembly
        For Each AppType In PlugIn.GetTypes.Where(Function(T) GetType(IExtensionApplication).IsAssignableFrom(T))
            CType(Activator.CreateInstance(AppType), IExtensionApplication).Initialize()
        Next
        Console.Write("Command: ")
        Dim CmdName As String = Console.ReadLine()
        While CmdName IsNot Nothing
            Dim Cmd = PlugIn.GetTypes.SelectMany(Function(T) T.GetMethods).FirstOrDefault(
                Function(M) String.Equals(M.GetCustomAttribute(Of CommandMethodAttribute)?.GlobalName, CmdName.Trim, StringComparison.OrdinalIgnoreCase))
            If Cmd Is Nothing Then
                Console.WriteLine("Unknown command """ & CmdName.Trim & """.")
            Else
                Cmd.Invoke(If(Cmd.IsStatic, Nothing, Activator.CreateInstance(Cmd.DeclaringType)), Nothing)
            End If
            Console.Write(vbLf & "Command: ")
            CmdName = Console.ReadLine()
        End While
        Console.WriteLine()
        If Args.Length > 1 Then
            Doc.Database.SaveAs(Args(1))
        Else
            Dim TmpFile As String = IO.Path.GetTempFileName()
            Doc.Database.SaveAs(TmpFile)
            Console.Write(IO.File.ReadAllText(TmpFile))
            IO.File.Delete(TmpFile)
        End If
    End Sub

End Module
