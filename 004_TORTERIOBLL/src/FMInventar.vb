''' <summary>
''' Loads the SAP inventory table from the data source and returns it either as a bare DataTable or
''' inside a DataSet. GetInventarData runs one fixed select whose column aliases carry the prefix
''' inv_ plus a type marker (txt, wahr, dat, dez) ahead of the source column name.
''' GetInventarUniverse calls it, names the result Inventar and adds it only when rows came back.
''' </summary>
Public Class FMInventar
    Public Structure InventarUniTableNames
        Public Const Inventar As String = "Inventar"
    End Structure

    Public Shared Function GetInventarData(ByVal ds As XMLStructure.TORTERIODataSource) As DataTable
        ' The three left joins add no selected columns, so every inventory row is kept. A key that
        ' matches several rows in a joined table repeats the inventory row. The property key is
        ' the first six characters of IXFMS_RKVID and the object key is the three characters from
        ' position 8, so for 000000-000-000 the keys are 000000 and 000.
        Dim sQuery As String = "
                    select inv.[Anlagennummer] as [inv_txt_Anlagennummer], 
                    inv.[Anlagenunternummer] as [inv_txt_Anlagenunternummer], 
                    inv.[Kostenstelle] as [inv_txt_Kostenstelle], 
                    inv.[Verantw_Kostenstelle] as [inv_txt_Verantw_Kostenstelle], 
                    inv.[Standort] as [inv_txt_Standort], 
                    inv.[Anlagenklasse] as [inv_txt_Anlagenklasse], 
                    inv.[Aktivierungsdatum] as [inv_txt_Aktivierungsdatum], 
                    inv.[Zuweisungsdatum] as [inv_txt_Zuweisungsdatum], 
                    inv.[Inventarnummer] as [inv_txt_Inventarnummer], 
                    inv.[Bezeichnung] as [inv_txt_Bezeichnung], 
                    inv.[Bezeichnung 2] as [inv_txt_Bezeichnung 2], 
                    inv.[Seriennummer] as [inv_txt_Seriennummer], 
                    inv.[Anforderungsnummer] as [inv_txt_Anforderungsnummer], 
                    inv.[Hierarchiebereich] as [inv_txt_Hierarchiebereich], 
                    inv.[ORG] as [inv_txt_ORG], 
                    inv.[AEND_AKOSTENSTELLE] as [inv_txt_AEND_AKOSTENSTELLE], 
                    inv.[IXFMS_RKVID] as [inv_txt_IXFMS_RKVID], 
                    inv.[NICHT_GEFUNDEN] as [inv_wahr_NICHT_GEFUNDEN], 
                    inv.[Barcode] as [inv_txt_Barcode], 
                    inv.[ORGBEZ] as [inv_txt_ORGBEZ], 
                    inv.[VONDAT] as [inv_dat_VONDAT], 
                    inv.[mac] as [inv_txt_mac], 
                    inv.[typ] as [inv_txt_typ], 
                    inv.[nummer] as [inv_txt_nummer], 
                    inv.[AWERT] as [inv_dez_AWERT], 
                    inv.[RWERT] as [inv_dez_RWERT] 
                    from T_UM_INVENTAR_SAP inv
                    left join QRR_RAUM qrr on qrr.RKV_ID = inv.IXFMS_RKVID
                    left join T_LIEGENSCHAFT lieg on lieg.LIEGID = left(inv.IXFMS_RKVID,6)
                    left join T_OBJEKT obj on obj.LIEGID = lieg.LIEGID and obj.OBJID =     SUBSTRING(inv.IXFMS_RKVID,8,3)
                    
"
        ' The value 600 is passed as the query time-out, and the resulting table is returned
        ' unchanged.
        Dim dt As DataTable = ds.RunQueryTimeOut(sQuery, 600)

        Return dt
    End Function

    Public Shared Function GetInventarUniverse(ByVal ds As XMLStructure.TORTERIODataSource) As DataSet
        Dim dsInv As New DataSet("inv")

        Dim dt As DataTable = GetInventarData(ds)
        ' A null or empty result leaves the DataSet without tables, so callers must check
        ' Tables.Count before reading Inventar.
        If Not dt Is Nothing AndAlso dt.Rows.Count > 0 Then
            dt.TableName = InventarUniTableNames.Inventar.ToString
            dsInv.Tables.Add(dt)
        End If

        Return dsInv
    End Function

End Class
