''' <summary>
''' Creates an external person record in T_FMS_PERSON. When the dialog opens it reserves the next
''' free personnel number by inserting a placeholder row, then loads the person-type list and the
''' suggestions for the entry fields. On OK the entered values overwrite that placeholder through
''' UpdateFromIPA. On any other close, the "NEW" marker in txtPNREN.Tag makes FormClosing delete the
''' row again, so an abandoned dialog leaves nothing behind. All database work goes through the
''' shared data source m_ds with a new command per step, and the public shared InsertIntoIPA,
''' UpdateFromIPA and GetNextFreeExtPNR need only a data source and a command, not a form instance.
''' </summary>
Public Class FAddExternePerson

    ''' <summary>
    ''' Data source handed in by the constructor and used by every database step of the form; each
    ''' step calls OpenConnection on it before creating a command from its Connection.
    ''' </summary>
    Dim m_ds As TORTERIO.XMLStructure.TORTERIODataSource
    Dim m_dt As DataTable


    Sub New(ds As XMLStructure.TORTERIODataSource)

        ' The three steps below each catch their own errors, so this handler mainly sees failures
        ' from InitializeComponent or the field assignment.
        Try
            ' This call is required by the designer.
            InitializeComponent()
            ' Add any initialization after the InitializeComponent() call.

            m_ds = ds

            ' The placeholder row comes first because it puts the number into txtPNREN and sets
            ' the "NEW" tag that FormClosing and cmdOKEN_Click depend on.
            ShowPanelNewExt()
            FillExtPersTypeCombo()
            FillExtNewAutoComplete()

        Catch ex As Exception
            LogHandler.ShowError(GetType(FAddExternePerson), "Fehler beim Laden der Daten " & vbNewLine & ex.Message, ex)
        End Try

    End Sub


    ''' <summary>
    ''' Reserves a personnel number by inserting a minimal row at once: the next free number, DVERNR
    ''' "1", type 20, and every other column at InsertIntoIPA's single-space defaults. The "NEW" tag
    ''' marks the row as provisional until OK clears it. On failure a message box appears and the
    ''' tag stays unset, so FormClosing will not try to delete anything.
    ''' </summary>
    Private Sub ShowPanelNewExt()

        Try

            m_ds.OpenConnection()
            Dim tCmd As System.Data.Common.DbCommand = m_ds.Connection.CreateCommand()
            ' GetNextFreeExtPNR only sets CommandText and adds no parameters, so the same command
            ' can then carry InsertIntoIPA's full parameter set without leftover values.
            Dim mPNR As String = FAddExternePerson.GetNextFreeExtPNR(tCmd)
            FAddExternePerson.InsertIntoIPA(m_ds, tCmd, mPNR, "1" _
                                               , PERSTYPE:=20)
            FillExtPersTypeCombo()
            txtPNREN.Text = mPNR
            txtPNREN.Tag = "NEW"

        Catch ex As Exception
            MsgBox("Fehler beim Anlegen eines externen Mitarbeiters!" & vbNewLine & ex.Message, MsgBoxStyle.Critical, "Fehler...")
        Finally

        End Try

    End Sub
    ''' <summary>
    ''' Binds cmbPersType to the person types with an ID from 11 to 9999, showing Bezeichnung and
    ''' returning ID as SelectedValue; the same range bounds the PERSTYPE filter in
    ''' GetNextFreeExtPNR.
    ''' </summary>
    Private Sub FillExtPersTypeCombo()
        Try

            Dim mSQLSelect As String = "SELECT * FROM T_FMS_PERSON_TYP WHERE ID > 10  and id < 10000 ORDER BY ID"

            Dim m_dt As DataTable = m_ds.RunQuery(mSQLSelect)

            cmbPersType.DisplayMember = "Bezeichnung"
            cmbPersType.ValueMember = "ID"

            ' DisplayMember and ValueMember are set before DataSource, so the combo binds with the
            ' right columns from the first load.
            cmbPersType.DataSource = m_dt
            ' Copy detaches the rows from the bound table, so the "(Alle)" row inserted into mDT2
            ' does not appear in cmbPersType.
            Dim mDT2 As DataTable = DirectCast(cmbPersType.DataSource, DataTable).Copy

            Dim dr As DataRow = mDT2.NewRow
            dr("ID") = -1
            dr("Bezeichnung") = "(Alle)"
            mDT2.Rows.InsertAt(dr, 0)

        Catch ex As Exception
            LogHandler.ShowError(GetType(FAddExternePerson), "Fehler beim Laden der Daten(Combo) " & vbNewLine & ex.Message, ex)
        Finally


        End Try
    End Sub

    ''' <summary>
    ''' Deletes the provisional row whenever the form closes while txtPNREN is still tagged "NEW",
    ''' which covers Cancel, the window's close button and an OK that failed. After a successful OK
    ''' the tag is empty and the row is kept.
    ''' </summary>
    Private Sub FIPASelect_FormClosing(sender As Object, e As FormClosingEventArgs) Handles Me.FormClosing

        Try

            If txtPNREN.Tag = "NEW" Then
                ' RTrim on the stored PNR lets a blank-padded column value match the unpadded
                ' number held in the text box.
                Dim mSQLDel As String = "DELETE FROM T_FMS_PERSON WHERE RTrim(PNR)=@PNR"
                m_ds.OpenConnection()
                Dim tCmd As System.Data.Common.DbCommand = m_ds.Connection.CreateCommand()
                tCmd.Parameters.Add(m_ds.GetNewParameter("PNR", txtPNREN.Text))
                tCmd.CommandText = mSQLDel
                tCmd.ExecuteNonQuery()
                tCmd.Dispose()
            End If
        Catch ex As Exception
            LogHandler.ShowError(GetType(FAddExternePerson), "Fehler beim Schließen des Fensters" & vbNewLine & ex.Message, ex)
        Finally

        End Try

    End Sub

    ''' <summary>
    ''' Fills the suggestion lists for the entry fields. The service number and organisation combos
    ''' are bound to the rows that FMPerson.GetDistinctComboBoxSQL selects for their columns. Each
    ''' text box named in Targets then gets, as autocomplete entries, the distinct trimmed values
    ''' already stored in the matching T_FMS_Person column.
    ''' </summary>
    Private Sub FillExtNewAutoComplete()
        Try

            Dim mDt As System.Data.DataTable = m_ds.RunQuery(FMPerson.GetDistinctComboBoxSQL("DSTNRK"))
            cmbDSTNRKNewEx.ValueMember = "DSTNRK"
            cmbDSTNRKNewEx.DisplayMember = "DSTNRK"
            cmbDSTNRKNewEx.DataSource = mDt

            mDt = m_ds.RunQuery(FMPerson.GetDistinctComboBoxSQL("ORGBEZ"))
            cmbORGBEZNewExt.ValueMember = "ORGBEZ"
            cmbORGBEZNewExt.DisplayMember = "ORGBEZ"
            cmbORGBEZNewExt.DataSource = mDt


            ' Sources and Targets are parallel: Sources(i) is the column whose values feed the
            ' text box named Targets(i), so both arrays must keep the same length and order.
            Dim Sources As String() = New String() {"AKGRL", "AKGRK", "ATITL", "ATITK", "AKGR2L",
                                                         "AKGR2K",
                                                         "BTITL",
                                                         "BTITK",
                                                         "FTITL",
                                                         "FTITK"}

            Dim Targets As String() = New String() {"txtAKGRLEN",
                                                     "txtAKGRKEN",
                                                     "txtATITLEN",
                                                     "txtATITKEN",
                                                     "txtAKGR2LEN",
                                                     "txtAKGR2KEN",
                                                     "txtBTITLEN",
                                                     "txtBTITKEN",
                                                     "txtFTITLEN",
                                                     "txtFTITKEN"
                                                     }


            For i As Integer = 0 To Sources.Length - 1
                Dim aTB As TextBox
                ' Controls(name) searches only the direct children of tabExtNew; a name not found
                ' there gives Nothing, the next line then throws, and the Catch ends the loop for
                ' all remaining boxes.
                aTB = DirectCast(tabExtNew.Controls(Targets(i)), TextBox)
                ' A box that already has entries is left as it is, so running the fill again adds
                ' no duplicates.
                If aTB.AutoCompleteCustomSource.Count = 0 Then

                    ' Column names cannot be bound as SQL parameters, so @source is a text
                    ' placeholder replaced below; for "AKGRL" the query reads SELECT DISTINCT
                    ' RTrim(AKGRL) AS AKGRL FROM T_FMS_Person WHERE Len(RTrim(AKGRL) + '') > 0.
                    ' The Len filter drops blank values, and NULLs too, since their length never
                    ' compares greater than zero.
                    Dim mSQL As String =
                        "SELECT DISTINCT RTrim(@source) AS @source FROM T_FMS_Person WHERE Len(RTrim(@source) + '') > 0"
                    mDt = m_ds.RunQuery(mSQL.Replace("@source", Sources(i)))

                    aTB.SuspendLayout()

                    For Each dr As DataRow In mDt.Rows
                        ' Each result row has one column, and its trimmed text becomes one
                        ' suggestion; NULLs are already filtered out, so the cast to String does
                        ' not meet DBNull.
                        aTB.AutoCompleteCustomSource.Add(CType(dr(0), String))
                    Next

                    aTB.ResumeLayout()
                End If

            Next i

        Catch ex As Exception
            LogHandler.ShowError(GetType(FAddExternePerson), "Fehler beim Laden der Daten(FillExtNew) " & vbNewLine & ex.Message, ex)
        Finally

        End Try
    End Sub


    ''' <summary>
    ''' Derives the next external personnel number from the first PNR the query returns among
    ''' persons typed 11 to 9999, sorted descending. Appending "" turns a Nothing or DBNull scalar
    ''' into an empty string, and with no such person numbering starts at "9000001". Otherwise Val
    ''' reads the leading numeric part and adds one, so "9000041" gives "9000042", while text with
    ''' no leading digits gives "1". The number is only taken once a row with it exists, as
    ''' ShowPanelNewExt inserts right after.
    ''' </summary>
    Public Shared Function GetNextFreeExtPNR(tCmd As System.Data.Common.DbCommand) As String
        tCmd.CommandText = "SELECT PNR FROM T_FMS_PERSON WHERE PERSTYPE > 10 and PersType < 10000 ORDER BY PNR DESC"
        Dim pnrBET As String = tCmd.ExecuteScalar & ""
        If pnrBET <> String.Empty Then
            pnrBET = Val(pnrBET) + 1
        Else
            pnrBET = "9000001"
        End If
        Return pnrBET
    End Function
    ''' <summary>
    ''' fügt einen Datensatz in die IPA Datenbank IPADBF ein.
    ''' </summary>
    Public Shared Sub InsertIntoIPA(ds As XMLStructure.TORTERIODataSource, tCmd As System.Data.Common.DbCommand, PNR As String _
                ,
                                     DVERNR As String, Optional VONDAT As String = " ", Optional IDENT As String = " ",
                                     Optional FNAME As String = " ",
                                     Optional VNAM As String = " ", Optional AKGRK As String = " ",
                                     Optional AKGRL As String = " ",
                                     Optional ATITK As String = " ", Optional ATITL As String = " ",
                                     Optional GEBDAT As String = " ",
                                     Optional GESCHL As String = "M", Optional AKTPEN As String = " ",
                                     Optional BEXALSK As String = " ",
                                     Optional BEXALSL As String = " ", Optional DSTNR As String = " ",
                                     Optional DSTNRK As String = " ",
                                     Optional ORGBEZ As String = " ", Optional PLZ As String = " ",
                                     Optional ORT As String = " ", Optional STR As String = " ",
                                     Optional DSTNRZ As String = " ", Optional DSTNRZK As String = " ",
                                     Optional ORGBEZZ As String = " ", Optional PLZ2 As String = " ",
                                     Optional ORT2 As String = " ", Optional STR2 As String = " ",
                                     Optional BEXAUSM As Integer = 0,
                                     Optional BEXARTK As String = " ", Optional DVERWG As String = " ",
                                     Optional DPOABWE As String = " ", Optional ABWVON As String = " ",
                                     Optional ABWBIS As String = " ", Optional EINDAT As String = " ",
                                     Optional AUSDAT As String = " ",
                                     Optional PENSDAT As String = " ", Optional PKR As String = " ",
                                     Optional PKRK As String = " ",
                                     Optional DZWK As String = " ", Optional DORT As String = " ",
                                     Optional AKGR2K As String = " ", Optional AKGR2L As String = " ",
                                     Optional BTITK As String = " ", Optional BTITL As String = " ",
                                     Optional FTITK As String = " ",
                                     Optional FTITL As String = " ", Optional PERSTYPE As Integer = 20)

        ' Adds one named parameter per column and runs the INSERT held in
        ' My.Resources.BLL.sqlFMSInsert, so that statement must use exactly these names; FNAME is
        ' bound as "FNAM" and PENSDAT as "PENSDT". Parameters are appended to whatever tCmd
        ' already holds, so a command should receive this set once. Unset strings arrive as a
        ' single space, GESCHL as "M", BEXAUSM as 0 and PERSTYPE as 20.
        tCmd.Parameters.Add(ds.GetNewParameter("PNR", PNR))
        tCmd.Parameters.Add(ds.GetNewParameter("DVERNR", DVERNR))

        tCmd.Parameters.Add(ds.GetNewParameter("VONDAT", VONDAT))
        tCmd.Parameters.Add(ds.GetNewParameter("IDENT", IDENT))
        tCmd.Parameters.Add(ds.GetNewParameter("FNAM", FNAME))
        tCmd.Parameters.Add(ds.GetNewParameter("VNAM", VNAM))
        tCmd.Parameters.Add(ds.GetNewParameter("AKGRK", AKGRK))
        tCmd.Parameters.Add(ds.GetNewParameter("AKGRL", AKGRL))
        tCmd.Parameters.Add(ds.GetNewParameter("ATITK", ATITK))
        tCmd.Parameters.Add(ds.GetNewParameter("ATITL", ATITL))
        tCmd.Parameters.Add(ds.GetNewParameter("GEBDAT", GEBDAT))
        tCmd.Parameters.Add(ds.GetNewParameter("GESCHL", GESCHL))
        tCmd.Parameters.Add(ds.GetNewParameter("AKTPEN", AKTPEN))
        tCmd.Parameters.Add(ds.GetNewParameter("BEXALSK", BEXALSK))
        tCmd.Parameters.Add(ds.GetNewParameter("BEXALSL", BEXALSL))

        tCmd.Parameters.Add(ds.GetNewParameter("DSTNR", DSTNR))
        tCmd.Parameters.Add(ds.GetNewParameter("DSTNRK", DSTNRK))
        tCmd.Parameters.Add(ds.GetNewParameter("ORGBEZ", ORGBEZ))
        tCmd.Parameters.Add(ds.GetNewParameter("PLZ", PLZ))
        tCmd.Parameters.Add(ds.GetNewParameter("ORT", ORT))
        tCmd.Parameters.Add(ds.GetNewParameter("STR", STR))

        tCmd.Parameters.Add(ds.GetNewParameter("DSTNRZ", DSTNRZ))
        tCmd.Parameters.Add(ds.GetNewParameter("DSTNRZK", DSTNRZK))
        tCmd.Parameters.Add(ds.GetNewParameter("ORGBEZZ", ORGBEZZ))
        tCmd.Parameters.Add(ds.GetNewParameter("PLZ2", PLZ2))
        tCmd.Parameters.Add(ds.GetNewParameter("ORT2", ORT2))
        tCmd.Parameters.Add(ds.GetNewParameter("STR2", STR2))

        tCmd.Parameters.Add(ds.GetNewParameter("BEXAUSM", BEXAUSM))
        tCmd.Parameters.Add(ds.GetNewParameter("BEXARTK", BEXARTK))
        tCmd.Parameters.Add(ds.GetNewParameter("DVERWG", DVERWG))
        tCmd.Parameters.Add(ds.GetNewParameter("DPOABWE", DPOABWE))
        tCmd.Parameters.Add(ds.GetNewParameter("ABWVON", ABWVON))
        tCmd.Parameters.Add(ds.GetNewParameter("ABWBIS", ABWBIS))
        tCmd.Parameters.Add(ds.GetNewParameter("EINDAT", EINDAT))
        tCmd.Parameters.Add(ds.GetNewParameter("AUSDAT", AUSDAT))
        tCmd.Parameters.Add(ds.GetNewParameter("PENSDT", PENSDAT))
        tCmd.Parameters.Add(ds.GetNewParameter("PKR", PKR))
        tCmd.Parameters.Add(ds.GetNewParameter("PKRK", PKRK))
        tCmd.Parameters.Add(ds.GetNewParameter("DZWK", DZWK))
        tCmd.Parameters.Add(ds.GetNewParameter("DORT", DORT))

        tCmd.Parameters.Add(ds.GetNewParameter("AKGR2K", AKGR2K))
        tCmd.Parameters.Add(ds.GetNewParameter("AKGR2L", AKGR2L))
        tCmd.Parameters.Add(ds.GetNewParameter("BTITK", BTITK))
        tCmd.Parameters.Add(ds.GetNewParameter("BTITL", BTITL))
        tCmd.Parameters.Add(ds.GetNewParameter("FTITK", FTITK))
        tCmd.Parameters.Add(ds.GetNewParameter("FTITL", FTITL))
        tCmd.Parameters.Add(ds.GetNewParameter("PERSTYPE", PERSTYPE))
        ' MANDANT_ID comes from the current user's MandantId; when it has no value DBNull.Value is
        ' sent, so the column is stored as NULL.
        tCmd.Parameters.Add(ds.GetNewParameter("MANDANT_ID", If(PlugInLib.PlugInManager.Instance.SecurityProvider.CurrentUser.MandantId.HasValue, PlugInLib.PlugInManager.Instance.SecurityProvider.CurrentUser.MandantId, DBNull.Value)))

        ' The command text is set after all parameters are bound, and ExecuteNonQuery runs on the
        ' connection the caller opened.
        tCmd.CommandText = My.Resources.BLL.sqlFMSInsert
        tCmd.ExecuteNonQuery()

    End Sub
    ''' <summary>
    ''' Aktualisiert die IPA Datenbank IPADBF
    ''' </summary>
    Public Shared Sub UpdateFromIPA(ds As XMLStructure.TORTERIODataSource, tCmd As System.Data.Common.DbCommand, PNR As String,
                                    Optional DVERNR As String = "0",
                                    Optional VONDAT As String = " ", Optional IDENT As String = " ",
                                    Optional FNAME As String = " ",
                                    Optional VNAM As String = " ", Optional AKGRK As String = " ",
                                    Optional AKGRL As String = " ",
                                    Optional ATITK As String = " ", Optional ATITL As String = " ",
                                    Optional GEBDAT As String = " ",
                                    Optional GESCHL As String = "M", Optional AKTPEN As String = " ",
                                    Optional BEXALSK As String = " ",
                                    Optional BEXALSL As String = " ", Optional DSTNR As String = " ",
                                    Optional DSTNRK As String = " ",
                                    Optional ORGBEZ As String = " ", Optional PLZ As String = " ",
                                    Optional ORT As String = " ", Optional STR As String = " ",
                                    Optional DSTNRZ As String = " ", Optional DSTNRZK As String = " ",
                                    Optional ORGBEZZ As String = " ", Optional PLZ2 As String = " ",
                                    Optional ORT2 As String = " ", Optional STR2 As String = " ",
                                    Optional BEXAUSM As Integer = 0,
                                    Optional BEXARTK As String = " ", Optional DVERWG As String = " ",
                                    Optional DPOABWE As String = " ", Optional ABWVON As String = " ",
                                    Optional ABWBIS As String = " ", Optional EINDAT As String = " ",
                                    Optional AUSDAT As String = " ",
                                    Optional PENSDAT As String = " ", Optional PKR As String = " ",
                                    Optional PKRK As String = " ",
                                    Optional DZWK As String = " ", Optional DORT As String = " ",
                                    Optional AKGR2K As String = " ", Optional AKGR2L As String = " ",
                                    Optional BTITK As String = " ", Optional BTITL As String = " ",
                                    Optional FTITK As String = " ",
                                    Optional FTITL As String = " ", Optional PERSTYPE As Integer = 20)

        ' Binds the same named set as InsertIntoIPA, including the FNAM and PENSDT names but
        ' without MANDANT_ID, and runs sqlFMSUpdate from the resources. DVERNR defaults to "0"
        ' here instead of being required. Any argument a caller omits still reaches the statement,
        ' as a single space for strings or 0 or 20 for the integers.
        tCmd.Parameters.Add(ds.GetNewParameter("PNR", PNR))
        tCmd.Parameters.Add(ds.GetNewParameter("DVERNR", DVERNR))

        tCmd.Parameters.Add(ds.GetNewParameter("VONDAT", VONDAT))
        tCmd.Parameters.Add(ds.GetNewParameter("IDENT", IDENT))
        tCmd.Parameters.Add(ds.GetNewParameter("FNAM", FNAME))
        tCmd.Parameters.Add(ds.GetNewParameter("VNAM", VNAM))
        tCmd.Parameters.Add(ds.GetNewParameter("AKGRK", AKGRK))
        tCmd.Parameters.Add(ds.GetNewParameter("AKGRL", AKGRL))
        tCmd.Parameters.Add(ds.GetNewParameter("ATITK", ATITK))
        tCmd.Parameters.Add(ds.GetNewParameter("ATITL", ATITL))
        tCmd.Parameters.Add(ds.GetNewParameter("GEBDAT", GEBDAT))
        tCmd.Parameters.Add(ds.GetNewParameter("GESCHL", GESCHL))
        tCmd.Parameters.Add(ds.GetNewParameter("AKTPEN", AKTPEN))
        tCmd.Parameters.Add(ds.GetNewParameter("BEXALSK", BEXALSK))
        tCmd.Parameters.Add(ds.GetNewParameter("BEXALSL", BEXALSL))

        tCmd.Parameters.Add(ds.GetNewParameter("DSTNR", DSTNR))
        tCmd.Parameters.Add(ds.GetNewParameter("DSTNRK", DSTNRK))
        tCmd.Parameters.Add(ds.GetNewParameter("ORGBEZ", ORGBEZ))
        tCmd.Parameters.Add(ds.GetNewParameter("PLZ", PLZ))
        tCmd.Parameters.Add(ds.GetNewParameter("ORT", ORT))
        tCmd.Parameters.Add(ds.GetNewParameter("STR", STR))

        tCmd.Parameters.Add(ds.GetNewParameter("DSTNRZ", DSTNRZ))
        tCmd.Parameters.Add(ds.GetNewParameter("DSTNRZK", DSTNRZK))
        tCmd.Parameters.Add(ds.GetNewParameter("ORGBEZZ", ORGBEZZ))
        tCmd.Parameters.Add(ds.GetNewParameter("PLZ2", PLZ2))
        tCmd.Parameters.Add(ds.GetNewParameter("ORT2", ORT2))
        tCmd.Parameters.Add(ds.GetNewParameter("STR2", STR2))

        tCmd.Parameters.Add(ds.GetNewParameter("BEXAUSM", BEXAUSM))
        tCmd.Parameters.Add(ds.GetNewParameter("BEXARTK", BEXARTK))
        tCmd.Parameters.Add(ds.GetNewParameter("DVERWG", DVERWG))
        tCmd.Parameters.Add(ds.GetNewParameter("DPOABWE", DPOABWE))
        tCmd.Parameters.Add(ds.GetNewParameter("ABWVON", ABWVON))
        tCmd.Parameters.Add(ds.GetNewParameter("ABWBIS", ABWBIS))
        tCmd.Parameters.Add(ds.GetNewParameter("EINDAT", EINDAT))
        tCmd.Parameters.Add(ds.GetNewParameter("AUSDAT", AUSDAT))
        tCmd.Parameters.Add(ds.GetNewParameter("PENSDT", PENSDAT))
        tCmd.Parameters.Add(ds.GetNewParameter("PKR", PKR))
        tCmd.Parameters.Add(ds.GetNewParameter("PKRK", PKRK))
        tCmd.Parameters.Add(ds.GetNewParameter("DZWK", DZWK))
        tCmd.Parameters.Add(ds.GetNewParameter("DORT", DORT))

        tCmd.Parameters.Add(ds.GetNewParameter("AKGR2K", AKGR2K))
        tCmd.Parameters.Add(ds.GetNewParameter("AKGR2L", AKGR2L))
        tCmd.Parameters.Add(ds.GetNewParameter("BTITK", BTITK))
        tCmd.Parameters.Add(ds.GetNewParameter("BTITL", BTITL))
        tCmd.Parameters.Add(ds.GetNewParameter("FTITK", FTITK))
        tCmd.Parameters.Add(ds.GetNewParameter("FTITL", FTITL))
        tCmd.Parameters.Add(ds.GetNewParameter("PERSTYPE", PERSTYPE))
        tCmd.CommandText = My.Resources.BLL.sqlFMSUpdate
        Dim rowsAffected As Integer = tCmd.ExecuteNonQuery
    End Sub

    ''' <summary>
    ''' Close raises FormClosing, which removes the provisional row while the tag is still "NEW".
    ''' </summary>
    Private Sub cmdCancelEN_Click(sender As Object, e As EventArgs) Handles cmdCancelEN.Click
        Me.Close()
    End Sub

    ''' <summary>
    ''' Checks the four required inputs, then writes all entered values onto the row reserved at
    ''' startup through UpdateFromIPA and ends the dialog with OK. If a required field is empty,
    ''' only a message is shown and the form stays open.
    ''' </summary>
    Private Sub cmdOKEN_Click(sender As Object, e As EventArgs) Handles cmdOKEN.Click

        Try
            Dim esNachname As String = txtFNAMEN.Text.Trim
            Dim esVorname As String = txtVNAMEN.Text.Trim
            Dim esDienstnummer As String = cmbDSTNRKNewEx.Text.Trim
            Dim esDienststelle As String = cmbORGBEZNewExt.Text.Trim

            ' The values are trimmed before the check, so a field holding only spaces counts as
            ' empty.
            Dim allOk As Boolean = (esNachname <> String.Empty AndAlso esVorname <> String.Empty AndAlso esDienstnummer <> String.Empty AndAlso esDienststelle <> String.Empty)


            If allOk Then

                Dim mORGBEZ As String = ""

                ' The organisation combo's prompt text passes the non-empty check above but is
                ' stored as an empty organisation.
                If cmbORGBEZNewExt.Text.Trim = "Bitte wählen..." Then
                    mORGBEZ = ""
                Else
                    mORGBEZ = cmbORGBEZNewExt.Text.Trim
                End If

                m_ds.OpenConnection()
                Dim tCmd As System.Data.Common.DbCommand = m_ds.Connection.CreateCommand

                ' ident joins the untrimmed surname and first name plus, when present, the AKGRK
                ' text: surname "A", first name "B" and AKGRK "C" give "A B, C", and without AKGRK
                ' just "A B".
                Dim ident As String = txtFNAMEN.Text & " " & txtVNAMEN.Text & IIf(txtAKGRKEN.Text.Trim.Length > 0, ", " & txtAKGRKEN.Text, "")
                ' Every date is passed as text in the pattern day.month.four-digit year, separated
                ' by dots.
                Dim mDateFormat As String = "dd.MM.yyyy"

                Dim mPersType As Integer = 20
                ' The selected type ID replaces the default 20 unless the combo's selected value
                ' is DBNull.
                If Not IsDBNull(cmbPersType.SelectedValue) Then mPersType = cmbPersType.SelectedValue

                ' The exit date is sent only when its picker is checked; otherwise a single space,
                ' as for other unset columns.
                Dim mAUSDAT As String = IIf(datAusEN.Checked, datAusEN.Value.ToString(mDateFormat), " ")

                ' Arguments are positional and follow UpdateFromIPA's parameter order: the service
                ' number text goes into both DSTNRK and DSTNRZK, DVERNR is "0", GESCHL is "M" or
                ' "W" from the radio button, and columns this form does not edit are sent as a
                ' single space or 0.
                UpdateFromIPA(m_ds, tCmd, txtPNREN.Text, "0", " ", ident, txtFNAMEN.Text, txtVNAMEN.Text, txtAKGRKEN.Text _
                              , txtAKGRLEN.Text, txtATITKEN.Text, txtATITLEN.Text, datGebDat.Value.ToString(mDateFormat) _
                              , IIf(optMann.Checked, "M", "W"), " ", " ", " ", " " _
                              , cmbDSTNRKNewEx.Text, mORGBEZ, " ", " " _
                              , " ", " ", cmbDSTNRKNewEx.Text, " ", " " _
                              , " ", " ", 0, " ", " " _
                              , " ", " ", " " _
                              , datEinEN.Value.ToString(mDateFormat), mAUSDAT,
                              " " _
                              , " ", " ", " ", " ", txtAKGR2KEN.Text, txtAKGR2LEN.Text _
                              , txtBTITKEN.Text, txtBTITLEN.Text, txtFTITKEN.Text, txtFTITLEN.Text, mPersType)
                tCmd.Dispose()
                tCmd = Nothing

                ' Clearing the tag before setting DialogResult keeps the row: on a modally shown
                ' form DialogResult closes it, and FormClosing deletes only while the tag is
                ' "NEW". If UpdateFromIPA throws, this line is skipped and the row is removed at
                ' close.
                txtPNREN.Tag = String.Empty
                Me.DialogResult = Windows.Forms.DialogResult.OK
            Else
                MsgBox("Bitte füllen Sie die farblich markierten Felder aus.", MsgBoxStyle.Information, "")
            End If

        Catch ex As Exception
            ' A failed update leaves the form open with the tag still "NEW", so the user can retry
            ' OK or close and have the placeholder removed.
            LogHandler.ShowError(GetType(FAddExternePerson), "Fehler beim Anlegen des externen Mitarbeiters! " & vbNewLine & ex.Message, ex)

        End Try

    End Sub

End Class
