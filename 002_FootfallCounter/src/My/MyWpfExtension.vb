Namespace My
    ''' <summary>
    ''' Makes My.Application the running WPF Application, as the WPF project template does.
    ''' </summary>
    <Global.Microsoft.VisualBasic.HideModuleName()>
    Module MyWpfExtension
        Friend ReadOnly Property Application As Global.Footfall_Counter.Application
            Get
                Return CType(Global.System.Windows.Application.Current, Global.Footfall_Counter.Application)
            End Get
        End Property
    End Module
End Namespace
