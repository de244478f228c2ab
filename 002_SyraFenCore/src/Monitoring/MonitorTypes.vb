' Enumerations for the top-mover comparison basis and monitor log severity.
Namespace Monitoring

    ''' <summary>トップ急変動の比較基準</summary>
    Public Enum TopMoverBasis
        FiveMinutes
        SinceStart
        [Previous]
    End Enum

    Public Enum MonitorLogLevel
        Info
        Warning
        [Error]
    End Enum

End Namespace
