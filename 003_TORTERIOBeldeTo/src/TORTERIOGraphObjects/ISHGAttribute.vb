' Extends the single-line text with three fields: the tag naming the value that fills it, an
' invisibility flag, and the name of the owning block. Both constructors force the text type to
' Attribute, the deserializing one after the base has restored its stored fields, so an attribute
' carries that type whatever was stored. Drawing is skipped entirely while invisible.
Imports System.Runtime.Serialization

Namespace TORTERIOGraphObjects
    ''' <summary>
    ''' Attribut eines Blocks (ISHGGroupInstance): ein Text mit TextType Attribute, dessen Inhalt
    ''' über AcadTag aus den verknüpften Themenwerten kommt. Unsichtbare Attribute werden nicht
    ''' gezeichnet und bekommen keinen Griffpunkt.
    ''' </summary>
    <Serializable()>
    Public Class ISHGAttribute : Inherits ISHGSingleText

        Protected pAcadTag As String
        ''' <summary>
        ''' New attributes start visible.
        ''' </summary>
        Protected pInvisible As Boolean = False
        Protected pParentElementName As String

        Public Sub New(Name As String, Point As TORTERIOGeometrics.TORTERIOPoint, Text As String)
            ' The base receives "ATTRIBUTE" as its second argument; text and position are set
            ' afterwards on the inherited fields.
            MyBase.New(Name, "ATTRIBUTE")
            pText = Text
            Me.X = Point.X
            Me.Y = Point.Y
            pTextType = TextTypes.Attribute
        End Sub

        Public Sub New(info As SerializationInfo, context As StreamingContext)
            MyBase.New(info, context)
            ' Reset after the base restores state, so a stored text type cannot override it.
            pTextType = TextTypes.Attribute
        End Sub

        <System.ComponentModel.DisplayName("Attributname"),
         System.ComponentModel.Category("Attribut")>
        Public Property AcadTag As String
            Get
                Return pAcadTag
            End Get
            Set(value As String)
                ' Stored as given; the setter does no check against the linked values.
                pAcadTag = value
            End Set
        End Property

        <System.ComponentModel.DisplayName("Unsichtbar"),
         System.ComponentModel.Category("Attribut"),
         System.ComponentModel.TypeConverter(GetType(TORTERIO.TypeConverters.BooleanConverter))>
        Public Property Invisible As Boolean
            Get
                Return pInvisible
            End Get
            Set(value As Boolean)
                pInvisible = value
            End Set
        End Property

        ''' <summary>Name des Blocks (ISHGGroupInstance), zu dem das Attribut gehört.</summary>
        <System.ComponentModel.Browsable(False)>
        Public Property ParentElementName As String
            Get
                Return pParentElementName
            End Get
            Set(value As String)
                pParentElementName = value
            End Set
        End Property

        <System.ComponentModel.Browsable(False)>
        Public Overrides ReadOnly Property GraphObjectType As GraphObjectType
            Get
                ' Reports Attribute rather than the base's type, so code switching on
                ' GraphObjectType treats it as an attribute.
                Return BeldeTo.GraphObjectType.Attribute
            End Get
        End Property

        Public Overrides Sub Draw(ntr As NativeTextRenderer)
            ' Returns before the base draws anything for the text.
            If pInvisible Then Exit Sub
            MyBase.Draw(ntr)
        End Sub

    End Class

End Namespace
