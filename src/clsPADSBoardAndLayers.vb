' Converts board outlines, vias and the layer stack between the cwUDTDEF model and this PADS
' model, and supplies the layer queries and line-reading helpers that the conversion uses.
' FromUDTBoard fills LayerInfo first, either from the UDT layers or as a default stack sized to
' the board height, and then turns the leading board shape run into BOARD line data in Lines.
' ToUDTBoard goes the other way: it walks the routing layers, writes each one into the UDT layers,
' and builds outline and cutout extrusions from each layer's line pieces. Heights and thicknesses
' are summed from LayerInfo and returned in metric. The stream helpers share one cached line list
' and the shared curPos index into it.
Imports System.IO
Imports cwUDTDEF
Imports cwPADSUDT.clsPADS.PieceData
Imports cwPADSUDT.clsPADS.LineDataCollection
Imports cwPADSUDT.clsPADS.Attributes
Imports cwPADSUDT.clsPADS.AttributeEntry
Imports cwPADSUDT.clsPADS.Attribute
Imports cwPADSUDT.clsPADS.LayerData
Imports cwPADSUDT.clsPADS.LayerNameItems
Imports cwPADSUDT.clsPADS.SignalLayerInfoItems
Imports cwPADSUDT.clsPADS.Layer
Imports cwPADSUDT.clsPADS.FileHeader
Imports cwPADSUDT.clsPADS.RemarkHeaderItem
Imports cwPADSUDT.clsPADS.ReuseBlocks
Imports cwPADSUDT.clsPADS.SystemParameters
Imports cwPADSUDT.clsPADS.SystemAttribsItems
Imports cwPADSUDT.clsPADS.SpecctraNetsItem
Imports cwPADSUDT.clsPADS.SpecctraQSetItem
Imports cwPADSUDT.clsPADS.SpecctraPinOver
Imports cwPADSUDT.clsPADS.PartsList
Imports cwPADSUDT.clsPADS.ViaTypeItems
Imports cwPADSUDT.clsPADS.RouteList
Imports cwPADSUDT.clsPADS.RadialRouteList
Imports cwPADSUDT.clsPADS.CopperPourItems
Imports cwPADSUDT.clsPADS.CopperAreaDataInfo
Imports cwPADSUDT.clsPADS.KeepOutDataInfo
Imports cwPADSUDT.clsPADS.preferences
Imports cwPADSUDT.clsPADS.Preference
Imports cwPADSUDT.clsPADS.PartTypeItem
Imports cwPADSUDT.clsPADS.ComponentTieNet
Imports cwPADSUDT.clsPADS.ComponentTieTemplate
Imports cwPADSUDT.clsPADS.PinSwapList
Imports cwPADSUDT.clsPADS.SuperEquivalenceItem
Imports cwPADSUDT.clsPADS.JEDECPacksItems
Imports cwPADSUDT.clsPADS.ComponentPieces
Imports cwPADSUDT.clsPADS.PartDecalItem
Imports cwPADSUDT.clsPADS.FlowtoList
Imports cwPADSUDT.clsPADS.GateNames
Imports cwPADSUDT.clsPADS.AltPinType
Imports cwPADSUDT.clsPADS.SilkPinType
Imports cwPADSUDT.clsPADS.PisMap
Imports cwPADSUDT.clsPADS.PiosMap
Imports cwPADSUDT.clsPADS.AttributeMap
Imports cwPADSUDT.clsPADS.PadItem
Imports cwPADSUDT.clsPADS.PadStackItem
Imports cwPADSUDT.clsPADS.CopperPadDataInfo
Imports cwPADSUDT.clsPADS.DrillPadDataInfo
Imports cwPADSUDT.clsPADS.PadTypeItems
Imports cwPADSUDT.clsPADS.LineLibHeader
Imports cwPADSUDT.clsPADS.LineLibItem
Imports cwPADSUDT.clsPADS.LineData
Imports cwPADSUDT.clsPADS.DxfInfo
Imports cwPADSUDT.clsPADS.TextData
Imports cwPADSUDT.clsPADS.FlowRouteItem
Imports cwPADSUDT.clsPADS.SignalTestAssigns
Imports cwPADSUDT.clsPADS.Assignments
Imports cwPADSUDT.clsPADS.AlgoPreferences
Imports cwPADSUDT.clsPADS.AttributeException
Imports cwPADSUDT.clsPADS.AltPadstackItems
Imports cwPADSUDT.clsPADS.ModelList
Imports cwLanguage.clsLanguage
Imports cwOPTDEF
Imports cwPADSUDT.clsPADS.PieceData.enumCapType
Imports cwPADSUDT.clsPADS.PieceData.enumArcType

Partial Public Class clsPADS
    Inherits clsPADSBase

#Region "Common Class Variables"
    ''' <summary>
    ''' Read position into the shared line cache used by ReadLineFromStream, EndOfStream and
    ''' SeekNextEntry; being Shared, one position serves every clsPADS instance.
    ''' </summary>
    Private Shared curPos As Integer
#End Region

#Region "Common Public Consts"
#End Region

