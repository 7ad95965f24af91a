' Reads, writes and converts the text records for line items, via types and board layers held in
' clsPADS. Each section class follows one pattern. CheckData skips to the next entry, passes over
' the control statement line if it is there, and tests the record line. FromStream runs CheckData
' first, then reads the record line and the child records counted or detected after it. ToStream
' writes the same layout back. ViaTypeItems and Layer also convert to and from the clsUDTDEF board
' model, using HeaderUnits or explicit units for length conversion.
Option Strict Off
Option Explicit On
Imports cwUDTDEF
Imports cwOPTDEF
Imports System.Collections.Generic
Imports System.IO
Imports cwLanguage

Partial Public Class clsPADS
    Inherits clsPADSBase

    Partial Public Class LineDataCollection
        Inherits ArrayList

        ''' <summary>
        ''' The five names match the type tokens that LineData.CheckData accepts, in any letter
        ''' case, as the second entry of a line record.
        ''' </summary>
        Public Enum LineDataTypeEnum
            LINES
            BOARD
            COPPER
            COPCUT
            KEEPOUT
        End Enum
    End Class

    ''' <summary>
    ''' One line item: a header line followed by NoPieces piece records and then any number of text
    ''' records, which are detected one by one.
    ''' </summary>
    Public Class LineData
        Inherits clsPADSSection


        ''' <summary>
        ''' Grown one element at a time by FromStream; ToStream indexes it from 0 to NoTextLines -
        ''' 1, so it must hold at least that many entries.
        ''' </summary>
        Property TextData As TextData()
        Property Units As UnitsEnum
        Property Pieces() As PieceData()
        Property Name As String
        Property LineType As String
        Property Origin As Point
        ''' <summary>
        ''' Count of filled slots in Pieces; AddPiece uses it as the index of the next slot and then
        ''' increments it.
        ''' </summary>
        Property NoPieces As Integer
        Property Flags As Integer
        Property NoTextLines As Integer
        Property SigStr As String
        Property ReuseName As String
        Property ReuseSignal As String


        ''' <summary>
        ''' ReDim Preserve grows the array to NoPieces + 1 elements before the store, so with
        ''' NoPieces = 2 the array becomes 0..2, the piece lands at index 2 and the count becomes 3.
        ''' </summary>
        Public Sub AddPiece(ByVal piece As PieceData)
            ReDim Preserve Pieces(NoPieces)
            Pieces(NoPieces) = piece
            NoPieces += 1
        End Sub

        ''' <summary>
        ''' A Nothing array adds nothing; otherwise pieces are appended in array order through
        ''' AddPiece.
        ''' </summary>
        Public Sub AddPieces(ByVal pieces() As PieceData)
            If pieces IsNot Nothing Then
                For Each piece As PieceData In pieces
                    AddPiece(piece)
                Next
            End If
        End Sub

        Public Sub New()
        End Sub

        ''' <summary>
        ''' All values arrive as raw tokens; under Option Strict Off, noPieces, flags and text are
        ''' converted to Integer implicitly. Pieces is sized to NoPieces empty slots so that
        ''' FromStream can fill them by index.
        ''' </summary>
        Public Sub New(name As String, linetype As String, x As String, y As String, noPieces As String, flags As String, text As String, sigstr As String)
            Me.Name = name
            Me.LineType = linetype
            Me.Origin = New Point(ConvertToDouble(x), ConvertToDouble(y))
            Me.NoPieces = noPieces
            If Me.NoPieces > 0 Then
                ReDim Preserve Me.Pieces(Me.NoPieces - 1)
            End If
            ' A non-numeric flags token leaves Flags at 0 instead of failing the conversion.
            If IsNumericRegional(flags) Then
                Me.Flags = flags
            End If
            ' A non-numeric text token is taken as the signal string when no separate one was
            ' given. For example, text "GND" with sigstr Nothing gives SigStr "GND" and
            ' NoTextLines 0; Nothing compares equal to "" here.
            If IsNumericRegional(text) Then
                Me.NoTextLines = text
            ElseIf text <> "" And sigstr = "" Then
                sigstr = text
            End If
            Me.SigStr = sigstr
        End Sub

        Public Overrides ReadOnly Property ControlStatement As String
            Get
                Return LinesHeader
            End Get
        End Property

        Public Overrides ReadOnly Property ControlStatementRemark As String
            Get
                Return LineHeaderRemarks
            End Get
        End Property
        Public Overrides ReadOnly Property ControlStatementDescription As String
            Get
                Return LinesHeaderDescription
            End Get
        End Property

        Public Overrides Function CreateInstance() As iPADSSection
            Return New LineData
        End Function

        ''' <summary>
        ''' The record line must split into at least 5 entries, and its second entry must be one of
        ''' the five line types. Otherwise it is rejected, including at end of stream, where Entries
        ''' stays Nothing.
        ''' </summary>
        Public Overrides Function CheckData(ByVal IOStr As StreamReader) As Boolean
            Dim StrStr As String = ""
            Dim Entries() As String = Nothing
            Call SeekNextEntry(IOStr, False, Nothing)
            If Not EndOfStream(IOStr) Then
                StrStr = ReadLineFromStream(IOStr, True)
                ' When the peeked line is the section's control statement, that line is read off
                ' and the test moves to the following entry.
                If StrStr.Contains(ControlStatement) Then
                    StrStr = ReadLineFromStream(IOStr, False)
                    Call SeekNextEntry(IOStr, False, Nothing)
                    StrStr = ReadLineFromStream(IOStr, True)
                End If
                Entries = SplitEntries(StrStr)
            End If
            If Entries IsNot Nothing AndAlso Entries.Length >= 5 AndAlso Entries(1) <> "" AndAlso ((Entries(1).ToUpper = "LINES") Or (Entries(1).ToUpper = "BOARD") Or (Entries(1).ToUpper = "COPPER") Or (Entries(1).ToUpper = "COPCUT") Or (Entries(1).ToUpper = "KEEPOUT")) Then
                Return True
            Else
                Return False
            End If
        End Function

        ''' <summary>
        ''' The name has spaces turned into underscores and is padded to 16 characters, so "MY LINE"
        ''' becomes "MY_LINE" plus 9 spaces and a separator. This keeps the name as a single token
        ''' for SplitEntries on the way back in.
        ''' </summary>
        Public Overrides Sub ToStream(ByVal IOStr As StreamWriter)
            Dim OutStr As String
            OutStr = Name.Replace(" ", "_").PadRight(16) & " "
            OutStr = OutStr & LineType.PadRight(8) & " "
            OutStr = OutStr & Origin.ToString & " "
            OutStr = OutStr & NoPieces.ToString
            ' The text count and signal string are written only when there are text lines, so a
            ' SigStr with NoTextLines = 0 is not written.
            If NoTextLines > 0 Then
                OutStr = OutStr & " " & NoTextLines.ToString
                If SigStr <> "" Then OutStr = OutStr & " " & SigStr.ToString
            End If
            IOStr.WriteLine(OutStr)
            For i As Integer = 0 To NoPieces - 1
                Pieces(i).ToStream(IOStr)
            Next
            For i As Integer = 0 To NoTextLines - 1
                TextData(i).ToStream(IOStr)
            Next
        End Sub

        ''' <summary>
        ''' Returns Nothing when CheckData rejects the next record. Otherwise it returns a LineData
        ''' with its pieces and any following text records.
        ''' </summary>
        Public Overrides Function FromStream(ByVal IOStr As StreamReader) As iPADSSection
            Dim Entries() As String = Nothing
            Dim Result As LineData = Nothing
            If CheckData(IOStr) Then
                Entries = SplitEntries(ReadLineFromStream(IOStr, False))
                ' Padding to 8 entries lets the constructor call index 5 to 7 safely; the missing
                ' ones are Nothing.
                If Entries.Length < 8 Then
                    ReDim Preserve Entries(7)
                End If
                Result = New LineData(Entries(0), Entries(1), Entries(2), Entries(3), Entries(4), Entries(5), Entries(6), Entries(7))
                ' After ".REUSE." at index 8, a tenth entry gives the reuse name and an eleventh
                ' the reuse signal. Both are passed to every piece read below.
                If Entries.Length > 8 AndAlso Entries(8) = ".REUSE." Then
                    If Entries.Length >= 10 Then Result.ReuseName = Entries(9)
                    If Entries.Length = 11 Then Result.ReuseSignal = Entries(10)
                End If
                ' Exactly NoPieces piece records are read, each converted with the section's
                ' HeaderUnits.
                For j As Integer = 0 To Result.NoPieces - 1
                    Result.Pieces(j) = PieceData.FromStream(IOStr, "", HeaderUnits, Result.ReuseName, Result.ReuseSignal)
                Next
                Dim Txt As New TextData
                ' Txt serves only as the checker; each accepted record is appended as the object
                ' returned by Txt.FromStream, growing TextData by one.
                While Txt.CheckData(IOStr)
                    If Result.TextData Is Nothing Then
                        ReDim Result.TextData(0)
                    Else
                        ReDim Preserve Result.TextData(Result.TextData.Length)
                    End If
                    Result.TextData(Result.TextData.Length - 1) = Txt.FromStream(IOStr)
                End While
            End If
            Return Result
        End Function

    End Class

    ''' <summary>
    ''' One via type: a header line with name, drill size, stack line count and optional drill start
    ''' and end levels, followed by NoStacklines pad stack records.
    ''' </summary>
    Public Class ViaTypeItems
        Inherits clsPADSSection

        Public Name As String
        Public DrillSize As Double
        Public NoStacklines As Integer
        Public DrillStartLevel As Integer
        Public DrillEndLevel As Integer

        Public PadStacks() As PadStackData

        Public Overrides Function CreateInstance() As iPADSSection
            Return New ViaTypeItems
        End Function

        Public Overrides ReadOnly Property ControlStatement As String
            Get
                Return ViaTypeItemsHeader
            End Get
        End Property

        Public Overrides ReadOnly Property ControlStatementRemark As String
            Get
                Return ViaHeaderRemarks
            End Get
        End Property
        Public Overrides ReadOnly Property ControlStatementDescription As String
            Get
                Return ViaTypeItemsHeaderDescription
            End Get
        End Property

        ''' <summary>
        ''' Only the entry count is tested: 3 to 5 entries are accepted, whatever their content.
        ''' </summary>
        Public Overrides Function CheckData(ByVal IOStr As StreamReader) As Boolean
            Dim strTemp As String = ""
            Dim Entries() As String = Nothing
            Call SeekNextEntry(IOStr, False, Nothing)
            If Not EndOfStream(IOStr) Then
                strTemp = ReadLineFromStream(IOStr, True)
                If strTemp.Contains(ControlStatement) Then
                    strTemp = ReadLineFromStream(IOStr, False)
                    Call SeekNextEntry(IOStr, False, Nothing)
                    strTemp = ReadLineFromStream(IOStr, True)
                End If
                Entries = SplitEntries(strTemp)
            End If
            If Entries IsNot Nothing AndAlso (Entries.Length >= 3 And Entries.Length <= 5) Then
                Return True
            Else
                Return False
            End If
        End Function

        ''' <summary>
        ''' Adds a via to the first board, builds a pad stack shape for each stack line of non-zero
        ''' size, and adds one drill extrusion when DrillSize is non-zero. PadStacks must hold at
        ''' least NoStacklines entries.
        ''' </summary>
        Public Sub ToUDT(ByVal objECAD As clsUDTDEF, ByVal layers() As clsLayer)
            Dim ThisVia As clsVia = objECAD.Boards(0).AddVia
            Dim drillExtrusion As clsExtrusion = Nothing

            ThisVia.Name = Name
            'create stacklines
            For iLoop As Integer = 0 To NoStacklines - 1
                If PadStacks(iLoop).Size <> 0 Then
                    PadStacks(iLoop).ToUDT(ThisVia.Shape, layers, objECAD, False)
                End If
            Next
            'new drill
            If DrillSize <> 0 Then
                'create drillsize
                drillExtrusion = ThisVia.Shape.AddExtrusion
                drillExtrusion.zMinDef = clsExtrusion.enmZdefinition.ZD_LayerBottom
                drillExtrusion.zMaxDef = clsExtrusion.enmZdefinition.ZD_Layer
                ' Start and end level both 0 marks a through drill. It runs plated from UDT layer
                ' 0 to the last entry of layers; when layers is Nothing, zMaxLayer keeps its
                ' default.
                If DrillStartLevel = 0 And DrillEndLevel = 0 Then
                    'thru via drill
                    drillExtrusion.zMinLayer = 0
                    If layers IsNot Nothing Then drillExtrusion.zMaxLayer = layers.Length - 1
                    drillExtrusion.ExtrudeType = clsExtrusion.enmExtrudeType.ET_ZExtendPlate
                Else
                    'non thru via drill
                    drillExtrusion.zMinLayer = clsPADS.GetLayerIndex(layers, DrillStartLevel)
                    drillExtrusion.zMaxLayer = clsPADS.GetLayerIndex(layers, DrillEndLevel)
                    drillExtrusion.ExtrudeType = clsExtrusion.enmExtrudeType.ET_Nonplated
                End If
                Dim ls As clsLineSegment = drillExtrusion.AddLineSegment(0)
                ls.segType = clsLineSegment.enumsegType.ST_Circle
                ' The drill becomes a circle whose diameter is converted from the file's
                ' HeaderUnits to metric, the unit the UDT model is read in by the via constructor.
                ls.Diameter = ConvertUnits(DrillSize, HeaderUnits, UnitsEnum.Metric)
            End If
        End Sub

        Public Overrides Sub ToStream(ByVal IOStr As StreamWriter)
            Dim OutStr As String
            OutStr = Name.ToString & " " & DrillSize.ToString & " " & NoStacklines.ToString
            ' The level pair is written only when the levels differ. Equal levels, such as 3 and
            ' 3, are omitted and so read back as the constructor defaults 0 and 0.
            If DrillStartLevel <> DrillEndLevel Then OutStr = OutStr & " " & DrillStartLevel.ToString & " " & DrillEndLevel.ToString
            IOStr.WriteLine(OutStr)
            If NoStacklines > 0 Then
                For i As Integer = 0 To NoStacklines - 1
                    PadStacks(i).ToStream(IOStr, False)
                Next
            End If
        End Sub

        ''' <summary>
        ''' Returns Nothing when CheckData rejects the header. Otherwise it reads the header and
        ''' then one pad stack slot per stack line.
        ''' </summary>
        Public Overrides Function FromStream(ByVal IOStr As StreamReader) As iPADSSection
            Dim Result As ViaTypeItems = Nothing
            Call SeekNextEntry(IOStr, False, Nothing)
            If CheckData(IOStr) Then
                Dim R() As String = SplitEntries(ReadLineFromStream(IOStr, False))
                ' Padding to 5 entries turns the optional levels into Nothing, which fails
                ' IsNumeric in the constructor and leaves both levels at 0.
                If R.Length < 5 Then ReDim Preserve R(4)
                Result = New ViaTypeItems(R(0), R(1), R(2), R(3), R(4))
                If Result.NoStacklines > 0 Then
                    ReDim Result.PadStacks(Result.NoStacklines - 1)
                    For i As Integer = 0 To Result.NoStacklines - 1
                        Dim Padstk As New PadStackData
                        ' A slot whose record fails PadStackData.CheckData still receives an empty
                        ' PadStackData, so PadStacks has no Nothing entries after a successful
                        ' read.
                        If Padstk.CheckData(IOStr) Then
                            Padstk = New PadStackData(IOStr)
                        End If
                        Result.PadStacks(i) = Padstk
                    Next
                End If
            End If
            Return Result
        End Function

        ''' <summary>
        ''' Returns the first extrusion that is plated through or non-plated, the two kinds ToUDT
        ''' creates for a drill, or Nothing if the via has neither.
        ''' </summary>
        Private Function GetDrillExtrusion(via As clsVia) As clsExtrusion
            If via IsNot Nothing Then
                For Each item As clsExtrusion In via.Shape.Extrusions
                    If item.ExtrudeType = clsExtrusion.enmExtrudeType.ET_Nonplated Or item.ExtrudeType = clsExtrusion.enmExtrudeType.ET_ZExtendPlate Then
                        Return item
                    End If
                Next
            End If
            Return Nothing
        End Function

        ''' <summary>
        ''' Collects every ET_Thru extrusion in shape order, growing the array one at a time;
        ''' returns Nothing, not an empty array, when there are none.
        ''' </summary>
        Private Function GetStackExtrusions(via As clsVia) As clsExtrusion()
            Dim result() As clsExtrusion = Nothing
            Dim ct As Integer = 0
            If via IsNot Nothing Then
                For Each item As clsExtrusion In via.Shape.Extrusions
                    If item.ExtrudeType = clsExtrusion.enmExtrudeType.ET_Thru Then
                        ReDim Preserve result(ct)
                        result(ct) = item
                        ct += 1
                    End If
                Next
            End If
            Return result
        End Function

        ''' <summary>
        ''' Builds a via type from a UDT via. The drill comes from the first line segment of its
        ''' drill extrusion, converted from metric to units, and each ET_Thru extrusion becomes one
        ''' pad stack.
        ''' </summary>
        Public Sub New(via As clsVia, units As UnitsEnum, padsObject As clsPADS)
            If via IsNot Nothing Then
                'create via name
                Name = via.Name
                'create stack lines
                Dim stackExtr() As clsExtrusion = GetStackExtrusions(via)
                'create drill line
                Dim drillExtr As clsExtrusion = GetDrillExtrusion(via)
                If drillExtr IsNot Nothing Then
                    DrillSize = ConvertUnits(drillExtr.LineSegments(0).Diameter, UnitsEnum.Metric, units)
                    Dim MaxLayer As Integer = padsObject.GetAlternateLayerNoFromUDTIndex(drillExtr.zMaxLayer)
                    Dim MinLayer As Integer = padsObject.GetLayerNoFromUDTIndex(drillExtr.zMinLayer)
                    ' Levels are set only when neither mapped end is 0 or -2. Otherwise they stay
                    ' 0 and 0, which ToUDT and ToStream treat as a through drill.
                    If (MinLayer <> -2) And (MaxLayer <> 0) And (MinLayer <> 0) And (MaxLayer <> -2) Then
                        DrillStartLevel = padsObject.GetLayerNoFromUDTIndex(drillExtr.zMaxLayer)
                        DrillEndLevel = padsObject.GetLayerNoFromUDTIndex(drillExtr.zMinLayer)
                    End If
                    'make sure start is equal or smaller than end level
                    If DrillStartLevel > DrillEndLevel Then
                        Dim tmp As Integer = DrillStartLevel
                        DrillStartLevel = DrillEndLevel
                        DrillEndLevel = tmp
                    End If
                End If
                'add stack lines
                If stackExtr IsNot Nothing Then
                    NoStacklines = stackExtr.Length
                    ReDim PadStacks(NoStacklines - 1)
                    For i As Integer = 0 To stackExtr.Length - 1
                        PadStacks(i) = PadStackData.FromUDT(stackExtr(i), units, padsObject)
                    Next
                End If
            End If
        End Sub

        ''' <summary>
        ''' The stacklines token is converted to Integer implicitly. Non-numeric level tokens,
        ''' including Nothing from padded entries, leave the levels at 0.
        ''' </summary>
        Public Sub New(ByVal name As String, ByVal drill As String, ByVal stacklines As String, Optional ByVal drillStart As String = "0", Optional ByVal drillEnd As String = "0")
            Me.Name = name
            Me.DrillSize = ConvertToDouble(drill)
            Me.NoStacklines = stacklines
            If IsNumeric(drillStart) Then Me.DrillStartLevel = drillStart
            If IsNumeric(drillEnd) Then Me.DrillEndLevel = drillEnd
        End Sub

        Public Sub New()
        End Sub

    End Class

    Partial Public Class Layer

        Inherits clsPADSSection
        Implements iMiscSection
        Public Lines As LineDataCollection
        Public StartHeight As Double
        Private mLayerThickness As Double
        Private mNet As String
        Private mNumber As Integer
        Private mCopperThickness As Double
        Private mDielectric As Double
        Private mLayerName As String
        Private mLayerType As String
        Private mPlane As String
        Private mRoutingDirection As String
        Private mAssociatedSilkScreen As String
        Private mAssociatedPasteMask As String
        Private mAssociatedSolderMask As String
        Private mAssociatedAssembly As String
        Private mComponent As String
        Private mRoutable As String
        Private mVisible As String
        Private mEnabled As String
        Private mSelectable As String


        ''' <summary>
        ''' All adds dielectric and copper before converting: LayerThickness 10 plus CopperThickness
        ''' 1.4 gives 11.4 in unitsIn. A flag matching no case falls through and returns 0.
        ''' </summary>
        Public Function GetThickness(unitsIn As UnitsEnum, unitsOut As UnitsEnum, thicknessFlag As ThicknessEnum) As Double
            Select Case thicknessFlag
                Case ThicknessEnum.All
                    Return ConvertUnits(Me.LayerThickness + Me.CopperThickness, unitsIn, unitsOut)
                Case ThicknessEnum.Copper
                    Return ConvertUnits(Me.CopperThickness, unitsIn, unitsOut)
                Case ThicknessEnum.Dielectric
                    Return ConvertUnits(Me.LayerThickness, unitsIn, unitsOut)
            End Select
        End Function


        ''' <summary>
        ''' Only an exact, upper-case "Y" counts.
        ''' </summary>
        Public Function IsComponent() As Boolean
            Return Me.Component = "Y"
        End Function

        ''' <summary>
        ''' The comparison ignores case. An empty or Nothing LayerType gives False.
        ''' </summary>
        Public Function IsRouting() As Boolean
            If Me.LayerType <> "" Then
                Return Me.LayerType.ToUpper = "ROUTING"
            Else
                Return False
            End If
        End Function

        ''' <summary>
        ''' Adds a UDT layer carrying the same number. A dielectric layer takes its height from
        ''' LayerThickness and a conducting layer from CopperThickness. An unnamed layer gets
        ''' localized text from clsLanguage followed by its number.
        ''' </summary>
        Public Function ToUDT(objECAD As clsUDTDEF, UnitsIn As UnitsEnum, unitsOut As UnitsEnum, isDielectric As Boolean) As clsLayer
            Dim NewLayer As clsLayer
            NewLayer = objECAD.AddLayer
            NewLayer.number = Number
            NewLayer.name = LayerName
            'set layer type
            If isDielectric = True Then
                If NewLayer.name = "" Then NewLayer.name = cwLanguage.clsLanguage.langStr(1577) & " " & Number.ToString
                NewLayer.type = clsLayer.layerType.LT_Dielectric
                NewLayer.height = GetThickness(UnitsIn, unitsOut, Layer.ThicknessEnum.Dielectric)
            Else
                'check name of this layer...give name
                If NewLayer.name = "" Then NewLayer.name = cwLanguage.clsLanguage.langStr(1576) & " " & Number.ToString
                NewLayer.type = clsLayer.layerType.LT_Conducting
                NewLayer.height = GetThickness(UnitsIn, unitsOut, Layer.ThicknessEnum.Copper)
            End If
            Return NewLayer
        End Function

        ''' <summary>
        ''' Copies the stackup properties listed below, but not Net, Lines, StartHeight or Colors.
        ''' It then rebuilds the property table so the copy can be written at once.
        ''' </summary>
        Public Function Copy() As Layer
            Dim layer1 As New Layer With {
                .Number = Me.Number,
                .LayerName = Me.LayerName,
                .LayerType = Me.LayerType,
                .Plane = Me.Plane,
                .RoutingDirection = Me.RoutingDirection,
                .LayerThickness = Me.LayerThickness,
                .Dielectric = Me.Dielectric,
                .AssociatedSilkScreen = Me.AssociatedSilkScreen,
                .AssociatedPasteMask = Me.AssociatedPasteMask,
                .AssociatedSolderMask = Me.AssociatedSolderMask,
                .AssociatedAssembly = Me.AssociatedAssembly,
                .Component = Me.Component,
                .Routable = Me.Routable,
                .Visible = Me.Visible,
                .Selectable = Me.Selectable,
                .Enabled = Me.Enabled,
                .CopperThickness = Me.CopperThickness
            }
            layer1.SetLayerProperties()
            Return layer1
        End Function

        ''' <summary>
        ''' Rebuilds the table from the current property values on every call. CopperThickness of 0
        ''' and empty or Nothing associated layer names are left out. Hashtable enumeration does not
        ''' follow insertion order, so ToStream writes keys in table order.
        ''' </summary>
        Public Sub SetLayerProperties()
            mLayerProperties = New Hashtable(15)
            mLayerProperties.Add("LAYER_NAME", Me.LayerName)
            mLayerProperties.Add("LAYER_TYPE", Me.LayerType)
            mLayerProperties.Add("PLANE", Me.Plane)
            mLayerProperties.Add("ROUTING_DIRECTION", Me.RoutingDirection)
            mLayerProperties.Add("LAYER_THICKNESS", Me.LayerThickness)
            If Me.CopperThickness <> 0 Then mLayerProperties.Add("COPPER_THICKNESS", Me.CopperThickness)
            mLayerProperties.Add("DIELECTRIC", Me.Dielectric)
            If Me.AssociatedSilkScreen <> "" Then mLayerProperties.Add("ASSOCIATED_SILK_SCREEN", Me.AssociatedSilkScreen)
            If Me.AssociatedPasteMask <> "" Then mLayerProperties.Add("ASSOCIATED_PASTE_MASK", Me.AssociatedPasteMask)
            If Me.AssociatedAssembly <> "" Then mLayerProperties.Add("ASSOCIATED_ASSEMBLY", Me.AssociatedAssembly)
            If Me.AssociatedSolderMask <> "" Then mLayerProperties.Add("ASSOCIATED_SOLDER_MASK", Me.AssociatedSolderMask)
            mLayerProperties.Add("COMPONENT", Me.Component)
            mLayerProperties.Add("ROUTABLE", Me.Routable)
            mLayerProperties.Add("VISIBLE", Me.Visible)
            mLayerProperties.Add("SELECTABLE", Me.Selectable)
            mLayerProperties.Add("ENABLED", Me.Enabled)
        End Sub

        Public Property Colors As LayerColors
            Get
                Return mColors
            End Get
            Set(ByVal value As LayerColors)
                mColors = value
            End Set
        End Property

        ''' <summary>
        ''' The table is rebuilt first so that the current property values are written. Keys whose
        ''' value is Nothing, such as RoutingDirection on a default inner layer, are skipped.
        ''' </summary>
        Public Overrides Sub ToStream(ByVal IOStr As StreamWriter)
            Me.SetLayerProperties()
            IOStr.WriteLine(HeaderName & " " & Number.ToString)
            IOStr.WriteLine("{")
            If mLayerProperties IsNot Nothing Then
                For Each Key As String In mLayerProperties.Keys
                    If mLayerProperties(Key) IsNot Nothing Then IOStr.WriteLine(Key & " " & mLayerProperties(Key).ToString)
                Next
            End If
            IOStr.WriteLine("}")
        End Sub

        ''' <summary>
        ''' Accepts the next entry only if it contains LayerDataHeader; nothing else on the line is
        ''' checked.
        ''' </summary>
        Public Overrides Function CheckData(ByVal IOStr As StreamReader) As Boolean
            Call SeekNextEntry(IOStr, False, Nothing)
            If Not EndOfStream(IOStr) AndAlso ReadLineFromStream(IOStr, True).Contains(LayerDataHeader) Then
                Return True
            Else
                Return False
            End If

        End Function

        Public Property LayerThickness As Double
            Get
                Return mLayerThickness
            End Get
            Set(ByVal value As Double)
                mLayerThickness = value
            End Set
        End Property

        Public Property Net As String
            Get
                Return mNet
            End Get
            Set(ByVal value As String)
                mNet = value
            End Set
        End Property

        Public Property Number As Integer
            Get
                Return mNumber
            End Get
            Set(ByVal value As Integer)
                mNumber = value
            End Set
        End Property

        Public Property CopperThickness As Double
            Get
                Return mCopperThickness
            End Get
            Set(ByVal value As Double)
                mCopperThickness = value
            End Set
        End Property

        Public Property Dielectric As Double
            Get
                Return mDielectric
            End Get
            Set(ByVal value As Double)
                mDielectric = value
            End Set
        End Property

        Public Property LayerName As String
            Get
                Return mLayerName
            End Get
            Set(ByVal value As String)
                mLayerName = value
            End Set
        End Property

        Public Property LayerType As String
            Get
                Return mLayerType
            End Get
            Set(ByVal value As String)
                mLayerType = value
            End Set
        End Property

        Public Property Plane As String
            Get
                Return mPlane
            End Get
            Set(ByVal value As String)
                mPlane = value
            End Set
        End Property

        Public Property RoutingDirection As String
            Get
                Return mRoutingDirection
            End Get
            Set(ByVal value As String)
                mRoutingDirection = value
            End Set
        End Property

        Public Property AssociatedSilkScreen As String
            Get
                Return mAssociatedSilkScreen
            End Get
            Set(ByVal value As String)
                mAssociatedSilkScreen = value
            End Set
        End Property

        Public Property AssociatedPasteMask As String
            Get
                Return mAssociatedPasteMask
            End Get
            Set(ByVal value As String)
                mAssociatedPasteMask = value
            End Set
        End Property

        Public Property AssociatedSolderMask As String
            Get
                Return mAssociatedSolderMask
            End Get
            Set(ByVal value As String)
                mAssociatedSolderMask = value
            End Set
        End Property

        Public Property AssociatedAssembly As String
            Get
                Return mAssociatedAssembly
            End Get
            Set(ByVal value As String)
                mAssociatedAssembly = value
            End Set
        End Property

        Public Property Component As String
            Get
                Return mComponent
            End Get
            Set(ByVal value As String)
                mComponent = value
            End Set
        End Property

        Public Property Routable As String
            Get
                Return mRoutable
            End Get
            Set(ByVal value As String)
                mRoutable = value
            End Set
        End Property

        Public Property Visible As String
            Get
                Return mVisible
            End Get
            Set(ByVal value As String)
                mVisible = value
            End Set
        End Property

        Public Property Enabled As String
            Get
                Return mEnabled
            End Get
            Set(ByVal value As String)
                mEnabled = value
            End Set
        End Property

        Public Property Selectable As String
            Get
                Return mSelectable
            End Get
            Set(ByVal value As String)
                mSelectable = value
            End Set
        End Property

