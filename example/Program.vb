' Does the host program's part: imports a PADS ASCII file into the host's board model, prints what
' the model holds, and exports the model again as PADS ASCII.
Imports cwPADSUDT
Imports cwUDTDEF

Module Program
    Private Const Shown As Integer = 5

    Function Main(ByVal args As String()) As Integer
        If args.Length < 2 Then
            Console.WriteLine("usage: PADSExample <in.asc> <out.asc>")
            Return 2
        End If

        Dim errorEncountered As Boolean
        Dim errors As clsImportError() = Nothing
        Dim revisions As clsECADRevisions = clsPADS.PADSFiletoUDT(args(0), errorEncountered, errors, False)
        Dim board As clsBoard = revisions.objECAD.Boards(0)

        Console.WriteLine("Board " & revisions.BoardName & ": " & board.Shape.nExtrusions & " outline extrusions, " &
                          board.nComponents & " components, " & board.nPads & " pads, " & board.nVias & " vias, " &
                          board.nTraces & " traces, " & board.nFilledAreas & " filled areas, " & board.nNotes & " notes, " &
                          board.nHoles & " holes, " & board.nKeepOuts & " keepouts")
        If revisions.objECAD.Layers IsNot Nothing Then
            For Each layer As clsLayer In revisions.objECAD.Layers
                Console.WriteLine("  layer " & layer.number & " " & layer.name & " (" & layer.type.ToString() & "): " & layer.height & " mm")
            Next
        End If
        Show("component", board.Components)
        Show("pad", board.Pads)
        Show("via", board.Vias)
        Show("trace", board.Traces)
        Show("note", board.Notes)
        Console.WriteLine("Errors: " & If(errorEncountered, "yes", "no"))
        If errors IsNot Nothing Then
            For Each err As clsImportError In errors
                Console.WriteLine("  " & err.ErrorSeverity.ToString() & " " & err.ErrorCode.ToString() & " line " & err.ErrorLine & ": " & err.ErrorString)
            Next
        End If
        ' The host exports no import that failed: an error record ends the run, warnings alone do not.
        If errors IsNot Nothing AndAlso errors.Any(Function(e) e.ErrorSeverity = clsImportError.enumSeverity.PADSERR_SEVERITY_ERROR) Then Return 1

        ' swapName True on export gives each part type back the name that the import (swapName False)
        ' stored as the body's part number.
        clsPADS.FromUDT(revisions, clsPADS.UnitsEnum.Mils, True).ToFile(args(1))
        Console.WriteLine("Exported to " & args(1))
        Return 0
    End Function

    ''' <summary>Name and position (mm) of the first few items: a component's instances, a trace's start.</summary>
    Private Sub Show(ByVal kind As String, ByVal items As clsBaseComponent())
        If items Is Nothing Then Return
        For i As Integer = 0 To Math.Min(items.Length, Shown) - 1
            Dim item As clsBaseComponent = items(i)
            If item Is Nothing Then Continue For
            Dim where As String = " at " & Format(item.Xpos) & ", " & Format(item.Ypos)
            Dim name As String = If(TypeOf item Is clsNote, DirectCast(item, clsNote).Text, item.Name)
            If TypeOf item Is clsTrace AndAlso item.Shape.Extrusions(0).nLineSegments > 0 Then
                Dim first As clsLineSegment = item.Shape.Extrusions(0).LineSegments(0)
                where = " from " & Format(first.x1) & ", " & Format(first.y1)
            ElseIf TypeOf item Is clsComponent Then
                where = ""
                If item.Instances IsNot Nothing Then
                    For Each inst As clsInstance In item.Instances
                        where &= " " & inst.RefDes & " at " & Format(inst.Xpos) & ", " & Format(inst.Ypos) & " rot " & inst.Rotation & If(inst.OnTop, " top", " bottom")
                    Next
                End If
            End If
            Console.WriteLine("  " & kind & " " & name & where)
        Next
    End Sub

    Private Function Format(ByVal value As Double) As String
        Return value.ToString("0.###")
    End Function
End Module