#Region "Common Shared Vars"
#End Region
    ''' <summary>
    ''' Reads a component height in metric from the attribute properties, trying "Geometry.Height"
    ''' first and then "Height"; returns 0 when atts is Nothing, neither key exists or no value
    ''' parses.
    ''' </summary>
    Public Shared Function GetHeightFromAttributeEntry(ByVal atts As AttributeEntry) As Double
        If Not atts Is Nothing Then
            ' A bare number here is taken as millimetres, because the first test after stripping
            ' "MM" already accepts it. If nothing parses, control falls through to the "Height"
            ' key.
            If atts.Properties.ContainsKey("Geometry.Height") Then
                Dim str As String = atts.Properties("Geometry.Height").ToString
                str = str.ToUpper.Replace("MM", "").Trim
                If IsNumericRegional(str) Then
                    Return ConvertToDouble(str)
                Else
                    ' Unit suffixes are stripped one after another on the same string, so each
                    ' later test also sees the earlier removals. Longer suffixes come first
                    ' ("INCHES" before "INCH", "MILS" before "MIL") so the whole word goes;
                    ' stripping "INCH" from "INCHES" would leave "ES" and fail. Example: "12.5
                    ' MILS" fails as mm, dbunit, inches, inch and quote, then becomes "12.5" once
                    ' "MILS" is removed and is converted from mils.
                    str = str.ToUpper.Replace("DBUNIT", "").Trim
                    If IsNumericRegional(str) Then
                        Return ConvertUnits(ConvertToDouble(str), UnitsEnum.Basic, UnitsEnum.Metric)
                    Else
                        str = str.ToUpper.Replace("INCHES", "").Trim
                        If IsNumericRegional(str) Then
                            Return ConvertUnits(ConvertToDouble(str), UnitsEnum.Inches, UnitsEnum.Metric)
                        Else
                            str = str.ToUpper.Replace("INCH", "").Trim
                            If IsNumericRegional(str) Then
                                Return ConvertUnits(ConvertToDouble(str), UnitsEnum.Inches, UnitsEnum.Metric)
                            Else
                                ' A double quote marks inches, so a value like 0.1 followed by a
                                ' quote becomes 0.1 inch converted to metric.
                                str = str.ToUpper.Replace("""", "").Trim
                                If IsNumericRegional(str) Then
                                    Return ConvertUnits(ConvertToDouble(str), UnitsEnum.Inches, UnitsEnum.Metric)
                                Else
                                    str = str.ToUpper.Replace("MILS", "").Trim
                                    If IsNumericRegional(str) Then
                                        Return ConvertUnits(ConvertToDouble(str), UnitsEnum.Mils, UnitsEnum.Metric)
                                    Else
                                        str = str.ToUpper.Replace("MIL", "").Trim
                                        If IsNumericRegional(str) Then
                                            Return ConvertUnits(ConvertToDouble(str), UnitsEnum.Mils, UnitsEnum.Metric)
                                        End If
                                    End If
                                End If
                            End If
                        End If
                    End If
                End If
            End If
            ' Unlike "Geometry.Height", a bare number under "Height" is read in
            ' SystemParameterUnits before any suffix checks run.
            If atts.Properties.ContainsKey("Height") Then
                Dim str As String = atts.Properties("Height").ToString
                If IsNumericRegional(str) Then
                    Return ConvertUnits(ConvertToDouble(str), SystemParameterUnits, UnitsEnum.Metric)
                Else
                    str = str.ToUpper.Replace("MM", "").Trim
                    If IsNumericRegional(str) Then
                        Return ConvertToDouble(str)
                    Else
                        str = str.ToUpper.Replace("DBUNIT", "").Trim
                        If IsNumericRegional(str) Then
                            Return ConvertUnits(ConvertToDouble(str), UnitsEnum.Basic, UnitsEnum.Metric)
                        Else
                            str = str.ToUpper.Replace("INCHES", "").Trim
                            If IsNumericRegional(str) Then
                                Return ConvertUnits(ConvertToDouble(str), UnitsEnum.Inches, UnitsEnum.Metric)
                            Else
                                str = str.ToUpper.Replace("INCH", "").Trim
                                If IsNumericRegional(str) Then
                                    Return ConvertUnits(ConvertToDouble(str), UnitsEnum.Inches, UnitsEnum.Metric)
                                Else
                                    str = str.ToUpper.Replace("""", "").Trim
                                    If IsNumericRegional(str) Then
                                        Return ConvertUnits(ConvertToDouble(str), UnitsEnum.Inches, UnitsEnum.Metric)
                                    Else
                                        str = str.ToUpper.Replace("MILS", "").Trim
                                        If IsNumericRegional(str) Then
                                            Return ConvertUnits(ConvertToDouble(str), UnitsEnum.Mils, UnitsEnum.Metric)
                                        Else
                                            str = str.ToUpper.Replace("MIL", "").Trim
                                            If IsNumericRegional(str) Then
                                                Return ConvertUnits(ConvertToDouble(str), UnitsEnum.Mils, UnitsEnum.Metric)
                                            End If
                                        End If
                                    End If
                                End If
                            End If

                        End If
                    End If
                End If
            End If
        End If
        Return 0
    End Function
    ''' <summary>
    ''' Returns the point (0,0) in Me.Units on both the normal and the exception path.
    ''' </summary>
    Private Function GetBoardOrigin() As clsPADS.Point
        Try
            'get the dimension of the board
            Dim brdLines As LineDataCollection = Me.Lines.GetByType(cwPADSUDT.clsPADS.LineDataCollection.LineDataTypeEnum.BOARD)
            Return New cwPADSUDT.clsPADS.Point(0, 0, Me.Units)
        Catch ex As Exception
            Return New cwPADSUDT.clsPADS.Point(0, 0, Me.Units)
        End Try

    End Function
    ''' <summary>
    ''' Replaces the whole LayerInfo with a default stack built from the given thickness and units.
    ''' </summary>
    Private Sub SetBoardThickness(ByVal thickness As Double, ByVal Units As clsPADS.UnitsEnum)
        Me.LayerInfo = cwPADSUDT.clsPADS.LayerData.CreateDefaultLayer(thickness, Units)
    End Sub
    ''' <summary>
    ''' Builds Me.Vias from the first UDT board's vias and keeps only the first via of each name;
    ''' the array is refilled from index 0 and grows one slot per new name. A model whose first
    ''' board has no vias leaves Me.Vias unchanged, and Boards must hold at least one board.
    ''' </summary>
    Private Sub FromUDTVias(ByVal objECAD As cwUDTDEF.clsUDTDEF, ByVal units As clsPADS.UnitsEnum)
        Dim str As New ArrayList
        Dim i As Integer = 0
        If Not objECAD Is Nothing Then
            If Not objECAD.Boards(0).Vias Is Nothing Then
                For Each via As cwUDTDEF.clsVia In objECAD.Boards(0).Vias
                    If Not str.Contains(via.Name) Then
                        str.Add(via.Name)
                        ReDim Preserve Me.Vias(i)
                        Me.Vias(i) = New clsPADS.ViaTypeItems(via, units, Me)
                        i += 1
                    End If
                Next
            End If
        End If

    End Sub
    ''' <summary>
    ''' Replaces LayerInfo with one built from every UDT layer, in the given units.
    ''' </summary>
    Private Sub FromUDTLayers(ByVal objECAD As cwUDTDEF.clsUDTDEF, ByVal units As clsPADS.UnitsEnum)
        Dim lyrs() As cwUDTDEF.clsLayer = objECAD.Layers
        Me.LayerInfo = New cwPADSUDT.clsPADS.LayerData(lyrs, units)
    End Sub
    ''' <summary>
    ''' Collects the leading run of extrusions that share the first extrusion's zMinLayer into one
    ''' new geometry. The loop stops at the first change of layer, so the result holds at most one
    ''' geometry, and it is Nothing when the board or its shape is Nothing or there are no
    ''' extrusions. Example: extrusions on layers 3, 3, 5 give one geometry holding the two layer-3
    ''' extrusions.
    ''' </summary>
    Private Function GetBoardShapesByLayer(ByVal brd As cwUDTDEF.clsBoard) As cwUDTDEF.clsBaseGeometry()
        Dim bgs As cwUDTDEF.clsBaseGeometry() = Nothing
        Dim shpCnt As Integer = 0
        Dim shapeLayerIndex, lstLayerIndex As Integer

        lstLayerIndex = -1
        Dim bGeo As cwUDTDEF.clsBaseGeometry = Nothing

        If Not brd Is Nothing Then
            If Not brd.Shape Is Nothing Then
                For Each extrusion As cwUDTDEF.clsExtrusion In brd.CopyOf.Shape.Extrusions
                    shapeLayerIndex = extrusion.zMinLayer
                    ' The first extrusion always differs from the -1 start value, so a geometry
                    ' exists before AddExistingExtrusion is first called.
                    If shapeLayerIndex <> lstLayerIndex Then
                        If shpCnt > 0 Then
                            Exit For
                        End If
                        bGeo = New cwUDTDEF.clsBaseGeometry()
                        ReDim Preserve bgs(shpCnt)
                        bgs(shpCnt) = bGeo
                        shpCnt += 1
                    End If
                    lstLayerIndex = shapeLayerIndex
                    bGeo.AddExistingExtrusion(extrusion)
                Next
            End If

        End If
        Return bgs
    End Function
    ''' <summary>
    ''' Converts each UDT board's shape into LineData entries in Lines and returns the piece count
    ''' of the last entry added, or 0 when nothing was added. Layers are loaded before any shape is
    ''' mapped to a PADS layer number.
    ''' </summary>
    Private Function FromUDTBoard(ByVal objECAD As cwUDTDEF.clsUDTDEF, ByVal Units As clsPADS.UnitsEnum) As Integer
        Dim brdGeometries As cwUDTDEF.clsBaseGeometry()
        Dim myLineData As LineData = Nothing
        Dim brd As New cwUDTDEF.clsBoard

        If Me.Lines Is Nothing Then Me.Lines = New LineDataCollection


        If Not objECAD.Layers Is Nothing Then
            FromUDTLayers(objECAD, Units)
        End If


        For Each udtBrd As cwUDTDEF.clsBoard In objECAD.Boards
            brdGeometries = GetBoardShapesByLayer(udtBrd)
            ' The board height is used only while LayerInfo is still Nothing, that is when no
            ' layer stack was loaded above or already present.
            If Me.LayerInfo Is Nothing Then
                SetBoardThickness(udtBrd.Height, Units)
            End If
            If Not brdGeometries Is Nothing Then
                ' Geometries are walked from last to first. The last gets the "BOARD" type with a
                ' piece type chosen from its first extrusion, and any earlier ones become closed
                ' "LINES". Names are "BOARD" plus the geometry index, e.g. "BOARD0". The same brd
                ' object is reused, with its Shape swapped on each pass.
                For lyr As Integer = brdGeometries.Length - 1 To 0 Step -1
                    brd.Shape = brdGeometries(lyr)

                    If lyr = brdGeometries.Length - 1 Then
                        myLineData = New LineData("BOARD" & lyr.ToString, _
                            "BOARD", _
                            "0", _
                            "0", _
                            brdGeometries(lyr).Extrusions.Length.ToString, _
                            "", "", "")
                        ' The PADS layer number is taken from the zMinLayer of the geometry's
                        ' first extrusion.
                        myLineData.Pieces = cwPADSUDT.clsPADS.PieceData.FromUDT(GetPieceTypeName("BOARD", brd.Shape.Extrusions(0)), brd, Units, 0, 0, Me.GetLayerNoFromUDTIndex(brd.Shape.Extrusions(0).zMinLayer))
                    Else
                        myLineData = New cwPADSUDT.clsPADS.LineData("BOARD" & lyr.ToString, _
                           "LINES", _
                           "0", _
                           "0", _
                           brdGeometries(lyr).Extrusions.Length.ToString, _
                           "", "", "")
                        myLineData.Pieces = cwPADSUDT.clsPADS.PieceData.FromUDT("CLOSED", _
                                                                        brd, _
                                                                        Units, 0, 0, _
                                                                        Me.GetLayerNoFromUDTIndex(brd.Shape.Extrusions(0).zMinLayer))
                    End If
                    Me.Lines.Add(myLineData)
                    FromUDTBoard = myLineData.NoPieces
                Next
            End If

        Next


    End Function
    ''' <summary>
    ''' Returns the index of the first layer that matches both number and type. When none matches or
    ''' layers is Nothing it returns 0, so a miss looks the same as a match on the first layer.
    ''' </summary>
    Private Function GetUDTLayerIndexFromNumber(ByVal layers() As cwUDTDEF.clsLayer, ByVal layerNumber As Integer, ByVal layerType As cwUDTDEF.clsLayer.layerType) As Integer
        If Not layers Is Nothing Then
            For i As Integer = 0 To layers.Length - 1
                If layers(i).number = layerNumber And layers(i).type = layerType Then Return i
            Next
        End If
        Return 0
    End Function
    ''' <summary>
    ''' Builds a UDT board from the first BOARD entry in Lines and the routing layers, and always
    ''' returns a board with one instance, even when Lines or the BOARD data is missing.
    ''' </summary>
    Private Function ToUDTBoard(ByVal objRevisions As cwUDTDEF.clsECADRevisions) As cwUDTDEF.clsBoard
        Dim returnBrd As cwUDTDEF.clsBoard = Nothing
        Dim outline As cwUDTDEF.clsExtrusion = Nothing
        Dim cutout As cwUDTDEF.clsExtrusion = Nothing
        Dim myLineData As LineData
        Dim cutoutNo As Integer
        If Not Me.Lines Is Nothing Then
            ' Layers are processed in the order ReverseLayerDefinitions returns; the last one
            ' processed is the only one that gets no second layer write and sets no zMaxLayer.
            Dim tmpRevLayers() As cwPADSUDT.clsPADS.Layer = Me.ReverseLayerDefinitions(Me.GetRoutingLayers)
            Dim brdData As LineDataCollection = Me.Lines.GetByType(LineDataCollection.LineDataTypeEnum.BOARD)
            Dim brdThickness As Double = Me.GetBoardThickness

            If Not brdData Is Nothing Then

                myLineData = brdData(0)
                returnBrd = objRevisions.objECAD.AddBoard()
                Dim brdInstance As cwUDTDEF.clsInstance = returnBrd.AddInstance()
                ' The origin is converted to metric in place on the stored LineData.
                myLineData.Origin.ConvertUnits(cwPADSUDT.clsPADS.UnitsEnum.Metric)
                brdInstance.OnTop = True
                returnBrd.Name = objRevisions.BoardName
                returnBrd.Type = cwUDTDEF.clsBaseComponent.ComponentType.BOARD
                Me.SetPropertiesFromAtts(returnBrd, "PCB", Me.GetPCBAttributes(Me.AttributeInfo))
                If Not tmpRevLayers Is Nothing Then
                    For rl As Integer = 0 To tmpRevLayers.Length - 1
                        Dim pLayer As cwPADSUDT.clsPADS.Layer = tmpRevLayers(rl)
                        ' Each layer is written to the UDT layers with the flag False, and every
                        ' layer except the last is written a second time with the flag True.
                        pLayer.ToUDT(objRevisions.objECAD, Me.Units, cwPADSUDT.clsPADS.UnitsEnum.Metric, False)
                        If rl <> tmpRevLayers.Length - 1 Then
                            pLayer.ToUDT(objRevisions.objECAD, Me.Units, cwPADSUDT.clsPADS.UnitsEnum.Metric, True)
                        End If
                        Dim udtLayerIdx As Integer = Me.GetUDTLayerIndexFromNumber(objRevisions.objECAD.Layers, pLayer.Number, cwUDTDEF.clsLayer.layerType.metalization)
                        ' A new outline starts for each layer that has lines, unless
                        ' PADSOnlyTopAndBottomLayers is set. With that option only the first layer
                        ' with lines starts one, and later layers only extend its zMaxLayer.
                        ' Starting an outline resets cutout, so zMax updates go only to cutouts
                        ' from the new layer.
                        If (Not pLayer.Lines Is Nothing) And ((outline Is Nothing) Or Not cwOPTDEF.clsOptions.Instance.PADSOnlyTopAndBottomLayers) Then
                            cutout = Nothing
                            outline = returnBrd.Shape.AddExtrusion()
                            outline.ExtrudeType = cwUDTDEF.clsExtrusion.enmExtrudeType.etBrdOutline
                            outline.Name = cwOPTDEF.clsOptions.Instance.GetCADFeatureName(cwUDTDEF.clsBaseComponent.ComponentType.BOARDOUTLINE) & " " & pLayer.LayerName
                            outline.zMinDef = cwUDTDEF.clsExtrusion.enmZdefinition.zdefExplict
                            outline.zMaxDef = cwUDTDEF.clsExtrusion.enmZdefinition.zdefAuto
                            outline.zMinLayer = udtLayerIdx
                            For Each lnData As LineData In pLayer.Lines
                                For Each lineDataPiece As cwPADSUDT.clsPADS.PieceData In lnData.Pieces
                                    Select Case lineDataPiece.PieceType
                                        Case "CLOSED"
                                            ' Pieces are placed at the system origin plus the
                                            ' line's own origin.
                                            lineDataPiece.ToUDT(outline, Me.SystemParams.Origin.X + lnData.Origin.X, Me.SystemParams.Origin.Y + lnData.Origin.Y, Nothing, False)
                                        Case "CIRCLE"
                                            lineDataPiece.ToUDT(outline, Me.SystemParams.Origin.X + lnData.Origin.X, Me.SystemParams.Origin.Y + lnData.Origin.Y, Nothing, False)
                                        ' Every board cutout piece gets its own extrusion starting
                                        ' at this layer, numbered in order across all layers
                                        ' ("Cutout 1", "Cutout 2", ...).
                                        Case "BRDCLS", "BRDCIR"
                                            cutoutNo += 1
                                            cutout = returnBrd.Shape.AddExtrusion()
                                            cutout.Name = "Cutout " & CStr(cutoutNo)
                                            cutout.ExtrudeType = cwUDTDEF.clsExtrusion.enmExtrudeType.etCutout
                                            cutout.zMinDef = cwUDTDEF.clsExtrusion.enmZdefinition.zdefExplict
                                            cutout.zMaxDef = cwUDTDEF.clsExtrusion.enmZdefinition.zdefAuto
                                            cutout.zMinLayer = udtLayerIdx
                                            lineDataPiece.ToUDT(cutout, Me.SystemParams.Origin.X + lnData.Origin.X, Me.SystemParams.Origin.Y + lnData.Origin.Y, Nothing, False)
                                    End Select
                                Next
                            Next
                        End If
                        ' For every layer but the last, the current outline and the most recent
                        ' cutout have their top bound moved to this layer, so their z range spans
                        ' from the layer where they began to the latest layer processed.
                        If rl <> tmpRevLayers.Length - 1 Then
                            If Not outline Is Nothing Then outline.zMaxLayer = udtLayerIdx
                            If Not cutout Is Nothing Then cutout.zMaxLayer = udtLayerIdx
                        End If
                    Next
                End If

            End If
        End If
        If returnBrd Is Nothing Then
            returnBrd = objRevisions.objECAD.AddBoard()
            Dim brdInstance As cwUDTDEF.clsInstance = returnBrd.AddInstance()
        End If
        Return returnBrd
    End Function
    ''' <summary>
    ''' Restacks the UDT layers so that each lowerBound equals the previous layer's upperBound and
    ''' each upperBound is lowerBound plus height; the first layer keeps its lowerBound. Example:
    ''' heights 0.035 and 1.5 starting from lowerBound 0 give 0 to 0.035 and 0.035 to 1.535. Returns
    ''' False only when there are no layers.
    ''' </summary>
    Private Function AdjustLayerBounds(ByVal objRevisions As cwUDTDEF.clsECADRevisions) As Boolean
        If IsNothing(objRevisions.objECAD.Layers) Then Return False
        For lyrCnt As Integer = 0 To objRevisions.objECAD.Layers.Count - 1

            If lyrCnt > 0 Then
                objRevisions.objECAD.Layers(lyrCnt).lowerBound = objRevisions.objECAD.Layers(lyrCnt - 1).upperBound
            End If
            objRevisions.objECAD.Layers(lyrCnt).upperBound = objRevisions.objECAD.Layers(lyrCnt).lowerBound + objRevisions.objECAD.Layers(lyrCnt).height
        Next
        Return True
    End Function
    ''' <summary>
    ''' With a single layer, number 1 is not the bottom and any other number is. Otherwise a layer
    ''' is the bottom when GetLayerIndex maps lyrNumber to index 0, for example level 0 or a signal
    ''' layer that comes first in the array. layers must not be Nothing.
    ''' </summary>
    Function IsBottom(ByVal layers() As cwUDTDEF.clsLayer, ByVal lyrNumber As Integer) As Boolean
        If layers.Length = 1 Then
            If lyrNumber = 1 Then
                Return False
            Else
                Return True
            End If
        Else
            Return GetLayerIndex(layers, lyrNumber) = 0
        End If
    End Function
    ''' <summary>
    ''' Sums the dielectric and copper thickness, converted to metric, of every layer whose number
    ''' is at most lyrNumber. Example: layers 1 and 2, each 0.2 mm with 0.035 mm copper, give 0.235
    ''' for lyrNumber 1 and 0.47 for 2. Any exception, such as a missing LayerInfo, returns the sum
    ''' reached so far.
    ''' </summary>
    Public Function GetLayerHeight(ByVal lyrNumber As Integer) As Double
        Dim myHeight As Double = 0
        Try
            For Each layer As clsPADS.Layer In Me.LayerInfo.ChildInstances
                If layer.Number <= lyrNumber Then
                    myHeight += Me.ConvertUnits(layer.LayerThickness, Me.Units, clsPADS.UnitsEnum.Metric)
                    myHeight += Me.ConvertUnits(layer.CopperThickness, Me.Units, clsPADS.UnitsEnum.Metric)
                End If
            Next
        Catch ex As Exception
        End Try
        Return myHeight
    End Function
    ''' <summary>
    ''' Maps a level to an array index: -2 is the last layer, -1 the middle, 0 the first, and level
    ''' 2 on a one-layer array is 0. Any other level gives the position of the first Signal layer
    ''' with that number, counting all layers before it, or -1 when none matches or layers is
    ''' Nothing.
    ''' </summary>
    Public Shared Function GetLayerIndex(ByVal layers() As cwUDTDEF.clsLayer, ByVal level As Integer) As Integer
        Dim index As Integer = 0
        If Not layers Is Nothing Then
            If level = -2 Then Return layers.Length - 1
            ' The division yields a Double that is rounded half to even on return: 4 layers give
            ' 1.5, returned as 2, and 6 layers give 2.5, also returned as 2.
            If level = -1 Then Return ((layers.Length - 1) / 2)
            If level = 0 Then Return 0
            If layers.Length = 1 And level = 2 Then Return 0
            For Each layer As cwUDTDEF.clsLayer In layers
                If layer.number = level And layer.type = cwUDTDEF.clsLayer.layerType.Signal Then
                    Return index
                Else
                    index += 1
                End If
            Next
        End If
        Return -1
    End Function
    ''' <summary>
    ''' Returns the first layer whose net list holds exactly Net; Nothing for an empty name, no
    ''' match or any exception.
    ''' </summary>
    Public Function GetLayerByNet(ByVal Net As String) As clsPADS.Layer
        Try
            If Net = "" Then Return Nothing
            Dim nets() As String
            For Each layer As clsPADS.Layer In Me.LayerInfo.ChildInstances
                nets = layer.GetNets
                If Not nets Is Nothing Then
                    If nets.Contains(Net) Then
                        Return layer
                    End If
                End If
            Next

        Catch ex As Exception
        End Try
        Return Nothing
    End Function
    ''' <summary>
    ''' Returns the first layer with the given number, or Nothing when there is none or LayerInfo
    ''' cannot be read.
    ''' </summary>
    Public Function GetLayerByNumber(ByVal layerNumber As Integer) As clsPADS.Layer
        Try
            For Each layer As clsPADS.Layer In Me.LayerInfo.ChildInstances
                If layer.Number = layerNumber Then
                    Return layer
                End If
            Next
        Catch ex As Exception
        End Try
        Return Nothing
    End Function
    ''' <summary>
    ''' Returns the routing layers in LayerInfo order, or Nothing when there are none or LayerInfo
    ''' is missing.
    ''' </summary>
    Public Function GetRoutingLayers() As clsPADS.Layer()
        Dim layers() As clsPADS.Layer = Nothing
        Dim cnt As Integer = 0
        Try
            For Each layer As clsPADS.Layer In Me.LayerInfo.ChildInstances
                If layer.IsRouting Then
                    ReDim Preserve layers(cnt)
                    layers(cnt) = layer
                    cnt += 1
                End If
            Next
        Catch ex As Exception

        End Try
        Return layers
    End Function
    ''' <summary>
    ''' Total stack height in metric: the dielectric and copper thickness of every layer, each
    ''' converted from Me.Units. Returns 0 when LayerInfo is missing.
    ''' </summary>
    Public Function GetBoardThickness() As Double
        Dim myHeight As Double = 0
        Try
            For Each layer As clsPADS.Layer In Me.LayerInfo.ChildInstances
                myHeight += Me.ConvertUnits(layer.LayerThickness, Me.Units, clsPADS.UnitsEnum.Metric)
                myHeight += Me.ConvertUnits(layer.CopperThickness, Me.Units, clsPADS.UnitsEnum.Metric)
            Next
        Catch ex As Exception
        End Try
        Return myHeight
    End Function
    Public Property ParseMessages() As ArrayList
        Get
            Return mParseMessages
        End Get
        Set(ByVal value As ArrayList)
            mParseMessages = value
        End Set
    End Property
    Public Property ParseWarnings() As ArrayList
        Get
            Return mParseWarnings
        End Get
        Set(ByVal value As ArrayList)
            mParseWarnings = value
        End Set
    End Property
    Public Property ParseErrors() As ArrayList
        Get
            Return mParseErrors
        End Get
        Set(ByVal value As ArrayList)
            mParseErrors = value
        End Set
    End Property
    Public Property Header() As FileHeader
        Get
            Return mHeader
        End Get
        Set(ByVal value As FileHeader)
            mHeader = value
        End Set
    End Property
    Public Property SystemParams() As SystemParameters
        Get
            Return mSystemParams
        End Get
        Set(ByVal value As SystemParameters)
            mSystemParams = value
        End Set
    End Property
    Public Property Parts() As PartsList()
        Get
            Return mParts
        End Get
        Set(ByVal value As PartsList())
            mParts = value
        End Set
    End Property
    Public Property Vias() As ViaTypeItems()
        Get
            Return mVias
        End Get
        Set(ByVal value As ViaTypeItems())
            mVias = value
        End Set
    End Property
    Public Property Routes() As RouteList()
        Get
            Return mRoutes
        End Get
        Set(ByVal value As RouteList())
            mRoutes = value
        End Set
    End Property
    Public Property CopperPours() As CopperPourItems()
        Get
            Return mCopperPours
        End Get
        Set(ByVal value As CopperPourItems())
            mCopperPours = value
        End Set
    End Property
    Public Property PartTypes() As PartTypeItem()
        Get
            Return mPartTypes
        End Get
        Set(ByVal value As PartTypeItem())
            mPartTypes = value
        End Set
    End Property
    Public Property PartDecals() As PartDecalItem()
        Get
            Return mPartDecals
        End Get
        Set(ByVal value As PartDecalItem())
            mPartDecals = value
        End Set
    End Property
    Public Property AttributeInfo() As Attributes
        Get
            Return mAttributeInfo
        End Get
        Set(ByVal value As Attributes)
            mAttributeInfo = value
        End Set
    End Property
    ''' <summary>
    ''' Board outlines are kept here as BOARD-type LineData; FromUDTBoard creates the collection
    ''' when it is absent, and ToUDTBoard reads its first BOARD entry.
    ''' </summary>
    Public Property Lines() As LineDataCollection
        Get
            Return mLines
        End Get
        Set(ByVal value As LineDataCollection)
            mLines = value
        End Set
    End Property
    Public Property Text() As TextData()
        Get
            Return mText
        End Get
        Set(ByVal value As TextData())
            mText = value
        End Set
    End Property
    ''' <summary>
    ''' FromUDTLayers, SetBoardThickness and AddDefaultLayer each replace this whole; every layer
    ''' query iterates its ChildInstances.
    ''' </summary>
    Public Property LayerInfo() As LayerData
        Get
            Return mLayerInfo
        End Get
        Set(ByVal value As LayerData)
            mLayerInfo = value
        End Set
    End Property