#Region "Overrides and Overloads"
        Public Overrides ReadOnly Property ControlStatement As String
            Get
                Return LayerDataHeader
            End Get
        End Property

        Public Overrides ReadOnly Property ControlStatementDescription As String
            Get
                Return ""
            End Get
        End Property

        Public Overloads Overrides Function CreateInstance() As iPADSSection
            Return New Layer
        End Function

        ''' <summary>
        ''' Returns a new, empty Layer without reading from the stream.
        ''' </summary>
        Public Overrides Function FromStream(ByVal IOStr As StreamReader) As iPADSSection
            Return New Layer
        End Function

#End Region

        ''' <summary>
        ''' Splits Net on "|", so "GND|VCC" gives two names. An empty or Nothing Net gives Nothing
        ''' instead of an empty array.
        ''' </summary>
        Public Function GetNets() As [String]()
            If Me.Net <> "" Then
                Return Me.Net.Split("|".ToCharArray)
            Else
                Return Nothing
            End If
        End Function

#Region "iMiscSection Interface"

        ''' <summary>
        ''' Always reports LayerDataHeader; values assigned to it are discarded.
        ''' </summary>
        Public Property HeaderName As String Implements iMiscSection.HeaderName
            Get
                Return LayerDataHeader
            End Get
            Set(ByVal value As String)
            End Set
        End Property

        ''' <summary>
        ''' Property assignment by name is delegated to MiscParameters, and its success flag is
        ''' returned unchanged.
        ''' </summary>
        Public Function SetProperty(ByVal Name As String, ByVal Value As String) As Boolean Implements iMiscSection.SetProperty
            Return MiscParameters.SetPropertyFromNameAndValue(Me, Name, Value)
        End Function

        Public Property ChildSections As iMiscSection() Implements iMiscSection.ChildSections
            Get
                Return mChildSections
            End Get
            Set(ByVal value As iMiscSection())
                mChildSections = value
            End Set
        End Property

