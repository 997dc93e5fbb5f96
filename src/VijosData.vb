Imports System.IO
''' <summary>
''' Reads Config.ini in the data folder. The first line is the case count, and each further line is
''' input|output|seconds.
''' </summary>
Public Class VijosData
    Inherits Data
    Private m_FilePath As String
    Private m_inf As String
    Private m_outf As String
    Private m_TimeLimit As Integer = 1000
    ''' <summary>
    ''' 134217728 bytes is 128 × 1024 × 1024, i.e. 128 MiB.
    ''' </summary>
    Private m_MemoryLimit As Integer = 134217728
    Private m_Count As Integer = 0
    Private m_i As Integer = 1
    Private m_rd As StreamReader


    Public Sub New(FilePath As String)
        m_FilePath = FilePath
        m_rd = New StreamReader(Path.Combine(FilePath, "Config.ini"))
        ' An empty or non-numeric first line throws here, after the reader is closed.
        Try
            m_Count = Integer.Parse(m_rd.ReadLine())
        Catch
            m_rd.Close()
            Throw
        End Try
    End Sub

    Public Overrides Function [Next]() As Boolean
        If m_i > m_Count Then
            m_rd.Close()
            Return False
        End If
        Dim tmp() As String = Split(m_rd.ReadLine(), "|")
        ' Seconds become milliseconds: "1.5" gives 1500.
        m_TimeLimit = CDbl(tmp(2)) * 1000
        m_inf = Path.Combine(m_FilePath, "input", tmp(0))
        m_outf = Path.Combine(m_FilePath, "output", tmp(1))
        m_i += 1
        ' A missing file returns False, which ends the loop in Test and skips every later case, so the
        ' reader is closed.
        Dim Found As Boolean = File.Exists(m_inf) And File.Exists(m_outf)
        If Not Found Then m_rd.Close()
        Return Found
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
