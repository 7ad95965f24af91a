' Reads, writes and converts the records that describe a part decal in the text format handled by
' clsPADS: pad stack lines, terminal lines, label lines and the fields of a part decal item. The
' classes are nested in clsPADS. Each section class reads the same way. FromStream calls
' CheckData, which skips to the next entry with SeekNextEntry, inspects it through
' ReadLineFromStream with True, and tests its token count and leading text. Only then is the same
' line read again with False and parsed, so the pattern relies on the first call leaving the line
' in place. ToStream writes each record back as space-separated lines. PadStackData also converts
' between its fields and clsExtrusion geometry, which is held in metric and converted through
' clsPADS.ConvertUnits.
Imports cwUDTDEF
Imports cwOPTDEF
Imports cwLanguage

Partial Public Class clsPADS
    Inherits clsPADSBase

#Region "PADS Header Items"

    Partial Public Class PadStackData
        Inherits clsPADSSection

#Region "Enums"

        ''' <summary>
        ''' Shape kinds of a pad stack line. ShapeStrToEnum and ShapeEnumToStr map them to and from
        ''' the shape token. ToUDT draws the round family as circles and the square and finger
        ''' family as four-edge outlines, and adds no segments for Odd.
        ''' </summary>
        Enum ShapeEnum
            Round
            Square
            Annular
            Odd
            OvalFinger
            RectangularFinger
            RoundThermal
            SquareThermal
            RoundAntipad
            SquareAntipad
        End Enum

#End Region 'Enums

#Region "Properties"
        ''' <summary>
        ''' Derives Shape, Size, FingerLength and, for round pads, DrillSize from extrusion segments
        ''' held in metric, converting them into units. One segment is a circle whose diameter
        ''' becomes Size. With two or more segments only the first two lengths are used: the shorter
        ''' becomes Size and the longer FingerLength, so lengths 1.5 and 0.5 give Size 0.5 and
        ''' FingerLength 1.5. Nothing or an empty array leaves the size fields untouched.
        ''' </summary>
        Private Sub GetShapeInfoFromSegments(segs() As clsLineSegment, units As UnitsEnum)

            If segs IsNot Nothing Then
                If segs.Length = 1 Then
                    Me.Shape = ShapeEnum.Round
                    Me.Size = clsPADS.ConvertUnits(segs(0).Diameter, UnitsEnum.Metric, units)

                ElseIf segs.Length > 1 Then

                    ' These are taken as the pad's two side lengths. When they are equal the Else
                    ' branch runs, so FingerLength is still set, equal to Size.
                    Dim len1 As Double = segs(0).Length
                    Dim len2 As Double = segs(1).Length
                    If len1 < len2 Then
                        Me.Size = clsPADS.ConvertUnits(len1, UnitsEnum.Metric, units)
                        Me.FingerLength = clsPADS.ConvertUnits(len2, UnitsEnum.Metric, units)
                    Else
                        Me.Size = clsPADS.ConvertUnits(len2, UnitsEnum.Metric, units)
                        Me.FingerLength = clsPADS.ConvertUnits(len1, UnitsEnum.Metric, units)
                    End If

                    ' An arc in either of the first two segments marks an oval finger. Otherwise
                    ' equal sides mean Square and unequal sides mean RectangularFinger. Or
                    ' evaluates both comparisons.
                    If segs(0).segType = clsLineSegment.enumsegType.Arc Or segs(1).segType = clsLineSegment.enumsegType.Arc Then
                        Me.Shape = ShapeEnum.OvalFinger
                    ElseIf len2 = len1 Then
                        Me.Shape = ShapeEnum.Square
                    Else
                        Me.Shape = ShapeEnum.RectangularFinger
                    End If

                End If
            End If

            ' A round pad read from geometry gets a drill as large as the pad, so ToUDTDrillHole
            ' builds a hole for it whenever Size is nonzero.
            If Me.Shape = ShapeEnum.Round Then Me.DrillSize = Me.Size

        End Sub

        ''' <summary>
        ''' Builds one pad stack entry from one extrusion. Nothing yields an entry with every field
        ''' at its default.
        ''' </summary>
        Public Shared Function FromUDT(shapeExtrude As clsExtrusion, units As UnitsEnum, padsObj As clsPADS) As PadStackData
            Dim returnValue As New PadStackData

            If shapeExtrude Is Nothing Then Return returnValue

            returnValue.GetShapeInfoFromSegments(shapeExtrude.LineSegments, units)

            ' The extrusion's rotation is kept only when a finger length was derived. That happens
            ' for every outline of two or more segments, Square included.
            If returnValue.FingerLength <> 0 Then returnValue.FingerOrientation = shapeExtrude.Rotation

            ' The level is looked up through padsObj from the layer at the extrusion's lower z
            ' bound.
            returnValue.Level = padsObj.GetAlternateLayerNoFromUDTIndex(shapeExtrude.zMinLayer)

            Return returnValue

        End Function

#End Region 'Properties

