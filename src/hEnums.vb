''' <summary>
''' Shared enum helpers.
''' </summary>
Public Class hEnums

    ''' <summary>
    ''' The name of Value in EnumType, or the names of its set flags joined by ", " for a Flags
    ''' enum. A value with no name gives its number.
    ''' </summary>
    Public Shared Function GetValueNames(EnumType As Type, Value As Integer) As String
        Return [Enum].ToObject(EnumType, Value).ToString
    End Function

End Class
