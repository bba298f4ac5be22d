' Holds the bindable state of one context-menu entry: its label, command and parameter, an icon
' given as a URI or icon kind, whether it can be checked, and a nested list of child entries. The
' checked state is not stored here. When built with a parent contact view model, it reads and
' writes that contact's TaggedForAvailable flag and re-announces IsChecked whenever the contact
' reports that the flag changed. Built without a parent, the entry always reads as unchecked.
Imports System.ComponentModel
Imports System.Runtime.CompilerServices
Imports System.Web.UI.WebControls
Imports AttendantPro.My.Resources
Imports Microsoft.Lync.Model
Imports NLog
Imports System.Windows.Media.Animation
Imports Xceed.Wpf.Toolkit.Core.Converters
Imports System.Windows.Media.Imaging
Imports MahApps.Metro.IconPacks
Imports System.ComponentModel.Design
Imports System.Windows.Input
Imports MicroMvvm
Public Class ContextMenuItemViewModel
    Inherits ObservableObject

#Region "Private Properties"
    Private _cvm As ContactViewModel
    Private _DisplayName As String
    Private _command As ICommand
    Private _commandparameter As Object
    Private _iconUri As System.Uri = Nothing
    Private _iconType As ContextMenuIcons = ContextMenuIcons.NotSet
    Private _isCheckable As Boolean
    Private _isChecked As Boolean
    Private _SubMenu As List(Of ContextMenuItemViewModel)

#End Region

    Public Sub New()
    End Sub

    Public Sub New(ByRef _parentvm As ContactViewModel)
        _cvm = _parentvm
        ' Subscribing to the parent's PropertyChanged keeps IsChecked in step with the contact,
        ' and the parent's event holds a reference to this entry while subscribed.
        AddHandler _cvm.PropertyChanged, AddressOf cvm_propertychanged
    End Sub

    Private Sub cvm_propertychanged(ByVal sender As Object, ByVal e As PropertyChangedEventArgs)
        ' Only the TaggedForAvailable name is relayed; all other parent changes are ignored.
        If e.PropertyName = "TaggedForAvailable" Then RaisePropertyChanged("IsChecked")
    End Sub

#Region "Bound ViewModel Properties"

    Public Property DisplayName As String
        Get
            Return _DisplayName
        End Get
        Set(value As String)
            _DisplayName = value
            RaisePropertyChanged("DisplayName")
        End Set
    End Property

    Public Property Command As ICommand
        Get
            Return _command
        End Get
        Set(value As ICommand)
            _command = value
            RaisePropertyChanged("Command")
        End Set
    End Property

    Public Property CommandParameter As Object
        Get
            Return _commandparameter
        End Get
        Set(value As Object)
            _commandparameter = value
            RaisePropertyChanged("CommandParameter")
        End Set
    End Property

    ''' <summary>
    ''' Unlike DisplayName, setting IconUri raises no change notification, and the dependent Icon is
    ''' never announced either.
    ''' </summary>
    Public Property IconUri As Uri
        Get
            Return _iconUri
        End Get
        Set(value As Uri)
            _iconUri = value
        End Set
    End Property

    Public ReadOnly Property Icon As BitmapImage
        Get
            ' Each read builds a fresh BitmapImage from the URI; a Nothing URI yields no image.
            If IconUri Is Nothing Then Return Nothing
            Return New BitmapImage(IconUri)
        End Get
    End Property

    Public Property IconType As ContextMenuIcons
        Get
            Return _iconType
        End Get
        Set(value As ContextMenuIcons)
            _iconType = value
        End Set
    End Property

    Public Property IsCheckable As Boolean
        Get
            Return _isCheckable
        End Get
        Set(value As Boolean)
            _isCheckable = value
            RaisePropertyChanged("IsCheckable")
        End Set
    End Property

    Public Property IsChecked As Boolean
        Get
            If _cvm Is Nothing Then Return False
            Return _cvm.TaggedForAvailable
        End Get
        Set(value As Boolean)
            ' Without a parent the value is discarded; with one, the parent's setter decides what
            ' notifications follow.
            If _cvm Is Nothing Then Exit Property
            _cvm.TaggedForAvailable = value
        End Set
    End Property

    Public Property SubMenu As List(Of ContextMenuItemViewModel)
        Get
            Return _SubMenu
        End Get
        Set(value As List(Of ContextMenuItemViewModel))
            _SubMenu = value
        End Set
    End Property

#End Region

End Class
