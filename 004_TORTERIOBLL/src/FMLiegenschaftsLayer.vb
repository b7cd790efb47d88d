' Data-access layer for properties (Liegenschaften). Shared functions build SQL against
' T_LIEGENSCHAFT, T_OBJEKT, plot-assignment, area and reference-value tables through a
' TORTERIODataSource, and return DataTables, single values or the nested data classes. Several
' functions are WebFunction endpoints whose named security function checks module-wide or
' property-dependent policies before they run. GetLiegDetails is the main read path: it maps the
' T_LIEGENSCHAFT row into Liegenschaftsmanagement_Liegenschaft, then gathers document categories,
' the responsibility tree, secondary addresses, plot data and area figures from the helpers below.
' SaveLiegenschaft writes that class back through InsertUpateManager. Many queries match property
' ids on their first six characters and embed strings with single quotes doubled, while a few bind
' DbParameters.
Imports System.Data.Common
Imports TORTERIO.XMLStructure
Imports Secure.Interface
Imports TORTERIO.BLL.WebApiBase
Imports System.Globalization

''' <summary>
''' Every function of this class is Shared and keeps no state between calls; the nested classes
''' carry data to and from the web endpoints.
''' </summary>
Public Class FMLiegenschaftsLayer

	''' <summary>
	''' Policy key passed to GetInheritedSecPolicy and GetInheritedSecPolicyProjectDependend by the
	''' read and write checks below, so changing it changes which policies apply.
	''' </summary>
	Public Const ProvidedName = "Liegenschaftsmanagement"
	''' <summary>
	''' Second policy key, read only in SelectLiegList, where read access on either key keeps a row
	''' visible.
	''' </summary>
	Public Const ProvidedNameFMSTree = "FMSBaum"


	''' <summary>
	''' Tree node for GetObjektbetreuungBrandschutz: Art is the label, Objekt the resolved person
	''' names and childnodes the next level; the root node leaves Art empty.
	''' </summary>
	Public Class ObjektBetreuungNode
		Public Property Art As String

		Public Property Objekt As String

		Public Property childnodes As New List(Of ObjektBetreuungNode)
	End Class

	''' <summary>
	''' Name/value tree node for GetNebenAdressen; both strings start empty, so a leaf without data
	''' carries "" rather than Nothing.
	''' </summary>
	Public Class NebenAdressenNode
		Public Property name As String = ""
		Public Property wert As String = ""
		Public Property childnodes As New List(Of NebenAdressenNode)
	End Class

	''' <summary>
	''' Plot summary built by GetGrundStueckDaten: every field is display text, the first two as ";
	''' "-joined lists and the area already formatted with its unit.
	''' </summary>
	<WebDataType()>
	Public Class Liegenschaftsmanagement_GrundStuecksDaten
		Public Property GrundStNr As String
		Public Property Einlagezahl As String
		Public Property GrundStFlaecheltGrundbuch As String
	End Class
	''' <summary>
	''' Top level of the document category tree; IsSubKat False here and True on the sub-category
	''' class lets a consumer tell the two node kinds apart in one list.
	''' </summary>
	Public Class Liegenschaftsmanagement_DokumentKategorie
		Public Property IsSubKat As Boolean = False
		Public Property visible As Boolean = True
		Public Property Kategorie As String
		Public Property Nodes As New List(Of Liegenschaftsmanagement_DokumentSubKategorien)
	End Class
	''' <summary>
	''' Leaf holding the document count for one category/word pair; AllowWrite is copied from the
	''' module-wide policy, so every leaf of one response carries the same value.
	''' </summary>
	Public Class Liegenschaftsmanagement_DokumentSubKategorien
		Public Property AllowWrite As Boolean
		Public Property Kategorie As String
		Public Property IsSubKat As Boolean = True
		Public Property visible As Boolean = True
		Public Property DocAnzahl As Integer
		Public Property WID As Integer
		Public Property CAT As Integer
	End Class
	''' <summary>
	''' One line of the area overview from GetFMFlaechen; anzahl and summe are preformatted strings,
	''' and anzahl stays empty for lines that only have a total.
	''' </summary>
	Public Class Liegenschaftmanagement_FMFlaeche
		Public Property gewerkName As String
		Public Property anzahl As String
		Public Property summe As String
	End Class
	''' <summary>
	''' Editable property record: the DataRow constructor reads it from T_LIEGENSCHAFT and
	''' AddDataParameters writes it back. Datum_erinnerung, Datum_verk, Datum_sach and Datum_grund
	''' are stored as 12-character text in the table but held as Date? here.
	''' </summary>
	<WebDataType()>
	Public Class Liegenschaftsmanagement_Liegenschaft
		Public Property LIEGID As String
		Public Property LFNR As String
		Public Property MAPPEN_NR As String
		Public Property Wirtschaftskoerper As String
		Public Property Strasse As String
		Public Property PLZ As String
		Public Property Ort As String
		Public Property Hausnr As String
		Public Property SAP_ANLAGEN_NR As String
		Public Property Objekttyp As String
		Public Property Eigentuemer As String

		Public Property Verkehrswert As Double?
		Public Property SACHWERTSCHAETZUNG As Double?
		Public Property GRUNDWERT As Double?

		Public Property Besonderes As String
		Public Property x_Koord As String
		Public Property y_Koord As String
		Public Property Anmerkung As String
		Public Property Datum_erinnerung As Date?
		Public Property Strasse_1 As String
		Public Property Hausnr_1 As String
		Public Property Strasse_2 As String
		Public Property Hausnr_2 As String
		Public Property Strasse_3 As String
		Public Property Hausnr_3 As String
		Public Property Strasse_4 As String
		Public Property Hausnr_4 As String
		Public Property Strasse_5 As String
		Public Property Hausnr_5 As String
		Public Property Datum_verk As Date?
		Public Property Datum_sach As Date?
		Public Property Datum_grund As Date?
		Public Property VER_BEMERKUNG As String
		Public Property DORIS_LINK As String
		Public Property SAPNr As String
		Public Property KBEZ As String
		Public Property Aufgelassen As Date?
		Public Property KBEZ2 As String
		Public Property Homepage As String
		Public Property Name_Bezirk As String
		Public Property Name_Gemeinde As String
		Public Property Name_KG As String
		Public Property Nummer_KG As String
		Public Property GFZ As String
		Public Property EZNR As String
		Public Property GSTNR As String
		Public Property GSTFL As Double?
		Public Property LiegWidmung As String
		Public Property KontaktLiegenschaft As String
		Public Property buchwert As Decimal?
		Public Property bodenwert As Decimal?
		Public Property datum_buchwert As Date?
		Public Property datum_bodenwert As Date?

		Public Sub New()
		End Sub
		''' <summary>
		''' Reads each column by name, so the row must contain all listed columns or the DataRow
		''' indexer throws; GetLiegDetails passes a SELECT * row. Text columns become "" for DBNull
		''' through ToString.
		''' </summary>
		Public Sub New(ByVal dr As DataRow)
			LIEGID = dr("LIEGID").ToString
			LFNR = dr("LFNR").ToString
			MAPPEN_NR = dr("MAPPEN_NR").ToString
			Wirtschaftskoerper = dr("Wirtschaftskoerper").ToString
			Strasse = dr("Strasse").ToString
			PLZ = dr("PLZ").ToString
			Ort = dr("Ort").ToString
			SAP_ANLAGEN_NR = dr("SAP_ANLAGEN_NR").ToString
			Objekttyp = dr("Objekttyp").ToString
			Eigentuemer = dr("Eigentuemer").ToString

			' Nullable numerics go through FMCommon.CheckDBNull with Nothing as fallback, which
			' keeps an empty database value apart from 0.
			Verkehrswert = FMCommon.CheckDBNull(Of Double?)(dr("Verkehrswert"), Nothing)
			SACHWERTSCHAETZUNG = FMCommon.CheckDBNull(Of Double?)(dr("SACHWERTSCHAETZUNG"), Nothing)
			GRUNDWERT = FMCommon.CheckDBNull(Of Double?)(dr("GRUNDWERT"), Nothing)

			Besonderes = dr("Besonderes").ToString
			x_Koord = dr("x_Koord").ToString
			y_Koord = dr("y_Koord").ToString
			Anmerkung = dr("Anmerkung").ToString
			' Text date parsed by FromLiegDate; any value that is not a parsable 12-character
			' string becomes Nothing.
			Datum_erinnerung = FromLiegDate(dr("Datum_erinnerung").ToString)
			Hausnr = dr("Hausnr").ToString
			Strasse_1 = dr("Strasse_1").ToString
			Hausnr_1 = dr("Hausnr_1").ToString
			Strasse_2 = dr("Strasse_2").ToString
			Hausnr_2 = dr("Hausnr_2").ToString
			Strasse_3 = dr("Strasse_3").ToString
			Hausnr_3 = dr("Hausnr_3").ToString
			Strasse_4 = dr("Strasse_4").ToString
			Hausnr_4 = dr("Hausnr_4").ToString
			Strasse_5 = dr("Strasse_5").ToString
			Hausnr_5 = dr("Hausnr_5").ToString
			Datum_verk = FromLiegDate(dr("Datum_verk").ToString)
			Datum_sach = FromLiegDate(dr("Datum_sach").ToString)
			Datum_grund = FromLiegDate(dr("Datum_grund").ToString)
			VER_BEMERKUNG = dr("VER_BEMERKUNG").ToString
			DORIS_LINK = dr("DORIS_LINK").ToString
			SAPNr = dr("SAPNr").ToString
			KBEZ = dr("KBEZ").ToString
			' Aufgelassen and the two value dates are handed to CheckDBNull as Date?, unlike the
			' four text dates that go through FromLiegDate.
			Aufgelassen = FMCommon.CheckDBNull(Of Date?)(dr("Aufgelassen"), Nothing)
			KBEZ2 = dr("KBEZ2").ToString
			Homepage = dr("Homepage").ToString
			Name_Bezirk = dr("Name_Bezirk").ToString
			Name_Gemeinde = dr("Name_Gemeinde").ToString
			Name_KG = dr("Name_KG").ToString
			Nummer_KG = dr("Nummer_KG").ToString
			GFZ = dr("GFZ").ToString
			EZNR = dr("EZNR").ToString
			GSTNR = dr("GSTNR").ToString
			GSTFL = FMCommon.CheckDBNull(Of Double?)(dr("GSTFL"), Nothing)
			LiegWidmung = dr("LiegWidmung").ToString
			KontaktLiegenschaft = dr("KontaktLiegenschaft").ToString
			buchwert = FMCommon.CheckDBNull(Of Decimal?)(dr("buchwert"), Nothing)
			bodenwert = FMCommon.CheckDBNull(Of Decimal?)(dr("bodenwert"), Nothing)
			datum_buchwert = FMCommon.CheckDBNull(Of Date?)(dr("datum_buchwert"), Nothing)
			datum_bodenwert = FMCommon.CheckDBNull(Of Date?)(dr("datum_bodenwert"), Nothing)
		End Sub

		''' <summary>
		''' Turns the 12-character text written by ToLiegDate back into a date by inserting
		''' separators: ABCDEFGHIJKL becomes ABCD.EF.GH IJ:KL, which CDate parses with the current
		''' culture. Blank text, any other length or an unparsable result yields Nothing, and the
		''' exception is swallowed.
		''' </summary>
		Private Shared Function FromLiegDate(ByVal valStr As String) As Date?
			If Not String.IsNullOrWhiteSpace(valStr) And valStr.Length = 12 Then
				Try
					Dim dateconverted As String
					' Each Insert shifts the later characters, so positions 7, 10 and 13 already
					' account for the separators added before.
					dateconverted = valStr.Insert(4, ".")
					dateconverted = dateconverted.Insert(7, ".")
					dateconverted = dateconverted.Insert(10, " ")
					dateconverted = dateconverted.Insert(13, ":")
					Return CDate(dateconverted)
				Catch ex As Exception

				End Try
			End If
			Return Nothing
		End Function

		''' <summary>
		''' Adds one parameter per column except LIEGID, which is never written; the row to update
		''' is chosen by the caller's where parameter. Strings go through NullIfNothing, nullable
		''' numbers and dates become DBNull.Value when empty, and the text dates are formatted by
		''' ToLiegDate.
		''' </summary>
		Public Sub AddDataParameters(insUpt As InsertUpateManager)
			insUpt.AddDataParameter("LFNR", insUpt.NullIfNothing(LFNR))
			insUpt.AddDataParameter("MAPPEN_NR", insUpt.NullIfNothing(MAPPEN_NR))
			insUpt.AddDataParameter("Wirtschaftskoerper", insUpt.NullIfNothing(Wirtschaftskoerper))
			insUpt.AddDataParameter("Strasse", insUpt.NullIfNothing(Strasse))
			insUpt.AddDataParameter("PLZ", insUpt.NullIfNothing(PLZ))
			insUpt.AddDataParameter("Ort", insUpt.NullIfNothing(Ort))
			insUpt.AddDataParameter("SAP_ANLAGEN_NR", insUpt.NullIfNothing(SAP_ANLAGEN_NR))
			insUpt.AddDataParameter("Objekttyp", insUpt.NullIfNothing(Objekttyp))
			insUpt.AddDataParameter("Eigentuemer", insUpt.NullIfNothing(Eigentuemer))

			insUpt.AddDataParameter("Verkehrswert", DoubleToDBNull(Verkehrswert))
			insUpt.AddDataParameter("SACHWERTSCHAETZUNG", DoubleToDBNull(SACHWERTSCHAETZUNG))
			insUpt.AddDataParameter("GRUNDWERT", DoubleToDBNull(GRUNDWERT))

			insUpt.AddDataParameter("Besonderes", insUpt.NullIfNothing(Besonderes))
			insUpt.AddDataParameter("x_Koord", insUpt.NullIfNothing(x_Koord))
			insUpt.AddDataParameter("y_Koord", insUpt.NullIfNothing(y_Koord))
			insUpt.AddDataParameter("Anmerkung", insUpt.NullIfNothing(Anmerkung))
			' Written in the same 12-character form FromLiegDate reads, so seconds are lost on a
			' save and reload.
			insUpt.AddDataParameter("Datum_erinnerung", ToLiegDate(Datum_erinnerung))
			insUpt.AddDataParameter("Hausnr", insUpt.NullIfNothing(Hausnr))
			insUpt.AddDataParameter("Strasse_1", insUpt.NullIfNothing(Strasse_1))
			insUpt.AddDataParameter("Hausnr_1", insUpt.NullIfNothing(Hausnr_1))
			insUpt.AddDataParameter("Strasse_2", insUpt.NullIfNothing(Strasse_2))
			insUpt.AddDataParameter("Hausnr_2", insUpt.NullIfNothing(Hausnr_2))
			insUpt.AddDataParameter("Strasse_3", insUpt.NullIfNothing(Strasse_3))
			insUpt.AddDataParameter("Hausnr_3", insUpt.NullIfNothing(Hausnr_3))
			insUpt.AddDataParameter("Strasse_4", insUpt.NullIfNothing(Strasse_4))
			insUpt.AddDataParameter("Hausnr_4", insUpt.NullIfNothing(Hausnr_4))
			insUpt.AddDataParameter("Strasse_5", insUpt.NullIfNothing(Strasse_5))
			insUpt.AddDataParameter("Hausnr_5", insUpt.NullIfNothing(Hausnr_5))
			insUpt.AddDataParameter("Datum_verk", ToLiegDate(Datum_verk))
			insUpt.AddDataParameter("Datum_sach", ToLiegDate(Datum_sach))
			insUpt.AddDataParameter("Datum_grund", ToLiegDate(Datum_grund))
			insUpt.AddDataParameter("VER_BEMERKUNG", insUpt.NullIfNothing(VER_BEMERKUNG))
			insUpt.AddDataParameter("DORIS_LINK", insUpt.NullIfNothing(DORIS_LINK))
			insUpt.AddDataParameter("SAPNr", insUpt.NullIfNothing(SAPNr))
			insUpt.AddDataParameter("KBEZ", insUpt.NullIfNothing(KBEZ))
			insUpt.AddDataParameter("Aufgelassen", DateToDBNull(Aufgelassen))
			insUpt.AddDataParameter("KBEZ2", insUpt.NullIfNothing(KBEZ2))
			insUpt.AddDataParameter("Homepage", insUpt.NullIfNothing(Homepage))
			insUpt.AddDataParameter("Name_Bezirk", insUpt.NullIfNothing(Name_Bezirk))
			insUpt.AddDataParameter("Name_Gemeinde", insUpt.NullIfNothing(Name_Gemeinde))
			insUpt.AddDataParameter("Name_KG", insUpt.NullIfNothing(Name_KG))
			insUpt.AddDataParameter("Nummer_KG", insUpt.NullIfNothing(Nummer_KG))
			insUpt.AddDataParameter("GFZ", insUpt.NullIfNothing(GFZ))
			insUpt.AddDataParameter("EZNR", insUpt.NullIfNothing(EZNR))
			insUpt.AddDataParameter("GSTNR", insUpt.NullIfNothing(GSTNR))
			insUpt.AddDataParameter("GSTFL", DoubleToDBNull(GSTFL))
			insUpt.AddDataParameter("LiegWidmung", insUpt.NullIfNothing(LiegWidmung))
			insUpt.AddDataParameter("KontaktLiegenschaft", insUpt.NullIfNothing(KontaktLiegenschaft))
			insUpt.AddDataParameter("buchwert", DecimalToDBNull(buchwert))
			insUpt.AddDataParameter("bodenwert", DecimalToDBNull(bodenwert))
			insUpt.AddDataParameter("datum_buchwert", DateToDBNull(datum_buchwert))
			insUpt.AddDataParameter("datum_bodenwert", DateToDBNull(datum_bodenwert))
		End Sub

		''' <summary>
		''' Inverse of FromLiegDate; an empty date becomes DBNull.Value so the column is cleared.
		''' </summary>
		Private Shared Function ToLiegDate(ByVal val As Date?) As Object
			If val.HasValue Then
				Try
					Return Format(val.Value, "yyyyMMddHHmm")
				Catch ex As Exception
				End Try
			End If
			Return DBNull.Value
		End Function
		''' <summary>
		''' These helpers hand an empty nullable over as DBNull.Value so the parameter carries an
		''' explicit SQL NULL.
		''' </summary>
		Private Shared Function DoubleToDBNull(ByVal val As Double?) As Object
			If val.HasValue Then
				Return val.Value
			End If
			Return DBNull.Value
		End Function
		Private Shared Function DecimalToDBNull(ByVal val As Decimal?) As Object
			If val.HasValue Then
				Return val.Value
			End If
			Return DBNull.Value
		End Function
		Private Shared Function DateToDBNull(ByVal val As Date?) As Object
			If val.HasValue Then
				Return val.Value
			End If
			Return DBNull.Value
		End Function

	End Class

	''' <summary>
	''' Response of GetLiegDetails. ObjektBetreuung and NebenAdressen are typed Object but receive
	''' the root ObjektBetreuungNode and NebenAdressenNode trees; Liegenschaft stays Nothing when
	''' the id has no T_LIEGENSCHAFT row.
	''' </summary>
	<WebDataType()>
	Public Class Liegenschaftsmanagement_LiegDetailsData
		Public Property Liegenschaft As Liegenschaftsmanagement_Liegenschaft
		Public Property DokumentKategorien As List(Of Liegenschaftsmanagement_DokumentKategorie)
		Public Property ObjektBetreuung As Object
		Public Property NebenAdressen As Object
		Public Property GrundStuecksDaten As Liegenschaftsmanagement_GrundStuecksDaten
		Public Property FMFlaechen As List(Of Liegenschaftmanagement_FMFlaeche)

	End Class


	''' <summary>
	''' Table names given to the two DataTables in the DataSet built by GetLigUniverse.
	''' </summary>
	Public Structure LigUniTableNames
		Public Const Liegenschaften = "Liegenschaften"
		Public Const Zuweisungen = "Manuelle_Grundstueckszuweisung"
	End Structure


	''' <summary>
	''' Count and total Area of current items (END_DATE null) for one Gewerk id and a six-character
	''' property prefix. The HAVING clause fixes both group keys, so at most one row comes back,
	''' with SumArea in column 1 as GetFMFlaechen reads it. GetData replaces the ~~GID~~ and
	''' ~~LIEGID~~ tokens.
	''' </summary>
	Private Const sqlCountArea As String = "SELECT Count(left(T_ITEMS_AREA.RKV_ID,6)) AS Cnt, Sum(Area) As SumArea FROM T_ITEMS_AREA WHERE END_DATE is Null " &
					  "GROUP BY T_ITEMS_AREA.GEWERK_ID, left(T_ITEMS_AREA.RKV_ID,6) HAVING (((T_ITEMS_AREA.GEWERK_ID)=~~GID~~) AND (left(T_ITEMS_AREA.RKV_ID,6)='~~LIEGID~~'));"

	''' <summary>
	''' Same query with an IN list for ~~GID~~; grouping stays per Gewerk, so one row can come back
	''' for each listed id that has items.
	''' </summary>
	Private Const sqlCountAreaMultiGID As String = "SELECT Count(left(T_ITEMS_AREA.RKV_ID,6)) AS Cnt, Sum(Area) As SumArea FROM T_ITEMS_AREA WHERE END_DATE is Null " &
					  "GROUP BY T_ITEMS_AREA.GEWERK_ID, left(T_ITEMS_AREA.RKV_ID,6) HAVING (((T_ITEMS_AREA.GEWERK_ID) in (~~GID~~)) AND (left(T_ITEMS_AREA.RKV_ID,6)='~~LIEGID~~'));"

	''' <summary>
	''' Builds a display label for a property id from three sources in turn: T_LIEGENSCHAFT, then an
	''' fmsproject name, then the standort of T_ABM_ZusaetzlicheBereiche. Any exception, including
	''' an id shorter than six characters, yields an empty string.
	''' </summary>
	Public Shared Function GetLiegDaten(ByVal ds As TORTERIODataSource, ByVal liegid As String, ByVal AnzeigeStrNr As Boolean, ByVal AnzeigeOrtPlz As Boolean) As String
		Try
			Dim liegStr As String = ""
			' Only the first six characters identify the property, so a longer room or object key
			' can be passed.
			liegid = liegid.Substring(0, 6)
			' Street/number and postcode/place are concatenated in SQL; under SQL Server's default
			' null handling a null part makes the whole column null, and the segment then appears
			' empty.
			Dim SQL As String = "select wirtschaftskoerper,strasse + ' ' + hausnr as strasse, plz + ' ' + ort as ort  from t_liegenschaft where liegid ='" & Replace(liegid, "'", "''") & "'"
			Dim dt As DataTable = ds.RunQuery(SQL)
			If dt.Rows.Count > 0 Then
				Dim dr As DataRow = dt.Rows(0)
				liegStr &= dr("wirtschaftskoerper").ToString
				' With both flags set the label reads Wirtschaftskoerper, street and number,
				' postcode and place, separated by ", "; with both flags off it is the
				' Wirtschaftskoerper alone.
				If AnzeigeStrNr Then liegStr &= ", " & dr("strasse").ToString
				If AnzeigeOrtPlz Then liegStr &= ", " & dr("ort").ToString
			Else
				SQL = "select name from fmsproject where rkv_key ='" & Replace(liegid, "'", "''") & "'"
				dt = ds.RunQuery(SQL)
				If Not dt Is Nothing AndAlso dt.Rows.Count > 0 Then
					Dim dr As DataRow = dt.Rows(0)
					liegStr = dr("name").ToString
				Else
					' Last fallback; if GetValue returns DBNull, CStr throws and the catch returns
					' an empty string.
					liegStr = CStr(ds.GetValue("select standort from T_ABM_ZusaetzlicheBereiche where rkv_id='" & Replace(liegid, "'", "''") & "'"))
				End If
			End If
			Return liegStr
		Catch ex As Exception
			Return String.Empty
		End Try

	End Function

	''' <summary>
	''' One row with total window area and count for the property prefix. Single products above
	''' 1,000,000 add 0 but are still counted: 1200×1500 = 1,800,000 adds nothing, 1000×900 =
	''' 900,000 is summed. GetFMFlaechen divides the total by 10000.
	''' </summary>
	Public Shared Function GetData_FensterSum(ds As TORTERIODataSource, liegId As String) As DataTable
		Return ds.RunQuery("Select sum(case when weite_float*hoehe_float > 1000000 then 0 else weite_float*hoehe_float end) as summe,count(*) as cnt from qrr_fenster where  Left(RKV_ID,6)='" & Replace(liegId, "'", "''") & "'")
	End Function

	''' <summary>
	''' Door total without a cap on single products; same row shape (summe, cnt) as
	''' GetData_FensterSum.
	''' </summary>
	Public Shared Function GetData_TuerenSum(ds As TORTERIODataSource, liegId As String) As DataTable
		Return ds.RunQuery("Select sum( breite_float*hoehe_float) as summe, count(*) as cnt from qrr_tuer where  Left(RKV_ID,6)='" & Replace(liegId, "'", "''") & "'")
	End Function

	''' <summary>
	''' Property list with computed columns: number of assigned plots, number of sale records shown
	''' as "(n)", plot area summed from numeric FLAECHE values with the decimal point turned into a
	''' comma (falling back to gstfl), and comma-terminated lists of object uses, object addresses
	''' and plot numbers built with FOR XML PATH(''). On failure an empty DataTable without columns
	''' is returned.
	''' </summary>
	Public Shared Function GetLiegenschaften(ByVal ds As TORTERIODataSource, ByVal ShowOnlyActiveLiegs As Boolean) As DataTable
		Try
			Dim SQL As String = "
			SELECT t_liegenschaft.ID, t_liegenschaft.LIEGID,  t_liegenschaft.Objekttyp,  t_liegenschaft.Eigentuemer,
				t_liegenschaft.Strasse + ' ' + t_liegenschaft.Hausnr + ' ' + t_liegenschaft.PLZ + ' ' + t_liegenschaft.Ort AS adresse, 
				t_liegenschaft.Wirtschaftskoerper, t_liegenschaft.DORIS_LINK, t_liegenschaft.homepage,name_bezirk,mappen_nr,
				--IIf(t_lieggrst.liegcntgg Is Null,0,t_lieggrst.liegcntgg) AS liegcnt, 
				liegcnt = 
				CASE t_lieggrst.liegcntgg
					WHEN NULL THEN 0
					ELSE t_lieggrst.liegcntgg
				END,
				--iif(t_liegver.liegvercnt is null,null,'(' + t_liegver.liegvercnt + ')') as liegvercntform,
				liegvercntform =
				CASE t_liegver.liegvercnt
					WHEN NULL THEN NULL
					ELSE '(' + Cast(t_liegver.liegvercnt as nvarchar) + ')'
				END,
				case when liegfl.SumFLAECHE is null then convert(nvarchar,t_liegenschaft.gstfl) else replace(liegfl.SumFLAECHE,'.',',')  end as SumFlaeche, t_liegenschaft.Datum_erinnerung
				,(select distinct NUTZ+ ',' as [text()] from T_OBJEKT obj where obj.LIEGID = T_LIEGENSCHAFT.LIEGID and len(obj.NUTZ) > 0   FOR XML path('')) as objektnutzung
				,(select distinct Strasse+ ' ' + HAUSNR +',' as [text()] from T_OBJEKT obj where obj.LIEGID = T_LIEGENSCHAFT.LIEGID and len(obj.STRASSE) > 0  FOR XML path('')) as objektadresse
				,(select GSTNR+ ',' as [text()] from T_LIEG_ZUW_GRST grst where grst.LIEGID = t_liegenschaft.liegid  FOR XML path('') ) as gstnr
			FROM 
				((t_liegenschaft 
				LEFT JOIN 
				(SELECT count(T_LIEG_ZUW_GRST.liegid) as liegcntgg, T_LIEG_ZUW_GRST.liegid 
				FROM T_LIEG_ZUW_GRST 
				group by T_LIEG_ZUW_GRST.liegid
				) AS t_lieggrst 
				ON t_liegenschaft.LIEGID = t_lieggrst.liegid)

				LEFT JOIN 
				( SELECT count(t_lieg_an_verkauf.liegid) as liegvercnt,t_lieg_an_verkauf.liegid
					from t_lieg_an_verkauf
					group by t_lieg_an_verkauf.liegid
				) as t_liegver

				ON t_liegenschaft.LIEGID = t_liegver.LIEGID) 

				LEFT JOIN
				(
				SELECT T_LIEG_ZUW_GRST.LIEGID, 
				Sum(
				Case IsNumeric(LDB_TBLBenuetzAbschn.FLAECHE) 
				WHEN 1 THEN LDB_TBLBenuetzAbschn.FLAECHE 
				ELSE 0 
				END) AS SumFLAECHE
				FROM T_LIEG_ZUW_GRST INNER JOIN LDB_TBLBenuetzAbschn ON (T_LIEG_ZUW_GRST.KGNR = LDB_TBLBenuetzAbschn.KGNR) AND (T_LIEG_ZUW_GRST.EZNR = LDB_TBLBenuetzAbschn.EZNR) AND (T_LIEG_ZUW_GRST.GSTNR = LDB_TBLBenuetzAbschn.GSTNR)
				GROUP BY T_LIEG_ZUW_GRST.LIEGID

				) as liegfl
				on t_liegenschaft.liegid=liegfl.liegid
			"
			' Active means an owner other than 'AUFGELASSEN' (null owners count as active through
			' ISNULL) and no Aufgelassen date; the clause has to be appended before ORDER BY.
			If ShowOnlyActiveLiegs Then
				SQL &= "where ISNULL(t_liegenschaft.Eigentuemer,'') <> 'AUFGELASSEN' and t_liegenschaft.Aufgelassen is null
