' Reads, writes and interprets one routed segment of a signal's pin pair, and builds teardrop
' outlines onto pad geometry. The RouteSegment constructor splits a text line into coordinates,
' layer, width and flag bits, then an optional arc direction, a via name and trailing tokens kept
' in OtherInfo, while the shared CheckData tests whether the next entry starts with five numeric
' fields. For an arc-centre segment, CalculateAngles needs both neighbouring segments and moves
' the stored point from the centre to the previous segment's point, and ToStream writes the centre
' back. Teardrop parses up to two sets of ratios and flags and adds a tapered four-sided extrusion
' to a pad.
Imports cwOPTDEF
Imports cwUDTDEF

Partial Public Class clsPADS
    Inherits clsPADSBase
    Partial Public Class RouteList
        Inherits clsPADSSection
        Partial Public Class SignalInformation
            Inherits clsPADSSection
            Partial Public Class PinPair
                Partial Public Class RouteSegment
                    Inherits CoOrdinateData

                    ''' <summary>
                    ''' Bit values tested against Flags; MitreBits covers two bits (8192 + 16384),
                    ''' and IsMitre needs both of them set.
                    ''' </summary>
                    Enum SegmentFlagEnum
                        RouteProtected = 128
                        PlaneThermal = 256
                        TeardropProhibitLeft = 512
                        TeardropProhibitRight = 1024
                        ArcCentre = 4096
                        GluedVia = 2048
                        MitreBits = 24576
                        StitchingVia = 65536
                    End Enum
                    ''' <summary>
                    ''' Writes the segment as one line in the field order the constructor reads: X Y
                    ''' layer width flags, then the arc direction and via name only when they are
                    ''' set, then the remaining tokens read into OtherInfo (teardrop, thermal).
                    ''' </summary>
                    Public Overloads Sub ToStream(ByVal IOStr As IO.StreamWriter)
                        Dim TempStr As String
                        Dim tData As Point
                        ' A nonzero Diameter is set by CalculateAngles for arc segments after it
                        ' has moved X and Y off the centre, so the point from GetCentre is written
                        ' in place of X and Y.
                        If (Diameter) <> 0 Then
                            tData = GetCentre()
                        Else
                            tData = New Point(X, Y)
                        End If
                        TempStr = tData.ToString
                        TempStr = TempStr & " " & LayerNumber.ToString
                        TempStr = TempStr & " " & Width.ToString
                        TempStr = TempStr & " " & GetFlags.ToString
                        ' ArcDir and Vianame are added only when non-empty, so a plain segment
                        ' ends after the flags, which the constructor accepts with exactly five
                        ' fields.
                        If ArcDir <> "" Then
                            TempStr = TempStr & " " & ArcDir
                        End If

                        If Vianame <> "" Then
                            TempStr = TempStr & " " & Vianame
                        End If

                        ' OtherInfo stays Nothing when the line had no extra tokens; when present,
                        ' its tokens are written back in the order they were read.
                        If OtherInfo IsNot Nothing Then
                            TempStr = TempStr & " " & String.Join(" ", OtherInfo)
                        End If

                        IOStr.WriteLine(TempStr)
                    End Sub
                    ''' <summary>
                    ''' For a segment flagged as an arc centre, works out StartAngle and the signed
                    ''' IncludeAngle from the directions of the previous and next points about this
                    ''' centre, on a scale where 1800 is half a turn and 3600 a full one. The
                    ''' neighbours are dereferenced only in that case, so they must be supplied
                    ''' whenever the ArcCentre bit is set; other segments are left as they are.
                    ''' </summary>
                    Public Sub CalculateAngles(ByVal prevSeg As RouteSegment, ByVal nextSeg As RouteSegment)
                        Dim EndAngle As Double = 0.0#
                        ' The centre is captured before X and Y are overwritten at the end,
                        ' because SetDiameterFromCentre and SetExtremePoints still need it.
                        Dim Centre As Point = New Point(X, Y)
                        If IsArcCentre() Then
                            StartAngle = GetAbsAngle(New Point(prevSeg.X, prevSeg.Y), New Point(X, Y))
                            EndAngle = GetAbsAngle(New Point(nextSeg.X, nextSeg.Y), New Point(X, Y))
                            If ArcDir = "CCW" Then
                                ' A start above half a turn is wrapped below zero when the end is
                                ' below half a turn, so the difference is taken across the zero
                                ' direction. Example: start 2700, end 900 gives start -900 and a
                                ' raw include of -1800.
                                If StartAngle > 1800 And EndAngle < 1800 Then
                                    StartAngle -= 3600
                                End If
                                IncludeAngle = StartAngle - EndAngle
                                ' A negative result is brought into 0..3600 and then folded to at
                                ' most 1800, so CCW include angles end up non-negative; -1800
                                ' becomes 1800, while start 300, end 200 gives 100 and stays.
                                If IncludeAngle < 0 Then
                                    IncludeAngle = 3600 + IncludeAngle
                                    If IncludeAngle > 1800 Then
                                        IncludeAngle = 3600 - IncludeAngle
                                    End If
                                End If
                            Else
                                ' Any direction other than exactly CCW, including an empty ArcDir,
                                ' takes this branch, where the include angle is made zero or
                                ' negative. Example: start 900, end 1800 gives 900, negated to
                                ' -900.
                                If StartAngle > 1800 And EndAngle < 1800 Then
                                    StartAngle -= 3600
                                End If
                                IncludeAngle = EndAngle - StartAngle
                                If IncludeAngle > 0 Then
                                    IncludeAngle = -IncludeAngle
                                End If
                            End If
                            ' With the angles known, the segment's own point becomes the arc's
                            ' start (the previous segment's point), and diameter and bounding
                            ' points are derived from the saved centre.
                            X = prevSeg.X
                            Y = prevSeg.Y
                            SetDiameterFromCentre(Centre)
                            SetExtremePoints(Centre, Diameter)
                        End If
                    End Sub
                    ''' <summary>
                    ''' Builds a segment from the next line of the stream. At least five tokens are
                    ''' needed, otherwise the fields keep their defaults; further tokens are claimed
                    ''' in a fixed order: an arc direction, then a via name, then everything left
                    ''' into OtherInfo.
                    ''' </summary>
                    Public Sub New(ByVal IOStr As IO.StreamReader)
                        Dim TempData() As String = Nothing
                        Dim n As Integer
                        If EndOfStream(IOStr) = False Then
                            TempData = SplitEntries(ReadLineFromStream(IOStr, False))
                        End If
                        If UBound(TempData) >= 4 Then
                            X = ConvertToDouble(TempData(0))
                            Y = ConvertToDouble(TempData(1))
                            LayerNumber = CInt(TempData(2))
                            Width = ConvertToDouble(TempData(3))
                            Flags = CInt(TempData(4))
                            If UBound(TempData) > 4 Then
                                n = 5
                                ' CW or CCW is matched in any letter case but stored as written,
                                ' while CalculateAngles compares ArcDir with CCW exactly, so a
                                ' lower-case ccw takes its clockwise branch.
                                If TempData(n).ToUpper = "CW" Or TempData(n).ToUpper = "CCW" Then
                                    ArcDir = TempData(n)
                                    n = n + 1
                                End If
                                ' The next token is taken as a via name unless it is THERMAL or
                                ' TEARDROP, and only if ArcDir did not use the last token.
                                ' Example: 0 0 2 10 0 VIA1 TEARDROP P 90 250 L sets Vianame to
                                ' VIA1 and leaves TEARDROP P 90 250 L in OtherInfo.
                                If UBound(TempData) >= n AndAlso (TempData(n).ToUpper <> "THERMAL" And TempData(n).ToUpper <> "TEARDROP") Then
                                    Vianame = TempData(n)
                                    n = n + 1
                                End If
                                For p As Integer = n To UBound(TempData)
                                    ' OtherInfo grows by one slot per token, with OtherInfoCount
                                    ' holding the number already stored, so it stays Nothing when
                                    ' no tokens remain.
                                    ReDim Preserve OtherInfo(OtherInfoCount)
                                    OtherInfo(OtherInfoCount) = TempData(p)
                                    OtherInfoCount += 1
                                Next
                            End If
                        End If
                    End Sub
                    ''' <summary>
                    ''' Moves the reader to the next entry and reports whether its first five tokens
                    ''' are numeric, the same minimum the constructor needs; fewer than five tokens
                    ''' or end of stream gives False.
                    ''' </summary>
                    Public Shared Shadows Function CheckData(ByVal IOStr As IO.StreamReader) As Boolean
                        Dim TempData() As String = Nothing
                        SeekNextEntry(IOStr, False, Nothing)
                        If EndOfStream(IOStr) = False Then
                            TempData = SplitEntries(ReadLineFromStream(IOStr, True))
                        End If
                        If TempData IsNot Nothing AndAlso UBound(TempData) >= 4 Then
                            Return IsNumericRegional(TempData(0)) And IsNumericRegional(TempData(1)) And _
                                IsNumericRegional(TempData(2)) And IsNumericRegional(TempData(3)) And _
                                IsNumericRegional(TempData(4))
                        End If
                        Return False
                    End Function
                    ''' <summary>
                    ''' Or-ing the bit in leaves Flags unchanged only when that bit is already set;
                    ''' e.g. Flags 4224 (4096 + 128) returns True.
                    ''' </summary>
                    Public Function IsArcCentre() As Boolean
                        Return (Flags Or SegmentFlagEnum.ArcCentre) = Flags
                    End Function
                    ''' <summary>
                    ''' Both mitre bits must be set: Flags 8192 alone returns False, while 24576
                    ''' returns True.
                    ''' </summary>
                    Public Function IsMitre() As Boolean
                        Return (Flags Or SegmentFlagEnum.MitreBits) = Flags
                    End Function
                    ''' <summary>
                    ''' Holds teardrop settings for up to two positions, each named by a position
                    ''' flag and carrying its own width and length ratios, taken as percentages of
                    ''' the pad size, plus shape and adjustable flags.
                    ''' </summary>
                    Public Class Teardrop
                        Public PositionFlag As String
                        Public PositionFlag2 As String
                        Public WidthRatio As Double
                        Public LengthRatio As Double
                        Public WidthRatio2 As Double
                        Public LengthRatio2 As Double
                        Public ShapeFlag As String
                        Public ShapeFlag2 As String
                        Public AdjustableFlag As String
                        Public AdjustableFlag2 As String
                        ''' <summary>
                        ''' The first position is checked before the second, and a flag matching
                        ''' neither gives 0; a 0 width makes ToUDT add nothing.
                        ''' </summary>
                        Public Function GetWidthRatio(ByVal Flag As String) As Double
                            If Flag = PositionFlag Then
                                Return WidthRatio
                            ElseIf Flag = PositionFlag2 Then
                                Return WidthRatio2
                            Else
                                Return 0.0#
                            End If
                        End Function
                        ''' <summary>
                        ''' Same lookup as GetWidthRatio, giving 0 for an unknown flag.
                        ''' </summary>
                        Public Function GetLengthRatio(ByVal Flag As String) As Double
                            If Flag = PositionFlag Then
                                Return LengthRatio
                            ElseIf Flag = PositionFlag2 Then
                                Return LengthRatio2
                            Else
                                Return 0.0#
                            End If
                        End Function
                        ''' <summary>
                        ''' Same lookup, giving an empty string for an unknown flag.
                        ''' </summary>
                        Public Function GetShapeFlag(ByVal Flag As String) As String
                            If Flag = PositionFlag Then
                                Return ShapeFlag
                            ElseIf Flag = PositionFlag2 Then
                                Return ShapeFlag2
                            Else
                                Return ""
                            End If
                        End Function
                        ''' <summary>
                        ''' Builds the teardrop outline as a copy of the pad's extrusion whose
                        ''' segments are replaced by four lines. Pad size comes from the first
                        ''' segment: its Diameter, with x1 and y1 as centre, for a round pad, or
                        ''' else its length with the centre at the origin. The outline points along
                        ''' +X; the caller rotates it.
                        ''' </summary>
                        Private Function ToUDT(ByVal extrude As clsExtrusion, ByVal angle As Double, ByVal flag As String, ByVal thickness As Double) As clsExtrusion
                            Dim padSize As Double, tearWidth As Double, tearLength As Double
                            Dim centreX As Double = 0.0#
                            Dim centreY As Double = 0.0#
                            Dim xShift As Double = 0.0#
                            If extrude IsNot Nothing AndAlso extrude.LineSegments IsNot Nothing Then
                                If extrude.LineSegments(0).Diameter <> 0 Then
                                    padSize = extrude.LineSegments(0).Diameter
                                    centreX = extrude.LineSegments(0).x1
                                    centreY = extrude.LineSegments(0).y1
                                Else
                                    padSize = extrude.LineSegments(0).Length()
                                End If
                            End If
                            If GetWidthRatio(flag) = 0 Then
                                Return Nothing
                            Else
                                ' Example: pad 60 with width ratio 90 and length ratio 250 gives
                                ' tearWidth 54 and tearLength 150.
                                tearWidth = padSize * (GetWidthRatio(flag) / 100)
                                tearLength = padSize * (GetLengthRatio(flag) / 100)
                                ' xShift is where a chord of height tearWidth meets the pad
                                ' circle, so the wide end starts on the pad edge; for the example
                                ' sqrt(30^2 - 27^2) = sqrt(171), about 13.08. A width ratio over
                                ' 100 makes the root negative and the coordinates NaN.
                                xShift = Math.Sqrt((padSize / 2) ^ 2 - (tearWidth / 2) ^ 2)
                                ' centreY now marks the top of the wide end; the points below are
                                ' measured from it.
                                centreY += tearWidth / 2
                                ' The copy starts from the pad's extrusion; its segment list and
                                ' count are cleared together so AddLineSegment builds the outline
                                ' from empty.
                                Dim newExtrude As clsExtrusion = extrude.Copy()
                                newExtrude.LineSegments = Nothing
                                newExtrude.nLineSegments = 0
                                ' The four lines run along the top edge, down the narrow far end,
                                ' back along the bottom edge, then up the wide end to the starting
                                ' point.
                                Dim topSeg As clsLineSegment = newExtrude.AddLineSegment(0.0#)
                                topSeg.x1 = centreX + xShift
                                topSeg.y1 = centreY
                                topSeg.x2 = centreX + tearLength + xShift
                                ' The far end is thickness wide and centred on the pad centre,
                                ' centreY - tearWidth / 2.
                                topSeg.y2 = centreY - tearWidth / 2 + thickness / 2
                                topSeg.segType = clsLineSegment.enumsegType.Line
                                Dim endSeg As clsLineSegment = newExtrude.AddLineSegment(0.0#)
                                endSeg.x1 = centreX + tearLength + xShift
                                endSeg.y1 = centreY - tearWidth / 2 + thickness / 2
                                endSeg.x2 = centreX + tearLength + xShift
                                endSeg.y2 = centreY - tearWidth / 2 - thickness / 2
                                endSeg.segType = clsLineSegment.enumsegType.Line
                                Dim bottomSeg As clsLineSegment = newExtrude.AddLineSegment(0.0#)
                                bottomSeg.x1 = centreX + tearLength + xShift
                                bottomSeg.y1 = centreY - tearWidth / 2 - thickness / 2
                                bottomSeg.x2 = centreX + xShift
                                ' The bottom edge returns to the lower corner of the wide end, a
                                ' full tearWidth below the top corner.
                                bottomSeg.y2 = centreY - tearWidth
                                bottomSeg.segType = clsLineSegment.enumsegType.Line
                                Dim closeSeg As clsLineSegment = newExtrude.AddLineSegment(0.0#)
                                closeSeg.x1 = centreX + xShift
                                closeSeg.y1 = centreY - tearWidth
                                closeSeg.x2 = centreX + xShift
                                closeSeg.y2 = centreY
                                closeSeg.segType = clsLineSegment.enumsegType.Line
                                Return newExtrude
                            End If
                        End Function
                        ''' <summary>
                        ''' Returns the same extrusions with every Boss first and the rest after,
                        ''' each group in its original order; Nothing in gives Nothing out.
                        ''' </summary>
                        Private Function OrderExtrusionsByType(ByVal extrusions() As clsExtrusion) As clsExtrusion()
                            Dim ordered() As clsExtrusion = Nothing
                            Dim count As Integer = 0
                            If extrusions IsNot Nothing Then
                                Dim ext As clsExtrusion
                                For Each ext In extrusions
                                    If ext.ExtrudeType = clsExtrusion.enmExtrudeType.Boss Then
                                        ReDim Preserve ordered(count)
                                        ordered(count) = ext
                                        count += 1
                                    End If
                                Next
                                For Each otherExt As clsExtrusion In extrusions
                                    If otherExt.ExtrudeType <> clsExtrusion.enmExtrudeType.Boss Then
                                        ReDim Preserve ordered(count)
                                        ordered(count) = otherExt
                                        count += 1
                                    End If
                                Next
                            End If
                            Return ordered
                        End Function
                        ''' <summary>
                        ''' Adds a teardrop to shape on layerNo for the given position flag. The
                        ''' first Boss extrusion whose top or bottom layer is layerNo serves as the
                        ''' pad; with a Nothing shape, no such extrusion or a zero width ratio,
                        ''' shape is left unchanged.
                        ''' </summary>
                        Public Sub ToUDT(ByVal shape As clsBaseGeometry, ByVal angle As Double, ByVal layerNo As Integer, ByVal flag As String, ByVal thickness As Double)
                            Dim baseExtrude As clsExtrusion = Nothing
                            Dim tearExtrude As clsExtrusion = Nothing
                            If shape IsNot Nothing Then
                                For Each ext As clsExtrusion In shape.Extrusions
                                    If (ext.zMaxLayer = layerNo Or ext.zMinLayer = layerNo) And ext.ExtrudeType = clsExtrusion.enmExtrudeType.Boss Then
                                        baseExtrude = ext
                                        Exit For
                                    End If
                                Next
                            End If
                            If baseExtrude IsNot Nothing Then
                                tearExtrude = ToUDT(baseExtrude, angle, flag, thickness)
                                If tearExtrude IsNot Nothing Then
                                    shape.AddExistingExtrusion(tearExtrude)
                                    ' The outline is built pointing along +X and then turned by 90
                                    ' - angle; e.g. an angle of 90 leaves it as built.
                                    tearExtrude.Rotate(90 - angle)
                                    ' Sorting again after the addition puts all Boss extrusions
                                    ' back ahead of the others.
                                    shape.Extrusions = OrderExtrusionsByType(shape.Extrusions)
                                End If
                            End If
                        End Sub
                        ''' <summary>
                        ''' Leaves every field empty or 0, so all getters return 0 or empty and
                        ''' ToUDT adds nothing.
                        ''' </summary>
                        Public Sub New()
                        End Sub
                        ''' <summary>
                        ''' Reads teardrop settings from a token list, skipping everything up to the
                        ''' exact, case-sensitive token TEARDROP. After it, slots cycle through
                        ''' position flag, width ratio, length ratio, shape flag and adjustable
                        ''' flag; a P or N in slot 4, 5 or 6 starts the second position, whose
                        ''' values go into the fields ending in 2.
                        ''' </summary>
                        Public Sub New(ByVal info() As String)
                            Dim found As Boolean
                            Dim field As Integer = 1
                            If info IsNot Nothing Then
                                For Each entry As String In info
                                    If Not found Then
                                        If entry = "TEARDROP" Then
                                            found = True
                                        End If
                                    Else
                                        ' Example: TEARDROP P 90 250 L N 80 200 L gives P, 90, 250
                                        ' and L for the first position; the N in slot 5 sets
                                        ' PositionFlag2, and 80, 200 and L fill WidthRatio2,
                                        ' LengthRatio2 and ShapeFlag2.
                                        Select Case field
                                            Case 1
                                                PositionFlag = entry
                                            Case 2
                                                ' The target is chosen by whether WidthRatio is
                                                ' still 0, so after a first width of 0 or an
                                                ' unparsable one, the second position's width lands
                                                ' in WidthRatio; TryParse leaves 0 when it fails.
                                                If WidthRatio = 0 Then
                                                    Double.TryParse(entry, WidthRatio)
                                                Else
                                                    Double.TryParse(entry, WidthRatio2)
                                                End If
                                            Case 3
                                                If LengthRatio = 0 Then
                                                    Double.TryParse(entry, LengthRatio)
                                                Else
                                                    Double.TryParse(entry, LengthRatio2)
                                                End If
                                            Case 4
                                                If entry = "P" Or entry = "N" Then
                                                    PositionFlag2 = entry
                                                    ' Setting field to 1 means the increment below moves
                                                    ' straight to the width slot, since the second
                                                    ' position flag has just been read.
                                                    field = 1
                                                ElseIf PositionFlag2 <> "" Then
                                                    ' A token of two or more characters packs both
                                                    ' flags: its first character is the shape, its
                                                    ' second the adjustable flag, and any further
                                                    ' characters are dropped.
                                                    If entry.Length > 1 Then
                                                        ShapeFlag2 = entry(0).ToString
                                                        AdjustableFlag2 = entry(1).ToString
                                                    Else
                                                        ShapeFlag2 = entry
                                                    End If
                                                ElseIf entry.Length > 1 Then
                                                    ShapeFlag = entry(0).ToString
                                                    AdjustableFlag = entry(1).ToString
                                                Else
                                                    ShapeFlag = entry
                                                End If
                                            Case 5
                                                If entry = "P" Or entry = "N" Then
                                                    PositionFlag2 = entry
                                                    field = 1
                                                ElseIf PositionFlag2 <> "" Then
                                                    AdjustableFlag2 = entry
                                                Else
                                                    AdjustableFlag = entry
                                                End If
                                            ' Slot 6 only starts a second position; once field
                                            ' passes 6, all remaining tokens are ignored.
                                            Case 6
                                                If entry = "P" Or entry = "N" Then
                                                    PositionFlag2 = entry
                                                    field = 1
                                                End If
                                        End Select
                                        field += 1
                                    End If
                                Next
                            End If
                        End Sub
                    End Class
                End Class
            End Class
        End Class
    End Class

End Class
