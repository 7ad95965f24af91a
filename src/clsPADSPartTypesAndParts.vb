' Reads, writes and builds the part type and placed part records of a PADS ASCII file.
' PartTypeItem holds one part type with its gates, signals, pin numbers, decals and placed
' instances, and PartsList holds one placed part that names its part type. Both derive from
' clsPADSSection: CheckData looks ahead at the next entry to decide whether a record of that kind
' follows, FromStream or the stream constructor parses it, and ToStream writes the fields back in
' the same order. The FromUDT factories build items from clsHole, clsComponent and clsInstance
' data and register decals and attribute entries on the shared clsPADS object passed in. Height
' lookups fall back from attribute entries to decals to instances.
Imports System.IO
Imports System.Collections.Generic
Imports cwLanguage
Imports System.Reflection
Imports cwOPTDEF
Imports System.ComponentModel

Imports cwUDTDEF
Partial Public Class clsPADS
    Inherits clsPADSBase
    ''' <summary>
    ''' One part type record. The arrays grow one slot per Add call, and the private counters record
    ''' how many slots have been filled.
    ''' </summary>
    Public Class PartTypeItem
        Inherits clsPADSSection
        ''' <summary>
        ''' AddPartsListItem resizes Instances to mNoInstances + 1 elements and writes at index
        ''' mNoInstances, so this counter must match the array length or appended entries land in
        ''' the wrong slot.
        ''' </summary>
        Private mNoInstances As Integer
        Private mInstances() As PartsList

        Public Property Instances() As PartsList()
            Get
                Return mInstances
            End Get
            Set(ByVal value As PartsList())
                mInstances = value
            End Set
        End Property

        ''' <summary>
        ''' The one-argument AddDecal appends at this index, and the indexed AddDecal also
        ''' increments it, so after indexed adds this counts calls rather than filled slots.
        ''' </summary>
        Private mNoDecals As Integer
        Private mDecals() As PartDecalItem

        Public Property Decals() As PartDecalItem()
            Get
                Return mDecals
            End Get
            Set(ByVal value As PartDecalItem())
                mDecals = value
            End Set
        End Property

        Private mPartTypeName As String
        Private mDecalName As String
        Private mAlternateDecalName As String
        Private mPartType As String
        Private mNoGates As Integer
        Private mGates() As GateData
        Private mNoSignals As Integer
        Private mSignals() As SignalData
        Private mPinNos() As String
        ''' <summary>
        ''' Backs NoPinNos, the pin number count from the header line. It decides how many pin
        ''' numbers FromStream reads and whether ToStream writes any.
        ''' </summary>
        Private malpinm As Integer
        Private mFlag As PartFlagEnum
        Private mEco As String

        Private mAtts As AttributeEntry

        ''' <summary>
        ''' Stored and written as the integer value of the header's flag field.
        ''' </summary>
        Enum PartFlagEnum
            NormalPart = 0
            Connector = 1
            OffPageReference = 2
            ErrorInPart = 128
        End Enum

        Public Property PartTypeName() As String
            Get
                Return mPartTypeName
            End Get
            Set(ByVal value As String)
                mPartTypeName = value
            End Set
        End Property

        Public Property DecalName() As String
            Get
                Return mDecalName
            End Get
            Set(ByVal value As String)
                mDecalName = value
            End Set
        End Property

        Public Property AlternateDecalName() As String
            Get
                Return mAlternateDecalName
            End Get
            Set(ByVal value As String)
                mAlternateDecalName = value
            End Set
        End Property

        Public Property PartType() As String
            Get
                Return mPartType
            End Get
            Set(ByVal value As String)
                mPartType = value
            End Set
        End Property

        Public Property NoGates() As Integer
            Get
                Return mNoGates
            End Get
            Set(ByVal value As Integer)
                mNoGates = value
            End Set
        End Property

        Public Property Gates() As GateData()
            Get
                Return mGates
            End Get
            Set(ByVal value As GateData())
                mGates = value
            End Set
        End Property

        Public Property NoSignals() As Integer
            Get
                Return mNoSignals
            End Get
            Set(ByVal value As Integer)
                mNoSignals = value
            End Set
        End Property

        Public Property Signals() As SignalData()
            Get
                Return mSignals
            End Get
            Set(ByVal value As SignalData())
                mSignals = value
            End Set
        End Property

        Public Property PinNos() As String()
            Get
                Return mPinNos
            End Get
            Set(ByVal value As String())
                mPinNos = value
            End Set
        End Property

        Public Property NoPinNos() As Integer
            Get
                Return malpinm
            End Get
            Set(ByVal value As Integer)
                malpinm = value
            End Set
        End Property

        Public Property Flag() As PartFlagEnum
            Get
                Return mFlag
            End Get
            Set(ByVal value As PartFlagEnum)
                mFlag = value
            End Set
        End Property

        Public Property Eco() As String
            Get
                Return mEco
            End Get
            Set(ByVal value As String)
                mEco = value
            End Set
        End Property

        Public Property Atts() As AttributeEntry
            Get
                Return mAtts
            End Get
            Set(ByVal value As AttributeEntry)
                mAtts = value
            End Set
        End Property

        ''' <summary>
        ''' Returns whatever the attribute entry reports. Without an attribute entry it returns an
        ''' array of Nothing values, one per requested name, so callers can still index by position.
        ''' It returns Nothing when propnames is Nothing.
        ''' </summary>
        Public Function GetPropertiesByNames(propnames() As String) As String()
            Dim strempty() As String = Nothing
            If Not Me.Atts Is Nothing Then
                Return Atts.GetPropertiesByNames(propnames)
            Else
                If Not propnames Is Nothing Then Array.Resize(strempty, propnames.Length)
                Return strempty
            End If
        End Function
        ''' <summary>
        ''' Fills the ByRef arrays from the attribute entry and returns its count. Without an entry
        ''' it returns 0 and leaves both arrays untouched.
        ''' </summary>
        Public Function GetProperties(ByRef propnames() As String, ByRef propvals() As String) As Integer
            If Not Me.Atts Is Nothing Then
                Return Atts.GetProperties(propnames, propvals)
            Else
                Return 0
            End If
        End Function
        Function GetDecalCount() As Integer
            Return mNoDecals
        End Function


        ''' <summary>
        ''' DecalName may hold several names separated by colons, and idx selects one. For example
        ''' "DIP8:DIP8W" gives "DIP8W" for idx 1 and "" for idx 2, because an out-of-range index is
        ''' caught and the default is returned.
        ''' </summary>
        Public Function GetDecalName(ByVal idx As Integer) As String
            Dim names() As String
            names = DecalName.Split(":".ToCharArray())
            Dim ret As String = ""
            Try
                ret = names(idx)
            Catch ex As System.Exception

            End Try

            Return ret

        End Function

        ''' <summary>
        ''' Appends at index mNoDecals after growing the array to exactly mNoDecals + 1 elements.
        ''' </summary>
        Public Sub AddDecal(ByVal decal As PartDecalItem)
            ReDim Preserve Decals(mNoDecals)
            Decals(mNoDecals) = decal
            mNoDecals += 1
        End Sub
        ''' <summary>
        ''' Places the decal at idx and grows the array only when it is too short, keeping existing
        ''' slots. Replacing an occupied slot still increments the counter.
        ''' </summary>
        Public Sub AddDecal(ByVal decal As PartDecalItem, ByVal idx As Integer)
            If Decals Is Nothing Then ReDim Preserve Decals(idx)
            If Decals.Length <= idx Then ReDim Preserve Decals(idx)
            Decals(idx) = decal
            mNoDecals += 1
        End Sub

        Public Sub AddPartsListItem(ByVal pl As PartsList)
            ReDim Preserve Instances(mNoInstances)
            Instances(mNoInstances) = pl
            mNoInstances += 1
        End Sub
        ''' <summary>
        ''' Builds a part type for a mounting hole. The name is the first entry of the
        ''' semicolon-separated mounting-hole prefix option followed by the hole name with spaces
        ''' turned into underscores, so prefix list "MH;HOLE" and hole "Hole 1" give "MHHole_1". A
        ''' new decal named after the hole is always created, added to the part type and registered
        ''' on PADS. SwapName and the offsets are not used here.
        ''' </summary>
        Public Shared Function FromUDT(ByVal hole As clsHole, ByVal PADS As clsPADS, ByVal board As clsBoard, ByVal Units As UnitsEnum, ByVal SwapName As Boolean, Optional ByVal offsetx As Double = 0, Optional ByVal offsety As Double = 0) As PartTypeItem
            Dim ptitem As PartTypeItem = Nothing
            Dim propnames(0) As String
            Dim propvals(0) As String

            Dim dcal As PartDecalItem
            Dim uni As clsPADS.UnitsEnum = Units

            ptitem = New PartTypeItem
            ptitem.PartTypeName = clsOptions.Instance.PADSMountingHolePrefix.Split(";".ToCharArray)(0) + hole.Name.Replace(" ", "_")

            ptitem.DecalName = hole.Name.Replace(" ", "_")
            ptitem.PartType = "UND"

            dcal = New PartDecalItem(ptitem.DecalName, "MM", board.Shape.Xpos.ToString(), board.Shape.Ypos.ToString(), "0", "0", "0", "0", "0")
            ' The decal is constructed with "MM" units, so an Inches request is switched to
            ' Metric. Any other unit value passes through unchanged.
            If uni = clsPADS.UnitsEnum.Inches Then uni = clsPADS.UnitsEnum.Metric
            dcal.Units = uni

            dcal.GetPinFromHole(hole, board)
            ptitem.AddDecal(dcal)
            PADS.AddPartDecalEntry(dcal)
            Return ptitem
        End Function

        ''' <summary>
        ''' Builds a part type from a component, or returns Nothing when comp is Nothing. SwapName
        ''' decides which of the part number and the component name becomes the part type name; the
        ''' other becomes the decal name. The decal is looked up by name on PADS first, so
        ''' components that share a decal name reuse one decal entry.
        ''' </summary>
        Public Shared Function FromUDT(ByVal comp As clsComponent, ByVal PADS As clsPADS, ByVal board As clsBoard, ByVal Units As UnitsEnum, ByVal SwapName As Boolean, Optional ByVal offsetx As Double = 0, Optional ByVal offsety As Double = 0) As PartTypeItem
            Dim ptitem As PartTypeItem = Nothing
            Dim attentry As clsPADS.AttributeEntry
            Dim propnames(0) As String
            Dim propvals(0) As String

            Dim dcal As PartDecalItem
            Dim uni As clsPADS.UnitsEnum = Units

            If Not comp Is Nothing Then


                ptitem = New PartTypeItem
                If SwapName Then
                    ptitem.PartTypeName = comp.PartNumber.Replace(" ", "_")
                    ptitem.DecalName = comp.Name.Replace(" ", "_")
                Else
                    ptitem.PartTypeName = comp.Name.Replace(" ", "_")
                    ptitem.DecalName = comp.PartNumber.Replace(" ", "_")
                End If
                ptitem.PartType = "UND"

                ' Each empty name takes the other's value. With SwapName False, name "R 1" and an
                ' empty part number, both names become "R_1". If both names are empty, both stay
                ' empty.
                If ptitem.DecalName = "" Then ptitem.DecalName = ptitem.PartTypeName
                If ptitem.PartTypeName = "" Then ptitem.PartTypeName = ptitem.DecalName
                propnames(0) = "Geometry.Height"
                propvals(0) = comp.Height.ToString() + "mm"
                ' The PARTTYPE attribute, which holds the height in mm, is keyed by the component
                ' name even when SwapName made the part number the part type name.
                attentry = PADS.AddAttribute("PARTTYPE", comp.Name.Replace(" ", "_"), propnames, propvals)
                ptitem.Atts = attentry

                ' A component without extrusions gets one default closed extrusion, so the loop
                ' below runs once and a decal is still produced. This changes the caller's
                ' component shape.
                If comp.Shape.Extrusions Is Nothing Then
                    ' ReDim Preserve on a Nothing array creates a one-element array.
                    ReDim Preserve comp.Shape.Extrusions(0)

                    comp.Shape.Extrusions(0) = New clsExtrusion
                    comp.Shape.Extrusions(0).ExtrudeType = 0
                    comp.Shape.Extrusions(0).ClosedProfile = True

                End If

                If Not comp.Shape.Extrusions Is Nothing Then
                    ' The lookup name does not change between iterations. Each extrusion therefore
                    ' adds the decal found or built under that same name, giving ptitem one Decals
                    ' entry per extrusion.
                    For Each extr As clsExtrusion In comp.Shape.Extrusions
                        Try
                            dcal = PADS.FindDecalByName(ptitem.DecalName)
                            If dcal Is Nothing Then
                                ' The piece-count argument is the total number of extrusions. The
                                ' pieces themselves are built once from the first extrusion's
                                ' piece type.
                                dcal = New PartDecalItem(ptitem.DecalName, "MM", comp.Shape.Xpos.ToString(), comp.Shape.Ypos.ToString(), comp.Shape.Extrusions.Length.ToString(), "0", "0", "0", "0")
                                dcal.AddTerminalsAndPads(board, comp, PADS, Units)
                                If uni = clsPADS.UnitsEnum.Inches Then uni = clsPADS.UnitsEnum.Metric
                                dcal.Units = uni
                                dcal.Pieces = clsPADS.PieceData.FromUDT(clsPADS.GetPieceTypeName("PART", comp.Shape.Extrusions(0)), comp, uni, offsetx, offsety, 0)
                                ' NoPieces follows the actual Pieces array length, and is 0 when
                                ' no pieces came back.
                                If Not dcal.Pieces Is Nothing Then
                                    dcal.NoPieces = dcal.Pieces.Length
                                Else
                                    dcal.NoPieces = 0
                                End If
                                dcal.GetPinsFromHoles(comp, board, PADS)
                                PADS.AddPartDecalEntry(dcal) 'add to global
                            End If
                            ptitem.AddDecal(dcal)
                        Catch ex As Exception
                            MsgBox(ex.ToString())
                        End Try
                    Next
                End If
            End If
            Return ptitem
        End Function

        ''' <summary>
        ''' The prefix list is split on commas if it contains any comma, otherwise on semicolons.
        ''' Only the part type name is upper-cased, so prefixes must be upper case to match. For
        ''' example "MH,HOLE" with name "mh_3" gives "MH_3", which starts with "MH", so the result
        ''' is True. An empty entry, as left by a trailing separator, matches any non-empty name.
        ''' </summary>
        Public Function IsMountHole(ByVal mtgHolePrefixes As String) As Boolean
            Dim values() As String
            If mtgHolePrefixes = "" Then Return False
            If mtgHolePrefixes.Contains(",") Then
                values = mtgHolePrefixes.Split(",".ToCharArray())
            Else
                values = mtgHolePrefixes.Split(";".ToCharArray())
            End If
            If PartTypeName <> "" Then
                For Each val As String In values
                    If PartTypeName.ToUpper().StartsWith(val) Then Return True
                Next
            End If

            Return False
        End Function

        ''' <summary>
        ''' The height comes from the attribute entry first. If that is zero, it comes from the
        ''' first decal only. If still zero, it is the first non-zero height among the instances.
        ''' The result is 0 when none supplies one. And is not short-circuiting, so both conditions
        ''' are always evaluated.
        ''' </summary>
        Public Function GetHeight() As Double
            GetHeight = GetHeightFromAttributeEntry(Atts)
            If Not Decals Is Nothing And GetHeight = 0 Then
                GetHeight = Decals(0).GetHeight()
            End If
            If Not Instances Is Nothing And GetHeight = 0 Then
                Dim ent As PartsList
                For Each ent In Instances
                    GetHeight = ent.GetHeight()
                    If GetHeight <> 0 Then Exit For
                Next
            End If
        End Function
        Public Overrides Function CreateInstance() As iPADSSection
            Return New PartTypeItem
        End Function
        Public Overrides ReadOnly Property ControlStatement As String
            Get
                Return PartTypeItemsHeader
            End Get
        End Property
        Public Overrides ReadOnly Property ControlStatementRemark As String
            Get
                Return PartTypeRemarks
            End Get
        End Property
        Public Overrides ReadOnly Property ControlStatementDescription As String
            Get
                Return PartTypeItemsHeaderDescription
            End Get
        End Property

        ''' <summary>
        ''' Parses one part type header and the gate, signal and pin number lines after it,
        ''' returning Nothing when CheckData rejects the next entry. The fields are name, decal,
        ''' type, gate count, signal count, pin number count, flag and ECO, padded to nine entries
        ''' so missing trailing fields are Nothing.
        ''' </summary>
        Public Overrides Function FromStream(ByVal IOStr As System.IO.StreamReader) As iPADSSection
            Dim itms() As String
            Dim idx As Integer = 0
            Dim ptype As PartTypeItem = Nothing

            Dim no As Integer
            If CheckData(IOStr) Then
                itms = SplitEntries(ReadLineFromStream(IOStr, False))
                ReDim Preserve itms(8)
                ' A literal "I" in the third field is dropped by shifting later fields left. For
                ' example [P,D,I,UND,1,2,3,0,E] becomes [P,D,UND,1,2,3,0,E,""].
                If itms(2) = "I" Then
                    For no = 2 To itms.Length - 2
                        itms(no) = itms(no + 1)
                    Next
                    itms(8) = ""
                End If
                ptype = New PartTypeItem(itms(0), itms(1), itms(2), itms(3), itms(4), itms(5), itms(6), itms(7))
                ' Gates and signals are stored in read order from index 0. NoGates and
                ' NoSignals keep the counts taken from the header line.
                Do While (New GateData).CheckData(IOStr)
                    ' The array grows by one per gate read. When no gate lines follow, Gates stays
                    ' Nothing.
                    ReDim Preserve ptype.Gates(idx)
                    ptype.Gates(idx) = CType(New GateData().FromStream(IOStr), GateData)
                    idx += 1
                Loop
                idx = 0
                Do While (New SignalData).CheckData(IOStr)
                    ReDim Preserve ptype.Signals(idx)
                    ptype.Signals(idx) = CType(New SignalData().FromStream(IOStr), SignalData)
                    idx += 1
                Loop

                ' Pin numbers are read only if the header declared some. A line of seven to nine
                ' pin numbers looks like a part type header, so CheckData does not decide here.
                If ptype.NoPinNos > 0 Then
                    Dim pins As New List(Of String)

                    ' Pin numbers may span several lines. Reading stops at the declared count, so
                    ' extra tokens on the last line are dropped. Reaching the end of the stream
                    ' leaves fewer than NoPinNos entries while NoPinNos keeps the header value.
                    Do While pins.Count < ptype.NoPinNos AndAlso Not EndOfStream(IOStr)
                        Try
                            Dim pcnames() As String = SplitEntries(ReadLineFromStream(IOStr, False))
                            For Each pcn As String In pcnames
                                If pins.Count >= ptype.NoPinNos Then Exit For
                                pins.Add(pcn)
                            Next
                        Catch ex As Exception
                            MsgBox(ex.ToString())
                            Exit Do
                        End Try
                    Loop
                    ptype.PinNos = pins.ToArray()
                End If

            End If
            Return ptype

        End Function

        ''' <summary>
        ''' Used by CreateInstance and the factories. The counters start at zero and the arrays at
        ''' Nothing.
        ''' </summary>
        Public Sub New()
            MyBase.New()
        End Sub
        ''' <summary>
        ''' Writes the header in the order the constructor reads it, without any "I" field, and
        ''' writes the flag as its integer. Gates and signals are written only when their header
        ''' counts are positive, but the loops run over the array lengths, so counts and arrays must
        ''' agree. Nothing gate slots are skipped, while every signal slot is written.
        ''' </summary>
        Public Overrides Sub ToStream(ByVal IOStr As System.IO.StreamWriter)
            Dim wstring As String
            Dim no As Integer

            wstring = Me.PartTypeName + " " + Me.DecalName + " " + Me.PartType + " " + Me.NoGates.ToString + " " + Me.NoSignals.ToString + " " + Me.NoPinNos.ToString + " " + CInt(Me.Flag).ToString + " " + Me.Eco
            IOStr.WriteLine(wstring)

            If NoGates > 0 Then
                For idx1 As Integer = 0 To Gates.Length - 1
                    If Not Gates(idx1) Is Nothing Then Gates(idx1).ToStream(IOStr)
                Next
            End If

            If NoSignals > 0 Then
                For idx2 As Integer = 0 To Signals.Length - 1
                    Signals(idx2).ToStream(IOStr)
                Next
            End If

            If NoPinNos > 0 Then
                wstring = ""

                For Each pcn As String In PinNos
                    If wstring <> "" Then wstring += " "
                    wstring += pcn.ToString
                    ' The test runs before the increment. The first line is therefore flushed
                    ' after 13 pin numbers and later lines after 12 each, and any remainder goes
                    ' on a final line.
                    If no = 12 Then
                        IOStr.WriteLine(wstring)
                        no = 0
                        wstring = ""
                    End If
                    no += 1

                Next
                If wstring <> "" Then IOStr.WriteLine(wstring)

            End If
        End Sub
        ''' <summary>
        ''' Numeric fields are set only when IsNumericRegional accepts them, otherwise they keep 0.
        ''' A flag whose conversion throws leaves Flag at NormalPart. AlternateDecalName is not set
        ''' here.
        ''' </summary>
        Public Sub New(ByVal ptypenm As String, ByVal dcalnm As String, ByVal parttype As String, ByVal gates As String, ByVal signals As String, ByVal alpinm As String, ByVal flag As String, ByVal eco As String)
            Me.PartTypeName = ptypenm
            Me.DecalName = dcalnm
            Me.PartType = parttype
            If IsNumericRegional(gates) Then Me.NoGates = CInt(gates)
            If IsNumericRegional(signals) Then Me.NoSignals = CInt(signals)
            If IsNumericRegional(alpinm) Then Me.NoPinNos = CInt(alpinm)
            If IsNumericRegional(flag) Then
                Try
                    Me.Flag = CType(CInt(flag), PartFlagEnum)
                Catch ex As Exception
                End Try
            End If
            Me.Eco = eco
        End Sub

        ''' <summary>
        ''' Skips to the next entry and reads it with the second argument True, so FromStream reads
        ''' the same line again afterwards. If the line contains the section header, that header is
        ''' consumed and the following entry is examined instead.
        ''' </summary>
        Public Overrides Function CheckData(ByVal IOStr As System.IO.StreamReader) As Boolean
            Dim firstline As String = ""
            Dim itms As String() = Nothing

            SeekNextEntry(IOStr, False, Nothing)

            If Not EndOfStream(IOStr) Then
                firstline = ReadLineFromStream(IOStr, True)
                If firstline.Contains(Me.ControlStatement) Then
                    firstline = ReadLineFromStream(IOStr, False)
                    SeekNextEntry(IOStr, False, Nothing)
                    firstline = ReadLineFromStream(IOStr, True)
                End If
                itms = SplitEntries(firstline)
            End If
            ' Accepts 7 to 9 tokens. That is eight fields, or seven when the ECO is absent, or
            ' nine with the extra "I" field.
            If itms IsNot Nothing AndAlso (itms.Length >= 7 And itms.Length < 10) Then
                CheckData = True
            Else
                CheckData = False
            End If

        End Function
    End Class
    ''' <summary>
    ''' One placed part. It carries its reference designator, part type name, origin, rotation, glue
    ''' and mirror flags, alternate decal number, cluster data, attribute entry and labels.
    ''' </summary>
    Public Class PartsList
        Inherits clsPADSSection
        Private mRefDesignator As String
        Private mPartType As PartTypeItem
        Private mPartTypename As String
        Private mOrigin As Point
        Private mOrientation As Double
        Private mIsGlued As Boolean
        Private mIsMirrored As Boolean
        Private mAltDecalNumber As Integer
        Private mPlacementClusterId As Integer
        Private mClusterAttributes As Integer
        Private mBrotherId As Integer
        Private mNoLabels As Integer
        Private mLabels() As LabelData

        Private mAtts As AttributeEntry

        ''' <summary>
        ''' Members take the values 0 through 15 in declaration order. ClusterAttributes is stored
        ''' as a plain Integer.
        ''' </summary>
        Enum ClusterAttributeEnum
            Componentintersectsboard
            Componentoutsideboard
            Glueflag
            SMDflag
            Componentisaclusterset
            Brotherisacluster
            Mirrorflag
            Pinsmirrorflag
            Unused
            Unused2
            Markuncrossedcomponent
            Dontdrawconnection
            Markfailureofpush
            Hiddenforothercomponent
            Temporaryhighlightflag
            Temporarydrawflag
        End Enum

        Public Property RefDesignator() As String
            Get
                Return mRefDesignator
            End Get
            Set(ByVal value As String)
                mRefDesignator = value
            End Set
        End Property


        Public Property PartType() As PartTypeItem
            Get
                Return mPartType
            End Get
            Set(ByVal value As PartTypeItem)
                mPartType = value
            End Set
        End Property

        Public Property PartTypeName() As String
            Get
                Return mPartTypename
            End Get
            Set(ByVal value As String)
                mPartTypename = value
            End Set
        End Property


        Public Property Origin() As Point
            Get
                Return mOrigin
            End Get
            Set(ByVal value As Point)
                mOrigin = value
            End Set
        End Property

        ''' <summary>
        ''' Negative angles are shifted once by 360, so -90 becomes 270 but -450 becomes -90. Values
        ''' of 360 or more are kept as given.
        ''' </summary>
        Public Property Orientation() As Double
            Get
                Return mOrientation
            End Get
            Set(ByVal value As Double)
                mOrientation = value
                If mOrientation < 0 Then
                    mOrientation += 360
                End If
            End Set
        End Property

        Public Property IsGlued() As Boolean
            Get
                Return mIsGlued
            End Get
            Set(ByVal value As Boolean)
                mIsGlued = value
            End Set
        End Property

        Public Property IsMirrored() As Boolean
            Get
                Return mIsMirrored
            End Get
            Set(ByVal value As Boolean)
                mIsMirrored = value
            End Set
        End Property


        Public Property AltDecalNumber() As Integer
            Get
                Return mAltDecalNumber
            End Get
            Set(ByVal value As Integer)
                mAltDecalNumber = value
            End Set
        End Property

        Public Property PlacementClusterId() As Integer
            Get
                Return mPlacementClusterId
            End Get
            Set(ByVal value As Integer)
                mPlacementClusterId = value
            End Set
        End Property

        Public Property ClusterAttributes() As Integer
            Get
                Return mClusterAttributes
            End Get
            Set(ByVal value As Integer)
                mClusterAttributes = value
            End Set
        End Property


        Public Property BrotherId() As Integer
            Get
                Return mBrotherId
            End Get
            Set(ByVal value As Integer)
                mBrotherId = value
            End Set
        End Property


        Public Property NoLabels() As Integer
            Get
                Return mNoLabels
            End Get
            Set(ByVal value As Integer)
                mNoLabels = value
            End Set
        End Property

        Public Property Labels() As LabelData()
            Get
                Return mLabels
            End Get
            Set(ByVal value As LabelData())
                mLabels = value
            End Set
        End Property

        Public Property Atts() As AttributeEntry
            Get
                Return mAtts
            End Get
            Set(ByVal value As AttributeEntry)
                mAtts = value
            End Set
        End Property

        Public Overrides Function CreateInstance() As iPADSSection
            Return New PartsList
        End Function
        Public Overrides ReadOnly Property ControlStatement As String
            Get
                Return PartsListHeader
            End Get
        End Property
        Public Overrides ReadOnly Property ControlStatementRemark As String
            Get
                Return PartRemarks
            End Get
        End Property
        Public Overrides ReadOnly Property ControlStatementDescription As String
            Get
                Return PartsListHeaderDescription
            End Get
        End Property

        ''' <summary>
        ''' Positions on the next entry the same way as PartTypeItem.CheckData. It accepts 8 to 12
        ''' tokens, matching the field count the stream constructor pads to.
        ''' </summary>
        Public Overrides Function CheckData(ByVal IOStr As System.IO.StreamReader) As Boolean
            Dim firstline As String = ""
            Dim itms As String() = Nothing

            SeekNextEntry(IOStr, False, Nothing)

            If Not EndOfStream(IOStr) Then
                firstline = ReadLineFromStream(IOStr, True)
                If firstline.Contains(Me.ControlStatement) Then
                    firstline = ReadLineFromStream(IOStr, False)
                    SeekNextEntry(IOStr, False, Nothing)
                    firstline = ReadLineFromStream(IOStr, True)
                End If
                itms = SplitEntries(firstline)
            End If

            If itms IsNot Nothing AndAlso (itms.Length >= 8 And itms.Length <= 12) Then
                CheckData = True
            Else
                CheckData = False
            End If
        End Function
        ''' <summary>
        ''' Same behaviour as PartTypeItem.GetPropertiesByNames: an array of Nothing values sized to
        ''' the request when there is no attribute entry.
        ''' </summary>
        Public Function GetPropertiesByNames(propnames() As String) As String()
            Dim strempty() As String = Nothing
            If Not Me.Atts Is Nothing Then
                Return Atts.GetPropertiesByNames(propnames)
            Else
                If Not propnames Is Nothing Then Array.Resize(strempty, propnames.Length)
                Return strempty
            End If
        End Function
        ''' <summary>
        ''' Returns 0 and leaves the arrays untouched when no attribute entry exists.
        ''' </summary>
        Public Function GetProperties(ByRef propnames() As String, ByRef propvals() As String) As Integer
            If Not Me.Atts Is Nothing Then
                Return Atts.GetProperties(propnames, propvals)
            Else
                Return 0
            End If
        End Function

        ''' <summary>
        ''' Builds a placed part from an instance and links it to the given part type object and its
        ''' name. The instance position is metric and is converted to Units. The part is mirrored
        ''' when the instance is not on top, and a PART attribute keyed by refdes holds the instance
        ''' height in mm.
        ''' </summary>
        Public Shared Function FromUDT(ByVal inst As clsInstance, ByVal pti As PartTypeItem, ByVal Units As clsPADS.UnitsEnum, ByVal PADS As clsPADS) As clsPADS.PartsList


            Dim rv As New clsPADS.PartsList
            Dim attentry As clsPADS.AttributeEntry
            Dim propnames(0) As String
            Dim propvals(0) As String

            rv.RefDesignator = inst.RefDes
            rv.Orientation = inst.Rotation
            rv.PartTypeName = pti.PartTypeName
            rv.PartType = pti
            rv.IsMirrored = Not inst.OnTop
            rv.Origin = New clsPADS.Point(clsPADS.ConvertUnits(inst.Xpos, clsPADS.UnitsEnum.Metric, Units), clsPADS.ConvertUnits(inst.Ypos, clsPADS.UnitsEnum.Metric, Units))
            rv.Origin.Units = Units

            propnames(0) = "Geometry.Height"
            propvals(0) = inst.InstanceHeight.ToString() + "mm"
            attentry = PADS.AddAttribute("PART", inst.RefDes, propnames, propvals)
            rv.Atts = attentry

            Return rv

        End Function

        ''' <summary>
        ''' Sets only the part type name and origin, leaving every other field at its default.
        ''' </summary>
        Public Sub New(ByVal Name As String, ByVal x As Double, ByVal y As Double, ByVal units As clsPADS.UnitsEnum)
            Me.New()
            Me.PartTypeName = Name
            Me.Origin = New Point(x, y, units)
        End Sub
        ''' <summary>
        ''' Writes the refdes padded to 16 characters, then G or U for glued and M or N for
        ''' mirrored, then the numeric fields and one entry per label. The label loop runs to
        ''' NoLabels, so Labels must have at least that many entries.
        ''' </summary>
        Public Overrides Sub ToStream(ByVal IOStr As System.IO.StreamWriter)
            Dim wstring As String

            wstring = Me.RefDesignator.PadRight(16) + " " + Me.PartTypeName + " " + Me.Origin.ToString() + " " + Me.Orientation.ToString
            If IsGlued Then
                wstring += " G "
            Else
                wstring += " U "
            End If
            If IsMirrored Then
                wstring += "M "
            Else
                wstring += "N "
            End If

            wstring += Me.AltDecalNumber.ToString + " " + Me.PlacementClusterId.ToString + " " + Me.ClusterAttributes.ToString + " " + Me.BrotherId.ToString + " " + Me.NoLabels.ToString
            IOStr.WriteLine(wstring)
            For lno As Integer = 0 To NoLabels - 1
                Labels(lno).ToStream(IOStr)
            Next lno
        End Sub


        ''' <summary>
        ''' Unlike CheckData, this reads and consumes the header line, skipping a section header
        ''' line first if one is present. The next line is then looked at without consuming it, and
        ''' it is consumed and discarded only when it contains ".REUSE." in any case, so it is not
        ''' taken for a label.
        ''' </summary>
        Public Sub New(ByVal IOStr As System.IO.StreamReader)

            Dim strline As String = ""
            Dim itms As String() = Nothing
            Dim nextline As String

            SeekNextEntry(IOStr, False, Nothing)

            If Not EndOfStream(IOStr) Then
                strline = ReadLineFromStream(IOStr, False)
                If strline.Contains(ControlStatement) Then
                    strline = ReadLineFromStream(IOStr, False)
                    SeekNextEntry(IOStr, False, Nothing)
                End If

                itms = SplitEntries(strline)

                nextline = ReadLineFromStream(IOStr, True)

                If nextline <> "" AndAlso nextline.ToUpper.Contains(".REUSE.") Then
                    ReadLineFromStream(IOStr, False)
                End If
            End If

            ' Pads to 12 fields so optional trailing fields are Nothing. The numeric checks below
            ' then leave those properties at 0.
            ReDim Preserve itms(11)

            Me.RefDesignator = itms(0)
            Me.PartTypeName = itms(1)
            ' The origin is built here without a units argument.
            Me.Origin = New Point(ConvertToDouble(itms(2)), ConvertToDouble(itms(3)))
            Me.Orientation = ConvertToDouble(itms(4))
            If itms(5).ToUpper() = "G" Then
                Me.IsGlued = True
            Else
                Me.IsGlued = False
            End If

            If itms(6).ToUpper() = "M" Then
                Me.IsMirrored = True
            Else
                Me.IsMirrored = False
            End If
            Me.AltDecalNumber = CInt(itms(7))
            If IsNumericRegional(itms(8)) Then Me.PlacementClusterId = CInt(itms(8))
            If IsNumericRegional(itms(9)) Then Me.ClusterAttributes = CInt(itms(9))
            If IsNumericRegional(itms(10)) Then Me.BrotherId = CInt(itms(10))
            If IsNumericRegional(itms(11)) Then Me.NoLabels = CInt(itms(11))

            ' Labels are read until the declared count is reached or the stream ends. NoLabels is
            ' reset to the number actually read, so the ToStream loop stays within the array.
            If Me.NoLabels > 0 Then
                Dim lbls As New List(Of LabelData)
                Dim ldt As New LabelData
                Do While lbls.Count < Me.NoLabels AndAlso Not EndOfStream(IOStr)
                    lbls.Add(CType(ldt.FromStream(IOStr), LabelData))
                Loop
                Me.Labels = lbls.ToArray()
                Me.NoLabels = lbls.Count
            End If
        End Sub
        Public Sub New()
            MyBase.New()
        End Sub

        ''' <summary>
        ''' Unlike PartTypeItem.GetHeight, this has no fallback and returns the attribute height
        ''' only.
        ''' </summary>
        Public Function GetHeight() As Double
            GetHeight = GetHeightFromAttributeEntry(Atts)
        End Function
        ''' <summary>
        ''' CheckData validates and positions the stream, and then the stream constructor parses the
        ''' entry. Returns Nothing when the next entry does not look like a part line.
        ''' </summary>
        Public Overrides Function FromStream(ByVal IOStr As System.IO.StreamReader) As iPADSSection
            If Me.CheckData(IOStr) Then
                Return New PartsList(IOStr)
            Else
                Return Nothing
            End If
        End Function


    End Class

    Partial Public Class ReuseGroups
        Inherits clsPADSSection
        Public Sub New()
            MyBase.New()
        End Sub
        ''' <summary>
        ''' Returns a new empty section object, the same pattern the other section classes use.
        ''' </summary>
        Public Overrides Function CreateInstance() As iPADSSection
            Return New ReuseGroups
        End Function
    End Class
End Class
