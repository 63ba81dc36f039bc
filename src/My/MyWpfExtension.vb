' Adds My.Computer and My.Application to the My namespace for this WPF application.
Namespace My
    <Global.Microsoft.VisualBasic.HideModuleNameAttribute()> _
    Friend Module MyWpfExtension
        ''' <summary>
        ''' ThreadSafeObjectProvider hands out one Computer instance per thread, created on first
        ''' use.
        ''' </summary>
        Private ReadOnly s_Computer As ThreadSafeObjectProvider(Of Global.Microsoft.VisualBasic.Devices.Computer) = New ThreadSafeObjectProvider(Of Global.Microsoft.VisualBasic.Devices.Computer)

        '''<summary>
        '''Returns information about the host computer
        '''</summary>
        Friend ReadOnly Property Computer() As Global.Microsoft.VisualBasic.Devices.Computer
            Get
                Return s_Computer.GetInstance()
            End Get
        End Property

        '''<summary>
        '''Returns the application object for the running application
        '''</summary>
        <Global.System.Diagnostics.CodeAnalysis.SuppressMessageAttribute( _
            "Microsoft.Performance", "CA1811:AvoidUncalledPrivateCode")> _
        Friend ReadOnly Property Application() As Global.QuabeLix.Cookbook.Application
            Get
                ' Casts the current WPF application to this program's Application class, so calls
                ' such as My.Application.PhotosPath reach its members; with no running
                ' application, Current is Nothing and so is the result.
                Return CType(Global.System.Windows.Application.Current, Global.QuabeLix.Cookbook.Application)
            End Get
        End Property
    End Module
End Namespace
