''' <summary>
''' Exposes one shared log4net logger, named for the Application type.
''' </summary>
Public Module Logger

    Private _log As log4net.ILog = log4net.LogManager.GetLogger(GetType(Application))

    Public ReadOnly Property Log As log4net.ILog
        Get
            Return _log
        End Get
    End Property

End Module
