' Reads and writes the miscellaneous-parameter and layer sections of a PADS text file through
' types nested in clsPADS. GetMiscSection is the shared parser. It walks a brace-delimited block
' and sets each key/value entry on the target object by reflection through
' SetPropertyFromNameAndValue. For a nested block it clones a child template with CreateInstance,
' recurses into the clone and appends it with AddInstance. LayerData keeps its Layer objects as
' child instances, and a Layer can hold LayerColors children. Some reads step the shared curPos
' counter back so that a header line can be looked at again by the next reader.
Imports System.IO
Imports System.IO.StringReader
Imports cwUDTDEF
Imports cwOPTDEF


Partial Public Class clsPADS
    Inherits clsPADSBase

#Region "Misc"

    ''' <summary>
    ''' Degs is 0 and Rads is 1, but TenthsDegs is set to 3, so no member has the value 2.
    ''' </summary>
    Public Enum AngularUnitsEnum
        Degs
        Rads
        TenthsDegs = 3
    End Enum


    ''' <summary>
    ''' Mils is 0, so it is the default for any uninitialised UnitsEnum value; LayerData starts at
    ''' Basic instead.
    ''' </summary>
    Public Enum UnitsEnum As Int32
        Mils
        Metric
        Inches
        Basic
    End Enum
    ''' <summary>
    ''' Values count up from PADSUnknown = 0 to PADSLayoutV9 = 8; PADSWinVer7 is an alias of
    ''' PADSLayoutV2007 (7), so Enum.ToString on 7 may return either name.
    ''' </summary>
    Public Enum PADSVersion As Int32
        PADSUnknown
        PowerPCBv30
        PowerPCBv35
        PowerPCBv40
        PowerPCBv50
        PADSLayoutV20050
        PADSLayoutV20052
        PADSLayoutV2007
        PADSLayoutV9
        PADSWinVer7 = PADSLayoutV2007
    End Enum

#End Region

#Region "MiscParameters class"
    Public Class MiscParameters
        Inherits clsPADSSection
#Region "MiscParameters class methods"
        ''' <summary>
        ''' Parses one section into cls and returns True only when the first non-skipped line
        ''' contains cls.HeaderName; otherwise it returns False and does nothing more. Recursion
        ''' handles nested blocks, so a child block is read with this same logic.
        ''' </summary>
        Public Shared Function GetMiscSection(ByRef cls As iMiscSection, ByVal IOStr As StreamReader) As Boolean
            Dim res As Boolean
            SeekNextEntry(IOStr, False)
            Dim str As String = ReadLineFromStream(IOStr, True)
            If str.Contains(cls.HeaderName) Then
                res = True
                ' Reads the header line again without the True flag before the opening brace is
                ' expected.
                ReadLineFromStream(IOStr)
                SeekNextEntry(IOStr, False)
                str = ReadLineFromStream(IOStr)
                If str.Trim() = "{" Then
                    SeekNextEntry(IOStr, False)
                    str = ReadLineFromStream(IOStr)
                    Dim tmpArr() As String
                    ' Stops at the closing brace of this block, or at a bare "{" that no entry
                    ' claimed.
                    While str <> "{" And str <> "}"
                        SeekNextEntry(IOStr, False)
                        ' Splits the entry line into tokens, first token being the key; the
                        ' following line decides whether this entry opens a nested block.
                        tmpArr = SplitEntries(str)
                        SeekNextEntry(IOStr, False)
                        If ReadLineFromStream(IOStr, True).Trim() = "{" Then
                            ' Only types with child templates can take nested blocks; LayerColors
                            ' has none, so its nested blocks are not matched.
                            If cls.ChildSections IsNot Nothing Then
                                For Each childCls As iMiscSection In cls.ChildSections
                                    ' The match is case-insensitive and uses Contains, so an entry
                                    ' "LAYER 3" matches a template whose HeaderName is "LAYER".
                                    If tmpArr(0).ToUpper().Contains(childCls.HeaderName.ToUpper()) Then
                                        ' Steps the counter back so the loop below can look at the
                                        ' entry's header line again.
                                        curPos -= 1
                                        ' Keeps reading sibling blocks with the same header, e.g.
                                        ' LAYER 1, LAYER 2 and so on, until a line without that
                                        ' header appears. Each header line is passed to
                                        ' CreateInstance, which may parse a number from it.
                                        Do While ReadLineFromStream(IOStr, True).ToUpper().Contains(childCls.HeaderName.ToUpper())
                                            str = ReadLineFromStream(IOStr, True)
                                            Dim childNew As iMiscSection = childCls.CreateInstance(str)
                                            GetMiscSection(childNew, IOStr)
                                            cls.AddInstance(childNew)
                                        Loop
                                    End If
                                Next
                                SeekNextEntry(IOStr, False)
                            End If
                        ElseIf tmpArr.Length > 1 Then
                            SetPropertyFromArray(cls, tmpArr)
                        End If
                        SeekNextEntry(IOStr, False)
                        str = ReadLineFromStream(IOStr)
                    End While
                End If
            End If
            Return res
        End Function

        ''' <summary>
        ''' True when the next non-skipped line contains MiscHeader; False at end of stream.
        ''' </summary>
        Public Overrides Function CheckData(ByVal IOStr As StreamReader) As Boolean
            Dim res As Boolean
            SeekNextEntry(IOStr, False)
            If Not EndOfStream(IOStr) Then
                Dim str As String = ReadLineFromStream(IOStr, True)
                If str.Contains(ControlStatement) Then
                    res = True
                Else
                    res = False
                End If
            Else
                res = False
            End If
            Return res
        End Function

        Public Overrides ReadOnly Property ControlStatementRemark As String
            Get
                Return MiscRemarks
            End Get
        End Property

        Public Overrides ReadOnly Property ControlStatement() As String
            Get
                Return MiscHeader
            End Get
        End Property

        Public Overrides ReadOnly Property ControlStatementDescription() As String
            Get
                Return MiscHeaderDescription
            End Get
        End Property

        Public Overrides Function CreateInstance() As iPADSSection
            Return New MiscParameters
        End Function

        ''' <summary>
        ''' Returns a new empty MiscParameters and reads nothing from IOStr.
        ''' </summary>
        Public Overrides Function FromStream(IOStr As StreamReader) As iPADSSection
            Return New MiscParameters
        End Function

        ''' <summary>
        ''' Joins every token after the first with single spaces to form the value, so
        ''' {"NAME","A","B"} sets property NAME to "A B". Returns whatever
        ''' SetPropertyFromNameAndValue returns.
        ''' </summary>
        Public Shared Function SetPropertyFromArray(ByVal cls As Object, dataArr() As String) As Boolean
            Dim Value As String = ""

            If dataArr IsNot Nothing Then
                For i As Int32 = 1 To dataArr.Length() - 1
                    If Value <> "" Then Value += " "
                    Value += dataArr(i)
                Next
            End If

            Return SetPropertyFromNameAndValue(cls, dataArr(0), Value)
        End Function

        ''' <summary>
        ''' Removes underscores from the key, so "TOP_COMPONENT" is looked up as "TOPCOMPONENT".
        ''' Returns False only when no property is found. A Double or Int32 property whose value is
        ''' not numeric is left as it was, yet the call still returns True.
        ''' </summary>
        Public Shared Function SetPropertyFromNameAndValue(ByVal cls As Object, ByVal Name As String, ByVal Value As String) As Boolean
            Dim propValue As Object = Nothing
            Name = Name.Replace("_", "")
            Dim pInfo As Reflection.PropertyInfo = ClassInfo.GetPropertyByName(cls, Name)
            If pInfo IsNot Nothing Then
                Select Case pInfo.PropertyType.ToString
                    Case GetType(Double).ToString
                        If IsNumericRegional(Value) Then pInfo.SetValue(cls, ConvertToDouble(Value), Nothing)
                    Case GetType(Int32).ToString
                        If IsNumericRegional(Value) Then pInfo.SetValue(cls, CType(Value, Int32), Nothing)
                    ' Any other property type gets text. A repeated key accumulates with "|"
                    ' separators, so values "A" then "B" give "A|B".
                    Case Else
                        propValue = pInfo.GetValue(cls, Nothing)
                        If propValue IsNot Nothing Then
                            pInfo.SetValue(cls, propValue.ToString + "|" + Value, Nothing)
                        Else
                            pInfo.SetValue(cls, Value, Nothing)
                        End If
                End Select
            Else
                Return False
            End If
            Return True
        End Function

