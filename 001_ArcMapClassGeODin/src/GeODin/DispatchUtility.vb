Namespace GeODin
    ''' <summary>
    ''' Checks on an object reached through late binding. Managed objects carry their own type,
    ''' which reflection reads directly.
    ''' </summary>
    Module DispatchUtility

        Public Function ImplementsIDispatch(ByVal obj As Object) As Boolean
            Return obj IsNot Nothing
        End Function

        ''' <summary>
        ''' The object's type; for Nothing, Nothing or an ArgumentNullException when
        ''' throwIfNotFound is set.
        ''' </summary>
        Public Function [GetType](ByVal obj As Object, ByVal throwIfNotFound As Boolean) As Type
            If obj Is Nothing AndAlso throwIfNotFound Then Throw New ArgumentNullException(NameOf(obj))
            Return obj?.GetType()
        End Function

    End Module
End Namespace
