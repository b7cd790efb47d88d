' Serves RKV configuration tables and plan package uploads through the "rkv" web-function group.
' The GET functions return the DataTable from RunQuery as Object, mostly filtered by a config id
' bound as a parameter. UploadPlanPackage reads a posted file body and inserts it, with its name,
' timestamps and the current user, into RKV.T_UEBERNAHME_UPLOAD via InsertUpateManager.
Imports System.Net.Http
Imports Secure.Interface
Imports TORTERIO.XMLStructure
Imports System.Data.Common
Imports TORTERIO.BLL.InsertUpateManager
Imports TORTERIO.BLL.WebApiBase

Public Class RKVExtensions
    <WebFunction("rkv", requestType:=WebFunction.RequestTypes.GET)>
    Public Shared Function GetConfigDescription(ds As TORTERIODataSource) As Object
        ' There is no filter, so every configuration description row is returned.
        Dim strSQL = "select * from RKV.T_CONFIG_UEBERNAHME_BESCHREIB"
        Return ds.RunQuery(strSQL)
    End Function
    <WebFunction("rkv", requestType:=WebFunction.RequestTypes.GET)>
    Public Shared Function GetAddFuncDefinitionFromId(ds As TORTERIODataSource, id As Integer) As Object
        Dim strSql = "select * from RKV.T_ADDFUNC where config_ID = @id"
        Dim params As DbParameter() = {ds.GetNewParameter("@id", id)}

        Return ds.RunQuery(strSql, params)
    End Function

    <WebFunction("rkv", requestType:=WebFunction.RequestTypes.GET)>
    Public Shared Function GetConfigUebernahmeFromId(ds As TORTERIODataSource, id As Integer) As Object
        Dim strSql = "select * from RKV.T_CONFIG_UEBERNAHME_DEFINITION where config_ID = @id"
        Dim params As DbParameter() = {ds.GetNewParameter("@id", id)}

        Return ds.RunQuery(strSql, params)
    End Function

    <WebFunction("rkv", requestType:=WebFunction.RequestTypes.GET)>
    Public Shared Function GetConfigGewerke(ds As TORTERIODataSource, id As Integer) As Object
        ' The WHERE clause tests T_GEWERK.GEWERK_ID >= 0. Definition rows with no matching
        ' T_GEWERK row have a null GEWERK_ID there, so they drop out despite the left join.
        Dim strSql = "SELECT RKV.T_CONFIG_UEBERNAHME_DEFINITION.*,
					    RKV.T_GEWERK.*,
					    RKV.T_CONFIG_UEBERNAHME_BESCHREIB.*
					FROM (
					    RKV.T_CONFIG_UEBERNAHME_DEFINITION
					    LEFT JOIN RKV.T_GEWERK
					        ON RKV.T_CONFIG_UEBERNAHME_DEFINITION.GEWERK_ID = RKV.T_GEWERK.GEWERK_ID)

					LEFT JOIN RKV.T_CONFIG_UEBERNAHME_BESCHREIB
					ON (
					    RKV.T_CONFIG_UEBERNAHME_DEFINITION.CONFIG_ID = RKV.T_CONFIG_UEBERNAHME_BESCHREIB.CONFIG_ID
					    )
					WHERE (
					    (RKV.T_GEWERK.GEWERK_ID >= 0)
					AND
					    (RKV.T_CONFIG_UEBERNAHME_DEFINITION.CONFIG_ID=@CONFIG_ID)
					    )
					ORDER BY GEWERK_OBERGRUPPE, GEWERK_UNTERGRUPPE"
        Dim params As DbParameter() = {ds.GetNewParameter("@CONFIG_ID", id)}
        Return ds.RunQuery(strSql, params)
    End Function

    <WebFunction("rkv", requestType:=WebFunction.RequestTypes.POST, allowPlainTextPost:=True)>
    Public Shared Function UploadPlanPackage(ds As TORTERIODataSource, security As SecurityProviderBase, name As String, file As StreamContent) As Boolean
        ' .Result blocks the calling thread until the whole body has been read into memory.
        Dim filedata = file.ReadAsByteArrayAsync.Result
        ' VB treats Nothing as equal to String.Empty, so a Nothing or empty name falls back to the
        ' Content-Disposition file name with its surrounding quotes trimmed, turning a quoted
        ' plan.zip into plan.zip.
        Dim filename = If(name <> String.Empty, name, file.Headers.ContentDisposition.FileName.Trim(""""c))
        Dim uw = New InsertUpateManager(ds, "RKV.T_UEBERNAHME_UPLOAD")

        uw.AddDataParameter("NAME", If(name = String.Empty, filename, name))
        ' Each DateTime.Now call is evaluated separately, so UPLOAD_DATE, CHDAT and CRDAT can
        ' differ by a few ticks.
        uw.AddDataParameter("UPLOAD_DATE", DateTime.Now)
        uw.AddDataParameter("UPLOAD_DATA", filedata)
        ' On insert, both the creator and the last changer are set to the uploading user.
        uw.AddDataParameter("CHUID", security.CurrentUser.ID)
        uw.AddDataParameter("CHDAT", DateTime.Now)
        uw.AddDataParameter("CRUID", security.CurrentUser.ID)
        uw.AddDataParameter("CRDAT", DateTime.Now)

        ' The result of PerformInsert is returned as the web function's Boolean outcome.
        Return uw.PerformInsert()
    End Function
End Class
