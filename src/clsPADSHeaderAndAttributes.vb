' Holds shared helpers and small section classes used by clsPADS to read and write its text file.
' ConvertUnits and UnitsToString handle the four unit systems, and Point and TextSize carry
' coordinates tagged with those units. PADSParseException carries the details of a failed read and
' turns them into a clsImportError. FileHeader, EndOfFile, RemarkItem, Attributes and
' AttributeEntry each follow the clsPADSSection pattern: CheckData inspects the upcoming line,
' FromStream builds an object from the stream, and ToStream writes it back. They share the clsPADS
' state HeaderUnits, DecimalPlaces and the line cursor curPos.
Imports cwOPTDEF
Imports System.IO
Imports System.Math
Imports cwUDTDEF

Partial Public Class clsPADS
    Inherits clsPADSBase


    ''' <summary>
    ''' Converts between the four unit systems with a nested case on source unit and then target
    ''' unit. The code treats UnitsInch, UnitsMils and UnitsBasic as the metric size of one inch,
    ''' one mil and one basic unit, while inches and mils convert to each other through the literal
    ''' 0.001. Results are rounded to DecimalPlaces, except that a Basic target is rounded to a
    ''' whole number.
    ''' </summary>
    Public Shared Function ConvertUnits(ByVal valIn As Double, ByVal UnitsIn As UnitsEnum, ByVal UnitsOut As UnitsEnum) As Double
        Select Case UnitsIn
            Case UnitsEnum.Inches
                Select Case UnitsOut
                    Case UnitsEnum.Inches
                        Return Round(valIn, clsPADS.DecimalPlaces)
                    Case UnitsEnum.Metric
                        Return Round(valIn * UnitsInch, clsPADS.DecimalPlaces)
                    Case UnitsEnum.Mils
                        ' Example: 0.25 inches / 0.001 gives 250 mils.
                        Return Round(valIn / 0.001, clsPADS.DecimalPlaces)
                    Case UnitsEnum.Basic
                        ' Basic results go through metric first and are rounded to zero decimals,
                        ' so fractional basic units are lost.
                        Return Round(valIn * UnitsInch / UnitsBasic, 0)
                End Select
            Case UnitsEnum.Metric
                Select Case UnitsOut
                    Case UnitsEnum.Inches
                        Return Round(valIn / UnitsInch, clsPADS.DecimalPlaces)
                    Case UnitsEnum.Metric
                        Return Round(valIn, clsPADS.DecimalPlaces)
                    Case UnitsEnum.Mils
                        Return Round(valIn / UnitsMils, clsPADS.DecimalPlaces)
                    Case UnitsEnum.Basic
                        Return Round(valIn / UnitsBasic, 0)
                End Select
            Case UnitsEnum.Mils
                Select Case UnitsOut
                    Case UnitsEnum.Inches
                        ' Example: 250 mils * 0.001 gives 0.25 inches.
                        Return Round(valIn * 0.001, clsPADS.DecimalPlaces)
                    Case UnitsEnum.Metric
                        Return Round(valIn * UnitsMils, clsPADS.DecimalPlaces)
                    Case UnitsEnum.Mils
                        Return Round(valIn, clsPADS.DecimalPlaces)
                    Case UnitsEnum.Basic
                        Return Round(valIn * UnitsMils / UnitsBasic, 0)
                End Select
            Case UnitsEnum.Basic
                Select Case UnitsOut
                    Case UnitsEnum.Inches
                        Return Round(valIn * UnitsBasic / UnitsInch, clsPADS.DecimalPlaces)
                    Case UnitsEnum.Metric
                        Return Round(valIn * UnitsBasic, clsPADS.DecimalPlaces)
                    Case UnitsEnum.Mils
                        Return Round(valIn * UnitsBasic / UnitsMils, clsPADS.DecimalPlaces)
                    Case UnitsEnum.Basic
                        Return Round(valIn, 0)
                End Select
        End Select
        ' Reached only when UnitsIn or UnitsOut is outside the four handled values, and then valIn
        ' comes back unchanged and unrounded.
        Return valIn
    End Function

    ''' <summary>
    ''' Gives the units word written in the file header, or an empty string for an unhandled value.
    ''' The FileHeader constructor parses the same four words back, ignoring case.
    ''' </summary>
    Public Shared Function UnitsToString(ByVal units As UnitsEnum) As String
        Select Case units
            Case UnitsEnum.Basic : Return "BASIC"
            Case UnitsEnum.Inches : Return "INCHES"
            Case UnitsEnum.Metric : Return "METRIC"
            Case UnitsEnum.Mils : Return "MILS"
        End Select
        Return ""
    End Function

    '
    ' Custom Exception class for PADS Importer
    ' ----------------------------------------
    ' The original exception is preserved in the OriginalException property.

    Public Class PADSParseException
        Inherits Exception

        ''' <summary>
        ''' Severity of a parse problem; ToImportError maps each of the three levels onto a
        ''' clsImportError severity.
        ''' </summary>
        Public Enum PADSExceptionLevelEnum
            padsMessage = 0
            padsWarning = 1
            padsError = 2
        End Enum

        ''' <summary>
        ''' Kind of parse problem; ToImportError turns the kind into a clsImportError error code.
        ''' </summary>
        Public Enum PADSExceptionTypeEnum
            UnexpectedEndOfFile
            HeaderNotRecognised
            LineReadError
            TextReadError
            PieceReadError
            PartTypeReadError
            PartListReadError
            PartDecalReadError
            BoardReadError
            ParametersNotPresent
            LinesNotPresent
            TextNotPresent
            PartTypesNotPresent
            PartListNotPresent
            PartDecalNotPresent
            BoardNotPresent
            LayerInfoNotPresent
            ComponentHeightNotPresent
            ReferenceDesignatorNameError
            ReferenceDesignatorNotUnique
            PartNumberNotUnique
            DecalNameNotUnique
            ArcDiameterOutOfRange
        End Enum

        Private mComponent As String
        Private mInfo As String
        Private mLevel As PADSExceptionLevelEnum
        Private mMessage As String
        ''' <summary>
        ''' The triggering exception is kept here and not passed to the base constructor, so
        ''' InnerException stays Nothing.
        ''' </summary>
        Private mOriginalException As Exception
        Private mPADSExceptionType As PADSExceptionTypeEnum
        Private mFileLineNumber As Integer

        ''' <summary>
        ''' Name of the last component before the crash 
        ''' </summary>
        Public Property ComponentName() As String
            Get
                Return mComponent
            End Get
            Set(ByVal value As String)
                mComponent = value
            End Set
        End Property

        Public Property Info() As String
            Get
                Return mInfo
            End Get
            Set(ByVal value As String)
                mInfo = value
            End Set
        End Property

        Public Sub New()
            MyBase.New()
        End Sub

        ''' <summary>
        ''' Sets every property in one call. componentName and Info default to empty strings, which
        ''' ToImportError copies into ErrorString and ErrorString2.
        ''' </summary>
        Public Sub New(ByVal ex As System.Exception, ByVal exType As PADSExceptionTypeEnum, ByVal level As PADSExceptionLevelEnum, ByVal Message As String, ByVal lineNumber As Integer, Optional ByVal componentName As String = "", Optional ByVal Info As String = "")
            MyBase.New()
            OriginalException = ex
            PADSExceptionType = exType
            Me.FileLineNumber = lineNumber
            Me.Level = level
            Me.Message = Message
            Me.ComponentName = componentName
            Me.Info = Info
        End Sub

        Public Property Level() As PADSExceptionLevelEnum
            Get
                Return mLevel
            End Get
            Set(ByVal value As PADSExceptionLevelEnum)
                mLevel = value
            End Set
        End Property

        ''' <summary>
        ''' Declared on this class, separate from Exception.Message. The base constructor gets no
        ''' text, so code that reads Message through an Exception reference sees the base default
        ''' text, not this value.
        ''' </summary>
        Public Property Message() As String
            Get
                Return mMessage
            End Get
            Set(ByVal value As String)
                mMessage = value
            End Set
        End Property

        Public Property OriginalException() As Exception
            Get
                Return mOriginalException
            End Get
            Set(ByVal value As System.Exception)
                mOriginalException = value
            End Set
        End Property

        Public Property PADSExceptionType() As PADSExceptionTypeEnum
            Get
                Return mPADSExceptionType
            End Get
            Set(ByVal value As PADSExceptionTypeEnum)
                mPADSExceptionType = value
            End Set
        End Property

        ''' <summary>
        ''' Line of the input file where the problem was found; ToImportError copies it to
        ''' ErrorLine.
        ''' </summary>
        Public Property FileLineNumber() As Integer
            Get
                Return mFileLineNumber
            End Get
            Set(ByVal value As Integer)
                mFileLineNumber = value
            End Set
        End Property

        ''' <summary>
        ''' Builds the record the importer reports. The exception type picks ErrorCode, the level
        ''' picks ErrorSeverity, and the line number, component name and Info are copied across.
        ''' OriginalException and Message are not carried into the result.
        ''' </summary>
        Public Function ToImportError() As clsImportError
            Dim ImportErr As New clsImportError

            ' Each listed type sets its own code. A type with no case here leaves ErrorCode at the
            ' value a new clsImportError starts with.
            Select Case Me.PADSExceptionType
                Case PADSExceptionTypeEnum.BoardNotPresent
                    ImportErr.ErrorCode = clsImportError.enumCodes.PADSERR_CODE_BOARDNOTPRESENT
                Case PADSExceptionTypeEnum.BoardReadError
                    ImportErr.ErrorCode = clsImportError.enumCodes.PADSERR_CODE_BOARDREADERROR
                Case PADSExceptionTypeEnum.HeaderNotRecognised
                    ImportErr.ErrorCode = clsImportError.enumCodes.PADSERR_CODE_HEADERNOTRECOGNIZED
                Case PADSExceptionTypeEnum.LayerInfoNotPresent
                    ImportErr.ErrorCode = clsImportError.enumCodes.PADSERR_CODE_LAYERINFONOTPRESENT
                Case PADSExceptionTypeEnum.LineReadError
                    ImportErr.ErrorCode = clsImportError.enumCodes.PADSERR_CODE_LINEREADERROR
                Case PADSExceptionTypeEnum.LinesNotPresent
                    ImportErr.ErrorCode = clsImportError.enumCodes.PADSERR_CODE_LINESNOTPRESENT
                Case PADSExceptionTypeEnum.ParametersNotPresent
                    ImportErr.ErrorCode = clsImportError.enumCodes.PADSERR_CODE_PARAMETERSNOTPRESENT
                Case PADSExceptionTypeEnum.PartDecalNotPresent
                    ImportErr.ErrorCode = clsImportError.enumCodes.PADSERR_CODE_PARTDECALNOTPRESENT
                Case PADSExceptionTypeEnum.PartDecalReadError
                    ImportErr.ErrorCode = clsImportError.enumCodes.PADSERR_CODE_PARTDECALREADERROR
                Case PADSExceptionTypeEnum.PartListNotPresent
                    ImportErr.ErrorCode = clsImportError.enumCodes.PADSERR_CODE_PARTLISTNOTPRESENT
                Case PADSExceptionTypeEnum.PartListReadError
                    ImportErr.ErrorCode = clsImportError.enumCodes.PADSERR_CODE_PARTLISTREADERROR
                Case PADSExceptionTypeEnum.PartTypeReadError
                    ImportErr.ErrorCode = clsImportError.enumCodes.PADSERR_CODE_PARTTYPEREADERROR
                Case PADSExceptionTypeEnum.PartTypesNotPresent
                    ImportErr.ErrorCode = clsImportError.enumCodes.PADSERR_CODE_PARTTYPESNOTPRESENT
                Case PADSExceptionTypeEnum.PieceReadError
                    ImportErr.ErrorCode = clsImportError.enumCodes.PADSERR_CODE_PIECEREADERROR
                Case PADSExceptionTypeEnum.TextNotPresent
                    ImportErr.ErrorCode = clsImportError.enumCodes.PADSERR_CODE_TEXTNOTPRESENT
                Case PADSExceptionTypeEnum.TextReadError
                    ImportErr.ErrorCode = clsImportError.enumCodes.PADSERR_CODE_TEXTREADERROR
                Case PADSExceptionTypeEnum.UnexpectedEndOfFile
                    ImportErr.ErrorCode = clsImportError.enumCodes.PADSERR_CODE_UNEXPECTEDENDOFFILE
                '2017-0505 FS#15675
                Case PADSExceptionTypeEnum.ReferenceDesignatorNameError
                    ImportErr.ErrorCode = clsImportError.enumCodes.PADSERR_CODE_COMPONENTREFERENCEDESIGNATOR_NAME_ERROR
                Case PADSExceptionTypeEnum.ReferenceDesignatorNotUnique
                    ImportErr.ErrorCode = clsImportError.enumCodes.PADSERR_CODE_COMPONENTREFERENCEDESIGNATOR_NOT_UNIQUE
                Case PADSExceptionTypeEnum.DecalNameNotUnique
                    ImportErr.ErrorCode = clsImportError.enumCodes.PADSERR_CODE_DECAL_NAME_NOT_UNIQUE
                Case PADSExceptionTypeEnum.PartNumberNotUnique
                    ImportErr.ErrorCode = clsImportError.enumCodes.PADSERR_CODE_COMPONENTPARTNUMBER_NOT_UNIQUE
                Case PADSExceptionTypeEnum.ArcDiameterOutOfRange
                    ImportErr.ErrorCode = clsImportError.enumCodes.PADSERR_ARC_FATAL_ERROR
            End Select

            ImportErr.ErrorLine = Me.FileLineNumber
            ImportErr.ErrorString = Me.ComponentName
            ImportErr.ErrorString2 = Me.Info

            Select Case Me.Level
                Case PADSExceptionLevelEnum.padsError : ImportErr.ErrorSeverity = clsImportError.enumSeverity.PADSERR_SEVERITY_ERROR
                Case PADSExceptionLevelEnum.padsMessage : ImportErr.ErrorSeverity = clsImportError.enumSeverity.PADSERR_SEVERITY_MESSAGE
                Case PADSExceptionLevelEnum.padsWarning : ImportErr.ErrorSeverity = clsImportError.enumSeverity.PADSERR_SEVERITY_WARNING
            End Select

            Return ImportErr
        End Function

    End Class

    ''' <summary>
    ''' A coordinate pair tagged with the unit system of its numbers. Only ConvertUnits reads the
    ''' tag. Subtraction, distance and rotation work on the raw numbers and convert nothing.
    ''' </summary>
    Public Class Point
        Public X As Double
        Public Y As Double
        Public Units As UnitsEnum

        ''' <summary>
        ''' Copies clsPADS.HeaderUnits as it is at construction time, so a point built before the
        ''' header units are set keeps whatever that shared value held then.
        ''' </summary>
        Public Sub New()
            Me.New(clsPADS.HeaderUnits)
        End Sub

        Public Sub New(ByVal Units As UnitsEnum)
            Me.Units = Units
        End Sub

        Public Sub New(ByVal x As Double, ByVal y As Double, ByVal Units As UnitsEnum)
            Me.New(Units)
            Me.X = x
            Me.Y = y
        End Sub

        Public Sub New(ByVal x As Double, ByVal y As Double)
            Me.New(clsPADS.HeaderUnits)
            Me.X = x
            Me.Y = y
        End Sub

        ''' <summary>
        ''' The result keeps point1's units, and point2 is not converted, so both operands should
        ''' share a unit. Example: (5,3) - (2,1) gives (3,2).
        ''' </summary>
        Public Overloads Shared Operator -(ByVal point1 As Point, ByVal point2 As Point) As Point
            Return New Point(point1.X - point2.X, point1.Y - point2.Y, point1.Units)
        End Operator

        ''' <summary>
        ''' Writes X and Y separated by one space, each rounded to DecimalPlaces.
        ''' </summary>
        Public Overrides Function ToString() As String
            Return Math.Round(Me.X, clsPADS.DecimalPlaces).ToString + " " + Math.Round(Me.Y, clsPADS.DecimalPlaces).ToString
        End Function

        ''' <summary>
        ''' Straight-line distance in the points' own numbers; the Units of both points are ignored.
        ''' Example: (0,0) to (3,4) gives 5.
        ''' </summary>
        Public Function GetDistance(ByVal pt As Point) As Double
            Return Math.Sqrt((Me.X - pt.X) ^ 2 + (Me.Y - pt.Y) ^ 2)
        End Function

        ''' <summary>
        ''' Uses the standard rotation formulas, so a positive angle turns counter-clockwise when Y
        ''' points up. The new coordinates pass through CSng, which leaves them with single
        ''' precision only, and the result takes Origin's units, not this point's.
        ''' </summary>
        Public Function Rotate(ByVal Origin As Point, ByVal RotationAngle As Double) As Point
            '  Rotate the point about Origin
            '  NB Rotation angle is in Degrees 

            If RotationAngle <> 360 And RotationAngle <> 0 Then

                '  Convert the angle to radians
                RotationAngle = RotationAngle / 180.0 * Math.PI

                '  Rotate it!
                Dim xTmp As Double = CSng((Me.X - Origin.X) * Math.Cos(RotationAngle) - _
                                                (Me.Y - Origin.Y) * Math.Sin(RotationAngle))
                ' Example: rotating (1,0) by 90 degrees about (0,0) gives an xTmp close to 0 and a
                ' yTmp of 1, so the point moves to (0,1). Only angles of exactly 0 or 360 skip
                ' this step; other whole turns such as 720 still go through it.
                Dim yTmp As Double = CSng((Me.Y - Origin.Y) * Math.Cos(RotationAngle) + _
                                                (Me.X - Origin.X) * Math.Sin(RotationAngle))

                ' Origin is added back, because the rotation was computed relative to it.
                Return New Point(xTmp + Origin.X, yTmp + Origin.Y, Origin.Units)
            Else
                '  Return the point
                Return New Point(Me.X, Me.Y, Origin.Units)
            End If
        End Function

        ''' <summary>
        ''' Converts both coordinates with the shared ConvertUnits, so each is rounded as that
        ''' method rounds. Example: a Mils point (250, 100) converted to Inches gives (0.25, 0.1),
        ''' tagged Inches.
        ''' </summary>
        Public Function ConvertUnits(ByVal UnitsOut As clsPADS.UnitsEnum) As Point
            Return New Point( _
                clsPADS.ConvertUnits(Me.X, Me.Units, UnitsOut), _
                clsPADS.ConvertUnits(Me.Y, Me.Units, UnitsOut), _
                UnitsOut)
        End Function


    End Class

    ''' <summary>
    ''' Stores text width as the X and height as the Y of an inner Point.
    ''' </summary>
    Public Class TextSize
        '  PADS Text size:
        '    w % h

        Private mSize As New Point(0, 0, UnitsEnum.Metric)

        Public Property Height() As Double
            Get
                Return Me.mSize.Y
            End Get
            Set(ByVal value As Double)
                Me.mSize.Y = value
            End Set
        End Property

        Public Property Width() As Double
            Get
                Return Me.mSize.X
            End Get
            Set(ByVal value As Double)
                Me.mSize.X = value
            End Set
        End Property

        Public Sub New()
        End Sub

        ''' <summary>
        ''' Keeps the given Point object itself, so later Width or Height changes write into that
        ''' same object, and its Units tag is kept.
        ''' </summary>
        Public Sub New(ByVal Size As Point)
            Me.mSize = Size
        End Sub

        ''' <summary>
        ''' Writes into the default point tagged Metric; the numbers are stored as given and are not
        ''' converted.
        ''' </summary>
        Public Sub New(ByVal x As Double, ByVal y As Double)
            Me.Width = x
            Me.Height = y
        End Sub

        ''' <summary>
        ''' Yields width and height separated by a space, through Point.ToString.
        ''' </summary>
        Public Overrides Function ToString() As String
            Return mSize.ToString
        End Function

    End Class

    ''' <summary>
    ''' The header line that opens the file, which ToStream writes as a leading '!', then prefix,
    ''' product, version and units joined by hyphens, then a closing '!', a space and the
    ''' description.
    ''' </summary>
    Public Class FileHeader
        Inherits clsPADSSection

        ''' <summary>
        ''' Maps each handled version value to its header text, or to an empty string for any other
        ''' value. GetEnumFromVersion is the inverse.
        ''' </summary>
        Public Shared Function GetVersionFromEnum(ByVal padsVer As PADSVersion) As String
            Select Case padsVer
                Case PADSVersion.PADSLayoutV20050 : Return "V2005.0"
                Case PADSVersion.PADSLayoutV20052 : Return "V2005.2"
                Case PADSVersion.PADSLayoutV2007 : Return "V2007.0"
                Case PADSVersion.PADSLayoutV9 : Return "V9.0"
                Case PADSVersion.PowerPCBv30 : Return "V3.0"
                Case PADSVersion.PowerPCBv35 : Return "V3.5"
                Case PADSVersion.PowerPCBv40 : Return "V4.0"
                Case PADSVersion.PowerPCBv50 : Return "V5.0"
            End Select
            Return ""
        End Function

        Public Function GetEnumFromVersion(ByVal padsVer As String) As PADSVersion
            Select Case padsVer
                Case "V2005.0" : Return PADSVersion.PADSLayoutV20050
                Case "V2005.2" : Return PADSVersion.PADSLayoutV20052
                Case "V2007.0" : Return PADSVersion.PADSLayoutV2007
                Case "V9.0" : Return PADSVersion.PADSLayoutV9
                Case "V3.0" : Return PADSVersion.PowerPCBv30
                Case "V3.5" : Return PADSVersion.PowerPCBv35
                Case "V4.0" : Return PADSVersion.PowerPCBv40
                Case "V5.0" : Return PADSVersion.PowerPCBv50
            End Select
            ' Matching is exact and case-sensitive, so any other text, including a different case
            ' or extra spacing, gives PADSUnknown.
            Return PADSVersion.PADSUnknown
        End Function

        ''' <summary>
        ''' Builds a header for writing. Product is the same fixed string whatever the version, and
        ''' an unhandled version leaves Version empty.
        ''' </summary>
        Public Shared Function FromUDT(ByVal padsVer As PADSVersion, ByVal Units As UnitsEnum) As FileHeader
            Return New FileHeader With {.Version = GetVersionFromEnum(padsVer), .Product = "POWERPCB", .Units = Units}
        End Function

        Private mProduct As String
        Private mVersion As String
        Private mUnits As UnitsEnum
        ''' <summary>
        ''' Mode and Encoding are filled from the fifth and sixth hyphen pieces on reading, but
        ''' ToStream does not write them.
        ''' </summary>
        Private mMode As String
        Private mEncoding As String

        Public Property Product() As String
            Get
                Return mProduct
            End Get
            Set(ByVal value As String)
                mProduct = value
            End Set
        End Property

        Public Property Version() As String
            Get
                Return mVersion
            End Get
            Set(ByVal value As String)
                mVersion = value
            End Set
        End Property

        Public Property Units() As UnitsEnum
            Get
                Return mUnits
            End Get
            Set(ByVal value As UnitsEnum)
                mUnits = value
            End Set
        End Property

        Public Property Mode() As String
            Get
                Return mMode
            End Get
            Set(ByVal value As String)
                mMode = value
            End Set
        End Property

        Public Property Encoding() As String
            Get
                Return mEncoding
            End Get
            Set(ByVal value As String)
                mEncoding = value
            End Set
        End Property

        Public Overrides Function CreateInstance() As iPADSSection
            Return New FileHeader
        End Function

        ''' <summary>
        ''' Moves to the next entry and reads one line. The line is accepted only if it contains
        ''' ControlStatement and splits on '-' into at least four pieces: prefix, product, version
        ''' and units. At end of stream, or when the control text is absent, attrib stays Nothing
        ''' and False is returned.
        ''' </summary>
        Public Overrides Function CheckData(ByVal IOStr As System.IO.StreamReader) As Boolean
            Dim line As String = ""
            Dim attrib() As String = Nothing

            '  Read the line that is to be checked
            SeekNextEntry(IOStr, False, Nothing)

            If Not EndOfStream(IOStr) Then
                line = ReadLineFromStream(IOStr, True)

                '  Check to see if the line is a valid FILEHEADER
                If line.Contains(Me.ControlStatement) Then
                    '  Is, get the attributes and check that there is the right number
                    attrib = line.Split("-".ToCharArray())
                End If
            End If

            '  Check the number of att/vals
            If Not attrib Is Nothing AndAlso attrib.Length >= 4 Then
                Return True
            Else
                Return False
            End If

        End Function

        '  empty FILE_HEADER Constructor
        Public Sub New()
            MyBase.New()
        End Sub

        ''' <summary>
        ''' units is matched against the four header words without regard to case. Any other text
        ''' leaves Units at its default value, and a Nothing units string makes ToUpper throw.
        ''' </summary>
        Public Sub New(ByVal product As String, ByVal version As String, ByVal units As String, ByVal mode As String, ByVal encoding As String)
            Me.Product = product
            Me.Version = version
            ' Static list that permits to decode Units specified in the header
            Select Case units.ToUpper
                Case "MILS" : Me.Units = UnitsEnum.Mils
                Case "INCHES" : Me.Units = UnitsEnum.Inches
                Case "METRIC" : Me.Units = UnitsEnum.Metric
                Case "BASIC" : Me.Units = UnitsEnum.Basic
            End Select
            Me.Mode = mode
            Me.Encoding = encoding
        End Sub

        '  Methods
        Public Overrides Sub ToStream(ByVal IOStr As System.IO.StreamWriter)
            ' Mode and Encoding are not written. When this output is read back, they come from any
            ' hyphen pieces inside the description.
            IOStr.WriteLine("!" & "PADS" & "-" & Product & "-" & Version & "-" & UnitsToString(Units) & "!" & " " & ControlStatementDescription)
        End Sub

        ''' <summary>
        ''' Returns Nothing when CheckData rejects the line. Otherwise it returns a new FileHeader
        ''' built from the line read here.
        ''' </summary>
        Public Overrides Function FromStream(ByVal IOStr As System.IO.StreamReader) As iPADSSection
            Dim attrib() As String
            Dim FileHeaderPTR As FileHeader = Nothing

            If Me.CheckData(IOStr) Then
                '  If here then line has the right number of attributes
                attrib = clsPADS.ReadLineFromStream(IOStr, False).Split("-".ToCharArray())
                ' Each piece loses any leading and trailing '!' and everything from an inner '!'
                ' onward. Example: a last piece 'MILS! some text' becomes 'MILS', and a first
                ' piece '!X' becomes 'X'.
                For i As Integer = 0 To attrib.Length - 1
                    attrib(i) = attrib(i).Trim("!".ToCharArray())
                    '  Trim anything after a !
                    If attrib(i).Contains("!") Then
                        attrib(i) = attrib(i).Substring(0, attrib(i).IndexOf("!"))
                    End If
                Next

                ' Forces exactly six pieces. Extra hyphen pieces are dropped and missing ones
                ' become Nothing, so Mode and Encoding may be Nothing. Piece 0, the prefix, is not
                ' passed on.
                ReDim Preserve attrib(5)
                FileHeaderPTR = New FileHeader(attrib(1), attrib(2), attrib(3), attrib(4), attrib(5))

            End If
            '  return the class
            Return FileHeaderPTR
        End Function

        Public Overrides ReadOnly Property ControlStatement() As String
            Get
                Return clsPADS.FileHeaderStr
            End Get
        End Property

        Public Overrides ReadOnly Property ControlStatementDescription() As String
            Get
                Return clsPADS.FileHeaderDescription

            End Get
        End Property


    End Class

    ''' <summary>
    ''' Marks the end of the file. Only its control text and description are used, and FromStream
    ''' builds nothing, returning Nothing.
    ''' </summary>
    Public Class EndOfFile
        Inherits clsPADSSection

        Public Sub New()
            MyBase.New()
        End Sub

        Public Overrides ReadOnly Property ControlStatement() As String
            Get
                Return clsPADS.EndOfFileMarker
            End Get
        End Property

        Public Overrides ReadOnly Property ControlStatementDescription() As String
            Get
                Return clsPADS.EndOfFileMarkerDescription
            End Get
        End Property

        Public Overrides Function CreateInstance() As iPADSSection
            Return New EndOfFile
        End Function

        Public Overrides Function FromStream(ByVal IOStr As System.IO.StreamReader) As iPADSSection
            Return Nothing
        End Function

    End Class

    ''' <summary>
    ''' Stands for a remark line. It has no description, and FromStream returns Nothing, so reading
    ''' a remark yields no object.
    ''' </summary>
    Public Class RemarkItem
        Inherits clsPADSSection

        Public Sub New()
            MyBase.New()
        End Sub

        Public Overrides ReadOnly Property ControlStatement() As String
            Get
                Return clsPADS.RemarkHeader
            End Get
        End Property

        Public Overrides ReadOnly Property ControlStatementDescription() As String
            Get
                Return ""
            End Get
        End Property


        Public Overrides Function CreateInstance() As iPADSSection
            Return New RemarkItem
        End Function

        Public Overrides Function FromStream(ByVal IOStr As System.IO.StreamReader) As iPADSSection
            Return Nothing
        End Function

    End Class

    '  Attributes of a Part
    '  ====================
    '  Nos descriptors of entries
    '  Atts up to nos attribitues
    '  Coordinate - dont need
    Public Class Attributes
        Inherits clsPADSSection

        Public Sub New()
            MyBase.New()

        End Sub

        ''' <summary>
        ''' mNoAttEntries counts the used slots of mAttEntries. AddEntry keeps the two in step,
        ''' while the public setters can change either one alone.
        ''' </summary>
        Private mNoAttEntries As Integer
        Private mAttEntries() As AttributeEntry

        Public Property NoAttEntries() As Integer
            Get
                Return mNoAttEntries
            End Get
            Set(ByVal value As Integer)
                mNoAttEntries = value
            End Set
        End Property

        Public Property AttEntries() As AttributeEntry()
            Get
                Return mAttEntries
            End Get
            Set(ByVal value As AttributeEntry())
                mAttEntries = value
            End Set
        End Property

        ''' <summary>
        ''' Grows the array by one and stores the entry at the old count. Example: with NoAttEntries
        ''' at 2, the array is resized to indexes 0 to 2, the entry goes into slot 2 and the count
        ''' becomes 3.
        ''' </summary>
        Public Sub AddEntry(ByVal AttEntry As AttributeEntry)
            ReDim Preserve AttEntries(NoAttEntries)

            AttEntries(NoAttEntries) = AttEntry
            '  Increment the counter
            NoAttEntries += 1

        End Sub

        '  Methods
        Public Overrides Sub ToStream(ByVal IOStr As System.IO.StreamWriter)

            Dim AttEntry As AttributeEntry

            ' This method writes only the braced block, not the control line. When AttEntries is
            ' Nothing it still writes an empty '{' and '}' pair.
            IOStr.WriteLine("{")

            If Not Me.AttEntries Is Nothing Then
                For Each AttEntry In Me.AttEntries
                    '  For Each Att
                    AttEntry.ToStream(IOStr)
                Next
            End If

            IOStr.WriteLine("}")
        End Sub

        ''' <summary>
        ''' Steps curPos back one before reading, then compares the trimmed, upper-cased line with
        ''' ControlStatement. On a mismatch the step back is undone. On a match curPos stays stepped
        ''' back, and FromStream then adds one to move past it.
        ''' </summary>
        Public Overrides Function CheckData(ByVal IOStr As System.IO.StreamReader) As Boolean
            Dim line As String = ""

            SeekNextEntry(IOStr, False, Nothing)

            '  Read the line that is to be checked
            If Not EndOfStream(IOStr) Then
                '  Go back a line
                curPos -= 1

                line = ReadLineFromStream(IOStr, True)

                If line.Trim.ToUpper = Me.ControlStatement Then
                    Return True
                Else
                    curPos += 1
                End If
            End If
            Return False
        End Function

        Public Overrides Function CreateInstance() As iPADSSection
            Return New Attributes
        End Function

        Public Overrides ReadOnly Property ControlStatement() As String
            Get
                Return clsPADS.AttributesHeader
            End Get
        End Property

        Public Overrides ReadOnly Property ControlStatementDescription() As String
            Get
                '  None
                Return ""
            End Get
        End Property

        ''' <summary>
        ''' Always returns an Attributes object, which has no entries when CheckData fails or the
        ''' next line is not '{'. Inside the block, each pass parses one AttributeEntry and then
        ''' reads a line, stopping when that line is '}'.
        ''' </summary>
        Public Overrides Function FromStream(ByVal IOStr As System.IO.StreamReader) As iPADSSection

            Dim Attributes As New Attributes

            If Me.CheckData(IOStr) Then
                Dim line As String = ""

                '  Skip next control character
                curPos += 1

                line = ReadLineFromStream(IOStr, False)

                If line.Trim = "{" Then
                    '  Start of block
                    Do Until line.Trim = "}"
                        '  We have an entry.
                        Dim AttEntry As New AttributeEntry
                        ' CType fails if the parsed object is another section type. A Nothing
                        ' result is stored as an empty slot.
                        Attributes.AddEntry(CType(AttEntry.FromStream(IOStr), AttributeEntry))
                        line = ReadLineFromStream(IOStr, True)
                    Loop
                End If
            End If

            '  Return the object to the caller
            Return Attributes
        End Function

    End Class

    Partial Public Class AttributeEntry
        Inherits clsPADSSection

        Public Sub New()
            MyBase.New()
        End Sub

        ''' <summary>
        ''' Sets Name and Number, then merges the given pairs into the Properties table that each
        ''' new instance starts with.
        ''' </summary>
        Public Sub New(ByVal name As String, ByVal number As String, ByVal propNames() As String, ByVal propVals() As String)
            Me.Name = name
            Me.Number = number
            Me.SetProperties(propNames, propVals)
        End Sub

        ''' <summary>
        ''' Returns values aligned by position with propNames: slot i holds the value for
        ''' propNames(i), or Nothing when that name is empty, absent or maps to Nothing. If
        ''' propNames is Nothing, the result is Nothing. Example: names {"A", "", "B"} with
        ''' properties {A=1} give {"1", Nothing, Nothing}.
        ''' </summary>
        Public Function GetPropertiesByNames(ByVal propNames() As String) As String()
            Dim Vals() As String = Nothing
            Dim i As Integer = 0

            '  Returns string array of values based on a string array of Names
            '    Array provided might not be exhaustive; there are blank values

            If Not propNames Is Nothing Then
                Array.Resize(Vals, propNames.Length)
            End If

            '  If there are no properties what so ever, return the (blank) string array of values
            If Me.Properties Is Nothing Then Return Vals

            '  There are some Properties
            If Not propNames Is Nothing Then

                '  For each requested name
                For Each key As String In propNames
                    '  Get the value
                    If key <> "" Then
                        ' The Hashtable uses the default comparer, so a name must match its key's
                        ' case exactly.
                        If Properties.ContainsKey(key) Then
                            If Not Me.Properties(key) Is Nothing Then
                                Vals(i) = Properties(key).ToString
                            End If
                        End If
                    End If
                    i += 1
                Next
            End If


            '  Thats it. Return the Vals() array
            Return Vals

        End Function

        ''' <summary>
        ''' Fills propNames and propVals with one pair per key and returns the count. Both arrays
        ''' are resized along the way, so they end at exactly that count, whatever size they had
        ''' before. With no keys, or with Properties at Nothing, the arrays are left untouched and 0
        ''' is returned. The order follows Hashtable enumeration, not insertion, and a Nothing value
        ''' leaves its slot Nothing.
        ''' </summary>
        Public Function GetProperties(ByRef propNames() As String, ByRef propVals() As String) As Integer
            Dim i As Integer = 0

            If Not Me.Properties Is Nothing Then

                '  For each property of the Class
                For Each key As String In Me.Properties.Keys
                    '  Resize the name and value arrays
                    Array.Resize(propNames, i + 1)
                    Array.Resize(propVals, i + 1)
                    '  Get the name
                    propNames(i) = key
                    '  Get the value
                    If Not Me.Properties(key) Is Nothing Then
                        propVals(i) = Me.Properties(key).ToString
                    End If
                    i += 1
                Next

            End If

            Return i

        End Function

        ''' <summary>
        ''' Adds new names and overwrites existing ones, so a name repeated in propNames ends with
        ''' its last value. propVals must have at least as many items as propNames, and Properties
        ''' must not be Nothing; a Nothing name makes the Hashtable throw.
        ''' </summary>
        Public Sub SetProperties(ByVal propNames() As String, ByVal propVals() As String)
            '  Expects that name and value arrays are the same

            '  For each property of the Class
            If Not propNames Is Nothing And Not propVals Is Nothing Then
                For i As Integer = 0 To propNames.Length - 1
                    If Not Properties.ContainsKey(propNames(i)) Then
                        '  Add it
                        Properties.Add(propNames(i), propVals(i))
                    Else
                        '  Replace it
                        Properties(propNames(i)) = propVals(i)
                    End If
                Next

            End If

        End Sub

        Private mName As String
        Private mNumber As String
        ''' <summary>
        ''' Created empty with each instance, so Properties is never Nothing unless the setter
        ''' replaces it.
        ''' </summary>
        Private mProperties As New Hashtable

        Public Property Name() As String
            Get
                Return mName
            End Get
            Set(ByVal value As String)
                mName = value
            End Set
        End Property

        Public Property Number() As String
            Get
                Return mNumber
            End Get
            Set(ByVal value As String)
                mNumber = value
            End Set
        End Property

        Public Property Properties() As Hashtable
            Get
                Return mProperties
            End Get
            Set(ByVal value As Hashtable)
                mProperties = value
            End Set
        End Property

        ''' <summary>
        ''' Empty, because entries are read inside an enclosing Attributes block and have no control
        ''' line of their own.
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
            Return New AttributeEntry
        End Function

        ''' <summary>
        ''' Writes Name and Number on one line, then one 'key value' line per property inside
        ''' braces, in Hashtable order. A Nothing value prints as the key followed by a space.
        ''' Attributes.ToStream calls this for each entry within its own braces.
        ''' </summary>
        Public Overrides Sub ToStream(ByVal IOStr As System.IO.StreamWriter)

            IOStr.WriteLine(Me.Name + " " + Me.Number)

            IOStr.WriteLine("{")

            If Me.Properties IsNot Nothing Then

                '  For each property of the Class
                For Each key As String In Me.Properties.Keys
                    '  Print name and value
                    IOStr.WriteLine(key & " " & Me.Properties(key))
                Next
            End If

            IOStr.WriteLine("}")

        End Sub

    End Class

End Class
