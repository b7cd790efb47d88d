''' <summary>
''' Parameter of the PM event "submission required" of the waste management: one yearly
''' submission of an RKV ID.
''' </summary>
<Serializable(), System.Xml.Serialization.XmlRoot()>
Public Class AbfallEingabe
    <Attributes.ELDATIAId()>
    Public Property RKVId As String
    Public Property Year As Integer
    Public Property Closed As Boolean

    Public Sub New()
    End Sub

    Public Sub New(rkvId As String, year As Integer, Optional closed As Boolean = False)
        Me.RKVId = rkvId
        Me.Year = year
        Me.Closed = closed
    End Sub
End Class

''' <summary>
''' Parameter of the PM event "ImmoReports"/"Submission": the quarterly submission of the
''' property inventory (LIG-Inventar) of an RKV ID.
''' </summary>
<Serializable(), System.Xml.Serialization.XmlRoot()>
Public Class LIGInvEingabe
    <Attributes.ELDATIAId()>
    Public Property RKVId As String
    Public Property Year As Integer
    Public Property Quartal As Integer
End Class

''' <summary>
''' A column of the order mask that must be filled in a status: NullValues are the values that
''' count as empty (ATV_Bereich_Assign "ValidateColumn").
''' </summary>
Public Class ValidateableColumn
    Public Property Name As String
    Public Property NullValues As List(Of String)
End Class

''' <summary>
''' A desk occupancy row of T_FM_BELEGPERS.
''' </summary>
Public Class BelegungRow
    Public ReadOnly Property Row As DataRow

    Public Sub New(row As DataRow)
        Me.Row = row
    End Sub
End Class

Namespace PM.Parameters
    ''' <summary>
    ''' Parameter of the PM events of a work order (NewAuftrag, StatusChanged, Closed,
    ''' AusfuehrendeChanged).
    ''' </summary>
    <Serializable(), System.Xml.Serialization.XmlRoot()>
    Public Class Auftrag
        Public Property ID As Integer
        <Attributes.ELDATIAId()>
        Public Property Auftragsnummer As String
        Public Property Kurztitel As String
        Public Property Auftraggeber As String
        Public Property Bearbeiter As String
        Public Property Beginndatum As Date?
        Public Property Endedatum As Date?
        Public Property StatusNum As Integer
        Public Property Bemerkung As String
        Public Property PreviousAusfuehrende As String
        ''' <summary>
        ''' Previous end date as yyyyMMddHHmmss text.
        ''' </summary>
        Public Property PreviousEndeDatum As String
        Public Property Ausfuehrende As String
        ''' <summary>
        ''' Reminder date for the contractor as yyyyMMddHHmmss text.
        ''' </summary>
        Public Property ErinnerungsdatumAusfuehrende As String

        Public Sub New()
        End Sub

        Public Sub New(id As Integer, auftragsnummer As String, kurztitel As String, auftraggeber As String, bearbeiter As String, beginn As Date?, ende As Date?, statusNum As Integer, bemerkung As String)
            Me.ID = id
            Me.Auftragsnummer = auftragsnummer
            Me.Kurztitel = kurztitel
            Me.Auftraggeber = auftraggeber
            Me.Bearbeiter = bearbeiter
            Me.Beginndatum = beginn
            Me.Endedatum = ende
            Me.StatusNum = statusNum
            Me.Bemerkung = bemerkung
        End Sub
    End Class
End Namespace