#End Region
    End Class

#End Region

#Region "Layer class"
    Partial Public Class Layer
        Inherits clsPADSSection
        Implements iMiscSection

#Region "Layer declarations"

        Private mColors As New LayerColors
        Private mLayerProperties As New Hashtable
        Private mChildSections() As iMiscSection
        Private mChildInstances() As iMiscSection
#End Region

#Region "Layer methods"

        ''' <summary>
        ''' Builds one PADS layer from a copper entry and the dielectric below it in the stack. The
        ''' name is TOP or BOTTOM when flagged; otherwise it is the dielectric's name, and isTop
        ''' wins when both flags are set. Heights are converted from metric to units, and a missing
        ''' layer gives thickness 0.
        ''' </summary>
        Public Shared Function CreateLayer(ByVal dielectric As clsLayer, ByVal copper As clsLayer, ByVal layerNo As Int32, ByVal isTop As Boolean, ByVal isBottom As Boolean, ByVal units As UnitsEnum) As Layer
            Dim layerName As String
            If isTop Then
                layerName = "TOP"
            ElseIf isBottom Then
                layerName = "BOTTOM"
            Else
                layerName = dielectric.name
            End If
            Dim dielectricThickness As Double
            If dielectric IsNot Nothing Then
                dielectricThickness = ConvertUnits(dielectric.height, UnitsEnum.Metric, units)
            End If
            Dim copperThickness As Double
            If copper IsNot Nothing Then
                copperThickness = ConvertUnits(copper.height, UnitsEnum.Metric, units)
            End If
            Return CreateDefaultLayer(layerNo, layerName, dielectricThickness, copperThickness)
        End Function

        Public Property ChildInstances As iMiscSection() Implements iMiscSection.ChildInstances
            Get
                Return mChildInstances
            End Get
            Set(ByVal value As iMiscSection())
                mChildInstances = value
            End Set
        End Property

        ''' <summary>
        ''' Grows the array by one slot and copies the existing entries. On the first call newPos
        ''' stays 0, so the first instance lands at index 0.
        ''' </summary>
        Public Sub AddInstance(ByVal inst As iMiscSection) Implements iMiscSection.AddInstance
            Dim newPos As Int32
            If mChildInstances Is Nothing Then
                ReDim mChildInstances(0)
            Else
                newPos = mChildInstances.Length
                ReDim Preserve mChildInstances(newPos)
            End If
            mChildInstances(newPos) = inst
        End Sub

        ''' <summary>
        ''' A header such as "LAYER 3" sets Number to 3. If the second token is not an integer, the
        ''' conversion error is swallowed and Number keeps its default.
        ''' </summary>
        Public Overloads Function CreateInstance(Optional ByVal Header As String = "") As iMiscSection Implements iMiscSection.CreateInstance
            Dim res As New Layer
            If Header <> "" Then
                Dim arr() As String = SplitEntries(Header)
                If arr.Length >= 2 Then
                    Try
                        res.Number = CInt(arr(1))
                    Catch ex As Exception
                    End Try
                End If
            End If
            Return res
        End Function
