' Reads a PADS route-list pin-pair entry and the route segments that follow it, then turns them
' into traces, vias and teardrops on the first board of the UDT model. CheckData looks ahead to
' tell whether the next entry is a pin pair. The stream constructor parses the two pin references
' and any reuse fields, collects segment lines while RouteSegment.CheckData accepts them, and then
' works out arc angles from each arc centre's neighbours. ToUDT walks the segments in order and
' starts a new trace when the layer changes to a known layer. It places vias where segments name
' them and adds teardrops through RouteSegment.CreateTeardrop. Callers pass the same viasOut array
' and doneViaPositions list to every call so that vias stay unique across pin pairs.
Option Strict On
Option Explicit On

Imports System.IO
Imports System.Linq
Imports System.Collections
Imports cwUDTDEF.clsUDTDEF.clsBoard.clsLayer.clsExtrusionPad.clsBasicPenDefinition

Imports System.Math
Imports System.Collections.Generic
Imports cwUDTDEF

Partial Public Class clsPADS
    Inherits cwPADSUDT.clsPADSBase

#Region "Route List Data"


    Partial Public Class RouteList
        Inherits clsPADSSection
        Partial Public Class SignalInformation
            Inherits clsPADSSection
            Partial Public Class PinPair

                ''' <summary>
                ''' Rebuilds the via's extrusion list into at most two entries. The first is the
                ''' boss extrusion for startlayerIdx, or the one found by the -1 lookup if there is
                ''' none, with its layer range spanning both indices in ascending order. The second
                ''' is the first extrusion whose ExtrudeType is not the enum default. For example,
                ''' start 3 and end 1 give zMinLayer 1 and zMaxLayer 3. The kept objects are the
                ''' shape's own extrusions and are changed in place.
                ''' </summary>
                Private Sub SetViaShapeFromLayerIndex(via As cwUDTDEF.clsVia, startlayerIdx As Integer, endLayerIdx As Integer)
                    Dim shapes As cwUDTDEF.clsExtrusion() = Nothing
                    Dim shapeCount As Integer = 0

                    If via.Shape.Extrusions IsNot Nothing Then
                        Dim staticExtrude As cwUDTDEF.clsExtrusion = GetBossExtrudeByLayerNo(via.Shape, startlayerIdx)

                        If staticExtrude Is Nothing Then
                            staticExtrude = GetBossExtrudeByLayerNo(via.Shape, -1)
                        End If

                        ' If neither lookup finds a boss extrusion, only the typed extrusion from
                        ' the loop below can be kept.
                        If staticExtrude IsNot Nothing Then
                            ReDim Preserve shapes(shapeCount)
                            shapes(shapeCount) = staticExtrude

                            If startlayerIdx > endLayerIdx Then
                                shapes(shapeCount).zMinLayer = endLayerIdx
                                shapes(shapeCount).zMaxLayer = startlayerIdx
                            Else
                                shapes(shapeCount).zMinLayer = startlayerIdx
                                shapes(shapeCount).zMaxLayer = endLayerIdx
                            End If

                            shapeCount += 1
                        End If

                        ' Exit For stops at the first match, so at most one extrusion besides the
                        ' boss is kept.
                        For Each extrude As cwUDTDEF.clsExtrusion In via.Shape.Extrusions
                            If extrude.ExtrudeType <> Nothing Then
                                ReDim Preserve shapes(shapeCount)
                                shapes(shapeCount) = extrude
                                shapeCount += 1
                                Exit For
                            End If
                        Next
                        ' If nothing matched, the list becomes Nothing and the count becomes 0,
                        ' which keeps the two in step.
                        via.Shape.Extrusions = shapes
                        via.Shape.nExtrusions = shapeCount
                    End If
                End Sub

                ''' <summary>
                ''' Returns Nothing unless the segment names a via that is found in vias. Otherwise
                ''' it adds a new via to board 0 with its own copy of the definition's shape, so
                ''' that the layer trimming in SetViaShapeFromLayerIndex does not alter the shared
                ''' definition.
                ''' </summary>
                Private Function CreateViaInstance(segment As RouteSegment, isTop As Boolean, objECAD As cwUDTDEF.clsUDTDEF, originX As Double, originY As Double, vias As clsVia(), startLayerIdx As Integer, endLayerIdx As Integer) As cwUDTDEF.clsVia
                    Dim via As cwUDTDEF.clsVia = Nothing
                    Dim viaInstance As cwUDTDEF.clsVia = Nothing

                    If segment.Vianame <> "" Then
                        via = GetViaByName(vias, segment.Vianame)
                        If via IsNot Nothing Then
                            viaInstance = objECAD.Boards(0).AddVia()

                            viaInstance.Shape = via.Shape.CopyNoSerialise()
                            viaInstance.Name = via.Name
                            ' The position is converted from header units to metric and then moved
                            ' by the origin. For example, a converted X of 25 with originX 10
                            ' gives Xpos 15.
                            viaInstance.Xpos = -originX + ConvertUnits(segment.X, HeaderUnits, UnitsEnum.Metric)
                            viaInstance.Ypos = -originY + ConvertUnits(segment.Y, HeaderUnits, UnitsEnum.Metric)
                            viaInstance.Instances(0).Rotation = 0
                            viaInstance.OnTop = isTop

                            SetViaShapeFromLayerIndex(viaInstance, startLayerIdx, endLayerIdx)
                        End If
                    End If

                    Return viaInstance
                End Function

                ''' <summary>
                ''' Returns False if there are no segments, or if any segment's layer number is
                ''' neither found in layers nor 65. It returns True when every segment passes,
                ''' including when all segments are on layer 65. The GoTo ends the loop at the first
                ''' failure.
                ''' </summary>
                Public Function HasLayerInfo(layers As cwUDTDEF.clsLayer()) As Boolean
                    Dim result As Boolean
                    If RouteSegments Is Nothing Then
                        result = False
                    Else
                        For Each coord In Me.RouteSegments
                            Dim layerIdx As Integer = GetLayerIndex(layers, coord.LayerNumber)

                            If layerIdx = -1 And coord.LayerNumber <> 65 Then
                                result = False
                                GoTo cls
                            End If
                        Next
                        result = True
                    End If
