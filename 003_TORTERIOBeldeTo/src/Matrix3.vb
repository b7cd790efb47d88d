' Holds a 2D affine transform: a 2×2 rotation/scale part plus X and Y offsets, with M31 to M33 set
' only by Identity and read by no conversion. It maps drawing points through ConvertPoint,
' ConvertCoords and ConvertPoints, and serializes itself field by field through reflection.
' pIsIdentity gates every conversion, and only the five-argument constructor clears it. Changing a
' default-constructed instance through the properties, Rotate, Scale or Translate therefore still
' leaves conversions returning their input unchanged.
Imports System.Drawing.Drawing2D
Imports System.Drawing
Imports TORTERIO.TORTERIOGeometrics

<Serializable> _
Public Class Matrix3
    Implements Runtime.Serialization.ISerializable, Runtime.Serialization.IDeserializationCallback

#Region "Atributtes"
    Private m_m11 As Double
    Private m_m12 As Double
    Private m_offsetx As Double
    Private m_m21 As Double
    Private m_m22 As Double
    Private m_offsety As Double
    Private m_m31 As Double
    Private m_m32 As Double
    Private m_m33 As Double

    ''' <summary>
    ''' Recorded by Scale and Rotate for the read-only properties only; the conversions use just the
    ''' matrix fields.
    ''' </summary>
    Private pScalex As Double = 1
    Private pScaleY As Double = 1
    Private pRotate As Double = 0
    Private pIsIdentity As Boolean = True

#End Region

#Region "Properties"
    Public Property M11() As Double
        Get
            Return m_m11
        End Get
        Set(value As Double)
            m_m11 = value
        End Set
    End Property

    Public Property M12() As Double
        Get
            Return m_m12
        End Get
        Set(value As Double)
            m_m12 = value
        End Set
    End Property

    Public Property OffsetX() As Double
        Get
            Return m_offsetx
        End Get
        Set(value As Double)
            m_offsetx = value
        End Set
    End Property


    Public Property M21() As Double
        Get
            Return m_m21
        End Get
        Set(value As Double)
            m_m21 = value
        End Set
    End Property

    Public Property M22() As Double
        Get
            Return m_m22
        End Get
        Set(value As Double)
            m_m22 = value
        End Set
    End Property

    Public Property OffsetY() As Double
        Get
            Return m_offsety
        End Get
        Set(value As Double)
            m_offsety = value
        End Set
    End Property


    Public Property M31() As Double
        Get
            Return m_m31
        End Get
        Set(value As Double)
            m_m31 = value
        End Set
    End Property

    Public Property M32() As Double
        Get
            Return m_m32
        End Get
        Set(value As Double)
            m_m32 = value
        End Set
    End Property

    Public Property M33() As Double
        Get
            Return m_m33
        End Get
        Set(value As Double)
            m_m33 = value
        End Set
    End Property

    Public ReadOnly Property ScaleX() As Double
        Get
            Return pScalex
        End Get
    End Property

    Public ReadOnly Property ScaleY() As Double
        Get
            Return pScaleY
        End Get
    End Property

    Public ReadOnly Property RotateAngle() As Double
        Get
            Return pRotate
        End Get
    End Property
#End Region


    ''' <summary>
    ''' Replaces the offsets rather than adding to them. They are added after the 2×2 product, so
    ''' translation applies last.
    ''' </summary>
    Public Sub Translate(x As Double, y As Double)
        OffsetX = x
        OffsetY = y
    End Sub

    ''' <summary>
    ''' Multiplies column one (M11, M21) by x and column two (M12, M22) by y, which means a point is
    ''' scaled first and then rotated. ScaleX/ScaleY keep only the last factors, not a running
    ''' product.
    ''' </summary>
    Public Sub Scale(x As Double, y As Double)
        M11 *= x
        M12 *= y
        M22 *= y
        M21 *= x
        pScalex = x
        pScaleY = y

    End Sub

    ''' <summary>
    ''' Overwrites the whole 2×2 part, so any earlier Scale is lost. This gives x' = x·cos − y·sin
    ''' and y' = x·sin + y·cos; for example, at 90° the point (1,0) maps to about (0,1).
    ''' </summary>
    Public Sub Rotate(Degree As Double)
        pRotate = Degree
        Dim pAngle As Double = Math.Math.DegreeToRad(pRotate)
        Dim sin As Double = System.Math.Sin(pAngle)
        Dim cos As Double = System.Math.Cos(pAngle)
        M11 = cos
        M12 = -sin
        M21 = sin
        M22 = cos
    End Sub

#Region "Constructors"
    Public Sub New()
        MyBase.New()
        Identity()
    End Sub


    ''' <summary>
    ''' Rotate must come before Scale because it overwrites the 2×2 part. Example with offset
    ''' (10,5), scale (2,3) and 90°: (1,1) is scaled to (2,3), rotated to (-3,2) and shifted to
    ''' (7,7). The flag is cleared even for neutral arguments.
    ''' </summary>
    Public Sub New(newOffsetX As Double, newOffsetY As Double, newScaleX As Double, newScaleY As Double, newRotateAngle As Double)
        MyBase.New()
        Identity()
        Rotate(newRotateAngle)
        Scale(newScaleX, newScaleY)
        Translate(newOffsetX, newOffsetY)
        pIsIdentity = False
    End Sub
