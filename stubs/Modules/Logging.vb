' Stand-in for the sibling module SelviRex.Modules.Logging, which can't be had here: a LogConfig
' that sets NLog up to write to the console, and a Logger that is NLog's own Logger.
Imports NLog.Config
Imports NLog.Targets

Namespace Logging
    Public Class Logger
        Inherits NLog.Logger
    End Class

    Public Class LogConfig
        Public Sub New()
            Dim Config As New LoggingConfiguration()
            Config.AddRule(NLog.LogLevel.Info, NLog.LogLevel.Fatal, New ConsoleTarget("console"))
            NLog.LogManager.Configuration = Config
        End Sub

        Public Function GetLogger() As Logger
            Return NLog.LogManager.LogFactory.GetLogger(Of Logger)("SelviRex.Modules.Database")
        End Function
    End Class
End Namespace
