' Collects object IDs from the graph objects of an XML document, by default XMLDoc.CurrentXMLDoc.
' It filters the objects by layer name, by GewerkID and by the syntax check IsValidRKVID, cuts
' each RKVId to a prefix of 6, 10 or 14 characters, and drops duplicates. Each ID set comes in two
' forms: a _SQLIn method builds a comma-separated list of single-quoted values for an SQL IN
' clause, and the matching _Arr method splits that string and strips the quotes, so the two always
' agree. Parameterless overloads pass the current document to the document overload, and the
' selection helpers read GraphDoc.SelectedObjects instead of GraphObjects. Failures are caught and
' yield String.Empty or Nothing instead of an exception.
Imports TORTERIO.BeldeTo.TORTERIOGraphObjects
Imports TORTERIO.TORTERIOCollections
Imports TORTERIO.XMLStructure
Imports TORTERIO.XMLStructure.XMLDocument


''' <summary>
''' Liefert Objekt-IDs verschiedener Objekte aus dem aktuell geladenen Dokument.
''' </summary>
''' <remarks>
''' Eine Objekt-ID besteht aus:
''' <list type="bullet">
''' <item><description>einer 6‑stelligen Liegenschafts‑ID</description></item>
''' <item><description>einer optionalen 3‑stelligen Geschoss‑ID</description></item>
''' <item><description>einer optionalen 3‑stelligen Element‑ID</description></item>
''' </list>
''' </remarks>
Public Class ObjectKeyProvider

#Region "Pseudo Konstanten"
    ''' <summary>
    ''' Compared by plain equality with each graph object's LayerName; the room filters also accept
    ''' GewerkID 208 (LUFTRAUM) whatever the layer, and the floor filter additionally accepts
    ''' GewerkID 61.
    ''' </summary>
    Public Const LAYER_ROOM As String = "NETTOFLAECHE"
    Public Const LAYER_DOOR As String = "TÜREN"
    Public Const LAYER_WINDOW As String = "FENSTERFLAECHE"

    ''' <summary>
    ''' CSV-Liste von Gewerken, welche abschließbar sind (für Schloss- & Schlüßelverwaltung)
    ''' </summary>
    Public Const VERSPERRBARE_GEWERKE As String = "51,63,127,4001"
#End Region

#Region "GewerkIds"
    ''' <summary>
    ''' Available GewerkIDs (Layers).
    ''' </summary>
    Public Enum GewerkIds
        ''' <summary>
        ''' Passing Ignore to GetGObjByRKVId, GetGObjsByGewerkId or GetFromSelectionByGewerkId
        ''' switches the GewerkID test off, so objects of every GewerkID are considered.
        ''' </summary>
        Ignore = -1
        ''' <summary>
        ''' Undefined (0) counts as a room in IsValidRoomRKVID and is let through by
        ''' GetFromSelectionByGewerkId whichever GewerkId is requested.
        ''' </summary>
        Undefined = 0

        OEFF_FENS_FLAECHE = 46
        OEFF_TUER_FLAECHE = 47
        RAUM_BTTO_FLAECHE = 48
        RAUM_NTTO_FLAECHE = 49
        GESCHOSS_FLAECHE = 61
        OBJEKT_FLAECHE = 62
        LIEGENSCHAFT_FLAECHE = 88
        ''' <summary>
        ''' The room and floor filters below test the literal numbers 208 and 61, not these members,
        ''' so changing a value here leaves those filters as they are.
        ''' </summary>
        LUFTRAUM = 208
        BEFESTIGTE_FLAECHE = 207
    End Enum
#End Region

