' Plain stand-in for the host program's library cwUDTDEF (its board model). It holds only the
' members that cwPADSUDT calls, written from those calls: Add* methods append and count, computed
' members compute. Coordinates, sizes and heights are in mm, angles in degrees.
Imports System.Collections.Generic

Namespace cwUDTDEF

    Friend Module ArrayHelper
        ''' <summary>Appends item as the last element of arr, adds 1 to count and returns item.</summary>
        Friend Function Append(Of T)(ByRef arr() As T, ByRef count As Integer, ByVal item As T) As T
            If arr Is Nothing Then
                ReDim arr(0)
            Else
                ReDim Preserve arr(arr.Length)
            End If
            arr(arr.Length - 1) = item
            count += 1
            Return item
        End Function
    End Module

    Public Enum ObjectIDs
        Board = 1
    End Enum

    Public Class clsECADRevisions
        Public Enum eSourceFormat
            ePADS = 1
        End Enum
        Public Enum IDFUnits
            eIDF_UU = 1
        End Enum

        Public ECADLibraryFilePath As String
        Public objECAD As New clsUDTDEF
        Public SourceFormat As eSourceFormat
        Public BoardName As String
        Public FileType As String
        Public SourceAppName As String
        Public SourceAppVersion As String
        Public SourceAppVendor As String
        Public Units As IDFUnits
    End Class

    Public Class clsUDTDEF
        Public Boards As New List(Of clsBoard)
        Public CreationDate As String
        Public Layers As clsLayer()
        Public nLayers As Integer

        Public Function AddBoard() As clsBoard
            Dim board As New clsBoard
            Boards.Add(board)
            Return board
        End Function

        Public Function AddLayer() As clsLayer
            Return Append(Layers, nLayers, New clsLayer)
        End Function
    End Class

    Public Class clsLayer
        Public Enum layerType
            LT_Conducting = 1
            Signal = LT_Conducting
            metalization = LT_Conducting
            Electrical = LT_Conducting
            LT_Dielectric = 2
        End Enum

        Public number As Integer
        Public name As String
        Public type As layerType
        Public height As Double
        Public lowerBound As Double
        Public upperBound As Double
        Public Traces As clsTrace()
        Public nTraces As Integer
        Public Pads As clsPad()
        Public nPads As Integer
        Public FilledAreas As clsFilledArea()
        Public nFilledAreas As Integer

        Public Sub AddExistingTrace(ByVal trace As clsTrace)
            Append(Traces, nTraces, trace)
        End Sub

        Public Sub AddExistingPad(ByVal pad As clsPad)
            Append(Pads, nPads, pad)
        End Sub

        Public Sub AddExistingFilledArea(ByVal filledArea As clsFilledArea)
            Append(FilledAreas, nFilledAreas, filledArea)
        End Sub
    End Class

    Public Class clsBaseComponent
        Public Enum ComponentType
            eComponentNotDefined = 0
            txterdplane
            gendimen
            arcdimen
            txtercuron
            grndplane
            Board
            BOARDOUTLINE
            Copper
            ' A plated hole: pad drills and plated mounting holes, which export reads as VIA.
            Hole
            VIA = Hole
            CrossCount = Hole
            TypeBodyOnly
            Viacount
        End Enum

        Public Shape As New clsBaseGeometry
        Public Name As String
        Public Type As ComponentType
        Public Instances As clsInstance()
        Public nInstances As Integer
        Public Properties As clsProperty()
        Public nProperties As Integer
        Public Xpos As Double
        Public Ypos As Double
        Public OnTop As Boolean
        Public Height As Double

        Public Function IsFilteredOut() As Boolean
            Return False
        End Function

        Public Function AddInstance() As clsInstance
            Return Append(Instances, nInstances, New clsInstance)
        End Function

        Public Function AddProperty() As clsProperty
            Return Append(Properties, nProperties, New clsProperty)
        End Function

        ''' <summary>A copy whose shape and instances are copies too.</summary>
        Protected Function CopyBase() As clsBaseComponent
            Dim result As clsBaseComponent = CType(MemberwiseClone(), clsBaseComponent)
            result.Shape = Shape.CopyNoSerialise()
            If Instances IsNot Nothing Then
                result.Instances = Array.ConvertAll(Instances, Function(i) CType(i.MemberwiseCopy(), clsInstance))
            End If
            Return result
        End Function
    End Class

    Public Class clsBoard
        Inherits clsBaseComponent

        Public Components As clsComponent()
        Public nComponents As Integer
        Public Pads As clsPad()
        Public nPads As Integer
        Public Vias As clsVia()
        Public nVias As Integer
        Public Traces As clsTrace()
        Public nTraces As Integer
        Public FilledAreas As clsFilledArea()
        Public nFilledAreas As Integer
        Public Notes As clsNote()
        Public nNotes As Integer
        Public Holes As clsHole()
        Public nHoles As Integer
        Public CompKeepOuts As clsKeepout()
        Public ViaKeepOuts As clsKeepout()
        Public TraceKeepOuts As clsKeepout()
        Public TestPKeepOuts As clsKeepout()
        Public nKeepOuts As Integer

        Public Function AddComponent() As clsComponent
            Return Append(Components, nComponents, New clsComponent)
        End Function

        ''' <summary>A new pad whose Instances array already has slot 0.</summary>
        Public Function AddPad() As clsPad
            Dim pad As New clsPad
            ReDim pad.Instances(0)
            Return Append(Pads, nPads, pad)
        End Function

        ''' <summary>A new via with its first instance.</summary>
        Public Function AddVia() As clsVia
            Dim via As New clsVia
            via.AddInstance()
            Return Append(Vias, nVias, via)
        End Function

        Public Function AddTrace() As clsTrace
            Return Append(Traces, nTraces, New clsTrace)
        End Function

        Public Function AddFilledArea() As clsFilledArea
            Return Append(FilledAreas, nFilledAreas, New clsFilledArea)
        End Function

        Public Function AddNote() As clsNote
            Return Append(Notes, nNotes, New clsNote)
        End Function

        Public Function AddHole(ByVal plated As Boolean) As clsHole
            Dim hole As New clsHole
            AddExistingHole(plated, hole)
            Return hole
        End Function

        Public Sub AddExistingHole(ByVal plated As Boolean, ByVal hole As clsHole)
            hole.Plated = plated
            Append(Holes, nHoles, hole)
        End Sub

        ''' <summary>
        ''' A keepout of the given restriction, filed by what it keeps out: vias, traces and copper,
        ''' test points, or else components.
        ''' </summary>
        Public Function AddKeepout(ByVal restriction As ComponentType) As clsKeepout
            Dim keepout As New clsKeepout
            keepout.Type = restriction
            Select Case restriction
                Case ComponentType.txtercuron
                    Return Append(ViaKeepOuts, nKeepOuts, keepout)
                Case ComponentType.arcdimen
                    Return Append(TraceKeepOuts, nKeepOuts, keepout)
                Case ComponentType.grndplane
                    Return Append(TestPKeepOuts, nKeepOuts, keepout)
                Case Else
                    Return Append(CompKeepOuts, nKeepOuts, keepout)
            End Select
        End Function

        ''' <summary>The body with this name and part number; found tells whether there is one.</summary>
        Public Function GetComponentByName(ByVal name As String, ByVal partNumber As String, ByVal exactMatch As Boolean, ByRef found As Boolean) As clsComponent
            found = False
            If Components IsNot Nothing Then
                For Each comp As clsComponent In Components
                    If comp.Name = name AndAlso comp.PartNumber = partNumber Then
                        found = True
                        Return comp
                    End If
                Next
            End If
            Return Nothing
        End Function

        ''' <summary>The reference designators of all placed parts.</summary>
        Public Function GetAllRefDesignators() As String()
            Dim refs As New List(Of String)
            If Components IsNot Nothing Then
                For Each comp As clsComponent In Components
                    If comp.Instances IsNot Nothing Then
                        For Each inst As clsInstance In comp.Instances
                            refs.Add(inst.RefDes)
                        Next
                    End If
                Next
            End If
            Return refs.ToArray()
        End Function

        ''' <summary>
        ''' Without refDesignators, the holes of part refDes; with them, the holes that belong to
        ''' none of those parts. Nothing when there are none.
        ''' </summary>
        Public Function GetHolesFromPartNumber(ByVal refDes As String, ByVal refDesignators As String()) As clsHole()
            Dim result As New List(Of clsHole)
            If Holes IsNot Nothing Then
                For Each hole As clsHole In Holes
                    If If(refDesignators Is Nothing, hole.AssociatedPart = refDes, Array.IndexOf(refDesignators, hole.AssociatedPart) < 0) Then
                        result.Add(hole)
                    End If
                Next
            End If
            If result.Count = 0 Then Return Nothing
            Return result.ToArray()
        End Function

        ''' <summary>The board's bounding box in mm over all its outline segments.</summary>
        Public Function GetEnvelopeSize(ByRef minX As Double, ByRef minY As Double, ByRef maxX As Double, ByRef maxY As Double, ByVal margin As Double, ByVal outlineOnly As Boolean) As Boolean
            Dim found As Boolean
            If Shape.Extrusions Is Nothing Then Return False
            For Each ext As clsExtrusion In Shape.Extrusions
                If ext.LineSegments Is Nothing Then Continue For
                For Each seg As clsLineSegment In ext.LineSegments
                    Dim r As Double = seg.Diameter / 2
                    Dim pts As Double()() = {New Double() {seg.x1, seg.y1}, New Double() {seg.x2, seg.y2}}
                    If seg.segType = clsLineSegment.enumsegType.Circle Then pts = {New Double() {seg.x1 - r, seg.y1 - r}, New Double() {seg.x1 + r, seg.y1 + r}}
                    For Each p As Double() In pts
                        If Not found OrElse p(0) < minX Then minX = p(0)
                        If Not found OrElse p(1) < minY Then minY = p(1)
                        If Not found OrElse p(0) > maxX Then maxX = p(0)
                        If Not found OrElse p(1) > maxY Then maxY = p(1)
                        found = True
                    Next
                Next
            Next
            minX -= margin : minY -= margin : maxX += margin : maxY += margin
            Return found
        End Function

        ''' <summary>A copy of the board whose shape and instances are copies.</summary>
        Public Function CopyOf() As clsBoard
            Return CType(CopyBase(), clsBoard)
        End Function
    End Class

    Public Class clsComponent
        Inherits clsBaseComponent

        Public PartNumber As String
        Public Pins As clsPin()
        Public nPins As Integer

        Public Function AddPin() As clsPin
            Return Append(Pins, nPins, New clsPin)
        End Function
    End Class

    Public Class clsKeepout
        Inherits clsBaseComponent
    End Class

    Public Class clsFilledArea
        Inherits clsBaseComponent

        Public ID As String
        Public SignalName As String
    End Class

    Public Class clsVia
        Inherits clsBaseComponent

        Public Function CopyNoSerialise() As clsVia
            Return CType(CopyBase(), clsVia)
        End Function
    End Class

    Public Class clsTrace
        Inherits clsBaseComponent

        Public ID As String
        Public Vias As clsVia()
        Public nVias As Integer

        Public Sub AddVia(ByVal via As clsVia, ByVal copy As Boolean, ByVal index As Integer)
            Append(Vias, nVias, via)
        End Sub
    End Class

    Public Class clsHole
        Inherits clsBaseComponent

        Public Enum enmHoleType
            TopToBottom = 1
            Tooling
            Drilled
        End Enum
        Public Enum enmHoleOwner
            Component = 1
            Pr
        End Enum

        Public HoleType As enmHoleType
        Public HoleOwner As enmHoleOwner
        Public AssociatedPart As String
        Public AssociatedPartNumber As String
        Public Plated As Boolean
    End Class

    Public Class clsNote
        Inherits clsBaseComponent

        Public Rotation As Double
        Public Text As String
        Public Font As String
        Public Length As Double
    End Class

    Public Class clsPad
        Inherits clsBaseComponent

        Public Enum enmPadType
            THRU = 1
        End Enum

        Public AssPinID As String
        Public parentobjECAD As clsUDTDEF
        Public PadType As enmPadType
    End Class

    Public Class clsPin
        Public ID As String
        Public Xpos As Double
        Public Ypos As Double
    End Class

    Public Class clsProperty
        Public Name As String
        Public Value As String
    End Class

    Public Class clsInstance
        Public Enum InstanceOwner
            TypePart = 1
        End Enum
        Public Enum InstancePlacement
            BottomSide = 1
        End Enum

        Public RefDes As String
        Public PartNumber As String
        Public Xpos As Double
        Public Ypos As Double
        Public Zpos As Double
        Public Rotation As Double
        Public OnTop As Boolean
        Public InstanceHeight As Double
        Public Layer As Integer
        Public Owner As InstanceOwner
        Public Placement As InstancePlacement
        Public parentComponent As clsBaseComponent

        Friend Function MemberwiseCopy() As Object
            Return MemberwiseClone()
        End Function
    End Class

    Public Class clsBaseGeometry
        Public Extrusions As clsExtrusion()
        Public nExtrusions As Integer
        Public OnTop As Boolean
        Public Xpos As Double
        Public Ypos As Double

        Public Function AddExtrusion() As clsExtrusion
            Return Append(Extrusions, nExtrusions, New clsExtrusion)
        End Function

        Public Sub AddExistingExtrusion(ByVal extrusion As clsExtrusion)
            Append(Extrusions, nExtrusions, extrusion)
        End Sub

        ''' <summary>A deep copy: the extrusions and their segments are copies.</summary>
        Public Function CopyNoSerialise() As clsBaseGeometry
            Dim result As clsBaseGeometry = CType(MemberwiseClone(), clsBaseGeometry)
            If Extrusions IsNot Nothing Then result.Extrusions = Array.ConvertAll(Extrusions, Function(e) If(e Is Nothing, Nothing, e.Copy()))
            Return result
        End Function
    End Class

    Public Class clsExtrusion
        Public Enum enmExtrudeType
            ' Outlines and pad or via lands have the default type, so a via instance keeps its
            ' land and then its drill, the first extrusion with a type of its own.
            None = 0
            Board_Type = None
            etBrdOutline = None
            Filled = None
            Normal = None
            StackLand = None
            ET_Thru = None
            Boss = None
            enmExtrudeBoss = None
            Cut = 1
            etCutout = Cut
            Cutout = Cut
            Hole = 3
            DrillPlated = Hole
            DrillNPlated = 4
            ET_ZExtendPlate = 5
            ET_Nonplated = 6
            eStatic = 7
            Round = 8
            enmExtrudeLocalVoid = 9
        End Enum

        Public Enum enmZdefinition
            zLayer = 1
            ZD_Layer = zLayer
            eLayerNo = zLayer
            enmZuseLayer = zLayer
            zOffset = 2
            zdefExplict = 3
            zdefAuto = 4
            ZD_LayerBottom = 5
            eMaterial_Height = 6
            Height = eMaterial_Height
            Unlimited = eMaterial_Height
            enmZrelative = eMaterial_Height
        End Enum

        Public Name As String
        Public Identifier As String
        Public ExtrudeType As enmExtrudeType
        ' The library marks only open shapes (traces) and takes every other new extrusion as closed.
        Public ClosedProfile As Boolean = True
        Public LineWidth As Double
        Public variableLineWidth As Boolean
        Public LineSegments As clsLineSegment()
        Public nLineSegments As Integer
        Public zMinLayer As Integer
        Public zMaxLayer As Integer
        Public zMinDef As enmZdefinition
        Public zMaxDef As enmZdefinition
        Public zMin As Double
        Public zMax As Double
        Public zMaxOffset As Double
        Public Rotation As Double

        Public Function AddLineSegment(Optional ByVal width As Double = 0) As clsLineSegment
            Dim seg As New clsLineSegment
            seg.Width = width
            Return Append(LineSegments, nLineSegments, seg)
        End Function

        Public Sub AddExistingLineSegment(ByVal segment As clsLineSegment)
            Append(LineSegments, nLineSegments, segment)
        End Sub

        ''' <summary>The height above the layer when given as an offset, else zMax - zMin.</summary>
        Public Function Height() As Double
            If zMaxOffset <> 0 Then Return zMaxOffset
            Return zMax - zMin
        End Function

        ''' <summary>Turns every segment about the local origin by angle degrees (anticlockwise).</summary>
        Public Sub Rotate(ByVal angle As Double)
            If LineSegments Is Nothing Then Return
            Dim c As Double = Math.Cos(angle * Math.PI / 180), s As Double = Math.Sin(angle * Math.PI / 180)
            For Each seg As clsLineSegment In LineSegments
                Dim x As Double = seg.x1
                seg.x1 = x * c - seg.y1 * s
                seg.y1 = x * s + seg.y1 * c
                x = seg.x2
                seg.x2 = x * c - seg.y2 * s
                seg.y2 = x * s + seg.y2 * c
            Next
        End Sub

        ''' <summary>A copy with copies of the segments.</summary>
        Public Function Copy() As clsExtrusion
            Dim result As clsExtrusion = CType(MemberwiseClone(), clsExtrusion)
            If LineSegments IsNot Nothing Then result.LineSegments = Array.ConvertAll(LineSegments, Function(l) If(l Is Nothing, Nothing, CType(l.MemberwiseCopy(), clsLineSegment)))
            Return result
        End Function
    End Class

    Public Class clsLineSegment
        Public Enum enumsegType
            Line = 1
            LINE_ = Line
            segtypLine = Line
            Circle = 2
            ST_Circle = Circle
            seg_circle = Circle
            Circle_need_two_segments = Circle
            Arc = 3
            pointSeg = 4
            layout = 5
        End Enum

        Private Const Tolerance As Double = 0.000001

        Public segType As enumsegType
        Public x1 As Double
        Public y1 As Double
        Public x2 As Double
        Public y2 As Double
        ''' <summary>Circle or arc diameter in mm.</summary>
        Public Diameter As Double
        ''' <summary>Arc angle in degrees; positive runs anticlockwise.</summary>
        Public IncludeAngle As Double
        Public Width As Double

        ''' <summary>Length of a line, arc or circle; 0 for a point.</summary>
        Public Function Length() As Double
            Select Case segType
                Case enumsegType.Circle
                    Return Math.PI * Diameter
                Case enumsegType.Arc
                    Dim cx, cy As Double
                    GetCentre(cx, cy)
                    Return Math.Sqrt((x1 - cx) ^ 2 + (y1 - cy) ^ 2) * Math.Abs(IncludeAngle) * Math.PI / 180
                Case Else
                    Return Math.Sqrt((x2 - x1) ^ 2 + (y2 - y1) ^ 2)
            End Select
        End Function

        ''' <summary>
        ''' The centre of an arc from its ends and include angle (of a circle, its x1, y1): on the
        ''' chord's perpendicular bisector, left of the chord for an anticlockwise arc.
        ''' </summary>
        Public Sub GetCentre(ByRef x As Double, ByRef y As Double)
            If segType = enumsegType.Circle Then
                x = x1 : y = y1
                Return
            End If
            Dim chord As Double = Math.Sqrt((x2 - x1) ^ 2 + (y2 - y1) ^ 2)
            Dim halfAngle As Double = IncludeAngle * Math.PI / 360
            If chord < Tolerance OrElse Math.Abs(Math.Tan(halfAngle)) < Tolerance Then
                x = (x1 + x2) / 2 : y = (y1 + y2) / 2
                Return
            End If
            Dim d As Double = chord / 2 / Math.Tan(halfAngle)
            x = (x1 + x2) / 2 - d * (y2 - y1) / chord
            y = (y1 + y2) / 2 + d * (x2 - x1) / chord
        End Sub

        ''' <summary>Where the lines through this segment and other cross; False when parallel.</summary>
        Public Function GetIntersect(ByVal other As clsLineSegment, ByRef x As Double, ByRef y As Double) As Boolean
            Dim d As Double = (x2 - x1) * (other.y2 - other.y1) - (y2 - y1) * (other.x2 - other.x1)
            If Math.Abs(d) < Tolerance Then Return False
            Dim t As Double = ((other.x1 - x1) * (other.y2 - other.y1) - (other.y1 - y1) * (other.x2 - other.x1)) / d
            x = x1 + t * (x2 - x1)
            y = y1 + t * (y2 - y1)
            Return True
        End Function

        ''' <summary>True when the point lies on the segment between its ends.</summary>
        Public Function IsPointOnLine(ByVal x As Double, ByVal y As Double) As Boolean
            Dim cross As Double = (x2 - x1) * (y - y1) - (y2 - y1) * (x - x1)
            If Math.Abs(cross) > Tolerance * Math.Max(1, Length()) Then Return False
            Return x >= Math.Min(x1, x2) - Tolerance AndAlso x <= Math.Max(x1, x2) + Tolerance AndAlso
                   y >= Math.Min(y1, y2) - Tolerance AndAlso y <= Math.Max(y1, y2) + Tolerance
        End Function

        Friend Function MemberwiseCopy() As Object
            Return MemberwiseClone()
        End Function
    End Class

    Public Class clsImportError
        Public Enum enumCodes
            PADSERR_CODE_BOARDNOTPRESENT = 1
            PADSERR_CODE_BOARDREADERROR
            PADSERR_CODE_HEADERNOTRECOGNIZED
            PADSERR_CODE_LAYERINFONOTPRESENT
            PADSERR_CODE_LINEREADERROR
            PADSERR_CODE_LINESNOTPRESENT
            PADSERR_CODE_PARAMETERSNOTPRESENT
            PADSERR_CODE_PARTDECALNOTPRESENT
            PADSERR_CODE_PARTDECALREADERROR
            PADSERR_CODE_PARTLISTNOTPRESENT
            PADSERR_CODE_PARTLISTREADERROR
            PADSERR_CODE_PARTTYPEREADERROR
            PADSERR_CODE_PARTTYPESNOTPRESENT
            PADSERR_CODE_PIECEREADERROR
            PADSERR_CODE_TEXTNOTPRESENT
            PADSERR_CODE_TEXTREADERROR
            PADSERR_CODE_UNEXPECTEDENDOFFILE
            PADSERR_CODE_COMPONENTREFERENCEDESIGNATOR_NAME_ERROR
            PADSERR_CODE_COMPONENTREFERENCEDESIGNATOR_NOT_UNIQUE
            PADSERR_CODE_DECAL_NAME_NOT_UNIQUE
            PADSERR_CODE_COMPONENTPARTNUMBER_NOT_UNIQUE
            PADSERR_ARC_FATAL_ERROR
        End Enum
        Public Enum enumSeverity
            PADSERR_SEVERITY_ERROR = 1
            PADSERR_SEVERITY_MESSAGE
            PADSERR_SEVERITY_WARNING
        End Enum

        Public ErrorCode As enumCodes
        Public ErrorLine As Integer
        Public ErrorString As String
        Public ErrorString2 As String
        Public ErrorSeverity As enumSeverity
    End Class

End Namespace