"
			End If
			SQL &= "ORDER BY t_liegenschaft.LIEGID;
"
			Dim dt As DataTable = ds.RunQuery(SQL)
			Return dt
		Catch ex As Exception
			Return New DataTable
		End Try
	End Function

	''' <summary>
	''' Builds three groups (Objektbetreuung, Brandschutz, Baubetreuung) with eight role leaves.
	''' Names come from the first object row of the property only; without objects all leaves still
	''' exist but their Objekt stays Nothing.
	''' </summary>
	Public Shared Function GetObjektbetreuungBrandschutz(ds As TORTERIODataSource, liegId As String) As ObjektBetreuungNode
		Dim dt As DataTable = GetObjekteByLiegId(ds, liegId)
		Dim objektmanagementNode = New ObjektBetreuungNode() With {.Art = "Objektbetreuung"}
		Dim brandbeauftragtenNode = New ObjektBetreuungNode With {.Art = "Brandschutz"}
		Dim baubetreuungNode = New ObjektBetreuungNode With {.Art = "Baubetreuung"}

		Dim objmanagementInternNode = New ObjektBetreuungNode
		Dim objmanagementExternNode = New ObjektBetreuungNode
		Dim objbetreuungInternNode = New ObjektBetreuungNode
		Dim objbetreuungExternNode = New ObjektBetreuungNode

		objmanagementInternNode.Art = "Objektmanagement Intern"
		objmanagementExternNode.Art = "Objektmanagement Extern"
		objbetreuungInternNode.Art = "Objektbetreuung Intern"
		objbetreuungExternNode.Art = "Objektbetreuung Extern"
		Dim brandbeauftragterNode = New ObjektBetreuungNode
		Dim brandvertreterNode = New ObjektBetreuungNode
		brandvertreterNode.Art = "Vertretung"
		brandbeauftragterNode.Art = "Brandschutzbeauftragter"

		Dim hochbauNode = New ObjektBetreuungNode
		Dim haustechnikNode = New ObjektBetreuungNode
		hochbauNode.Art = "Hochbau"
		haustechnikNode.Art = "Vertretung"


		If dt.Rows.Count > 0 Then
			Dim dr = dt.Rows(0)
			' Reloads the role columns for that first object; the called function cuts its OBJID
			' to three characters.
			Dim objdt = GetObjekteByLiegIUndObjektId(ds, liegId, CType(dr("objid"), String))
			If objdt.Rows.Count > 0 Then
				Dim objdr = objdt.Rows(0)
				' Each role column holds person numbers separated by ";", which
				' FMPerson.PNRs2Names turns into names.
				objmanagementInternNode.Objekt = FMPerson.PNRs2Names(ds, objdr("MANAGEMENT_INT").ToString, ";")
				objmanagementExternNode.Objekt = FMPerson.PNRs2Names(ds, objdr("MANAGEMENT_EXT").ToString, ";")

				objbetreuungInternNode.Objekt = FMPerson.PNRs2Names(ds, objdr("BETREUUNG_INT").ToString, ";")
				objbetreuungExternNode.Objekt = FMPerson.PNRs2Names(ds, objdr("BETREUUNG_EXT").ToString, ";")

				brandbeauftragterNode.Objekt = FMPerson.PNRs2Names(ds, objdr("BRAND_BEAUF").ToString, ";")
				brandvertreterNode.Objekt = FMPerson.PNRs2Names(ds, objdr("BRAND_VERTRET").ToString, ";")

				hochbauNode.Objekt = FMPerson.PNRs2Names(ds, objdr("BETR_HOCHBAU").ToString, ";")
				haustechnikNode.Objekt = FMPerson.PNRs2Names(ds, objdr("BETR_HAUSTECH").ToString, ";")
			End If

		End If
		' Insertion order here is the order of the children; for Objektbetreuung the external
		' management leaf comes before the internal one.
		objektmanagementNode.childnodes.Add(objmanagementExternNode)
		objektmanagementNode.childnodes.Add(objmanagementInternNode)
		objektmanagementNode.childnodes.Add(objbetreuungInternNode)
		objektmanagementNode.childnodes.Add(objbetreuungExternNode)

		brandbeauftragtenNode.childnodes.Add(brandbeauftragterNode)
		brandbeauftragtenNode.childnodes.Add(brandvertreterNode)

		baubetreuungNode.childnodes.Add(hochbauNode)
		baubetreuungNode.childnodes.Add(haustechnikNode)

		' The root has no Art of its own; its three children are the groups.
		Dim root = New ObjektBetreuungNode()
		root.childnodes.Add(objektmanagementNode)
		root.childnodes.Add(brandbeauftragtenNode)
		root.childnodes.Add(baubetreuungNode)
		Return root

	End Function

	''' <summary>
	''' One node per T_OBJEKT row of the property, named by BEZ, each with a "Hauptadresse" leaf
	''' followed by numbered leaves for the object's T_OBJEKT_ADR rows; one extra query runs per
	''' object.
	''' </summary>
	Public Shared Function GetNebenAdressen(ds As TORTERIODataSource, liegId As String) As NebenAdressenNode
		Dim dt = ds.RunQuery("SELECT * FROM T_OBJEKT WHERE LIEGID='" & Replace(liegId.Substring(0, 6), "'", "''") & "'")
		Dim root As New NebenAdressenNode
		For Each dr As DataRow In dt.Rows
			' A DBNull BEZ makes CStr throw, and the exception leaves this function.
			Dim objNode = New NebenAdressenNode With {.name = CStr(dr("BEZ"))}

			Dim dtOE = ds.RunQuery("SELECT * FROM T_OBJEKT_ADR WHERE LIEGID='" & Replace(liegId.Substring(0, 6), "'", "''") & "' AND OBJID='" & dr("OBJID") & "'")
			Dim oenode = New NebenAdressenNode With {.name = "Hauptadresse"}
			' The main address is filled only when both street and house number are present;
			' otherwise the leaf keeps an empty wert.
			If Not IsDBNull(dr("STRASSE")) AndAlso Not IsDBNull(dr("HAUSNR")) Then oenode.wert = dr("STRASSE").ToString & " " & dr("HAUSNR").ToString
			objNode.childnodes.Add(oenode)
			If dtOE.Rows.Count > 0 Then

				Dim counter As Integer = 1
				For Each oeDr As DataRow In dtOE.Rows
					' The counter restarts for each object, giving "Adresse 1 / Bezeichnung",
					' "Adresse 2 / Bezeichnung" and so on; wert is street, two spaces, number, " /
					' " and the bezeichnung.
					Dim anode = New NebenAdressenNode With {.name = "Adresse " & counter & " / Bezeichnung"}

					anode.wert = oeDr("STRASSE").ToString & "  " & oeDr("HAUSNR").ToString & " / " & oeDr("bezeichnung").ToString
					objNode.childnodes.Add(anode)
					counter += 1

				Next
			End If
			root.childnodes.Add(objNode)
		Next

		Return root
	End Function

	''' <summary>
	''' Plot summary endpoint guarded by IsLiegenschaftReadAllowed: combines computed and manual
	''' plot assignments, lists distinct plot (GSTNR) and entry (EZNR) numbers and sums SumFLAECHE.
	''' </summary>
	<WebFunction("liegenschaftsmanagement", requestType:=WebFunction.RequestTypes.Get, securityFuncName:="IsLiegenschaftReadAllowed")>
	Public Shared Function GetGrundStueckDaten(ds As TORTERIODataSource, <SecurableLiegID> liegId As String) As Liegenschaftsmanagement_GrundStuecksDaten

		Dim dt As DataTable = GetLiegZugwGrst(ds, liegId)
		Dim dt2 As DataTable = GetLiegZugwGrst_Man(ds, liegId)

		' Manual rows are appended to the computed ones; MissingSchemaAction.Ignore drops columns
		' the first table lacks, while GSTNR, EZNR and SumFLAECHE exist in both queries.
		dt.Merge(dt2, True, MissingSchemaAction.Ignore)

		Dim GrundStNrSb As String = ""
		Dim EinlagezahlSb As String = ""
		Dim GrundStFlaecheltGrundbuch As String = ""
		Dim GrundStFlaecheltGrundbuchD As Double
		For Each dr As DataRow In dt.Rows
			' Duplicates are skipped by text search: a value is appended only when "value;" is not
			' yet in the string, so GSTNR 5, 7, 5 gives "5; 7; ".
			If Not GrundStNrSb.Contains(dr("GSTNR") & ";") Then GrundStNrSb &= dr("GSTNR") & "; "
			If Not EinlagezahlSb.Contains(dr("EZNR") & ";") Then EinlagezahlSb &= dr("EZNR") & "; "
			' DBNull areas are skipped; N0 rounds to whole numbers with culture grouping, e.g.
			' 1200.4 + 100 gives "1,300 m²" under an English culture.
			If Not IsDBNull(dr("SumFLAECHE")) Then GrundStFlaecheltGrundbuchD += dr("SumFLAECHE")
		Next
		GrundStFlaecheltGrundbuch = Format(GrundStFlaecheltGrundbuchD, "N0") & " m²"
		Return New Liegenschaftsmanagement_GrundStuecksDaten() With {.GrundStNr = GrundStNrSb, .Einlagezahl = EinlagezahlSb, .GrundStFlaecheltGrundbuch = GrundStFlaecheltGrundbuch}
	End Function

	''' <summary>
	''' Manual plot assignments for the exact LIEGID, bound as a DbParameter rather than cut to six
	''' characters.
	''' </summary>
	Public Shared Function GetLiegZugwGrst_Man(ds As TORTERIODataSource, liegId As String) As DataTable
		Dim sql = GetsqlLiegZugwGrst_Man_SQL()

		Return ds.RunQuery(sql, {ds.GetNewParameter("@LIEGID", liegId)})
	End Function

	Public Shared Function GetsqlLiegZugwGrst_Man_SQL() As String
		Return "SELECT 
									AUTOID, BEZNAME, GEMNAME, KGBEZ, KGNR, EZNR, GSTNR, AbschnittAnz,
									SumFLAECHE, INVERKAUF, CRUID, CRDAT, CHUID, CHDAT, LIEGID, EIGENTUEMER,Bemerkung, widmung1,
									fläche1, widmung2, fläche2, widmung3, bebaut, bebautefläche, rek, bplan, maxgfz, Bemerkung1, Bemerkung2
								FROM T_LIEG_ZUW_GRST_MANUELL
								WHERE LIEGID = @LIEGID"
	End Function

	Public Shared Function GetLiegZugwGrst(ds As TORTERIODataSource, liegId As String) As DataTable
		Dim sql = GetLiegZugwGrst_SS_SQL()

		Return ds.RunQuery(sql, {ds.GetNewParameter("@liegid", liegId)})
	End Function

	''' <summary>
	''' Assigned plots joined to the KG, district and municipality tables with inner joins, so a
	''' plot whose KGNR has no match there is not returned. A grouped sub-select adds the number of
	''' usage sections and the sum of their numeric FLAECHE as decimal(12,2).
	''' </summary>
	Public Shared Function GetLiegZugwGrst_SS_SQL() As String
		Return "SELECT 
									T_LIEG_ZUW_GRST.LIEGID, T_LIEG_ZUW_GRST.GSTNR, T_LIEG_ZUW_GRST.EZNR, 
									T_LIEG_ZUW_GRST.KGNR, T_LIEG_ZUW_GRST.INVERKAUF, LDB_TABEZ.BEZNAME, LDB_TAGEM.GEMNAME, 
									RTrim(LDB_TABEZ.BEZNAME) + '/' + RTrim(LDB_TAGEM.GEMNAME) AS BEZGEM, 
									RTrim(LDB_TBLKG.KGNR) + '/' + RTrim(LDB_TBLKG.KGBEZ) AS KGKG, 
									LDB_TBLKG.KGBEZ, LDB_TBLKG.KGNR,
									T_AbschnittAnz.AbschnittAnz, T_AbschnittAnz.SumFLAECHE
								FROM 
									(T_LIEG_ZUW_GRST INNER JOIN 
									((LDB_TBLKG INNER JOIN LDB_TABEZ 
									ON (LDB_TBLKG.BDLNR = LDB_TABEZ.BDLNR) AND (LDB_TBLKG.BEZNR = LDB_TABEZ.BEZNR)) 
									INNER JOIN LDB_TAGEM 
									ON (LDB_TBLKG.GEMNR = LDB_TAGEM.GEMNR) AND (LDB_TBLKG.BEZNR = LDB_TAGEM.BEZNR) AND (LDB_TBLKG.BDLNR = LDB_TAGEM.BDLNR)) ON T_LIEG_ZUW_GRST.KGNR = LDB_TBLKG.KGNR) 
								INNER JOIN 

									(SELECT T_LIEG_ZUW_GRST.KGNR, T_LIEG_ZUW_GRST.GSTNR, T_LIEG_ZUW_GRST.EZNR, 
									Count(LDB_TBLBenuetzAbschn.GSTNR) AS AbschnittAnz, 
									convert(decimal(12,2), Sum('0' + CASE IsNumeric(LDB_TBLBenuetzAbschn.FLAECHE) WHEN 1 THEN LDB_TBLBenuetzAbschn.FLAECHE ELSE 0 END)) AS SumFLAECHE
								FROM T_LIEG_ZUW_GRST LEFT JOIN LDB_TBLBenuetzAbschn 
								ON (T_LIEG_ZUW_GRST.GSTNR = LDB_TBLBenuetzAbschn.GSTNR) AND (T_LIEG_ZUW_GRST.EZNR = LDB_TBLBenuetzAbschn.EZNR) AND (T_LIEG_ZUW_GRST.KGNR = LDB_TBLBenuetzAbschn.KGNR)
								WHERE T_LIEG_ZUW_GRST.LIEGID=@liegid
								GROUP BY T_LIEG_ZUW_GRST.KGNR, T_LIEG_ZUW_GRST.GSTNR, T_LIEG_ZUW_GRST.EZNR
								) AS T_AbschnittAnz 

								ON (T_LIEG_ZUW_GRST.GSTNR = T_AbschnittAnz.GSTNR) AND (T_LIEG_ZUW_GRST.EZNR = T_AbschnittAnz.EZNR) AND (T_LIEG_ZUW_GRST.KGNR = T_AbschnittAnz.KGNR)
								WHERE T_LIEG_ZUW_GRST.LIEGID=@liegid
								ORDER BY T_LIEG_ZUW_GRST.KGNR, T_LIEG_ZUW_GRST.GSTNR;"
	End Function


	'get objects by liegid and objid
	Public Shared Function GetObjekteByLiegIUndObjektId(ds As TORTERIODataSource, liegId As String, objId As String) As DataTable
		' Role columns of one object; liegId is cut to six and objId to three characters, so
		' shorter values make Substring throw.
		Return ds.RunQuery("SELECT MANAGEMENT_INT,MANAGEMENT_EXT,BETREUUNG_INT,BETREUUNG_EXT,BRAND_BEAUF,BRAND_VERTRET,BETR_HOCHBAU,BETR_HAUSTECH FROM T_OBJEKT WHERE LIEGID='" & Replace(liegId.Substring(0, 6), "'", "''") & "' AND OBJID='" & Replace(objId.Substring(0, 3), "'", "''") & "'")
	End Function


	'get objects by liegid
	Public Shared Function GetObjekteByLiegId(ByVal ds As TORTERIODataSource, liegId As String) As DataTable
		' OBJID list for the six-character property prefix; GetObjektbetreuungBrandschutz reads
		' only its first row.
		Return ds.RunQuery("SELECT OBJID FROM T_OBJEKT WHERE LiegID='" & Replace(liegId.Substring(0, 6), "'", "''") & "'")
	End Function
	''' <summary>
	''' Document category endpoint: a table variable counts T_DOC_EXT rows per category and word for
	''' the six-character prefix, then every word of the 'Objektmanagement' categories is listed
	''' with that count, 0 when there is none.
	''' </summary>
	<WebFunction("liegenschaftsmanagement", requestType:=WebFunction.RequestTypes.Get, securityFuncName:="IsLiegenschaftReadAllowed")>
	Public Shared Function GetDokumentenKategorien(ds As TORTERIODataSource, security As SecurityProviderBase, <SecurableLiegID> liegId As String) As List(Of Liegenschaftsmanagement_DokumentKategorie)
		Dim sql = "declare @tab TABLE (CategoryID int, WID int, Anzahl int)
								insert into @tab(CategoryID, WID, Anzahl)
								select docExt.CategoryID, docExt.WID, count(*) Anzahl
								from T_DOC_EXT docExt where LEFT(RKV_ID,6) = '" & Replace(liegId.Substring(0, 6), "'", "''") & "'GROUP BY  docExt.CategoryID, docExt.WID
								select doc.CategoryID as cat,word.WID,doc.Category,word.Word, isnull(doccount.Anzahl,0) docAnzahl
								from T_DOC_CAT as doc 
								inner join T_DOC_WORDTOCAT as word on word.CategoryID  = doc.CategoryID
								left join @tab doccount on doc.CategoryID = doccount.CategoryID and word.WID = doccount.WID
								where doc.ProvidedName = 'Objektmanagement'
								order by Word.CategoryID"
		Dim secPol = security.GetInheritedSecPolicy(ProvidedName)
		Dim dt As DataTable = ds.RunQuery(sql)

		Dim result = New List(Of Liegenschaftsmanagement_DokumentKategorie)
		' Rows are grouped by comparing each Category with the current one, so rows of one
		' category must arrive adjacent; a new category object starts whenever the name changes.
		If dt.Rows?.Count > 0 Then
			Dim currentCat = New Liegenschaftsmanagement_DokumentKategorie()
			For Each dr In dt.Rows
				If dr("Category").ToString() <> currentCat?.Kategorie Then
					currentCat = New Liegenschaftsmanagement_DokumentKategorie
					currentCat.Kategorie = dr("Category").ToString()
					result.Add(currentCat)
				End If
				Dim node = New Liegenschaftsmanagement_DokumentSubKategorien()
				' Write permission comes from the module-wide policy, not from a
				' property-dependent one.
				node.AllowWrite = secPol.AllowWrite
				node.Kategorie = dr("Word").ToString()
				node.WID = CInt(dr("WID"))
				node.CAT = CInt(dr("cat"))
				node.DocAnzahl = CInt(dr("docAnzahl"))
				currentCat.Nodes.Add(node)

			Next
		End If
		Return result


	End Function


	''' <summary>
	''' List endpoint without a securityFuncName; filtering happens inside. Callers whose module
	''' policy has GroupLevel above 100 get only rows their property-dependent policy lets them
	''' read; all others get the full list.
	''' </summary>
	<WebFunction("liegenschaftsmanagement", requestType:=WebFunction.RequestTypes.Get)>
	Public Shared Function QueryLiegList(ds As TORTERIODataSource, security As SecurityProviderBase, ShowOnlyActiveLiegs As Boolean) As DataTable

		Dim tmpSecPol = security.GetInheritedSecPolicy(ProvidedName)
		If tmpSecPol.GroupLevel > 100 Then ' Für Pflegesichts Gruppen(Management gruppen) 
			Dim cdt = GetLiegenschaften(ds, ShowOnlyActiveLiegs)
			' Rows are collected first and removed after the loop, because removing from
			' DataRowCollection during For Each breaks the enumeration.
			Dim delList = New ArrayList()
			For Each dr As DataRow In cdt.Rows
				' A failing policy lookup is ignored, which leaves that row in the result.
				Try
					Dim policy As ISecurityPolicy = security.GetInheritedSecPolicyProjectDependend(ProvidedName, dr("LIEGID"))
					If Not policy.AllowRead Then delList.Add(dr)
				Catch ex As Exception

				End Try
			Next
			For Each dr In delList
				cdt.Rows.Remove(dr)
			Next
			Return cdt
		Else
			Return GetLiegenschaften(ds, ShowOnlyActiveLiegs)
		End If
	End Function

	''' <summary>
	''' Builds the area overview in fixed order: windows and doors (only when their query returns a
	''' row), seven Gewerk totals through GetData, paved and green area, the area from
	''' GetData_ParkplatzFlaeche, and internal and external staff counts. Window and door totals are
	''' divided by 10000, e.g. 2,500,000 gives "250.00" under an English culture.
	''' </summary>
	Public Shared Function GetFMFlaechen(ds As TORTERIODataSource, LiegId As String) As List(Of Liegenschaftmanagement_FMFlaeche)
		Dim result As List(Of Liegenschaftmanagement_FMFlaeche) = New List(Of Liegenschaftmanagement_FMFlaeche)
		Dim dtWindowSum = GetData_FensterSum(ds, LiegId)
		If Not dtWindowSum Is Nothing AndAlso dtWindowSum.Rows.Count > 0 Then
			' A null sum leaves summe empty while anzahl still shows the count.
			result.Add(New Liegenschaftmanagement_FMFlaeche() With {.gewerkName = "Fenster", .anzahl = CStr(dtWindowSum.Rows(0)("cnt")), .summe = If(IsDBNull(dtWindowSum.Rows(0)("summe")), "", Format(dtWindowSum.Rows(0)("summe") / 10000, "N2"))})
		End If
		Dim dtDoorsSum = GetData_TuerenSum(ds, LiegId)
		If Not dtDoorsSum Is Nothing AndAlso dtDoorsSum.Rows.Count > 0 Then
			result.Add(New Liegenschaftmanagement_FMFlaeche() With {.gewerkName = "Türen", .anzahl = CStr(dtDoorsSum.Rows(0)("cnt")), .summe = If(IsDBNull(dtDoorsSum.Rows(0)("summe")), "", Format(dtDoorsSum.Rows(0)("summe") / 10000, "N2"))})
		End If


		' For GetData results the total is column 1 (SumArea); Nothing from an error or an empty
		' result shows "0".
		Dim dtLiegenschaftsFlaeche = GetData(88, LiegId, ds)
		result.Add(New Liegenschaftmanagement_FMFlaeche() With {.gewerkName = "Liegenschaftsfläche", .anzahl = "", .summe = If(Not dtLiegenschaftsFlaeche Is Nothing AndAlso dtLiegenschaftsFlaeche.Rows.Count > 0, Format(dtLiegenschaftsFlaeche.Rows(0)(1), "N2"), "0")})

		' Bebaute Fläche
		Dim dtBebauteFlaeche = GetData(89, LiegId, ds)
		result.Add(New Liegenschaftmanagement_FMFlaeche() With {.gewerkName = "Bebaute Fläche", .anzahl = "", .summe = If(Not dtBebauteFlaeche Is Nothing AndAlso dtBebauteFlaeche.Rows.Count > 0, Format(dtBebauteFlaeche.Rows(0)(1), "N2"), "0")})
		'Unterbaute Fläche            
		Dim dtUnterbaueFlaeche = GetData(90, LiegId, ds)
		result.Add(New Liegenschaftmanagement_FMFlaeche() With {.gewerkName = "Unterbaute Fläche", .anzahl = "", .summe = If(Not dtUnterbaueFlaeche Is Nothing AndAlso dtUnterbaueFlaeche.Rows.Count > 0, Format(dtUnterbaueFlaeche.Rows(0)(1), "N2"), "0")})
		' Bruttogeschoßfläche
		Dim dtBruttoFlaeche = GetData(61, LiegId, ds)
		result.Add(New Liegenschaftmanagement_FMFlaeche() With {.gewerkName = "Bruttogeschoßfläche", .anzahl = "", .summe = If(Not dtBruttoFlaeche Is Nothing AndAlso dtBruttoFlaeche.Rows.Count > 0, Format(dtBruttoFlaeche.Rows(0)(1), "N2"), "0")})
		'Nettogeschoßfläche
		Dim dtNettoFlaeche = GetData(49, LiegId, ds)
		result.Add(New Liegenschaftmanagement_FMFlaeche() With {.gewerkName = "Nettogeschoßfläche", .anzahl = "", .summe = If(Not dtNettoFlaeche Is Nothing AndAlso dtNettoFlaeche.Rows.Count > 0, Format(dtNettoFlaeche.Rows(0)(1), "N2"), "0")})
		Dim dtDachFlaeche = GetData(41, LiegId, ds)
		result.Add(New Liegenschaftmanagement_FMFlaeche() With {.gewerkName = "Dachfläche", .anzahl = "", .summe = If(Not dtDachFlaeche Is Nothing AndAlso dtDachFlaeche.Rows.Count > 0, Format(dtDachFlaeche.Rows(0)(1), "N2"), "0")})

		Dim dtGrungStkFlaeche = GetData(206, LiegId, ds)
		result.Add(New Liegenschaftmanagement_FMFlaeche() With {.gewerkName = "Grundstücksfläche", .anzahl = "", .summe = If(Not dtGrungStkFlaeche Is Nothing AndAlso dtGrungStkFlaeche.Rows.Count > 0, Format(dtGrungStkFlaeche.Rows(0)(1), "N2"), "0")})

		Dim dtBefestigteFlaeche = GetData_BefestigteFlaeche(ds, LiegId)
		Dim bfnode = New Liegenschaftmanagement_FMFlaeche() With {.gewerkName = "Befestigte Fläche", .anzahl = "", .summe = "0"}
		' summe_new wins; summe_old is used only when summe_new is DBNull, and "0" remains when
		' both are.
		If Not dtBefestigteFlaeche Is Nothing AndAlso dtBefestigteFlaeche.Rows.Count > 0 Then
			If Not IsDBNull(dtBefestigteFlaeche.Rows(0)("summe_new")) Then
				bfnode.summe = Format(dtBefestigteFlaeche.Rows(0)("summe_new"), "N2")
			ElseIf Not IsDBNull(dtBefestigteFlaeche.Rows(0)("summe_old")) Then
				bfnode.summe = Format(dtBefestigteFlaeche.Rows(0)("summe_old"), "N2")
			End If

		End If
		result.Add(bfnode)

		Dim dtGrunFlaeche = GetData_GruenFlaeche(ds, LiegId)
		Dim gfnode = New Liegenschaftmanagement_FMFlaeche() With {.gewerkName = "Grünfläche", .anzahl = "", .summe = "0"}
		If Not dtGrunFlaeche Is Nothing AndAlso dtGrunFlaeche.Rows.Count > 0 Then
			If Not IsDBNull(dtGrunFlaeche.Rows(0)("summe_new")) Then
				gfnode.summe = Format(dtGrunFlaeche.Rows(0)("summe_new"), "N2")
			ElseIf Not IsDBNull(dtGrunFlaeche.Rows(0)("summe_old")) Then
				gfnode.summe = Format(dtGrunFlaeche(0)("summe_old"), "N2")
			End If

		End If
		result.Add(gfnode)

		Dim parkflaeche = GetData_ParkplatzFlaeche(ds, LiegId)
		' The value from GetValue is shown only when IsNumeric accepts it; otherwise "0".
		result.Add(New Liegenschaftmanagement_FMFlaeche() With {.gewerkName = "Parkplatzfläche", .anzahl = "", .summe = If(Not parkflaeche Is Nothing AndAlso IsNumeric(parkflaeche), Format(parkflaeche, "N2"), "0")})


		Dim MitarbeiterIntern = GetData_MitarbeiterIntern(ds, LiegId)
		' Nothing, when the grouped query returns no row, is shown as "Noch keine Angaben!"
		' instead of a number.
		result.Add(New Liegenschaftmanagement_FMFlaeche() With {.gewerkName = "Anzahl der Mitarbeiter intern", .anzahl = "", .summe = If(Not MitarbeiterIntern Is Nothing, CStr(MitarbeiterIntern), "Noch keine Angaben!")})
		Dim MitarbeiterExtern = GetData_MitarbeiterExtern(ds, LiegId)
		result.Add(New Liegenschaftmanagement_FMFlaeche() With {.gewerkName = "Anzahl der Mitarbeiter extern", .anzahl = "", .summe = If(Not MitarbeiterExtern Is Nothing, CStr(MitarbeiterExtern), "Noch keine Angaben!")})

		Return result
	End Function

	Private Shared Function ReadPlanGroups()

	End Function

	Private Shared Function GetMitArbeiterInternEternSQL() As String
		Return "select count(db.pnr)
							from t_fm_belegpers_raum as dbr
							left join t_fm_belegpers as db on dbr.raumnr=db.raumnr and dbr.version_id=db.version_id
							left join t_fm_version on dbr.version_id = t_fm_version.id 
							left join t_fms_person on db.pnr = t_fms_person.pnr and db.dvernr = t_fms_person.dvernr
							where t_fm_version.bestand<>0 and db.apfrei=0 and (t_fms_person.perstype @pex 10 or t_fms_person.perstype is null) and left(dbr.rkv_id,6)=@rkvid @belegop
							group by left(dbr.rkv_id,6)"
	End Function

	''' <summary>
	''' External staff: person type 10 or null and a PNR longer than seven characters.
	''' </summary>
	Public Shared Function GetData_MitarbeiterExtern(ByVal ds As TORTERIODataSource, LiegId As String) As Object
		Dim sql As String = GetMitArbeiterInternEternSQL()

		Return ds.GetValue(sql.Replace("@rkvid", "'" & Replace(LiegId, "'", "''") & "'").Replace("@pex", " = ").Replace("@belegop", " AND Len(DB.PNR)>7 "))

	End Function

	''' <summary>
	''' Internal staff: same query with a PNR of exactly seven characters, so the two counts split
	''' by PNR length.
	''' </summary>
	Public Shared Function GetData_MitarbeiterIntern(ByVal ds As TORTERIODataSource, LiegId As String) As Object
		Dim sql As String = GetMitArbeiterInternEternSQL()

		Return ds.GetValue(sql.Replace("@rkvid", "'" & Replace(LiegId, "'", "''") & "'").Replace("@pex", " = ").Replace("@belegop", " AND Len(DB.PNR)=7 "))

	End Function

	''' <summary>
	''' Sums items of Gewerk 120 or 188 by reading text out of ATTRIBUTES: the text after "FLAECHE:"
	''' and after "M2:" up to the next two-character sequence \n is taken, "m2" removed and commas
	''' turned into dots, so "FLAECHE:12,5m2\n" gives 12.5. When both markers occur the two texts
	''' are joined; text ISNUMERIC rejects counts as 0.
	''' </summary>
	Public Shared Function GetData_ParkplatzFlaeche(ByVal ds As TORTERIODataSource, LiegId As String) As Object
		Dim sql As String = "select sum(case when isnumeric(flaeche)=0 then 0 else convert(float,flaeche) end) as summe from 
								(	
									select gewerk_id,attributes,dwg_name,
									REPLACE(REPLACE(CASE charindex('FLAECHE:', T_ITEMS_AREA.ATTRIBUTES, 0) 
									WHEN 0 THEN '' ELSE SUBSTRING(T_ITEMS_AREA.ATTRIBUTES, charindex('FLAECHE:', T_ITEMS_AREA.ATTRIBUTES, 0) + 8, charindex('\n', 
									T_ITEMS_AREA.ATTRIBUTES, charindex('FLAECHE:', T_ITEMS_AREA.ATTRIBUTES, 0) + 8) - 
									(charindex('FLAECHE:', T_ITEMS_AREA.ATTRIBUTES, 0) + 8)) 
									END
									+
									CASE charindex('M2:', T_ITEMS_AREA.ATTRIBUTES, 0) 
									WHEN 0 THEN '' ELSE SUBSTRING(T_ITEMS_AREA.ATTRIBUTES, charindex('M2:', T_ITEMS_AREA.ATTRIBUTES, 0) + 3, charindex('\n', 
									T_ITEMS_AREA.ATTRIBUTES, charindex('M2:', T_ITEMS_AREA.ATTRIBUTES, 0) + 3) - (charindex('M2:', T_ITEMS_AREA.ATTRIBUTES, 0) + 3))
									END
									 , 'm2', ''), ',', '.')
									AS FLAECHE
									from t_items_area 
									where (gewerk_id=120 or gewerk_id=188) and end_date is null and left(rkv_id,6)=@rkvid
								) AS GQU"
		Return ds.GetValue(sql.Replace("@rkvid", "'" & Replace(LiegId, "'", "''") & "'"))
	End Function

	Private Shared Function GetGruenUndBefestigteFlaecheSQL() As String
		Return "select 
								sum(case when isnumeric(flaeche)=0 or gewerk_id=207 then 0 else convert(float,flaeche) end) as summe_old,
								sum(case when isnumeric(flaeche)=0 or gewerk_id=@gwid then 0 else convert(float,flaeche) end) as summe_new
								from 
								(	
									select rkv_id,attributes,gewerk_id,
									REPLACE(REPLACE(CASE charindex('M2:', T_ITEMS_AREA.ATTRIBUTES, 0) 
									WHEN 0 THEN '' ELSE SUBSTRING(T_ITEMS_AREA.ATTRIBUTES, charindex('M2:', T_ITEMS_AREA.ATTRIBUTES, 0) + 3, charindex('\n', 
									T_ITEMS_AREA.ATTRIBUTES, charindex('M2:', T_ITEMS_AREA.ATTRIBUTES, 0) + 3) - (charindex('M2:', T_ITEMS_AREA.ATTRIBUTES, 0) + 3)) 
									END , 'm2', ''), ',', '.') 
									+
									CASE WHEN GEWERK_ID=207 THEN
										REPLACE(REPLACE(CASE charindex('FLAECHE:', T_ITEMS_AREA.ATTRIBUTES, 0) 
										WHEN 0 THEN '' ELSE SUBSTRING(T_ITEMS_AREA.ATTRIBUTES, charindex('FLAECHE:', T_ITEMS_AREA.ATTRIBUTES, 0) + 8, charindex('\n', 
										T_ITEMS_AREA.ATTRIBUTES, charindex('FLAECHE:', T_ITEMS_AREA.ATTRIBUTES, 0) + 8) - 
										(charindex('FLAECHE:', T_ITEMS_AREA.ATTRIBUTES, 0) + 8)) 
										END , 'm2', ''), ',', '.')
									ELSE
										''
									END
									AS FLAECHE
	

									from t_items_area 
									where end_date is null and ((substring(rkv_id,12,1)=@nid AND gewerk_id=207) or gewerk_id=@gwid)
									AND left(rkv_id,6)=@rkvid
								) as sumfl"


	End Function

	Public Shared Function GetData_GruenFlaeche(ByVal ds As TORTERIODataSource, LiegId As String) As DataTable
		Dim sql As String = GetGruenUndBefestigteFlaecheSQL()

		Return ds.RunQuery(sql.Replace("@rkvid", "'" & Replace(LiegId, "'", "''") & "'").Replace("@gwid", "123").Replace("@nid", "'G'"))
	End Function

	Public Shared Function GetData_BefestigteFlaeche(ByVal ds As TORTERIODataSource, LiegId As String) As DataTable
		Dim sql As String = GetGruenUndBefestigteFlaecheSQL()

		Return ds.RunQuery(sql.Replace("@rkvid", "'" & Replace(LiegId, "'", "''") & "'").Replace("@gwid", "93").Replace("@nid", "'F'"))
	End Function

	''' <summary>
	''' Fills sqlCountArea for one Gewerk id and property prefix; LiegID is compared with
	''' left(RKV_ID,6), so only a six-character value can match. Exceptions yield Nothing.
	''' </summary>
	Public Shared Function GetData(GID As Integer, LiegID As String, ByVal ds As TORTERIODataSource) As DataTable

		Try

			Dim sql As String = sqlCountArea.Replace("~~GID~~", GID)
			sql = sql.Replace("~~LIEGID~~", Replace(LiegID, "'", "''"))
			Dim dt As DataTable = ds.RunQuery(sql)
			Return dt
		Catch ex As Exception
			Return Nothing
		End Try
	End Function

	''' <summary>
	''' Read check for the endpoints: read access from either the module-wide or the
	''' property-dependent policy is enough.
	''' </summary>
	Public Shared Function IsLiegenschaftReadAllowed(ByVal ds As TORTERIODataSource, security As SecurityProviderBase, <SecurableLiegID> liegId As String) As Boolean
		Dim tmpSecPolg As ISecurityPolicy = security.GetInheritedSecPolicy(ProvidedName)
		Dim tmpSecPol As ISecurityPolicy = security.GetInheritedSecPolicyProjectDependend(ProvidedName, liegId)
		Return tmpSecPol.AllowRead OrElse tmpSecPolg.AllowRead
	End Function
	''' <summary>
	''' Aggregate endpoint: loads the T_LIEGENSCHAFT row, then calls the helpers in turn. They run
	''' even when the row is missing, so an unknown id still returns categories and area figures
	''' with Liegenschaft left Nothing.
	''' </summary>
	<WebFunction("liegenschaftsmanagement", requestType:=WebFunction.RequestTypes.Get, securityFuncName:="IsLiegenschaftReadAllowed")>
	Public Shared Function GetLiegDetails(ByVal ds As TORTERIODataSource, security As SecurityProviderBase, <SecurableLiegID> liegId As String) As Liegenschaftsmanagement_LiegDetailsData
		Dim result = New Liegenschaftsmanagement_LiegDetailsData()

		Dim sql = "SELECT * FROM T_LIEGENSCHAFT WHERE LIEGID='" & Replace(liegId, "'", "''") & "'"
		Dim dt As DataTable = ds.RunQuery(sql)
		If Not dt Is Nothing AndAlso dt.Rows.Count > 0 Then
			result.Liegenschaft = New Liegenschaftsmanagement_Liegenschaft(dt.Rows(0))
		End If

		result.DokumentKategorien = GetDokumentenKategorien(ds, security, liegId)
		result.ObjektBetreuung = GetObjektbetreuungBrandschutz(ds, liegId)
		result.NebenAdressen = GetNebenAdressen(ds, liegId)

		result.GrundStuecksDaten = GetGrundStueckDaten(ds, liegId)


		result.FMFlaechen = GetFMFlaechen(ds, liegId)


		Return result
	End Function
	''' <summary>
	''' Write check: property-dependent write is enough; module-wide write counts only for callers
	''' with GroupLevel up to 100, the same bound QueryLiegList uses for unfiltered lists.
	''' </summary>
	Public Shared Function IsLiegenschaftWriteAllowed(ds As TORTERIODataSource, security As SecurityProviderBase, <SecurableLiegID> liegId As String) As Boolean
		Dim tmpSecPolg As ISecurityPolicy = security.GetInheritedSecPolicy(ProvidedName)
		Dim tmpSecPol As ISecurityPolicy = security.GetInheritedSecPolicyProjectDependend(ProvidedName, liegId)
		Return tmpSecPol.AllowWrite OrElse (tmpSecPolg.GroupLevel <= 100 AndAlso tmpSecPolg.AllowWrite)
	End Function

	''' <summary>
	''' Save endpoint guarded by IsLiegenschaftWriteAllowed. The update targets the row whose liegid
	''' equals the liegId argument, not liegData.LIEGID. Returns True whenever PerformUpdate does
	''' not throw; exceptions reach the caller.
	''' </summary>
	<WebFunction("liegenschaftsmanagement", requestType:=WebFunction.RequestTypes.Save, securityFuncName:="IsLiegenschaftWriteAllowed")>
	Public Shared Function SaveLiegenschaft(ds As TORTERIODataSource, security As SecurityProviderBase, <SecurableLiegID> liegId As String, liegData As Liegenschaftsmanagement_Liegenschaft) As Boolean

		Dim insUpt = New InsertUpateManager(ds, "T_LIEGENSCHAFT")
		liegData.AddDataParameters(insUpt)
		insUpt.AddWhereParameter("liegid", liegId)

		insUpt.PerformUpdate()

		Return True

	End Function

	''' <summary>
	''' Parses the first ten characters, such as the date part of a "yyyy-MM-dd..." string; null,
	''' shorter or unparsable input returns Nothing. The return type is Object, so callers get
	''' either a Date or Nothing.
	''' </summary>
	Public Shared Function ConvertToDate(ByVal dateString As String)
		Dim dtFmt = New System.Globalization.DateTimeFormatInfo()
		dtFmt.FullDateTimePattern = "yyyy-MM-dd"
		Dim result As Date
		If Not dateString Is Nothing AndAlso dateString.Length >= 10 AndAlso Date.TryParse(dateString.Substring(0, 10), dtFmt, DateTimeStyles.None, result) Then
			Return result
		End If
		Return Nothing
	End Function

	''' <summary>
	''' Unlike the label overload, the id is used as given rather than cut to six characters. Errors
	''' are logged and Nothing is returned.
	''' </summary>
	Public Shared Function GetLiegDaten(ByVal ds As TORTERIODataSource, ByVal liegid As String) As DataRow
		Try
			'RIF-6637 Erganzung von Leerer BEZ.
			Dim SQL As String = "select wirtschaftskoerper,strasse + ' ' + hausnr as strasse, plz + ' ' + ort as ort, '' as BEZ  from t_liegenschaft where liegid ='" & Replace(liegid, "'", "''") & "'"
			Dim dt As DataTable = ds.RunQuery(SQL)
			If (dt.Rows.Count > 0) Then
				Return dt.Rows(0)
			End If
		Catch ex As Exception
			LogHandler.LogError(GetType(FMLiegenschaftsLayer), "Error in GetLiegDaten", ex)
		End Try
		Return Nothing
	End Function

	''' <summary>
	''' Wirtschaftskoerper and the BEZ of the given object; the left join keeps the property row
	''' when the object is missing, leaving BEZ DBNull. Nothing when the property is missing or the
	''' query fails (logged).
	''' </summary>
	Public Shared Function GetLiegDaten(ByVal ds As TORTERIODataSource, ByVal liegid As String, ByVal objid As String) As DataRow
		Try
			Dim SQL As String = "select lieg.Wirtschaftskoerper, obj.BEZ from T_LIEGENSCHAFT lieg" & vbCrLf
			SQL &= "left join T_OBJEKT obj on lieg.LIEGID = obj.LIEGID and obj.OBJID = '" & Replace(objid, "'", "''") & "'" & vbCrLf
			SQL &= "where lieg.LIEGID = '" & Replace(liegid, "'", "''") & "'" & vbCrLf
			Dim dt As DataTable = ds.RunQuery(SQL)
			If (dt.Rows.Count > 0) Then
				Return dt.Rows(0)
			End If
			Return Nothing
		Catch ex As Exception
			LogHandler.LogError(GetType(FMLiegenschaftsLayer), "Error in GetLiegDaten", ex)
		End Try
		Return Nothing
	End Function
	''' <summary>
	''' All columns of the property row; an exception gives Nothing rather than an empty table.
	''' </summary>
	Public Shared Function GetLiegDatenByLIEGID(ByVal ds As TORTERIODataSource, ByVal liegid As String) As DataTable
		Try
			Dim liegStr As String = ""
			Dim SQL As String = "select *  from t_liegenschaft where liegid ='" & Replace(liegid, "'", "''") & "'"
			Dim dt As DataTable = ds.RunQuery(SQL)
			Return dt
		Catch ex As Exception
			Return Nothing
		End Try
	End Function
	''' <summary>
	''' Overload that leaves out properties with an Aufgelassen date.
	''' </summary>
	Public Shared Function SelectLiegList(ByVal ds As TORTERIODataSource, ByVal IncludeFromProjects As Boolean, SecProvider As Secure.Interface.ISecurityProvider) As DataTable
		Return SelectLiegList(ds, IncludeFromProjects, False, SecProvider)
	End Function

	''' <summary>
	''' Merged list of ids from T_LIEGENSCHAFT and class-2 fmsProject keys; UNION plus GROUP BY make
	''' each id appear once. NAME shows the Wirtschaftskoerper or project name with the id in
	''' brackets and, for closed properties, the Aufgelassen date; SRC tells "lieg" from "fms".
	''' </summary>
	Public Shared Function SelectLiegList(ByVal ds As TORTERIODataSource, ByVal IncludeFromProjects As Boolean, includeAufgelassen As Boolean, SecProvider As Secure.Interface.ISecurityProvider) As DataTable
		Dim SQL As String = "select " & vbCrLf
		SQL &= "lieggrp.LIEGID, case when lieg.LIEGID is null then fms.Name + ' (' + left(fms.rkv_key,6) +')' else lieg.Wirtschaftskoerper + ' (' + lieg.liegid +')' end "
		SQL &= " + case when not lieg.aufgelassen is null then ' (aufgelassen: ' + convert(nvarchar(20),lieg.aufgelassen) + ')' else '' end as NAME," & vbCrLf
		SQL &= "case when lieg.LIEGID is null then fms.Name else lieg.Wirtschaftskoerper end as NAME_CLEAN," & vbCrLf
		SQL &= "lieg.Objekttyp, lieg.Strasse, lieg.Hausnr, lieg.PLZ, lieg.Ort," & vbCrLf
		SQL &= "case when lieg.LIEGID is null then 'fms' else 'lieg' end as SRC, lieg.Aufgelassen" & vbCrLf
		SQL &= "from" & vbCrLf
		SQL &= "(" & vbCrLf
		SQL &= vbTab & "select liegid from" & vbCrLf
		SQL &= vbTab & "(	select LiegId from T_LIEGENSCHAFT " & vbCrLf
		SQL &= vbTab & vbTab & "union" & vbCrLf
		SQL &= vbTab & vbTab & "select rkv_key  as liegid from fmsProject where ClassId = 2" & vbCrLf
		SQL &= vbTab & ") as allieg " & vbCrLf
		SQL &= vbTab & "group by liegid" & vbCrLf
		SQL &= ") lieggrp" & vbCrLf
		SQL &= "left join T_LIEGENSCHAFT as lieg on lieggrp.LIEGID = lieg.LIEGID " & vbCrLf
		SQL &= "left join fmsProject as fms on lieggrp.LIEGID = fms.RKV_KEY and fms.ClassId=2" & vbCrLf
		' Project-only rows have no T_LIEGENSCHAFT match, so their Aufgelassen is null and they
		' pass this filter.
		If Not includeAufgelassen Then SQL &= " where Aufgelassen is null" & vbCrLf
		SQL &= "order by name"
		Dim dt As DataTable = ds.RunQuery(SQL)

		For Each dr As DataRow In dt.Rows
			' Without a security provider no row is removed for permissions; with one, a row stays
			' when either the Liegenschaftsmanagement or the FMSBaum policy grants read.
			If Not SecProvider Is Nothing Then
				Dim secPol = SecProvider.GetInheritedSecPolicyProjectDependend(FMLiegenschaftsLayer.ProvidedName, dr("LIEGID").ToString)
				Dim secPolFMSTREE = SecProvider.GetInheritedSecPolicyProjectDependend(FMLiegenschaftsLayer.ProvidedNameFMSTree, dr("LIEGID").ToString)
				If Not secPol.AllowRead AndAlso Not secPolFMSTREE.AllowRead Then
					dr.Delete()
				End If

				secPol = Nothing
			End If

			If Not IncludeFromProjects Then
				' The RowState check keeps the code from reading SRC on a row already marked
				' deleted, which DataRow refuses.
				If dr.RowState <> DataRowState.Deleted AndAlso dr("SRC") = "fms" Then dr.Delete()
			End If
		Next
		' AcceptChanges removes the rows marked by Delete, so the returned table holds only the
		' remaining rows.
		dt.AcceptChanges()
		Return dt
	End Function


	Public Shared Function GetObjekttypenDistinct(ByVal ds As TORTERIODataSource) As DataTable
		Try
			' Distinct non-empty object types in use on properties; errors are shown through
			' LogHandler.ShowError and yield Nothing.
			Dim txtSQL As String = "select distinct objekttyp from t_liegenschaft where objekttyp is not null and len(objekttyp) > 0 order by objekttyp"
			Dim dt As DataTable = ds.RunQuery(txtSQL)
			Return dt
		Catch ex As Exception
			LogHandler.ShowError(GetType(FMLiegenschaftsLayer), "Fehler beim Auslesen der Objekttypen." & vbCrLf & ex.Message, ex)
			Return Nothing
		End Try
	End Function

	''' <summary>
	''' GetAlleLiegenschaften  OrderBy example: Strasse,Bezirk asc / desc [Default LIEGID asc]
	''' </summary>
	''' <param name="ds"></param>
	''' <param name="OrderBy"></param>
	''' <returns></returns>
	''' <remarks></remarks>
	Public Shared Function GetAlleLiegenschaften(ByVal ds As TORTERIODataSource, ByVal OrderBy As String) As DataTable
		Try
			' OrderBy is appended as SQL text and must be a valid column list such as "Strasse
			' asc"; an empty value leaves a bare "order by", the query fails and Nothing is
			' returned. Adresse and WirtMitLiegID are display strings, CheckCol a constant false
			' bit column.
			Dim SQL As String = "select *,Wirtschaftskoerper + ' (' + LIEGID + '), ' + Strasse + ' ' + PLZ  as Adresse,Wirtschaftskoerper + ' (' + LIEGID + ')' as WirtMitLiegID, convert(bit,'false') as CheckCol" & vbCrLf
			SQL &= " from T_LIEGENSCHAFT order by " & OrderBy
			Dim dt As DataTable = ds.RunQuery(SQL)
			Return dt
		Catch ex As Exception
			LogHandler.LogError(GetType(FMLiegenschaftsLayer), "Fehler beim Auslesen der Liegenschaften" & vbCrLf & ex.Message, ex)
			Return Nothing
		End Try
	End Function
	''' <summary>
	''' GetAlleObjekte
	''' </summary>
	''' <param name="ds"></param>
	''' <returns></returns>
	''' <remarks></remarks>
	Public Shared Function GetAlleObjekte(ByVal ds As TORTERIODataSource, liegId As String) As DataTable
		' Objects of one property ordered by BEZ; returns Nothing rather than an empty table when
		' there are none.
		Dim SQL As String = "select LIEGID, OBJID, BEZ from T_OBJEKT where LIEGID ='" & Replace(liegId, "'", "''") & "'"
		SQL &= " order by BEZ"
		Dim dt As DataTable = ds.RunQuery(SQL)
		If dt.Rows.Count > 0 Then Return dt Else Return Nothing
	End Function
	''' <summary>
	''' GetAlleGebaude
	''' </summary>
	''' <param name="ds"></param>
	''' <returns></returns>
	''' <remarks></remarks>
	Public Shared Function GetAlleGebaude(ByVal ds As TORTERIODataSource, ByVal OrderBy As String) As DataTable
		Try
			Dim SQL As String
			' Each object gets a combined key LIEGID-OBJID and the label "Wirtschaftskoerper -
			' BEZ"; the length filter keeps keys of exactly ten characters, e.g. a six-character
			' LIEGID, "-" and a three-character OBJID.
			SQL = "Select DISTINCT obj.LIEGID + '-' + obj.OBJID as LIEGID, T_LIEGENSCHAFT.Wirtschaftskoerper + ' - ' + obj.BEZ as Wirtschaftskoerper, obj.LIEGID as rkvIDObj, T_LIEGENSCHAFT.LIEGID as rkvIDLieg, 'Z' as Sort from T_OBJEKT as obj" & vbCrLf
			SQL &= "INNER JOIN T_LIEGENSCHAFT ON obj.LIEGID = T_LIEGENSCHAFT.LIEGID" & vbCrLf
			SQL &= "where LEN(obj.LIEGID + '-' + obj.OBJID)=10"
			SQL &= "order by Wirtschaftskoerper"

			Dim dt As DataTable = ds.RunQuery(SQL)
			Return dt
		Catch ex As Exception
			LogHandler.LogError(GetType(FMLiegenschaftsLayer), "Fehler beim Auslesen der Liegenschaften" & vbCrLf & ex.Message, ex)
			Return Nothing
		End Try
	End Function
	''' <summary>
	''' GetAlleLiegenschaftenCombined gets all liegs and all liegs created with the FM stucture (all from both lists where the liegid does not exist in the other list)
	''' Sorted by Wirtschaftskoerper if OrderBy is empty or null
	''' </summary>
	''' <param name="ds">An TORTERIODataSource object to run the sql query against</param>
	''' <param name="OrderBy">The name of the collumn the result should be orderd by or null/empty to be ordered by Wirtschaftskoerper.</param>
	''' <returns>A DataTable containing the requested information. The datatable is null if an exception is thrown.</returns>
	''' <remarks></remarks>
	Public Shared Function GetAlleLiegenschaftenCombined(ds As TORTERIODataSource, OrderBy As String) As DataTable
		Try
			' Union of properties ("L") and class-2 projects ("F") whose rkv_key is not a LIEGID;
			' outer column names come from the first SELECT, so project names appear under
			' wirtschaftskoerper.
			Dim SQL = "select * from" & vbCrLf
			SQL &= "(" & vbCrLf
			SQL &= "select 'L' as SourceName,wirtschaftskoerper,liegid,objekttyp from t_liegenschaft" & vbCrLf
			SQL &= "union all" & vbCrLf
			SQL &= "select 'F' as SourceName,name,rkv_key,NULL as objekttyp from fmsproject " & vbCrLf
			SQL &= "where rkv_key not in ( select liegid from t_liegenschaft ) and classid=2" & vbCrLf
			SQL &= ") as xx" & vbCrLf
			' Nothing compares equal to String.Empty with the VB = operator, so null and empty
			' OrderBy both fall back to wirtschaftskoerper; any other value is appended as SQL
			' text.
			SQL &= "order by " & IIf(OrderBy = String.Empty, "wirtschaftskoerper", OrderBy)

			Dim dt As DataTable = ds.RunQuery(SQL)
			Return dt
		Catch ex As Exception
			LogHandler.ShowError(GetType(FMLiegenschaftsLayer), "Fehler beim Auslesen der Liegenschaften" & vbCrLf & ex.Message, ex)
			Return Nothing
		End Try
	End Function

	Public Shared Function GetAlleLiegenschaftenByObjekttyp(ByVal ds As TORTERIODataSource, ByVal Objekttyp As String) As DataTable
		Try
			' Same computed columns as GetAlleLiegenschaften, restricted to one Objekttyp and
			' ordered by Wirtschaftskoerper.
			Dim SQL As String = "select *,Wirtschaftskoerper + ' (' + LIEGID + '), ' + Strasse + ' ' + PLZ  as Adresse,Wirtschaftskoerper + ' (' + LIEGID + ')' as WirtMitLiegID, convert(bit,'false') as CheckCol" & vbCrLf
			SQL &= " from T_LIEGENSCHAFT where objekttyp='" & Replace(Objekttyp, "'", "''") & "'" & vbCrLf
			SQL &= "order by wirtschaftskoerper" & vbCrLf
			Dim dt As DataTable = ds.RunQuery(SQL)
			Return dt
		Catch ex As Exception
			LogHandler.ShowError(GetType(FMLiegenschaftsLayer), "Fehler beim Auslesen der Liegenschaften" & vbCrLf & ex.Message, ex)
			Return Nothing
		End Try
	End Function


	Public Shared Function GetObjekttypenReftabelle(ByVal ds As TORTERIODataSource) As DataTable
		Try
			' Object types from the reference table T_FM_FLMAN_REFDATA, as opposed to the ones in
			' use on properties.
			Dim txtSQL As String = "select distinct objekttyp from T_FM_FLMAN_REFDATA order by objekttyp"
			Dim dt As DataTable = ds.RunQuery(txtSQL)
			Return dt
		Catch ex As Exception
			LogHandler.ShowError(GetType(FMLiegenschaftsLayer), "Fehler beim Auslesen der Referenzdaten " & ex.Message, ex)
			Return Nothing
		End Try
	End Function


	Public Shared Function GetLiegdatenByFmsProjectID(ds As TORTERIODataSource, FmsProjectID As Integer) As DataTable
		Try
			' Properties whose LIEGID equals the whole rkv_key of the project with this id.
			Dim Sql = "select * from t_liegenschaft where liegid in (select rkv_key from fmsproject where id=" & FmsProjectID & ")"
			Dim dt As DataTable = ds.RunQuery(Sql)
			Return dt
		Catch ex As Exception
			LogHandler.ShowError(GetType(FMLiegenschaftsLayer), "Fehler beim Auslesen der Liegenschaftsdaten " & ex.Message, ex)
			Return Nothing
		End Try
	End Function

	Public Shared Function GetLiegdatenByFmsProjectIDLiegid(ds As TORTERIODataSource, FmsProjectID As Integer) As DataTable
		Try
			' Matches only the first six characters of rkv_key, so a project key ABCDEF-XYZ finds
			' LIEGID ABCDEF.
			Dim Sql = "select * from t_liegenschaft where liegid in (select left(rkv_key,6) from fmsproject where id=" & FmsProjectID & ")"
			Dim dt As DataTable = ds.RunQuery(Sql)
			Return dt
		Catch ex As Exception
			LogHandler.ShowError(GetType(FMLiegenschaftsLayer), "Fehler beim Auslesen der Liegenschaftsdaten " & ex.Message, ex)
			Return Nothing
		End Try
	End Function
