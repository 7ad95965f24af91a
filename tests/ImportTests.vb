Imports Xunit
Imports cwUDTDEF
Imports cwOPTDEF

''' <summary>
''' Each test imports a PADS ASCII file through clsPADS.PADSFiletoUDT and checks the board model it
''' gives, in millimetres. xUnit builds a new instance of the class for every test and disposes it
''' afterwards, so the error fields start fresh each time. Dispose resets the shared options that
''' some tests change.
''' </summary>
Public Class ImportTests
    Implements IDisposable

    ''' <summary>
    ''' Set by each Import call; True when the importer reported any problem.
    ''' </summary>
    Private mErrorEncountered As Boolean
    ''' <summary>
    ''' Filled with the reported problems; stays Nothing after a clean import, as the first test
    ''' asserts.
    ''' </summary>
    Private mErrors As clsImportError()

    ''' <summary>
    ''' Passes the two error fields to the importer so tests can read them after the call. swapName
    ''' changes how bodies are named; see SwapNameNamesBodiesAfterPartTypes.
    ''' </summary>
    Private Function Import(ByVal path As String, Optional ByVal swapName As Boolean = False) As clsECADRevisions
        Return clsPADS.PADSFiletoUDT(path, mErrorEncountered, mErrors, swapName)
    End Function

    ''' <summary>Puts the host options back to their defaults after each test.</summary>
    Public Sub Dispose() Implements IDisposable.Dispose
        ' clsOptions.Instance is one shared object, so an option set by a test would carry into
        ' later tests without these resets. Any new option a test sets must also be reset here.
        With clsOptions.Instance
            .PADSEncoding = 0
            .PADSMountingHolePrefix = ""
            .IgnoreDecal = False
            .UseNewIDX3Project = False
            .PADSOnlyTopAndBottomLayers = False
            .ShowMultipleLayerVias = False
            .PADSCreateTeardrops = False
            .ThermalProperties = Nothing
        End With
    End Sub

    <Fact>
    Public Sub PADSFiletoUDTGivesTheBoardTheFileDescribes()
        ' board_mils.asc is in mils and the model is in millimetres. 1000 mils become 25.4 mm, so
        ' the 4000 by 3000 mil outline becomes 101.6 by 76.2.
        Dim revisions As clsECADRevisions = Import(DataFile("board_mils.asc"))
        Dim board As clsBoard = revisions.objECAD.Boards(0)

        Assert.False(mErrorEncountered)
        Assert.Null(mErrors)
        Assert.Equal("testboard", board.Name)

        ' The outline is the first extrusion and has four sides. Segment 1 is the right edge, from
        ' (101.6, 0) to (101.6, 76.2).
        Dim outline As clsExtrusion = board.Shape.Extrusions(0)
        Assert.Equal(4, outline.nLineSegments)
        Assert.Equal({101.6, 0.0, 101.6, 76.2}, {outline.LineSegments(1).x1, outline.LineSegments(1).y1, outline.LineSegments(1).x2, outline.LineSegments(1).y2})
        Assert.Equal(clsExtrusion.enmExtrudeType.etCutout, board.Shape.Extrusions(1).ExtrudeType)
        ' The cutout starts at x 86.36 mm, which is 3400 mils.
        Assert.Equal(86.36, board.Shape.Extrusions(1).LineSegments(0).x1, 6)
        Assert.Equal({clsLayer.layerType.Signal, clsLayer.layerType.LT_Dielectric, clsLayer.layerType.Signal}, revisions.objECAD.Layers.Select(Function(l) l.type).ToArray())
        Assert.Equal({0.036, 1.524, 0.036}, revisions.objECAD.Layers.Select(Function(l) Math.Round(l.height, 6)).ToArray())

        ' Without swapName each body is named after its decal.
        Assert.Equal({"DEC_A", "DEC_B"}, board.Components.Select(Function(c) c.Name).ToArray())
        Dim u1 As clsInstance = board.Components(0).Instances(0)
        Dim u2 As clsInstance = board.Components(1).Instances(0)
        ' The values are turned into strings so that mixed types fit one array. U2 is turned 90
        ' degrees and lies on the bottom side.
        Assert.Equal({"U1", "25.4", "25.4", "0", "True"}, {u1.RefDes, u1.Xpos.ToString(), u1.Ypos.ToString(), u1.Rotation.ToString(), u1.OnTop.ToString()})
        Assert.Equal({"U2", "76.2", "25.4", "90", "False"}, {u2.RefDes, u2.Xpos.ToString(), u2.Ypos.ToString(), u2.Rotation.ToString(), u2.OnTop.ToString()})
        ' Giving CAP_B no decal drops the pad count to 2, as
        ' APartTypeWithoutDecalsGetsNoPadsOfTheDecalBeforeIt shows.
        Assert.Equal(4, board.nPads)
        Assert.Equal(2, board.nHoles)
        ' U1's height of 2.54 mm matches its part.Geometry.Height attribute of 100mil.
        Assert.Equal(2.54, u1.InstanceHeight, 6)

        ' The single via lies at (2000, 1000) mils, which is (50.8, 25.4) mm.
        Assert.Equal(1, board.nVias)
        Assert.Equal({50.8, 25.4}, {board.Vias(0).Xpos, board.Vias(0).Ypos})
        Assert.Contains(board.Vias(0).Shape.Extrusions, Function(e) e.ExtrudeType = clsExtrusion.enmExtrudeType.ET_ZExtendPlate)
        ' The route from U1.1 to U2.1 changes layer at the via. It therefore comes out as two
        ' traces with the same name, the first ending at x 50.8, the via.
        Assert.Equal({"U1.1-U2.1", "U1.1-U2.1"}, board.Traces.Select(Function(t) t.Name).ToArray())
        Assert.Equal(50.8, board.Traces(0).Shape.Extrusions(0).LineSegments(0).x2, 6)
        Assert.Equal({"COPPER1", "POUR1"}, board.FilledAreas.Select(Function(f) f.Name).ToArray())
        ' The second filled area is the pour and carries its net name.
        Assert.Equal("GND", board.FilledAreas(1).SignalName)
        Assert.Equal(clsBaseComponent.ComponentType.txterdplane, board.CompKeepOuts(0).Type)
        Assert.Equal("HELLO BOARD", board.Notes(0).Text)
    End Sub

    <Fact>
    Public Sub SwapNameNamesBodiesAfterPartTypes()
        Dim board As clsBoard = Import(DataFile("board_mils.asc"), True).objECAD.Boards(0)

        ' With swapName the names trade places: bodies take the part type names, PartNumber takes
        ' the decal names, and the instance keeps its RefDes.
        Assert.Equal({"RES_A", "CAP_B"}, board.Components.Select(Function(c) c.Name).ToArray())
        Assert.Equal({"DEC_A", "DEC_B"}, board.Components.Select(Function(c) c.PartNumber).ToArray())
        Assert.Equal("U1", board.Components(0).Instances(0).RefDes)
    End Sub

    <Fact>
    Public Sub TerminalsLieAtTheSamePlaceInMilsAndMetricFiles()
        ' Both files describe the same board, one in mils and one in metric units, so the same
        ' millimetre values must come out of each.
        For Each file As String In {"board_mils.asc", "board_metric.asc"}
            Dim board As clsBoard = Import(DataFile(file)).objECAD.Boards(0)
            Dim pin As clsPin = board.Components(0).Pins(0)

            ' The pin sits 1.016 mm (40 mils) left of the part origin. The pad and hole at 24.384
            ' mm are U1's 25.4 mm less that offset, and the 0.889 mm drill is 35 mils.
            Assert.Equal({-1.016, 0.0}, {Math.Round(pin.Xpos, 6), Math.Round(pin.Ypos, 6)})
            Assert.Equal(24.384, board.Pads(0).Xpos, 6)
            Assert.Equal(24.384, board.Holes(0).Xpos, 6)
            Assert.Equal(0.889, board.Holes(0).Shape.Extrusions(0).LineSegments(0).Diameter, 6)
        Next
    End Sub

    <Fact>
    Public Sub AFileWithoutLinesGivesLinesAndBoardErrors()
        Dim text As String = IO.File.ReadAllText(DataFile("board_mils.asc"))
        ' This cuts the text from the *LINES* header up to the *VIA* header. That text holds the
        ' BOARD outline, so both a missing-lines error and a missing-board error follow.
        Dim lines As String = text.Substring(text.IndexOf("*LINES*"), text.IndexOf("*VIA*") - text.IndexOf("*LINES*"))

        Import(VariantOf("board_mils.asc", {lines, ""}))

        Assert.True(mErrorEncountered)
        Assert.Equal({clsImportError.enumCodes.PADSERR_CODE_LINESNOTPRESENT, clsImportError.enumCodes.PADSERR_CODE_BOARDNOTPRESENT}, mErrors.Select(Function(e) e.ErrorCode).ToArray())
        Assert.All(mErrors, Sub(e) Assert.Equal(clsImportError.enumSeverity.PADSERR_SEVERITY_ERROR, e.ErrorSeverity))
    End Sub

    <Fact>
    Public Sub AFileWithoutLayerInformationPutsLevelOneOnTheTopLayer()
        Dim text As String = IO.File.ReadAllText(DataFile("board_mils.asc"))
        ' This cuts the LAYER MIL block up to ATTRIBUTE VALUES, which must give exactly one
        ' warning about missing layer information.
        Dim layerBlock As String = text.Substring(text.IndexOf("LAYER MIL"), text.IndexOf("ATTRIBUTE VALUES") - text.IndexOf("LAYER MIL"))
        Dim revisions As clsECADRevisions = Import(VariantOf("board_mils.asc", {layerBlock, ""}))
        Dim board As clsBoard = revisions.objECAD.Boards(0)
        ' Level 1 maps to the last entry of Layers, so traces and copper on level 1 must land
        ' there.
        Dim top As Integer = revisions.objECAD.Layers.Length - 1

        Assert.Equal({clsImportError.enumCodes.PADSERR_CODE_LAYERINFONOTPRESENT}, mErrors.Select(Function(e) e.ErrorCode).ToArray())
        Assert.Equal(top, board.Traces(0).Shape.Extrusions(0).zMinLayer)
        Assert.Equal(top, board.FilledAreas.First(Function(f) f.Name = "COPPER1").Shape.Extrusions(0).zMinLayer)
    End Sub

    <Fact>
    Public Sub EachRouteIsWrittenOnceWhenAnEarlierPinPairWasCutAtThermals()
        ' route is the sample's text. thermalRoute breaks pin pair U1.1 U2.1 into pieces at
        ' THERMAL points on level 0 and adds a second pin pair. The Bottom layer also gets net
        ' NET1.
        Dim route As String = "U1.1 U2.1" & vbLf & "960  1000 1 10 0" & vbLf & "2000 1000 2 10 0 STANDARDVIA" & vbLf & "3000 960  2 10 0" & vbLf
        Dim thermalRoute As String = "U1.1 U2.1" & vbLf &
            "960 1000 1 10 0" & vbLf & "1200 1000 0 10 0 THERMAL" & vbLf & "1300 1000 0 10 0 THERMAL" & vbLf &
            "1500 1000 1 10 0" & vbLf & "1600 1000 1 10 0" & vbLf & "1700 1000 0 10 0 THERMAL" & vbLf & "1800 1000 0 10 0 THERMAL" & vbLf &
            "2100 1000 1 10 0" & vbLf & "2200 1000 1 10 0" & vbLf &
            "U1.2 U2.2" & vbLf & "1040 1000 1 10 0" & vbLf & "1040 1500 1 10 0" & vbLf
        Dim board As clsBoard = Import(VariantOf("board_mils.asc", {route, thermalRoute, "LAYER_NAME Bottom", "LAYER_NAME Bottom" & vbLf & "NET NET1"})).objECAD.Boards(0)

        ' Traces without segments are skipped, since they have no LineSegments(0) to read.
        Dim pieceStarts = board.Traces.Where(Function(t) t.Shape.Extrusions(0).nLineSegments > 0 AndAlso t.Name = "U1.1-U2.1").Select(Function(t) t.Shape.Extrusions(0).LineSegments(0).x1).ToArray()
        ' Every piece of U1.1-U2.1 must start at a different x, so no piece is written twice. One
        ' piece starts at 1500 mils, which is 38.1 mm.
        Assert.Equal(pieceStarts.Distinct().Count(), pieceStarts.Length)
        Assert.Contains(38.1, pieceStarts)
    End Sub

    <Fact>
    Public Sub MountingHolePrefixTurnsPartsIntoBoardHolesThatExport()
        ' Prefixes are separated by a semicolon. RES matches U1's part type RES_A, so U1 becomes a
        ' board hole and the DEC_A body disappears; XX matches nothing.
        clsOptions.Instance.PADSMountingHolePrefix = "XX;RES"
        Dim revisions As clsECADRevisions = Import(DataFile("board_mils.asc"))
        Dim board As clsBoard = revisions.objECAD.Boards(0)

        Assert.Equal({"DEC_B"}, board.Components.Select(Function(c) c.Name).ToArray())
        Dim hole As clsHole = board.Holes.Single(Function(h) h.Type = clsBaseComponent.ComponentType.CrossCount)
        ' The hole takes U1's place, (25.4, 25.4) mm, and the 0.889 mm drill of its terminal.
        Assert.Equal({25.4, 25.4, 0.889}, {hole.Xpos, hole.Ypos, Math.Round(hole.Shape.Extrusions(0).LineSegments(0).Diameter, 3)})

        Dim path As String = IO.Path.GetTempFileName()
        ' Writes the model back to a PADS file in mils and imports it again. The hole must come
        ' back at the same place and size.
        clsPADS.FromUDT(revisions, clsPADS.UnitsEnum.Mils, True).ToFile(path)
        hole = Import(path).objECAD.Boards(0).Holes.Single(Function(h) h.Type = clsBaseComponent.ComponentType.CrossCount)
        Assert.Equal({25.4, 25.4, 0.889}, {hole.Xpos, hole.Ypos, Math.Round(hole.Shape.Extrusions(0).LineSegments(0).Diameter, 3)})
    End Sub

    <Fact>
    Public Sub IgnoreDecalLeavesTheDecalOutOfBodyNames()
        ' Gives RES_A a second decal after a colon.
        Dim path As String = VariantOf("board_mils.asc", {"RES_A DEC_A UND", "RES_A DEC_A:DEC_B UND"})

        ' By default the part number shows the first decal in brackets; with IgnoreDecal it leaves
        ' the decal out.
        Assert.Equal("RES_A[DEC_A]", Import(path).objECAD.Boards(0).Components(0).PartNumber)
        clsOptions.Instance.IgnoreDecal = True
        Assert.Equal("RES_A", Import(path).objECAD.Boards(0).Components(0).PartNumber)
    End Sub

    <Fact>
    Public Sub OnlyTopAndBottomLayersGivesOneOutlineOverAllLayers()
        ' Inserts a third routing layer before ATTRIBUTE VALUES and keeps the closing brace of the
        ' layer section after it.
        Dim inner As String = "LAYER 3" & vbLf & "{" & vbLf & "LAYER_NAME Inner" & vbLf & "LAYER_TYPE ROUTING" & vbLf & "LAYER_THICKNESS 20" & vbLf & "COPPER_THICKNESS 0.7" & vbLf & "}" & vbLf & "}" & vbLf & vbLf & "ATTRIBUTE VALUES"
        Dim path As String = VariantOf("board_mils.asc", {"}" & vbLf & vbLf & "ATTRIBUTE VALUES", inner})
        ' The function imports again on each call, so it picks up the option set in between.
        Dim outlines = Function() Import(path).objECAD.Boards(0).Shape.Extrusions.Where(Function(e) e.ExtrudeType = clsExtrusion.enmExtrudeType.etBrdOutline).ToArray()

        ' With three copper layers the outline becomes two extrusions. With
        ' PADSOnlyTopAndBottomLayers there is a single outline spanning layers 0 to 2.
        Assert.Equal(2, outlines().Length)
        clsOptions.Instance.PADSOnlyTopAndBottomLayers = True
        Dim outline As clsExtrusion = outlines().Single()
        Assert.Equal({0, 2}, {outline.zMinLayer, outline.zMaxLayer})
    End Sub

    <Fact>
    Public Sub UseNewIDX3ProjectStacksTheLayerBounds()
        ' Without the option, layer bounds stay at 0. With it, each lower bound equals the upper
        ' bound of the layer below, so the top ends at 0.036 + 1.524 + 0.036 = 1.596 mm.
        Assert.Equal(0.0, Import(DataFile("board_mils.asc")).objECAD.Layers(2).upperBound)
        clsOptions.Instance.UseNewIDX3Project = True
        Dim layers As clsLayer() = Import(DataFile("board_mils.asc")).objECAD.Layers

        Assert.Equal(layers(1).upperBound, layers(2).lowerBound)
        Assert.Equal(0.036 + 1.524 + 0.036, layers(2).upperBound, 6)
    End Sub

    <Fact>
    Public Sub ShowMultipleLayerViasPlacesViasOnlyWhereTheLayerChanges()
        ' Marking the last route point, which is on level 2 like the point before it, as a via
        ' gives a second via. ShowMultipleLayerVias keeps only the via at 2000 mils, where the
        ' route goes from level 1 to level 2.
        Dim path As String = VariantOf("board_mils.asc", {"3000 960  2 10 0", "3000 960  2 10 0 STANDARDVIA"})

        Assert.Equal(2, Import(path).objECAD.Boards(0).nVias)
        clsOptions.Instance.ShowMultipleLayerVias = True
        Assert.Equal(1, Import(path).objECAD.Boards(0).nVias)
    End Sub

    <Fact>
    Public Sub CreateTeardropsAddsATeardropToTheVia()
        ' Adds a teardrop to the via point. Without PADSCreateTeardrops the via keeps two
        ' extrusions. With it, a four-segment teardrop outline is inserted as extrusion 1.
        Dim path As String = VariantOf("board_mils.asc", {"0 STANDARDVIA", "0 STANDARDVIA TEARDROP P 60 150 R"})

        Assert.Equal(2, Import(path).objECAD.Boards(0).Vias(0).Shape.nExtrusions)
        clsOptions.Instance.PADSCreateTeardrops = True
        Dim via As clsVia = Import(path).objECAD.Boards(0).Vias(0)
        Assert.Equal(3, via.Shape.nExtrusions)
        Assert.Equal(4, via.Shape.Extrusions(1).nLineSegments)
    End Sub

    <Fact>
    Public Sub EncodingOptionReadsTextInItsCodePage()
        ' Code page 1252 is Windows Western and 932 is Japanese Shift-JIS. The note text is
        ' written in those encodings.
        Dim western As String = VariantOf("board_mils.asc", {"HELLO BOARD", "Größe"}, Text.Encoding.GetEncoding(1252))
        Dim japanese As String = VariantOf("board_mils.asc", {"HELLO BOARD", "基板"}, Text.Encoding.GetEncoding(932))

        ' With the default setting of 0, the two non-ASCII letters read as question marks. Setting
        ' 2 reads the Western file correctly and setting 1 reads the Japanese one.
        Assert.Equal("Gr??e", Import(western).objECAD.Boards(0).Notes(0).Text)
        clsOptions.Instance.PADSEncoding = 2
        Assert.Equal("Größe", Import(western).objECAD.Boards(0).Notes(0).Text)
        clsOptions.Instance.PADSEncoding = 1
        Assert.Equal("基板", Import(japanese).objECAD.Boards(0).Notes(0).Text)
    End Sub
    <Fact>
    Public Sub AnEmptyTraceLeftAtALayerChangeIsTakenOffItsOwnLayer()
        ' Moving the via point to 0,0 must leave a single trace. Layers index 0 (level 2) counts
        ' it and index 2 (level 1) counts none, so the dropped trace is also removed from its
        ' layer's count.
        Dim revisions As clsECADRevisions = Import(VariantOf("board_mils.asc", {"2000 1000 2 10 0 STANDARDVIA", "0 0 2 10 0 STANDARDVIA"}))
        Dim layers As clsLayer() = revisions.objECAD.Layers

        Assert.Equal(1, revisions.objECAD.Boards(0).nTraces)
        Assert.Equal({1, 0}, {layers(0).nTraces, layers(2).nTraces})
    End Sub

    <Fact>
    Public Sub AnOvalFingerPadIsAsLongAsItsFingerLength()
        ' Replaces a terminal's pad with an oval finger. Its straight side must measure 1.016 mm,
        ' which is 40 mils.
        Dim board As clsBoard = Import(VariantOf("board_mils.asc", {"-2 50 S 0", "-2 20 OF 0 60 0"})).objECAD.Boards(0)
        Dim straight As clsLineSegment = board.Pads(2).Shape.Extrusions(0).LineSegments(0)

        Assert.Equal(1.016, Math.Round(Math.Sqrt((straight.x2 - straight.x1) ^ 2 + (straight.y2 - straight.y1) ^ 2), 6))
    End Sub

    <Fact>
    Public Sub APartTypeWithoutDecalsGetsNoPadsOfTheDecalBeforeIt()
        ' CAP_B now names a decal, NODECAL, that the file does not define. The pad count falls
        ' from 4 to 2 instead of reusing DEC_B's pads, and the NODECAL body has no extrusions.
        Dim board As clsBoard = Import(VariantOf("board_mils.asc", {"CAP_B DEC_B UND", "CAP_B NODECAL UND"})).objECAD.Boards(0)

        Assert.Equal(2, board.nPads)
        Assert.Null(board.Components.Single(Function(c) c.Name = "NODECAL").Shape.Extrusions)
    End Sub

    <Fact>
    Public Sub ABoardOutlineStartingWithAnArcKeepsThePartsInsideTheArc()
        ' The second outline starts with an arc point instead of a corner. All four pads must
        ' still be found.
        Dim outline As String = "CLOSED 5   10 0" & vbLf & "0    0" & vbLf & "4000 0" & vbLf & "4000 3000" & vbLf & "0    3000" & vbLf & "0    0" & vbLf
        Dim arcOutline As String = "CLOSED 5   10 0" & vbLf & "2000 0 2700 1800 500 0 3500 3000" & vbLf & "2000 3000" & vbLf & "0    3000" & vbLf & "0    0" & vbLf & "2000 0" & vbLf

        Assert.Equal(4, Import(VariantOf("board_mils.asc", {outline, arcOutline})).objECAD.Boards(0).nPads)
    End Sub
End Class
