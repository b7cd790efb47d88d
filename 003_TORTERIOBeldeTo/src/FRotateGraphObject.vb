' A small dialog sets the rotation of the document's active object from a number box, and only
' group instances and attributes are affected. Each change to the box, or each key release in it,
' passes the box's value to RotateDelta and then asks the document's subscribers to redraw. OK
' finishes with RotateEnd(False). Cancel first passes a delta of 0 and then calls RotateEnd(True).
' Document and BoundControl must be set before the form loads.
Imports TORTERIO.BeldeTo.TORTERIODocuments
Imports TORTERIO.BeldeTo.TORTERIOGraphObjects

Public Class FRotateGraphObject
    Public Sub New()
        ' Dieser Aufruf ist für den Designer erforderlich.
        InitializeComponent()
        ' Fügen Sie Initialisierungen nach dem InitializeComponent()-Aufruf hinzu.
    End Sub

    Public Property Document As ISHGDocument
    Public Property BoundControl As Control

    Private Sub FRotateGraphObject_Load(sender As Object, e As EventArgs) Handles MyBase.Load
        ' The form's right edge is set at the screen X of BoundControl's Location.X plus Width,
        ' and its top at the matching Y.
        Dim Pos = BoundControl.PointToScreen(New Point(BoundControl.Location.X + BoundControl.Width, BoundControl.Location.Y))
        Me.Location = New Point(Pos.X - Me.Width, Pos.Y)
        numRot.Focus()
        ' The text is selected so that typing replaces the current value.
        numRot.Select(0, 100)
    End Sub

    Private Sub numRot_ValueChanged(sender As Object, e As EventArgs) Handles numRot.ValueChanged
        ValueChanged()
    End Sub

    Private Sub numRot_KeyPress(sender As Object, e As KeyPressEventArgs) Handles numRot.KeyPress

    End Sub


    ''' <summary>
    ''' This lets typed digits apply on each key release, not only when the box commits its value.
    ''' </summary>
    Private Sub numRot_KeyUp(sender As Object, e As KeyEventArgs) Handles numRot.KeyUp
        ValueChanged()
    End Sub

    Private Sub ValueChanged()
        If TypeOf Document.CMDActiveObject Is ISHGGroupInstance OrElse TypeOf Document.CMDActiveObject Is ISHGAttribute Then
            Dim BObj As ISHGBase = Document.CMDActiveObject
            If TypeOf BObj Is ISHGAttribute Then
                ' Attributes get the negated angle, so 30 becomes RotateDelta(-30), while a group
                ' instance gets +30.
                BObj.RotateDelta(-numRot.Value)
            Else
                BObj.RotateDelta(numRot.Value)
            End If
            Document.NotifySubscribers(Nothing, New RequestRedrawEventArgs("numRot_ValueChanged"))
        End If
    End Sub

    Private Sub cmdOk_Click(sender As Object, e As EventArgs) Handles cmdOk.Click
        ' If the active object is of neither type, OK leaves the form open.
        If TypeOf Document.CMDActiveObject Is ISHGGroupInstance OrElse TypeOf Document.CMDActiveObject Is ISHGAttribute Then
            Dim BObj As ISHGBase = Document.CMDActiveObject
            BObj.RotateEnd(False)
            Document.NotifySubscribers(Nothing, New RequestRedrawEventArgs("numRot_ValueChanged"))
            Me.DialogResult = DialogResult.OK
            Me.Close()
        End If
    End Sub

    Private Sub cmdCancel_Click(sender As Object, e As EventArgs) Handles cmdCancel.Click
        If TypeOf Document.CMDActiveObject Is ISHGGroupInstance OrElse TypeOf Document.CMDActiveObject Is ISHGAttribute Then
            Dim BObj As ISHGBase = Document.CMDActiveObject
            ' The delta is reset to 0 before RotateEnd(True) closes the rotation.
            BObj.RotateDelta(0)
            BObj.RotateEnd(True)
            Document.NotifySubscribers(Nothing, New RequestRedrawEventArgs("numRot_ValueChanged"))
            Me.DialogResult = DialogResult.Cancel
            Me.Close()
        End If


    End Sub
End Class
