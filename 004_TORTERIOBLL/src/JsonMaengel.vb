Imports TORTERIO.BLL.FMBauDoku

''' <summary>
''' Defects exchanged with the documentation app, keyed by MANGEL_UID as text.
''' </summary>
<WebDataType>
Public Class JsonMaengel
    Public Property Maengel As New Dictionary(Of String, JsonMangel)
End Class

''' <summary>
''' Defect positions exchanged with the documentation app, keyed by POS_UID as text.
''' </summary>
<WebDataType>
Public Class JsonMaengelPosition
    Public Property Positions As New Dictionary(Of String, JsonMangelPosition)
End Class

''' <summary>
''' Construction projects of the user, keyed by their AutoID.
''' </summary>
<WebDataType>
Public Class JsonBauProjects
    Public Property Projects As New Dictionary(Of Integer, JsonBauProject)
End Class

''' <summary>
''' One defect (T_FM_BAUDOKU_MANGEL) as the documentation app sends and reads it.
''' </summary>
<WebDataType>
Public Class JsonMangel
    Public Property UID As Guid
    Public Property Art As Guid?
    Public Property Status As Integer
    Public Property Massnahme As String
    Public Property Veranlassung As Date?
    Public Property Erledigung As Date?
    Public Property ErledigungBis As Date?
    Public Property MassnahmeZusatz As String
    Public Property Dringlichkeit As Guid?
    Public Property Oertlichkeit As String
    Public Property Gewerk As Guid?
    Public Property Kosten As Double?
    Public Property Gefaehrdung As Guid?
    Public Property Firma As Integer?
    Public Property FirmaAnsprechId As Integer?
    Public Property FirmaPostId As Integer?
    Public Property FirmaText As String
    Public Property Kommentar As String
    Public Property Mangel As String
    Public Property MangelZusatz As String
    Public Property Schaden As String
    Public Property RKVID As String = ""
    Public Property ProjektNR As String
    Public Property ProjektId As Integer?
    Public Property Verantwortlicher As String
    Public Property CHDAT As Date?
    Public Property DOKU_UID As Guid?
    Public Property ATVStatus As Integer?
    Public Property ATVNummerIntern As String
    Public Property HID As String
    Public Property VisibilityLevel As Integer = 100
    Public Property State As MangelState = MangelState.Unchanged
    Public Property IsOnline As Boolean
    ''' <summary>
    ''' Documents of the defect: document id and name.
    ''' </summary>
    Public Property Documents As Dictionary(Of Integer, String)
    ''' <summary>
    ''' Change history rows (T_FM_CHANGETRACKING) of the defect.
    ''' </summary>
    Public Property Historie As New List(Of Dictionary(Of String, Object))

    Public Sub New()
    End Sub

    ''' <summary>
    ''' Reads a row of FMBauDoku.SelectMaengelForDokumentation. With veranlassungAusATV the
    ''' initiation date is the begin date of the linked order, when there is one.
    ''' </summary>
    Public Sub New(row As DataRow, veranlassungAusATV As Boolean)
        UID = CType(row("MANGEL_UID"), Guid)
        Art = Value(Of Guid?)(row, "ART_UID")
        Status = If(Value(Of Integer?)(row, "STATUS"), 0)
        Massnahme = Value(Of String)(row, "MASSNAHME_TEXT")
        Veranlassung = Value(Of Date?)(row, "MASSNAHME_VERANLDT")
        If veranlassungAusATV AndAlso Value(Of Date?)(row, "Beginndatum").HasValue Then Veranlassung = Value(Of Date?)(row, "Beginndatum")
        Erledigung = Value(Of Date?)(row, "MASSNAHME_ERLEDIGTDT")
        ErledigungBis = Value(Of Date?)(row, "Endedatum")
        MassnahmeZusatz = Value(Of String)(row, "MASSNAHME_ZUS")
        Dringlichkeit = Value(Of Guid?)(row, "DRINGLICHKEIT")
        Oertlichkeit = Value(Of String)(row, "OERTLICHKEIT")
        Gewerk = Value(Of Guid?)(row, "GEWERK")
        Kosten = Value(Of Double?)(row, "GROBKOSTENSCHAETZUNG")
        Gefaehrdung = Value(Of Guid?)(row, "GEFAEHRDUNG")
        Firma = Value(Of Integer?)(row, "FIRMA")
        FirmaAnsprechId = Value(Of Integer?)(row, "FirmaAnsprechId")
        FirmaPostId = Value(Of Integer?)(row, "FirmaPostId")
        FirmaText = Value(Of String)(row, "FIRMA_TEXT")
        Kommentar = Value(Of String)(row, "KOMMENTAR")
        Mangel = Value(Of String)(row, "MANGEL_TEXT")
        MangelZusatz = Value(Of String)(row, "MANGEL_ZUS")
        Schaden = Value(Of String)(row, "SCHADEN")
        RKVID = If(Value(Of String)(row, "RKV_ID"), "")
        ProjektNR = Value(Of String)(row, "ProjektNr")
        ProjektId = Value(Of Integer?)(row, "ProjektID")
        Verantwortlicher = Value(Of String)(row, "VERANTWORTLICHER")
        CHDAT = Value(Of Date?)(row, "CHDAT")
        DOKU_UID = Value(Of Guid?)(row, "DOKU_UID")
        ATVStatus = Value(Of Integer?)(row, "statusnum")
        ATVNummerIntern = Value(Of String)(row, "NummerIntern")
        HID = Value(Of String)(row, "HID")
        VisibilityLevel = If(Value(Of Integer?)(row, "VisibilityLevel"), 100)
    End Sub

    ''' <summary>
    ''' Value of the column, Nothing when the column is missing or DBNull.
    ''' </summary>
    Private Shared Function Value(Of T)(row As DataRow, column As String) As T
        If Not row.Table.Columns.Contains(column) OrElse IsDBNull(row(column)) Then Return Nothing
        Dim v = row(column)
        Dim target = If(Nullable.GetUnderlyingType(GetType(T)), GetType(T))
        If target Is GetType(Guid) AndAlso Not TypeOf v Is Guid Then v = New Guid(v.ToString)
        If target Is GetType(String) Then v = v.ToString
        Return CType(Convert.ChangeType(v, target), T)
    End Function
End Class