#End Region

#Region "Layer constructors"

        ''' <summary>
        ''' Seeds the child templates with one LayerColors, whose HeaderName is "COLORS".
        ''' </summary>
        Public Sub New()
            ReDim mChildSections(0)
            mChildSections(0) = New LayerColors
        End Sub
#End Region

#Region "LayerColors class"
        ''' <summary>
        ''' Holds integer colour settings for a layer. GetMiscSection fills them by reflection,
        ''' matching entry keys (with underscores removed) against these property names.
        ''' </summary>
        Public Class LayerColors
            Inherits clsPADSSection
            Implements iMiscSection

            Private mRoute As Int32
            Private mVia As Int32
            Private mPad As Int32
            Private mCopper As Int32
            Private m2DLine As Int32
            Private mText As Int32
            Private mTopComponent As Int32
            Private mBottomComponent As Int32
            Private mRefDes As Int32
            Private mPartType As Int32
            Private mAttribute As Int32
            Private mKeepout As Int32
            Private mChildSections() As iMiscSection
            Private mChildInstances() As iMiscSection

            Public Sub New()
            End Sub

            Public Property Route() As Int32
                Get
                    Return mRoute
                End Get
                Set(ByVal Value As Int32)
                    mRoute = Value
                End Set
            End Property

            Public Property Via() As Int32
                Get
                    Return mVia
                End Get
                Set(ByVal Value As Int32)
                    mVia = Value
                End Set
            End Property

            Public Property Pad() As Int32
                Get
                    Return mPad
                End Get
                Set(ByVal Value As Int32)
                    mPad = Value
                End Set
            End Property

            Public Property Copper() As Int32
                Get
                    Return mCopper
                End Get
                Set(ByVal Value As Int32)
                    mCopper = Value
                End Set
            End Property

            Public Property Line2d() As Int32
                Get
                    Return m2DLine
                End Get
                Set(ByVal Value As Int32)
                    m2DLine = Value
                End Set
            End Property

            Public Property Text() As Int32
                Get
                    Return mText
                End Get
                Set(ByVal Value As Int32)
                    mText = Value
                End Set
            End Property

            Public Property TopComponent() As Int32
                Get
                    Return mTopComponent
                End Get
                Set(ByVal Value As Int32)
                    mTopComponent = Value
                End Set
            End Property

            Public Property BottomComponent() As Int32
                Get
                    Return mBottomComponent
                End Get
                Set(ByVal Value As Int32)
                    mBottomComponent = Value
                End Set
            End Property

            Public Property RefDes() As Int32
                Get
                    Return mRefDes
                End Get
                Set(ByVal Value As Int32)
                    mRefDes = Value
                End Set
            End Property

            Public Property PartType() As Int32
                Get
                    Return mPartType
                End Get
                Set(ByVal Value As Int32)
                    mPartType = Value
                End Set
            End Property

            Public Property Attribute() As Int32
                Get
                    Return mAttribute
                End Get
                Set(ByVal Value As Int32)
                    mAttribute = Value
                End Set
            End Property

            Public Property Keepout() As Int32
                Get
                    Return mKeepout
                End Get
                Set(ByVal Value As Int32)
                    mKeepout = Value
                End Set
            End Property

            ''' <summary>
            ''' The empty string makes clsPADSSection.IsHeader return False for this type.
            ''' </summary>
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
                Return New LayerColors
            End Function

            Public Overrides Function FromStream(ByVal IOStr As StreamReader) As iPADSSection
                Return New LayerColors
            End Function

            ''' <summary>
            ''' The name is fixed; the setter ignores any value.
            ''' </summary>
            Public Property HeaderName As String Implements iMiscSection.HeaderName
                Get
                    Return "COLORS"
                End Get
                Set(ByVal value As String)
                End Set
            End Property

            Public Function SetProperty(ByVal Name As String, ByVal Value As String) As Boolean Implements iMiscSection.SetProperty
                Return MiscParameters.SetPropertyFromNameAndValue(Me, Name, Value)
            End Function

            ''' <summary>
            ''' Nothing sets mChildSections in this class, so the getter returns Nothing unless a
            ''' caller assigns it.
            ''' </summary>
            Public Property ChildSections As iMiscSection() Implements iMiscSection.ChildSections
                Get
                    Return mChildSections
                End Get
                Set(ByVal value As iMiscSection())
                    mChildSections = value
                End Set
            End Property

            Public Property ChildInstances As iMiscSection() Implements iMiscSection.ChildInstances
                Get
                    Return mChildInstances
                End Get
                Set(ByVal value As iMiscSection())
                    mChildInstances = value
                End Set
            End Property

            Public Sub AddInstance(ByVal inst As iMiscSection) Implements iMiscSection.AddInstance
                Dim newPos As Int32
                If mChildInstances Is Nothing Then
                    ReDim mChildInstances(0)
                Else
                    newPos = mChildInstances.Length
                    ReDim Preserve mChildInstances(newPos)
                End If
                mChildInstances(newPos) = inst
            End Sub

            ''' <summary>
            ''' The header is ignored, because colour blocks carry no number.
            ''' </summary>
            Public Overloads Function CreateInstance(Optional ByVal Header As String = "") As iMiscSection Implements iMiscSection.CreateInstance
                Return New LayerColors
            End Function
        End Class
