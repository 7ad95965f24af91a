' clsPADS keeps much of its state Shared (units, the read cursor, the error list), so the tests
' run one at a time.
<Assembly: Xunit.CollectionBehavior(DisableTestParallelization:=True)>

Public Module TestFiles
    ''' <summary>Full path of a file under tests/data.</summary>
    Public Function DataFile(ByVal name As String) As String
        Return IO.Path.Combine(AppDomain.CurrentDomain.BaseDirectory, "data", name)
    End Function
End Module
