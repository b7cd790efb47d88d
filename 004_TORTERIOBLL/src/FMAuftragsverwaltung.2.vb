' Builds the SQL text that lists or counts orders (ATV_Auftrag) together with status, effort,
' area, assigned element, document count and origin, and afterwards fills display columns on the
' returned rows. GetAuftraegeBuildSQL_NewZuwTable filters through an id subquery over assignment
' rows, while GetAuftraegeBuildSQL_NewZuwTable__OLD applies the same filters directly to the outer
' order row. Both return plain text that refers to @bereichid, which the executing command must
' supply whenever bereichId is not 0. ExtendATVTableColumns adds the target columns that
' FormatAuftragRow writes, so it has to run on a table before rows are formatted.
Imports System.Data.SqlClient
Imports System.Globalization

Partial Public Class FMAuftragsverwaltung
    ''' <summary>
    ''' Composes the query in three parts: select list, joins, and a where clause whose real
    ''' filtering sits in an "auftrag.id in (...)" subquery. The joins in the outer part only add
    ''' display data and never remove orders, because all of them are left joins.
    ''' </summary>
    Private Shared Function GetAuftraegeBuildSQL_NewZuwTable(ds As TORTERIO.XMLStructure.TORTERIODataSource, countForStartPage As Boolean, tMTColumnsExists As Boolean, getSortDate As Boolean,
                                                includeSubAuftraege As Boolean, getPositions As Boolean, ParentIDs As String, bereichId As Integer, AssignIDType As String, AssignID As String, SQLFilter As String, SelectAll As Boolean, selectReservierte As Boolean) As String

        Dim result As String = "SELECT" & vbCrLf

        If countForStartPage Then
            ' Distinct is needed because the left joins to Aufwand, assignments and tickets can
            ' return one order several times. For example, an order with two Aufwand rows would
            ' otherwise count as 2.
            result &= "count(distinct auftrag.id)" & vbCrLf
        Else
            ' @topexpression is written into the text as a literal token and is not resolved here.
            result &= "@topexpression auftrag.* " & vbCrLf
            result &= ",Auftragsnummer_Jahr as Jahr, Auftragsnummer_NUMMER as Nummer,'Rechnungszuweisung' as Rechnungszuweisung" & vbCrLf
            result &= ",stat.StatusText,stat.ClosedState,stat.PrintedState" & vbCrLf
            result &= ",aufwand.Typ,aufwand.Wert,aufwand.EinheitID,aufwand.Tarif,aufwand.Kosten,aufwand.WertVorgabe" & vbCrLf
            result &= ",be.Name as BereichName" & vbCrLf
            result &= ",SubOrders.HasSubOrders" & vbCrLf
            result &= ",agtel.AuftraggeberTel" & vbCrLf
            result &= ",convert(bit,case when ISNULL(auftrag.ParentID,-1) <> -1 AND auftrag.IsPos = 0 then 1 else 0 end) as IsSubAuftrag " & vbCrLf
            result &= ",p.HID as [_AssignedHID]" & vbCrLf
            result &= ",case when auftrag.IsSammelAuftrag = 1 then t.NAME else TORTERIO_DOX.GetFullElementName2Line(p.HID,' - ',0) end as AnlageFullName" & vbCrLf
            result &= ",p.NAME as AnlageName, p.SERIALNR2 as AnlageNummer"
            ' ErstelltAus takes the first name found, in order: the appspace of the order's
            ' ticket, then the appspace of the assigned element's root, and otherwise the literal
            ' 'manuell'.
            result &= ",ISNULL(doccnt.Anzahl,0) as DocCount" & vbCrLf & vbTab & vbTab & vbTab & vbTab & vbTab & vbTab & ",coalesce(appspTicket.NAME,appspPidx.NAME,'manuell') ErstelltAus" & vbCrLf
            If tMTColumnsExists Then
                ' The def and itype aliases used here are joined only under the same flag further
                ' down, so the column and those joins have to be switched together. For example,
                ' INTERVALL 3 with INTERVALLNAME 'Monate' yields '3xMonate'.
                result &= ",convert(nvarchar,def.INTERVALL) + 'x' + itype.INTERVALLNAME as [MT_Wartungsintervall]" & vbCrLf
            End If

            If getSortDate Then
                ' Picks the first date that is not null, in the order Erledigungsdatum,
                ' Wiedervorlagedatum, Endedatum, Beginndatum. An order with only Beginndatum and
                ' Endedatum set sorts by Endedatum.
                result &= ",(ISNULL(erledigungsdatum,ISNULL(Wiedervorlagedatum,isnull(Endedatum,Beginndatum)))) as SortDate" & vbCrLf

            End If

            ' The project assignment row is joined only to read its integer value. A missing
            ' project assignment gives NULL here and does not drop the order.
            result &= ",zuwProj.ASSIGN_VALUE_INT as [_AssignedProjectID]" & vbCrLf


            ' An empty result means no GroupValue column is emitted. Any other value is used as
            ' the name of a dbo function that is called with the order's area and id.
            Dim groupcolumn = GetBereichAssignedKeyType(ds, "GetAuftraegeGroupColumnFunctionName", bereichId)
            If groupcolumn <> String.Empty Then
                ' groupcolumn ist normal eine Spalte vom auftrag, kann aber auch ein function sein
                ' bei der GetAuftraege Prozedur wird nicht mehr MapKategory aufgerufen sondern ein Wert nach GetDbValue weitergegeben
                ' Deshalb Wert in der Prozedur statt einer Column
                result &= ",dbo." + groupcolumn + "(auftrag.bereich, auftrag.id) as GroupValue" & vbCrLf
            End If
            ' Compares the integer through its string form, so the SubMaengel column is added only
            ' when bereichId equals 11001.
            If bereichId.ToString = "11001" Then

                ' Maengel koennen eine oder mehrere zugehoerige Folgeauftraege haben.
                ' Diese werden per ParentID zugewiesen
                ' In der ATV_Auftrag-Tabelle wird bei Maengeln die von ElWoPlan erstellt werden die ID des Folgeauftrags bei der Spalte Schlagwoerter abgespeichert
                ' Der Status der Folgeauftraege gibt Aufschluss ob diese abgeschlossen sind
                ' In der Spalte SubMaengel wird kontrolliert ob alle Folgeauftraege einen Abgeschlossenen Status besitzen
                result &= ", " & "(select concat( count(case when massnahmenstatus.ClosedState = 1 then 1 end), ' / ', count(*))" & vbCrLf
                result &= "From ATV_Auftrag massnahmen" & vbCrLf
                result &= "left join ATV_Auftrag folgeauftrag on massnahmen.Schlagwoerter = folgeauftrag.ID" & vbCrLf
                result &= "left join atv_status massnahmenstatus on folgeauftrag.statusnum = massnahmenstatus.StatusNum" & vbCrLf
                result &= "where massnahmen.ParentID = auftrag.ID and massnahmen.AnwaltNOE = 'Massnahmen') as SubMaengel" & vbCrLf
            End If
            ' lig comes from the Standort join near the end of the from-clause and is joined for
            ' every order, not only for area 11001.
            result &= ",lig.Objekttyp" & vbCrLf


        End If


        ' The from-clause is shared by the count query and the list query, so any join added here
        ' affects both.
        result &= "from ATV_auftrag as auftrag" & vbCrLf
        result &= "LEFT JOIN ATV_Aufwand AS aufwand ON auftrag.ID=aufwand.AuftragID" & vbCrLf
        result &= "LEFT JOIN ATV_Status as stat on stat.StatusNum=auftrag.StatusNum" & vbCrLf
        result &= "left join ATV_Bereich as be on be.ID = auftrag.Bereich" & vbCrLf

        result &= vbCrLf
        result &= "LEFT JOIN (" & vbCrLf
        result &= vbTab & vbTab & "select ParentID,CONVERT(bit,1) as HasSubOrders from ATV_Auftrag " & vbCrLf
        ' Grouping by ParentID leaves one row per parent, which keeps this join from multiplying
        ' orders. HasSubOrders is NULL rather than 0 for orders without non-position children. The
        ' area filter appears only when bereichId is not 0.
        result &= vbTab & vbTab & "where Not ParentID Is null And IsPos = 0 " & If(bereichId = 0, "", "and Bereich = @bereichid") & vbCrLf
        result &= vbTab & vbTab & "group by ParentID" & vbCrLf
        result &= ") as SubOrders on auftrag.id = suborders.parentid" & vbCrLf
        result &= vbCrLf
        result &= "LEFT JOIN" & vbCrLf
        result &= "(" & vbCrLf
        result &= "select id as telvz_pnr,max(HauptNrBez + ' ' + Klappe) as AuftraggeberTel from T_telvz_vwMitarbeiterErw" & vbCrLf
        result &= "group by id" & vbCrLf
        ' Auftraggeber is compared after removing semicolons and surrounding spaces. Max() reduces
        ' several directory entries for the same id to one phone text, so this join adds at most
        ' one row per order.
        result &= ") as agtel on rtrim(ltrim(replace(auftrag.Auftraggeber,';',''))) = agtel.telvz_pnr" & vbCrLf

        result &= vbCrLf
        result &= "left join (" & vbCrLf
        ' Derived table of assignments of type MTID, each joined to its maintenance instance. It
        ' supplies the PIDX_UID and the ASSIGN_UID used by the maintenance joins further down.
        result &= "       select zuw.AuftragID,zuw.pidx_UID,zuw.RKV_ID, ins.id,ins.ASSIGN_UID" & vbCrLf

        result &= vbTab & vbTab & vbTab & vbTab & "from ATV_Auftrag_Zuw_Typed zuw" & vbCrLf
        result &= "       left join TORTERIO_DOX.OT_MT_INSTANCES ins on zuw.[ASSIGN_VALUE_INT]=ins.ID" & vbCrLf
        result &= "       where (zuw.[ASSIGN_TYPE] = 'MTID' )" & vbCrLf
        result &= ") as zuw on auftrag.ID = zuw.AuftragID" & vbCrLf
        result &= vbCrLf

        ' Untyped assignments (ASSIGN_TYPE null) act as a fallback. The next PIDX join prefers the
        ' MTID assignment's PIDX_UID and uses this one only when that is null.
        result &= "left join ATV_Auftrag_Zuw_Typed zuwOK on auftrag.ID = zuwOK.AuftragID and zuwOK.[ASSIGN_TYPE] is null" & vbCrLf
        result &= String.Format("left join ATV_Auftrag_Zuw_Typed zuwProj on auftrag.ID = zuwProj.AuftragID and zuwProj.[ASSIGN_TYPE] = '{0}'", "Projekt") & vbCrLf
        result &= "left join torterio_dox.PIDX as p on isnull(zuw.PIDX_UID,zuwOK.PIDX_UID) = p.UID" & vbCrLf
        result &= "--left join torterio_dox.PIDX as p on zuw.PIDX_UID = p.UID" & vbCrLf
        ' appspPidx maps each root element (INTEND=0) to an appspace through SEC_ASSIGN rows with
        ' xid 10, falling back to xid 7. It is matched to the root part of p.HID returned by
        ' GetHIDPart. The sett table holds at most one settings row, so appspTicket resolves only
        ' when the ticket's TYPE_UID matches that row.
        result &= "left join TORTERIO_dox.TYPES as t on p.TYPE_UID = t.TYPE_UID" & vbCrLf &
            vbTab & vbTab & vbTab & vbTab & vbTab & "left join (" & vbCrLf &
            vbTab & vbTab & vbTab & vbTab & vbTab & vbTab & vbTab & vbTab & "select proot.hid,app.NAME from torterio_dox.pidx proot" & vbCrLf &
            vbTab & vbTab & vbTab & vbTab & vbTab & vbTab & vbTab & vbTab & "left join torterio_dox.SEC_ASSIGN secRootItem on secRootItem.xid=10 and proot.UID=secRootItem.id1" & vbCrLf &
            vbTab & vbTab & vbTab & vbTab & vbTab & vbTab & vbTab & vbTab & "left join torterio_dox.SEC_ASSIGN secRootTempl on secRootTempl.xid=7 and proot.UID=secRootTempl.id1" & vbCrLf &
            vbTab & vbTab & vbTab & vbTab & vbTab & vbTab & vbTab & vbTab & "left join torterio_dox.APPSPACES app on app.APPSPACE_UID = isnull(secRootItem.id2,secRootTempl.id2)" & vbCrLf &
            vbTab & vbTab & vbTab & vbTab & vbTab & vbTab & vbTab & vbTab & "where proot.INTEND=0" & vbCrLf &
            vbTab & vbTab & vbTab & vbTab & vbTab & vbTab & vbTab & vbTab & ") appspPidx on torterio_dox.GetHIDPart(p.hid,0,0) = appspPidx.HID" & vbCrLf &
            vbTab & vbTab & vbTab & vbTab & vbTab & "left join TORTERIO_DOX.ot_tickets ticket on ticket.AT_ID = auftrag.ID" & vbCrLf &
            vbTab & vbTab & vbTab & vbTab & vbTab & "left join" & vbCrLf &
            vbTab & vbTab & vbTab & vbTab & vbTab & "(select top 1 APPSPACE_UID,type_uid from TORTERIO_DOX.SETTINGS where [NAME] in ('Ticket_Web_Mask','APPSPACE_VBHTML')  " & vbCrLf &
            vbTab & vbTab & vbTab & vbTab & vbTab & ")  sett on sett.TYPE_UID = ticket.TYPE_UID" & vbCrLf &
            vbTab & vbTab & vbTab & vbTab & vbTab & "left join TORTERIO_DOX.APPSPACES appspTicket on appspTicket.APPSPACE_UID = sett.APPSPACE_UID " & vbCrLf

        result &= vbCrLf
        result &= "left join (" & vbCrLf
        ' Counts documents per order from two sources merged with union all, so a document found
        ' by both routes is counted twice. For example, 2 category-2001 documents matched by
        ' Auftragsnummer plus 1 WID 3 document matched by the order id give DocCount 3. Orders
        ' with none get 0 through ISNULL in the select list.
        result &= "select ID,count(id) Anzahl from" & vbCrLf
        result &= "(" & vbCrLf
        result &= "select atv.id from ATV_Auftrag atv" & vbCrLf
        result &= "inner join T_DOC_EXT doc on doc.CategoryID=2001 and atv.Auftragsnummer = doc.RKV_ID" & vbCrLf
        result &= If(bereichId = 0, "", "where atv.Bereich = @bereichid") & vbCrLf
        result &= "union all" & vbCrLf
        result &= "select atv.id from ATV_Auftrag atv" & vbCrLf

        ' RKV_ID is compared as text here, so the order id is converted to nvarchar(10) before the
        ' comparison.
        result &= "inner join T_DOC_EXT docpos on docpos.CategoryID = 2001 and docpos.WID = 3 and convert(nvarchar(10),atv.ID) = docpos.RKV_ID" & vbCrLf
        result &= If(bereichId = 0, "", "where atv.Bereich = @bereichid") & vbCrLf

        result &= ") as xx" & vbCrLf
        result &= "group by id" & vbCrLf
        result &= ") doccnt on auftrag.id = doccnt.id" & vbCrLf

        result &= vbCrLf

        If tMTColumnsExists Then
            ' Depends on the zuw derived table for ASSIGN_UID, so orders without an MTID
            ' assignment get NULL interval columns.
            result &= "Left Join TORTERIO_DOX.OT_MT_ASSIGN As ins_asg On zuw.ASSIGN_UID = ins_asg.ASSIGN_UID" & vbCrLf
            result &= "Left Join TORTERIO_DOX.OT_MT_DEFINITIONS def on ins_asg.DEF_UID = def.DEF_UID" & vbCrLf
            result &= "Left Join TORTERIO_DOX.OT_MT_INTERVALLTYPES itype On def.INTERVALL_TYPE_ID = itype.ID" & vbCrLf
        End If
        ' Matches only the first six characters of Standort against liegid.
        result &= "Left Join T_LIEGENSCHAFT As lig On left(auftrag.Standort,6) = lig.liegid" & vbCrLf
        ' The always-true condition lets every following condition start with AND, whichever of
        ' them are present.
        result &= "where 1=1" & vbCrLf

        ' The value is compared against a column of the outer p alias, whose name is wrapped by
        ' QuoteColumnName. Single quotes are doubled, so A'B becomes 'A''B'. With SelectAll the
        ' value becomes a prefix match, so 'A1' also matches 'A123'.
        If AssignIDType <> String.Empty AndAlso AssignID <> String.Empty Then
            If SelectAll Then
                result &= "And p." & QuoteColumnName(AssignIDType) & " Like '" & AssignID.Replace("'", "''") & "%'" & vbCrLf
            Else
                result &= "AND p." & QuoteColumnName(AssignIDType) & "='" & AssignID.Replace("'", "''") & "'" & vbCrLf
            End If
        End If

        ' Every selection rule is applied in this subquery on asub, so the outer joins never
        ' decide which orders appear. In here zuwOK is joined without an ASSIGN_TYPE condition, so
        ' p can match the element of any assignment of the order.
        result &= " and auftrag.id in (" & vbCrLf
        result &= "select asub.id from atv_auftrag asub" & vbCrLf
        result &= "left join ATV_Bereich be on asub.Bereich = be.ID" & vbCrLf
        result &= "left Join ATV_Auftrag_Zuw_Typed zuwOK on asub.ID = zuwOK.AuftragID" & vbCrLf
        result &= "Left Join torterio_dox.PIDX as p on zuwOK.PIDX_UID = p.UID" & vbCrLf
        result &= "where 1=1 " & vbCrLf

        If AssignIDType <> String.Empty AndAlso AssignID <> String.Empty Then
            If SelectAll Then
                result &= "And p." & QuoteColumnName(AssignIDType) & " Like '" & AssignID.Replace("'", "''") & "%'" & vbCrLf
            Else
                result &= "AND p." & QuoteColumnName(AssignIDType) & "='" & AssignID.Replace("'", "''") & "'" & vbCrLf
            End If
        End If

        If Not includeSubAuftraege OrElse getPositions Then
            ' The parent restriction is added when sub-orders are excluded or when positions are
            ' requested. A ParentIDs value of "0" or empty limits the result to top-level orders,
            ' and any other value becomes an IN list through ToIdList.
            result &= If(ParentIDs <> "0" AndAlso ParentIDs <> String.Empty, "AND asub.ParentID IN (" & ToIdList(ParentIDs) & ")", "AND asub.ParentID is NULL") & vbCrLf
        End If
        ' Chooses orders (IsPos = 0) or positions (IsPos <> 0). Combined with the parent rule
        ' above, requesting positions with ParentIDs "0" returns only positions without a parent.
        result &= "AND asub.IsPos" & If(getPositions, "<>", "=") & "0" & vbCrLf
        If bereichId > 0 Then result &= "AND asub.Bereich = @bereichid" & vbCrLf
        ' Status 700 is always excluded. Status 999 is excluded unless selectReservierte is set.
        result &= " AND asub.StatusNum <> 700 " & If(selectReservierte, "", " AND asub.StatusNum <> 999 ") & vbCrLf

        If SQLFilter <> String.Empty Then
            ' The lowercase check finds "auftrag.statusnum" in any casing, and such a filter is
            ' left unchanged and stays tied to the outer order. Otherwise the case-sensitive
            ' Replace qualifies every "StatusNum", so "StatusNum = 100" becomes "asub.StatusNum =
            ' 100". BereichName is mapped to the be alias joined in this subquery.
            SQLFilter = If(SQLFilter.ToLower.Contains("auftrag.statusnum"), SQLFilter, SQLFilter.Replace("StatusNum", "asub.StatusNum"))
            result &= " AND (" & SQLFilter.Replace("BereichName", "be.Name") & ")" & vbCrLf
        End If

        ' Closes the IN subquery that was opened after the AssignID filter.
        result &= ")"
        Return result
    End Function

    ''' <summary>
    ''' Produces the same select and join structure without the ds lookup, the group column, the
    ''' origin column and the Standort join. All filters are placed on the outer auftrag and p
    ''' aliases instead of an id subquery.
    ''' </summary>
    Private Shared Function GetAuftraegeBuildSQL_NewZuwTable__OLD(countForStartPage As Boolean, tMTColumnsExists As Boolean, getSortDate As Boolean,
                                                includeSubAuftraege As Boolean, getPositions As Boolean, ParentIDs As String, bereichId As Integer, AssignIDType As String, AssignID As String, SQLFilter As String, SelectAll As Boolean, selectReservierte As Boolean) As String

        Dim result As String = "SELECT" & vbCrLf

        If countForStartPage Then
            ' Counts joined rows rather than distinct ids, so an order repeated by a one-to-many
            ' join, such as several Aufwand rows, adds to the count once per row.
            result &= "count(auftrag.id)" & vbCrLf
        Else
            result &= "auftrag.* " & vbCrLf
            result &= ",Auftragsnummer_Jahr as Jahr, Auftragsnummer_NUMMER as Nummer,'Rechnungszuweisung' as Rechnungszuweisung" & vbCrLf
            result &= ",stat.StatusText,stat.ClosedState,stat.PrintedState" & vbCrLf
            result &= ",aufwand.Typ,aufwand.Wert,aufwand.EinheitID,aufwand.Tarif,aufwand.Kosten,aufwand.WertVorgabe" & vbCrLf
            result &= ",be.Name as BereichName" & vbCrLf
            result &= ",SubOrders.HasSubOrders" & vbCrLf
            result &= ",agtel.AuftraggeberTel" & vbCrLf
            result &= ",convert(bit,case when ISNULL(auftrag.ParentID,-1) <> -1 AND auftrag.IsPos = 0 then 1 else 0 end) as IsSubAuftrag " & vbCrLf
            result &= ",p.HID as [_AssignedHID]" & vbCrLf
            result &= ",case when auftrag.IsSammelAuftrag = 1 then t.NAME else TORTERIO_DOX.GetFullElementName2Line(p.HID,' - ',0) end as AnlageFullName" & vbCrLf
            result &= ",ISNULL(doccnt.Anzahl,0) as DocCount" & vbCrLf

            If tMTColumnsExists Then
                result &= ",convert(nvarchar,def.INTERVALL) + 'x' + itype.INTERVALLNAME as [MT_Wartungsintervall]" & vbCrLf
            End If

            If getSortDate Then
                ' Falls back from Wiedervorlagedatum to Endedatum to Beginndatum and does not
                ' consider Erledigungsdatum.
                result &= ",(case when auftrag.Wiedervorlagedatum is null then" & vbCrLf
                result &= "case when auftrag.Endedatum is null then auftrag.Beginndatum" & vbCrLf
                result &= "else auftrag.Endedatum" & vbCrLf
                result &= "end" & vbCrLf
                result &= "else" & vbCrLf
                result &= "auftrag.Wiedervorlagedatum" & vbCrLf
                result &= "end) as SortDate" & vbCrLf
            End If
        End If


        result &= "from ATV_auftrag as auftrag" & vbCrLf
        result &= "LEFT JOIN ATV_Aufwand AS aufwand ON auftrag.ID=aufwand.AuftragID" & vbCrLf
        result &= "LEFT JOIN ATV_Status as stat on stat.StatusNum=auftrag.StatusNum" & vbCrLf
        result &= "left join ATV_Bereich as be on be.ID = auftrag.Bereich" & vbCrLf

        result &= vbCrLf
        result &= "LEFT JOIN (" & vbCrLf
        result &= vbTab & vbTab & "select ParentID,CONVERT(bit,1) as HasSubOrders from ATV_Auftrag " & vbCrLf
        result &= vbTab & vbTab & "where Not ParentID Is null And IsPos = 0 " & If(bereichId = 0, "", "and Bereich = @bereichid") & vbCrLf
        result &= vbTab & vbTab & "group by ParentID" & vbCrLf
        result &= ") as SubOrders on auftrag.id = suborders.parentid" & vbCrLf
        result &= vbCrLf
        result &= "LEFT JOIN" & vbCrLf
        result &= "(" & vbCrLf
        result &= "select id as telvz_pnr,max(HauptNrBez + ' ' + Klappe) as AuftraggeberTel from T_telvz_vwMitarbeiterErw" & vbCrLf
        result &= "group by id" & vbCrLf
        result &= ") as agtel on rtrim(ltrim(replace(auftrag.Auftraggeber,';',''))) = agtel.telvz_pnr" & vbCrLf

        result &= vbCrLf
        result &= "left join (" & vbCrLf
        result &= "       select zuw.AuftragID,zuw.pidx_UID,zuw.RKV_ID, ins.id,ins.ASSIGN_UID" & vbCrLf

        result &= vbTab & vbTab & vbTab & vbTab & "from ATV_Auftrag_Zuw_Typed zuw" & vbCrLf
        result &= "       left join TORTERIO_DOX.OT_MT_INSTANCES ins on zuw.[ASSIGN_VALUE_INT]=ins.ID" & vbCrLf
        ' Here the zuw derived table also accepts untyped assignments, so an order with both an
        ' MTID and an untyped assignment can appear once per assignment row.
        result &= "       where (zuw.[ASSIGN_TYPE] = 'MTID' OR zuw.[ASSIGN_TYPE] IS NULL)" & vbCrLf
        result &= ") as zuw on auftrag.ID = zuw.AuftragID" & vbCrLf
        result &= vbCrLf

        result &= "left join ATV_Auftrag_Zuw_Typed zuwOK on auftrag.ID = zuwOK.AuftragID and zuwOK.[ASSIGN_TYPE] is null" & vbCrLf
        result &= "left join torterio_dox.PIDX as p on isnull(zuw.PIDX_UID,zuwOK.PIDX_UID) = p.UID" & vbCrLf
        result &= "--left join torterio_dox.PIDX as p on zuw.PIDX_UID = p.UID" & vbCrLf
        result &= "left join TORTERIO_dox.TYPES as t on p.TYPE_UID = t.TYPE_UID" & vbCrLf

        result &= vbCrLf
        result &= "left join (" & vbCrLf
        ' Counts documents of every category linked only by Auftragsnummer, one count per order
        ' id.
        result &= vbTab & "select atv.id,count(atv.id) Anzahl from ATV_Auftrag atv" & vbCrLf
        result &= vbTab & "inner join T_DOC_EXT doc on atv.Auftragsnummer = doc.RKV_ID" & vbCrLf
        result &= If(bereichId = 0, "", "where Bereich = @bereichid") & vbCrLf
        result &= vbTab & "group by atv.id" & vbCrLf
        result &= ") doccnt on auftrag.id = doccnt.id" & vbCrLf

        result &= vbCrLf

        If tMTColumnsExists Then
            result &= "Left Join TORTERIO_DOX.OT_MT_ASSIGN As ins_asg On zuw.ASSIGN_UID = ins_asg.ASSIGN_UID" & vbCrLf
            result &= "Left Join TORTERIO_DOX.OT_MT_DEFINITIONS def on ins_asg.DEF_UID = def.DEF_UID" & vbCrLf
            result &= "Left Join TORTERIO_DOX.OT_MT_INTERVALLTYPES itype On def.INTERVALL_TYPE_ID = itype.ID" & vbCrLf
        End If
        result &= "where 1=1" & vbCrLf
        ' Same parent rule as in the subquery version, applied directly to the outer order.
        If Not includeSubAuftraege OrElse getPositions Then
            result &= If(ParentIDs <> "0" AndAlso ParentIDs <> String.Empty, "AND auftrag.ParentID IN (" & ToIdList(ParentIDs) & ")", "AND auftrag.ParentID is NULL") & vbCrLf
        End If
        result &= "AND auftrag.IsPos" & If(getPositions, "<>", "=") & "0" & vbCrLf
        If bereichId > 0 Then result &= "AND auftrag.Bereich = @bereichid" & vbCrLf
        result &= " AND auftrag.StatusNum <> 700 " & If(selectReservierte, "", " AND auftrag.StatusNum <> 999 ") & vbCrLf
        ' Because p comes from the outer joins here, this filter removes the orders whose resolved
        ' element does not match, since a NULL p column fails the comparison.
        If AssignIDType <> String.Empty AndAlso AssignID <> String.Empty Then
            If SelectAll Then
                result &= "And p." & QuoteColumnName(AssignIDType) & " Like '" & AssignID.Replace("'", "''") & "%'" & vbCrLf
            Else
                result &= "AND p." & QuoteColumnName(AssignIDType) & "='" & AssignID.Replace("'", "''") & "'" & vbCrLf
            End If
        End If

        If SQLFilter <> String.Empty Then
            SQLFilter = If(SQLFilter.ToLower.Contains("auftrag.statusnum"), SQLFilter, SQLFilter.Replace("StatusNum", "auftrag.StatusNum"))
            ' Same StatusNum and BereichName rewriting as above, mapped to the outer aliases.
            result &= " AND (" & SQLFilter.Replace("BereichName", "be.Name") & ")"
        End If
        Return result
    End Function

    ''' <summary>
    ''' Adds only the missing columns, so calling it again on the same table changes nothing.
    ''' FormatAuftragRow writes to every column added here, and writing to a column that does not
    ''' exist would throw.
    ''' </summary>
    Private Shared Sub ExtendATVTableColumns(ByVal dt As DataTable)
        If Not dt.Columns.Contains("BeginndatumX14") Then dt.Columns.Add("BeginndatumX14", GetType(String))
        If Not dt.Columns.Contains("EndedatumX14") Then dt.Columns.Add("EndedatumX14", GetType(String))
        If Not dt.Columns.Contains("ErledigungsdatumX14") Then dt.Columns.Add("ErledigungsdatumX14", GetType(String))
        If Not dt.Columns.Contains("AUFTRAGGEBER_NAMES") Then dt.Columns.Add("AUFTRAGGEBER_NAMES", GetType(String))
        If Not dt.Columns.Contains("BEARBEITER_NAMES") Then dt.Columns.Add("BEARBEITER_NAMES", GetType(String))
        If Not dt.Columns.Contains("AUSFUEHRENDE_NAMES") Then dt.Columns.Add("AUSFUEHRENDE_NAMES", GetType(String))
        If Not dt.Columns.Contains("STANDORT_NAME") Then dt.Columns.Add("STANDORT_NAME", GetType(String))
        If Not dt.Columns.Contains("AUFTRAGGEBER_SUBPNR") Then dt.Columns.Add("AUFTRAGGEBER_SUBPNR", GetType(String))
        If Not dt.Columns.Contains("BEARBEITER_SUBPNR") Then dt.Columns.Add("BEARBEITER_SUBPNR", GetType(String))
        If Not dt.Columns.Contains("AUSFUEHRENDE_SUBPNR") Then dt.Columns.Add("AUSFUEHRENDE_SUBPNR", GetType(String))
        If Not dt.Columns.Contains("AUFTRAGGEBER_VIRTRESPNR") Then dt.Columns.Add("AUFTRAGGEBER_VIRTRESPNR", GetType(String))
        If Not dt.Columns.Contains("BEARBEITER_VIRTRESPNR") Then dt.Columns.Add("BEARBEITER_VIRTRESPNR", GetType(String))
        If Not dt.Columns.Contains("AUSFUEHRENDE_VIRTRESPNR") Then dt.Columns.Add("AUSFUEHRENDE_VIRTRESPNR", GetType(String))
        If Not dt.Columns.Contains("STATUS_DELAY_TEXT") Then dt.Columns.Add("STATUS_DELAY_TEXT", GetType(String))
        If Not dt.Columns.Contains("STATUS_DELAY_COLOR") Then dt.Columns.Add("STATUS_DELAY_COLOR", GetType(String))
        If Not dt.Columns.Contains("kategorietext") Then dt.Columns.Add("kategorietext", GetType(String))
        If Not dt.Columns.Contains("OKategorieText") Then dt.Columns.Add("OKategorieText", GetType(String))

        ' MaxVergabeNum is declared as String, so FormatAuftragRow's Double is stored in the
        ' column as text.
        If Not dt.Columns.Contains("MaxVergabeNum") Then dt.Columns.Add("MaxVergabeNum", GetType(String))
    End Sub

    ''' <summary>
    ''' Replaces each missing converter with a new one that uses ds, then formats every row in
    ''' place. The columns from ExtendATVTableColumns must already exist on dt.
    ''' </summary>
    Public Shared Sub FormatAuftragTable(ByVal dt As DataTable, ByVal pnrConverter As PNRNameConverter, ByVal standortConverter As RaumIDToStandortConverter, ByVal katConverter As KategorieConverter, ByVal ds As XMLStructure.TORTERIODataSource)
        If pnrConverter Is Nothing Then
            pnrConverter = New PNRNameConverter
            If pnrConverter.Ds Is Nothing Then pnrConverter.Ds = ds
        End If

        If standortConverter Is Nothing Then
            standortConverter = New RaumIDToStandortConverter
            If standortConverter.Ds Is Nothing Then standortConverter.Ds = ds
        End If

        If katConverter Is Nothing Then
            katConverter = New KategorieConverter
            If katConverter.Ds Is Nothing Then katConverter.Ds = ds
        End If

        For Each dr As DataRow In dt.Rows
            FormatAuftragRow(dr, pnrConverter, standortConverter, katConverter)
        Next
    End Sub

    ''' <summary>
    ''' Each target column is set only when its source is not DBNull. Otherwise the target keeps its
    ''' previous value, which is DBNull for freshly added columns. The PNR and location converters
    ''' get the text form with no target type or culture, while the category converter is asked for
    ''' a String in the current culture.
    ''' </summary>
    Public Shared Sub FormatAuftragRow(ByVal dr As DataRow, ByVal pnrConverter As PNRNameConverter, ByVal standortConverter As RaumIDToStandortConverter, ByVal katConverter As KategorieConverter)
        If Not IsDBNull(dr("Beginndatum")) Then dr("BeginndatumX14") = FMCommon.ToX14Date(CDate(dr("Beginndatum")))
        If Not IsDBNull(dr("Endedatum")) Then dr("EndedatumX14") = FMCommon.ToX14Date(CDate(dr("Endedatum")))
        If Not IsDBNull(dr("Erledigungsdatum")) Then dr("ErledigungsdatumX14") = FMCommon.ToX14Date(CDate(dr("Erledigungsdatum")))
        If Not IsDBNull(dr("AUFTRAGGEBER")) Then dr("AUFTRAGGEBER_NAMES") = pnrConverter.Convert(dr("AUFTRAGGEBER").ToString, Nothing, Nothing, Nothing)
        If Not IsDBNull(dr("BEARBEITER")) Then dr("BEARBEITER_NAMES") = pnrConverter.Convert(dr("BEARBEITER").ToString, Nothing, Nothing, Nothing)
        If Not IsDBNull(dr("AUSFUEHRENDE")) Then dr("AUSFUEHRENDE_NAMES") = pnrConverter.Convert(dr("AUSFUEHRENDE").ToString, Nothing, Nothing, Nothing)
        If Not IsDBNull(dr("Standort")) Then dr("STANDORT_NAME") = standortConverter.Convert(dr("Standort").ToString, Nothing, Nothing, Nothing)
        If Not IsDBNull(dr("kategorie")) Then dr("kategorietext") = katConverter.Convert(dr("kategorie"), GetType(String), Nothing, CultureInfo.CurrentCulture)
        If Not IsDBNull(dr("OKategorie")) Then dr("OKategorieText") = katConverter.Convert(dr("OKategorie"), GetType(String), Nothing, CultureInfo.CurrentCulture)
        ' MaxVergabe is parsed with de-AT rules, where the comma is the decimal separator, so
        ' "1234,5" becomes 1234.5. When TryParse fails, tmpDbl is set to 0, so unparsable text
        ' stores 0 rather than leaving the column empty.
        If Not IsDBNull(dr("MaxVergabe")) Then
            Dim tmpDbl As Double = 0D
            Dim txt As String = dr("MaxVergabe").ToString
            Dim cm = txt.LastIndexOf(",")
            Double.TryParse(dr("MaxVergabe").ToString, NumberStyles.AllowDecimalPoint Or NumberStyles.AllowThousands, CultureInfo.CreateSpecificCulture("de-AT"), tmpDbl)
            dr("MaxVergabeNum") = tmpDbl
        End If
    End Sub

    ''' <summary>
    ''' Wraps the name in brackets and doubles any closing bracket, so "a]b" becomes "[a]]b]". This
    ''' keeps the name a single identifier in the generated text.
    ''' </summary>
    Private Shared Function QuoteColumnName(name As String) As String
        Return "[" & name.Replace("]", "]]") & "]"
    End Function

    ''' <summary>
    ''' Select() with no arguments returns every row of the table as an array, which is passed on to
    ''' the overload that takes rows.
    ''' </summary>
    Private Shared Sub ApplyEscalationLevel(ds As XMLStructure.TORTERIODataSource, auftraege As DataTable)
        ApplyEscalationLevel(ds, auftraege.Select)

    End Sub

End Class
