' Reads and writes the parameters section and the coordinate entries of the clsPADS text format,
' and does the arc geometry those coordinates need. SystemParameters maps "name value..." lines
' onto its own properties by reflection and writes them back as padded name/value/description
' rows; TestPoints reads nothing. CoOrdinateData holds one X/Y point and, for an arc, start and
' include angles plus two corner points whose midpoint is taken as the arc centre. Its ToStream
' writes either a plain line, one arc line with angles, or a run of tessellated points, using
' CheckExtremes against clsPADS.BoardExtremes and the quadrant-based angle helpers. Both readers
' expect the section or declaration line to be consumed already.
Imports System.IO
Imports System.Math
Imports cwUDTDEF
Imports cwOPTDEF
Imports Microsoft.VisualBasic.CallType

Partial Public Class clsPADS

    Inherits clsPADSBase



#Region "PADS Sections"

    Partial Public Class SystemParameters : Inherits clsPADSSection

        ''' <summary>
        ''' Four entries (indices 0 to 3). ToStream strips spaces from each entry to get the
        ''' property name it reads by reflection, so every entry must be set before ToStream runs or
        ''' the Replace call fails on Nothing.
        ''' </summary>
        Private ParamArr(3) As String
        ''' <summary>
        ''' Parallel to ParamArr: entry i is written as the trailing description on the same row as
        ''' ParamArr(i).
        ''' </summary>
        Private ParamDescArr(3) As String

        ''' <summary>
        ''' InitParamArray runs first, and then Origin gets a point at (0, 0) with no units.
        ''' </summary>
        Public Sub New()
            InitParamArray()

            Origin = New Point(0, 0)
        End Sub

        ''' <summary>
        ''' Chains to the parameterless constructor, then replaces its Origin with one carrying the
        ''' given units before SetDefaults runs with those units and the width and height.
        ''' </summary>
        Public Sub New(ByVal Units As UnitsEnum, ByVal width As Double, ByVal height As Double)
            Me.New()
            Origin = New Point(0, 0, Units)
            Me.Units = Units

            SetDefaults(Units, width, height)
        End Sub

        ''' <summary>
        ''' Two-element arrays (indices 0 and 1).
        ''' </summary>
        Private mFBGCol(1) As Integer
        Private mLayerPair(1) As Integer

        ''' <summary>
        ''' Writes one row per ParamArr entry: the name padded to 12 characters, the value padded to
        ''' 16, then the description. A blank line follows all rows. A property value of Nothing
        ''' gives an empty value column.
        ''' </summary>
        Public Overrides Sub ToStream(ByVal IOStr As IO.StreamWriter)
            Dim paramStr As String = ""
            For i As Integer = 0 To ParamArr.Length - 1
                ' The property name is the ParamArr text with its spaces removed, so an entry "A
                ' B" reads a property named AB.
                Dim val As Object = ClassInfo.GetPropertyValue(Me, ParamArr(i).Replace(" ", ""), Nothing)
                paramStr = ""
                If Not val Is Nothing Then
                    ' Array items are joined with a space after each one, so {1, 2} becomes "1 2
                    ' ". Items that are Nothing are skipped.
                    If TypeOf (val) Is Array Then
                        For Each itm As Object In CType(val, Array)
                            If Not itm Is Nothing Then
                                ' UnitsEnum values, alone or inside an array, are written as their
                                ' integer value rather than the enum name. FromStream's fallback
                                ' branch reads such values back with CInt.
                                If TypeOf (itm) Is UnitsEnum Then
                                    paramStr &= CType(itm, Integer).ToString & " "
                                Else
                                    paramStr &= itm.ToString & " "
                                End If
                            End If
                        Next
                    ElseIf TypeOf (val) Is UnitsEnum Then
                        paramStr = CType(val, Integer).ToString
                    Else
                        paramStr = val.ToString
                    End If
                End If

                IOStr.WriteLine(ParamArr(i).PadRight(12) & " " & paramStr.PadRight(16) & " " & ParamDescArr(i))
            Next

            IOStr.WriteLine()
        End Sub

        ''' <summary>
        ''' Each loop pass handles one entry line. The line is split into tokens, the first token is
        ''' looked up as a property name, and the remaining tokens are converted according to the
        ''' property's type. Lines that name no property are kept whole in OtherProps.
        ''' </summary>
        Public Overrides Function FromStream(ByVal IOStr As System.IO.StreamReader) As iPADSSection
            'NOTE: assumes that the intro statement has been read i.e. *PARAMETERS*
            ' Read a line
            ' Look for the text token at the start
            ' If found, see if it matches a property name in the class
            ' if not, add the entire line to the othersetup properties
            ' if so, get the remainder of the line, split into elements and, if necessary, read next line as contination
            ' use reflection to assign the appropriate propertyvalue to the property

            If Not CheckData(IOStr) Then Return Me

            Dim lineStr As String
            While Not EndOfStream(IOStr)

                clsPADS.SeekNextEntry(IOStr, False, Nothing)

                ' The line is fetched here with True. The call with False comes only after the '*'
                ' test below, so a line that ends the section never reaches that second call.
                lineStr = ReadLineFromStream(IOStr, True)

                ' If there are no tokens, or the first token contains '*' (the next section's
                ' header), the loop ends.
                Dim mItems() As String = SplitEntries(lineStr)

                ' if end line or after seeking need to check end again
                If mItems Is Nothing OrElse mItems(0).Contains("*") Then
                    Exit While
                End If

                clsPADS.ReadLineFromStream(IOStr, False)

                ' The Select below compares the property's type by its full type-name string, not
                ' by Type identity.
                Dim p As System.Reflection.PropertyInfo = ClassInfo.GetPropertyByName(Me, mItems(0))
                ' Any conversion failure, such as CInt or CChar on text they cannot convert, is
                ' swallowed by the empty Catch. The property keeps its old value and the loop
                ' moves on to the next line.
                Try
                    If p IsNot Nothing Then

                        Dim typ As String = p.PropertyType.ToString
                        Select Case typ
                            Case GetType(clsPADS.Point).ToString
                                ' A Point needs two numeric tokens after the name: "<name> 10 20"
                                ' sets New Point(10, 20), with no units. Fewer tokens, or tokens
                                ' that are not numeric, leave the property unchanged.
                                If mItems.Length >= 3 Then
                                    If IsNumericRegional(mItems(1)) And IsNumericRegional(mItems(2)) Then
                                        p.SetValue(Me, New Point(ConvertToDouble(mItems(1)), ConvertToDouble(mItems(2))), Nothing)
                                    End If
                                End If
                            ' The first number becomes Height and the second Width, in that order.
                            Case GetType(clsPADS.TextSize).ToString
                                If mItems.Length >= 3 Then
                                    If IsNumericRegional(mItems(1)) And IsNumericRegional(mItems(2)) Then
                                        Dim txtsz As New TextSize
                                        txtsz.Height = ConvertToDouble(mItems(1))
                                        txtsz.Width = ConvertToDouble(mItems(2))
                                        p.SetValue(Me, txtsz, Nothing)
                                    End If
                                End If
                            Case GetType(Double).ToString
                                If mItems.Length >= 2 Then
                                    If IsNumericRegional(mItems(1)) Then
                                        p.SetValue(Me, ConvertToDouble(mItems(1)), Nothing)
                                    End If
                                End If
                            Case GetType(Integer).ToString
                                If mItems.Length >= 2 Then
                                    If IsNumericRegional(mItems(1)) Then
                                        ' CInt rounds a fractional token to the nearest integer,
                                        ' with ties going to the even value, so "2.5" becomes 2.
                                        p.SetValue(Me, CInt(mItems(1)), Nothing)
                                    End If
                                End If
                            Case GetType(String).ToString
                                If mItems.Length >= 2 Then
                                    p.SetValue(Me, mItems(1), Nothing)
                                End If
                            Case GetType(Char).ToString
                                If mItems.Length >= 2 Then
                                    ' CChar keeps only the first character of the token.
                                    p.SetValue(Me, CChar(mItems(1)), Nothing)
                                End If
                            ' Any other property type, such as an enum, gets CInt of the first
                            ' value token. A property named LayerPair instead gets a two-element
                            ' Integer array built from the first two value tokens.
                            Case Else
                                If mItems.Length >= 2 Then
                                    If p.Name = "LayerPair" Then
                                        Dim lp(1) As Integer
                                        lp(0) = CInt(mItems(1))
                                        lp(1) = CInt(mItems(2))
                                        p.SetValue(Me, lp, Nothing)
                                    Else
                                        p.SetValue(Me, CInt(mItems(1)), Nothing)
                                    End If
                                End If
                        End Select
                    Else
                        ' OtherProps is created on first use and stores the raw line text, so
                        ' entries with no matching property are kept.
                        If OtherProps Is Nothing Then
                            OtherProps = New ArrayList
                        End If
                        OtherProps.Add(lineStr)
                    End If

                Catch ex As Exception
                End Try

            End While

            Return Me
        End Function

    End Class


    ' Seems to be ignored in PADS Layout
    Public Class TestPoints : Inherits clsPADSSection


        Public Overrides Function CreateInstance() As iPADSSection
            Return New TestPoints
        End Function

        ''' <summary>
        ''' Both the control statement and its description are empty strings.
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


        ''' <summary>
        ''' Reads nothing from the stream and returns a fresh instance rather than Me, so the stream
        ''' position is left unchanged.
        ''' </summary>
        Public Overrides Function FromStream(ByVal IOStr As IO.StreamReader) As iPADSSection
            '*TEST POINTS*                                                                    TEST_POINTS
            'H 16         XPHIGH      CT 56         CPTEST
            Return New TestPoints
        End Function

    End Class


    Partial Public Class CoOrdinateData

        ''' <summary>
        ''' Cached diameter. Zero means it is not set, and Diameter then derives a value from the
        ''' corner points instead.
        ''' </summary>
        Protected mDiameter As Double = 0
        Public ArcDir As String

#Region " Core Properties "

        Private mUnits As UnitsEnum
        Public Property Units() As UnitsEnum
            Get
                Return mUnits
            End Get
            Set(ByVal Value As UnitsEnum)
                mUnits = Value
            End Set
        End Property

        Private mX As Double
        Public Property X() As Double
            Get
                Return mX
            End Get
            Set(ByVal Value As Double)
                mX = Value
            End Set
        End Property

        Private mY As Double
        Public Property Y() As Double
            Get
                Return mY
            End Get
            Set(ByVal Value As Double)
                mY = Value
            End Set
        End Property

#End Region

#Region " Arc Variables "

        Private mab As Double
        ''' <summary>
        ''' Stored exactly as given. The six-argument constructor converts it to degrees first,
        ''' while ToStream writes it unconverted, cast to Integer, for copper arcs without corners.
        ''' </summary>
        Public Property StartAngle() As Double
            Get
                Return mab
            End Get
            Set(ByVal Value As Double)
                mab = Value
            End Set
        End Property

        Private maa As Double
        ''' <summary>
        ''' ToStream treats zero as a plain point and writes any other value cast to Integer.
        ''' </summary>
        Public Property IncludeAngle() As Double
            Get
                Return maa
            End Get
            Set(ByVal Value As Double)
                maa = Value
            End Set
        End Property

