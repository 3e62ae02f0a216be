' Stand-in for the maker's Logging module, which can't be had here. It hands on to NLog: a new
' LogConfig writes every level to the console.
Namespace Logging

    ''' <summary>
    ''' Logger with NLog's Debug, Info, Warn and Error methods
    ''' </summary>
    Public Class Logger
        Inherits NLog.Logger
    End Class

    ''' <summary>
    ''' Logging configuration that gives loggers writing to the console
    ''' </summary>
    Public Class LogConfig
        Private ReadOnly _Factory As NLog.LogFactory

        Public Sub New()
            _Factory = New NLog.LogFactory
            Dim Config As New NLog.Config.LoggingConfiguration(_Factory)
            Config.AddRuleForAllLevels(New NLog.Targets.ConsoleTarget("console"))
            _Factory.Configuration = Config
        End Sub

        ''' <summary>
        ''' Gives a logger named after the calling class
        ''' </summary>
        Public Function GetLogger() As Logger
            Return _Factory.GetLogger(Of Logger)(New StackFrame(1).GetMethod.DeclaringType.FullName)
        End Function
    End Class

End Namespace