#End Region

        Public Enum ThicknessEnum As Int32
            All
            Dielectric
            Copper
        End Enum
    End Class
#End Region

    Public Class LayerData
        Inherits clsPADSSection
        Implements iMiscSection

#Region "LayerData declarations"

        ''' <summary>
        ''' Maps an index in the clsLayer stack to a PADS layer number. Only the array constructor
        ''' fills it; it stays Nothing otherwise.
        ''' </summary>
        Private mUDTIndexToPADSLayerNo As Hashtable
        ''' <summary>
        ''' Basic is the default, and it is written and read as "DATA".
        ''' </summary>
        Private mUnits As UnitsEnum = UnitsEnum.Basic
        Private mLayers() As Layer
        Private mChildSections() As iMiscSection
        Private mChildInstances() As iMiscSection
#End Region

#Region "LayerData properties"

        Public Property Units() As UnitsEnum
            Get
                Return mUnits
            End Get
            Set(ByVal Value As UnitsEnum)
                mUnits = Value
            End Set
        End Property

        ''' <summary>
        ''' Returns the highest Number among layers whose IsRouting is True. Returns 0 when there
        ''' are no layers or no routing layers.
        ''' </summary>
        Public Function GetMaximumRoutingLayerNo() As Int32
            Dim res As Int32 = 0
            If Layers IsNot Nothing Then
                For Each lyr As Layer In Layers
                    If lyr.IsRouting() AndAlso lyr.Number > res Then
                        res = lyr.Number
                    End If
                Next
            End If
            Return res
        End Function

        ''' <summary>
        ''' The getter builds a new Layer array from ChildInstances on each call and returns
        ''' Nothing, not an empty array, when there are none. Each element is converted to Layer, so
        ''' a non-Layer instance fails at runtime. The setter stores the given array as
        ''' ChildInstances.
        ''' </summary>
        Public Property Layers() As Layer()
            Get
                Dim i As Int32 = 0
                Dim arr() As Layer = Nothing
                If ChildInstances IsNot Nothing Then
                    For Each inst As iMiscSection In ChildInstances
                        ReDim Preserve arr(i)
                        arr(i) = inst
                        i += 1
                    Next
                End If
                Return arr
            End Get
            Set(ByVal Value As Layer())
                ChildInstances = Value
            End Set
        End Property

        ''' <summary>
        ''' Makes a two-layer board, TOP numbered 1 and BOTTOM numbered 2, each with half the
        ''' converted thickness as dielectric and zero copper. A converted thickness of 1.6 gives
        ''' 0.8 on each.
        ''' </summary>
        Public Shared Function CreateDefaultLayer(ByVal layerThickness As Double, ByVal Units As clsPADS.UnitsEnum) As LayerData
            Dim res As New clsPADS.LayerData
            res.Units = Units

            layerThickness = ConvertUnits(layerThickness, UnitsEnum.Metric, Units)
            res.AddInstance(clsPADS.Layer.CreateDefaultLayer(1, "TOP", layerThickness / 2, 0d))
            res.AddInstance(clsPADS.Layer.CreateDefaultLayer(2, "BOTTOM", layerThickness / 2, 0d))


            Return res
        End Function

        ''' <summary>
        ''' Same split as the two-argument overload, but numbered layerNo and layerNo + 1; only the
        ''' top layer receives lines.
        ''' </summary>
        Public Shared Function CreateDefaultLayer(ByVal layerThickness As Double, ByVal layerNo As Int32, ByVal lines As LineDataCollection, ByVal Units As clsPADS.UnitsEnum) As LayerData
            Dim res As New clsPADS.LayerData
            res.Units = Units
            layerThickness = ConvertUnits(layerThickness, UnitsEnum.Metric, Units)
            Dim topLayer As clsPADS.Layer = clsPADS.Layer.CreateDefaultLayer(layerNo, "TOP", layerThickness / 2, 0d)
            Dim bottomLayer As clsPADS.Layer = clsPADS.Layer.CreateDefaultLayer(layerNo + 1, "BOTTOM", layerThickness / 2, 0d)
            topLayer.Lines = lines
            res.AddInstance(topLayer)
            res.AddInstance(bottomLayer)


            Return res
        End Function

