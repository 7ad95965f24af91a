Imports System.IO
Imports System.Math
Imports cwUDTDEF
Partial Public Class clsPADS
    Inherits clsPADSBase

    ''' <summary>
    ''' Part Decal item.
    ''' Name Units X Y Pieces Terminals Stacks Text Labels
    ''' specifies the Name of the Part Decal, the Units of measurement, the X and Y coordinates of the Origin, the number of Pieces, the number of Terminals, the number of pad stacks, the number of text strings, and the number of labels.
    ''' </summary>
    ''' <remarks></remarks>
    Partial Public Class PartDecalItem
        Inherits clsPADSSection

        Public Property NoTerminals As Integer
            Get
                Return mNoTerminals
            End Get
            Set(ByVal value As Integer)
                mNoTerminals = value
            End Set
        End Property

        Public Property NoPads As Integer
            Get
                Return mnoPads
            End Get
            Set(ByVal value As Integer)
                mnoPads = value
            End Set
        End Property

        Public Property NoTextStrings As Integer
            Get
                Return mNoTextStrings
            End Get
            Set(ByVal value As Integer)
                mNoTextStrings = value
            End Set
        End Property

        Public Property NoLabels As Integer
            Get
                Return mNoLabels
            End Get
            Set(ByVal value As Integer)
                mNoLabels = value
            End Set
        End Property

        Public Property Terminals As clsPADS.PinData()
            Get
                Return mTerminals
            End Get
            Set(ByVal value As clsPADS.PinData())
                mTerminals = value
            End Set
        End Property

        Public Property Pieces As clsPADS.PieceData()
            Get
                Return mPieces
            End Get
            Set(ByVal value As clsPADS.PieceData())
                mPieces = value
            End Set
        End Property

        Public Property TextData As clsPADS.TextData()
            Get
                Return mTextData
            End Get
            Set(ByVal value As clsPADS.TextData())
                mTextData = value
            End Set
        End Property

        Public Property Labels As clsPADS.LabelData()
            Get
                Return mLabels
            End Get
            Set(ByVal value As clsPADS.LabelData())
                mLabels = value
            End Set
        End Property

        Public Property Pads As clsPADS.PadData()
            Get
                Return mPads
            End Get
            Set(ByVal value As clsPADS.PadData())
                mPads = value
            End Set
        End Property

        ''' <summary>
        ''' Without attributes it still returns one slot per requested name, each left as Nothing,
        ''' so callers can index the result like the attribute lookup's result; it returns Nothing
        ''' only when propnames is Nothing.
        ''' </summary>
        Public Function GetPropertiesByNames(propnames() As String) As String()
            Dim rets() As String
            Dim vals() As String = Nothing
            If Me.Atts IsNot Nothing Then
                rets = Me.Atts.GetPropertiesByNames(propnames)
            Else
                ' Array.Resize on a Nothing array creates a new array of that length, so vals gets
                ' propnames.Length empty entries.
                If propnames IsNot Nothing Then Array.Resize(vals, propnames.Length)
                rets = vals
            End If
            Return rets
        End Function

        ''' <summary>
        ''' The count comes from the attribute lookup; without attributes it is 0 and the ByRef
        ''' arrays are passed back untouched.
        ''' </summary>
        Public Function GetProperties(ByRef propnames() As String, ByRef propvals() As String) As Integer
            Dim lCount As Integer
            If Me.Atts IsNot Nothing Then
                lCount = Me.Atts.GetProperties(propnames, propvals)
            Else
                lCount = 0
            End If
            Return lCount
        End Function

        ''' <summary>
        ''' Picks the widest outline, measured by GetDistanceBetweenExtremes, among CIRCLE and
        ''' CLOSED pieces on a single level; returns Nothing when there are no pieces, no such
        ''' pieces, or all of them measure 0.
        ''' </summary>
        Public Function GetLargestPiece() As clsPADS.PieceData
            Dim aPiece As clsPADS.PieceData = Nothing
            Dim lLength As Double = 0
            Dim lLength1 As Double = 0

            Dim lLevel As Integer
            Dim lFirst As Boolean = False

            If Me.Pieces IsNot Nothing Then
                For Each pPiece As clsPADS.PieceData In Me.Pieces
                    ' Open pieces and other piece types never compete for the largest piece.
                    If pPiece.PieceType = "CIRCLE" Or pPiece.PieceType = "CLOSED" Then
                        ' The level of the first CIRCLE or CLOSED piece fixes the level for the
                        ' whole search; qualifying pieces on other levels are skipped even if
                        ' larger.
                        If lFirst = False Then
                            lLevel = pPiece.Level
                            lFirst = True
                        End If
                        If pPiece.Level = lLevel Then
                            lLength1 = pPiece.GetDistanceBetweenExtremes()
                            ' The comparison is strict, so on a tie the earlier piece wins, and a
                            ' piece measuring 0 never replaces the initial length of 0. Example:
                            ' sizes 3, 5, 5 on the fixed level select the piece measuring 5 that
                            ' comes first.
                            If lLength1 > lLength Then
                                aPiece = pPiece
                                lLength = lLength1
                            End If
                        End If
                    End If
                Next
            End If
            Return aPiece
        End Function

        ''' <summary>
        ''' Returns True if the next part decal line has at least seven entries.
        ''' </summary>
        ''' <param name="IOStr"></param>
        ''' <returns></returns>
        ''' <remarks></remarks>
        Public Overrides Function CheckData(ByVal IOStr As StreamReader) As Boolean
            Dim sLine As String = ""
            Dim sEntries() As String = Nothing

            ' The first look at the next entry is passed True, the same flag FromStream's header
            ' read then repeats with False, so FromStream still finds the decal line after this
            ' check.
            clsPADS.SeekNextEntry(IOStr, False, Nothing) ' find next item
            If clsPADS.EndOfStream(IOStr) = False Then
                sLine = clsPADS.ReadLineFromStream(IOStr, True)  ' if not end of stream read line
                ' When the next entry is the section header rather than a decal, the header line
                ' is read with False so it is passed over, and the decal line after it is the one
                ' checked.
                If sLine.Contains(Me.ControlStatement) Then
                    ' read next line
                    sLine = clsPADS.ReadLineFromStream(IOStr, False)
                    clsPADS.SeekNextEntry(IOStr, False, Nothing) ' find next item
                    sLine = clsPADS.ReadLineFromStream(IOStr, True) ' if not end of stream read line
                End If

                ' split line
                sEntries = clsPADS.SplitEntries(sLine)

            End If

            ' Seven entries are name, units, X, Y, piece count, terminal count and stack count;
            ' the text and label counts are optional, so a line with 7, 8 or 9 entries is
            ' accepted.
            If sEntries IsNot Nothing AndAlso sEntries.Length >= 7 Then
                Return True
            Else
                Return False
            End If

        End Function

