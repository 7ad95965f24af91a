' Reads and writes the copper pour, pad and pad stack records of the PADS text format, and
' converts pads and filled areas between that format and the cwUDTDEF model. For pours, FromStream
' first calls CheckData to confirm that the next entry is a pour header, then the stream
' constructor parses that header, an optional .REUSE. line and the number of pieces the header
' gives. PadData.FromStream parses a "PAD" line and then calls PadStackData.FromStream once for
' each stack it counts. Writers mirror this: they emit a header holding a count, followed by each
' child's ToStream output, so the count property must match the array that is held. The UDT
' constructors convert positions and sizes from metric into the requested units. The CAM, cluster
' placement group, connection list and jumper sections read nothing and return empty instances.
Imports cwUDTDEF
Imports System.IO

Partial Public Class clsPADS
    Inherits clsPADSBase

    ''' <summary>
    ''' Defines an attribute entry.
    ''' </summary>
    Partial Public Class AttributeEntry
        Inherits clsPADSSection

        Public Overrides Function FromStream(ByVal IOStr As StreamReader) As iPADSSection
            Dim Line As String
            Dim AEntries() As String
            ' A fresh entry is built and returned, so the instance this method is called on is
            ' never filled.
            Dim Attr As New AttributeEntry
            ' The first line gives the entry name and, when a second field exists, its number; a
            ' line with no fields leaves both unset.
            Line = ReadLineFromStream(IOStr, False)
            AEntries = SplitEntries(Line)
            If AEntries.Length > 0 Then
                Attr.Name = AEntries(0)
                If AEntries.Length > 1 Then
                    Attr.Number = AEntries(1)
                End If
            End If

            'there is generally an open bracket - check if that is this line
            Line = ReadLineFromStream(IOStr, False)
            ' Only a line that trims to "{" opens the property block; any other line read here is
            ' consumed and dropped, and the entry is returned without properties.
            If Line.Trim = "{" Then
                ' The loop ends on the first line that trims to "}", so nested braces are not
                ' tracked.
                While Not (Line.Trim = "}")
                    Line = ReadLineFromStream(IOStr, False)
                    If Not (Line.Trim = "}") Then 'if this line is "}" we hit the end of the attribute entry structure
                        AEntries = SplitEntries(Line)
                        ' A lone field is padded to a two-field array so that it becomes a
                        ' property with an empty value, e.g. a line holding only X gives X = "".
                        If AEntries.Length = 1 Then
                            Array.Resize(AEntries, 2)
                            AEntries(1) = "" 'when only one piece in the split string the only option is the property name with no value
                        End If
                        If AEntries.Length > 1 Then
                            ' With three or more fields, the value is rebuilt from fields 1
                            ' onward; the branches below differ only in how the name and the
                            ' joining are handled.
                            If AEntries.Length > 2 Then
                                ' A name split by spaces inside quotes is rejoined, e.g. ["Part,
                                ' Type", A, B] gives the name PartType with quotes removed and no
                                ' space between the halves, and the value "A B"; And evaluates
                                ' both tests, which is harmless here because both indexes exist.
                                If AEntries(0).StartsWith("""") And AEntries(1).EndsWith("""") Then 'catch entries that have quotes in them and split by spaces
                                    AEntries(0) = (AEntries(0) & AEntries(1)).Replace("""", "")
                                    AEntries(1) = ""
                                    For i As Integer = 2 To AEntries.Length - 1
                                        If Not AEntries(1) = "" Then
                                            AEntries(1) &= " "
                                        End If
                                        AEntries(1) &= AEntries(i)
                                    Next
                                ElseIf Line.Contains("Geometry.Height") Then
                                    ' Any line containing Geometry.Height anywhere appends only
                                    ' field 2 to field 1 with no space, e.g. [Geometry.Height, 1,
                                    ' 5, 9] gives "15", and field 3 is dropped.
                                    AEntries(1) &= AEntries(2)
                                Else
                                    ' All other lines join fields 1 onward with single spaces,
                                    ' e.g. [Desc, big, red, box] gives "big red box".
                                    For i As Integer = 2 To AEntries.Length - 1
                                        If Not AEntries(1) = "" Then
                                            AEntries(1) &= " "
                                        End If
                                        AEntries(1) &= AEntries(i)
                                    Next
                                End If
                            End If
                            ' Because of this check, the first value read for a name is kept and
                            ' later lines with the same name are ignored.
                            If Not Attr.Properties.Contains(AEntries(0)) Then 'don't re-add entries if they already exist
                                Attr.Properties.Add(AEntries(0), AEntries(1))
                            End If
                        End If
                    End If
                End While
            End If
            Return Attr
        End Function
    End Class

    ''' <summary>
    ''' This class handles parsing of the *CAM* section
    ''' </summary>
    Public Class CAM
        Inherits clsPADSSection

        Public Sub New()
        End Sub

        Public Overrides Function CreateInstance() As iPADSSection
            Return New CAM
        End Function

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
        ''' Reads nothing from the stream and returns an empty CAM, so the section's lines are not
        ''' consumed by this method.
        ''' </summary>
        Public Overrides Function FromStream(ByVal IOStr As IO.StreamReader) As iPADSSection
            Return New CAM
        End Function
    End Class

    ''' <summary>
    ''' This class handles parsing of the *CLUPLACEGRP* section
    ''' </summary>
    Public Class ClusterPlacementGroups
        Inherits clsPADSSection

        Public Sub New()
        End Sub

        Public Overrides Function CreateInstance() As iPADSSection
            Return New ClusterPlacementGroups
        End Function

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
        ''' Reads nothing from the stream and returns an empty instance.
        ''' </summary>
        Public Overrides Function FromStream(ByVal IOStr As IO.StreamReader) As iPADSSection
            Return New ClusterPlacementGroups
        End Function
    End Class

    ''' <summary>
    ''' This class handles parsing of the *CONNECT* section
    ''' </summary>
    Public Class ConnectionList
        Inherits clsPADSSection

        Public Sub New()
        End Sub

        Public Overrides Function CreateInstance() As iPADSSection
            Return New ConnectionList
        End Function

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
        ''' Reads nothing from the stream and returns an empty instance.
        ''' </summary>
        Public Overrides Function FromStream(ByVal IOStr As IO.StreamReader) As iPADSSection
            Return New ConnectionList
        End Function
    End Class

    ''' <summary>
    ''' This class handles parsing of the *COPPER* section
    ''' </summary>
    Public Class CopperPourItems
        Inherits clsPADSSection
        Private mName As String
        Private mType As String
        ''' <summary>
        ''' Position is held in the output units; the UDT constructor converts it from metric before
        ''' storing it.
        ''' </summary>
        Private mXLoc As Double
        Private mYLoc As Double
        ''' <summary>
        ''' Piece count written on the header line; New(IOStr) sizes Pieces from it and reads
        ''' exactly that many pieces back.
        ''' </summary>
        Private mNoPieces As Integer
        Private mFlags As Integer
        Private mOwnerName As String
        Private mSignalName As String
        Private mHatchGrid As Double
        Private mHatchRad As Integer
        Private mPriority As Integer
        ''' <summary>
        ''' Reuse names are filled only from a .REUSE. line that directly follows the header.
        ''' </summary>
        Private mReuseinstance As String
        Private mReuseSignal As String

        ''' <summary>
        ''' One entry per piece; stays Nothing when the count is zero or the source had no
        ''' extrusions.
        ''' </summary>
        Public Pieces() As PieceData

        ''' <summary>
        ''' String constants rather than an Enum, so Type can hold any text; CheckData accepts only
        ''' these five names, in any letter case.
        ''' </summary>
        Public Class CopperPourTypeEnum
            Public Const HATOUT As String = "HATOUT"
            Public Const PADTHERM As String = "PADTHERM"
            Public Const POUROUT As String = "POUROUT"
            Public Const VIATHERM As String = "VIATHERM"
            Public Const VOIDOUT As String = "VOIDOUT"
        End Class

        Public Property Name() As String
            Get
                Return mName
            End Get
            Set(ByVal value As String)
                mName = value
            End Set
        End Property

        Public Property Type() As String
            Get
                Return mType
            End Get
            Set(ByVal value As String)
                mType = value
            End Set
        End Property

        Public Property X() As Double
            Get
                Return mXLoc
            End Get
            Set(ByVal value As Double)
                mXLoc = value
            End Set
        End Property

        Public Property Y() As Double
            Get
                Return mYLoc
            End Get
            Set(ByVal value As Double)
                mYLoc = value
            End Set
        End Property

        Public Property NoPieces() As Integer
            Get
                Return mNoPieces
            End Get
            Set(ByVal value As Integer)
                mNoPieces = value
            End Set
        End Property

        Public Property Flags() As Integer
            Get
                Return mFlags
            End Get
            Set(ByVal value As Integer)
                mFlags = value
            End Set
        End Property

        Public Property OwnerName() As String
            Get
                Return mOwnerName
            End Get
            Set(ByVal value As String)
                mOwnerName = value
            End Set
        End Property

        Public Property SignalName() As String
            Get
                Return mSignalName
            End Get
            Set(ByVal value As String)
                mSignalName = value
            End Set
        End Property

        Public Property HatchGrid() As Double
            Get
                Return mHatchGrid
            End Get
            Set(ByVal value As Double)
                mHatchGrid = value
            End Set
        End Property

        Public Property HatchRad() As Integer
            Get
                Return mHatchRad
            End Get
            Set(ByVal value As Integer)
                mHatchRad = value
            End Set
        End Property

        Public Property Priority() As Integer
            Get
                Return mPriority
            End Get
            Set(ByVal value As Integer)
                mPriority = value
            End Set
        End Property

        Public Property ReuseInstanceName() As String
            Get
                Return mReuseinstance
            End Get
            Set(ByVal value As String)
                mReuseinstance = value
            End Set
        End Property

        Public Property ReuseSignalName() As String
            Get
                Return mReuseSignal
            End Get
            Set(ByVal value As String)
                mReuseSignal = value
            End Set
        End Property

        Public Overloads Overrides Function CreateInstance() As iPADSSection
            Return New CopperPourItems
        End Function

        Public Sub New()
        End Sub

        Public Overloads Overrides Sub ToStream(ByVal IOStr As System.IO.StreamWriter)
            ' An empty type is replaced on the object itself, so Type reads POUROUT after writing
            ' and not only in the output line.
            If Me.Type = "" Then
                Me.Type = "POUROUT"
            End If
            ' The position is written as the single string from Point.ToString, while New(IOStr)
            ' reads X and Y from fields 2 and 3, so that text must split into exactly two fields
            ' for the line to read back.
            Dim Line As String = Me.Name & " " & Me.Type & " " & New Point(X, Y).ToString & " " & NoPieces.ToString & " " & Me.Flags.ToString
            ' Trailing fields are written only when an owner name is present, and the fields after
            ' the signal only when a signal is present. Hatch grid and radius go together, left out
            ' when both are zero; priority is left out when zero. New(IOStr) tells them apart by
            ' field count alone, so changes here must keep to that rule: 9 fields means priority,
            ' 10 or more means hatch grid and radius, and 11 adds priority.
            If Not Me.OwnerName = "" Then
                Line &= " " & Me.OwnerName
                If Not Me.SignalName = "" Then
                    Line &= " " & Me.SignalName
                    If Not (Me.HatchGrid = 0 And Me.HatchRad = 0) Then
                        Line &= " " & Me.HatchGrid.ToString & " " & Me.HatchRad.ToString
                    End If

                    If Not (Me.Priority = 0) Then
                        Line &= " " & Me.Priority.ToString
                    End If
                End If
            End If
            IOStr.WriteLine(Line)
            ' NoPieces in the header comes from the property and not from Pieces.Length, so the
            ' two must be kept equal for the written pieces to be read back.
            If Not (Me.Pieces Is Nothing) Then
                For Each Piece As PieceData In Pieces
                    Piece.ToStream(IOStr)
                Next
            End If
        End Sub

        Public Sub New(ByVal objFa As clsFilledArea, ByVal units As UnitsEnum, ByVal layerNo As Integer)
            ' A Nothing area leaves every field at its default; an area without extrusions gives
            ' NoPieces 0 and Pieces Nothing, so ToStream writes only the header.
            If Not (objFa Is Nothing) Then
                Name = objFa.Name
                Type = CopperPourTypeEnum.POUROUT
                ' UDT coordinates are metric and are converted into the caller's units before
                ' being stored.
                X = clsPADS.ConvertUnits(objFa.Xpos, UnitsEnum.Metric, units)
                Y = clsPADS.ConvertUnits(objFa.Ypos, UnitsEnum.Metric, units)
                Flags = 0
                If Not (objFa.Shape.Extrusions Is Nothing) Then
                    ' NoPieces is taken from nExtrusions, not from the length of the array that
                    ' PieceData.FromUDT returns; every piece is built as POLY on layerNo.
                    NoPieces = objFa.Shape.nExtrusions
                    Pieces = PieceData.FromUDT("POLY", objFa, units, 0, 0, layerNo)
                End If
            End If
        End Sub

        Public Sub New(ByVal IOStr As IO.StreamReader)
            ' The local array is named PieceData and hides the type of that name, which is why the
            ' piece read below is qualified as clsPADS.PieceData.
            Dim PieceData() As String = SplitEntries(ReadLineFromStream(IOStr, False))
            Name = PieceData(0)
            Type = PieceData(1)
            ' Fields are positional: 0 name, 1 type, 2 and 3 position, 4 piece count, 5 flags;
            ' fewer than six fields makes the indexing throw.
            X = ConvertToDouble(PieceData(2))
            Y = ConvertToDouble(PieceData(3))
            NoPieces = CInt(PieceData(4))
            Flags = CInt(PieceData(5))
            ' With a count of zero, Pieces stays Nothing and the read loop below does not run.
            If NoPieces > 0 Then
                ReDim Pieces(NoPieces - 1)
            End If
            If PieceData.Length > 6 Then
                OwnerName = PieceData(6)
                If PieceData.Length > 7 Then
                    SignalName = PieceData(7)
                    ' Optional fields are told apart by count alone. "P1 POUROUT 10 20 2 0 OWN NET
                    ' 7" (9 fields) sets only priority 7. "P1 POUROUT 10 20 2 0 OWN NET 5 3" (10)
                    ' sets hatch grid 5 and radius 3. Adding " 7" (11) also sets priority 7. More
                    ' than 11 fields sets hatch grid and radius but not priority.
                    If PieceData.Length = 9 Then
                        Priority = CInt(PieceData(8))
                    Else
                        If PieceData.Length > 9 Then
                            HatchGrid = ConvertToDouble(PieceData(8))
                            HatchRad = ConvertToInteger(PieceData(9))
                            If PieceData.Length = 11 Then
                                Priority = CInt(PieceData(10))
                            End If
                        End If
                    End If
                End If
            End If
            ' The line after the header is checked for a .REUSE. marker, which carries the reuse
            ' instance name and, when a third field exists, the reuse signal name.
            PieceData = SplitEntries(ReadLineFromStream(IOStr, True))
            If PieceData(0) = ".REUSE." Then
                ReuseInstanceName = PieceData(1)
                If PieceData.Length > 2 Then
                    ReuseSignalName = PieceData(2)
                End If
            End If

            'cycle through to get the pieces...

            For i As Integer = 0 To NoPieces - 1
                ' Each piece is read with the COPPER keyword and the HeaderUnits value, in the
                ' order the pieces appear in the file.
                Pieces(i) = clsPADS.PieceData.FromStream(IOStr, "COPPER", HeaderUnits, "", "")
            Next
        End Sub

        ''' <summary>
        ''' Accepts the next entry only when it has at least five fields and its second field is one
        ''' of the five pour types, compared case-insensitively. For example, "P1 VOIDOUT 0 0 1"
        ''' passes and "P1 SOLID 0 0 1" fails.
        ''' </summary>
        Public Overrides Function CheckData(ByVal IOStr As System.IO.StreamReader) As Boolean
            Dim CurrentLine As String = ""
            Dim SplitLine() As String = Nothing
            SeekNextEntry(IOStr, False, Nothing)
            If Not EndOfStream(IOStr) Then
                CurrentLine = ReadLineFromStream(IOStr, True)
                ' When the line found is the section header itself, one more line is read and the
                ' next entry is sought, so that the test applies to the first pour record and not
                ' to the header.
                If CurrentLine.Contains(Me.ControlStatement) Then
                    CurrentLine = ReadLineFromStream(IOStr, False)
                    SeekNextEntry(IOStr, False, Nothing)
                    CurrentLine = ReadLineFromStream(IOStr, True)
                End If
                SplitLine = SplitEntries(CurrentLine)
            End If

            ' End of stream, fewer than five fields, or an empty type field all give False.
            If SplitLine IsNot Nothing AndAlso SplitLine.Length >= 5 Then
                If SplitLine(1) = "" Then
                    Return False
                Else
                    If SplitLine(1).ToUpper() = "HATOUT" Then
                        Return True
                    ElseIf SplitLine(1).ToUpper() = "PADTHERM" Then
                        Return True
                    ElseIf SplitLine(1).ToUpper() = "POUROUT" Then
                        Return True
                    ElseIf SplitLine(1).ToUpper() = "VIATHERM" Then
                        Return True
                    ElseIf SplitLine(1).ToUpper() = "VOIDOUT" Then
                        Return True
                    Else
                        Return False
                    End If
                End If
            Else
                Return False
            End If
        End Function

        Public Overrides ReadOnly Property ControlStatement() As String
            Get
                Return CopperPourItemsHeader
            End Get
        End Property

        Public Overrides ReadOnly Property ControlStatementRemark() As String
            Get
                Return CopperPourRemarks
            End Get
        End Property

        Public Overrides ReadOnly Property ControlStatementDescription() As String
            Get
                Return ""
            End Get
        End Property

        Public Overrides Function FromStream(ByVal IOStr As System.IO.StreamReader) As iPADSSection
            ' A failed check returns Nothing without building an item.
            If CheckData(IOStr) Then
                Return New CopperPourItems(IOStr)
            Else
                Return Nothing
            End If
        End Function
    End Class

    ''' <summary>
    ''' This class handles parsing of the *JUMPER_LIST* section
    ''' </summary>
    Public Class JumpersDescription
        Inherits clsPADSSection

        Public Sub New()
        End Sub

        Public Overrides Function CreateInstance() As iPADSSection
            Return New JumpersDescription
        End Function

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

        Public Overrides Function FromStream(ByVal IOStr As IO.StreamReader) As iPADSSection
            Return New JumpersDescription
        End Function
    End Class

    ''' <summary>
    ''' This class handles parsing of the *PAD* section
    ''' </summary>
    Public Class PadData
        Inherits clsPADSSection
        Private mPinNo As String
        ''' <summary>
        ''' Stack count; AddPadStack keeps it in step with PadStacks, and ToStream writes and
        ''' iterates this many stacks.
        ''' </summary>
        Private mNoStacklines As Integer
        Private mPadStacks() As PadStackData

        Public Property pinNo() As String
            Get
                Return mPinNo
            End Get
            Set(ByVal value As String)
                mPinNo = value
            End Set
        End Property

        Public Property NoStackLines() As Integer
            Get
                Return mNoStacklines
            End Get
            Set(ByVal value As Integer)
                mNoStacklines = value
            End Set
        End Property

        Public Property PadStacks() As clsPADS.PadStackData()
            Get
                Return mPadStacks
            End Get
            Set(ByVal value As clsPADS.PadStackData())
                mPadStacks = value
            End Set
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
            Return New PadData
        End Function

        ''' <summary>
        ''' Grows PadStacks by one slot with ReDim Preserve, which copies the array on each call.
        ''' For example, with two stacks the array becomes length 3, slot 2 gets the new stack and
        ''' the count becomes 3.
        ''' </summary>
        Public Function AddPadStack() As PadStackData
            ReDim Preserve PadStacks(NoStackLines)
            PadStacks(NoStackLines) = New PadStackData
            NoStackLines += 1
            Return PadStacks(NoStackLines - 1)
        End Function

        ''' <summary>
        ''' Same growth as the overload above, but it stores the passed object itself rather than a
        ''' new one.
        ''' </summary>
        Public Function AddPadStack(ByVal psd As PadStackData) As PadStackData
            ReDim Preserve PadStacks(NoStackLines)
            PadStacks(NoStackLines) = psd
            NoStackLines += 1
            Return PadStacks(NoStackLines - 1)
        End Function

        ''' <summary>
        ''' True when the next entry has at least two fields and its first field starts with PAD in
        ''' any case, e.g. "PAD 0 3" or "pad1 2".
        ''' </summary>
        Public Overrides Function CheckData(ByVal IOStr As IO.StreamReader) As Boolean
            Dim SplitLine() As String = Nothing
            SeekNextEntry(IOStr, False, Nothing)
            If Not EndOfStream(IOStr) Then
                SplitLine = SplitEntries(ReadLineFromStream(IOStr, True))
            End If
            If SplitLine IsNot Nothing AndAlso SplitLine.Length >= 2 Then
                If SplitLine(0).ToUpper.StartsWith("PAD") Then
                    Return True
                Else
                    Return False
                End If
            Else
                Return False
            End If
        End Function

        ''' <summary>
        ''' Returns the first non-Nothing hole produced by the stacks in array order; the stacks
        ''' after it are not consulted.
        ''' </summary>
        Public Function ToUDTDrillHole(ByVal units As clsPADS.UnitsEnum) As cwUDTDEF.clsHole
            If Not (Me.PadStacks Is Nothing) Then
                For Each PadStackData As clsPADS.PadStackData In Me.PadStacks
                    Dim goodPad As clsHole = PadStackData.ToUDTDrillHole(units)
                    If Not (goodPad Is Nothing) Then
                        Return goodPad
                    End If
                Next
            End If
            Return Nothing
        End Function

        ''' <summary>
        ''' Converts the pad to PADS data format and adds it to the passed UDT component
        ''' </summary>
        Public Sub ToUDT(ByVal shape As clsBaseGeometry, ByVal layers() As clsLayer, ByVal objECAD As clsUDTDEF)
            ' Holds the levels already converted, so that only the first stack seen for each level
            ' is passed to PadStackData.ToUDT.
            Dim usedLayers As New ArrayList
            ' firstLayer stays True until a stack with a nonzero drill size has been converted;
            ' that stack itself still receives True, and every later stack receives False.
            Dim firstLayer As Boolean = True
            Dim landExtrusions() As clsExtrusion = Nothing
            Dim drillExtrusions() As clsExtrusion = Nothing
            Dim nTopLandExtrusions As Integer = 0
            Dim nBottomLandExtrusions As Integer = 0

            If Not (Me.PadStacks Is Nothing) Then
                For Each padStackData As clsPADS.PadStackData In Me.PadStacks

                    If Not usedLayers.Contains(padStackData.Level) Then
                        usedLayers.Add(padStackData.Level)
                        padStackData.ToUDT(shape, layers, objECAD, firstLayer)
                        If padStackData.DrillSize <> 0.0 Then
                            firstLayer = False
                        End If
                    End If

                Next
            End If

            ' Reorders shape.Extrusions so that StackLand extrusions come first, in their original
            ' order, with all others after them. For example, [D, S1, S2] gives drillExtrusions
            ' [S1, S2] and landExtrusions [D]. The array becomes [S1, S2], is resized to
            ' nExtrusions (3 when that equals the count), and D is copied into the last slot.
            If Not (shape.Extrusions Is Nothing) Then
                For Each ei In shape.Extrusions
                    If ei.ExtrudeType = clsExtrusion.enmExtrudeType.StackLand Then
                        ReDim Preserve drillExtrusions(nBottomLandExtrusions)
                        drillExtrusions(nBottomLandExtrusions) = ei
                        nBottomLandExtrusions += 1
                    Else
                        ReDim Preserve landExtrusions(nTopLandExtrusions)
                        landExtrusions(nTopLandExtrusions) = ei
                        nTopLandExtrusions += 1
                    End If
                Next
                ' With no StackLand extrusions, the array is left exactly as it was.
                If drillExtrusions IsNot Nothing Then
                    shape.Extrusions = drillExtrusions
                    If landExtrusions IsNot Nothing Then
                        Array.Resize(shape.Extrusions, shape.nExtrusions)
                        ' The copy starts at Length minus the count of the other extrusions, so
                        ' they fill the tail; this needs nExtrusions to be at least the total
                        ' number of extrusions.
                        Array.Copy(landExtrusions, 0, shape.Extrusions, shape.Extrusions.Length - nTopLandExtrusions, nTopLandExtrusions)
                    End If
                End If
            End If
        End Sub

        Public Overrides Sub ToStream(ByVal IOStr As System.IO.StreamWriter)
            ' Writes "PAD <pin> <count>" as three fields, e.g. pin 12 with two stacks gives "PAD
            ' 12 2", which FromStream reads back through its three-field branch.
            Dim Line As String = "PAD " & pinNo.ToString & " " & NoStackLines.ToString
            IOStr.WriteLine(Line)
            ' Each of the first NoStackLines entries of PadStacks is written, so the array must
            ' hold at least that many stacks.
            If NoStackLines > 0 Then
                For i As Integer = 0 To NoStackLines - 1
                    PadStacks(i).ToStream(IOStr)
                Next
            End If
        End Sub

        Public Overrides Function FromStream(ByVal IOStr As System.IO.StreamReader) As iPADSSection
            Dim Pad As New PadData
            Try
                Dim PadLine() As String = SplitEntries(ReadLineFromStream(IOStr, False))
                If PadLine.Length = 3 Then 'Has PAD xxxx NumStacks NetName format
                    ' Tracing "PAD 12 2": field 0 takes 12 and field 1 takes 2, giving pin 12 and
                    ' two stacks. A two-field line such as "PAD12 2" skips this shift.
                    PadLine(0) = PadLine(1)
                    PadLine(1) = PadLine(2) 'Just synthetically convert to PAD xxxx NumStacks format for processing
                End If
                If PadLine.Length >= 2 Then
                    ' Uppercases the text and then removes every occurrence of PAD, so pin text is
                    ' stored uppercase, e.g. "pad7a" gives "7A".
                    Pad.pinNo = PadLine(0).ToUpper().Replace("PAD", "")
                    Pad.NoStackLines = CInt(PadLine(1))

                    ' A count of zero leaves PadStacks Nothing; each stack is parsed by a fresh
                    ' PadStackData's FromStream, in file order.
                    If Pad.NoStackLines > 0 Then
                        ReDim Pad.PadStacks(Pad.NoStackLines - 1)
                        For i As Integer = 0 To Pad.PadStacks.Length - 1
                            Pad.PadStacks(i) = CType((New PadStackData).FromStream(IOStr), PadStackData)
                        Next
                    End If
                    Return Pad
                End If
            Catch ex As System.Exception
                ' Any parse error, such as non-numeric count text rejected by CInt, is shown in a
                ' message box and Nothing is returned; a line with fewer than two fields also
                ' returns Nothing, without a message.
                MsgBox(ex.ToString)
            End Try
            Return Nothing
        End Function

        ''' <summary>
        ''' Returns the drill extrusion (if there is one), or Nothing if not.
        ''' </summary>
        Private Function GetDrillExtrusion(ByVal pad As clsPad) As clsExtrusion
            ' The first plated or non-plated drill extrusion in array order is returned; a Nothing
            ' pad gives Nothing.
            If pad IsNot Nothing Then
                For Each ext In pad.Shape.Extrusions
                    If ext.ExtrudeType = clsExtrusion.enmExtrudeType.DrillNPlated Or _
                    ext.ExtrudeType = clsExtrusion.enmExtrudeType.DrillPlated Then
                        Return ext
                    End If
                Next
            End If
            Return Nothing
        End Function

        ''' <summary>
        ''' Returns array of stacking land extrusions, or Nothing if there are none.
        ''' </summary>
        Private Function GetStackExtrusions(ByVal pad As clsPad, ByVal padsObject As clsPADS) As cwUDTDEF.clsExtrusion()
            Dim numStackLayers As Integer = 0
            Dim usedLayers As New ArrayList
            Dim stackExts() As cwUDTDEF.clsExtrusion = Nothing
            If pad IsNot Nothing Then
                For Each ext In pad.Shape.Extrusions
                    ' Only the first StackLand extrusion for each alternate layer number, mapped
                    ' from zMinLayer, is kept; later extrusions that map to the same layer are
                    ' skipped.
                    If ext.ExtrudeType = clsExtrusion.enmExtrudeType.StackLand AndAlso Not usedLayers.Contains(padsObject.GetAlternateLayerNoFromUDTIndex(ext.zMinLayer)) Then
                        ReDim Preserve stackExts(numStackLayers)
                        stackExts(numStackLayers) = ext
                        numStackLayers += 1
                        usedLayers.Add(padsObject.GetAlternateLayerNoFromUDTIndex(ext.zMinLayer))
                    End If
                Next
            End If
            Return stackExts
        End Function

        ''' <summary>
        ''' Creates the pad data from a UDT pad, with one pad stack per stacking land extrusion.
        ''' </summary>
        Public Sub New(ByVal pad As clsPad, ByVal units As clsPADS.UnitsEnum, ByVal padsObject As clsPADS)
            ' Pads built from UDT always get pin number 0.
            pinNo = "0"
            Dim stackExts() As cwUDTDEF.clsExtrusion = GetStackExtrusions(pad, padsObject)
            Dim drillExt As cwUDTDEF.clsExtrusion = GetDrillExtrusion(pad)
            ' With no stack extrusions, NoStackLines stays 0 and PadStacks stays Nothing.
            If stackExts IsNot Nothing Then
                NoStackLines = stackExts.Length
                ReDim PadStacks(NoStackLines - 1)
                For i As Integer = 0 To stackExts.Length - 1
                    PadStacks(i) = clsPADS.PadStackData.FromUDT(stackExts(i), units, padsObject)
                    ' Every stack built here is marked plated, whichever drill type the pad has.
                    PadStacks(i).IsPlated = True
                    If drillExt IsNot Nothing Then
                        ' All stacks share one drill size: the first line segment's diameter,
                        ' converted from metric. Without a drill extrusion, DrillSize keeps its
                        ' default of 0.
                        PadStacks(i).DrillSize = ConvertUnits(drillExt.LineSegments(0).Diameter, clsPADS.UnitsEnum.Metric, units)
                    End If
                Next
            End If

        End Sub

        Public Sub New(ByVal pinText As String, ByVal stacklines As String)
            ' Uppercases the pin text and then removes PAD, e.g. ("Pad3", "2") gives pin 3 and two
            ' stack lines; PadStacks is not allocated here, and CInt throws on non-numeric count
            ' text.
            pinText = pinText.ToUpper().Replace("PAD", "")
            Me.pinNo = pinText
            Me.NoStackLines = CInt(stacklines)
        End Sub

        Public Sub New()

        End Sub
    End Class

    ''' <summary>
    ''' This class handles parsing of the pad stack definitions, part of the *PAD* section
    ''' </summary>
    Partial Public Class PadStackData
        Inherits clsPADSSection
        ''' <summary>
        ''' PadData.ToUDT converts only the first stack it meets for each level value.
        ''' </summary>
        Private mLevel As Integer
        Private mSize As Double
        Private mShape As ShapeEnum
        Private mInnerdia As Double
        Private mOrientation As Double
        Private mfingerLength As Double
        Private mfingerOffset As Double
        ''' <summary>
        ''' A nonzero drill size makes PadData.ToUDT pass False as the first-layer flag to the
        ''' stacks that follow.
        ''' </summary>
        Private mDrillSize As Double
        Private mIsPlated As Boolean
        Private mSlotOri As Double
        Private mSlotLength As Double
        Private mSlotOffset As Double

        ''' <summary>
        ''' Maps the letter codes after uppercasing, so "rt" and "RT" both give RoundThermal; a code
        ''' that is not listed leaves the Select without a Return, which yields the default
        ''' ShapeEnum value.
        ''' </summary>
        Private Function ShapeStrToEnum(ByVal shapestr As String) As ShapeEnum
            Select Case shapestr.ToUpper
                Case "R"
                    Return ShapeEnum.Round
                Case "S"
                    Return ShapeEnum.Square
                Case "A"
                    Return ShapeEnum.Annular
                Case "O"
                    Return ShapeEnum.Odd
                Case "OF"
                    Return ShapeEnum.OvalFinger
                Case "RF"
                    Return ShapeEnum.RectangularFinger
                Case "RT"
                    Return ShapeEnum.RoundThermal
                Case "ST"
                    Return ShapeEnum.SquareThermal
                Case "RA"
                    Return ShapeEnum.RoundAntipad
                Case "SA"
                    Return ShapeEnum.SquareAntipad
            End Select
        End Function

        ''' <summary>
        ''' Inverse of ShapeStrToEnum, always giving uppercase codes; a value that is not listed
        ''' gives an empty string.
        ''' </summary>
        Private Function ShapeEnumToStr(ByVal shapeEnum As ShapeEnum) As String
            Dim shapeStr As String = ""
            Select Case shapeEnum
                Case clsPADS.PadStackData.ShapeEnum.Round
                    shapeStr = "R"
                Case clsPADS.PadStackData.ShapeEnum.Square
                    shapeStr = "S"
                Case clsPADS.PadStackData.ShapeEnum.Annular
                    shapeStr = "A"
                Case clsPADS.PadStackData.ShapeEnum.Odd
                    shapeStr = "O"
                Case clsPADS.PadStackData.ShapeEnum.OvalFinger
                    shapeStr = "OF"
                Case clsPADS.PadStackData.ShapeEnum.RectangularFinger
                    shapeStr = "RF"
                Case clsPADS.PadStackData.ShapeEnum.RoundThermal
                    shapeStr = "RT"
                Case clsPADS.PadStackData.ShapeEnum.SquareThermal
                    shapeStr = "ST"
                Case clsPADS.PadStackData.ShapeEnum.RoundAntipad
                    shapeStr = "RA"
                Case clsPADS.PadStackData.ShapeEnum.SquareAntipad
                    shapeStr = "SA"
            End Select
            Return shapeStr
        End Function

        Public Property Level() As Integer
            Get
                Return mLevel
            End Get
            Set(ByVal value As Integer)
                mLevel = value
            End Set
        End Property

        Public Property Size() As Double
            Get
                Return mSize
            End Get
            Set(ByVal value As Double)
                mSize = value
            End Set
        End Property

        Public Property Shape() As ShapeEnum
            Get
                Return mShape
            End Get
            Set(ByVal value As ShapeEnum)
                mShape = value
            End Set
        End Property

        Public Property InnerDiameter() As Double
            Get
                Return mInnerdia
            End Get
            Set(ByVal value As Double)
                mInnerdia = value
            End Set
        End Property

        Public Property FingerOrientation() As Double
            Get
                Return mOrientation
            End Get
            Set(ByVal value As Double)
                mOrientation = value
            End Set
        End Property

        Public Property FingerLength() As Double
            Get
                Return mfingerLength
            End Get
            Set(ByVal value As Double)
                mfingerLength = value
            End Set
        End Property

        Public Property FingerOffset() As Double
            Get
                Return mfingerOffset
            End Get
            Set(ByVal value As Double)
                mfingerOffset = value
            End Set
        End Property

        Public Property DrillSize() As Double
            Get
                Return mDrillSize
            End Get
            Set(ByVal value As Double)
                mDrillSize = value
            End Set
        End Property

        Public Property IsPlated() As Boolean
            Get
                Return mIsPlated
            End Get
            Set(ByVal value As Boolean)
                mIsPlated = value
            End Set
        End Property

        Public Property SlotOrientation() As Double
            Get
                Return mSlotOri
            End Get
            Set(ByVal value As Double)
                mSlotOri = value
            End Set
        End Property

        Public Property SlotLength() As Double
            Get
                Return mSlotLength
            End Get
            Set(ByVal value As Double)
                mSlotLength = value
            End Set
        End Property

        Public Property SlotOffset() As Double
            Get
                Return mSlotOffset
            End Get
            Set(ByVal value As Double)
                mSlotOffset = value
            End Set
        End Property

        Public Sub New()
        End Sub

    End Class
End Class
