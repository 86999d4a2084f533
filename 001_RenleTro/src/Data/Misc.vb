' Rewrites the connect timeout in a SQL connection string and copies query results from one
' connection into a table on another. CopyTable derives a parameterised INSERT from the reader's
' schema. Then, in one destination transaction, it empties the target and inserts every row,
' committing only after all succeed. Errors are logged and give False, and both connections are
' closed at the end whatever their state on entry.
Imports System.Text.RegularExpressions
Imports RenleTro.Logger

Namespace Data
    Public Module Misc
        ''' <summary>
        ''' An existing "Connect Timeout=" value, in any letter case, has its digits replaced.
        ''' Otherwise one trailing semicolon is dropped and the key appended, so "Data Source=x;"
        ''' with 30 gives "Data Source=x;Connect Timeout=30". Any exception returns the input
        ''' unchanged.
        ''' </summary>
        Public Function SetSqlConnectTimeout(ByVal SqlConnectionString As String, ByVal ConnectionTimeout As Integer) As String
            Try
                Dim strConnectTimout As String = "Connect Timeout=" + ConnectionTimeout.ToString
                ' The lookbehind matches only the digits, so the key keeps its original casing.
                If Regex.Match(SqlConnectionString, "(?<=Connect Timeout=)[0-9]+", RegexOptions.IgnoreCase).Success Then
                    Return Regex.Replace(SqlConnectionString, "(?<=Connect Timeout=)[0-9]+", ConnectionTimeout.ToString, RegexOptions.IgnoreCase)
                Else
                    Return Regex.Replace(SqlConnectionString, ";$", "") + ";" + strConnectTimout
                End If
            Catch
                Return SqlConnectionString
            End Try
        End Function


        Public Function CopyTable(ByVal Source As IDbConnection, ByVal Destination As IDbConnection, ByVal TableName As String) As Boolean
            Return CopyTable(Source, "SELECT * FROM " + TableName, Destination, TableName)
        End Function

        Public Function CopyTable(ByVal Source As IDbConnection, ByVal SourceSql As String, ByVal Destination As IDbConnection, ByVal DstTableName As String) As Boolean
            Dim Result As Boolean = False
            Try
                If Source.State = ConnectionState.Closed Then Source.Open()
                If Destination.State = ConnectionState.Closed Then Destination.Open()
                Dim Cmd As IDbCommand = Source.CreateCommand
                Cmd.CommandText = SourceSql
                Dim rdr As IDataReader = Cmd.ExecuteReader
                Dim InsertCmd As IDbCommand = Destination.CreateCommand
                Dim ColumNames As New List(Of String)
                Dim ParamNames As New List(Of String)

                ' One parameter is made per result column, named "@" plus the column. SourceColumn
                ' is reused in the row loop to fetch the matching reader field.
                Dim Schema As DataTable = rdr.GetSchemaTable
                For Each Row As DataRow In Schema.Rows
                    Dim colname As String = Row("ColumnName").ToString
                    Dim paramname As String = "@" + colname
                    Dim Param As IDbDataParameter = InsertCmd.CreateParameter
                    Param.SourceColumn = colname
                    Param.ParameterName = paramname

                    If Row("DataType") Is GetType(DateTime) Then 'work around for sql server ce datetime default value problem
                        Param.DbType = System.Data.DbType.DateTime
                    End If
                    ' This cast only succeeds for SQL Server CE parameters. With another provider
                    ' it throws, and the outer handler logs it and returns False before any rows
                    ' are copied.
                    If CType(Row("DataTypeName"), String) = "datetime" Then 'work around for sql server ce datetime default value problem
                        Param.DbType = System.Data.DbType.DateTime
                        CType(Param, System.Data.SqlServerCe.SqlCeParameter).SqlDbType = SqlDbType.DateTime
                    End If


                    InsertCmd.Parameters.Add(Param)
                    ColumNames.Add(colname)
                    ParamNames.Add(paramname)
                Next

                ' Truncate and inserts share this transaction so a failure midway can be rolled
                ' back together.
                Dim trans As IDbTransaction = Destination.BeginTransaction
                Try
                    Dim TruncateCmd As IDbCommand = Destination.CreateCommand
                    TruncateCmd.Connection = Destination
                    TruncateCmd.Transaction = trans
                    TruncateCmd.CommandText = String.Format("TRUNCATE TABLE {0}", DstTableName) 'use sql standard truncate, but tsql allows table aliases
                    TruncateCmd.ExecuteNonQuery()
                    InsertCmd.Connection = Destination
                    InsertCmd.Transaction = trans
                    InsertCmd.CommandText = String.Format("INSERT INTO {0} ({1}) VALUES ({2})", _
                                                          DstTableName, _
                                                          String.Join(",", ColumNames.ToArray),
                                                          String.Join(",", ParamNames.ToArray))
                    While rdr.Read
                        For Each Param As IDbDataParameter In InsertCmd.Parameters
                            Dim ValTmp As Object = rdr(Param.SourceColumn)
                            Select Case Param.DbType
                                Case DbType.DateTime
                                    ' Dates before year 1900 are written as null, so a year of 1
                                    ' becomes DBNull while a year of 1950 is kept.
                                    If Not Convert.IsDBNull(ValTmp) AndAlso (Convert.ToDateTime(ValTmp).Year < 1900) Then
                                        ValTmp = DBNull.Value
                                    End If
                            End Select
                            Param.Value = ValTmp
                        Next
                        InsertCmd.ExecuteNonQuery()
                    End While
                    trans.Commit()
                    Result = True
                Catch ex As Exception
                    AppLogger.LogMsg(LogLevel.ERR, "", ex)
                    Try
                        trans.Rollback()
                    Catch ex2 As Exception
                        AppLogger.LogMsg(LogLevel.ERR, "", ex2)
                    End Try

                End Try
            Catch ex As Exception
                AppLogger.LogMsg(LogLevel.ERR, "", ex)
            Finally
                ' Connections opened by the caller are closed too, so they must be reopened for
                ' further use.
                Destination.Close()
                Source.Close()
            End Try
            Return Result
        End Function

    End Module

End Namespace
