' Holds one calendar appointment as plain data: an ID, subject, location and details text,
' optional start and end times, and a record-creation date.
Option Strict On
Option Explicit On
Namespace WPFCalendar
Public Class Appointment

#Region "Public Properties"

    Private _AppointmentID As Integer
    Public Property AppointmentID() As Integer
        Get
            Return _AppointmentID
        End Get
        Set(ByVal value As Integer)
            ' Every setter assigns only when the value differs, and none of them raises a change
            ' notification.
            If _AppointmentID <> value Then _AppointmentID = value
        End Set
    End Property

    Private _Subject As String
    Public Property Subject() As String
        Get
            Return _Subject
        End Get
        Set(ByVal value As String)
            ' The shared String.Equals treats Nothing and "" as different, so assigning "" over
            ' Nothing does store it.
            If Not String.Equals(_Subject, value) Then _Subject = value
        End Set
    End Property

    Private _Location As String
    Public Property Location() As String
        Get
            Return _Location
        End Get
        Set(ByVal value As String)
            If Not String.Equals(_Location, value) Then _Location = value
        End Set
    End Property

    Private _Details As String
    Public Property Details() As String
        Get
            Return _Details
        End Get
        Set(ByVal value As String)
            If Not String.Equals(_Details, value) Then _Details = value
        End Set
    End Property

    Private _StartTime As Nullable(Of DateTime)
    Public Property StartTime() As Nullable(Of DateTime)
        Get
            Return _StartTime
        End Get
        Set(ByVal value As Nullable(Of DateTime))
            ' Nullable Equals counts two empty values as equal and an empty value as unequal to
            ' any date; otherwise it compares ticks only, so a time that differs just in
            ' DateTimeKind is not stored.
            If _StartTime.Equals(value) = False Then _StartTime = value
        End Set
    End Property

    Private _EndTime As Nullable(Of DateTime)
    Public Property EndTime() As Nullable(Of DateTime)
        Get
            Return _EndTime
        End Get
        Set(ByVal value As Nullable(Of DateTime))
            If _EndTime.Equals(value) = False Then _EndTime = value
        End Set
    End Property

    Private _reccreatedDate As Date
    Public Property reccreatedDate() As Date
        Get
            Return _reccreatedDate
        End Get
        Set(ByVal value As Date)
            ' DateTime.Compare also looks only at ticks, so the same applies here.
            If DateTime.Compare(_reccreatedDate, value) <> 0 Then
                _reccreatedDate = value
            End If
        End Set
    End Property
#End Region

End Class
End Namespace
