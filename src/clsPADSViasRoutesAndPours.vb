' Computes the lower-left extent of keepouts, notes and components and the board's bounding box,
' and converts vias, traces and copper pours between this class and the cwUDTDEF model. The board
' box is cached in BoardExtremes after the first call to GetBoardExtremePoints, and IsOnBoard
' reads that cache. ToUDTTraces first calls ToUDTVias, which builds board vias and then detaches
' them from the board. The detached vias and each signal's same-named filled areas are passed to
' the signal's converter, and the via list it builds becomes the board's vias. Filled areas are
' matched from whatever is already on Boards(0), so copper pours written by ToUDTCopperPours
' before it are the ones traces can use.
Option Strict Off
Option Explicit On
Imports System.Math

Imports cwTranslationTables
Imports cwLanguage
Imports Microsoft.VisualBasic.Compatibility
Imports cwUDTDEF.ShapeType
Imports cwUDTDEF.clsBaseComponent

Partial Public Class clsPADS
    Inherits clsPADSBase

#Region "Insert Keepouts"

    ''' <summary>
    ''' Returns, over all keepouts that have instances, the smallest X and smallest Y of instance
    ''' position plus outline offset, each axis taken independently, so the result need not be a
    ''' real vertex. Example: instances at (5,2) and (3,8) give (3,2); an outline minimum of (-1,-1)
    ''' then gives (2,1). Returns Nothing for a Nothing array or when no keepout has instances.
    ''' </summary>
    Private Function GetKeepoutMinPoint(ByVal keepouts() As cwUDTDEF.clsKeepout) As Point
        ' While set, the next segment or arc point overwrites currMin instead of being compared
        ' with whatever a fresh Point starts with.
        Dim first As Boolean = True
        Dim minPoint As Point = Nothing

        Dim currMin As New Point

        ' Scratch outputs for GetMinMax; only the minimum side is read here.
        Dim minOffset As New Point(0.0#, 0.0#, UnitsEnum.Metric)
        Dim maxOffset As New Point(0.0#, 0.0#, UnitsEnum.Metric)

        Dim instanceMinPoint As Point = Nothing
        ' Filled by GetCentre for each arc segment.
        Dim ctr As New Point(0.0#, 0.0#, UnitsEnum.Metric)

        If keepouts Is Nothing Then
            Return Nothing
        End If

        For Each keepout As cwUDTDEF.clsKeepout In keepouts
            If keepout.Instances Is Nothing = False Then

                For Each instance As cwUDTDEF.clsInstance In keepout.Instances
                    ' The first instance seeds the minimum; later ones lower X and Y separately.
                    If instanceMinPoint Is Nothing Then
                        instanceMinPoint = New Point(instance.Xpos, instance.Ypos, UnitsEnum.Metric)
                    Else
                        If instanceMinPoint.X > instance.Xpos Then
                            instanceMinPoint.X = instance.Xpos
                        End If

                        If instanceMinPoint.Y > instance.Ypos Then
                            instanceMinPoint.Y = instance.Ypos
                        End If
                    End If
                Next

                ' Only the first extrusion's segments count toward the outline offset.
                If keepout.Shape Is Nothing = False AndAlso keepout.Shape.Extrusions Is Nothing = False AndAlso keepout.Shape.Extrusions.Length > 0 AndAlso keepout.Shape.Extrusions(0).LineSegments Is Nothing = False Then

                    For Each lineSeg As cwUDTDEF.clsLineSegment In keepout.Shape.Extrusions(0).LineSegments
                        Dim minPoints() As Point
                        Select Case lineSeg.segType
                            Case clsLineSegment.enumsegType.line
                                GetMinMax(minOffset, maxOffset, lineSeg)
                                ' Or evaluates both sides, so while first is set the segment's
                                ' minimum is taken regardless of the comparison.
                                If currMin.X > minOffset.X Or first = True Then
                                    currMin.X = minOffset.X
                                End If
                                If currMin.Y > minOffset.Y Or first = True Then
                                    currMin.Y = minOffset.Y
                                End If
                            Case clsLineSegment.enumsegType.arc
                                lineSeg.GetCentre(ctr.X, ctr.Y)
                                ' The arc is tessellated so a bulge below its end points still
                                ' lowers the minimum; the board version negates the include angle,
                                ' this one does not.
                                minPoints = TesselateArc(1, New Point(lineSeg.x1, lineSeg.y1, UnitsEnum.Metric), ctr, lineSeg.IncludeAngle, UnitsEnum.Metric, True)
                                If minPoints Is Nothing = False Then
                                    For Each arcPoint As Point In minPoints
                                        If currMin.X > arcPoint.X Or first = True Then
                                            currMin.X = arcPoint.X
                                        End If
                                        If currMin.Y > arcPoint.Y Or first = True Then
                                            currMin.Y = arcPoint.Y
                                        End If
                                        first = False
                                    Next
                                End If
                        End Select
                        ' Cleared after every segment, including an arc that produced no points,
                        ' so only the very first segment seeds.
                        first = False
                    Next
                End If

                ' Outline offsets are added to the lowest instance position, so each keepout
                ' contributes one candidate point.
                If minPoint Is Nothing Then
                    minPoint = New Point(currMin.X + instanceMinPoint.X, currMin.Y + instanceMinPoint.Y, UnitsEnum.Metric)
                Else
                    If minPoint.X > currMin.X + instanceMinPoint.X Then
                        minPoint.X = currMin.X + instanceMinPoint.X
                    End If
                    If minPoint.Y > currMin.Y + instanceMinPoint.Y Then
                        minPoint.Y = currMin.Y + instanceMinPoint.Y
                    End If
                End If
                ' Reset per keepout so the next shape seeds currMin again, a keepout without a
                ' shape adds no offset, and the next instance set starts fresh.
                first = True
                currMin = New Point
                instanceMinPoint = Nothing
            End If
        Next

        Return minPoint
    End Function

    ''' <summary>
    ''' Smallest X and smallest Y over note positions, taken independently; Nothing for a Nothing or
    ''' empty array.
    ''' </summary>
    Private Function GetTextMinPoint(ByVal texts() As cwUDTDEF.clsNote) As Point
        Dim minPoint As Point = Nothing

        If texts Is Nothing = True Then
            Return Nothing
        End If

        For Each text As cwUDTDEF.clsNote In texts
            If minPoint Is Nothing Then
                minPoint = New Point(text.Xpos, text.Ypos, UnitsEnum.Metric)
            Else
                If minPoint.X > text.Xpos Then
                    minPoint.X = text.Xpos
                End If

                If minPoint.Y > text.Ypos Then
                    minPoint.Y = text.Ypos
                End If
            End If
        Next

        Return minPoint
    End Function
    ''' <summary>
    ''' Same calculation as the keepout version, but a component only contributes when its shape has
    ''' extrusions. Any exception is shown in a message box and the minimum reached so far is
    ''' returned.
    ''' </summary>
    Private Function GetComponentMinPoint(ByVal comps() As cwUDTDEF.clsComponent) As Point
        Dim first As Boolean = True
        Dim minPoint As Point = Nothing

        Dim currMin As New Point

        Dim minOffset As New Point(0.0#, 0.0#, UnitsEnum.Metric)
        Dim maxOffset As New Point(0.0#, 0.0#, UnitsEnum.Metric)

        Dim instanceMinPoint As Point = Nothing
        Dim ctr As New Point(0.0#, 0.0#, UnitsEnum.Metric)
        If comps Is Nothing Then
            Return Nothing
        End If
        Try
            ' currMin is not recreated between components; resetting first lets the next
            ' component's first segment overwrite it.
            For Each comp As cwUDTDEF.clsComponent In comps
                If comp.Instances Is Nothing = False Then

                    For Each instance As cwUDTDEF.clsInstance In comp.Instances
                        If instanceMinPoint Is Nothing Then
                            instanceMinPoint = New Point(instance.Xpos, instance.Ypos, UnitsEnum.Metric)
                        Else
                            If instanceMinPoint.X > instance.Xpos Then
                                instanceMinPoint.X = instance.Xpos
                            End If

                            If instanceMinPoint.Y > instance.Ypos Then
                                instanceMinPoint.Y = instance.Ypos
                            End If
                        End If
                    Next

                    If comp.Shape Is Nothing = False AndAlso comp.Shape.Extrusions Is Nothing = False Then
                        ' As for keepouts, components with no extrusions or no segments are
                        ' skipped here.
                        If comp.Shape.Extrusions.Length > 0 AndAlso comp.Shape.Extrusions(0).LineSegments Is Nothing = False Then
                            For Each lineSeg As cwUDTDEF.clsLineSegment In comp.Shape.Extrusions(0).LineSegments
                                Dim minPoints() As Point
                                Select Case lineSeg.segType
                                    Case clsLineSegment.enumsegType.line
                                        GetMinMax(minOffset, maxOffset, lineSeg)
                                        If currMin.X > minOffset.X Or first = True Then
                                            currMin.X = minOffset.X
                                        End If
                                        If currMin.Y > minOffset.Y Or first = True Then
                                            currMin.Y = minOffset.Y
                                        End If
                                    Case clsLineSegment.enumsegType.arc
                                        lineSeg.GetCentre(ctr.X, ctr.Y)
                                        minPoints = TesselateArc(1, New Point(lineSeg.x1, lineSeg.y1, UnitsEnum.Metric), ctr, lineSeg.IncludeAngle, UnitsEnum.Metric, True)
                                        If minPoints Is Nothing = False Then
                                            For Each arcPoint As Point In minPoints
                                                If currMin.X > arcPoint.X Or first = True Then
                                                    currMin.X = arcPoint.X
                                                End If
                                                If currMin.Y > arcPoint.Y Or first = True Then
                                                    currMin.Y = arcPoint.Y
                                                End If
                                                first = False
                                            Next
                                        End If
                                End Select
                                first = False
                            Next
                        End If

                        ' Combines this component's outline minimum with its lowest instance
                        ' position.
                        If minPoint Is Nothing Then
                            minPoint = New Point(currMin.X + instanceMinPoint.X, currMin.Y + instanceMinPoint.Y, UnitsEnum.Metric)
                        Else
                            If minPoint.X > currMin.X + instanceMinPoint.X Then
                                minPoint.X = currMin.X + instanceMinPoint.X
                            End If
                            If minPoint.Y > currMin.Y + instanceMinPoint.Y Then
                                minPoint.Y = currMin.Y + instanceMinPoint.Y
                            End If
                        End If
                        ' Re-arms seeding for the next component's outline and instance scan.
                        first = True
                        instanceMinPoint = Nothing
                    End If
                End If
            Next
        Catch exp As Exception
            ' Errors are reported but not rethrown, so callers still receive a possibly partial
            ' result.
            MsgBox(exp.ToString)
        End Try

        Return minPoint
    End Function

    ''' <summary>
    ''' Fills minPoint and maxPoint with the board's bounding box and caches both in
    ''' BoardExtremes(0) and (1). Later calls hand back the cached objects themselves. Only the
    ''' first extrusion is scanned. A layout segment switches to the board's own envelope and
    ''' returns that call's result.
    ''' </summary>
    Private Function GetBoardExtremePoints(ByVal board As cwUDTDEF.clsBoard, ByRef minPoint As Point, _
                                            ByRef maxPoint As Point) As Boolean
        Dim boundsValid As Boolean

        ' A cached minimum short-circuits everything, including the board argument; the writes
        ' below rely on BoardExtremes already being allocated.
        If BoardExtremes Is Nothing = False AndAlso BoardExtremes(0) Is Nothing = False Then
            minPoint = BoardExtremes(0)
            maxPoint = BoardExtremes(1)
            Return True
        End If

        Dim first As Boolean = True
        ' Set before the Nothing check, so a Nothing board yields a zero box along with False.
        minPoint = New Point(0.0#, 0.0#, UnitsEnum.Metric)
        maxPoint = New Point(0.0#, 0.0#, UnitsEnum.Metric)

        Dim minOffset As New Point(0.0#, 0.0#, UnitsEnum.Metric)
        Dim maxOffset As New Point(0.0#, 0.0#, UnitsEnum.Metric)
        Dim ctr As New Point(0.0#, 0.0#, UnitsEnum.Metric)

        If board Is Nothing = True Then
            Return False
        End If

        For Each extru As cwUDTDEF.clsExtrusion In board.Shape.Extrusions

            For Each lineSeg As cwUDTDEF.clsLineSegment In extru.LineSegments
                Dim minPoints() As Point
                Select Case lineSeg.segType
                    Case clsLineSegment.enumsegType.line
                        GetMinMax(minOffset, maxOffset, lineSeg)
                        If minPoint.X > minOffset.X Or first = True Then
                            minPoint.X = minOffset.X
                        End If
                        If minPoint.Y > minOffset.Y Or first = True Then
                            minPoint.Y = minOffset.Y
                        End If
                        ' Maximums track the same first-segment seeding as the minimums.
                        If maxPoint.X < maxOffset.X Or first = True Then
                            maxPoint.X = maxOffset.X
                        End If
                        If maxPoint.Y < maxOffset.Y Or first = True Then
                            maxPoint.Y = maxOffset.Y
                        End If
                    Case clsLineSegment.enumsegType.arc
                        lineSeg.GetCentre(ctr.X, ctr.Y)
                        ' The include angle is negated here, unlike in the keepout and component
                        ' scans.
                        minPoints = TesselateArc(1, New Point(lineSeg.x1, lineSeg.y1, UnitsEnum.Metric), ctr, -lineSeg.IncludeAngle, UnitsEnum.Metric, True)
                        If minPoints Is Nothing = False Then
                            For Each arcPoint As Point In minPoints
                                If minPoint.X > arcPoint.X Or first = True Then
                                    minPoint.X = arcPoint.X
                                End If
                                If minPoint.Y > arcPoint.Y Or first = True Then
                                    minPoint.Y = arcPoint.Y
                                End If
                                If maxPoint.X < arcPoint.X Or first = True Then
                                    maxPoint.X = arcPoint.X
                                End If
                                If maxPoint.Y < arcPoint.Y Or first = True Then
                                    maxPoint.Y = arcPoint.Y
                                End If
                                first = False
                            Next
                        End If
                    Case clsLineSegment.enumsegType.layout
                        ' The envelope is cached even when GetEnvelopeSize reports it invalid.
                        boundsValid = board.GetEnvelopeSize(minPoint.X, minPoint.Y, maxPoint.X, maxPoint.Y, 0.0#, True)
                        BoardExtremes(0) = minPoint
                        BoardExtremes(1) = maxPoint
                        Return boundsValid
                End Select
                first = False
            Next
            ' Leaves after the first extrusion, so any other extrusions of the board shape are
            ' ignored.
            Exit For
        Next

        BoardExtremes(0) = minPoint
        BoardExtremes(1) = maxPoint
        Return True
    End Function

    ''' <summary>
    ''' True when (xMin,yMin), widened by dia on each side, falls inside the board box, or when
    ''' hasMax is set and (xMax,yMax) lies inside it. Example: with a board from 0 to 100, xMin=-2
    ''' and dia=3 pass, because -2+3 &gt;= 0. The Boolean from GetBoardExtremePoints is not checked.
    ''' </summary>
    Private Function IsOnBoard(ByVal objECAD As cwUDTDEF.clsUDTDEF, _
                               ByVal xMin As Double, ByVal yMin As Double, Optional ByVal dia As Double = 0, _
                               Optional ByVal hasMax As Boolean = False, Optional ByVal xMax As Double = 0, Optional ByVal yMax As Double = 0) As Boolean
        Dim minPoint As New Point
        Dim maxPoint As New Point
        Try
            GetBoardExtremePoints(objECAD.Boards(0), minPoint, maxPoint)
            ' dia enlarges the box on all four sides, so points up to dia outside still count as
            ' on the board.
            If xMin + dia >= minPoint.X And yMin + dia >= minPoint.Y And xMin - dia <= maxPoint.X And yMin - dia <= maxPoint.Y Then
                Return True 'min is on board
            ElseIf hasMax AndAlso xMax >= minPoint.X And xMax <= maxPoint.X Then
                If yMax >= minPoint.Y And yMax <= maxPoint.Y Then
                    Return True 'max is on board
                End If
            End If
        Catch excp As Exception
            'board extreme points may not be defined yet; add keepouts anyway
            Return True
        End Try
        Return False
    End Function

#End Region

#Region "Vias"
    ''' <summary>
    ''' Each via's ToUDT adds to objECAD.Boards(0).Vias; the array is then taken off the board with
    ''' its count zeroed and returned. Returns Nothing when Vias is Nothing, leaving the board
    ''' untouched.
    ''' </summary>
    Private Function ToUDTVias(ByVal objECAD As cwUDTDEF.clsUDTDEF) As cwUDTDEF.clsVia()
        ToUDTVias = Nothing

        If Vias Is Nothing = False Then
            For Each via As ViaTypeItems In Vias
                via.ToUDT(objECAD, objECAD.Layers)
            Next
            ToUDTVias = objECAD.Boards(0).Vias
            ' Detached so ToUDTTraces can rebuild the board's via list from what the signals
            ' produce.
            objECAD.Boards(0).Vias = Nothing
            objECAD.Boards(0).nVias = 0
        End If
    End Function
#End Region

#Region "Layers"
    ''' <summary>
    ''' Delegates to LayerInfo and returns 0, the Integer default, when LayerInfo is Nothing.
    ''' </summary>
    Private Function GetAlternateLayerNoFromUDTIndex(ByVal udtIndex As Integer) As Integer
        Dim layerNo As Integer

        If LayerInfo Is Nothing = False Then
            layerNo = LayerInfo.GetAlternateLayerNoFromUDTIndex(udtIndex)
        End If

        Return layerNo
    End Function

    ''' <summary>
    ''' Same fallback as above: 0 when no LayerInfo exists.
    ''' </summary>
    Private Function GetLayerNoFromUDTIndex(ByVal udtIndex As Integer) As Integer
        Dim layerNo As Integer

        If LayerInfo Is Nothing = False Then
            layerNo = LayerInfo.GetLayerNoFromUDTIndex(udtIndex)
        End If

        Return layerNo
    End Function
#End Region

#Region "Routes"
    ''' <summary>
    ''' Replaces Routes with a single RouteList built from the board's vias and traces; Routes is
    ''' left as it was when the board has no traces.
    ''' </summary>
    Private Sub FromUDTTraces(ByVal objECAD As cwUDTDEF.clsUDTDEF, ByVal units As UnitsEnum)
        If objECAD Is Nothing Then
            Exit Sub
        End If
        With objECAD.Boards(0)
            If .Traces Is Nothing = False Then
                ReDim Routes(0)
                Routes(0) = RouteList.FromUDT(.Vias, .Traces, units, Me)
            End If
        End With
    End Sub

#End Region

#Region "Copper Pours"
    ''' <summary>
    ''' Creates one CopperPourItems per board filled area, with the layer number taken from the
    ''' first extrusion's zMaxLayer, and registers it through AddCopperEntry.
    ''' </summary>
    Private Sub FromUDTCopperPours(ByVal objECAD As cwUDTDEF.clsUDTDEF, ByVal units As UnitsEnum)
        Dim copperPour As CopperPourItems = Nothing

        If objECAD Is Nothing Then
            Exit Sub
        End If
        With objECAD.Boards(0)
            If .FilledAreas Is Nothing = False Then
                Dim lyrNo As Integer

                For Each filledArea As cwUDTDEF.clsFilledArea In .FilledAreas
                    lyrNo = GetLayerNoFromUDTIndex(filledArea.Shape.Extrusions(0).zMaxLayer)
                    copperPour = New CopperPourItems(filledArea, units, lyrNo)
                    AddCopperEntry(copperPour)
                Next
            End If
        End With
    End Sub
    ''' <summary>
    ''' Builds board filled areas in two passes. First, each COPCLS piece of a COPPER line becomes
    ''' its own area. Second, HATOUT and POUROUT records start or reuse an area, and VOIDOUT,
    ''' VIATHERM and PADTHERM records add extrusions to the current one. Each area is also
    ''' registered on the layer of its level.
    ''' </summary>
    Private Sub ToUDTCopperPours(ByVal objECAD As cwUDTDEF.clsUDTDEF)
        Dim filledArea As cwUDTDEF.clsFilledArea = Nothing
        Dim ex As cwUDTDEF.clsExtrusion
        Dim pieceLevel As Integer
        Dim foundCopClass As Boolean

        Dim layerIndex As Integer = 0
        ' Ensures GetByType can be called even when no lines were read.
        If Lines Is Nothing Then
            Lines = New LineDataCollection
        End If
        Dim copperClassLines As LineDataCollection = Lines.GetByType(LineDataCollection.LineDataTypeEnum.COPPER)

        If copperClassLines Is Nothing = False Then
            For Each line As LineData In copperClassLines
                If line.Pieces Is Nothing = False Then
                    For ln As Integer = 0 To line.NoPieces - 1
                        Dim piece As PieceData = line.Pieces(ln)
                        If piece.PieceType = "COPCLS" Then
                            layerIndex = GetLayerIndex(objECAD.Layers, piece.Level)
                            ' A level with no matching UDT layer skips just this piece.
                            If layerIndex = -1 Then
                                'layer should have been defined by now.
                                Continue For
                            Else
                                filledArea = objECAD.Boards(0).AddFilledArea
                                filledArea.Name = line.Name
                                pieceLevel = piece.Level
                                ex = filledArea.Shape.AddExtrusion
                                ' Bottom is bound to the layer and top is relative, with both
                                ' layer indices equal, giving a single-layer extrusion.
                                ex.zMinDef = cwUDTDEF.clsExtrusion.enmZdefinition.enmZuseLayer
                                ex.zMaxDef = cwUDTDEF.clsExtrusion.enmZdefinition.enmZrelative
                                ex.zMinLayer = layerIndex
                                ex.zMaxLayer = ex.zMinLayer
                                ' Piece coordinates are shifted by the system origin while filling
                                ' the extrusion.
                                piece.ToUDT(ex, SystemParams.Origin.X, SystemParams.Origin.Y, Nothing, True)

                                ' Line origins are in header units; the model stores metric.
                                filledArea.Xpos = ConvertUnits(line.Origin.X, HeaderUnits, UnitsEnum.Metric)
                                filledArea.Ypos = ConvertUnits(line.Origin.Y, HeaderUnits, UnitsEnum.Metric)

                                filledArea.ID = line.Name
                                ' OnTop is True whenever the electrical index lookup gives
                                ' anything other than 0.
                                filledArea.OnTop = GetUDTLayerIndexFromNumber(objECAD.Layers, pieceLevel, cwUDTDEF.clsLayer.layerType.Electrical) <> 0
                                filledArea.SignalName = line.SigStr
                                ' Bounds-checked before registering the area on its layer.
                                If ex.zMaxLayer < objECAD.Layers.Length And ex.zMaxLayer >= 0 Then
                                    objECAD.Layers(ex.zMaxLayer).AddExistingFilledArea(filledArea)
                                End If
                            End If

                        End If

                    Next
                End If

            Next
        End If
        ' Cleared so the first outline of the second pass creates a new area instead of clearing
        ' extrusions on the last COPCLS area.
        filledArea = Nothing
        If CopperPours Is Nothing Then
            Exit Sub
        End If

        For Each copper As CopperPourItems In CopperPours
            Dim offsetX As Double, offsetY As Double
            If copper.Type = "HATOUT" Or copper.Type = "POUROUT" Then
                foundCopClass = True
                If filledArea Is Nothing = False Then
                    ' An outline whose OwnerName equals the current area's Name rebuilds that area
                    ' in place, dropping its old extrusions; any other outline gets a new area.
                    If copper.OwnerName <> filledArea.Name Then
                        filledArea = objECAD.Boards(0).AddFilledArea
                    Else
                        filledArea.Shape.Extrusions = Nothing
                        filledArea.Shape.nExtrusions = 0
                    End If
                Else
                    filledArea = objECAD.Boards(0).AddFilledArea
                End If
                filledArea.Name = copper.Name
                filledArea.Xpos = ConvertUnits(copper.X, HeaderUnits, UnitsEnum.Metric)
                filledArea.Ypos = ConvertUnits(copper.Y, HeaderUnits, UnitsEnum.Metric)
                filledArea.ID = copper.Name
                filledArea.SignalName = copper.SignalName
            ElseIf copper.Type = "VOIDOUT" Or copper.Type = "VIATHERM" Or copper.Type = "PADTHERM" Then
                'It's local void. We figure this out if filledArea is nothing.
                'If there is a filledArea available, it's an nogo void polygon, otherwise, it's a thermal relief filledArea
            Else
                Continue For
            End If

            If copper.Pieces Is Nothing = False Then
                For ln As Integer = 0 To copper.NoPieces - 1
                    Dim piece As PieceData = copper.Pieces(ln)
                    pieceLevel = piece.Level

                    ' Void and thermal records that arrive before any outline have no area to
                    ' attach to, so their pieces are ignored.
                    If filledArea Is Nothing = False Then
                        ex = filledArea.Shape.AddExtrusion
                        ex.zMinDef = cwUDTDEF.clsExtrusion.enmZdefinition.enmZuseLayer
                        ex.zMaxDef = cwUDTDEF.clsExtrusion.enmZdefinition.enmZrelative
                        ex.zMinLayer = GetLayerIndex(objECAD.Layers, piece.Level)
                        ex.zMaxLayer = ex.zMinLayer
                        ' The layer index converts to Boolean, so index 0 gives False and any
                        ' other index gives True.
                        filledArea.OnTop = ex.zMinLayer

                        If copper.Type = "VOIDOUT" Or copper.Type = "VIATHERM" Then
                            ex.ExtrudeType = cwUDTDEF.clsExtrusion.enmExtrudeType.enmExtrudeLocalVoid
                            ' Void coordinates are made relative to the area. Example: origin 0,
                            ' copper.X 120 and the area at 100 in header units give an offset of
                            ' 20.
                            offsetX = SystemParams.Origin.X + (copper.X - ConvertUnits(filledArea.Xpos, UnitsEnum.Metric, HeaderUnits))
                            offsetY = SystemParams.Origin.Y + (copper.Y - ConvertUnits(filledArea.Ypos, UnitsEnum.Metric, HeaderUnits))
                        Else
                            offsetX = SystemParams.Origin.X
                            offsetY = SystemParams.Origin.Y
                        End If

                        piece.ToUDT(ex, offsetX, offsetY, Nothing, True)
                    End If
                Next
            End If
            ' The area is registered on the layer of the last piece's level, and IndexOf prevents
            ' adding it twice. When nFilledAreas is 0, the add happens without a lookup.
            If foundCopClass = True Then
                If GetLayerIndex(objECAD.Layers, pieceLevel) > -1 Then
                    Dim layer As cwUDTDEF.clsLayer = objECAD.Layers(GetLayerIndex(objECAD.Layers, pieceLevel))
                    If layer Is Nothing = False Then
                        With layer
                            If .nFilledAreas > 0 Then
                                If Array.IndexOf(.FilledAreas, filledArea) = -1 Then
                                    .AddExistingFilledArea(filledArea)
                                End If
                            Else
                                .AddExistingFilledArea(filledArea)
                            End If
                        End With
                    End If
                    foundCopClass = False
                Else
                    ' With no matching layer, the board's FilledAreas array is shrunk by one,
                    ' dropping its last entry. foundCopClass stays set, so later void records in
                    ' the loop repeat this check.
                    If Array.IndexOf(objECAD.Boards(0).FilledAreas, filledArea) >= 0 Then
                        objECAD.Boards(0).nFilledAreas -= 1
                        ReDim Preserve objECAD.Boards(0).FilledAreas(objECAD.Boards(0).nFilledAreas - 1)
                    End If
                End If
            End If

        Next
    End Sub

    ''' <summary>
    ''' Returns the areas whose SignalName equals sigName, in input order, or Nothing when there is
    ''' no match or no input.
    ''' </summary>
    Private Function GetFilledAreasBySignalName(ByVal filledAreas() As cwUDTDEF.clsFilledArea, ByVal sigName As String) As cwUDTDEF.clsFilledArea()
        Dim validFilledAreas() As cwUDTDEF.clsFilledArea = Nothing
        Dim ctr As Integer = 0

        If filledAreas Is Nothing = True Then
            Return Nothing
        End If

        For Each filledArea As cwUDTDEF.clsFilledArea In filledAreas
            If filledArea.SignalName = sigName Then
                ctr += 1
                ReDim Preserve validFilledAreas(ctr - 1)
                validFilledAreas(ctr - 1) = filledArea
            End If
        Next

        Return validFilledAreas
    End Function

    ''' <summary>
    ''' One layer number per area, taken from the first extrusion's zMinLayer, so the result stays
    ''' parallel to the input array.
    ''' </summary>
    Private Function GetFilledAreaLayerNumbers(ByVal filledAreas() As cwUDTDEF.clsFilledArea) As Integer()
        Dim layerNumbers() As Integer = Nothing
        Dim ctr As Integer = 0

        If filledAreas Is Nothing = True Then
            Return Nothing
        End If

        For Each filledArea As cwUDTDEF.clsFilledArea In filledAreas
            ReDim Preserve layerNumbers(ctr)
            layerNumbers(ctr) = GetLayerNoFromUDTIndex(filledArea.Shape.Extrusions(0).zMinLayer)
            ctr += 1
        Next

        Return layerNumbers
    End Function

    ''' <summary>
    ''' Converts every named signal of every route, passing the detached vias, the signal's
    ''' same-named filled areas and their layer numbers, and the net's layer. The udtVias array
    ''' handed to the signals then replaces the board's vias. Signals with an empty name are
    ''' skipped.
    ''' </summary>
    Private Sub ToUDTTraces(ByVal objECAD As cwUDTDEF.clsUDTDEF)
        Dim revvias() As cwUDTDEF.clsVia = ToUDTVias(objECAD)
        Dim filledAreas() As cwUDTDEF.clsFilledArea = objECAD.Boards(0).FilledAreas
        Dim sigGndAreas() As cwUDTDEF.clsFilledArea = Nothing
        Dim udtVias() As cwUDTDEF.clsVia = Nothing
        ' Shared by all signals across all routes during this conversion.
        Dim polyAttachedTraces As New ArrayList
        If Routes Is Nothing = False Then
            For Each route As RouteList In Routes
                If route.Signals Is Nothing = False Then
                    For Each sig As RouteList.SignalInformation In route.Signals
                        If sig.Name = "" Then Continue For
                        sigGndAreas = GetFilledAreasBySignalName(filledAreas, sig.Name)
                        sig.ToUDT(objECAD, objECAD.Layers, 0.0#, 0.0#, revvias, udtVias, polyAttachedTraces, _
                                  sigGndAreas, GetFilledAreaLayerNumbers(sigGndAreas), GetLayerByNet(sig.Name))
                    Next
                End If
            Next
        End If
        ' When no signal supplies vias, the board ends with Nothing and a zero count, and the vias
        ' detached by ToUDTVias are not put back.
        objECAD.Boards(0).Vias = udtVias

        If udtVias Is Nothing = False Then
            objECAD.Boards(0).nVias = udtVias.Length
        Else
            objECAD.Boards(0).nVias = 0
        End If
    End Sub
#End Region

End Class