#Region "LiegIDs"
    ''' <summary>
    ''' Liefert LiegID-Array der Räume im aktuell geladenen Dokument
    ''' </summary>
    Public Shared Function GetLiegIds_FromROOMs_Arr() As String()
        ' With no document loaded, the null check in the SQLIn overload gives String.Empty, which
        ' the overload below turns into Nothing.
        Return GetLiegIds_FromROOMs_Arr(XMLDoc.CurrentXMLDoc)
    End Function
    Public Shared Function GetLiegIds_FromROOMs_Arr(ByVal Doc As XMLDoc) As String()
        Try
            Dim res As String =
                GetLiegIds_FromROOMs_SQLIn(Doc)

            ' An empty string means no matching room or no usable document; callers then get
            ' Nothing, not an empty array.
            If res <> String.Empty Then
                ' Split on commas, then strip the quotes: "'123456','654321'" becomes {"123456",
                ' "654321"}.
                Dim arr() As String = res.Split(",")
                For idx As Integer = 0 To arr.Length - 1
                    arr(idx) = arr(idx).Replace("'", "")
                Next
                Return arr
            End If
        Catch ex As Exception
        End Try

        Return Nothing
    End Function

    ''' <summary>
    ''' Liefert LiegID-SQLIn der Räume im aktuell geladenen Dokument
    ''' </summary>
    Public Shared Function GetLiegIds_FromROOMs_SQLIn() As String
        Return GetLiegIds_FromROOMs_SQLIn(XMLDoc.CurrentXMLDoc)
    End Function
    Public Shared Function GetLiegIds_FromROOMs_SQLIn(ByVal Doc As XMLDoc) As String
        Try
            If Not Doc Is Nothing AndAlso Not Doc.GraphDoc Is Nothing Then
                Dim res As String = String.Empty
                For Each go As ISHGBase In Doc.GraphDoc.GraphObjects

                    ' Only syntactically valid IDs pass, which guarantees at least 6 characters
                    ' for the Substring below; rooms are recognised by the NETTOFLAECHE layer or
                    ' by GewerkID 208 on any layer.
                    If IsValidRKVID(go.RKVId) AndAlso
                     (go.LayerName = LAYER_ROOM Or go.GewerkID = 208) Then

                        ' The first 6 characters are the property part, so "123456-001-002" gives
                        ' "123456".
                        Dim liegRKVID As String = go.RKVId.Substring(0, 6)

                        ' Searching for the quoted value with its trailing comma matches whole
                        ' entries only, so each property appears once, in the order of its first
                        ' occurrence.
                        If Not res.Contains("'" & liegRKVID & "',") Then
                            res &= "'" & liegRKVID & "',"
                        End If
                    End If
                Next
                ' Removes the final separator, turning "'123456','654321'," into
                ' "'123456','654321'"; with no match the empty string comes back unchanged.
                Return res.TrimEnd(",")
            End If
        Catch ex As Exception
        End Try

        ' Reached when Doc or its GraphDoc is Nothing, or when an exception was swallowed above.
        Return String.Empty
    End Function
#End Region

