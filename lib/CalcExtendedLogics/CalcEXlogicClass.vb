Imports System.IO
Imports System.Reflection
Imports EvalBEng

Namespace Global.CalcExtendedLogics

    ''' <summary>
    ''' An extended logic that a data flow can run on its data: it changes the rows of the table
    ''' named tableName in data and tells whether its results are to be written back.
    ''' </summary>
    Public Interface ICalcEXlogic
        ReadOnly Property Name As String
        Function Execute(ByVal data As DataSet, ByVal tableName As String, ByVal arguments As String) As Boolean
    End Interface

    ''' <summary>
    ''' Runs the extended logic named in a data flow's "@command" on the data set the flow built
    ''' (one column per dimension and one per block, "a", "b", ... for blocks 1, 2, ...).
    ''' A command made of assignments, such as "c=a*b" or "c=a+1;d=c/2", is computed row by row
    ''' over the numeric columns. Any other command names a logic: a class implementing
    ''' ICalcEXlogic, loaded with the program or from an assembly in the CalcEX folder beside this
    ''' library; the text after the name (up to the first space or parenthesis) is its argument.
    ''' </summary>
    Public NotInheritable Class CalcEXlogicClass

        Private Sub New()
        End Sub

        Public Shared Function Execute(ByVal data As DataSet, ByVal command As String, ByVal tableName As String) As Boolean
            If data Is Nothing OrElse String.IsNullOrWhiteSpace(command) OrElse Not data.Tables.Contains(tableName) Then Return False
            Dim cmd As String = command.Trim()
            If cmd.Contains("=") Then Return RunAssignments(data.Tables(tableName), cmd)

            Dim cut As Integer = cmd.IndexOfAny({" "c, "("c})
            Dim name As String = If(cut < 0, cmd, cmd.Substring(0, cut))
            Dim args As String = If(cut < 0, String.Empty, cmd.Substring(cut).Trim().Trim("("c, ")"c).Trim())
            Dim logic As ICalcEXlogic = FindLogic(name)
            If logic Is Nothing Then Return False
            Return logic.Execute(data, tableName, args)
        End Function

        Private Shared Function RunAssignments(ByVal table As DataTable, ByVal cmd As String) As Boolean
            Dim ev As New Evaluator(eParserSyntax.Vb, False)
            Dim numeric As New List(Of DataColumn)
            For Each col As DataColumn In table.Columns
                If col.DataType Is GetType(Double) OrElse col.DataType Is GetType(Single) OrElse col.DataType Is GetType(Decimal) OrElse
                   col.DataType Is GetType(Integer) OrElse col.DataType Is GetType(Long) OrElse col.DataType Is GetType(Short) Then
                    numeric.Add(col)
                    ev.AddVariable(New EvalVariable(col.ColumnName, 0.0#, col.ColumnName, GetType(Double)))
                End If
            Next
            Dim targets As New List(Of DataColumn)
            Dim formulas As New List(Of opCode)
            For Each part As String In cmd.Split(";"c)
                If String.IsNullOrWhiteSpace(part) Then Continue For
                Dim eq As Integer = part.IndexOf("="c)
                If eq <= 0 Then Return False
                Dim target As String = part.Substring(0, eq).Trim()
                If Not table.Columns.Contains(target) OrElse Not numeric.Contains(table.Columns(target)) Then Return False
                Dim op As opCode = ev.Parse(part.Substring(eq + 1), True)
                If op Is Nothing Then Return False
                targets.Add(table.Columns(target))
                formulas.Add(op)
            Next
            If formulas.Count = 0 Then Return False
            For Each row As DataRow In table.Rows
                If row.RowState = DataRowState.Deleted Then Continue For
                For Each col As DataColumn In numeric
                    ev.SetVariable(col.ColumnName, If(row.IsNull(col), 0.0#, row(col)))
                Next
                For i As Integer = 0 To formulas.Count - 1
                    Dim v As Double = formulas(i).Value
                    row(targets(i)) = Convert.ChangeType(v, targets(i).DataType, Globalization.CultureInfo.InvariantCulture)
                    ev.SetVariable(targets(i).ColumnName, v)
                Next
            Next
            Return True
        End Function

        Private Shared Function FindLogic(ByVal name As String) As ICalcEXlogic
            Dim assemblies As New List(Of Assembly)(AppDomain.CurrentDomain.GetAssemblies())
            Dim folder As String = Path.Combine(Path.GetDirectoryName(GetType(CalcEXlogicClass).Assembly.Location), "CalcEX")
            If Directory.Exists(folder) Then
                For Each dll As String In Directory.GetFiles(folder, "*.dll")
                    Try
                        assemblies.Add(Assembly.LoadFrom(dll))
                    Catch ex As BadImageFormatException
                    End Try
                Next
            End If
            For Each asm As Assembly In assemblies
                Dim types As Type()
                Try
                    types = asm.GetTypes()
                Catch ex As ReflectionTypeLoadException
                    types = ex.Types.Where(Function(t) t IsNot Nothing).ToArray()
                End Try
                For Each t As Type In types
                    If t.IsAbstract OrElse t.IsInterface OrElse Not GetType(ICalcEXlogic).IsAssignableFrom(t) Then Continue For
                    If t.GetConstructor(Type.EmptyTypes) Is Nothing Then Continue For
                    Dim logic As ICalcEXlogic = CType(Activator.CreateInstance(t), ICalcEXlogic)
                    If String.Equals(logic.Name, name, StringComparison.OrdinalIgnoreCase) Then Return logic
                Next
            Next
            Return Nothing
        End Function

    End Class

End Namespace
