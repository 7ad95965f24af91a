''' <summary>
''' Provides reflection helpers over an object's public instance properties, members and events, and
''' all methods are Shared, with no state kept between calls. GetPropertyValue finds a property
''' through GetPropertyByName and reads it from the same object. GetProperties narrows a type's
''' properties with HasInterface and HasAttribute. In GetProperties, GetMembers and GetEvents,
''' GetBase chooses between all public instance members, inherited ones included, and those declared
''' on the object's own type only.
''' </summary>
Public Class ClassInfo

    Public Shared Function GetPropertyValue(ByVal cls As Object, ByVal PropertyName As String, Optional ByVal Index() As Object = Nothing) As Object

        ' Nothing comes back both when no property matches and when the property's value is
        ' Nothing. Index is passed on for indexed properties and stays Nothing for plain ones.
        Dim P As Reflection.PropertyInfo = GetPropertyByName(cls, PropertyName)
        If Not P Is Nothing Then
            Return P.GetValue(cls, Index)
        Else
            Return Nothing
        End If
    End Function

    Public Shared Function GetPropertyByName(ByVal cls As Object, ByVal PropertyName As String) As Reflection.PropertyInfo
        ' A missing object yields no property rather than an error.
        If cls Is Nothing Then Return Nothing
        Dim bf As Reflection.BindingFlags = Reflection.BindingFlags.Public Or Reflection.BindingFlags.Instance

        For Each P As Reflection.PropertyInfo In cls.GetType.GetProperties(bf)
            ' Names are compared upper-cased, so "name" matches Name, and the first match in
            ' GetProperties order wins.
            If P.Name.ToUpper = PropertyName.ToUpper Then Return P
        Next


        Return Nothing
    End Function

    Public Shared Function HasInterface(ByVal prp As Reflection.PropertyInfo, ByVal InterfaceName As String) As Boolean


        ' GetInterface looks up an interface of the property's type by name and gives Nothing when
        ' that type does not implement it.
        Dim t As Type = prp.PropertyType.GetInterface(InterfaceName)


        If t Is Nothing Then
            Return False
        Else
            Return True
        End If
    End Function

    Public Shared Function HasAttribute(ByVal prp As Reflection.PropertyInfo, ByVal Att As Object) As Boolean


        Dim atts() As Object = prp.GetCustomAttributes(False)
        If Not atts Is Nothing Then
            For Each A As Object In atts
                ' Att is an instance used only for its type. Only an exact runtime type match
                ' counts, and GetCustomAttributes(False) reads only attributes declared directly
                ' on the property.
                If Att.GetType Is A.GetType Then Return True
            Next
        End If
        Return False

    End Function
    Public Shared Function GetProperties(ByVal cls As Object, ByVal GetBase As Boolean, Optional ByVal IncludeAttribute As Object = Nothing, Optional ByVal ExcludeAttribute As Object = Nothing, Optional ByVal InterfaceName As String = "") As Reflection.PropertyInfo()
        Dim bf As Reflection.BindingFlags
        If GetBase = True Then
            bf = Reflection.BindingFlags.Public Or Reflection.BindingFlags.Instance

        Else
            bf = Reflection.BindingFlags.DeclaredOnly Or Reflection.BindingFlags.Instance Or Reflection.BindingFlags.Public

        End If

        Dim p() As Reflection.PropertyInfo = cls.GetType.GetProperties(bf)
        Dim ar As New ArrayList

        ' With no filter given, the unfiltered array from GetProperties is returned directly.
        If IncludeAttribute Is Nothing And ExcludeAttribute Is Nothing And InterfaceName = "" Then
            Return p
        End If


        For Each pItem As Reflection.PropertyInfo In p

            If InterfaceName <> "" Then
                ' The interface test runs before the attribute tests, and a property that fails it
                ' is skipped.
                If HasInterface(pItem, InterfaceName) = False Then GoTo NextProperty


            End If

            ' IncludeAttribute takes precedence: if both attributes are given, ExcludeAttribute is
            ' ignored, so a property carrying both is kept.
            If Not IncludeAttribute Is Nothing Then
                If HasAttribute(pItem, IncludeAttribute) Then ar.Add(pItem)
            ElseIf Not ExcludeAttribute Is Nothing Then
                If HasAttribute(pItem, ExcludeAttribute) = False Then ar.Add(pItem)
            Else
                ar.Add(pItem)
            End If


NextProperty:
        Next

        ' An empty array, not Nothing, signals that nothing passed the filters.
        If ar.Count = 0 Then Return New Reflection.PropertyInfo() {}

        Dim o(ar.Count - 1) As Reflection.PropertyInfo
        ar.CopyTo(o)
        Return o

    End Function
    Public Shared Function GetMembers(ByVal cls As Object, ByVal GetBase As Boolean) As Reflection.MemberInfo()

        Dim o As Reflection.Assembly = Reflection.Assembly.GetAssembly(cls.GetType)

        Dim bf As Reflection.BindingFlags
        If GetBase = True Then
            bf = Reflection.BindingFlags.Public Or Reflection.BindingFlags.Instance

        Else
            bf = Reflection.BindingFlags.DeclaredOnly Or Reflection.BindingFlags.Instance Or Reflection.BindingFlags.Public

        End If

        ' Scans the object's own assembly for its exact type, then lists that type's members with
        ' the chosen flags.
        For Each t As Type In o.GetTypes
            If t Is cls.GetType Then

                Return t.GetMembers(bf)
            End If

        Next

        Return Nothing
    End Function

    Public Shared Function GetEvents(ByVal cls As Object, ByVal GetBase As Boolean) As Reflection.EventInfo()

        Dim o As Reflection.Assembly = Reflection.Assembly.GetAssembly(cls.GetType)

        Dim bf As Reflection.BindingFlags
        If GetBase = True Then
            bf = Reflection.BindingFlags.Public Or Reflection.BindingFlags.Instance

        Else
            bf = Reflection.BindingFlags.DeclaredOnly Or Reflection.BindingFlags.Instance Or Reflection.BindingFlags.Public

        End If

        ' Same lookup as GetMembers, returning events instead.
        For Each t As Type In o.GetTypes
            If t Is cls.GetType Then

                Return t.GetEvents(bf)
            End If

        Next

        Return Nothing
    End Function
End Class
