' Reads and writes appointment rows in the T_FM_Termine table. Each row is located by a Bereich, a
' category (TerKategorie), a numeric ZuID and optionally a ZuIDText, and PMClient events are kept
' in step with those rows. The older methods manage the connection themselves: they note its
' state, open it, and close it afterwards only if it was not already open, so a caller's open
' connection stays open. All SaveDates overloads lead into one upsert that first asks
' ExsistsDateValues for an existing row ID. DeleteDateValues aborts each matching row's event
' before deleting the row. Dates move between the table and the Termin object as 14-character
' yyyyMMddHHmmss strings, written by GetDateFormatted and parsed back by FromX14Date, and
' HandleTerminEvent combines these with DateValueChanged to decide whether to recreate or abort an
' event.
Imports TORTERIO.XMLStructure
Imports TORTERIO.Model
Imports TORTERIO.BLL.PM
Imports TORTERIO.BLL.PM.Parameters
Imports TORTERIO.PM.Runtime.ClientInterface

''' <summary>
''' All members are Shared and the class keeps no state of its own; every call works only through
''' the TORTERIODataSource passed in.
''' </summary>
Public Class FMTerminLayer

    <System.Obsolete("Neue Funktionen verwenden!")>
    Public Shared Function GetTerminByID(ds As TORTERIODataSource, ID As Integer) As DataTable
        ' Stays Nothing when opening the connection or running the query throws, because the Catch
        ' below discards the exception, so callers must test the result for Nothing.
        Dim dt As DataTable = Nothing
        Dim openNow As ConnectionState
        Try
            ' Read before opening so the Finally block can tell whether this method or its caller
            ' owns the open connection; if reading it throws, openNow keeps its default Closed
            ' value and the connection is closed afterwards.
            openNow = ds.Connection.State
            ds.OpenConnection()
            ' The Integer ID is concatenated as plain digits, and the returned table carries every
            ' column of the matching rows.
            dt = ds.RunQuery("SELECT * FROM T_FM_Termine WHERE ID=" & ID & " ORDER BY TERNAME")
        Catch ex As Exception
        Finally
            ' Closes only a connection that was not open on entry, so a caller that opened it
            ' beforehand can keep using it.
            If openNow <> ConnectionState.Open Then
                ds.CloseConnection()
            End If
        End Try
        Return dt
    End Function

    <System.Obsolete("Neue Funktionen verwenden!")>
    Public Shared Function GetTerminByZUIDandBereich(ds As TORTERIODataSource, zuID As Integer, Bereich As String) As DataTable
        ' Passing an empty tername makes the four-argument overload add no TerName filter.
        Return GetTerminByZUIDandBereich(ds, zuID, Bereich, String.Empty)
    End Function

    Public Shared Function GetTerminByZUIDandBereich(ds As TORTERIODataSource, zuID As Integer, Bereich As String, tername As String) As DataTable
        Dim dt As DataTable = Nothing
        Dim openNow As ConnectionState
        Try
            openNow = ds.Connection.State
            ds.OpenConnection()
            Dim l As New List(Of Data.Common.DbParameter)
            ' A Nothing Bereich is sent as an empty string, so it matches rows whose Bereich is
            ' empty rather than NULL.
            l.Add(ds.GetNewParameter("@bereich", If(Bereich, String.Empty)))
            ' zuID is written inside quotes, so the database compares ZuID with a string literal,
            ' e.g. '42' for 42.
            Dim strQuery As String = "SELECT * FROM T_FM_Termine WHERE ZUID='" & zuID & "' and Bereich=@bereich"
            ' In Visual Basic a Nothing string equals String.Empty, so both Nothing and "" skip
            ' the name filter.
            If tername <> String.Empty Then
                strQuery &= " and tername=@tername "
                l.Add(ds.GetNewParameter("@tername", tername))
            End If
            strQuery &= " ORDER BY TERNAME"
            dt = ds.RunQuery(strQuery, l.ToArray)
        Catch ex As Exception
        Finally
            If openNow <> ConnectionState.Open Then
                ds.CloseConnection()
            End If
        End Try
        ' Nothing when any step above threw.
        Return dt
    End Function

    Public Shared Function GetTerminByTerName(ds As TORTERIODataSource, TerName As String, ZuID As Integer) As DataTable
        Dim dt As DataTable = Nothing
        Dim openNow As ConnectionState
        Try
            openNow = ds.Connection.State
            ds.OpenConnection()
            Dim l As New List(Of Data.Common.DbParameter)
            ' A Nothing TerName is bound as an empty string.
            l.Add(ds.GetNewParameter("@tername", If(TerName, String.Empty)))
            ' Combines the bound name with the ZuID concatenated as digits, so only rows matching
            ' both are returned.
            dt = ds.RunQuery("SELECT * FROM T_FM_Termine WHERE Tername=@tername and ZuID=" & ZuID, l.ToArray)
        Catch ex As Exception
        Finally
            If openNow <> ConnectionState.Open Then
                ds.CloseConnection()
            End If
        End Try
        Return dt
    End Function

    <System.Obsolete("Wird nicht mehr verwendet, T_FM_Termine ist lediglich ein Platzhalter für Datumsinformationen.")>
    Public Shared Sub SaveTermin(ds As TORTERIODataSource, TerName As String, TerBeschreibung As String, Bereich As String, ErinnerungsDT As Date?, ZuID As Integer, ZuIDText As String, TerKategorie As String, Mail As String)
        ' Inserts one row without opening or closing the connection here, leaving connection
        ' handling to ExcecuteNonQuery; only these eight columns are set by the statement.
        Dim sqlQuery As String = "INSERT INTO T_FM_TERMINE (TerName,TerBeschreibung,Bereich,ErinnerungsDT,ZuID,ZuIDText,TerKategorie,EMail1) VALUES "
        sqlQuery &= "(@tername,@terdesc,@bereich,@erinndt,@zuid,@zuidtext,@terkategorie,@mail)"
        ' args(7) declares eight slots, indices 0 to 7, one for each placeholder in the VALUES
        ' list.
        Dim args(7) As Data.Common.DbParameter
        args(0) = ds.GetNewParameter("tername", TerName)
        args(1) = ds.GetNewParameter("terdesc", TerBeschreibung)
        args(2) = ds.GetNewParameter("bereich", Bereich)
        ' A Date? without a value becomes DBNull.Value through GetNullValue, so NULL is stored.
        args(3) = ds.GetNewParameter("erinndt", GetNullValue(ErinnerungsDT))
        args(4) = ds.GetNewParameter("zuid", ZuID)
        args(5) = ds.GetNewParameter("zuidtext", ZuIDText)
        args(6) = ds.GetNewParameter("terkategorie", TerKategorie)
        args(7) = ds.GetNewParameter("mail", Mail)
        ds.ExcecuteNonQuery(sqlQuery, args)
    End Sub
    ''' <summary>
    ''' Inserts one fully specified row. Failures are swallowed after a connection opened here has
    ''' been closed, so callers get no sign that the insert failed.
    ''' </summary>
    Public Shared Sub SaveTermin(ds As TORTERIODataSource, TerName As String, TerBeschreibung As String, Bereich As String, ErinnerungsDT As Date?, ErledigungsDT As Date?, Datum1 As Date?, Datum2 As Date?, Datum3 As Date?, Datum4 As Date?, Datum5 As Date?, ZuID As Integer, ZuIDText As String, TerKategorie As String, Email1 As String, Email2 As String, Email3 As String, Person1 As String, Person2 As String, Person3 As String, Tag As String, Serie As String, Intervall1 As Integer, Intervall2 As Integer, Einheit1 As Integer, Einheit2 As Integer)
        Dim openNow As ConnectionState = ds.Connection.State
        Try
            ' CorrectParamStr rewrites each argument in place through ByRef: Nothing becomes "",
            ' surrounding apostrophes are removed, and the text null becomes "". Bereich is not
            ' cleaned here; its Nothing case is handled where its parameter is built.
            CorrectParamStr(TerName)
            CorrectParamStr(TerBeschreibung)
            CorrectParamStr(ZuIDText)
            CorrectParamStr(TerKategorie)
            CorrectParamStr(Email1)
            CorrectParamStr(Email2)
            CorrectParamStr(Email3)
            CorrectParamStr(Person1)
            CorrectParamStr(Person2)
            CorrectParamStr(Person3)
            CorrectParamStr(Tag)
            CorrectParamStr(Serie)

            ds.OpenConnection()
            Dim cmd As Data.Common.DbCommand = ds.Connection.CreateCommand
            Dim sql As String
            sql = "insert into t_fm_termine(TerName,TerBeschreibung,Bereich,ErinnerungsDT,ErledigungsDT,Datum1,Datum2,Datum3,Datum4,Datum5,ZuID,ZuIDText,TerKategorie,Email1,Email2,Email3,Person1,Person2,Person3,Tag,Serie,Intervall1,Intervall2,Einheit1,Einheit2) values("
            ' ZuID and the four interval and unit integers are concatenated as digits; every other
            ' value goes through a named parameter whose name must match its placeholder.
            sql &= "@terName,@terBeschreibung,@bereich,@erinnDT,@erledDT,@Datum1,@Datum2,@Datum3,@Datum4,@Datum5," & ZuID & ",@zuIDText,@terKategorie,@email1,@email2,@email3,@person1,@person2,@person3,@tag,@serie," & Intervall1 & "," & Intervall2 & "," & Einheit1 & "," & Einheit2 & ")"

            cmd.CommandText = sql

            cmd.Parameters.Clear()

            cmd.Parameters.Add(ds.GetNewParameter("terName", TerName))
            cmd.Parameters.Add(ds.GetNewParameter("terBeschreibung", TerBeschreibung))
            cmd.Parameters.Add(ds.GetNewParameter("bereich", If(Bereich, String.Empty)))
            cmd.Parameters.Add(ds.GetNewParameter("erinnDT", GetNullValue(ErinnerungsDT)))
            cmd.Parameters.Add(ds.GetNewParameter("erledDT", GetNullValue(ErledigungsDT)))
            cmd.Parameters.Add(ds.GetNewParameter("Datum1", GetNullValue(Datum1)))
            cmd.Parameters.Add(ds.GetNewParameter("Datum2", GetNullValue(Datum2)))
            cmd.Parameters.Add(ds.GetNewParameter("Datum3", GetNullValue(Datum3)))
            cmd.Parameters.Add(ds.GetNewParameter("Datum4", GetNullValue(Datum4)))
            cmd.Parameters.Add(ds.GetNewParameter("Datum5", GetNullValue(Datum5)))
            cmd.Parameters.Add(ds.GetNewParameter("zuIDText", ZuIDText))
            cmd.Parameters.Add(ds.GetNewParameter("terKategorie", TerKategorie))
            cmd.Parameters.Add(ds.GetNewParameter("email1", Email1))
            cmd.Parameters.Add(ds.GetNewParameter("email2", Email2))
            cmd.Parameters.Add(ds.GetNewParameter("email3", Email3))
            cmd.Parameters.Add(ds.GetNewParameter("person1", Person1))
            cmd.Parameters.Add(ds.GetNewParameter("person2", Person2))
            cmd.Parameters.Add(ds.GetNewParameter("person3", Person3))
            cmd.Parameters.Add(ds.GetNewParameter("tag", Tag))
            cmd.Parameters.Add(ds.GetNewParameter("serie", Serie))

            cmd.ExecuteNonQuery()
            cmd.Dispose()
            ' Same ownership rule as the query methods: the connection is closed only if it was
            ' not open on entry.
            If openNow <> ConnectionState.Open Then
                ds.CloseConnection()
            End If
        Catch ex As Exception
            ' Mirrors the success path, so a connection opened here is not left open when a step
            ' throws; the exception itself is discarded.
            If ds IsNot Nothing Then
                If openNow <> ConnectionState.Open Then
                    ds.CloseConnection()
                End If
            End If
        End Try
    End Sub
    ''' <summary>
    ''' Overwrites every column of the rows matched by ZuID and the given TerKategorie. TerKategorie
    ''' appears in both SET and WHERE with the same value, so this call cannot move a row to another
    ''' category. Bereich is not part of the WHERE, so matching rows in every Bereich receive the
    ''' new values.
    ''' </summary>
    Public Shared Sub UpdateTermin(ds As TORTERIODataSource, TerName As String, TerBeschreibung As String, Bereich As String, ErinnerungsDT As Date?, ErledigungsDT As Date?, Datum1 As Date?, Datum2 As Date?, Datum3 As Date?, Datum4 As Date?, Datum5 As Date?, ZuID As Integer, ZuIDText As String, TerKategorie As String, Email1 As String, Email2 As String, Email3 As String, Person1 As String, Person2 As String, Person3 As String, Tag As String, Serie As String, Intervall1 As Integer, Intervall2 As Integer, Einheit1 As Integer, Einheit2 As Integer)
        Dim openNow As ConnectionState = ds.Connection.State
        Try
            CorrectParamStr(TerName)
            CorrectParamStr(TerBeschreibung)
            CorrectParamStr(ZuIDText)
            CorrectParamStr(TerKategorie)
            CorrectParamStr(Email1)
            CorrectParamStr(Email2)
            CorrectParamStr(Email3)
            CorrectParamStr(Person1)
            CorrectParamStr(Person2)
            CorrectParamStr(Person3)
            CorrectParamStr(Tag)
            CorrectParamStr(Serie)

            ds.OpenConnection()
            Dim cmd As Data.Common.DbCommand = ds.Connection.CreateCommand
            Dim sql As String
            sql = "update t_fm_termine set tername=@terName,TerBeschreibung=@terBeschreibung,Bereich=@bereich,ErinnerungsDT=@erinnDT,ErledigungsDT=@erledDT,Datum1=@Datum1,Datum2=@Datum2,Datum3=@Datum3,Datum4=@Datum4,Datum5=@Datum5"
            sql &= ", ZuID=" & ZuID & ",ZuIDText=@zuIDText,TerKategorie=@terKategorie,Email1=@email1,Email2=@email2,Email3=@email3,Person1=@person1,Person2=@person2,Person3=@person3,Tag=@tag,Serie=@serie,Intervall1=" & Intervall1 & ",Intervall2=" & Intervall2 & ",Einheit1=" & Einheit1 & ",Einheit2=" & Einheit2

            ' @whereTerKategorie is a separate parameter carrying the same value as @terKategorie,
            ' so the filter and the assignment are bound independently.
            sql &= " where zuid=" & ZuID & " and TerKategorie=@whereTerKategorie"
            cmd.CommandText = sql

            cmd.Parameters.Clear()

            cmd.Parameters.Add(ds.GetNewParameter("terName", TerName))
            ' Left keeps at most the first 245 characters, so a 300-character description is
            ' stored as its first 245. CorrectParamStr has already turned Nothing into "", so Left
            ' always receives a string.
            cmd.Parameters.Add(ds.GetNewParameter("terBeschreibung", Left(TerBeschreibung, 245)))
            cmd.Parameters.Add(ds.GetNewParameter("bereich", If(Bereich, String.Empty)))
            cmd.Parameters.Add(ds.GetNewParameter("erinnDT", GetNullValue(ErinnerungsDT)))
            cmd.Parameters.Add(ds.GetNewParameter("erledDT", GetNullValue(ErledigungsDT)))
            cmd.Parameters.Add(ds.GetNewParameter("Datum1", GetNullValue(Datum1)))
            cmd.Parameters.Add(ds.GetNewParameter("Datum2", GetNullValue(Datum2)))
            cmd.Parameters.Add(ds.GetNewParameter("Datum3", GetNullValue(Datum3)))
            cmd.Parameters.Add(ds.GetNewParameter("Datum4", GetNullValue(Datum4)))
            cmd.Parameters.Add(ds.GetNewParameter("Datum5", GetNullValue(Datum5)))
            cmd.Parameters.Add(ds.GetNewParameter("zuIDText", ZuIDText))
            cmd.Parameters.Add(ds.GetNewParameter("terKategorie", TerKategorie))
            cmd.Parameters.Add(ds.GetNewParameter("email1", Email1))
            cmd.Parameters.Add(ds.GetNewParameter("email2", Email2))
            cmd.Parameters.Add(ds.GetNewParameter("email3", Email3))
            cmd.Parameters.Add(ds.GetNewParameter("person1", Person1))
            cmd.Parameters.Add(ds.GetNewParameter("person2", Person2))
            cmd.Parameters.Add(ds.GetNewParameter("person3", Person3))
            cmd.Parameters.Add(ds.GetNewParameter("tag", Tag))
            cmd.Parameters.Add(ds.GetNewParameter("serie", Serie))
            cmd.Parameters.Add(ds.GetNewParameter("whereTerKategorie", TerKategorie))
            cmd.ExecuteNonQuery()
            cmd.Dispose()
            If openNow <> ConnectionState.Open Then
                ds.CloseConnection()
            End If
        Catch ex As Exception
            ' A connection opened here is closed before the exception is dropped, the same as on
            ' success.
            If ds IsNot Nothing Then
                If openNow <> ConnectionState.Open Then
                    ds.CloseConnection()
                End If
            End If
        End Try
    End Sub

    ''' <summary>
    ''' Aktualisiert einen Termin
    ''' </summary>
    ''' <param name="ds">Das Datasource-Objekt</param>
    ''' <param name="Bereich">Der Bereich des Termin der aktualisiert werden soll.</param>
    ''' <param name="Kategorie">Die Kategorie des Termin der aktualisiert werden soll.</param>
    ''' <param name="ZuId">Die Id des Termin der aktualisiert werden soll.</param>
    ''' <param name="ErinnerungsDT">Datum der Erinnerung</param>
    Public Shared Sub UpdateTermin(ds As TORTERIODataSource, Bereich As String, Kategorie As String, ZuId As Integer, ErinnerungsDT As Date?)
        Try
            Dim args(3) As Data.Common.DbParameter

            ' IIf evaluates both branches and returns Object, so the parameter receives the boxed
            ' date, or Nothing when ErinnerungsDT has no value.
            args(0) = ds.GetNewParameter("datR", IIf(ErinnerungsDT.HasValue, ErinnerungsDT.Value, Nothing))
            ' The type is set to DateTime explicitly because a Nothing value carries no type the
            ' parameter could infer.
            args(0).DbType = DbType.DateTime
            args(1) = ds.GetNewParameter("zuid", ZuId)
            args(2) = ds.GetNewParameter("terkat", Kategorie)
            args(3) = ds.GetNewParameter("ber", Bereich)
            ' Matches rows on all three keys, ZuID, Bereich and TerKategorie, and changes only
            ' ErinnerungsDT.
            ds.ExcecuteNonQuery("UPDATE T_FM_TERMINE SET ErinnerungsDT=@datR WHERE ZuID=@zuid AND Bereich=@ber AND TerKategorie=@terkat", args)
        Catch ex As Exception
            ' Errors reach the caller instead of being swallowed as in the older methods.
            Throw ex
        End Try
    End Sub

    ''' <summary>
    ''' Aktualisiert einen Termin
    ''' </summary>
    ''' <param name="ds">Das Datasource-Objekt</param>
    ''' <param name="Bereich">Der Bereich des Termin der aktualisiert werden soll.</param>
    ''' <param name="Kategorie">Die Kategorie des Termin der aktualisiert werden soll.</param>
    ''' <param name="TerBeschreibung">Eine Terminbeschreibung welche gesetzt werden soll.</param>
    ''' <param name="ZuId">Die Id des Termin der aktualisiert werden soll.</param>
    ''' <param name="ZuIdText">Text der eindeutig einen Termin identifizieren soll.</param>
    ''' <param name="ErinnerungsDT">Datum der Erinnerung</param>
    ''' <param name="Mail">Die Alarmierungsmail(s) welche hier hinzugefügt werden soll</param>
    Public Shared Sub UpdateTermin(ds As TORTERIODataSource, Bereich As String, Kategorie As String, TerBeschreibung As String, ZuId As Integer, ZuIdText As String, ErinnerungsDT As Date?, Mail As String)
        Try
            Dim args(6) As Data.Common.DbParameter

            args(0) = ds.GetNewParameter("datR", IIf(ErinnerungsDT.HasValue, ErinnerungsDT.Value, Nothing))
            args(0).DbType = DbType.DateTime
            args(1) = ds.GetNewParameter("zuid", ZuId)
            args(2) = ds.GetNewParameter("terkat", Kategorie)
            args(3) = ds.GetNewParameter("ber", Bereich)
            ' Truncated to 245 characters as in the full update; Left turns a Nothing description
            ' into an empty string.
            args(4) = ds.GetNewParameter("terdesc", Left(TerBeschreibung, 245))
            args(5) = ds.GetNewParameter("mail", Mail)
            args(6) = ds.GetNewParameter("zuidtext", ZuIdText)

            ' Changes four columns in the rows located by the same three keys as the date-only
            ' overload.
            ds.ExcecuteNonQuery("UPDATE T_FM_TERMINE SET ErinnerungsDT=@datR, TerBeschreibung=@terdesc, EMail1=@mail, ZuIdText=@zuidtext WHERE ZuID=@zuid AND Bereich=@ber AND TerKategorie=@terkat", args)
        Catch ex As Exception
            Throw ex
        End Try
    End Sub

    ''' <summary>
    ''' Speichert allg. Termindaten in der T_FM_Termine Tabelle, insbesondere Mail-Empfänger
    ''' </summary>
    Public Shared Sub UpdateTermin(ds As TORTERIODataSource, Bereich As String, Kategorie As String, ZUID As Integer, Email2 As String, Email3 As String, Person1 As String, Person2 As String, Person3 As String)
        Try
            ' Values added with AddDataParameter become the columns to set, and those added with
            ' AddWhereParameter select the rows; PerformUpdate then runs the statement.
            Dim upd As New InsertUpateManager(ds, "T_FM_TERMINE")
            upd.AddDataParameter("Email2", Email2)
            upd.AddDataParameter("Email3", Email3)
            upd.AddDataParameter("Person1", Person1)
            upd.AddDataParameter("Person2", Person2)
            upd.AddDataParameter("Person3", Person3)

            upd.AddWhereParameter("Bereich", Bereich)
            upd.AddWhereParameter("terKategorie", Kategorie)
            upd.AddWhereParameter("zuid", ZUID)
            upd.PerformUpdate()

        Catch ex As Exception
            ' The failure is reported through LogHandler.ShowError with the exception attached and
            ' is not rethrown, so the caller carries on.
            LogHandler.ShowError(GetType(FMTerminLayer), "Fehler beim Speichern der Daten(T_FM_TERMINE) " & vbCrLf & ex.Message, ex)
        End Try
    End Sub

    <System.Obsolete("Neue Funktionen verwenden!")>
    Public Shared Sub DeleteTerminByID(ds As TORTERIODataSource, ID As Integer)
        ' Read before opening so the caller's connection state can be restored afterwards.
        Dim openNow As ConnectionState = ds.Connection.State
        Try

            ds.OpenConnection()
            Dim cmd As Data.Common.DbCommand = ds.Connection.CreateCommand
            Dim sql As String
            ' Deletes by primary ID only; no PM event is aborted here, unlike DeleteDateValues.
            sql = "delete from t_fm_termine where id=" & ID
            cmd.CommandText = sql
            cmd.ExecuteNonQuery()
            cmd.Dispose()
            If openNow <> ConnectionState.Open Then
                ds.CloseConnection()
            End If
        Catch ex As Exception
            ' The exception is discarded after a connection opened here has been closed.
            If ds IsNot Nothing Then
                If openNow <> ConnectionState.Open Then
                    ds.CloseConnection()
                End If
            End If
        End Try
    End Sub

    <System.Obsolete("Neue Funktionen verwenden!")>
    Public Shared Sub DeleteTerminByZuIDAndBereich(ds As TORTERIODataSource, ZUID As Integer, Bereich As String)
        Dim openNow As ConnectionState = ds.Connection.State
        Try

            ds.OpenConnection()
            Dim cmd As Data.Common.DbCommand = ds.Connection.CreateCommand
            Dim sql As String
            ' Removes every row of that ZuID in the Bereich, whatever its category; a Nothing
            ' Bereich is bound as an empty string.
            sql = "delete from t_fm_termine where bereich=@bereich and zuid=" & ZUID
            cmd.CommandText = sql
            cmd.Parameters.Add(ds.GetNewParameter("bereich", If(Bereich, String.Empty)))
            cmd.ExecuteNonQuery()
            cmd.Dispose()
            If openNow <> ConnectionState.Open Then
                ds.CloseConnection()
            End If
        Catch ex As Exception
            If ds IsNot Nothing Then
                If openNow <> ConnectionState.Open Then
                    ds.CloseConnection()
                End If
            End If
        End Try
    End Sub

    Public Shared Function ExsistsDateValues(ds As TORTERIODataSource, Id As Integer) As Integer?
        ' The scalar from GetValue is converted with CType to Integer?, so a Nothing scalar
        ' becomes an Integer? without a value.
        Return CType(ds.GetValue("SELECT ID FROM T_FM_TERMINE WHERE ID=" & Id), Integer?)
    End Function

    ''' <summary>
    ''' Looks up by Bereich, category and ZuID, ignoring ZuIdText entirely.
    ''' </summary>
    Public Shared Function ExsistsDateValues(ds As TORTERIODataSource, Bereich As String, DateCategory As String, ZuId As Integer) As Integer?
        Dim l As New List(Of Data.Common.DbParameter)
        l.Add(ds.GetNewParameter("@bereich", Bereich))
        l.Add(ds.GetNewParameter("@datename", DateCategory))
        l.Add(ds.GetNewParameter("@zuid", ZuId))

        Return CType(ds.GetValue("SELECT ID FROM T_FM_TERMINE WHERE Bereich=@bereich AND TerKategorie=@datename AND ZuId=@zuid", l.ToArray), Integer?)
    End Function

    ''' <summary>
    ''' Matches on ZuIdText instead of ZuID, for rows identified by text.
    ''' </summary>
    Public Shared Function ExsistsDateValues(ds As TORTERIODataSource, Bereich As String, DateCategory As String, ZuIdText As String) As Integer?
        Dim l As New List(Of Data.Common.DbParameter)
        l.Add(ds.GetNewParameter("@bereich", Bereich))
        l.Add(ds.GetNewParameter("@datename", DateCategory))
        l.Add(ds.GetNewParameter("@zuidtext", ZuIdText))

        Return CType(ds.GetValue("SELECT ID FROM T_FM_TERMINE WHERE Bereich=@bereich AND TerKategorie=@datename AND ZuIdText=@zuidtext", l.ToArray), Integer?)
    End Function

    Public Shared Function ExsistsDateValues(ds As TORTERIODataSource, Bereich As String, DateCategory As String, ZuId As Integer, ZuIdText As String) As Integer?
        Dim l As New List(Of Data.Common.DbParameter)
        l.Add(ds.GetNewParameter("@bereich", Bereich))
        l.Add(ds.GetNewParameter("@datename", DateCategory))
        l.Add(ds.GetNewParameter("@zuid", ZuId))
        l.Add(ds.GetNewParameter("@zuidtext", ZuIdText))

        Dim sql As String = "SELECT ID FROM T_FM_TERMINE WHERE Bereich=@bereich AND TerKategorie=@datename AND ZuId=@zuid "
        ' @zuidtext is always bound but referenced only when ZuIdText is non-empty; Nothing counts
        ' as empty, so the lookup then behaves like the three-key overload.
        If ZuIdText <> String.Empty Then
            sql &= "AND ZuIdText=@zuidtext"
        End If
        Return CType(ds.GetValue(sql, l.ToArray), Integer?)
    End Function

    ''' <summary>
    ''' Sichert ein oder mehrere Datums Werte in der Tabelle T_FM_TERMINE
    ''' </summary>
    ''' <param name="ds">Die Datasource zur Datenbank</param>
    ''' <param name="Bereich">Der Bereich</param>
    ''' <param name="DateCategory">Die Terminkategorie</param>
    ''' <param name="Id">Die Id des Datensatz</param>
    ''' <param name="IdText">Der Zusatz des Ids</param>
    ''' <param name="DatumErinnerung">Das Datum der Erinnerung</param>
    Public Shared Sub SaveDates(ds As TORTERIODataSource, Bereich As String, DateCategory As String, Id As Integer, IdText As String, DatumErinnerung As Date?)
        ' Saves only a reminder date: no last or next date, interval -1 and unit Undefined (-1),
        ' which the final overload stores in Intervall1 and Einheit1.
        SaveDates(ds, Bereich, DateCategory, Id, IdText, DatumErinnerung, Nothing, Nothing, -1, FMTerminLayer.IntervalEH.Undefined, String.Empty, String.Empty)
    End Sub

    ''' <summary>
    ''' Sichert ein oder mehrere Datums Werte in der Tabelle T_FM_TERMINE
    ''' </summary>
    ''' <param name="ds">Die Datasource zur Datenbank</param>
    ''' <param name="Bereich">Der Bereich</param>
    ''' <param name="DateCategory">Die Terminkategorie</param>
    ''' <param name="Id">Die Id des Datensatz</param>
    ''' <param name="IdText">Der Zusatz des Ids</param>
    ''' <param name="DatumErinnerung">Das Datum der Erinnerung</param>
    Public Shared Sub SaveDates(ds As TORTERIODataSource, Bereich As String, DateCategory As String, Id As Integer, IdText As String, DatumErinnerung As Date?, EMail As String)
        ' Same defaults as the overload above, plus an e-mail that the final overload writes to
        ' Email1.
        SaveDates(ds, Bereich, DateCategory, Id, IdText, DatumErinnerung, Nothing, Nothing, -1, FMTerminLayer.IntervalEH.Undefined, String.Empty, String.Empty, EMail)
    End Sub

    ''' <summary>
    ''' Sichert ein oder mehrere Datums Werte in der Tabelle T_FM_TERMINE
    ''' </summary>
    ''' <param name="ds">Die Datasource zur Datenbank</param>
    ''' <param name="Bereich">Der Bereich</param>
    ''' <param name="DateCategory">Die Terminkategorie</param>
    ''' <param name="Id">Die Id des Datensatz</param>
    ''' <param name="IdText">Der Zusatz des Ids</param>
    ''' <param name="DatumErinnerung">Das Datum der Erinnerung</param>
    Public Shared Sub SaveDates(ds As TORTERIODataSource, Bereich As String, DateCategory As String, Id As Integer, IdText As String, DatumErinnerung As Date?, Name As String, Beschreibung As String)
        ' Adds a name and a description, which are stored in TerName and TerBeschreibung.
        SaveDates(ds, Bereich, DateCategory, Id, IdText, DatumErinnerung, Nothing, Nothing, -1, FMTerminLayer.IntervalEH.Undefined, Name, Beschreibung)
    End Sub

    ''' <summary>
    ''' Sichert ein oder mehrere Datums Werte in der Tabelle T_FM_TERMINE
    ''' </summary>
    ''' <param name="ds">Die Datasource zur Datenbank</param>
    ''' <param name="Bereich">Der Bereich</param>
    ''' <param name="DateCategory">Die Terminkategorie</param>
    ''' <param name="Id">Die Id des Datensatz</param>
    ''' <param name="IdText">Der Zusatz des Ids</param>
    ''' <param name="DatumErinnerung">Das Datum der Erinnerung</param>
    Public Shared Sub SaveDates(ds As TORTERIODataSource, Bereich As String, DateCategory As String, Id As Integer, IdText As String, DatumErinnerung As Date?, Name As String, Beschreibung As String, EMail As String)
        ' Combines name, description and e-mail with the no-interval defaults.
        SaveDates(ds, Bereich, DateCategory, Id, IdText, DatumErinnerung, Nothing, Nothing, -1, FMTerminLayer.IntervalEH.Undefined, Name, Beschreibung, EMail)
    End Sub

    ''' <summary>
    ''' Sichert ein oder mehrere Datums Werte in der Tabelle T_FM_TERMINE
    ''' </summary>
    ''' <param name="ds">Die Datasource zur Datenbank</param>
    ''' <param name="Bereich">Der Bereich</param>
    ''' <param name="DateCategory">Die Terminkategorie</param>
    ''' <param name="Id">Die Id des Datensatz</param>
    ''' <param name="IdText">Der Zusatz des Ids</param>
    ''' <param name="DatumErinnerung">Das Datum der Erinnerung</param>
    ''' <param name="DatumLetztes">Das Datum des letzen Termines</param>
    ''' <param name="DatumNaechstes">Das Datum des nächsten Termines</param>
    ''' <param name="Interval">Ein Intervall</param>
    ''' <param name="IntervalEinheit">Eine Intervalleinheit</param>
    Public Shared Sub SaveDates(ds As TORTERIODataSource, Bereich As String, DateCategory As String, Id As Integer, IdText As String,
         DatumErinnerung As Date?, DatumLetztes As Date?, DatumNaechstes As Date?,
         Interval As Integer, IntervalEinheit As IntervalEH)
        ' Empty Name and Beschreibung are passed on. GetNullValue maps only Nothing to DBNull, so
        ' these columns receive empty strings rather than NULL.
        SaveDates(ds, Bereich, DateCategory, Id, IdText, DatumErinnerung, DatumLetztes, DatumNaechstes, Interval, IntervalEinheit, String.Empty, String.Empty)
    End Sub

    ''' <summary>
    ''' Sichert ein oder mehrere Datums Werte in der Tabelle T_FM_TERMINE
    ''' </summary>
    ''' <param name="ds">Die Datasource zur Datenbank</param>
    ''' <param name="Bereich">Der Bereich</param>
    ''' <param name="DateCategory">Die Terminkategorie</param>
    ''' <param name="Id">Die Id des Datensatz</param>
    ''' <param name="IdText">Der Zusatz des Ids</param>
    ''' <param name="DatumErinnerung">Das Datum der Erinnerung</param>
    ''' <param name="DatumLetztes">Das Datum des letzen Termines</param>
    ''' <param name="DatumNaechstes">Das Datum des nächsten Termines</param>
    ''' <param name="Interval">Ein Intervall</param>
    ''' <param name="IntervalEinheit">Eine Intervalleinheit</param>
    Public Shared Sub SaveDates(ds As TORTERIODataSource, Bereich As String, DateCategory As String, Id As Integer, IdText As String,
         DatumErinnerung As Date?, DatumLetztes As Date?, DatumNaechstes As Date?,
         Interval As Integer, IntervalEinheit As IntervalEH, Name As String, Beschreibung As String)
        ' Forwards an empty e-mail, which is stored as an empty Email1.
        SaveDates(ds, Bereich, DateCategory, Id, IdText, DatumErinnerung, DatumLetztes, DatumNaechstes, Interval, IntervalEinheit, Name, Beschreibung, String.Empty)
    End Sub

    ''' <summary>
    ''' Sichert ein oder mehrere Datums Werte in der Tabelle T_FM_TERMINE
    ''' </summary>
    ''' <param name="ds">Die Datasource zur Datenbank</param>
    ''' <param name="Bereich">Der Bereich</param>
    ''' <param name="DateCategory">Die Terminkategorie</param>
    ''' <param name="Id">Die Id des Datensatz</param>
    ''' <param name="IdText">Der Zusatz des Ids</param>
    ''' <param name="DatumErinnerung">Das Datum der Erinnerung</param>
    ''' <param name="DatumLetztes">Das Datum des letzen Termines</param>
    ''' <param name="DatumNaechstes">Das Datum des nächsten Termines</param>
    ''' <param name="Interval">Ein Intervall</param>
    ''' <param name="IntervalEinheit">Eine Intervalleinheit</param>
    Public Shared Sub SaveDates(ds As TORTERIODataSource, Bereich As String, DateCategory As String, Id As Integer, IdText As String,
         DatumErinnerung As Date?, DatumLetztes As Date?, DatumNaechstes As Date?,
         Interval As Integer, IntervalEinheit As IntervalEH, Name As String, Beschreibung As String, EMail As String)
        'Ist der Termin schon vorhanden aktualisieren wir, sonst speichern
        Dim dsId As Integer? = Nothing
        ' When IdText is present the lookup also matches ZuIdText. Without it, any row sharing
        ' Bereich, category and ZuID is found, and the update below overwrites that row's
        ' ZuIdText.
        If IdText <> String.Empty Then
            dsId = ExsistsDateValues(ds, Bereich, DateCategory, Id, IdText)
        Else
            dsId = ExsistsDateValues(ds, Bereich, DateCategory, Id)
        End If

        Dim sql As String = String.Empty
        Dim l As New List(Of Data.Common.DbParameter)
        l.Add(ds.GetNewParameter("@bereich", Bereich))
        l.Add(ds.GetNewParameter("@datename", DateCategory))
        l.Add(ds.GetNewParameter("@zuid", Id))
        ' GetNullValue turns only Nothing into DBNull.Value, so an empty IdText is stored as an
        ' empty string and a Nothing IdText as NULL.
        l.Add(ds.GetNewParameter("@zuidtext", GetNullValue(IdText)))
        l.Add(ds.GetNewParameter("@datumerinnerung", GetNullValue(DatumErinnerung)))
        l.Add(ds.GetNewParameter("@datumletztes", GetNullValue(DatumLetztes)))
        l.Add(ds.GetNewParameter("@datumnaechstes", GetNullValue(DatumNaechstes)))
        l.Add(ds.GetNewParameter("@interval", Interval))
        ' The IntervalEH value goes into Einheit1, and LoadDateValues reads it back as an integer.
        l.Add(ds.GetNewParameter("@intervaleh", IntervalEinheit))
        l.Add(ds.GetNewParameter("@name", GetNullValue(Name)))
        l.Add(ds.GetNewParameter("@beschreibung", GetNullValue(Beschreibung)))
        l.Add(ds.GetNewParameter("@email", GetNullValue(EMail)))

        ' The update path rewrites all twelve columns of the found row, key columns included, and
        ' addresses the row by the primary ID from the lookup.
        If dsId.HasValue Then
            sql = "UPDATE T_FM_TERMINE SET Bereich=@bereich, TerKategorie=@datename, ZuId=@zuid, ZuIdText=@zuidtext, " & vbNewLine
            ' Column mapping to keep in mind: DatumNaechstes goes to ErledigungsDT and
            ' DatumLetztes goes to Datum1, in both branches.
            sql &= "ErinnerungsDT=@datumerinnerung, ErledigungsDT=@datumnaechstes, Datum1=@datumletztes, Intervall1=@interval, Einheit1=@intervaleh," & vbNewLine
            sql &= "TerName=@name, TerBeschreibung=@beschreibung, Email1=@email" & vbNewLine
            ' The vbNewLine appended above supplies the whitespace between Email1=@email and
            ' WHERE.
            sql &= "WHERE Id=" & dsId.Value
        Else
            ' Used when the lookup found no ID; it fills the same twelve columns with the same
            ' mapping as the update.
            sql = "INSERT INTO T_FM_TERMINE (Bereich,TerKategorie,ZuId,ZuIdText,ErinnerungsDT,ErledigungsDT,Datum1,TerName,TerBeschreibung,Intervall1,Einheit1,Email1) VALUES (" & vbNewLine
            sql &= "@bereich,@datename,@zuid,@zuidtext,@datumerinnerung,@datumnaechstes,@datumletztes,@name,@beschreibung,@interval,@intervaleh,@email)"
        End If
        ds.ExcecuteNonQuery(sql, l.ToArray)
    End Sub

    ''' <summary>
    ''' Löscht ein Termin, sofern er vorhanden ist
    ''' </summary>
    ''' <param name="ds">Das Datasource-Objekt</param>
    ''' <param name="Id">Die Id des Termins welcher gelöscht werden soll</param>
    Public Shared Function DeleteDateValues(ds As TORTERIODataSource, Id As Integer) As Boolean
        ' Deletes by primary ID through RunQuery without aborting any PM event, unlike the keyed
        ' overload below.
        ds.RunQuery("DELETE FROM T_FM_TERMINE WHERE ID=" & Id)
    End Function

    Public Shared Function DeleteDateValues(ds As TORTERIODataSource, Bereich As String, DateCategory As String, ZuId As Integer) As Boolean
        ' The Integer ZuId widens to an Integer? with a value, so the ZuId filter is applied; the
        ' empty text leaves ZuIdText unfiltered.
        DeleteDateValues(ds, Bereich, DateCategory, ZuId, String.Empty)
    End Function

    Public Shared Function DeleteDateValues(ds As TORTERIODataSource, Bereich As String, DateCategory As String, ZuIdText As String) As Boolean
        ' Nothing for ZuId gives an Integer? without a value, so only Bereich, category and
        ' ZuIdText filter the rows.
        DeleteDateValues(ds, Bereich, DateCategory, Nothing, ZuIdText)
    End Function

    Public Shared Function DeleteDateValues(ds As TORTERIODataSource, Bereich As String, ZuId As Integer, ZuIdText As String) As Boolean
        ' With an empty category, rows of every category that have this ZuId and text are removed.
        DeleteDateValues(ds, Bereich, String.Empty, ZuId, ZuIdText)
    End Function

    Public Shared Function DeleteDateValues(ds As TORTERIODataSource, Bereich As String, ZuId As Integer) As Boolean
        ' Removes every row of the Bereich with this ZuId, across all categories and texts.
        DeleteDateValues(ds, Bereich, String.Empty, ZuId, String.Empty)
    End Function

    Public Shared Function DeleteDateValues(ds As TORTERIODataSource, Bereich As String, ZuIdText As String) As Boolean
        ' Removes every row of the Bereich whose ZuIdText matches, across all categories.
        DeleteDateValues(ds, Bereich, String.Empty, Nothing, ZuIdText)
    End Function

    ''' <summary>
    ''' Löscht ein Termin, sofern er vorhanden ist
    ''' </summary>
    ''' <param name="ds">Das Datasource-Objekt</param>
    ''' <param name="Bereich">Der Bereich des Termins welcher gelöscht werden soll</param>
    ''' <param name="DateCategory">Die Kategorie des Termins welcher gelöscht werden soll</param>
    ''' <param name="ZuId">Die Id des Termins welcher gelöscht werden soll</param>
    Public Shared Function DeleteDateValues(ds As TORTERIODataSource, Bereich As String, DateCategory As String, ZuId As Integer?, ZuIdText As String) As Boolean
        ' Two identical parameter lists are built so that the SELECT and the later DELETE each get
        ' their own parameter objects instead of sharing those already bound to the first command.
        Dim l As New List(Of Data.Common.DbParameter)
        Dim ld As New List(Of Data.Common.DbParameter)
        l.Add(ds.GetNewParameter("@bereich", Bereich))
        l.Add(ds.GetNewParameter("@datename", DateCategory))
        ' An empty ZuId is bound as DBNull; it is bound in every case but referenced only when
        ' ZuId has a value.
        l.Add(ds.GetNewParameter("@zuid", GetNullValue(ZuId)))
        l.Add(ds.GetNewParameter("@zuidtext", ZuIdText))

        ld.Add(ds.GetNewParameter("@bereich", Bereich))
        ld.Add(ds.GetNewParameter("@datename", DateCategory))
        ld.Add(ds.GetNewParameter("@zuid", GetNullValue(ZuId)))
        ld.Add(ds.GetNewParameter("@zuidtext", ZuIdText))

        ' The WHERE clause is built once and reused for the DELETE, so both statements apply the
        ' same filter.
        Dim sql As String = "SELECT * FROM T_FM_TERMINE WHERE Bereich=@bereich" & vbNewLine
        Dim chkall As Boolean = True
        If ZuId.HasValue Then
            sql &= " AND ZuId=@zuid"
            chkall = False
        End If
        If ZuIdText <> String.Empty Then
            ' LIKE lets wildcard characters in the value act as patterns: a ZuIdText ending in %
            ' matches every text with that prefix, while plain text matches only that text.
            sql &= " AND ZuIdText like @zuidtext"
            chkall = False
        End If
        If DateCategory <> String.Empty Then
            sql &= " AND TerKategorie like @datename"
            chkall = False
        End If
        'Mindestens eine Suchkomponente muss vorhanden sein, da sonst alle Termin-Einträge gelöscht werden
        If chkall Then
            ' DeleteDateValues(ds, Bereich, ZuIdText) called with an empty ZuIdText reaches this
            ' point with chkall still True and throws before any query runs.
            Throw New ArgumentException("Die Felder Id, IdText und Kategorie dürfen nicht gleichzeitug leer sein.")
        End If

        Dim dt As DataTable = ds.RunQuery(sql, l.ToArray)
        ' Each matching row's PM event is aborted first, using that row's stored Bereich,
        ' TerKategorie and ZuID (passed as text), so the event does not outlive its row.
        For Each Dr As DataRow In dt.Rows
            PMClient.AbortEvent(ds, CStr(Dr("Bereich")), CStr(Dr("TerKategorie")), CStr(Dr("ZuID")))
        Next

        ' Turns "SELECT * FROM ..." into "DELETE FROM ...", keeping the filter built above.
        sql = sql.Replace("SELECT *", "DELETE")
        ds.ExcecuteNonQuery(sql, ld.ToArray)
    End Function

    Public Shared Function DateValueChanged(ds As TORTERIODataSource, Bereich As String, DateCategory As String, ZuId As Integer?, ZuIdText As String, _
        DatumErinnerung As Date?, Optional ComparePattern As String = "yyyyMMdd") As Boolean
        ' Compares only the reminder date; the last and next dates are passed as Nothing, so their
        ' checks are skipped.
        Return DateValueChanged(ds, Bereich, DateCategory, ZuId, ZuIdText, _
            DatumErinnerung, Nothing, Nothing, -1, FMTerminLayer.IntervalEH.Undefined, ComparePattern)
    End Function

    Public Shared Function DateValueChanged(ds As TORTERIODataSource, Bereich As String, DateCategory As String, ZuId As Integer?, ZuIdText As String, _
        DatumErinnerung As Date?, DatumLetztes As Date?, DatumNaechstes As Date?, _
        Interval As Integer, IntervalEinheit As IntervalEH, Optional ComparePattern As String = "yyyyMMdd") As Boolean
        Dim l As New List(Of Data.Common.DbParameter)
        l.Add(ds.GetNewParameter("@bereich", Bereich))
        l.Add(ds.GetNewParameter("@datename", DateCategory))
        l.Add(ds.GetNewParameter("@zuid", GetNullValue(ZuId)))
        l.Add(ds.GetNewParameter("@zuidtext", ZuIdText))
        ' Rows are always narrowed by Bereich and by exact category; unlike the delete, no LIKE is
        ' used here.
        Dim sel As String = "SELECT * FROM T_FM_TERMINE WHERE Bereich=@bereich AND TerKategorie=@datename"
        ' Chooses the identity filter: both keys, ZuId only, text only, or neither. When ZuId is
        ' Nothing and the text is empty, the first row of that Bereich and category is compared.
        If ZuId.HasValue AndAlso ZuIdText <> String.Empty Then
            sel &= " AND ZuId=@zuid AND ZuIdText=@zuidtext"
        ElseIf ZuId.HasValue AndAlso ZuIdText = String.Empty Then
            sel &= " AND ZuId=@zuid "
        ElseIf Not ZuId.HasValue AndAlso ZuIdText <> String.Empty Then
            sel &= " AND ZuIdText=@zuidtext"
        End If
        Dim dt As DataTable = ds.RunQuery(sel, l.ToArray)
        ' Each supplied date is formatted with ComparePattern on both sides. With the default
        ' yyyyMMdd, two values on the same day but at different times compare equal and count as
        ' unchanged. A stored NULL formats to "" and so differs from any supplied date.
        If (dt IsNot Nothing AndAlso dt.Rows.Count > 0) Then
            If DatumErinnerung.HasValue Then
                If GetDateFormatted(dt.Rows(0)("ErinnerungsDT"), ComparePattern) <> DatumErinnerung.Value.ToString(ComparePattern) Then
                    Return True
                End If
            End If
            If DatumLetztes.HasValue Then
                ' DatumLetztes is compared with the ErledigungsDT column.
                If GetDateFormatted(dt.Rows(0)("ErledigungsDT"), ComparePattern) <> DatumLetztes.Value.ToString(ComparePattern) Then
                    Return True
                End If
            End If
            If DatumNaechstes.HasValue Then
                ' DatumNaechstes is compared with the Datum1 column.
                If GetDateFormatted(dt.Rows(0)("Datum1"), ComparePattern) <> DatumNaechstes.Value.ToString(ComparePattern) Then
                    Return True
                End If
            End If
        Else
            ' A missing row counts as a change, so the first save of a key always reports True.
            Return True
        End If
        ' Reached when every supplied date matches, or when no date was supplied at all; the
        ' interval arguments take no part in the comparison.
        Return False
    End Function

    ''' <summary>
    ''' Lädt die Terminbezogenen Daten aus der Tabelle T_FM_TERMINE
    ''' </summary>
    ''' <param name="ds">Das Datenbank Zugriffsobjekt</param>
    ''' <param name="Id">Die Id eines Datensatz um diese zu laden</param>
    Public Shared Function LoadDateValues(ds As TORTERIODataSource, Id As Integer) As BLL.PM.Parameters.Termin
        Dim RetVal As New BLL.PM.Parameters.Termin

        ' If no row is found, or RunQuery returns Nothing, the method returns Nothing at the end.
        Dim dt As DataTable = ds.RunQuery("SELECT * FROM T_FM_TERMINE WHERE ID=" & Id)
        If dt IsNot Nothing AndAlso dt.Rows.Count > 0 Then
            Dim row As DataRow = dt.Rows(0)
            RetVal.RowId = CInt(row("Id"))
            RetVal.Bereich = row("Bereich").ToString
            RetVal.TerKategorie = row("TerKategorie").ToString
            ' SubBereich receives the same TerKategorie value, and HandleTerminEvent passes
            ' SubBereich on as the category.
            RetVal.SubBereich = row("TerKategorie").ToString
            RetVal.Name = row("TerName").ToString
            ' CInt needs a non-null ZuId in the row.
            RetVal.ZuID = CInt(row("ZuId"))
            RetVal.ZUIDText = row("ZuIdText").ToString
            RetVal.Tag = row("Tag").ToString

            ' Dates become 14-character yyyyMMddHHmmss strings, the layout FromX14Date parses
            ' back; NULL or non-date columns become empty strings.
            RetVal.ErinnerungsDT = GetDateFormatted(row("ErinnerungsDT"), "yyyyMMddHHmmss")
            RetVal.ErledigungsDT = GetDateFormatted(row("ErledigungsDT"), "yyyyMMddHHmmss")
            RetVal.Datum1 = GetDateFormatted(row("Datum1"), "yyyyMMddHHmmss")
            RetVal.Datum2 = GetDateFormatted(row("Datum2"), "yyyyMMddHHmmss")
            RetVal.Datum3 = GetDateFormatted(row("Datum3"), "yyyyMMddHHmmss")
            RetVal.Datum4 = GetDateFormatted(row("Datum4"), "yyyyMMddHHmmss")
            RetVal.Datum5 = GetDateFormatted(row("Datum5"), "yyyyMMddHHmmss")

            ' EndeDT is read from the column named EndDate.
            RetVal.EndeDT = GetDateFormatted(row("EndDate"), "yyyyMMddHHmmss")
            RetVal.SendeDT = GetDateFormatted(row("SendeDT"), "yyyyMMddHHmmss")

            RetVal.Person1 = row("Person1").ToString
            RetVal.Person2 = row("Person2").ToString
            RetVal.Person3 = row("Person3").ToString

            RetVal.Email1 = row("EMail1").ToString
            RetVal.Email2 = row("EMail2").ToString
            RetVal.Email3 = row("EMail3").ToString

            ' NULL interval and unit columns load as -1, the same value that IntervalEH.Undefined
            ' and the SaveDates defaults use.
            RetVal.Intervall1 = If(IsDBNull(row("Intervall1")), -1, CInt(row("Intervall1")))
            RetVal.Einheit1 = If(IsDBNull(row("Einheit1")), -1, CInt(row("Einheit1")))
            RetVal.Intervall2 = If(IsDBNull(row("Intervall2")), -1, CInt(row("Intervall2")))
            RetVal.Einheit2 = If(IsDBNull(row("Einheit2")), -1, CInt(row("Einheit2")))

            ' A NULL Aktiv column loads as False.
            RetVal.Aktiv = CBool(If(IsDBNull(row("Aktiv")), False, row("Aktiv")))

            Return RetVal
        End If
        Return Nothing
    End Function

    Public Shared Function LoadDateValues(ds As TORTERIODataSource, Bereich As String, DateCategory As String, ZuId As Integer?, ZuIdText As String) As BLL.PM.Parameters.Termin
        ' ZuId must have a value, because .Value on an Integer? without one throws
        ' InvalidOperationException. An empty ZuIdText drops the text from the lookup.
        Dim X As Integer? = ExsistsDateValues(ds, Bereich, DateCategory, ZuId.Value, ZuIdText)
        If X.HasValue Then
            Return LoadDateValues(ds, X.Value)
        End If
        Return Nothing
    End Function

    Public Shared Sub HandleTerminEvent(ds As TORTERIODataSource, Termin As BLL.PM.Parameters.Termin, UserId As Integer)
        ' A non-empty reminder string leads to recreating the event when the stored dates differ;
        ' an empty one leads to aborting the event.
        If Termin.ErinnerungsDT <> String.Empty Then
            'Trennung eines Datumswertes
            If (DateValueChanged(ds, Termin.Bereich, Termin.SubBereich, Termin.ZuID, Termin.ZUIDText, FMTerminLayer.FromX14Date(Termin.ErinnerungsDT), FMTerminLayer.FromX14Date(Termin.ErledigungsDT), Nothing, -1, FMTerminLayer.IntervalEH.Undefined)) Then
                ' Both dates are parsed from their 14-character strings, and an empty
                ' ErledigungsDT becomes Nothing so its check is skipped. The ZuID is passed as
                ' text, the same form DeleteDateValues uses for AbortEvent.
                PMClient.CreateEventAbortExsisting(ds, Termin.Bereich, Termin.SubBereich, CStr(Termin.ZuID), Termin, UserId)
            End If
        Else
            'Der Termin wurde hier bereit erledigt, setzen des entsprechenden Events
            If Not PMClient.AbortEvent(ds, Termin.Bereich, Termin.SubBereich, CStr(Termin.ZuID)) Then
            End If
        End If
    End Sub


