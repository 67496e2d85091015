Namespace Global.GBasicCS

    Public Enum TraceSourceEnum
        DB
        GBasicSourceError
    End Enum

    Public Enum TraceLevel
        Critical
        [Error]
        Warning
        Info
        ErrTrace0
    End Enum

    ''' <summary>
    ''' Writes through a System.Diagnostics.TraceSource named after the source (DB,
    ''' GBasicSourceError), so the application's config file chooses the switch and the listeners.
    ''' </summary>
    Public Class GTrace
        Private Shared ReadOnly _traces As New Dictionary(Of TraceSourceEnum, GTrace)
        Private ReadOnly _source As System.Diagnostics.TraceSource

        Public Sub New(ByVal source As TraceSourceEnum)
            _source = New System.Diagnostics.TraceSource(source.ToString())
        End Sub

        ''' <summary>
        ''' The shared GTrace of that source, made on first use when create is True.
        ''' </summary>
        Public Shared Function GetTrace(ByVal source As TraceSourceEnum, ByVal create As Boolean) As GTrace
            SyncLock _traces
                If Not _traces.ContainsKey(source) AndAlso create Then _traces(source) = New GTrace(source)
                Return If(_traces.ContainsKey(source), _traces(source), Nothing)
            End SyncLock
        End Function

        Private Shared Function EventType(ByVal level As TraceLevel) As System.Diagnostics.TraceEventType
            Select Case level
                Case TraceLevel.Critical
                    Return System.Diagnostics.TraceEventType.Critical
                Case TraceLevel.Warning
                    Return System.Diagnostics.TraceEventType.Warning
                Case TraceLevel.Info
                    Return System.Diagnostics.TraceEventType.Information
                Case Else
                    Return System.Diagnostics.TraceEventType.Error
            End Select
        End Function

        Public Function IsTraceEnabled(ByVal level As TraceLevel) As Boolean
            Return _source.Switch.ShouldTrace(EventType(level))
        End Function

        ''' <summary>
        ''' Without args the format is written as it is, braces included.
        ''' </summary>
        Public Sub Print(ByVal level As TraceLevel, ByVal format As String, ByVal ParamArray args() As Object)
            If Not IsTraceEnabled(level) Then Return
            If args Is Nothing OrElse args.Length = 0 Then
                _source.TraceEvent(EventType(level), 0, format)
            Else
                _source.TraceEvent(EventType(level), 0, format, args)
            End If
            _source.Flush()
        End Sub
    End Class

End Namespace
