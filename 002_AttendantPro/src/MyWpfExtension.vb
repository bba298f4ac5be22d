Namespace My
    ''' <summary>My.Application, My.Computer, My.User and My.Settings of a WPF program (MyType Custom).</summary>
    <HideModuleName>
    Friend Module MyWpfExtension
        ''' <summary>
        ''' Created on the first read of Computer, after which every read returns that same
        ''' instance.
        ''' </summary>
        Private ReadOnly s_Computer As New Lazy(Of Global.Microsoft.VisualBasic.Devices.Computer)
        Private ReadOnly s_User As New Lazy(Of Global.Microsoft.VisualBasic.ApplicationServices.User)

        Friend ReadOnly Property Application As Global.AttendantPro.Application
            Get
                ' Casts the running WPF application object to this program's Application type;
                ' this throws if the current application is of another type, and gives Nothing
                ' when no application object exists yet.
                Return CType(Global.System.Windows.Application.Current, Global.AttendantPro.Application)
            End Get
        End Property

        Friend ReadOnly Property Computer As Global.Microsoft.VisualBasic.Devices.Computer
            Get
                Return s_Computer.Value
            End Get
        End Property

        Friend ReadOnly Property User As Global.Microsoft.VisualBasic.ApplicationServices.User
            Get
                Return s_User.Value
            End Get
        End Property

        ''' <summary>
        ''' Every read returns the shared MySettings.Default instance, so a handler attached to its
        ''' PropertyChanged sees changes made through any My.Settings call.
        ''' </summary>
        Friend ReadOnly Property Settings As MySettings
            Get
                Return MySettings.Default
            End Get
        End Property
    End Module
End Namespace
