Imports Xunit

''' <summary>
''' Checks that clsPADS.ReadFromFile fills each section it parses from the sample board file, and
''' that a file cut short before a section still yields the sections ahead of it.
''' </summary>
Public Class ReadFileTests
    <Fact>
    Public Sub ReadFromFileParsesEverySection()
        ' One read of the sample file feeds all the assertions below, so a parse failure in any
        ' section fails this single test.
        Dim pads As clsPADS = clsPADS.ReadFromFile(DataFile("board_mils.asc"))

        Assert.Equal(clsPADS.UnitsEnum.Mils, pads.Header.Units)
        Assert.Equal("testboard", pads.SystemParams.JobName)
        Assert.Equal("HELLO BOARD", pads.Text(0).TextString)

        Dim board As clsPADS.LineData = pads.Lines.FindByName("BOARD")
        ' Pieces keep file order: the BOARD line's first piece is CLOSED and its second is BRDCLS,
        ' and Coords(2) is the third point of the first piece.
        Assert.Equal({"CLOSED", "BRDCLS"}, board.Pieces.Select(Function(p) p.PieceType).ToArray())
        Assert.Equal(4000.0, board.Pieces(0).Coords(2).X)
        Assert.Equal("P", pads.Lines.FindByName("KEEPOUT1").Pieces(0).Restrictions)
        Assert.Equal("COPCLS", pads.Lines.FindByName("COPPER1").Pieces(0).PieceType)

        Assert.Equal("STANDARDVIA", pads.Vias(0).Name)
        Assert.Equal(20.0, pads.Vias(0).DrillSize)
        Assert.Equal({"DEC_A", "DEC_B"}, pads.PartDecals.Select(Function(d) d.Name).ToArray())
        Assert.Equal(2, pads.PartDecals(0).Terminals.Length)
        Assert.Equal(35.0, pads.PartDecals(0).Pads(0).PadStacks(0).DrillSize)
        Assert.Equal({"RES_A", "CAP_B"}, pads.PartTypes.Select(Function(t) t.PartTypeName).ToArray())
        Assert.Equal({"U1", "U2"}, pads.Parts.Select(Function(p) p.RefDesignator).ToArray())
        Assert.True(pads.Parts(1).IsMirrored)
        Assert.Equal(90.0, pads.Parts(1).Orientation)

        Dim signal = pads.Routes(0).Signals(0)
        Assert.Equal("NET1", signal.Name)
        ' The first pin pair of NET1 reports three segments, and the via name sits on the second
        ' one, at index 1.
        Assert.Equal(3, signal.PinPairs(0).RouteSegmentCount)
        Assert.Equal("STANDARDVIA", signal.PinPairs(0).RouteSegments(1).Vianame)
        Assert.Equal("GND", pads.CopperPours(0).SignalName)
        Assert.Equal({"Top", "Bottom"}, pads.LayerInfo.Layers.Select(Function(l) l.LayerName).ToArray())
        Assert.Equal(60.0, pads.LayerInfo.Layers(0).LayerThickness)
        Assert.Equal("10k", pads.AttributeInfo.AttEntries(0).Properties("Value"))
    End Sub
    ''' <summary>
    ''' Each case names a section header, and the file is cut right before that header's line, so
    ''' the reader must stop at the end of the text instead of waiting for a section end line.
    ''' </summary>
    <Theory>
    <InlineData("*VIA*")>
    <InlineData("*PARTDECAL*")>
    <InlineData("*PART*")>
    <InlineData("*ROUTE*")>
    <InlineData("*POUR*")>
    <InlineData("*MISC*")>
    Public Sub AFileThatStopsBeforeASectionWithoutItsEndLineIsReadUpToThere(ByVal nextSection As String)
        Dim text As String = IO.File.ReadAllText(DataFile("board_mils.asc"))
        Dim path As String = IO.Path.GetTempFileName()
        ' IndexOf finds the newline before the header, and +1 keeps that newline so the last kept
        ' line is whole; if the header were absent, -1 + 1 gives Substring(0, 0) and an empty
        ' file.
        IO.File.WriteAllText(path, text.Substring(0, text.IndexOf(vbLf & nextSection) + 1))

        Dim pads As clsPADS = clsPADS.ReadFromFile(path)

        ' Only sections that come before every cut point are checked: the job name and the BOARD
        ' line.
        Assert.Equal("testboard", pads.SystemParams.JobName)
        Assert.NotNull(pads.Lines.FindByName("BOARD"))
    End Sub
End Class

Public Class LinesHeaderTests
    <Fact>
    Public Sub ReuseMarkersKeepTheirNamesAndTheItemsAfterThem()
        ' VariantOf takes old and new text in pairs, asserts that each old text exists, and then
        ' adds .REUSE. markers to the COPPER1 header, the POUR1 header and a third line.
        Dim path As String = VariantOf("board_mils.asc", {"COPPER1          COPPER   0 0 1 0 GND", "COPPER1 COPPER 0 0 1 0 GND 0 .REUSE. INST1 RSIG",
                                                          "POUR1 GND" & vbLf, "POUR1 GND" & vbLf & ".REUSE. INST2 RSIG2" & vbLf,
                                                          "10 N LEFT DOWN", "10 LEFT DOWN 0 .REUSE. INST3"})

        Dim pads As clsPADS = clsPADS.ReadFromFile(path)

        Dim copper As clsPADS.LineData = pads.Lines.FindByName("COPPER1")
        Assert.Equal({"INST1", "RSIG"}, {copper.ReuseName, copper.ReuseSignal})
        ' The pour's first coordinate, 500,2000, shows that its pieces are still read after the
        ' inserted .REUSE. line.
        Assert.Equal({"INST2", "RSIG2", "500,2000"}, {pads.CopperPours(0).ReuseInstanceName, pads.CopperPours(0).ReuseSignalName, pads.CopperPours(0).Pieces(0).Coords(0).X & "," & pads.CopperPours(0).Pieces(0).Coords(0).Y})
        ' Text parsing still works after the changed line.
        Assert.Equal("HELLO BOARD", pads.Text(0).TextString)
    End Sub
End Class
