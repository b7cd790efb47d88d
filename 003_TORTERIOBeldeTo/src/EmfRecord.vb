Imports System.Drawing.Imaging
Imports System.IO

''' <summary>
''' Ein Datensatz einer EMF-Datei: Typ, vollständige Bytes (BufferAll, mit 8 Byte Kopf aus Typ
''' und Größe) und die Daten nach dem Kopf (Buffer). Dazu Leser für Ganzzahlen (little endian).
''' </summary>
Public Class EmfRecord
    Private Const HeaderSize As Integer = 8

    Public ReadOnly Property RecordType As EmfPlusRecordType
    Public ReadOnly Property Buffer As Byte()
    Public ReadOnly Property BufferAll As Byte()
    ''' <summary>Lage des Datensatzes in der Datei.</summary>
    Public ReadOnly Property Offset As Integer

    ''' <summary>Ist buffer Nothing, wird er aus bufferAll ohne den Kopf gebildet.</summary>
    Public Sub New(type As Integer, buffer() As Byte, bufferAll() As Byte, offset As Integer)
        RecordType = CType(type, EmfPlusRecordType)
        Me.BufferAll = bufferAll
        Me.Offset = offset
        If buffer Is Nothing AndAlso bufferAll IsNot Nothing AndAlso bufferAll.Length >= HeaderSize Then
            buffer = New Byte(bufferAll.Length - HeaderSize - 1) {}
            Array.Copy(bufferAll, HeaderSize, buffer, 0, buffer.Length)
        End If
        Me.Buffer = buffer
    End Sub

    ''' <summary>Liest 4 Byte ab offset aus dem Datenstrom; am Ende des Stroms -1.</summary>
    Public Shared Function GetInt32(stream As Stream, offset As Integer) As Integer
        Dim bytes(3) As Byte
        stream.Position = offset
        If stream.Read(bytes, 0, 4) < 4 Then Return -1
        Return BitConverter.ToInt32(bytes, 0)
    End Function

    Public Shared Function GetInt32(data() As Byte, offset As Integer) As Integer
        Return BitConverter.ToInt32(data, offset)
    End Function

    Public Shared Function GetUInt32(data() As Byte, offset As Integer) As UInteger
        Return BitConverter.ToUInt32(data, offset)
    End Function

    Public Shared Function GetInt16(data() As Byte, offset As Integer) As Short
        Return BitConverter.ToInt16(data, offset)
    End Function

    Public Shared Function GetUInt16(data() As Byte, offset As Integer) As UShort
        Return BitConverter.ToUInt16(data, offset)
    End Function

End Class

''' <summary>
''' Schrift aus einem EMR_EXTCREATEFONTINDIRECTW-Datensatz (ohne Kopf): Objektnummer ihFont, dann
''' LOGFONTW (Höhe, Breite, Winkel in 1/10 Grad, Gewicht, kursiv, unterstrichen, durchgestrichen,
''' Schriftname).
''' </summary>
Public Class EmfFont
    Public ReadOnly Property RecordType As EmfPlusRecordType
    Public ReadOnly Property ihFont As Integer
    ''' <summary>Drehung der Zeichen in Grad.</summary>
    Public ReadOnly Property Orientation As Single
    ''' <summary>Höhe aus LOGFONT (Betrag) in logischen Einheiten.</summary>
    Public ReadOnly Property Size As Single
    ''' <summary>Geviert-Höhe: bei negativer LOGFONT-Höhe diese, sonst die Zellhöhe ohne internen Abstand.</summary>
    Public ReadOnly Property EMSize As Single
    Public ReadOnly Property FaceName As String
    Public ReadOnly Property Style As FontStyle

    Public Sub New(recordType As EmfPlusRecordType, buffer() As Byte, offset As Integer)
        Me.RecordType = recordType
        ihFont = EmfRecord.GetInt32(buffer, offset)
        Dim lfHeight As Integer = EmfRecord.GetInt32(buffer, offset + 4)
        Orientation = EmfRecord.GetInt32(buffer, offset + 16) / 10.0F
        Dim weight As Integer = EmfRecord.GetInt32(buffer, offset + 20)
        Style = If(weight >= 700, FontStyle.Bold, FontStyle.Regular) Or
                If(buffer(offset + 24) <> 0, FontStyle.Italic, FontStyle.Regular) Or
                If(buffer(offset + 25) <> 0, FontStyle.Underline, FontStyle.Regular) Or
                If(buffer(offset + 26) <> 0, FontStyle.Strikeout, FontStyle.Regular)
        FaceName = System.Text.Encoding.Unicode.GetString(buffer, offset + 32, System.Math.Min(64, buffer.Length - offset - 32)).Split(ChrW(0))(0)
        Size = System.Math.Abs(lfHeight)
        EMSize = Size
        If lfHeight > 0 Then
            Using ff As New FontFamily(If(FaceName = "", "Arial", FaceName))
                EMSize = Size * ff.GetEmHeight(Style) / (ff.GetCellAscent(Style) + ff.GetCellDescent(Style))
            End Using
        End If
    End Sub

    ''' <summary>Die Schrift in der angegebenen Größe (Pixel).</summary>
    Public Function GetFont(size As Single) As Font
        Return New Font(If(FaceName = "", "Arial", FaceName), size, Style, GraphicsUnit.Pixel)
    End Function

End Class
