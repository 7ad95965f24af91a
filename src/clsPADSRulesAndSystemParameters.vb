Imports cwExcel
Imports System.IO
Imports cwUDTDEF
Imports cwOPTDEF
Imports cwLanguage
Imports cwCommon
Imports System.Linq

Partial Public Class clsPADS
    Inherits clsPADSBase
    ''' <summary>
    ''' Declares no fields of its own. Its members only return the rules header strings or new Rules
    ''' objects.
    ''' </summary>
    Public Class Rules
        Inherits clsPADSSection
        ''' <summary>
        ''' Takes no arguments and sets nothing, so a new Rules holds only what clsPADSSection gives
        ''' it.
        ''' </summary>
        Sub New()
        End Sub
        ''' <summary>
        ''' Gives a fresh Rules on each call, so two callers never receive the same object.
        ''' </summary>
        Public Overrides Function CreateInstance() As iPADSSection
            Return New Rules
        End Function
        ''' <summary>
        ''' The header text that marks this section in the file.
        ''' </summary>
        Public Overrides ReadOnly Property ControlStatement As String
            Get
                Return RulesHeader
            End Get
        End Property

        ''' <summary>
        ''' Works with ControlStatement: that property returns the header and this one returns its
        ''' description. Both are read from fixed header values rather than stored in each object.
        ''' </summary>
        Public Overrides ReadOnly Property ControlStatementDescription As String
            Get
                Return RulesHeaderDescription
            End Get
        End Property


        ''' <summary>
        ''' Nothing is read from IOStr, so the stream is left where the caller put it. The result is
        ''' a new Rules, the same kind of object CreateInstance gives.
        ''' </summary>
        Public Overrides Function FromStream(IOStr As StreamReader) As iPADSSection
            Dim NewSystemParameters As New Rules
            Return NewSystemParameters
        End Function
    End Class
    Partial Public Class SystemParameters
        Inherits clsPADSSection
        ''' <summary>
        ''' Both arrays must already hold at least four elements, because this method only fills
        ''' them.
        ''' </summary>
        Public Sub InitParamArray()
            ' Index i in ParamArr pairs with index i in ParamDescArr, so a keyword and its
            ' description must be written at the same index. Adding a fifth keyword would need
            ' both arrays to hold at least five elements.
            ParamArr(0) = "UNITS"
            ParamArr(1) = "JOBNAME"
            ParamArr(2) = "ORIGIN"
            ParamArr(3) = "MAXIMUMLAYER"

            ' The UNITS description lists its numeric codes as text only; nothing in this class
            ' maps those numbers to UnitsEnum values.
            ParamDescArr(0) = "2=Inches 1=Metric 0=Mils"
            ParamDescArr(1) = ""
            ParamDescArr(2) = "User defined origin location"
            ParamDescArr(3) = "Maximum routing layer"
        End Sub
        ''' <summary>
        ''' Backing fields for the properties below. Every setter stores its value unchanged except
        ''' Units, which maps Basic to Metric. Some names differ from their property: mDispLayLevel
        ''' backs DisplayLevel, mPadFillWd backs PadFillWid, mtextSize backs TextSize and mHatchGrid
        ''' backs Hatchgrid.
        ''' </summary>
        Private mIDFShapeLay As Integer
        Private mPlnSepGap As Double
        Private mVerifyFlags As Integer
        Private mRouterFlags As Integer
        Private mFanOutLength As Double
        ''' <summary>
        ''' Point fields hold the default value of the Point type until SetDefaults or a caller
        ''' assigns them.
        ''' </summary>
        Private mFanOutGrid As Point
        Private mBotCmpHeight As Double
        Private mKPTHatchGrid As Double
        Private mCompHeight As Double
        Private mPlaneFlags As String
        Private mMitreAng As String
        Private mMitreRadii As String
        Private mDrillHole As Double
        Private mPSViaGrid As Point
        ''' <summary>
        ''' Once written through Units this field cannot hold Basic, since both SetUnits and the
        ''' Units setter store Metric in its place.
        ''' </summary>
        Private mUnits As UnitsEnum
        Private mUserGrid As Point
        Private mMaximumLayer As Integer
        Private mWorkLevel As Integer
        Private mDispLayLevel As Integer
        Private mViaMode As Char
        Private mLineWidth As Double
        Private mtextSize As TextSize
        Private mJobTime As String
        Private mDotGrid As Point
        Private mScale As Double
        Private mOrigin As Point
        Private mWindowCenter As Point
        Private mBackupTime As Integer
        Private mRealWidth As Double
        Private mAllSigOnOff As Integer
        Private mRefNameSize As Point
        Private mHighlight As Integer
        Private mJobName As String
        Private mConCol As Integer
        Private mHatchGrid As Double
        Private mTeardrop As Integer
        Private mTherLineWid As Double
        Private mPadFillWd As Double
        Private mThersMdWid As Double
        Private mMinHatArea As Integer
        Private mHatchMode As Integer
        Private mHatchDisp As Integer
        Private mMitreType As Integer
        Private mHatchRad As Double
        Private mHatchAng As Integer
        ''' <summary>
        ''' SetDefaults sets none of the ViaP fields from here to mViaPFlag. The strings stay
        ''' Nothing and the integers stay 0 until a caller assigns them.
        ''' </summary>
        Private mViaPSpacing As String
        Private mViaPShape As String
        Private mViaPToTrace As String
        Private mViaPFill As Integer
        Private mViaPShSig As String
        Private mViaPShVia As String
        Private mViaPFlag As Integer
        Private mTherFlags As Integer
        Private mDRLOverSize As Double
        Private mPlaneRad As Double
        ''' <summary>
        ''' Basic is stored as Metric, so Units never holds Basic. The Units setter applies the same
        ''' rule.
        ''' </summary>
        Private Sub SetUnits(newUnits As UnitsEnum)
            ' For example, SetUnits(UnitsEnum.Basic) ends with Metric stored, while
            ' SetUnits(UnitsEnum.Metric) or any other value is stored as given.
            If newUnits = UnitsEnum.Basic Then
                Me.Units = UnitsEnum.Metric
            Else
                Me.Units = newUnits
            End If
        End Sub
        ''' <summary>
        ''' Every length default is given as a metric value and converted into Me.Units, so SetUnits
        ''' must run first. Calling this with different units changes every converted value but
        ''' leaves the plain counts and flag words as they are.
        ''' </summary>
        Private Sub SetDefaults(Units As UnitsEnum, WindowWidth As Double, WindowHeight As Double)
            ' The parameter Units hides the property of the same name inside this method, which is
            ' why every later conversion reads Me.Units. Because of that mapping, passing Basic
            ' gives exactly the same converted defaults as passing Metric.
            SetUnits(Units)
            ' Each Point default is built in Metric and converted as a whole through
            ' Point.ConvertUnits. Single lengths further down go through the ConvertUnits
            ' function, with the source and target units given.
            UserGrid = New Point(1.27, 1.27, UnitsEnum.Metric).ConvertUnits(Me.Units)
            ' Counts and levels such as these are stored directly, with no unit conversion, so
            ' they come out the same whatever Units was passed.
            MaximumLayer = 2
            WorkLevel = 22
            DisplayLevel = 1
            ' LayerPair and FBGCol are written by index and must already hold at least two
            ' elements.
            LayerPair(0) = 1
            LayerPair(1) = 2
            ViaMode = "T"
            LineWidth = ConvertUnits(0.1778, UnitsEnum.Metric, Me.Units)
            ' TextSize wraps a Point that was converted from Metric, so both of its coordinates
            ' follow Me.Units.
            TextSize = New TextSize(New Point(3.81, 0.254, UnitsEnum.Metric).ConvertUnits(Me.Units))
            ' JobTime is text, so its default is the string "0" and not a number.
            JobTime = "0"
            DotGrid = New Point(2.54, 2.54, UnitsEnum.Metric).ConvertUnits(Me.Units)
            ' Scale is converted like a length, not kept as a plain ratio.
            Scale = ConvertUnits(5.584, UnitsEnum.Metric, Me.Units)
            Origin = New Point(0.0#, 0.0#, UnitsEnum.Metric).ConvertUnits(Me.Units)
            ' WindowWidth and WindowHeight are taken as metric values, like the literals here.
            WindowCenter = New Point(WindowWidth, WindowHeight, UnitsEnum.Metric).ConvertUnits(Me.Units)
            ' BackupTime and the other whole-number settings below are stored exactly as written,
            ' whatever the units.
            BackupTime = 20
            RealWidth = ConvertUnits(0.1999, UnitsEnum.Metric, Me.Units)
            AllSigOnOff = 1
            RefNameSize = New Point(1.50012, 0.15011, UnitsEnum.Metric).ConvertUnits(Me.Units)
            Highlight = 1
            JobName = ""
            ConCol = 1
            ' FBGCol is changed in place at indexes 0 and 1, so any other holder of the same array
            ' sees 18 and 0 as well.
            FBGCol(0) = 18
            FBGCol(1) = 0
            Hatchgrid = ConvertUnits(0.1999, UnitsEnum.Metric, Me.Units)
            ' Teardrop, TherFlags, RouterFlags and VerifyFlags are set as whole numbers. Nothing
            ' here sets single fields inside them.
            Teardrop = 2189402
            TherLineWid = ConvertUnits(0.381, UnitsEnum.Metric, Me.Units)
            PSViaGrid = New Point(1.27, 1.27, UnitsEnum.Metric).ConvertUnits(Me.Units)
            PadFillWid = ConvertUnits(0.254, UnitsEnum.Metric, Me.Units)
            ThersMdWid = ConvertUnits(0.254, UnitsEnum.Metric, Me.Units)
            MinHatArea = 0
            HatchMode = 0
            HatchDisp = 1
            DrillHole = ConvertUnits(0.1524, UnitsEnum.Metric, Me.Units)
            ' MitreRadii, MitreAng and PlaneFlags stay text and are not converted between units.
            MitreRadii = "0.5 1.0 1.5 2.0 2.5 3.0 3.5"
            MitreType = 1
            HatchRad = ConvertUnits(0.5, UnitsEnum.Metric, Me.Units)
            ' MitreAng holds seven space-separated values, the same count as the seven values in
            ' MitreRadii. Both are stored as written.
            MitreAng = "180 180 180 180 180 180 90 "
            HatchAng = 0
            TherFlags = 69713
            DRLOverSize = ConvertUnits(0.0762, UnitsEnum.Metric, Me.Units)
            ' Zero values need no conversion, since zero is the same in every unit.
            PlaneRad = 0.0#
            ' PlaneFlags is one string, two words followed by eighteen Y or N tokens, and it is
            ' stored without parsing.
            PlaneFlags = "OUTLINE ALL Y Y Y N N Y Y Y N N Y Y N Y Y N N N"
            CompHeight = 0.0#
            KPTHatchGrid = ConvertUnits(0.1999, UnitsEnum.Metric, Me.Units)
            BotCmpHeight = 0.0#
            FanOutGrid = New Point(0.10008, 0.10008, UnitsEnum.Metric).ConvertUnits(Me.Units)
            FanOutLength = ConvertUnits(6.35, UnitsEnum.Metric, Me.Units)
            RouterFlags = 83879441
            VerifyFlags = 1861
            PlnSepGap = ConvertUnits(0.1524, UnitsEnum.Metric, Me.Units)
            ' Each line here writes its own property, so once SetUnits has run, the order of the
            ' remaining assignments has no effect on the result.
            IDFShapeLay = 0
        End Sub
        Public Property IDFShapeLay() As Integer
            Get
                Return mIDFShapeLay
            End Get
            Set(ByVal value As Integer)
                mIDFShapeLay = value
            End Set
        End Property

        ''' <summary>
        ''' Holds a length in whatever Me.Units was when SetDefaults ran. Changing Units later does
        ''' not convert this value, and the same holds for every other converted length.
        ''' </summary>
        Public Property PlnSepGap() As Double
            Get
                Return mPlnSepGap
            End Get
            Set(ByVal value As Double)
                mPlnSepGap = value
            End Set
        End Property

        ''' <summary>
        ''' A whole flag word. The setter stores the integer as given and checks no individual bits.
        ''' </summary>
        Public Property VerifyFlags() As Integer
            Get
                Return mVerifyFlags
            End Get
            Set(ByVal value As Integer)
                mVerifyFlags = value
            End Set
        End Property

        Public Property RouterFlags() As Integer
            Get
                Return mRouterFlags
            End Get
            Set(ByVal value As Integer)
                mRouterFlags = value
            End Set
        End Property

        Public Property FanOutLength() As Double
            Get
                Return mFanOutLength
            End Get
            Set(ByVal value As Double)
                mFanOutLength = value
            End Set
        End Property

        ''' <summary>
        ''' Converted once in SetDefaults. Setting Units afterwards leaves the stored Point as it
        ''' was, as with the other Point properties.
        ''' </summary>
        Public Property FanOutGrid() As Point
            Get
                Return mFanOutGrid
            End Get
            Set(ByVal value As Point)
                mFanOutGrid = value
            End Set
        End Property

        Public Property BotCmpHeight() As Double
            Get
                Return mBotCmpHeight
            End Get
            Set(ByVal value As Double)
                mBotCmpHeight = value
            End Set
        End Property

        Public Property KPTHatchGrid() As Double
            Get
                Return mKPTHatchGrid
            End Get
            Set(ByVal value As Double)
                mKPTHatchGrid = value
            End Set
        End Property

        Public Property CompHeight() As Double
            Get
                Return mCompHeight
            End Get
            Set(ByVal value As Double)
                mCompHeight = value
            End Set
        End Property

        ''' <summary>
        ''' Kept as a single string. Nothing in this class splits it or checks its Y and N tokens.
        ''' </summary>
        Public Property PlaneFlags() As String
            Get
                Return mPlaneFlags
            End Get
            Set(ByVal value As String)
                mPlaneFlags = value
            End Set
        End Property

        Public Property MitreAng() As String
            Get
                Return mMitreAng
            End Get
            Set(ByVal value As String)
                mMitreAng = value
            End Set
        End Property

        Public Property MitreRadii() As String
            Get
                Return mMitreRadii
            End Get
            Set(ByVal value As String)
                mMitreRadii = value
            End Set
        End Property

        Public Property DrillHole() As Double
            Get
                Return mDrillHole
            End Get
            Set(ByVal value As Double)
                mDrillHole = value
            End Set
        End Property

        Public Property PSViaGrid() As Point
            Get
                Return mPSViaGrid
            End Get
            Set(ByVal value As Point)
                mPSViaGrid = value
            End Set
        End Property

        ''' <summary>
        ''' The getter returns the array itself, so changing an element through it changes this
        ''' object.
        ''' </summary>
        Public Property FBGCol() As Integer()
            Get
                Return mFBGCol
            End Get
            Set(ByVal value() As Integer)
                mFBGCol = value
            End Set
        End Property

        ''' <summary>
        ''' Read during SetDefaults, this gives the unit that every converted default was made in.
        ''' </summary>
        Public Property Units() As UnitsEnum
            Get
                Return mUnits
            End Get
            Set(ByVal value As UnitsEnum)
                ' Basic is stored as Metric here, the same rule SetUnits applies, so reading Units
                ' never gives Basic.
                If value = UnitsEnum.Basic Then
                    mUnits = UnitsEnum.Metric
                Else
                    mUnits = value
                End If
            End Set
        End Property

        Public Property UserGrid() As Point
            Get
                Return mUserGrid
            End Get
            Set(ByVal value As Point)
                mUserGrid = value
            End Set
        End Property

        ''' <summary>
        ''' SetDefaults sets this to 2. The setter places no limit on the value.
        ''' </summary>
        Public Property MaximumLayer() As Integer
            Get
                Return mMaximumLayer
            End Get
            Set(ByVal value As Integer)
                mMaximumLayer = value
            End Set
        End Property

        Public Property WorkLevel() As Integer
            Get
                Return mWorkLevel
            End Get
            Set(ByVal value As Integer)
                mWorkLevel = value
            End Set
        End Property

        Public Property DisplayLevel() As Integer
            Get
                Return mDispLayLevel
            End Get
            Set(ByVal value As Integer)
                mDispLayLevel = value
            End Set
        End Property

        ''' <summary>
        ''' Like FBGCol, the array itself is returned, not a copy.
        ''' </summary>
        Public Property LayerPair() As Integer()
            Get
                Return mLayerPair
            End Get
            Set(ByVal value() As Integer)
                mLayerPair = value
            End Set
        End Property

        ''' <summary>
        ''' A single character. SetDefaults passes "T", which VB converts to the Char T.
        ''' </summary>
        Public Property ViaMode() As Char
            Get
                Return mViaMode
            End Get
            Set(ByVal value As Char)
                mViaMode = value
            End Set
        End Property

        Public Property LineWidth() As Double
            Get
                Return mLineWidth
            End Get
            Set(ByVal value As Double)
                mLineWidth = value
            End Set
        End Property

        Public Property TextSize() As TextSize
            Get
                Return mtextSize
            End Get
            Set(ByVal value As TextSize)
                mtextSize = value
            End Set
        End Property

        Public Property JobTime() As String
            Get
                Return mJobTime
            End Get
            Set(ByVal value As String)
                mJobTime = value
            End Set
        End Property

        Public Property DotGrid() As Point
            Get
                Return mDotGrid
            End Get
            Set(ByVal value As Point)
                mDotGrid = value
            End Set
        End Property

        Public Property Scale() As Double
            Get
                Return mScale
            End Get
            Set(ByVal value As Double)
                mScale = value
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
        ''' Takes the width and height given to SetDefaults as its two coordinates, without halving
        ''' them. A width of 100 and a height of 50 give a Point of 100, 50 before conversion.
        ''' </summary>
        Public Property WindowCenter() As Point
            Get
                Return mWindowCenter
            End Get
            Set(ByVal value As Point)
                mWindowCenter = value
            End Set
        End Property

        Public Property BackupTime() As Integer
            Get
                Return mBackupTime
            End Get
            Set(ByVal value As Integer)
                mBackupTime = value
            End Set
        End Property

        Public Property RealWidth() As Double
            Get
                Return mRealWidth
            End Get
            Set(ByVal value As Double)
                mRealWidth = value
            End Set
        End Property

        Public Property AllSigOnOff() As Integer
            Get
                Return mAllSigOnOff
            End Get
            Set(ByVal value As Integer)
                mAllSigOnOff = value
            End Set
        End Property

        Public Property RefNameSize() As Point
            Get
                Return mRefNameSize
            End Get
            Set(ByVal value As Point)
                mRefNameSize = value
            End Set
        End Property

        Public Property Highlight() As Integer
            Get
                Return mHighlight
            End Get
            Set(ByVal value As Integer)
                mHighlight = value
            End Set
        End Property

        Public Property JobName() As String
            Get
                Return mJobName
            End Get
            Set(ByVal value As String)
                mJobName = value
            End Set
        End Property

        Public Property ConCol() As Integer
            Get
                Return mConCol
            End Get
            Set(ByVal value As Integer)
                mConCol = value
            End Set
        End Property

        ''' <summary>
        ''' The property is named Hatchgrid while its field is mHatchGrid. Renaming this property
        ''' changes the name GetPropertyByName resolves, while renaming the field does not.
        ''' </summary>
        Public Property Hatchgrid() As Double
            Get
                Return mHatchGrid
            End Get
            Set(ByVal value As Double)
                mHatchGrid = value
            End Set
        End Property

        Public Property Teardrop() As Integer
            Get
                Return mTeardrop
            End Get
            Set(ByVal value As Integer)
                mTeardrop = value
            End Set
        End Property

        Public Property TherLineWid() As Double
            Get
                Return mTherLineWid
            End Get
            Set(ByVal value As Double)
                mTherLineWid = value
            End Set
        End Property

        Public Property PadFillWid() As Double
            Get
                Return mPadFillWd
            End Get
            Set(ByVal value As Double)
                mPadFillWd = value
            End Set
        End Property

        Public Property ThersMdWid() As Double
            Get
                Return mThersMdWid
            End Get
            Set(ByVal value As Double)
                mThersMdWid = value
            End Set
        End Property

        Public Property MinHatArea() As Integer
            Get
                Return mMinHatArea
            End Get
            Set(ByVal value As Integer)
                mMinHatArea = value
            End Set
        End Property

        Public Property HatchMode() As Integer
            Get
                Return mHatchMode
            End Get
            Set(ByVal value As Integer)
                mHatchMode = value
            End Set
        End Property

        Public Property HatchDisp() As Integer
            Get
                Return mHatchDisp
            End Get
            Set(ByVal value As Integer)
                mHatchDisp = value
            End Set
        End Property


        ''' <summary>
        ''' SetDefaults sets this to 1. It is stored apart from MitreAng and MitreRadii, and nothing
        ''' in this class ties the three together.
        ''' </summary>
        Public Property MitreType() As Integer
            Get
                Return mMitreType
            End Get
            Set(ByVal value As Integer)
                mMitreType = value
            End Set
        End Property

        Public Property HatchRad() As Double
            Get
                Return mHatchRad
            End Get
            Set(ByVal value As Double)
                mHatchRad = value
            End Set
        End Property

        Public Property HatchAng() As Integer
            Get
                Return mHatchAng
            End Get
            Set(ByVal value As Integer)
                mHatchAng = value
            End Set
        End Property

        Public Property ViaPSpacing() As String
            Get
                Return mViaPSpacing
            End Get
            Set(ByVal value As String)
                mViaPSpacing = value
            End Set
        End Property

        Public Property ViaPShape() As String
            Get
                Return mViaPShape
            End Get
            Set(ByVal value As String)
                mViaPShape = value
            End Set
        End Property

        Public Property ViaPToTrace() As String
            Get
                Return mViaPToTrace
            End Get
            Set(ByVal value As String)
                mViaPToTrace = value
            End Set
        End Property

        Public Property ViaPFill() As Integer
            Get
                Return mViaPFill
            End Get
            Set(ByVal value As Integer)
                mViaPFill = value
            End Set
        End Property

        Public Property ViaPShSig() As String
            Get
                Return mViaPShSig
            End Get
            Set(ByVal value As String)
                mViaPShSig = value
            End Set
        End Property

        Public Property ViaPShVia() As String
            Get
                Return mViaPShVia
            End Get
            Set(ByVal value As String)
                mViaPShVia = value
            End Set
        End Property

        Public Property ViaPFlag() As Integer
            Get
                Return mViaPFlag
            End Get
            Set(ByVal value As Integer)
                mViaPFlag = value
            End Set
        End Property

        Public Property TherFlags() As Integer
            Get
                Return mTherFlags
            End Get
            Set(ByVal value As Integer)
                mTherFlags = value
            End Set
        End Property

        Public Property DRLOverSize() As Double
            Get
                Return mDRLOverSize
            End Get
            Set(ByVal value As Double)
                mDRLOverSize = value
            End Set
        End Property

        ''' <summary>
        ''' Zero after SetDefaults in every unit. Unlike HatchRad, which goes through ConvertUnits,
        ''' this default does not depend on Units.
        ''' </summary>
        Public Property PlaneRad() As Double
            Get
                Return mPlaneRad
            End Get
            Set(ByVal value As Double)
                mPlaneRad = value
            End Set
        End Property

        ''' <summary>
        ''' Stays Nothing until assigned, because nothing in this class creates it.
        ''' </summary>
        Private mOtherProps As System.Collections.ArrayList
        ''' <summary>
        ''' An untyped ArrayList, so any object can be added and readers must cast what they take
        ''' out. The setter replaces the whole list rather than merging into it.
        ''' </summary>
        Public Property OtherProps() As System.Collections.ArrayList
            Get
                Return mOtherProps
            End Get
            Set(ByVal value As ArrayList)
                mOtherProps = value
            End Set
        End Property

        ''' <summary>
        ''' CheckData looks for this text with Contains, so it decides which line is passed over as
        ''' the section header.
        ''' </summary>
        Public Overrides ReadOnly Property ControlStatement As String
            Get
                Return SystemParametersHeader
            End Get
        End Property

        Public Overrides ReadOnly Property ControlStatementDescription As String
            Get
                Return SystemParametersHeaderDescription
            End Get
        End Property

        ''' <summary>
        ''' Each call gives a distinct SystemParameters object, so two callers never share the same
        ''' instance.
        ''' </summary>
        Public Overrides Function CreateInstance() As iPADSSection
            Return New SystemParameters
        End Function
        ''' <summary>
        ''' CheckData treats any keyword that this resolves to a property as a system parameter.
        ''' Property names therefore decide which keywords the section accepts.
        ''' </summary>
        Private Function GetPropertyByName(ByVal Name As String) As PropertyInfo
            ' Passes Me, so the lookup runs against this object. A Nothing result means the name
            ' matches no property, which CheckData treats as rejection.
            Return ClassInfo.GetPropertyByName(Me, Name)
        End Function
        ''' <summary>
        ''' Accepts the next entry when its first token names a property of this class.
        ''' </summary>
        Public Overrides Function CheckData(IOStr As StreamReader) As Boolean
            ' TempData starts as Nothing, which lets the final test reject the case where no line
            ' was read.
            Dim TempStr As String = ""
            Dim TempData() As String = Nothing
            SeekNextEntry(IOStr, False, Nothing)
            ' At end of stream no line is read, TempData stays Nothing and the method falls
            ' through to False.
            If EndOfStream(IOStr) = False Then
                TempStr = ReadLineFromStream(IOStr, True)
                ' Contains, not equality, so any line holding the header text counts. The header
                ' line is then passed over, and the first entry after it is tested instead, so the
                ' header alone never passes.
                If TempStr.Contains(ControlStatement) Then
                    TempStr = ReadLineFromStream(IOStr, False)
                    SeekNextEntry(IOStr, False, Nothing)
                    TempStr = ReadLineFromStream(IOStr, True)
                End If
                ' Only TempData(0) is looked up next. A line split into three tokens has UBound 2,
                ' passes the >= 0 test, and is accepted or rejected on its first token alone.
                TempData = SplitEntries(TempStr)
            End If
            ' AndAlso skips the property lookup when the line gave no tokens.
            If TempData IsNot Nothing AndAlso UBound(TempData) >= 0 AndAlso GetPropertyByName(TempData(0)) IsNot Nothing Then
                ' The tokens after the first are neither parsed nor validated here.
                Return True
            End If
            ' Reached at end of stream, for a line that gave no tokens, and for a first token that
            ' names no property.
            Return False
        End Function
    End Class

End Class