#Region "OEFF_FENS_FLAECHE"
    Public Shared Function GetLiegIds_FromWINDOWs_Arr() As String()
        Return GetLiegIds_FromWINDOWs_Arr(XMLDoc.CurrentXMLDoc)
    End Function
    Public Shared Function GetLiegIds_FromWINDOWs_Arr(ByVal Doc As XMLDoc) As String()
        Try
            Dim res As String =
                GetLiegIds_FromWINDOWs_SQLIn(Doc)

            ' Same conversion as the room variant: an empty window list becomes Nothing, otherwise
            ' the quotes are stripped from each entry.
            If res <> String.Empty Then
                Dim arr() As String = res.Split(",")
                For idx As Integer = 0 To arr.Length - 1
                    arr(idx) = arr(idx).Replace("'", "")
                Next
                Return arr
            End If
        Catch ex As Exception
        End Try

        Return Nothing
    End Function

    ''' <summary>
    ''' Liefert LiegID-SQLIn der Fenster im aktuell geladenen Dokument
    ''' </summary>
    Public Shared Function GetLiegIds_FromWINDOWs_SQLIn() As String
        Return GetLiegIds_FromWINDOWs_SQLIn(XMLDoc.CurrentXMLDoc)
    End Function
    Public Shared Function GetLiegIds_FromWINDOWs_SQLIn(ByVal Doc As XMLDoc) As String
        Try
            If Not Doc Is Nothing AndAlso Not Doc.GraphDoc Is Nothing Then
                Dim res As String = String.Empty
                For Each go As ISHGBase In Doc.GraphDoc.GraphObjects

                    ' Windows are chosen by the FENSTERFLAECHE layer alone; no GewerkID
                    ' alternative applies here.
                    If IsValidRKVID(go.RKVId) AndAlso
                     (go.LayerName = LAYER_WINDOW) Then

                        ' The first 6 characters give the property part, which is collected once
                        ' per property in first-seen order.
                        Dim liegRKVID As String = go.RKVId.Substring(0, 6)

                        If Not res.Contains("'" & liegRKVID & "',") Then
                            res &= "'" & liegRKVID & "',"
                        End If
                    End If
                Next
                Return res.TrimEnd(",")
            End If
        Catch ex As Exception
        End Try

        Return String.Empty
    End Function
#End Region

#Region "ObjectIDs: LiegID & Geschoss- und/oder Element-ID"
    ''' <summary>
    ''' Liefert ObjectID-Array der Räume im aktuell geladenen Dokument
    ''' </summary>
    Public Shared Function GetObjIds_FromROOMs_Arr() As String()
        Return GetObjIds_FromROOMs_Arr(XMLDoc.CurrentXMLDoc)
    End Function
    Public Shared Function GetObjIds_FromROOMs_Arr(ByVal Doc As XMLDoc) As String()
        Try
            Dim res As String =
                GetObjIds_FromROOMs_SQLIn(Doc)

            ' An empty result from the SQLIn method becomes Nothing; otherwise each quoted entry
            ' is unwrapped.
            If res <> String.Empty Then
                Dim arr() As String = res.Split(",")
                For idx As Integer = 0 To arr.Length - 1
                    arr(idx) = arr(idx).Replace("'", "")
                Next
                Return arr
            End If
        Catch ex As Exception
        End Try

        Return Nothing
    End Function

    ''' <summary>
    ''' Liefert ObjectID-SQLIn der Räume im aktuell geladenen Dokument
    ''' </summary>
    Public Shared Function GetObjIds_FromROOMs_SQLIn() As String
        Return GetObjIds_FromROOMs_SQLIn(XMLDoc.CurrentXMLDoc)
    End Function
    Public Shared Function GetObjIds_FromROOMs_SQLIn(ByVal Doc As XMLDoc) As String
        Try
            If Not Doc Is Nothing AndAlso Not Doc.GraphDoc Is Nothing Then
                Dim res As String = String.Empty
                For Each go As ISHGBase In Doc.GraphDoc.GraphObjects

                    ' Uses the same room criteria as the property collector: layer NETTOFLAECHE or
                    ' GewerkID 208.
                    If IsValidRKVID(go.RKVId) AndAlso
                     (go.LayerName = LAYER_ROOM Or go.GewerkID = 208) Then

                        ' Takes the first 10 characters, the property and floor part, so
                        ' "123456-001-002" yields "123456-001".
                        Dim liegAndGeschoss As String = go.RKVId.Substring(0, 10)

                        If Not res.Contains("'" & liegAndGeschoss & "',") Then
                            res &= "'" & liegAndGeschoss & "',"
                        End If
                    End If
                Next
                Return res.TrimEnd(",")
            End If
        Catch ex As Exception
        End Try

        Return String.Empty
    End Function

    ''' <summary>
    ''' Liefert die auf rkvLen Zeichen gekürzten RKVIDs aller Elemente mit einer der übergebenen GewerkIDs
    ''' </summary>
    Public Shared Function GetRKVIds_FromElements_ByGewerkIDArr(ByVal doc As TORTERIO.XMLStructure.XMLDocument.XMLDoc, ByVal gewerkIDs As String, ByVal rkvLen As Integer) As String()
        Try
            ' The list is split on commas only, so each entry must equal GewerkID.ToString()
            ' exactly: "51,63" matches 63, but "51, 63" holds " 63" and does not.
            Dim gewerkArr() As String = gewerkIDs.ToString().Split(",")
            ' A HashSet makes the per-object GewerkID test a constant-time lookup.
            Dim gewerkFilter As New HashSet(Of String)(gewerkArr)
            Dim resultHash As New HashSet(Of String)

            ' A null doc or GraphDoc throws inside the Try and ends as Nothing.
            For Each go As TORTERIO.BeldeTo.TORTERIOGraphObjects.ISHGBase In doc.GraphDoc.GraphObjects
                ' Unlike the other collectors there is no IsValidRKVID check: any non-empty ID at
                ' least rkvLen long is cut to its first rkvLen characters, so rkvLen 10 turns
                ' "123456-001-002" into "123456-001".
                If go.RKVId <> String.Empty Then
                    If go.RKVId.Length >= rkvLen Then
                        If gewerkFilter.Contains(go.GewerkID.ToString()) Then
                            Dim rkvId = go.RKVId.Substring(0, rkvLen)
                            If Not resultHash.Contains(rkvId) Then
                                resultHash.Add(rkvId)
                            End If
                        End If
                    End If
                End If
            Next

            ' With no match the result is Nothing, not an empty array; no sort is applied to the
            ' returned IDs.
            If resultHash.Count > 0 Then
                Return resultHash.ToArray()
            End If
        Catch ex As Exception
        End Try

        Return Nothing
    End Function