#Region "Methods"

        ''' <summary>
        ''' Adds this pad's outline to shape as extrusions on the single layer matching Level,
        ''' converting from HeaderUnits to metric. It then adds the drill hole if addDrillHole is
        ''' set. An unknown level (-1), zero Size or an unhandled shape skip the outline but still
        ''' jump to exitInterface for the drill-hole step. addDrillHole is ByRef and is cleared once
        ''' a hole is added, so a caller reusing one flag across several calls gets the hole only
        ''' once.
        ''' </summary>
        Public Sub ToUDT(shape As clsBaseGeometry, layers As clsLayer(), objECAD As clsUDTDEF, ByRef addDrillHole As Boolean)
            Dim LayerIndex As Integer = GetLayerIndex(layers, Me.Level)
            If LayerIndex = -1 Then GoTo exitInterface

            If Me.Size = 0 Then GoTo exitInterface
            Dim extrudeInfo = shape.AddExtrusion
            extrudeInfo.ExtrudeType = clsExtrusion.enmExtrudeType.Filled
            ' Both z bounds are set to LayerIndex, confining the filled outline to that one layer.
            extrudeInfo.zMinDef = clsExtrusion.enmZdefinition.Height
            extrudeInfo.zMaxDef = clsExtrusion.enmZdefinition.Unlimited
            extrudeInfo.zMinLayer = LayerIndex
            extrudeInfo.zMaxLayer = LayerIndex

            Dim segInfo As clsLineSegment

            Dim dia As Double = 0
            Dim width As Double = 0

            Select Case Me.Shape
                ' A circular shape becomes one circle segment of diameter Size. A nonzero
                ' InnerDiameter adds a second extrusion on the same layer, of Cutout type, so
                ' Annular 70 with inner diameter 50 leaves a ring 10 wide on each side. This holds
                ' for thermals and antipads too when InnerDiameter is set.
                Case ShapeEnum.RoundAntipad, ShapeEnum.RoundThermal, ShapeEnum.Annular, ShapeEnum.Round
                    segInfo = extrudeInfo.AddLineSegment(0)
                    segInfo.segType = clsLineSegment.enumsegType.Circle_need_two_segments
                    segInfo.Diameter = clsPADS.ConvertUnits(Me.Size, HeaderUnits, UnitsEnum.Metric)

                    If Me.InnerDiameter = 0 Then GoTo exitInterface

                    'punch a hole in the middle
                    extrudeInfo = shape.AddExtrusion
                    extrudeInfo.ExtrudeType = clsExtrusion.enmExtrudeType.Cutout
                    extrudeInfo.zMinDef = clsExtrusion.enmZdefinition.Height
                    extrudeInfo.zMaxDef = clsExtrusion.enmZdefinition.Unlimited
                    extrudeInfo.zMinLayer = LayerIndex
                    extrudeInfo.zMaxLayer = LayerIndex
                    segInfo = extrudeInfo.AddLineSegment(0)

                    segInfo.segType = clsLineSegment.enumsegType.Circle_need_two_segments
                    segInfo.Diameter = clsPADS.ConvertUnits(Me.InnerDiameter, HeaderUnits, UnitsEnum.Metric)
                    GoTo exitInterface

                ' Square and finger shapes do nothing here and fall through to the outline code
                ' below the Select.
                Case ShapeEnum.OvalFinger, ShapeEnum.RectangularFinger, ShapeEnum.SquareThermal, ShapeEnum.Square, ShapeEnum.SquareAntipad


                ' Odd and any other shape leave the filled extrusion created above without
                ' segments.
                Case Else
                    GoTo exitInterface

            End Select

            'only fingers or squares
            dia = Me.Size
            ' Size is the pad's height along y and FingerLength its full length along x. Without a
            ' finger the pad is Size by Size.
            If Me.FingerLength <> 0 Then
                width = Me.FingerLength
            Else
                width = dia
            End If
            ' For example, OvalFinger with Size 20 and FingerLength 60 gives width 40. That makes
            ' straight edges from x = -20 to 20 at y = ±10, with 20-diameter arcs replacing the
            ' vertical ends, so the pad is 60 long.
            If Me.Shape = ShapeEnum.OvalFinger Then width -= dia

            ' A nonzero Double converts to True; Size was already checked for zero above. The four
            ' segments run counter-clockwise from the bottom-left corner: bottom edge left to
            ' right, right edge upward, top edge right to left, left edge downward.
            If dia Then
                segInfo = extrudeInfo.AddLineSegment(0)
                segInfo.segType = clsLineSegment.enumsegType.Line
                segInfo.x1 = -clsPADS.ConvertUnits(width / 2, HeaderUnits, UnitsEnum.Metric)
                segInfo.x2 = clsPADS.ConvertUnits(width / 2, HeaderUnits, UnitsEnum.Metric)
                segInfo.y1 = -clsPADS.ConvertUnits(dia / 2, HeaderUnits, UnitsEnum.Metric)
                segInfo.y2 = -clsPADS.ConvertUnits(dia / 2, HeaderUnits, UnitsEnum.Metric)


                segInfo = extrudeInfo.AddLineSegment(0)
                segInfo.segType = clsLineSegment.enumsegType.Line
                segInfo.x1 = clsPADS.ConvertUnits(width / 2, HeaderUnits, UnitsEnum.Metric)
                segInfo.x2 = clsPADS.ConvertUnits(width / 2, HeaderUnits, UnitsEnum.Metric)
                segInfo.y1 = -clsPADS.ConvertUnits(dia / 2, HeaderUnits, UnitsEnum.Metric)
                segInfo.y2 = clsPADS.ConvertUnits(dia / 2, HeaderUnits, UnitsEnum.Metric)
                ' For an oval finger the right edge becomes a 180-degree arc with the same end
                ' points. Its diameter is the pad height, which rounds off that end.
                If Me.Shape = ShapeEnum.OvalFinger Then
                    segInfo.segType = clsLineSegment.enumsegType.Arc
                    segInfo.Diameter = Math.Abs(segInfo.y2 - segInfo.y1)
                    segInfo.IncludeAngle = 180
                End If


                segInfo = extrudeInfo.AddLineSegment(0)
                segInfo.segType = clsLineSegment.enumsegType.Line
                segInfo.x1 = clsPADS.ConvertUnits(width / 2, HeaderUnits, UnitsEnum.Metric)
                segInfo.x2 = -clsPADS.ConvertUnits(width / 2, HeaderUnits, UnitsEnum.Metric)
                segInfo.y1 = clsPADS.ConvertUnits(dia / 2, HeaderUnits, UnitsEnum.Metric)
                segInfo.y2 = clsPADS.ConvertUnits(dia / 2, HeaderUnits, UnitsEnum.Metric)

                segInfo = extrudeInfo.AddLineSegment(0)
                segInfo.segType = clsLineSegment.enumsegType.Line
                segInfo.x1 = -clsPADS.ConvertUnits(width / 2, HeaderUnits, UnitsEnum.Metric)
                segInfo.x2 = -clsPADS.ConvertUnits(width / 2, HeaderUnits, UnitsEnum.Metric)
                segInfo.y1 = clsPADS.ConvertUnits(dia / 2, HeaderUnits, UnitsEnum.Metric)
                segInfo.y2 = -clsPADS.ConvertUnits(dia / 2, HeaderUnits, UnitsEnum.Metric)
                ' The left end is rounded the same way, so both ends of an oval finger are
                ' semicircles.
                If Me.Shape = ShapeEnum.OvalFinger Then
                    segInfo.segType = clsLineSegment.enumsegType.Arc
                    segInfo.Diameter = Math.Abs(segInfo.y2 - segInfo.y1)
                    segInfo.IncludeAngle = 180
                End If


                ' The outline is built along x, then turned by FingerOrientation. The same angle
                ' is stored in the extrusion's Rotation.
                If Me.FingerOrientation <> 0 Then
                    extrudeInfo.Rotation = Me.FingerOrientation
                    extrudeInfo.Rotate(Me.FingerOrientation)
                End If

            End If

