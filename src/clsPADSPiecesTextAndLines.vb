' Converts geometry and text between PADS ASCII records and the cwUDTDEF component model, and
' reads and writes those records on streams. PieceData builds pieces from UDT extrusions
' (FromUDT), turns them back into line segments (ToUDT), reads a piece header and its coordinate
' lines (FromStream), and computes a bounding box. For copper pieces, FromUDT inserts an extra
' coordinate after each arc, and ToUDT removes those entries again before building segments, so
' the two private helpers must run in that order. TextData checks, parses and writes a text record
' made of a header line, an optional font line and the text line. LineDataCollection filters
' stored lines by name, type and layer.
Option Strict Off
Option Explicit On

Imports System.IO
Imports System.Collections
Imports System.Runtime.InteropServices
Imports cwUDTDEF

Partial Public Class clsPADS
	Inherits clsPADSBase

    Partial Public Class PieceData

        ''' <summary>
        ''' Maps each character of Restrictions, in order, through GetUDTRestriction, so "AB" gives
        ''' a two-element array. An empty Restrictions returns Nothing rather than an empty array,
        ''' so callers must test for Nothing.
        ''' </summary>
        Public Function GetUDTRestrictions() As cwUDTDEF.clsBaseComponent.ComponentType()
            Dim ctr As Integer = 0
            Dim retval() As cwUDTDEF.clsBaseComponent.ComponentType = Nothing
            If Restrictions <> "" Then
                For Each c As Char In Restrictions.ToCharArray()
                    ' The array grows by one element per character, so its length always equals
                    ' the number of characters handled so far.
                    ReDim Preserve retval(ctr)
                    retval(ctr) = GetUDTRestriction(CStr(c))
                    ctr += 1
                Next
            End If
            Return retval
        End Function

        ''' <summary>
        ''' Uses the rectangle from GetExtremes, where index 3 is bottom-left and index 1 is
        ''' top-right, so the result is the box diagonal as measured by Point.GetDistance. It
        ''' returns 0 when there are no coordinates.
        ''' </summary>
        Public Function GetDistanceBetweenExtremes() As Double
            Dim dist As Double
            Dim extremes() As CoOrdinateData = GetExtremes()
            If extremes IsNot Nothing Then
                Dim pt1 As New Point(extremes(3).X, extremes(3).Y, Units)
                Dim pt2 As New Point(extremes(1).X, extremes(1).Y, Units)
                dist = pt1.GetDistance(pt2)
            End If
            Return dist
        End Function

        ''' <summary>
        ''' Computes the axis-aligned bounding box of Coords and returns five corners in the order
        ''' top-left, top-right, bottom-right, bottom-left, top-left. Only the stored X and Y values
        ''' are compared, so arc angles on a coordinate do not widen the box. A Coords that is
        ''' Nothing or empty gives Nothing.
        ''' </summary>
        Public Function GetExtremes() As CoOrdinateData()
            Dim retval() As CoOrdinateData
            Dim topLeft, topRight, bottomLeft, bottomRight As CoOrdinateData
            ' Five slots are used because index 4 repeats top-left, which closes the outline.
            Dim extremes(4) As CoOrdinateData
            Dim minX, maxX, maxY, minY As Double
            ' The first coordinate seeds all four limits, so no sentinel start values are needed.
            Dim first As Boolean = True
            If Coords Is Nothing Then
                retval = Nothing
            ElseIf Coords.Length = 0 Then
                retval = Nothing
            Else
                For Each coord As CoOrdinateData In Coords
                    If first Then
                        first = False
                        minX = coord.X
                        maxY = coord.Y
                        minY = coord.Y
                        maxX = coord.X
                    Else
                        If coord.X < minX Then minX = coord.X
                        If coord.X > maxX Then maxX = coord.X
                        If coord.Y < minY Then minY = coord.Y
                        If coord.Y > maxY Then maxY = coord.Y
                    End If
                Next
                ' Two circle points on one horizontal line give no Y range. The X span is then
                ' taken as the diameter, and Y runs from minus to plus half of it around that line.
                ' Example: X from 10 to 30 at Y 5 gives Y from -5 to 15.
                If PieceType = "CIRCLE" AndAlso maxY = minY Then
                    maxY += Math.Abs((maxX - minX) / 2)
                    minY -= Math.Abs((maxX - minX) / 2)
                End If
                ' Top means the larger Y, so Y is treated as increasing upward.
                topLeft = New CoOrdinateData(minX, maxY, Units)
                topRight = New CoOrdinateData(maxX, maxY, Units)
                bottomLeft = New CoOrdinateData(minX, minY, Units)
                bottomRight = New CoOrdinateData(maxX, minY, Units)
                extremes(0) = topLeft
                extremes(1) = topRight
                extremes(2) = bottomRight
                extremes(3) = bottomLeft
                extremes(4) = topLeft
                retval = extremes
            End If
            Return retval
        End Function

        ''' <summary>
        ''' Produces one PieceData for each extrusion that has line segments. Extrusions without
        ''' segments are skipped, and the result is Nothing when none qualify. The width comes from
        ''' the keepout restrictions: with an "H" restriction it is a height, with other
        ''' restrictions it is 0, and with none it is a fixed 0.254 in metric, converted.
        ''' Coordinates are converted from metric into Units and shifted by the offsets. All pieces
        ''' are placed on layerNo.
        ''' </summary>
        Public Shared Function FromUDT(ByVal pieceType As String, ByVal geo As cwUDTDEF.clsBaseComponent, ByVal Units As clsPADS.UnitsEnum, Optional ByVal offsetx As Double = 0, Optional ByVal offsety As Double = 0, Optional ByVal layerNo As Integer = 0) As PieceData()
            Dim retval() As PieceData = Nothing
            Dim ctr As Integer
            Dim pd As PieceData
            Dim arcCount As Integer
            For Each ext As cwUDTDEF.clsExtrusion In geo.Shape.Extrusions
                If ext.LineSegments IsNot Nothing Then
                    pd = New PieceData()
                    pd.Restrictions = pd.RestrictionFromKeepoutType(geo.Type)
                    pd.Level = layerNo
                    If pd.Restrictions <> "" Then
                        If pd.Restrictions.ToUpper().Contains("H") Then
                            ' The height always comes from the first extrusion of the shape, not
                            ' from the one being converted, so every piece of a component gets the
                            ' same value.
                            pd.WidthHeight = ConvertUnits(geo.Shape.Extrusions(0).Height(), UnitsEnum.Metric, Units)
                        Else
                            pd.WidthHeight = 0
                        End If
                    Else
                        pd.WidthHeight = ConvertUnits(0.254, UnitsEnum.Metric, Units)
                    End If

                    ' Keepout types are kept as given. For other types, an extrusion of type None
                    ' keeps the passed type, and Boss or Cut becomes BRDCIR when the first segment
                    ' is a circle and BRDCLS otherwise. Any other extrude type leaves PieceType at
                    ' its default.
                    If pieceType <> "KPTCLS" And pieceType <> "KPTCIR" Then
                        Select Case ext.ExtrudeType
                            Case cwUDTDEF.clsExtrusion.enmExtrudeType.None
                                pd.PieceType = pieceType
                            Case cwUDTDEF.clsExtrusion.enmExtrudeType.Boss, cwUDTDEF.clsExtrusion.enmExtrudeType.Cut
                                If ext.LineSegments(0).segType = cwUDTDEF.clsLineSegment.enumsegType.Circle Then
                                    pd.PieceType = "BRDCIR"
                                Else
                                    pd.PieceType = "BRDCLS"
                                End If
                        End Select
                    Else
                        pd.PieceType = pieceType
                    End If

                    ' arcCount is declared outside the loop and passed to FromLineSegments; its
                    ' value after this call is what is stored as numArcs.
                    pd.Coords = CoOrdinateData.FromLineSegments(ext.LineSegments, Units, offsetx, offsety, UnitsEnum.Metric, arcCount)
                    ' When no coordinates come back, NumCoords and numArcs keep their defaults,
                    ' and the piece is still added to the result.
                    If pd.Coords IsNot Nothing Then
                        pd.NumCoords = pd.Coords.Length
                        pd.numArcs = arcCount
                    End If

                    If geo.Type = cwUDTDEF.clsBaseComponent.ComponentType.Copper Then
                        pd.IsCopper = True
                        ' Copper pieces get an extra centre entry after each arc coordinate, so
                        ' the array holds NumCoords plus numArcs entries. That is the count
                        ' FromStream reads and OffsetCoordsAndRemoveCentrePoints walks.
                        pd.OffsetCoordsAndAddCentrePoints()
                    End If

                    ReDim Preserve retval(ctr)
                    retval(ctr) = pd
                    ctr += 1
                End If
            Next
            Return retval
        End Function

        ''' <summary>
        ''' Copies Coords into a new array and inserts, after each coordinate with a nonzero
        ''' IncludeAngle, a new coordinate at that arc's centre carrying its start and include
        ''' angles in degrees. Example: points p1, arc p2, p3 become p1, p2, centre-of-p2, p3.
        ''' NumCoords is not changed. Nothing happens when numArcs is 0 or Coords is Nothing.
        ''' </summary>
        Private Sub OffsetCoordsAndAddCentrePoints()
            Dim newCoords() As CoOrdinateData = Nothing
            Dim ctr As Integer
            If Not (numArcs = 0 Or Coords Is Nothing) Then
                For i As Integer = 0 To Coords.Length - 1
                    Dim coord As CoOrdinateData = Coords(i)
                    ReDim Preserve newCoords(ctr)
                    newCoords(ctr) = coord
                    ctr += 1
                    If Not (coord.IncludeAngle = 0) And (coord.IncludeAngle < 3590 Or coord.IncludeAngle > -3590) Then
                        ReDim Preserve newCoords(ctr)
                        newCoords(ctr) = New CoOrdinateData(coord.GetCentre().X, coord.GetCentre().Y, coord.StartAngle, coord.IncludeAngle, coord.Units, AngularUnitsEnum.Degs)
                        coord.StartAngle = 0
                        coord.IncludeAngle = 0
                        ctr += 1
                    End If
                Next
                Coords = newCoords
            End If
        End Sub

        ''' <summary>
        ''' Reverses OffsetCoordsAndAddCentrePoints over the first NumCoords plus numArcs entries,
        ''' so Coords must hold at least that many. An entry after the first with a nonzero
        ''' IncludeAngle is taken as a centre point: its angle and the diameter from its position go
        ''' to the previous entry, and the entry is dropped. NumCoords becomes the kept count, and
        ''' numArcs is reset to 0, so a second call does nothing.
        ''' </summary>
        Private Sub OffsetCoordsAndRemoveCentrePoints()
            Dim newCoords() As CoOrdinateData = Nothing
            Dim ctr As Integer
            Dim total As Integer = NumCoords + numArcs
            If numArcs <> 0 Then
                For i As Integer = 0 To total - 1
                    Dim coord As CoOrdinateData = Coords(i)
                    Dim prevCoord As CoOrdinateData = Nothing
                    ' The first entry is always kept, because it has no previous point to carry
                    ' arc data.
                    If i > 0 Then
                        prevCoord = Coords(i - 1)
                        If Not (coord.IncludeAngle = 0) And (coord.IncludeAngle < 3590 Or coord.IncludeAngle > -3590) Then
                            prevCoord.IncludeAngle = coord.IncludeAngle
                            prevCoord.SetDiameterFromCentre(New Point(coord.X, coord.Y))
                            Continue For
                        End If
                    End If
                    ReDim Preserve newCoords(ctr)
                    newCoords(ctr) = coord
                    ctr += 1
                Next
                NumCoords = ctr
                Coords = newCoords
                numArcs = 0
            End If
        End Sub

        ''' <summary>
        ''' Turns the coordinates into line segments on Extrusion, relative to OriginX and OriginY.
        ''' The first point starts a segment. Each middle point ends the current segment and starts
        ''' a new one. The last point ends the segment, and that result is handed back through
        ''' lastSeg. With a single coordinate, only a start segment is made and lastSeg is left
        ''' unchanged.
        ''' </summary>
        Public Function ToUDT(ByVal Extrusion As cwUDTDEF.clsExtrusion, ByVal OriginX As Double, ByVal OriginY As Double, ByRef lastSeg As cwUDTDEF.clsLineSegment, ByVal closeSegments As Boolean) As Integer
            Dim retval As Integer
            Dim seg As cwUDTDEF.clsLineSegment = Nothing
            If IsCopper Then
                OffsetCoordsAndRemoveCentrePoints()
            End If
            ' The point count is read only after copper centre points are removed, because that
            ' removal lowers NumCoords.
            Dim numPts As Integer = NumCoords
            ' A two-point circle-like piece is stored as one full circle: the two points become
            ' its lower-left and upper-right corners, and IncludeAngle is set to 3600. The loop
            ' below then stops after the first point.
            If (PieceType = "CIRCLE" Or PieceType = "BRDCIR" Or PieceType = "KPTCIR" Or PieceType = "SEG") And NumCoords = 2 Then
                Coords(0).LowerLeftPt = New Point(Coords(0).X, Coords(0).Y)
                Coords(0).UpperRightPt = New Point(Coords(1).X, Coords(1).Y)
                Coords(0).IncludeAngle = 3600
            End If
            For i As Integer = 0 To numPts - 1
                Dim coord As CoOrdinateData = Coords(i)
                If i = 0 Then
                    seg = coord.ToLineSegment(Extrusion, Nothing, OriginX, OriginY, False, Nothing, 0)
                    If coord.IncludeAngle = 3600 Then
                        Exit For
                    End If
                ElseIf i <> numPts - 1 Then
                    coord.ToLineSegment(Extrusion, seg, OriginX, OriginY, False, Nothing, 0)
                    seg = coord.ToLineSegment(Extrusion, Nothing, OriginX, OriginY, False, Nothing, 0)
                Else
                    lastSeg = coord.ToLineSegment(Extrusion, seg, OriginX, OriginY, False, Nothing, 0)
                End If
            Next
            Return retval
        End Function

        ''' <summary>
        ''' Reads one piece: an optional reuse line, a header of 4, 5 or 6 fields, then NumCoords
        ''' plus numArcs coordinate lines, each read with the given units. Any other header field
        ''' count returns Nothing before any coordinate line is read.
        ''' </summary>
        Public Shared Function FromStream(ByVal IOStr As StreamReader, Optional ByVal pieceHeader As String = "", Optional ByVal units As clsPADS.UnitsEnum = clsPADS.UnitsEnum.Inches, Optional ByRef ReuseName As String = "", Optional ByRef ReuseSignal As String = "") As PieceData
            Dim pd As PieceData = Nothing
            Dim str As String
            Dim total As Integer

            SeekNextEntry(IOStr, False, Nothing)
            str = ReadLineFromStream(IOStr, False)
            ' On a reuse line the first field is not stored. Two fields set only ReuseName, three
            ' also set ReuseSignal, and other counts leave both unchanged. The following line is
            ' then read as the piece header.
            If str.Contains(".REUSE.") Then
                Dim reuseStr() As String = Nothing
                reuseStr = SplitEntries(str)
                If reuseStr.Length = 2 Then
                    ReuseName = reuseStr(1)
                ElseIf reuseStr.Length = 3 Then
                    ReuseName = reuseStr(1)
                    ReuseSignal = reuseStr(2)
                End If
                SeekNextEntry(IOStr, False, Nothing)
                str = ReadLineFromStream(IOStr, False)
            End If

            Try
                Dim dataStr() As String = SplitEntries(str)
                If dataStr.Length = 4 Then
                    pd = New PieceData(dataStr(0), dataStr(1), dataStr(2), dataStr(3), "", "")
                ElseIf dataStr.Length = 5 Then
                    ' With five fields, a COPPER section passes the fifth field as the
                    ' constructor's fifth argument with a True flag. Other sections pass it as the
                    ' sixth argument.
                    If pieceHeader = "COPPER" Then
                        pd = New PieceData(dataStr(0), dataStr(1), dataStr(2), dataStr(3), dataStr(4), True)
                    Else
                        pd = New PieceData(dataStr(0), dataStr(1), dataStr(2), dataStr(3), "", dataStr(4))
                    End If
                ElseIf dataStr.Length = 6 Then
                    pd = New PieceData(dataStr(0), dataStr(1), dataStr(2), dataStr(3), dataStr(4), dataStr(5))
                Else
                    Return Nothing
                End If
            Catch ex As Exception
            End Try

            pd.Units = units
            total = pd.NumCoords + pd.numArcs
            If total > 0 Then
                ' The coordinate array is sized to header counts, not to the lines actually
                ' present, so one coordinate record is read for every expected slot.
                ReDim Preserve pd.Coords(total - 1)
                For i As Integer = 0 To total - 1
                    pd.Coords(i) = CoOrdinateData.FromStream(IOStr, units)
                Next
            End If
            Return pd
        End Function

        ''' <summary>
        ''' Each constant's value equals its name. PieceType is a plain string, so it can be
        ''' compared with these constants or with literals, as the code above does.
        ''' </summary>
        Public Class PieceTypeEnum
            Public Const OPEN As String = "OPEN"
            Public Const CLOSED As String = "CLOSED"
            Public Const CIRCLE As String = "CIRCLE"
            Public Const ARWLN1 As String = "ARWLN1"
            Public Const ARWLN2 As String = "ARWLN2"
            Public Const ARWHD1 As String = "ARWHD1"
            Public Const ARWHD2 As String = "ARWHD2"
            Public Const EXTLN1 As String = "EXTLN1"
            Public Const EXTLN2 As String = "EXTLN2"
            Public Const BASPNT As String = "BASPNT"
            Public Const BOARD As String = "BOARD"
            Public Const BRDCLS As String = "BRDCLS"
            Public Const BRDCIR As String = "BRDCIR"
            Public Const COPOPN As String = "COPOPN"
            Public Const COPCLS As String = "COPCLS"
            Public Const COPCIR As String = "COPCIR"
            Public Const COPCUT As String = "COPCUT"
            Public Const COPCCO As String = "COPCCO"
            Public Const CIRCUR As String = "CIRCUR"
            Public Const KPTCLS As String = "KPTCLS"
            Public Const KPTCIR As String = "KPTCIR"
            Public Const TAG As String = "TAG"
            Public Const SEG As String = "SEG"
            Public Const POLY As String = "POLY"
        End Class

    End Class

    ''****************************************************
    ''* Text element
    ''*
    ''* A Textelement contains the data for the TEXT section in a PADS-DET-DATA structure.
    ''****************************************************
    Public Class TextData
        Inherits clsPADSSection

        ''' <summary>
        ''' Set, together with Orientation, Level, Height and Width, only when all six numeric
        ''' header fields parse.
        ''' </summary>
        Public Property Origin() As Point

        Public Property Orientation() As Double

        Public Property Level() As Integer

        Public Property Height() As Double

        Public Property Width() As Double

        ''' <summary>
        ''' Holds the mirror flag read from the header; when it is empty, ToStream writes "N".
        ''' </summary>
        Public Property Mirrored() As String

        Public Property hJust() As String

        Public Property vJust() As String

        ''' <summary>
        ''' Filled from the header but not written back by ToStream.
        ''' </summary>
        Public Property nDim() As Integer

        ''' <summary>
        ''' Set only when the header has a ".REUSE." marker followed by a numeric field; otherwise
        ''' it stays 0, and 0 is what gets written.
        ''' </summary>
        Public Property ReuseInstance() As Integer

        Public Property FontStyle() As String

        Public Property FontHeight() As Double

        Public Property FontDescent() As String

        Public Property FontFace() As String

        Public Property TextString() As String

        Public Overrides ReadOnly Property ControlStatement() As String
            Get
                Return TextHeader
            End Get
        End Property

        Public Overrides ReadOnly Property ControlStatementRemark() As String
            Get
                Return TextHeaderRemarks
            End Get
        End Property

        Public Overrides ReadOnly Property ControlStatementDescription() As String
            Get
                Return TextHeaderDescription
            End Get
        End Property

        ''*************************************************
        ''* Function CreateInstance()
        ''*
        ''* Function definition for CreateInstance()
        ''*************************************************
        Public Overrides Function CreateInstance() As iPADSSection
            CreateInstance = New TextData
        End Function

        ''*************************************************
        ''* Function CheckData(StreamReader)
        ''*
        ''* Function definition for CheckData(StreamReader)
        ''*
        ''* Parameters:
        ''*            IOStr    - (IO.StreamReader)
        ''*************************************************
        Public Overrides Function CheckData(ByVal IOStr As StreamReader) As Boolean
            ' Validates the next text header without using its content. FromStream reads the same
            ' line again right after, so the peek through ReadLineFromStream(…, True) is relied on
            ' not to consume it. A valid header has 8 to 13 fields. When the first field is
            ' numeric, fields 1 to 5 must also be numeric; otherwise fields 1 to 6 must be.
            ' Example: "100 200 0 1 50 10 N LEFT DOWN" has 9 fields and a numeric first field, so
            ' it passes.
            Dim dataStr() As String

            ' skip the control statement
            SeekNextEntry(IOStr, False, Nothing)
            If EndOfStream(IOStr) Then
                CheckData = False
                Exit Function
            End If
            dataStr = SplitEntries(ReadLineFromStream(IOStr, True))

            Try
                If dataStr.Length >= 8 And dataStr.Length <= 13 Then
                    Dim ctr As Integer
                    If IsNumericRegional(dataStr(0)) Then
                        For ctr = 1 To 5
                            If Not IsNumericRegional(dataStr(ctr)) Then
                                CheckData = False
                                Exit Function
                            End If
                        Next

                    Else
                        For ctr = 1 To 6
                            If Not IsNumericRegional(dataStr(ctr)) Then
                                CheckData = False
                                Exit Function
                            End If
                        Next
                    End If

                    CheckData = True
                    Exit Function
                End If
            Catch ex As Exception
            End Try

            ' Reached for a wrong field count or when an exception, such as an index past the end,
            ' is swallowed above.
            CheckData = False
        End Function

        ''*************************************************
        ''* Constructor TextData()
        ''*
        ''* Constructor definition for TextData()
        ''*************************************************
        Public Sub New()
        End Sub


        ''*************************************************
        ''* Function GetFontInfo(String)
        ''*
        ''* Function definition for GetFontInfo(String)
        ''*
        ''* Parameters:
        ''*            dataStr    - (String)
        ''*************************************************
        Public Function GetFontInfo(ByVal dataStr As String) As Boolean
            ' Accepts a font line only if it starts, in any case, with REGULAR, BOLD, ITALIC or
            ' UNDERLINE. Its first entry is split on colons into style, height (used only if
            ' numeric) and descent. The remaining entries are joined with single spaces into
            ' FontFace. Example: entries "Bold:2.5:0.5", "Arial", "Narrow" give style Bold, height
            ' 2.5, descent "0.5" and face "Arial Narrow".
            If dataStr <> "" AndAlso (dataStr.ToUpper().StartsWith("REGULAR") Or dataStr.ToUpper().StartsWith("BOLD") Or dataStr.ToUpper().StartsWith("ITALIC") Or dataStr.ToUpper().StartsWith("UNDERLINE")) Then
                Dim i As Integer
                Dim arr As String() = SplitEntries(dataStr)
                Dim tmpData As String() = arr(0).Split(":".ToCharArray())

                FontStyle = tmpData(0)

                If tmpData.Length > 1 Then

                    If IsNumericRegional(tmpData(1)) Then
                        FontHeight = ConvertToDouble(tmpData(1))
                    End If

                    If tmpData.Length > 2 Then

                        FontDescent = tmpData(2)

                    End If
                End If

                If arr.Length > 1 Then
                    For i = 1 To arr.Length - 1
                        ' FontFace is appended to rather than reset, so a second call on the same
                        ' object extends the existing face.
                        If FontFace <> "" Then FontFace += " "
                        FontFace += arr(i)
                    Next
                End If

                Return True
            End If

            Return False
        End Function

        ''*************************************************
        ''* Function FromUDT(clsNote,UnitsEnum,Double,Double)
        ''*
        ''* Function definition for FromUDT(clsNote,UnitsEnum,Double,Double)
        ''*
        ''* Returns: TextData()
        ''*
        ''* Parameters:
        ''*            notes    - (cwUDTDEF.clsNote())
        ''*            Units    - (clsPADS.UnitsEnum)
        ''*            offsetx    - (Double = 0)
        ''*            offsety    - (Double = 0)
        ''*************************************************
        Public Shared Function FromUDT(ByVal notes() As cwUDTDEF.clsNote, ByVal Units As clsPADS.UnitsEnum, Optional ByVal offsetx As Double = 0, Optional ByVal offsety As Double = 0) As TextData()
            ' Makes one TextData per note that is not filtered out, and returns Nothing if all are
            ' filtered out. Position and height are converted from metric into Units. The offsets
            ' are added after conversion, so they must already be in target units. Width is 0, the
            ' mirror flag is "N", and justification is LEFT/DOWN.
            Dim retval() As TextData = Nothing
            Dim ctr As Integer
            Dim td As TextData
            For Each note As cwUDTDEF.clsNote In notes
                If Not note.IsFilteredOut() Then

                    td = New TextData()
                    ' The array grows only for kept notes, so it has no empty slots.
                    ReDim Preserve retval(ctr)

                    td.Origin = New Point(offsetx + clsPADS.ConvertUnits(note.Xpos, clsPADS.UnitsEnum.Metric, Units), offsety + clsPADS.ConvertUnits(note.Ypos, clsPADS.UnitsEnum.Metric, Units))
                    td.Orientation = note.Rotation
                    td.TextString = note.Text
                    If note.Font = "" Then
                        ' FontStyle stays empty here, so ToStream writes this face alone. Because
                        ' the face begins with "Regular", reading it back through GetFontInfo
                        ' gives style "Regular" and face "<PADS Stroke Font>".
                        td.FontFace = "Regular <PADS Stroke Font>"
                    Else
                        td.FontFace = note.Font
                    End If
                    td.Width = 0
                    td.Height = clsPADS.ConvertUnits(note.Height, clsPADS.UnitsEnum.Metric, Units)
                    td.Mirrored = "N"
                    td.hJust = "LEFT"
                    td.vJust = "DOWN"
                    retval(ctr) = td
                    ctr += 1
                End If
            Next
            Return retval
        End Function
        ''*************************************************
        ''* Wrapper Constructor TextData(String,String,String,String,String,String,String,String,String,String,String,String)
        ''*
        ''* Wrapper Constructor definition for TextData(String,String,String,String,String,String,String,String,String,String,String,String)
        ''*
        ''* Parameters:
        ''*            x    - (String)
        ''*            y    - (String)
        ''*            ori    - (String)
        ''*            level    - (String)
        ''*            height    - (String)
        ''*            width    - (String)
        ''*            arg7    - (String)
        ''*            arg8    - (String)
        ''*            arg9    - (String)
        ''*            arg10    - (String)
        ''*            arg11    - (String)
        ''*            arg12    - (String)
        ''*************************************************
        Public Sub New(ByVal x As String, ByVal y As String, ByVal ori As String, ByVal level As String, ByVal height As String, ByVal width As String, ByVal arg7 As String, ByVal arg8 As String, ByVal arg9 As String, ByVal arg10 As String, ByVal arg11 As String, ByVal arg12 As String)

            ' Numeric fields are taken all together or not at all. If any one fails to parse,
            ' Origin, Orientation, Level, Height and Width keep their defaults. Level and later
            ' numeric fields rely on implicit string conversion, which Option Strict Off allows.
            If IsNumericRegional(x) And IsNumericRegional(y) And IsNumericRegional(ori) And IsNumericRegional(level) And IsNumericRegional(height) And IsNumericRegional(width) Then
                Me.Origin = New Point(ConvertToDouble(x), ConvertToDouble(y))
                Me.Orientation = ConvertToDouble(ori)
                Me.Level = level
                Me.Height = ConvertToDouble(height)
                Me.Width = ConvertToDouble(width)

            End If

            ' There are two header layouts. If the seventh field is a justification word, there is
            ' no mirror field: arg7 and arg8 are the justifications, arg9 is nDim, and ".REUSE."
            ' with its instance sit in arg10 and arg11. Otherwise arg7 is the mirror flag and
            ' everything shifts by one. Trailing fields passed as Nothing compare equal to "" in
            ' Visual Basic, so they count as absent.
            If arg7.ToUpper = "LEFT" Or arg7.ToUpper = "CENTER" Or arg7.ToUpper = "RIGHT" Then
                Me.hJust = arg7.ToUpper
                Me.vJust = arg8.ToUpper
                If IsNumericRegional(arg9) Then Me.nDim = arg9
                If arg10 <> "" Then
                    If arg10.ToUpper = ".REUSE." Then
                        If IsNumericRegional(arg11) Then Me.ReuseInstance = arg11
                    End If
                End If
            Else

                Me.Mirrored = arg7
                If arg8 <> "" Then Me.hJust = arg8.ToUpper()
                If arg9 <> "" Then Me.vJust = arg9.ToUpper()
                If IsNumericRegional(arg10) Then nDim = CType(arg10, Integer)

                If arg11 <> "" Then
                    If arg11.ToUpper = ".REUSE." Then
                        'arg12 should be a numeric value but it's not always the case in PADS....
                        If IsNumericRegional(arg12) Then Me.ReuseInstance = arg12
                    End If
                End If
            End If
        End Sub

        '''*************************************************
        ''' <summary>Stream data to a PADS file.</summary>
        ''' <param name="IOStr">The StreamWriter instance</param>
        '''*************************************************
        Public Overrides Sub ToStream(ByVal IOStr As StreamWriter)
            Dim dataStr As String

            dataStr = ""

            ' Records with empty text are not written at all. A record is three lines: the header,
            ' the font line (style[:height[:descent]] and face, or the face alone when no style was
            ' read) and the text. nDim is not written, and ReuseInstance is always written as a
            ' number.
            If Me.TextString <> "" Then
                dataStr = dataStr & Me.Origin.ToString() & " "
                dataStr = dataStr & Me.Orientation.ToString() & " "
                dataStr = dataStr & Me.Level.ToString() & " "
                ' Height and Width are rounded to DecimalPlaces; Orientation is written unrounded.
                dataStr = dataStr & Math.Round(Me.Height, DecimalPlaces).ToString() & " "
                dataStr = dataStr & Math.Round(Me.Width, DecimalPlaces).ToString() & " "
                If Me.Mirrored <> "" Then
                    dataStr = dataStr & Me.Mirrored.ToString() & " "
                Else
                    dataStr = dataStr & "N" & " "
                End If

                dataStr = dataStr & Me.hJust.ToString() & " "
                dataStr = dataStr & Me.vJust.ToString() & " "
                dataStr = dataStr & Me.ReuseInstance.ToString() & " "

                IOStr.WriteLine(dataStr)
                If Me.FontStyle <> "" Then
                    ' A colon height is written when either FontHeight or FontDescent is set, so
                    ' descent always stays in third position. Examples: "Bold Arial"; "Bold:2.5
                    ' Arial"; with height 0 and descent "1", "Bold:0:1 Arial".
                    IOStr.WriteLine(Me.FontStyle & If(Me.FontHeight <> 0 Or Me.FontDescent <> "", ":" & Me.FontHeight.ToString(), "") & If(Me.FontDescent <> "", ":" & Me.FontDescent, "") & " " & Me.FontFace)
                Else
                    IOStr.WriteLine(Me.FontFace)
                End If
                IOStr.WriteLine(Me.TextString)
            End If

        End Sub

        ''' <summary>
        ''' Reads a whole text record and returns Nothing when no valid header follows. After the
        ''' header, the font line is peeked and consumed only if GetFontInfo accepts it. If the next
        ''' line is itself a valid text header, or is a "*" line that CreateClassFromHeader
        ''' recognises, the text is empty and that line is left for the next reader. Otherwise that
        ''' line is consumed as the text. A record with empty text is later skipped by ToStream.
        ''' </summary>
        Public Overrides Function FromStream(ByVal IOStr As StreamReader) As iPADSSection
            Dim dataStr As String()
            Dim str As String = ""
            If CheckData(IOStr) Then
                If Not EndOfStream(IOStr) Then
                    str = ReadLineFromStream(IOStr, False)
                    dataStr = SplitEntries(str)
                    If dataStr.Length >= 8 Then
                        ' Thirteen slots hold any header that CheckData accepts, since it caps the
                        ' count at 13. Slots past the real fields stay Nothing, so the constructor
                        ' can always index up to arg12.
                        Dim dataStr_fixed(12) As String
                        For i As Integer = 0 To dataStr.Length - 1
                            dataStr_fixed(i) = dataStr(i)
                        Next
                        Dim td As New TextData(dataStr_fixed(0), dataStr_fixed(1), dataStr_fixed(2), dataStr_fixed(3), dataStr_fixed(4), dataStr_fixed(5), dataStr_fixed(6), dataStr_fixed(7), dataStr_fixed(8), dataStr_fixed(9), dataStr_fixed(10), dataStr_fixed(11))

                        str = ReadLineFromStream(IOStr, True) 'check the font
                        If td.GetFontInfo(str) = True Then
                            ReadLineFromStream(IOStr, False)
                        End If
                        If Not CheckData(IOStr) Then

                            str = ReadLineFromStream(IOStr, True)
                            If str <> "" Then
                                ' A "*" line that is not a known section header is still taken as
                                ' ordinary text.
                                If str.StartsWith("*") Then

                                    If Not CreateClassFromHeader(str, SupportedHeaders) Is Nothing Then

                                        str = ""
                                    Else

                                        str = ReadLineFromStream(IOStr, False)
                                    End If
                                Else
                                    str = ReadLineFromStream(IOStr, False)
                                End If
                            End If
                        Else
                            str = ""
                        End If

                        td.TextString = str
                        Return td
                    End If
                End If
            End If

            Return Nothing
        End Function
    End Class
    Partial Public Class LineDataCollection
        Inherits ArrayList

        ''' <summary>
        ''' ArrayList.ToArray with a type builds a typed array, and throws if any element is not a
        ''' LineData.
        ''' </summary>
        Function ToLineArray() As LineData()
            Return ToArray(GetType(LineData))
        End Function

        ''*************************************************
        ''* Function FindByName(String)
        ''*
        ''* Function definition for FindByName(String)
        ''*
        ''* Returns: LineData
        ''*
        ''* Parameters:
        ''*            name    - (String)
        ''*************************************************
        Public Function FindByName(ByVal name As String) As LineData
            ' Matching ignores case, returns the first hit, and never matches entries whose Name
            ' is empty. An empty search name returns Nothing at once.
            If name = "" Then Return Nothing

            For Each ld As clsPADS.LineData In Me
                If ld.Name <> "" AndAlso ld.Name.ToUpper() = name.ToUpper Then
                    Return ld
                End If
            Next

            Return Nothing
        End Function

        ''' <summary>
        ''' Filters by type first, then compares only the Level of each line's first piece with
        ''' layerNumber, and skips lines whose Pieces is Nothing. It returns Nothing rather than an
        ''' empty collection when nothing matches.
        ''' </summary>
        Function GetByLayer(ByVal layerNumber As Integer, ByVal DataType As LineDataTypeEnum) As LineDataCollection
            Dim retcol As LineDataCollection = Nothing
            Dim col As LineDataCollection = Me.GetByType(DataType)
            If col Is Nothing Then Return Nothing

            For Each ld As LineData In col
                If Not ld.Pieces Is Nothing Then
                    If ld.Pieces(0).Level = layerNumber Then
                        If retcol Is Nothing Then retcol = New LineDataCollection()
                        retcol.Add(ld)
                    End If
                End If
            Next

            Return retcol

        End Function

        ''*************************************************
        ''* Function GetByType(LineDataTypeEnum)
        ''*
        ''* Function definition for GetByType(LineDataTypeEnum)
        ''*
        ''* Returns: LineDataCollection
        ''*
        ''* Parameters:
        ''*            DataType    - (LineDataTypeEnum)
        ''*************************************************
        Public Function GetByType(ByVal DataType As LineDataTypeEnum) As LineDataCollection
            ' Maps the enum to the section name and collects lines whose LineType matches it in
            ' upper case, so stored type names of any case are found. It returns Nothing when
            ' there is no match.
            Dim retvar As LineDataCollection = Nothing
            Dim strLineType As String = ""
            Select Case DataType
                Case LineDataTypeEnum.BOARD
                    strLineType = "BOARD"
                Case LineDataTypeEnum.COPCUT
                    strLineType = "COPCUT"
                Case LineDataTypeEnum.COPPER
                    strLineType = "COPPER"
                Case LineDataTypeEnum.KEEPOUT
                    strLineType = "KEEPOUT"
                Case LineDataTypeEnum.LINES
                    strLineType = "LINES"
            End Select
            For Each ld As LineData In Me
                If ld.LineType.ToUpper = strLineType Then
                    If retvar Is Nothing Then retvar = New LineDataCollection()
                    retvar.Add(ld)
                End If
            Next
            Return retvar
        End Function

        ''*************************************************
        ''* Wrapper Function Add(LineData)
        ''*
        ''* Wrapper Function definition for Add(LineData)
        ''*
        ''* Returns: Integer
        ''*
        ''* Parameters:
        ''*            value    - (LineData)
        ''*************************************************
        Public Function Add(ByVal value As LineData) As Integer
            ' Typed overload that passes the line to ArrayList.Add and returns the index it was
            ' stored at.
            Return MyBase.Add(value)
        End Function


        Public Sub New()
            MyBase.New()
        End Sub
    End Class
End Class