#End Region

#Region "Geschoss- und/oder Element-IDs"
    ''' <summary>
    ''' Liefert FloorID-Array (FloorID = Liegenschafts RKVID + Geschoss RKVID) der Räume im aktuell geladenen Dokument
    ''' </summary>
    Public Shared Function GetFloorIds_FromROOMs_Arr() As String()
        Return GetFloorIds_FromROOMs_Arr(XMLDoc.CurrentXMLDoc)
    End Function
    Public Shared Function GetFloorIds_FromROOMs_Arr(ByVal Doc As XMLDoc) As String()
        Try
            Dim res As String =
                GetFloorIds_FromROOMs_SQLIn(Doc)

            If res <> String.Empty Then
                Dim arr() As String = res.Split(",")
                For idx As Integer = 0 To arr.Length - 1
                    arr(idx) = arr(idx).Replace("'", "")
                Next
                Return arr
            End If
        Catch ex As Exception
        End Try

        Return Nothing
    End Function

    ''' <summary>
    ''' Liefert FloorID-SQLIn der Räume im aktuell geladenen Dokument
    ''' </summary>
    Public Shared Function GetFloorIds_FromROOMs_SQLIn() As String
        Return GetFloorIds_FromROOMs_SQLIn(XMLDoc.CurrentXMLDoc)
    End Function
    Public Shared Function GetFloorIds_FromROOMs_SQLIn(ByVal Doc As XMLDoc) As String
        Try
            If Not Doc Is Nothing AndAlso Not Doc.GraphDoc Is Nothing Then
                ' A List is used here so that the entries can be sorted before they are joined.
                Dim res As New List(Of String)
                For Each go As ISHGBase In Doc.GraphDoc.GraphObjects

                    ' The length check keeps valid 6- and 10-character IDs away from Substring(0,
                    ' 14); besides rooms and GewerkID 208, objects with GewerkID 61 count as well.
                    If IsValidRKVID(go.RKVId) AndAlso go.RKVId.Length >= 14 AndAlso
                        (go.LayerName = LAYER_ROOM Or go.GewerkID = 208 Or go.GewerkID = 61) Then
                        ' 14 characters cover the property, floor and element parts, so
                        ' "123456-001-002-A" yields "123456-001-002".
                        Dim liegAndGeschRKVID As String = go.RKVId.Substring(0, 14)

                        ' Entries are stored already quoted, so the membership test compares whole
                        ' values.
                        If Not res.Contains("'" & liegAndGeschRKVID & "'") Then
                            res.Add("'" & liegAndGeschRKVID & "'")
                        End If
                    End If
                Next
                ' Sorting makes the output independent of the object order in the document; for
                ' example, "'123456-002-001'" and "'123456-001-005'" are joined as
                ' "'123456-001-005','123456-002-001'".
                res.Sort()
                Return String.Join(",", res)
            End If
        Catch ex As Exception
            ' Unlike the other collectors, this one logs the exception as a warning before falling
            ' through to String.Empty.
            LogHandler.LogWarn(GetType(ObjectKeyProvider), $"Fehler beim Erstellen von SQL-FloorIDs: {ex}")
        End Try

        Return String.Empty
    End Function
