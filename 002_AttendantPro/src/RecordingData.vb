' Describes one call recording by its call-detail id, WAV and MP3 paths, plus an in-memory file
' list that XML and data-contract serialization both skip.
Imports System.Xml.Serialization
Imports System.Runtime.Serialization

Public Class RecordingData

    Public Property LocalCallDetailId As Integer
    Public Property FilePath As String
    Public Property Mp3Path As String

    <XmlIgnore()>
    Private _files As New List(Of String)

    <XmlIgnore()>
    <IgnoreDataMember()>
    Public Property Files As List(Of String)
        Get
            Return _files
        End Get
        Set(value As List(Of String))
            _files = value
        End Set
    End Property

    Public Overrides Function ToString() As String
        ' Only the id and FilePath are reported, giving for example "LocalCallDetailId: 7;
        ' FilePath: a.wav;", while Mp3Path and Files are left out.
        Return $"{NameOf(LocalCallDetailId)}: {LocalCallDetailId}; {NameOf(FilePath)}: {FilePath};"
    End Function


End Class
