' Reads and updates the transfer log for drawing plans. Each T_UEB_LOG_PLAN row records one plan
' transfer, and the T_UEB_LOG_ROOM rows linked to it by LOG_PLAN_ID hold the room changes that
' came with it. SelectPlanUebernahme lists the plan entries with a property label.
' SelectPlanChanges lists the active room changes of one entry as readable text.
' SetPlanUbernahmeFreigegeben marks an entry as released by the current user.
Imports TORTERIO.Common.Resources

Public Class FMDwgChange

    'PLANÄNDERUNGEN/ÜBERNAHMEN

    Public Shared Function SelectPlanUebernahme(ds As XMLStructure.TORTERIODataSource) As DataTable
        ' LiegInfo reads as "Wirtschaftskoerper (LIEGID)", with nulls turned into empty strings; a
        ' null Wirtschaftskoerper with LIEGID ABC123 gives " (ABC123)".
        Dim sql As String = "select isnull(l.Wirtschaftskoerper,'') + ' (' + ISNULL(l.LIEGID,'') + ')' LiegInfo ,lp.*" & vbCrLf
        sql &= "from [di].[T_UEB_LOG_PLAN] lp" & vbCrLf
        ' A plan is matched to a project by file name: the dwg name with .dwg replaced by .dwf is
        ' compared with the file name of fp.DWF. The left join keeps log rows that have no
        ' matching project.
        sql &= "left join fmsProject fp on  replace([dbo].[fnGetFileName](dwg_name,'\'),'.dwg','.dwf') = [dbo].[fnGetFileName](fp.DWF,'\')" & vbCrLf
        ' The first six characters of the project's RKV_KEY are compared with the property id.
        sql &= "left join T_LIEGENSCHAFT l on left(fp.RKV_KEY,6) = l.LIEGID" & vbCrLf
        sql &= "order by crdat desc, dwg_name, freigegeben, uebertragen" & vbCrLf
        
        ' The whole log is read without a filter, so a very large timeout is passed.
        Return ds.RunQueryTimeOut(sql, 999999999)
    End Function
    
    Public Shared Function SelectPlanChanges(ds As XMLStructure.TORTERIODataSource, logId As Integer) As DataTable
        ' Date and time are concatenated as 8 plus 4 plus 2 characters into the 14-character form
        ' that FromX14Date takes, and missing parts are filled with zeros.
        Dim sql As String = "select lr.*,  dbo.FromX14Date(isnull(ueb_Date,'00000000') + isnull(ueb_time,'0000') + '00') Date_Ueb " & vbCrLf
        ' The user is taken from a match by personnel number first, then from a match by login,
        ' and falls back to the raw username.
        sql &= vbTab & ",COALESCE(iupnr.[Name],iu.[Name],lr.username) + ' (' + COALESCE(iupnr.[pnr],iu.[pnr],'') +  ')' Ueb_User" & vbCrLf
        ' Daten summarizes the changed fields according to the source table of the change, and any
        ' other source gives an empty string.
        sql &= vbTab & ",(case " & vbCrLf
        sql &= vbTab & "when [Source] = 'T_ITEMS_AREA' then" & vbCrLf
  	    sql &= vbTab & vbTab & "'TUERSNR: ' + isnull(lr.TUERSNR,'') + ' | HANDLE: ' + isnull(lr.HANDLE,'') + ' | BODENBELAG: ' + isnull(lr.BODENBELAG,'') + ' | NUTZUNG: ' + isnull(lr.NUTZUNG,'') + ' | FLAECHE: ' +" & vbCrLf
  	    sql &= vbTab & vbtab & "isnull(lr.FLAECHE,'') + ' | HOEHE: ' + isnull(lr.HOEHE,'') + ' | RAUMBUCHNUMMER: '  + isnull(lr.RAUMBUCHNUMMER,'')" & vbCrLf
        sql &= vbTab & "when [Source] = 'T_FM_REINIGUNG' then" & vbCrLf
            sql &= vbTab & vbtab & "'Kategorie-Neu: ' + isnull(lr.REINKAT_KAT_NEW,'') +  ' | Kategorie-Alt: ' + isnull(lr.REINKAT_KAT_OLD,'') +  ' | Intervall-Neu: ' + isnull(lower(lr.RAUM_REIN_INT_NEW),'') + ' '  + isnull(lr.RAUM_REIN_INT_EINHEIT_NEW,'')+ ' | Intervall-Alt: ' + isnull(lower(lr.RAUM_REIN_INT_OLD),'') + ' '  + isnull(lr.RAUM_REIN_INT_EINHEIT_OLD,'')" & vbCrLf
        sql &= vbTab & "when [Source] = 'T_FM_BELEGKOSTEN' then" & vbCrLf
    	    sql &= vbTab & vbtab & "'Kostenstelle-Neu: ' + isnull(lr.KOSTEN_ID_NEW,'') + ' | Kostenstelle-Alt: ' + isnull(lr.KOSTEN_ID_OLD,'') + ' | Prozent-Neu: ' + isnull(lower(lr.KOSTEN_PROZENT_NEW),'') + ' | Prozent-Alt: ' + isnull(lower(lr.KOSTEN_PROZENT_OLD),'') + ' | FLAECHE: '" & vbCrLf
        sql &= vbTab & "when [Source] = 'T_FM_BELEGFLAECHE' then" & vbCrLf
            sql &= vbtab & vbTab & "'Nutzung-Neu: ' + isnull(lr.BELEG_NUTZUNG_NEW,'') + ' | Nutzung-Alt: ' + isnull(lr.BELEG_NUTZUNG_OLD,'')" & vbCrLf
        sql &= vbtab & "else '' end) Daten" & vbCrLf
        sql &= "from di.T_UEB_LOG_ROOM lr" & vbCrLf
        sql &= "left join ixUser iupnr on lr.username = iupnr.PNR" & vbCrLf
        sql &= "left join ixUser iu on  '%' + lr.username like iu.[User]" & vbCrLf
        ' Only active room changes of the given plan entry are returned.
        sql &= "where LOG_PLAN_ID = @pid and IS_ACTIVE = 1" & vbCrLf
        sql &= "order by rkv_id, ueb_date, ueb_time" & vbCrLf
        
        Return ds.RunQuery(sql, ds.GetNewParameter("@pid", logId))
    End Function

    Public Shared Sub SetPlanUbernahmeFreigegeben(ds As XMLStructure.TORTERIODataSource, logId As Integer)

        ' FREIGEGEBEN and chdat take the database server's time, not the client's.
        Dim sql As String = "update di.T_UEB_LOG_PLAN set FREIGEGEBEN = getdate(), chuid = @chuid, chdat = getdate() where AUTOID = @aid" & vbCrLf

        ' RunQuery is used for the update as well; the user id comes from the plug-in manager's
        ' current user.
        ds.RunQuery(sql, ds.GetNewParameter("@aid", logId),
                        ds.GetNewParameter("@chuid", PlugInLib.PlugInManager.Instance.SecurityProvider.CurrentUser.ID))

    End Sub
 
End Class