exitInterface:

            ' The hole's first extrusion is added to shape and the flag is cleared. When no hole
            ' results, because DrillSize is zero, the flag stays set for the next call.
            If addDrillHole Then
                Dim holeInfo = ToUDTDrillHole(HeaderUnits)

                If Not holeInfo Is Nothing Then
                    shape.AddExistingExtrusion(holeInfo.Shape.Extrusions(0))
                    addDrillHole = False
                End If


            End If

        End Sub

        ''' <summary>
        ''' Builds a hole in units, converted to metric, or returns Nothing when DrillSize is zero.
        ''' Without a slot the hole is a circle of diameter DrillSize, whose hole type and owner
        ''' depend on IsPlated. With a slot it is a closed outline of two straight edges and two
        ''' half-circle arcs, turned by SlotOrientation when that is nonzero. Hole type, owner and
        ''' component type are assigned only in the circle branch.
        ''' </summary>
        Public Function ToUDTDrillHole(units As UnitsEnum) As clsHole
            ToUDTDrillHole = Nothing

            If Me.DrillSize = 0 Then Exit Function

            ToUDTDrillHole = New clsHole()
            Dim extrude = ToUDTDrillHole.Shape.AddExtrusion

            extrude.ExtrudeType = clsExtrusion.enmExtrudeType.Hole
            If Me.SlotLength = 0 Then
                Dim segInfo = extrude.AddLineSegment(0)

                segInfo.segType = clsLineSegment.enumsegType.Circle_need_two_segments
                If Me.IsPlated Then
                    ToUDTDrillHole.HoleType = clsHole.enmHoleType.TopToBottom
                    ToUDTDrillHole.HoleOwner = clsHole.enmHoleOwner.Component
                    ToUDTDrillHole.Type = clsBaseComponent.ComponentType.Hole
                Else
                    ToUDTDrillHole.HoleType = clsHole.enmHoleType.Tooling
                    ToUDTDrillHole.HoleOwner = clsHole.enmHoleOwner.Pr
                End If
                segInfo.Diameter = clsPADS.ConvertUnits(Me.DrillSize, units, UnitsEnum.Metric)

            Else 'create a slot for the drill hole
                Dim segInfo = extrude.AddLineSegment(0)

                segInfo.segType = clsLineSegment.enumsegType.Line

                ' The straight edges span SlotLength minus the two end radii. For SlotLength 100
                ' and DrillSize 40, the edges run from x = -30 to 30 at y = ±20. Each 40-diameter
                ' arc adds 20 at its end, giving 100 overall.
                segInfo.x2 = clsPADS.ConvertUnits((Me.SlotLength - Me.DrillSize) / 2, units, UnitsEnum.Metric)
                segInfo.x1 = -segInfo.x2

                segInfo.y1 = clsPADS.ConvertUnits(Me.DrillSize / 2, units, UnitsEnum.Metric)
                segInfo.y2 = segInfo.y1
                ' Each arc starts where the previous segment ended and finishes at the mirrored y.
                ' The path goes along the top edge left to right, down the right arc, along the
                ' bottom edge right to left and up the left arc, closing at its start point.
                Dim segArc = extrude.AddLineSegment(0)
                segArc.segType = clsLineSegment.enumsegType.Arc

                segArc.IncludeAngle = -180
                segArc.x1 = segInfo.x2
                segArc.y1 = segInfo.y2
                segArc.x2 = segArc.x1
                segArc.y2 = -segArc.y1
                segArc.Diameter = Math.Abs(segArc.y2 - segArc.y1)

                Dim segLine2 = extrude.AddLineSegment(0)
                segLine2.segType = clsLineSegment.enumsegType.Line

                segLine2.x1 = segArc.x2
                segLine2.y1 = segArc.y2
                segLine2.x2 = -segLine2.x1
                segLine2.y2 = segLine2.y1

                Dim segArc2 = extrude.AddLineSegment(0)
                segArc2.segType = clsLineSegment.enumsegType.Arc
                segArc2.IncludeAngle = -180
                segArc2.x1 = segLine2.x2
                segArc2.y1 = segLine2.y2
                segArc2.x2 = segArc2.x1
                segArc2.y2 = -segArc2.y1
                segArc2.Diameter = segArc.Diameter


                If Me.SlotOrientation <> 0 Then extrude.Rotate(Me.SlotOrientation)

            End If


        End Function

        Public Sub ConvertUnits(unitsIn As UnitsEnum)


        End Sub

        ''' <summary>
        ''' Writes one pad stack line in this order: level, size and shape token; the inner diameter
        ''' for Annular; finger orientation, length and optional offset when FingerLength is
        ''' nonzero; drill size; the P or N plating flag; then slot orientation, length and optional
        ''' offset when SlotLength is nonzero. Numbers are rounded to clsPADS.DecimalPlaces. For
        ''' example, level 1, size 70, a round shape, drill 35 and plated give level 1, size 70, the
        ''' round token, 35 and P.
        ''' </summary>
        Public Overloads Sub ToStream(IOStr As System.IO.StreamWriter, writePlated As Boolean)

            Dim line As String = Me.Level.ToString & " " & Math.Round(Me.Size, clsPADS.DecimalPlaces).ToString & " " & ShapeEnumToStr(Me.Shape)

            If Me.Shape = ShapeEnum.Annular Then line = line & " " & Math.Round(Me.InnerDiameter, clsPADS.DecimalPlaces).ToString

            If Me.FingerLength <> 0 Then
                line = line & " " & Math.Round(Me.FingerOrientation, clsPADS.DecimalPlaces).ToString
                line = line & " " & Math.Round(Me.FingerLength, clsPADS.DecimalPlaces).ToString
                ' Offsets are left out when zero. That shortens the line and moves every later
                ' field one place left, which the reader's token-count rules depend on.
                If Me.FingerOffset <> 0 Then line = line & " " & Math.Round(Me.FingerOffset, clsPADS.DecimalPlaces).ToString
            End If
            line = line & " " & Math.Round(Me.DrillSize, clsPADS.DecimalPlaces).ToString

            If writePlated Then
                ' The plating flag is never written for RoundThermal, RectangularFinger or
                ' OvalFinger, even when writePlated is True.
                If Me.Shape <> ShapeEnum.RoundThermal And Me.Shape <> ShapeEnum.RectangularFinger And Me.Shape <> ShapeEnum.OvalFinger Then
                    If Me.IsPlated = False Then
                        line = line & " N"
                    Else
                        line = line & " P"
                    End If
                End If


            End If
            If Me.SlotLength <> 0 Then
                line = line & " " & Math.Round(Me.SlotOrientation, clsPADS.DecimalPlaces).ToString
                line = line & " " & Math.Round(Me.SlotLength, clsPADS.DecimalPlaces).ToString
                If Me.SlotOffset <> 0 Then line = line & " " & Math.Round(Me.SlotOffset, clsPADS.DecimalPlaces).ToString
            End If

            IOStr.WriteLine(line)

        End Sub
        ''' <summary>
        ''' The standard writer includes the plating flag wherever the shape allows it.
        ''' </summary>
        Public Overrides Sub ToStream(IOStr As System.IO.StreamWriter)
            Me.ToStream(IOStr, True)
        End Sub

        ''' <summary>
        ''' Parses the next pad stack line by token position and token count. Fewer than three
        ''' tokens leave every field at its default. IsPlated starts True and is cleared only by an
        ''' N token in one of the positions checked below.
        ''' </summary>
        Public Sub New(IOStr As System.IO.StreamReader)
            MyBase.New()
            Dim Entries As String()

            'Normal file, initialized here
            SeekNextEntry(IOStr, False, Nothing)
            'file header could intervene, thus the complicated code <level> <size> <shape>... there are more

            Entries = SplitEntries(ReadLineFromStream(IOStr, False))

            If Entries.Length < 3 Then Exit Sub

            'sample = '  1 70    ROUND
            'sample = '  1 70    ANNULAR   50
            'Sample  = '  ALL  222    OVAL_FINGER     0   222    35   P  90    89
            'Sample  = '  1   25      N   221          0    90
            'Sample  = '  ALL   50      RECTANGULAR_FINGER     0    50     N 0
            'Sample  =  ALL  100      ROUND        #          P
            Me.Level = CInt(Entries(0))
            Me.Size = ConvertToDouble(Entries(1))
            Me.Shape = ShapeStrToEnum(Entries(2))

            ' For Annular the fourth token is the inner diameter, so any drill size comes one
            ' place later and is read at checkDrillSize.
            If Me.Shape = ShapeEnum.Annular Then
                Me.InnerDiameter = ConvertToDouble(Entries(3))
            End If

            Me.IsPlated = True
            ' A last token of N, in any case, marks the pad unplated whatever layout follows. A
            ' trailing P leaves the default.
            If Entries(Entries.Length - 1) <> "" Then
                If Entries(Entries.Length - 1).ToUpper = "N" Then Me.IsPlated = False
            End If

            ' Six or more tokens mean one of two layouts. N in the fifth token marks a drill with
            ' a slot. Anything else marks a finger layout, with orientation and length in the
            ' fourth and fifth tokens.
            If Entries.Length >= 6 Then
                ' Layout: level, size, shape, drill, N, slot orientation, then optional slot
                ' length and slot offset.
                If Entries(4) = "N" Then
                    'plated data not drilled
                    Me.IsPlated = False
                    Me.DrillSize = ConvertToDouble(Entries(3))
                    Me.SlotOrientation = ConvertToDouble(Entries(5))
                    If Entries.Length > 6 Then
                        Me.SlotLength = ConvertToDouble(Entries(6))
                        If Entries.Length > 7 Then
                            Me.SlotOffset = ConvertToDouble(Entries(7))
                        End If
                    End If

                    Exit Sub

                Else

                    ' Finger layout: level, size, shape, finger orientation, finger length, then
                    ' an optional numeric finger offset.
                    Me.FingerOrientation = ConvertToDouble(Entries(3))
                    Me.FingerLength = ConvertToDouble(Entries(4))

                    If IsNumericRegional(Entries(5)) Then
                        Me.FingerOffset = ConvertToDouble(Entries(5))
                    Else

                        ' N right after the finger length makes the pad unplated. With exactly
                        ' nine tokens, tokens seven to nine are the slot fields and the finger
                        ' length token is also taken as DrillSize. Any other count goes to
                        ' checkDrillSize. For example, 1, 50, a finger token, 0, 50, N, 0 has
                        ' seven tokens; N is not numeric, so IsPlated becomes False and
                        ' checkDrillSize takes the numeric last token as DrillSize 0.
                        If Entries(5) = "N" Then
                            Me.IsPlated = False
                            If Entries.Length = 9 Then
                                If IsNumericRegional(Entries(4)) Then
                                    Me.DrillSize = ConvertToDouble(Entries(4))
                                End If
                                Me.SlotOrientation = ConvertToDouble(Entries(6))
                                Me.SlotLength = ConvertToDouble(Entries(7))
                                Me.SlotOffset = ConvertToDouble(Entries(8))
                                Exit Sub
                            End If
                            GoTo checkDrillSize
                        End If
                    End If

                    ' The seventh token is read as the drill size whenever it exists, both after a
                    ' numeric offset and after a non-numeric sixth token other than N.
                    If Entries.Length > 6 Then Me.DrillSize = ConvertToDouble(Entries(6))

                    ' Eight tokens: the finger fields, the offset, the drill and a plating flag in
                    ' the eighth token.
                    If Entries.Length = 8 Then
                        If Entries(7).ToUpper = "N" Then
                            Me.IsPlated = False
                        End If
                        Exit Sub
                    End If

                    ' Ten tokens: the drill followed directly by slot orientation, length and
                    ' offset, with no plating flag between them.
                    If Entries.Length = 10 Then
                        Me.SlotOrientation = ConvertToDouble(Entries(7))
                        Me.SlotLength = ConvertToDouble(Entries(8))
                        Me.SlotOffset = ConvertToDouble(Entries(9))
                        Exit Sub
                    End If

                    ' Eleven tokens: the drill, a plating flag, then slot orientation, length and
                    ' offset. Any other count keeps only what was read so far.
                    If Entries.Length <> 11 Then Exit Sub

                    If Entries(7).ToUpper = "N" Then
                        Me.IsPlated = False
                    End If

                    Me.SlotOrientation = ConvertToDouble(Entries(8))
                    Me.SlotLength = ConvertToDouble(Entries(9))
                    Me.SlotOffset = ConvertToDouble(Entries(10))

                    Exit Sub

                End If
            End If

checkDrillSize:
            ' Reached for lines of three to five tokens and for the unplated finger case. Annular
            ' takes the drill from the fifth token. Other shapes prefer a numeric last token and
            ' fall back to a numeric fourth token. So 1, 70, a round token, 35 and P gets
            ' DrillSize 35 from the fourth token, matching what ToStream writes. Three-token lines
            ' keep DrillSize 0.
            If Me.Shape = ShapeEnum.Annular And Entries.Length > 4 Then
                Me.DrillSize = ConvertToDouble(Entries(4))
            Else
                If Me.Shape <> ShapeEnum.Annular And Entries.Length > 3 Then
                    If IsNumericRegional(Entries(Entries.Length - 1)) Then
                        Me.DrillSize = ConvertToDouble(Entries(Entries.Length - 1))
                    Else
                        If IsNumericRegional(Entries(3)) Then
                            Me.DrillSize = ConvertToDouble(Entries(3))
                        End If

                    End If


                End If

            End If


        End Sub

        ''' <summary>
        ''' Returns True only when another entry exists and has at least three tokens. The stream
        ''' constructor reads that same line again afterwards.
        ''' </summary>
        Public Overrides Function CheckData(IOStr As System.IO.StreamReader) As Boolean
            Dim checkEntries As String() = Nothing

            SeekNextEntry(IOStr, False, Nothing)

            If Not EndOfStream(IOStr) Then checkEntries = SplitEntries(ReadLineFromStream(IOStr, True))

            If checkEntries Is Nothing OrElse checkEntries.Length < 3 Then
                Return False
            End If

            Return True
        End Function

#End Region 'Methods

#Region "iPADSSection Interface"

        ''' <summary>
        ''' Empty for pad stack lines. FromStream relies on CheckData alone to accept a line.
        ''' </summary>
        Public Overrides ReadOnly Property ControlStatement() As String
            Get
                Return ""
            End Get
        End Property

        Public Overrides ReadOnly Property ControlStatementDescription() As String
            Get
                Return ""
            End Get
        End Property


        ''' <summary>
        ''' Returns a blank entry with no data read. Parsing goes through FromStream.
        ''' </summary>
        Public Overrides Function CreateInstance() As iPADSSection
            Return New PadStackData()
        End Function

        ''' <summary>
        ''' Returns Nothing when the next entry fails CheckData. Otherwise the stream constructor
        ''' parses it.
        ''' </summary>
        Public Overrides Function FromStream(IOStr As System.IO.StreamReader) As iPADSSection
            Dim returnValue As PadStackData = Nothing
            If CheckData(IOStr) Then
                returnValue = New PadStackData(IOStr)
            End If
            Return returnValue
        End Function

#End Region 'iPADSSection Interface

    End Class

    ''' <summary>
    ''' One terminal line. The first token starts with T and carries the x coordinate, followed by
    ''' y, a second x and y pair, and the pin number.
    ''' </summary>
    Public Class PinData
        Inherits clsPADSSection


#Region "Properties"
        ''' <summary>
        ''' Pin location. When built from a clsPin it is converted out of metric into the requested
        ''' units.
        ''' </summary>
        Private mOrigin As Point
        ''' <summary>
        ''' Second point, read from the third and fourth tokens of the terminal line. A terminal
        ''' built from clsPin copies Origin into it.
        ''' </summary>
        Private mTerminalNoOrigin As Point
        Private mPinNumber As String

        Public Property Origin As Point
            Get
                Return mOrigin
            End Get
            Set(value As Point)
                mOrigin = value
            End Set
        End Property

        Public Property TerminalNoOrigin As Point
            Get
                Return mTerminalNoOrigin
            End Get
            Set(value As Point)
                mTerminalNoOrigin = value
            End Set
        End Property

        Public Property PinNumber As String
            Get
                Return mPinNumber
            End Get
            Set(value As String)
                mPinNumber = value
            End Set
        End Property


#End Region 'Properties

#Region "iPADSSection Interface"

        Public Overrides ReadOnly Property ControlStatement() As String
            Get
                Return ""
            End Get
        End Property

        Public Overrides ReadOnly Property ControlStatementDescription() As String
            Get
                Return ""
            End Get
        End Property


        Public Overrides Function CreateInstance() As iPADSSection
            Return New PinData()
        End Function

        ''' <summary>
        ''' Accepts the next entry only if it has at least four tokens and its first token starts
        ''' with T in any case. The empty Then branch means the check passed.
        ''' </summary>
        Public Overrides Function CheckData(IOStr As System.IO.StreamReader) As Boolean
            Dim checkEntries As String() = Nothing

            SeekNextEntry(IOStr, False, Nothing)

            If Not EndOfStream(IOStr) Then checkEntries = SplitEntries(ReadLineFromStream(IOStr, True))


            If checkEntries IsNot Nothing AndAlso checkEntries.Length >= 4 AndAlso checkEntries(0).ToUpper.StartsWith("T") Then
            Else
                Return False
            End If

            Return True


        End Function

#End Region 'iPADSSection Interface

#Region "Constructors"

        Public Sub New()

        End Sub

        ''' <summary>
        ''' Writes T directly followed by the origin text, then the second point and the pin number,
        ''' separated by spaces. Any exception while building or writing the line is caught and
        ''' discarded, so the line is left out instead of stopping the output.
        ''' </summary>
        Public Overrides Sub ToStream(IOStr As System.IO.StreamWriter)

            Try

                IOStr.WriteLine("T" & Me.Origin.ToString & " " & Me.TerminalNoOrigin.ToString & " " & Me.PinNumber.ToString)

            Catch ex As Exception


            End Try



        End Sub

        ''' <summary>
        ''' Builds a terminal from a metric clsPin. When the ID contains a colon, only the part
        ''' between the first and second colons is kept, so a prefixed ID keeps just its number and
        ''' anything after a second colon is dropped.
        ''' </summary>
        Public Sub New(pin As clsPin, units As UnitsEnum)
            Me.Origin = New Point(ConvertUnits(pin.Xpos, UnitsEnum.Metric, units), ConvertUnits(pin.Ypos, UnitsEnum.Metric, units), units)

            Me.TerminalNoOrigin = Me.Origin
            Me.PinNumber = pin.ID

            If Me.PinNumber.Contains(":") Then Me.PinNumber = Me.PinNumber.Split(":".ToCharArray)(1)
        End Sub
        Public Sub New(x As String, y As String, nmx As String, nmy As String, pinnumber As String)

            ' Removes every leading T in either case, so the token T1250 gives x 1250.
            x = x.ToUpper.TrimStart("T".ToCharArray)
            Me.Origin = New Point(ConvertToDouble(x), ConvertToDouble(y))
            Me.TerminalNoOrigin = New Point(ConvertToDouble(nmx), ConvertToDouble(nmy))
            Me.PinNumber = pinnumber

        End Sub

#End Region 'Constructors

        ''' <summary>
        ''' Pads a four-token line with an empty pin number, and cuts a longer line to its first
        ''' five tokens, before building the terminal. CheckData has already ensured the first four
        ''' tokens exist.
        ''' </summary>
        Public Overrides Function FromStream(IOStr As System.IO.StreamReader) As iPADSSection
            Dim returnValue As PinData = Nothing
            If CheckData(IOStr) Then

                Dim Entries = SplitEntries(ReadLineFromStream(IOStr, False))

                If Entries.Length <> 5 Then
                    ReDim Preserve Entries(4)
                    If Entries(4) Is Nothing Then Entries(4) = ""
                End If

                returnValue = New PinData(Entries(0), Entries(1), Entries(2), Entries(3), Entries(4))
            End If
            If returnValue Is Nothing Then
                Return Nothing
            Else
                Return returnValue

            End If
        End Function

    End Class


    ''' <summary>
    ''' One label record: an eleven-field line, an optional font line, and a following line taken as
    ''' the attribute name.
    ''' </summary>
    Public Class LabelData
        Inherits clsPADSSection

