' Loads art inventory rows from T_KU_INVENTAR for a comma-separated ID list and wraps them in a
' DataSet named "KUI" under the table name "Kunst". GetKunstUniverse calls GetKunstUniverseData,
' whose column aliases carry a kui_ prefix and a type tag such as num, txt, dez or dat.
Imports System.Data.Common
Imports TORTERIO.XMLStructure

Public Class FMKunst

#Region "Universe"
	Public Shared Function GetKunstUniverseData(ds As TORTERIODataSource, parameterList As String) As DataTable
		Dim params As New List(Of DbParameter)
		Dim sql As String
		sql = "
					select 
					kui.[ID] as [kui_num_ID], 
					kui.[Anlage] as [kui_txt_Anlage], 
					kui.[UNr] as [kui_num_UNr], 
					kui.[InventarNr] as [kui_txt_InventarNr], 
					kui.[Bezeichnung] as [kui_txt_Bezeichnung], 
					kui.[Kuenstler] as [kui_txt_Kuenstler], 
					kui.[Art] as [kui_txt_Art], 
					kui.[Abmessung] as [kui_txt_Abmessung], 
					kui.[Kostenstelle] as [kui_txt_Kostenstelle], 
					kui.[SerialNr] as [kui_txt_SerialNr], 
					kui.[Ord1] as [kui_num_Ord1], 
					kui.[Standort] as [kui_txt_Standort], 
					kui.[DatumAktivierung] as [kui_txt_DatumAktivierung], 
					kui.[Wert_Ansch] as [kui_dez_Wert_Ansch], 
					kui.[Wert_kumulAfa] as [kui_dez_Wert_kumulAfa], 
					kui.[Wert_Buchwert] as [kui_dez_Wert_Buchwert], 
					kui.[RKV_ID] as [kui_txt_RKV_ID], 
					kui.[RAUM_ID] as [kui_txt_RAUM_ID], 
					kui.[Lieferant] as [kui_txt_Lieferant], 
					kui.[Hersteller] as [kui_txt_Hersteller], 
					kui.[SAPOrt] as [kui_txt_SAPOrt], 
					kui.[raumnr] as [kui_txt_raumnr], 
					kui.[bemerkung] as [kui_txt_bemerkung], 
					kui.[pnr] as [kui_txt_pnr], 
					kui.[Wert_Verkehrswert] as [kui_dez_Wert_Verkehrswert], 
					kui.[Datum_Verkehrswert] as [kui_dat_Datum_Verkehrswert],
					kui.[Kategorie] as [kui_txt_Kategorie] 
					from T_KU_INVENTAR kui
					where id in (@plist)
					
"

		Dim idList As New List(Of String)
		' Each item is trimmed of spaces and single quotes and kept only if it parses as a Long.
		' For example, "'12', 7,abc" becomes "12,7". A null list is treated as empty.
		For Each item As String In If(parameterList, String.Empty).Split(","c)
			Dim id As Long
			If Long.TryParse(item.Trim().Trim("'"c), id) Then idList.Add(id.ToString())
		Next

		' The parsed IDs replace @plist as literal text rather than being passed as a parameter.
		sql = sql.Replace("@plist", String.Join(",", idList))

		' Runs the query with a timeout value of 600.
		Dim retDT As DataTable = ds.RunQueryTimeOut(sql, 600)

		Return retDT

	End Function

	Public Shared Function GetKunstUniverse(ds As TORTERIODataSource, params As String) As DataSet
		Dim module_ds As New DataSet("KUI")
		Dim module_dt As DataTable
		Dim module_doctype As String

		module_doctype = KunstUniTableNames.Kunst

		module_dt = GetKunstUniverseData(ds, params)

		' The table is added only when it has rows, so an empty or missing result yields a DataSet
		' with no tables.
		If module_dt?.Rows.Count > 0 Then
			module_dt.TableName = module_doctype.ToString
			module_ds.Tables.Add(module_dt)
		End If

		Return module_ds
	End Function

#End Region

	Public Structure KunstUniTableNames
		Public Const Kunst = "Kunst"
	End Structure

End Class
