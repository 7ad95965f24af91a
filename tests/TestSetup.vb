Imports Xunit
' clsPADS keeps much of its state Shared (units, the read cursor, the error list), so the tests
' run one at a time.
<Assembly: Xunit.CollectionBehavior(DisableTestParallelization:=True)>

Public Module TestFiles
    ''' <summary>Full path of a file under tests/data.</summary>
    Public Function DataFile(ByVal name As String) As String
        Return IO.Path.Combine(AppDomain.CurrentDomain.BaseDirectory, "data", name)
    End Function
End Module

Public Module TestVariants
    ''' <summary>
    ''' Writes a copy of a file under tests/data, with each (old, new) text pair replaced, to a new
    ''' temporary file in the given encoding (ASCII when none), and returns its path.
    ''' </summary>
    Public Function VariantOf(ByVal name As String, ByVal replacements As String(), Optional ByVal encoding As System.Text.Encoding = Nothing) As String
        Dim content As String = IO.File.ReadAllText(DataFile(name))
        For i As Integer = 0 To replacements.Length - 2 Step 2
            Assert.Contains(replacements(i), content)
            content = content.Replace(replacements(i), replacements(i + 1))
        Next
        Dim path As String = IO.Path.GetTempFileName()
        IO.File.WriteAllText(path, content, If(encoding, System.Text.Encoding.ASCII))
        Return path
    End Function
End Module
