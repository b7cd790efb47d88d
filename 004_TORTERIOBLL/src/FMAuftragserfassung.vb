''' <summary>
''' Loads records from atb_auftragserfassung, joined with project, product and person data, into a
''' DataTable, limited to the Bearbeiter whose records a user may see. GetAuftraegeFromCurrentUser
''' reads the user's mappings from ATB_Bearbeiter_zu_Bearbeiter. It then either goes through
''' GetAllAuftraege with the sentinel "-1" or passes a comma-separated UID list to GetAuftraege.
''' GetAuftraege builds one SQL statement, adds an IN filter only for a real list, and decrypts five
''' text columns of every returned row. The connection is closed at the end only if it was not
''' already open on entry, so a caller's open connection stays open.
''' </summary>
Public Class FMAuftragserfassung


    Public Shared Function GetAllAuftraege(ds As TORTERIO.XMLStructure.TORTERIODataSource) As DataTable
        ' GetAuftraege treats "-1" as "no WHERE clause", so every record is returned.
        Return GetAuftraege(ds, "-1")
    End Function

    Public Shared Function GetAuftraegeFromCurrentUser(ds As TORTERIO.XMLStructure.TORTERIODataSource, UID As Integer) As DataTable
        Try
            ' UID is an Integer, so the concatenated SQL text holds only digits.
            Dim dt As DataTable = ds.RunQuery("SELECT * FROM ATB_Bearbeiter_zu_Bearbeiter WHERE S_UID=" & UID)
            Dim UIDs As String = ""
            Dim allowedtoView As Boolean = False
            For Each row As DataRow In dt.Rows
                ' Each D_UID gets a trailing comma, and the user's own UID is appended after the
                ' loop: for UID 3 with rows 5 and 7 this gives "5,7,3".
                UIDs &= row("D_UID") & ","

                ' A mapping to -1 grants access to all records, so the loop stops and no list is
                ' needed.
                If (row("D_UID") = -1) Then
                    allowedtoView = True
                    Exit For
                End If
            Next

            UIDs &= UID

            If allowedtoView Then
                Return GetAllAuftraege(ds)
            End If

            ' Because UID is always appended, the list is never empty here, and this branch runs
            ' whenever no -1 mapping was found.
            If (Not UIDs = String.Empty) Then
                Return GetAuftraege(ds, UIDs)
            End If
        Catch ex As Exception

        End Try
        ' Reached only when an exception was thrown and swallowed above, so callers must handle
        ' Nothing.
        Return Nothing
    End Function

    Public Shared Function GetAuftraege(ds As TORTERIO.XMLStructure.TORTERIODataSource, BearbeiterUIDs As String) As DataTable
        ' The state on entry decides in the Finally block whether this method closes the
        ' connection.
        Dim _connectionState As ConnectionState = Nothing
        Dim dt As DataTable = Nothing
        Try
            _connectionState = ds.Connection.State
            ds.OpenConnection()

            Dim strSelect As String = "select " & vbNewLine
            strSelect &= "atb_auf.[auto-id], atb_projekte.[auto-id] as proj_id,atb_auf.auftragsdatum, atb_projekte.name as proj_name, atb_projekte.beschreibung as proj_beschr, atb_auf.Auftragsnummer," & vbNewLine
            strSelect &= "atb_auf.auftraggeber, rtrim(t_fms_person.ident) as name_auftraggeber, rtrim(t_fms_person.DSTNRK) as dstnrk_auftraggeber, atb_auf.bearbeiter as uid_bearbeiter, " & vbNewLine
            strSelect &= "rtrim(fms_pers_bearb.ident) as name_bearbeiter, fms_pers_bearb.pnr as pnr_bearbeiter, rtrim(fms_pers_bearb.dstnrk) as dstnrk_bearbeiter," & vbNewLine
            strSelect &= "atb_auf.[produkt-id], atb_prod.Teilprodukt, atb_prod.Auftragstyp, atb_auf.beschreibung,atb_auf.flaeche, atb_auf.anzahl, atb_auf.aufwand," & vbNewLine
            strSelect &= "	atb_auf.erledigt, atb_auf.erledigungsdatum,atb_auf.erinnerungsdatum,rtrim(t_fms_person.dstnrzk) as dstnrzk" & vbNewLine
            strSelect &= "from atb_auftragserfassung as atb_auf" & vbNewLine
            strSelect &= "inner join atb_projekte on atb_auf.[projekt-id] = atb_projekte.[auto-id]" & vbNewLine
            strSelect &= "left join t_fms_person on atb_auf.auftraggeber = t_fms_person.pnr and '1' = t_fms_person.dvernr" & vbNewLine
            strSelect &= "inner join atb_bearbeiter as atb_bearb on atb_auf.bearbeiter=atb_bearb.uid" & vbNewLine
            strSelect &= "inner join ixuser on atb_auf.bearbeiter=ixuser.id" & vbNewLine
            strSelect &= "inner join t_fms_person as fms_pers_bearb on ixuser.pnr=fms_pers_bearb.pnr and '1' = fms_pers_bearb.dvernr" & vbNewLine
            strSelect &= "inner join atb_produktkatalog as atb_prod on atb_auf.[produkt-id]=atb_prod.[auto-id]" & vbNewLine

            ' An empty string or "-1" leaves the query unfiltered.
            If BearbeiterUIDs <> String.Empty AndAlso BearbeiterUIDs <> "-1" Then
                Dim uidList As New List(Of String)
                For Each uidPart As String In BearbeiterUIDs.Split(","c)
                    Dim uidValue As Integer
                    ' Parts that are not integers are dropped, so only numbers reach the SQL text:
                    ' "5, x,7" becomes IN (5,7).
                    If Integer.TryParse(uidPart.Trim(), uidValue) Then uidList.Add(uidValue.ToString())
                Next
                ' If no part parses, IN (NULL) matches no rows instead of producing invalid SQL.
                If uidList.Count = 0 Then uidList.Add("NULL")
                strSelect &= "WHERE atb_auf.bearbeiter in (" & String.Join(",", uidList) & ")"
            End If

            dt = ds.RunQuery(strSelect)

            If Not dt Is Nothing AndAlso dt.Rows.Count > 0 Then
                ' A 32-byte key is derived and Base64-encoded because Decrypt takes the key as a
                ' string. It must match the key used when the values were encrypted.
                Dim bytearray() As Byte = TORTERIO.Crypto.PasswordDeriveBytes.DeriveBytes(32, "<password>", "<salt>")
                Dim byteCrypt As String = Convert.ToBase64String(bytearray)
                For Each row As DataRow In dt.Rows
                    ' Values are overwritten in place, so the returned table holds the decrypted
                    ' text.
                    row("Beschreibung") = Crypto.AESCrypto.Decrypt(row("Beschreibung"), byteCrypt)
                    row("proj_name") = Crypto.AESCrypto.Decrypt(row("proj_name"), byteCrypt)
                    row("proj_beschr") = Crypto.AESCrypto.Decrypt(row("proj_beschr"), byteCrypt)
                    row("Teilprodukt") = Crypto.AESCrypto.Decrypt(row("Teilprodukt"), byteCrypt)
                    row("Auftragstyp") = Crypto.AESCrypto.Decrypt(row("Auftragstyp"), byteCrypt)
                Next
            End If
        Catch ex As Exception
            ' After an error dt is returned as it stands: Nothing if the query failed, or only
            ' partly decrypted if decryption failed.
            MsgBox(ex.Message)
        Finally
            If _connectionState <> ConnectionState.Open Then
                ds.CloseConnection()
            End If

        End Try
        Return dt
    End Function

End Class
