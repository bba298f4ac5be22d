''' <summary>
''' Holds one text line of a configurable contact layout together with two string lists, named for
''' known and unknown fields. The constructor starts the line as an empty string and both lists as
''' empty lists rather than Nothing, so callers can add to them at once. The properties simply get
''' and set their backing fields.
''' </summary>
Public Class ConfigurableContactLayoutTextLineTemplate

    Public Sub New()
        _TextLine = String.Empty
        _KnownFieldList = New List(Of String)()
        _UnknownFieldList = New List(Of String)()
    End Sub

    Private _TextLine As String
    Public Property TextLine As String
        Get
            Return _TextLine
        End Get
        Set(value As String)
            _TextLine = value
        End Set
    End Property

    Private _KnownFieldList As System.Collections.Generic.List(Of String)
    Public Property KnownFieldList As System.Collections.Generic.List(Of String)
        Get
            Return _KnownFieldList
        End Get
        Set(value As System.Collections.Generic.List(Of String))
            _KnownFieldList = value
        End Set
    End Property

    Private _UnknownFieldList As System.Collections.Generic.List(Of String)
    Public Property UnknownFieldList As System.Collections.Generic.List(Of String)
        Get
            Return _UnknownFieldList
        End Get
        Set(value As System.Collections.Generic.List(Of String))
            _UnknownFieldList = value
        End Set
    End Property
End Class
