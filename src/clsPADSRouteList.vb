' Converts route data between a text form, in which a route list header is followed by *SIGNAL*
' records that each carry pin pairs and their route segments, and arrays of UDT traces and vias.
' On the read side, RouteList.CheckData consumes the header and peeks for a signal line, and the
' RouteList stream constructor then builds SignalInformation objects, each of which reads its own
' pin pairs. On the UDT side, RouteList.FromUDT chains traces whose end and start points coincide
' into signals, and PinPair.FromUDT merges consecutive traces for the same pins into one route.
' SignalInformation.ToUDT goes the other way: it first lets each pin pair assign layers to thermal
' segments and split itself into pieces, then emits every resulting piece. ReuseGroups is a
' section with no header that reads nothing.
Partial Public Class clsPADS
    Inherits clsPADSBase

    Partial Public Class ReuseGroups
        Inherits clsPADSSection

        ''' <summary>
        ''' Has no header text, unlike RouteList, whose ControlStatement returns RouteListHeader.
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
        ''' Reads nothing from IOStr and returns a new, empty ReuseGroups, so no lines are consumed
        ''' for this section.
        ''' </summary>
        Public Overrides Function FromStream(ByVal IOStr As System.IO.StreamReader) As iPADSSection
            Return New ReuseGroups
        End Function

    End Class

    Partial Public Class RouteList
        Inherits clsPADSSection

        ''' <summary>
        ''' Holds the signals read from the stream or built from UDT traces, and stays Nothing when
        ''' none were found; signalCount is kept equal to its length by the stream constructor and
        ''' by FromUDT.
        ''' </summary>
        Public Signals() As SignalInformation
        Public signalCount As Int32 = 0

        'Writes the object contents to file
        'can accept either streamwriter or streamreader but will
        'complain if put a reader in.
        Public Overrides Sub ToStream(ByVal IOStr As System.IO.StreamWriter)
            SectionArrayToStream(Signals, IOStr)

        End Sub

        ''' <summary>
        ''' Builds a route list from UDT geometry, with signals named $$$1, $$$2 and so on. It
        ''' returns Nothing rather than an empty list when the traces yield no signal, so callers
        ''' must check the result.
        ''' </summary>
        Public Shared Function FromUDT(vias() As cwUDTDEF.clsVia,
                                       traces() As cwUDTDEF.clsTrace,
                                       units As UnitsEnum,
                                       padsObject As clsPADS) As RouteList
            Dim routes As RouteList = Nothing

            Dim foundSignals() As SignalInformation = SignalInformation.FromUDT("$$$", vias, traces, units, padsObject)

            If foundSignals IsNot Nothing Then
                routes = New RouteList
                routes.signalCount = foundSignals.Length
                routes.Signals = foundSignals
            End If

            Return routes
        End Function

        ''' <summary>
        ''' Expects the route list header to have been consumed already, as CheckData does. It then
        ''' parses one SignalInformation per *SIGNAL* line, growing Signals by one element each
        ''' time, until the next line is not a signal record.
        ''' </summary>
        Public Sub New(ByVal IOStr As System.IO.StreamReader)

            Dim Signal As New SignalInformation
            ' The throwaway instance is used only for its CheckData test, which peeks at the next
            ' entry; the SignalInformation(IOStr) constructor then reads that same line.
            Do While Signal.CheckData(IOStr)
                ReDim Preserve Signals(signalCount)
                Signals(signalCount) = New SignalInformation(IOStr)
                signalCount += 1
            Loop

        End Sub

        ''' <summary>
        ''' Not a pure test: when the first token of the next line equals RouteListHeader, that line
        ''' is consumed, so a following FromStream starts at the first signal. The result says
        ''' whether a *SIGNAL* record follows, whether or not a header was present.
        ''' </summary>
        Public Overrides Function CheckData(IOStr As System.IO.StreamReader) As Boolean
            ' The line is read with True so it can be inspected; a matching header is read again
            ' below with False, which takes it off the stream.
            Dim entry As String = SplitEntries(ReadLineFromStream(IOStr, True))(0)

            If entry = ControlStatement Then
                ReadLineFromStream(IOStr, False)
            End If

            Return New SignalInformation().CheckData(IOStr)


        End Function

        Public Overrides Function CreateInstance() As iPADSSection
            Return New RouteList
        End Function

        Public Overrides ReadOnly Property ControlStatement() As String
            Get
                Return RouteListHeader
            End Get
        End Property

        Public Overrides ReadOnly Property ControlStatementDescription() As String
            Get
                Return ""
            End Get
        End Property
        Public Overrides Function FromStream(ByVal IOStr As System.IO.StreamReader) As iPADSSection
            Return New RouteList(IOStr)
        End Function

        Public Sub New()
            Me.signalCount = 0
        End Sub

        Partial Public Class SignalInformation
            Inherits clsPADSSection

            Public Name As String
            Public Flag As Int32
            Public Colour As Int32
            Public ViaType As String
            Public PinPairs() As PinPair
            ''' <summary>
            ''' Matches PinPairs.Length after stream parsing or FromUDT, and stays 0 while PinPairs
            ''' is Nothing.
            ''' </summary>
            Public PinPairCount As Int32 = 0

            ''' <summary>
            ''' Collects a chain of consecutive traces, starting at traceIndex, in which each
            ''' trace's first point lies exactly on the previous trace's last point (a GetDistance
            ''' of 0). lasttraceIndex returns where the next chain begins: the trace that broke the
            ''' chain, or traces.Length when the array ran out. For traces A, B, C where B starts at
            ''' A's end but C does not, the result is {A, B} and lasttraceIndex is 2.
            ''' </summary>
            Private Shared Function SplitTracesByPosition(traces() As cwUDTDEF.clsTrace, traceIndex As Int32, ByRef lasttraceIndex As Int32) As cwUDTDEF.clsTrace()
                Dim foundtraces() As cwUDTDEF.clsTrace = Nothing
                Dim tracecount As Int32 = 0
                Dim lastPoint As Point = Nothing

                If traces IsNot Nothing Then
                    ' When traceIndex already equals traces.Length the loop does nothing, the
                    ' result is Nothing and lasttraceIndex becomes traces.Length, which ends the
                    ' caller's loop.
                    For count As Int32 = traceIndex To traces.Length - 1
                        lasttraceIndex = count
                        Dim line1 As cwUDTDEF.clsLineSegment

                        ' Only the first extrusion is examined; line1 is its last line segment,
                        ' whose end point (x2, y2) is where the next trace must start.
                        line1 = traces(count).Shape.Extrusions(0).LineSegments(traces(count).Shape.Extrusions(0).nLineSegments - 1)

                        If lastPoint Is Nothing Then
                            lastPoint = New Point(line1.x2, line1.y2)
                            ReDim Preserve foundtraces(tracecount)
                            foundtraces(tracecount) = traces(count)
                            tracecount += 1
                        Else
                            Dim line2 As cwUDTDEF.clsLineSegment
                            line2 = traces(count).Shape.Extrusions(0).LineSegments(0)
                            If lastPoint.GetDistance(New Point(line2.x1, line2.y1)) = 0 Then
                                ReDim Preserve foundtraces(tracecount)
                                foundtraces(tracecount) = traces(count)
                                tracecount += 1
                            Else
                                ' The chain is broken here, and lasttraceIndex already holds this
                                ' trace's index, so the next call starts from this trace.
                                Return foundtraces
                            End If
                            lastPoint = New Point(line1.x2, line1.y2)
                        End If

                    Next

                    lasttraceIndex = traces.Length
                End If

                Return foundtraces
            End Function

            ''' <summary>
            ''' Flag 2 and colour -2 are the same values that FromUDT passes for generated signals.
            ''' </summary>
            Public Sub New(name As String, Optional flag As Int32 = 2, Optional colour As Int32 = -2)

                Me.Name = name
                Me.Flag = flag
                Me.Colour = colour
            End Sub

            ''' <summary>
            ''' Splits traces into chains with SplitTracesByPosition and makes one signal per chain,
            ''' named sigName followed by its 1-based number (e.g. $$$1, $$$2). Each signal holds
            ''' the pin pairs that PinPair.FromUDT builds from its chain. Returns Nothing when
            ''' traces is Nothing or empty.
            ''' </summary>
            Public Shared Function FromUDT(sigName As String,
                                           vias() As cwUDTDEF.clsVia,
                                           traces() As cwUDTDEF.clsTrace,
                                           units As UnitsEnum,
                                           padsObject As clsPADS) As SignalInformation()
                Dim foundSignals() As SignalInformation = Nothing
                Dim count As Int32
                Dim foundTraces() As cwUDTDEF.clsTrace
                Dim startIndex As Int32
                Dim sigCount As Int32
                foundTraces = SplitTracesByPosition(traces, 0, startIndex)
                Do While foundTraces IsNot Nothing
                    ReDim Preserve foundSignals(count)
                    foundSignals(count) = New SignalInformation(sigName & (count + 1).ToString, 2, -2)
                    foundSignals(count).PinPairs = PinPair.FromUDT(vias, foundTraces, units, padsObject)
                    If foundSignals(count).PinPairs IsNot Nothing Then
                        foundSignals(count).PinPairCount = foundSignals(count).PinPairs.Length
                    End If
                    ' startIndex comes back from the previous split as the index of the first
                    ' unused trace, so each pass resumes there; the loop ends when a call starts
                    ' at traces.Length and returns Nothing.
                    sigCount = startIndex
                    foundTraces = SplitTracesByPosition(traces, sigCount, startIndex)
                    count += 1
                Loop

                Return foundSignals
            End Function

            ''' <summary>
            ''' Writes a header line such as "*SIGNAL* $$$1 2 -2 ;" followed by each pin pair's
            ''' lines; ViaType is not part of the written header.
            ''' </summary>
            Public Overrides Sub ToStream(ByVal IOStr As System.IO.StreamWriter)

                Dim data As String
                data = "*SIGNAL* " & Me.Name & " " & Me.Flag.ToString & " " & Me.Colour.ToString
                data &= " " & ";"

                IOStr.WriteLine(data)
                If PinPairs IsNot Nothing Then
                    For Each pp In PinPairs
                        pp.ToStream(IOStr)
                    Next
                End If

            End Sub

            Public Overrides ReadOnly Property ControlStatementRemark() As String
                Get
                    Return SignalHeaderRemarks
                End Get
            End Property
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
                Return New SignalInformation
            End Function

            ''' <summary>
            ''' Returns an empty instance without reading IOStr; parsing from a stream goes through
            ''' the New(IOStr) constructor instead.
            ''' </summary>
            Public Overrides Function FromStream(ByVal IOStr As System.IO.StreamReader) As iPADSSection
                Return New SignalInformation()
            End Function

            ''' <summary>
            ''' Skips ahead with SeekNextEntry, then peeks at the next line and accepts it as a
            ''' signal record when it has 2 to 6 entries and the first is *SIG* or *SIGNAL* in any
            ''' case. Returns False at end of stream.
            ''' </summary>
            Public Overrides Function CheckData(IOStr As System.IO.StreamReader) As Boolean
                Dim Entries() As String = Nothing
                SeekNextEntry(IOStr, False, Nothing)
                If Not EndOfStream(IOStr) Then Entries = SplitEntries(ReadLineFromStream(IOStr, True))
                If Entries IsNot Nothing AndAlso (Entries.Length > 1 And Entries.Length <= 6) Then
                    Return Entries(0).ToUpper = "*SIG*" Or Entries(0).ToUpper = "*SIGNAL*"
                Else
                    Return False
                End If
            End Function

            Public Sub New()
            End Sub

            Public Sub New(ByVal IOStr As System.IO.StreamReader)

                'gets the next line, skips comments
                Dim Entries() As String = SplitEntries(ReadLineFromStream(IOStr, False))

                ' The entries are the name, then an optional flag, colour and via type. A flag or
                ' colour that fails to parse is left at 0, because Int32.TryParse writes 0 on
                ' failure.
                Me.Name = Entries(1)
                If Entries.Length > 2 Then Int32.TryParse(Entries(2), Me.Flag)
                If Entries.Length > 3 Then Int32.TryParse(Entries(3), Me.Colour)
                If Entries.Length > 4 Then Me.ViaType = Entries(4)

                ' Pin pair lines follow the signal line and are read for as long as
                ' PinPair.CheckData accepts the next one.
                Do While PinPair.CheckData(IOStr)
                    ReDim Preserve Me.PinPairs(PinPairCount)
                    Me.PinPairs(PinPairCount) = New PinPair(IOStr)
                    Me.PinPairCount += 1
                Loop

            End Sub

            ''' <summary>
            ''' Emits this signal's pin pairs into objECAD. AddThermalLayerNumbers first gives each
            ''' pair layers for its thermal segments, which may shorten the pair and return extra
            ''' pieces. Fully routed pairs with layer information are emitted as they are, while
            ''' pairs with unrouted segments are emitted as the pieces AreSegmentsConnected cuts
            ''' them into, on layer faLayerNos(0). The extra pieces from the thermal step follow,
            ''' and every piece is written with 0, 0 as its origin.
            ''' </summary>
            Public Sub ToUDT(objECAD As cwUDTDEF.clsUDTDEF,
                             layers() As cwUDTDEF.clsLayer,
                             originX As Double,
                             originY As Double,
                             vias() As cwUDTDEF.clsVia,
                             ByRef viasOut() As cwUDTDEF.clsVia,
                             ByRef doneViaPositions As ArrayList,
                             filledAreas() As cwUDTDEF.clsFilledArea,
                             faLayerNos() As Int32,
                             netLayer As Layer)
                Dim baseLayerNo As Int32 = 0
                Dim splitPinPairs() As PinPair = Nothing
                Dim thermalPinPairs() As PinPair = Nothing
                Dim connectedPinPairs() As PinPair = Nothing

                If PinPairs IsNot Nothing Then
                    For Each pp In PinPairs
                        ' AddThermalLayerNumbers appends to this array without clearing it, so it
                        ' is reset here for each pin pair; the thermal array is cleared inside
                        ' that method.
                        connectedPinPairs = Nothing
                        pp.AddThermalLayerNumbers(netLayer, thermalPinPairs, connectedPinPairs)
                        If Not pp.HasUnroutedSegments Then
                            If pp.HasLayerInfo(layers) Then
                                pp.ToUDT(objECAD, layers, 0, 0, vias, viasOut, doneViaPositions, 0)

                            Else
                                baseLayerNo += 1

                            End If
                        ElseIf pp.AreSegmentsConnected(filledAreas, splitPinPairs, faLayerNos) Then
                            If splitPinPairs IsNot Nothing Then

                                For Each sp In splitPinPairs
                                    ' faLayerNos(0) is read here and inside AreSegmentsConnected,
                                    ' so faLayerNos needs at least one element whenever
                                    ' filledAreas is given.
                                    sp.ToUDT(objECAD, layers, 0, 0, vias, viasOut, doneViaPositions, faLayerNos(0))
                                Next
                            End If
                        End If
                        If connectedPinPairs IsNot Nothing Then
                            For Each tp In connectedPinPairs
                                tp.ToUDT(objECAD, layers, 0, 0, vias, viasOut, doneViaPositions, 0)
                            Next
                        End If
                        If thermalPinPairs IsNot Nothing Then
                            For Each cp In thermalPinPairs
                                cp.ToUDT(objECAD, layers, 0, 0, vias, viasOut, doneViaPositions, 0)
                            Next
                        End If

                    Next

                End If

            End Sub
            Partial Public Class PinPair
                Public RefDes1 As String
                Public RefDes2 As String
                Public PinNumber1 As String
                Public PinNumber2 As String
                Public ReuseInstanceName1 As String
                Public ReuseInstanceName2 As String
                Public ReuseNetname1 As String
                Public ReuseNetname2 As String
                ''' <summary>
                ''' RouteSegmentCount is set to the length of RouteSegments by FromUDT, by both
                ''' split methods and by CopyNoRouteSegments (as 0).
                ''' </summary>
                Public RouteSegments() As RouteSegment
                Public RouteSegmentCount As Int32
                ''' <summary>
                ''' Set by AddThermalLayerNumbers when a non-thermal segment has no layer;
                ''' SignalInformation.ToUDT then sends the pair through AreSegmentsConnected instead
                ''' of emitting it directly.
                ''' </summary>
                Public HasUnroutedSegments As Boolean

                ''' <summary>
                ''' Copies only the pin and reuse fields. In the copy, RouteSegments is Nothing,
                ''' RouteSegmentCount is 0 and HasUnroutedSegments is False, ready for the caller to
                ''' attach a slice of segments.
                ''' </summary>
                Public Function CopyNoRouteSegments() As PinPair
                    Return New PinPair With {.RefDes1 = RefDes1, .RefDes2 = RefDes2, .PinNumber1 = PinNumber1, .PinNumber2 = PinNumber2,
                                             .ReuseInstanceName1 = ReuseInstanceName1, .ReuseInstanceName2 = ReuseInstanceName2,
                                             .ReuseNetname1 = ReuseNetname1, .ReuseNetname2 = ReuseNetname2}
                End Function

                ''' <summary>
                ''' Gives layers to segments whose LayerNumber is 0: thermal ones receive a layer,
                ''' and any other one marks the pair as having unrouted segments. Runs of
                ''' consecutive thermal segments cut the route, so the segments before a run become
                ''' separate pieces in splitPinPairs, and each thermal segment after the first in a
                ''' run becomes a two-segment pair in thermalPinPairs. Nothing is done when layer is
                ''' Nothing, its Number is 0 or there are no segments.
                ''' </summary>
                Public Sub AddThermalLayerNumbers(layer As Layer,
                                                  ByRef thermalPinPairs() As PinPair,
                                                  ByRef splitPinPairs() As PinPair)
                    Dim baseLayerNo As Int32 = 0
                    Dim thermalLayerNo1 As Int32 = 0
                    Dim thermalLayerNo2 As Int32 = 0
                    Dim thermalPinPair As PinPair
                    Dim thermalPinPairCount As Int32 = 0
                    Dim thermalSegCount As Int32 = 0
                    Dim splitPinPairCount As Int32 = 0
                    Dim previousSeg As RouteSegment = Nothing
                    Dim newSeg As RouteSegment
                    Dim newSegs() As RouteSegment = Nothing
                    Dim newSegCount As Int32 = 0

                    thermalPinPairs = Nothing
                    If RefDes1 = "Q1" And RefDes2 = "U1" Then
                        RefDes2 = RefDes2
                    End If

                    If layer IsNot Nothing Then baseLayerNo = layer.Number

                    If baseLayerNo <> 0 AndAlso RouteSegments IsNot Nothing Then
                        ' The flag is cleared here and set again below for any non-thermal segment
                        ' without a layer, so it reflects only this pass.
                        HasUnroutedSegments = False
                        For Each seg In RouteSegments

                            ' thermalSegCount is the length of the current run of consecutive
                            ' thermal segments, counting this one.
                            If seg.IsThermal() Then
                                thermalSegCount += 1
                            Else
                                thermalSegCount = 0
                            End If

                            If seg.LayerNumber = 0 Then
                                If seg.IsThermal() Then
                                    ' Layers alternate through a thermal run. The first zero-layer
                                    ' thermal segment after a routed one gets the net's base
                                    ' layer, the next gets the last routed layer
                                    ' (thermalLayerNo1), and so on; with a route on layer 1 and a
                                    ' base layer of 3, the run gets 3, 1, 3.
                                    If thermalLayerNo2 <> baseLayerNo Then
                                        seg.LayerNumber = baseLayerNo
                                    Else
                                        seg.LayerNumber = thermalLayerNo1
                                    End If

                                    ' From the second thermal segment of a run onward, a
                                    ' two-segment pair is built: a new segment at this segment's
                                    ' position, with the previous segment's width and layer,
                                    ' followed by this segment, so the layer change at this point
                                    ' gets its own piece.
                                    If thermalSegCount > 1 Then
                                        'need to change the previous sement to the new layer
                                        newSeg = New RouteSegment(New CoOrdinateData(seg.X, seg.Y, seg.Units))
                                        newSeg.Width = previousSeg.Width
                                        newSeg.LayerNumber = previousSeg.LayerNumber
                                        thermalPinPair = CopyNoRouteSegments()
                                        ReDim Preserve thermalPinPair.RouteSegments(1)
                                        thermalPinPair.RouteSegments(0) = newSeg
                                        thermalPinPair.RouteSegments(1) = seg
                                        thermalPinPair.RouteSegmentCount = 2
                                        ReDim Preserve thermalPinPairs(thermalPinPairCount)
                                        thermalPinPairs(thermalPinPairCount) = thermalPinPair
                                        thermalPinPairCount += 1
                                    End If

                                Else
                                    Me.HasUnroutedSegments = True
                                End If
                                thermalLayerNo2 = seg.LayerNumber
                            Else
                                ' A segment with its own layer ends any thermal run and becomes
                                ' the layer that the second segment of the next run falls back to.
                                thermalLayerNo2 = 0
                                thermalLayerNo1 = seg.LayerNumber
                            End If

                            ' On the second thermal segment of a run, the segments gathered so
                            ' far, including the run's first thermal segment, become a split piece
                            ' if there are at least two; a single gathered segment is dropped.
                            ' Gathering then restarts from an empty array.
                            If thermalSegCount = 2 Then
                                If newSegCount > 1 Then
                                    ReDim Preserve splitPinPairs(splitPinPairCount)
                                    splitPinPairs(splitPinPairCount) = CopyNoRouteSegments()
                                    splitPinPairs(splitPinPairCount).RouteSegments = newSegs
                                    splitPinPairs(splitPinPairCount).RouteSegmentCount = newSegCount
                                    splitPinPairCount += 1
                                End If
                                ReDim newSegs(-1)
                                newSegCount = 0
                            End If
                            ' The second and later segments of a thermal run are not gathered,
                            ' since the pairs in thermalPinPairs already carry them.
                            If thermalSegCount <= 1 Then
                                ReDim Preserve newSegs(newSegCount)
                                newSegs(newSegCount) = seg
                                newSegCount += 1
                            End If


                            previousSeg = seg
                        Next

                        ' With no split, the pin pair keeps the gathered segments. Otherwise it
                        ' takes over the first split piece, which is then removed from
                        ' splitPinPairs by shifting the rest down one place.
                        If splitPinPairCount = 0 Then
                            RouteSegments = newSegs
                            RouteSegmentCount = newSegCount
                        Else
                            RouteSegments = splitPinPairs(0).RouteSegments
                            RouteSegmentCount = splitPinPairs(0).RouteSegmentCount
                        End If

                        ' A route of fewer than two segments is cleared, so the pair is left with
                        ' no route.
                        If RouteSegmentCount < 2 Then
                            RouteSegments = Nothing
                            RouteSegmentCount = 0
                        End If

                        If splitPinPairCount > 0 Then
                            ' A single split piece has already become this pin pair's own route,
                            ' so no extra pieces are returned.
                            If splitPinPairCount = 1 Then
                                splitPinPairs = Nothing
                                Exit Sub
                            End If
                            For count = 1 To splitPinPairs.Length - 1
                                splitPinPairs(count - 1) = splitPinPairs(count)
                            Next
                            ReDim Preserve splitPinPairs(splitPinPairCount - 2)
                        End If
                    End If
                End Sub

                ''' <summary>
                ''' Counts the edges of the filled area's extrusions, shifted by its first
                ''' instance's position, that cross line at a point lying on both segments, and
                ''' returns True when that count is odd. For 3 crossings, pts / 2 is 1.5 while CInt
                ''' gives 2, so the result is True; for 2 crossings both sides are 1, so it is
                ''' False.
                ''' </summary>
                Private Function AreSegmentsConnected(line As cwUDTDEF.clsLineSegment, filledArea As cwUDTDEF.clsFilledArea) As Boolean
                    Dim pts As Int32 = 0
                    Dim x As Double = 0
                    Dim y As Double = 0
                    Dim tempLine As cwUDTDEF.clsLineSegment
                    If filledArea IsNot Nothing Then

                        If filledArea.Shape IsNot Nothing Then
                            For Each ex In filledArea.Shape.Extrusions
                                For Each line2 In ex.LineSegments
                                    tempLine = New cwUDTDEF.clsLineSegment
                                    tempLine.x1 = line2.x1 + filledArea.Instances(0).Xpos
                                    tempLine.y1 = line2.y1 + filledArea.Instances(0).Ypos
                                    tempLine.x2 = line2.x2 + filledArea.Instances(0).Xpos
                                    tempLine.y2 = line2.y2 + filledArea.Instances(0).Ypos
                                    If tempLine.GetIntersect(line, x, y) AndAlso (tempLine.IsPointOnLine(x, y) And line.IsPointOnLine(x, y)) Then
                                        pts += 1
                                    End If
                                Next
                            Next
                        End If
                    End If

                    Return CInt(pts / 2) <> pts / 2
                End Function

                ''' <summary>
                ''' Returns True as soon as any filled area crosses the line an odd number of times,
                ''' and False for Nothing or when none do.
                ''' </summary>
                Private Function AreSegmentsConnected(line As cwUDTDEF.clsLineSegment, filledAreas() As cwUDTDEF.clsFilledArea) As Boolean
                    If filledAreas IsNot Nothing Then
                        For Each filledArea In filledAreas
                            If AreSegmentsConnected(line, filledArea) Then Return True
                        Next
                    End If

                    Return False

                End Function

                ''' <summary>
                ''' Cuts the route at each segment with LayerNumber 0, giving that segment layer
                ''' faLayerNos(0) and closing a piece that ends with it; whatever follows the last
                ''' cut becomes a final piece. With segments A and B on layer 1, C on 0, D on layer
                ''' 2 and faLayerNos(0) = 5, the pieces are [A, B, C] with C on 5, and [D, D].
                ''' Returns False when filledAreas is Nothing or when a zero-layer segment is first
                ''' or follows another; pieces and layer changes made before that point stay in
                ''' place.
                ''' </summary>
                Public Function AreSegmentsConnected(filledAreas() As cwUDTDEF.clsFilledArea,
                                                     ByRef splitPairs() As PinPair,
                                                     faLayerNos() As Int32) As Boolean
                    Dim splitCount As Int32 = 0
                    Dim newPinPair As PinPair = Nothing
                    Dim newSegs() As RouteSegment = Nothing
                    Dim newSegCount As Int32 = 0

                    If filledAreas Is Nothing Then
                        Return False
                    Else
                        ' RouteSegments must not be Nothing once filledAreas is given, as it is
                        ' indexed directly.
                        For count As Int32 = 0 To RouteSegments.Length - 1
                            newSegCount += 1
                            ReDim Preserve newSegs(newSegCount - 1)
                            newSegs(newSegCount - 1) = RouteSegments(count)

                            If RouteSegments(count).LayerNumber = 0 Then
                                If count = 0 Then Return False
                                If RouteSegments(count - 1).LayerNumber = 0 Then Return False
                                'is joined to the filled area
                                'add routesegment info to the filled area
                                RouteSegments(count).LayerNumber = faLayerNos(0)
                                newPinPair = CopyNoRouteSegments()
                                newPinPair.RouteSegments = newSegs
                                newPinPair.RouteSegmentCount = newSegCount

                                ReDim Preserve splitPairs(splitCount)
                                splitPairs(splitCount) = newPinPair
                                splitCount += 1
                                newSegs = Nothing
                                newSegCount = 0
                            End If
                        Next
                    End If

                    If newSegs IsNot Nothing Then
                        'There is an unrouted segment of the pin pair at the end of
                        'RouteSegments
                        newPinPair = CopyNoRouteSegments()
                        ' The stub holds the same RouteSegment object in both slots.
                        If newSegCount = 1 Then
                            'creates a route segment from point to itself to
                            'create a stub
                            newSegCount = 2
                            ReDim Preserve newSegs(1)
                            newSegs(1) = newSegs(0)
                        End If
                        newPinPair.RouteSegments = newSegs
                        newPinPair.RouteSegmentCount = newSegCount
                        ReDim Preserve splitPairs(splitCount)
                        splitPairs(splitCount) = newPinPair
                        splitCount += 1
                    End If

                    Return True
                End Function

                ''' <summary>
                ''' Compares only reference designators and pin numbers, ignoring reuse names and
                ''' segments, so in FromUDT traces for the same pins with different reuse data count
                ''' as one pair.
                ''' </summary>
                Public Function IsEqual(pp As PinPair) As Boolean
                    Return PinNumber1 = pp.PinNumber1 And PinNumber2 = pp.PinNumber2 And
                       RefDes1 = pp.RefDes1 And RefDes2 = pp.RefDes2
                End Function

                ''' <summary>
                ''' Reads the pins from a trace name of the form REF.PIN-REF.PIN: "U1.3-R5.2" gives
                ''' U1 pin 3 and R5 pin 2, and "J2-C4" gives J2 and C4, each with pin "1". A name
                ''' with no dash sets only the first pin, and a missing or empty name gives Nothing.
                ''' </summary>
                Private Shared Function FromTrace(trace As cwUDTDEF.clsTrace) As PinPair
                    Dim newPinPair As PinPair = Nothing

                    If trace IsNot Nothing AndAlso trace.Name <> "" Then
                        Dim cName() As String = trace.Name.Split("-".ToCharArray())
                        If cName IsNot Nothing Then
                            newPinPair = New PinPair
                            Dim pinDes() As String = cName(0).Split(".".ToCharArray)
                            newPinPair.RefDes1 = pinDes(0)
                            If pinDes.Length > 1 Then
                                newPinPair.PinNumber1 = pinDes(1)
                            Else
                                newPinPair.PinNumber1 = "1"
                            End If


                            If cName.Length > 1 Then
                                pinDes = cName(1).Split(".".ToCharArray)
                                newPinPair.RefDes2 = pinDes(0)
                                If pinDes.Length > 1 Then
                                    newPinPair.PinNumber2 = pinDes(1)
                                Else
                                    newPinPair.PinNumber2 = "1"
                                End If

                            End If

                        End If

                    End If

                    Return newPinPair
                End Function
                ''' <summary>
                ''' Returns the first via whose position equals (xPos, yPos) once both are rounded
                ''' to DecimalPlaces, so tiny coordinate differences still match; returns Nothing
                ''' when there is none.
                ''' </summary>
                Private Shared Function GetViaFromLocation(vias() As cwUDTDEF.clsVia, xPos As Double, yPos As Double) As cwUDTDEF.clsVia
                    If vias IsNot Nothing Then
                        For Each via In vias
                            If Math.Round(via.Xpos, DecimalPlaces) = Math.Round(xPos, DecimalPlaces) And
                               Math.Round(via.Ypos, DecimalPlaces) = Math.Round(yPos, DecimalPlaces) Then
                                Return via
                            End If
                        Next
                    End If
                    Return Nothing
                End Function
                ''' <summary>
                ''' Walks the traces in order, starting a new pin pair whenever a trace name gives
                ''' different pins, and appends each trace's line segments to the current pair after
                ''' RouteSegment.FromLineSegments converts them onto the layer of the trace's first
                ''' extrusion. The last segment of every finished pair gets LayerNumber 65. A pair
                ''' is not merged with an earlier one when the same pins reappear later.
                ''' </summary>
                Public Shared Function FromUDT(vias() As cwUDTDEF.clsVia,
                                               traces() As cwUDTDEF.clsTrace,
                                               units As UnitsEnum,
                                               padsObject As clsPADS) As PinPair()

                    Dim foundPinPairs() As PinPair = Nothing
                    Dim pinpairCount As Int32 = 0
                    Dim currentPinPair As PinPair = Nothing
                    Dim templatePinPair As PinPair
                    Dim newRouteSegments() As RouteSegment
                    Dim layerNo As Int32
                    Dim via As cwUDTDEF.clsVia

                    If traces IsNot Nothing Then
                        For Each line In traces
                            templatePinPair = FromTrace(line)
                            ' The layer comes from the first extrusion's zMinLayer, mapped to a
                            ' layer number through padsObject.
                            layerNo = padsObject.GetLayerNoFromUDTIndex(line.Shape.Extrusions(0).zMinLayer)
                            If currentPinPair Is Nothing Then
                                ReDim Preserve foundPinPairs(pinpairCount)
                                currentPinPair = templatePinPair
                                foundPinPairs(pinpairCount) = currentPinPair
                                pinpairCount += 1
                            ElseIf Not currentPinPair.IsEqual(templatePinPair) Then
                                'the current pinpair is complete
                                currentPinPair.RouteSegments(currentPinPair.RouteSegments.Length - 1).LayerNumber = 65
                                ReDim Preserve foundPinPairs(pinpairCount)
                                currentPinPair = templatePinPair
                                foundPinPairs(pinpairCount) = currentPinPair
                                pinpairCount += 1
                            End If
                            newRouteSegments = RouteSegment.FromLineSegments(line.Shape.Extrusions(0).LineSegments,
                                                                          layerNo,
                                                                          line.Shape.Extrusions(0).LineWidth,
                                                                          units, 0, 0, UnitsEnum.Metric)
                            If currentPinPair.RouteSegments Is Nothing Then
                                'should be the first trace in the pinpair
                                'will be the startpadname and startpinnumber of the segment
                                currentPinPair.RouteSegments = newRouteSegments
                            Else
                                ' A via at the start of a later trace is recorded on the trace's
                                ' first segment; that segment replaces the previous trace's last
                                ' one, so the via name sits at the shared point.
                                via = GetViaFromLocation(vias, line.Shape.Extrusions(0).LineSegments(0).x1, line.Shape.Extrusions(0).LineSegments(0).y1)
                                If via IsNot Nothing Then
                                    newRouteSegments(0).Vianame = via.Name
                                    'will be the stopPadName and the stopPinnumber
                                End If
                                'is the last trace in the segment
                                ReDim Preserve currentPinPair.RouteSegments(currentPinPair.RouteSegmentCount + newRouteSegments.Length - 2)
                                Array.Copy(newRouteSegments, 0, currentPinPair.RouteSegments, currentPinPair.RouteSegmentCount - 1, newRouteSegments.Length)
                            End If
                            currentPinPair.RouteSegmentCount = currentPinPair.RouteSegments.Length
                        Next
                        ' Marks the end of the last pair, which the loop itself never closes.
                        currentPinPair.RouteSegments(currentPinPair.RouteSegments.Length - 1).LayerNumber = 65
                    End If

                    Return foundPinPairs
                End Function

                ''' <summary>
                ''' Writes the pin line, e.g. "U1.3" plus 27 spaces plus " R5.2" when neither end
                ''' has a reuse instance, then one line per route segment through
                ''' RouteSegment.ToStream. Only the first end is padded, and a reuse net name is
                ''' written only together with its instance name.
                ''' </summary>
                Public Sub ToStream(ByVal IOStr As System.IO.StreamWriter)

                    Dim data As String
                    data = RefDes1 & "." & PinNumber1

                    If ReuseInstanceName1 <> "" Then
                        data &= " .REUSE. " & ReuseInstanceName1
                        If ReuseNetname1 <> "" Then
                            data &= " " & ReuseNetname1
                        End If
                    Else
                        data &= Space(27)
                    End If

                    data &= " " & RefDes2 & "." & PinNumber2

                    If ReuseInstanceName2 <> "" Then
                        data &= " .REUSE. " & ReuseInstanceName2
                        If ReuseNetname2 <> "" Then
                            data &= " " & ReuseNetname2
                        End If
                    End If

                    IOStr.WriteLine(data)

                    'write out the routes
                    If RouteSegments IsNot Nothing Then
                        For Each rt In RouteSegments
                            rt.ToStream(IOStr)
                        Next
                    End If

                End Sub

                ''' <summary>
                ''' Returns the first via with exactly this name, or Nothing.
                ''' </summary>
                Private Function GetViaByName(vias() As cwUDTDEF.clsVia, viaName As String) As cwUDTDEF.clsVia
                    If vias IsNot Nothing Then
                        For Each via In vias
                            If via.Name = viaName Then Return via
                        Next
                    End If
                    Return Nothing
                End Function
                ''' <summary>
                ''' Returns the first boss extrusion whose zMaxLayer equals layerNo, or the first
                ''' boss extrusion of any layer when layerNo is -1. Returns Nothing when there is
                ''' none or shape has no extrusions; shape itself must not be Nothing.
                ''' </summary>
                Private Function GetBossExtrudeByLayerNo(shape As cwUDTDEF.clsBaseGeometry, layerNo As Int32) As cwUDTDEF.clsExtrusion
                    If shape.Extrusions IsNot Nothing Then
                        For Each ex In shape.Extrusions
                            If ex.ExtrudeType = cwUDTDEF.clsExtrusion.enmExtrudeType.enmExtrudeBoss AndAlso (layerNo = -1 Or ex.zMaxLayer = layerNo) Then
                                Return ex
                            End If
                        Next
                    End If
                    Return Nothing
                End Function
            End Class
        End Class
    End Class

End Class
