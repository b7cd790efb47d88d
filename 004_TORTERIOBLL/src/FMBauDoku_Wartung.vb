' Reads the change history of Mangel records and of their position and order rows, and turns the
' stored raw values into display text. QueryMangelHistory runs one union query over the
' change-tracking table, gives order changes their Mangel uid as key, and then rewrites the
' returned DataTable in place. Each row goes through the converter chosen by its lower-cased field
' name, and user names holding "@" are resolved. GetMaengelInfo sends a list of Mangel GUIDs as
' one delimited string, which the server splits before it filters a view.
Imports System.Data.Common
Imports TORTERIO.Lib.Interface
Imports TORTERIO.XMLStructure.Parts._Lib
Imports TORTERIO.XMLStructure.XMLStructures.Baudoku
Imports TORTERIO.BLL.FMBauDoku

Partial Public Class FMBauDoku

    ''' <summary>
    ''' mUids is one comma-separated string that dbo.spSplitString splits on the server, so any
    ''' number of uids travels as a single parameter.
    ''' </summary>
    Public Shared Function QueryMangelHistory(ds As TORTERIO.XMLStructure.TORTERIODataSource, mUids As String) As DataTable
        Dim sql = ""
        sql += "select * from" & vbCrLf
        sql += "(" & vbCrLf
        ' Brackets are stripped from FieldName, so "[Wert]" and "Wert" produce the same Feldname
        ' and reach the same Case branch below.
        sql += "	select c.PrimaryKeyValue, (case when c.TableName = 'T_FM_BAUDOKU_MANGEL' then 'Mangel' else 'Position'end) TableName, REPLACE(REPLACE(c.FieldName,'[',''),']','') as Feldname" & vbCrLf
        sql += "	,c.OldValue as [Alter Wert],c.NewValue as [Neuer Wert]" & vbCrLf
        ' Zeitpunkt joins style 104 (dd.mm.yyyy) and style 108 (hh:mi:ss) for display, while the
        ' raw UpdateDate is also returned so ORDER BY sorts by real time and not by this text.
        sql += "	,convert(nvarchar,c.UpdateDate, 104) + ' ' + convert(nvarchar,c.UpdateDate,108) as Zeitpunkt,c.UserName as Benutzer, c.UpdateDate" & vbCrLf
        sql += "	from T_FM_CHANGETRACKING c" & vbCrLf
        sql += "	where TableName in( 'T_FM_BAUDOKU_MANGEL', 'T_FM_BAUDOKU_POSITION')" & vbCrLf
        ' Bookkeeping columns are filtered in both bracketed and plain spelling, because the
        ' tracking table may hold either form.
        sql += "	and c.FieldName not in ('chdat','chuid','[chdat]','[chuid]')" & vbCrLf
        sql += "	and c.PrimaryKeyValue in (select pnr from dbo.spSplitString(@muids,','))" & vbCrLf
        sql += "	union all" & vbCrLf
        ' For order changes, the assignment's VALUE (the Mangel uid) replaces PrimaryKeyValue, so
        ' these rows sort together with the Mangel they belong to.
        sql += "	select az.[VALUE], 'Auftrag' TableName, REPLACE(REPLACE(c.FieldName,'[',''),']','') as Feldname" & vbCrLf
        sql += "	,c.OldValue as [Alter Wert],c.NewValue as [Neuer Wert]" & vbCrLf
        sql += "	,convert(nvarchar,c.UpdateDate, 104) + ' ' + convert(nvarchar,c.UpdateDate,108) as Zeitpunkt,c.UserName as Benutzer, c.UpdateDate" & vbCrLf
        sql += "	from T_FM_CHANGETRACKING c" & vbCrLf
        ' Only assignments whose KEY is 'MANGEL_UID' link an order to a Mangel; an order tied to
        ' several Mangel yields its changes once per matching uid.
        sql += "	inner join ATV_Auftrag_Zuw az on c.PrimaryKeyValue = AuftragID and [KEY] ='MANGEL_UID'" & vbCrLf
        sql += "	where TableName in ('ATV_Auftrag')" & vbCrLf
        sql += "	and c.FieldName not in ('chdat','chuid','[chdat]','[chuid]')" & vbCrLf
        sql += "	and az.[VALUE] in (select pnr from dbo.spSplitString(@muids,','))" & vbCrLf
        sql += ")x" & vbCrLf
        ' Rows are grouped per key, newest change first, and then ordered by field name within the
        ' same timestamp.
        sql += "order by PrimaryKeyValue, UpdateDate desc, Feldname" & vbCrLf

        ' RunQuery may return Nothing; the formatting below is then skipped and Nothing is
        ' returned.
        Dim history As DataTable = ds.RunQuery(sql, ds.GetNewParameter("@muids", mUids))

        If history IsNot Nothing Then
            'Wertfelder bei Auftrag formatieren
            Dim usDecimalNumberFormatInfo As New System.Globalization.NumberFormatInfo With {.NumberDecimalSeparator = "."}
            ' The number style allows only a decimal point and an exponent, with "." as separator,
            ' so "1234.5" parses but "-3.2" or "1,234.5" fail and keep their raw text.
            Dim usDecimalNumberStyle As System.Globalization.NumberStyles = System.Globalization.NumberStyles.AllowDecimalPoint Or System.Globalization.NumberStyles.AllowExponent
            ' Each converter is built once per call and reused for every row instead of once per
            ' row.
            Dim statusTextConv = New StatusTextConverter(ds)
            Dim standortConv = New RaumIDToStandortConverter(ds)
            Dim kategorieCons = New KategorieConverter(ds)
            Dim firmaConv = New FirmaConverter(ds)
            Dim bereichConv = New BereichConverter(ds)
            Dim pnrConv = New PNRNameConverter(ds)
            Dim ansprechpartnerConv = New FirmaAnsprechpartnerConverter(ds)
            Dim lookupConv = New LookupConverter(ds)
            Dim pnrConvPure = New UIDNameConverter(ds)
            For Each row In history.Rows
                ' Matching works on the lower-cased, bracket-free name from the query; field names
                ' not listed fall through unchanged.
                Select Case row("feldname").ToString.ToLower
                    Case "wert"
                        Try
                            Dim wert As Double = 0.0
                            ' A DBNull cell fails the implicit string conversion and throws, which
                            ' the empty Catch absorbs, leaving the cell as it was.
                            If Double.TryParse(row("Neuer Wert"), usDecimalNumberStyle, usDecimalNumberFormatInfo, wert) Then
                                ' "N2" formats in the current culture, so 1234.5 becomes
                                ' "1.234,50" under a German culture or "1,234.50" under an English
                                ' one.
                                row("Neuer Wert") = Format(wert, "N2")
                            End If
                        Catch ex As Exception
                        End Try
                        ' Old and new values have separate Try blocks, so a failure on one still
                        ' lets the other be formatted.
                        Try
                            Dim wert As Double = 0.0
                            If Double.TryParse(row("Alter Wert"), usDecimalNumberStyle, usDecimalNumberFormatInfo, wert) Then
                                row("Alter Wert") = Format(wert, "N2")
                            End If
                        Catch ex As Exception
                        End Try
                    Case "statusnum", "fallbackatvstatus"
                        Try
                            ' Both values share one Try: if the new value's conversion throws, the
                            ' old value stays raw, and if only the old one throws, the new one is
                            ' already converted.
                            row("Neuer Wert") = statusTextConv.Convert(row("Neuer Wert").ToString, GetType(String), Nothing, Globalization.CultureInfo.CurrentCulture)
                            row("Alter Wert") = statusTextConv.Convert(row("Alter Wert").ToString, GetType(String), Nothing, Globalization.CultureInfo.CurrentCulture)
                        Catch ex As Exception
                        End Try
                    Case "standort"
                        Try
                            row("Neuer Wert") = standortConv.Convert(row("Neuer Wert").ToString, GetType(String), Nothing, Globalization.CultureInfo.CurrentCulture)
                            row("Alter Wert") = standortConv.Convert(row("Alter Wert").ToString, GetType(String), Nothing, Globalization.CultureInfo.CurrentCulture)
                        Catch ex As Exception
                        End Try
                    Case "okategorie", "kategorie"
                        Try
                            row("Neuer Wert") = kategorieCons.Convert(row("Neuer Wert").ToString, GetType(String), Nothing, Globalization.CultureInfo.CurrentCulture)
                            row("Alter Wert") = kategorieCons.Convert(row("Alter Wert").ToString, GetType(String), Nothing, Globalization.CultureInfo.CurrentCulture)
                        Catch ex As Exception
                        End Try
                    Case "firma"
                        Try
                            row("Neuer Wert") = firmaConv.Convert(row("Neuer Wert").ToString, GetType(String), Nothing, Globalization.CultureInfo.CurrentCulture)
                            row("Alter Wert") = firmaConv.Convert(row("Alter Wert").ToString, GetType(String), Nothing, Globalization.CultureInfo.CurrentCulture)
                        Catch ex As Exception
                        End Try
                    Case "bereich"
                        Try
                            row("Neuer Wert") = bereichConv.Convert(row("Neuer Wert").ToString, GetType(String), Nothing, Globalization.CultureInfo.CurrentCulture)
                            row("Alter Wert") = bereichConv.Convert(row("Alter Wert").ToString, GetType(String), Nothing, Globalization.CultureInfo.CurrentCulture)
                        Catch ex As Exception
                        End Try
                    Case "bearbeiter", "auftraggeber", "ausfuehrende"
                        Try
                            row("Neuer Wert") = pnrConv.Convert(row("Neuer Wert").ToString, GetType(String), Nothing, Globalization.CultureInfo.CurrentCulture)
                            row("Alter Wert") = pnrConv.Convert(row("Alter Wert").ToString, GetType(String), Nothing, Globalization.CultureInfo.CurrentCulture)
                        Catch ex As Exception
                        End Try
                    Case "art_uid", "dringlichkeit", "gefaehrdung", "gewerk"
                        Try
                            row("Neuer Wert") = lookupConv.Convert(row("Neuer Wert").ToString, GetType(String), Nothing, Globalization.CultureInfo.CurrentCulture)
                            row("Alter Wert") = lookupConv.Convert(row("Alter Wert").ToString, GetType(String), Nothing, Globalization.CultureInfo.CurrentCulture)
                        Catch ex As Exception
                        End Try
                    Case "firmapostid", "firmaansprechid"
                        Try
                            row("Neuer Wert") = ansprechpartnerConv.Convert(row("Neuer Wert").ToString, GetType(String), Nothing, Globalization.CultureInfo.CurrentCulture)
                            row("Alter Wert") = ansprechpartnerConv.Convert(row("Alter Wert").ToString, GetType(String), Nothing, Globalization.CultureInfo.CurrentCulture)
                        Catch ex As Exception
                        End Try
                    ' Project ids and any other field are shown exactly as stored.
                    Case "projektid"
                    Case Else
                End Select
                ' A user name such as "abc@xyz" is cut to "abc" before the first "@" and looked up
                ' as a uid; names without "@" stay as they are.
                If row("benutzer").ToString().Contains("@") Then
                    Try
                        Dim tmp As String = row("benutzer").ToString
                        Dim uc As String = tmp.Substring(0, tmp.IndexOf("@"))
                        row("benutzer") = pnrConvPure.Convert(uc, GetType(String), Nothing, Globalization.CultureInfo.CurrentCulture)
                    Catch ex As Exception
                    End Try
                End If
            Next
        End If
        Return history
    End Function


    'Es werden immer alle Spalten der Tabellen zurückgegeben +  einem Datensatz (row) je ATV_Status wenn für einen Mangel mehrere ATV/Zuweisungen vorliegen
    Public Shared Function GetMaengelInfo(ds As TORTERIO.XMLStructure.TORTERIODataSource, maengelUids As List(Of Guid)) As DataTable

        'Gets all fields of table ------------------------------------------------------------------------
        Dim sql As String
        ' Guid.ToString gives the 36-character lower-case form, which fits varchar(36) and the
        ' lower() comparison in the query; Nothing or an empty list sends DBNull instead of a
        ' string.
        Dim smaengelUid As Object = If((maengelUids?.Count > 0), String.Join(";", maengelUids), DBNull.Value)
        ' The table variable has a primary key on id, so the list must hold no repeated GUID,
        ' since a duplicate would be rejected on insert.
        sql = "declare @MangelUidTab as table(id varchar(36) primary key (id))" & vbCrLf &
              "							insert into @MangelUidTab" & vbCrLf &
              "							select * from dbo.spSplitString(@muid,';')" & vbCrLf &
              vbCrLf &
              "						select * " & vbCrLf &
              "						from qrr_ATV_Baumangel" & vbCrLf &
              "						where (lower(mangel_MANGEL_UID) in (select id from @MangelUidTab))" & vbCrLf

        Dim pars1 As DbParameter = ds.GetNewParameter("@muid", smaengelUid)

        ' The view may return several rows per Mangel, so callers must not assume one row per uid.
        Dim qData As DataTable = ds.RunQuery(sql, pars1)

        Return qData

    End Function

End Class
