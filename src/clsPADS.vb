' Holds the PADS ASCII keywords, section descriptions and field-layout remark strings, along with
' shared helpers used when reading or writing that format. The number helpers accept either '.' or
' ',' as the decimal mark by swapping both for the current culture's separator. FromUDT builds a
' clsPADS from a clsECADRevisions: it first clears the shared MinPoint, exception list and
' BoardExtremes and sets HeaderUnits, then derives the board origin from the lowest board,
' component and text coordinates. PADSFiletoUDT goes the other way, through ReadFromFile and
' ToUDT. TesselateArc turns an arc into points using an angle measured clockwise from the negative
' X axis (0 left, 90 up, 180 right, 270 down), which the quadrant helpers convert to and from.
' Shared fields are common to every instance, so one conversion's units and minimum point carry
' into the next until they are reset.
Imports cwUDTDEF

Partial Public Class clsPADS
    Inherits clsPADSBase

#Region "Constants"

    ''' <summary>
    ''' Running minimum kept by SetMinPoint2 in HeaderUnits. It is Nothing until the first call
    ''' after ClearMinPoint. X and Y are lowered independently, so the result need not be a point
    ''' that was ever passed in.
    ''' </summary>
    Public Shared MinPoint As clsPADS.Point
    Private Shared mSupportedHdrs As Collections.Hashtable
    Private Shared mIgnoreHdrs As Collections.Hashtable
    ''' <summary>
    ''' Per-instance units behind the Units property, kept apart from the shared HeaderUnits and
    ''' SystemParameterUnits.
    ''' </summary>
    Private mUnits As UnitsEnum

    Public Const FileHeaderStr As String = "!PADS"

    'Item keywords and descriptions
    Public Const AttributesHeader As String = "ATTRIBUTE VALUES"
    ''' <summary>
    ''' CAMHeader, RulesHeader and MiscHeader all hold the same keyword text, so comparing a line
    ''' against these constants cannot tell the three apart.
    ''' </summary>
    Public Const CAMHeader As String = "*MISC*"
    Public Const ClusterPlacementGroupsHeader As String = "*CLUSTER*"
    Public Const ConnectionListHeader As String = "*CONN*"
    Public Const CopperPourItemsHeader As String = "*POUR*"
    Public Const JumpersDescriptionHeader As String = "*JUMPER*"
    Public Const PartDecalItemsHeader As String = "*PARTDECAL*"
    Public Const PartTypeItemsHeader As String = "*PARTTYPE*"
    Public Const PartsListHeader As String = "*PART*"
    Public Const ReuseGroupsHeader As String = "*REUSE*"
    Public Const RouteListHeader As String = "*ROUTE*"
    Public Const RulesHeader As String = "*MISC*"
    Public Const SystemParametersHeader As String = "*PCB*"
    Public Const TestPointsHeader As String = "*TESTPOINT*"
    Public Const TextHeader As String = "*TEXT*"
    Public Const LinesHeader As String = "*LINES*"
    Public Const ViaTypeItemsHeader As String = "*VIA*"
    Public Const MiscHeader As String = "*MISC*"
    ''' <summary>
    ''' Unlike the section keywords around it, this one has no surrounding asterisks.
    ''' </summary>
    Public Const LayerDataHeader As String = "LAYER"
    Public Const EndOfFileMarker As String = "*END*"
    Public Const CallItemsHeader As String = "*GET*"
    Public Const NetInformationHeader As String = "*NET*"
    Public Const RemarkHeader As String = "*REMARK*"
    Public Const SignalInformationHeader As String = ""
    Public Const GenerateStandardSignalListHeader As String = "*STANDARD*"
    'Item header Descriptions
    Public Const FileHeaderDescription As String = "DESIGN DATABASE ASCII FILE 1.0"
    Public Const AttributesHeaderDescription As String = ""
    Public Const CAMHeaderDescription As String = ""
    Public Const ClusterPlacementGroupsHeaderDescription As String = "ITEMS"
    Public Const ConnectionListHeaderDescription As String = ""
    Public Const CopperPourItemsHeaderDescription As String = ""
    Public Const JumpersDescriptionHeaderDescription As String = ""
    Public Const PartDecalItemsHeaderDescription As String = "ITEMS"
    Public Const PartTypeItemsHeaderDescription As String = "ITEMS"
    Public Const PartsListHeaderDescription As String = "ITEMS"
    Public Const ReuseGroupsHeaderDescription As String = ""
    Public Const RouteListHeaderDescription As String = ""
    Public Const RulesHeaderDescription As String = "MISCELLANEOUS PARAMETERS"
    Public Const SystemParametersHeaderDescription As String = "GENERAL PARAMETERS OF THE PCB DESIGN"
    Public Const TestPointsHeaderDescription As String = ""
    Public Const TextHeaderDescription As String = "FREE TEXT"
    Public Const LinesHeaderDescription As String = "LINES ITEMS"
    Public Const ViaTypeItemsHeaderDescription As String = "ITEMS"
    Public Const MiscHeaderDescription As String = "MISCELLANEOUS PARAMETERS"
    Public Const EndOfFileMarkerDescription As String = "OF ASCII OUTPUT FILE"
    Public Const CallItemsHeaderDescription As String = ""
    Public Const NetInformationDescription As String = ""
    Public Const RemarkHeaderDescription As String = ""
    Public Const SignalInformationHeaderDescription As String = ""
    Public Const GenerateStandardSignalListHeaderDescription As String = ""

    'Remarks
    Public Const SignalHeaderRemarks As String = _
   "*SIGNAL* SIGNAME SIGFLAG COLOR;REFNM.PIN .REUSE. INSTANCE RSIG REFNM.PIN .REUSE. " & _
   "INSTANCE RSIG;XLOC YLOC LAYER SEGMENTWIDTH FLAGS [ARCDIR/VIANAME] [TEARDROP [P " & _
   "WID LEN [FLAGS]] [N WID LEN [FLAGS]]] [JMPNM JMPFLAG] REUSE INST RSIG"
    Public Const TextHeaderRemarks As String = _
    "XLOC YLOC ORI LEVEL HEIGHT WIDTH MIRRORED HJUST VJUST .REUSE. INSTANCENM;FONTSTYLE FONTFACE"
    Public Const LineHeaderRemarks As String = "NAME TYPE XLOC YLOC PIECES TEXT SIGSTR;.REUSE. INSTANCE RSIGNAL;PIECETYPE CORNERS WIDTHHGHT LEVEL RESTRICTIONS;XLOC YLOC BEGINANGLE DELTAANGLE;XLOC YLOC ORI LEVEL HEIGHT WIDTH MIRRORED HJUST VJUST"
    Public Const ViaHeaderRemarks As String = "NAME  DRILL STACKLINES [DRILL START] [DRILL END];LEVEL SIZE SHAPE [INNER DIAMETER]"
    Public Const PartDecalRemarks As String = _
   "NAME UNITS ORIX ORIY PIECES TERMINALS STACKS TEXT LABELS;PIECETYPE CORNERS WIDT" & _
    "HHGHT LEVEL RESTRICTIONS;PIECETYPE CORNERS WIDTH LEVEL PINNUM;XLOC YLOC BEGINAN" & _
    "GLE DELTAANGLE;XLOC YLOC ORI LEVEL HEIGHT WIDTH MIRRORED HJUST VJUST;VISIBLE XL" & _
    "OC YLOC ORI LEVEL HEIGTH WIDTH MIRRORED HJUST VJUST RIGHTREADING;FONTSTYLE FONT" & _
    "FACE;T XLOC YLOC NMXLOC NMYLOC PINNUMBER;PAD PIN STACKLINES;LEVEL SIZE SHAPE ID" & _
    "IA DRILL [PLATED];LEVEL SIZE SHAPE FINORI FINLENGTH FINOFFSET DRILL [PLATED]"
    Public Const PartTypeRemarks As String = _
   "NAME DECALNM TYPE GATES SIGPINS UNUSEDPINNMS FLAGS ECO;G/S SWAPTYPE PINS;PINNUM" & _
    "BER SWAPTYPE.PINTYPE;SIGPIN PINNUMBER SIGNAME;PINNUMBER"
    Public Const PartRemarks As String = _
    "REFNM PTYPENM X Y ORI GLUE MIRROR ALT CLSTID CLSTATTR BROTHERID LABELS;.REUSE." & _
    " INSTANCE RPART;VISIBLE XLOC YLOC ORI LEVEL HEIGTH WIDTH MIRRORED HJUST VJUST R" & _
    "IGHTREADING;FONTSTYLE FONTFACE"
    ''' <summary>
    ''' Tabs indent the child and grandchild keyword lines that sit inside braces under a parent
    ''' keyword.
    ''' </summary>
    Public Const MiscRemarks As String = "PARENT_KEYWORD PARENT_VALUE;[ { ;" & vbTab & "CHILD_KEYWORD CHILD_VALUE;" & vbTab & "[ CHILD_KEYWORD CHILD_VALUE;" & vbTab & "[ {;" & vbTab & vbTab & "GRAND_CHILD_KEYWORD GRAND_CHILD_VALUE [...];" & vbTab & "} ];} ]"
    Public Const CopperPourRemarks As String = _
    "NAME TYPE XLOC YLOC PIECES FLAGS [OWNERNAME SIGNAME HATCHGRID HATCHRAD];PIECETYP" & _
    "E  CORNERS ARCS WIDTH LEVEL;XLOC YLOC BEGINANGLE DELTAANGLE"

    ''' <summary>
    ''' Scale factors are expressed against UnitsMM = 1.0, so these read as millimetres per unit;
    ''' for example, 100 mils × 0.0254 gives 2.54 mm and 2 inches × 25.4 gives 50.8 mm.
    ''' </summary>
    Private Const UnitsMils As Double = 0.0254
    Private Const UnitsInch As Double = 25.4
    Private Const UnitsBasic As Double = 6.666666666666666E-07
    Private Const UnitsMM As Double = 1.0


    Private Const UnitsArc As Double = 0.1

    Public Shared Tesselate As Boolean = False
    Public Shared TesselationAccuracy As Double = 1.0


    ''' <summary>
    ''' Two-slot array indexed 0 and 1; FromUDT replaces it with a fresh two-element array on every
    ''' call.
    ''' </summary>
    Public Shared BoardExtremes(1) As Point


    Shared cachedStream As New Collections.ArrayList

    ''' <summary>
    ''' Number of digits kept when rounding coordinate deltas in the quadrant tests and
    ''' TesselateArc. With 3, a delta of 0.0004 rounds to 0 and counts as lying on an axis.
    ''' </summary>
    Public Shared DecimalPlaces As Integer = 3