#Region "Properties"

        ''' <summary>
        ''' Visible, Mirrored, hjust, vjust and RightReading are kept as raw tokens and written back
        ''' unchanged. Only position, orientation, level and sizes are parsed as numbers.
        ''' </summary>
        Private mVisible As String
        Private mOrigin As Point
        Private mlOri As Double
        Private mLevel As Integer
        Private mHeight As Double
        Private mWidth As Double
        Private mMirrored As String
        Private mhjust As String
        Private mvjust As String
        Private mrightreading As String
        Private mFontStyle As String
        Private mFontheight As Double
        Private mFontDescent As String
        Private mFontFace As String

        Public Overrides ReadOnly Property ControlStatement() As String
            Get
                Return ""
            End Get
        End Property

        Public Overrides ReadOnly Property ControlStatementDescription() As String
            Get
                Return ""
            End Get
        End Property

        Public Property Visible As String
            Get
                Return mVisible
            End Get
            Set(value As String)
                mVisible = value
            End Set
        End Property

        Public Property Origin As Point
            Get
                Return mOrigin
            End Get
            Set(value As Point)
                mOrigin = value
            End Set
        End Property

        Public Property lOri As Double
            Get
                Return mlOri
            End Get
            Set(value As Double)
                mlOri = value
            End Set
        End Property

        Public Property Level As Integer
            Get
                Return mLevel
            End Get
            Set(value As Integer)
                mLevel = value
            End Set
        End Property

        Public Property Height As Double
            Get
                Return mHeight
            End Get
            Set(value As Double)
                mHeight = value
            End Set
        End Property

        Public Property Width As Double
            Get
                Return mWidth
            End Get
            Set(value As Double)
                mWidth = value
            End Set
        End Property

        Public Property Mirrored As String
            Get
                Return mMirrored
            End Get
            Set(value As String)
                mMirrored = value
            End Set
        End Property

        Public Property hjust As String
            Get
                Return mhjust
            End Get
            Set(value As String)
                mhjust = value
            End Set
        End Property

        Public Property vjust As String
            Get
                Return mvjust
            End Get
            Set(value As String)
                mvjust = value
            End Set
        End Property

        Public Property RightReading As String
            Get
                Return mrightreading
            End Get
            Set(value As String)
                mrightreading = value
            End Set
        End Property

        Public Property FontStyle As String
            Get
                Return mFontStyle
            End Get
            Set(value As String)
                mFontStyle = value
            End Set
        End Property

        Public Property FontHeight As Double
            Get
                Return mFontheight
            End Get
            Set(value As Double)
                mFontheight = value
            End Set
        End Property

        Public Property FontDescent As String
            Get
                Return mFontDescent
            End Get
            Set(value As String)
                mFontDescent = value
            End Set
        End Property

        Public Property FontFace As String
            Get
                Return mFontFace
            End Get
            Set(value As String)
                mFontFace = value
            End Set
        End Property

        Public Overrides Function CreateInstance() As iPADSSection
            Return New LabelData()
        End Function

