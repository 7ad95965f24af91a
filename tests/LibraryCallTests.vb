Imports Xunit
Imports cwUDTDEF
Imports cwOPTDEF

''' <summary>
''' The tests call clsPADS's reader, writer and helper functions directly. Dispose clears
''' ThermalProperties because AttributesNamedInTheOptionsBecomeProperties sets that shared option.
''' </summary>
Public Class LibraryCallTests
    Implements IDisposable

    Public Sub Dispose() Implements IDisposable.Dispose
        clsOptions.Instance.ThermalProperties = Nothing
    End Sub

    <Fact>
    Public Sub ReadFromFileThenToFileWritesAFileThatReadsBackTheSame()
        Dim path As String = IO.Path.GetTempFileName()
        ' Reads the sample, writes it out and reads the written copy. Every check below holds only
        ' if ToFile writes each section in a form ReadFromFile accepts.
        clsPADS.ReadFromFile(DataFile("board_mils.asc")).ToFile(path)
        Dim pads As clsPADS = clsPADS.ReadFromFile(path)

        ' Nothing from GetErrorInfo means no section was reported missing.
        Assert.Null(pads.GetErrorInfo())
        Assert.Equal({"HELLO BOARD", "Regular", "<Romansim Stroke Font>"}, {pads.Text(0).TextString, pads.Text(0).FontStyle, pads.Text(0).FontFace})
        Assert.Equal({"BOARD", "KEEPOUT1", "COPPER1"}, pads.Lines.ToLineArray().Select(Function(l) l.Name).ToArray())
        ' clsPADS keeps coordinates in file units, here mils. PADSFiletoUDT gives millimetres
        ' instead, for example 101.6 for 4000.
        Assert.Equal("0,0 4000,0 4000,3000 0,3000 0,0", String.Join(" ", pads.Lines.FindByName("BOARD").Pieces(0).Coords.Select(Function(c) c.X & "," & c.Y)))
        Assert.Equal({"STANDARDVIA", "DEC_A", "DEC_B", "RES_A", "CAP_B", "U1", "U2"},
                     {pads.Vias(0).Name, pads.PartDecals(0).Name, pads.PartDecals(1).Name, pads.PartTypes(0).PartTypeName, pads.PartTypes(1).PartTypeName, pads.Parts(0).RefDesignator, pads.Parts(1).RefDesignator})
        ' The first pin pair's route has three points.
        Assert.Equal(3, pads.Routes(0).Signals(0).PinPairs(0).RouteSegmentCount)
        Assert.Equal("GND", pads.CopperPours(0).SignalName)
        Assert.Equal({"Top", "Bottom"}, pads.LayerInfo.Layers.Select(Function(l) l.LayerName).ToArray())
        Assert.Equal("100n", pads.AttributeInfo.AttEntries(1).Properties("Value"))
    End Sub

    <Fact>
    Public Sub ToFileWritesBackPartTypeSignalsAndPinsPourFieldsAndRouteTokens()
        ' Gives RES_A a SIGPIN line for pin 1 on GND and a list of seven pin numbers, and gives
        ' the via point a teardrop. The writer must emit all of these for the checks after
        ' re-reading to hold.
        Dim path As String = VariantOf("board_mils.asc", {"RES_A DEC_A UND 0 0 0 0 0", "RES_A DEC_A UND 0 1 7 0 0" & vbLf & "SIGPIN 1 10 GND" & vbLf & "1 2 3 4 5 6 7",
                                                          "0 STANDARDVIA", "0 STANDARDVIA TEARDROP P 60 150 R"})
        Dim pads As clsPADS = clsPADS.ReadFromFile(path)
        ' Edited pour fields must reach the written file; HatchRad is left untouched and stays 0.
        pads.CopperPours(0).HatchGrid = 10
        pads.CopperPours(0).Priority = 3
        Dim written As String = IO.Path.GetTempFileName()
        pads.ToFile(written)
        pads = clsPADS.ReadFromFile(written)

        Assert.Equal({"RES_A", "CAP_B"}, pads.PartTypes.Select(Function(t) t.PartTypeName).ToArray())
        Assert.Equal({"1", "GND"}, {pads.PartTypes(0).Signals.Single().PinNo, pads.PartTypes(0).Signals(0).SignalName})
        Assert.Equal("1 2 3 4 5 6 7", String.Join(" ", pads.PartTypes(0).PinNos))
        Assert.Equal({10.0, 0.0, 3.0}, {pads.CopperPours(0).HatchGrid, pads.CopperPours(0).HatchRad, pads.CopperPours(0).Priority})
        ' The teardrop tokens come back unchanged as the second route segment's OtherInfo.
        Assert.Equal({"TEARDROP", "P", "60", "150", "R"}, pads.Routes(0).Signals(0).PinPairs(0).RouteSegments(1).OtherInfo)
    End Sub

    <Fact>
    Public Sub ToFileWritesLayersWithoutAPCBSectionAndAttributesWithoutAValue()
        Dim pads As clsPADS = clsPADS.ReadFromFile(DataFile("board_mils.asc"))
        ' With no system parameters the writer must still write the layer section. A property with
        ' no value must not stop the write or lose other properties.
        pads.SystemParams = Nothing
        pads.AttributeInfo.AttEntries(0).Properties("Empty") = Nothing
        Dim written As String = IO.Path.GetTempFileName()

        Assert.True(pads.ToFile(written))
        pads = clsPADS.ReadFromFile(written)
        Assert.Equal({"Top", "Bottom"}, pads.LayerInfo.Layers.Select(Function(l) l.LayerName).ToArray())
        Assert.Equal("10k", pads.AttributeInfo.AttEntries(0).Properties("Value"))
    End Sub

    <Fact>
    Public Sub GetErrorInfoReportsTheMissingSections()
        Dim path As String = IO.Path.GetTempFileName()
        ' A minimal file with only a header, a PCB section and *END*.
        IO.File.WriteAllText(path, "!PADS-POWERPCB-V5.0-MILS!" & vbLf & vbLf & "*PCB*" & vbLf & "JOBNAME empty" & vbLf & vbLf & "*END*" & vbLf)

        Dim errors As clsImportError() = clsPADS.ReadFromFile(path).GetErrorInfo()

        ' & turns each severity into its number, so each expected string pairs a code name with a
        ' severity value.
        Dim W = clsImportError.enumSeverity.PADSERR_SEVERITY_WARNING
        Dim E = clsImportError.enumSeverity.PADSERR_SEVERITY_ERROR
        ' Missing lines and a missing board are errors; missing decals, parts, part types and
        ' layer information are warnings, reported in this order.
        Assert.Equal({"PADSERR_CODE_LINESNOTPRESENT " & E, "PADSERR_CODE_BOARDNOTPRESENT " & E, "PADSERR_CODE_PARTDECALNOTPRESENT " & W,
                      "PADSERR_CODE_PARTLISTNOTPRESENT " & W, "PADSERR_CODE_PARTTYPESNOTPRESENT " & W, "PADSERR_CODE_LAYERINFONOTPRESENT " & W},
                     errors.Select(Function(r) r.ErrorCode.ToString() & " " & r.ErrorSeverity).ToArray())
    End Sub

    <Fact>
    Public Sub UnitNumberAndAngleHelpersConvert()
        ' 1 inch is 1000 mils, 25.4 mm or 38,100,000 basic units, so 1000 mils gives 25.4 mm.
        Assert.Equal(25.4, clsPADS.ConvertUnits(1000, clsPADS.UnitsEnum.Mils, clsPADS.UnitsEnum.Metric))
        Assert.Equal(1000.0, clsPADS.ConvertUnits(1, clsPADS.UnitsEnum.Inches, clsPADS.UnitsEnum.Mils))
        Assert.Equal(38100000.0, clsPADS.ConvertUnits(25.4, clsPADS.UnitsEnum.Metric, clsPADS.UnitsEnum.Basic))
        Assert.Equal(1.0, clsPADS.ConvertUnits(38100000, clsPADS.UnitsEnum.Basic, clsPADS.UnitsEnum.Inches))
        Assert.Equal(90.0, clsPADS.ConvertAngularUnits(900, clsPADS.AngularUnitsEnum.TenthsDegs, clsPADS.AngularUnitsEnum.Degs))
        Assert.Equal(Math.PI, clsPADS.ConvertAngularUnits(180, clsPADS.AngularUnitsEnum.Degs, clsPADS.AngularUnitsEnum.Rads))
        Assert.Equal(1800.0, clsPADS.ConvertAngularUnits(Math.PI, clsPADS.AngularUnitsEnum.Rads, clsPADS.AngularUnitsEnum.TenthsDegs))
        Dim origin As New clsPADS.CoOrdinateData(0, 0, clsPADS.UnitsEnum.Mils)
        ' Relative to the origin, (10, 0) gives 90 degrees and (10, -10) gives 135. Both fit an
        ' angle measured clockwise from the positive Y axis.
        Assert.Equal({900.0, 1350.0}, {New clsPADS.CoOrdinateData(10, 0, clsPADS.UnitsEnum.Mils).GetAbsAngle(origin, clsPADS.AngularUnitsEnum.TenthsDegs),
                                      New clsPADS.CoOrdinateData(10, -10, clsPADS.UnitsEnum.Mils).GetAbsAngle(origin, clsPADS.AngularUnitsEnum.TenthsDegs)})

        ' A decimal comma or point is accepted, and text that does not parse gives 0.
        Assert.Equal({1.5, 1.5, 0.0}, {clsPADS.ConvertToDouble("1.5"), clsPADS.ConvertToDouble("1,5"), clsPADS.ConvertToDouble("x")})
        ' Halves round to the even integer: 2,5 gives 2 and 3.5 gives 4.
        Assert.Equal({2, 4, 0}, {clsPADS.ConvertToInteger("2,5"), clsPADS.ConvertToInteger("3.5"), clsPADS.ConvertToInteger("x")})
        Assert.Equal({True, False, False}, {clsPADS.IsNumericRegional("1,5"), clsPADS.IsNumericRegional(""), clsPADS.IsNumericRegional("a1")})

        Dim heights As New List(Of Double)
        ' Each height text becomes millimetres. 40000 DBUNIT is 40000 / 38,100,000 inch, about
        ' 0.0267 mm, returned as 0.027. The other spellings all mean 0.1 inch or 100 mils, which
        ' is 2.54 mm.
        For Each text As String In {"2mm", "40000DBUNIT", "0.1inches", "0.1inch", "0.1""", "100mils", "100mil"}
            Dim atts As New clsPADS.AttributeEntry
            atts.Properties.Add("Geometry.Height", text)
            heights.Add(clsPADS.GetHeightFromAttributeEntry(atts))
        Next
        Assert.Equal({2.0, 0.027, 2.54, 2.54, 2.54, 2.54, 2.54}, heights)
    End Sub

    <Fact>
    Public Sub TesselateArcGivesPointsFromStartToEndAngle()
        Dim centre As New clsPADS.Point(0, 0, clsPADS.UnitsEnum.Metric)
        Dim start As New clsPADS.Point(10, 0, clsPADS.UnitsEnum.Metric)
        Dim xy = Function(points As clsPADS.Point()) points.Select(Function(p) Math.Round(p.X, 3) & "," & Math.Round(p.Y, 3)).ToArray()

        ' Arguments are the step in degrees, start, centre, sweep, units, and whether to include
        ' the start. A 90 degree sweep in 30 degree steps from (10, 0) makes three steps to (0,
        ' -10), so positive sweeps turn clockwise. False drops the start, -90 turns the other way,
        ' and a zero sweep gives Nothing.
        Assert.Equal({"10,0", "8.66,-5", "5,-8.66", "0,-10"}, xy(clsPADS.TesselateArc(30, start, centre, 90, clsPADS.UnitsEnum.Metric, True)))
        Assert.Equal({"8.66,-5", "5,-8.66", "0,-10"}, xy(clsPADS.TesselateArc(30, start, centre, 90, clsPADS.UnitsEnum.Metric, False)))
        Assert.Equal({"10,0", "8.66,5", "5,8.66", "0,10"}, xy(clsPADS.TesselateArc(30, start, centre, -90, clsPADS.UnitsEnum.Metric, True)))
        Assert.Null(clsPADS.TesselateArc(30, start, centre, 0, clsPADS.UnitsEnum.Metric))
        ' 180 degrees in 45 degree steps give five points; half circles from the top and from the
        ' bottom both turn clockwise.
        Assert.Equal({"0,5", "3.536,3.536", "5,0", "3.536,-3.536", "0,-5"}, xy(clsPADS.TesselateArc(45, New clsPADS.Point(0, 5, clsPADS.UnitsEnum.Metric), centre, 180, clsPADS.UnitsEnum.Metric, True)))
        Assert.Equal({"0,-5", "-3.536,-3.536", "-5,0", "-3.536,3.536", "0,5"}, xy(clsPADS.TesselateArc(45, New clsPADS.Point(0, -5, clsPADS.UnitsEnum.Metric), centre, 180, clsPADS.UnitsEnum.Metric, True)))
        ' A centre away from the origin: the points go around (100, 0) in mils.
        Assert.Equal({"110,0", "107.071,-7.071", "100,-10"}, xy(clsPADS.TesselateArc(45, New clsPADS.Point(110, 0, clsPADS.UnitsEnum.Mils), New clsPADS.Point(100, 0, clsPADS.UnitsEnum.Mils), 90, clsPADS.UnitsEnum.Mils, True)))
    End Sub

    <Fact>
    Public Sub LayerQueriesAnswerFromTheReadFile()
        ' Lists GND and NET1, separated by |, as nets of the Bottom layer.
        Dim pads As clsPADS = clsPADS.ReadFromFile(VariantOf("board_mils.asc", {"LAYER_NAME Bottom", "LAYER_NAME Bottom" & vbLf & "NET GND|NET1"}))
        Dim errorEncountered As Boolean
        Dim errors As clsImportError() = Nothing
        Dim layers As clsLayer() = clsPADS.PADSFiletoUDT(DataFile("board_mils.asc"), errorEncountered, errors, False).objECAD.Layers

        ' 1.596 is 0.036 + 1.524 + 0.036. Layer 1's height of 1.56 is 0.036 + 1.524.
        Assert.Equal(1.596, pads.GetBoardThickness())
        Assert.Equal({1.56, 1.596}, {pads.GetLayerHeight(1), pads.GetLayerHeight(2)})
        Assert.Equal({"Top", "Bottom"}, pads.GetRoutingLayers().Select(Function(l) l.LayerName).ToArray())
        Assert.Equal("Bottom", pads.GetLayerByNumber(2).LayerName)
        ' An unknown layer number and a net on no layer both give Nothing.
        Assert.Null(pads.GetLayerByNumber(7))
        Assert.Equal("Bottom", pads.GetLayerByNet("NET1").LayerName)
        Assert.Null(pads.GetLayerByNet("VCC"))
        ' Level 1 maps to the last index (2), level 2 to index 0, and an unknown level to -1.
        Assert.Equal({2, 0, -1}, {clsPADS.GetLayerIndex(layers, 1), clsPADS.GetLayerIndex(layers, 2), clsPADS.GetLayerIndex(layers, 5)})
        Assert.Equal({False, True}, {pads.IsBottom(layers, 1), pads.IsBottom(layers, 2)})
    End Sub

    <Fact>
    Public Sub AttributesNamedInTheOptionsBecomeProperties()
        ' Entries are a prefix and an attribute name. OTHER is not a known prefix, while part
        ' matches PART regardless of case, and names keep the case given here.
        clsOptions.Instance.ThermalProperties = {"PCB.Thickness", "PART.Value", "part.Geometry.Height", "OTHER.Value"}
        ' Inserts a PCB DEFAULT entry with Thickness 62 at the start of the attribute values.
        Dim path As String = VariantOf("board_mils.asc", {"ATTRIBUTE VALUES" & vbLf & "{" & vbLf, "ATTRIBUTE VALUES" & vbLf & "{" & vbLf & "PCB DEFAULT" & vbLf & "{" & vbLf & "Thickness 62" & vbLf & "}" & vbLf})
        Dim errorEncountered As Boolean
        Dim errors As clsImportError() = Nothing
        Dim board As clsBoard = clsPADS.PADSFiletoUDT(path, errorEncountered, errors, False).objECAD.Boards(0)

        ' The board takes the PCB entries and the first component takes the PART ones.
        Assert.Equal({"PCB.Thickness=62"}, board.Properties.Select(Function(p) p.Name & "=" & p.Value).ToArray())
        Assert.Equal({"PART.Value=10k", "part.Geometry.Height=100mil"}, board.Components(0).Properties.Select(Function(p) p.Name & "=" & p.Value).ToArray())
        Assert.Equal({"PCB.Thickness", "PART.Value", "part.Geometry.Height"}, New clsPADS().GetPADSPropertiesFromOptions(False))
    End Sub

    ''' <summary>
    ''' Test fixture with one tagged property, one plain property, one property of type
    ''' clsPADS.Layer, and an event.
    ''' </summary>
    Private Class Sample
        <ComponentModel.Description("kept")>
        Public Property Tagged As String = "a"
        Public Property Plain As Integer = 7
        Public Property Section As clsPADS.Layer
        Public Event Changed As EventHandler
    End Class

    <Fact>
    Public Sub ClassInfoFindsPropertiesMembersAndEvents()
        Dim item As New Sample
        Dim tag As New ComponentModel.DescriptionAttribute("")
        Dim names = Function(props As Reflection.PropertyInfo()) props.Select(Function(p) p.Name).ToArray()

        ' Property names match regardless of case; an unknown name gives Nothing.
        Assert.Equal(7, ClassInfo.GetPropertyValue(item, "PLAIN"))
        Assert.Null(ClassInfo.GetPropertyValue(item, "Missing"))
        Assert.Equal("Tagged", ClassInfo.GetPropertyByName(item, "tagged").Name)
        Assert.Equal({"Tagged", "Plain", "Section"}, names(ClassInfo.GetProperties(item, False)))
        ' As the third argument, the Description attribute keeps only Tagged; as the fourth, it
        ' drops Tagged. "iMiscSection" as the fifth keeps only Section.
        Assert.Equal({"Tagged"}, names(ClassInfo.GetProperties(item, False, tag)))
        Assert.Equal({"Plain", "Section"}, names(ClassInfo.GetProperties(item, False, Nothing, tag)))
        Assert.Equal({"Section"}, names(ClassInfo.GetProperties(item, False, Nothing, tag, "iMiscSection")))
        Assert.Equal({"Section"}, names(ClassInfo.GetProperties(item, False, Nothing, Nothing, "iMiscSection")))

        Assert.Contains(ClassInfo.GetMembers(item, False), Function(m) m.Name = "Plain")
        Assert.Equal({"Changed"}, ClassInfo.GetEvents(item, False).Select(Function(e) e.Name).ToArray())
        ' With True, the member search on a clsPADS.PinData finds CreateInstance.
        Assert.Contains(ClassInfo.GetMembers(New clsPADS.PinData(), True), Function(m) m.Name = "CreateInstance")
    End Sub
    <Fact>
    Public Sub ConnectAllLinesSegmentsJoinsTheExtrusionsInOrder()
        Dim oneExtrusion As New clsBaseGeometry
        AddLine(oneExtrusion, 0, 0, 1, 0)
        clsPADS.ConnectAllLinesSegments(oneExtrusion)
        ' A single extrusion comes through with its one segment.
        Assert.Equal(1, oneExtrusion.Extrusions(0).nLineSegments)

        Dim geo As New clsBaseGeometry
        AddLine(geo, 0, 0, 1, 0)
        AddLine(geo, 3, 0, 2, 0)
        AddLine(geo, 2, 2, 3, 2)
        clsPADS.ConnectAllLinesSegments(geo)

        Assert.Equal(1, geo.nExtrusions)
        Assert.Equal({"0,0-1,0", "1,0-2,0", "3,0-2,0", "2,0-2,2", "2,2-3,2"}, geo.Extrusions(0).LineSegments.Select(Function(l) l.x1 & "," & l.y1 & "-" & l.x2 & "," & l.y2).ToArray())
    End Sub

    ''' <summary>
    ''' Each call adds a new extrusion holding one straight segment.
    ''' </summary>
    Private Shared Sub AddLine(ByVal geo As clsBaseGeometry, ByVal x1 As Double, ByVal y1 As Double, ByVal x2 As Double, ByVal y2 As Double)
        With geo.AddExtrusion().AddLineSegment()
            .segType = clsLineSegment.enumsegType.Line
            .x1 = x1 : .y1 = y1 : .x2 = x2 : .y2 = y2
        End With
    End Sub

    <Fact>
    Public Sub ATeardropTokenListGivesBothTeardrops()
        ' One token list holds two teardrops. The second carries the extra adjustable flag A.
        Dim tear As New clsPADS.RouteList.SignalInformation.PinPair.RouteSegment.Teardrop({"TEARDROP", "P", "60", "150", "R", "N", "50", "120", "R", "A"})

        Assert.Equal({"P 60 150 R", "N 50 120 R A"}, {String.Join(" ", tear.PositionFlag, tear.WidthRatio, tear.LengthRatio, tear.ShapeFlag), String.Join(" ", tear.PositionFlag2, tear.WidthRatio2, tear.LengthRatio2, tear.ShapeFlag2, tear.AdjustableFlag2)})
    End Sub
End Class