#End Region


#Region " Other Properties, If Used, For Subclasses """

        Private mPt1 As Point
        ''' <summary>
        ''' LowerLeftPt and UpperRightPt are opposite corners; GetCentre and Centre take their
        ''' midpoint as the arc centre. Either corner may be Nothing for coordinates without an arc.
        ''' </summary>
        Public Property LowerLeftPt() As Point
            Get
                Return mPt1
            End Get
            Set(ByVal Value As Point)
                mPt1 = Value
            End Set
        End Property

        Private mPt2 As Point
        Public Property UpperRightPt() As Point
            Get
                Return mPt2
            End Get
            Set(ByVal Value As Point)
                mPt2 = Value
            End Set
        End Property


        Private mPt3 As Point
        Public Property CentreLeftPt() As Point
            Get
                Return mPt3
            End Get
            Set(ByVal Value As Point)
                mPt3 = Value
            End Set
        End Property

        Private mPt4 As Point
        Public Property CentreRightPt() As Point
            Get
                Return mPt4
            End Get
            Set(ByVal Value As Point)
                mPt4 = Value
            End Set
        End Property

        Private mStartPt As Point
        Public Property StartPoint() As Point
            Get
                Return mStartPt
            End Get
            Set(ByVal Value As Point)
                mStartPt = Value
            End Set
        End Property
