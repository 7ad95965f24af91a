' Plain stand-in for the host program's library cwOPTDEF (its settings). It holds only the settings
' that cwPADSUDT reads, as plain public members whose defaults let a default import and export run;
' a caller sets them as the host would.
Namespace cwOPTDEF

    Public Class clsOptions
        Private Shared mInstance As clsOptions

        ''' <summary>The one options object, created on first use.</summary>
        Public Shared ReadOnly Property Instance As clsOptions
            Get
                If mInstance Is Nothing Then mInstance = New clsOptions
                Return mInstance
            End Get
        End Property

        ''' <summary>1 reads and writes code page 932, 2 code page 1252, anything else ASCII.</summary>
        Public PADSEncoding As Integer = 0
        ''' <summary>Part type prefixes, separated by ";" or ",", that mark mounting holes.</summary>
        Public PADSMountingHolePrefix As String = ""
        Public IgnoreDecal As Boolean = False
        Public UseNewIDX3Project As Boolean = False
        Public PADSOnlyTopAndBottomLayers As Boolean = False
        Public ShowMultipleLayerVias As Boolean = False
        Public PADSCreateTeardrops As Boolean = False
        ''' <summary>Property names, such as PART.Value or PCB.Thickness, that the host keeps.</summary>
        Public ThermalProperties As String()

        Public Function GetCADFeatureName(ByVal type As cwUDTDEF.clsBaseComponent.ComponentType) As String
            Return type.ToString()
        End Function

        Public Sub GetThermalPropertyOptions(ByVal isBoard As Boolean, ByVal material As Object, ByRef allProps As String(), ByVal a4 As Object, ByVal a5 As Object, ByVal a6 As Object)
            allProps = ThermalProperties
        End Sub
    End Class

End Namespace
