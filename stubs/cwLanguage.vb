' Plain stand-in for the host program's library cwLanguage (its table of user texts). It holds the
' text ids that cwPADSUDT uses, in English.
Namespace cwLanguage

    Public Class clsLanguage
        Public Shared Function langStr(ByVal id As Integer) As String
            Select Case id
                Case 1576
                    Return "Conducting Layer"
                Case 1577
                    Return "Dielectric Layer"
                Case Else
                    Return ""
            End Select
        End Function
    End Class

End Namespace
