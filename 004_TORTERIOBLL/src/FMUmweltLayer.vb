' Keeps environmental-management catalogs in three tables, each row tagged with a BerID from the
' constants below: catalog definitions in t_umw_definitionen, their groups in t_umw_gruppen and
' the items of a group in t_umw_items. Every statement is built as literal SQL, with text values
' passed through SqlText, and run on the TORTERIODataSource. After an insert, the new key is read
' back as the table's highest autoid. Deletion is soft: rows get status 'del' plus the changing
' user and time, and the select queries skip such rows. Deleting a catalog cascades to its groups,
' and a group to its items, their reminder dates and attached documents, all found through the id
' composed by GetItemDocRKVId.
Imports TORTERIO.XMLStructure
Imports TORTERIO.XMLSearchStructure
Imports System.Data.Common
Imports System.Xml
Imports System.Text
Imports System.Windows.Forms
Imports TORTERIO.BLL.PM
Imports TORTERIO.PlugInLib

''' <summary>
''' Stateless helper: every member is Shared, so the data source is passed into each call and
''' nothing is kept between calls.
''' </summary>
Public Class FMUmweltLayer

    ''' <summary>
    ''' BerID of catalog definition rows in t_umw_definitionen.
    ''' </summary>
    Public Const BER_CATALOG As Integer = 2
    ''' <summary>
    ''' BerID of group rows in t_umw_gruppen.
    ''' </summary>
    Public Const BER_CATALOG_OG As Integer = 3
    ''' <summary>
    ''' BerID of item rows in t_umw_items.
    ''' </summary>
    Public Const BER_CATALOG_ITEM As Integer = 4
    ''' <summary>
    ''' Document category of this module; T_DOC_EXT rows of items carry it, and AddDocCategories
    ''' creates it.
    ''' </summary>
    Public Const DOC_CAT As Integer = 801
    ''' <summary>
    ''' WID of documents attached to a single item; the document delete and move statements filter
    ''' on it.
    ''' </summary>
    Public Const DOC_WID_ITEM As Integer = 10
    ''' <summary>
    ''' WID registered by AddDocCategories for catalog-level documents.
    ''' </summary>
    Public Const DOC_WID_CAT As Integer = 20

    Public Const DOC_REG As Integer = 802 ' Rechtsregister in Wurzelverzeichnis eintragen

    ''' <summary>
    ''' Used as history area, reminder provider name and document category name, so changing it
    ''' separates new entries from existing ones.
    ''' </summary>
    Public Const ProvidedName As String = "Umweltmanagement"
    Public Const ProvidedNameReg As String = "UmweltmanagementRechtsregister"
    Public Const ProvidedNameAlleAbschliessen As String = "UmweltmanagementAlleAbschliessen"

    ''' <summary>
    ''' Returns the next sortierung value for a BerID: the table is chosen by BerID and the largest
    ''' sortierung, read as float, plus one is returned. Worked numbers: a maximum of 7 gives 8, and
    ''' no rows give DBNull, so 0 and then 1. The sequence runs across every row with that BerID,
    ''' not per catalog or group. A fractional maximum such as 7.5 gives 8.5, which the Integer
    ''' conversion rounds to even, so 8. BerIDs outside the three Case lists set no statement.
    ''' </summary>
    Public Shared Function GetNewIDFromInfo(BerId As Integer, cmd As DbCommand) As Integer


        Select Case BerId
            Case 110, 120, FMUmweltLayer.BER_CATALOG_OG
                cmd.CommandText = "SELECT Max(convert(float,sortierung)) FROM t_umw_gruppen WHERE BERID=" & BerId
            Case 130, BER_CATALOG_ITEM, 230
                cmd.CommandText = "SELECT  Max(convert(float,sortierung))  FROM t_umw_items WHERE BERID=" & BerId
            Case FMUmweltLayer.BER_CATALOG, 100, 200
                cmd.CommandText = "SELECT  Max(convert(float,sortierung))  FROM t_umw_definitionen WHERE BERID=" & BerId
        End Select

        AddArithAbort(cmd.CommandText)
        Dim o = cmd.ExecuteScalar()
        If (IsDBNull(o)) Then
            o = 0
        End If
        ' o is Object, so the addition is late-bound before conversion to Integer.
        Dim maxId As Integer = o + 1
        Return maxId
    End Function

    ''' <summary>
    ''' Creates a catalog for the RKV object RkvID and returns its autoid, not the sortierung
    ''' number. The Boolean is stored as 0 or 1 in oeffentlich.
    ''' </summary>
    Public Shared Function InsertCatalog(Name As String, Desc As String, RkvID As String, [Public] As Boolean, ds As TORTERIODataSource) As Integer
        Dim id = GetNewIDFromInfo(FMUmweltLayer.BER_CATALOG, ds.Connection.CreateCommand)
        Dim isPublic As String = "0"
        If ([Public]) Then
            isPublic = "1"
        End If
        Dim sql As String = "insert into t_umw_definitionen (berid,liegid,sortierung,name,beschreibung,oeffentlich) values" & vbCrLf
        sql = sql & "(" & FMUmweltLayer.BER_CATALOG & ",'" & SqlText(RkvID) & "'," & id & ",'" & SqlText(Name) & "','" & SqlText(Desc) & "'," & isPublic & ")"
        ' The full statement goes to the history before it runs, so a failed insert still leaves a
        ' log entry; InsertLogSQL reports its own errors rather than stopping the insert.
        InsertLogSQL(ds, ProvidedName, "", "Einfügen einer Katalogdefinition", sql)

        AddArithAbort(sql)
        ds.ExcecuteNonQuery(sql)
        ' The highest autoid in the whole table is taken as the key of the row just inserted.
        sql = "select max(autoid) as maxid from t_umw_definitionen"
        AddArithAbort(sql)
        Dim maxdt As DataTable = ds.RunQuery(sql)
        id = maxdt.Rows(0).Item("maxid")
        If (id = 0) Then
            id = 1
        End If
        Return id
    End Function
    ''' <summary>
    ''' Katalog aktualisieren
    ''' </summary>
    ''' <param name="Id">Id des Katalogs</param>
    ''' <param name="Name">Name des Katalogs</param>
    ''' <param name="Public">Publiced or not</param>
    ''' <param name="Responsibles">PNR list separated by ';'</param>
    ''' <param name="Administrators">PNR list separated by ';'</param>
    ''' <param name="Footer">List of footer texts</param>
    ''' <param name="ds">API Datasource</param>
    Public Shared Sub UpdateCatalog(Id As Integer, Name As String, Desc As String, [Public] As Boolean, Responsibles As String, Administrators As String, Footer As String, ds As TORTERIODataSource)


        ' Rows are matched by autoid and BER_CATALOG, so an id that belongs to another row kind
        ' changes nothing; status is not checked.
        Dim isPublic As String = "0"
        If ([Public]) Then
            isPublic = "1"
        End If
        ' Responsibles and Administrators are stored exactly as passed, as ';'-separated PNR lists
        ' that MailAdressFromPNRs later splits.
        Dim sql = "update t_umw_definitionen set name='" & SqlText(Name) & "',beschreibung='" & SqlText(Desc) & "',responsibles='" & SqlText(Responsibles) & "',administrators='" & SqlText(Administrators) & "',footers='" & SqlText(Footer) & "'" & vbCrLf
        sql = sql & ",oeffentlich=" & isPublic
        sql = sql & " where autoid=" & Id & " and berid=" & FMUmweltLayer.BER_CATALOG
        AddArithAbort(sql)
        ds.ExcecuteNonQuery(sql)
    End Sub
    ''' <summary>
    ''' Katalog löschen und als "gelöscht" markieren
    ''' </summary>
    ''' <param name="Id">Id des Katalogs</param>
    Public Shared Sub DeleteCatalog(Id As Integer, ds As TORTERIODataSource, UserID As Integer)

        ' Each live group of the catalog is deleted first, which in turn deletes its items, their
        ' dates and documents.
        Dim sql As String = "select sortierung from t_umw_gruppen where berid=" & BER_CATALOG_OG & " and catalogid=" & Id & " and (status is null or status <> 'del')"
        AddArithAbort(sql)
        Dim dt = ds.RunQuery(sql)
        For Each row As System.Data.DataRow In dt.Rows
            DeleteOGroup(Id, row("sortierung"), ds, UserID)
        Next

        ' The catalog is marked only after its groups, because DeleteItems reads the catalog's
        ' liegid with a filter on live rows; marking it first would leave that lookup without a
        ' result.
        sql = "update t_umw_definitionen set status='del',chuid=" & UserID & ",chdat=getdate() where autoid=" & Id & " and berid=" & FMUmweltLayer.BER_CATALOG
        ds.ExcecuteNonQuery(sql)

    End Sub
    ''' <summary>
    ''' Katalogdaten von einem Katalog
    ''' </summary>
    ''' <param name="Id">ID of the Catalog</param>
    ''' <param name="ds">API Data Store</param>
    Public Shared Function SelectCatalog(Id As Integer, ds As TORTERIODataSource) As DataRow
        ' Aliases used by callers: idt is the LiegID (the RKV id used as base for item document
        ' ids), idn is the autoid. Returns Nothing when the catalog is missing or marked deleted.
        Dim sql = ""
        sql &= "select BerID as ber_id,LiegID as idt,autoid as idn,Name,Beschreibung as [description],Administrators,Responsibles,Oeffentlich as [public],Footers as footer" & vbCrLf 'users are PNRs
        sql &= " from T_UMW_DEFINITIONEN" & vbCrLf
        sql &= "where BerID =" & FMUmweltLayer.BER_CATALOG & " and autoid = " & Id & " and (status is null or status <> 'del')" & vbCrLf
        AddArithAbort(sql)
        Dim dt As DataTable = ds.RunQuery(sql)
        If (dt.Rows.Count > 0) Then
            Return dt.Rows(0)
        End If
        Return Nothing
    End Function

    ''' <summary>
    ''' Katalogdaten von mehreren Katalogen eines RKV Objektes
    ''' </summary>
    ''' <param name="RKVId">RKV-ID</param>
    ''' <param name="ds">API Data Store</param>
    Public Shared Function SelectCatalogs(RKVId As String, ds As TORTERIODataSource) As DataTable
        ' The LiegID is matched with LIKE, so % or _ in RKVId match several objects. ResText and
        ' AdminText come back as empty columns, and KillNull turns NULL strings, integers and
        ' booleans into empty values.
        Dim sql = ""
        sql = sql & "select " & vbCrLf
        sql = sql & "autoid as id,liegid as idt, Name,Oeffentlich as [public],Responsibles,Administrators,''as ResText, '' as AdminText,Beschreibung as [description],Footers as footer" & vbCrLf
        sql &= ",autoid as idn"
        sql &= " from T_UMW_DEFINITIONEN" & vbCrLf
        sql = sql & "where BerID = " & FMUmweltLayer.BER_CATALOG & " and LiegID like '" & SqlText(RKVId) & "' and (status is null or status <> 'del')"

        AddArithAbort(sql)
        Dim th As DataTable = ds.RunQuery(sql)
        KillNull(th)
        Return th
    End Function


    ''' <summary>
    ''' Copies a live catalog under a new name: description, RKV id and public flag come from the
    ''' source, while responsibles, administrators and footers are not copied. Groups and their
    ''' items are then duplicated with their sortierung values; reminder dates and documents are not
    ''' copied. A missing or deleted source makes SelectCatalog return Nothing and the next line
    ''' throws.
    ''' </summary>
    Public Shared Sub CopyCatalog(CatalogId As Integer, NewName As String, ds As TORTERIODataSource)
        Dim sql As String
        Dim catRow As DataRow
        catRow = SelectCatalog(CatalogId, ds)
        Dim newId As Integer = InsertCatalog(NewName, catRow.Item("Description"), catRow.Item("idt"), catRow.Item("public"), ds)

        sql = "select * from t_umw_gruppen where berid=" & BER_CATALOG_OG & " and catalogid=" & CatalogId & " and (status is null or status <> 'del')"
        AddArithAbort(sql)
        Dim dt = ds.RunQuery(sql)
        For Each row As Object In dt.Rows
            'OGroup kopieren
            sql = "insert into t_umw_gruppen(catalogid,berid,sortierung,name) values" & vbCrLf
            ' The source group's sortierung is reused unchanged, so source and copy share group
            ' sortierung values.
            sql = sql & "(" & newId & "," & BER_CATALOG_OG & "," & row("sortierung") & ",'" & SqlText(row("name")) & "')"
            AddArithAbort(sql)
            ds.ExcecuteNonQuery(sql)
            Dim sql2 As String

            'jetzt neue Id holen
            sql2 = "select max(autoid) as maxid from t_umw_gruppen"
            Dim dt2 As DataTable = ds.RunQuery(sql2)
            ' The new group's autoid is taken as the table maximum and becomes the catalogoid of
            ' the copied items.
            Dim newogroupId As Integer = dt2.Rows(0).Item("maxid")
            'jetzt sind die Positionen dran
            sql = "select * from t_umw_items where berid=" & BER_CATALOG_ITEM & " and catalogid=" & CatalogId & " and (status is null or status <> 'del')"

            ' Items are tied to a group by catalogOID, which holds the group's autoid.
            sql = sql & " and catalogOID=" & row("autoid")
            AddArithAbort(sql)
            Dim dt3 As DataTable = ds.RunQuery(sql)
            'Positionen in einem Katalog / OG kopieren
            For Each row3 As Object In dt3.Rows
                sql = "insert into t_umw_items(catalogid,catalogoid,berid,sortierung,liegid,itemidref,catalogidref,paragraph,relevanteverpflichtung,nr,verpflichtungwie,verantwortungsbemerkung," & vbCrLf
                sql = sql & "verantwortung,bearbeiter,termin,erinnerung,bemerkung,durchgefuehrt,ueberpruefungabgeschlossen,quittiert,aspekt,massnahmen,massnahmenjahr,massnahmenfrei,messkriterium,terminbemerkung,vorkommnisse,kriterium) values("
                ' Every copied value is written as a quoted string; SqlText turns NULL into an
                ' empty string, so NULL columns of the source become '' in the copy.
                sql = sql & newId & "," & newogroupId & "," & BER_CATALOG_ITEM & "," & row3("sortierung") & ",'" & SqlText(row3("liegid").ToString) & "','" & SqlText(row3("itemidref")) & "','" & SqlText(row3("catalogidref")) & "','" & SqlText(row3("paragraph").ToString) & "'" & vbCrLf
                sql = sql & ",'" & SqlText(row3("relevanteVerpflichtung").ToString) & "','" & SqlText(row3("nr").ToString) & "','" & SqlText(row3("verpflichtungwie").ToString) & "','" & SqlText(row3("verantwortungsbemerkung").ToString) & "'" & vbCrLf
                sql = sql & ",'" & SqlText(row3("verantwortung").ToString) & "','" & SqlText(row3("bearbeiter").ToString) & "','" & SqlText(row3("termin")) & "','" & SqlText(row3("erinnerung")) & "','" & SqlText(row3("bemerkung").ToString) & "'" & vbCrLf
                sql = sql & ",'" & SqlText(row3("durchgefuehrt").ToString) & "','" & SqlText(row3("ueberpruefungabgeschlossen").ToString) & "','" & SqlText(row3("quittiert").ToString) & "','" & SqlText(row3("aspekt").ToString) & "','" & SqlText(row3("massnahmen").ToString) & "','" & SqlText(row3("massnahmenjahr").ToString) & "'," & vbCrLf
                sql = sql & "'" & SqlText(row3("massnahmenfrei").ToString) & "'" & vbCrLf
                sql = sql & ",'" & SqlText(row3("messkriterium").ToString) & "','" & SqlText(row3("terminbemerkung").ToString) & "','" & SqlText(row3("vorkommnisse").ToString) & "','" & SqlText(row3("kriterium").ToString) & "')"

                AddArithAbort(sql)
                ds.ExcecuteNonQuery(sql)
            Next
        Next

    End Sub

    ''' <summary>
    ''' Eine neue Verpflichtung für einen Katalog anlegen
    ''' </summary>
    ''' <param name="CatalogId">ID des Katalogs</param>
    ''' <returns>ID des Objekts</returns>
    Public Shared Function InsertCatalogOGroup(CatalogId As Integer, Desc As String, ds As TORTERIODataSource) As Integer
        ' The sortierung comes from the group sequence shared by all catalogs; the returned value
        ' is the new row's autoid.
        Dim id = GetNewIDFromInfo(FMUmweltLayer.BER_CATALOG_OG, ds.Connection.CreateCommand)

        Dim sql As String = "insert into t_umw_gruppen(berid,sortierung,name,catalogid) values" & vbCrLf
        sql = sql & "(" & FMUmweltLayer.BER_CATALOG_OG & "," & id & ",'" & SqlText(Desc) & "'," & CatalogId & ")"
        AddArithAbort(sql)
        ds.ExcecuteNonQuery(sql)
        sql = "select max(autoid) as maxid from t_umw_gruppen"
        AddArithAbort(sql)
        Dim maxdt As DataTable = ds.RunQuery(sql)
        id = maxdt.Rows(0).Item("maxid")
        If (id = 0) Then
            id = 1
        End If
        Return id
    End Function
    ''' <summary>
    ''' Eine Gruppe eines Katalogs selektieren
    ''' </summary>
    ''' <param name="CatalogId">ID des Katalogs</param>
    ''' <param name="Id">Id der Gruppe</param>
    ''' <param name="ds">API Data Store</param>
    Public Shared Function SelectCatalogOGroup(CatalogId As Integer, Id As Integer, ds As TORTERIODataSource) As Uwm.CatalogGroup

        ' The group is matched by its sortierung value across all catalogs, and CatalogID is taken
        ' from the found row. Any exception gives Nothing, the same as no match.
        Try
            Dim sql As String = "select Sortierung as idn,CatalogID,Name as [desc]  from T_UMW_GRUPPEN where BerID=" & BER_CATALOG_OG & " AND sortierung=" & Id & " and (status is null or status <> 'del')"
            AddArithAbort(sql)
            Dim dt As DataTable = ds.RunQuery(sql)
            If (dt IsNot Nothing AndAlso dt.Rows.Count > 0) Then

                Dim r As DataRow
                r = dt.Rows(0)

                Dim catalogGroup As New Uwm.CatalogGroup(r("IDN"), r("CatalogId"), r("Desc").ToString)
                Return catalogGroup
            End If

        Catch ex As Exception
        End Try
        Return Nothing
    End Function
    ''' <summary>
    ''' Update einer Gruppe innerhalb eines Umwelt-Kataloges
    ''' </summary>
    Public Shared Sub UpdateCatalogGroup(Group As Uwm.CatalogGroup, ds As TORTERIODataSource)
        ' Only the group name is written, matched by autoid and catalog id; any error is
        ' swallowed, so the caller gets no sign of failure.
        Try


            Dim buffer As New StringBuilder
            Dim writer As New System.IO.StringWriter(buffer)
            Dim xml As New System.Xml.XmlTextWriter(writer)

            xml.WriteStartElement("CatalogGroup")
            xml.WriteAttributeString("CatalogId", Group.CatalogId)
            xml.WriteValue(Group.Name)
            xml.WriteEndElement()
            xml.Close()
            writer.Close()
            Dim gruppedata As String = buffer.ToString


            Dim sql = ""
            sql = "update t_umw_gruppen set name='" & SqlText(Group.Name) & "' where berid=" & BER_CATALOG_OG & " and catalogid=" & Group.CatalogId
            sql = sql & " and autoid=" & Group.Id
            AddArithAbort(sql)
            ds.ExcecuteNonQuery(sql)
        Catch ex As Exception

        End Try

    End Sub
    Public Shared Function SelectCatalogOGroup(CatalogId As Integer, Desc As String, ds As TORTERIODataSource) As Integer
        Return 0
    End Function

    ''' <summary>
    ''' Here idn is the group's autoid, which is the value DeleteOGroup and the item queries
    ''' (catalogoid) expect.
    ''' </summary>
    Public Shared Function SelectCatalogOGroups(CatalogId As Integer, ds As TORTERIODataSource) As DataTable
        Dim sql As String = ""
        sql &= "select CatalogID,name as ogroup,autoid as idn from T_UMW_GRUPPEN" & vbCrLf
        sql &= "where BerID = " & FMUmweltLayer.BER_CATALOG_OG & " and CatalogID= " & CatalogId & " and (status is null or status <> 'del')"

        AddArithAbort(sql)
        Dim dt As DataTable
        dt = ds.RunQuery(sql)
        Return dt
    End Function

    'soll auch die "untergeordneten" Items löschen
    Public Shared Sub DeleteOGroup(CatalogId As Integer, CatalogGroupId As Integer, ds As TORTERIODataSource, UserId As Integer)
        ' Marks the group deleted, then its items; an exception in the first statement skips the
        ' item deletion and is swallowed.
        Try
            Dim dscom As DbCommand = ds.Connection.CreateCommand

            dscom.CommandText = "update t_umw_gruppen set status='del',chuid=" & UserId & ",chdat=getdate() where berid=" & FMUmweltLayer.BER_CATALOG_OG & " and autoid=" & CatalogGroupId & " and catalogid=" & CatalogId

            AddArithAbort(dscom.CommandText)
            dscom.ExecuteNonQuery()
            DeleteItems(CatalogId, CatalogGroupId, ds, UserId)
        Catch ex As Exception

        End Try
    End Sub

    ''' <summary>
    ''' Next display number in one group: the highest nr of its live items plus one. Worked numbers:
    ''' no items give NULL, so 0 and then 1; a maximum of 4 gives 5.
    ''' </summary>
    Public Shared Function GetNextItemNumber(CatalogId As Integer, OGroup As Integer, ds As TORTERIODataSource) As Integer
        Dim sql As String = ""
        sql = sql & "select max(nr) as nr from T_UMW_ITEMS where BerID=" & BER_CATALOG_ITEM & vbCrLf
        sql = sql & "and CatalogID = " & CatalogId & vbCrLf
        sql = sql & "and CatalogOID = " & OGroup & " and (status is null or status <> 'del')" & vbCrLf

        AddArithAbort(sql)
        Dim o = ds.GetValue(sql)
        If (IsDBNull(o) OrElse o Is Nothing) Then
            o = 0
        End If
        o = o + 1
        Return CInt(o)
    End Function

    ''' <summary>
    ''' Inserts an item into a group and returns the new autoid. The sortierung comes from the item
    ''' sequence shared by all catalogs. Nr and the date fields are embedded with their default
    ''' string form, so an empty Nullable date is written as ''. It then registers the item's
    ''' reminder and due date with FMTerminLayer.
    ''' </summary>
    Public Shared Function InsertItem(CatalogId As Integer, OGroup As Integer, Item As Uwm.CatalogItem, ds As TORTERIODataSource) As Integer
        Dim id = GetNewIDFromInfo(FMUmweltLayer.BER_CATALOG_ITEM, ds.Connection.CreateCommand)
        Dim sql As String = "insert into t_umw_items(berid,catalogid,catalogoid,sortierung,nr,aspekt,massnahmen,massnahmenjahr,massnahmenfrei,kriterium,verantwortungsbemerkung," & vbCrLf
        sql &= "verantwortung,terminbemerkung,termin,erinnerung,vorkommnisse,durchgefuehrt) values" & vbCrLf
        sql = sql & "(" & FMUmweltLayer.BER_CATALOG_ITEM & "," & CatalogId & "," & OGroup & "," & id & ",'" & Item.Nr & "','" & SqlText(Item.Aspekt) & "','" & SqlText(Item.Massnahme) & "','" & SqlText(Item.MassnahmeJahr) & "'" & vbCrLf
        sql = sql & ",'" & SqlText(Item.MassnahmenFrei) & "','" & SqlText(Item.Kriterium) & "','" & SqlText(Item.VerantwortungsBemerkung) & "','" & SqlText(Item.Verantwortung) & "','" & SqlText(Item.TerminBemerkung) & "'" & vbCrLf
        sql = sql & ",'" & Item.Termin & "','" & Item.Erinnerung & "','" & SqlText(Item.Vorkommnisse) & "','" & Item.Durchgefuehrt & "')"
        AddArithAbort(sql)
        ds.ExcecuteNonQuery(sql)
        Dim sql2 As String = ""
        ' The catalog row supplies the base RKV id and the responsible and administrator lists; a
        ' missing catalog makes the row Nothing and the next lookups throw.
        Dim row As DataRow = SelectCatalog(CatalogId, ds)
        Dim MailToDo As String = MailAdressFromPNRs(Item.Verantwortung, ds)


        ' Recipients are the item's responsibles, then the catalog's responsibles and
        ' administrators, joined by ';'. Worked example: item list empty, catalog responsibles
        ' give "a", administrators give "" → ";a;" → after the trailing trim ";a", so a leading
        ' separator can remain.
        MailToDo &= ";" & MailAdressFromPNRs(row("Responsibles").ToString, ds)
        MailToDo &= ";" & MailAdressFromPNRs(row("Administrators").ToString, ds)

        MailToDo = MailToDo.TrimEnd(";")

        ' Reminder and due dates are passed as yyyyMMddHHmmss strings, or empty when unset. The
        ' entry is keyed by Item.DbId and the item's document RKV id.
        Dim ter As New PM.Parameters.Termin("", "Umweltmanagement Erinnerung", FMUmweltLayer.ProvidedName, "UwmErinnerung", Item.DbId, GetItemDocRKVId(row("IDT"), Item), If(Not Item.Erinnerung.HasValue, String.Empty, Item.Erinnerung.Value.ToString("yyyyMMddHHmmss"))) _
        With {.ErledigungsDT = If(Not Item.Termin.HasValue, String.Empty, Item.Termin.Value.ToString("yyyyMMddHHmmss")), .Beschreibung = Item.Massnahme}
        FMTerminLayer.HandleTerminEvent(ds, ter, TORTERIO.PlugInLib.PlugInManager.Instance.SecurityProvider.CurrentUser.ID)

        ' The description is cut to 250 characters, and a Nothing Massnahme becomes an empty
        ' string first.
        FMTerminLayer.SaveDates(ds, FMUmweltLayer.ProvidedName, FMUmweltLayer.ProvidedName, Item.DbId, GetItemDocRKVId(row("IDT"), Item), Item.Erinnerung, Nothing, Item.Termin, -1, FMTerminLayer.IntervalEH.Undefined, "UwmErinnerung", Left(If(Item.Massnahme, ""), 250), MailToDo)


        'jetzt neue Id holen
        sql2 = "select max(autoid) as maxid from t_umw_items"
        AddArithAbort(sql2)
        Dim maxdt As DataTable = ds.RunQuery(sql2)
        id = maxdt.Rows(0).Item("maxid")
        If (id = 0) Then
            id = 1
        End If
        Return id
    End Function

    ''' <summary>
    ''' Writes every editable field back by autoid (Item.Id) and catalog, then registers the
    ''' reminder again so FMTerminLayer follows changed dates. A row marked deleted is still
    ''' updated.
    ''' </summary>
    Public Shared Sub UpdateItem(Item As Uwm.CatalogItem, ds As TORTERIODataSource)
        Dim id = GetNewIDFromInfo(FMUmweltLayer.BER_CATALOG_ITEM, ds.Connection.CreateCommand)
        Dim termin As String = ""
        If IsDate(Item.Termin) Then
            ' Dates are stored as yyyyMMdd with zero padding, for example month 3 → Right("003",
            ' 2) = "03". An unset Nullable fails IsDate and is stored as ''.
            termin = Item.Termin.Value.Year & Right("00" & Item.Termin.Value.Month, 2) & Right("00" & Item.Termin.Value.Day, 2)
        End If
        Dim erinnerung As String = ""
        If IsDate(Item.Erinnerung) Then
            erinnerung = Item.Erinnerung.Value.Year & Right("00" & Item.Erinnerung.Value.Month, 2) & Right("00" & Item.Erinnerung.Value.Day, 2)
        End If
        Dim durchgefuehrt As String = ""
        If IsDate(Item.Durchgefuehrt) Then
            durchgefuehrt = Item.Durchgefuehrt.Value.Year & Right("00" & Item.Durchgefuehrt.Value.Month, 2) & Right("00" & Item.Durchgefuehrt.Value.Day, 2)
        End If
        Dim sql As String = "update t_umw_items set nr='" & Item.Nr & "',aspekt='" & SqlText(Item.Aspekt) & "',massnahmen='" & SqlText(Item.Massnahme) & "',massnahmenjahr='" & SqlText(Item.MassnahmeJahr) & "'," & vbCrLf
        sql = sql & "massnahmenfrei='" & SqlText(Item.MassnahmenFrei) & "',kriterium='" & SqlText(Item.Kriterium) & "',verantwortungsbemerkung='" & SqlText(Item.VerantwortungsBemerkung) & "'," & vbCrLf
        sql = sql & "verantwortung='" & SqlText(Item.Verantwortung) & "',terminbemerkung='" & SqlText(Item.TerminBemerkung) & "',termin='" & termin & "',erinnerung='" & erinnerung & "'," & vbCrLf
        sql = sql & "vorkommnisse='" & SqlText(Item.Vorkommnisse) & "',durchgefuehrt='" & durchgefuehrt & "'" & vbCrLf
        sql = sql & "where berid=" & BER_CATALOG_ITEM & " and autoid=" & Item.Id & " and catalogid=" & Item.CatalogId
        AddArithAbort(sql)
        ds.ExcecuteNonQuery(sql)

        ' The catalog row is needed again for the base RKV id of the reminder key.
        Dim row As DataRow = SelectCatalog(Item.CatalogId, ds)
        Dim ter As New PM.Parameters.Termin("", "Umweltmanagement Erinnerung", FMUmweltLayer.ProvidedName, "UwmErinnerung", Item.DbId, GetItemDocRKVId(row("IDT"), Item), If(Not Item.Erinnerung.HasValue, String.Empty, Item.Erinnerung.Value.ToString("yyyyMMddHHmmss"))) _
              With {.ErledigungsDT = If(Not Item.Termin.HasValue, String.Empty, Item.Termin.Value.ToString("yyyyMMddHHmmss")), .Beschreibung = Item.Massnahme}
        FMTerminLayer.HandleTerminEvent(ds, ter, TORTERIO.PlugInLib.PlugInManager.Instance.SecurityProvider.CurrentUser.ID)

        FMTerminLayer.SaveDates(ds, FMUmweltLayer.ProvidedName, "UwmErinnerung", Item.DbId, GetItemDocRKVId(row("IDT"), Item), Item.Erinnerung, Nothing, Item.Termin, -1, FMTerminLayer.IntervalEH.Undefined, "UwmErinnerung", Item.Massnahme)


    End Sub
    ''' <summary>
    ''' Mehrere Katalogpositionen in einer OG löschen
    ''' </summary>
    ''' <param name="CatalogId">ID des Katalogs - notwendig?</param>
    ''' <param name="OGroupId">ID der Gruppe</param>
    ''' <param name="ds">API DataSource</param>
    ''' <param name="Userid">ID of current User for logging purposes</param>
    Public Shared Sub DeleteItems(CatalogId As Integer, OGroupId As Integer, ds As TORTERIODataSource, Userid As Integer)
        'Rechtsregister auslesen -> muss hier hier, da die Termindaten zur LiegID abgespeichert werden und wieder gelöscht werden
        Dim sql As String
        Dim idt As String ' IDT der Umweltkatalog Rechtsregister Liste
        Dim row As DataRow
        Dim dsQuery As String
        Dim rkvId As String

        ' The catalog's liegid is the base of every item document id and the key of the stored
        ' dates. It is read only for a live catalog, so callers must delete items before marking
        ' the catalog.
        sql = "SELECT liegid FROM t_umw_definitionen WHERE BERID=" & BER_CATALOG & " AND autoid=" & CatalogId & " and (status is null or status <> 'del')"

        idt = ds.GetValue(sql)

        'Alle Items der OG als "gelöscht" markieren
        dsQuery = "select autoid from t_umw_items where berid=" & BER_CATALOG_ITEM & " and catalogid=" & CatalogId & " and catalogoid=" & OGroupId & " and (status is null or status <> 'del')"
        AddArithAbort(dsQuery)
        Dim dt2 As DataTable = ds.RunQuery(dsQuery)
        ' Dates and documents are removed one item at a time, because each item has its own
        ' composed RKV id.
        For Each row In dt2.Rows
            FMTerminLayer.DeleteDateValues(ds, ProvidedName, row.Item("autoid"), idt)
            ' The item autoid is used as ItemId, matching the Id that SelectItems sets from
            ' autoid.
            rkvId = GetItemDocRKVId(idt, CatalogId, OGroupId, row.Item("autoid"))
            ' The ixDoc rows are removed first, because their ids are found through the T_DOC_EXT
            ' rows deleted on the next line.
            ds.ExcecuteNonQuery("DELETE FROM ixDoc Where Id in (Select DocId from t_doc_ext where CategoryID=" & DOC_CAT & " AND WID=" & FMUmweltLayer.DOC_WID_ITEM & "AND rkv_id='" & SqlText(rkvId) & "')")
            ds.ExcecuteNonQuery("DELETE FROM T_DOC_EXT WHERE CategoryID=" & DOC_CAT & " AND WID=" & FMUmweltLayer.DOC_WID_ITEM & " AND RKV_ID='" & SqlText(rkvId) & "'")
        Next
        ' Marks every item of the group, including ones already marked, whose user and time are
        ' overwritten.
        sql = "update t_umw_items set status='del',chuid=" & Userid & ",chdat=getdate() where berid=" & BER_CATALOG_ITEM & " and catalogid=" & CatalogId & " and catalogoid=" & OGroupId

        ds.ExcecuteNonQuery(sql)
    End Sub

    ''' <summary>
    ''' Löschen einer Katalogposition
    ''' </summary>
    ''' <param name="Item">Katalogpositionsobjekt</param>
    ''' <param name="ds">API Store</param>
    Public Shared Sub DeleteItem(Item As Uwm.CatalogItem, ds As TORTERIODataSource, Userid As Integer)
        ' Marks one item deleted, removes its dates and documents, then closes the gap in the
        ' display numbers of the rest of its group. Any exception ends the method silently.
        Try

            Dim no As Integer = GetNextItemNumber(Item.CatalogId, Item.CatalogGroupId, ds)

            Dim sql As String = "update t_umw_items set status='del',chuid=" & Userid & ",chdat=getdate() where berid=" & BER_CATALOG_ITEM & " and autoid=" & Item.Id & " and catalogid=" & Item.CatalogId & vbCrLf

            AddArithAbort(sql)
            ds.ExcecuteNonQuery(sql)

            ' Dates are removed by the item's DbId under this module's provider name.
            FMTerminLayer.DeleteDateValues(ds, ProvidedName, Item.DbId)

            ' Am Ende die Ersetzungsnummern wieder neu vergeben
            Dim IDT_SQL As String

            '' Hier geht es nur um das Löschen der documente, siehe unten
            IDT_SQL = "select liegid from t_umw_definitionen where berid=" & FMUmweltLayer.BER_CATALOG & " and autoid=" & Item.CatalogId
            ' The catalog's liegid is read without a status filter, so documents are still found
            ' when the catalog is already marked.
            Dim idt As String = ds.GetValue(IDT_SQL)
            Dim rkvid = GetItemDocRKVId(idt, Item)

            ds.ExcecuteNonQuery("DELETE FROM ixDoc Where Id in (Select DocId from t_doc_ext where CategoryID=" & DOC_CAT & " AND WID=" & FMUmweltLayer.DOC_WID_ITEM & "AND rkv_id='" & SqlText(rkvid) & "')")
            ds.ExcecuteNonQuery("DELETE FROM T_DOC_EXT WHERE CategoryID=" & DOC_CAT & " AND WID=" & FMUmweltLayer.DOC_WID_ITEM & " AND RKV_ID='" & SqlText(rkvid) & "'")

            ' Hier werden die Nummern neu vergeben
            Dim al As List(Of Uwm.CatalogItem) = SelectItems(Item.CatalogId, Item.CatalogGroupId, ds)
            ' Items whose current number is above the deleted item's number are moved down by one
            ' and saved through UpdateItem, which also registers their reminders again.
            For Each ci As Uwm.CatalogItem In al
                If ci.Nr > Item.Nr Then
                    ci.SetElement("Nr", CStr(ci.Nr - 1))
                    UpdateItem(ci, ds)
                End If
            Next

        Catch ex As Exception

        End Try

    End Sub

    ''' <summary>
    ''' Loads the live items of one group into CatalogItem objects. Id and DbId both hold the
    ''' autoid. Termin and Erinnerung are set only when the column holds a non-empty value,
    ''' otherwise they keep the CatalogItem default.
    ''' </summary>
    Public Shared Function SelectItems(CatalogId As Integer, OGroup As Integer, ds As TORTERIODataSource) As List(Of Uwm.CatalogItem)
        Dim sql As String = ""
        sql &= "select BerID,autoid as idn,LiegID as idt,* from T_UMW_ITEMS" & vbCrLf
        sql = sql & "where BerID = " & FMUmweltLayer.BER_CATALOG_ITEM & vbCrLf
        sql = sql & "and CatalogID = " & CatalogId & vbCrLf
        sql = sql & "and CatalogOID = " & OGroup & " and (status is null or status <> 'del')" & vbCrLf

        AddArithAbort(sql)
        Dim th As DataTable = ds.RunQuery(sql)
        Dim al As New List(Of Uwm.CatalogItem)
        Dim lfd As Integer = 1
        For Each Row As DataRow In th.Rows
            Dim uci As New Uwm.CatalogItem

            uci.SetElement("Nr", Row("nr").ToString) 'Nummer
            uci.SetElement("Aspekt", Row("aspekt").ToString) 'Kategorie
            uci.SetElement("Massnahme", Row("massnahmen").ToString) 'Maßnahme bis YYYY-MM-DD
            uci.SetElement("MassnahmeJahr", Row("massnahmenJahr").ToString) 'Jahreszahl im massnahmen feld
            uci.SetElement("MassnahmenFrei", Row("massnahmenfrei").ToString) 'Maßnahme frei
            uci.SetElement("Kriterium", Row("kriterium").ToString) 'Kriterium
            uci.SetElement("VerantwortungsBemerkung", Row("Verantwortungsbemerkung").ToString) 'Verantwortungsbemerkung
            uci.SetElement("Verantwortung", Row("Verantwortung").ToString) 'Verantwortung
            uci.SetElement("TerminBemerkung", Row("TerminBemerkung").ToString) ' originärer Termin
            If Not IsDBNull(Row("termin")) AndAlso Row("termin") <> String.Empty Then
                uci.SetElement("Termin", Row("termin")) ' originärer Termin
            End If

            If Not IsDBNull(Row("erinnerung")) AndAlso Row("erinnerung") <> String.Empty Then
                uci.SetElement("Erinnerung", Row("Erinnerung")) ' Erinnerungstermin
            End If

            uci.SetElement("Vorkommnisse", Row("Vorkommnisse").ToString) 'Vorkommnisse
            uci.SetElement("Durchgefuehrt", Row("durchgefuehrt").ToString) 'durchgeführt
            uci.Id = Row("IDN")
            uci.DbId = Row("autoID") ' DB Id zum Operieren für sich selbst
            uci.CatalogId = CatalogId 'Referenz auf Katalog
            uci.CatalogGroupId = OGroup 'Referenz auf Gruppe innerhalb eines Kataloges
            ' The stored nr read above is replaced by a running 1, 2, 3 in the order the rows come
            ' back, so callers see consecutive numbers.
            uci.SetElement("Nr", lfd.ToString) 'Nummer füllen, wird bei der Anzeige benötigt und finalen Eintragung aktualisiert
            lfd += 1
            al.Add(uci)
        Next
        Return al
    End Function


    ''' <summary>
    ''' Returns only ids and the catalog and group references; no content columns are read. Returns
    ''' Nothing when the item is missing or deleted.
    ''' </summary>
    Public Shared Function SelectItem(CatalogId As Integer, OGroup As Integer, ItemId As Integer, ds As TORTERIODataSource) As Uwm.CatalogItem
        Dim sql As String = "select autoid as id,berid as ber_id,autoid as idn,CatalogID" & vbCrLf
        sql = sql & " from T_UMW_items where BerID=" & BER_CATALOG_ITEM & " and catalogid=" & CatalogId & " and catalogOid=" & OGroup & vbCrLf
        sql = sql & " and autoid=" & ItemId & " and (status is null or status <> 'del')"

        AddArithAbort(sql)
        Dim dt As DataTable = ds.RunQuery(sql)
        For Each r As DataRow In dt.Rows
            Dim uci As New Uwm.CatalogItem
            uci.Id = r("IDN")
            uci.DbId = r("ID")
            uci.CatalogId = CatalogId
            uci.CatalogGroupId = OGroup
            Return uci
        Next
        Return Nothing
    End Function

    ''' <summary>
    ''' Copies an item into a destination catalog and group, optionally deletes the source, then
    ''' moves or copies its documents. RKVId is the base id used for both document ids. A missing
    ''' source item makes Clone throw, and the exception is swallowed, so nothing happens.
    ''' </summary>
    Public Shared Sub TransferItem(SCatalogId As Integer, SCatalogGroupId As Integer, SItemId As Integer, DCatalogId As Integer, DCatalogGroupId As Integer, DeleteSrc As Boolean, RKVId As String, ds As TORTERIODataSource, UserID As Integer)

        Try
            Dim sci As Uwm.CatalogItem
            Dim cid As Uwm.CatalogItem

            sci = SelectItem(SCatalogId, SCatalogGroupId, SItemId, ds)
            cid = CType(sci.Clone(), Uwm.CatalogItem)


            ' The clone's Id becomes a new value from the shared item sortierung sequence; the
            ' destination document id is built from it.
            cid.Id = GetNewIDFromInfo(FMUmweltLayer.BER_CATALOG_ITEM, ds.Connection.CreateCommand)

            ' The item is numbered after the last live item of the destination group.
            cid.SetElement("Nr", CStr(GetNextItemNumber(DCatalogId, DCatalogGroupId, ds)))
            cid.CatalogId = DCatalogId
            cid.CatalogGroupId = DCatalogGroupId
            InsertItem(DCatalogId, DCatalogGroupId, cid, ds)

            'delete source
            If DeleteSrc Then
                DeleteItem(sci, ds, UserID)
            End If

            ' Copy is the inverse of DeleteSrc: documents are re-pointed when the source is
            ' deleted and duplicated when it is kept.
            TransferItemDocuments(GetItemDocRKVId(RKVId, sci), GetItemDocRKVId(RKVId, cid), Not DeleteSrc, ds)

        Catch ex As Exception

        End Try
    End Sub

    ''' <summary>
    ''' Moving only rewrites RKV_ID on this module's item documents in T_DOC_EXT and leaves ixDoc
    ''' untouched. Copying selects every T_DOC_EXT row of the source id, whatever its category. It
    ''' duplicates each ixDoc row with the new RKVID, then the extension row pointing at the new
    ''' document. Errors are swallowed, so a copy can stop partway.
    ''' </summary>
    Public Shared Sub TransferItemDocuments(SrcRKVId As String, DestRKVId As String, Copy As Boolean, ds As TORTERIODataSource)

        Try


            If Copy = False Then
                ds.ExcecuteNonQuery("UPDATE T_DOC_EXT SET RKV_ID='" & SqlText(DestRKVId) & "' WHERE RKV_ID='" & SqlText(SrcRKVId) & "' AND CategoryID=" & DOC_CAT & " AND WID=" & DOC_WID_ITEM)
                Exit Sub
            End If
            'Den gleichen Document noch Mal anlegen
            Dim dt As DataTable
            dt = ds.RunQuery("SELECT * FROM T_DOC_EXT WHERE RKV_ID='" & SqlText(SrcRKVId) & "'")
            For Each rowDE As DataRow In dt.Rows
                Dim sql As String
                sql = "insert into ixDoc ([ObjId],[RKV],[RKVID],[Name],[Label],[Tooltip],[Path],[Ext],[Type],[Words],[Categories],[UId],[ContextId])" & vbCrLf
                sql = sql & "select [ObjId],[RKV],'" & SqlText(DestRKVId) & "',[Name],[Label],[Tooltip],[Path],[Ext],[Type],[Words],[Categories],[UId],[ContextId] from ixDoc where Id=" & rowDE("DocId")
                Dim NewDocId As Integer

                ds.ExcecuteNonQuery(sql)
                ' The new document id is taken as the highest Id in ixDoc after the insert.
                NewDocId = ds.GetValue("SELECT Max(Id) FROM ixDoc")

                sql = "insert into t_doc_ext ([CategoryID],[WID],[RKV_ID],[DocID],[Bezeichnung],[AZ],[Datum_Vertrag],[Datum_Beginn],[Datum_Ende],[Datum_Erinnerung])"
                sql = sql & "select [CategoryID],[WID],'" & SqlText(DestRKVId) & "'," & NewDocId & ",[Bezeichnung],[AZ],[Datum_Vertrag],[Datum_Beginn],[Datum_Ende],[Datum_Erinnerung] from t_doc_ext where DocId=" & rowDE("DocId")
                ds.ExcecuteNonQuery(sql)
            Next

        Catch ex As Exception

        End Try
    End Sub


    Public Shared Function GetItemDocRKVId(BaseRKVId As String, Item As Uwm.CatalogItem) As String
        Return GetItemDocRKVId(BaseRKVId, Item.CatalogId, Item.CatalogGroupId, Item.Id)
    End Function
    ''' <summary>
    ''' Composes the key shared by item documents and reminders, for example base "R1", catalog 5,
    ''' group 12, item 40 → "R1-C5-CG12-ID40". Changing this format separates existing documents and
    ''' dates from their items.
    ''' </summary>
    Public Shared Function GetItemDocRKVId(BaseRKVId As String, CatalogId As Integer, CatalogGroupId As Integer, ItemId As Integer) As String
        Return BaseRKVId & "-C" & CatalogId & "-CG" & CatalogGroupId & "-ID" & ItemId
    End Function

    ''' <summary>
    ''' Returns the distinct non-empty values of an item column for one BerID. The Kriterium and
    ''' UeberpruefungAbgeschlossen field names replace any statement built by the XPath branch. The
    ''' XPath branch alone applies for other field names, and any other combination leaves sql
    ''' empty. FieldName is written into the statement as given, so it must be a column of
    ''' T_UMW_ITEMS.
    ''' </summary>
    Public Shared Function SelectDistinctField(BerId As Integer, XPath As String, DataType As String, FieldName As String, Sorted As Boolean, ds As TORTERIODataSource) As DataTable
        Dim sql As String = ""
        If (XPath = "CatalogItem/UeberpruefungAbgeschlossen") Then
            sql = "select " & FieldName & vbCrLf
            sql = sql & "from T_UMW_ITEMS" & vbCrLf
            sql = sql & "where berid=" & BerId & " and  Len(" & FieldName & ")>0   and (status is null or status <> 'del') " & vbCrLf
            sql = sql & "GROUP BY " & FieldName & " " & " ORDER BY " & FieldName & " " & IIf(Sorted, " ORDER BY " & FieldName, "") & vbCrLf
        End If

        If (FieldName = "Kriterium") Then
            sql = "select distinct kriterium from t_umw_items where berid=" & BerId & " and kriterium is not null and LEN(Kriterium) > 0   and (status is null or status <> 'del')"
        ElseIf (FieldName = "UeberpruefungAbgeschlossen") Then
            sql = "select distinct UeberpruefungAbgeschlossen from t_umw_items where berid=" & BerId & " and ueberpruefungAbgeschlossen is not null   and (status is null or status <> 'del')"
        End If
        AddArithAbort(sql)
        Dim th As DataTable = ds.RunQuery(sql)
        Return th
    End Function


    Public Shared Sub AddDocCategories(ds As TORTERIODataSource)


        ' Registers this module's document category; the two words below use the WIDs that the
        ' document delete and transfer statements filter on.
        FMDocuments.CreateCategory(ds, DOC_CAT, ProvidedName, "MASSNAHME", ProvidedName)

        FMDocuments.CreateWord(ds, DOC_CAT, DOC_WID_ITEM, "Maßnahmen")
        FMDocuments.CreateWord(ds, DOC_CAT, DOC_WID_CAT, "Maßnahmenkatalog")


    End Sub


    ''' <summary>
    ''' Turns a ';'-separated PNR list into a ';'-separated e-mail list. Empty entries are dropped,
    ''' and PNRs without an address are skipped. Worked example: "P1;;P2" with only P2 having an
    ''' address gives that single address with no separator. A Nothing list or any lookup error
    ''' returns "".
    ''' </summary>
    Friend Shared Function MailAdressFromPNRs(PNRs As String, ds As TORTERIODataSource) As String
        Try


            Dim str As String() = PNRs.Split(New Char() {";"c}, StringSplitOptions.RemoveEmptyEntries)
            Dim myMail As String = ""
            For Each s As String In str

                Dim o = ds.GetValue("SELECT EMail from ixUser WHERE PNR='" & SqlText(s) & "'")
                If Not IsDBNull(o) AndAlso o <> String.Empty Then

                    myMail &= o & ";"
                End If
            Next

            Return myMail.TrimEnd(";")
        Catch
        End Try
        Return ""
    End Function

    Public Shared Sub AddArithAbort(ByRef Sql As String)
    End Sub

    ''' <summary>
    ''' Doubles single quotes so that a value can be embedded in an SQL string literal.
    ''' </summary>
    Private Shared Function SqlText(Value As Object) As String
        ' Nothing and DBNull become "", so NULL values are written as empty strings; for example
        ' a'b becomes a''b.
        If Value Is Nothing OrElse IsDBNull(Value) Then
            Return ""
        End If
        Return CStr(Value).Replace("'", "''")
    End Function

    ''' <summary>
    ''' Helper to manage mandatory SQL values as em values and reaction on null entries.
    ''' </summary>
    Public Shared Function FromNullDate(datum As Nullable(Of DateTime)) As String
        ' Returns the eight-digit yyyyMMdd form without time, and "" when no value is set.
        If datum.HasValue Then
            Return datum.Value.ToString("yyyyMMdd")
        End If
        Return ""
    End Function

    ' Alles was NULL ist auf eFeuML 'leer' bringen für Listen
    Public Shared Sub KillNull(ByRef dt As DataTable)
        ' Only String, Int32 and Boolean columns are filled; NULLs in other types, such as Double
        ' or DateTime, stay DBNull. An exception ends the loop at that cell.
        Try
            For Each row As DataRow In dt.Rows
                For Each dc As DataColumn In dt.Columns
                    If IsDBNull(row(dc.ColumnName)) Then
                        Select Case dc.DataType.Name
                            Case GetType(String).Name : row(dc.ColumnName) = ""
                            Case GetType(Integer).Name : row(dc.ColumnName) = 0
                            Case GetType(Boolean).Name : row(dc.ColumnName) = False
                        End Select
                    End If

                Next
            Next


        Catch ex As Exception

        End Try
    End Sub

    Public Shared Function DatuemerPruefen(Erinnerung As Nullable(Of DateTime), Termin As Nullable(Of DateTime)) As Boolean

        ' True when both dates are set or both are empty; Erinnerung set with Termin Nothing gives
        ' False.
        If (Erinnerung.HasValue AndAlso Termin.HasValue) OrElse (Not Erinnerung.HasValue AndAlso Not Termin.HasValue) Then
            Return True
        End If
        Return False
    End Function

    Public Shared Sub InsertLogSQL(ds As TORTERIODataSource, Bereich As String, Subbereich As String, Action As String, msg As String)


        ' Single quotes in action and message are doubled before they reach the history. A failure
        ' is shown through LogHandler instead of being thrown, so the caller continues.
        Try

            Call FMCommon.InsertIntoHistory(ds, Bereich, Subbereich, Action.ToString.Replace("'", "''"), msg.ToString.Replace("'", "''"), PlugInManager.Instance.SecurityProvider.CurrentUser.ID)
        Catch ex As Exception
            LogHandler.ShowError(GetType(FMUmweltLayer), "Fehler beim Einfügen eines SQL-Log Statements " & ex.Message, ex)
        End Try

    End Sub

End Class
