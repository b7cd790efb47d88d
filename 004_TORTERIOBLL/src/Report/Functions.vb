' Registers an existing report file as a database document through DocumentHelper.AddDocument,
' recorded under the current plug-in user's ID.
Imports System.IO
Imports TORTERIO.BLL.Documents.DocumentHelper
Imports TORTERIO.XMLStructure


Namespace Report
Public Class Functions

    ''' <summary>
    ''' Returns False without touching the database when the file is missing. cat and word go
    ''' through CInt, so non-numeric text throws. Both file dates are set to the current time rather
    ''' than read from the file.
    ''' </summary>
    Public Shared Function AddReportToDocuments(reportPath As String, ds As TORTERIODataSource, cat As String, word As String, key As String) As Boolean
        Dim result As Boolean = False

        If File.Exists(reportPath) Then
            Dim doc As New TORTERIO.BLL.Documents.Document
            doc.Name = Path.GetFileNameWithoutExtension(reportPath)
            doc.DataType = TORTERIO.BLL.Documents.DocumentHelper.DocumentDataType.Database
            doc.FileCreateDate = Now
            doc.FileChangeDate = Now
            doc.SourceFile = reportPath
            doc.Bezeichnung = doc.Name
            doc.KeyType = TORTERIO.BLL.Documents.DocumentHelper.DocumentKeyType.RKV
            doc.Category = CInt(cat)
            doc.Word = CInt(word)
            doc.Key = key

            TORTERIO.BLL.Documents.DocumentHelper.AddDocument(doc, ds, TORTERIO.PlugInLib.PlugInManager.Instance, TORTERIO.PlugInLib.PlugInManager.Instance.SecurityProvider.CurrentUser.ID)
            result = True
        End If

        Return result
    End Function

End Class
End Namespace
