' Parses placeholder tokens from Word documents into a column name, display format, width, sort,
' sum, alignment and table options, and turns a data row's column value into display text for such
' a token. ReplaceElement does all the parsing once, when FullText is set, and caches the results
' in fields that its read-only properties expose. Its shared GetValue picks a formatting branch
' from markers in the column name and then passes the text through GetExtendedValue. FoundElement
' links a matched token to its regex match, the Xceed Words paragraphs it occurs in and nested
' sub-elements. TableConfig turns a "#key=value,...#" block into a dictionary.
Imports System.Windows.Forms
Imports Microsoft.Reporting.WinForms
Imports TORTERIO.XMLStructure

Namespace Report

    ''' <summary>
    ''' A token looks like "{Name(format)[width]}", trimmed of braces. Example:
    ''' "{Amount_num_(#,##0.00^sum^Sort1)[20]}" gives ColName "Amount_num_", FormatRaw
    ''' "#,##0.00^sum^Sort1", Format "#,##0.00", HasSum True, ascending sort with priority 1 and
    ''' Width 20. Names containing "_tab_" use the brackets for default text and a "#...#" config,
    ''' plus an optional "&lt;filter&gt;".
    ''' </summary>
    Public Class ReplaceElement

        ''' <summary>
        ''' Markers inside the parenthesised part. "^sum" flags a sum. "^Sort" or "^DSort" followed
        ''' by exactly one digit gives an ascending or descending sort with that digit as its
        ''' priority.
        ''' </summary>
        Public Const SumFormat As String = "^sum"
        Public Const SortAscFormatPrefix As String = "^Sort"
        Public Const SortDescFormatPrefix As String = "^DSort"
        Public Const SortVersionSuffix As String = "version"
        Public Const SortColumn_Suffix As String = "_Sort"

        Private m_FullText As String
        Private m_Width As Integer
        Private m_Format As String
        Private m_FormatRaw As String
        Private m_ColName As String
        Private m_HasSum As Boolean = False
        Private m_AlignCenter As Boolean = False
        ''' <summary>
        ''' Uses the System.Windows.Forms SortOrder enum; stays None unless GetSort finds a marker.
        ''' </summary>
        Private m_SortOrder As SortOrder = SortOrder.None
        Private m_SortPriority As Integer
        Private m_SortFormat As String = String.Empty

        Private m_TableDefaultText As String = String.Empty
        Private m_TableFilter As String = String.Empty
        Private m_TableConfig As TableConfig = Nothing

        Public Property FullText() As String
            Get
                Return m_FullText
            End Get
            Set(value As String)
                ' The order of these steps matters. GetSort and GetHasSum read m_FormatRaw, so it
                ' is set first. GetFormat(True) strips m_SortFormat, so it must run after GetSort.
                ' The three "_tab_" getters remove Format from the text, so they run after
                ' m_Format is set.
                m_FullText = value
                m_FormatRaw = GetFormat(False)
                GetSort(m_SortOrder, m_SortPriority, m_SortFormat)
                m_Format = GetFormat(True)
                m_ColName = GetColName()
                m_Width = GetWidth()
                m_AlignCenter = GetAlignCenter()
                m_HasSum = GetHasSum()
                m_TableDefaultText = GetTableDefaultText()
                m_TableFilter = GetTableFilter()
                m_TableConfig = GetConfig()
            End Set
        End Property

        Public ReadOnly Property Width() As Integer
            Get
                Return m_Width
            End Get
        End Property

        Public ReadOnly Property TableDefaultText() As String
            Get
                Return m_TableDefaultText
            End Get
        End Property

        Public ReadOnly Property ColName() As String
            Get
                Return m_ColName
            End Get
        End Property

        Public ReadOnly Property Format() As String
            Get
                Return m_Format
            End Get
        End Property

        Public ReadOnly Property FormatRaw() As String
            Get
                Return m_FormatRaw
            End Get
        End Property

        Public ReadOnly Property HasSum() As Boolean
            Get
                Return m_HasSum
            End Get
        End Property

        Public ReadOnly Property AlignCenter() As Boolean
            Get
                Return m_AlignCenter
            End Get
        End Property

        Public ReadOnly Property SortOrder() As SortOrder
            Get
                Return m_SortOrder
            End Get
        End Property

        Public ReadOnly Property SortPriority() As Integer
            Get
                Return m_SortPriority
            End Get
        End Property

        Public ReadOnly Property TableConfig() As TableConfig
            Get
                Return m_TableConfig
            End Get
        End Property

        ''' <summary>
        ''' Until FullText is assigned, every property returns its field default, for example Width
        ''' 0, TableConfig Nothing and Format Nothing.
        ''' </summary>
        Public Sub New()

        End Sub

        Public Sub New(fullText As String)
            Me.New()
            Me.FullText = fullText
        End Sub

        Public ReadOnly Property TableFilter() As String
            Get
                Return m_TableFilter
            End Get
        End Property

        ''' <summary>
        ''' Returns the text between the first "(" and the last ")" of the brace-trimmed token, or
        ''' an empty string if either sign is missing. With replaceSum, "^sum" and the sort token
        ''' found by GetSort are cut out so that only a .NET format string remains.
        ''' </summary>
        Private Function GetFormat(replaceSum As Boolean) As String
            Dim formatTemp As String = String.Empty

            If Me.FullText <> String.Empty Then
                If Me.FullText.Contains("(") AndAlso Me.FullText.Contains(")") Then
                    formatTemp = Me.FullText.Trim.TrimStart("{").TrimEnd("}")
                    ' Because the range ends at the last ")", any nested parentheses stay inside
                    ' the format.
                    formatTemp = formatTemp.Substring(formatTemp.IndexOf("(") + 1, formatTemp.LastIndexOf(")") - formatTemp.IndexOf("(") - 1)

                    If replaceSum Then
                        ' allfällige Summenformatierung unterdrücken, da die Summe nicht interpretiert werden kann
                        formatTemp = formatTemp.Replace(SumFormat, "")

                        ' allfällige Sortierung unterdrücken, da es sonst als Format interpretiert wird
                        If m_SortFormat <> String.Empty Then
                            formatTemp = formatTemp.Replace(m_SortFormat, "")
                        End If
                    End If
                End If
            End If

            Return formatTemp

        End Function

        ''' <summary>
        ''' Reads the integer between the first "[" and the last "]". "[20]" gives 20. "[abc]" fails
        ''' TryParse, which leaves 0, and that is mapped to -1, as is "[0]". So -1 means no width,
        ''' and that includes "_tab_" tokens whose brackets hold text.
        ''' </summary>
        Private Function GetWidth() As Integer
            Dim retValue As Integer = -1

            If Me.FullText <> String.Empty Then
                If Me.FullText.Contains("[") AndAlso Me.FullText.Contains("]") Then
                    Dim dummyWidth As String = String.Empty

                    dummyWidth = Me.FullText.Trim.TrimStart("{").TrimEnd("}")
                    dummyWidth = dummyWidth.Substring(dummyWidth.IndexOf("[") + 1, dummyWidth.LastIndexOf("]") - dummyWidth.IndexOf("[") - 1)

                    Integer.TryParse(dummyWidth, retValue)
                    If retValue = 0 Then
                        retValue = -1
                    End If

                End If
            End If

            Return retValue
        End Function

        ''' <summary>
        ''' Only "_tab_" tokens, matched without regard to case, have default text. It is the
        ''' bracket content with the first "#...#" config block and any leftover brackets removed.
        ''' Example: "{Pos_tab_[No data#rows=5#]&lt;Type='A'&gt;}" gives "No data".
        ''' </summary>
        Private Function GetTableDefaultText() As String

            If Me.FullText.ToLower.Contains("_tab_") Then
                Dim dummyColName As String = String.Empty

                If Me.FullText <> String.Empty Then
                    If Me.Format <> String.Empty Then
                        ' Format is removed from the text first, so that brackets or "#" inside a
                        ' format cannot be taken as part of the default-text range.
                        dummyColName = Me.FullText.Replace(Me.Format, "")
                    Else
                        dummyColName = Me.FullText
                    End If

                    If dummyColName.Contains("[") AndAlso dummyColName.Contains("]") Then
                        dummyColName = dummyColName.Trim.TrimStart("{").TrimEnd("}")
                        dummyColName = dummyColName.Substring(dummyColName.IndexOf("[") + 1, dummyColName.LastIndexOf("]") - dummyColName.IndexOf("[") - 1)

                        ' Konfiguration entfernen
                        If dummyColName.Contains("#") Then
                            ' The lazy pattern matches the first "#...#" block only. That is the
                            ' same block GetConfig reads, so only that block is removed here.
                            Dim regexCon As New System.Text.RegularExpressions.Regex("\#.*?#")
                            Dim regexMatches As System.Text.RegularExpressions.MatchCollection = regexCon.Matches(dummyColName)
                            If regexMatches?.Count > 0 Then
                                Dim first As System.Text.RegularExpressions.Match = regexMatches.OfType(Of System.Text.RegularExpressions.Match).First
                                dummyColName = dummyColName.Replace(first.Value, "")
                            End If
                        End If

                    End If
                End If
                If (dummyColName <> String.Empty) Then
                    ' Strips any brackets left inside the range when brackets were nested.
                    dummyColName = dummyColName.Replace("[", "").Replace("]", "")
                End If

                ' Return Text
                Return dummyColName
            Else
                Return String.Empty
            End If
        End Function

        ''' <summary>
        ''' Builds a TableConfig from the first "#...#" block inside the brackets of a "_tab_"
        ''' token. In every other case it returns TableConfig(""), whose ConfigValues stays Nothing.
        ''' This method itself never returns Nothing.
        ''' </summary>
        Private Function GetConfig() As TableConfig

            If Me.FullText.ToLower.Contains("_tab_") Then
                Dim dummyColName As String = String.Empty

                If Me.FullText <> String.Empty Then
                    If Me.Format <> String.Empty Then
                        dummyColName = Me.FullText.Replace(Me.Format, "")
                    Else
                        dummyColName = Me.FullText
                    End If

                    If dummyColName.Contains("[") AndAlso dummyColName.Contains("]") Then
                        dummyColName = dummyColName.Trim.TrimStart("{").TrimEnd("}")
                        dummyColName = dummyColName.Substring(dummyColName.IndexOf("[") + 1, dummyColName.LastIndexOf("]") - dummyColName.IndexOf("[") - 1)

                        ' Konfiguration auslesen
                        Dim regexCon As New System.Text.RegularExpressions.Regex("\#.*?#")
                        Dim regexMatches As System.Text.RegularExpressions.MatchCollection = regexCon.Matches(dummyColName)
                        If regexMatches?.Count > 0 Then
                            Dim first As System.Text.RegularExpressions.Match = regexMatches.OfType(Of System.Text.RegularExpressions.Match).First
                            Return New TableConfig(first.Value)
                        End If
                    End If
                End If
            End If
            Return New TableConfig("")
        End Function

        ''' <summary>
        ''' For "_tab_" tokens, returns the text between the first "&lt;" and the last "&gt;", or an
        ''' empty string. In the example at GetTableDefaultText this is "Type='A'".
        ''' </summary>
        Private Function GetTableFilter() As String
            Dim retText As String = String.Empty

            If Me.FullText.ToLower.Contains("_tab_") Then
                If FullText <> String.Empty Then
                    If Format <> String.Empty Then
                        retText = FullText.Replace(Format, "")
                    Else
                        retText = FullText
                    End If

                    If retText.Contains("<") AndAlso retText.Contains(">") Then
                        retText = retText.Trim.TrimStart("{").TrimEnd("}")
                        retText = retText.Substring(retText.IndexOf("<") + 1, retText.LastIndexOf(">") - retText.IndexOf("<") - 1)
                        ' Typographic single quotes are turned into plain apostrophes, so quotes
                        ' typed in the document still appear as "'" in the filter text.
                        retText = retText.Replace("‘", "'").Replace("‚", "'")
                    Else
                        retText = String.Empty
                    End If
                End If
            End If

            Return retText
        End Function

        ''' <summary>
        ''' The name is the brace-trimmed text up to the first "(" and then up to the first "[". In
        ''' effect it is cut at whichever of the two comes first; a token with neither is returned
        ''' whole.
        ''' </summary>
        Private Function GetColName() As String
            Dim colName As String = String.Empty

            If FullText <> String.Empty Then
                colName = FullText.Trim.TrimStart("{").TrimEnd("}")

                If colName.Contains("(") Then
                    colName = colName.Substring(0, colName.IndexOf("("))
                End If

                If colName.Contains("[") Then
                    colName = colName.Substring(0, colName.IndexOf("["))
                End If
            End If

            Return colName

        End Function

        Private Function GetHasSum() As Boolean

            ' Reads the raw format, because Format has "^sum" stripped out.
            Return m_FormatRaw.Contains(SumFormat)

        End Function

        Private Function GetAlignCenter() As Boolean

            ' Searched anywhere in the full text and case-sensitive. Unlike "^sum", it is not
            ' stripped from Format if written inside the parentheses.
            Return m_FullText.Contains("^ACenter")

        End Function

        ''' <summary>
        ''' Sets the three ByRef values from the first marker of each kind in FormatRaw. If both
        ''' prefixes occur, the descending one is checked second and overwrites the values, and the
        ''' "^Sort" token is then not stripped from Format.
        ''' </summary>
        Private Sub GetSort(ByRef order As SortOrder, ByRef priority As Integer, ByRef sortFormat As String)

            Try
                Dim sfs() As String = {SortAscFormatPrefix, SortDescFormatPrefix}
                ' analysieren und sortierung feststellen
                For Each sf In sfs
                    If m_FormatRaw.Contains(sf) Then
                        If sf = SortAscFormatPrefix Then
                            order = SortOrder.Ascending
                        ElseIf sf = SortDescFormatPrefix Then
                            order = SortOrder.Descending
                        End If

                        Dim sortPos As Integer = m_FormatRaw.IndexOf(sf)
                        ' Only one character is read. "^Sort12" gives priority 1, sortFormat
                        ' "^Sort1", and a "2" left behind in Format.
                        priority = CInt(m_FormatRaw.Substring(sortPos + sf.Length, 1))
                        sortFormat = m_FormatRaw.Substring(sortPos, sf.Length + 1)
                    End If
                Next
            Catch ex As Exception
                order = SortOrder.None
                priority = 0
                sortFormat = String.Empty

                LogHandler.LogError(GetType(Word), "Fehler beim Analysieren der Sortierung.", ex)

            End Try

        End Sub

        ''' <summary>
        ''' Uses the parsed ColName and the cleaned Format, so sum and sort markers never reach
        ''' ToString.
        ''' </summary>
        Public Function GetValue(ds As TORTERIODataSource, dr As DataRow) As String

            Return GetValue(ds, dr, ColName, Format)

        End Function

        ''' <summary>
        ''' Produces text only when the row's table has the column and the name is not a "_tab_"
        ''' table token. Otherwise the text stays empty, but it still goes through GetExtendedValue.
        ''' </summary>
        Public Shared Function GetValue(ds As TORTERIODataSource, dr As DataRow, colName As String, Optional format As String = "") As String
            Dim retValue As String = String.Empty
            If dr IsNot Nothing AndAlso dr.Table IsNot Nothing AndAlso dr.Table.Columns.Contains(colName) AndAlso Not colName.ToLower.Contains("_tab_".ToLower) Then
                Dim value As Object = dr(colName)

                If Not IsDBNull(value) AndAlso value IsNot Nothing Then
                    Try
                        ' In "_dez_" or "_num_" columns, Doubles and numeric non-Integer values
                        ' are formatted as Double. A numeric string is formatted that way only if
                        ' it does not start with "0", or if it starts with "0.". So "0123" skips
                        ' this branch and keeps its leading zero, while "12" and "0.5" are
                        ' formatted.
                        If (colName.ToLower.Contains("_dez_") OrElse colName.ToLower.Contains("_num_")) AndAlso (TypeOf value Is Double OrElse (IsNumeric(value) AndAlso Not TypeOf value Is Integer AndAlso (Not TypeOf value Is String OrElse (Not value.TrimStart.StartsWith("0") AndAlso Not value.TrimStart.StartsWith("0,") OrElse value.TrimStart.StartsWith("0."))))) Then
                            retValue = CDbl(value).ToString(format)
                        ElseIf (colName.ToLower.Contains("_dez_") OrElse colName.ToLower.Contains("_num_")) AndAlso TypeOf value Is Integer Then
                            retValue = CInt(value).ToString(format)
                        ElseIf (colName.ToLower.Contains("_dat_")) AndAlso (TypeOf value Is DateTime OrElse IsDate(value)) Then
                            retValue = CDate(value).ToString(format)
                        ElseIf TypeOf value Is Boolean Then
                            ' The format is "trueText;falseText;nullText" and defaults to
                            ' "Ja"/"Nein". For example, "X;" shows "X" for True and an empty
                            ' string for False.
                            Dim trueText As String = "Ja"
                            Dim falseText As String = "Nein"
                            If format <> String.Empty Then
                                Dim values() As String = format.Split(";")
                                If values.Length >= 1 Then trueText = values(0)
                                If values.Length >= 2 Then falseText = values(1)
                            End If
                            retValue = falseText
                            If CBool(value) Then retValue = trueText
                        Else
                            retValue = value.ToString
                            If format <> String.Empty Then
                                Try
                                    ' Passes the value text as the composite format string and
                                    ' format as its single argument. If that throws, the plain
                                    ' text is kept.
                                    retValue = String.Format(retValue, format)
                                Catch ex As Exception
                                    ' behalte default
                                End Try
                            End If
                        End If
                    Catch ex As Exception
                        ' Any conversion failure in the branches above falls back to the value's
                        ' plain text.
                        retValue = value.ToString
                    End Try
                Else
                    ' For DBNull or Nothing, only a Boolean column whose format has exactly three
                    ' parts shows text, namely the third part. Every other case stays empty.
                    If dr.Table.Columns(colName).DataType Is GetType(Boolean) AndAlso format <> String.Empty Then
                        Dim values() As String = format.Split(";")
                        If values.Length = 3 Then
                            retValue = values(2)
                        End If
                    End If
                End If
            End If
            retValue = GetExtendedValue(ds, colName, retValue)
            Return retValue
        End Function

        Protected Shared Function GetExtendedValue(ds As TORTERIODataSource, colName As String, value As String) As String
            Dim retValue As String = value

            ' Only for "_pnr_" columns with a data source: the text and a ";" separator are passed
            ' to FMPerson.PNRs2Names and its result is returned. Other text passes through
            ' unchanged.
            If colName.ToLower.Contains("_pnr_".ToLower) AndAlso ds IsNot Nothing Then
                retValue = FMPerson.PNRs2Names(ds, value, ";")
            End If

            Return retValue
        End Function

    End Class

    ''' <summary>
    ''' Holds one matched token with the paragraphs it spans. SubElements holds nested tokens under
    ''' string keys.
    ''' </summary>
    Public Class FoundElement

        Public Property TextFound As String
        Public Property Match As System.Text.RegularExpressions.Match
        Public Property Paragraph As List(Of Xceed.Words.NET.Paragraph)

        Public ReadOnly Property ReplaceElement As ReplaceElement
            Get
                ' Builds and parses a new ReplaceElement on every access, so read it once into a
                ' variable when using several properties.
                Return New ReplaceElement(Me.TextFound)
            End Get
        End Property
        Public Property SubElements As Dictionary(Of String, FoundElement)

        Public Sub New()
            SubElements = New Dictionary(Of String, FoundElement)
            Paragraph = New List(Of Xceed.Words.NET.Paragraph)
        End Sub

        Public Sub New(textFound As String)
            Me.New
            Me.TextFound = textFound
        End Sub

        Public Sub New(textFound As String, match As System.Text.RegularExpressions.Match)
            Me.New(textFound)
            Me.Match = match
        End Sub

        Public Sub New(textFound As String, match As System.Text.RegularExpressions.Match, para As Xceed.Words.NET.Paragraph)
            Me.New(textFound, match)
            Me.Paragraph.Add(para)
        End Sub

        Public Sub New(textFound As String, match As System.Text.RegularExpressions.Match, paras As List(Of Xceed.Words.NET.Paragraph))
            Me.New(textFound, match)
            If paras IsNot Nothing AndAlso paras.Count > 0 Then Me.Paragraph.AddRange(paras)
        End Sub

        Public Sub AddParagraph(para As Xceed.Words.NET.Paragraph)
            ' Recreates the list if it was set to Nothing, and skips a paragraph that is already
            ' in the list, so repeated adds do not duplicate it.
            If Me.Paragraph Is Nothing Then Me.Paragraph = New List(Of Xceed.Words.NET.Paragraph)
            If Not Me.Paragraph.Contains(para) Then Me.Paragraph.Add(para)
        End Sub

        ''' <summary>
        ''' The copy shares the same Match and paragraph objects but gets its own paragraph list.
        ''' Sub-elements are copied recursively under new Guid keys, so the original keys are not
        ''' kept.
        ''' </summary>
        Public Function Copy() As FoundElement
            Dim retElement As New FoundElement(Me.TextFound, Me.Match, Me.Paragraph)
            For Each dc In Me.SubElements.Values
                retElement.SubElements.Add(Guid.NewGuid.ToString, dc.Copy)
            Next
            Return retElement
        End Function

    End Class

    ''' <summary>
    ''' Parses a "#key=value,...#" block. For example, "#Rows=5,Border=yes#" gives
    ''' {"rows":"5","border":"yes"}, with all values stored as strings.
    ''' </summary>
    Public Class TableConfig

        Private m_ConfigString As String
        Private m_ConfigValues As Dictionary(Of String, Object)

        Public ReadOnly Property ConfigString As String
            Get
                Return m_ConfigString
            End Get
        End Property

        Public ReadOnly Property ConfigValues() As Dictionary(Of String, Object)
            Get
                Return m_ConfigValues
            End Get
        End Property

        Public Sub New(configTxt As String)
            m_ConfigString = configTxt
            ReadConfig()
        End Sub

        Private Sub ReadConfig()
            If m_ConfigString <> String.Empty Then
                ' The whole text is lowercased, so keys and values are lowercase and callers must
                ' look keys up in lowercase.
                Dim dummy As String = m_ConfigString.TrimStart("#"c).TrimEnd("#"c).ToLower
                Dim values() As String = dummy.Split(",")
                m_ConfigValues = New Dictionary(Of String, Object)
                If values IsNot Nothing AndAlso values.Count > 0 Then
                    For Each val As String In values
                        Dim parts() As String = val.Split("=")
                        ' Only pairs that split into exactly two parts are kept; for a repeated
                        ' key the first occurrence wins. An empty config string leaves
                        ' m_ConfigValues as Nothing.
                        If parts?.Count = 2 AndAlso Not m_ConfigValues.ContainsKey(parts(0)) Then
                            m_ConfigValues.Add(parts(0), parts(1))
                        End If
                    Next
                End If
            End If
        End Sub

        Public Function GetConfigValue(configName As String, Optional defaultValue As Object = Nothing) As Object
            Dim retValue As Object = defaultValue
            ' The null-conditional call yields Nothing when there is no dictionary, and the If
            ' treats that as false, so the default is returned.
            If m_ConfigValues?.ContainsKey(configName) Then retValue = m_ConfigValues(configName)
            Return retValue
        End Function

    End Class

    ''' <summary>
    ''' A plain name/value pair with public fields and no checks.
    ''' </summary>
    Public Class WebReportParameter

        Public Name As String
        Public Value As String

        Public Sub New()

        End Sub

        Public Sub New(name As String, value As String)
            Me.New
            Me.Name = name
            Me.Value = value
        End Sub

    End Class

End Namespace