#Region "Private Funktionen"

    ''' <summary>
    ''' Normalises a string in place through ByRef. For example, ''abc' becomes abc, and 'NULL'
    ''' first loses its apostrophes and is then emptied by the case-insensitive null check.
    ''' </summary>
    Public Shared Sub CorrectParamStr(ByRef Str As String)
        ' Visual Basic's = treats Nothing and "" as equal, so this replaces Nothing and leaves ""
        ' as it is; afterwards Str is never Nothing, which the calls below rely on.
        If Str = Nothing Then Str = ""
        ' TrimStart removes every leading apostrophe, not just one.
        If Str.StartsWith("'") Then Str = Str.TrimStart("'"c)
        If Str.EndsWith("'") Then Str = Str.TrimEnd("'"c)
        ' Runs after the trimming, so a quoted null is caught as well.
        If Str.ToLower = "null" Then Str = ""
    End Sub

    ''' <summary>
    ''' Prepares values for parameters: Nothing becomes DBNull.Value and anything else is returned
    ''' unchanged. A Date? arrives boxed, so an empty one is already Nothing here and a filled one
    ''' arrives as its Date. An empty string is not Nothing and stays an empty string.
    ''' </summary>
    Private Shared Function GetNullValue(value As Object) As Object
        If value Is Nothing Then
            Return DBNull.Value
        ElseIf TypeOf value Is Nullable Then
            Dim x As Date? = value
            If x.HasValue Then
                Return x.Value
            Else
                Return DBNull.Value
            End If
        Else
            Return value
        End If
    End Function

    ''' <summary>
    ''' Formats only values that are actually DateTime; Nothing, DBNull and any other type yield
    ''' String.Empty. With pattern yyyyMMdd, a stored date yields eight digits.
    ''' </summary>
    Public Shared Function GetDateFormatted(val As Object, Pattern As String) As String
        If val IsNot Nothing AndAlso Not IsDBNull(val) AndAlso TypeOf val Is DateTime Then
            Return CDate(val).ToString(Pattern)
        End If
        Return String.Empty
    End Function

    ''' <summary>
    ''' Parses the yyyyMMddHHmmss layout that GetDateFormatted writes: characters 0–3 are the year,
    ''' 4–5 the month, 6–7 the day, 8–9 the hour, 10–11 the minute and 12–13 the second. Any other
    ''' length, and Nothing, yields Nothing. Non-digits make CInt throw, and out-of-range parts make
    ''' the DateTime constructor throw.
    ''' </summary>
    Public Shared Function FromX14Date(val As String) As Date?
        If val <> String.Empty AndAlso val.Length = 14 Then
            Return New DateTime(CInt(val.Substring(0, 4)), CInt(val.Substring(4, 2)), CInt(val.Substring(6, 2)), CInt(val.Substring(8, 2)), CInt(val.Substring(10, 2)), CInt(val.Substring(12, 2)))
        End If
        Return Nothing
    End Function

#End Region

    ''' <summary>
    ''' Die Intervall Angaben
    ''' </summary>
    Public Enum IntervalEH
        ''' <summary>
        ''' SaveDates passes Undefined (-1) when no interval is set, which matches the -1 that
        ''' LoadDateValues reports for a NULL unit.
        ''' </summary>
        Undefined = -1
        UndefinedOld1 = 0
        UndefinedOld2 = 1
        Tag = 2
        Woche = 3
        Monat = 4
        Quartal = 5
        JahrHalb = 6
        Jahr = 7
    End Enum

End Class