#End Region
#Region "LayerData methods"

        Public Sub AddInstance(ByVal inst As iMiscSection) Implements iMiscSection.AddInstance
            Dim newPos As Int32
            If mChildInstances Is Nothing Then
                ReDim mChildInstances(0)
            Else
                newPos = mChildInstances.Length
                ReDim Preserve mChildInstances(newPos)
            End If
            mChildInstances(newPos) = inst
        End Sub

        Public Overloads Function CreateInstance(Optional ByVal Header As String = "") As iMiscSection Implements iMiscSection.CreateInstance
            Dim res As New LayerData
            Return res
        End Function

        ''' <summary>
        ''' Steps curPos back one before reading and removes spaces from the line, so "LAYER MIL" is
        ''' seen as "LAYERMIL". The four header forms match the unit words of
        ''' ControlStatementDescription. On a match curPos stays stepped back, so FromStream can
        ''' read the header line. On a miss it is restored.
        ''' </summary>
        Public Overrides Function CheckData(ByVal IOStr As StreamReader) As Boolean
            Dim res As Boolean
            SeekNextEntry(IOStr, False)
            If Not EndOfStream(IOStr) Then
                curPos -= 1
                Dim str As String = ReadLineFromStream(IOStr, True)
                If str <> "" Then
                    str = str.Replace(" ", "")
                End If
                If str.Contains("LAYERDATA") Or str.Contains("LAYERMIL") Or str.Contains("LAYERINCHES") Or str.Contains("LAYERMETRIC") Then
                    res = True
                    Return res
                Else
                    curPos += 1
                    res = False
                End If
            Else
                res = False
            End If
            Return res
        End Function

        Public Overrides ReadOnly Property ControlStatement() As String
            Get
                Return LayerDataHeader
            End Get
        End Property

        ''' <summary>
        ''' Mils, and any value not listed, gives "MIL"; SetUnits maps these words back to the same
        ''' values.
        ''' </summary>
        Public Overrides ReadOnly Property ControlStatementDescription() As String
            Get
                Dim sUnits As String
                If Units = UnitsEnum.Basic Then
                    sUnits = "DATA"
                ElseIf Units = UnitsEnum.Inches Then
                    sUnits = "INCHES"
                ElseIf Units = UnitsEnum.Metric Then
                    sUnits = "METRIC"
                Else
                    sUnits = "MIL"
                End If
                Return sUnits
            End Get
        End Property

        Public Overrides Function CreateInstance() As iPADSSection
            Return New LayerData
        End Function

        ''' <summary>
        ''' Writes only the braces and each layer's own output; with no layers the block is just "{"
        ''' and "}".
        ''' </summary>
        Public Overrides Sub ToStream(ByVal IOStr As StreamWriter)
            IOStr.WriteLine("{")
            If Layers IsNot Nothing Then
                For Each l As Layer In Layers
                    l.ToStream(IOStr)
                Next
            End If
            IOStr.WriteLine("}")
        End Sub

        ''' <summary>
        ''' Inverse of ControlStatementDescription. Any unrecognised word gives Mils, while Nothing
        ''' leaves the units unchanged.
        ''' </summary>
        Private Sub SetUnits(ByVal sUnits As String)
            If sUnits IsNot Nothing Then
                Select Case sUnits.ToUpper
                    Case "DATA" : mUnits = UnitsEnum.Basic
                    Case "INCHES" : mUnits = UnitsEnum.Inches
                    Case "METRIC" : mUnits = UnitsEnum.Metric
                    Case Else : mUnits = UnitsEnum.Mils
                End Select
            End If
        End Sub

        ''' <summary>
        ''' Takes the unit word from the header's second token, e.g. "METRIC" from "LAYER METRIC".
        ''' It then parses the block into this same object and returns Me rather than a new
        ''' instance.
        ''' </summary>
        Public Overrides Function FromStream(ByVal IOStr As StreamReader) As iPADSSection
            Dim tmpStr As String = ReadLineFromStream(IOStr, True)
            If tmpStr <> "" Then
                Dim arr() As String = SplitEntries(tmpStr)
                SetUnits(arr(1))
            End If
            Dim res As iMiscSection = Me
            MiscParameters.GetMiscSection(res, IOStr)
            Return Me
        End Function

        Public Property HeaderName As String Implements cwPADSUDT.iMiscSection.HeaderName
            Get
                Return LayerDataHeader
            End Get
            Set(ByVal value As String)

            End Set
        End Property

        Public Function SetProperty(ByVal Name As String, ByVal Value As String) As Boolean Implements cwPADSUDT.iMiscSection.SetProperty
            Return MiscParameters.SetPropertyFromNameAndValue(Me, Name, Value)
        End Function

        Public Property ChildSections As cwPADSUDT.iMiscSection() Implements cwPADSUDT.iMiscSection.ChildSections
            Get
                Return mChildSections
            End Get
            Set(ByVal value As cwPADSUDT.iMiscSection())
                mChildSections = value
            End Set
        End Property

        Public Property ChildInstances As cwPADSUDT.iMiscSection() Implements iMiscSection.ChildInstances
            Get
                Return mChildInstances
            End Get
            Set(ByVal value As cwPADSUDT.iMiscSection())
                mChildInstances = value
            End Set
        End Property

        ''' <summary>
        ''' Returns the first layer whose Number equals layerNo, or Nothing.
        ''' </summary>
        Private Function GetLayer(ByVal layerNo As Int32) As Layer
            Dim res As Layer = Nothing
            If Layers IsNot Nothing Then
                For Each lyr As Layer In Layers
                    If lyr.Number = layerNo Then
                        res = lyr
                        Exit For
                    End If
                Next
            Else
                res = Nothing
            End If
            Return res
        End Function

        ''' <summary>
        ''' Follows stack index, then layer number, then layer. A name containing TOP gives -2,
        ''' checked before BOTTOM, which gives 0. Any other non-empty name gives -1. An unmapped
        ''' index, a missing layer or an empty name also returns 0.
        ''' </summary>
        Public Function GetAlternateLayerNoFromUDTIndex(ByVal udtIndex As Int32) As Int32
            Dim l As Layer = GetLayer(GetLayerNoFromUDTIndex(udtIndex))
            If l IsNot Nothing AndAlso l.LayerName <> "" Then
                If l.LayerName.ToUpper.Contains("TOP") Then
                    Return -2
                ElseIf l.LayerName.ToUpper.Contains("BOTTOM") Then
                    Return 0
                Else
                    Return -1
                End If
            End If
            Return 0
        End Function

        ''' <summary>
        ''' Returns 0 when the map is Nothing, which is the case after the default constructor, or
        ''' when udtIndex has no entry.
        ''' </summary>
        Public Function GetLayerNoFromUDTIndex(ByVal udtIndex As Int32) As Int32
            If mUDTIndexToPADSLayerNo IsNot Nothing AndAlso mUDTIndexToPADSLayerNo.ContainsKey(udtIndex) Then
                Return CType(mUDTIndexToPADSLayerNo.Item(udtIndex), Int32)
            Else
                Return 0
            End If

        End Function
#End Region
#Region "LayerData constructors"

        ''' <summary>
        ''' Walks the stack from its last index down in steps of two. layers(i) is taken as copper
        ''' and layers(i - 1) as the dielectric under it, and both indices map to the same PADS
        ''' number. With 5 entries: i=4 gives pair (4,3) as layer 1 TOP, i=2 gives (2,1) as layer 2,
        ''' and i=0 gives (0, no dielectric) as layer 3 BOTTOM. With 4 entries the last pair is
        ''' (1,0) and is named after layers(0), not BOTTOM.
        ''' </summary>
        Public Sub New(ByVal layers() As clsLayer, ByVal units As UnitsEnum)
            Dim layerIntCnt As Int32 = 0
            Dim itemsCnt As Int32 = 0
            Dim curLayer As clsLayer
            Dim nextLayer As clsLayer
            If layers IsNot Nothing Then
                Me.Units = units
                ' "\" divides as Integer: 5 entries give bound 2, which is three slots, and 4 give
                ' bound 1, two slots.
                ReDim ChildInstances((layers.Length - 1) \ 2)
                ' Capacity equals the number of layer slots; keys are stack indices, so they never
                ' repeat.
                mUDTIndexToPADSLayerNo = New Hashtable(ChildInstances.Length)
                For i As Int32 = layers.Length - 1 To 0 Step -2
                    layerIntCnt += 1
                    curLayer = layers(i)
                    ' A non-zero number on the copper layer replaces the running count, and
                    ' counting continues from that value for the next pair. Both map entries and
                    ' the layer built below use that number.
                    If curLayer.number <> 0 Then
                        layerIntCnt = curLayer.number
                    End If
                    mUDTIndexToPADSLayerNo.Add(i, layerIntCnt)
                    If i > 0 Then
                        nextLayer = layers(i - 1)
                        mUDTIndexToPADSLayerNo.Add(i - 1, layerIntCnt)
                    Else

                        nextLayer = Nothing
                    End If

                    ChildInstances(itemsCnt) = Layer.CreateLayer(nextLayer, curLayer, layerIntCnt, (i = layers.Length - 1), (i = 0), units)
                    itemsCnt += 1
                Next
            End If

        End Sub

        ''' <summary>
        ''' The single Layer template lets GetMiscSection recognise nested layer blocks; the array
        ''' constructor leaves ChildSections unset.
        ''' </summary>
        Public Sub New()
            ReDim ChildSections(0)
            ChildSections(0) = New Layer
        End Sub