#End Region

#Region "Get FloorIds from Document by specific Layer"
    ''' <summary>
    ''' Liefert FloorIds (Liegenschafts RKVID + Geschoss RKVID) der Fenster im aktuell geladenen Dokument als Array
    ''' </summary>
    Public Shared Function GetFloorIds_FromWINDOWs_Arr() As String()
        Return GetFloorIds_FromWINDOWs_Arr(XMLDoc.CurrentXMLDoc)
    End Function
    Public Shared Function GetFloorIds_FromWINDOWs_Arr(ByVal Doc As XMLDoc) As String()
        Try
            Dim res As String =
                GetFloorIds_FromWindows_SQLIn(Doc)

            ' An empty window floor list becomes Nothing; otherwise the quoted entries are
            ' unwrapped into an array.
            If res <> String.Empty Then
                Dim arr() As String = res.Split(",")
                For idx As Integer = 0 To arr.Length - 1
                    arr(idx) = arr(idx).Replace("'", "")
                Next
                Return arr
            End If
        Catch ex As Exception
        End Try

        Return Nothing
    End Function

    ''' <summary>
    ''' Liefert FloorIds (Liegenschafts RKVID + Geschoss RKVID) der Fenster im aktuell geladenen Dokument als SQL-IN-String
    ''' </summary>
    Public Shared Function GetFloorIds_FromWindows_SQLIn() As String
        Return GetFloorIds_FromWindows_SQLIn(XMLDoc.CurrentXMLDoc)
    End Function
    Public Shared Function GetFloorIds_FromWindows_SQLIn(ByVal Doc As XMLDoc) As String
        Try
            If Not Doc Is Nothing AndAlso Not Doc.GraphDoc Is Nothing Then
                Dim res As String = String.Empty
                For Each go As ISHGBase In Doc.GraphDoc.GraphObjects

                    If IsValidRKVID(go.RKVId) AndAlso (go.LayerName = LAYER_WINDOW) Then

                        ' Cuts each ID to 14 characters like the room variant, but the entries
                        ' keep first-occurrence order instead of being sorted.
                        Dim liegAndGeschoss As String = go.RKVId.Substring(0, 14)

                        If Not res.Contains("'" & liegAndGeschoss & "',") Then
                            res &= "'" & liegAndGeschoss & "',"
                        End If
                    End If
                Next

                Return res.TrimEnd(",")
            End If
        Catch ex As Exception
        End Try

        Return String.Empty
    End Function
#End Region