#End Region

    Public Function IsIdentity() As Boolean
        Return pIsIdentity
    End Function


    Public Sub Identity()
        M11 = 1
        M12 = 0
        OffsetX = 0
        M21 = 0
        M22 = 1
        OffsetY = 0
        M31 = 0
        M32 = 0
        M33 = 1
        pIsIdentity = True
    End Sub

#Region "ConvertPoint"
    ''' <summary>
    ''' Returns the same instance for an identity matrix, and also when an exception is caught. A
    ''' Nothing point fails on Point.X inside the Try, so Nothing comes back unchanged.
    ''' </summary>
    Public Function ConvertPoint(Point As TORTERIOPoint) As TORTERIOPoint
        Try
            If IsIdentity() Then
                Return Point
            Else
                Dim x As Double = Point.X
                Dim y As Double = Point.Y
                Dim newX As Double = x * M11 + y * M12 + OffsetX
                Dim newY As Double = x * M21 + y * M22 + OffsetY
                Return New TORTERIOPoint(newX, newY)
            End If
        Catch ex As Exception
            Return Point
        End Try

    End Function


    ''' <summary>
    ''' The originals are copied first because the new x would otherwise feed into the y result.
    ''' Unlike ConvertPoint, there is no exception handler.
    ''' </summary>
    Sub ConvertCoords(ByRef x As Double, ByRef y As Double)
        If (Not IsIdentity()) Then
            Dim tmpx As Double = x
            Dim tmpy As Double = y
            x = tmpx * M11 + tmpy * M12 + OffsetX
            y = tmpx * M21 + tmpy * M22 + OffsetY

        End If
    End Sub


    ''' <summary>
    ''' An identity matrix returns the input array itself. Otherwise a new array of equal length is
    ''' returned, in which Nothing elements stay Nothing through ConvertPoint.
    ''' </summary>
    Public Function ConvertPoints(points() As TORTERIOPoint) As TORTERIOPoint()
        If IsIdentity() Then
            Return points
        Else
            Dim retVals(points.Length - 1) As TORTERIOPoint
            For intLp = 0 To points.Length - 1
                Dim tmpPoint = ConvertPoint(points(intLp))
                retVals(intLp) = tmpPoint
            Next
            Return retVals
        End If

    End Function

#End Region

#Region "Serialization"


    ''' <summary>
    ''' Restores each stream entry whose name matches a cached field and ignores all others. When
    ''' the entry's type name differs from the field's, the value is converted through
    ''' info.GetValue. Fields missing from the stream keep their initializer values (scales 1,
    ''' rotation 0, identity flag True) or zero.
    ''' </summary>
    Public Sub New(info As System.Runtime.Serialization.SerializationInfo, context As System.Runtime.Serialization.StreamingContext)
        If m_TypeFieldInfo Is Nothing Then
            GetClassTypeInfos()
        End If
        Dim info_enumerator As Runtime.Serialization.SerializationInfoEnumerator = info.GetEnumerator
        While info_enumerator.MoveNext
            Dim tmpFieldInfo As System.Reflection.FieldInfo = Nothing
            Dim data = info_enumerator.Current
            If m_TypeFieldInfo.ContainsKey(data.Name) Then

                tmpFieldInfo = m_TypeFieldInfo(data.Name)
                If data.ObjectType.Name = tmpFieldInfo.FieldType.Name Then
                    tmpFieldInfo.SetValue(Me, data.Value)
                Else
                    Dim Value = info.GetValue(data.Name, tmpFieldInfo.FieldType)
                    tmpFieldInfo.SetValue(Me, Value)
                End If
            End If
        End While

    End Sub


    ''' <summary>
    ''' Writes each cached field, private ones included, under its own field name. This is the same
    ''' name set the deserialization constructor looks up, so renaming a field stops existing
    ''' streams from restoring it.
    ''' </summary>
    Overridable Sub GetObjectData(info As System.Runtime.Serialization.SerializationInfo, context As System.Runtime.Serialization.StreamingContext) Implements System.Runtime.Serialization.ISerializable.GetObjectData
        If m_TypeFieldInfo Is Nothing Then
            GetClassTypeInfos()
        End If
        For Each tmpfieldInfo As System.Reflection.FieldInfo In m_TypeFieldInfo.Values
            info.AddValue(tmpfieldInfo.Name, tmpfieldInfo.GetValue(Me))
        Next
    End Sub

    ''' <summary>
    ''' Empty, so nothing is recomputed after deserialization; the flag and the scale and rotation
    ''' values come straight from the stream.
    ''' </summary>
    Overridable Sub OnDeserialization(sender As Object) Implements System.Runtime.Serialization.IDeserializationCallback.OnDeserialization

    End Sub

    <NonSerialized>
    Private Shared m_TypeFieldInfo As Dictionary(Of String, System.Reflection.FieldInfo)
    ''' <summary>
    ''' Collects the public and private instance fields of the runtime type that are not marked
    ''' NonSerialized. It fills a Shared dictionary once, on whichever serialization path runs
    ''' first, and every instance reuses it.
    ''' </summary>
    Private Sub GetClassTypeInfos()
        Dim allfields = Me.GetType.GetFields(Reflection.BindingFlags.Instance Or Reflection.BindingFlags.Public Or Reflection.BindingFlags.NonPublic)
        m_TypeFieldInfo = New Dictionary(Of String, System.Reflection.FieldInfo)
        For Ctr As Integer = 0 To allfields.Length - 1
            If Not allfields(Ctr).IsNotSerialized Then
                m_TypeFieldInfo.Add(allfields(Ctr).Name, allfields(Ctr))
            End If
        Next

    End Sub
#End Region
End Class