#Region "Bezugsgrößen"

	Public Shared Function GetLiegIDByName(ds As TORTERIODataSource, name As String) As String
		' Looks the text up as Wirtschaftskoerper or LIEGID first, then as class-2 project name or
		' key; returns the first hit's id or an empty string.
		Dim Sql As String = "select LIEGID from t_liegenschaft where wirtschaftskoerper = @name or liegid = @name"
		Dim dt = ds.RunQuery(Sql, {ds.GetNewParameter("@name", name)})
		If Not dt Is Nothing AndAlso dt.Rows.Count > 0 Then
			Return dt.Rows(0)("LIEGID").ToString()
		Else
			Sql = "select RKV_KEY from fmsproject where (Name = @name or rkv_key = @name) and classid = 2"
			dt = ds.RunQuery(Sql, {ds.GetNewParameter("@name", name)})
			If Not dt Is Nothing AndAlso dt.Rows.Count > 0 Then
				Return dt.Rows(0)("RKV_KEY").ToString()
			End If

		End If
		Return String.Empty
	End Function
	Public Shared Function GetAlleBezugsgroessen(ByVal ds As TORTERIODataSource, ByVal Modulname As String) As DataTable
		Try
			' Reference quantities of one module that are not soft-deleted (del null or 0),
			' ordered by name.
			Dim txtSQL As String = "select * from T_LIEGENSCHAFT_BEZUGSGROESSEN where modulname='" & Replace(Modulname, "'", "''") & "'" & vbCrLf
			txtSQL &= " and  (del is null or del = 0) order by bezugsgroesse" & vbCrLf
			Dim dt As DataTable = ds.RunQuery(txtSQL)
			Return dt
		Catch ex As Exception
			LogHandler.ShowError(GetType(FMLiegenschaftsLayer), "Fehler beim Auslesen der Liegenschaften" & vbCrLf & ex.Message, ex)
			Return Nothing
		End Try
	End Function

	Public Shared Function GetBezugsgroessenWerte(ByVal ds As TORTERIODataSource, ByVal BezugID As Integer, ByVal LiegID As String, ByVal OBJID As String) As DataTable
		Try
			' Input values of one reference quantity for a property, with a constant "Dokumente"
			' column; a non-empty OBJID filters with LIKE '%OBJID%', so values whose objid merely
			' contains it are included.
			Dim txtSQL As String = "select *,'Dokumente' as Dokumente from T_LIEGENSCHAFT_BEZUGSGROESSEN_EINGABE" & vbCrLf
			txtSQL &= " where bezugsrefid=" & BezugID & " and LiegID='" & Replace(LiegID, "'", "''") & "'" & vbCrLf
			If OBJID <> String.Empty Then txtSQL &= " and objid like '%" & Replace(OBJID, "'", "''") & "%'"
			Dim dt As DataTable = ds.RunQuery(txtSQL)
			Return dt
		Catch ex As Exception
			LogHandler.ShowError(GetType(FMLiegenschaftsLayer), "Fehler beim Auslesen der Liegenschaften" & vbCrLf & ex.Message, ex)
			Return Nothing
		End Try
	End Function
	Public Shared Function InsertBezugsgroesseEingabe(ds As TORTERIODataSource, EingabeWert As String, DateFrom As Date, LIEGID As String, BezugsRefID As Integer, UserID As Integer,
																	   OBJIDs As String, Anmerkung As String) As Boolean
		Try
			' Entries form a dated history per property, reference and objid: the newest existing
			' entry (highest autoid) is closed with dateto one day before DateFrom, then the new
			' entry is inserted without dateto. A new DateFrom D gives the previous entry dateto
			' D-1.
			Dim txtSQL As String = "select * from T_LIEGENSCHAFT_BEZUGSGROESSEN_EINGABE where liegid='" & Replace(LIEGID, "'", "''") & "' and bezugsrefid=" & BezugsRefID & "" & vbCrLf
			txtSQL &= "and objid='" & Replace(OBJIDs, "'", "''") & "'"
			txtSQL &= " order by autoid desc"
			Dim dt As DataTable = ds.RunQuery(txtSQL)
			' Only the newest entry is closed; older entries keep their dateto.
			If dt.Rows.Count > 0 Then
				Dim updi As New InsertUpateManager(ds, "T_LIEGENSCHAFT_BEZUGSGROESSEN_EINGABE")
				updi.AddDataParameter("dateto", DateFrom.AddDays(-1))
				updi.AddWhereParameter("autoid", dt.Rows(0)("autoid"))
				updi.PerformUpdate()
			End If
			Dim insi As New InsertUpateManager(ds, "T_LIEGENSCHAFT_BEZUGSGROESSEN_EINGABE")
			insi.AddDataParameter("bezugsrefid", BezugsRefID)
			insi.AddDataParameter("liegid", LIEGID)
			insi.AddDataParameter("objid", OBJIDs)
			insi.AddDataParameter("datefrom", DateFrom)
			insi.AddDataParameter("Eingabewert", EingabeWert)
			insi.AddDataParameter("anmerkung", Anmerkung)
			insi.AddDataParameter("CRDAT", Now)
			insi.AddDataParameter("CRUID", UserID)
			' The insert also runs when no previous entry exists; on failure the error is shown
			' and False returned, while a close already performed stays in place.
			insi.PerformInsert()
			Return True
		Catch ex As Exception
			LogHandler.ShowError(GetType(FMLiegenschaftsLayer), "Fehler beim Einfügen eines Eingabewertes" & ex.Message, ex)
			Return False
		End Try
	End Function
	Public Shared Function DeleteBezugsgroesseEingabeByAutoid(ds As TORTERIODataSource, Autoid As Integer) As Boolean
		Try
			' Removes the row itself, unlike DeleteBezugsgroesseByAutoid, which only sets del.
			Dim txtSQL As String = "delete from T_LIEGENSCHAFT_BEZUGSGROESSEN_EINGABE where autoid=" & Autoid
			ds.ExcecuteNonQuery(txtSQL)
			Return True
		Catch ex As Exception
			LogHandler.ShowError(GetType(FMLiegenschaftsLayer), "Fehler beim Löschen eines Eingabewertes" & ex.Message, ex)
			Return False
		End Try
	End Function

	Public Shared Function DeleteBezugsgroesseByAutoid(ds As TORTERIODataSource, Autoid As Integer) As Boolean
		Try
			' A reference quantity is deleted only when no input value references it through
			' bezugsrefid; it is then soft-deleted with del=1, which GetAlleBezugsgroessen filters
			' out. Otherwise a message box is shown and False returned.
			Dim txtSQL As String = "select * from T_LIEGENSCHAFT_BEZUGSGROESSEN_EINGABE where bezugsrefid=" & Autoid
			Dim dt As DataTable = ds.RunQuery(txtSQL)
			If dt.Rows.Count = 0 Then
				Dim delSql As String = "update T_LIEGENSCHAFT_BEZUGSGROESSEN set del=1 where autoid=" & Autoid
				ds.ExcecuteNonQuery(delSql)
				Return True
			Else
				MsgBox("Kann nicht gelöscht werden da noch eine Zuweisung vorhanden ist.", MsgBoxStyle.Information)
				Return False
			End If
		Catch ex As Exception
			LogHandler.ShowError(GetType(FMLiegenschaftsLayer), "Fehler beim Löschen einer Bezugsgröße" & ex.Message, ex)
			Return False
		End Try
	End Function

	Public Shared Function InsertBezugsgroesse(ds As TORTERIODataSource, bezugsgroesse As String, UserID As Integer, Modulname As String) As Boolean
		Try
			' New reference quantity with creator id and time; del is left unset, which
			' GetAlleBezugsgroessen treats as active.
			Dim insiud As New InsertUpateManager(ds, "T_LIEGENSCHAFT_BEZUGSGROESSEN")
			insiud.AddDataParameter("Bezugsgroesse", bezugsgroesse)
			insiud.AddDataParameter("Modulname", Modulname)
			insiud.AddDataParameter("cruid", UserID)
			insiud.AddDataParameter("crdat", Now)
			insiud.PerformInsert()
			Return True
		Catch ex As Exception
			LogHandler.ShowError(GetType(FMLiegenschaftsLayer), "Fehler beim Einfügen einer Bezugsgröße" & ex.Message, ex)
			Return False
		End Try
	End Function
	Public Shared Function UpdateBezugsgroesseByAutoid(ds As TORTERIODataSource, AutoID As Integer, bezugsgroesse As String, UserID As Integer) As Boolean
		Try
			' Renames a reference quantity and records the changing user and time.
			Dim insiud As New InsertUpateManager(ds, "T_LIEGENSCHAFT_BEZUGSGROESSEN")
			insiud.AddDataParameter("Bezugsgroesse", bezugsgroesse)
			insiud.AddDataParameter("chuid", UserID)
			insiud.AddDataParameter("chdat", Now)
			insiud.AddWhereParameter("autoid", AutoID)
			insiud.PerformUpdate()
			Return True
		Catch ex As Exception
			LogHandler.ShowError(GetType(FMLiegenschaftsLayer), "Fehler beim Speichern einer Bezugsgröße" & ex.Message, ex)
			Return False
		End Try
	End Function

	Public Shared Function UpdateBezugsgroesseEingabeByAutoid(ds As TORTERIODataSource, dr As DataRow, UserID As Integer) As Boolean
		Try
			' Copies Eingabewert, DateFrom, DateTo and anmerkung from the row, which must also
			' contain AutoID; DBNull values are passed on as they are.
			Dim insiud As New InsertUpateManager(ds, "T_LIEGENSCHAFT_BEZUGSGROESSEN_EINGABE")
			insiud.AddDataParameter("eingabewert", dr("Eingabewert"))
			insiud.AddDataParameter("datefrom", dr("DateFrom"))
			insiud.AddDataParameter("dateto", dr("DateTo"))
			insiud.AddDataParameter("anmerkung", dr("anmerkung"))
			insiud.AddDataParameter("chuid", UserID)
			insiud.AddDataParameter("chdat", Now)
			insiud.AddWhereParameter("autoid", dr("AutoID"))
			insiud.PerformUpdate()
			Return True
		Catch ex As Exception
			LogHandler.ShowError(GetType(FMLiegenschaftsLayer), "Fehler beim Update der Werte" & ex.Message, ex)
			Return False
		End Try
	End Function


	Public Shared Function UpdateBezugsgroesseEingabeRucksetztenDatum(ds As TORTERIODataSource, Autoid As Integer, UserID As Integer) As Boolean
		Try
			' Clears dateto, reopening an entry that InsertBezugsgroesseEingabe closed.
			Dim insiud As New InsertUpateManager(ds, "T_LIEGENSCHAFT_BEZUGSGROESSEN_EINGABE")
			insiud.AddDataParameter("dateto", DBNull.Value)
			insiud.AddDataParameter("chuid", UserID)
			insiud.AddDataParameter("chdat", Now)
			insiud.AddWhereParameter("autoid", Autoid)
			insiud.PerformUpdate()
			Return True
		Catch ex As Exception
			LogHandler.ShowError(GetType(FMLiegenschaftsLayer), "Fehler beim Update der Werte" & ex.Message, ex)
			Return False
		End Try
	End Function


