''' <summary>
''' Static data access for a hierarchy of lookup tables, all run against a TORTERIODataSource.
''' LDB_TASTAAT sits at the top, followed by LDB_TABDL, LDB_TABEZ, LDB_TAGEM, LDB_TBLKG, LDB_TBLGB
''' and LDB_TBLEZ, with the parcel tables LDB_TBLGrundstueck and LDB_TBLBenuetzAbschn keyed by KGNR,
''' GSTNR and EZNR. Reads build SQL text, pass every string value through SqlText and run it with
''' RunQuery or GetValue, and several list queries then trim string cells with TrimTable. Inserts
''' and updates go through InsertUpateManager, where data parameters are the columns written and
''' where parameters pick the rows; deletes are raw statements sent to ExcecuteNonQuery. Most Insert
''' functions first count existing keys and, on a duplicate, show a MsgBox and return False. IsInUse
''' reports whether a row still has child rows one level down, which the Delete functions do not
''' check themselves; no state is kept between calls.
''' </summary>
Public Class FMLDB


    ''' <summary>
    ''' Returns every LDB_TASTAAT row sorted by name; with no As clause the result reaches the
    ''' caller typed as Object.
    ''' </summary>
    Public Shared Function SelectStaatList(ByVal ds As XMLStructure.TORTERIODataSource)
        Return ds.RunQuery("SELECT * FROM LDB_TASTAAT ORDER BY STAAT")
    End Function
    ''' <summary>
    ''' StaatKZ is an Integer appended without quotes, so staatkz is compared as a number; the BDLNR
    ''' values returned here are the text keys that SelectBEZList expects.
    ''' </summary>
    Public Shared Function SelectBDLList(ByVal ds As XMLStructure.TORTERIODataSource, ByVal StaatKZ As Integer)
        Return ds.RunQuery("SELECT BDLNR,BDLNAME FROM LDB_TABDL where staatkz=" & StaatKZ & " ORDER BY BDLNAME")
    End Function
    ''' <summary>
    ''' The bdlnr text is quoted after SqlText doubles any apostrophe, e.g. a'b is sent as 'a''b'.
    ''' </summary>
    Public Shared Function SelectBEZList(ByVal ds As XMLStructure.TORTERIODataSource, ByVal bdlnr As String)
        Return ds.RunQuery("SELECT BEZNR,BEZNAME FROM LDB_TABEZ WHERE BDLNR='" & SqlText(bdlnr) & "' ORDER BY BEZNAME")
    End Function

    ''' <summary>
    ''' GEMNR only identifies a row together with BDLNR and BEZNR, which is why both parents are
    ''' required here and why the joins below match on all three columns.
    ''' </summary>
    Public Shared Function SelectGEMList(ByVal ds As XMLStructure.TORTERIODataSource, ByVal bdlnr As String, ByVal beznr As String)
        Return ds.RunQuery("SELECT GEMNR,GEMNAME FROM LDB_TAGEM WHERE BDLNR='" & SqlText(bdlnr) & "' AND BEZNR='" & SqlText(beznr) & "' ORDER BY GEMNAME")
    End Function
    ''' <summary>
    ''' The inner joins drop any LDB_TBLKG row whose BDLNR, BEZNR or GEMNR combination has no match
    ''' in the three lookup tables, so such rows never appear in this list.
    ''' </summary>
    Public Shared Function SelectKGList(ByVal ds As XMLStructure.TORTERIODataSource) As DataTable
        Dim sql As String = "select kg.*,bdl.BDLNAME,bez.BEZNAME,gem.GEMNAME from LDB_TBLKG as kg" & vbNewLine
        sql &= "inner join LDB_TABDL as bdl on kg.BDLNR = bdl.BDLNR " & vbNewLine
        sql &= "inner join LDB_TABEZ as bez on kg.BDLNR = bez.BDLNR and kg.BEZNR = bez.BEZNR" & vbNewLine
        sql &= "inner join LDB_TAGEM as gem on kg.BDLNR = gem.BDLNR and kg.BEZNR = gem.BEZNR and kg.GEMNR = gem.GEMNR" & vbNewLine
        sql &= "order by bdl.BDLNAME,bez.BEZNAME,gem.GEMNAME,kg.kgbez"
        Return TrimTable(ds.RunQuery(sql))
    End Function
    ''' <summary>
    ''' Same query as the unfiltered overload, narrowed to one municipality triple; this result is
    ''' not passed through TrimTable, so string cells keep any trailing spaces the database returns.
    ''' </summary>
    Public Shared Function SelectKGList(ByVal ds As XMLStructure.TORTERIODataSource, ByVal bdlnr As String, ByVal beznr As String, ByVal gemnr As String) As DataTable
        Dim sql As String = "select kg.*,bdl.BDLNAME,bez.BEZNAME,gem.GEMNAME from LDB_TBLKG as kg" & vbNewLine
        sql &= "inner join LDB_TABDL as bdl on kg.BDLNR = bdl.BDLNR " & vbNewLine
        sql &= "inner join LDB_TABEZ as bez on kg.BDLNR = bez.BDLNR and kg.BEZNR = bez.BEZNR" & vbNewLine
        sql &= "inner join LDB_TAGEM as gem on kg.BDLNR = gem.BDLNR and kg.BEZNR = gem.BEZNR and kg.GEMNR = gem.GEMNR" & vbNewLine
        sql &= " WHERE kg.BDLNR='" & SqlText(bdlnr) & "' AND kg.BEZNR='" & SqlText(beznr) & "' AND kg.GEMNR='" & SqlText(gemnr) & "' order by bdl.BDLNAME,bez.BEZNAME,gem.GEMNAME,kg.kgbez"
        Return ds.RunQuery(sql)
    End Function
    ''' <summary>
    ''' Single-key lookup on KGNR with no joins and no trimming; an unknown KGNR yields an empty
    ''' table.
    ''' </summary>
    Public Shared Function SelectKGList(ByVal ds As XMLStructure.TORTERIODataSource, ByVal kgnr As String) As DataTable
        Return ds.RunQuery("SELECT * FROM LDB_TBLKG WHERE KGNR='" & SqlText(kgnr) & "'")
    End Function
    ''' <summary>
    ''' The inner join drops LDB_TBLGB rows whose KGNR has no row in LDB_TBLKG; KGBEZ is added so
    ''' each row can be shown with its KG label.
    ''' </summary>
    Public Shared Function SelectGBList(ByVal ds As XMLStructure.TORTERIODataSource) As DataTable
        Dim sql As String = "select gb.*,kg.KGBEZ from LDB_TBLGB as gb" & vbNewLine
        sql &= "inner join LDB_TBLKG as kg on gb.KGNR = kg.KGNR" & vbNewLine
        sql &= "order by gb.GBBEZ"
        Return TrimTable(ds.RunQuery(sql))
    End Function
    ''' <summary>
    ''' Filtering is done on the joined kg columns, so a parcel is listed only when its KGNR row
    ''' carries the given BDLNR, BEZNR and GEMNR. The left join to LDB_TBLGB keeps parcels with no
    ''' matching GBNR, leaving GBBEZ as DBNull.
    ''' </summary>
    Public Shared Function SelectGRSTList(ByVal ds As XMLStructure.TORTERIODataSource, ByVal bdlnr As String, ByVal beznr As String, ByVal gemnr As String, ByVal kgnr As String) As DataTable
        Dim sql As String = "select grst.*,kg.KGBEZ, bdl.BDLNAME, gb.GBBEZ from LDB_TBLGrundstueck as grst" & vbNewLine
        sql &= "inner join LDB_TBLKG as kg on grst.KGNR = kg.KGNR " & vbNewLine
        sql &= "inner join LDB_TABDL as bdl on kg.BDLNR = bdl.BDLNR" & vbNewLine
        sql &= "left join LDB_TBLGB as gb on grst.GBNR = gb.GBNR " & vbNewLine
        sql &= "  WHERE kg.BDLNR='" & SqlText(bdlnr) & "' AND kg.BEZNR='" & SqlText(beznr) & "' AND kg.GEMNR='" & SqlText(gemnr) & "' and kg.kgnr='" & SqlText(kgnr) & "'"
        sql &= "order by bdl.BDLNAME,kg.KGBEZ,grst.GSTNR,grst.EZNR"
        Return TrimTable(ds.RunQuery(sql))
    End Function
    ''' <summary>
    ''' Unfiltered form of the parcel list, with the same joins and sort order as the filtered
    ''' overload.
    ''' </summary>
    Public Shared Function SelectGRSTList(ByVal ds As XMLStructure.TORTERIODataSource) As DataTable
        Dim sql As String = "select grst.*,kg.KGBEZ, bdl.BDLNAME, gb.GBBEZ from LDB_TBLGrundstueck as grst" & vbNewLine
        sql &= "inner join LDB_TBLKG as kg on grst.KGNR = kg.KGNR " & vbNewLine
        sql &= "inner join LDB_TABDL as bdl on kg.BDLNR = bdl.BDLNR" & vbNewLine
        sql &= "left join LDB_TBLGB as gb on grst.GBNR = gb.GBNR " & vbNewLine
        sql &= "order by bdl.BDLNAME,kg.KGBEZ,grst.GSTNR,grst.EZNR"
        Return TrimTable(ds.RunQuery(sql))
    End Function
    ''' <summary>
    ''' Note the argument order kgnr, grstnr, eznr; the WHERE matches eznr and gstnr by name, so
    ''' swapped arguments return an empty table rather than an error. The left joins keep sections
    ''' that lack a usage type, usage code or GBNR.
    ''' </summary>
    Public Shared Function SelectGRSTBenAbschn(ByVal ds As XMLStructure.TORTERIODataSource, ByVal kgnr As String, ByVal grstnr As String, ByVal eznr As String) As DataTable
        Dim sql As String = "select ab.*,kg.KGBEZ, bdl.BDLNAME, gb.GBBEZ,bart.BENUETZARTBEZ,nu.NUBEZ from LDB_TBLBenuetzAbschn as ab" & vbNewLine
        sql &= "inner join LDB_TBLKG as kg on ab.KGNR = kg.KGNR " & vbNewLine
        sql &= "inner join LDB_TABDL as bdl on kg.BDLNR = bdl.BDLNR" & vbNewLine
        sql &= "left join LDB_TBLBenuetzArt as bart on ab.BENUETZARTNR = bart.BENUETZARTNR " & vbNewLine
        sql &= "left join LDB_TBLNutzung as nu on ab.NUNR = nu.NUNR " & vbNewLine
        sql &= "left join LDB_TBLGB as gb on ab.GBNR = gb.GBNR" & vbNewLine
        sql &= "where ab.KGNR='" & SqlText(kgnr) & "' and ab.EZNR='" & SqlText(eznr) & "' and ab.GSTNR='" & SqlText(grstnr) & "'" & vbNewLine
        sql &= "order by bdl.BDLNAME,kg.KGBEZ,ab.GSTNR,ab.EZNR,ab.ABSCHNNR" & vbNewLine
        Return TrimTable(ds.RunQuery(sql))
    End Function
    ''' <summary>
    ''' Lookup list of usage types sorted by BENUETZARTBEZ; BENUETZARTNR is the value stored on each
    ''' section.
    ''' </summary>
    Public Shared Function SelectBenArt(ByVal ds As XMLStructure.TORTERIODataSource)
        Return ds.RunQuery("SELECT * FROM LDB_TBLBenuetzArt ORDER BY BENUETZARTBEZ")
    End Function
    ''' <summary>
    ''' Lookup list of usage codes sorted by NUBEZ; NUNR is the value stored on each section.
    ''' </summary>
    Public Shared Function SelectNutzung(ByVal ds As XMLStructure.TORTERIODataSource)
        Return ds.RunQuery("SELECT * FROM LDB_TBLNutzung ORDER BY NUBEZ")
    End Function

    ''' <summary>
    ''' Returns True after a successful insert and False either on a duplicate KGNR, after a MsgBox,
    ''' or on any exception, which is swallowed without logging. KGBEZ and Anmerkung are queued
    ''' before the duplicate check and are simply discarded when KGNR already exists.
    ''' </summary>
    Public Shared Function InsertKG(ByVal ds As XMLStructure.TORTERIODataSource, ByVal BundeslandNr As String, ByVal BezirkNr As String, ByVal GemeindeNr As String, ByVal KGNr As String, ByVal KGBez As String, ByVal Anmerkung As String) As Boolean
        Try
            Dim upd As New InsertUpateManager(ds, "LDB_TBLKG")
            upd.AddDataParameter("KGBEZ", KGBez)
            upd.AddDataParameter("Anmerkung", Anmerkung)
            ' KGVorhanden also returns False when its own query fails, so a failed check still
            ' leads into PerformInsert; any error there ends in the catch and returns False.
            If Not KGVorhanden(ds, KGNr) Then
                upd.AddDataParameter("KGNR", KGNr)
                upd.AddDataParameter("Bdlnr", BundeslandNr)
                upd.AddDataParameter("Beznr", BezirkNr)
                upd.AddDataParameter("gemnr", GemeindeNr)
                upd.PerformInsert()
            Else
                MsgBox("KGNr. bereits vorhanden.", MsgBoxStyle.Information)
                Return False
            End If

            Return True
        Catch ex As Exception
            Return False
        End Try
    End Function

    ''' <summary>
    ''' Only KGBEZ and Anmerkung are written; KGNR and its BDLNR, BEZNR and GEMNR stay as they were
    ''' set by InsertKG.
    ''' </summary>
    Public Shared Function UpdateKG(ByVal ds As XMLStructure.TORTERIODataSource, ByVal KGNr As String, ByVal KGBez As String, ByVal Anmerkung As String) As Boolean
        Try
            Dim upd As New InsertUpateManager(ds, "LDB_TBLKG")
            upd.AddDataParameter("KGBEZ", KGBez)
            upd.AddDataParameter("Anmerkung", Anmerkung)
            upd.AddWhereParameter("kgnr", KGNr)
            upd.PerformUpdate()

            Return True
        Catch ex As Exception
            Return False
        End Try
    End Function


    ''' <summary>
    ''' Returns True when at least one LDB_TBLKG row has this KGNR, and False when none does or when
    ''' the query throws.
    ''' </summary>
    Public Shared Function KGVorhanden(ByVal ds As XMLStructure.TORTERIODataSource, ByVal KGNr As String) As Boolean
        Try

            Dim sql = "select count(*) as cnt from LDB_TBLKG where kgnr='" & SqlText(KGNr) & "'"
            Dim Result = ds.RunQuery(sql)
            ' COUNT(*) without GROUP BY always yields exactly one row, so Rows(0) exists; the cell
            ' is compared late-bound with 0.
            If Result.Rows(0)("cnt") = 0 Then
                Return False
            End If
            Return True
        Catch ex As Exception
            Return False
        End Try
    End Function

    ''' <summary>
    ''' GBNR uniqueness is checked over the whole LDB_TBLGB table, regardless of KGNR. Unlike
    ''' InsertKG, a successful insert also shows a confirmation MsgBox before returning True.
    ''' </summary>
    Public Shared Function InsertGrundbuch(ByVal ds As XMLStructure.TORTERIODataSource, ByVal KGNr As String, ByVal GBNr As String, ByVal GBBez As String, ByVal GBAnmerkung As String) As Boolean
        Try
            If Not GBVorhanden(ds, GBNr) Then

                Dim upd As New InsertUpateManager(ds, "LDB_TBLGB")
                upd.AddDataParameter("KGNR", KGNr)
                upd.AddDataParameter("GBNR", GBNr)
                upd.AddDataParameter("GBBEZ", GBBez)
                upd.AddDataParameter("Anmerkung", GBAnmerkung)
                upd.PerformInsert()
                MsgBox("Speichern erfolgreich", MsgBoxStyle.Information)
            Else
                MsgBox("Grundbuchnummer bereits vorhanden.", MsgBoxStyle.Information)
                Return False
            End If
            Return True
        Catch ex As Exception
            Return False
        End Try
    End Function

    ''' <summary>
    ''' Only GBBEZ and Anmerkung are written, matched by GBNR; any exception returns False without
    ''' logging.
    ''' </summary>
    Public Shared Function UpdateGrundbuch(ByVal ds As XMLStructure.TORTERIODataSource, ByVal KGNr As String, ByVal GBNr As String, ByVal GBBez As String, ByVal GBAnmerkung As String) As Boolean
        Try
            Dim upd As New InsertUpateManager(ds, "LDB_TBLGB")
            upd.AddDataParameter("GBBEZ", GBBez)
            upd.AddDataParameter("Anmerkung", GBAnmerkung)
            upd.AddWhereParameter("GBNR", GBNr)
            upd.PerformUpdate()

            Return True
        Catch ex As Exception
            Return False
        End Try
    End Function


    ''' <summary>
    ''' Same count pattern as KGVorhanden, applied to LDB_TBLGB; a query failure also reports False,
    ''' meaning not present.
    ''' </summary>
    Public Shared Function GBVorhanden(ByVal ds As XMLStructure.TORTERIODataSource, ByVal GBNr As String) As Boolean
        Try

            Dim sql = "select count(*) as cnt from ldb_tblgb where gbnr='" & SqlText(GBNr) & "'"
            Dim Result = ds.RunQuery(sql)
            If Result.Rows(0)("cnt") = 0 Then
                Return False
            End If
            Return True
        Catch ex As Exception
            Return False
        End Try
    End Function

    ''' <summary>
    ''' On success the table is returned, and it is empty for an unknown KGNR; on error the failure
    ''' is logged and Nothing is returned in place of a table.
    ''' </summary>
    Public Shared Function SelectKGDatenByKGnr(ByVal ds As XMLStructure.TORTERIODataSource, ByVal KgNR As String) As DataTable
        Try
            Dim sql As String = "select * from LDB_TBLKG where  kgnr='" & SqlText(KgNR) & "'" & vbNewLine
            Dim dt = ds.RunQuery(sql)

            Return dt

        Catch ex As Exception
            LogHandler.LogError(GetType(FMLDB), "Fehler bei Abfrage: SelectKGDatenByKGnr", ex)
        End Try
        Return Nothing
    End Function

    ''' <summary>
    ''' Same pattern as SelectKGDatenByKGnr, for one LDB_TBLGB row by GBNR.
    ''' </summary>
    Public Shared Function SelectGBDatenByGBnr(ByVal ds As XMLStructure.TORTERIODataSource, ByVal GBNR As String) As DataTable
        Try
            Dim sql As String = "select * from LDB_TBLGB where gbnr='" & SqlText(GBNR) & "'" & vbNewLine
            Dim dt = ds.RunQuery(sql)
            Return dt

        Catch ex As Exception
            LogHandler.LogError(GetType(FMLDB), "Fehler bei Abfrage: SelectGBDatenByGBnr", ex)
        End Try
        Return Nothing
    End Function

    ''' <summary>
    ''' Filters LDB_TBLGB by the full four-part key bdlnr, beznr, GEMNR and kgnr; errors are logged
    ''' and give Nothing.
    ''' </summary>
    Public Shared Function SelectGrundbuchNr(ByVal ds As XMLStructure.TORTERIODataSource, ByVal BundeslandNr As String, ByVal BezirkNr As String, ByVal GemeindeNr As String, ByVal KGNR As String) As DataTable
        Try
            Dim sql As String = "select * from LDB_TBLGB where  bdlnr='" & SqlText(BundeslandNr) & "' and beznr='" & SqlText(BezirkNr) & "' and GEMNR='" & SqlText(GemeindeNr) & "' and kgnr='" & SqlText(KGNR) & "'" & vbNewLine
            Dim dt = ds.RunQuery(sql)
            Return dt

        Catch ex As Exception
            LogHandler.LogError(GetType(FMLDB), "Fehler bei Abfrage: SelectGrundbuchNr", ex)
        End Try
        Return Nothing
    End Function

    ''' <summary>
    ''' No Try block, so database errors reach the caller. There is no duplicate check on KGNR,
    ''' GSTNR and EZNR here; ExistsGST gives that test. GBNR is not written on insert, only later by
    ''' UpdateGST.
    ''' </summary>
    Public Shared Sub InsertGST(ByVal ds As XMLStructure.TORTERIODataSource, ByVal kgnr As String, ByVal gstnr As String, ByVal eznr As String, ByVal adresse As String, ByVal anmerkung As String)
        Dim upd As New InsertUpateManager(ds, "LDB_TBLGrundstueck")
        upd.AddDataParameter("KGNR", kgnr)
        upd.AddDataParameter("GSTNR", gstnr)
        upd.AddDataParameter("EZNR", eznr)
        upd.AddDataParameter("GSTADR", adresse)
        upd.AddDataParameter("ANMERKUNG", anmerkung)
        upd.PerformInsert()
    End Sub

    ''' <summary>
    ''' The three key columns only select the row and stay unchanged; address, remark and gbnr are
    ''' the values overwritten.
    ''' </summary>
    Public Shared Sub UpdateGST(ByVal ds As XMLStructure.TORTERIODataSource, ByVal kgnr As String, ByVal gstnr As String, ByVal eznr As String, ByVal adresse As String, ByVal anmerkung As String, GBNR As String)
        Dim upd As New InsertUpateManager(ds, "LDB_TBLGrundstueck")
        upd.AddWhereParameter("KGNR", kgnr)
        upd.AddWhereParameter("GSTNR", gstnr)
        upd.AddWhereParameter("EZNR", eznr)
        upd.AddDataParameter("GSTADR", adresse)
        upd.AddDataParameter("ANMERKUNG", anmerkung)
        upd.AddDataParameter("gbnr", GBNR)
        upd.PerformUpdate()

    End Sub

    ''' <summary>
    ''' Deletes in three steps: the parcel row, then all of its sections in LDB_TBLBenuetzAbschn
    ''' under the same three keys, then the LDB_TBLEZ entry for this EZNR under the GBNR read from
    ''' the KG row.
    ''' </summary>
    Public Shared Sub DeleteGST(ByVal ds As XMLStructure.TORTERIODataSource, ByVal kgnr As String, ByVal gstnr As String, ByVal eznr As String)
        ds.ExcecuteNonQuery("DELETE FROM LDB_TBLGrundstueck WHERE KGNR='" & SqlText(kgnr) & "' AND GSTNR='" & SqlText(gstnr) & "' AND EZNR='" & SqlText(eznr) & "'")
        ds.ExcecuteNonQuery("DELETE FROM LDB_TBLBenuetzAbschn WHERE KGNR='" & SqlText(kgnr) & "' AND GSTNR='" & SqlText(gstnr) & "' AND EZNR='" & SqlText(eznr) & "'")
        ' The KG row is read to find which GBNR the EZ entry to delete belongs to.
        Dim dt = SelectKGDatenByKGnr(ds, kgnr)

        If dt.Rows.Count > 0 Then
            ' DBNull.ToString gives an empty string, so both a null and a blank GBNR skip the EZ
            ' delete.
            If dt.Rows(0)("GBNR").ToString <> String.Empty Then
                DeleteEZ(ds, dt.Rows(0)("GBNR"), eznr)

            End If
        End If
    End Sub

    ''' <summary>
    ''' GetValue returns the scalar count, and isnull turns a null into 0 before the late-bound
    ''' comparison with 0; the Boolean result is typed as Object because there is no As clause.
    ''' </summary>
    Public Shared Function ExistsGST(ByVal ds As XMLStructure.TORTERIODataSource, ByVal kgnr As String, ByVal gstnr As String, ByVal eznr As String)
        Return ds.GetValue("SELECT isnull(count(*),0) FROM LDB_TBLGrundstueck WHERE KGNR='" & SqlText(kgnr) & "' AND GSTNR='" & SqlText(gstnr) & "' AND EZNR='" & SqlText(eznr) & "'") > 0
    End Function

    ''' <summary>
    ''' Stores gbnr on the section, and flaeche is the only Integer column. There is no duplicate
    ''' check on the four-part key KGNR, GSTNR, EZNR and ABSCHNNR, and no Try block.
    ''' </summary>
    Public Shared Sub InsertGSTBenAbschn(ByVal ds As XMLStructure.TORTERIODataSource, ByVal kgnr As String, ByVal gstnr As String, ByVal eznr As String, ByVal abschnNr As String, ByVal nunr As String, ByVal benArt As String, ByVal flaeche As Integer, ByVal g As String, ByVal vermessung As String, ByVal GBNR As String)
        Dim upd As New InsertUpateManager(ds, "LDB_TBLBenuetzAbschn")
        upd.AddDataParameter("KGNR", kgnr)
        upd.AddDataParameter("GSTNR", gstnr)
        upd.AddDataParameter("EZNR", eznr)
        upd.AddDataParameter("ABSCHNNR", abschnNr)
        upd.AddDataParameter("FLAECHE", flaeche)
        upd.AddDataParameter("NUNR", nunr)
        upd.AddDataParameter("BENUETZARTNR", benArt)
        upd.AddDataParameter("G", g)
        upd.AddDataParameter("VERMESSUNG", vermessung)
        upd.AddDataParameter("gbnr", GBNR)
        upd.PerformInsert()
    End Sub

    ''' <summary>
    ''' The section is matched by all four key columns, which stay unchanged; gbnr is not touched on
    ''' update.
    ''' </summary>
    Public Shared Sub UpdateGSTBenAbschn(ByVal ds As XMLStructure.TORTERIODataSource, ByVal kgnr As String, ByVal gstnr As String, ByVal eznr As String, ByVal abschnNr As String, ByVal nunr As String, ByVal benArt As String, ByVal flaeche As Integer, ByVal g As String, ByVal vermessung As String)
        Dim upd As New InsertUpateManager(ds, "LDB_TBLBenuetzAbschn")
        upd.AddWhereParameter("KGNR", kgnr)
        upd.AddWhereParameter("GSTNR", gstnr)
        upd.AddWhereParameter("EZNR", eznr)
        upd.AddWhereParameter("ABSCHNNR", abschnNr)
        upd.AddDataParameter("FLAECHE", flaeche)
        upd.AddDataParameter("NUNR", nunr)
        upd.AddDataParameter("BENUETZARTNR", benArt)
        upd.AddDataParameter("G", g)
        upd.AddDataParameter("VERMESSUNG", vermessung)
        upd.PerformUpdate()
    End Sub

    ''' <summary>
    ''' Removes one section by its four-part key, whereas DeleteGST removes every section of the
    ''' parcel at once.
    ''' </summary>
    Public Shared Sub DeleteGSTBenAbschn(ByVal ds As XMLStructure.TORTERIODataSource, ByVal kgnr As String, ByVal gstnr As String, ByVal eznr As String, ByVal abschnNr As String)
        ds.ExcecuteNonQuery("DELETE FROM LDB_TBLBenuetzAbschn WHERE KGNR='" & SqlText(kgnr) & "' AND GSTNR='" & SqlText(gstnr) & "' AND EZNR='" & SqlText(eznr) & "' AND ABSCHNNR='" & SqlText(abschnNr) & "'")
    End Sub

    ''' <summary>
    ''' An existing gbnr and eznr pair leaves the row as it is, so a new bezeichnung is not applied;
    ''' UpdateEZ changes it. Any exception is swallowed, so the caller cannot tell whether a row was
    ''' written.
    ''' </summary>
    Public Shared Sub InsertEZ(ByVal ds As XMLStructure.TORTERIODataSource, ByVal gbnr As String, ByVal eznr As String, ByVal bezeichnung As String)
        Try
            Dim sql As String = "select * from ldb_tblez where gbnr='" & SqlText(gbnr) & "' and eznr='" & SqlText(eznr) & "' "
            Dim dt = ds.RunQuery(sql)
            If dt.Rows.Count = 0 Then
                Dim upd As New InsertUpateManager(ds, "LDB_TBLEZ")
                upd.AddDataParameter("GBNR", gbnr)
                upd.AddDataParameter("EZNR", eznr)
                upd.AddDataParameter("EZBEZ", bezeichnung)
                upd.PerformInsert()
            Else
                'bei vorhandener EZNr nichts insertieren
            End If
        Catch ex As Exception
            'nichts tun
        End Try
    End Sub

    ''' <summary>
    ''' Only EZBEZ changes, for the row matched by the gbnr and eznr pair.
    ''' </summary>
    Public Shared Sub UpdateEZ(ByVal ds As XMLStructure.TORTERIODataSource, ByVal gbnr As String, ByVal eznr As String, ByVal bezeichnung As String)
        Dim upd As New InsertUpateManager(ds, "LDB_TBLEZ")
        upd.AddWhereParameter("GBNR", gbnr)
        upd.AddWhereParameter("EZNR", eznr)
        upd.AddDataParameter("EZBEZ", bezeichnung)
        upd.PerformUpdate()
    End Sub

    ''' <summary>
    ''' Removes the EZ row for one gbnr and eznr pair; DeleteGST calls it after removing a parcel.
    ''' </summary>
    Public Shared Sub DeleteEZ(ByVal ds As XMLStructure.TORTERIODataSource, ByVal gbnr As String, ByVal eznr As String)
        ds.ExcecuteNonQuery("DELETE FROM LDB_TBLEZ WHERE GBNR='" & SqlText(gbnr) & "' AND EZNR='" & SqlText(eznr) & "'")
    End Sub
    ''' <summary>
    ''' Counts T_LIEG_ZUW_GRST rows for one parcel key and returns True when the count is above 0.
    ''' </summary>
    Private Function ExistsLiegGRSTZuw(ByVal ds As XMLStructure.TORTERIODataSource, ByVal kgnr As String, ByVal eznr As String, ByVal gstnr As String) As Boolean
        Dim sql As String = "SELECT IsNull(Count(*),0) FROM T_LIEG_ZUW_GRST WHERE KGNR='" & SqlText(kgnr) & "' AND GSTNR='" & SqlText(gstnr) & "' AND EZNR='" & SqlText(eznr) & "'"
        Return ds.GetValue(sql) > 0
    End Function

    ''' <summary>
    ''' Duplicates are found by the name STAAT, not by key. The new staatkz is the current maximum
    ''' plus one, e.g. a maximum of 4 gives 5 for the new row.
    ''' </summary>
    Public Shared Function InsertStaat(ByVal ds As XMLStructure.TORTERIODataSource, ByVal Staatsbez As String) As Boolean
        Try

            Dim sql = "select count(*) as cnt from LDB_TASTAAT where STAAT='" & SqlText(Staatsbez) & "'"
            Dim dt = ds.RunQuery(sql)
            If dt.Rows(0)("cnt") = 0 Then
                sql = "select max(staatkz) as maxid from ldb_tastaat"
                Dim dt2 = ds.RunQuery(sql)
                Dim upd As New InsertUpateManager(ds, "LDB_TASTAAT")
                upd.AddDataParameter("staat", Staatsbez)
                ' Falls back to 1 when the maximum query returns no row.
                If dt2.Rows.Count = 0 Then
                    upd.AddDataParameter("staatkz", 1)
                Else
                    upd.AddDataParameter("staatkz", dt2.Rows(0)("maxid") + 1)
                End If
                upd.PerformInsert()
            Else
                MsgBox("Staatsbezeichnung bereits vorhanden.", MsgBoxStyle.Information)
                Return False
            End If

            Return True
        Catch ex As Exception
            Return False
        End Try
    End Function

    ''' <summary>
    ''' The caller supplies BDLNR, which GetNextBDLNr can propose. Errors here go to
    ''' LogHandler.ShowError, while most other writers return False silently.
    ''' </summary>
    Public Shared Function InsertBundesland(ByVal ds As XMLStructure.TORTERIODataSource, ByVal StaatsKZ As Integer, ByVal BDLNAME As String, ByVal BDLNR As String) As Boolean

        Try

            Dim sql = "select count(*) as cnt from ldb_tabdl where bdlnr='" & SqlText(BDLNR) & "'"
            Dim dt = ds.RunQuery(sql)
            If dt.Rows(0)("cnt") = 0 Then
                Dim upd As New InsertUpateManager(ds, "LDB_TABDL")
                upd.AddDataParameter("BDLNAME", BDLNAME)
                upd.AddDataParameter("bdlnr", BDLNR)
                upd.AddDataParameter("staatkz", StaatsKZ)
                upd.PerformInsert()
            Else
                MsgBox("Bundeslandnr. bereits vorhanden.", MsgBoxStyle.Information)
                Return False
            End If

            Return True
        Catch ex As Exception
            LogHandler.ShowError(GetType(FMLDB), "Fehler " & ex.Message, ex)
            Return False
        End Try
    End Function

    ''' <summary>
    ''' Only BDLNAME is written, matched by bdlnr.
    ''' </summary>
    Public Shared Function UpdateBundesland(ByVal ds As XMLStructure.TORTERIODataSource, ByVal BDLNAME As String, ByVal BDLNR As String) As Boolean
        Try
            Dim upd As New InsertUpateManager(ds, "LDB_TABDL")
            upd.AddDataParameter("BDLNAME", BDLNAME)
            upd.AddWhereParameter("bdlnr", BDLNR)
            upd.PerformUpdate()
            Return True
        Catch ex As Exception
            Return False
        End Try
    End Function

    ''' <summary>
    ''' Deletes by bdlnr without checking for LDB_TABEZ rows that reference it; IsInUse with
    ''' EnumArt.Bundesland performs that check.
    ''' </summary>
    Public Shared Function DeleteBundesland(ByVal ds As XMLStructure.TORTERIODataSource, ByVal BDLNR As String) As Boolean
        Try
            Dim sql As String = "delete from ldb_tabdl where bdlnr='" & SqlText(BDLNR) & "'"
            ds.ExcecuteNonQuery(sql)
            Return True
        Catch ex As Exception
            Return False
        End Try

    End Function

    ''' <summary>
    ''' bdlnr is converted to int so the maximum is numeric: stored texts 9 and 10 give 10, not the
    ''' text maximum 9, so 11 is returned as a string. A non-numeric bdlnr makes the query fail,
    ''' which is logged and returns an empty string.
    ''' </summary>
    Public Shared Function GetNextBDLNr(ByVal ds As XMLStructure.TORTERIODataSource) As String
        Try
            Dim sql As String = "select max(convert(int,bdlnr)) as maxcnt from ldb_tabdl"
            Dim Resultdt = ds.RunQuery(sql)
            Return Resultdt.Rows(0)("maxcnt") + 1
        Catch ex As Exception
            LogHandler.LogError(GetType(FMLDB), "Fehler bei Abfrage: GetNextBDLNr", ex)
        End Try
        Return String.Empty
    End Function

    ''' <summary>
    ''' Uniqueness is checked per bdlnr and beznr pair, so the same BEZNR may exist under different
    ''' states. True or False is returned inside each branch.
    ''' </summary>
    Public Shared Function InsertBezirk(ByVal ds As XMLStructure.TORTERIODataSource, ByVal BDLNR As String, ByVal BEZNR As String, ByVal BEZNAME As String) As Boolean
        Try
            Dim sql As String = "select count(*) as cnt from ldb_tabez where beznr='" & SqlText(BEZNR) & "' and bdlnr='" & SqlText(BDLNR) & "'"
            Dim dt = ds.RunQuery(sql)
            If dt.Rows(0)("cnt") = 0 Then
                Dim upd As New InsertUpateManager(ds, "LDB_TABEZ")
                upd.AddDataParameter("bdlnr", BDLNR)
                upd.AddDataParameter("BEZNR", BEZNR)
                upd.AddDataParameter("BEZNAME", BEZNAME)
                upd.PerformInsert()
                Return True
            Else
                MsgBox("Bezirksnr ist bereits vorhanden.", MsgBoxStyle.Information)
                Return False
            End If

        Catch ex As Exception

            Return False
        End Try
    End Function

    ''' <summary>
    ''' The WHERE uses BEZNR alone; bdlnr is written as a data column, not used to pick the row, so
    ''' every LDB_TABEZ row with that BEZNR receives the new bdlnr and name.
    ''' </summary>
    Public Shared Function UpdateBezirk(ByVal ds As XMLStructure.TORTERIODataSource, ByVal BDLNR As String, ByVal BEZNR As String, ByVal BEZNAME As String) As Boolean
        Try
            Dim upd As New InsertUpateManager(ds, "LDB_TABEZ")
            upd.AddDataParameter("bdlnr", BDLNR)
            upd.AddDataParameter("BEZNAME", BEZNAME)
            upd.AddWhereParameter("BEZNR", BEZNR)

            upd.PerformUpdate()
            Return True
        Catch ex As Exception
            Return False
        End Try
    End Function

    ''' <summary>
    ''' Deletes by the bdlnr and beznr pair without checking for LDB_TAGEM rows; IsInUse with
    ''' EnumArt.Bezirk performs that check.
    ''' </summary>
    Public Shared Function DeleteBezirk(ByVal ds As XMLStructure.TORTERIODataSource, ByVal BDLNR As String, ByVal BEZNR As String) As Boolean
        Try
            Dim sql As String = "delete from ldb_tabez where beznr='" & SqlText(BEZNR) & "' and bdlnr='" & SqlText(BDLNR) & "'"
            ds.ExcecuteNonQuery(sql)
            Return True
        Catch ex As Exception
            Return False
        End Try
    End Function


    ''' <summary>
    ''' Uniqueness is checked on the full bdlnr, beznr and gemnr triple, matching how LDB_TBLKG
    ''' joins to LDB_TAGEM.
    ''' </summary>
    Public Shared Function InsertGemeinde(ByVal ds As XMLStructure.TORTERIODataSource, ByVal BDLNR As String, ByVal BEZNR As String, ByVal GEMNR As String, ByVal GEMNAME As String) As Boolean
        Try
            Dim sql As String = "select count(*) as cnt from ldb_tagem where bdlnr='" & SqlText(BDLNR) & "' and beznr='" & SqlText(BEZNR) & "' and gemnr='" & SqlText(GEMNR) & "'"
            Dim dt = ds.RunQuery(sql)
            If dt.Rows(0)("cnt") = 0 Then
                Dim upd As New InsertUpateManager(ds, "LDB_TAGEM")
                upd.AddDataParameter("bdlnr", BDLNR)
                upd.AddDataParameter("BEZNR", BEZNR)
                upd.AddDataParameter("GEMNR", GEMNR)
                upd.AddDataParameter("GEMNAME", GEMNAME)
                upd.PerformInsert()
                Return True
            Else
                MsgBox("Gemeindenummer bereits vorhanden.", MsgBoxStyle.Information)
                Return False
            End If

        Catch ex As Exception

            Return False
        End Try
    End Function

    ''' <summary>
    ''' Only GEMNAME changes; the key triple is used purely to match the row.
    ''' </summary>
    Public Shared Function UpdateGemeinde(ByVal ds As XMLStructure.TORTERIODataSource, ByVal BDLNR As String, ByVal BEZNR As String, ByVal GEMNR As String, ByVal GEMNAME As String) As Boolean
        Try
            Dim upd As New InsertUpateManager(ds, "LDB_TAGEM")
            upd.AddDataParameter("GEMNAME", GEMNAME)
            upd.AddWhereParameter("bdlnr", BDLNR)
            upd.AddWhereParameter("BEZNR", BEZNR)
            upd.AddWhereParameter("GEMNR", GEMNR)

            upd.PerformUpdate()
            Return True

        Catch ex As Exception

            Return False
        End Try
    End Function
    ''' <summary>
    ''' Deletes by the full triple without checking for LDB_TBLKG rows; IsInUse with
    ''' EnumArt.Gemeinde performs that check.
    ''' </summary>
    Public Shared Function DeleteGemeinde(ByVal ds As XMLStructure.TORTERIODataSource, ByVal BDLNR As String, ByVal BEZNR As String, ByVal GEMNR As String) As Boolean
        Try
            Dim sql As String = "delete from ldb_tagem where bdlnr='" & SqlText(BDLNR) & "' and beznr='" & SqlText(BEZNR) & "' and gemnr='" & SqlText(GEMNR) & "'"

            ds.ExcecuteNonQuery(sql)
            Return True
        Catch ex As Exception
            Return False
        End Try
    End Function

    ''' <summary>
    ''' Deletes by GBNR without checking for LDB_TBLEZ rows; IsInUse with EnumArt.Grundbuch performs
    ''' that check.
    ''' </summary>
    Public Shared Function DeleteGrundbuch(ByVal ds As XMLStructure.TORTERIODataSource, ByVal GBNR As String) As Boolean
        Try
            Dim sql As String = "delete from LDB_TBLGB where gbnr='" & SqlText(GBNR) & "'"
            ds.ExcecuteNonQuery(sql)
            Return True
        Catch ex As Exception
            Return False
        End Try
    End Function
    ''' <summary>
    ''' Deletes by KGNR without checking for LDB_TBLGB rows; IsInUse with EnumArt.Katastralgemeinde
    ''' performs that check.
    ''' </summary>
    Public Shared Function DeleteKatastralgemeinde(ByVal ds As XMLStructure.TORTERIODataSource, ByVal KGNR As String) As Boolean
        Try
            Dim sql As String = "delete from LDB_TBLKG where KGNR='" & SqlText(KGNR) & "'"
            ds.ExcecuteNonQuery(sql)
            Return True
        Catch ex As Exception
            Return False
        End Try
    End Function

    ''' <summary>
    ''' Trims the table in place and returns the same instance. Only cells holding a String are
    ''' touched, so DBNull and numeric cells are left alone; for example "AB  " becomes "AB".
    ''' </summary>
    Private Shared Function TrimTable(ByVal dt As DataTable) As DataTable
        Dim ti As Type = GetType(String)
        For Each row As DataRow In dt.Rows
            For i As Integer = 0 To dt.Columns.Count - 1
                If TypeOf row(i) Is String Then
                    row(i) = Trim(CStr(row(i)))
                End If
            Next
        Next

        Return dt
    End Function

    ''' <summary>
    ''' Doubles every apostrophe so the value can sit between single quotes in an SQL literal, e.g.
    ''' x'y becomes x''y.
    ''' </summary>
    Private Shared Function SqlText(ByVal value As String) As String
        Return Replace(value, "'", "''")
    End Function


    ''' <summary>
    ''' Returns True when the given row has child rows one level down. IDVorhanden is the row's own
    ''' key, IDVorhandenBDLNR is used only for Bezirk and Gemeinde, and IDVorhandenBez only for
    ''' Gemeinde.
    ''' </summary>
    Public Shared Function IsInUse(ByVal ds As XMLStructure.TORTERIODataSource, ByVal Art As EnumArt, ByVal IDVorhanden As String, ByVal IDVorhandenBDLNR As String, ByVal IDVorhandenBez As String) As Boolean
        Try
            ' Each case queries the next table down: Bundesland checks LDB_TABEZ, Bezirk checks
            ' LDB_TAGEM, Gemeinde checks LDB_TBLKG, Katastralgemeinde checks LDB_TBLGB, and
            ' Grundbuch checks ldb_tblez.
            If Art = EnumArt.Bundesland Then
                Dim sql As String = "select * from LDB_TABEZ where bdlnr='" & SqlText(IDVorhanden) & "'"
                Dim Resultdt = ds.RunQuery(sql)
                If Resultdt.Rows.Count > 0 Then
                    Return True
                End If
                Return False
            ElseIf Art = EnumArt.Bezirk Then
                Dim sql As String = "select * from LDB_TAGEM where beznr='" & SqlText(IDVorhanden) & "' and bdlnr='" & SqlText(IDVorhandenBDLNR) & "'"
                Dim Resultdt = ds.RunQuery(sql)
                If Resultdt.Rows.Count > 0 Then
                    Return True
                End If
                Return False
            ElseIf Art = EnumArt.Gemeinde Then
                Dim sql As String = "select * from LDB_TBLKG where gemnr='" & SqlText(IDVorhanden) & "' and bdlnr='" & SqlText(IDVorhandenBDLNR) & "' and beznr='" & SqlText(IDVorhandenBez) & "'"
                Dim Resultdt = ds.RunQuery(sql)
                If Resultdt.Rows.Count > 0 Then
                    Return True
                End If
                Return False
            ElseIf Art = EnumArt.Katastralgemeinde Then
                Dim sql As String = "select * from LDB_TBLGB where kgnr='" & SqlText(IDVorhanden) & "'"
                Dim Resultdt = ds.RunQuery(sql)
                If Resultdt.Rows.Count > 0 Then
                    Return True
                End If
                Return False
            ElseIf Art = EnumArt.Grundbuch Then
                Dim sql As String = "select * from ldb_tblez where gbnr='" & SqlText(IDVorhanden) & "'"
                Dim Resultdt = ds.RunQuery(sql)
                If Resultdt.Rows.Count > 0 Then
                    Return True
                End If
                Return False
            Else
                ' Any other EnumArt value reports False; an exception falls through to the end of
                ' the function and also yields False, the Boolean default.
                Return False
            End If
        Catch ex As Exception

        End Try
    End Function

End Class
