' Turns parsed PADS part types, decals and part placements into components, instances, pins, holes
' and pads on the first board of a clsUDTDEF model. ToUDTParts makes two passes over each part
' type. The first builds a body-only component for each decal, with an extrusion whose height
' comes from the part type. The second places every instance of the part type, either as drilled
' mounting holes or as an instance of the matching component with its pins, drill holes and
' per-pin pad copies. The helpers below read and write parser state held by the class, such as
' Header, Units, SystemParams, PartDecals and AttributeInfo. ClearUnusedComponents only removes
' anything after instances have been placed, because it drops every component that has no
' instance.
Option Strict Off
Option Explicit On

Imports System.Collections.Generic
Imports System.Resources
Imports cwUDTDEF

Partial Public Class clsPADS
    Inherits clsPADSBase

#Region "Methods"

#Region "Subs"

    ''' <summary>
    ''' GetExtremes chooses what happens when a decal has no usable largest piece: a box is built
    ''' from the decal's extreme points instead. SwapName chooses whether the part type name or the
    ''' decal name becomes the component Name, with the other one stored as PartNumber. Components
    ''' are all added to Boards(0). AddedComponents maps an "x,y" pin position to the drill hole
    ''' made there, which may be Nothing.
    ''' </summary>
    Private Sub ToUDTParts(ByVal objECAD As clsUDTDEF, GetExtremes As Boolean, ByVal SwapName As Boolean)
        Dim AddedParts As ArrayList = New ArrayList
        Dim objComponent As clsComponent = Nothing
        Dim objExtrusion As clsExtrusion
        Dim ThisPartHasExtrusion As Boolean
        Dim LastDecal As String = ""
        Dim partDecal As clsPADS.PartDecalItem = Nothing
        Dim decals As String() = Nothing
        Dim nam As String
        Dim decalnam As String
        Dim AddedComponents As Hashtable = New Hashtable
        Dim strName As String

        Dim eCompType As clsBaseComponent.ComponentType
        Dim ComponentFound As Boolean
        If Not PartTypes Is Nothing Then
            For Each partType As clsPADS.PartTypeItem In PartTypes
                objExtrusion = Nothing
                partDecal = Nothing
                ThisPartHasExtrusion = False
                ' A zero height is only logged at message level. The part type is still converted,
                ' so its extrusion gets zMax = 0.
                If partType.GetHeight = 0 Then
                    'raise an exception
                    AddException(New clsPADS.PADSParseException(Nothing, clsPADS.PADSParseException.PADSExceptionTypeEnum.ComponentHeightNotPresent, clsPADS.PADSParseException.PADSExceptionLevelEnum.padsMessage, "No height for component",
                                                                0, partType.PartTypeName, ""))
                End If

                ' Mounting-hole part types get no component definition here. Their instances are
                ' turned straight into board holes in the instance loop below.
                If Not partType.IsMountHole(cwOPTDEF.clsOptions.Instance.PADSMountingHolePrefix) Then
                    LastDecal = ""
                    decals = New String() {}
                    If partType.DecalName <> "" Then
                        ' A part type can list several decals separated by ":". For example,
                        ' "C0603:C0805" gives two entries, and one component is defined for each.
                        decals = partType.DecalName.Split(":".ToCharArray)
                    End If

                    For iDecal As Integer = 0 To decals.Length - 1
                        objExtrusion = Nothing
                        ThisPartHasExtrusion = False
                        LastDecal = decals(iDecal)
                        ' With more than one decal, and decals not ignored, the decal is appended
                        ' in brackets. For example, part type CAP with decals C0603:C0805 gives
                        ' component names CAP[C0603] and CAP[C0805]. The instance loop rebuilds
                        ' the same string so that it can find these components again.
                        strName = partType.PartTypeName
                        If Not cwOPTDEF.clsOptions.Instance.IgnoreDecal Then
                            If decals.Length > 1 Then
                                strName &= "[" & LastDecal & "]"
                            End If
                        End If
                        If SwapName Then
                            nam = strName
                            decalnam = LastDecal
                        Else
                            nam = LastDecal
                            decalnam = strName
                        End If

                        If Not AddedParts.Contains(nam) Then
                            objComponent = objECAD.Boards(0).AddComponent
                            objComponent.Name = nam
                            objComponent.PartNumber = decalnam
                            objComponent.Type = clsComponent.ComponentType.TypeBodyOnly
                            ' Properties are set in a fixed order: the part type's own attributes,
                            ' then the attributes of its first placed instance, then those of the
                            ' decal. Each group is passed under its own label.
                            SetPropertiesFromAtts(objComponent, "PARTTYPE", partType.Atts)
                            If Not partType.Instances Is Nothing Then
                                If partType.Instances.Length > 0 Then
                                    SetPropertiesFromAtts(objComponent, "PART", partType.Instances(0).Atts)
                                End If
                            End If
                            If Not partType.Decals Is Nothing Then
                                ' The decal items are indexed with the same iDecal as the split
                                ' name list, so position k in partType.Decals is taken to be the
                                ' decal named by the k-th name.
                                partDecal = partType.Decals(iDecal)
                            End If
                            If Not partDecal Is Nothing AndAlso Not partDecal.Pieces Is Nothing Then
                                SetPropertiesFromAtts(objComponent, "DECAL", partDecal.Atts)

                                ' The loop runs at most twice. If a largest piece exists, the
                                ' extrusion is made on the first pass and the loop exits. If there
                                ' is none and GetExtremes is True, an extreme-point box is tried
                                ' and the loop exits either way. If GetExtremes is False,
                                ' ThisPartHasExtrusion is set, and the second pass exits through
                                ' the first test.
                                Do
                                    Dim largestPiece As PieceData = partDecal.GetLargestPiece
                                    If Not largestPiece Is Nothing Then
                                        If objExtrusion Is Nothing Then
                                            ' The extrusion is created only once per component. It
                                            ' spans from 0 up to the part type height, and the
                                            ' largest piece supplies its outline.
                                            objExtrusion = objComponent.Shape.AddExtrusion
                                            objExtrusion.zMin = 0
                                            objExtrusion.zMax = partType.GetHeight
                                            objExtrusion.Identifier = "Component Extrusion"
                                        End If
                                        largestPiece.ToUDT(objExtrusion, 0, 0, Nothing, False)
                                    End If

                                    'If we now have an extrusion, or we had an extrusion before and now there's a piece type we don't understand go to the next part type
                                    If objExtrusion IsNot Nothing Or ThisPartHasExtrusion Then
                                        Exit Do
                                    Else
                                        If GetExtremes Then
                                            ' GetExtremePoints returns Nothing when no outline can
                                            ' be taken from the pieces. In that case the component
                                            ' keeps no extrusion.
                                            Dim extremes As CoOrdinateData() = GetExtremePoints(partDecal.Pieces)
                                            Dim lSeg As clsLineSegment
                                            If extremes Is Nothing Then
                                                Exit Do
                                            Else
                                                objExtrusion = objComponent.Shape.AddExtrusion
                                                objExtrusion.zMin = 0
                                                objExtrusion.zMax = partType.GetHeight
                                                objExtrusion.Identifier = "Component Extrusion"
                                                ' Each pair of calls joins two consecutive extreme
                                                ' points. A Nothing start opens a new segment, and
                                                ' passing the returned segment back closes it. The
                                                ' result is the four edges 0→1, 1→2, 2→3 and 3→4.
                                                lSeg = extremes(0).ToLineSegment(objExtrusion, Nothing, 0, 0, False, Nothing, 0)
                                                lSeg = extremes(1).ToLineSegment(objExtrusion, lSeg, 0, 0, False, Nothing, 0)
                                                lSeg = extremes(1).ToLineSegment(objExtrusion, Nothing, 0, 0, False, Nothing, 0)
                                                lSeg = extremes(2).ToLineSegment(objExtrusion, lSeg, 0, 0, False, Nothing, 0)
                                                lSeg = extremes(2).ToLineSegment(objExtrusion, Nothing, 0, 0, False, Nothing, 0)
                                                lSeg = extremes(3).ToLineSegment(objExtrusion, lSeg, 0, 0, False, Nothing, 0)
                                                lSeg = extremes(3).ToLineSegment(objExtrusion, Nothing, 0, 0, False, Nothing, 0)
                                                lSeg = extremes(4).ToLineSegment(objExtrusion, lSeg, 0, 0, False, Nothing, 0)
                                            End If
                                            Exit Do
                                        Else
                                            ThisPartHasExtrusion = True
                                        End If
                                    End If
                                Loop
                            End If 'part type has decal and the decal has pieces
                        End If 'part types partName is in the addedparts array
                    Next 'iDecal
                End If

                If partType.Instances IsNot Nothing Then
                    For Each lPartList As clsPADS.PartsList In partType.Instances

                        ' When the part type has no decal items, partDecal and LastDecal are not
                        ' reassigned and keep the values they already held.
                        If Not partType.Decals Is Nothing Then 'some components don't have decals
                            If lPartList.PartTypeName.Contains("@") Then
                                'PW-2289 Not necessarily the decal on the partType - another decal entirely could be specified in the block containing instances
                                partDecal = FindDecalByName(lPartList.PartTypeName)
                                If partDecal IsNot Nothing Then
                                    LastDecal = partDecal.Name
                                Else
                                    partDecal = partType.Decals(lPartList.AltDecalNumber)
                                    LastDecal = partType.GetDecalName(lPartList.AltDecalNumber)
                                End If
                            Else
                                partDecal = partType.Decals(lPartList.AltDecalNumber)
                                LastDecal = partType.GetDecalName(lPartList.AltDecalNumber)
                            End If
                        End If
                        If partType.IsMountHole(cwOPTDEF.clsOptions.Instance.PADSMountingHolePrefix) Then
                            Dim hole2 As clsHole
                            If partDecal IsNot Nothing Then
                                If Not partDecal.Pads Is Nothing Then
                                    Dim DrillSize As Double
                                    ' Each pad with a padstack that has a non-zero drill becomes
                                    ' one board hole, placed at the instance origin.
                                    For Each pad As PadData In partDecal.Pads
                                        If Not pad.PadStacks Is Nothing Then
                                            DrillSize = 0
                                            ' The first padstack with a non-zero drill size sets
                                            ' both the size and whether the hole is plated. Plated
                                            ' holes give CrossCount and go to AddHole(True);
                                            ' unplated ones give Viacount. If every drill size is
                                            ' 0, no hole is made.
                                            For Each padstack As clsPADS.PadStackData In pad.PadStacks
                                                If padstack.IsPlated Then
                                                    eCompType = clsBaseComponent.ComponentType.CrossCount
                                                Else
                                                    eCompType = clsBaseComponent.ComponentType.Viacount
                                                End If
                                                DrillSize = padstack.DrillSize
                                                If DrillSize <> 0 Then Exit For
                                            Next
                                            If DrillSize > 0 Then
                                                Dim diameter As Double
                                                ' Drill sizes below 381000 are read by file version
                                                ' and header units: version 7 or earlier is
                                                ' converted from Units, later files in mils are
                                                ' converted from mils, and anything else is used as
                                                ' it is. Sizes of 381000 or more are converted from
                                                ' basic units. The instance loop below uses the same
                                                ' rule.
                                                If DrillSize < 381000 Then
                                                    If Header.GetEnumFromVersion(Header.Version) <= PADSVersion.PADSWinVer7 Then 'Assume metric earlier than Version 8-10
                                                        diameter = ConvertUnits(DrillSize, Units, UnitsEnum.Metric)
                                                    ElseIf Units = UnitsEnum.Mils Then
                                                        diameter = ConvertUnits(DrillSize, UnitsEnum.Mils, UnitsEnum.Metric) 'Probably Imperial value, but strange that header units being read as Mils when they are Metric in 8.5 - may should be Metric
                                                    Else
                                                        diameter = DrillSize
                                                    End If
                                                Else 'Drilled holes in Version 8-10 files stored in basic units (1/10,000 of mil)
                                                    diameter = ConvertUnits(DrillSize, UnitsEnum.Basic, UnitsEnum.Metric)
                                                End If

                                                ' A placement is moved into board coordinates in
                                                ' metric: minus the board origin, plus the part
                                                ' origin, plus the system origin. For example, board
                                                ' origin (10, 5), part at (30, 20) and system origin
                                                ' (0, 0) give (20, 15).
                                                Dim px As Double = -GetBoardOrigin.ConvertUnits(UnitsEnum.Metric).X + lPartList.Origin.ConvertUnits(UnitsEnum.Metric).X + SystemParams.Origin.ConvertUnits(UnitsEnum.Metric).X
                                                Dim py As Double = -GetBoardOrigin.ConvertUnits(UnitsEnum.Metric).Y + lPartList.Origin.ConvertUnits(UnitsEnum.Metric).Y + SystemParams.Origin.ConvertUnits(UnitsEnum.Metric).Y
                                                ' Holes whose centre and diameter fall outside the
                                                ' board, as judged by IsOnBoard, are dropped.
                                                If IsOnBoard(objECAD, px, py, diameter, False, 0, 0) Then
                                                    If eCompType = clsBaseComponent.ComponentType.CrossCount Then
                                                        hole2 = objECAD.Boards(0).AddHole(True)
                                                    Else
                                                        hole2 = objECAD.Boards(0).AddHole(False)
                                                    End If
                                                    Dim objExtr As clsExtrusion
                                                    objExtr = hole2.Shape.AddExtrusion
                                                    objExtr.ExtrudeType = clsExtrusion.enmExtrudeType.Round

                                                    ' The round extrusion holds a single point segment
                                                    ' that carries the diameter. The hole is named after
                                                    ' the decal that was resolved for this instance.
                                                    Dim ssg As clsLineSegment = objExtr.AddLineSegment(0)
                                                    ssg.segType = clsLineSegment.enumsegType.pointSeg
                                                    ssg.Diameter = diameter
                                                    hole2.Name = LastDecal
                                                    hole2.Xpos = px
                                                    hole2.Ypos = py
                                                    hole2.HoleType = clsHole.enmHoleType.Drilled
                                                    hole2.HoleOwner = clsHole.enmHoleOwner.Component
                                                    hole2.Type = eCompType
                                                End If
                                            End If
                                        End If
                                    Next
                                End If
                            End If

                        Else
                            ' The name here must match the one built in the definition pass, or
                            ' GetComponentByName will not find the component. decals is still this
                            ' part type's split list, and LastDecal is the decal resolved for this
                            ' instance.
                            strName = partType.PartTypeName
                            If Not cwOPTDEF.clsOptions.Instance.IgnoreDecal Then
                                If decals.Length > 1 Then
                                    strName &= "[" & LastDecal & "]"
                                End If
                            End If

                            Dim objBaseComponent As clsComponent
                            If SwapName Then
                                objBaseComponent = objECAD.Boards(0).GetComponentByName(strName, LastDecal, True, ComponentFound)
                            Else
                                objBaseComponent = objECAD.Boards(0).GetComponentByName(LastDecal, strName, True, ComponentFound)
                            End If

                            ' Instances are added only when a defined component was found.
                            ' Placements whose component was not created are skipped without any
                            ' message.
                            If ComponentFound Then

                                Dim instance As clsInstance
                                instance = objBaseComponent.AddInstance
                                instance.PartNumber = objBaseComponent.PartNumber
                                instance.RefDes = lPartList.RefDesignator

                                instance.Xpos = -GetBoardOrigin.ConvertUnits(UnitsEnum.Metric).X + lPartList.Origin.ConvertUnits(UnitsEnum.Metric).X + SystemParams.Origin.ConvertUnits(UnitsEnum.Metric).X
                                instance.Ypos = -GetBoardOrigin.ConvertUnits(UnitsEnum.Metric).Y + lPartList.Origin.ConvertUnits(UnitsEnum.Metric).Y + SystemParams.Origin.ConvertUnits(UnitsEnum.Metric).Y
                                instance.Rotation = lPartList.Orientation
                                instance.Owner = clsInstance.InstanceOwner.TypePart
                                instance.Placement = clsInstance.InstancePlacement.BottomSide
                                instance.Zpos = 0
                                ' A mirrored placement is treated as being on the underside.
                                ' Instances on top are given layer nLayers - 1.
                                instance.OnTop = Not lPartList.IsMirrored
                                instance.InstanceHeight = lPartList.GetHeight
                                If instance.OnTop Then
                                    instance.Layer = objECAD.nLayers - 1
                                End If
                                If Not partDecal Is Nothing Then 'PADS libraries have components with not pins!!
                                    If Not partDecal.Pads Is Nothing Then
                                        ' The full list of pin numbers is gathered before any pad
                                        ' is processed, because GetTerminalsFromPad is given all
                                        ' of the decal's pin numbers for every pad.
                                        Dim allPinNumbers As ArrayList = New ArrayList
                                        For Each pad As clsPADS.PadData In partDecal.Pads
                                            allPinNumbers.Add(pad.pinNo)
                                        Next
                                        For Each pad As clsPADS.PadData In partDecal.Pads
                                            Try
                                                If Not pad.PadStacks Is Nothing Then
                                                    Dim DrillSize As Double 'only need one padstack because we're interested in the drill hole

                                                    ' udtPad is a template that is never added to the
                                                    ' board itself. Its shape is built once from the
                                                    ' pad, then copied into one board pad for each
                                                    ' terminal. Its Name joins the component part number
                                                    ' with the reference designator.
                                                    Dim udtPad As New clsPad

                                                    udtPad.parentobjECAD = objECAD

                                                    DrillSize = 0
                                                    udtPad.PadType = clsPad.enmPadType.THRU
                                                    udtPad.Name = objBaseComponent.PartNumber & ":" & lPartList.RefDesignator
                                                    udtPad.AssPinID = partDecal.Name & ":" & pad.pinNo.ToString

                                                    pad.ToUDT(udtPad.Shape, objECAD.Layers, objECAD)
                                                    Dim p As Point
                                                    For Each padstack As clsPADS.PadStackData In pad.PadStacks
                                                        ' All the listed padstack shapes are handled the
                                                        ' same way. Padstacks of any other shape add nothing
                                                        ' for this pad.
                                                        Select Case padstack.Shape
                                                            Case PadStackData.ShapeEnum.Round,
                                                                    PadStackData.ShapeEnum.Square,
                                                                    PadStackData.ShapeEnum.Annular,
                                                                    PadStackData.ShapeEnum.Odd,
                                                                    PadStackData.ShapeEnum.OvalFinger,
                                                                    PadStackData.ShapeEnum.RectangularFinger,
                                                                    PadStackData.ShapeEnum.RoundThermal,
                                                                    PadStackData.ShapeEnum.SquareThermal,
                                                                    PadStackData.ShapeEnum.RoundAntipad,
                                                                    PadStackData.ShapeEnum.SquareAntipad

                                                                Dim terminals As PinData() = partDecal.GetTerminalsFromPad(pad, allPinNumbers)
                                                                ' Only padstacks at level -2 or 0 are used. Once one
                                                                ' of them yields a non-empty terminal list, the Exit
                                                                ' For further down skips the remaining padstacks of
                                                                ' the pad.
                                                                If Not terminals Is Nothing And (padstack.Level = -2 Or padstack.Level = 0) Then
                                                                    For Each Terms As PinData In terminals
                                                                        Dim diam As Double
                                                                        DrillSize = padstack.DrillSize 'Drill size in PADS architecture is a property of the pad, not the padstack, but since there is always one padstack per pad...
                                                                        If DrillSize < 381000 Then '381000, (basic) = 3810000 (smallest diameter metric)
                                                                            If Header.GetEnumFromVersion(Header.Version) <= PADSVersion.PADSWinVer7 Then 'Assume metric earlier than Version 8-10
                                                                                diam = ConvertUnits(DrillSize, Units, UnitsEnum.Metric)
                                                                            ElseIf Units = UnitsEnum.Mils Then
                                                                                diam = ConvertUnits(DrillSize, UnitsEnum.Mils, UnitsEnum.Metric) 'Probably Imperial value, but strange that header units being read as Mils when they are Metric in 8.5 - may should be Metric
                                                                            Else
                                                                                diam = DrillSize
                                                                            End If
                                                                        Else 'Drilled holes in Version 8-10 files stored in basic units (1/10,000 of mil)
                                                                            diam = ConvertUnits(DrillSize, UnitsEnum.Basic, UnitsEnum.Metric)
                                                                        End If
                                                                        ' The terminal offset is rotated about the decal
                                                                        ' origin by the instance orientation. Mirroring then
                                                                        ' flips only the X offset. For example, with a
                                                                        ' rotated offset X of 2, a part at X 30 and a board
                                                                        ' origin at X 10, the pin lands at 22, or at 18 when
                                                                        ' mirrored.
                                                                        p = Terms.Origin.Rotate(New Point(0, 0, Terms.Origin.Units), lPartList.Orientation)
                                                                        Dim pinX As Double
                                                                        If lPartList.IsMirrored Then
                                                                            pinX = -GetBoardOrigin.ConvertUnits(UnitsEnum.Metric).X - p.ConvertUnits(UnitsEnum.Metric).X + lPartList.Origin.ConvertUnits(UnitsEnum.Metric).X + SystemParams.Origin.ConvertUnits(UnitsEnum.Metric).X
                                                                        Else
                                                                            pinX = -GetBoardOrigin.ConvertUnits(UnitsEnum.Metric).X + p.ConvertUnits(UnitsEnum.Metric).X + lPartList.Origin.ConvertUnits(UnitsEnum.Metric).X + SystemParams.Origin.ConvertUnits(UnitsEnum.Metric).X
                                                                        End If
                                                                        Dim pinY As Double = -GetBoardOrigin.ConvertUnits(UnitsEnum.Metric).Y + p.ConvertUnits(UnitsEnum.Metric).Y + lPartList.Origin.ConvertUnits(UnitsEnum.Metric).Y + SystemParams.Origin.ConvertUnits(UnitsEnum.Metric).Y
                                                                        ' Terminals that fall outside the board produce no
                                                                        ' hole, pin or pad. They are also left out of
                                                                        ' AddedComponents.
                                                                        If IsOnBoard(objECAD, pinX, pinY, diam, False, 0, 0) Then

                                                                            Dim holeOnBoard As clsHole = Nothing
                                                                            ' A drill hole is made only when the padstack has a
                                                                            ' drill. It is added to the board as plated or
                                                                            ' unplated, then tagged with the reference
                                                                            ' designator, the component name and the pin
                                                                            ' position.
                                                                            If DrillSize > 0 Then
                                                                                holeOnBoard = pad.ToUDTDrillHole(HeaderUnits)
                                                                                objECAD.Boards(0).AddExistingHole(padstack.IsPlated, holeOnBoard)
                                                                                holeOnBoard.AssociatedPart = lPartList.RefDesignator
                                                                                holeOnBoard.AssociatedPartNumber = strName
                                                                                holeOnBoard.Xpos = pinX
                                                                                holeOnBoard.Ypos = pinY
                                                                            End If
                                                                            ' Pins are stored once per component, keyed
                                                                            ' "Name:PinNumber". The stored offset is the
                                                                            ' terminal's own offset in the decal, unturned by
                                                                            ' any instance.
                                                                            If Not ComponentContainsPin(objBaseComponent.Name & ":" & Terms.PinNumber, objBaseComponent) Then
                                                                                Dim udtPin As clsPin = objBaseComponent.AddPin
                                                                                udtPin.ID = objBaseComponent.Name & ":" & Terms.PinNumber
                                                                                udtPin.Xpos = Terms.Origin.ConvertUnits(UnitsEnum.Metric).X
                                                                                udtPin.Ypos = Terms.Origin.ConvertUnits(UnitsEnum.Metric).Y
                                                                            End If

                                                                            'If there is a pad on the BoardBase (if objECAD.Boards(o).Pads is nothing then placeholder does not yet exist)
                                                                            If Not udtPad Is Nothing Then
                                                                                If Not udtPad.Shape Is Nothing Then
                                                                                    If Not udtPad.Shape.Extrusions Is Nothing Then
                                                                                        If udtPad.Shape.Extrusions.Length > 0 Then
                                                                                            'PW-1983
                                                                                            'Add a padstack at location into the location of the smt pad
                                                                                            Dim udtPad0 As clsPad = objECAD.Boards(0).AddPad()
                                                                                            ' The pad name has the pin number appended to the
                                                                                            ' template name. For example, part number P,
                                                                                            ' reference C12 and pin 2 give "P:C12:2". The shape
                                                                                            ' is copied, so each board pad owns its own
                                                                                            ' extrusions.
                                                                                            udtPad0.Name = udtPad.Name & ":" & Terms.PinNumber
                                                                                            udtPad0.AssPinID = udtPad.AssPinID
                                                                                            udtPad0.Shape = udtPad.Shape.CopyNoSerialise
                                                                                            ' The copy gets a fresh first instance that points
                                                                                            ' back to the pad itself.
                                                                                            udtPad0.Instances(0) = New clsInstance()
                                                                                            udtPad0.Instances(0).parentComponent = udtPad0
                                                                                            udtPad0.Xpos = pinX
                                                                                            udtPad0.Ypos = pinY
                                                                                            udtPad0.OnTop = instance.OnTop
                                                                                            ' Pads on the underside have their single-layer
                                                                                            ' extrusions moved between layer 0 and the top layer
                                                                                            ' index before rotation. That move decides which
                                                                                            ' rotation sign each extrusion receives below.
                                                                                            If udtPad0.OnTop Then
                                                                                                'already on layer 0
                                                                                            Else
                                                                                                FlipPadExtrusions(udtPad0, objECAD.nLayers - 1) 'will check to see if extrusion is an smt pad (can't have a through hole pad on the solderside)
                                                                                            End If
                                                                                            ' Extrusions on layer 0 turn by minus the instance
                                                                                            ' rotation, and all others turn by plus it. The
                                                                                            ' drill hole's first extrusion follows the pad side
                                                                                            ' in the same way.
                                                                                            If instance.Rotation <> 0 Then
                                                                                                For Each Extrusion As clsExtrusion In udtPad0.Shape.Extrusions
                                                                                                    If Extrusion.zMinLayer <> 0 Then
                                                                                                        Extrusion.Rotate(instance.Rotation)
                                                                                                    Else
                                                                                                        Extrusion.Rotate(-instance.Rotation)
                                                                                                    End If
                                                                                                Next

                                                                                                If Not holeOnBoard Is Nothing Then
                                                                                                    If udtPad0.OnTop Then
                                                                                                        holeOnBoard.Shape.Extrusions(0).Rotate(instance.Rotation)
                                                                                                    Else
                                                                                                        holeOnBoard.Shape.Extrusions(0).Rotate(-instance.Rotation)
                                                                                                    End If
                                                                                                End If

                                                                                            End If

                                                                                            ' A return of 0 means no layer accepted the pad. The
                                                                                            ' last entry of the board Pads array is then dropped
                                                                                            ' by shrinking the array by one, or the array is
                                                                                            ' cleared when only one pad remains.
                                                                                            If AddPadToLayers(udtPad0, objECAD.Layers) = 0 Then 'try to add the pad to empty layers
                                                                                                ' we could end up with a shape that has no extrusions on any layer - if so delete it
                                                                                                If objECAD.Boards(0).nPads > 1 Then
                                                                                                    objECAD.Boards(0).nPads -= 1
                                                                                                    Array.Resize(objECAD.Boards(0).Pads, objECAD.Boards(0).nPads)
                                                                                                Else
                                                                                                    objECAD.Boards(0).nPads = 0
                                                                                                    objECAD.Boards(0).Pads = Nothing
                                                                                                End If
                                                                                            End If
                                                                                        End If
                                                                                    End If
                                                                                End If
                                                                            End If
                                                                            ' The first hole recorded for a pin position is
                                                                            ' kept. Later terminals at the same formatted "x,y"
                                                                            ' do not replace it.
                                                                            If Not AddedComponents.Contains(pinX.ToString & "," & pinY.ToString) Then
                                                                                AddedComponents.Add(pinX.ToString & "," & pinY.ToString, holeOnBoard) 'keep a record of all the padstacks that each have a hole for clsPin processing
                                                                            End If
                                                                        End If
                                                                    Next
                                                                    If terminals.Length > 0 Then Exit For
                                                                End If
                                                        End Select
                                                    Next 'for mutliple padstacks on each pad
                                                End If 'Padstacks have been defined
                                            Catch Ex As Exception 'I don't know the ramifications of losing a pad due to error...an error here is assumed to reflect the pad information structure is different
                                                'I don't know what layers are or what effect 'visualisation/prelayout (?)
                                                'layer numbers may affect pad writing since that is where (I think) it gets layer names?
                                                AddException(New clsPADS.PADSParseException(Ex, clsPADS.PADSParseException.PADSExceptionTypeEnum.PartDecalReadError, clsPADS.PADSParseException.PADSExceptionLevelEnum.padsWarning, "Pad exception",
                                                                                            2289, partDecal.Name, "Pad Exception"))
                                            End Try
                                        Next 'for each pad  in the decal
                                    End If 'PartDecal has pads 
                                End If 'partdecal has pads

                            End If 'objbasecomponent is an existing one
                        End If 'for each partlist in the part
                    Next 'partlist
                End If 'part has partlists (some have none!)
            Next 'partType
        End If 'PartTypes is not nothing
    End Sub

    ''' <summary>
    ''' Add a Pad to the UDT Layers (instead of the BoardBase). 
    ''' </summary>
    ''' <param name="pad"></param>
    ''' <param name="layers"></param>
    ''' <returns>Number of layers pass pad is place into</returns>
    ''' <remarks></remarks>
    Private Function AddPadToLayers(ByVal pad As clsPad, ByVal layers() As clsLayer) As Integer
        'PW-1983
        'Assume only one extrusion per pad
        Dim extrudeLayer As ArrayList = New ArrayList
        ' Counts the distinct layers that received the pad. Only Normal extrusions that start and
        ' end on the same layer count.
        Dim intPlaceHolderPads As Integer = 0
        If Not pad.Shape Is Nothing AndAlso Not pad.Shape.Extrusions Is Nothing Then
            For Each extru As clsExtrusion In pad.Shape.Extrusions
                If extru.ExtrudeType = clsExtrusion.enmExtrudeType.Normal AndAlso extru.zMinLayer = extru.zMaxLayer Then
                    ' A pad is added to each layer at most once, however many extrusions it has
                    ' there. For example, single-layer extrusions on layers 0, 0 and 3 add the pad
                    ' to layers 0 and 3 and return 2.
                    If Not extrudeLayer.Contains(extru.zMinLayer) Then 'one extrusion per layer
                        extrudeLayer.Add(extru.zMinLayer)
                        ' zMinLayer is used directly as an index into layers, so it must lie
                        ' within the array.
                        layers(extru.zMinLayer).AddExistingPad(pad)
                        intPlaceHolderPads += 1 'keep track of how many pads/padstacks have been added to the OutputBase board
                    End If
                End If
            Next
        End If
        Return intPlaceHolderPads
    End Function

    ''' <summary>
    ''' Moves single-layer Normal extrusions between layer 0 and maxLayer in both directions.
    ''' Extrusions on other layers, extrusions spanning several layers and non-Normal extrusions are
    ''' left as they are.
    ''' </summary>
    Private Sub FlipPadExtrusions(ByRef pad As clsPad, ByVal maxLayer As Integer)
        If Not pad.Shape Is Nothing AndAlso Not pad.Shape.Extrusions Is Nothing Then
            For Each extru As clsExtrusion In pad.Shape.Extrusions
                'by convention there can only be one extrusion per pad - assume this is a smt pad
                If extru.ExtrudeType = clsExtrusion.enmExtrudeType.Normal AndAlso extru.zMinLayer = extru.zMaxLayer Then
                    If extru.zMinLayer = 0 Then    'flip to solder-side
                        extru.zMinLayer = maxLayer
                        extru.zMaxLayer = maxLayer
                    ElseIf extru.zMinLayer = maxLayer Then
                        extru.zMinLayer = 0
                        extru.zMaxLayer = 0
                    End If
                End If
            Next
        End If
    End Sub

#End Region 'Subs

#Region "Functions"

    ''' <summary>
    ''' A linear search of the component's pins for an exact ID match. It returns False when the
    ''' component or its pin list is Nothing.
    ''' </summary>
    Private Function ComponentContainsPin(ByVal pinId As String, ByVal comp As clsComponent) As Boolean
        If Not comp Is Nothing Then
            If Not comp.Pins Is Nothing Then
                For Each pin As clsPin In comp.Pins
                    If pin.ID = pinId Then Return True
                Next
            End If
        End If
        Return False
    End Function

    ''' <summary>
    ''' PW-2032: We may already find the correct decal id for the component/decal instance by the code that interegates the list of decals on the
    ''' decal type by relating to the decal list for that decal type (using AltDecalNumber as the index).
    ''' But, maybe we should get the decal by scanning the decal list for the one with the required NAME - i.e. the unique name which
    ''' combines the part type name with the decal name) - this function does that.
    ''' </summary>
    ''' <param name="decalName">Concatenated name of part type and decal.</param>
    ''' <returns>PartDecalItem</returns>
    ''' <remarks></remarks>
    Private Function FindDecalByName(ByVal decalName As String) As clsPADS.PartDecalItem
        ' For example, "CAP@C0805" is matched as "C0805". A name without "@" is matched whole.
        Dim sAr As String() = decalName.Split("@".ToCharArray)
        If Not sAr Is Nothing Then
            Dim sDecalNamePart As String = sAr(sAr.Length - 1)
            If Not PartDecals Is Nothing Then
                For Each decal As clsPADS.PartDecalItem In PartDecals
                    ' The first decal in PartDecals whose name matches exactly is returned.
                    ' Nothing is returned when there is no match or no decal list.
                    If decal.Name = sDecalNamePart Then
                        Return decal
                    End If
                Next
            End If
        End If
        Return Nothing
    End Function

    ''' <summary>
    ''' Keeps, in their original order, only the components of Boards(0) that have at least one
    ''' instance. For example, components A with 2 instances, B with none and C with 1 leave [A, C]
    ''' and nComponents = 2. When none remain, Components becomes Nothing and the count becomes 0.
    ''' </summary>
    Public Sub ClearUnusedComponents(ByVal objECAD As clsUDTDEF)
        Dim newComponents() As clsComponent = Nothing
        Dim nnewComponents As Integer
        If Not objECAD.Boards(0).Components Is Nothing Then
            For Each component As clsComponent In objECAD.Boards(0).Components
                If Not component.Instances Is Nothing AndAlso component.Instances.Length > 0 Then
                    ' The array grows by one slot for each kept component, so its length always
                    ' equals the running count.
                    ReDim Preserve newComponents(nnewComponents)
                    newComponents(nnewComponents) = component
                    nnewComponents += 1
                End If
            Next
            objECAD.Boards(0).Components = newComponents
            If Not newComponents Is Nothing Then
                objECAD.Boards(0).nComponents = newComponents.Length
            Else
                objECAD.Boards(0).nComponents = 0
            End If
        End If

    End Sub

#End Region 'Functions 

    ''' <summary>
    ''' An entry matching both name and number is updated in place; otherwise a new entry is created
    ''' and stored. Either way the entry now held in AttributeInfo is returned.
    ''' </summary>
    Public Function AddAttribute(ByVal attName As String, ByVal attNumber As String, ByVal PropertyNames() As String, ByVal PropertyValues() As String) As AttributeEntry
        Dim newAttEntry As AttributeEntry = Nothing
        ' AttributeInfo is created on first use, so the new entry below always has a collection to
        ' go into.
        If AttributeInfo Is Nothing Then AttributeInfo = New Attributes
        If Not AttributeInfo Is Nothing AndAlso Not AttributeInfo.AttEntries Is Nothing Then
            For Each att As AttributeEntry In AttributeInfo.AttEntries
                ' Both the name and the number must match. The same name with a different number
                ' gives a separate entry.
                If att.Name = attName And att.Number = attNumber Then
                    newAttEntry = att
                    Exit For
                End If
            Next
        End If
        If newAttEntry Is Nothing Then
            newAttEntry = New AttributeEntry(attName, attNumber, PropertyNames, PropertyValues)
            AttributeInfo.AddEntry(newAttEntry)
        Else
            newAttEntry.SetProperties(PropertyNames, PropertyValues)
        End If
        Return newAttEntry
    End Function

#End Region 'Methods

End Class 'clsPADS 
