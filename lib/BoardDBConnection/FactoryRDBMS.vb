' Samples a query for preview. GetFirstNRows runs the text once and builds a DataTable whose
' columns copy the reader's names and field types. It then copies rows until the limit is reached
' or the reader runs out. A factory, when given, only supplies the command and its time-out; the
' connection passed in is the one used.
Imports System.Data.Common

Namespace Global.BoardDBConnection

    ''' <summary>Reads samples of query results from a relational source.</summary>
    Public NotInheritable Class FactoryRDBMS

        Private Sub New()
        End Sub

        ''' <summary>
        ''' The columns of Query and at most RowCount of its rows (none for 0). Column names that
        ''' repeat get " #n" added, so that every column is kept.
        ''' </summary>
        Public Shared Function GetFirstNRows(ByVal Factory As BoardDBConnectionFactory, ByVal Connection As DbConnection, ByVal Query As String, ByVal RDBMStype As Byte, ByVal RowCount As Integer) As DataTable
            Dim Result As New DataTable
            ' With a factory the command carries the factory's time-out; without one it keeps the
            ' provider's default.
            Dim Cmd As DbCommand = If(Factory IsNot Nothing, Factory.Command, Connection.CreateCommand())
            Using Cmd
                ' Set in both cases, so the command runs on Connection even when the factory made
                ' it from its own connection.
                Cmd.Connection = Connection
                Cmd.CommandType = CommandType.Text
                Cmd.CommandText = Query
                Using Reader As DbDataReader = Cmd.ExecuteReader()
                    For c As Integer = 0 To Reader.FieldCount - 1
                        Dim ColumnName As String = Reader.GetName(c)
                        If String.IsNullOrEmpty(ColumnName) Then ColumnName = "Field#" & (c + 1).ToString
                        Dim Unique As String = ColumnName
                        Dim n As Integer = 1
                        ' Suffixes count from 2: three columns named Amount become Amount, Amount
                        ' #2 and Amount #3. An unnamed fourth column becomes Field#4.
                        While Result.Columns.Contains(Unique)
                            n += 1
                            Unique = ColumnName & " #" & n.ToString
                        End While
                        Result.Columns.Add(Unique, Reader.GetFieldType(c))
                    Next
                    Dim Values(Reader.FieldCount - 1) As Object
                    Dim Rows As Integer = 0
                    ' The limit is tested before Read, so a RowCount of 0 or less reads no row and
                    ' leaves only the columns.
                    While Rows < RowCount AndAlso Reader.Read()
                        Reader.GetValues(Values)
                        Result.Rows.Add(Values)
                        Rows += 1
                    End While
                End Using
            End Using
            Return Result
        End Function

    End Class

End Namespace