#Region "Utility Subs"
    ''' <summary>
    ''' Finds the point in ptarray nearest to pt, skipping pt itself by reference, and returns
    ''' Nothing if another point has exactly pt's coordinates. lastDistance 0 also means "no
    ''' candidate yet", and ties go to the later point. Example: pt (0,0) with (3,4) then (1,0)
    ''' picks (3,4) at distance 5, then (1,0) at distance 1.
    ''' </summary>
    Private Shared Function ClosestPoint(ByVal pt As clsPADS.Point, ByVal ptarray As ArrayList) As clsPADS.Point
        Dim closestPT As clsPADS.Point = Nothing, lastDistance As Double
        For Each spt As clsPADS.Point In ptarray
            If pt Is spt Then

            ElseIf pt.X = spt.X And pt.Y = spt.Y Then
                Return Nothing
            ElseIf pt.GetDistance(spt) <= lastDistance Or lastDistance = 0 Then
                lastDistance = pt.GetDistance(spt)
                closestPT = spt
            End If
        Next
        Return closestPT
    End Function
    ''' <summary>
    ''' Flattens every extrusion's line segments into one list, in extrusion order.
    ''' </summary>
    Public Shared Function GetAllLineSegments(ByVal geo As cwUDTDEF.clsBaseGeometry) As ArrayList
        Dim mCol As New ArrayList
        For Each extrusion As cwUDTDEF.clsExtrusion In geo.Extrusions
            mCol.AddRange(extrusion.LineSegments)
        Next
        Return mCol
    End Function
    ''' <summary>
    ''' Joins each extrusion to the next with a straight segment from its end to the nearest
    ''' endpoint among the next extrusion's segments. Every extrusion needs at least one
    ''' segment. Afterwards geo holds a single extrusion, the first, followed by the segments of
    ''' the others in order, each with its bridge.
    ''' </summary>
    Public Shared Function ConnectAllLinesSegments(ByVal geo As cwUDTDEF.clsBaseGeometry) As Integer
        Dim connectedPoints As New ArrayList
        Dim availablePoints As New ArrayList
        Dim closestPt As clsPADS.Point
        Dim segments() As cwUDTDEF.clsLineSegment = Nothing, extrusion As cwUDTDEF.clsExtrusion = Nothing
        Dim segment, lastSegment As cwUDTDEF.clsLineSegment, startPt As clsPADS.Point = Nothing, endPt As clsPADS.Point = Nothing
        For i As Integer = 0 To geo.Extrusions.Length - 1
            extrusion = geo.Extrusions(i)
            ' Only the first and last segments of each extrusion are read; the bridge starts at
            ' the last segment's end point.
            segment = extrusion.LineSegments(0)
            lastSegment = extrusion.LineSegments(extrusion.LineSegments.Length - 1)
            If i = 0 Then startPt = New clsPADS.Point(segment.x1, segment.y1, clsPADS.UnitsEnum.Metric)
            endPt = New clsPADS.Point(lastSegment.x2, lastSegment.y2, clsPADS.UnitsEnum.Metric)
            ' The last extrusion gets no bridge because no extrusion follows it.
            If i < geo.Extrusions.Length - 1 Then
                availablePoints.Clear()
                segments = geo.Extrusions(i + 1).LineSegments
                For Each mySegment As cwUDTDEF.clsLineSegment In segments
                    ' Zero-length segments supply no endpoints, so a bridge never ends on a
                    ' degenerate segment.
                    If mySegment.Length <> 0 Then
                        availablePoints.Add(New clsPADS.Point(mySegment.x1, mySegment.y1, clsPADS.UnitsEnum.Metric))
                        availablePoints.Add(New clsPADS.Point(mySegment.x2, mySegment.y2, clsPADS.UnitsEnum.Metric))
                    End If
                Next
                closestPt = ClosestPoint(endPt, availablePoints)
                ' No bridge is added when there is no candidate or when a candidate coincides
                ' exactly with the end point, because ClosestPoint returns Nothing in both cases.
                If Not closestPt Is Nothing Then
                    With extrusion.AddLineSegment()
                        .segType = cwUDTDEF.clsLineSegment.enumsegType.segtypLine
                        .x1 = endPt.X
                        .y1 = endPt.Y
                        .x2 = closestPt.X
                        .y2 = closestPt.Y
                    End With
                End If
            End If
        Next

        ' Pairs each point of the last gathered candidate set with its nearest neighbour and
        ' records that neighbour in connectedPoints; a point already recorded is skipped.
        For Each pt As clsPADS.Point In availablePoints
            If Not connectedPoints.Contains(pt) Then
                closestPt = ClosestPoint(pt, availablePoints)
                If Not closestPt Is Nothing Then
                    connectedPoints.Add(closestPt)
                End If
            End If
        Next

        ' The other extrusions' segments are appended to the first extrusion; then geo's extrusion
        ' list is cleared and only that first extrusion is added back.
        extrusion = geo.Extrusions(0)
        For i As Integer = 1 To geo.Extrusions.Length - 1
            For Each segment In geo.Extrusions(i).LineSegments
                extrusion.AddExistingLineSegment(segment)
            Next
        Next
        geo.Extrusions = Nothing
        geo.nExtrusions = 0
        geo.AddExistingExtrusion(extrusion)
    End Function

    ''' <summary>
    ''' Returns the current position in the line cache; it neither reads from the stream nor moves
    ''' the position.
    ''' </summary>
    Public Shared Function SeekNextEntry(ByVal IOStr As StreamReader, ByVal toNextHeader As Boolean, Optional ByRef PadsObj As iPADSSection = Nothing) As Long
        Dim pStr As String
        pStr = ""
        Return curPos
    End Function
    ''' <summary>
    ''' Reads the next cached line, or peeks at it when resetPos is True, and splits it with
    ''' SplitEntries.
    ''' </summary>
    Public Shared Function ReadArrFromStream(ByVal Iostr As StreamReader, ByVal resetPos As Boolean) As String()
        Return SplitEntries(ReadLineFromStream(Iostr, resetPos))
    End Function
    ''' <summary>
    ''' Cached lines not yet handed out count as pending, so the end is reached only when curPos has
    ''' passed every cached line and the reader itself is at its end.
    ''' </summary>
    Public Shared Function EndOfStream(ByVal IOstr As StreamReader) As Boolean
        If curPos < cachedStream.Count Then Return False
        Return IOstr.EndOfStream
    End Function
    ''' <summary>
    ''' Returns the next non-empty trimmed line through the shared cache. With resetPos True the
    ''' line is returned but curPos stays put, so the next call returns the same line. Returns ""
    ''' for a Nothing reader or once both the cache and the stream are used up.
    ''' </summary>
    Public Shared Function ReadLineFromStream(ByVal IOStr As StreamReader, Optional ByVal resetPos As Boolean = False) As String
        If IOStr Is Nothing Then Return ""
        Dim pStr As String
        pStr = ""
        If EndOfStream(IOStr) Then

        Else
            ' Raw lines are read until one is non-empty after trimming; lines whose upper-case
            ' form contains RemarkHeader are blanked and skipped, as are lines holding only
            ' whitespace.
            Do While pStr = "" And Not IOStr.EndOfStream
                pStr = IOStr.ReadLine
                If pStr <> "" Then
                    If pStr.ToUpper.Contains(RemarkHeader) Then pStr = ""
                    pStr = pStr.Trim()
                End If
            Loop
            ' Whenever lines remain, one line is read and cached on each call, even if earlier
            ' cached lines are still unread, so the cache can run ahead of curPos. Lines still
            ' come back in file order because the return is always taken at curPos.
            If pStr <> "" Then cachedStream.Add(pStr)
        End If

        If curPos < cachedStream.Count Then
            pStr = cachedStream(curPos)
            If Not resetPos Then curPos += 1
        End If
        Return pStr
    End Function
    ''' <summary>
    ''' Replaces LayerInfo with a default stack for layerNo built around the given lines, with zero
    ''' thickness and the header units.
    ''' </summary>
    Private Sub AddDefaultLayer(ByVal layerNo As Integer, ByVal lines As LineDataCollection)
        Dim lyer As New clsPADS.Layer
        Me.LayerInfo = clsPADS.LayerData.CreateDefaultLayer(0, layerNo, lines, Me.HeaderUnits)
    End Sub
#End Region
End Class
