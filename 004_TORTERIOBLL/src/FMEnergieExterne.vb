''' <summary>
''' Shared helpers that build SQL text and run it through the passed data source's RunQuery, for the
''' energy-management tables around EBB entries and meters. The methods are independent of each
''' other and keep no state.
''' </summary>
Public Class FMEnergieExterne

    ''' <summary>
    ''' Lists meter entries of the previous calendar year that are not closed, with the EBB and the
    ''' ident and email for both person slots. Errors are logged through LogHandler.ShowError and
    ''' Nothing is returned.
    ''' </summary>
    Public Shared Function GetNichtAbgeschlosseneZaehler(ByVal ds As TORTERIO.XMLStructure.TORTERIODataSource) As DataTable
        Try

            Dim sql As String = ""
            sql &= "select eing.EBBID,T_EM_EBB.BEZEICHNUNG as EBB_Bezeichnung,eing.zaehler_id,T_EM_ZAEHLER.ZAEHLER_NAME,T_EM_EBB.pnr1,pers1.ident as ident1,telvz1.email as email1, T_EM_EBB.pnr2,pers2.IDENT as ident2,telvz2.Email as email2" & vbNewLine
            sql &= "from T_EM_ENERGIE_EXTERNE_EINGABE eing" & vbNewLine
            sql &= "left join T_EM_ZAEHLER on eing.zaehler_id = convert(nvarchar,T_EM_ZAEHLER.ZAEHLER_ID)" & vbNewLine
            sql &= "left join T_EM_EBB on eing.EBBID = T_EM_EBB.EBB_ID" & vbNewLine
            sql &= "left join T_FMS_Person pers1 on pers1.PNR = T_EM_EBB.pnr1" & vbNewLine
            sql &= "left join T_FMS_Person pers2 on pers2.PNR = T_EM_EBB.pnr2" & vbNewLine
            ' The EBB person numbers are 7-character zero-padded strings, so id 1234 is matched as
            ' '0001234'.
            sql &= "left join T_telvz_vwMitarbeiterErw telvz1 on  T_EM_EBB.pnr1   = right('0000000' + convert(nvarchar,telvz1.id),7)" & vbNewLine
            sql &= "left join T_telvz_vwMitarbeiterErw telvz2 on  T_EM_EBB.pnr2  = right('0000000' + convert(nvarchar,telvz2.id),7)" & vbNewLine
            sql &= "where (abgeschlossen = 0 or abgeschlossen is null)" & vbNewLine
            ' Because of the OR, a row is dropped only when both pnr1 and pnr2 are among the
            ' listed numbers.
            sql &= "and (pnr1 not IN ('0427683','0908134') or pnr2 not IN ('0427683','0908134'))" & vbNewLine
            ' The year is computed at run time, so a call in 2024 filters on jahr = '2023'.
            sql &= "and jahr = '" & Now.Year - 1 & "'" & vbNewLine

            Dim dt As DataTable = ds.RunQuery(sql)
            Return dt

        Catch ex As Exception
            LogHandler.ShowError(GetType(FMEnergieExterne), "Fehler beim Auslesen der Daten." & ex.Message, ex)
        End Try

        Return Nothing

    End Function

    Public Shared Function SelectOpenEBBs(ByVal ds As TORTERIO.XMLStructure.TORTERIODataSource, ByVal Jahr As Integer) As DataTable
        Dim sql As String = "select EBB.* from" & vbNewLine
        sql &= "(select distinct zae.EBB_ID" & vbNewLine
        sql &= " from t_em_zaehler zae " & vbNewLine
        ' A meter with no entry for that year still joins, and its null abgeschlossen passes the
        ' open filter below.
        sql &= " left join T_EM_ENERGIE_EXTERNE_EINGABE  on T_EM_ENERGIE_EXTERNE_EINGABE.zaehler_id = convert(nvarchar,zae.ZAEHLER_ID) and jahr='" & Jahr & "'" & vbNewLine
        sql &= " left  join t_em_zaehler z on zae.nachfolgezaehler = z.zaehler_id" & vbNewLine
        sql &= "left join t_em_energie on zae.energietraeger=t_em_energie.ent_id" & vbNewLine
        sql &= "where (substring(zae.DATUM_BEGINN,1,4) <= '" & Jahr & "') " & vbNewLine
        ' The year is compared on the first four characters of the date text. An end date that is
        ' empty after removing CR and LF counts as still running.
        sql &= "and (SUBSTRING(zae.datum_ende,1,4) >= '" & Jahr & "' or LEN(replace(replace(zae.DATUM_ENDE,char(13),''),char(10),'')) = 0)" & vbNewLine
        sql &= "and (abgeschlossen=0 or abgeschlossen is null)" & vbNewLine
        sql &= ") as O" & vbNewLine
        sql &= "left join T_EM_EBB as EBB on EBB.EBB_ID=O.EBB_ID" & vbNewLine
        ' Here both person numbers must be outside the list unless one is null, and hidden EBBs
        ' are skipped.
        sql &= "where ((EBB.pnr1 not IN ('0427683','0908134') and EBB.pnr2 not IN ('0427683','0908134')) or EBB.pnr1 is null or EBB.pnr2 is null) and ausblenden=0" & vbNewLine
        sql &= "ORDER BY EBB.EBB_ID"
        ' There is no Try here, so query errors reach the caller.
        Return ds.RunQuery(sql)
    End Function

    Public Shared Function SelectEBB(ByVal ds As TORTERIO.XMLStructure.TORTERIODataSource, ByVal EBB_ID As Integer) As DataRow
        Dim sql As String = "SELECT * FROM T_EM_EBB WHERE EBB_ID=" & EBB_ID
        Dim dt As DataTable = ds.RunQuery(sql)
        ' Gives the first matching row, or Nothing for a null or empty result.
        If (Not dt Is Nothing AndAlso dt.Rows.Count > 0) Then
            Return dt.Rows(0)
        End If
        Return Nothing
    End Function

End Class