#End Region 'Properties

#Region "Constructors"

        Public Sub New()
        End Sub

#End Region 'Constructors

#Region "Methods"

        Private mattname As String
        Public Property AttName As String
            Get
                Return mattname
            End Get
            Set(value As String)
                mattname = value
            End Set
        End Property
        ''' <summary>
        ''' Writes the label line with numbers in Double.ToString form, which follows the current
        ''' culture and is not rounded as pad stack values are. The font line is written only when
        ''' FontStyle is set. FontHeight is appended after a colon when nonzero, and FontDescent
        ''' after a second colon only in that case. The attribute name line is written only inside
        ''' that branch.
        ''' </summary>
        Public Overrides Sub ToStream(IOStr As System.IO.StreamWriter)
            ' Visible lx ly lori level height width mirrored hjust vjust rightreading
            Dim line As String = Me.Visible & " " & Me.Origin.ToString & " " & Me.lOri.ToString & " " & Me.Level.ToString & " " & Me.Height.ToString & " " & Me.Width.ToString & " " & Me.Mirrored & " " & Me.hjust & " " & Me.vjust & " " & Me.RightReading
            IOStr.WriteLine(line)
            If Me.FontStyle <> "" Then
                line = Me.FontStyle
                If Me.FontHeight <> 0 Then
                    line = line & ":" & Me.FontHeight.ToString
                    If Me.FontDescent <> "" Then
                        line = line & ":" & Me.FontDescent
                    End If
                End If
                line = line & " " & Me.FontFace
                IOStr.WriteLine(line)
                If Me.AttName <> "" Then IOStr.WriteLine(Me.AttName)
            End If

        End Sub

        ''' <summary>
        ''' Builds a label from the label tokens. rightreading is Nothing when the line had only ten
        ''' tokens, and level must convert with CInt.
        ''' </summary>
        Public Sub New(visible As String, lx As String, ly As String, lori As String, level As String, height As String, width As String, mirrored As String, hjust As String, vjust As String, rightreading As String)
            Me.Visible = visible
            Me.Origin = New Point(ConvertToDouble(lx), ConvertToDouble(ly))
            Me.lOri = ConvertToDouble(lori)
            Me.Level = CInt(level)
            Me.Height = ConvertToDouble(height)
            Me.Width = ConvertToDouble(width)
            Me.Mirrored = mirrored
            Me.hjust = hjust
            Me.vjust = vjust
            Me.RightReading = rightreading
        End Sub

        ''' <summary>
        ''' Requires at least ten tokens, so the last field, right reading, may be missing.
        ''' </summary>
        Public Overrides Function CheckData(IOStr As System.IO.StreamReader) As Boolean
            Dim checkEntries As String() = Nothing

            SeekNextEntry(IOStr, False, Nothing)
            If Not EndOfStream(IOStr) Then checkEntries = SplitEntries(ReadLineFromStream(IOStr, True))


            If checkEntries IsNot Nothing AndAlso checkEntries.Length >= 10 Then
            Else
                Return False
            End If

            Return True
        End Function

        ''' <summary>
        ''' Fills the font fields from a line such as Bold:1.5:0.2 Face Name and reports whether it
        ''' was a font line. Only lines starting with REGULAR, BOLD, ITALIC or UNDERLINE, in any
        ''' case, qualify; an empty or other line returns False and changes nothing. The example
        ''' gives FontStyle Bold, FontHeight 1.5, FontDescent 0.2 and FontFace Face Name.
        ''' </summary>
        Public Function GetFontInfo(dataStr As String) As Boolean

            If dataStr = "" Then Return False

            If dataStr.ToUpper.StartsWith("REGULAR") Or dataStr.ToUpper.StartsWith("BOLD") Or dataStr.ToUpper.StartsWith("ITALIC") Or dataStr.ToUpper.StartsWith("UNDERLINE") Then
            Else
                Return False
            End If

            Dim Entries As String() = SplitEntries(dataStr)

            Dim fonts As String() = Entries(0).Split(":".ToCharArray)
            Me.FontStyle = fonts(0)
            If fonts.Length > 1 Then
                ' A non-numeric height is skipped, but a third colon-separated part is still kept
                ' as FontDescent.
                If IsNumericRegional(fonts(1)) Then Me.FontHeight = ConvertToDouble(fonts(1))
                If fonts.Length > 2 Then
                    Me.FontDescent = fonts(2)
                End If
            End If

            ' The face may contain spaces, so tokens from the second onward are joined with single
            ' spaces. They are appended to any FontFace already set, which on a new label starts
            ' empty.
            If Entries.Length > 1 Then
                For i = 1 To Entries.Length - 1
                    If Me.FontFace <> "" Then Me.FontFace = Me.FontFace & " "
                    Me.FontFace = Me.FontFace & Entries(i)
                Next
            End If

            Return True

        End Function
        ''' <summary>
        ''' Reads up to three lines: the label line, the next line, and one more only when that next
        ''' line was a font line. The last line read becomes AttName with no check on its content.
        ''' </summary>
        Public Overrides Function FromStream(IOStr As System.IO.StreamReader) As iPADSSection
            Dim dataStr As String = ""
            Dim Entries As String()
            Dim returnValue As LabelData = Nothing

            If CheckData(IOStr) Then
                dataStr = ReadLineFromStream(IOStr, False)
                Entries = SplitEntries(dataStr)
                'Attribute data is optional and may not exist.
                ReDim Preserve Entries(10)

                ' ReDim Preserve leaves exactly eleven tokens, so a ten-token line passes Nothing
                ' as rightreading and any extra tokens are dropped.
                returnValue = New LabelData(Entries(0), Entries(1), Entries(2), Entries(3), Entries(4), Entries(5), Entries(6), Entries(7), Entries(8), Entries(9), Entries(10))

                'font info is next substantial line
                dataStr = ReadLineFromStream(IOStr, False)
                If returnValue.GetFontInfo(dataStr) Then
                    dataStr = ReadLineFromStream(IOStr, False)
                End If

                returnValue.AttName = dataStr

            End If
            Return returnValue


        End Function


