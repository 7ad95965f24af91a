Imports Xunit
Imports cwUDTDEF

''' <summary>
''' Each test imports a PADS file with PADSFiletoUDT, exports the model with FromUDT and ToFile,
''' reads the written file back with ReadFromFile, and asserts on the parsed sections. xUnit builds
''' a new instance for each test and calls Dispose after it, which resets the shared Tesselate flag.
''' </summary>
Public Class ExportTests
    Implements IDisposable

    ''' <summary>
    ''' The error flag and error array are dropped, so a failed import shows up only as a failed
    ''' assertion or an exception further on.
    ''' </summary>
    Private Shared Function Import(ByVal path As String) As clsECADRevisions
        Dim errorEncountered As Boolean
        Dim errors As clsImportError() = Nothing
        Return clsPADS.PADSFiletoUDT(path, errorEncountered, errors, False)
    End Function

    ''' <summary>Exports the model with FromUDT and ToFile, then reads the written file back.</summary>
    Private Shared Function ExportAndRead(ByVal revisions As clsECADRevisions, ByVal units As clsPADS.UnitsEnum, ByVal swapName As Boolean) As clsPADS
        ' GetTempFileName gives a new file name on every call, so two exports in one test do not
        ' overwrite each other's file.
        Dim path As String = IO.Path.GetTempFileName()
        clsPADS.FromUDT(revisions, units, swapName).ToFile(path)
        Return clsPADS.ReadFromFile(path)
    End Function

    ''' <summary>
    ''' Builds "X,Y" pairs joined by spaces, so a whole outline is compared as one string. For
    ''' example, (0,0) and (4000,0) give "0,0 4000,0".
    ''' </summary>
    Private Shared Function XY(ByVal coords As clsPADS.CoOrdinateData()) As String
        Return String.Join(" ", coords.Select(Function(c) c.X & "," & c.Y))
    End Function

    ''' <summary>
    ''' Dispose runs even when a test's assertions fail, so the Tesselate = True set in
    ''' TesselateWritesArcsAsPointsOnTheArc cannot leak into later tests.
    ''' </summary>
    Public Sub Dispose() Implements IDisposable.Dispose
        clsPADS.Tesselate = False
    End Sub

    <Fact>
    Public Sub FromUDTAndToFileWriteTheModelAsPADS()
        Dim pads As clsPADS = ExportAndRead(Import(DataFile("board_mils.asc")), clsPADS.UnitsEnum.Mils, True)

        Assert.Equal(clsPADS.UnitsEnum.Mils, pads.Header.Units)
        Assert.Equal("testboard", pads.SystemParams.JobName)
        Dim board As clsPADS.LineData = pads.Lines.GetByType(clsPADS.LineDataCollection.LineDataTypeEnum.BOARD)(0)
        Assert.Equal({"CLOSED", "BRDCLS"}, board.Pieces.Select(Function(p) p.PieceType).ToArray())
        ' The outline is a 4000 by 3000 mil rectangle whose first point is repeated at the end.
        ' The second piece, BRDCLS, is the 300 by 300 cutout.
        Assert.Equal("0,0 4000,0 4000,3000 0,3000 0,0", XY(board.Pieces(0).Coords))
        Assert.Equal("3400,2400 3700,2400 3700,2700 3400,2700 3400,2400", XY(board.Pieces(1).Coords))
        Assert.Equal({"TOP", "BOTTOM"}, pads.LayerInfo.Layers.Select(Function(l) l.LayerName).ToArray())
        Assert.Equal(60.0, pads.LayerInfo.Layers(0).LayerThickness)

        ' With swapName True, each entry reads part type name then decal name (RES_A then DEC_A).
        ' SwapNameChoosesWhichNameBecomesThePartType expects the reverse when swapName is False.
        Assert.Equal({"RES_A:DEC_A", "CAP_B:DEC_B"}, pads.PartTypes.Select(Function(t) t.PartTypeName & ":" & t.DecalName).ToArray())
        Dim decal As clsPADS.PartDecalItem = pads.PartDecals(0)
        Assert.Equal({"-40,0", "40,0"}, decal.Terminals.Select(Function(t) t.Origin.X & "," & t.Origin.Y).ToArray())
        Assert.Equal(35.0, decal.Pads(0).PadStacks(0).DrillSize)
        Assert.True(decal.Pads(0).PadStacks(0).IsPlated)
        Assert.Equal(2, pads.PartDecals(1).Terminals.Length)
        Assert.Equal(clsPADS.PadStackData.ShapeEnum.Square, pads.PartDecals(1).Pads(0).PadStacks(0).Shape)
        Assert.Equal("CLOSED", decal.Pieces(0).PieceType)

        Assert.Equal({"U1 1000,1000 0 False", "U2 3000,1000 90 True"}, pads.Parts.Select(Function(p) p.RefDesignator & " " & p.Origin.X & "," & p.Origin.Y & " " & p.Orientation & " " & p.IsMirrored).ToArray())
        ' The height is written in mm with a unit suffix. 2.54mm is 100 mils.
        Assert.Equal("2.54mm", pads.AttributeInfo.AttEntries.First(Function(a) a.Number = "U1").Properties("Geometry.Height"))

        Assert.Equal({"STANDARDVIA", "20"}, {pads.Vias(0).Name, pads.Vias(0).DrillSize.ToString()})
        Dim route = pads.Routes(0).Signals(0).PinPairs(0)
        Assert.Equal({"U1", "1", "U2", "1"}, {route.RefDes1, route.PinNumber1, route.RefDes2, route.PinNumber2})
        ' The route starts at 960,1000, which is 40 mils left of U1's origin 1000,1000, matching
        ' the decal terminal at -40,0. It ends 40 mils from U2's origin 3000,1000, and the via is
        ' at the middle point.
        Assert.Equal({"960,1000", "2000,1000", "3000,960"}, route.RouteSegments.Select(Function(s) s.X & "," & s.Y).ToArray())
        Assert.Equal("STANDARDVIA", route.RouteSegments(1).Vianame)
        Assert.Equal({"COPPER1", "POUR1"}, pads.CopperPours.Select(Function(c) c.Name).ToArray())
        Assert.Equal("500,2000 1500,2000 1500,2800 500,2800 500,2000", XY(pads.CopperPours(1).Pieces(0).Coords))

        Dim keepout As clsPADS.PieceData = pads.Lines.FindByName("KEEPOUT1").Pieces(0)
        Assert.Equal({"KPTCLS", "P", "2500,2000 3000,2000 3000,2500 2500,2500 2500,2000"}, {keepout.PieceType, keepout.Restrictions, XY(keepout.Coords)})
        Assert.Equal({"HELLO BOARD", "500", "2500"}, {pads.Text(0).TextString, pads.Text(0).Origin.X.ToString(), pads.Text(0).Origin.Y.ToString()})
    End Sub

    <Fact>
    Public Sub MetricOutputWritesMillimetresAndKeepoutArcsMoveWithTheirLines()
        ' The array holds text pairs for VariantOf. The keepout header's count goes from 5 to 6,
        ' and its 3000,2500 corner becomes an arc ending at 3000,2500. The arc's box runs from
        ' 2600,2100 to 3000,2500, which gives centre 2800,2300 and radius 200.
        Dim corner As String = "3000 2000" & vbLf & "3000 2500" & vbLf
        Dim arcCorner As String = "3000 2000" & vbLf & "3000 2300 0 900 2600 2100 3000 2500" & vbLf & "2800 2500" & vbLf
        Dim path As String = VariantOf("board_mils.asc", {"KPTCLS 5   0  1 P", "KPTCLS 6   0  1 P", corner, arcCorner})
        Dim revisions As clsECADRevisions = Import(path)
        revisions.objECAD.Boards(0).CompKeepOuts(0).Instances(0).Xpos = 2.54

        Dim metric As clsPADS = ExportAndRead(revisions, clsPADS.UnitsEnum.Metric, True)
        Assert.Equal(clsPADS.UnitsEnum.Metric, metric.Header.Units)
        ' Mils to mm: 4000 × 0.0254 = 101.6 and 3000 × 0.0254 = 76.2.
        Assert.Equal("0,0 101.6,0 101.6,76.2 0,76.2 0,0", XY(metric.Lines.FindByName("BOARD0").Pieces(0).Coords))
        ' The decal terminal at -40 mils gives -40 × 0.0254 = -1.016 mm.
        Assert.Equal({-1.016, 0.0}, {metric.PartDecals(0).Terminals(0).Origin.X, metric.PartDecals(0).Terminals(0).Origin.Y})

        Dim mils As clsPADS = ExportAndRead(revisions, clsPADS.UnitsEnum.Mils, True)
        Dim arc As clsPADS.CoOrdinateData = mils.Lines.FindByName("KEEPOUT1").Pieces(0).Coords.First(Function(c) c.IncludeAngle <> 0)
        Assert.Equal({"2900,2300", "2500,2100", "2900,2500"}, {arc.X & "," & arc.Y, arc.LowerLeftPt.X & "," & arc.LowerLeftPt.Y, arc.UpperRightPt.X & "," & arc.UpperRightPt.Y})
    End Sub

    <Theory>
    <InlineData(clsPADS.UnitsEnum.Mils)>
    <InlineData(clsPADS.UnitsEnum.Inches)>
    Public Sub PadsAndHolesStayPutAfterExportAndImport(ByVal units As clsPADS.UnitsEnum)
        Dim path As String = IO.Path.GetTempFileName()
        clsPADS.FromUDT(Import(DataFile("board_mils.asc")), units, True).ToFile(path)
        ' Rounding to 3 places absorbs conversion noise, and sorting makes the comparison ignore
        ' the order in which pads and holes are read.
        Dim padsAt = Function(board As clsBoard) board.Pads.Select(Function(p) Math.Round(p.Xpos, 3) & "," & Math.Round(p.Ypos, 3)).Concat(
            board.Holes.Select(Function(h) Math.Round(h.Xpos, 3) & "," & Math.Round(h.Ypos, 3) & " drill " & Math.Round(h.Shape.Extrusions(0).LineSegments(0).Diameter, 3))).OrderBy(Function(xy) xy).ToArray()

        Assert.Equal(padsAt(Import(DataFile("board_mils.asc")).objECAD.Boards(0)), padsAt(Import(path).objECAD.Boards(0)))
    End Sub

    <Fact>
    Public Sub SwapNameChoosesWhichNameBecomesThePartType()
        Dim pads As clsPADS = ExportAndRead(Import(DataFile("board_mils.asc")), clsPADS.UnitsEnum.Mils, False)

        Assert.Equal({"DEC_A:RES_A", "DEC_B:CAP_B"}, pads.PartTypes.Select(Function(t) t.PartTypeName & ":" & t.DecalName).ToArray())
        ' The placed part refers to its part type by the name that swapName chose, so swapName
        ' False also changes the part's PartTypeName.
        Assert.Equal("DEC_A", pads.Parts(0).PartTypeName)
    End Sub

    <Fact>
    Public Sub AModelWithFourCopperLayersExportsFourLayers()
        Dim revisions As clsECADRevisions = Import(DataFile("board_mils.asc"))
        With revisions.objECAD
            ' The model's layers are replaced by four dielectric/copper pairs, which gives UDT
            ' indices 0 to 7 with copper at 1, 3, 5 and 7.
            .Layers = Nothing
            .nLayers = 0
            For i As Integer = 1 To 4
                Dim dielectric As clsLayer = .AddLayer()
                dielectric.type = clsLayer.layerType.LT_Dielectric
                dielectric.height = 0.2
                Dim copper As clsLayer = .AddLayer()
                copper.type = clsLayer.layerType.LT_Conducting
                copper.height = 0.035
            Next
        End With

        Dim pads As clsPADS = ExportAndRead(revisions, clsPADS.UnitsEnum.Metric, True)

        Assert.Equal(4, pads.LayerInfo.Layers.Length)
        Assert.Equal(4, pads.SystemParams.MaximumLayer)
        ' Each of the four exported thicknesses is 0.2, the dielectric height, not the copper's
        ' 0.035.
        Assert.Equal({0.2, 0.2, 0.2, 0.2}, pads.LayerInfo.Layers.Select(Function(l) l.LayerThickness).ToArray())
        Assert.Equal(clsPADS.UnitsEnum.Metric, pads.LayerInfo.Units)

        revisions.objECAD.Layers(5).number = 5
        Dim layerData As New clsPADS.LayerData(revisions.objECAD.Layers, clsPADS.UnitsEnum.Metric)
        ' The n-th PADS layer's number must equal what GetLayerNoFromUDTIndex returns for copper
        ' indices 7, 5, 3 and 1 in turn. So the model's last copper layer maps to the first PADS
        ' layer.
        Assert.Equal(layerData.Layers.Select(Function(l) l.Number).ToArray(), {7, 5, 3, 1}.Select(Function(i) layerData.GetLayerNoFromUDTIndex(i)).ToArray())
    End Sub

    <Fact>
    Public Sub TesselateWritesArcsAsPointsOnTheArc()
        ' The outline's 4000,3000 corner becomes an arc from 4000,2800 to 3800,3000. Its box runs
        ' from 3600,2600 to 4000,3000, which gives centre 3800,2800 and radius 200. The header's
        ' count goes from 5 to 6.
        Dim arcCorner As String = "4000 2800 0 900 3600 2600 4000 3000" & vbLf & "3800 3000" & vbLf
        Dim path As String = VariantOf("board_mils.asc", {"CLOSED 5   10 0", "CLOSED 6   10 0", "4000 3000" & vbLf, arcCorner})
        Dim revisions As clsECADRevisions = Import(path)

        Dim outline = ExportAndRead(revisions, clsPADS.UnitsEnum.Mils, True).Lines.FindByName("BOARD0").Pieces(0).Coords
        Assert.Equal(1, outline.Count(Function(c) c.IncludeAngle <> 0))

        clsPADS.Tesselate = True
        outline = ExportAndRead(revisions, clsPADS.UnitsEnum.Mils, True).Lines.FindByName("BOARD0").Pieces(0).Coords
        ' Only arc points fall in the quarter above X 3800 and Y 2800. Precision 0 rounds both
        ' sides to whole mils before comparing the distance with 200.
        Dim onArc = outline.Where(Function(c) c.X > 3800 AndAlso c.Y > 2800).ToArray()
        Assert.True(onArc.Length > 10)
        Assert.All(onArc, Sub(c) Assert.Equal(200.0, Math.Sqrt((c.X - 3800) ^ 2 + (c.Y - 2800) ^ 2), 0))
        Assert.All(outline, Sub(c) Assert.Equal(0.0, c.IncludeAngle))
    End Sub
    <Fact>
    Public Sub ArcsStartingAtTheTopOfTheirCircleSetTheStartAngleAndTheOrigin()
        ' The board arc starts at 3800,3000, the top of its circle about 3800,2800. The decal arc
        ' starts at -100,60, the top of its circle about -100,0 with radius 60, and its box
        ' reaches X -160.
        Dim boardLines As String = "CLOSED 5   10 0" & vbLf & "0    0" & vbLf & "4000 0" & vbLf & "4000 3000" & vbLf & "0    3000" & vbLf & "0    0" & vbLf
        Dim arcBoard As String = "CLOSED 6   10 0" & vbLf & "0 0" & vbLf & "0 3000" & vbLf & "3800 3000 900 -900 3600 2600 4000 3000" & vbLf & "4000 2800" & vbLf & "4000 0" & vbLf & "0 0" & vbLf
        Dim decalLines As String = "CLOSED 5 10 26" & vbLf & "-100 -60" & vbLf & "100 -60" & vbLf & "100 60" & vbLf & "-100 60" & vbLf & "-100 -60" & vbLf & "T-40 0 -40 0 1"
        Dim arcDecal As String = "CLOSED 5 10 26" & vbLf & "-100 60 900 -1800 -160 -60 -40 60" & vbLf & "-100 -60" & vbLf & "100 -60" & vbLf & "100 60" & vbLf & "-100 60" & vbLf & "T-40 0 -40 0 1"
        Dim revisions As clsECADRevisions = Import(VariantOf("board_mils.asc", {boardLines, arcBoard, decalLines, arcDecal}))
        revisions.objECAD.Boards(0).Components(0).Instances(0).Xpos = 0

        Dim pads As clsPADS = ExportAndRead(revisions, clsPADS.UnitsEnum.Mils, True)

        Assert.Equal(900.0, pads.Lines.FindByName("BOARD0").Pieces(0).Coords.Single(Function(c) c.IncludeAngle <> 0).StartAngle)
        ' With the part now at X 0, the expected origin adds 1968.5 mils (50 mm) to the 160 mils
        ' that the decal arc reaches left of the part's origin. It is compared to 2 decimal
        ' places.
        Assert.Equal(1968.5 + 160, pads.SystemParams.Origin.X, 2)
    End Sub

    <Fact>
    Public Sub DecalPadsAreFoundWhenAnotherPartsPadSharesTheirShape()
        Dim revisions As clsECADRevisions = Import(DataFile("board_mils.asc"))
        With revisions.objECAD.Boards(0)
            ' Pads 2 and 3 now hold the very same geometry object as pad 0. The assertion checks
            ' that the second decal still gets pads of its own, rather than having them matched to
            ' the first part.
            .Pads(2).Shape = .Pads(0).Shape
            .Pads(3).Shape = .Pads(0).Shape
        End With

        Assert.NotNull(ExportAndRead(revisions, clsPADS.UnitsEnum.Mils, True).PartDecals(1).Pads)
    End Sub
End Class
