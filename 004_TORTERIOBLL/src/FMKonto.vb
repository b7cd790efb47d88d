' Reads and writes amounts in t_fm_konto, where a row is found either by autoid or by the four
' text keys bereich, subbereich, Elementname and Unterscheidung. InsertKontodaten acts as an
' upsert: it first queries for a row with the four keys, then inserts or updates through
' InsertUpateManager. Exceptions are caught and passed to LogHandler.ShowError, and the methods
' return Nothing or False instead of throwing.
Imports TORTERIO.XMLStructure
Public Class FMKonto

    ''' <summary>
    ''' Returns the first row matching the autoid, or Nothing when none matches or the query fails.
    ''' </summary>
    Public Shared Function SelectKontoByID(ByVal ds As TORTERIODataSource, ByVal ID As Integer) As DataRow
        Try
            Dim sSQL As String
            sSQL = "select * from t_fm_konto where autoid = " & ID

            Dim dt As DataTable = ds.RunQuery(sSQL)
            If dt.Rows.Count > 0 Then
                Return dt.Rows(0)
            End If
            Return Nothing
        Catch ex As Exception
            LogHandler.ShowError(GetType(FMKonto), "Fehler beim Auslesen der Kontodaten (by ID) " & vbNewLine & ex.Message, ex)
            Return Nothing
        End Try
    End Function


    ''' <summary>
    ''' The return type varies with the outcome. With Betrag True it is a String of betrag formatted
    ''' to two decimals in the current culture, so 1234.5 gets two decimal places plus
    ''' culture-specific grouping. With Betrag False it is the whole DataRow. It is the Double 0.0
    ''' when no row matches and Nothing after an error, so callers must check the type.
    ''' </summary>
    Public Shared Function SelectKontoByBereichSubbereichElementnameUnterscheidung(ByVal ds As TORTERIODataSource, ByVal Bereich As String, ByVal Subbereich As String, ByVal Elementname As String, ByVal Unterscheidung As String, Betrag As Boolean) As Object
        Try
            Dim sSQL As String
            sSQL = "select * from t_fm_konto" & vbNewLine
            sSQL = sSQL & "where bereich = @bereich and subbereich = @subbereich and Elementname = @elementname and Unterscheidung = @unterscheidung"
            ' Nothing keys are sent as empty strings, so Nothing and "" find the same row.
            Dim dt As DataTable = ds.RunQuery(sSQL, {ds.GetNewParameter("@bereich", If(Bereich, "")),
                                                     ds.GetNewParameter("@subbereich", If(Subbereich, "")),
                                                     ds.GetNewParameter("@elementname", If(Elementname, "")),
                                                     ds.GetNewParameter("@unterscheidung", If(Unterscheidung, ""))})
            If dt.Rows.Count > 0 Then
                If Betrag = True Then
                    Return FormatNumber(dt.Rows(0).Item("betrag"), 2)
                Else
                    Return dt.Rows(0)
                End If
            Else
                Return 0.0
            End If
        Catch ex As Exception
            LogHandler.ShowError(GetType(FMKonto), "Fehler beim Auslesen der Kontodaten (by Kategorien) " & vbNewLine & ex.Message, ex)
            Return Nothing
        End Try
    End Function


    Public Shared Function InsertKontodaten(ByVal ds As TORTERIODataSource, Bereich As String, Subbereich As String, Elementname As String, Unterscheidung As String, Betrag As Double) As Boolean
        ' Short overload that uses Jahr 0, neither the inklusive nor the exklusive flag, and
        ' Prozent 0.0.
        Return InsertKontodaten(ds, Bereich, Subbereich, Elementname, Unterscheidung, Betrag, 0, False, False, 0.0)
    End Function


    Public Shared Function InsertKontodaten(ByVal ds As TORTERIODataSource, Bereich As String, Subbereich As String, Elementname As String, Unterscheidung As String, Betrag As Double, Jahr As Integer, Inkl As Boolean, Exkl As Boolean, Prozent As Double) As Boolean
        Try


            If IsNumeric(Betrag) Then
                Dim sSQL As String
                sSQL = "Select * from t_fm_konto where bereich = @bereich and subbereich = @subbereich and Elementname = @elementname and Unterscheidung = @unterscheidung"

                ' The lookup replaces Nothing keys with empty strings, while the insert and update
                ' below pass the original key values.
                Dim dt As DataTable = ds.RunQuery(sSQL, {ds.GetNewParameter("@bereich", If(Bereich, "")),
                                                         ds.GetNewParameter("@subbereich", If(Subbereich, "")),
                                                         ds.GetNewParameter("@elementname", If(Elementname, "")),
                                                         ds.GetNewParameter("@unterscheidung", If(Unterscheidung, ""))})
                ' The five value columns are added on both paths. The four keys become data values
                ' on insert and WHERE conditions on update, so an existing row keeps its keys and
                ' only gets new values.
                Dim iUMan As InsertUpateManager = New InsertUpateManager(ds, "T_FM_KONTO")
                iUMan.AddDataParameter("Betrag", Betrag)
                iUMan.AddDataParameter("Jahr", Jahr)
                iUMan.AddDataParameter("inklusive", Inkl)
                iUMan.AddDataParameter("exklusive", Exkl)
                iUMan.AddDataParameter("Prozent", Prozent)

                If dt.Rows.Count = 0 Then
                    iUMan.AddDataParameter("Bereich", Bereich)
                    iUMan.AddDataParameter("SubBereich", Subbereich)
                    iUMan.AddDataParameter("Elementname", Elementname)
                    iUMan.AddDataParameter("Unterscheidung", Unterscheidung)
                    iUMan.PerformInsert()
                Else
                    iUMan.AddWhereParameter("Bereich", Bereich)
                    iUMan.AddWhereParameter("SubBereich", Subbereich)
                    iUMan.AddWhereParameter("Elementname", Elementname)
                    iUMan.AddWhereParameter("Unterscheidung", Unterscheidung)
                    iUMan.PerformUpdate()
                End If
                Return True
            Else
                MsgBox("Der eingegebene Betrag muss numerisch sein." & vbNewLine & "Daten (" & Elementname & ") wurde nicht gespeichert")
                Return False
            End If
        Catch ex As Exception
            LogHandler.ShowError(GetType(FMKonto), "Fehler beim Schreiben der Kontodaten " & vbNewLine & ex.Message, ex)
            Return False
        End Try
    End Function


End Class
