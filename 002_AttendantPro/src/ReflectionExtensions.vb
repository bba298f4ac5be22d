''' <summary>
''' Reads fields that a library type does not expose.
''' </summary>
Friend Module ReflectionExtensions
    ''' <summary>
    ''' The value of the named instance field, public or not, declared on the object's type or one
    ''' of its base types; MissingFieldException when there is none.
    ''' </summary>
    <System.Runtime.CompilerServices.Extension>
    Public Function GetPrivateFieldValue(Of T)(obj As Object, fieldName As String) As T
        Dim flags = System.Reflection.BindingFlags.Instance Or System.Reflection.BindingFlags.Public Or System.Reflection.BindingFlags.NonPublic
        Dim type = obj.GetType()
        Do While type IsNot Nothing
            Dim field = type.GetField(fieldName, flags)
            If field IsNot Nothing Then Return CType(field.GetValue(obj), T)
            type = type.BaseType
        Loop
        Throw New MissingFieldException(obj.GetType().FullName, fieldName)
    End Function
End Module