#Region "Selection helper"
    ''' <summary>
    ''' Returns RKVIDs of given Layer from the current Selection.
    ''' <example>Get RKVIDs of current selected Rooms as array.</example>
    ''' </summary>
    Public Shared Function GetRKVIds_FromCurrentSel_Arr(Optional ByVal LayerFilter As String = "*") As String()
        Try
            Dim res As String =
               GetRKVIds_FromCurrentSel_SQLIn(LayerFilter)

            ' An empty result, whether from no selection or no match, becomes Nothing rather than
            ' an empty array.
            If res <> String.Empty Then
                Dim arr() As String = res.Split(",")
                For idx As Integer = 0 To arr.Length - 1
                    arr(idx) = arr(idx).Replace("'", "")
                Next
                Return arr
            End If
        Catch ex As Exception
        End Try

        Return Nothing
    End Function

    ''' <summary>
    ''' Returns RKVIDs of given Layer from the current Selection.
    ''' <example>Get RKVIDs of current selected Rooms as sql-in-string.</example>
    ''' </summary>
    Public Shared Function GetRKVIds_FromCurrentSel_SQLIn(Optional ByVal LayerFilter As String = "*") As String
        Try
            ' Requires a loaded document with a non-empty selection; otherwise String.Empty is
            ' returned.
            If Not TORTERIO.XMLStructure.XMLDocument.XMLDoc.CurrentXMLDoc Is Nothing _
                AndAlso Not TORTERIO.XMLStructure.XMLDocument.XMLDoc.CurrentXMLDoc.GraphDoc Is Nothing _
                AndAlso Not TORTERIO.XMLStructure.XMLDocument.XMLDoc.CurrentXMLDoc.GraphDoc.SelectedObjects Is Nothing _
                AndAlso TORTERIO.XMLStructure.XMLDocument.XMLDoc.CurrentXMLDoc.GraphDoc.SelectedObjects.Count > 0 Then

                Dim res As String = String.Empty
                For Each go As TORTERIO.BeldeTo.TORTERIOGraphObjects.ISHGBase In TORTERIO.XMLStructure.XMLDocument.XMLDoc.CurrentXMLDoc.GraphDoc.SelectedObjects
                    ' LayerFilter is a VB Like pattern, so the default "*" matches every layer and
                    ' "NETTO*" matches layer names starting with NETTO.
                    If go.LayerName Like LayerFilter Then
                        ' The full RKVId is collected here, with no truncation and no IsValidRKVID
                        ' check.
                        If Not res.Contains("'" & go.RKVId & "',") Then
                            res &= "'" & go.RKVId & "',"
                        End If
                    End If
                Next

                Return res.TrimEnd(",")
            End If
        Catch ex As Exception
        End Try

        Return String.Empty
    End Function


    ''' <summary>
    ''' Liefert GraphObjekt (falls gefunden) nach übergebener RKVID.
    ''' </summary>
    ''' <param name="RKVId">Die TORTERIO-RKVID (Objekt-ID).</param>
    Public Shared Function GetGObjByRKVId(
     ByVal RKVId As String,
     Optional ByVal GewerkId As GewerkIds = GewerkIds.RAUM_NTTO_FLAECHE
    ) As TORTERIO.BeldeTo.TORTERIOGraphObjects.ISHGBase

        Try
            ' An invalid ID returns Nothing without touching the document.
            If IsValidRKVID(RKVId) Then
                Dim gArr As TORTERIO.TORTERIOCollections.TORTERIOHashArrayList =
                 TORTERIO.XMLStructure.XMLDocument.XMLDoc.CurrentXMLDoc.GraphDoc.GraphObjects
                For Each g As TORTERIO.BeldeTo.TORTERIOGraphObjects.ISHGBase In gArr

                    ' Returns the first object whose RKVId matches exactly and whose GewerkID
                    ' equals the requested one, by default RAUM_NTTO_FLAECHE (49); with Ignore any
                    ' GewerkID matches.
                    If g.RKVId = RKVId AndAlso
                     (GewerkId = GewerkIds.Ignore OrElse g.GewerkID = GewerkId) Then

                        Return g
                    End If
                Next
            Else
                Return Nothing
            End If
        Catch ex As Exception
            ' A missing current document or GraphDoc surfaces here as an exception and gives
            ' Nothing.
            Return Nothing
        End Try

        ' Reached when no object in the document matched.
        Return Nothing
    End Function

    ''' <summary>
    ''' Returns every graph object of the current document with the given GewerkID, or all objects
    ''' with Ignore; no match gives an empty ArrayList, while a missing document ends in the Catch
    ''' and gives Nothing.
    ''' </summary>
    Public Shared Function GetGObjsByGewerkId(
     Optional ByVal GewerkId As GewerkIds = GewerkIds.RAUM_NTTO_FLAECHE
    ) As System.Collections.ArrayList

        Try
            Dim res As New ArrayList()
            Dim gArr As TORTERIO.TORTERIOCollections.TORTERIOHashArrayList =
             TORTERIO.XMLStructure.XMLDocument.XMLDoc.CurrentXMLDoc.GraphDoc.GraphObjects
            For Each g As TORTERIO.BeldeTo.TORTERIOGraphObjects.ISHGBase In gArr

                If (GewerkId = GewerkIds.Ignore OrElse g.GewerkID = GewerkId) Then
                    res.Add(g)
                End If
            Next

            Return res
        Catch ex As Exception
            Return Nothing
        End Try
    End Function

    ''' <summary>
    ''' Filters the current selection by GewerkID, also admitting objects whose GewerkID is 0, and
    ''' keeps only objects with a valid RKVID, even when Ignore is passed.
    ''' </summary>
    Public Shared Function GetFromSelectionByGewerkId(
     Optional ByVal GewerkId As GewerkIds = GewerkIds.RAUM_NTTO_FLAECHE
    ) As System.Collections.ArrayList

        Try
            Dim res As New ArrayList()
            Dim gArr As TORTERIO.TORTERIOCollections.TORTERIOHashArrayList =
             TORTERIO.XMLStructure.XMLDocument.XMLDoc.CurrentXMLDoc.GraphDoc.SelectedObjects

            ' A missing or empty selection yields Nothing; an empty list comes back only when a
            ' selection exists but nothing passes the filters.
            If Not gArr Is Nothing AndAlso gArr.Count > 0 Then

                For Each g As TORTERIO.BeldeTo.TORTERIOGraphObjects.ISHGBase In gArr

                    If (GewerkId = GewerkIds.Ignore OrElse (g.GewerkID = GewerkId OrElse g.GewerkID = 0)) Then

                        If IsValidRKVID(g.RKVId) Then
                            res.Add(g)
                        End If
                    End If
                Next

                Return res
            End If
        Catch ex As Exception
            Return Nothing
        End Try

        Return Nothing
    End Function

    ''' <summary>
    ''' Works like GetRKVIds_FromCurrentSel_SQLIn, but selects by a comma-separated GewerkID list,
    ''' such as VERSPERRBARE_GEWERKE, instead of a layer pattern: "51,63" with selected objects of
    ''' GewerkID 63 and 70 yields only the quoted RKVId of the first.
    ''' </summary>
    Public Shared Function GetRKVIds_FromCurrentSel_SQLInByGewerkID(ByVal GewerkIDs As String) As String
        Try
            ' The list is split before the selection is checked, so a GewerkIDs of Nothing throws
            ' and ends in the Catch with String.Empty.
            Dim gewerkarr() As String = GewerkIDs.ToString().Split(",")
            Dim gewerkFilter As List(Of String) = gewerkarr.ToList()

            If Not TORTERIO.XMLStructure.XMLDocument.XMLDoc.CurrentXMLDoc Is Nothing _
                AndAlso Not TORTERIO.XMLStructure.XMLDocument.XMLDoc.CurrentXMLDoc.GraphDoc Is Nothing _
                AndAlso Not TORTERIO.XMLStructure.XMLDocument.XMLDoc.CurrentXMLDoc.GraphDoc.SelectedObjects Is Nothing _
                AndAlso TORTERIO.XMLStructure.XMLDocument.XMLDoc.CurrentXMLDoc.GraphDoc.SelectedObjects.Count > 0 Then

                Dim res As String = String.Empty
                For Each go As TORTERIO.BeldeTo.TORTERIOGraphObjects.ISHGBase In TORTERIO.XMLStructure.XMLDocument.XMLDoc.CurrentXMLDoc.GraphDoc.SelectedObjects
                    ' CStr(go.GewerkID) is compared as text, so entries with spaces or leading
                    ' zeros never match.
                    If (gewerkFilter.Contains(CStr(go.GewerkID))) Then
                        ' The full RKVId is collected without validity check; the quoted form with
                        ' its trailing comma keeps each ID once.
                        If Not res.Contains("'" & go.RKVId & "',") Then

                            res &= "'" & go.RKVId & "',"
                        End If
                    End If
                Next

                Return res.TrimEnd(",")
            End If
        Catch ex As Exception
        End Try

        Return String.Empty
    End Function

    Public Shared Function GetRKVIds_FromCurrentSel_ByGewerkIDArray(ByVal GewerkIDs As String) As String()
        Try
            Dim res As String =
               GetRKVIds_FromCurrentSel_SQLInByGewerkID(GewerkIDs)

            ' Same unwrapping as the other _Arr methods; no match or no selection gives Nothing.
            If res <> String.Empty Then
                Dim arr() As String = res.Split(",")
                For idx As Integer = 0 To arr.Length - 1
                    arr(idx) = arr(idx).Replace("'", "")
                Next
                Return arr
            End If
        Catch ex As Exception
        End Try

        Return Nothing
    End Function
