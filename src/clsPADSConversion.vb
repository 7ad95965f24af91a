' Converts between this object's parsed PADS data (Lines, Text, SystemParams and the part-type and
' parts-list entries) and the neutral clsECADRevisions/clsUDTDEF model, in both directions. ToUDT
' drives the import path. It resets BoardExtremes, zeroes the SystemParams origin and fills the
' revision's metadata, then calls the board, keepout, parts, copper pour, trace and text
' converters in a fixed order, ending with ClearUnusedComponents. The FromUDT methods go the other
' way, adding keepout lines, text and part entries back onto this object. They rename duplicate
' part numbers, decal names and reference designators through one counting helper and log each
' rename as a warning. Positions sent into the UDT are offset by the SystemParams origin plus the
' item's own origin minus GetBoardOrigin, and sizes are converted to metric.
Option Explicit On
Option Strict On
Imports cwOPTDEF
Imports cwUDTDEF.clsECADRevisions
Imports cwUDTDEF.clsExtrusion


Partial Public Class clsPADS
    Inherits clsPADSBase

    ''' <summary>
    ''' Builds a new revision and fills it step by step. Any exception in the sequence is shown in a
    ''' message box and the revision is still returned, so the caller receives whatever was filled
    ''' before the failure and gets no error value.
    ''' </summary>
    Public Function ToUDT(ByVal Filename As String, ByVal GetExtremes As Boolean, ByVal swapName As Boolean) As cwUDTDEF.clsECADRevisions
        Dim rev As New clsECADRevisions

        Try

            rev.ECADLibraryFilePath = ""

            ' Now.ToString formats with the current culture, so the stored creation date text
            ' depends on the machine's regional settings.
            rev.objECAD.CreationDate = Now.ToString

            rev.SourceFormat = eSourceFormat.ePADS

            '' BoardExtremes is set in ToUDTBoard
            Erase BoardExtremes
            ' Erasing and then re-dimensioning gives a fresh two-element array (indices 0 and 1).
            ' Values from an earlier conversion on the same object therefore cannot carry into
            ' this one.
            ReDim BoardExtremes(1)

            If Me.SystemParams Is Nothing Then
                ' A default object is created here so that the origin assignments below do not
                ' fail when no parameters were read from the file.
                Me.SystemParams = New SystemParameters ''Note - SystemParams used to be obtained from Extremes method. This has been replaced and SystemParams should now always have been populated
            End If

            ''In new version of PADS, SystemParams is only present when SetupAndUnits defined. And BOARD_OUTLINE called on output - 17/6/17
            ''Manually set origin in SystemParams
            Me.SystemParams.Origin.X = 0
            ' With the origin forced to zero, the later offset sums (SystemParams origin + item
            ' origin − board origin) reduce to item origin minus board origin. For example, a line
            ' origin X of 100 and a board origin X of 40 give 60.
            Me.SystemParams.Origin.Y = 0

            ' JobName is read in its own Try with an empty Catch. A failure here leaves BoardName
            ' unset but does not abort the rest of the conversion.
            Try
                rev.BoardName = Me.SystemParams.JobName
            Catch ex As Exception

            End Try

            rev.FileType = "BOARD_FILE"

            ' Header is optional. When it is Nothing, the application name and version stay unset,
            ' while the vendor, units and file type are still filled.
            If Not Header Is Nothing Then
                rev.SourceAppName = Header.Product
                rev.SourceAppVersion = Header.Version
            End If
            rev.SourceAppVendor = "PADS"
            rev.Units = IDFUnits.eIDF_UU

            ' The later steps all index objECAD.Boards(0) and objECAD.Layers, so they rely on the
            ' board data being present by then. Keep this call ahead of them.
            ToUDTBoard(rev)

            ' Layer bounds are adjusted only when the project option is enabled and more than one
            ' layer exists. A single-layer result is left untouched.
            If clsOptions.Instance.UseNewIDX3Project Then
                If rev.objECAD.Layers.Count > 1 Then
                    ''Adjust Bounds
                    AdjustLayerBounds(rev)
                End If
            End If

            ToUDTKeepout(rev.objECAD)

            ToUDTParts(rev.objECAD, GetExtremes, swapName)

            ToUDTCopperPours(rev.objECAD)

            ToUDTTraces(rev.objECAD)

            ToUDTText(rev.objECAD)

            ' This runs last so that it sees every component, keepout, pour, trace and note added
            ' by the preceding steps.
            ClearUnusedComponents(rev.objECAD)

        Catch ex As Exception
            MsgBox(ex.ToString)
        End Try

        Return rev

    End Function

    ''' <summary>
    ''' Maps a UDT entity name and one extrusion to a PADS piece-type string. For "BOARD", a circle
    ''' as the first segment gives CIRCLE; otherwise a Board_Type extrusion gives CLOSED and
    ''' anything else gives BRDCLS. For "KEEPOUT", a closed non-circular profile gives KPTCLS and
    ''' every other case gives KPTCIR, open profiles included. All other names give CIRCLE, CLOSED
    ''' or OPEN.
    ''' </summary>
    Public Shared Function GetPieceTypeName(ByVal udtname As String, ByVal extrusion As cwUDTDEF.clsExtrusion) As String

        ''Returns a PieceTypeName. This is the reverse of PieceData.GetUDTRestrictions()

        Select Case udtname
            Case "BOARD" ''BOARD
                ' AndAlso skips the index when LineSegments is Nothing. A non-Nothing array must
                ' still hold at least one segment, or reading element 0 throws.
                If Not extrusion.LineSegments Is Nothing AndAlso extrusion.LineSegments(0).segType = cwUDTDEF.clsLineSegment.enumsegType.seg_circle Then
                    Return "CIRCLE"
                Else
                    If extrusion.ExtrudeType = enmExtrudeType.Board_Type Then
                        Return "CLOSED"
                    Else
                        Return "BRDCLS"
                    End If
                End If

            Case "KEEPOUT" ''KEEPOUT
                ' This branch reads LineSegments(0) directly, and And evaluates both sides. A
                ' keepout extrusion therefore needs at least one segment. Example: a closed
                ' polygon gives KPTCLS, while an open polyline falls through to KPTCIR.
                If extrusion.ClosedProfile And Not extrusion.LineSegments(0).segType = cwUDTDEF.clsLineSegment.enumsegType.seg_circle Then
                    Return "KPTCLS"
                Else
                    Return "KPTCIR"
                End If

            ' Every other entity name is classified only by its first segment and ClosedProfile;
            ' ExtrudeType is not consulted.
            Case Else
                If Not extrusion.LineSegments Is Nothing AndAlso extrusion.LineSegments(0).segType = cwUDTDEF.clsLineSegment.enumsegType.seg_circle Then
                    Return "CIRCLE"
                Else
                    If extrusion.ClosedProfile Then
                        Return "CLOSED"
                    Else
                        Return "OPEN"
                    End If
                End If
        End Select
    End Function

    ''' <summary>
    ''' Copies the component, via, trace and test-point keepouts of Boards(0) into KEEPOUT lines,
    ''' using four identical blocks in that order. An unfiltered keepout whose name has no line yet
    ''' creates one, with a piece per instance. A later keepout with the same name only adds its
    ''' restriction to the existing pieces. The result counts new lines, not pieces. Example: a
    ''' component keepout "K1" followed by a via keepout "K1" gives one line whose pieces carry both
    ''' restrictions, and the method returns 1.
    ''' </summary>
    Public Function FromUDTKeepout(ByVal objECAD As cwUDTDEF.clsUDTDEF, ByVal Units As UnitsEnum) As Integer

        ' Lines is created lazily, so this works on an empty object and otherwise appends to lines
        ' already parsed.
        If Lines Is Nothing Then
            Lines = New LineDataCollection
        End If

        Dim keepoutCount As Integer
        Dim restriction As String

        If objECAD.Boards(0).CompKeepOuts IsNot Nothing Then
            For Each keepout As cwUDTDEF.clsKeepout In objECAD.Boards(0).CompKeepOuts
                If Not keepout.IsFilteredOut Then
                    ' The lookup is by name only. Because of that, keepouts of different types
                    ' that share a name merge into a single line instead of producing duplicates.
                    Dim keepoutLine As LineData = Lines.FindByName(keepout.Name)
                    If keepoutLine Is Nothing Then
                        keepoutLine = New LineData(keepout.Name, "KEEPOUT", "0", "0", "0", "", "", "")
                        If keepout.Instances IsNot Nothing Then
                            For Each instance As cwUDTDEF.clsInstance In keepout.Instances
                                Dim level As Integer
                                If instance.OnTop Then
                                    level = 1
                                Else
                                    level = 2
                                End If
                                ' Each piece is built from the first extrusion of the shape,
                                ' placed at the instance position. Its level is 1 for a top
                                ' instance and 2 for a bottom instance.
                                keepoutLine.AddPieces(PieceData.FromUDT(GetPieceTypeName("KEEPOUT", keepout.Shape.Extrusions(0)), keepout, Units, instance.Xpos, instance.Ypos, level))
                            Next
                        End If
                        Lines.Add(keepoutLine)
                        ' The count rises only when a new line is created; merges into an existing
                        ' line are not counted.
                        keepoutCount += 1
                    ElseIf keepoutLine.Pieces IsNot Nothing Then
                        For Each piece As PieceData In keepoutLine.Pieces
                            ' Restrictions are kept as one concatenated string with no separator.
                            ' The Contains test stops the same restriction from being appended
                            ' twice. Example: an empty value becomes r1, and a later r2 makes it
                            ' r1r2.
                            restriction = piece.RestrictionFromKeepoutType(keepout.Type)
                            If piece.Restrictions = "" Then
                                piece.Restrictions = restriction
                            ElseIf Not piece.Restrictions.Contains(restriction) Then
                                piece.Restrictions &= restriction
                            End If
                        Next
                    End If
                End If
            Next
        End If

        ' This repeats the component-keepout steps for via keepouts. Because the blocks run in
        ' this order, a shared name keeps the shape and instances of whichever keepout was met
        ' first.
        If objECAD.Boards(0).ViaKeepOuts IsNot Nothing Then
            For Each keepout As cwUDTDEF.clsKeepout In objECAD.Boards(0).ViaKeepOuts
                If Not keepout.IsFilteredOut Then
                    Dim keepoutLine As LineData = Lines.FindByName(keepout.Name)
                    If keepoutLine Is Nothing Then
                        keepoutLine = New LineData(keepout.Name, "KEEPOUT", "0", "0", "0", "", "", "")
                        If keepout.Instances IsNot Nothing Then
                            For Each instance As cwUDTDEF.clsInstance In keepout.Instances
                                Dim level As Integer
                                If instance.OnTop Then
                                    level = 1
                                Else
                                    level = 2
                                End If
                                keepoutLine.AddPieces(PieceData.FromUDT(GetPieceTypeName("KEEPOUT", keepout.Shape.Extrusions(0)), keepout, Units, instance.Xpos, instance.Ypos, level))
                            Next
                        End If
                        Lines.Add(keepoutLine)
                        keepoutCount += 1
                    ElseIf keepoutLine.Pieces IsNot Nothing Then
                        For Each piece As PieceData In keepoutLine.Pieces
                            restriction = piece.RestrictionFromKeepoutType(keepout.Type)
                            If piece.Restrictions = "" Then
                                piece.Restrictions = restriction
                            ElseIf Not piece.Restrictions.Contains(restriction) Then
                                piece.Restrictions &= restriction
                            End If
                        Next
                    End If
                End If
            Next
        End If

        ' These are the same steps for trace keepouts. A name already created by a component or
        ' via keepout only gains the trace restriction here.
        If objECAD.Boards(0).TraceKeepOuts IsNot Nothing Then
            For Each keepout As cwUDTDEF.clsKeepout In objECAD.Boards(0).TraceKeepOuts
                If Not keepout.IsFilteredOut Then
                    Dim keepoutLine As LineData = Lines.FindByName(keepout.Name)
                    If keepoutLine Is Nothing Then
                        keepoutLine = New LineData(keepout.Name, "KEEPOUT", "0", "0", "0", "", "", "")
                        If keepout.Instances IsNot Nothing Then
                            For Each instance As cwUDTDEF.clsInstance In keepout.Instances
                                Dim level As Integer
                                If instance.OnTop Then
                                    level = 1
                                Else
                                    level = 2
                                End If
                                keepoutLine.AddPieces(PieceData.FromUDT(GetPieceTypeName("KEEPOUT", keepout.Shape.Extrusions(0)), keepout, Units, instance.Xpos, instance.Ypos, level))
                            Next
                        End If
                        Lines.Add(keepoutLine)
                        keepoutCount += 1
                    ElseIf keepoutLine.Pieces IsNot Nothing Then
                        For Each piece As PieceData In keepoutLine.Pieces
                            restriction = piece.RestrictionFromKeepoutType(keepout.Type)
                            If piece.Restrictions = "" Then
                                piece.Restrictions = restriction
                            ElseIf Not piece.Restrictions.Contains(restriction) Then
                                piece.Restrictions &= restriction
                            End If
                        Next
                    End If
                End If
            Next
        End If

        ' These are the same steps for test-point keepouts, the last of the four kinds processed.
        If objECAD.Boards(0).TestPKeepOuts IsNot Nothing Then
            For Each keepout As cwUDTDEF.clsKeepout In objECAD.Boards(0).TestPKeepOuts
                If Not keepout.IsFilteredOut Then
                    Dim keepoutLine As LineData = Lines.FindByName(keepout.Name)
                    If keepoutLine Is Nothing Then
                        keepoutLine = New LineData(keepout.Name, "KEEPOUT", "0", "0", "0", "", "", "")
                        If keepout.Instances IsNot Nothing Then
                            For Each instance As cwUDTDEF.clsInstance In keepout.Instances
                                Dim level As Integer
                                If instance.OnTop Then
                                    level = 1
                                Else
                                    level = 2
                                End If
                                keepoutLine.AddPieces(PieceData.FromUDT(GetPieceTypeName("KEEPOUT", keepout.Shape.Extrusions(0)), keepout, Units, instance.Xpos, instance.Ypos, level))
                            Next
                        End If
                        Lines.Add(keepoutLine)
                        keepoutCount += 1
                    ElseIf keepoutLine.Pieces IsNot Nothing Then
                        For Each piece As PieceData In keepoutLine.Pieces
                            restriction = piece.RestrictionFromKeepoutType(keepout.Type)
                            If piece.Restrictions = "" Then
                                piece.Restrictions = restriction
                            ElseIf Not piece.Restrictions.Contains(restriction) Then
                                piece.Restrictions &= restriction
                            End If
                        Next
                    End If
                End If
            Next
        End If

        Return keepoutCount

    End Function

    ''' <summary>
    ''' Turns each KPTCIR or KPTCLS piece of the KEEPOUT lines into UDT keepouts on Boards(0), one
    ''' for every defined restriction the piece carries; other piece types are ignored. Example: a
    ''' KPTCLS piece with two restrictions yields two keepouts with the same name and geometry. The
    ''' returned count is the number of keepouts created.
    ''' </summary>
    Private Function ToUDTKeepout(ByVal objECAD As cwUDTDEF.clsUDTDEF) As Integer

        Dim keepoutCount As Integer

        If Lines Is Nothing Then Return 0

        ' No lines, a Nothing result or an empty result each return 0 before Boards(0) or Layers
        ' is touched.
        Dim Keepouts As LineDataCollection = Lines.GetByType(LineDataCollection.LineDataTypeEnum.KEEPOUT)

        If Keepouts Is Nothing Then Return 0

        If Keepouts.Count = 0 Then Return 0

        Dim Instance As cwUDTDEF.clsInstance

        For Each LineData As LineData In Keepouts
            For Each piece As PieceData In LineData.Pieces
                Dim restrictions() As cwUDTDEF.clsBaseComponent.ComponentType
                Dim udt As cwUDTDEF.clsBaseComponent

                Select Case piece.PieceType
                    Case "KPTCIR"
                        restrictions = piece.GetUDTRestrictions()
                        ' GoTo next1 jumps to the label just before the inner Next, which acts as
                        ' a Continue For on the piece loop.
                        If restrictions Is Nothing Then GoTo next1
                        For Each restriction As cwUDTDEF.clsBaseComponent.ComponentType In restrictions
                            If restriction <> cwUDTDEF.clsBaseComponent.ComponentType.eComponentNotDefined Then
                                udt = objECAD.Boards(0).AddKeepout(restriction)
                                udt.Name = LineData.Name
                                Instance = udt.AddInstance
                                ' A level of 0 is treated as top. Any other level is top unless
                                ' IsBottom reports it as a bottom layer.
                                If piece.Level <> 0 Then
                                    Instance.OnTop = Not IsBottom(objECAD.Layers, piece.Level)
                                Else
                                    Instance.OnTop = True
                                End If

                                ' The counter is shared by both piece types and gives the
                                ' extrusion names their numbers. Example: a circular piece and
                                ' then a polygon piece give "Circular Keepout 1" and "Polygon
                                ' Keepout 2".
                                keepoutCount += 1

                                Dim extrusion As cwUDTDEF.clsExtrusion
                                extrusion = udt.Shape.AddExtrusion
                                extrusion.Name = "Circular Keepout " & keepoutCount
                                ' Top keepouts use offset z definitions and bottom keepouts use
                                ' layer definitions. In both cases the min and max layer come from
                                ' the piece level, and the max offset is the piece WidthHeight
                                ' converted from the object's units to metric.
                                If Instance.OnTop Then
                                    extrusion.zMinDef = cwUDTDEF.clsExtrusion.enmZdefinition.zOffset
                                    extrusion.zMaxDef = cwUDTDEF.clsExtrusion.enmZdefinition.zOffset
                                Else
                                    extrusion.zMinDef = cwUDTDEF.clsExtrusion.enmZdefinition.zLayer
                                    extrusion.zMaxDef = cwUDTDEF.clsExtrusion.enmZdefinition.zLayer
                                End If
                                extrusion.zMinLayer = GetLayerIndex(objECAD.Layers, piece.Level)
                                extrusion.zMaxLayer = GetLayerIndex(objECAD.Layers, piece.Level)
                                extrusion.zMaxOffset = ConvertUnits(piece.WidthHeight, Me.Units, UnitsEnum.Metric)

                                ' The offset is the SystemParams origin plus the line origin minus
                                ' the board origin. With the origin zeroed in ToUDT, a line origin
                                ' of (100, 50) and a board origin of (40, 10) give (60, 40).
                                piece.ToUDT(extrusion, SystemParams.Origin.X + LineData.Origin.X - GetBoardOrigin().X, SystemParams.Origin.Y + LineData.Origin.Y - GetBoardOrigin().Y, Nothing, False)

                            End If
                        Next
                    Case "KPTCLS"
                        restrictions = piece.GetUDTRestrictions()

                        If restrictions Is Nothing Then GoTo next1

                        For Each restriction As cwUDTDEF.clsBaseComponent.ComponentType In restrictions
                            If restriction <> cwUDTDEF.clsBaseComponent.ComponentType.eComponentNotDefined Then
                                ''Create New keepout
                                keepoutCount += 1

                                udt = objECAD.Boards(0).AddKeepout(restriction)
                                udt.Name = LineData.Name
                                Instance = udt.AddInstance
                                If piece.Level <> 0 Then
                                    Instance.OnTop = Not IsBottom(objECAD.Layers, piece.Level)
                                Else
                                    Instance.OnTop = True
                                End If

                                Dim extrusion As cwUDTDEF.clsExtrusion
                                extrusion = udt.Shape.AddExtrusion
                                extrusion.Name = "Polygon Keepout " & keepoutCount
                                If Instance.OnTop Then
                                    extrusion.zMinDef = cwUDTDEF.clsExtrusion.enmZdefinition.zOffset
                                    extrusion.zMaxDef = cwUDTDEF.clsExtrusion.enmZdefinition.zOffset
                                Else
                                    extrusion.zMinDef = cwUDTDEF.clsExtrusion.enmZdefinition.zLayer
                                    extrusion.zMaxDef = cwUDTDEF.clsExtrusion.enmZdefinition.zLayer
                                End If
                                extrusion.zMinLayer = GetLayerIndex(objECAD.Layers, piece.Level)
                                extrusion.zMaxLayer = GetLayerIndex(objECAD.Layers, piece.Level)
                                extrusion.zMaxOffset = ConvertUnits(piece.WidthHeight, Me.Units, UnitsEnum.Metric)
                                ' Only polygon keepouts set ExtrudeType to Board_Type; circular
                                ' keepouts keep whatever the new extrusion starts with.
                                extrusion.ExtrudeType = cwUDTDEF.clsExtrusion.enmExtrudeType.Board_Type

                                piece.ToUDT(extrusion, SystemParams.Origin.X + LineData.Origin.X - GetBoardOrigin().X, SystemParams.Origin.Y + LineData.Origin.Y - GetBoardOrigin().Y, Nothing, False)

                            End If
                        Next
                End Select
next1:
            Next
        Next

        Return keepoutCount

    End Function

    Private Sub ToUDTPlatedHoles(ByVal objECAD As cwUDTDEF.clsUDTDEF)
    End Sub

    ''' <summary>
    ''' Replaces the whole Text array with the notes of Boards(0), using zero offsets. When the
    ''' board has no notes, the existing Text is left untouched rather than cleared.
    ''' </summary>
    Public Sub FromUDTText(ByVal objECAD As cwUDTDEF.clsUDTDEF, ByVal Units As UnitsEnum)
        If objECAD.Boards(0).Notes Is Nothing Then Exit Sub

        Text = TextData.FromUDT(objECAD.Boards(0).Notes, Units, 0, 0)

    End Sub

    ''' <summary>
    ''' Adds one note to Boards(0) for each TextData, placing it with the same origin arithmetic
    ''' used for keepouts. Height and width are converted from the object's units to metric, and
    ''' rotation is copied as is.
    ''' </summary>
    Private Sub ToUDTText(ByVal objECAD As cwUDTDEF.clsUDTDEF)

        Dim pTexts() As TextData = Text
        If pTexts Is Nothing Then Exit Sub

        Dim note As cwUDTDEF.clsNote

        For Each text_ As TextData In pTexts

            note = objECAD.Boards(0).AddNote
            ' The text origin, the system origin and the board origin are each converted to metric
            ' before they are combined, so the sum is correct even when they were stored in
            ' different units.
            note.Xpos = text_.Origin.ConvertUnits(UnitsEnum.Metric).X + SystemParams.Origin.ConvertUnits(UnitsEnum.Metric).X - GetBoardOrigin.ConvertUnits(UnitsEnum.Metric).X
            note.Ypos = text_.Origin.ConvertUnits(UnitsEnum.Metric).Y + SystemParams.Origin.ConvertUnits(UnitsEnum.Metric).Y - GetBoardOrigin.ConvertUnits(UnitsEnum.Metric).Y
            note.Rotation = text_.Orientation
            note.Height = ConvertUnits(text_.Height, Units, UnitsEnum.Metric)
            note.Length = ConvertUnits(text_.Width, Units, UnitsEnum.Metric)
            ' The font is set only when FontStyle is non-empty, with FontFace appended after a
            ' space. Example: "Regular" and "Arial" give "Regular Arial". An empty style leaves
            ' the font unset even if a face is given.
            If text_.FontStyle <> "" Then
                note.Font = text_.FontStyle
                If text_.FontFace <> "" Then
                    note.Font &= " " & text_.FontFace
                End If

            End If
            note.Text = text_.TextString
        Next

    End Sub

    ''' <summary>
    ''' Combines the four extreme points of each piece into a five-point closed outline. Index 0
    ''' keeps the least X and greatest Y, index 1 the greatest X and Y, index 2 the greatest X and
    ''' least Y, and index 3 the least X and Y; each coordinate is compared independently. Example:
    ''' pieces spanning X 0..10 and 5..20 give X 0 at index 0 and X 20 at index 1. Pieces must not
    ''' be Nothing. If every piece returns Nothing, all entries stay Nothing.
    ''' </summary>
    Private Function GetExtremePoints(ByVal Pieces As PieceData()) As CoOrdinateData()

        Dim I As Integer
        Dim minmax() As CoOrdinateData = New CoOrdinateData(4) {}
        Dim bfirst As Boolean = True
        Dim pts() As CoOrdinateData

        For Each piece As PieceData In Pieces
            pts = piece.GetExtremes()

            If pts Is Nothing Then
                Continue For
            End If

            If bfirst Then
                For I = 0 To 3
                    ' The first piece's points are copied into new objects, so the later min/max
                    ' updates never change that piece's own points.
                    minmax(I) = New CoOrdinateData(pts(I).X, pts(I).Y, pts(I).Units)
                Next
                bfirst = False
            Else
                If pts(0).X < minmax(0).X Then minmax(0).X = pts(0).X
                If pts(0).Y > minmax(0).Y Then minmax(0).Y = pts(0).Y
                If pts(1).X > minmax(1).X Then minmax(1).X = pts(1).X
                If pts(1).Y > minmax(1).Y Then minmax(1).Y = pts(1).Y
                If pts(2).X > minmax(2).X Then minmax(2).X = pts(2).X
                If pts(2).Y < minmax(2).Y Then minmax(2).Y = pts(2).Y
                If pts(3).X < minmax(3).X Then minmax(3).X = pts(3).X
                If pts(3).Y < minmax(3).Y Then minmax(3).Y = pts(3).Y
            End If
        Next

        ' Repeating the first corner at index 4 closes the outline.
        minmax(4) = minmax(0)

        Return minmax

    End Function

    ''' <summary>
    ''' DonePartNumbers maps each name to the number of repeats seen so far. The first occurrence is
    ''' stored with 0, returned unchanged and marked unique. Each repeat raises the count and
    ''' returns name_count marked not unique. Example: "R1", "R1", "R1" give "R1", "R1_1", "R1_2".
    ''' An empty name is returned as is, and IsUnique keeps whatever value the caller passed in.
    ''' </summary>
    Private Function GetUniquePartNumber(ByVal partNumber As String, ByRef DonePartNumbers As Hashtable, ByRef IsUnique As Boolean) As String
        Dim value As Integer

        If partNumber = "" Then Return partNumber

        If DonePartNumbers.ContainsKey(partNumber) Then
            value = CInt(DonePartNumbers.Item(partNumber))
            value += 1
            DonePartNumbers.Item(partNumber) = value
            partNumber &= ("_" & value.ToString)
            IsUnique = False
            Return partNumber
        Else
            ' value is still 0 here because it was never assigned, so the first occurrence records
            ' zero repeats.
            DonePartNumbers.Add(partNumber, value)
            IsUnique = True
            Return partNumber
        End If

    End Function


    ''' <summary>
    ''' First pass, over the components of Boards(0): duplicate part numbers and decal names are
    ''' renamed in place on the source components, filtered ones included. Each unfiltered component
    ''' then becomes a PartTypeItem. Each of its instances gets a unique reference designator and a
    ''' format check, and becomes a PartsList entry linked to that type. Second pass: holes returned
    ''' for every board become their own part types, with generated HOLE designators. Each rename is
    ''' recorded as a warning exception.
    ''' </summary>
    Private Sub FromUDTParts(ByVal objECAD As cwUDTDEF.clsUDTDEF, ByVal Units As UnitsEnum, ByVal SwapName As Boolean, ByVal PADS As clsPADS)

        '' NOTE: ECADExport applied to Board components first, then Layer components...
        Dim itempCount As Integer

        ' The hashtables are created on the first component and sized to the component count. The
        ' designator table is shared by every component, so designators are made unique across the
        ' whole board.
        Dim DoneParts As Hashtable = Nothing
        Dim DoneDecals As Hashtable = Nothing
        Dim RefDessList As Hashtable = Nothing
        Dim isUnique As Boolean
        Dim partNumber As String, decal As String, refDes As String
        If objECAD.Boards(0).Components IsNot Nothing Then
            For Each component As cwUDTDEF.clsComponent In objECAD.Boards(0).Components
                If DoneParts Is Nothing Then
                    DoneParts = New Hashtable(objECAD.Boards(0).Components.Length)
                    DoneDecals = New Hashtable(objECAD.Boards(0).Components.Length)
                End If

                partNumber = component.PartNumber
                decal = component.Name
                ' Renaming happens before the filter check, so filtered-out components still claim
                ' their names and can cause later duplicates to be renamed.
                component.PartNumber = GetUniquePartNumber(component.PartNumber, DoneParts, isUnique)

                If isUnique = False Then
                    AddException(New PADSParseException(New Exception("Part number '" & partNumber & "' not unique. Renamed to '" & component.PartNumber & "'"), PADSParseException.PADSExceptionTypeEnum.PartNumberNotUnique, PADSParseException.PADSExceptionLevelEnum.padsWarning, "Part number '" & partNumber & "' not unique. Renamed to '" & component.PartNumber & "'", 1121, partNumber, component.PartNumber))
                End If

                component.Name = GetUniquePartNumber(component.Name, DoneDecals, isUnique)

                If isUnique = False Then
                    AddException(New PADSParseException(New Exception("Decal name '" & decal & "' not unique. Renamed to '" & component.Name & "'"), PADSParseException.PADSExceptionTypeEnum.DecalNameNotUnique, PADSParseException.PADSExceptionLevelEnum.padsWarning, "Decal name '" & decal & "' not unique. Renamed to '" & component.Name & "'", 1128, decal, component.Name))
                End If

                If Not component.IsFilteredOut Then
                    Try

                        Dim itemType As PartTypeItem = PartTypeItem.FromUDT(component, Me, objECAD.Boards(0), Units, SwapName, 0, 0)
                        ' A component for which no part type can be built is skipped entirely,
                        ' with no parts-list entries.
                        If itemType Is Nothing Then Continue For

                        itempCount += 1

                        If component.Instances IsNot Nothing Then

                            If RefDessList Is Nothing Then
                                RefDessList = New Hashtable(objECAD.Boards(0).Components.Length)
                            End If
                            For Each instance As cwUDTDEF.clsInstance In component.Instances
                                refDes = instance.RefDes
                                instance.RefDes = GetUniquePartNumber(instance.RefDes, RefDessList, isUnique)
                                If isUnique = False Then

                                    AddException(New PADSParseException(New Exception("Reference designator '" & refDes & "' not unique. Renamed to '" & instance.RefDes & "'"), PADSParseException.PADSExceptionTypeEnum.ReferenceDesignatorNotUnique, PADSParseException.PADSExceptionLevelEnum.padsWarning, "Reference designator '" & refDes & "' not unique. Renamed to '" & instance.RefDes & "'", 1149, refDes, instance.RefDes))

                                End If

                                ' The format check runs on the possibly renamed designator, while
                                ' the warning text reports the original one.
                                If Not CheckReferenceDesignatorName(instance.RefDes) Then

                                    AddException(New PADSParseException(New Exception("Reference designator '" & refDes & "' not in correct format."), PADSParseException.PADSExceptionTypeEnum.ReferenceDesignatorNameError, PADSParseException.PADSExceptionLevelEnum.padsWarning, "Reference designator '" & refDes & "' not in correct format.", 1154, refDes, ""))

                                End If

                                Dim pEntry As PartsList = PartsList.FromUDT(instance, itemType, Units, PADS)

                                ' The entry is attached both to its part type and to this object's
                                ' overall parts list, and the type itself is added only after all
                                ' of its entries.
                                itemType.AddPartsListItem(pEntry)

                                AddPartsListEntry(pEntry)

                            Next

                        End If

                        AddPartTypeEntry(itemType)

                    Catch ex As Exception
                        ' An exception stops only the current component; it is shown in a message
                        ' box and the loop moves on to the next component.
                        MsgBox(ex.ToString)
                    End Try
                End If
            Next
        End If

        Dim holeCount As Integer
        ' The designators are gathered from Boards(0) only, but the same list is passed with an
        ' empty part number when querying the holes of every board.
        Dim vrefdess() As String = objECAD.Boards(0).GetAllRefDesignators
        For Each board As cwUDTDEF.clsBoard In objECAD.Boards
            Dim holes() As cwUDTDEF.clsHole = board.GetHolesFromPartNumber("", vrefdess)
            If holes IsNot Nothing Then
                For Each hole As cwUDTDEF.clsHole In holes
                    If Not hole.IsFilteredOut Then

                        Dim itemType As PartTypeItem = PartTypeItem.FromUDT(hole, Me, objECAD.Boards(0), Units, SwapName, 0, 0)

                        ' Hole positions go from metric into the target units, the reverse of the
                        ' conversions done on the ToUDT path.
                        Dim xpos As Double = ConvertUnits(hole.Xpos, UnitsEnum.Metric, Units)
                        Dim ypos As Double = ConvertUnits(hole.Ypos, UnitsEnum.Metric, Units)

                        Dim listItem As New PartsList(itemType.DecalName, xpos, ypos, Units)
                        listItem.PartTypeName = itemType.PartTypeName
                        listItem.PartType = itemType
                        ' holeCount rises only for unfiltered holes, so the names run HOLE0, HOLE1
                        ' and so on without gaps across all boards. They do not pass through the
                        ' uniqueness helper.
                        listItem.RefDesignator = "HOLE" & holeCount.ToString
                        itemType.AddPartsListItem(listItem)

                        AddPartsListEntry(listItem)

                        AddPartTypeEntry(itemType)

                        holeCount += 1
                    End If
                Next
            End If
        Next

    End Sub

    ''' <summary>
    ''' Orders the segment's endpoints on each axis into a min corner and a max corner, writing both
    ''' through ByRef. Example: (5, 2)–(1, 8) gives min (1, 2) and max (5, 8). When the values are
    ''' equal, both corners take the same value.
    ''' </summary>
    Private Sub GetMinMax(ByRef minPoint As Point, ByRef maxPoint As Point, ByVal seg As cwUDTDEF.clsLineSegment)

        If seg.x1 <= seg.x2 Then
            minPoint.X = seg.x1
            maxPoint.X = seg.x2
        Else
            minPoint.X = seg.x2
            maxPoint.X = seg.x1
        End If
        If seg.y1 <= seg.y2 Then
            minPoint.Y = seg.y1
            maxPoint.Y = seg.y2
        Else
            minPoint.Y = seg.y2
            maxPoint.Y = seg.y1
        End If
    End Sub

End Class
