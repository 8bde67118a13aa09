' Stand-in for the maker's Geral library (class AcessoDados) and for SQL Server: runs the
' program's T-SQL on the stand-in PostgreSQL database. ParaPostgreSql rewrites what PostgreSQL
' reads otherwise; the database itself (stubs/db/erp.sql) carries the rest: case-insensitive text,
' the nvarchar and datetime types, + joining strings and SQL Server's INFORMATION_SCHEMA.
Imports System.Text.RegularExpressions
Imports Npgsql
Imports NpgsqlTypes

Namespace Geral
    Public Class AcessoDados

        Public Property ConectionString As String

        ''' <summary>
        ''' Runs a query and returns its rows; a failing query throws.
        ''' </summary>
        Public Function DataTable_Get(sSql As String, Optional oParametros As Dictionary(Of String, Object) = Nothing) As DataTable
            Dim dt As New DataTable
            Using oLigacao As New NpgsqlConnection(ConectionString)
                Using oComando As New NpgsqlCommand(ParaPostgreSql(sSql), oLigacao)
                    If oParametros IsNot Nothing Then
                        For Each oParametro In oParametros
                            ' Text parameters compare as SQL Server does, without regard to case.
                            If TypeOf oParametro.Value Is String Then
                                oComando.Parameters.Add(New NpgsqlParameter(oParametro.Key, NpgsqlDbType.Citext) With {.Value = oParametro.Value})
                            Else
                                oComando.Parameters.AddWithValue(oParametro.Key, oParametro.Value)
                            End If
                        Next
                    End If
                    Using oAdaptador As New NpgsqlDataAdapter(oComando)
                        oAdaptador.Fill(dt)
                    End Using
                End Using
            End Using
            Return dt
        End Function

        ''' <summary>
        ''' Runs every statement in one transaction: True when all ran, False (rolled back) when one
        ''' failed.
        ''' </summary>
        Public Function ExecutaSqlEmTransacao(lstSql As List(Of String)) As Boolean
            Using oLigacao As New NpgsqlConnection(ConectionString)
                Try
                    oLigacao.Open()
                Catch ex As Exception
                    Return False
                End Try
                Using oTransacao As NpgsqlTransaction = oLigacao.BeginTransaction()
                    Try
                        For Each sSql As String In lstSql
                            Using oComando As New NpgsqlCommand(ParaPostgreSql(sSql), oLigacao, oTransacao)
                                oComando.ExecuteNonQuery()
                            End Using
                        Next
                        oTransacao.Commit()
                        Return True
                    Catch ex As Exception
                        oTransacao.Rollback()
                        Return False
                    End Try
                End Using
            End Using
        End Function

        ''' <summary>
        ''' Rewrites T-SQL as PostgreSQL. String literals are set aside first, so nothing inside
        ''' them is touched; a literal that follows AS is a column alias and becomes a quoted name,
        ''' and so does a plain alias, so each keeps its case as written.
        ''' </summary>
        Public Shared Function ParaPostgreSql(sSql As String) As String
            Dim lstLiterais As New List(Of String)
            Dim s As String = Regex.Replace(sSql, "'(?:[^']|'')*'", Function(m)
                                                                         lstLiterais.Add(m.Value)
                                                                         Return ChrW(1) & (lstLiterais.Count - 1) & ChrW(2)
                                                                     End Function)
            Dim sOpcoes As RegexOptions = RegexOptions.IgnoreCase
            s = Regex.Replace(s, "\bas\s+\x01(\d+)\x02", Function(m) "as """ & Regex.Replace(lstLiterais(CInt(m.Groups(1).Value)), "^'|'$", "").Replace("''", "'") & """", sOpcoes)
            s = Regex.Replace(s, "\bas\s+([a-z_]\w*)\b(?!\s*\()", "as ""$1""", sOpcoes)
            s = Regex.Replace(s, "\[dbo\]\.|\bON\s+\[PRIMARY\]|\bCLUSTERED\b|\bASC\b", "", sOpcoes)
            s = Regex.Replace(s, "\bWITH\s*\([^)]*\)", "", sOpcoes)
            s = Regex.Replace(s, "\[(\w+)\]", "$1")
            s = Regex.Replace(s, "\bnvarchar\s*\(\s*\d+\s*\)", "nvarchar", sOpcoes)
            s = Regex.Replace(s, "\bALTER\s+COLUMN\s+(\w+)\s+(\w+)\s+NOT\s+NULL", "ALTER COLUMN $1 TYPE $2 USING $1::$2, ALTER COLUMN $1 SET NOT NULL", sOpcoes)
            ' Convert styles: 102 is yyyy.mm.dd and 105 is dd-mm-yyyy.
            s = Regex.Replace(s, "\bconvert\(\s*datetime\s*,\s*([^,()]+?)\s*,\s*\d+\s*\)", "cast($1 as datetime)", sOpcoes)
            s = Regex.Replace(s, "\bconvert\(\s*n?varchar\s*,\s*([^,()]+?)\s*,\s*102\s*\)", "to_char($1, 'YYYY.MM.DD')", sOpcoes)
            s = Regex.Replace(s, "\bconvert\(\s*n?varchar\s*,\s*([^,()]+?)\s*,\s*105\s*\)", "to_char($1, 'DD-MM-YYYY')", sOpcoes)
            s = Regex.Replace(s, "\bINFORMATION_SCHEMA\.", "sqlserver_information_schema.", sOpcoes)
            Return Regex.Replace(s, "\x01(\d+)\x02", Function(m) lstLiterais(CInt(m.Groups(1).Value)))
        End Function
    End Class
End Namespace
