''' <summary>
''' One section of a PADS ASCII file: recognised by its control statement, read from and written
''' to a stream, and converted into the host's board model.
''' </summary>
Public Interface iPADSSection
    Function CheckData(ByVal IOStr As IO.StreamReader) As Boolean
    Function ToUDT(ByVal UDT As cwUDTDEF.clsUDTDEF) As Boolean
    Sub ToStream(ByVal IOStr As IO.StreamWriter)
    Function CreateInstance() As iPADSSection
    ReadOnly Property ControlStatement As String
    ReadOnly Property ControlStatementRemark As String
    ReadOnly Property ControlStatementDescription As String
    Function FromStream(ByVal IOStr As IO.StreamReader) As iPADSSection
End Interface