cls:
                    Return result
                End Function

                ''' <summary>
                ''' Applies the same filter as HasLayerInfo but returns the segments that pass, in
                ''' order. It returns Nothing when none pass. RouteSegments must not be Nothing
                ''' here, because For Each over Nothing throws.
                ''' </summary>
                Private Function GetSupportedRoutes(layers As cwUDTDEF.clsLayer()) As RouteSegment()
                    Dim result As RouteSegment() = Nothing
                    Dim ctr As Integer

                    For Each coord In Me.RouteSegments
                        Dim layerIdx As Integer = GetLayerIndex(layers, coord.LayerNumber)

                        If layerIdx <> -1 Or coord.LayerNumber = 65 Then
                            ReDim Preserve result(ctr)
                            result(ctr) = coord
                            ctr += 1
                        End If
                    Next

                    Return result
                End Function

                ''' <summary>
                ''' Copies the via and pins every static extrusion to a single layer, so the copy
                ''' that ToUDT hangs on the previous trace covers only that trace's layer.
                ''' </summary>
                Private Function CopyViaForPreviousTrace(via As clsVia, layerNo As Integer) As clsVia
                    Dim result As clsVia = via.CopyNoSerialise()

                    If result.Shape.Extrusions IsNot Nothing Then
                        For Each extrude As cwUDTDEF.clsExtrusion In result.Shape.Extrusions
                            If extrude.ExtrudeType = cwUDTDEF.clsExtrusion.enmExtrudeType.eStatic Then
                                extrude.zMinLayer = layerNo
                                extrude.zMaxLayer = layerNo
                            End If
                        Next
                    End If

                    Return result
                End Function

                ''' <summary>
                ''' Builds one trace per run of segments on the same known layer, with each trace
                ''' holding one open extrusion of line segments. lastLayerIdx holds the layer index
                ''' of the segment before the current one. It is -1 after a segment whose layer is
                ''' unknown or is 65, and it decides whether a via is needed and which layer
                ''' teardrops go on. viasOut only grows, and doneViaPositions holds "X:Y" keys of
                ''' vias that have already been placed.
                ''' </summary>
                Public Sub ToUDT(objECAD As cwUDTDEF.clsUDTDEF, layers As cwUDTDEF.clsLayer(), OriginX As Double, OriginY As Double, vias As cwUDTDEF.clsVia(), ByRef viasOut As cwUDTDEF.clsVia(), ByRef doneViaPositions As ArrayList, Optional lastLayerIdx As Integer = 0)
                    Dim previousLineSegment As cwUDTDEF.clsLineSegment = Nothing
                    Dim ext As cwUDTDEF.clsExtrusion = Nothing
                    Dim trace As cwUDTDEF.clsTrace = Nothing
                    Dim previousLayer As Integer
                    Dim via As cwUDTDEF.clsVia = Nothing
                    Dim previousTrace As cwUDTDEF.clsTrace = Nothing
                    Dim viaCount As Integer = 0
                    Dim missedLines As cwUDTDEF.clsLineSegment() = Nothing

                    ' Appending starts after any vias added by earlier calls.
                    If viasOut IsNot Nothing Then
                        viaCount = viasOut.Length
                    End If

                    If RouteSegments IsNot Nothing Then
                        ' Nothing is created when there are no segments. Otherwise the first trace
                        ' exists even if no segment turns out to be on a known layer.
                        trace = objECAD.Boards(0).AddTrace()
                        ext = trace.Shape.AddExtrusion()

                        ext.ClosedProfile = False

                        ' The name has the form "RefDes1.Pin1-RefDes2.Pin2", and the ID is the
                        ' board's trace count at this moment.
                        trace.Name = Me.RefDes1 & "." & Me.PinNumber1.ToString & "-" & Me.RefDes2 & "." & Me.PinNumber2.ToString
                        trace.ID = objECAD.Boards(0).nTraces.ToString

                        trace.Shape.OnTop = True

                        For ctr = 0 To Me.RouteSegments.Length - 1
                            Dim coord As RouteSegment = Me.RouteSegments(ctr)
                            Dim layerIdx As Integer = GetLayerIndex(layers, coord.LayerNumber)
                            Dim width As Double = 0

                            width = ConvertUnits(coord.Width, HeaderUnits, UnitsEnum.Metric)

                            ' A zero line width marks an extrusion with no segment yet. If the
                            ' first segment's width converts to 0, this branch is taken again on
                            ' later segments.
                            If ext.LineWidth = 0 Then
                                ext.LineWidth = width

                                If layerIdx <> -1 Then
                                    layers(layerIdx).AddExistingTrace(trace)
                                End If
                            ElseIf previousLayer <> coord.LayerNumber Then
                                ' The layer has changed: the open line segment is closed at this
                                ' coordinate on the old extrusion before a new trace is started.
                                If previousLayer <> coord.LayerNumber Then
                                    coord.ToLineSegment(ext, previousLineSegment, OriginX, OriginY, True, Nothing, 0)
                                End If

                                If layerIdx <> -1 Then
                                    If trace IsNot Nothing Then
                                        If previousLineSegment IsNot Nothing Then
                                            ' A last segment that ends at (0, 0) is treated as
                                            ' unfinished and trimmed from the closing extrusion
                                            ' before the trace is handed over.
                                            If previousLineSegment.x2 = 0 And previousLineSegment.y2 = 0 Then
                                                trace.Shape.Extrusions(0).nLineSegments -= 1
                                                ReDim Preserve trace.Shape.Extrusions(0).LineSegments(trace.Shape.Extrusions(0).nLineSegments - 1)
                                            End If
                                        End If

                                        ' An empty trace is removed by shrinking the counts and
                                        ' arrays of both the board and the layer it was added to
                                        ' (its extrusion's layer, not the new one). This relies on
                                        ' it being the last trace added to each.
                                        If trace.Shape.Extrusions(0).nLineSegments = 0 Then
                                            objECAD.Boards(0).nTraces -= 1
                                            layers(ext.zMinLayer).nTraces -= 1
                                            ReDim Preserve objECAD.Boards(0).Traces(objECAD.Boards(0).nTraces - 1)
                                            ReDim Preserve layers(ext.zMinLayer).Traces(layers(ext.zMinLayer).nTraces - 1)
                                        End If
                                    End If

                                    ' The finished trace is kept so that a via at this layer
                                    ' change can also be attached to it.
                                    previousTrace = trace
                                    trace = objECAD.Boards(0).AddTrace()
                                    ext = trace.Shape.AddExtrusion()

                                    ext.ClosedProfile = False
                                    ext.LineWidth = ConvertUnits(coord.Width, HeaderUnits, UnitsEnum.Metric)

                                    trace.Name = Me.RefDes1 & "." & Me.PinNumber1.ToString & "-" & Me.RefDes2 & "." & Me.PinNumber2.ToString
                                    trace.ID = objECAD.Boards(0).nTraces.ToString

                                    ' The new trace joins the layer of the current segment, while
                                    ' the trace being closed stays on its own layer.
                                    layers(layerIdx).AddExistingTrace(trace)
                                End If
                            End If
                            ' Only known layers set the z range. Segments on unknown layers leave
                            ' the extrusion on its last known layer.
                            If layerIdx <> -1 Then
                                ext.zMinLayer = layerIdx
                                ext.zMaxLayer = ext.zMinLayer

                                ' Layer index 0 is treated as the bottom, and any other index is
                                ' treated as the top.
                                trace.Shape.OnTop = (ext.zMinLayer <> 0)

                                ' With ShowMultipleLayerVias on, a via is only tried when the
                                ' layer index differs from the previous segment's. With it off,
                                ' every named via is placed. In both cases a via is only created
                                ' when the segment has a via name.
                                If cwOPTDEF.clsOptions.Instance.ShowMultipleLayerVias Then
                                    If lastLayerIdx <> layerIdx Then
                                        via = CreateViaInstance(coord, trace.Shape.OnTop, objECAD, OriginX, OriginY, vias, lastLayerIdx, layerIdx)
                                    Else
                                        via = Nothing
                                    End If
                                Else
                                    via = CreateViaInstance(coord, trace.Shape.OnTop, objECAD, OriginX, OriginY, vias, lastLayerIdx, layerIdx)
                                End If

                                If via IsNot Nothing Then
                                    ' Deduplication compares the text of both coordinates, so two
                                    ' vias with the same position string are placed once across
                                    ' all pin pairs that share this list.
                                    If Not doneViaPositions.Contains(via.Xpos.ToString & ":" & via.Ypos.ToString) Then
                                        doneViaPositions.Add(via.Xpos.ToString & ":" & via.Ypos.ToString)
                                        ReDim Preserve viasOut(viaCount)
                                        viasOut(viaCount) = via
                                        viaCount += 1

                                        trace.AddVia(via, False, 0)

                                        If previousTrace IsNot Nothing Then
                                            ' The previous trace receives a copy restricted to the
                                            ' previous layer, while the current trace keeps the
                                            ' full via.
                                            previousTrace.AddVia(CopyViaForPreviousTrace(via, lastLayerIdx), False, 0)
                                        End If
                                    End If
                                End If

                                ' The teardrop is made on the previous segment's layer index, and
                                ' start is True only for the second segment, the one that leaves
                                ' the first point.
                                If ctr > 0 Then
                                    coord.CreateTeardrop(Me.RouteSegments(ctr - 1), via, objECAD, lastLayerIdx, ctr = 1, False)
                                End If
                            ElseIf lastLayerIdx <> -1 And coord.LayerNumber = 65 Then 'Potential old Netlayer code, 65 = 0x41 whioch was routed thru a pin instead of a via.  
                                'The netlayer part is no longer here, so if we find a layer route which has a layer of 0x41, lets put the teardrop here instead on the same side as the previous pad.
                                If ctr > 0 Then
                                    coord.CreateTeardrop(Me.RouteSegments(ctr - 1), via, objECAD, lastLayerIdx, ctr = 1, True)
                                End If
                            End If
                            ' These definitions are set on every pass, so even a trace made only
                            ' of unknown-layer segments ends up with them.
                            ext.zMinDef = cwUDTDEF.clsExtrusion.enmZdefinition.eLayerNo
                            ext.zMaxDef = cwUDTDEF.clsExtrusion.enmZdefinition.eMaterial_Height

                            trace.Shape.OnTop = (ext.zMinLayer <> 0)

                            ' These are updated after the via and teardrop steps, which need the
                            ' previous segment's values.
                            previousLayer = coord.LayerNumber

                            lastLayerIdx = layerIdx

                            ' The first segment opens a line segment with the width. Middle
                            ' segments close the open one and open the next. The last segment only
                            ' closes the open one.
                            If ctr = 0 Then
                                previousLineSegment = coord.ToLineSegment(ext, Nothing, OriginX, OriginY, True, Nothing, width)

                                ' When the first segment's IncludeAngle is 3600, the method
                                ' returns here and the remaining segments are not converted.
                                If coord.IncludeAngle = 3600 Then
                                    Exit Sub
                                End If
                            ElseIf ctr <> Me.RouteSegments.Length - 1 Then
                                coord.ToLineSegment(ext, previousLineSegment, OriginX, OriginY, True, Nothing, 0)
                                ' If closing gives a zero-length segment, the geometry is rebuilt
                                ' through missedLines. The first missed line replaces the
                                ' extrusion's last segment, or is appended if the extrusion is
                                ' empty, and any further missed lines are appended.
                                If previousLineSegment.Length = 0 Then
                                    previousLineSegment = coord.ToLineSegment(Nothing, Nothing, OriginX, OriginY, True, missedLines, 0)

                                    'If nothing, then no further processing required (should not happen)
                                    'If one missed segment, then we can just use that
                                    If missedLines IsNot Nothing Then
                                        For miss = 0 To missedLines.Length - 1
                                            Dim missed As cwUDTDEF.clsLineSegment = missedLines(miss)
                                            If miss = 0 Then
                                                If ext.nLineSegments > 0 Then
                                                    ext.LineSegments(ext.LineSegments.Length - 1) = missed
                                                Else
                                                    ext.AddExistingLineSegment(missed)
                                                End If
                                            Else
                                                ext.AddExistingLineSegment(missed)
                                            End If
                                        Next
                                    End If
                                Else
                                    previousLineSegment = coord.ToLineSegment(ext, Nothing, OriginX, OriginY, True, Nothing, width)
                                End If
                            Else
                                coord.ToLineSegment(ext, previousLineSegment, OriginX, OriginY, True, Nothing, 0)
                            End If
                        Next
                    End If
                End Sub

                ''' <summary>
                ''' Accepts the next entry as a pin pair when it splits into 2 to 8 fields and the
                ''' first field contains a period. For example, "U1.3 R5.2" gives two fields, and
                ''' "U1.3" contains ".", so the result is True.
                ''' </summary>
                Public Shared Function CheckData(IOStr As StreamReader) As Boolean
                    Dim subdata As String() = Nothing
                    Dim dummy As iPADSSection = Nothing

                    ' Skips ahead to the next entry. The constructor then reads that entry line
                    ' itself, with the flag set to False, so a True result here is expected to be
                    ' followed by the constructor.
                    SeekNextEntry(IOStr, False, dummy)
                    If Not EndOfStream(IOStr) Then
                        subdata = SplitEntries(ReadLineFromStream(IOStr, True))
                    End If

                    If subdata IsNot Nothing AndAlso (subdata.Length >= 2 And subdata.Length <= 8) Then
                        Return subdata(0).Contains(".")
                    Else
                        Return False
                    End If
                End Function

                ''' <summary>
                ''' Must follow a True result from CheckData. If the stream has already ended,
                ''' subdata stays Nothing and reading its length throws.
                ''' </summary>
                Public Sub New(IOStr As StreamReader)
                    Dim subdata As String() = Nothing
                    If Not EndOfStream(IOStr) Then
                        subdata = SplitEntries(ReadLineFromStream(IOStr, False))
                    End If

                    If subdata.Length >= 2 And subdata.Length <= 8 Then
                        GetPinInfoFromEntry(subdata(0), True)

                        ' Two fields are the two pin references. For example, "U1.14 R2.1" sets
                        ' U1/14 and R2/1.
                        If subdata.Length = 2 Then
                            GetPinInfoFromEntry(subdata(1), False)
                        Else
                            ' The pin-1 reuse form is "pin1 .REUSE. instance net pin2", which
                            ' needs at least five fields. With fewer fields, the second pin is
                            ' left unset.
                            If subdata(1).ToUpper = ".REUSE." Then
                                If subdata.Length >= 5 Then
                                    Me.ReuseInstanceName1 = subdata(2)
                                    Me.ReuseNetname1 = subdata(3)

                                    GetPinInfoFromEntry(subdata(4), False)
                                End If
                            Else
                                GetPinInfoFromEntry(subdata(1), False)
                            End If

                            ' The pin-2 reuse fields come only from an eight-field line whose
                            ' sixth field is ".REUSE.", read case-insensitively.
                            If subdata.Length >= 8 AndAlso subdata(5).ToUpper = ".REUSE." Then
                                Me.ReuseInstanceName2 = subdata(6)
                                Me.ReuseNetname2 = subdata(7)
                            End If
                        End If

                    End If

                    ' Segments are read one by one for as long as the next line looks like a
                    ' segment. Each one is stamped with the header units, and ToUDT later converts
                    ' from those units.
                    Do While RouteSegment.CheckData(IOStr)
                        Dim coord As New RouteSegment(IOStr)

                        ReDim Preserve Me.RouteSegments(Me.RouteSegmentCount)
                        Me.RouteSegments(Me.RouteSegmentCount) = coord
                        Me.RouteSegments(Me.RouteSegmentCount).Units = HeaderUnits
                        Me.RouteSegmentCount += 1

                        ' Layer 0 marks an unrouted segment.
                        If coord.LayerNumber = 0 Then
                            Me.HasUnroutedSegments = True
                        End If
                    Loop

                    ' Arc centres need both neighbours to compute their angles, so this runs only
                    ' after all segments have been read. The neighbours wrap around. For example,
                    ' with four segments, a centre at index 0 uses index 3 as its previous and
                    ' index 1 as its next.
                    For ctr = 0 To Me.RouteSegmentCount - 1
                        If Me.RouteSegments(ctr).IsArcCentre Then
                            Dim previousCoOrd As RouteSegment
                            Dim nextCoOrd As RouteSegment

                            If ctr = 0 Then
                                previousCoOrd = Me.RouteSegments(Me.RouteSegmentCount - 1)
                            Else
                                previousCoOrd = Me.RouteSegments(ctr - 1)
                            End If

                            If ctr = Me.RouteSegmentCount - 1 Then
                                nextCoOrd = Me.RouteSegments(0)
                            Else
                                nextCoOrd = Me.RouteSegments(ctr + 1)
                            End If

                            Me.RouteSegments(ctr).CalculateAngles(previousCoOrd, nextCoOrd)
                        End If
                    Next
                End Sub

                ''' <summary>
                ''' Splits on periods: the text before the first period is the reference designator,
                ''' and the text between the first and second periods is the pin. "U1.14" gives U1
                ''' and "14", while "J3" gives J3 and the pin "0".
                ''' </summary>
                Public Sub GetPinInfoFromEntry(entry As String, pin1 As Boolean)
                    Dim period As Char = Char.Parse(".")
                    Dim refDes As String
                    Dim pin As String = "0"
                    Dim arr As String() = entry.Split(period)

                    refDes = arr(0)
                    If arr.Length > 1 Then
                        pin = arr(1)
                    End If

                    If pin1 Then
                        Me.RefDes1 = refDes
                        Me.PinNumber1 = pin
                    Else
                        Me.RefDes2 = refDes
                        Me.PinNumber2 = pin
                    End If
                End Sub

                Public Sub New()
                End Sub

                Partial Public Class RouteSegment
                    Inherits CoOrdinateData

                    ''' <summary>
                    ''' 0 marks an unrouted segment and 65 is handled specially by ToUDT. Any other
                    ''' value is looked up with GetLayerIndex.
                    ''' </summary>
                    Public LayerNumber As Integer
                    ''' <summary>
                    ''' Stored in the segment's Units, which is header units when read from a file.
                    ''' ToUDT converts it to metric.
                    ''' </summary>
                    Public Width As Double
                    Public Flags As Integer
                    Public Vianame As String
                    ''' <summary>
                    ''' Extra text fields of the segment line. They are searched for "THERMAL" and
                    ''' passed to the Teardrop constructor.
                    ''' </summary>
                    Public OtherInfo As String()
                    Public OtherInfoCount As Integer
                    ''' <summary>
                    ''' Cached by GetTeardrop once a teardrop with a position flag has been parsed.
                    ''' </summary>
                    Private mTeardrop As Teardrop
                    ''' <summary>
                    ''' Set by CreateTeardrop to the segment it was given as previous.
                    ''' </summary>
                    Public PreviousSegment As RouteSegment
                    ''' <summary>
                    ''' Contains on the array checks whole fields, not substrings. When OtherInfo is
                    ''' Nothing, the function falls through and returns False.
                    ''' </summary>
                    Public Function IsThermal() As Boolean
                        '<       17.62       -23.5     65    10        2     THERMAL
                        If Me.OtherInfo IsNot Nothing Then
                            Return Me.OtherInfo.Contains("THERMAL")
                        End If
                    End Function
                    ''' <summary>
                    ''' Chooses 256 when a via is named, 5632 for an arc (a non-zero IncludeAngle),
                    ''' and 1536 otherwise. The via check is made first.
                    ''' </summary>
                    Public Function GetFlags() As Integer
                        If Me.Vianame <> "" Then
                            Return 256
                        Else
                            If Me.IncludeAngle <> 0 Then
                                Return 5632

                            Else
                                Return 1536
                            End If
                        End If
                    End Function
                    Private Sub SetTeardrop(td As Teardrop)
                        mTeardrop = td
                    End Sub
                    ''' <summary>
                    ''' Parses a teardrop from OtherInfo on demand. It caches the result only when
                    ''' the position flag is non-empty; otherwise it returns Nothing and parses
                    ''' again on the next call.
                    ''' </summary>
                    Private Function GetTeardrop() As Teardrop
                        Dim result As Teardrop

                        If mTeardrop IsNot Nothing Then
                            result = mTeardrop
                        Else
                            Dim newTeardrop As New Teardrop(OtherInfo)

                            If newTeardrop.PositionFlag <> "" Then
                                mTeardrop = newTeardrop
                                result = newTeardrop
                            Else
                                result = Nothing
                            End If
                        End If

                        Return result
                    End Function

                    ''' <summary>
                    ''' Returns the first board-0 pad whose position equals (x, y) after both are
                    ''' rounded to clsPADS.DecimalPlaces, or Nothing. With 3 places, 1.0004 and
                    ''' 1.0001 both become 1.000 and would match.
                    ''' </summary>
                    Private Function GetPad(objECAD As cwUDTDEF.clsUDTDEF, x As Double, y As Double) As cwUDTDEF.clsPad
                        Dim result As cwUDTDEF.clsPad

                        If objECAD.Boards(0).Pads IsNot Nothing Then
                            For Each pad In objECAD.Boards(0).Pads
                                If Round(pad.Xpos, clsPADS.DecimalPlaces) = Round(x, clsPADS.DecimalPlaces) And Round(pad.Ypos, clsPADS.DecimalPlaces) = Round(y, clsPADS.DecimalPlaces) Then
                                    result = pad
                                    GoTo cls
                                End If
                            Next
                        End If
                        result = Nothing
cls:
                        Return result
                    End Function

                    ''' <summary>
                    ''' Returns Nothing when the PADSCreateTeardrops option is off. A "P" teardrop
                    ''' on this segment goes on the via, or else on the pad at this point when end
                    ''' is True or at the previous point otherwise. An "N" teardrop on the previous
                    ''' segment is only made when start is True, and in that case it is returned
                    ''' instead of this segment's teardrop.
                    ''' </summary>
                    Public Function CreateTeardrop(prevCoOrd As RouteSegment, via As cwUDTDEF.clsVia, objECAD As cwUDTDEF.clsUDTDEF, layerNo As Integer, start As Boolean, [end] As Boolean) As Teardrop
                        If cwOPTDEF.clsOptions.Instance.PADSCreateTeardrops = False Then
                            Return Nothing
                        End If

                        Dim prevTD As Teardrop = Me.GetTeardrop()
                        Dim prevCoOrdTD As Teardrop = Nothing
                        Dim pad As cwUDTDEF.clsPad
                        Dim parentShape As cwUDTDEF.clsBaseGeometry = Nothing
                        Dim angle As Double

                        If prevCoOrd IsNot Nothing Then
                            prevCoOrdTD = prevCoOrd.GetTeardrop
                            ' By default the angle points from the previous point towards this
                            ' one.
                            angle = prevCoOrd.GetAbsAngle(Me, clsPADS.AngularUnitsEnum.Degs)
                        End If

                        Me.PreviousSegment = prevCoOrd

                        If prevTD IsNot Nothing AndAlso prevTD.GetShapeFlag("P") <> "" Then
                            If via IsNot Nothing Then
                                parentShape = via.Shape
                            Else
                                If [end] Then
                                    pad = GetPad(objECAD, ConvertUnits(Me.X, clsPADS.HeaderUnits, clsPADS.UnitsEnum.Metric), ConvertUnits(Me.Y, clsPADS.HeaderUnits, clsPADS.UnitsEnum.Metric))
                                Else
                                    ' The pad lies at the previous point, so the angle is reversed
                                    ' to point from this segment back towards that pad.
                                    pad = GetPad(objECAD, ConvertUnits(prevCoOrd.X, clsPADS.HeaderUnits, clsPADS.UnitsEnum.Metric), ConvertUnits(prevCoOrd.Y, clsPADS.HeaderUnits, clsPADS.UnitsEnum.Metric))
                                    angle = Me.GetAbsAngle(prevCoOrd, clsPADS.AngularUnitsEnum.Degs)
                                End If

                                If pad IsNot Nothing Then
                                    ' The pad gets its own copy of its shape before the teardrop
                                    ' geometry is added to it.
                                    parentShape = pad.Shape.CopyNoSerialise()
                                    pad.Shape = parentShape
                                End If
                            End If

                            If parentShape IsNot Nothing Then
                                ' The teardrop is sized from this segment's width, converted to
                                ' metric.
                                prevTD.ToUDT(parentShape, angle, layerNo, "P", clsPADS.ConvertUnits(Me.Width, clsPADS.HeaderUnits, clsPADS.UnitsEnum.Metric))
                            End If
                        End If

                        If start AndAlso prevCoOrdTD IsNot Nothing AndAlso prevCoOrdTD.GetShapeFlag("N") <> "" Then
                            If via IsNot Nothing Then
                                parentShape = via.Shape
                            Else
                                pad = GetPad(objECAD, ConvertUnits(prevCoOrd.X, clsPADS.HeaderUnits, clsPADS.UnitsEnum.Metric), ConvertUnits(prevCoOrd.Y, clsPADS.HeaderUnits, clsPADS.UnitsEnum.Metric))
                                If pad IsNot Nothing Then
                                    parentShape = pad.Shape.CopyNoSerialise()
                                    pad.Shape = parentShape
                                End If
                            End If

                            If parentShape IsNot Nothing Then
                                ' As with the previous-point pad above, the angle points from this
                                ' segment back to the previous point.
                                angle = Me.GetAbsAngle(prevCoOrd, clsPADS.AngularUnitsEnum.Degs)
                                prevCoOrdTD.ToUDT(parentShape, angle, layerNo, "N", clsPADS.ConvertUnits(Me.Width, clsPADS.HeaderUnits, clsPADS.UnitsEnum.Metric))
                                Return prevCoOrdTD
                            End If
                        End If

                        Return prevTD
                    End Function

                    ''' <summary>
                    ''' Copies only the geometry fields. LayerNumber, Width and the other segment
                    ''' fields keep their defaults, and a Nothing argument leaves every field at its
                    ''' default.
                    ''' </summary>
                    Public Sub New(coord As CoOrdinateData)
                        If coord IsNot Nothing Then
                            Me.ArcDir = coord.ArcDir
                            Me.CentreLeftPt = coord.CentreLeftPt
                            Me.CentreRightPt = coord.CentreRightPt
                            Me.mDiameter = coord.Diameter
                            Me.IncludeAngle = coord.IncludeAngle
                            Me.LowerLeftPt = coord.LowerLeftPt
                            Me.StartAngle = coord.StartAngle
                            Me.Units = coord.Units
                            Me.UpperRightPt = coord.UpperRightPt
                            Me.X = coord.X
                            Me.Y = coord.Y
                        End If
                    End Sub

                    Public Shared Shadows Function FromLineSegments(lsegs As cwUDTDEF.clsLineSegment(), layerNo As Integer, width As Double, units As clsPADS.UnitsEnum, Optional offsetx As Double = 0, Optional offsetY As Double = 0, Optional offsetUnits As clsPADS.UnitsEnum = clsPADS.UnitsEnum.Metric) As RouteSegment()
                        'Converts line segments into arrays of this udt.
                        'Note an extra segment will be deposited at the start of each set of output segments so PADS cam handle arcs correctly
                        'So, the counts of the line segments and route segments will be different.
                        Dim coOrds As CoOrdinateData() = CoOrdinateData.FromLineSegments(lsegs, units, offsetx, offsetY, offsetUnits, 0)
                        ' The result is Nothing when CoOrdinateData.FromLineSegments returns no
                        ' coordinates.
                        Dim out As RouteSegment() = Nothing
                        Dim outCount As Integer = 0
                        Dim prevCoOrd As CoOrdinateData = Nothing

                        If coOrds IsNot Nothing Then
                            For ctr = 0 To coOrds.Length - 1
                                ' An arc coordinate is preceded by a plain point at its start. For
                                ' example, three coordinates where the second is an arc give four
                                ' route segments. Every output segment is put on layerNo, with the
                                ' width converted from metric to the target units.
                                If coOrds(ctr).IncludeAngle <> 0 Then
                                    ReDim Preserve out(outCount)

                                    prevCoOrd = New clsPADS.CoOrdinateData(coOrds(ctr).StartPoint.X, coOrds(ctr).StartPoint.Y, units)
                                    out(outCount) = New clsPADS.RouteList.SignalInformation.PinPair.RouteSegment(prevCoOrd)
                                    out(outCount).Width = clsPADS.ConvertUnits(width, clsPADS.UnitsEnum.Metric, units)
                                    out(outCount).LayerNumber = layerNo

                                    outCount += 1
                                End If

                                ReDim Preserve out(outCount)
                                out(outCount) = New clsPADS.RouteList.SignalInformation.PinPair.RouteSegment(coOrds(ctr))
                                out(outCount).LayerNumber = layerNo
                                out(outCount).Width = clsPADS.ConvertUnits(width, clsPADS.UnitsEnum.Metric, units)

                                outCount += 1
                            Next
                        End If

                        Return out
                    End Function
                End Class
            End Class
        End Class
    End Class

#End Region


End Class
