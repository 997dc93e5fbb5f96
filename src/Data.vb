''' <summary>
''' A data set. Test calls Next until it returns False and judges each case with its files and limits.
''' </summary>
Public MustInherit Class Data
    ''' <summary>
    ''' Moves to the next case; False when there is none.
    ''' </summary>
    Public MustOverride Function [Next]() As Boolean

    Public MustOverride Function InputFile() As String

    Public MustOverride Function OutputFile() As String

    ''' <summary>
    ''' Milliseconds.
    ''' </summary>
    Public MustOverride ReadOnly Property TimeLimit() As Integer

    ''' <summary>
    ''' Bytes.
    ''' </summary>
    Public MustOverride ReadOnly Property MemoryLimit() As Integer
End Class