#End Region

#Region "Dokumentenkategorien"
	''' <summary>
	''' Creates the category with DocCatID as text and the fixed argument "Dokumente", then adds
	''' word WID with the description to it; the category is created before the word.
	''' </summary>
	Public Shared Sub AddDocCategories(ds As TORTERIODataSource, DocCatID As Integer, WID As Integer, Providedname As String, Beschreibung As String)
		FMDocuments.CreateCategory(ds, CStr(DocCatID), Providedname, "Dokumente", Providedname)
		FMDocuments.CreateWord(ds, DocCatID, WID, Beschreibung)
	End Sub
#End Region

	''' <summary>
	''' Exports all listed T_LIEGENSCHAFT columns under lig_-prefixed aliases. ligIds is a
	''' comma-separated id list; an empty string returns every property.
	''' </summary>
	Public Shared Function GetLigUniverseData(ds As TORTERIODataSource, ligIds As String) As DataTable
		Dim sqlParams = New List(Of DbParameter)

		Dim sql = "declare @ids nvarchar(max)
								select @ids = @aids
								
								select 
								lig.Anmerkung as [lig_txt_Anmerkung], 
								lig.Aufgelassen as [lig_dat_Aufgelassen], 
								lig.Bauaufnahme as [lig_txt_Bauaufnahme], 
								lig.Bauleiter_Haustechnik as [lig_txt_Bauleiter_Haustechnik], 
								lig.Bauleiter_Hochbau as [lig_txt_Bauleiter_Hochbau], 
								lig.BBA as [lig_txt_BBA], 
								lig.Besonderes as [lig_txt_Besonderes], 
								lig.CAD_PLAN_VORHANDEN as [lig_txt_CAD_PLAN_VORHANDEN], 
								lig.Datum as [lig_txt_Datum], 
								lig.Datum_erinnerung as [lig_txt_Datum_erinnerung], 
								lig.Datum_grund as [lig_txt_Datum_grund], 
								lig.Datum_sach as [lig_txt_Datum_sach], 
								lig.Datum_verk as [lig_txt_Datum_verk], 
								lig.DORIS_LINK as [lig_txt_DORIS_LINK], 
								lig.Eigentuemer as [lig_txt_Eigentuemer], 
								lig.EZNR as [lig_txt_EZNR], 
								lig.GFZ as [lig_txt_GFZ], 
								lig.GRUNDWERT as [lig_dez_GRUNDWERT], 
								lig.GSTFL as [lig_dez_GSTFL], 
								lig.GSTNR as [lig_txt_GSTNR], 
								lig.Hausnr as [lig_txt_Hausnr], 
								lig.Hausnr_1 as [lig_txt_Hausnr_1], 
								lig.Hausnr_2 as [lig_txt_Hausnr_2], 
								lig.Hausnr_3 as [lig_txt_Hausnr_3], 
								lig.Hausnr_4 as [lig_txt_Hausnr_4], 
								lig.Hausnr_5 as [lig_txt_Hausnr_5], 
								lig.Homepage as [lig_txt_Homepage], 
								lig.ID as [lig_num_ID], 
								lig.ixfms as [lig_txt_ixfms], 
								lig.KBEZ as [lig_txt_KBEZ], 
								lig.KontaktLiegenschaft as [lig_txt_KontaktLiegenschaft], 
								lig.LFNR as [lig_txt_LFNR], 
								lig.LIEGID as [lig_txt_LIEGID], 
								lig.LiegWidmung as [lig_txt_LiegWidmung], 
								lig.MAPPEN_NR as [lig_txt_MAPPEN_NR], 
								lig.Name_Bezirk as [lig_txt_Name_Bezirk], 
								lig.Name_Gemeinde as [lig_txt_Name_Gemeinde], 
								lig.Name_KG as [lig_txt_Name_KG], 
								lig.Nummer_KG as [lig_num_Nummer_KG], 
								lig.Objekttyp as [lig_txt_Objekttyp], 
								lig.Ort as [lig_txt_Ort], 
								lig.PAPIER_PLAN_VORHANDEN as [lig_txt_PAPIER_PLAN_VORHANDEN], 
								lig.PLAN_VERSENDET_AM as [lig_txt_PLAN_VERSENDET_AM], 
								lig.PLZ as [lig_txt_PLZ], 
								lig.Pol_referent as [lig_txt_Pol_referent], 
								lig.SACHWERTSCHAETZUNG as [lig_dez_SACHWERTSCHAETZUNG], 
								lig.SAP_ANLAGEN_NR as [lig_txt_SAP_ANLAGEN_NR], 
								lig.SAPNr as [lig_txt_SAPNr], 
								lig.Strasse as [lig_txt_Strasse], 
								lig.Strasse_1 as [lig_txt_Strasse_1], 
								lig.Strasse_2 as [lig_txt_Strasse_2], 
								lig.Strasse_3 as [lig_txt_Strasse_3], 
								lig.Strasse_4 as [lig_txt_Strasse_4], 
								lig.Strasse_5 as [lig_txt_Strasse_5], 
								lig.VER_BEMERKUNG as [lig_txt_VER_BEMERKUNG], 
								lig.Verkehrswert as [lig_dez_Verkehrswert], 
								lig.Wirtschaftskoerper as [lig_txt_Wirtschaftskoerper], 
								lig.x_Koord as [lig_txt_x_Koord], 
								lig.y_Koord as [lig_txt_y_Koord]
								
								from T_LIEGENSCHAFT lig
								where 1 = 1
