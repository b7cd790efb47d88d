Imports System.Drawing.Imaging
Imports TORTERIO.XMLStructure
Imports TORTERIO.TORTERIOGeometrics

''' <summary>
''' The web plan of an FMS project (fmsProjectWebPlan, its layers in
''' fmsProjectWebPlanLayerAdditional): finding the room or element at a point, the plan's areas
''' (rkv.T_ITEMS_AREA; outline in POINTS as "x y;x y;..."), its view, the photos of camera
''' positions and plan pictures for reports, drawn from the plan's rooms.
''' </summary>
Public Class FMWebPlan

    Private Const ProvidedNameFMSTree As String = "FMSBaum"
    Private Const GewerkRaum As Integer = 49

#Region "Projekt und Plan"

    ''' <summary>
    ''' Security function of the web functions that take a project: administrators, and users who
    ''' may read the property of the project in the FMS tree.
    ''' </summary>
    Public Shared Function IsAllowedProject(ds As TORTERIODataSource, security As Secure.Interface.SecurityProviderBase, <SecurableProjectID> projectId As Integer) As Boolean
        If security.GetInheritedSecPolicy(ProvidedNameFMSTree).GroupLevel <= 100 Then Return True
        Dim key = ds.GetValue("SELECT RKV_KEY FROM fmsProject WHERE Id=@id", ds.GetNewParameter("@id", projectId))
        If key Is Nothing OrElse IsDBNull(key) Then Return False
        Return security.GetInheritedSecPolicyProjectDependend(ProvidedNameFMSTree, Left(key.ToString, 6)).AllowRead
    End Function

    ''' <summary>
    ''' The project row with Fullname: property, building and project name ("Wirtschaftskörper -
    ''' Gebäude - Name"), or the project name only with nurName.
    ''' </summary>
    Public Shared Function GetProjectWithName(ds As TORTERIODataSource, projectId As Integer, nurName As Boolean) As DataRow
        Dim sql = "SELECT p.*, " & If(nurName, "p.Name", "ISNULL(lieg.Wirtschaftskoerper + ' - ', '') + ISNULL(obj.BEZ + ' - ', '') + p.Name") & " AS Fullname FROM fmsProject p" & vbNewLine &
                  "LEFT JOIN T_LIEGENSCHAFT lieg ON lieg.LIEGID = LEFT(p.RKV_KEY, 6)" & vbNewLine &
                  "LEFT JOIN T_OBJEKT obj ON obj.LIEGID = LEFT(p.RKV_KEY, 6) AND obj.OBJID = SUBSTRING(p.RKV_KEY, 8, 3)" & vbNewLine &
                  "WHERE p.Id=@id"
        Dim dt = ds.RunQuery(sql, ds.GetNewParameter("@id", projectId))
        Return If(dt?.Rows.Count > 0, dt.Rows(0), Nothing)
    End Function

    ''' <summary>
    ''' The current web plan of the project (DWG_NAME, DWF_NAME, PLAN_ID); Nothing without one.
    ''' </summary>
    Public Shared Function SelectWebPlanByProjectId(ds As TORTERIODataSource, projectId As Integer) As DataRow
        Dim dt = ds.RunQuery("SELECT * FROM fmsProjectWebPlan WHERE PROJECT_ID=@id AND END_DATE IS NULL", ds.GetNewParameter("@id", projectId))
        Return If(dt?.Rows.Count > 0, dt.Rows(0), Nothing)
    End Function

    Private Shared Function SelectWebPlan(ds As TORTERIODataSource, planId As Guid) As DataRow
        Dim dt = ds.RunQuery("SELECT * FROM fmsProjectWebPlan WHERE PLAN_ID=@id", ds.GetNewParameter("@id", planId))
        Return If(dt?.Rows.Count > 0, dt.Rows(0), Nothing)
    End Function

    Public Shared Function SelectWebPlanLayerByPlanId(ds As TORTERIODataSource, planId As Guid) As DataTable
        Return ds.RunQuery("SELECT * FROM fmsProjectWebPlanLayerAdditional WHERE PLAN_ID=@id ORDER BY LAYERNAME", ds.GetNewParameter("@id", planId))
    End Function

    ''' <summary>
    ''' The view of the plan: the extent of its layers (or of its areas) in drawing units, on the
    ''' default 16384 pixel square, without viewport transformation.
    ''' </summary>
    Public Shared Function GetViewInfo(ds As TORTERIODataSource, planId As Guid) As ViewInfo
        Dim vi = ViewInfo.GetDefaultViewInfo()
        vi.cadViewPort = New CadViewPort With {.scalingX = 1, .scalingY = 1}
        Dim plan = SelectWebPlan(ds, planId)
        If plan Is Nothing Then Return vi
        vi.dwgName = plan("DWG_NAME").ToString
        vi.dwfName = plan("DWF_NAME").ToString
        Dim layers = SelectWebPlanLayerByPlanId(ds, planId)?.Rows.Cast(Of DataRow).Where(Function(l) Not IsDBNull(l("VIEW_LEFT"))).ToList
        If layers?.Count > 0 Then
            vi.viewLeft = layers.Min(Function(l) CDbl(l("VIEW_LEFT")))
            vi.viewBottom = layers.Min(Function(l) CDbl(l("VIEW_BOTTOM")))
            vi.viewRight = layers.Max(Function(l) CDbl(l("VIEW_RIGHT")))
            vi.viewTop = layers.Max(Function(l) CDbl(l("VIEW_TOP")))
        Else
            Dim points = LoadAreas(ds, vi.dwgName, GewerkRaum, Nothing).SelectMany(Function(r) r.Points).ToList
            If points.Count = 0 Then Return vi
            vi.viewLeft = points.Min(Function(p) p.X)
            vi.viewBottom = points.Min(Function(p) p.Y)
            vi.viewRight = points.Max(Function(p) p.X)
            vi.viewTop = points.Max(Function(p) p.Y)
        End If
        vi.viewWidth = vi.viewRight - vi.viewLeft
        vi.viewHeight = vi.viewTop - vi.viewBottom
        Return vi
    End Function

#End Region

#Region "Flächen"

    ''' <summary>
    ''' RKV ID of the smallest area of the trade at the point of the drawing (dwgName is the full
    ''' drawing path of T_ITEMS_AREA); "" when there is none. The areas are flat, z is not used.
    ''' </summary>
    Public Shared Function GetRkvIdFromPoint(ds As TORTERIODataSource, dwgName As String, gewerkId As Integer, x As Double, y As Double, z As Double) As String
        Dim sql = "SELECT TOP 1 RKV_ID FROM rkv.T_ITEMS_AREA ar WHERE ar.DWG_NAME = @dwgname AND ar.GEWERK_ID = @gewerk AND ar.END_DATE IS NULL" &
                  " AND rkv.IsPointInArea(ar.ID, @x, @y) <> 0 ORDER BY ar.AREA"
        Dim id = ds.GetValue(sql, ds.GetNewParameter("@dwgname", If(dwgName, "")), ds.GetNewParameter("@gewerk", gewerkId), ds.GetNewParameter("@x", x), ds.GetNewParameter("@y", y))
        Return If(id Is Nothing OrElse IsDBNull(id), "", id.ToString)
    End Function

    ''' <summary>
    ''' RKV ID of the room at the point.
    ''' </summary>
    Public Shared Function GetRoomIdFromPoint(ds As TORTERIODataSource, dwgName As String, x As Double, y As Double, z As Double) As String
        Return GetRkvIdFromPoint(ds, dwgName, GewerkRaum, x, y, z)
    End Function

    ''' <summary>
    ''' The areas of the trade on the web plan of the project, optionally only those of rkvIds.
    ''' </summary>
    Public Shared Function GetAreas(ds As TORTERIODataSource, projectId As Integer, gewerkId As Integer, rkvIds As IEnumerable(Of String)) As List(Of Baudoku.Room)
        Dim plan = SelectWebPlanByProjectId(ds, projectId)
        If plan Is Nothing Then Return New List(Of Baudoku.Room)
        Return LoadAreas(ds, plan("DWG_NAME").ToString, gewerkId, rkvIds)
    End Function

    Private Shared Function LoadAreas(ds As TORTERIODataSource, dwgName As String, gewerkId As Integer, rkvIds As IEnumerable(Of String)) As List(Of Baudoku.Room)
        Dim sql = "SELECT ar.RKV_ID, ar.GEWERK_ID, ar.POINTS, 0.0 AS X, 0.0 AS Y, 0.0 AS Z FROM rkv.T_ITEMS_AREA ar" &
                  " WHERE ar.DWG_NAME = @dwgname AND ar.GEWERK_ID = @gewerk AND ar.END_DATE IS NULL"
        Dim dt = ds.RunQuery(sql, ds.GetNewParameter("@dwgname", If(dwgName, "")), ds.GetNewParameter("@gewerk", gewerkId))
        Dim rooms As New List(Of Baudoku.Room)
        If dt Is Nothing Then Return rooms
        For Each row As DataRow In dt.Rows
            If rkvIds IsNot Nothing AndAlso Not rkvIds.Contains(row("RKV_ID").ToString) Then Continue For
            Dim room As New Baudoku.Room(row)
            For Each pair In row("POINTS").ToString.Split({";"c}, StringSplitOptions.RemoveEmptyEntries)
                Dim xy = pair.Trim.Split(" "c)
                room.Points.Add(New TORTERIOPoint(Double.Parse(xy(0), Globalization.CultureInfo.InvariantCulture), Double.Parse(xy(1), Globalization.CultureInfo.InvariantCulture)))
            Next
            If room.Points.Count > 0 Then room.BasePosition = room.Points(0)
            rooms.Add(room)
        Next
        Return rooms
    End Function

#End Region

#Region "Dokumente"

    ''' <summary>
    ''' Photos (DocID, RKVID, DisplayDate) of the camera positions, without the documents in
    ''' excludeDocIds; DisplayDate is the contract date of the document, else its creation date.
    ''' </summary>
    Public Shared Function GetDokumente(ds As TORTERIODataSource, standpunkte As List(Of String), excludeDocIds As List(Of Integer)) As DataTable
        Dim sql = "SELECT ix.ID AS DocID, ix.RKVID, ISNULL(NULLIF(ext.Datum_Vertrag, ''), CONVERT(nvarchar(10), ix.CRDAT, 104)) AS DisplayDate" & vbNewLine &
                  "FROM ixDoc ix INNER JOIN T_DOC_EXT ext ON ext.DocID = ix.ID" & vbNewLine &
                  "WHERE ix.RKVID IN (SELECT PNR FROM dbo.spSplitString(@rkvids, ';'))" & vbNewLine &
                  "AND ix.ID NOT IN (SELECT PNR FROM dbo.spSplitString(@exclude, ';'))" & vbNewLine &
                  "ORDER BY ix.CRDAT DESC"
        Return ds.RunQuery(sql, ds.GetNewParameter("@rkvids", String.Join(";", If(standpunkte, New List(Of String)))),
                           ds.GetNewParameter("@exclude", String.Join(";", If(excludeDocIds, New List(Of Integer)))))
    End Function

#End Region

#Region "Planbilder"

    ''' <summary>
    ''' A section of cadWidth x cadHeight drawing units around the point, as PNG of
    ''' imgWidth x imgHeight, with a marker at the point when drawIconMarker is set.
    ''' </summary>
    Public Shared Function GetPlanImageFromPoint(ds As TORTERIODataSource, planId As Guid, hintergrund As Byte(), point As TORTERIOPoint, cadWidth As Double, cadHeight As Double,
                                                 imgWidth As Integer, imgHeight As Integer, drawIconMarker As Boolean, layerId As Guid, viewInfo As ViewInfo) As Byte()
        Dim window As New RectangleF(CSng(point.X - cadWidth / 2), CSng(point.Y - cadHeight / 2), CSng(cadWidth), CSng(cadHeight))
        Return Render(PlanRooms(ds, planId), window, imgWidth, imgHeight, hintergrund, If(drawIconMarker, point, Nothing), Nothing)
    End Function

    ''' <summary>
    ''' Item2 is the whole plan (edge 256 * 2^depth pixels, at most 4096), drawn anew with
    ''' createBig or when planImageBig is Nothing, otherwise planImageBig itself. Item1 is the
    ''' whole plan on imgWidth x imgHeight with the section around the point framed and the point
    ''' marked.
    ''' </summary>
    Public Shared Function GetPlanOverview(ds As TORTERIODataSource, planId As Guid, hintergrund As Byte(), depth As Integer, point As TORTERIOPoint, cadWidth As Double, cadHeight As Double,
                                           imgWidth As Integer, imgHeight As Integer, layerId As Guid, viewInfo As ViewInfo, planImageBig As Byte(), createBig As Boolean) As Tuple(Of Byte(), Byte())
        If viewInfo Is Nothing OrElse viewInfo.viewWidth <= 0 OrElse viewInfo.viewHeight <= 0 Then viewInfo = GetViewInfo(ds, planId)
        Dim extent As New RectangleF(CSng(viewInfo.viewLeft), CSng(viewInfo.viewBottom), CSng(viewInfo.viewWidth), CSng(viewInfo.viewHeight))
        If createBig OrElse planImageBig Is Nothing Then
            Dim edge = CInt(Math.Min(4096, 256 * Math.Pow(2, Math.Max(0, depth))))
            planImageBig = Render(PlanRooms(ds, planId), extent, edge, edge, hintergrund, Nothing, Nothing)
        End If
        Dim frame As New RectangleF(CSng(point.X - cadWidth / 2), CSng(point.Y - cadHeight / 2), CSng(cadWidth), CSng(cadHeight))
        Return New Tuple(Of Byte(), Byte())(Render(Nothing, extent, imgWidth, imgHeight, planImageBig, point, frame), planImageBig)
    End Function

    Private Shared Function PlanRooms(ds As TORTERIODataSource, planId As Guid) As List(Of Baudoku.Room)
        Dim plan = SelectWebPlan(ds, planId)
        Return If(plan Is Nothing, New List(Of Baudoku.Room), LoadAreas(ds, plan("DWG_NAME").ToString, GewerkRaum, Nothing))
    End Function

    ''' <summary>
    ''' Draws the extent (drawing units, y upwards) into a PNG: the background picture stretched
    ''' over the whole image, the room outlines, the frame and the marker.
    ''' </summary>
    Private Shared Function Render(rooms As List(Of Baudoku.Room), extent As RectangleF, width As Integer, height As Integer, background As Byte(), marker As TORTERIOPoint, frame As RectangleF?) As Byte()
        width = Math.Max(1, width)
        height = Math.Max(1, height)
        Dim scale = Math.Min(width / Math.Max(extent.Width, 0.001F), height / Math.Max(extent.Height, 0.001F))
        Dim offX = (width - extent.Width * scale) / 2
        Dim offY = (height - extent.Height * scale) / 2
        Dim map = Function(x As Double, y As Double) New PointF(CSng((x - extent.Left) * scale + offX), CSng(height - ((y - extent.Top) * scale + offY)))
        Using bmp As New Bitmap(width, height), g = Graphics.FromImage(bmp)
            g.SmoothingMode = Drawing2D.SmoothingMode.AntiAlias
            g.Clear(Color.White)
            If background IsNot Nothing Then
                Using ms As New IO.MemoryStream(background), img = Image.FromStream(ms)
                    g.DrawImage(img, 0, 0, width, height)
                End Using
            End If
            If rooms IsNot Nothing Then
                For Each room In rooms.Where(Function(r) r.Points.Count > 2)
                    g.DrawPolygon(Pens.DimGray, room.Points.Select(Function(p) map(p.X, p.Y)).ToArray)
                Next
            End If
            If frame.HasValue Then
                Dim a = map(frame.Value.Left, frame.Value.Bottom)
                Dim b = map(frame.Value.Right, frame.Value.Top)
                g.DrawRectangle(Pens.Red, Math.Min(a.X, b.X), Math.Min(a.Y, b.Y), Math.Abs(b.X - a.X), Math.Abs(b.Y - a.Y))
            End If
            If marker IsNot Nothing Then
                Dim m = map(marker.X, marker.Y)
                Dim r = Math.Max(3, Math.Min(width, height) \ 40)
                g.FillEllipse(Brushes.Red, m.X - r, m.Y - r, 2 * r, 2 * r)
            End If
            Using result As New IO.MemoryStream
                bmp.Save(result, ImageFormat.Png)
                Return result.ToArray
            End Using
        End Using
    End Function

#End Region

End Class
