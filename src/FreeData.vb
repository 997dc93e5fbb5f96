Imports System.IO
''' <summary>
''' Reads input0.txt/output0.txt, input1.txt/output1.txt, … in the data folder, up to the first missing
''' pair. An optional file Config holds TimeLimit=1000;MemoryLimit=134217728 (ms; bytes).
''' </summary>
Public Class FreeData
    Inherits Data
    Private m_FilePath As String
    Private m_inf As String
    Private m_outf As String
    Private m_TimeLimit As Integer = 1000
    Private m_MemoryLimit As Integer = 134217728
    ''' <summary>
    ''' Index of the next case to try: Next builds both file names from it and then advances it, so
    ''' the first call looks at input0.txt and output0.txt.
    ''' </summary>
    Private m_i As Integer = 0


    Public Sub New(FilePath As String)
        m_FilePath = FilePath
        Dim config As String = Path.Combine(FilePath, "Config")
        ' Without a Config file the defaults stay: 1000 ms and 134217728 bytes, which is 128 ×
        ' 1024 × 1024.
        If Not File.Exists(config) Then Return
        ' The whole text is trimmed first, so a trailing newline such as in "TimeLimit=300" plus
        ' vbLf does not reach CInt. Keys are trimmed and matched exactly, keys that don't match
        ' are ignored, and items may come in any order.
        For Each item As String In Split(Trim(File.ReadAllText(config)), ";")
            Dim tmp() As String = Split(item, "=")
            Select Case Trim(tmp(0))
                Case "TimeLimit"
                    m_TimeLimit = CInt(tmp(1))
                Case "MemoryLimit"
                    m_MemoryLimit = CInt(tmp(1))
            End Select
        Next
    End Sub

    Public Overrides Function [Next]() As Boolean
        ' Both paths are stored even when they don't exist, so after Next returns False, InputFile
        ' and OutputFile give the missing pair's paths.
        m_inf = Path.Combine(m_FilePath, "input" & m_i & ".txt")
        m_outf = Path.Combine(m_FilePath, "output" & m_i & ".txt")
        m_i += 1
        ' A case needs both files, so an input without its output ends the data set as well.
        Return (File.Exists(m_inf) And File.Exists(m_outf))
    End Function

    Public Overrides Function InputFile() As String
        Return m_inf
    End Function

    Public Overrides Function OutputFile() As String
        Return m_outf
    End Function

    Public Overrides ReadOnly Property TimeLimit() As Integer
        Get
            Return m_TimeLimit
        End Get
    End Property

    Public Overrides ReadOnly Property MemoryLimit() As Integer
        Get
            Return m_MemoryLimit
        End Get
    End Property
End Class