#End Region

#Region "Shared Methods"
        ''' <summary>
        ''' Makes a routable, visible, component-enabled layer. Only layers named exactly "TOP" or
        ''' "BOTTOM" get a routing direction and associated layer names, such as "Solder Mask TOP".
        ''' Other names leave these Nothing, so SetLayerProperties and ToStream omit them.
        ''' </summary>
        Public Shared Function CreateDefaultLayer(layerNumber As Integer, layerName As String, layerThickness As Double, copperThickness As Double) As Layer
            Dim layer1 As New Layer With {
                .Number = layerNumber,
                .LayerName = layerName,
                .LayerThickness = layerThickness,
                .CopperThickness = copperThickness,
                .LayerType = "ROUTING",
                .Plane = "NONE",
                .RoutingDirection = If(.LayerName = "TOP", "HORIZONTAL", If(.LayerName = "BOTTOM", "VERTICAL", Nothing)),
                .AssociatedAssembly = If(.LayerName = "TOP", "Assembly Drawing " & layerName, If(.LayerName = "BOTTOM", "Assembly Drawing " & layerName, Nothing)),
                .AssociatedPasteMask = If(.LayerName = "TOP", "Paste Mask " & layerName, If(.LayerName = "BOTTOM", "Paste Mask " & layerName, Nothing)),
                .AssociatedSilkScreen = If(.LayerName = "TOP", "Silkscreen " & layerName, If(.LayerName = "BOTTOM", "Silkscreen " & layerName, Nothing)),
                .AssociatedSolderMask = If(.LayerName = "TOP", "Solder Mask " & layerName, If(.LayerName = "BOTTOM", "Solder Mask " & layerName, Nothing)),
                .Component = "Y",
                .Routable = "Y",
                .Visible = "Y",
                .Selectable = "Y",
                .Enabled = "Y"
            }
            Return layer1
        End Function
#End Region

    End Class


End Class
