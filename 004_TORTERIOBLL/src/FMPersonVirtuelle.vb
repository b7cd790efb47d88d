Imports TORTERIO.XMLStructure

''' <summary>
''' Virtual persons (PersType 11000/11500) stand for the real persons assigned to them
''' (T_FMS_PERSON_VIRTUELLE); dbo.ResolvePNRs resolves a PNR list to the real persons.
''' </summary>
Public Class FMPersonVirtuelle

    ''' <summary>
    ''' Adds the real persons behind pnr (a real person stands for itself) to result. With
    ''' mitVirtueller the virtual PNR itself is added as well; separator is the list separator of
    ''' pnr (";" when Nothing).
    ''' </summary>
    Public Shared Sub GetZuweisungRealePersonen(ds As TORTERIODataSource, pnr As String, mitVirtueller As Boolean, separator As String, result As HashSet(Of String))
        If String.IsNullOrWhiteSpace(pnr) Then Return
        Dim sep = If(separator, ";")
        Dim resolved = ds.GetValue("SELECT dbo.ResolvePNRs(@pnr, @sep)", ds.GetNewParameter("@pnr", pnr), ds.GetNewParameter("@sep", sep))
        For Each p In If(resolved, "").ToString.Split({sep}, StringSplitOptions.RemoveEmptyEntries)
            result.Add(p.Trim)
        Next
        If mitVirtueller Then
            For Each p In pnr.Split({sep}, StringSplitOptions.RemoveEmptyEntries)
                result.Add(p.Trim)
            Next
        End If
    End Sub

End Class
