' Converts between coordinate records and line segments, and writes piece records to a text
' stream. A coordinate record is a point that may carry arc data: start angle, include angle in
' tenths of degrees, and bounding extremes. FromLineSegments turns metric segments into a
' coordinate array in the coordinate's Units, merging shared endpoints and passing arcs to FromArc
' and circles to FromCircle. ToLineSegment goes the other way and emits an arc, circle or line, or
' a chain of straight segments sampled by Tesselate. PieceData keeps a piece's header fields and
' coordinates, and ToStream buffers the coordinate lines so the header can be written before them.
Option Explicit On
Imports System.Math
Imports System.IO
Imports cwOPTDEF
Imports cwUDTDEF

Imports System.Runtime.InteropServices
Imports System.Threading
Imports Microsoft.Win32

Partial Public Class clsPADS
    Inherits clsPADSBase

    Partial Public Class CoOrdinateData
        'using a base class coordinate for piece definitions avoids defining a new class with arc data.
        ''' <summary>
        ''' Numbered clockwise starting from the top-left.
        ''' </summary>
        Public Enum QuadrantEnum
            TopLeft = 0
            TopRight = 1
            BottomRight = 2
            BottomLeft = 3
        End Enum
        Protected Function Tesselate(accuracy As Double) As Point()
            'Called by "ToLineSegmentswhere accuracy can be +ve or -ve.
            'Arc must not have negative radius else NaN error will result.
            Dim PointArray() As Point = Nothing, CentrePt As Point, NxtAngle As Double, NxtPoint As Point
            Dim radius As Double, StartPoint As New Point(X, Y, Units), EndPointTemp As New Point
            Dim quad As CoOrdinateData.QuadrantEnum, ptCount As Integer
            Dim LoopVar As Double, end_angle As Double

            ' A zero include angle marks a straight-line coordinate, so there is no arc to sample.
            If IncludeAngle = 0 Then Return Nothing
            ' The work is done in metric so the radius, centre and start share one unit system;
            ' points are converted back to Units at the end.
            radius = ConvertUnits(GetDiameter() / 2, Units, UnitsEnum.Metric)
            CentrePt = GetCentre().ConvertUnits(UnitsEnum.Metric)
            StartPoint = StartPoint.ConvertUnits(UnitsEnum.Metric)
            'Get start angle (always between 0 and 90 deg, and G.E.T EndPoint.
            quad = GetQuadrant(CentrePt, StartPoint, 0)
            GetOtherQuadrant(CentrePt, StartPoint, quad, 1)

            'convert coordinate system from Quadrant-based to absolute (anti-clockwise from +ve x-axis)
            NxtAngle = Asin((StartPoint.Y - CentrePt.Y) / radius) / PI * 180 'The angle in degs subtended by the true start of the arc.

            ' Asin only yields -90..90 degrees, so the quadrant of the start relative to the
            ' centre is needed to place the start on a full 0-360 anticlockwise circle.
            Dim dirAngle As Double = GetTotalAngle(NxtAngle, quad) '0-360 absolute. This is the beginning of the arc.
            'Need to tranlate the CW direction into an ACW angle.
            end_angle = dirAngle + ConvertAngularUnits(-IncludeAngle, AngularUnitsEnum.TenthsDegs, AngularUnitsEnum.Degs)
            ' A positive IncludeAngle is clockwise, so it is subtracted and end_angle falls below
            ' dirAngle; the step is then made negative to walk downwards. Example: dirAngle 90,
            ' IncludeAngle 900 tenths gives end_angle 0 and a step of -5.
            If dirAngle > end_angle Then accuracy = -accuracy

            ' Sampling begins one step in from the start because the start coordinate itself is
            ' written by ToLineSegment as the first segment's x1,y1.
            Dim start_angle As Double = dirAngle + accuracy

            ' Example with dirAngle 90 and end_angle 3: the loop samples 85, 80 … 5. At 5 the next
            ' step would reach 0, past 3, so the clamp below adds a final point at 3, and Next
            ' then moves to -2 and ends the loop.
            For LoopVar = start_angle To end_angle Step accuracy
1:
                Dim Nxtquadrant As QuadrantEnum, quadAngle As Double 'this should replace LoopVar if neccessary
                ' The absolute angle is split back into a quadrant and an angle within it, the
                ' form GetPointFromAngleAndRadius takes.
                Nxtquadrant = GetQuadrant(LoopVar)
                quadAngle = AngleToAbsAngle(LoopVar)
                NxtPoint = GetPointFromAngleAndRadius(CentrePt, quadAngle, radius, Nxtquadrant)
                NxtPoint.Units = UnitsEnum.Metric
                ' The array grows by one element per sample, so its length equals the number of
                ' points produced.
                ReDim Preserve PointArray(ptCount)
                PointArray(ptCount) = NxtPoint
                ptCount += 1
                ' When the next step would overshoot end_angle, the loop variable is clamped to
                ' end_angle and the body is re-run. The last point then lies exactly on the arc
                ' end even when the span is not a multiple of the step.
                If accuracy < 0 Then
                    If (LoopVar + accuracy < end_angle) And (LoopVar > end_angle) Then
                        LoopVar = end_angle
                        GoTo 1
                    End If
                Else
                    If (LoopVar + accuracy > end_angle) And (LoopVar < end_angle) Then
                        LoopVar = end_angle
                        GoTo 1
                    End If
                End If
            Next
            ' Points were built in metric, so they are converted back to this coordinate's units.
            ' The check on PointArray covers a loop that produced no points.
            If Units <> UnitsEnum.Metric AndAlso Not PointArray Is Nothing Then
                For i As Integer = 0 To PointArray.Length - 1
                    PointArray(i) = PointArray(i).ConvertUnits(Units)
                Next
            End If
            Return PointArray
        End Function 'Tesselate
        ''' <summary>
        ''' Uses the same start-angle derivation as Tesselate, but in the coordinate's own units. It
        ''' then places the end point from the quadrant of the end angle.
        ''' </summary>
        Private Function GetEndPoint() As Point
            'Given the extrusion centre and diameter, this finds the end of the arc given the include angle and start angle
            Dim CentrePt As Point, radius As Double, StartPoint As New Point(X, Y)
            Dim Angle As Double = 0, EndPoint As New Point, AbsAngle As Double, quad As QuadrantEnum

            If IncludeAngle = 0 Then Return Nothing
            radius = GetDiameter() / 2
            CentrePt = GetCentre()
            quad = GetQuadrant(CentrePt, StartPoint, 0)
            Angle = Asin((StartPoint.Y - CentrePt.Y) / radius) / PI * 180 'The angle in degs subtended by the true start of the arc.
            Angle = GetTotalAngle(Angle, quad) '0-360 absolute. This is the beginning of the arc.
            'Need to tranlate the CW direction into an ACW angle.
            AbsAngle = Angle + ConvertAngularUnits(-IncludeAngle, AngularUnitsEnum.TenthsDegs, AngularUnitsEnum.Degs)
            Dim quadrant As QuadrantEnum = GetQuadrant(AbsAngle) 'Convert to quadrant based angle
            AbsAngle = AngleToAbsAngle(AbsAngle)
            ' delx and dely are magnitudes only; the quadrant chosen below supplies their signs.
            ' For example, TopLeft lies above and left of the centre, so y is added and x is
            ' subtracted.
            Dim dely As Double = Abs(radius * Sin(AbsAngle * PI / 180)), delx As Double = Abs(radius * Cos(AbsAngle * PI / 180))
            Select Case quadrant
                Case QuadrantEnum.TopLeft
                    EndPoint.Y = CentrePt.Y + dely
                    EndPoint.X = CentrePt.X - delx
                Case QuadrantEnum.TopRight
                    EndPoint.Y = CentrePt.Y + dely
                    EndPoint.X = CentrePt.X + delx
                Case QuadrantEnum.BottomRight
                    EndPoint.Y = CentrePt.Y - dely
                    EndPoint.X = CentrePt.X + delx
                Case QuadrantEnum.BottomLeft
                    EndPoint.Y = CentrePt.Y - dely
                    EndPoint.X = CentrePt.X - delx
            End Select
            Return EndPoint

        End Function 'GetEndPoint

        ''' <summary>
        ''' The diameter is the height of the bounding square set by SetExtremePoints. With no
        ''' extremes, Nothing in a Double function yields 0.
        ''' </summary>
        Private Function GetDiameter() As Double
            If LowerLeftPt Is Nothing Then Return Nothing
            Return UpperRightPt.Y - LowerLeftPt.Y
            'at this stage lowerleft and upperright are just points with no size indication.
        End Function

        ''' <summary>
        ''' Builds the bounding square of a circle plus the left and right ends of its horizontal
        ''' diameter. In Basic units every value is rounded to a whole number. FromCircle uses the
        ''' left and right points as the circle's two coordinates.
        ''' </summary>
        Protected Sub SetExtremePoints(centre As Point, diameter As Double)
            If Units = UnitsEnum.Basic Then
                LowerLeftPt = New Point(Round(centre.X - diameter / 2, 0), Round(centre.Y - diameter / 2, 0))
                UpperRightPt = New Point(Round(centre.X + diameter / 2, 0), Round(centre.Y + diameter / 2, 0))
                CentreLeftPt = New Point(Round(centre.X - diameter / 2, 0), Round(centre.Y, 0))
                CentreRightPt = New Point(Round(centre.X + diameter / 2, 0), Round(centre.Y, 0))
            Else
                LowerLeftPt = New Point(centre.X - diameter / 2, centre.Y - diameter / 2)
                UpperRightPt = New Point(centre.X + diameter / 2, centre.Y + diameter / 2)
                CentreLeftPt = New Point(centre.X - diameter / 2, centre.Y)
                CentreRightPt = New Point(centre.X + diameter / 2, centre.Y)
            End If
        End Sub 'SetExtremes

        ''' <summary>
        ''' Field counts decide how much is read. Fewer than 2 fields sets nothing. Two or three set
        ''' X,Y only. Four to seven also set StartAngle and IncludeAngle. Only exactly eight also
        ''' set the bounding corners.
        ''' </summary>
        Public Overridable Function FromString(s As String) As Boolean
            'Convert coords and arcs to coordinate array
            '>Array(0) - X
            '>Array(1) - Y
            '>Array(2) - Arc Direction 0 denotes cw.
            '>Array(3) - Included Angle
            Dim arr() As String = SplitEntries(s)
            If arr Is Nothing OrElse arr.Length <= 1 Then Exit Function
            X = ConvertToDouble(arr(0))
            Y = ConvertToDouble(arr(1))
            If arr.Length < 4 Then Exit Function
            StartAngle = ConvertToDouble(arr(2))
            IncludeAngle = ConvertToDouble(arr(3))
            If arr.Length <> 8 Then Exit Function
            LowerLeftPt = New Point(ConvertToDouble(arr(4)), ConvertToDouble(arr(5)))
            UpperRightPt = New Point(ConvertToDouble(arr(6)), ConvertToDouble(arr(7)))
        End Function

        ''' <summary>
        ''' Matching is done after rounding to DecimalPlaces, so endpoints that differ only by
        ''' conversion noise resolve to the same coordinate. FromLineSegments relies on this to
        ''' merge shared segment ends.
        ''' </summary>
        Public Shared Function GetCoordinate(ByVal x As Double, ByVal y As Double, CoOrds() As CoOrdinateData) As CoOrdinateData
            If CoOrds IsNot Nothing Then
                For Each co As CoOrdinateData In CoOrds
                    If Round(co.X, DecimalPlaces) = Round(x, DecimalPlaces) And Round(co.Y, DecimalPlaces) = Round(y, DecimalPlaces) Then
                        Return co
                    End If
                Next
            End If
            Return Nothing
        End Function 'GetCoordinate
        ''' <summary>
        ''' Unlike GetCoordinate, this compares X and Y exactly with no rounding.
        ''' </summary>
        Public Shared Function HasCoordinate(ByVal x As Double, ByVal y As Double, CoOrds() As CoOrdinateData) As Boolean
            If CoOrds IsNot Nothing Then
                For Each co As CoOrdinateData In CoOrds
                    If co.X = x And co.Y = y Then
                        Return True
                    End If
                Next
            End If
            Return False
        End Function 'HasCoordinate
        ''' <summary>
        ''' Segment values are metric and are converted to Units, then shifted by the offset. When
        ''' Coord is Nothing, both start and end coordinates are created. Otherwise the start
        ''' already exists from an earlier segment, only the end is returned, and the arc data is
        ''' stored on that existing start coordinate.
        ''' </summary>
        Private Shared Function FromArc(lseg As clsLineSegment, Units As UnitsEnum, Optional ByVal offsetx As Double = 0, Optional ByVal offsety As Double = 0, Optional ByVal offsetUnits As UnitsEnum = UnitsEnum.Metric, Optional Coord As CoOrdinateData = Nothing) As CoOrdinateData()
            Dim centrex As Double, centrey As Double, Co() As CoOrdinateData, x1, x2, y1, y2 As Double
            offsetx = ConvertUnits(offsetx, offsetUnits, Units)
            offsety = ConvertUnits(offsety, offsetUnits, Units)
            x1 = ConvertUnits(lseg.x1, UnitsEnum.Metric, Units) - offsetx
            y1 = ConvertUnits(lseg.y1, UnitsEnum.Metric, Units) - offsety
            x2 = ConvertUnits(lseg.x2, UnitsEnum.Metric, Units) - offsetx
            y2 = ConvertUnits(lseg.y2, UnitsEnum.Metric, Units) - offsety
            If Coord Is Nothing Then
                ReDim Co(1)
                Co(0) = New CoOrdinateData(x1, y1, Units)
                Coord = Co(0)
                Co(1) = New CoOrdinateData(x2, y2, Units)
            Else
                ReDim Co(0)
                Co(0) = New CoOrdinateData(x2, y2, Units)
            End If
            lseg.GetCentre(centrex, centrey)
            centrex = ConvertUnits(centrex, UnitsEnum.Metric, Units) - offsetx
            centrey = ConvertUnits(centrey, UnitsEnum.Metric, Units) - offsety
            ' The diameter is twice the start-to-centre distance. For example, start (3,4) with
            ' centre (0,0) gives 10.
            Coord.SetExtremePoints(New Point(centrex, centrey), 2 * Sqrt((Coord.X - centrex) ^ 2 + (Coord.Y - centrey) ^ 2))
            ' Segments hold the include angle in degrees, while coordinates hold it in tenths, so
            ' 90 becomes 900.
            Coord.IncludeAngle = ConvertAngularUnits(lseg.IncludeAngle, AngularUnitsEnum.Degs, AngularUnitsEnum.TenthsDegs)
            Coord.StartAngle = GetAbsAngle(New Point(x1, y1), New Point(centrex, centrey))
            Dim EndAngle As Double = GetAbsAngle(New Point(x2, y2), New Point(centrex, centrey))
            Coord.StartPoint = New Point(x1, y1)
            ' The direction is CW only when the end-minus-start angle equals the stored include
            ' angle after rounding; any other difference gives CCW.
            If Round(EndAngle - Coord.StartAngle, DecimalPlaces) = Round(Coord.IncludeAngle, DecimalPlaces) Then
                Coord.ArcDir = "CW"
            Else
                Coord.ArcDir = "CCW"
            End If
            Return Co
        End Function 'fromArc

        ''' <summary>
        ''' A circle segment holds its centre in x1,y1. The result is two coordinates at the left
        ''' and right ends of the horizontal diameter, and the lower-left corner goes to
        ''' SetMinPoint.
        ''' </summary>
        Private Shared Function FromCircle(lseg As clsLineSegment, Units As UnitsEnum, Optional ByVal offsetx As Double = 0, Optional ByVal offsety As Double = 0, Optional ByVal offsetUnits As UnitsEnum = UnitsEnum.Metric) As CoOrdinateData()
            'x,y are passed as mm.
            'extremes are used for coOrdinate generation
            '>x,y are circle centre.
            Dim Co(1) As CoOrdinateData, Coord As CoOrdinateData = Nothing, x As Double, y As Double, diam As Double
            offsetx = ConvertUnits(offsetx, offsetUnits, Units)
            offsety = ConvertUnits(offsety, offsetUnits, Units)
            x = ConvertUnits(lseg.x1, UnitsEnum.Metric, Units) - offsetx
            y = ConvertUnits(lseg.y1, UnitsEnum.Metric, Units) - offsety
            diam = ConvertUnits(lseg.Diameter, UnitsEnum.Metric, Units)
            Coord = New CoOrdinateData
            Coord.SetExtremePoints(New Point(x, y, Units), diam)
            Co(0) = New CoOrdinateData(Coord.CentreLeftPt.X, Coord.CentreLeftPt.Y, Units)
            Co(1) = New CoOrdinateData(Coord.CentreRightPt.X, Coord.CentreRightPt.Y, Units)
            SetMinPoint(Coord.LowerLeftPt.X, Coord.LowerLeftPt.Y, Units)
            Return Co
        End Function 'fromCircle

        ''' <summary>
        ''' Walks the segments in order and builds one coordinate array, adding a point only when no
        ''' coordinate with the same rounded X,Y exists yet. noArcs is ByRef and is incremented
        ''' rather than reset, so it counts from the caller's value.
        ''' </summary>
        Shared Function FromLineSegments(lsegs() As clsLineSegment, ByVal Units As UnitsEnum, Optional ByVal offsetx As Double = 0, Optional ByVal offsety As Double = 0, Optional offsetUnits As UnitsEnum = UnitsEnum.Metric, Optional ByRef noArcs As Integer = 0) As CoOrdinateData()
            Dim count As Integer, temprs() As CoOrdinateData = Nothing, Coord As CoOrdinateData = Nothing, CoLast As CoOrdinateData = Nothing, x As Double, y As Double, bstart As Boolean
            offsetx = ConvertUnits(offsetx, offsetUnits, Units)
            offsety = ConvertUnits(offsety, offsetUnits, Units)
            count = 0
            If Not lsegs Is Nothing Then
                For Each lseg As clsLineSegment In lsegs
                    x = ConvertUnits(lseg.x1, UnitsEnum.Metric, Units) - offsetx
                    y = ConvertUnits(lseg.y1, UnitsEnum.Metric, Units) - offsety 'lastx and lasty start off as last x,y or arcEnd.
                    ' A circle returns at once with only its two coordinates; no other segment in
                    ' the list is used.
                    If lseg.segType = clsLineSegment.enumsegType.CIRCLE Then
                        Return FromCircle(lseg, Units, offsetx, offsety, Units)
                    ElseIf lseg.segType = clsLineSegment.enumsegType.ARC Then
                        ' Looking up the arc's start first makes FromArc attach the arc data to
                        ' the coordinate already stored for that point rather than to a duplicate.
                        CoLast = GetCoordinate(x, y, temprs) ''this makes sure the last overlapped start coordinate gets stored first BEFORE the last overlapped end coordinate.
                        noArcs += 1
                        Dim CoLst() As CoOrdinateData, cols As CoOrdinateData
                        CoLst = FromArc(lseg, Units, offsetx, offsety, Units, CoLast)
                        If Not CoLst Is Nothing Then
                            For Each cols In CoLst
                                ReDim Preserve temprs(count)
                                temprs(count) = cols
                                SetMinPoint(cols.X, cols.Y, Units)
                                count += 1
                            Next
                        End If
                        ' Arc ends were appended above, so the straight-line handling below is
                        ' skipped.
                        GoTo setlasts
                    End If
                    bstart = False
                    ' The loop runs twice: first for the segment start, then, with bstart set, for
                    ' its end.
                    Do
                        CoLast = GetCoordinate(x, y, temprs)
                        ' A point is added when it is new or when it is the end of the last
                        ' segment. For a square A-B, B-C, C-D, D-A this gives A, B, C, D and then
                        ' A again, which closes the outline.
                        If (CoLast Is Nothing Or bstart And lseg Is lsegs(lsegs.Length - 1)) AndAlso (CoLast Is Nothing Or lseg Is lsegs(lsegs.Length - 1)) Then
                            ReDim Preserve temprs(count)
                            temprs(count) = New CoOrdinateData(x, y, Units) 'set up start
                            CoLast = temprs(count)
                            SetMinPoint(CoLast.X, CoLast.Y, Units)
                            count += 1
                        End If
                        If bstart Then Exit Do
                        x = ConvertUnits(lseg.x2, UnitsEnum.Metric, Units) - offsetx
                        y = ConvertUnits(lseg.y2, UnitsEnum.Metric, Units) - offsety
                        bstart = True
                    Loop
                    bstart = False
setlasts:
                Next
            End If
            Return temprs
        End Function 'FromLineSegments

        ''' <summary>
        ''' With startseg given, only that segment's end is set to this coordinate and it is
        ''' returned. Otherwise a new segment is started here, on the board or, with no board,
        ''' appended to tesslineSegsOut. Offsets arrive in HeaderUnits and are converted to Units
        ''' before use; segment values are always written in metric.
        ''' </summary>
        Public Function ToLineSegment(board As clsExtrusion, startseg As clsLineSegment, Optional ByVal offsetx As Double = 0, Optional ByVal offsety As Double = 0, Optional ByVal Tesselate As Boolean = False, Optional ByRef tesslineSegsOut As clsLineSegment() = Nothing, Optional lineWidth As Double = 0) As clsLineSegment
            Dim lseg As clsLineSegment, TesselationAccuracy As Double = 5, PointArray() As Point, cntr As Integer = 0
            offsetx = ConvertUnits(offsetx, HeaderUnits, Units)
            offsety = ConvertUnits(offsety, HeaderUnits, Units)
            If startseg Is Nothing Then 'in the case of continued 'X' values.
                If Not board Is Nothing Then
                    lseg = board.AddLineSegment(lineWidth)
                    ' Any segment whose width differs from the board default marks the board as
                    ' having variable line widths.
                    If lineWidth <> board.LineWidth Then
                        board.variableLineWidth = True
                    End If
                Else 'Used for PARTS library.
                    lseg = New clsLineSegment
                    'means Me is the first coordinate and co seglast is the second.
                    ReDim Preserve tesslineSegsOut(cntr)
                    tesslineSegsOut(cntr) = lseg
                    cntr += 1
                End If
            Else 'Used for PARTS library.
                startseg.x2 = ConvertUnits(X + offsetx, Units, UnitsEnum.Metric)
                startseg.y2 = ConvertUnits(Y + offsety, Units, UnitsEnum.Metric)
                Return startseg
            End If


            ' 3590 tenths is 359 degrees, so an angle within one degree of a full turn is treated
            ' as a circle rather than an arc.
            If IncludeAngle > -3590 And IncludeAngle < 3590 And Not IncludeAngle = 0 Then
                ' Each sampled point ends the current segment and begins a new one there. The loop
                ' stops at the second-last point, so the returned segment starts there with no end
                ' set here. When Tesselate gives one point or none, the segment starts at X,Y.
                If Tesselate Then
                    'create n straight line segments between self and Lastseg
                    'may/may not insert all LineSegment variables
                    PointArray = Me.Tesselate(TesselationAccuracy)
                    lseg.segType = clsLineSegment.enumsegType.LINE_
                    lseg.x1 = ConvertUnits(X + offsetx, Units, UnitsEnum.Metric)
                    lseg.y1 = ConvertUnits(Y + offsety, Units, UnitsEnum.Metric)
                    If Not PointArray Is Nothing Then
                        For i As Integer = 0 To PointArray.Length - 2
                            lseg.x2 = ConvertUnits(PointArray(i).X + offsetx, Units, UnitsEnum.Metric)
                            lseg.y2 = ConvertUnits(PointArray(i).Y + offsety, Units, UnitsEnum.Metric)
                            'reset pointer to next lseg of current extrusion
                            If Not board Is Nothing Then
                                ' Tessellated pieces are added with zero line width.
                                lseg = board.AddLineSegment(0) '0 line width if a tesselated line segment.
                            Else 'Used for PARTS library.
                                lseg = New clsLineSegment
                                'means Me is the first coordinate and co seglast is the second.
                                ReDim Preserve tesslineSegsOut(cntr)
                                tesslineSegsOut(cntr) = lseg
                                cntr += 1
                            End If
                            lseg.segType = clsLineSegment.enumsegType.LINE_
                            lseg.x1 = ConvertUnits(PointArray(i).X + offsetx, Units, UnitsEnum.Metric)
                            lseg.y1 = ConvertUnits(PointArray(i).Y + offsety, Units, UnitsEnum.Metric)
                        Next
                    End If
                Else
                    lseg.segType = clsLineSegment.enumsegType.ARC
                    lseg.x1 = ConvertUnits(X + offsetx, Units, UnitsEnum.Metric)
                    lseg.y1 = ConvertUnits(Y + offsety, Units, UnitsEnum.Metric)
                    lseg.Diameter = ConvertUnits(Diameter, Units, UnitsEnum.Metric)
                    lseg.IncludeAngle = ConvertAngularUnits(IncludeAngle, AngularUnitsEnum.TenthsDegs, AngularUnitsEnum.Degs)
                End If

            ElseIf IncludeAngle >= 3590 Or (IncludeAngle <= -3590 And LowerLeftPt IsNot Nothing) Then
                ' For a circle, x1,y1 hold the centre, not this coordinate's X,Y.
                lseg.segType = clsLineSegment.enumsegType.CIRCLE 'circle
                lseg.Diameter = ConvertUnits(Diameter, Units, UnitsEnum.Metric)
                lseg.x1 = ConvertUnits(Centre.X + offsetx, Units, UnitsEnum.Metric)
                lseg.y1 = ConvertUnits(Centre.Y + offsety, Units, UnitsEnum.Metric)
            Else 'line
                ' Only the start is set; the end is filled by a later call that passes this
                ' segment as startseg.
                lseg.segType = clsLineSegment.enumsegType.LINE_
                lseg.x1 = ConvertUnits(X + offsetx, Units, UnitsEnum.Metric)
                lseg.y1 = ConvertUnits(Y + offsety, Units, UnitsEnum.Metric)
            End If
            Return lseg
        End Function
    End Class

    ''' <summary>
    ''' Includes all extrusions and pads
    ''' </summary>
    Partial Public Class PieceData
        ''' <summary>
        ''' These fields back the properties below. NumCoords is a stored count taken from the
        ''' header string and is not derived from the length of Coords.
        ''' </summary>
        Private mIsCopper As Boolean
        Private mUnits As UnitsEnum
        Private mType As String
        Private mNumArcs As Integer
        Private mNumCoords As Integer
        Private mCoords As CoOrdinateData()
        Private mWidthHeight As Double
        Private mLevel As Integer
        Private mRestrictions As String
        Private mPinNum As Integer

        Public Property IsCopper() As Boolean
            Get
                Return mIsCopper
            End Get
            Set(value As Boolean)
                mIsCopper = value
            End Set
        End Property
        Public Property Units() As UnitsEnum
            Get
                Return mUnits
            End Get
            Set(value As UnitsEnum)
                mUnits = value
            End Set
        End Property
        Public Property PieceType() As String
            Get
                Return mType
            End Get
            Set(value As String)
                mType = value
            End Set
        End Property
        Public Property numArcs() As Integer
            Get
                Return mNumArcs
            End Get
            Set(value As Integer)
                mNumArcs = value
            End Set
        End Property
        Public Property NumCoords() As Integer
            Get
                Return mNumCoords
            End Get
            Set(value As Integer)
                mNumCoords = value
            End Set
        End Property
        Public Property Coords() As CoOrdinateData()
            Get
                Return mCoords
            End Get
            Set(value As CoOrdinateData())
                mCoords = value
            End Set
        End Property
        Public Property WidthHeight() As Double
            Get
                Return mWidthHeight
            End Get
            Set(value As Double)
                mWidthHeight = value
            End Set
        End Property
        Public Property Level() As Integer
            Get
                Return mLevel
            End Get
            Set(value As Integer)
                mLevel = value
            End Set
        End Property
        Public Property Restrictions() As String
            Get
                Return mRestrictions
            End Get
            Set(value As String)
                mRestrictions = value
            End Set
        End Property
        Public Property pinNum() As Integer 'is this reqd for NON_PIN pieces???
            Get
                Return mPinNum
            End Get
            Set(value As Integer)
                mPinNum = value
            End Set
        End Property

        Public Sub New()

        End Sub
        ''' <summary>
        ''' Coordinates are first written to a memory stream because countercoOrds is handed to each
        ''' coordinate's ToStream and then goes into the header of non-copper pieces. The header
        ''' line is written first, followed by the buffered body.
        ''' </summary>
        Public Sub ToStream(IOStr As StreamWriter)
            'Called by Extrusion class where the data is piped to file 
            Dim tempStr As String, tempMStr As New MemoryStream()
            Dim tempStrMStream As New StreamWriter(tempMStr)
            Dim tempstrreader As StreamReader, countercoOrds As Integer
            If NumCoords > 0 Then
                For Each c In Coords
                    c.ToStream(tempStrMStream, Tesselate, TesselationAccuracy, countercoOrds, IsCopper)
                Next
                ' Closed outline types whose first and last coordinates are both straight points
                ' at different positions get the first coordinate written again, untessellated, to
                ' close the shape.
                If (PieceType = "BRDCLS" Or PieceType = "CLOSED" Or PieceType = "KPTCLS" Or PieceType = "BOARD" Or PieceType = "POLY") AndAlso _
                            (Coords(0).IncludeAngle = 0 And Coords(Coords.Length - 1).IncludeAngle = 0) AndAlso _
                            (Coords(0).X <> Coords(Coords.Length - 1).X Or Coords(0).Y <> Coords(Coords.Length - 1).Y) Then
                    Coords(0).ToStream(tempStrMStream, False, 10, countercoOrds, False)
                End If
            End If
            tempStr = PieceType & " "
            If IsCopper Then
                ' A copper header carries the stored coordinate count and the arc count, while a
                ' non-copper header carries the counter from the written body.
                tempStr = tempStr & NumCoords.ToString.PadRight(3) & " " & numArcs.ToString & " "
            Else
                tempStr = tempStr & countercoOrds.ToString.PadRight(3) & " "
            End If
            tempStr = tempStr & WidthHeight.ToString.PadRight(6) & " "
            tempStr = tempStr & Level.ToString
            If Restrictions <> "" Then
                tempStr = tempStr & " " & Restrictions
            End If
            IOStr.WriteLine(tempStr)
            ' The writer must be flushed before the memory stream is read; the seek rewinds past
            ' the bytes just written.
            tempStrMStream.Flush()
            tempstrreader = New StreamReader(tempMStr)
            tempMStr.Seek(0, SeekOrigin.Begin)
            IOStr.WriteLine(tempstrreader.ReadToEnd) 'write entire contents of temp stream to IOStr filestream
            tempStrMStream.Close()
            tempstrreader.Close()
        End Sub 'ToStream
        ''' <summary>
        ''' Builds a placeholder circle piece with two coordinates at the origin in the current
        ''' units.
        ''' </summary>
        Public Sub GetDefault()
            NumCoords = 2
            PieceType = "CIRCLE"
            ReDim Coords(1)
            Coords(0) = New CoOrdinateData(0, 0, Units)
            Coords(1) = New CoOrdinateData(0, 0, Units)
        End Sub
        ''' <summary>
        ''' Chains to the four-field constructor, then adds the copper flag and, only if the string
        ''' is numeric, the arc count.
        ''' </summary>
        Public Sub New(typeStr As String, numcoOrdsStr As String, numArcsStr As String, widthHgtStr As String, levelStr As String, isCopperPiece As Boolean)
            Me.New(typeStr, numcoOrdsStr, widthHgtStr, levelStr)
            IsCopper = isCopperPiece
            If IsNumeric(numArcsStr) Then numArcs = CInt(numArcsStr)
        End Sub
        ''' <summary>
        ''' CInt raises on a non-numeric coordinate count or level. The pin number is set only when
        ''' IsNumericRegional accepts it.
        ''' </summary>
        Sub New(typeStr As String, numcoOrdsStr As String, widthHgtStr As String, levelStr As String, Optional pinNumStr As String = "", Optional restrictionStr As String = "")
            PieceType = typeStr
            NumCoords = CInt(numcoOrdsStr)
            WidthHeight = ConvertToDouble(widthHgtStr)
            Level = CInt(levelStr)
            Restrictions = restrictionStr
            If IsNumericRegional(pinNumStr) Then
                pinNum = CInt(pinNumStr)
            End If
        End Sub
        ''' <summary>
        ''' Two segments count as connected only when some endpoint of one exactly equals an
        ''' endpoint of the other; otherwise the default False is returned.
        ''' </summary>
        Private Function IsConnected(ls1 As clsLineSegment, ls2 As clsLineSegment) As Boolean
            Dim xyx1y1 As Double = Sqrt((ls1.x1 - ls2.x1) ^ 2 + (ls1.y1 - ls2.y1) ^ 2)
            Dim xyx2y1 As Double = Sqrt((ls1.x2 - ls2.x1) ^ 2 + (ls1.y2 - ls2.y1) ^ 2)
            Dim xyx1y2 As Double = Sqrt((ls1.x1 - ls2.x2) ^ 2 + (ls1.y1 - ls2.y2) ^ 2)
            Dim xyx2y2 As Double = Sqrt((ls1.x2 - ls2.x2) ^ 2 + (ls1.y2 - ls2.y2) ^ 2)
            If xyx1y1 = 0 Or xyx1y2 = 0 Or xyx2y1 = 0 Or xyx2y2 = 0 Then 'vector equations start/end where they link up to somehow. 
                '0 avoids rounding errors - or not???
                Return True
            End If
        End Function
        ''' <summary>
        ''' Maps a one-letter restriction code to a component type. R, C and A share one type, and
        ''' an unknown code returns the enum's zero value.
        ''' </summary>
        Public Function GetUDTRestriction(Restriction As String) As clsBaseComponent.ComponentType
            Select Case Restriction
                Case "P"
                    Return clsBaseComponent.ComponentType.txterdplane
                Case "H"
                    Return clsBaseComponent.ComponentType.gendimen
                Case "R", "C", "A"
                    Return clsBaseComponent.ComponentType.arcdimen
                Case "V"
                    Return clsBaseComponent.ComponentType.txtercuron
                Case "T"
                    Return clsBaseComponent.ComponentType.grndplane
                Case Else
                    Return Nothing
            End Select
        End Function 'GetUDTRestriction
        ''' <summary>
        ''' Reverses GetUDTRestriction only in part: arcdimen always gives back "R", and gendimen
        ''' falls to the default, giving an empty string.
        ''' </summary>
        Public Function RestrictionFromKeepoutType(keepoutType As clsBaseComponent.ComponentType) As String
            Select Case keepoutType
                Case clsBaseComponent.ComponentType.txterdplane
                    Return "P"
                Case clsBaseComponent.ComponentType.arcdimen
                    Return "R"
                Case clsBaseComponent.ComponentType.txtercuron
                    Return "V"
                Case clsBaseComponent.ComponentType.grndplane
                    Return "T"
                Case Else
                    Return ""
            End Select
        End Function
    End Class
End Class