#End Region

#Region "Is-Ids"
    ''' <summary>
    ''' Liefert TRUE, wenn übergebener String syntaktisch valide Objekt-ID ist.
    ''' </summary>
    ''' <param name="RKVID">Eine Objekt-ID.</param>
    ''' <remarks>möglich sind LiegenschaftsId, Liegenschafts- und Geschoss-Id, sowie Liegenschafts-, Geschoss,- und Element-ID</remarks>
    Public Shared Function IsValidRKVID(ByVal RKVID As String) As Boolean
        ' Only the length and the dash positions are checked: ? in a Like pattern matches any
        ' single character, so "ABCDEF" passes as a property ID.
        If RKVID <> String.Empty Then
            If RKVID.Length = 6 Then
                If RKVID Like "??????" Then
                    'Für Format "LiegID?"
                    Return True
                End If
            ElseIf RKVID.Length = 10 Then
                ' Requires a dash at position 7: "123456-001" passes, while "1234567890" has the
                ' right length but fails.
                If RKVID Like "??????-???" Then
                    'Für Format "LiegID-GeschossID?"
                    Return True
                End If
            ElseIf RKVID.Length = 14 Then
                If RKVID Like "??????-???-???" Then
                    'Für Format "Geschoss und Element-ID?"
                    Return True
                End If
            ElseIf RKVID.Length > 14 Then
                ' Longer IDs need the 14-character form followed by a dash and any suffix:
                ' "123456-001-002-A" passes, while "123456-001-0021" fails.
                If RKVID Like "??????-???-???-*" Then
                    'Für Format "Geschoss und Element-ID?"
                    Return True
                End If
            End If
        End If

        ' Lengths 1–5, 7–9 and 11–13 end here as invalid; in VB, Nothing compares equal to
        ' String.Empty, so Nothing also returns False.
        Return False
    End Function

    ''' <summary>
    ''' Liefert TRUE, wenn übergebener String syntaktisch valide Objekt-ID ist und die GewerkId einem Raum (Nettofläche) entspricht oder undefiniert ist.
    ''' </summary>
    ''' <param name="RKVID">Eine Objekt-ID.</param>
    Public Shared Function IsValidRoomRKVID(
     ByVal RKVID As String,
     ByVal GewerkId As GewerkIds
    ) As Boolean

        ' True only for GewerkID 49 or 0 together with a valid ID; a valid ID with GewerkId 46
        ' (window area) gives False.
        If (GewerkId = GewerkIds.RAUM_NTTO_FLAECHE OrElse GewerkId = GewerkIds.Undefined) AndAlso
         IsValidRKVID(RKVID) Then

            Return True
        Else
            Return False
        End If
    End Function

#End Region

End Class
