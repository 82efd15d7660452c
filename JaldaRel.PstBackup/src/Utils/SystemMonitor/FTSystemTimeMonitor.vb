Namespace Global.JaldaRel.Utils.SystemMonitor

    ''' <summary>
    ''' The pause, in milliseconds, that the sync takes between folders and items to leave the
    ''' system time for other work.
    ''' </summary>
    Public NotInheritable Class FTSystemTimeMonitor

        Private Shared _delay As Integer = 0

        Public Shared ReadOnly Property Delay() As Integer
            Get
                Return _delay
            End Get
        End Property

    End Class

End Namespace
