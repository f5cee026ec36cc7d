Imports System.Globalization
Imports TORTERIO.CBox.CBoxToolsCAD

''' <summary>Settings keep their old value on a bad one; the start loads and names the functions.</summary>
Public Class SettingsAndStartTests

    <Fact>
    Public Sub BadSettingsAreReportedAndTheOldValueKept()
        ' OpenDrawing sets the UI culture to en-US, and the asserted messages below are the
        ' English texts, so they depend on that call.
        OpenDrawing()
        Dim Extend As New AcScriptObjects__GeomClean_Extend
        Dim Parallels As New AcScriptObjects__GeomClean_FindCloseParallels
        Dim SmallCurves As New AcScriptObjects__GeomClean_FindSmallCurves
        Dim Snap As New AcScriptObjects__GeomClean_SnapToExistingGeom
        ' CommandLine redirects the console, so whatever the setters print on rejecting a value
        ' ends up in Output instead of the test runner's console.
        Dim Output = CommandLine(Sub()
                                     Extend.ExtendTolerance = 0.0
                                     Parallels.ToleranceAsCloseParallel = -1.0
                                     SmallCurves.Distance = -1.0
                                     Snap.DistTolerancee = -1.0
                                 End Sub)
        ' Each expected number is the value the object already held. ExtendTolerance rejects 0.0
        ' because it must be strictly positive, while the other three reject -1.0 because they
        ' only have to be non-negative.
        Assert.Equal({0.001, 0.02, 0.01, 0.01}, {Extend.ExtendTolerance, Parallels.ToleranceAsCloseParallel, SmallCurves.Distance, Snap.DistTolerancee})
        Assert.Contains("Value for tolerance has to be > 0.0", Output)
        Assert.Contains("Value for 'Tolerance 2' has to be >= 0.0", Output)
        Assert.Contains("Value for 'Distance' has to be >= 0.0", Output)
        Assert.Contains("Value for 'Distance max' has to be >= 0.0", Output)
    End Sub

    <Fact>
    Public Sub EmptyFiltersFallBackToAll()
        ' Both an empty string and Nothing are expected to turn into the "*" wildcard.
        Dim Extend As New AcScriptObjects__GeomClean_Extend With {.BorderLayerFilter = "", .EdgesLayerFilter = Nothing}
        Dim Parallels As New AcScriptObjects__GeomClean_FindCloseParallels With {.LayerFilter = "", .ObjectFilter = ""}
        Dim Snap As New AcScriptObjects__GeomClean_SnapToExistingGeom With {.LayerFilter_ObjectsToHandle = "", .LayerFilter_DestGeom = ""}
        Assert.Equal({"*", "*", "*", "*", "*", "*"}, {Extend.BorderLayerFilter, Extend.EdgesLayerFilter, Parallels.LayerFilter, Parallels.ObjectFilter, Snap.LayerFilter_ObjectsToHandle, Snap.LayerFilter_DestGeom})
    End Sub

    <Fact>
    Public Sub InitializeLoadsTheFiveFunctionsNamedInTheUserInterfaceLanguage()
        Dim App As New CBoxApplication
        App.Initialize()
        ' The names are sorted ordinally, so the comparison does not depend on the current culture
        ' and the load order, and it requires exactly these five types.
        Assert.Equal({"AcScriptObjects__GeomClean_Extend", "AcScriptObjects__GeomClean_FindCloseParallels", "AcScriptObjects__GeomClean_FindSmallCurves",
                      "AcScriptObjects__GeomClean_SegmentedCurveToCurve", "AcScriptObjects__GeomClean_SnapToExistingGeom"},
                     CBoxApplication.Functions.Select(Function(F) F.GetType.Name).OrderBy(Function(N) N, StringComparer.Ordinal))
        ' The culture is saved and restored in Finally because all tests share the process and run
        ' one after another.
        Dim OldCulture = CultureInfo.CurrentUICulture
        Try
            CultureInfo.CurrentUICulture = New CultureInfo("de-DE")
            ' Single also fails if Initialize loaded more than one Extend instance.
            Dim Extend = CBoxApplication.Functions.OfType(Of AcScriptObjects__GeomClean_Extend).Single
            Assert.Equal("Unterlängen verlängern", Extend.AcScriptItemName_DISPLAY)
            Assert.Equal("Geometrie bereinigen: " & vbNewLine & "Unterlängen verlängern", Extend.AcScriptItemDescription)
            ' The same instance gives the English text after the switch, so the description is
            ' looked up on each read rather than fixed when the object was created.
            CultureInfo.CurrentUICulture = New CultureInfo("en-US")
            Assert.Equal("Geometry cleanup: " & vbNewLine & "Extend Undershoot", Extend.AcScriptItemDescription)
        Finally
            CultureInfo.CurrentUICulture = OldCulture
        End Try
    End Sub

End Class
