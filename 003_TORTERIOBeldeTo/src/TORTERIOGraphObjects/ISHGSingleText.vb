' Represents a single-line text object that draws itself through a NativeTextRenderer. Draw
' combines the object's rotation, the transform Matrix and the document's rotation into a screen
' anchor and an angle. It skips text that would be too small on screen and caches the measured
' extent in CAD units (pCADBounds) for GetBounds. Property setters call SetAEInfo only when a
' value actually changes, and changing Text discards the cached bounds. Move and rotate work in
' two phases: a Delta call stores a preview value and an End call applies or drops it. Font is not
' serialized directly but as a semicolon-separated string, written by Font2Str before
' serialization and read back by Str2Font in OnDeserialization.
Imports System.Runtime.Serialization
Imports System.IO
Imports System.Security.Permissions

Namespace TORTERIOGraphObjects
    <Serializable()>
    Public Class ISHGSingleText : Inherits ISHGBase : Implements ISerializable : Implements IDeserializationCallback

#Region "Type Definitions"
        Enum TextTypes
            SingleText
            Attribute
        End Enum

#End Region


#Region "Private Member Variables"
        ''' <summary>
        ''' pFont is NonSerialized; pFontStr is the persisted form from which it is rebuilt after
        ''' loading.
        ''' </summary>
        Protected pText As String
        <NonSerialized>
        Protected pFont As Font
        Protected pFontStr As String = ""
        Protected pCadHeight As Double = 1.0#
        Protected pTextHeight As Double = 1.0#
        ''' <summary>
        ''' A width factor of 0.0 is passed to the renderer and to the measuring call unchanged.
        ''' </summary>
        Protected pWidthFactor As Double = 0.0#
        Protected pUpsideDown As Boolean = False
        Protected pBackwards As Boolean = False
        Protected pAlignment As Integer = 7
        Protected pAlignmentPoint As TORTERIO.TORTERIOGeometrics.TORTERIOPoint
        Protected pAcadBound As Drawing.RectangleF
        <NonSerialized>
        Protected pTextType As TextTypes = TextTypes.SingleText

        ''' <summary>
        ''' These fields are runtime state only: the last font built, the last screen anchor, the
        ''' cached CAD extent, the rotation preview and a base point.
        ''' </summary>
        <NonSerialized> Private pScaledFont As Font
        <NonSerialized> Private pLastScreenPoint As PointF
        <NonSerialized> Private pCADBounds As TORTERIOGeometrics.TORTERIORectangle
        <NonSerialized> Private pRotateDelta As Double = 0.0#
        <NonSerialized> Private pOrgBasePoint As TORTERIOGeometrics.TORTERIOPoint
#End Region

#Region "Public Properties"

        <System.ComponentModel.DisplayName("Schriftart"),
         System.ComponentModel.Category("Textinfo")>
        Public Property Font As Font
            Set(value As Font)
                ' The change is compared by reference, so assigning an equal but distinct Font
                ' still counts as a change.
                If value Is pFont Then
                Else
                    SetAEInfo()
                End If
                pFont = value
                ' The value must not be Nothing, because Font2Str reads its members to keep
                ' pFontStr in step.
                Font2Str()
            End Set
            Get
                Return pFont
            End Get
        End Property

        ''' <summary>
        ''' Ermöglicht den Text über das PropertyGrid zu erfassen und zu editieren und unterstützt die Windows-Standardisierten
        ''' Zeichenoperationen von CR und LF (vbcr / vblf).
        ''' </summary>
        <System.ComponentModel.DisplayName("Text"),
         System.ComponentModel.Category("Textinfo"),
         System.ComponentModel.Editor(GetType(TORTERIO.UIEditors.LongTextEditorClass), GetType(System.Drawing.Design.UITypeEditor))>
        Public Property Text As String
            Set(value As String)
                If value = pText Then
                Else
                    SetAEInfo()
                    ' Discarding the cached extent makes the next Draw measure the new text again.
                    pCADBounds = Nothing
                End If
                pText = value
            End Set
            Get
                Return pText
            End Get
        End Property

        <System.ComponentModel.DisplayName("CAD Texthöhe"),
         System.ComponentModel.Category("Textinfo")>
        Public Property CadHeight As Double
            Set(value As Double)
                ' Values of zero or below are silently ignored, so the height stays positive.
                If value > 0.0# Then
                    If value = pCadHeight Then
                    Else
                        SetAEInfo()
                    End If
                    pCadHeight = value
                End If
            End Set
            Get
                Return pCadHeight
            End Get
        End Property

        <System.ComponentModel.DisplayName("CAD Abmessungen"),
         System.ComponentModel.Category("Textinfo")>
        Public Property CadBounds As TORTERIOGeometrics.TORTERIORectangle
            Set(value As TORTERIOGeometrics.TORTERIORectangle)
                pCADBounds = value
            End Set
            Get
                Return pCADBounds
            End Get
        End Property

        <System.ComponentModel.DisplayName("Ausrichtung"),
         System.ComponentModel.Category("Textinfo"),
         System.ComponentModel.TypeConverterAttribute(GetType(TORTERIO.TypeConverters.BooleanConverter))>
        Public Property Alignment As TextAlign
            Set(value As TextAlign)
                If value = pAlignment Then
                Else
                    SetAEInfo()
                End If
                ' Alignment is kept as an Integer, so the enum value is stored as its number.
                pAlignment = value
            End Set
            Get
                Return pAlignment
            End Get
        End Property

        <System.ComponentModel.DisplayName("Texthöhe"),
         System.ComponentModel.Category("Textinfo"),
         System.ComponentModel.TypeConverterAttribute(GetType(TORTERIO.TypeConverters.BooleanConverter))>
        Public Property TextHeight As Double
            Set(value As Double)
                If value = pTextHeight Then
                Else
                    SetAEInfo()
                End If
                pTextHeight = value
            End Set
            Get
                Return pTextHeight
            End Get
        End Property

        <System.ComponentModel.DisplayName("Breitenfaktor"),
         System.ComponentModel.Category("Textinfo"),
         System.ComponentModel.TypeConverterAttribute(GetType(TORTERIO.TypeConverters.BooleanConverter))>
        Public Property WidthFactor As Double
            Set(value As Double)
                If value = pWidthFactor Then
                Else
                    SetAEInfo()
                End If
                pWidthFactor = value
            End Set
            Get
                Return pWidthFactor
            End Get
        End Property

        <System.ComponentModel.DisplayName("Auf dem Kopf"),
         System.ComponentModel.Category("Textinfo"),
         System.ComponentModel.TypeConverterAttribute(GetType(TORTERIO.TypeConverters.BooleanConverter))>
        Public Property UpsideDown As Boolean
            Set(value As Boolean)
                If value = pUpsideDown Then
                Else
                    SetAEInfo()
                End If
                pUpsideDown = value
            End Set
            Get
                Return pUpsideDown
            End Get
        End Property

        <System.ComponentModel.DisplayName("Rückwärts"),
         System.ComponentModel.Category("Textinfo"),
         System.ComponentModel.TypeConverterAttribute(GetType(TORTERIO.TypeConverters.BooleanConverter))>
        Public Property Backwards As Boolean
            Set(value As Boolean)
                If value = pBackwards Then
                Else
                    SetAEInfo()
                End If
                pBackwards = value
            End Set
            Get
                Return pBackwards
            End Get
        End Property

        <System.ComponentModel.DisplayName("Autocad Bound"),
         System.ComponentModel.Category("Textinfo"),
         System.ComponentModel.TypeConverterAttribute(GetType(TORTERIO.TypeConverters.BooleanConverter))>
        Public Property AcadBound As Drawing.RectangleF
            Set(value As Drawing.RectangleF)
                If value = pAcadBound Then
                Else
                    SetAEInfo()
                End If
                pAcadBound = value
            End Set
            Get
                Return pAcadBound
            End Get
        End Property

        <System.ComponentModel.DisplayName("Ausrichtungs Punkt"),
         System.ComponentModel.Category("Textinfo"),
         System.ComponentModel.TypeConverterAttribute(GetType(TORTERIO.TypeConverters.BooleanConverter))>
        Public Property AlignmentPoint As TORTERIOGeometrics.TORTERIOPoint
            Set(value As TORTERIOGeometrics.TORTERIOPoint)
                If value Is pAlignmentPoint Then
                Else
                    SetAEInfo()
                End If
                pAlignmentPoint = value
            End Set
            Get
                Return pAlignmentPoint
            End Get
        End Property

        <System.ComponentModel.Browsable(False)>
        Public Property OrgBasePoint As TORTERIOGeometrics.TORTERIOPoint
            Get
                Return pOrgBasePoint
            End Get
            Set(value As TORTERIOGeometrics.TORTERIOPoint)
                pOrgBasePoint = value
            End Set
        End Property

        <System.ComponentModel.Browsable(False)>
        Public ReadOnly Property ScaledFont(Optional useMatrix As Boolean = False) As Font
            Get
                ' A new Font is built on every read from TextHeight converted to screen distance,
                ' keeping the family and style of pFont, so pFont must already be set.
                Dim fontSize As Single = CSng(Document.TransformDist2d(TextHeight))
                pScaledFont = New Drawing.Font(pFont.FontFamily, fontSize, pFont.Style)
                Return pScaledFont
            End Get
        End Property

        <System.ComponentModel.Browsable(False)>
        Public ReadOnly Property TextType As TextTypes
            Get
                Return pTextType
            End Get
        End Property

        <System.ComponentModel.Browsable(False)>
        Public ReadOnly Property LastScreenPoint As PointF
            Get
                Return pLastScreenPoint
            End Get
        End Property

        <System.ComponentModel.Browsable(False)>
        Public Overrides ReadOnly Property GraphObjectType As GraphObjectType
            Get
                Return BeldeTo.GraphObjectType.SingleText
            End Get
        End Property

#End Region

#Region "Konstruktor"

        Public Sub New()
            MyBase.New("", "SINGLETEXT")
            pText = "Text123"
        End Sub

        Public Sub New(Point As TORTERIOGeometrics.TORTERIOPoint, Text As String)
            MyBase.New("", "SINGLETEXT")
            pText = Text
            Me.X = Point.X
            Me.Y = Point.Y
        End Sub

        Public Sub New(Name As String, Point As TORTERIOGeometrics.TORTERIOPoint, Text As String)
            MyBase.New(Name, "SINGLETEXT")
            pText = Text
            Me.X = Point.X
            Me.Y = Point.Y
        End Sub

        Protected Friend Sub New(name As String, gObjName As String)
            MyBase.New(name, gObjName)
        End Sub

#End Region

#Region "Methods"

        Public Overrides Sub Draw(g As System.Drawing.Graphics)
            If g Is Nothing Then Exit Sub
            ' The incoming transform is cloned and put back after rendering, so g leaves this
            ' method with the transform it came in with.
            Dim saveMatrix As Drawing2D.Matrix = g.Transform.Clone
            Using ntr As New NativeTextRenderer(g, Document.IsPrinting)
                Draw(ntr)
            End Using
            g.ResetTransform()
            g.Transform = saveMatrix
        End Sub

        Public Overridable Overloads Sub Draw(ntr As NativeTextRenderer)
            Try
                ' Drawing stops when the document turns text off or the layer is not plottable.
                ' Any exception below also ends drawing of this text silently.
                If Not Document Is Nothing AndAlso Not Document.DrawText Then Exit Sub
                If ntr Is Nothing Or Not LayerPlotable Then Exit Sub

                Dim textToDraw As String() = GetTextToDraw()
                Dim fontSize As Single = CSng(Document.TransformDist2d(TextHeight))
                ' For SingleText, objRot is the matrix rotation plus the document rotation in
                ' degrees. For Attribute it is 0, and the document rotation is subtracted directly
                ' in the next line instead.
                Dim objRot As Double = If(TextType = TextTypes.SingleText, If(Matrix Is Nothing, 0.0#, Matrix.RotateAngle) + Math.RadToDegree(Me.Document.Rotation), 0.0#)
                ' Example: Rotation 30, no matrix, document rotation 0 and no pending delta give
                ' objRot 0 and drawAngle -30. RotateEnd subtracts the delta from Rotation, and
                ' -(Rotation - d) equals -Rotation + d, so the preview angle matches the final
                ' angle.
                Dim drawAngle As Double = -Rotation + pRotateDelta - If(TextType = TextTypes.SingleText, objRot, Math.RadToDegree(Me.Document.Rotation))
                Dim scaleX As Double = 1.0#
                Dim scaleY As Double = 1.0#
                Dim screenPoint As PointF
                Dim point2d As TORTERIOGeometrics.TORTERIOPoint = Me

                ' Fixed-screen text ignores the CAD position and transforms and uses its stored
                ' screen point as it is.
                If pFixedScreen Then
                    screenPoint = pScreenPoint.ToPointF
                Else
                    If Not Matrix Is Nothing AndAlso Not Matrix.IsIdentity Then
                        If TextType = TextTypes.SingleText Then
                            scaleX = Matrix.ScaleX
                            scaleY = Matrix.ScaleY
                        End If
                        ' The anchor is rotated about the origin by objRot, then offset and scaled
                        ' by the matrix, then rotated about the document's rotation null point.
                        ' This order mirrors how the angle was built above.
                        If objRot <> 0.0# Then point2d = Math.RotateVector(New TORTERIOGeometrics.TORTERIOPoint(0.0#, 0.0#), point2d, Math.DegreeToRad(objRot))
                        point2d = New Matrix3(Matrix.OffsetX, Matrix.OffsetY, scaleX, scaleY, 0.0#).ConvertPoint(point2d)
                        If Me.Document.Rotation <> 0.0# Then point2d = Math.RotateVector(Document.TransformPointCAD(Document.RotationNullPoint), point2d, Me.Document.Rotation)
                    End If
                    screenPoint = pDocument.TransformPoint(point2d)
                End If
                ' Text is skipped on screen when its pixel height is 5.5 or less. Example: height
                ' 4 at scale 1 and DPI scale 1 is not drawn, but when printing it still is.
                If Not Document.IsPrinting AndAlso (fontSize * scaleX * ntr.DpiScale) <= 5.5 Then Exit Sub
                Dim iFont As Font = ScaledFont
                pLastScreenPoint = screenPoint
                ' Bounds are measured once from the first line and the current screen anchor, and
                ' reused until Text is changed.
                If pCADBounds Is Nothing Then pCADBounds = CalculateCADBounds(ntr, screenPoint.X, screenPoint.Y, iFont, textToDraw(0), drawAngle, Me.WidthFactor)
                Dim correctedPoint As PointF = screenPoint
                ' Outside printing, only the anchor point is tested against the viewport, so text
                ' whose anchor is off screen is not drawn even if part of it would be visible.
                If Document.IsPrinting OrElse correctedPoint.X > Document.ViewPortScreen.Left AndAlso correctedPoint.X < Document.ViewPortScreen.Right AndAlso screenPoint.Y > Document.ViewPortScreen.Bottom AndAlso screenPoint.Y < Document.ViewPortScreen.Top Then
                    ' Only the first line from GetTextToDraw is rendered.
                    ntr.DrawString(textToDraw(0), iFont, Color, correctedPoint, drawAngle, scaleX, scaleY, UpsideDown, Backwards, Me.WidthFactor, False, Nothing)
                End If
            Catch ex As Exception

            End Try

        End Sub

        ''' <summary>
        ''' Shifts a base point by the bounds according to Alignment. Only BaseRight, MiddleCenter,
        ''' MiddleLeft and MiddleRight move it. Example: MiddleCenter with 40x10 bounds turns
        ''' (100,50) into (80,45).
        ''' </summary>
        Private Function CorrectBasePointFromAlign(basePoint As PointF, bounds As RectangleF) As PointF
            Dim retVal As New PointF(basePoint.X, basePoint.Y)
            Select Case Alignment
                Case TextAlign.BaseRight
                    retVal.X += bounds.Width
                Case TextAlign.MiddleCenter
                    retVal.X -= (bounds.Width / 2)
                    retVal.Y -= (bounds.Height / 2)
                Case TextAlign.MiddleLeft
                    retVal.Y -= (bounds.Height / 2)
                Case TextAlign.MiddleRight
                    retVal.X -= bounds.Width
                    retVal.Y -= (bounds.Height / 2)
                Case TextAlign.TopCenter
                Case TextAlign.TopRight
                Case TextAlign.BaseAlign
                Case TextAlign.BottomAlign
                Case TextAlign.MiddleAlign
                Case TextAlign.TopAlign
                Case TextAlign.BaseFit
                Case TextAlign.BottomFit
                Case TextAlign.MiddleFit
                Case TextAlign.TopFit
                Case TextAlign.BaseMid
                Case TextAlign.BottomMid
                Case TextAlign.MiddleMid
                Case TextAlign.TopMid
            End Select
            Return retVal
        End Function

        Protected Function GetTextToDraw() As String()
            Dim retvals(0) As String
            Dim work As String = pText
            If work Is Nothing Then work = ""
            work = ReplaceAcadSonderZeichen(work)
            ' The literal two characters backslash-n take precedence over CR/LF. Each separator
            ' becomes "|" and empty pieces are dropped. Example: "A\nB" gives {"A","B"}. A "|"
            ' already in the text also splits the string.
            If work.Contains("\n") Then
                retvals = work.Replace("\n", "|").Split("|".ToCharArray, StringSplitOptions.RemoveEmptyEntries)
            ElseIf work.Contains(vbCrLf) Then
                retvals = work.Replace(vbCrLf, "|").Split("|".ToCharArray, StringSplitOptions.RemoveEmptyEntries)
            Else
                retvals(0) = work
            End If
            Return retvals
        End Function

        Protected Function CalculateCADBounds(ntr As NativeTextRenderer, x As Double, y As Double, font As Drawing.Font, str As String, Optional rotation As Double = 0.0#, Optional breite As Double = 0.0#) As TORTERIOGeometrics.TORTERIORectangle
            ' The rotation is rounded to whole degrees by CInt before measuring.
            Dim textSize As Size = ntr.MeasureString(str, font, CInt(rotation), breite)
            Dim p1 As New PointF
            p1.X = CSng(x)
            p1.Y = CSng(y)
            Dim p2 As New PointF
            p2.X = p1.X + textSize.Width
            p2.Y = p1.Y + textSize.Height
            ' The rectangle runs from the screen anchor to the anchor plus the measured size, with
            ' both corners converted back to CAD coordinates so it stays valid when the view
            ' changes.
            Return New TORTERIOGeometrics.TORTERIORectangle(Document.TransformPointCAD(p1), Document.TransformPointCAD(p2))
        End Function

        Public Overrides Function GetBounds() As RectangleF
            ' Until Draw has cached pCADBounds, the function ends without a Return and so yields
            ' an empty RectangleF.
            If Not pCADBounds Is Nothing Then
                Return New System.Drawing.RectangleF(Document.TransformPoint(pCADBounds.Location), New SizeF(Document.TransformDist2d(pCADBounds.Width), Document.TransformDist2d(pCADBounds.Heigth)))
            End If
        End Function

        ''' <summary>
        ''' Ermöglicht Übergangsweise die Autocadsonderzeichen zu konvertieren - außerhalb der Klasse in den Programmen nötig
        ''' da die Handler der Controls die Zeichen zuweisen. 
        ''' </summary>
        Private Function ReplaceAcadSonderZeichen(text As String) As String
            Dim str As String = text
            Try
                ' Each code is replaced in upper and lower case. Example: "45%%d" becomes "45°".
                str = str.Replace("%%D", "°")
                str = str.Replace("%%d", "°")
                str = str.Replace("%%C", "Ø")
                str = str.Replace("%%c", "Ø")
                str = str.Replace("%%P", "±")
                str = str.Replace("%%p", "±")
            Catch ex As Exception

            End Try
            Return str
        End Function


        Public Overrides Function PointInObject(Point As TORTERIOGeometrics.TORTERIOPoint) As Boolean
            'Prüft ob der Punkt innerhalb des Textes liegt
            Dim retVal As Boolean = False
            If Document.Graph Is Nothing Then Exit Function
            Dim cornerPoint As PointF = Document.TransformPoint(Me)
            ' The query point is rotated about the text's screen anchor by pRot, converted from
            ' degrees to radians, so an axis-aligned box test can be used below.
            Point = Math.RotateVector(TORTERIOGeometrics.TORTERIOPoint.FromPointF(cornerPoint), Point, (Me.pRot * System.Math.PI / 180))
            Dim iFont As Font = ScaledFont
            ' Without a drawing surface or a font the result stays False.
            If iFont Is Nothing Then Exit Function
            Dim size As SizeF
            Try
                ' If measuring fails, size stays zero and only the exact anchor point counts as a
                ' hit.
                size = Document.Graph.MeasureString(pText, iFont)
            Catch ex As Exception
            End Try
            If Point.X >= cornerPoint.X And Point.X <= (cornerPoint.X + size.Width) Then
                If Point.Y >= cornerPoint.Y And Point.Y <= (cornerPoint.Y + size.Height) Then
                    retVal = True
                End If
            End If
            Return retVal
        End Function

        Public Overrides Function PointOnObject(Point As TORTERIOGeometrics.TORTERIOPoint) As Integer
            Return -1
        End Function

        Public Overrides Function AreaIntersects(area() As TORTERIOGeometrics.TORTERIOPoint) As Boolean
            ' Nothing converts to False for Boolean, so area selection never matches a text.
            Return Nothing
        End Function

        Public Overrides Sub DeselectMe()
            Document.SuspendAE()
            ' The grip key is the name followed by "STXT_0". For example, a text named "T1" uses
            ' "T1STXT_0", the same key that SelectMe adds.
            Document.GripPoints.Remove(Me.Name & "STXT_" & 0)
            pSelected = False
            Me.Document.RemoveSelectedObject(Me, False)
            ' Events are resumed before subscribers hear about the selection change, so they see
            ' the finished state.
            Document.ResumeAE()
            Document.NotifySelectionChangedSubscribers()
            ' A polyline parent is flagged to redraw on deselect and unflagged on select.
            If Not Parent Is Nothing AndAlso TypeOf Parent Is ISHGPolyLine Then
                DirectCast(Parent, ISHGPolyLine).M_Redraw = True
            End If
        End Sub

        Public Overrides Sub SelectMe(Optional MultiSelect As Boolean = False)
            Document.SuspendAE()
            ' An existing grip under this key means the text is already selected, so nothing is
            ' added twice.
            If Document.GripPoints(Me.Name & "STXT_" & 0) Is Nothing Then
                If ShowGripPoints Then Document.GripPoints.Add(New ISHGGripPoint(New TORTERIOGeometrics.TORTERIOPoint(Me.X, Me.Y, 0.0#), Document, -1, Me, pIsReadonly), Me.Name & "STXT_" & 0)
                Document.Add2SelectedObject(Me, False, MultiSelect)
                pSelected = True
                Document.NotifySelectionChangedSubscribers()
            End If
            Document.ResumeAE()
            If Not Parent Is Nothing AndAlso TypeOf Parent Is ISHGPolyLine Then
                DirectCast(Parent, ISHGPolyLine).M_Redraw = False
            End If
        End Sub

        Public Overrides Sub AddChild(Child As ISHGBase)
            pChilds.Add(Child.Name, Child.Name)
            SetAEInfo()
        End Sub

        Public Overrides Sub RemoveChild(Child As ISHGBase)
            pChilds.Remove(Child.Name)
            SetAEInfo()
        End Sub

        Public Overrides Sub UpdateChilds()
            SetAEInfo()
        End Sub

        Public Overrides Sub MoveDelta(Point As TORTERIOGeometrics.TORTERIOPoint)
            pMoveDelta = Point
            Document.NotifySubscribers(Nothing, Nothing)
        End Sub

        Public Overrides Sub MoveEnd()
            ' MoveDelta must have run first, because the stored delta is read here and then
            ' cleared.
            pX += pMoveDelta.X
            pY += pMoveDelta.Y
            pMoveDelta = Nothing
        End Sub

        Public Overrides Sub RotateDelta(radDegree As Double)
            pRotateDelta = radDegree
        End Sub

        Public Overrides Sub RotateEnd(abort As Boolean)
            If Not abort Then
                Rotation -= pRotateDelta
            End If
            ' The preview delta is cleared in both cases, so an aborted rotation leaves Rotation
            ' unchanged.
            pRotateDelta = 0.0#
        End Sub

        Protected Function Font2Str() As String
            Dim sep As String = ";"
            pFontStr = ""
            ' The field order fixes the indices that Str2Font reads: 1 is the family name, 6 is
            ' Size and 11 is Style as an integer. The trailing separator leaves an empty last
            ' element.
            pFontStr &= pFont.Bold & sep
            pFontStr &= pFont.FontFamily.Name & sep
            pFontStr &= pFont.Height & sep
            pFontStr &= pFont.IsSystemFont & sep
            pFontStr &= pFont.Italic & sep
            pFontStr &= pFont.Name & sep
            pFontStr &= pFont.Size & sep
            pFontStr &= pFont.SizeInPoints & sep
            pFontStr &= pFont.Strikeout & sep
            pFontStr &= pFont.SystemFontName & sep
            pFontStr &= pFont.Underline & sep
            pFontStr &= CInt(pFont.Style) & sep
            Return pFontStr
        End Function

        Protected Function Str2Font() As Font
            Dim timer As Date = Date.Now
            Dim newFont As Font
            If pFontStr.Length > 0 Then
                Dim strData() As String = pFontStr.Split(";")
                Dim fTyp As String = strData(1)
                Dim fGr As String = strData(6)
                Dim fStyle As FontStyle = FontStyle.Regular
                ' Prefixing "0" turns an empty style field into 0 (Regular). Example: "3" becomes
                ' "03", which is 3 (Bold or Italic).
                fStyle = CInt("0" & strData(11))
                newFont = New Drawing.Font(fTyp, CSng(fGr), fStyle)
            Else
                ' With no stored string, Arial 12 is used.
                newFont = New Drawing.Font("Arial", 12.0!)
            End If
            Return newFont
        End Function

#End Region

#Region "De/Serialisierung"

        ''' <summary>
        ''' Erzeugt einen Text aus dem Serializationsstream statt des Standard-Konstruktors
        ''' </summary>
        Public Sub New(info As SerializationInfo, context As StreamingContext)
            MyBase.New()
            SetObjectDataInternal(info, context)
        End Sub

        ''' <summary>
        ''' Serialisiert eigene Members in den Serializations-Stream
        ''' </summary>
        Public Overridable Sub GetObjectData(info As SerializationInfo, context As StreamingContext) Implements ISerializable.GetObjectData
            ' pFont itself is NonSerialized, so its string form is refreshed first to capture the
            ' current font for OnDeserialization.
            Font2Str()
            GetObjectDataInternal(info, context)
        End Sub

        Public Overridable Sub OnDeserialization(sender As Object) Implements IDeserializationCallback.OnDeserialization
            If Not pLayer Is Nothing Then LayerName = pLayer.Name
            ' The font is rebuilt here, after loading, because only pFontStr was restored from the
            ' stream.
            pFont = Str2Font()
        End Sub
#End Region

#Region "ICopyAble"
        Public Overrides Function Copy() As Object
            ' Me is passed as the position and the new object is registered with the document. The
            ' copy shares the same Font instance. pTextType and the cached bounds are not copied,
            ' so the copy measures itself again on its first draw.
            Dim Obj As ISHGSingleText = pDocument.AddSingleText("", Me, pText)
            Obj.pFont = pFont
            Obj.pCadHeight = pCadHeight
            Obj.pRot = pRot
            Obj.pTextHeight = pTextHeight
            Obj.pWidthFactor = pWidthFactor
            Obj.pUpsideDown = pUpsideDown
            Obj.pBackwards = pBackwards
            Obj.pAlignment = pAlignment
            Obj.pAlignmentPoint = pAlignmentPoint
            Obj.pAcadBound = pAcadBound

            If pAttachedObjects IsNot Nothing Then Obj.pAttachedObjects = DirectCast(pAttachedObjects, ICopyAble).Copy
            Return Obj
        End Function

#End Region

    End Class

End Namespace
