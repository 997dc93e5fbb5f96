Namespace Enums
    ''' <summary>
    ''' Free is the zero value, so a failed parse of the answer falls back to it.
    ''' </summary>
    Public Enum DataType
        Free
        Vijos
    End Enum
End Namespace