#End Region

#Region "Main Properties and Methods"


    ''' <summary>
    ''' Target units for SetMinPoint2. Because this field is shared, it must be set before any
    ''' minimum point is recorded for a conversion, which FromUDT does before calling its FromUDT*
    ''' steps.
    ''' </summary>
    Private Shared mHeaderUnits As UnitsEnum
    Private Shared mSystemParameterUnits As UnitsEnum
    ''' <summary>
    ''' Filled lazily from the current culture on the first call to a number helper and not
    ''' refreshed afterwards, so a later culture change is not picked up.
    ''' </summary>
    Private Shared mDecimalSeperator As String
    Private mParseMessages As ArrayList
    Private mParseWarnings As ArrayList
    Private mParseErrors As ArrayList

    Private mHeader As clsPADS.FileHeader
    Private mSystemParams As clsPADS.SystemParameters
    Private mParts() As clsPADS.PartsList
    Private mVias() As clsPADS.ViaTypeItems
    Private mRoutes() As clsPADS.RouteList
    Private mCopperPours() As clsPADS.CopperPourItems
    Private mPartTypes() As clsPADS.PartTypeItem
    Private mPartDecals() As clsPADS.PartDecalItem
    Private mAttributeInfo As Attributes
    Private mLines As clsPADS.LineDataCollection
    Private mText() As clsPADS.TextData
    Private mLayerInfo As clsPADS.LayerData

#End Region


#Region "Private Utility Functions"

    ''' <summary>
    ''' Determine if the string contains a valid number
    ''' </summary>
    ''' <param name="val">String to be evaluated</param>
    ''' <returns>Boolean</returns>
    ''' <remarks></remarks>
    Public Shared Function IsNumericRegional(ByVal val As String) As Boolean
        ' In Visual Basic, Nothing = "" is True, so a Nothing argument also returns False here and
        ' never reaches Replace.
        If val = "" Then
            Return False
        End If

        If mDecimalSeperator = "" Then
            mDecimalSeperator = System.Globalization.CultureInfo.CurrentCulture.NumberFormat.NumberDecimalSeparator
        End If

        ' Both marks become the culture separator, so "1.5" and "1,5" are both accepted. A value
        ' that uses both marks, such as "1,000.5", becomes "1.000.5" under a '.' culture, and
        ' IsNumeric rejects it.
        val = val.Replace(".", mDecimalSeperator)
        val = val.Replace(",", mDecimalSeperator)

        Return IsNumeric(val)

    End Function


    Public Shared Sub ClearMinPoint()
        MinPoint = Nothing
    End Sub
    ''' <summary>
    ''' The values are converted to HeaderUnits before comparison. The first call after
    ''' ClearMinPoint seeds the point, and later calls only lower each coordinate. For example,
    ''' (5,2) followed by (3,7) leaves MinPoint at (3,2).
    ''' </summary>
    Public Shared Sub SetMinPoint2(ByVal X As Double, ByVal y As Double, ByVal Units As UnitsEnum)
        Dim xVal As Double
        Dim yVal As Double
        xVal = ConvertUnits(X, Units, clsPADS.HeaderUnits)
        yVal = ConvertUnits(y, Units, clsPADS.HeaderUnits)
        If MinPoint Is Nothing Then
            MinPoint = New clsPADS.Point(xVal, yVal)
        End If
        If xVal < MinPoint.X Then
            MinPoint.X = xVal
        End If
        If yVal < MinPoint.Y Then
            MinPoint.Y = yVal
        End If
    End Sub


    ''' <summary>
    ''' Forwards unchanged to SetMinPoint2.
    ''' </summary>
    Public Shared Sub SetMinPoint(ByVal X As Double, ByVal y As Double, ByVal Units As UnitsEnum)
        SetMinPoint2(X, y, Units)
    End Sub


    ''' <summary>
    ''' Convert a regional specific string to an Integer value
    ''' </summary>
    ''' <param name="val">String</param>
    ''' <returns>Integer valus</returns>
    ''' <remarks></remarks>
    Public Shared Function ConvertToInteger(ByVal val As String) As Integer
        ' Replace runs before the Try, so val must not be Nothing. Any conversion failure, whether
        ' bad text or overflow, returns 0, which cannot be distinguished from a real "0". CInt
        ' rounds halves to even, so "2.5" gives 2 and "3.5" gives 4.
        Dim res As Integer
        If mDecimalSeperator = "" Then
            mDecimalSeperator = System.Globalization.CultureInfo.CurrentCulture.NumberFormat.NumberDecimalSeparator
        End If

        val = val.Replace(".", mDecimalSeperator)
        val = val.Replace(",", mDecimalSeperator)

        Try
            res = CInt(val)
        Catch ex As Exception
            Return 0
        End Try

        Return res

    End Function

    ''' <summary>
    ''' Convert a regional specific string to a double value
    ''' </summary>
    ''' <param name="val">String</param>
    ''' <returns>Double value</returns>
    ''' <remarks></remarks>
    Public Shared Function ConvertToDouble(ByVal val As String) As Double
        ' Uses the same separator normalisation as ConvertToInteger, so "12,5" gives 12.5 in a '.'
        ' culture. Text that cannot be parsed returns 0. val must not be Nothing.
        Dim res As Double
        If mDecimalSeperator = "" Then
            mDecimalSeperator = System.Globalization.CultureInfo.CurrentCulture.NumberFormat.NumberDecimalSeparator
        End If

        val = val.Replace(".", mDecimalSeperator)
        val = val.Replace(",", mDecimalSeperator)

        Try
            res = CDbl(val)
        Catch ex As Exception
            Return 0
        End Try

        Return res

    End Function
#End Region

    'Added ErrorInfo variable to track parsing errors in proper error structure.
    Public Shared Function PADSFiletoUDT(ByVal BrdNameIn As String, ByRef ErrorEncountered As Boolean, ByRef ErrorInfo() As clsImportError, ByVal swapName As Boolean) As clsECADRevisions
        ' The new instance is overwritten on both branches. When reading fails, the function
        ' returns Nothing with ErrorEncountered set to True and ErrorInfo left unchanged. On
        ' success, ErrorEncountered is written only when GetErrorInfo returns an array; otherwise
        ' it keeps whatever value the caller passed in.
        Dim TmpPADS As New clsECADRevisions
        'Call function that will read the PADS .asc file from disk
        'into the clsPADS class
        Dim padsInfo As clsPADS = ReadFromFile(BrdNameIn)

        If padsInfo IsNot Nothing Then
            TmpPADS = padsInfo.ToUDT(BrdNameIn, True, swapName)
            ErrorInfo = padsInfo.GetErrorInfo
            If ErrorInfo IsNot Nothing Then
                ErrorEncountered = (ErrorInfo.Length > 0)
            End If
        Else
            ErrorEncountered = True
            TmpPADS = Nothing
        End If

        Return TmpPADS

    End Function

    ''' <summary>
    ''' mExceptionCount is both the number of stored exceptions and the index of the next free slot.
    ''' The array is Nothing while the count is 0.
    ''' </summary>
    Private Shared mExceptions() As PADSParseException
    Private Shared mExceptionCount As Integer

#Region "Exception methods"
    Public Shared Function GetExceptions() As PADSParseException()
        Return mExceptions
    End Function

    ''' <summary>
    ''' Each call grows the array by one with ReDim Preserve and returns the new count; the first
    ''' call returns 1.
    ''' </summary>
    Public Shared Function AddException(ByVal ex As PADSParseException) As Integer
        ReDim Preserve mExceptions(mExceptionCount)
        mExceptions(mExceptionCount) = ex
        mExceptionCount += 1
        Return mExceptionCount
    End Function

    ''' <summary>
    ''' After this call, GetExceptions returns Nothing until the next AddException.
    ''' </summary>
    Public Shared Sub ClearExceptions()
        mExceptions = Nothing
        mExceptionCount = 0
    End Sub