"

		' The id filter uses dbo.spSplitString, whose PNR column holds the split values; the list
		' arrives as @aids and is copied into @ids.
		If ligIds <> String.Empty Then
			sql &= " and lig.LIEGID in (select PNR from dbo.spSplitString(@ids,',') ) " & vbCrLf
		End If

		' The parameter is added even without the filter, because the declare/select prologue
		' always references @aids.
		sqlParams.Add(ds.GetNewParameter("@aids", ligIds))
		' 600 is handed to RunQueryTimeOut as the timeout for this export.
		Dim dt = ds.RunQueryTimeOut(sql, 600, sqlParams.ToArray())
		Return dt
	End Function


	''' <summary>
	''' Manual plot assignments in the same aliased form and with the same id filter as
	''' GetLigUniverseData.
	''' </summary>
	Public Shared Function GetZuwGrstDt(ds As TORTERIODataSource, ligIds As String) As DataTable
		Dim sqlParams = New List(Of DbParameter)

		Dim sql = "declare @ids nvarchar(max)
								select @ids = @aids
								
								SELECT 
								lig.AbschnittAnz as [lig_num_AbschnittAnz],
								lig.AutoID as [lig_num_AutoID],
								lig.BEZNAME as [lig_txt_BEZNAME],
								lig.CRDAT as [lig_dat_CRDAT],
								lig.CRUID as [lig_num_CRUID],
								lig.CHDAT as [lig_dat_CHDAT],
								lig.CHUID as [lig_num_CHUID],
								lig.EZNR as [lig_txt_EZNR],
								lig.GEMNAME as [lig_txt_GEMNAME],
								lig.GSTNR as [lig_txt_GSTNR],
								lig.INVERKAUF as [lig_txt_INVERKAUF],
								lig.KGBEZ as [lig_txt_KGBEZ],
								lig.KGNR as [lig_txt_KGNR],
								lig.LIEGID as [lig_txt_LIEGID],
								lig.SumFLAECHE as [lig_dez_SumFLAECHE],
								lig.EIGENTUEMER as [lig_txt_EIGENTUEMER]
								
								FROM T_LIEG_ZUW_GRST_MANUELL lig
								WHERE 1 = 1
