' Shows, in a grid, the T_ITEMS_AREA rows with no END_DATE whose RKV_ID starts with a given
' prefix, plus three values cut from each row's ATTRIBUTES text. The constructor stores the
' connection and prefix. The Load handler runs the query once and binds the resulting DataTable to
' dgDetails. The close button only closes the form.
Imports System.Windows.Forms
Imports System.Data.SqlClient
Imports System.Data.Common

Public Class FReportUmbauDetail

  Private m_Connection As DbConnection
  Private m_LiegId As String

  Public Sub New(ByVal cn As DbConnection, ByVal liegId As String)
    MyBase.New()
    'This call is required by the Windows Form Designer.
    InitializeComponent()

    m_Connection = cn
    m_LiegId = liegId

  End Sub

  Private Sub FReportUmbauDetail_Load(ByVal sender As Object, ByVal e As System.EventArgs) Handles Me.Load
    ' With generation off, the grid shows only the columns already defined on it, not every field
    ' the query returns.
    dgDetails.AutoGenerateColumns = False
    LoadDetails()
  End Sub

  Private Sub LoadDetails()

    Try
      Dim sSQL As String = ""
      sSQL &= vbCrLf
      sSQL &= "SELECT  RKV_ID, DWG_NAME, HANDLE," & vbCrLf
      sSQL &= "      " & vbCrLf
      ' Each value starts just past its label (+12 is the length of 'BEZEICHNUNG:') and runs up to
      ' the next literal '\n'. For example, a label at position 5 gives a start of 17, and a '\n'
      ' at 25 gives length 8. A missing label yields ''.
      sSQL &= "CASE charindex('BEZEICHNUNG:', T_ITEMS_AREA.ATTRIBUTES, 0) " & vbCrLf
      sSQL &= "WHEN 0 THEN '' ELSE SUBSTRING(T_ITEMS_AREA.ATTRIBUTES, charindex('BEZEICHNUNG:', T_ITEMS_AREA.ATTRIBUTES, 0) + 12, " & vbCrLf
      sSQL &= "charindex('\n', T_ITEMS_AREA.ATTRIBUTES, charindex('BEZEICHNUNG:', T_ITEMS_AREA.ATTRIBUTES, 0) + 12) " & vbCrLf
      sSQL &= "- (charindex('BEZEICHNUNG:', T_ITEMS_AREA.ATTRIBUTES, 0) + 12)) END AS BEZEICHNUNG, " & vbCrLf
      sSQL &= "" & vbCrLf
      sSQL &= "CASE charindex('VORAUSSICHTLICHE_FERTIGSTELLUNG:', T_ITEMS_AREA.ATTRIBUTES, 0) " & vbCrLf
      sSQL &= "WHEN 0 THEN '' ELSE SUBSTRING(T_ITEMS_AREA.ATTRIBUTES, charindex('VORAUSSICHTLICHE_FERTIGSTELLUNG:', T_ITEMS_AREA.ATTRIBUTES, 0) + 32, " & vbCrLf
      sSQL &= "charindex('\n', T_ITEMS_AREA.ATTRIBUTES, charindex('VORAUSSICHTLICHE_FERTIGSTELLUNG:', T_ITEMS_AREA.ATTRIBUTES, 0) + 32) " & vbCrLf
      sSQL &= "- (charindex('VORAUSSICHTLICHE_FERTIGSTELLUNG:', T_ITEMS_AREA.ATTRIBUTES, 0) + 32)) END AS VORAUSSICHTLICHE_FERTIGSTELLUNG, " & vbCrLf
      sSQL &= "" & vbCrLf
      sSQL &= "CASE charindex('BEGINN:', T_ITEMS_AREA.ATTRIBUTES, 0) " & vbCrLf
      sSQL &= "WHEN 0 THEN '' ELSE SUBSTRING(T_ITEMS_AREA.ATTRIBUTES, charindex('BEGINN:', T_ITEMS_AREA.ATTRIBUTES, 0) + 7, " & vbCrLf
      sSQL &= "charindex('\n', T_ITEMS_AREA.ATTRIBUTES, charindex('BEGINN:', T_ITEMS_AREA.ATTRIBUTES, 0) + 7) " & vbCrLf
      sSQL &= "- (charindex('BEGINN:', T_ITEMS_AREA.ATTRIBUTES, 0) + 7)) END AS BEGINN" & vbCrLf
      sSQL &= "" & vbCrLf
      sSQL &= "FROM T_ITEMS_AREA WHERE GEWERK_ID=182 AND END_DATE IS NULL" & vbCrLf
      ' LIKE with a trailing '%' is a prefix match on RKV_ID.
      sSQL &= " AND RKV_ID Like @liegId + '%'"
      ' The connection must be a SqlConnection, or this cast throws.
      Dim adp As New SqlDataAdapter(sSQL, CType(m_Connection, SqlConnection))
      ' A Nothing prefix becomes "", and "" plus '%' matches every RKV_ID.
      adp.SelectCommand.Parameters.AddWithValue("@liegId", If(m_LiegId, ""))
      Dim dt As New DataTable
      adp.Fill(dt)
      dgDetails.DataSource = dt
    Catch ex As Exception
    End Try

  End Sub

  Private Sub cmdClose_Click(ByVal sender As System.Object, ByVal e As System.EventArgs) Handles cmdClose.Click
    Me.Close()
  End Sub
End Class
