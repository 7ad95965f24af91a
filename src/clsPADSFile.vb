' Reads a PADS ASCII board file into a clsPADS object and writes one back out. ReadFromFile reads
' the file header, then passes each later line to CreateClassFromHeader, which matches it against
' the prototype instances in SupportedHeaders. It parses each matched section's records and
' appends them through the Add*Entry methods. After the whole stream is read, four passes link the
' data in a fixed order: AssociatePartDecals, GetPartAttributes, CheckSections, then
' AssociateLayers. Reading and writing share the units state (HeaderUnits, SystemParameterUnits),
' the line cache (cachedStream, curPos) and the exception list that the passes add warnings and
' errors to. ToFile writes the sections back in one fixed order and ends with the end-of-file
' marker line.
Option Strict Off
Imports cwUDTDEF
Imports cwOPTDEF

Partial Public Class clsPADS
    Inherits clsPADSBase

#Region " Constants "

    ' PADS File Header strings

#End Region

#Region " Class Data "

#End Region

#Region " Class Functions "

#Region " Public "

    ''' <summary>
    ''' Gives each routing layer a start height equal to the running total of LayerThickness plus
    ''' CopperThickness of the layers before it, in array order. For example, if the first layer has
    ''' layer thickness 10 and copper 1, the first layer starts at 0 and the second starts at 11.
    ''' Only the first routing layer gets the BOARD lines. This runs last in ReadFromFile.
    ''' </summary>
    Private Function AssociateLayers() As Boolean
        Dim Retvalue As Boolean
        Dim curLayer As Layer
        Dim CopperHeight As Double ' Height of Top of layer relative to zero point
        Dim lastBoardLine As Boolean
        Dim RoutingLayers() As Layer

        RoutingLayers = GetRoutingLayers()

        lastBoardLine = True

        ' An empty collection lets GetByType be called below even when the file had no LINES
        ' section.
        If Lines Is Nothing Then
            Lines = New LineDataCollection
        End If
        If RoutingLayers IsNot Nothing Then
            For Each curLayer In RoutingLayers
                ' CopperHeight starts at the Double default of 0, so the first layer always starts
                ' at height zero.
                curLayer.StartHeight = CopperHeight
                CopperHeight = CopperHeight + curLayer.LayerThickness + curLayer.CopperThickness
                ' The flag is cleared after the first pass, so later layers keep whatever Lines
                ' they already had.
                If lastBoardLine Then 'First actual routing layer
                    curLayer.Lines = Lines.GetByType(LineDataCollection.LineDataTypeEnum.BOARD)
                    lastBoardLine = False
                End If
            Next
        Else
            ' With no routing layers, default layers TOP and BOTTOM are numbered 1 and 2, as in
            ' the file, and TOP carries the board outline.
            AddDefaultLayer(1, Lines.GetByType(LineDataCollection.LineDataTypeEnum.BOARD))
        End If

        Return Retvalue
    End Function

    ''' <summary>
    ''' Walks backwards from layerIdx towards 0 and returns the Lines of the nearest layer that has
    ''' any. For example, if only layer 0 has lines, index 2 returns layer 0's lines. It returns
    ''' Nothing when Layers is Nothing, when layerIdx is not below Layers.Length, when layerIdx is
    ''' negative (the loop never runs) or when no layer in range has lines.
    ''' </summary>
    Private Function GetLayerLines(ByVal layerIdx As Integer, ByVal Layers() As Layer) As LineDataCollection
        Dim curIdx As Integer

        If (Layers IsNot Nothing) AndAlso layerIdx < Layers.Length Then
            For curIdx = layerIdx To 0 Step -1
                If Layers(curIdx).Lines IsNot Nothing Then
                    Return Layers(curIdx).Lines
                End If
            Next
        End If

        Return Nothing

    End Function

    ''' <summary>
    ''' Builds the layer array in reverse order, where curIdx counts up while loopIdx counts down.
    ''' Each reversed entry except the last takes its thicknesses and lines from the original layer
    ''' just below it. For example, [A,B,C] becomes [C with B's thicknesses and lines, B with A's, A
    ''' as copied]. Nothing gives Nothing. An empty array gives an empty array, because ReDim to -1
    ''' makes zero elements and the loop never runs.
    ''' </summary>
    Private Function ReverseLayerDefinitions(ByVal layers() As Layer) As Layer()
        Dim reversedLayers() As Layer = Nothing
        Dim curIdx As Integer = 0

        If layers IsNot Nothing Then
            ReDim reversedLayers(layers.Length - 1)
            ' A single layer has no neighbour, so it keeps its own thicknesses and its own line
            ' lookup at index 0.
            If layers.Length = 1 Then
                reversedLayers(curIdx) = layers(0).Copy
                reversedLayers(curIdx).LayerThickness = layers(0).LayerThickness
                reversedLayers(curIdx).CopperThickness = layers(0).CopperThickness
                reversedLayers(curIdx).Lines = GetLayerLines(0, layers)
                curIdx += 1
            Else
                For loopIdx As Integer = layers.Length - 1 To 0 Step -1
                    reversedLayers(curIdx) = layers(loopIdx).Copy
                    ' The entry made from original index 0 has no layer below it, so it keeps only
                    ' what Copy gave it.
                    If loopIdx > 0 Then
                        reversedLayers(curIdx).LayerThickness = layers(loopIdx - 1).LayerThickness
                        reversedLayers(curIdx).CopperThickness = layers(loopIdx - 1).CopperThickness
                        reversedLayers(curIdx).Lines = GetLayerLines(loopIdx - 1, layers)
                    End If
                    curIdx += 1
                Next
            End If
        End If

        Return reversedLayers

    End Function

    ''' <summary>
    ''' Links each part type to its part instances and decals. A part matches when the text before
    ''' its first "@" equals the type name, ignoring case. The text after the last "@" is added to
    ''' the type's ":"-separated alternate decal list. Decals then match by position in the type's
    ''' ":"-separated DecalName. A warning is recorded for each type left with no instances or no
    ''' decals. It returns False at once when there are no part types.
    ''' </summary>
    Private Function AssociatePartDecals() As Boolean
        Dim curAltAttName As String ' Constructed name from decal reference and alternate number
        Dim curPartTypeStrArr() As String
        Dim curPartListStrArr() As String
        Dim curDecalRef As String

        If PartTypes Is Nothing Then
            Return False
        Else
            For Each curPartTypeItem As PartTypeItem In PartTypes

                ' If() swaps a missing Parts array for an empty one, so the decal matching below
                ' still runs for every type.
                For Each curPartListItem As PartsList In If(Parts, New PartsList() {})

                    ' Parts or types with an empty name are never matched.
                    If Not (curPartTypeItem.PartTypeName = "") And Not (curPartListItem.PartTypeName = "") Then
                        ' For example, type "0603" and part "0603@C" split to ["0603","C"], which
                        ' matches and gives AlternateDecalName "C". A later "0603@D" makes it
                        ' "C:D", and a second "0603@C" leaves it unchanged.
                        curPartListStrArr = curPartListItem.PartTypeName.Split("@".ToCharArray)
                        If curPartTypeItem.PartTypeName.ToUpper = curPartListStrArr(0).ToUpper Then
                            curPartTypeItem.AddPartsListItem(curPartListItem)
                            'Add alternate decal name, where needed e.g. 0603@C
                            curAltAttName = curPartListItem.AltDecalNumber
                            If curPartListStrArr.Length > 1 Then
                                If curPartTypeItem.AlternateDecalName <> "" Then
                                    ' Suffixes build up a ":"-separated list. A suffix is skipped
                                    ' when it is already a whole entry of that list.
                                    If Not curPartTypeItem.AlternateDecalName.Split(":"c).Contains(curPartListStrArr(curPartListStrArr.Length - 1)) Then
                                        curPartTypeItem.AlternateDecalName += ":" + curPartListStrArr(curPartListStrArr.Length - 1)
                                    End If
                                Else
                                    curPartTypeItem.AlternateDecalName = curPartListStrArr(curPartListStrArr.Length - 1)
                                End If
                            End If
                        End If
                    End If
                Next
                'Add decals to part
                For Each curPartDecalItem As PartDecalItem In If(PartDecals, New PartDecalItem() {})
                    If Not (curPartTypeItem.DecalName = "") And Not (curPartDecalItem.Name = "") Then
                        'Check all decals associated with the part type
                        curDecalRef = curPartTypeItem.DecalName
                        ' For example, DecalName "SMD:SMD_ALT" gives two positions. A decal named
                        ' "smd_alt" matches position 1, and AddDecal is called with index 1.
                        curPartTypeStrArr = curDecalRef.Split(":".ToCharArray)
                        'For Each Possible alternate decal
                        For loopIdx As Integer = 0 To curPartTypeStrArr.Length - 1
                            If curPartTypeStrArr(loopIdx).ToUpper = curPartDecalItem.Name.ToUpper Then
                                curPartTypeItem.AddDecal(curPartDecalItem, loopIdx)
                            End If
                        Next
                        'Break out of loop when we have found all the decals
                        If curPartTypeItem.GetDecalCount = curPartTypeStrArr.Length Then
                            Exit For
                        End If
                    End If
                Next
                ' Instances and Decals are read after both matching loops, so a type is warned
                ' about only if neither loop filled it.
                If curPartTypeItem.Instances Is Nothing Then
                    AddException(New PADSParseException(Nothing, PADSParseException.PADSExceptionTypeEnum.PartListNotPresent, PADSParseException.PADSExceptionLevelEnum.padsWarning, "No Instances of Part", 0, curPartTypeItem.PartTypeName, ""))
                End If
                If curPartTypeItem.Decals Is Nothing Then
                    AddException(New PADSParseException(Nothing, PADSParseException.PADSExceptionTypeEnum.PartDecalNotPresent, PADSParseException.PADSExceptionLevelEnum.padsWarning, "No decal for part", 0, curPartTypeItem.PartTypeName, ""))
                End If
            Next
        End If
    End Function

    ''' <summary>
    ''' Returns the first entry whose Name is exactly "PCB". The match is case-sensitive. It returns
    ''' Nothing when there is no such entry or attributes is Nothing.
    ''' </summary>
    Private Shared Function GetPCBAttributes(ByVal attributes As Attributes) As AttributeEntry
        If (attributes IsNot Nothing) Then
            For Each curAttributeEntry As AttributeEntry In attributes.AttEntries
                If attributes IsNot Nothing AndAlso attributes.AttEntries IsNot Nothing AndAlso curAttributeEntry.Name = "PCB" Then
                    Return curAttributeEntry
                End If
            Next
        End If
        Return Nothing
    End Function

    ''' <summary>
    ''' Attaches attribute entries to decals, part types and part instances by comparing each
    ''' entry's Number with their names, ignoring case. It must run after AssociatePartDecals,
    ''' because the instance pass reads the Instances list that AssociatePartDecals fills.
    ''' </summary>
    Private Function GetPartAttributes() As Boolean
        If Not (PartDecals Is Nothing) Then
            For Each curPartDecalItem As PartDecalItem In PartDecals
                If (Not (AttributeInfo Is Nothing)) AndAlso (AttributeInfo.AttEntries IsNot Nothing) Then
                    For Each curAttributeEntry As AttributeEntry In AttributeInfo.AttEntries
                        ' Among the matching entries, a later one overwrites an earlier one. A
                        ' match named "DECAL" is kept and ends the scan. For example, entries for
                        ' "D1" named X, DECAL, Y leave the DECAL entry; with no DECAL entry, Y is
                        ' left.
                        If AttributeInfo IsNot Nothing AndAlso AttributeInfo.AttEntries IsNot Nothing AndAlso curAttributeEntry.Number <> "" And curPartDecalItem.Name <> "" AndAlso curAttributeEntry.Number.ToUpper = curPartDecalItem.Name.ToUpper Then 'find first back component attribute .
                            If curAttributeEntry.Name <> "" AndAlso curAttributeEntry.Name.ToUpper = "DECAL" Then
                                curPartDecalItem.Atts = curAttributeEntry
                                Exit For
                            Else
                                curPartDecalItem.Atts = curAttributeEntry
                            End If
                        End If
                    Next
                End If
            Next
        End If

        If Not (PartTypes Is Nothing) Then 'Add attributes
            For Each curPartTypeItem As PartTypeItem In PartTypes
                If Not (AttributeInfo Is Nothing) Then
                    For Each curAttributeEntry As AttributeEntry In AttributeInfo.AttEntries
                        ' Same rule as for decals: the last matching entry wins, unless one is
                        ' named "PARTTYPE", which is kept and ends the scan.
                        If AttributeInfo IsNot Nothing AndAlso AttributeInfo.AttEntries IsNot Nothing AndAlso curAttributeEntry.Number <> "" And curPartTypeItem.PartTypeName <> "" AndAlso curAttributeEntry.Number.ToUpper = curPartTypeItem.PartTypeName.ToUpper Then 'find first back component attribute .
                            If curAttributeEntry.Name <> "" AndAlso curAttributeEntry.Name.ToUpper = "PARTTYPE" Then
                                curPartTypeItem.Atts = curAttributeEntry
                                Exit For
                            Else
                                'Not PARTTYPE NAme value pair.
                                curPartTypeItem.Atts = curAttributeEntry
                            End If
                        End If
                    Next
                End If

                If Not (curPartTypeItem.Instances Is Nothing) Then
                    For Each curPartsList As PartsList In curPartTypeItem.Instances
                        If (Not (AttributeInfo Is Nothing)) AndAlso (AttributeInfo.AttEntries IsNot Nothing) Then
                            For Each curAttributeEntry As AttributeEntry In AttributeInfo.AttEntries
                                ' The first entry whose Number equals the reference designator
                                ' goes to the instance. The part type gets the same entry only
                                ' when it has no Atts yet, so the first instance matched fills a
                                ' type that had none.
                                If curAttributeEntry.Number <> "" And curPartsList.RefDesignator <> "" AndAlso curAttributeEntry.Number.ToUpper = curPartsList.RefDesignator.ToUpper Then 'find first back component attribute .
                                    curPartsList.Atts = curAttributeEntry
                                    If curPartTypeItem.Atts IsNot Nothing Then
                                        Exit For
                                    End If
                                    curPartTypeItem.Atts = curAttributeEntry
                                    Exit For
                                End If
                            Next
                        End If
                    Next
                End If
            Next

        End If
    End Function

#End Region

#Region " Shared Functions "

    ''' <summary>
    ''' A line must contain "*", the layer data header or "ATTRIBUTE VALUE" before any prototype is
    ''' asked. Every other line gives Nothing at once. HeaderStr must not be Nothing, or Contains
    ''' throws.
    ''' </summary>
    Public Shared Function CreateClassFromHeader(ByVal HeaderStr As String, ByVal headers As Hashtable) As iPADSSection
        If HeaderStr.Contains("*") = False _
            And HeaderStr.Contains(LayerDataHeader) = False _
            And HeaderStr.Contains("ATTRIBUTE VALUE") = False Then
            Return Nothing
        End If
        ' Hashtable values are enumerated in no defined order, so if more than one prototype
        ' accepts a line, any of them may be the one returned.
        For Each curPADSSection As clsPADSSection In headers.Values
            If curPADSSection.IsHeader(HeaderStr) Then
                Return curPADSSection.CreateInstance
            End If
        Next
        Return Nothing

    End Function

    ''' <summary>
    ''' Built on first access and then reused. It maps only the remark header to a RemarkItem.
    ''' </summary>
    Public Shared ReadOnly Property IgnoreHeaders() As Hashtable
        Get
            If mIgnoreHdrs Is Nothing Then
                mIgnoreHdrs = New Hashtable
                mIgnoreHdrs.Add(RemarkHeader, New RemarkItem)
            End If
            Return mIgnoreHdrs
        End Get
    End Property
    ''' <summary>
    ''' Built once on first access. The thirteen values are prototypes, used only for IsHeader and
    ''' CreateInstance, never filled with data. Hashtable.Add throws on a duplicate key, so the
    ''' header constants must all differ.
    ''' </summary>
    Public Shared ReadOnly Property SupportedHeaders() As Hashtable
        Get
            If mSupportedHdrs Is Nothing Then
                mSupportedHdrs = New Hashtable
                mSupportedHdrs.Add(LinesHeader, New LineData)
                mSupportedHdrs.Add(PartDecalItemsHeader, New PartDecalItem)
                mSupportedHdrs.Add(PartTypeItemsHeader, New PartTypeItem)
                mSupportedHdrs.Add(PartsListHeader, New PartsList)
                mSupportedHdrs.Add(SystemParametersHeader, New SystemParameters)
                mSupportedHdrs.Add(TextHeader, New TextData)
                mSupportedHdrs.Add(ViaTypeItemsHeader, New ViaTypeItems)
                mSupportedHdrs.Add(RouteListHeader, New RouteList)
                mSupportedHdrs.Add(CopperPourItemsHeader, New CopperPourItems)
                mSupportedHdrs.Add(MiscHeader, New MiscParameters)
                mSupportedHdrs.Add(LayerDataHeader, New LayerData)
                mSupportedHdrs.Add(AttributesHeader, New Attributes)
                ' The end-of-file marker yields an EndOfFile instance, which matches no branch in
                ' ReadFromFile and so ends up ignored.
                mSupportedHdrs.Add(EndOfFileMarker, New EndOfFile)
            End If
            Return mSupportedHdrs
        End Get
    End Property

    ''' <summary>
    ''' Grows the array by one slot and stores the part last. When Parts is Nothing, curCount stays
    ''' 0 and ReDim Preserve creates a one-element array. The following Add*Entry methods for arrays
    ''' work the same way on their own arrays.
    ''' </summary>
    Public Sub AddPartsListEntry(ByVal part As PartsList)
        Dim curCount As Integer
        If Parts IsNot Nothing Then
            curCount = Parts.Length
        End If
        ReDim Preserve Parts(curCount)
        Parts(curCount) = part
    End Sub

    Public Sub AddPartTypeEntry(ByVal part As PartTypeItem)
        Dim curCount As Integer
        If PartTypes IsNot Nothing Then
            curCount = PartTypes.Length
        End If
        ReDim Preserve PartTypes(curCount)
        PartTypes(curCount) = part
    End Sub

    Public Sub AddViaEntry(ByVal via As ViaTypeItems)
        Dim curCount As Integer
        If Vias IsNot Nothing Then
            curCount = Vias.Length
        End If
        ReDim Preserve Vias(curCount)
        Vias(curCount) = via
    End Sub

    Public Sub AddRouteEntry(ByVal route As RouteList)
        Dim curCount As Integer
        If Routes IsNot Nothing Then
            curCount = Routes.Length
        End If
        ReDim Preserve Routes(curCount)
        Routes(curCount) = route
    End Sub

    Public Sub AddCopperEntry(ByVal copper As CopperPourItems)
        Dim curCount As Integer
        If CopperPours IsNot Nothing Then
            curCount = CopperPours.Length
        End If
        ReDim Preserve CopperPours(curCount)
        CopperPours(curCount) = copper
    End Sub

    Public Sub AddPartDecalEntry(ByVal part As PartDecalItem)
        Dim curCount As Integer
        If PartDecals IsNot Nothing Then
            curCount = PartDecals.Length
        End If
        ReDim Preserve PartDecals(curCount)
        PartDecals(curCount) = part
    End Sub

    Public Sub AddTextEntry(ByVal text As TextData)
        Dim curCount As Integer
        ' Me. is required: Visual Basic is case-insensitive, so the parameter text hides the Text
        ' array inside this method.
        If Me.Text IsNot Nothing Then
            curCount = Me.Text.Length
        End If
        ReDim Preserve Me.Text(curCount)
        Me.Text(curCount) = text
    End Sub

    ''' <summary>
    ''' Lines is a collection, not an array, so it is created on first use and added to directly.
    ''' </summary>
    Public Sub AddLineEntry(ByVal line As LineData)
        If Lines Is Nothing Then
            Lines = New LineDataCollection
        End If
        Lines.Add(line)
    End Sub

    ''' <summary>
    ''' Writes the first element's control statement and remark lines once, as the header of the
    ''' whole block, then each element's own output. The block ends with a blank line. A Nothing
    ''' array writes nothing at all. An empty array writes only the blank line.
    ''' </summary>
    Public Shared Sub SectionArrayToStream(ByVal PADSSectionArr() As clsPADSSection, ByVal IOStr As IO.StreamWriter)
        Dim bFirstHeader As Boolean
        ' Output Array collection
        If PADSSectionArr Is Nothing = False Then
            For Each curSection As clsPADSSection In PADSSectionArr
                If bFirstHeader = False Then
                    If curSection.ControlStatement <> "" Then 'Check for ContrlStatement
                        IOStr.WriteLine(curSection.ControlStatement & " " & curSection.ControlStatementDescription)
                        IOStr.WriteLine("")
                    End If

                    If curSection.ControlStatementRemark <> "" Then 'Check for ContrlStatementremark
                        ' Each ";"-separated piece becomes its own remark line. For example, "a;b"
                        ' is written as "*REMARK* a" and "*REMARK* b".
                        Dim curStrArr() As String = curSection.ControlStatementRemark.Split(";".ToCharArray) 'split into lines
                        For Each curItem As String In curStrArr
                            IOStr.WriteLine("*REMARK* " & curItem)
                        Next
                        IOStr.WriteLine("")
                    End If

                    bFirstHeader = True
                End If
                curSection.ToStream(IOStr)
            Next
            IOStr.WriteLine()
        End If
    End Sub

    ''' <summary>
    ''' Writes one section, with its control statement and remarks only when AddHeader is True, then
    ''' a blank line. A Nothing section writes nothing.
    ''' </summary>
    Public Shared Sub SectionToStream(ByVal PADSSection As clsPADSSection, ByVal IOStr As IO.StreamWriter, ByVal AddHeader As Boolean)
        ' Output Array collection
        If Not PADSSection Is Nothing Then
            If AddHeader Then
                If PADSSection.ControlStatement <> "" Then 'Check for ContrlStatement
                    IOStr.WriteLine(PADSSection.ControlStatement & " " & PADSSection.ControlStatementDescription)
                    IOStr.WriteLine("")
                End If

                If PADSSection.ControlStatementRemark <> "" Then 'Check for ContrlStatementremark
                    Dim curStrArr() As String = PADSSection.ControlStatementRemark.Split(";".ToCharArray) 'split into lines
                    For Each curItem As String In curStrArr
                        IOStr.WriteLine("*REMARK* " & curItem)
                    Next
                    IOStr.WriteLine("")
                End If
            End If
            PADSSection.ToStream(IOStr)
            IOStr.WriteLine()
        End If
    End Sub

    ''' <summary>
    ''' Writes every section in a fixed order using the configured encoding. Any exception is shown
    ''' in a message box and gives False.
    ''' </summary>
    Public Function ToFile(ByVal filename As String) As Boolean
        Dim ioStr As IO.StreamWriter = Nothing
        Try
            ' Code pages 932 and 1252 match the existing notes. Any other option value writes
            ' ASCII.
            Select Case clsOptions.Instance.PADSEncoding
                Case 1 ' e.g. Japanese (DOS)
                    ioStr = New IO.StreamWriter(filename, False, System.Text.Encoding.GetEncoding(932), 1)
                Case 2 ' e.g. Western European (Windows)
                    ioStr = New IO.StreamWriter(filename, False, System.Text.Encoding.GetEncoding(1252), 1)
                Case Else 'ASCII it is
                    ioStr = New IO.StreamWriter(filename, False, System.Text.Encoding.ASCII, 1)
            End Select
            ' The file header is written without a control-statement block.
            SectionToStream(Header, ioStr, False)
            If Header IsNot Nothing Then
                ' HeaderUnits is set after the header is written and before any other section, so
                ' it is in place for every later ToStream call.
                HeaderUnits = Header.Units
            Else
                HeaderUnits = UnitsEnum.Basic
            End If
            ' MaximumLayer is replaced by the highest routing layer number from the layer data
            ' before the parameters are written.
            If LayerInfo IsNot Nothing AndAlso SystemParams IsNot Nothing Then
                SystemParams.MaximumLayer = LayerInfo.GetMaximumRoutingLayerNo
            End If
            SectionToStream(SystemParams, ioStr, True)
            SectionArrayToStream(Text, ioStr)
            SectionArrayToStream(Lines.ToLineArray, ioStr)
            SectionArrayToStream(Vias, ioStr)
            SectionArrayToStream(PartDecals, ioStr)
            SectionArrayToStream(PartTypes, ioStr)
            SectionArrayToStream(Parts, ioStr)
            SectionArrayToStream(Routes, ioStr)
            SectionArrayToStream(CopperPours, ioStr)
            ' A new MiscParameters instance is written here, not one held by this object.
            SectionToStream(New MiscParameters, ioStr, True)
            SectionToStream(LayerInfo, ioStr, True)
            SectionToStream(AttributeInfo, ioStr, True)
            ioStr.WriteLine("*END* OF ASCII OUTPUT FILE")
        Catch ex As Exception
            ' Any failure is shown in a message box and returns False. The writer is closed in
            ' Finally either way.
            MsgBox(ex.ToString)
            Return False
        Finally
            If Not (ioStr Is Nothing) Then
                ioStr.Flush()
                ioStr.Close()
            End If
        End Try
        Return True
    End Function

    ''' <summary>
    ''' Builds a new clsPADS from the file and returns it even when parsing failed partway. The
    ''' StreamReader is opened before the Try block, so a file that cannot be opened raises its
    ''' exception to the caller instead of a message box.
    ''' </summary>
    Public Shared Function ReadFromFile(ByVal filename As String) As clsPADS
        ' Open file from disk as a stream
        Dim ioStr As IO.StreamReader
        ' The exception list and the line cache are cleared, so nothing from an earlier read
        ' carries into this one.
        ClearExceptions()

        'setup Text encoding for non ebcdic (western std ansi)
        Select Case clsOptions.Instance.PADSEncoding
            Case 1 ' e.g. Japanese (DOS)
                ioStr = New IO.StreamReader(filename, System.Text.Encoding.GetEncoding(932), False, 1)
            Case 2 ' e.g. Western European (Windows)
                ioStr = New IO.StreamReader(filename, System.Text.Encoding.GetEncoding(1252), False, 1)
            Case Else
                ioStr = New IO.StreamReader(filename, System.Text.Encoding.ASCII, False, 1)
        End Select

        'clear cached line in stream
        cachedStream.Clear()
        curPos = 0

        ' create pads import object

        Dim curPads As New clsPADS

        ' Read File Header         
        curPads.Header = New FileHeader().FromStream(ioStr)
        If curPads.Header IsNot Nothing Then
            curPads.Units = curPads.Header.Units
        Else
            ' default unitnames to Basic if no Units Header
            curPads.Units = UnitsEnum.Basic
        End If
        HeaderUnits = curPads.Units

        Try
            'Read File Contents
            While Not EndOfStream(ioStr)
                ' Lines that start no known section give Nothing and are skipped.
                Dim clsSection As iPADSSection = CreateClassFromHeader(ReadLineFromStream(ioStr, False), SupportedHeaders)
                If Not (clsSection Is Nothing) Then
                    ' Only one parameters block is kept. If a later one is found, it replaces the
                    ' earlier one, and SystemParameterUnits follows it.
                    If TypeOf clsSection Is SystemParameters Then 'Only want 1
                        curPads.SystemParams = CType(clsSection, SystemParameters)
                        curPads.SystemParams = CType(curPads.SystemParams.FromStream(ioStr), SystemParameters)
                        SystemParameterUnits = curPads.SystemParams.Units
                    ElseIf TypeOf clsSection Is PartsList Then 'Collection
                        ' Each collection keeps parsing records for as long as CheckData on a
                        ' fresh instance of its type returns True. Each record FromStream returns
                        ' is appended to the matching array or collection.
                        While (New PartsList).CheckData(ioStr) ' Holdover from testing for data when ReadSpreadsheetSeq 
                            clsSection = clsSection.FromStream(ioStr)
                            curPads.AddPartsListEntry(CType(clsSection, PartsList))
                        End While
                    ElseIf TypeOf clsSection Is PartTypeItem Then 'Collection
                        While (New PartTypeItem).CheckData(ioStr) ' Holdover from testing for data when ReadSpreadsheetSeq 
                            clsSection = clsSection.FromStream(ioStr)
                            curPads.AddPartTypeEntry(CType(clsSection, PartTypeItem))
                        End While
                    ElseIf TypeOf clsSection Is PartDecalItem Then 'Collection
                        While (New PartDecalItem).CheckData(ioStr) ' Holdover from testing for data when ReadSpreadsheetSeq 
                            clsSection = clsSection.FromStream(ioStr)
                            curPads.AddPartDecalEntry(CType(clsSection, PartDecalItem))
                        End While
                    ElseIf TypeOf clsSection Is ViaTypeItems Then 'Collection
                        While (New ViaTypeItems).CheckData(ioStr) ' Holdover from testing for data when ReadSpreadsheetSeq 
                            clsSection = clsSection.FromStream(ioStr)
                            curPads.AddViaEntry(CType(clsSection, ViaTypeItems))
                        End While
                    ElseIf TypeOf clsSection Is RouteList Then 'Collection
                        While (New RouteList).CheckData(ioStr) ' Holdover from testing for data when ReadSpreadsheetSeq 
                            clsSection = clsSection.FromStream(ioStr)
                            curPads.AddRouteEntry(CType(clsSection, RouteList))
                        End While
                    ElseIf TypeOf clsSection Is CopperPourItems Then 'Collection
                        While (New CopperPourItems).CheckData(ioStr) ' Holdover from testing for data when ReadSpreadsheetSeq 
                            clsSection = clsSection.FromStream(ioStr)
                            curPads.AddCopperEntry(CType(clsSection, CopperPourItems))
                        End While
                    ElseIf TypeOf clsSection Is TextData Then 'Collection
                        While (New TextData).CheckData(ioStr) ' Holdover from testing for data when ReadSpreadsheetSeq 
                            clsSection = clsSection.FromStream(ioStr)
                            curPads.AddTextEntry(CType(clsSection, TextData))
                        End While
                    ElseIf TypeOf clsSection Is LineData Then 'Collection
                        While (New LineData).CheckData(ioStr) ' Holdover from testing for data when ReadSpreadsheetSeq 
                            clsSection = clsSection.FromStream(ioStr)
                            curPads.AddLineEntry(CType(clsSection, LineData))
                        End While
                    ElseIf TypeOf clsSection Is LayerData Then 'Only want 1
                        ' Each record parsed here replaces LayerInfo, so only the last one is
                        ' kept.
                        While (New LayerData).CheckData(ioStr) ' Holdover from testing for data when ReadSpreadsheetSeq 
                            clsSection = clsSection.FromStream(ioStr)
                            curPads.LayerInfo = CType(clsSection, LayerData)
                        End While
                    ElseIf TypeOf clsSection Is Attributes Then 'Only want 1
                        ' The first attributes section is kept whole. The entries of any later
                        ' section are added to it.
                        clsSection = clsSection.FromStream(ioStr)
                        Dim curAttributes = CType(clsSection, Attributes)
                        If Not (curAttributes Is Nothing) Then
                            If curPads.AttributeInfo Is Nothing Then
                                curPads.AttributeInfo = curAttributes
                            Else
                                For Each curAttInfo As AttributeEntry In curAttributes.AttEntries
                                    curPads.AttributeInfo.AddEntry(curAttInfo)
                                Next
                            End If
                        End If
                    End If

                End If

                clsSection = Nothing
            End While
            ' The order of these passes matters. AssociatePartDecals fills the Instances list that
            ' GetPartAttributes reads. CheckSections runs before AssociateLayers, which creates an
            ' empty Lines collection when none was read.
            curPads.AssociatePartDecals()
            curPads.GetPartAttributes()
            curPads.CheckSections()
            curPads.AssociateLayers()
        Catch e As Exception
            MsgBox(e.ToString)
        Finally
            If ioStr IsNot Nothing Then
                ioStr.Close()
            End If
        End Try
        Return curPads
    End Function

    ''' <summary>
    ''' Converts every recorded exception whose Level is not 0 into a clsImportError. It returns
    ''' Nothing, not an empty array, when there are none.
    ''' </summary>
    Public Function GetErrorInfo() As clsImportError()
        Dim Retvalue() As clsImportError = Nothing
        Dim cnt As Integer
        If mExceptionCount > 0 Then
            For index = 0 To mExceptionCount - 1
                If mExceptions(index).Level <> 0 Then
                    ReDim Preserve Retvalue(cnt)
                    Retvalue(cnt) = mExceptions(index).ToImportError
                    cnt = cnt + 1
                End If
            Next
        End If
        Return Retvalue
    End Function

    ''' <summary>
    ''' Returns True only if every character is a letter or a number. For example, "R12" passes and
    ''' "R-1" fails. Nothing and "" both give True. Char.IsNumber also accepts Unicode digits
    ''' outside 0-9.
    ''' </summary>
    Public Function CheckReferenceDesignatorName(ByVal refDes As String) As Boolean
        Dim curChar As Char
        If Not refDes Is Nothing Then
            For Each curChar In refDes.ToCharArray
                If Not Char.IsLetter(curChar) And Not Char.IsNumber(curChar) Then
                    Return False
                End If
            Next
        End If
        Return True
    End Function

    ''' <summary>
    ''' Records one exception for each required section that is missing. A missing header, lines or
    ''' board are errors; the rest are warnings.
    ''' </summary>
    Public Sub CheckSections()
        ' Check that file contains required sections
        ' Header 
        ' PCB Parameters
        If Header Is Nothing Then
            AddException(New PADSParseException(Nothing, PADSParseException.PADSExceptionTypeEnum.HeaderNotRecognised, PADSParseException.PADSExceptionLevelEnum.padsError, "PADS Header missing", 0, "", ""))
        End If
        ' Lines
        If mLines Is Nothing Then
            ' With no LINES section there can be no board lines, so both errors are recorded
            ' together.
            AddException(New PADSParseException(Nothing, PADSParseException.PADSExceptionTypeEnum.LinesNotPresent, PADSParseException.PADSExceptionLevelEnum.padsError, "PADS LINE section missing", 0, "", ""))
            AddException(New PADSParseException(Nothing, PADSParseException.PADSExceptionTypeEnum.BoardNotPresent, PADSParseException.PADSExceptionLevelEnum.padsError, "PADS BOARD lines missing", 0, "", ""))
        End If
        ' Decals
        If mPartDecals Is Nothing Then
            AddException(New PADSParseException(Nothing, PADSParseException.PADSExceptionTypeEnum.PartDecalNotPresent, PADSParseException.PADSExceptionLevelEnum.padsWarning, "PADS DECAL section missing", 0, "", ""))
        End If
        ' Parts
        If mParts Is Nothing Then
            AddException(New PADSParseException(Nothing, PADSParseException.PADSExceptionTypeEnum.PartListNotPresent, PADSParseException.PADSExceptionLevelEnum.padsWarning, "PADS PART section missing", 0, "", ""))
        End If
        ' Part Types
        If mPartTypes Is Nothing Then
            AddException(New PADSParseException(Nothing, PADSParseException.PADSExceptionTypeEnum.PartTypesNotPresent, PADSParseException.PADSExceptionLevelEnum.padsWarning, "PADS PARTTYPE section missing", 0, "", ""))
        End If
        ' System Parameters
        If mSystemParams Is Nothing Then
            AddException(New PADSParseException(Nothing, PADSParseException.PADSExceptionTypeEnum.ParametersNotPresent, PADSParseException.PADSExceptionLevelEnum.padsWarning, "PADS SYSTEM PARAMETERS section missing", 0, "", ""))
        End If
        ' Board
        If Not Lines Is Nothing Then
            If Lines.GetByType(LineDataCollection.LineDataTypeEnum.BOARD) Is Nothing Then
                AddException(New PADSParseException(Nothing, PADSParseException.PADSExceptionTypeEnum.BoardNotPresent, PADSParseException.PADSExceptionLevelEnum.padsError, "PADS BOARD lines missing", 0, "", ""))
            End If
        End If

        ' Layer Info
        If mLayerInfo Is Nothing Then
            AddException(New PADSParseException(Nothing, PADSParseException.PADSExceptionTypeEnum.LayerInfoNotPresent, PADSParseException.PADSExceptionLevelEnum.padsWarning, "PADS Layer Info missing", 0, "", ""))
        End If
    End Sub

    ''' <summary>
    ''' Trims the line, collapses every run of spaces to a single space, then splits on spaces. For
    ''' example, "  A   B C " gives ["A","B","C"]. An empty or all-space line gives one empty
    ''' string. Tabs are not collapsed, and Nothing throws.
    ''' </summary>
    Public Shared Function SplitEntries(ByVal curLine As String) As String()
        curLine = curLine.Trim()

        Do While curLine.Contains("  ")
            curLine = curLine.Replace("  ", " ")
        Loop
        ' convert string into summats raw
        Return curLine.Split(" ".ToCharArray)
    End Function

    ''' <summary>
    ''' Converts an angle between degrees, radians and tenths of degrees. For example, 90 degrees
    ''' gives PI/2 radians, and 1.5708 radians gives about 900 tenths. Input in tenths is scaled by
    ''' UnitsArc. Any pair of units not handled returns the value unchanged.
    ''' </summary>
    Public Shared Function ConvertAngularUnits(ByVal valIn As Double, ByVal UnitsIn As AngularUnitsEnum, ByVal UnitsOut As AngularUnitsEnum) As Double
        Select Case UnitsIn
            Case AngularUnitsEnum.Degs
                Select Case UnitsOut
                    Case AngularUnitsEnum.Degs
                        Return valIn
                    Case AngularUnitsEnum.Rads
                        Return valIn * (Math.PI / 180)
                    Case AngularUnitsEnum.TenthsDegs
                        Return (valIn * 10)
                End Select
            Case AngularUnitsEnum.Rads
                Select Case UnitsOut
                    Case AngularUnitsEnum.Degs
                        Return valIn * (180 / Math.PI)
                    Case AngularUnitsEnum.Rads
                        Return valIn
                    Case AngularUnitsEnum.TenthsDegs
                        Return valIn * (180 / Math.PI) * 10
                End Select
            Case AngularUnitsEnum.TenthsDegs
                Select Case UnitsOut
                    Case AngularUnitsEnum.Degs
                        Return valIn * UnitsArc
                    Case AngularUnitsEnum.Rads
                        Return valIn * UnitsArc * (Math.PI / 180)
                    Case AngularUnitsEnum.TenthsDegs
                        Return valIn
                End Select

        End Select
        Return valIn
    End Function

#End Region

#End Region

End Class