#End Region

#Region "Properties"

    Public Property Units() As clsPADS.UnitsEnum
        Get
            Return mUnits
        End Get
        Set(ByVal value As clsPADS.UnitsEnum)
            mUnits = value
        End Set
    End Property

    Public Shared Property SystemParameterUnits() As clsPADS.UnitsEnum
        Get
            Return mSystemParameterUnits
        End Get
        Set(ByVal value As clsPADS.UnitsEnum)
            mSystemParameterUnits = value
        End Set
    End Property

    Public Shared Property HeaderUnits() As clsPADS.UnitsEnum
        Get
            Return mHeaderUnits
        End Get
        Set(ByVal value As clsPADS.UnitsEnum)
            mHeaderUnits = value
        End Set
    End Property
#End Region

#Region "Helper  Functions"
    ''' <summary>
    ''' Takes the component-wise minimum of two points, either of which may be Nothing. Units come
    ''' from point1 when it exists, and no unit conversion is done, so both points must be in the
    ''' same units. For example, (2,9) and (5,1) give (2,1). When both are Nothing, a default new
    ''' Point is returned.
    ''' </summary>
    Public Shared Function GetMinPoint(point1 As Point, point2 As Point) As Point
        Dim ptMin As New Point
        If point1 IsNot Nothing Then
            ptMin.X = point1.X
            ptMin.Y = point1.Y
            ptMin.Units = point1.Units

            If point2 IsNot Nothing Then
                If point1.X > point2.X Then
                    ptMin.X = point2.X
                End If
                If point1.Y > point2.Y Then
                    ptMin.Y = point2.Y
                End If
            End If
        ElseIf point2 IsNot Nothing Then
            ptMin.X = point2.X
            ptMin.Y = point2.Y
            ptMin.Units = point2.Units
        End If
        Return ptMin
    End Function

    Public Shared Function FromUDT(ByVal objRevisions As clsECADRevisions, Units As clsPADS.UnitsEnum, SwapName As Boolean) As clsPADS
        Dim padsInfo As New clsPADS
        Dim ptMin As New Point
        Dim ptMax As New Point
        Dim ptBoardMin As New Point
        Dim ptCompMin As New Point
        Dim ptTextMin As New Point

        ' The shared minimum point, exception list and BoardExtremes are reset here so that values
        ' from an earlier conversion do not leak into this one.
        ClearMinPoint()
        ClearExceptions()

        BoardExtremes = Nothing
        ReDim BoardExtremes(1)

        Try
            padsInfo.Units = Units
            ' HeaderUnits is set before the FromUDT* steps so that SetMinPoint2 converts into the
            ' requested output units.
            clsPADS.HeaderUnits = Units
            padsInfo.GetBoardExtremePoints(objRevisions.objECAD.Boards.Item(0), ptMin, ptMax)

            ' The second and third arguments are the midpoint of the board's extreme points. For
            ' example, a minimum of (0,0) and a maximum of (100,60) give (50,30).
            padsInfo.SystemParams = New SystemParameters(Units, ptMin.X + (ptMax.X - ptMin.X) / 2, ptMin.Y + (ptMax.Y - ptMin.Y) / 2)

            padsInfo.SystemParams.JobName = objRevisions.BoardName ' Assigns job name
            padsInfo.SystemParams.Units = Units

            padsInfo.Header = clsPADS.FileHeader.FromUDT(PADSVersion.PADSLayoutV2007, Units)

            padsInfo.FromUDTBoard(objRevisions.objECAD, Units)
            padsInfo.FromUDTKeepout(objRevisions.objECAD, Units)
            padsInfo.FromUDTParts(objRevisions.objECAD, Units, SwapName, padsInfo)
            padsInfo.FromUDTText(objRevisions.objECAD, Units)
            padsInfo.FromUDTVias(objRevisions.objECAD, Units)
            padsInfo.FromUDTTraces(objRevisions.objECAD, Units)
            padsInfo.FromUDTCopperPours(objRevisions.objECAD, Units)


            ' Find min point of the components, neglecting board perimeter
            ptCompMin = padsInfo.GetComponentMinPoint(objRevisions.objECAD.Boards.Item(0).Components)

            ptTextMin = padsInfo.GetTextMinPoint(objRevisions.objECAD.Boards.Item(0).Notes)

            ' Takes the minimum over the board outline, component positions and text positions, in
            ' that order.
            ptBoardMin = GetMinPoint(ptMin, ptCompMin)
            ptBoardMin = GetMinPoint(ptBoardMin, ptTextMin)

            ' The origin is 50 mm, converted to Units, minus the overall minimum. For example, in
            ' metric a minimum of (-10,20) gives an origin of (60,30).
            padsInfo.SystemParams.Origin = New Point(ConvertUnits(50, UnitsEnum.Metric, Units) - ptBoardMin.ConvertUnits(Units).X, ConvertUnits(50, UnitsEnum.Metric, Units) - ptBoardMin.ConvertUnits(Units).Y)

        Catch ex As Exception
            ' Any failure shows a message box, and the partly filled padsInfo is still returned,
            ' with no error flag passed back to the caller.
            MsgBox(ex.ToString)
        End Try

        Return padsInfo
    End Function

    ''' <summary>
    ''' Returns Nothing when no option matches. Otherwise it returns the thermal property names that
    ''' start with PCB., PART., PARTTYPE. or DECAL., compared case-insensitively. The array grows by
    ''' one slot for each match.
    ''' </summary>
    Public Function GetPADSPropertiesFromOptions(ByVal isBoard As Boolean) As String()
        Dim allProps() As String = Nothing
        Dim padsProps() As String = Nothing
        Dim propCount As Integer = 0
        Dim opts As cwOPTDEF.clsOptions = cwOPTDEF.clsOptions.Instance

        opts.GetThermalPropertyOptions(isBoard, Nothing, allProps, Nothing, Nothing, Nothing)

        If allProps IsNot Nothing Then
            For Each prop As String In allProps
                If prop.ToUpper().StartsWith("PCB.") Or prop.ToUpper().StartsWith("PART.") Or prop.ToUpper().StartsWith("PARTTYPE.") Or prop.ToUpper().StartsWith("DECAL.") Then
                    Array.Resize(padsProps, propCount + 1)
                    padsProps(propCount) = prop
                    propCount += 1
                End If
            Next
        End If

        Return padsProps
    End Function

    ''' <summary>
    ''' Returns the text after the first dot, so "PART.Power" gives "Power". A name with no dot, or
    ''' with nothing after its only dot (such as "PART."), is returned unchanged. Nothing and ""
    ''' both return "".
    ''' </summary>
    Private Function PADSPropertyNameFromProperty(ByVal prop As String) As String
        Dim dotPos As Integer = -1

        If prop <> "" Then
            dotPos = prop.IndexOf("."c)
            If dotPos > -1 And dotPos + 1 < prop.Length Then
                Return prop.Substring(prop.IndexOf("."c) + 1)
            Else
                Return prop
            End If
        Else
            Return ""
        End If
    End Function

    ''' <summary>
    ''' Keeps the option names that begin with padsCompString plus a dot (case-insensitive) and
    ''' strips that prefix to get the attribute names. It looks up all their values in one call and
    ''' adds one property per match, using the full option name and the value at the same position.
    ''' For example, "Part" matches "PART.Power" and looks up "Power".
    ''' </summary>
    Public Function SetPropertiesFromAtts(ByVal comp As clsBaseComponent, ByVal padsCompString As String, ByVal atts As clsPADS.AttributeEntry) As Integer
        Dim propValues() As String = Nothing
        Dim optProps() As String = Nothing
        Dim propNames() As String = Nothing
        Dim propCount As Integer = 0
        Dim fullNames() As String = Nothing

        If atts Is Nothing Or comp Is Nothing Then
            Return 0
        End If

        optProps = GetPADSPropertiesFromOptions(comp.Type = clsBaseComponent.ComponentType.Board)
        If optProps IsNot Nothing Then
            For Each prop As String In optProps
                If prop.ToUpper().StartsWith(padsCompString.ToUpper() & ".") Then
                    Array.Resize(propNames, propCount + 1)
                    Array.Resize(fullNames, propCount + 1)
                    fullNames(propCount) = prop
                    propNames(propCount) = PADSPropertyNameFromProperty(prop)
                    propCount += 1
                End If
            Next

            If fullNames IsNot Nothing Then
                propValues = atts.GetPropertiesByNames(propNames)
                ' Values are read by position, so propValues is expected to be at least as long as
                ' propNames. When the loop ends, propCount equals fullNames.Length, which is the
                ' number of properties added and what the function returns.
                For propCount = 0 To fullNames.Length - 1
                    Dim newProp As clsProperty = comp.AddProperty()
                    newProp.Name = fullNames(propCount)
                    newProp.Value = propValues(propCount)
                Next
            End If
        End If

        Return propCount
    End Function
