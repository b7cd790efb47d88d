' Builds a DataTable of column definitions (name, header, bound property, width, autosize mode),
' with one row per column added through AddNeueSpalte.
Imports System.Windows.Forms

Public Class dtSpalten

    Property dtS As DataTable

    Sub New()
        Dim dt As New DataTable
        With dt
            .Columns.Add("Columnname")
            .Columns.Add("Ueberschrift")
            .Columns.Add("DataPropertyName")
            .Columns.Add("Breite", GetType(Integer))
            .Columns.Add("Auffuellen", GetType(DataGridViewAutoSizeColumnMode))
        End With
        dtS = dt
    End Sub

    Sub AddNeueSpalte(Columname As String, Ueberschrift As String, DataPropertyName As String, Breite As Integer, Auffuellen As DataGridViewAutoSizeColumnMode)
        Dim r As DataRow = dtS.NewRow
        ' Lowercase keys still find the columns created in New, because DataTable column lookup by
        ' name ignores case when the names are unique.
        r("columnname") = Columname
        r("ueberschrift") = Ueberschrift
        r("datapropertyname") = DataPropertyName
        r("breite") = Breite
        r("Auffuellen") = Auffuellen
        dtS.Rows.Add(r)
    End Sub

End Class
