Imports System.Runtime.Serialization

Namespace TORTERIOGraphObjects
    ''' <summary>
    ''' Text, den das Dokument (AddText) und die Polylinie (Maßbeschriftungen) anlegen. Wie
    ''' ISHGSingleText, dazu Scaled: True zeichnet den Text in CadHeight Zeichnungseinheiten hoch
    ''' (wächst mit dem Zoom), False in der Schriftgröße des Fonts auf dem Bildschirm.
    ''' </summary>
    <Serializable()>
    Public Class ISHGText : Inherits ISHGSingleText

        Protected pScaled As Boolean = False

        Public Sub New(Name As String, Point As TORTERIOGeometrics.TORTERIOPoint, Text As String)
            MyBase.New(Name, "TEXT")
            pText = Text
            Me.X = Point.X
            Me.Y = Point.Y
            ' Schrift wie bei einem geladenen Text ohne gespeicherte Schrift (Arial 12).
            pFont = Str2Font()
        End Sub

        Public Sub New(info As SerializationInfo, context As StreamingContext)
            MyBase.New(info, context)
        End Sub

        <System.ComponentModel.DisplayName("Skaliert"),
         System.ComponentModel.Category("Textinfo"),
         System.ComponentModel.TypeConverter(GetType(TORTERIO.TypeConverters.BooleanConverter))>
        Public Property Scaled As Boolean
            Get
                Return pScaled
            End Get
            Set(value As Boolean)
                If value <> pScaled Then SetAEInfo()
                pScaled = value
            End Set
        End Property

        <System.ComponentModel.Browsable(False)>
        Public Overrides ReadOnly Property GraphObjectType As GraphObjectType
            Get
                Return BeldeTo.GraphObjectType.Text
            End Get
        End Property

        Public Overrides Sub Draw(ntr As NativeTextRenderer)
            ' ISHGSingleText zeichnet TextHeight Zeichnungseinheiten hoch; die Höhe wird vorher passend gesetzt.
            If pScaled Then
                pTextHeight = pCadHeight
            ElseIf pFont IsNot Nothing AndAlso Document IsNot Nothing Then
                pTextHeight = pFont.Size / Document.TransformDist2d(1.0#)
            End If
            MyBase.Draw(ntr)
        End Sub

    End Class

End Namespace