#End Region

#Region " Automatic Calcs """


        ''' <summary>
        ''' Sets the cached diameter to twice the distance from ctrPt to this point. For example,
        ''' centre (0, 0) and point (3, 4) give 10. The cached value then takes priority in
        ''' Diameter.
        ''' </summary>
        Public Sub SetDiameterFromCentre(ByVal ctrPt As Point)
            mDiameter = Math.Sqrt(Math.Pow((ctrPt.X - Me.X), 2) + Math.Pow((ctrPt.Y - Me.Y), 2)) * 2
        End Sub

        ''' <summary>
        ''' Returns the cached value when it is nonzero. Otherwise it returns the X span of the two
        ''' corners, or the Y span when both corners have X = 0. For example, corners (-5, -5) and
        ''' (5, 5) give 10.
        ''' </summary>
        Public ReadOnly Property Diameter() As Double
            Get
                ' Set to force getter to return the new value
                If mDiameter <> 0 Then
                    Return mDiameter
                End If

                Dim d As Double
                If mPt1 Is Nothing Or mPt2 Is Nothing Then
                    ' this can happen when shapes are defined from steps, where lt rt are not defined
                    d = 0
                ElseIf mPt2.X = 0 And mPt1.X = 0 Then
                    If mPt2.Y > mPt1.Y Then
                        d = mPt2.Y - mPt1.Y
                    Else
                        d = mPt1.Y - mPt2.Y
                    End If
                ElseIf mPt2.X > mPt1.X Then
                    d = mPt2.X - mPt1.X
                Else
                    d = mPt1.X - mPt2.X
                End If
                Return d
            End Get
        End Property

        ''' <summary>
        ''' Midpoint of the two corners, with no units. A Nothing corner raises an exception inside
        ''' the Try and the property returns Nothing; GetCentre does not catch that exception.
        ''' </summary>
        Public ReadOnly Property Centre() As Point
            Get
                Dim res As Point = New Point()
                Try
                    res.X = (mPt1.X + mPt2.X) / 2
                    res.Y = (mPt1.Y + mPt2.Y) / 2
                Catch ex As Exception
                    Return Nothing
                End Try

                Return res
            End Get

        End Property

