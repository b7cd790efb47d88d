Namespace TORTERIODocuments

    ''' <summary>Bitte an die Abonnenten, neu zu zeichnen: mit Anlass (Text) oder mit dem betroffenen Bereich.</summary>
    Public Class RequestRedrawEventArgs
        Inherits EventArgs

        Public ReadOnly Property Reason As String
        Public ReadOnly Property Rect As RectangleF

        Public Sub New(reason As String)
            Me.Reason = reason
        End Sub

        Public Sub New(rect As RectangleF)
            Me.Rect = rect
        End Sub
    End Class

    ''' <summary>Mausereignis der Zeichenmaschine, mit der Art der Aktion.</summary>
    Public Class EngineMouseEventArgs
        Inherits MouseEventArgs

        Public Enum MouseAction
            Move
            Click
            Down
            DblClick
        End Enum

        Public ReadOnly Property Action As MouseAction

        Public Sub New(e As MouseEventArgs, action As MouseAction)
            MyBase.New(e.Button, e.Clicks, e.X, e.Y, e.Delta)
            Me.Action = action
        End Sub

        Public Sub New(button As MouseButtons, clicks As Integer, x As Integer, y As Integer, delta As Integer, action As MouseAction)
            MyBase.New(button, clicks, x, y, delta)
            Me.Action = action
        End Sub
    End Class

    ''' <summary>
    ''' Ein Zeichenbefehl wird gestartet, abgeschlossen oder abgebrochen: der bis dahin aktive Befehl,
    ''' der neue Befehl, das aktive Objekt, die Argumente und ob abgebrochen wurde.
    ''' </summary>
    Public Class CommandCommitAbortEventArgs
        Inherits EventArgs

        Public ReadOnly Property ActiveCommand As String
        Public ReadOnly Property Command As String
        Public ReadOnly Property ActiveObject As Object
        Public ReadOnly Property Args As Object()
        Public ReadOnly Property Aborted As Boolean

        Public Sub New(activeCommand As String, command As String, activeObject As Object, args As Object(), aborted As Boolean)
            Me.ActiveCommand = activeCommand
            Me.Command = command
            Me.ActiveObject = activeObject
            Me.Args = args
            Me.Aborted = aborted
        End Sub
    End Class

    ''' <summary>Aufruf einer externen Zeichenfunktion: Zeichenfläche und aktueller Overlay-Modus.</summary>
    Public Class ExternalDrawObjectsEventArgs
        Inherits EventArgs

        Public ReadOnly Property Graphics As Graphics
        Public ReadOnly Property OverlayDrawMode As ISHGDocument.OverlayDrawModeEnum

        Public Sub New(g As Graphics, overlayDrawMode As ISHGDocument.OverlayDrawModeEnum)
            Me.Graphics = g
            Me.OverlayDrawMode = overlayDrawMode
        End Sub
    End Class

End Namespace