#End Region
    End Class

End Class

''' <summary>
''' Base for all section types. Subclasses must supply CreateInstance, FromStream, ControlStatement
''' and ControlStatementDescription. CheckData, ToUDT and ToStream are optional overrides.
''' </summary>
Public MustInherit Class clsPADSSection
    Implements iPADSSection
#Region "clsPADSSection methods"

    ''' <summary>
    ''' A section with an empty ControlStatement never matches, because otherwise every string would
    ''' contain it.
    ''' </summary>
    Function IsHeader(ByVal HeaderStr As String) As Boolean
        If ControlStatement <> "" Then
            Return HeaderStr.Contains(ControlStatement)
        Else
            Return False
        End If
    End Function

    ''' <summary>
    ''' By default a section never claims the stream; subclasses that can be read override this.
    ''' </summary>
    Public Overridable Function CheckData(ByVal IOStr As StreamReader) As Boolean Implements iPADSSection.CheckData
        Return False
    End Function

    ''' <summary>
    ''' With no body this returns False, the Boolean default.
    ''' </summary>
    Public Overridable Function ToUDT(ByVal UDT As clsUDTDEF) As Boolean Implements iPADSSection.ToUDT
    End Function

    ''' <summary>
    ''' Writes nothing unless overridden, as LayerData does.
    ''' </summary>
    Public Overridable Sub ToStream(ByVal IOStr As IO.StreamWriter) Implements iPADSSection.ToStream
    End Sub

    Public MustOverride Function CreateInstance() As iPADSSection Implements iPADSSection.CreateInstance

    Public MustOverride ReadOnly Property ControlStatement() As String Implements iPADSSection.ControlStatement

    Public Overridable ReadOnly Property ControlStatementRemark As String Implements iPADSSection.ControlStatementRemark
        Get
            Return ""
        End Get
    End Property

    Public MustOverride ReadOnly Property ControlStatementDescription() As String Implements iPADSSection.ControlStatementDescription

    Public MustOverride Function FromStream(ByVal IOStr As StreamReader) As iPADSSection Implements iPADSSection.FromStream
#End Region
End Class

Public Class clsPADSBase

End Class
