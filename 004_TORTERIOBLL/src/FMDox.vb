' Supplies the schema name and column list used by Dox queries, and reads stored settings.
' PrepareSql swaps the @schema placeholder for the schema name. DataSettings.SelectSetting builds
' a query on SETTINGS by key, name, app space and user, passes it through PrepareSql and runs it,
' then retries with a DBNull app space when nothing is found. Keys and Names hold the strings
' meant for the [KEY] and NAME filters, and each constant's value equals its member name.
Imports TORTERIO.XMLStructure
Imports TORTERIO.Model.Dox
Imports System.Data.Common

Public Class FMDox
    ''' <summary>
    ''' Datenbankschema für TORTERIO.Dox Tabellen
    ''' </summary>
    Public Const DbShema As String = "TORTERIO_DOX"

    ''' <summary>
    ''' Columnns für die Abfragen in T_DOX
    ''' </summary>
    Public Const PIDXCols As String = "PIDX.[UID],PIDX.[RKV_ID],PIDX.[GEWERK_ID],PIDX.[HID],PIDX.[HID_TYPEID],PIDX.[TYPE_UID],PIDX.[STATE],PIDX.[CHILDS],PIDX.[INTEND],[NAME],PIDX.[DESCRIPTION],PIDX.[COMMENT],PIDX.[SERIALNR],PIDX.[SERIALNR2],PIDX.[AMOUNT],PIDX.[SORT_TYPE],PIDX.[SORT_EXPRESSION],PIDX.[SORT_VALUE],PIDX.[REF_TEMPLATE_UID]"

    Public Shared Function PrepareSql(sql As String) As String
        Return sql.Replace("@schema", DbShema)
    End Function
    Public Class DataSettings
        Public Shared Function SelectSetting(ds As TORTERIODataSource, key As String, name As String, appSpaceId As Guid) As String
            ' Passes -1, which adds no USER_ID condition at all, so rows for any user, or for
            ' none, can match.
            Return SelectSetting(ds, key, name, appSpaceId, -1)
        End Function

        Public Shared Function SelectSetting(ds As TORTERIODataSource, key As String, name As String, appSpaceId As Guid, userId As Integer) As String
            Dim sql As String = "SELECT * FROM @schema.SETTINGS WHERE [KEY] = @key AND NAME = @name AND APPSPACE_UID = @appid"
            Dim parameters As New List(Of DbParameter)
            parameters.Add(ds.GetNewParameter("@key", key))
            parameters.Add(ds.GetNewParameter("@name", name))
            parameters.Add(ds.GetNewParameter("@appid", appSpaceId))
            ' The user filter depends on the sign of userId: a positive id restricts to that user,
            ' 0 restricts to rows without a user, and a negative id leaves USER_ID unfiltered.
            If userId > 0 Then
                sql &= " and USER_ID = @userid"
                parameters.Add(ds.GetNewParameter("@userid", userId))
            ElseIf userId = 0 Then
                sql &= " and USER_ID is NULL"
            End If

            sql = PrepareSql(sql)

            ' There is no ORDER BY, so when several rows match (for example with userId -1),
            ' whichever row comes first is returned.
            Dim tab As DataTable = ds.RunQuery(sql, parameters.ToArray)
            If tab.Rows.Count > 0 Then
                ' The VALUE column comes back as Object and is converted to String implicitly on
                ' return.
                Return tab.Rows(0).Item("VALUE")
            Else
                ' The fallback runs the same SQL text with @appid bound to DBNull.Value instead of
                ' the app space, and re-adds the user parameter for positive ids.
                parameters = New List(Of DbParameter)
                parameters.Add(ds.GetNewParameter("@key", key))
                parameters.Add(ds.GetNewParameter("@name", name))
                parameters.Add(ds.GetNewParameter("@appid", DBNull.Value))
                If userId > 0 Then
                    parameters.Add(ds.GetNewParameter("@userid", userId))
                End If
                tab = ds.RunQuery(sql, parameters.ToArray)
                If tab.Rows.Count > 0 Then
                    Return tab.Rows(0).Item("VALUE")
                End If
            End If

            ' Returned when neither query yields a row, so callers cannot tell a missing setting
            ' from one stored as an empty string.
            Return String.Empty
        End Function

        ''' <summary>
        ''' Enthält alle bekannten Keys für die Einstellungen. 
        ''' Werden diese Keys geändert ist auch eine Änderung über das Einstellungsfenster vorzunehmen.
        ''' </summary>
        Public Class Keys
            ''' <summary>
            ''' Values for the [KEY] filter of SelectSetting. ELEMENTINFOSHEET_MT_TAB_NAME also
            ''' appears in Names with the same string.
            ''' </summary>
            Public Const INVENTAR As String = "INVENTAR"
            Public Const ITDOC As String = "ITDOC"
            Public Const APPSPACE_ As String = "APPSPACE_"
            Public Const DOCVIEWER As String = "DOCVIEWER"
            ''' <summary>
            ''' Übernahme der alten Einstellung aus der Registry auf Elementinfosheet.Tabname
            ''' </summary>
            Public Const ELEMENTINFOSHEET_MT_TAB_NAME As String = "ELEMENTINFOSHEET_MT_TAB_NAME"
            ''' <summary>
            ''' Übernahme der alten Einstellung aus der Registry auf WI_MGD.
            ''' </summary>
            Public Const WI_MGD As String = "WI_MGD"
            ''' <summary>
            ''' Übernahme der alten Einstellung aus der Registry auf WI.
            ''' </summary>
            Public Const WI As String = "WI"
            ''' <summary>
            ''' Übernahme der alten Einstellung aus der Registry auf MtTree_
            ''' </summary>
            Public Const MTTREE As String = "MTTREE"
            Public Const DOX_SYMB As String = "DOX_SYMB"
        End Class

        ''' <summary>
        ''' Enthält alle bekannten Keys für die Einstellungen. 
        ''' Werden diese Keys geändert ist auch eine Änderung über das Einstellungsfenster vorzunehmen.
        ''' </summary>
        Public Class Names
            ''' <summary>
            ''' Values for the NAME filter of SelectSetting, used together with a key from Keys.
            ''' </summary>
            Public Const INVENTAR_CLEAR_ANWENDER_ON_STORE As String = "INVENTAR_CLEAR_ANWENDER_ON_STORE"
            Public Const INVENTAR_CLEAR_STANDORT_ON_DELETED_STORE As String = "INVENTAR_CLEAR_STANDORT_ON_DELETED_STORE"
            Public Const ITDOC_CLEAR_ANWENDER_ON_STORE As String = "ITDOC_CLEAR_ANWENDER_ON_STORE"
            Public Const ITDOC_Show_Component_Reference_Message As String = "ITDOC_Show_Component_Reference_Message"
            Public Const ITDOC_PRESERVE_ABTEILUNG_ON_STORE As String = "ITDOC_PRESERVE_ABTEILUNG_ON_STORE"
            Public Const APPSPACE_DEFAULTSORTTYPE As String = "APPSPACE_DEFAULTSORTTYPE"
            Public Const ELEMENTINFOSHEET_MT_TAB_NAME As String = "ELEMENTINFOSHEET_MT_TAB_NAME"
            Public Const ITDOC_MULTICOPY_CHECKCOUNT As String = "ITDOC_MULTICOPY_CHECKCOUNT"
            Public Const ITDOC_NUMMER_PREFIX As String = "ITDOC_NUMMER_PREFIX"
            Public Const ITDOC_USE_MANDANT_FOR_ABTEILUNG As String = "ITDOC_USE_MANDANT_FOR_ABTEILUNG"
            Public Const DOC_OPENINEDITMODE As String = "DOC_OPENINEDITMODE"
            Public Const ATV_Bereich_Maengel As String = "ATV_Bereich_Maengel"
            Public Const ATV_Bereich_Unterweisungen As String = "ATV_Bereich_Unterweisungen"
            Public Const DEFAULT_CONTINUE_ON_EXCEEDED As String = "DEFAULT_CONTINUE_ON_EXCEEDED"
            Public Const MTTREE_SHOWONLYSTARTED As String = "MTTREE_SHOWONLYSTARTED"
            Public Const ITDOC_SHORTCUT_REPORTS As String = "ITDOC_SHORTCUT_REPORTS"
            Public Const ITDOC_DEFAULT_SYSTEM As String = "ITDOC_DEFAULT_SYSTEM"
            Public Const ITDOC_SET_LAGER_AUTOMATIC As String = "ITDOC_SET_LAGER_AUTOMATIC"
            Public Const ITDOC_SET_ROOM_FROM_ANWENDER As String = "ITDOC_SET_ROOM_FROM_ANWENDER"
            Public Const ITDOC_UNIQUE_NUMBER As String = "ITDOC_UNIQUE_NUMBER"
            Public Const SYMB_REPRESENTATION As String = "SYMB_REPRESENTATION"
            Public Const REPORT_RKVVIEWWEB_URL As String = "REPORT_RKVVIEWWEB_URL"

        End Class

    End Class
End Class