#End Region 'Methods

    End Class

    Partial Public Class PartDecalItem
        Inherits clsPADSSection

#Region "Properties"
        ''' <summary>
        ''' Counts are stored in their own fields beside the arrays of terminals, pieces, text,
        ''' labels and pads, separate from those arrays' lengths.
        ''' </summary>
        Private mAtts As AttributeEntry
        Private mName As String
        Private mHeaderUnits As UnitsEnum
        Private mUnits As UnitsEnum
        Private mOrigin As Point
        Private mNoPieces As Integer
        Private mNoTerminals As Integer
        Private mnoPads As Integer
        Private mNoTextStrings As Integer
        Private mNoLabels As Integer
        Private mTerminals As PinData()
        Private mPieces As PieceData()
        Private mTextData As TextData()
        Private mLabels As LabelData()
        Private mPads As PadData()

        Public Property Atts As AttributeEntry
            Get
                Return mAtts
            End Get
            Set(value As AttributeEntry)
                mAtts = value
            End Set
        End Property

        Public Property Name As String
            Get
                Return mName
            End Get
            Set(value As String)
                mName = value
            End Set
        End Property

        Public Property HeaderUnits As UnitsEnum
            Get
                Return mHeaderUnits
            End Get
            Set(value As UnitsEnum)
                mHeaderUnits = value
            End Set
        End Property

        Public Property Units As UnitsEnum
            Get
                Return mUnits
            End Get
            Set(value As UnitsEnum)
                mUnits = value
            End Set
        End Property

        Public Property Origin As Point
            Get
                Return mOrigin
            End Get
            Set(value As Point)
                mOrigin = value
            End Set
        End Property

        Public Property NoPieces As Integer
            Get
                Return mNoPieces
            End Get
            Set(value As Integer)
                mNoPieces = value
            End Set
        End Property

#End Region 'Properties

    End Class

#End Region 'PADS Header Items

End Class
