' Stand-in for SQL Server (SQLite underneath): splits a T-SQL script into GO batches and each
' batch into statements (T-SQL needs no semicolons), with IF/ELSE, WHILE, BEGIN ... END and
' BEGIN TRY ... CATCH as nested statements.
Imports System.Text.RegularExpressions

Friend Class Stmt
    Public Kind As String          ' SQL, DECLARE, SET, IF, WHILE, BLOCK, TRY, EXEC, RETURN, TRAN, ROUTINE, NOP, BREAK, CONTINUE, THROW
    Public Toks As List(Of Tok)    ' statement tokens; the condition for IF and WHILE
    Public Body As List(Of Stmt)
    Public Alt As List(Of Stmt)    ' ELSE part, CATCH part

    Public Sub New(kind As String, Optional toks As List(Of Tok) = Nothing)
        Me.Kind = kind : Me.Toks = toks
    End Sub

    Public ReadOnly Property Text As String
        Get
            Return If(Toks Is Nothing, Kind, Lexer.Render(Toks))
        End Get
    End Property
End Class

Friend Class StmtParser
    Private Ts As List(Of Tok)
    Private P As Integer

    Private Shared ReadOnly GoLine As New Regex("^[ \t]*GO[ \t]*(?:--[^\n]*)?\r?$", RegexOptions.IgnoreCase Or RegexOptions.Multiline)

    Public Shared Function Batches(script As String) As List(Of String)
        Return GoLine.Split(script).Where(Function(b) b.Trim().Length > 0).ToList()
    End Function

    Public Shared Function Parse(toks As List(Of Tok)) As List(Of Stmt)
        Dim sp As New StmtParser With {.Ts = toks}
        Dim r As New List(Of Stmt)
        While sp.Skip()
            r.Add(sp.One())
        End While
        Return r
    End Function

    Private Function Skip() As Boolean
        While P < Ts.Count AndAlso Ts(P).IsOp(";") : P += 1 : End While
        Return P < Ts.Count
    End Function

    Private Function W(Optional k As Integer = 0) As String
        Return If(P + k < Ts.Count, Ts(P + k).U, "")
    End Function

    Private Function Take(fromPos As Integer) As List(Of Tok)
        Return Ts.GetRange(fromPos, P - fromPos)
    End Function

    Private Function One() As Stmt
        Dim st = P
        Select Case W()
            Case "IF"
                P += 1
                Dim s As New Stmt("IF", ReadUntilStart())
                s.Body = New List(Of Stmt) From {OneAfterSkip()}
                Dim save = P
                If Skip() AndAlso W() = "ELSE" Then
                    P += 1
                    s.Alt = New List(Of Stmt) From {OneAfterSkip()}
                Else
                    P = save
                End If
                Return s
            Case "WHILE"
                P += 1
                Dim s As New Stmt("WHILE", ReadUntilStart())
                s.Body = New List(Of Stmt) From {OneAfterSkip()}
                Return s
            Case "BEGIN"
                If W(1) = "TRAN" OrElse W(1) = "TRANSACTION" Then
                    P += 2
                    If P < Ts.Count AndAlso (Ts(P).Kind = TK.Word AndAlso Not IsStart(P) OrElse Ts(P).Kind = TK.Var) Then P += 1
                    Return New Stmt("TRAN", New List(Of Tok) From {New Tok(TK.Word, "BEGIN")})
                ElseIf W(1) = "TRY" Then
                    P += 2
                    Dim s As New Stmt("TRY") With {.Body = Block("TRY")}
                    If W() = "BEGIN" AndAlso W(1) = "CATCH" Then
                        P += 2
                        s.Alt = Block("CATCH")
                    End If
                    Return s
                End If
                P += 1
                Return New Stmt("BLOCK") With {.Body = Block(Nothing)}
            Case "COMMIT", "ROLLBACK"
                Dim w0 = Ts(P)
                P += 1
                If W() = "TRAN" OrElse W() = "TRANSACTION" OrElse W() = "WORK" Then P += 1
                ' The name after COMMIT or ROLLBACK is dropped, so ROLLBACK TRAN with a savepoint
                ' name becomes a plain ROLLBACK here, whereas SQL Server rolls back only to that
                ' savepoint.
                If P < Ts.Count AndAlso (Ts(P).Kind = TK.Word AndAlso Not IsStart(P) OrElse Ts(P).Kind = TK.Var) Then P += 1
                Return New Stmt("TRAN", New List(Of Tok) From {w0})
            Case "BREAK", "CONTINUE"
                P += 1
                Return New Stmt(Ts(P - 1).U)
            Case "DECLARE", "SET", "EXEC", "EXECUTE", "RETURN", "PRINT", "RAISERROR", "THROW"
                Dim k = W()
                P += 1
                ReadUntilStart()
                If k = "EXECUTE" Then k = "EXEC"
                ' PRINT is discarded as a no-op here, while SQL Server sends its text to the
                ' client as an informational message.
                If k = "PRINT" Then k = "NOP"
                If k = "RAISERROR" Then k = "THROW"
                Return New Stmt(k, Take(st))
            Case "USE"
                ' USE only skips the database name and changes nothing, whereas SQL Server
                ' switches the current database.
                P += 2
                Return New Stmt("NOP", Take(st))
            Case "CREATE", "ALTER"
                Dim k = 1
                If W(1) = "OR" Then k = 3
                Dim what = W(k)
                If {"PROCEDURE", "PROC", "FUNCTION", "TRIGGER", "VIEW"}.Contains(what) Then
                    P = Ts.Count
                    Return New Stmt(If(what = "VIEW", "SQL", "ROUTINE"), Take(st))
                End If
        End Select
        ReadSql()
        Return New Stmt("SQL", Take(st))
    End Function

    Private Function OneAfterSkip() As Stmt
        If Not Skip() Then Throw New FormatException("Statement expected at the end of the batch")
        Return One()
    End Function

    Private Function Block(suffix As String) As List(Of Stmt)
        Dim r As New List(Of Stmt)
        While Skip()
            If W() = "END" AndAlso (suffix Is Nothing OrElse W(1) = suffix) Then
                P += If(suffix Is Nothing, 1, 2)
                Return r
            End If
            r.Add(One())
        End While
        Throw New FormatException("END expected")
    End Function

    ' True when the token at k begins a new statement (outside any statement's own grammar).
    Private Function IsStart(k As Integer) As Boolean
        Dim t = Ts(k)
        If t.Kind <> TK.Word Then Return False
        Select Case t.U
            Case "SELECT", "INSERT", "UPDATE", "DELETE", "DECLARE", "IF", "WHILE", "BEGIN", "END", "ELSE", "RETURN", "EXEC",
                 "EXECUTE", "PRINT", "RAISERROR", "THROW", "COMMIT", "ROLLBACK", "BREAK", "CONTINUE", "CREATE", "DROP", "ALTER",
                 "TRUNCATE", "USE", "MERGE", "GOTO"
                Return True
            Case "SET"
                Return k + 1 < Ts.Count AndAlso (Ts(k + 1).Kind = TK.Var OrElse Ts(k + 1).Kind = TK.Word)
            Case "WITH"
                Return k + 2 < Ts.Count AndAlso (Ts(k + 1).Kind = TK.Word OrElse Ts(k + 1).Kind = TK.Ident) AndAlso (Ts(k + 2).IsWord("AS") OrElse Ts(k + 2).IsOp("("))
        End Select
        Return False
    End Function

    ' Reads the tokens of an expression-like tail (IF condition, DECLARE, SET ...) up to the next statement.
    Private Function ReadUntilStart() As List(Of Tok)
        Dim st = P, depth = 0, caseDepth = 0
        While P < Ts.Count
            Dim t = Ts(P)
            If t.IsOp("(") Then
                depth += 1
            ElseIf t.IsOp(")") Then
                depth -= 1
            ElseIf depth = 0 Then
                If t.IsOp(";") Then Exit While
                If t.IsWord("CASE") Then
                    caseDepth += 1
                ElseIf t.IsWord("END") AndAlso caseDepth > 0 Then
                    caseDepth -= 1
                ElseIf caseDepth = 0 AndAlso IsStart(P) Then
                    Exit While
                End If
            End If
            P += 1
        End While
        Return Take(st)
    End Function

    ' Reads one DML/DDL statement: a SELECT after UNION, INSERT's own SELECT, a CTE's main
    ' statement, UPDATE's SET and ON DELETE/UPDATE of a key stay inside it.
    Private Sub ReadSql()
        Dim kind = W()
        Dim mainSeen = kind <> "WITH", insertSelect = False, setSeen = False
        Dim depth = 0, caseDepth = 0
        Dim prev As Tok = Nothing
        P += 1
        While P < Ts.Count
            Dim t = Ts(P)
            If t.IsOp("(") Then
                depth += 1
            ElseIf t.IsOp(")") Then
                depth -= 1
            ElseIf depth = 0 Then
                If t.IsOp(";") Then Exit While
                Dim u = t.U
                Dim pu = If(prev Is Nothing, "", prev.U)
                If u = "CASE" Then
                    caseDepth += 1
                ElseIf u = "END" AndAlso caseDepth > 0 Then
                    caseDepth -= 1
                ElseIf caseDepth = 0 AndAlso t.Kind = TK.Word Then
                    Dim cont = False
                    Select Case u
                        Case "SELECT"
                            If {"UNION", "ALL", "EXCEPT", "INTERSECT"}.Contains(pu) Then
                                cont = True
                            ElseIf kind = "INSERT" AndAlso Not insertSelect Then
                                insertSelect = True : cont = True
                            ElseIf Not mainSeen Then
                                mainSeen = True : kind = "SELECT" : cont = True
                            End If
                        Case "INSERT", "UPDATE", "DELETE", "MERGE"
                            If pu = "ON" OrElse (u = "MERGE" AndAlso W(1) = "JOIN") Then
                                cont = True
                            ElseIf Not mainSeen Then
                                mainSeen = True : kind = u : cont = True
                            End If
                        Case "SET"
                            If kind = "UPDATE" AndAlso Not setSeen Then setSeen = True : cont = True
                            If pu = "DELETE" OrElse pu = "UPDATE" Then cont = True
                        Case "DROP", "ALTER"
                            cont = kind = "ALTER" AndAlso (W(1) = "COLUMN" OrElse W(1) = "CONSTRAINT")
                        Case "IF"
                            cont = W(1) = "EXISTS" AndAlso {"TABLE", "VIEW", "INDEX", "PROCEDURE", "PROC", "FUNCTION", "TRIGGER", "SCHEMA"}.Contains(pu)
                    End Select
                    If Not cont AndAlso IsStart(P) Then Exit While
                End If
                prev = t
            End If
            P += 1
        End While
    End Sub
End Class