#Region "from UDT"
        ''' <summary>
        ''' Parameterless constructor used by CreateInstance; all counts start at 0 and all arrays
        ''' at Nothing.
        ''' </summary>
        Public Sub New()
            MyBase.New()
        End Sub

        ''' <summary>
        ''' Collects the board pads whose associated pin ID starts with this decal's name before the
        ''' colon, keeping only the first pad seen for each distinct shape; returns Nothing when
        ''' none match.
        ''' </summary>
        Private Function GetDecalPads(ByVal board As clsBoard) As clsPad()
            Dim pads() As clsPad = Nothing
            Dim lCntr As Integer = 0
            Dim strPartnumber As String ' ='C1
            Dim alShapes As New ArrayList
            If board.Pads IsNot Nothing Then
                For Each pPad As clsPad In board.Pads
                    ' The shape list keeps one pad per shape, so two pins of the same part with
                    ' the same shape give a single entry.
                    If alShapes.Contains(pPad.Shape) = False Then
                        If pPad.AssPinID <> "" Then
                            ' Only the text before the first colon is compared. Example: an
                            ' AssPinID of "C1:2" gives "C1", which matches a decal named C1.
                            strPartnumber = pPad.AssPinID.Split(":".ToCharArray)(0)
                            If Me.Name = strPartnumber Then
                                alShapes.Add(pPad.Shape)
                                ReDim Preserve pads(lCntr)
                                pads(lCntr) = pPad

                                lCntr += 1
                            End If
                        End If
                    End If
                Next
            End If
            Return pads
        End Function
        ''' <summary>
        ''' Fills Pads from the board pads belonging to this decal and Terminals from the
        ''' component's pins; pads are converted with the given units, pins with the header units.
        ''' </summary>
        Public Sub AddTerminalsAndPads(ByVal board As clsBoard, ByVal component As clsComponent, ByVal padsObject As clsPADS, ByVal units As UnitsEnum)
            ' only pin 1 is supplied in holes! ATTENTION!!!
            Dim pads() As clsPad = Me.GetDecalPads(board)
            ' Only the first matching pad is turned into a pad entry, so NoPads is 1 however many
            ' shapes GetDecalPads found.
            If pads IsNot Nothing Then
                Me.NoPads = 1
                ReDim Me.Pads(0)
                For lCnt As Integer = 0 To Me.NoPads - 1
                    Me.Pads(lCnt) = New clsPADS.PadData(pads(lCnt), units, padsObject) ' actually  we need only 1
                Next
            End If
            ' find terminals and add them
            If component.Pins IsNot Nothing Then
                ' nPins sets both the array size and the loop bound, so it is expected to match
                ' the number of entries in Pins.
                Me.NoTerminals = component.nPins
                ReDim Me.Terminals(Me.NoTerminals - 1)
                For lCnt As Integer = 0 To component.nPins - 1
                    Me.Terminals(lCnt) = New clsPADS.PinData(component.Pins(lCnt), clsPADS.HeaderUnits)
                Next

            End If

        End Sub
#End Region
        ''' <summary>
        ''' Specifies the beginning of a new Part Decal.
        ''' </summary>
        ''' <param name="name"></param>
        ''' <param name="units"></param>
        ''' <param name="x"></param>
        ''' <param name="y"></param>
        ''' <param name="pieces"></param>
        ''' <param name="terminals"></param>
        ''' <param name="stacks"></param>
        ''' <remarks></remarks>
        Public Sub New(ByVal name As String, ByVal units As String, ByVal x As String, ByVal y As String, ByVal pieces As String, _
                       ByVal terminals As String, ByVal stacks As String, ByVal text As String, ByVal labels As String)
            MyClass.Name = name
            ' With Basic header units the unit letter on the line is ignored and the decal stays
            ' in Basic units.
            If clsPADS.HeaderUnits <> UnitsEnum.Basic Then
                ' "I" selects mils; any other letter, including "M", selects metric.
                Select Case units
                    Case "I"
                        MyClass.Units = UnitsEnum.Mils
                    Case Else
                        MyClass.Units = UnitsEnum.Metric
                End Select
            Else
                MyClass.Units = UnitsEnum.Basic
            End If
            ' The origin inherits the decal units so it is written back in the same units.
            MyClass.Origin = New clsPADS.Point(ConvertToDouble(x), ConvertToDouble(y))
            MyClass.Origin.Units = MyClass.Units

            ' CInt throws on a non-numeric piece, terminal or stack count, so these three fields
            ' are required; a count of 0 leaves its array as Nothing.
            MyClass.NoPieces = CInt(pieces)
            If MyClass.NoPieces > 0 Then ReDim MyClass.Pieces(MyClass.NoPieces - 1)
            MyClass.NoTerminals = CInt(terminals)
            If MyClass.NoTerminals > 0 Then ReDim MyClass.Terminals(MyClass.NoTerminals - 1)
            MyClass.NoPads = CInt(stacks)
            If MyClass.NoPads > 0 Then ReDim MyClass.Pads(MyClass.NoPads - 1)
            ' The text and label counts are optional: a missing (Nothing) or non-numeric value
            ' leaves the count at 0 and no array is allocated.
            If IsNumericRegional(text) Then MyClass.NoTextStrings = CInt(text)
            If MyClass.NoTextStrings > 0 Then ReDim MyClass.TextData(MyClass.NoTextStrings - 1)
            If IsNumericRegional(labels) Then MyClass.NoLabels = CInt(labels)
            If MyClass.NoLabels > 0 Then ReDim MyClass.Labels(MyClass.NoLabels - 1)

        End Sub
        ''' <summary>
        ''' Used by the section reader to obtain a blank decal to call FromStream on.
        ''' </summary>
        Public Overrides Function CreateInstance() As iPADSSection
            Return New PartDecalItem
        End Function
        Public Overrides ReadOnly Property ControlStatement() As String
            Get
                Return PartDecalItemsHeader
            End Get
        End Property
        Public Overrides ReadOnly Property ControlStatementRemark As String
            Get
                Return PartDecalRemarks
            End Get
        End Property

        Public Overrides ReadOnly Property ControlStatementDescription As String
            Get
                Return PartDecalItemsHeaderDescription
            End Get
        End Property

        ''' <summary>
        ''' The height is read from the decal's attribute entries.
        ''' </summary>
        Public Function GetHeight() As Double
            Return GetHeightFromAttributeEntry(Me.Atts)
        End Function

        ''' <summary>
        ''' Builds a one-pin decal for a single hole: terminal 1 at the decal origin and one round
        ''' pad stack sized to the hole diameter; the hole position is not used.
        ''' </summary>
        Public Sub GetPinFromHole(hole As clsHole, board As clsBoard)
            Dim terms() As clsPADS.PinData = Nothing
            Dim pad As clsPADS.PadStackData
            Dim lNo As Integer
            Try
                ReDim Preserve terms(lNo)
                Dim lX As Double = 0
                Dim lY As Double = 0
                ' Both coordinate pairs are 0, so the terminal sits on the origin and is numbered
                ' "1".
                terms(lNo) = New clsPADS.PinData(lX.ToString, lY.ToString, lX.ToString, lY.ToString, (lNo + 1).ToString)
                lNo += 1
                Me.NoTerminals = lNo
                Me.Terminals = terms

                ' ASS Pin missing? We cannot deduce it from the hole! Pin is not ==layout
                ' leave it open

                ' add pad/padstack 
                If Me.NoTerminals > 0 Then
                    Dim paddata As clsPADS.PadData
                    ' AddPad appends to Pads and bumps NoPads, so repeated calls keep adding pads
                    ' rather than replacing the first.
                    paddata = Me.AddPad()
                    paddata.pinNo = "1"

                    pad = paddata.AddPadStack()
                    pad.Shape = PadStackData.ShapeEnum.Round

                    ' Hole diameters are taken as metric and converted only when the header uses
                    ' other units.
                    If clsPADS.HeaderUnits <> UnitsEnum.Metric Then
                        pad.DrillSize = ConvertUnits(hole.Shape.Extrusions(0).LineSegments(0).Diameter, UnitsEnum.Metric, clsPADS.HeaderUnits)
                    Else
                        pad.DrillSize = hole.Shape.Extrusions(0).LineSegments(0).Diameter
                    End If
                    pad.Level = 0
                    ' A hole of type VIA gives a plated pad stack; any other hole type gives an
                    ' unplated one.
                    If hole.Type = clsBaseComponent.ComponentType.VIA Then
                        pad.IsPlated = True
                    Else
                        pad.IsPlated = False
                    End If
                    ' Pad size equals the drill size, so the pad has no annular ring beyond the
                    ' hole.
                    pad.Size = pad.DrillSize
                End If

            Catch ex As Exception

            End Try
        End Sub

        ''' <summary>
        ''' Creates terminals and pads from the holes of the component's first instance.
        ''' </summary>
        ''' <param name="comp"></param>
        ''' <param name="board"></param>
        ''' <remarks></remarks>
        Public Sub GetPinsFromHoles(comp As clsComponent, board As clsBoard, padsObj As clsPADS)
            ' Builds one terminal and one pad per hole of the component's first instance, with
            ' positions made relative to that instance's origin and rotation so they are in decal
            ' coordinates.
            Dim terms() As clsPADS.PinData = Nothing
            Dim pad As clsPADS.PadStackData
            Dim lNo As Integer
            Try
                Dim lholes() As clsHole
                Dim hsh As New Hashtable
                Dim hshX As New Hashtable
                If comp.Instances IsNot Nothing Then

                    ' Holes are looked up by the first instance's reference designator; other
                    ' instances are not consulted.
                    lholes = board.GetHolesFromPartNumber(comp.Instances(0).RefDes, Nothing)

                    If lholes IsNot Nothing Then
                        For Each hole As clsHole In lholes
                            ReDim Preserve terms(lNo)

                            ' transform point
                            Dim p As New Point(hole.Xpos, hole.Ypos, UnitsEnum.Metric)
                            Dim lenX, lenY As Double
                            ' Top-side parts are rotated back by the negative rotation about the
                            ' instance position; bottom-side parts use the positive rotation and
                            ' then have X negated to undo the mirror.
                            If comp.Instances(0).OnTop = True Then
                                p = p.Rotate(New Point(comp.Instances(0).Xpos, comp.Instances(0).Ypos, UnitsEnum.Metric), -comp.Instances(0).Rotation)
                                ' Both the rotated point and the instance position are converted
                                ' to header units before subtracting, so the offset is in header
                                ' units. Example: a rotated point 2 mm to the right of the origin
                                ' gives lenX of 2 mm in metric units, or -2 mm for a bottom-side
                                ' part.
                                lenX = ConvertUnits(p.X, UnitsEnum.Metric, clsPADS.HeaderUnits) - ConvertUnits(comp.Instances(0).Xpos, UnitsEnum.Metric, clsPADS.HeaderUnits)
                                lenY = ConvertUnits(p.Y, UnitsEnum.Metric, clsPADS.HeaderUnits) - ConvertUnits(comp.Instances(0).Ypos, UnitsEnum.Metric, clsPADS.HeaderUnits)
                            Else
                                p = p.Rotate(New Point(comp.Instances(0).Xpos, comp.Instances(0).Ypos, UnitsEnum.Metric), comp.Instances(0).Rotation)
                                lenX = -(ConvertUnits(p.X, UnitsEnum.Metric, clsPADS.HeaderUnits) - ConvertUnits(comp.Instances(0).Xpos, UnitsEnum.Metric, clsPADS.HeaderUnits))
                                lenY = ConvertUnits(p.Y, UnitsEnum.Metric, clsPADS.HeaderUnits) - ConvertUnits(comp.Instances(0).Ypos, UnitsEnum.Metric, clsPADS.HeaderUnits)
                            End If


                            ' Pin numbers are 1-based: the terminal gets lNo + 1, and after the
                            ' increment lNo is that same number, which is what the two tables
                            ' below store.
                            terms(lNo) = New clsPADS.PinData(lenX.ToString, lenY.ToString, lenX.ToString, lenY.ToString, (lNo + 1).ToString)
                            lNo += 1
                            ' hsh groups pin numbers by hole diameter as comma-joined text.
                            ' Example: pins 1 and 3 with 0.8 diameter give the key 0.8 with value
                            ' "1,3".
                            If hsh.Contains(hole.Shape.Extrusions(0).LineSegments(0).Diameter) Then
                                Dim sVal As String = hsh.Item(hole.Shape.Extrusions(0).LineSegments(0).Diameter).ToString
                                sVal &= "," & lNo.ToString
                                hsh.Item(hole.Shape.Extrusions(0).LineSegments(0).Diameter) = sVal
                            Else
                                hsh.Add(hole.Shape.Extrusions(0).LineSegments(0).Diameter, lNo.ToString)
                            End If
                            ' hshX maps each pin number string to its hole so the pad loop can
                            ' recover hole type and shape; pin numbers are unique, so Add never
                            ' meets a duplicate key.
                            hshX.Add(lNo.ToString, hole)
                            ' ASS Pin missing? We cannot deduce it from the hole! Pin is not ==layout
                            ' leave it open
                        Next
                    End If
                End If
                ' Terminals are replaced only when at least one hole was found; otherwise existing
                ' terminals and counts stay as they were.
                If lNo > 0 Then
                    Me.NoTerminals = lNo
                    Me.Terminals = terms
                End If

                ' add pad/padstack 
                If Me.NoTerminals > 0 Then
                    ' Every pin still gets its own pad; the diameter grouping only decides the
                    ' order in which pads are appended, and Hashtable key order is not defined.
                    For Each hKey As Double In hsh.Keys
                        Dim sVal() As String = hsh.Item(hKey).ToString.Split(",".ToCharArray)
                        For Each sPin As String In sVal
                            Dim paddata As clsPADS.PadData
                            paddata = Me.AddPad()
                            paddata.pinNo = sPin

                            ' The pad stack is built from the hole's first extrusion in header
                            ' units, and its plating follows the VIA rule used for single holes.
                            pad = clsPADS.PadStackData.FromUDT(DirectCast(hshX(sPin), clsHole).Shape.Extrusions(0), clsPADS.HeaderUnits, padsObj)
                            If DirectCast(hshX(sPin), clsHole).Type = clsBaseComponent.ComponentType.VIA Then
                                pad.IsPlated = True
                            Else
                                pad.IsPlated = False
                            End If
                            paddata.AddPadStack(pad)

                        Next

                    Next

                End If

            Catch ex As Exception

            End Try
        End Sub
        ''' <summary>
        ''' Appends one empty pad and returns it; this relies on NoPads equalling the current length
        ''' of Pads, since the array is resized to NoPads + 1.
        ''' </summary>
        Public Function AddPad() As clsPADS.PadData
            ReDim Preserve Me.Pads(Me.NoPads)
            Me.Pads(Me.NoPads) = New clsPADS.PadData
            Me.NoPads += 1
            Return Me.Pads(Me.NoPads - 1)
        End Function

        ''' <summary>
        ''' Returns the terminals served by a pad, or Nothing when none match; padNumbers holds the
        ''' pin numbers that have pads of their own.
        ''' </summary>
        Public Function GetTerminalsFromPad(pad As clsPADS.PadData, padNumbers As ArrayList) As clsPADS.PinData()
            Dim pins() As clsPADS.PinData = Nothing
            Dim lNo As Integer
            If Me.Terminals IsNot Nothing Then
                For Each p As clsPADS.PinData In Me.Terminals
                    ' A pad numbered "0" acts as the default pad and claims every terminal not
                    ' listed in padNumbers. And and Or here evaluate both sides, so padNumbers is
                    ' queried for every terminal and must not be Nothing.
                    If p.PinNumber = pad.pinNo Or (pad.pinNo = "0" And Not padNumbers.Contains(p.PinNumber)) Then
                        ReDim Preserve pins(lNo)
                        pins(lNo) = p
                        lNo += 1
                    End If
                Next
            End If
            Return pins
        End Function
        ''' <summary>
        ''' Gives an otherwise empty decal one default CIRCLE piece so the written decal has some
        ''' geometry; a decal that already has pieces is left alone.
        ''' </summary>
        Public Sub SetDefault()
            If Me.NoPieces = 0 Then
                ReDim Me.Pieces(0)
                Me.NoPieces = 1
                Me.Pieces(0) = New clsPADS.PieceData("CIRCLE", "2", "0", "0", "", "")
                Me.Pieces(0).GetDefault()
            End If
        End Sub
        ''' <summary>
        ''' Writes the header line, then pieces, texts, labels, terminals and pads in that order;
        ''' FromStream reads them back in the same order, so the two must change together.
        ''' </summary>
        Public Overrides Sub ToStream(ByVal IOStr As StreamWriter)
            Dim aLine As String
            Dim aUnit As String = ""
            ' The default piece is added only when pieces, terminals and pads are all 0.
            If Me.NoPieces = 0 And Me.NoTerminals = 0 And Me.NoPads = 0 Then
                SetDefault()
            End If
            ' PadRight pads short names to 16 characters but never shortens longer ones.
            aLine = Me.Name.PadRight(16) '16 chars
            ' Only mils are written as "I"; metric and Basic both come out as "M".
            Select Case Me.Units
                Case UnitsEnum.Mils
                    aUnit = "I"
                Case Else
                    aUnit = "M"
            End Select
            ' Name, unit letter, the two origin coordinates and the three counts make the seven
            ' entries CheckData requires.
            aLine = aLine & " " & aUnit & " " & Me.Origin.ToString & " " & Me.NoPieces.ToString & " " & Me.NoTerminals.ToString & " " & Me.NoPads.ToString ' 7

            ' The optional counts are written only when there are texts or labels, and then both
            ' are written so the label count keeps its position.
            If Me.NoTextStrings > 0 Or Me.NoLabels > 0 Then
                aLine &= " " & Me.NoTextStrings.ToString & " " & Me.NoLabels.ToString ' 7
            End If
            IOStr.WriteLine(aLine)

            ' Pieces
            Dim i As Integer
            ' Each group is written in its own Try so a failure in one group does not stop the
            ' later groups; only a failure in the pieces group is reported, via a message box.
            Try
                ' Loops run to the stored counts, not the array lengths, so each count must not
                ' exceed the length of its array.
                For i = 0 To Me.NoPieces - 1
                    Me.Pieces(i).ToStream(IOStr)
                Next
            Catch ex As Exception
                MsgBox(ex.ToString)
            End Try
            Try
                For i = 0 To Me.NoTextStrings - 1
                    Me.TextData(i).ToStream(IOStr)
                Next
            Catch
            End Try
            Try
                For i = 0 To Me.NoLabels - 1
                    Me.Labels(i).ToStream(IOStr)
                Next
            Catch
            End Try
            Try
                For i = 0 To Me.NoTerminals - 1
                    Me.Terminals(i).ToStream(IOStr)
                Next
            Catch
            End Try
            Try
                For i = 0 To Me.NoPads - 1
                    Me.Pads(i).ToStream(IOStr)
                Next
            Catch
            End Try

        End Sub
        ''' <summary>
        ''' Returns Nothing when CheckData rejects the next line; otherwise reads the header and
        ''' then exactly as many sub-records of each kind as its counts announce.
        ''' </summary>
        Public Overrides Function FromStream(ByVal IOStr As StreamReader) As iPADSSection
            Dim aLine As String = ""
            Dim aEntries() As String
            Dim aRes As PartDecalItem = Nothing
            If CheckData(IOStr) Then
                ' The decal line is read again, this time with False.
                aLine = clsPADS.ReadLineFromStream(IOStr, False) ' read line 'REMARK_LINE 
                aEntries = clsPADS.SplitEntries(aLine)
                ' ReDim Preserve pads the entries to nine, so missing text and label counts arrive
                ' as Nothing, which the constructor treats as 0; any entries beyond nine are
                ' dropped.
                ReDim Preserve aEntries(8)

                ' The constructor allocates each array to its count, so the loops below only fill
                ' existing slots.
                aRes = New PartDecalItem(aEntries(0), aEntries(1), aEntries(2), aEntries(3), aEntries(4), aEntries(5), aEntries(6), aEntries(7), aEntries(8))

                Dim j As Integer
                ' Pieces are read with the decal's units so their coordinates match the origin.
                For j = 0 To aRes.NoPieces - 1
                    aRes.Pieces(j) = clsPADS.PieceData.FromStream(IOStr, "", aRes.Units, "", "")
                Next
                For j = 0 To aRes.NoTextStrings - 1
                    aRes.TextData(j) = New clsPADS.TextData().FromStream(IOStr)
                Next
                For j = 0 To aRes.NoLabels - 1
                    aRes.Labels(j) = New clsPADS.LabelData().FromStream(IOStr)
                Next
                For j = 0 To aRes.NoTerminals - 1

                    aRes.Terminals(j) = New clsPADS.PinData().FromStream(IOStr)
                    If aRes.Terminals(j) IsNot Nothing Then
                        ' A terminal read without a pin number gets its 1-based position. Example:
                        ' the third terminal becomes pin "3".
                        If aRes.Terminals(j).PinNumber = "" Then aRes.Terminals(j).PinNumber = (j + 1).ToString
                    Else
                        aRes.Terminals(j) = Nothing
                    End If
                Next
                For j = 0 To aRes.NoPads - 1
                    aRes.Pads(j) = New clsPADS.PadData().FromStream(IOStr)
                Next
            End If

            Return aRes

        End Function
    End Class
    ' can be part of gate- or part def
    Public Class GatePinData
        Inherits clsPADSSection
        Private mPinNumber As String
        Public Property PinNumber() As String
            Get
                Return mPinNumber
            End Get
            Set(ByVal Value As String)
                mPinNumber = Value
            End Set
        End Property
        Private mSwapType As Integer
        Public Property SwapType() As Integer
            Get
                Return mSwapType
            End Get
            Set(ByVal Value As Integer)
                mSwapType = Value
            End Set
        End Property
        Private mPinType As String
        Public Property PinType() As String
            Get
                Return mPinType
            End Get
            Set(ByVal Value As String)
                mPinType = Value
            End Set
        End Property
        Private mFuncName As String
        Public Property FunctionalName() As String
            Get
                Return mFuncName
            End Get
            Set(ByVal Value As String)
                mFuncName = Value
            End Set
        End Property

        ''' <summary>
        ''' Returns an empty control statement, as does the description below.
        ''' </summary>
        Public Overrides ReadOnly Property ControlStatement() As String
            Get
                Return ""
            End Get
        End Property
        Public Overrides ReadOnly Property ControlStatementDescription As String
            Get
                Return ""
            End Get
        End Property
        Public Sub New()
            MyBase.New()
        End Sub
        ''' <summary>
        ''' Stores the pin number, swap type, pin type and functional name exactly as given.
        ''' </summary>
        Public Sub New(ByVal pinNumber As String, ByVal swaptype As Integer, ByVal pinType As String, ByVal FunctionalName As String)
            MyClass.PinNumber = pinNumber
            MyClass.SwapType = swaptype
            MyClass.PinType = pinType
            MyClass.FunctionalName = FunctionalName
        End Sub
        Public Overrides Function CreateInstance() As iPADSSection
            Return New GatePinData
        End Function
        ''' <summary>
        ''' Always returns Nothing, so gate pins are never read as separate sections;
        ''' GateData.FromStream parses them from the gate's pin lines instead.
        ''' </summary>
        Public Overrides Function FromStream(ByVal IOStr As StreamReader) As iPADSSection
            Return Nothing ' skip  gate section
        End Function
    End Class
    ' can be part of gate- or part def
    Public Class SignalData
        Inherits clsPADSSection
        Private mPinNo As String
        Private mWidth As Integer
        Private mSigNm As String
        Public Sub New()
        End Sub
        ''' <summary>
        ''' The check passes only for a line with at least two entries whose first entry is SIGPIN;
        ''' the line is read with True, the flag FromStream repeats with False when it reads the
        ''' line.
        ''' </summary>
        Public Overrides Function CheckData(ByVal IOStr As System.IO.StreamReader) As Boolean
            Dim aEntries() As String = clsPADS.SplitEntries(clsPADS.ReadLineFromStream(IOStr, True))

            If aEntries.Length > 1 Then
                If aEntries(0) = "SIGPIN" Then
                    Return True
                Else
                    Return False
                End If
            Else
                Return False
            End If
        End Function
        Public Property PinNo() As String
            Get
                Return mPinNo
            End Get
            Set(ByVal Value As String)
                mPinNo = Value
            End Set
        End Property
        Public Property Width() As Integer
            Get
                Return mWidth
            End Get
            Set(ByVal Value As Integer)
                mWidth = Value
            End Set
        End Property
        Public Property SignalName() As String
            Get
                Return mSigNm
            End Get
            Set(ByVal Value As String)
                mSigNm = Value
            End Set
        End Property
        Public Overrides ReadOnly Property ControlStatement() As String
            Get
                Return ""
            End Get
        End Property
        Public Overrides ReadOnly Property ControlStatementDescription As String
            Get
                Return ""
            End Get
        End Property
        Public Overrides Function CreateInstance() As iPADSSection
            Return New SignalData
        End Function
        Public Overrides Sub ToStream(ByVal IOStr As StreamWriter)
            ' Width is always written, so a record read as "SIGPIN 3 VCC" is written back as
            ' "SIGPIN 3 0 VCC".
            IOStr.WriteLine("SIGPIN " & Me.PinNo.ToString & " " & Me.Width.ToString & " " & Me.SignalName)
        End Sub
        ''' <summary>
        ''' Always returns a SignalData; a line that is not a SIGPIN record still yields an empty
        ''' object.
        ''' </summary>
        Public Overrides Function FromStream(ByVal IOStr As StreamReader) As iPADSSection
            Dim aSigDat As New SignalData
            Dim aEntries() As String = clsPADS.SplitEntries(clsPADS.ReadLineFromStream(IOStr, False))
            If aEntries.Length > 1 Then
                If aEntries(0) = "SIGPIN" Then
                    aSigDat.PinNo = aEntries(1)
                    ' A numeric third entry is the width and a text one is the signal name.
                    ' Example: "SIGPIN 3 12 VCC" gives pin 3, width 12, name VCC; "SIGPIN 3 VCC"
                    ' gives pin 3, width 0, name VCC.
                    If aEntries.Length > 2 Then
                        If clsPADS.IsNumericRegional(aEntries(2)) Then
                            aSigDat.Width = CInt(aEntries(2))
                        Else
                            aSigDat.SignalName = aEntries(2)
                        End If
                    End If
                    ' A fourth entry is always the signal name and replaces a name taken from the
                    ' third entry.
                    If aEntries.Length > 3 Then
                        aSigDat.SignalName = aEntries(3)
                    End If
                End If
            End If
            Return aSigDat
        End Function
    End Class
    ''' <summary>
    ''' Holds one gate: its swap type, the count of its pins and the pin records, written as a "G"
    ''' line followed by dotted pin tokens.
    ''' </summary>
    Public Class GateData
        Inherits clsPADSSection
        Private mGateSwapType As Integer
        Private mNoPins As Integer
        Private mPins() As GatePinData
        Public Sub New()
            MyBase.New()
        End Sub
        Public Property GateSwapType() As Integer
            Get
                Return mGateSwapType
            End Get
            Set(ByVal Value As Integer)
                mGateSwapType = Value
            End Set
        End Property
        Public Property NoPins() As Integer
            Get
                Return mNoPins
            End Get
            Set(ByVal Value As Integer)
                mNoPins = Value
            End Set
        End Property
        Public Property Pins() As GatePinData()
            Get
                Return mPins
            End Get
            Set(ByVal Value As GatePinData())
                mPins = Value
            End Set
        End Property
        ''' <summary>
        ''' The check passes only for exactly three entries: "G" and two numeric values.
        ''' </summary>
        Public Overrides Function CheckData(ByVal IOStr As System.IO.StreamReader) As Boolean
            Dim aEntries() As String = clsPADS.SplitEntries(clsPADS.ReadLineFromStream(IOStr, True))

            If aEntries.Length = 3 Then
                If aEntries(0) = "G" And IsNumeric(aEntries(1)) And IsNumeric(aEntries(2)) Then
                    Return True
                Else
                    Return False
                End If
            Else
                Return False
            End If
        End Function
        Public Overrides ReadOnly Property ControlStatement() As String
            Get
                Return ""
            End Get
        End Property
        Public Overrides ReadOnly Property ControlStatementDescription As String
            Get
                Return ""
            End Get
        End Property
        Public Overrides Function CreateInstance() As iPADSSection
            Return New GateData
        End Function
        ''' <summary>
        ''' Writes the "G swapType pinCount" line, then space-joined tokens of the form
        ''' pin.swap.type with an optional .function suffix.
        ''' </summary>
        Public Overrides Sub ToStream(ByVal IOStr As StreamWriter)
            Dim lCnt As Integer = 0
            Dim aLine As String = ""
            IOStr.WriteLine("G " & Me.GateSwapType.ToString & " " & Me.NoPins.ToString)
            If Me.NoPins > 0 Then
                ' Writing walks the whole Pins array, not NoPins, so the count and array length
                ' must agree for the header to match the tokens.
                For Each p As GatePinData In Me.Pins
                    If aLine <> "" Then
                        aLine &= " "
                    End If
                    aLine &= p.PinNumber.ToString & "." & p.SwapType.ToString & "." & p.PinType.ToString
                    ' A Nothing functional name compares equal to "" in Visual Basic, so it also
                    ' omits the suffix.
                    If p.FunctionalName <> "" Then
                        aLine &= "." & p.FunctionalName
                    End If
                    ' Because lCnt is checked before it is incremented and restarts at 0, the
                    ' first line holds seven tokens and later lines six. Example: 13 pins give a
                    ' line of 7 and a line of 6.
                    If lCnt = 6 Then
                        IOStr.WriteLine(aLine)
                        aLine = ""
                        lCnt = 0
                    End If
                    lCnt += 1
                Next
                If aLine <> "" Then
                    IOStr.WriteLine(aLine)
                End If

            End If
        End Sub
        ''' <summary>
        ''' Reads a "G" line and then as many pin tokens as its pin count, pulling further lines
        ''' whenever the current one runs out.
        ''' </summary>
        Public Overrides Function FromStream(ByVal IOStr As StreamReader) As iPADSSection
            Dim aRes As New GateData
            Dim aEntries() As String
            Dim aLines() As String = Nothing
            Dim aSubLines() As String = Nothing

            aEntries = clsPADS.SplitEntries(clsPADS.ReadLineFromStream(IOStr, False))
            Dim lCntr As Integer

            ' A line without exactly three entries yields a GateData with no pins.
            If aEntries.Length = 3 Then
                Dim aLine As String
                ' A non-numeric count is swallowed, leaving the value at 0, so no pins are read.
                Try

                    aRes.GateSwapType = CInt(aEntries(1))
                    aRes.NoPins = CInt(aEntries(2))
                Catch ex As Exception

                End Try

                ' if there are gates defined, there are gate pins defined
                If aRes.NoPins > 0 Then
                    ReDim aRes.Pins(aRes.NoPins - 1)
                    Dim lPIns As Integer
                    For lPIns = 0 To aRes.NoPins - 1
                        ' lCntr is the next token in the current line; when aLines is still
                        ' Nothing or used up, the next line is read and lCntr restarts at 0.
                        If aLines Is Nothing OrElse lCntr >= aLines.Length Then
                            aLines = clsPADS.SplitEntries(clsPADS.ReadLineFromStream(IOStr, False))
                            lCntr = 0
                        End If
                        aSubLines = aLines(lCntr).Split("."c)
                        ' Tokens are padded to four parts, so a token without a function name gets
                        ' Nothing there. Example: "5.1.S.A" gives pin 5, swap 1, type S, function
                        ' A; "5.1.S" gives the same with no function.
                        ReDim Preserve aSubLines(3)
                        aRes.Pins(lPIns) = New GatePinData(aSubLines(0), CInt(aSubLines(1)), aSubLines(2), aSubLines(3))
                        lCntr += 1
                    Next
                    aLine = clsPADS.ReadLineFromStream(IOStr, True)
                    If aLine <> "" Then
                        aEntries = clsPADS.SplitEntries(aLine)
                    End If
                End If
            End If
            Return aRes

        End Function
    End Class
End Class
