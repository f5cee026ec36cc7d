Imports System.Reflection
Imports System.Windows.Forms
Imports Autodesk.AutoCAD.Runtime
Imports Acad = Autodesk.AutoCAD.ApplicationServices.Core.Application

''' <summary>
''' Start of the plug-in: the CAD host calls Initialize when it loads it; the command CBOX opens
''' the palette of the functions.
''' </summary>
Public Class CBoxApplication
    Implements IExtensionApplication

    ''' <summary>
    ''' The functions, created once and kept with their settings for the session.
    ''' </summary>
    Public Shared ReadOnly Functions As New List(Of CBoxBase)

    Public Sub Initialize() Implements IExtensionApplication.Initialize
        Dim Assy As Assembly = Assembly.GetExecutingAssembly
        Functions.Clear()
        For Each FuncType As Type In Assy.GetTypes
            If FuncType.IsSubclassOf(GetType(CBoxBase)) AndAlso Not FuncType.IsAbstract Then
                Dim Func As CBoxBase = Activator.CreateInstance(FuncType)
                If Func.initAssembly(IO.Path.GetDirectoryName(Assy.Location)) Then Functions.Add(Func)
            End If
        Next
    End Sub

    Public Sub Terminate() Implements IExtensionApplication.Terminate
    End Sub

    <CommandMethod("CBOX")>
    Public Sub ShowPalette()
        Using Pal As New CBoxPalette
            Pal.ShowDialog()
        End Using
    End Sub

End Class


''' <summary>
''' Lists the functions by name, shows the selected one's description and settings, and runs it
''' on the active drawing.
''' </summary>
Public Class CBoxPalette
    Inherits Form

    Private ReadOnly lstFunctions As New ListBox With {.Dock = DockStyle.Left, .Width = 340, .DisplayMember = "AcScriptItemName_DISPLAY"}
    Private ReadOnly txtDescription As New TextBox With {.Dock = DockStyle.Top, .Height = 100, .Multiline = True, .ReadOnly = True}
    Private ReadOnly grdSettings As New PropertyGrid With {.Dock = DockStyle.Fill}
    Private ReadOnly btnExecute As New Button With {.Dock = DockStyle.Bottom, .Text = If(CBoxBase.LanguageCodeShort.StartsWith("DE"), "Ausführen", "Execute")}

    Public Sub New()
        Text = "CBox"
        Size = New Drawing.Size(960, 520)
        Controls.AddRange({grdSettings, txtDescription, btnExecute, lstFunctions})
        lstFunctions.Items.AddRange(CBoxApplication.Functions.ToArray)
        AddHandler lstFunctions.SelectedIndexChanged, Sub()
                                                          Dim Func As CBoxBase = lstFunctions.SelectedItem
                                                          txtDescription.Text = Func.AcScriptItemDescriptionsLong
                                                          grdSettings.SelectedObject = Func
                                                          btnExecute.Enabled = Func.AcScriptItemEnabled
                                                      End Sub
        AddHandler btnExecute.Click, Sub() CType(lstFunctions.SelectedItem, CBoxBase).executeFunction(Acad.DocumentManager.MdiActiveDocument)
        btnExecute.Enabled = False
        ' Escape closes the palette, also where no window manager gives it a title bar.
        KeyPreview = True
        AddHandler KeyDown, Sub(Sender, E) If E.KeyCode = Keys.Escape Then Close()
        If lstFunctions.Items.Count > 0 Then lstFunctions.SelectedIndex = 0
    End Sub

End Class