"

		If ligIds <> String.Empty Then
			sql &= " and lig.LIEGID in (select PNR from dbo.spSplitString(@ids,',') ) " & vbCrLf
		End If

		sqlParams.Add(ds.GetNewParameter("@aids", ligIds))
		Dim dt = ds.RunQueryTimeOut(sql, 600, sqlParams.ToArray())
		Return dt
	End Function

	''' <summary>
	''' Returns DataSet "LIG" with the property table and the assignment table; each property row
	''' gets a DataRow() column holding its assignments. When no property matches, the DataSet comes
	''' back without tables.
	''' </summary>
	Public Shared Function GetLigUniverse(ds As TORTERIODataSource, ligIds As String) As DataSet
		Dim result = New DataSet("LIG")
		Dim DtLiegInfo As DataTable = GetLigUniverseData(ds, ligIds)
		Dim DTZugwGrst As DataTable = GetZuwGrstDt(ds, ligIds)

		If Not DtLiegInfo Is Nothing AndAlso DtLiegInfo.Rows.Count > 0 Then
			DtLiegInfo.TableName = LigUniTableNames.Liegenschaften
			DTZugwGrst.TableName = LigUniTableNames.Zuweisungen
			DtLiegInfo.Columns.Add("lig_tab_Zuweisungen", GetType(DataRow()))
			If DTZugwGrst?.Rows?.Count > 0 Then
				For Each ligDr In DtLiegInfo.Rows
					' Select returns the assignment rows whose lig_txt_LIEGID matches this
					' property, and the array is stored in the added column.
					ligDr("lig_tab_Zuweisungen") = DTZugwGrst.Select("lig_txt_LIEGID = " & ligDr("lig_txt_LIEGID").ToString())
				Next
			End If
			' AcceptChanges commits the filled column so the rows are not left in Modified state.
			DtLiegInfo.AcceptChanges()
			result.Tables.Add(DtLiegInfo)
			result.Tables.Add(DTZugwGrst)
		End If
		Return result
	End Function

End Class
