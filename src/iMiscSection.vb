''' <summary>
''' A block of the *MISC* section ("LAYER n { ... }"): its header, its properties, the child blocks
''' it can hold (templates) and the child blocks read into it.
''' </summary>
Public Interface iMiscSection
    Property HeaderName As String
    Function SetProperty(ByVal Name As String, ByVal Value As String) As Boolean
    Property ChildSections As iMiscSection()
    Property ChildInstances As iMiscSection()
    Sub AddInstance(ByVal inst As iMiscSection)
    Function CreateInstance(Optional ByVal Header As String = "") As iMiscSection
End Interface