#End Region

#Region "Polygon small line segement tesselation"

    ''' <summary>
    ''' Angles above 360 are reduced, and one 360 is added to negative angles. The result is then
    ''' folded into -90 to 90 while keeping the same sine and absolute cosine, for example 120 gives
    ''' 60, 300 gives -60 and 360 gives 0. This is enough for GetPointFromAngleAndRadius, which uses
    ''' only those magnitudes.
    ''' </summary>
    Private Shared Function AngleToAbsAngle(ByVal Angle As Double) As Double

        Dim Ang As Double

        'Guarantee that the passed angle is within +/-180.00 degrees
        Do While Angle > 360.0
            Angle = Angle - 360.0
        Loop

        If Angle < 0.0 Then
            Angle = Angle + 360.0
        End If

        If Angle <= 90.0 And Angle >= -90.0 Then
            Ang = Angle
        ElseIf Angle > 90.0 And Angle <= 270.0 Then
            Ang = 180.0 - Angle
        ElseIf Angle > 270.0 And Angle <= 360.0 Then
            Ang = Angle - 360.0
        Else
            Ang = Angle
        End If

        Return Ang
    End Function

    Private Shared Function GetAbsAngle(ByVal pt As Point, ByVal ctr As Point) As Double

        'This function returns abs 360 degree angle from the center
        'to the point.

        Dim dDeltaX As Double
        Dim dDeltaY As Double
        Dim dCenterRadius As Double


        Dim dSinAngle As Double
        Dim dArcSinAngle As Double
        Dim dAbsAngle As Double

        dDeltaX = pt.X - ctr.X
        dDeltaY = pt.Y - ctr.Y

        ' A zero radius, meaning the point is on the centre, returns 0 without dividing.
        dCenterRadius = Math.Sqrt(dDeltaX * dDeltaX + dDeltaY * dDeltaY)
        ' sqrt(x^2+y^2)
        If dCenterRadius <> 0.0 Then

            dSinAngle = dDeltaY / dCenterRadius

            ' The exact ±1 cases are handled here because the arcsine formula below would divide
            ' by zero at those values.
            If dSinAngle >= 1.0 Then
                dAbsAngle = 90.0
            ElseIf dSinAngle = -1.0 Then
                dAbsAngle = -90.0
            Else
                ' angle in radians
                dArcSinAngle = Math.Atan(dSinAngle / Math.Sqrt(-dSinAngle * dSinAngle + 1))

                ' angle in degrees
                dAbsAngle = Math.Round((dArcSinAngle / Math.PI) * 180.0, 2)
            End If


            If dDeltaX > 0.0 Then

                If dDeltaY > 0.0 Then
                    dAbsAngle = 180.0 - dAbsAngle
                Else
                    dAbsAngle = (180.0 - dAbsAngle)
                End If

            Else

                If dDeltaY > 0.0 Then
                    'Quadrant Two
                Else
                    dAbsAngle = 360.0 + dAbsAngle
                End If
            End If

            If dAbsAngle = 360.0 Then
                dAbsAngle = 0.0
            End If

        Else
            dAbsAngle = 0.0
        End If

        Return dAbsAngle

    End Function

    ''' <summary>
    ''' Rounded absolute deltas that both exceed Tolerance mean the point is well inside its
    ''' quadrant, so the quadrant is kept. Otherwise the point is near an axis: when it lies closer
    ''' to the horizontal axis (dy &lt; dx) the quadrant flips top/bottom, and otherwise it flips
    ''' left/right. For example, TopLeft with delta (5, 0.2) and tolerance 1 gives BottomLeft.
    ''' </summary>
    Private Shared Function GetOtherQuadrant(ByVal ctrPoint As Point, ByVal refPoint As Point, ByVal Quadrant As CoOrdinateData.QuadrantEnum, ByVal Tolerance As Double) As CoOrdinateData.QuadrantEnum
        'Quadrant can have 4 possible values : "1,2,3,4" for point moving in
        '                   the 1st, 2nd, 3rd and 4th quadrant. Also, "5" and "6" for
        '                   point being converted in to circle
        'Output: New quadrant for the next search for next point basing on the delta X and Y calculations

        Dim delta As Point

        ' Redefine quadrant from angle if required
        delta = refPoint - ctrPoint
        delta.X = Math.Abs(Math.Round(delta.X, DecimalPlaces))
        delta.Y = Math.Abs(Math.Round(delta.Y, DecimalPlaces))

        If delta.X > Tolerance And delta.Y > Tolerance Then
            Return (Quadrant)    ' if the current point is lying in the radius box then no need for the change for the quandrant. Otherwise, the quadrant need to be changed.
        End If

        If Quadrant = CoOrdinateData.QuadrantEnum.TopLeft And delta.Y < delta.X Then
            Return (CoOrdinateData.QuadrantEnum.BottomLeft)
        ElseIf Quadrant = CoOrdinateData.QuadrantEnum.TopLeft Then
            Return (CoOrdinateData.QuadrantEnum.TopRight)
        ElseIf Quadrant = CoOrdinateData.QuadrantEnum.TopRight And delta.Y < delta.X Then
            Return (CoOrdinateData.QuadrantEnum.BottomRight)
        ElseIf Quadrant = CoOrdinateData.QuadrantEnum.TopRight Then
            Return (CoOrdinateData.QuadrantEnum.TopLeft)
        ElseIf Quadrant = CoOrdinateData.QuadrantEnum.BottomLeft And delta.Y < delta.X Then
            Return (CoOrdinateData.QuadrantEnum.TopLeft)
        ElseIf Quadrant = CoOrdinateData.QuadrantEnum.BottomLeft Then
            Return (CoOrdinateData.QuadrantEnum.BottomRight)
        ElseIf Quadrant = CoOrdinateData.QuadrantEnum.BottomRight And delta.Y < delta.X Then
            Return (CoOrdinateData.QuadrantEnum.TopRight)
        Else
            Return (CoOrdinateData.QuadrantEnum.BottomLeft)
        End If

    End Function

    ''' <summary>
    ''' With angle 0, the result follows the signs of the rounded deltas. Points on an axis resolve
    ''' in order: dx = 0 with dy ≥ 0 gives TopLeft, dx &gt; 0 with dy = 0 gives TopRight, and the
    ''' centre itself gives TopLeft. A delta of (3,-2) gives BottomRight. With a non-zero angle, a
    ''' negative angle picks a bottom quadrant and a positive one a top quadrant, chosen by the sign
    ''' of dx.
    ''' </summary>
    Private Shared Function GetQuadrant(ByVal ctrPoint As Point, ByVal refPoint As Point, Optional ByVal angle As Double = 0.0) As CoOrdinateData.QuadrantEnum

        Dim delta As Point
        delta = refPoint - ctrPoint
        delta.X = Math.Round(delta.X, DecimalPlaces)
        delta.Y = Math.Round(delta.Y, DecimalPlaces)


        If angle = 0.0 Then
            If delta.X <= 0.0 And delta.Y >= 0.0 Then
                Return (CoOrdinateData.QuadrantEnum.TopLeft)
            ElseIf delta.X >= 0.0 And delta.Y >= 0.0 Then
                Return (CoOrdinateData.QuadrantEnum.TopRight)
            ElseIf delta.X > 0.0 And delta.Y < 0.0 Then
                Return (CoOrdinateData.QuadrantEnum.BottomRight)
            Else
                Return (CoOrdinateData.QuadrantEnum.BottomLeft)
            End If

        Else

            If angle < 0.0 Then
                If delta.X <= 0 Then
                    Return (CoOrdinateData.QuadrantEnum.BottomLeft)
                Else
                    Return (CoOrdinateData.QuadrantEnum.BottomRight)
                End If
            End If
            If delta.X <= 0.0 Then
                Return (CoOrdinateData.QuadrantEnum.TopLeft)
            Else
                Return (CoOrdinateData.QuadrantEnum.TopRight)
            End If

        End If


    End Function

    ''' <summary>
    ''' Turns an arcsine result (-90 to 90) into the clockwise-from-negative-X angle. For example,
    ''' 30 in TopLeft stays 30, 30 in TopRight gives 150, -30 in BottomRight gives 210, and -30 in
    ''' BottomLeft gives 330.
    ''' </summary>
    Private Shared Function GetTotalAngle(ByVal Angle As Double, ByVal Quadrant As CoOrdinateData.QuadrantEnum) As Double
        Dim mTotAngle As Double

        Select Case Quadrant
            Case CoOrdinateData.QuadrantEnum.TopLeft
                mTotAngle = Angle

            Case CoOrdinateData.QuadrantEnum.TopRight
                mTotAngle = 180.0 - Angle

            Case CoOrdinateData.QuadrantEnum.BottomRight
                mTotAngle = 180.0 - Angle

            Case CoOrdinateData.QuadrantEnum.BottomLeft
                mTotAngle = Angle + 360.0
        End Select
        Return (mTotAngle)
    End Function

    ''' <summary>
    ''' Each boundary belongs to the lower quadrant, so 90 gives TopLeft and 180 gives TopRight. A
    ''' negative input gets one 360 added, so -30 becomes 330 and gives BottomLeft.
    ''' </summary>
    Private Shared Function GetQuadrant(ByVal angle As Double) As CoOrdinateData.QuadrantEnum
        Do While angle > 360.0
            angle = angle - 360.0
        Loop

        If angle < 0.0 Then
            angle = angle + 360.0
        End If

        Select Case angle
            Case Is <= 90.0
                Return (CoOrdinateData.QuadrantEnum.TopLeft)

            Case Is <= 180.0
                Return (CoOrdinateData.QuadrantEnum.TopRight)

            Case Is <= 270.0
                Return (CoOrdinateData.QuadrantEnum.BottomRight)
            Case Else
                Return (CoOrdinateData.QuadrantEnum.BottomLeft)
        End Select

    End Function

    Private Shared Function GetOtherQuadrant(ByVal angle As Double, ByVal Quadrant As CoOrdinateData.QuadrantEnum, ByVal tolerance As Double) As CoOrdinateData.QuadrantEnum

        Do While angle > 360.0
            angle = angle - 360.0
        Loop

        If angle < 0.0 Then
            angle = angle + 360.0
        End If

        If Quadrant = CoOrdinateData.QuadrantEnum.TopLeft Then
            If System.Math.Abs(angle - 90) <= tolerance Then
                Return (CoOrdinateData.QuadrantEnum.TopRight)

            ElseIf Math.Abs(angle) <= tolerance Then
                Return (CoOrdinateData.QuadrantEnum.BottomLeft)

            End If

        End If

        If Quadrant = CoOrdinateData.QuadrantEnum.TopRight Then
            If Math.Abs(angle - 90) <= tolerance Then
                Return (CoOrdinateData.QuadrantEnum.TopLeft)

            ElseIf Math.Abs(angle - 180) <= tolerance Then
                Return (CoOrdinateData.QuadrantEnum.BottomRight)

            End If
        End If

        If Quadrant = CoOrdinateData.QuadrantEnum.BottomRight Then
            If Math.Abs(angle - 180) <= tolerance Then
                Return (CoOrdinateData.QuadrantEnum.TopRight)

            ElseIf Math.Abs(angle - 270) <= tolerance Then
                Return (CoOrdinateData.QuadrantEnum.BottomLeft)

            End If
        End If

        If Quadrant = CoOrdinateData.QuadrantEnum.BottomLeft Then
            If Math.Abs(angle - 270) <= tolerance Then
                Return (CoOrdinateData.QuadrantEnum.BottomRight)

            ElseIf Math.Abs(angle - 360) <= tolerance Then
                Return (CoOrdinateData.QuadrantEnum.TopLeft)
            End If

        End If

    End Function
    ''' <summary>
    ''' Only the magnitudes of sine and cosine are used, so the sign of Angle does not matter and
    ''' the quadrant alone sets the direction. For example, centre (0,0), 60°, radius 10 and
    ''' BottomLeft give (-5, -8.66).
    ''' </summary>
    Private Shared Function GetPointFromAngleAndRadius(ByVal centrePt As Point, ByVal Angle As Double, ByVal radius As Double, ByVal quadrant As CoOrdinateData.QuadrantEnum) As Point
        Dim pt As New Point
        Dim Y As Double
        Dim X As Double

        Y = Math.Abs(radius * Math.Sin(Angle * Math.PI / 180.0))
        X = Math.Abs(radius * Math.Cos(Angle * Math.PI / 180.0))

        ' decide to which quadrant the point will belong
        Select Case quadrant
            Case CoOrdinateData.QuadrantEnum.TopLeft
                pt.Y = centrePt.Y + Y
                pt.X = centrePt.X - X

            Case CoOrdinateData.QuadrantEnum.TopRight
                pt.Y = centrePt.Y + Y
                pt.X = centrePt.X + X

            Case CoOrdinateData.QuadrantEnum.BottomRight
                pt.Y = centrePt.Y - Y
                pt.X = centrePt.X + X

            Case CoOrdinateData.QuadrantEnum.BottomLeft             ' BottomLeft
                pt.Y = centrePt.Y - Y
                pt.X = centrePt.X - X
        End Select

        Return (pt)
    End Function

    ''' <summary>
    ''' Returns Nothing for a zero angle. A positive includeAngle traces clockwise, and accuracy is
    ''' the angular step in degrees. For example, centre (0,0), start (10,0) mm, angle 90 and step
    ''' 30 give a start angle of 180 and points at 180, 210, 240 and 270: (10,0), (8.66,-5),
    ''' (5,-8.66), (0,-10). Points are computed in millimetres and converted back to Units.
    ''' </summary>
    Public Shared Function TesselateArc(ByVal accuracy As Double, ByVal startPt As Point, ByVal centrePt As Point, ByVal includeAngle As Double, ByVal Units As UnitsEnum, Optional ByVal includeEndPoints As Boolean = True) As Point()

        Dim mPoint As New Point
        Dim mArcLineString() As Point = Nothing
        Dim mRadius As Double
        Dim mArcPoint As Point

        Dim mArcStartAngle As Double
        Dim mArcEndAngle As Double
        Dim mAbsAngle As Double
        Dim curQuad As CoOrdinateData.QuadrantEnum
        Dim nextQuad As CoOrdinateData.QuadrantEnum
        Dim nextAngle As Double
        Dim PtCounter As Integer
        Dim endOffset As Double = 0

        If includeAngle = 0 Then Return Nothing
        ' The radius is measured in the caller's units and converted to millimetres, as are the
        ' start and centre points. The angle maths below works in millimetres, and the points are
        ' converted back to Units at the end.
        mRadius = ConvertUnits(startPt.GetDistance(centrePt) * 2.0 / 2, Units, clsPADS.UnitsEnum.Metric)
        startPt = startPt.ConvertUnits(UnitsEnum.Metric)
        centrePt = centrePt.ConvertUnits(UnitsEnum.Metric)

        curQuad = GetQuadrant(centrePt, startPt)

        nextQuad = GetOtherQuadrant(centrePt, startPt, curQuad, 1.0)

        ' A start point directly above or below the centre is snapped to ±90, because rounding
        ' could otherwise push the Asin argument slightly past ±1.
        If Math.Round(startPt.Y - centrePt.Y, DecimalPlaces) = Math.Round(mRadius, DecimalPlaces) Then
            mArcStartAngle = 90.0
        ElseIf Math.Round(startPt.Y - centrePt.Y, DecimalPlaces) = Math.Round(-mRadius, DecimalPlaces) Then
            mArcStartAngle = -90.0
        Else
            mArcStartAngle = Math.Asin((startPt.Y - centrePt.Y) / mRadius) / Math.PI * 180.0
        End If

        mArcStartAngle = GetTotalAngle(mArcStartAngle, curQuad)

        mArcEndAngle = mArcStartAngle + includeAngle

        ' endOffset cancels the first step, so the start point itself is emitted. Without it, the
        ' loop begins one step past the start.
        If includeEndPoints Then
            endOffset = accuracy
        End If

        'Adjust for the arc being traced in a {-} direction.
        If mArcStartAngle > mArcEndAngle Then
            accuracy = -accuracy
            endOffset = -endOffset
        End If

        PtCounter = 0

        For nextAngle = mArcStartAngle + accuracy - endOffset To mArcEndAngle Step accuracy
NextArcPoint:
            curQuad = GetQuadrant(nextAngle)
            mAbsAngle = AngleToAbsAngle(nextAngle)

            mArcPoint = GetPointFromAngleAndRadius(centrePt, mAbsAngle, mRadius, curQuad)

            mArcPoint.Units = UnitsEnum.Metric

            ReDim Preserve mArcLineString(PtCounter)

            mArcLineString(PtCounter) = mArcPoint
            PtCounter = PtCounter + 1

            'Adjust for - angle.
            If accuracy < 0 Then
                ' If the next step would overshoot the end, this adds one more point exactly at
                ' the end angle. For example, with a step of 40 from 180 to 270, the point at 260
                ' is followed by one at 270 before Next moves past the limit.
                If nextAngle + accuracy < mArcEndAngle And nextAngle > mArcEndAngle Then
                    nextAngle = mArcEndAngle
                    GoTo NextArcPoint
                End If
            Else
                ' This is the same end-point snap as the negative case, but for a positive step.
                If nextAngle + accuracy > mArcEndAngle And nextAngle < mArcEndAngle Then
                    nextAngle = mArcEndAngle
                    GoTo NextArcPoint
                End If
            End If

        Next

        ' Each point was tagged as Metric when it was created, so ConvertUnits can map it back to
        ' the caller's units.
        If Units <> UnitsEnum.Metric Then
            If mArcLineString IsNot Nothing Then
                For ptIndex = 0 To mArcLineString.Length - 1
                    mArcLineString(ptIndex) = mArcLineString(ptIndex).ConvertUnits(Units)
                Next
            End If
        End If
        Return (mArcLineString)
    End Function

#End Region


End Class