#End Region

        ''' <summary>
        ''' Runs the size check only when IncludeAngle is positive; otherwise both distances stay 0
        ''' and the result is True. It compares the corner-to-corner distance of the arc with the
        ''' distance between the two clsPADS.BoardExtremes points, both in metric units. A False
        ''' result also records a warning through clsPADS.AddException.
        ''' </summary>
        Private Function CheckExtremes() As Boolean
            Dim res As Boolean
            Dim arcDiam As Double
            Dim boardDiam As Double
            If IncludeAngle > 0 Then
                ' A missing corner or board extreme is swallowed, and any distance not yet
                ' computed stays 0. So a failed board distance after a nonzero arc distance gives
                ' False.
                Try
                    arcDiam = Me.LowerLeftPt.ConvertUnits(UnitsEnum.Metric).GetDistance(Me.UpperRightPt.ConvertUnits(UnitsEnum.Metric))
                    boardDiam = clsPADS.BoardExtremes(0).ConvertUnits(UnitsEnum.Metric).GetDistance(clsPADS.BoardExtremes(1).ConvertUnits(UnitsEnum.Metric))
                Catch ex As Exception

                End Try
            End If
            res = boardDiam >= arcDiam
            If Not res Then
                clsPADS.AddException(New PADSParseException(New Exception(), PADSParseException.PADSExceptionTypeEnum.ArcDiameterOutOfRange, PADSParseException.PADSExceptionLevelEnum.padsWarning, "Arc diameter out of range on board outline. Tessellated to lines.", _
                                ObjectIDs.Board, "Board", ""))
            End If
            Return res

        End Function

        ''' <summary>
        ''' Writes the coordinate as "X Y", rounded to clsPADS.DecimalPlaces, and adds 1 to
        ''' noTesselationCoords for each point line written so callers can count them. A zero
        ''' IncludeAngle gives just that line. Otherwise the arc is either tessellated into extra
        ''' point lines or written as one line with its angles, plus the corners when it is not
        ''' copper.
        ''' </summary>
        Public Overridable Sub ToStream(ByVal IOStr As IO.StreamWriter, Optional ByVal Tesselate As Boolean = False, Optional ByVal TesselationAccuracy As Double = 0.1, Optional ByRef noTesselationCoords As Integer = 0, Optional ByVal IsCopper As Boolean = False)
            Dim mText As String = Math.Round(Me.X, clsPADS.DecimalPlaces).ToString & " " & Math.Round(Me.Y, clsPADS.DecimalPlaces).ToString
            noTesselationCoords += 1
            If Me.IncludeAngle <> 0 Then
                ' check for correct arcs
                If Me.IncludeAngle <> 3600 And (Tesselate Or Not CheckExtremes()) Then
                    ' Reached when IncludeAngle is not 3600 and either Tesselate is set or
                    ' CheckExtremes returns False. VB's And and Or evaluate both operands, so
                    ' CheckExtremes runs, and may record its warning, for every nonzero
                    ' IncludeAngle. The arc's own point is written first, then each tessellated
                    ' point on its own line. If Tesselate returns Nothing, only the first line is
                    ' written.
                    IOStr.WriteLine(mText)
                    Dim pts() As Point = Me.Tesselate(TesselationAccuracy)
                    If Not pts Is Nothing Then
                        For Each pt As Point In pts
                            IOStr.WriteLine(pt.ToString)
                            noTesselationCoords += 1
                        Next
                        Exit Sub
                    End If
                Else
                    Try
                        ' Copper arcs carry only the two angles. When there are no corners, the
                        ' start angle comes straight from StartAngle; otherwise GetStartAngle2
                        ' recomputes it from the geometry and it is converted from degrees to
                        ' tenths. CType to Integer rounds to the nearest whole number.
                        If IsCopper Then

                            If Me.LowerLeftPt Is Nothing Then
                                mText &= " " & CType(Me.StartAngle, Integer).ToString & " " & CType(Me.IncludeAngle, Integer).ToString
                            Else
                                mText &= " " & CType(ConvertAngularUnits(Me.GetStartAngle2, AngularUnitsEnum.Degs, AngularUnitsEnum.TenthsDegs), Integer).ToString & " " & CType(Me.IncludeAngle, Integer).ToString
                            End If
                        Else

                            ' Non-copper arcs always recompute the start angle and append both
                            ' corner points. A Nothing corner throws, the Catch shows a message
                            ' box and no line is written, although noTesselationCoords has already
                            ' been incremented.
                            mText &= " " & CType(ConvertAngularUnits(Me.GetStartAngle2, AngularUnitsEnum.Degs, AngularUnitsEnum.TenthsDegs), Integer).ToString & " " & CType(Me.IncludeAngle, Integer).ToString _
                                & " " & Me.LowerLeftPt.ToString & " " & Me.UpperRightPt.ToString
                        End If
                        IOStr.WriteLine(mText)
                    Catch ex As Exception
                        MsgBox(ex.ToString)
                    End Try
                End If
            Else
                IOStr.WriteLine(mText)
            End If

        End Sub

        ''' <summary>
        ''' Builds a coordinate with the given units and fills it from the next line through
        ''' FromString.
        ''' </summary>
        Public Shared Function FromStream(ByVal IOStr As IO.StreamReader, Optional ByVal Units As UnitsEnum = UnitsEnum.Inches) As CoOrdinateData

            'NOTE: assumes it has already consumed the declaration statement
            Dim cd = New CoOrdinateData With {.Units = Units}

            cd.FromString(ReadLineFromStream(IOStr, False))

            Return cd

        End Function

        Public Sub New()

        End Sub
        ''' <summary>
        ''' Converts both angles from angularUnits to degrees before storing them, so after this
        ''' constructor StartAngle and IncludeAngle hold degrees.
        ''' </summary>
        Public Sub New(ByVal x As Double, ByVal y As Double, ByVal startAngle As Double, ByVal includeAngle As Double, ByVal units As UnitsEnum, ByVal angularUnits As AngularUnitsEnum)
            Me.New(x, y, units)
            Me.StartAngle = ConvertAngularUnits(startAngle, angularUnits, AngularUnitsEnum.Degs)
            Me.IncludeAngle = ConvertAngularUnits(includeAngle, angularUnits, AngularUnitsEnum.Degs)
        End Sub
        Public Sub New(ByVal x As Double, ByVal y As Double, ByVal units As UnitsEnum)
            Me.X = x
            Me.Y = y
            Me.Units = units
        End Sub

        ''' <summary>
        ''' Midpoint of the corner points, carrying this coordinate's units. Throws if either corner
        ''' is Nothing.
        ''' </summary>
        Public Function GetCentre() As Point
            Return New Point(Me.LowerLeftPt.X + (Me.UpperRightPt.X - Me.LowerLeftPt.X) / 2, _
                             Me.LowerLeftPt.Y + (Me.UpperRightPt.Y - Me.LowerLeftPt.Y) / 2, _
                             Me.Units)
        End Function

        ''' <summary>
        ''' Returns the start point's angle about the corner centre, measured clockwise from the
        ''' leftward direction. For example, with centre (0, 0) and a GetDiameter of 20: (-10, 0)
        ''' gives 0, (0, 10) gives 90, (7.07, 7.07) gives about 135, (10, 0) gives 180 and (0, -10)
        ''' gives 270. Asin yields -90 to 90, and GetQuadrant with GetTotalAngle places that value
        ''' in its quadrant. A zero IncludeAngle returns 0.
        ''' </summary>
        Public Function GetStartAngle2() As Double
            Dim ptStart As New Point(Me.X, Me.Y)
            If Me.IncludeAngle = 0 Then
                Return 0
            End If
            Try
                Dim radius As Double = Me.GetDiameter / 2
                Dim ctrPt As Point = Me.GetCentre
                Dim quadrant = GetQuadrant(ctrPt, ptStart)
                ' Sine of the start point's angle about the centre. At or beyond ±1 Asin is not
                ' called and ±90, the angle Asin gives there, is passed to GetTotalAngle instead.
                ' After an exception the function returns Double's default, 0.
                Dim temp As Double = (ptStart.Y - ctrPt.Y) / radius
                If Math.Abs(temp) >= 1 Then
                    Return GetTotalAngle(Math.Sign(temp) * 90, quadrant)
                Else
                    Dim angle As Double = Math.Asin(temp) / Math.PI * 180
                    angle = GetTotalAngle(angle, quadrant)
                    Return angle
                End If
            Catch ex As Exception
                MsgBox(ex.ToString)
            End Try
        End Function

        ''' <summary>
        ''' Bearing of startPt as seen from centrePt, clockwise from +Y, returned in tenths of a
        ''' degree. Offsets (0, 1) give 0, (1, 0) give 90, (0, -1) give 180 and (-1, 0) give 270.
        ''' Coincident points fall into the 270 case.
        ''' </summary>
        Public Shared Function GetAbsAngle(ByVal startPt As Point, ByVal centrePt As Point) As Double


            Dim deltaY As Double = startPt.Y - centrePt.Y
            Dim deltaX As Double = startPt.X - centrePt.X
            Dim angle As Double
            Dim h As Double
            Dim sinA As Double


            '' Handle special cases 0 and 90,180,270
            If deltaY = 0 Then
                If deltaX > 0 Then
                    angle = 90
                Else
                    angle = 270
                End If
            ElseIf deltaX = 0 Then
                If deltaY > 0 Then
                    angle = 0
                Else
                    angle = 180
                End If
            Else

                ' Atan(s / Sqrt(1 - s²)) equals Asin(s); the result is rounded to 2 decimal places
                ' in degrees. Offsets (1, 1) give 45, (1, -1) give 135, (-1, -1) give 225 and (-1,
                ' 1) give 315.
                h = Math.Sqrt(deltaY * deltaY + deltaX * deltaX)
                If h <> 0 Then

                    ' Calculate the sin between 0 and 180
                    sinA = deltaX / h
                    If sinA >= 1 Then
                        angle = 90
                    ElseIf sinA = -1 Then
                        angle = -90
                    Else
                        angle = Atan(sinA / Sqrt(-sinA * sinA + 1))
                        angle = Math.Round(angle / PI * 180, 2)
                    End If

                    ' Add for left hand quadrant points
                    If deltaX > 0 Then
                        If deltaY > 0 Then
                            angle = angle
                        Else
                            angle = 180 - angle
                        End If
                    Else
                        ' Add and subtract for left half and RHS
                        If deltaY > 0 Then
                            angle = 360 + angle
                        Else
                            angle = 180 - angle
                        End If
                    End If

                    If angle = 360 Then angle = 0
                Else
                    angle = 0
                End If

            End If

            Return ConvertAngularUnits(angle, AngularUnitsEnum.Degs, AngularUnitsEnum.TenthsDegs)

        End Function

        ''' <summary>
        ''' Takes Asin of the vertical offset from GetCentre, then adds 90, 180 or 270 according to
        ''' the signs of the offsets. For example, offset (0, 1) gives 0, (1, 0) gives 90 and (-1,
        ''' 0) gives 180, before conversion to tenths of a degree. A start point at the centre gives
        ''' 0.
        ''' </summary>
        Public Function GetStartAngle() As Double

            Dim centrePt As Point = Me.GetCentre
            Dim deltaY As Double = Me.Y - centrePt.Y
            Dim deltaX As Double = Me.X - centrePt.X
            Dim angle As Double
            Dim h As Double
            Dim sinA As Double


            '' Handle special cases 0 and 90,180,270

            h = Math.Sqrt(deltaY * deltaY + deltaX * deltaX)
            If h <> 0 Then

                ' Calculate the sin between 0 and 180
                sinA = deltaY / h
                If sinA >= 1 Then
                    angle = 90
                ElseIf sinA = -1 Then
                    angle = -90
                Else
                    angle = Atan(sinA / Sqrt(-sinA * sinA + 1))
                    angle = Math.Round(angle / PI * 180, 2)
                End If

                ' Add for left hand quadrant points
                If deltaX > 0 Then
                    If deltaY > 0 Then
                        angle = angle
                    Else
                        angle = 90 + angle
                    End If
                Else
                    ' Add and subtract for left half and RHS
                    If deltaY > 0 Then
                        angle = 270 + angle
                    Else
                        angle = 180 + angle
                    End If
                End If

                If angle = 360 Then angle = 0
            Else
                angle = 0
            End If

            Return ConvertAngularUnits(angle, AngularUnitsEnum.Degs, AngularUnitsEnum.TenthsDegs)

        End Function
        ''' <summary>
        ''' Folds an angle in degrees into the range -90 to 90. Values above 360 are reduced, and a
        ''' negative value has one 360 added. Then 120 becomes 60 and 300 becomes -60.
        ''' </summary>
        Private Function AngleToAbsAngle(ByVal Angle As Double) As Double


            Do While Angle > 360
                Angle -= 360
            Loop
            If Angle < 0 Then
                Angle += 360
            End If
            If Angle <= 90 And Angle >= -90 Then
                Return Angle
            ElseIf Angle > 90 And Angle <= 270 Then
                Return 180 - Angle
            ElseIf Angle > 270 And Angle <= 360 Then
                Return Angle - 360
            Else
                Return Angle

            End If


        End Function
        ''' <summary>
        ''' Calculate the abs angle of two points, given that they form a straight line
        ''' good enough to allow setup of simple slot pads
        ''' </summary>
        Public Function GetAbsAngle(ByVal otherCoord As CoOrdinateData, Optional ByVal units As AngularUnitsEnum = AngularUnitsEnum.Degs) As Double
            ' dY holds the X difference and dX the Y difference, so the result is the bearing of
            ' this point as seen from otherCoord, clockwise from +Y. For example, this (1, 2) seen
            ' from (0, 0) gives Atan(2) ≈ 63.43, and 90 - 63.43 = 26.57 degrees. Identical points
            ' give 180.
            Dim dY As Double = Me.X - otherCoord.X
            Dim dX As Double = Me.Y - otherCoord.Y
            If dY = 0 Then
                If dX > 0 Then
                    Return ConvertAngularUnits(0, AngularUnitsEnum.Degs, units)
                Else
                    Return ConvertAngularUnits(180, AngularUnitsEnum.Degs, units)
                End If
            End If
            If dX = 0 Then
                If dY > 0 Then
                    Return ConvertAngularUnits(90, AngularUnitsEnum.Degs, units)
                Else
                    Return ConvertAngularUnits(270, AngularUnitsEnum.Degs, units)
                End If
            End If
            Dim tanA As Double = Math.Abs(ConvertAngularUnits(Math.Atan(dX / dY), AngularUnitsEnum.Rads, AngularUnitsEnum.Degs))
            If dY > 0 Then
                If dX > 0 Then
                    tanA = 90 - tanA
                Else
                    tanA = 90 + tanA
                End If
            Else
                If dX > 0 Then
                    tanA = 270 + tanA
                Else
                    tanA = 270 - tanA
                End If
            End If
            If tanA = 360 Then tanA = 0

            Return ConvertAngularUnits(tanA, AngularUnitsEnum.Degs, units)

        End Function

        ''' <summary>
        ''' Uses the same Asin of the vertical offset from GetCentre as GetStartAngle, but points
        ''' right of the centre map to 180 minus that angle. Offset (1, 0) gives 180, (1, 1) gives
        ''' 135, (0, 1) gives 90 and (-1, 1) gives 45, before conversion to tenths.
        ''' </summary>
        Public Function GetAbsAngle() As Double

            Dim centrePt As Point = Me.GetCentre
            Dim deltaY As Double = Me.Y - centrePt.Y
            Dim deltaX As Double = Me.X - centrePt.X
            Dim angle As Double
            Dim h As Double
            Dim sinA As Double


            '' Handle special cases 0 and 90,180,270

            h = Math.Sqrt(deltaY * deltaY + deltaX * deltaX)
            If h <> 0 Then

                ' Calculate the sin between 0 and 180
                sinA = deltaY / h
                If sinA >= 1 Then
                    angle = 90
                ElseIf sinA = -1 Then
                    angle = -90
                Else
                    angle = Atan(sinA / Sqrt(-sinA * sinA + 1))
                    angle = Math.Round(angle / PI * 180, 2)
                End If

                ' Add for left hand quadrant points
                If deltaX > 0 Then
                    If deltaY > 0 Then
                        angle = 180 - angle
                    Else
                        angle = 180 - angle
                    End If
                Else
                    ' Add and subtract for left half and RHS
                    If deltaY > 0 Then
                        angle = angle
                    Else
                        angle -= 360
                    End If
                End If

                If angle = 360 Then angle = 0
            Else
                angle = 0
            End If

            Return ConvertAngularUnits(angle, AngularUnitsEnum.Degs, AngularUnitsEnum.TenthsDegs)

        End Function


#Region " GetQuadrant Functions "

        ''' <summary>
        ''' Offsets are rounded to DecimalPlaces and made absolute. If both exceed Tolerance, the
        ''' point is clear of both axes and Quadrant is returned unchanged. Otherwise the neighbour
        ''' across the nearer axis is returned: TopLeft with offset (5, 0.01) and Tolerance 0.1
        ''' becomes BottomLeft. A tie goes across the vertical axis.
        ''' </summary>
        Private Function GetOtherQuadrant(ByVal ctrPoint As Point, ByVal refPoint As Point, ByVal Quadrant As QuadrantEnum, ByVal Tolerance As Double) As QuadrantEnum

            ' Get the relative coordinates of the point to be rotated

            Dim dBasePnt As Point = refPoint - ctrPoint
            dBasePnt.X = Math.Abs(Math.Round(dBasePnt.X, DecimalPlaces))
            dBasePnt.Y = Math.Abs(Math.Round(dBasePnt.Y, DecimalPlaces))
            If dBasePnt.X > Tolerance And dBasePnt.Y > Tolerance Then
                Return Quadrant ' eliminate unnecessary processing

            ElseIf Quadrant = QuadrantEnum.TopLeft And dBasePnt.Y < dBasePnt.X Then
                Return QuadrantEnum.BottomLeft
            ElseIf Quadrant = QuadrantEnum.TopLeft Then
                Return QuadrantEnum.TopRight
            ElseIf Quadrant = QuadrantEnum.TopRight And dBasePnt.Y < dBasePnt.X Then
                Return QuadrantEnum.BottomRight
            ElseIf Quadrant = QuadrantEnum.TopRight Then
                Return QuadrantEnum.TopLeft
            ElseIf Quadrant = QuadrantEnum.BottomLeft And dBasePnt.Y < dBasePnt.X Then
                Return QuadrantEnum.TopLeft
            ElseIf Quadrant = QuadrantEnum.BottomLeft Then
                Return QuadrantEnum.BottomRight
            ElseIf Quadrant = QuadrantEnum.BottomRight And dBasePnt.Y < dBasePnt.X Then
                Return QuadrantEnum.TopRight
            Else
                Return QuadrantEnum.BottomLeft
            End If

        End Function

        ''' <summary>
        ''' With angle 0, the quadrant follows the signs of the rounded offset, and points on an
        ''' axis are resolved by the order of the tests. The centre itself, the -X axis and the +Y
        ''' axis are TopLeft; the +X axis is TopRight; the -Y axis is BottomLeft. A negative or
        ''' positive angle only chooses left or right within the bottom or top half.
        ''' </summary>
        Private Function GetQuadrant(ByVal ctrPoint As Point, ByVal refPoint As Point, Optional ByVal angle As Double = 0) As QuadrantEnum

            ' Get the relative coordinates of the point to be rotated

            Dim dBasePnt As Point = refPoint - ctrPoint
            dBasePnt.X = Math.Round(dBasePnt.X, DecimalPlaces) : dBasePnt.Y = Math.Round(dBasePnt.Y, DecimalPlaces)
            If angle = 0 Then
                If dBasePnt.X <= 0 And dBasePnt.Y >= 0 Then
                    Return QuadrantEnum.TopLeft
                ElseIf dBasePnt.X >= 0 And dBasePnt.Y >= 0 Then
                    Return QuadrantEnum.TopRight
                ElseIf dBasePnt.X > 0 And dBasePnt.Y < 0 Then
                    Return QuadrantEnum.BottomRight
                Else
                    Return QuadrantEnum.BottomLeft
                End If
            ElseIf angle < 0 Then
                If dBasePnt.X <= 0 Then
                    Return QuadrantEnum.BottomLeft
                Else
                    Return QuadrantEnum.BottomRight
                End If
            Else
                If dBasePnt.X <= 0 Then
                    Return QuadrantEnum.TopLeft
                Else
                    Return QuadrantEnum.TopRight
                End If
            End If

        End Function

        ''' <summary>
        ''' Turns an Asin angle in -90 to 90 into a 0 to 360 angle for the quadrant. TopLeft keeps
        ''' it, TopRight and BottomRight use 180 minus it, and BottomLeft adds 360, so -45 in
        ''' BottomLeft becomes 315. Any other quadrant value returns 0.
        ''' </summary>
        Private Function GetTotalAngle(ByVal Angle As Double, ByVal Quadrant As QuadrantEnum) As Double

            Select Case Quadrant
                Case QuadrantEnum.TopLeft
                    Return Angle
                Case QuadrantEnum.TopRight
                    Return 180 - Angle
                Case QuadrantEnum.BottomRight
                    Return 180 - Angle
                Case QuadrantEnum.BottomLeft
                    Return Angle + 360
            End Select

        End Function

        ''' <summary>
        ''' Brings the angle into 0 to 360, then splits at 90, 180 and 270. For example, 200 gives
        ''' BottomRight, and 450 becomes 90, which gives TopLeft. A value exactly on a boundary
        ''' belongs to the lower quadrant.
        ''' </summary>
        Private Function GetQuadrant(ByVal angle As Double) As QuadrantEnum

            ' Convert angle to compass bearing
            Do While angle > 360
                angle -= 360
            Loop
            If angle < 0 Then
                angle += 360
            End If
            ' Locate quadrant
            Select Case angle
                Case Is <= 90
                    Return QuadrantEnum.TopLeft
                Case Is <= 180
                    Return QuadrantEnum.TopRight
                Case Is <= 270
                    Return QuadrantEnum.BottomRight
                Case Else
                    Return QuadrantEnum.BottomLeft
            End Select

        End Function

        ''' <summary>
        ''' Returns the quadrant across an edge when the normalised angle lies within tolerance of
        ''' one of the given quadrant's two edges. For example, TopLeft at 89.95 with tolerance 0.1
        ''' gives TopRight. If no edge is near, the function ends without a Return and gives the
        ''' enum's zero value.
        ''' </summary>
        Private Function GetOtherQuadrant(ByVal angle As Double, ByVal Quadrant As QuadrantEnum, ByVal tolerance As Double) As QuadrantEnum

            ' Convert angle to compass bearing
            Do While angle > 360
                angle -= 360
            Loop
            If angle < 0 Then
                angle += 360
            End If
            If Quadrant = QuadrantEnum.TopLeft Then
                If Math.Abs(angle - 90) <= tolerance Then Return QuadrantEnum.TopRight
                If Math.Abs(angle) <= tolerance Then Return QuadrantEnum.BottomLeft
            End If
            If Quadrant = QuadrantEnum.TopRight Then
                If Math.Abs(angle - 90) <= tolerance Then Return QuadrantEnum.TopLeft
                If Math.Abs(angle - 180) <= tolerance Then Return QuadrantEnum.BottomRight
            End If
            If Quadrant = QuadrantEnum.BottomRight Then
                If Math.Abs(angle - 180) <= tolerance Then Return QuadrantEnum.TopRight
                If Math.Abs(angle - 270) <= tolerance Then Return QuadrantEnum.BottomLeft
            End If
            If Quadrant = QuadrantEnum.BottomLeft Then
                If Math.Abs(angle - 270) <= tolerance Then Return QuadrantEnum.BottomRight
                If Math.Abs(angle - 360) <= tolerance Then Return QuadrantEnum.TopLeft
            End If

        End Function
#End Region

        ''' <summary>
        ''' Uses only the magnitudes of radius·sin and radius·cos of Angle (in degrees); quadrant
        ''' alone sets their signs. For example, centre (0, 0), 30 degrees and radius 10 give about
        ''' (8.66, 5) for TopRight and (-8.66, -5) for BottomLeft. The result has no units.
        ''' </summary>
        Private Function GetPointFromAngleAndRadius(ByVal centrePt As Point, ByVal Angle As Double, ByVal radius As Double, ByVal quadrant As QuadrantEnum) As Point
            Dim ysin As Double
            Dim xcos As Double
            Dim res As New Point()
            ysin = Math.Abs(radius * Math.Sin(Angle * PI / 180))
            xcos = Math.Abs(radius * Math.Cos(Angle * PI / 180))

            Select Case quadrant
                Case QuadrantEnum.TopLeft
                    res.Y = centrePt.Y + ysin
                    res.X = centrePt.X - xcos
                Case QuadrantEnum.TopRight
                    res.Y = centrePt.Y + ysin
                    res.X = centrePt.X + xcos
                Case QuadrantEnum.BottomRight
                    res.Y = centrePt.Y - ysin
                    res.X = centrePt.X + xcos
                Case QuadrantEnum.BottomLeft
                    res.Y = centrePt.Y - ysin
                    res.X = centrePt.X - xcos
            End Select
            Return res
        End Function



    End Class
#End Region

End Class
