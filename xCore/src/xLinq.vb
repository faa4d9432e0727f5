' Extension functions over DataTable and DataRow arrays run LINQ group-by-and-sum and join
' queries, then copy the results into newly built DataTables. Each group-by function creates an
' output table whose columns take the caller's column names. It groups the source rows on string
' keys, or on a string and an integer key in one overload, sums a nullable numeric column per
' group, and adds one row per group. Most then sort the output through a DataView on the key
' columns. The join functions clone the left schema and append the right columns that have no name
' clash; each output row joins the left row's values with the kept right values. Option Compare
' Text makes the = comparisons of column names in the joins ignore case, and the join functions
' log entry and exit around their work.
Option Compare Text

Imports System.Runtime.CompilerServices
Imports xCore.modLogger


Namespace xCore
''' <summary>
''' Members are extension functions, so callers write dt.LeftJoin(...) or
''' rows.DataRowsGroupBy_Sum(...), and HideModuleName keeps the module name out of member lists.
''' </summary>
<HideModuleName()> _
<Extension()> _
Public Module xLinq
#Region "GROUP BY | SUM"

    ''' <summary>
    ''' Groups DT on one string column and sums one decimal column per group, returning a new
    ''' two-column table named after the inputs and sorted ascending on the group column. Field(Of
    ''' String) needs the group column to hold strings; a DBNull becomes Nothing and forms its own
    ''' group. Field(Of Decimal?) needs decimals in the sum column and leaves DBNull values out of
    ''' the sum. Example: rows (A,2),(B,5),(A,3.5) give (A,5.5),(B,5). An empty DT gives an empty
    ''' table that still has both columns.
    ''' </summary>
    <Extension()> _
    Public Function DatatableGroupBy_Sum(DT As DataTable,
                                         ByVal GroupByColumn_String As String,
                                         ByVal SumColumn_Decimal As String) As DataTable

        ' The output schema is fixed here, and its column order must match the value order passed
        ' to Rows.Add below; passing the same name for both parameters makes the second Add throw.
        Dim Final_DT As New DataTable()
        Final_DT.Columns.Add(GroupByColumn_String, GetType(String))
        Final_DT.Columns.Add(SumColumn_Decimal, GetType(Decimal))

        ' Group By yields one element per distinct key, and Sum over Decimal? skips null values,
        ' so a group whose values are all DBNull sums to 0 rather than staying empty.
        Dim Results = From MyRow In DT.AsEnumerable() _
                             Group MyRow By GroupByColumn = MyRow.Field(Of String)(GroupByColumn_String) _
 Into ProductGroups = Group Select GroupedRow = GroupByColumn, _
 SumColumn = ProductGroups.Sum(Function(Row) Row.Field(Of Decimal?)(SumColumn_Decimal))


        If Results IsNot Nothing Then
            For Each calc In Results
                Final_DT.Rows.Add(calc.GroupedRow, calc.SumColumn)
            Next
        End If

        ' An empty RowFilter keeps all rows, and ToTable returns a new copy ordered by the group
        ' column while Final_DT itself stays in first-seen group order.
        Dim view As New DataView(Final_DT, "", GroupByColumn_String, DataViewRowState.CurrentRows)
        Return view.ToTable()
    End Function
    ''' <summary>
    ''' Groups on a string column plus an integer column and sums an integer column. Field(Of
    ''' Integer) is a non-nullable cast, so every row needs a non-DBNull integer in the second key.
    ''' The sum reads Integer? and skips DBNull values, and Integer addition inside Sum is checked,
    ''' so a group total past Integer.MaxValue raises an OverflowException. Example:
    ''' (X,1,4),(X,1,6),(X,2,1) give (X,1,10),(X,2,1).
    ''' </summary>
    <Extension()> _
    Public Function DatatableGroupBy_Sum(ByVal DT As DataTable,
                                         ByVal GroupByColumn_String As String,
                                         ByVal GroupByColumn2_Integer As String,
                                         ByVal SumColumn_Integer As String) As DataTable

        Dim Final_DT As New DataTable()
        Final_DT.Columns.Add(GroupByColumn_String, GetType(String))
        Final_DT.Columns.Add(GroupByColumn2_Integer, GetType(Integer))
        ' The sum column is Integer here, unlike the decimal overloads, to hold the Integer? total
        ' the query produces.
        Final_DT.Columns.Add(SumColumn_Integer, GetType(Integer))

        Dim Results = From MyRow In DT.AsEnumerable() _
                             Group MyRow By GroupedRow = MyRow.Field(Of String)(GroupByColumn_String), _
                                            GroupByCol_2 = MyRow.Field(Of Integer)(GroupByColumn2_Integer) _
        Into ProductGroups = Group Select GroupedRow, _
        SumColumn = ProductGroups.Sum(Function(Row) Row.Field(Of Integer?)(SumColumn_Integer)), GroupByCol_2, ProductGroups



        If Results IsNot Nothing Then
            For Each calc In Results
                Final_DT.Rows.Add(calc.GroupedRow, calc.GroupByCol_2, calc.SumColumn)
            Next
        End If
        ' The sort string joins the two key names with a comma, so rows order by the string key
        ' first and then numerically by the integer key within equal strings.
        Dim view As New DataView(Final_DT, "", GroupByColumn_String & "," & GroupByColumn2_Integer, DataViewRowState.CurrentRows)
        Return view.ToTable()
    End Function
    ''' <summary>
    ''' Same pattern with three string keys. Each distinct (key1, key2, key3) combination becomes
    ''' one output row carrying the decimal sum of its rows, sorted on the three keys in parameter
    ''' order. Rows that differ only in the third key land in separate groups.
    ''' </summary>
    <Extension()> _
    Public Function DatatableGroupBy_Sum(ByVal DT As DataTable,
                                         ByVal GroupByColumn_String As String,
                                         ByVal GroupByColumn2_String As String,
                                         ByVal GroupByColumn3_String As String,
                                         ByVal SumColumn_Decimal As String) As DataTable

        Dim Final_DT As New DataTable()
        Final_DT.Columns.Add(GroupByColumn_String, GetType(String))
        Final_DT.Columns.Add(GroupByColumn2_String, GetType(String))
        Final_DT.Columns.Add(GroupByColumn3_String, GetType(String))


        Final_DT.Columns.Add(SumColumn_Decimal, GetType(Decimal))

        ' The grouping key has three members, so two rows share a group only when all three values
        ' are equal; Nothing matches only Nothing.
        Dim Results = From MyRow In DT.AsEnumerable() _
                             Group MyRow By GroupedRow = MyRow.Field(Of String)(GroupByColumn_String), _
                                            GroupByCol_2 = MyRow.Field(Of String)(GroupByColumn2_String), _
                                            GroupByCol_3 = MyRow.Field(Of String)(GroupByColumn3_String) _
        Into ProductGroups = Group Select GroupedRow, _
        SumColumn = ProductGroups.Sum(Function(Row) Row.Field(Of Decimal?)(SumColumn_Decimal)), GroupByCol_2, GroupByCol_3, ProductGroups

        If Results IsNot Nothing Then
            For Each calc In Results
                Final_DT.Rows.Add(calc.GroupedRow, calc.GroupByCol_2, calc.GroupByCol_3, calc.SumColumn)
            Next
        End If
        Dim view As New DataView(Final_DT, "", GroupByColumn_String & "," & GroupByColumn2_String & "," & GroupByColumn3_String, DataViewRowState.CurrentRows)
        Return view.ToTable()
    End Function
    ''' <summary>
    ''' Groups on one string column and sums three decimal columns independently per group, each
    ''' skipping its own DBNull values. Unlike the other DataTable overloads, it returns Final_DT
    ''' without a DataView sort, so rows come out in the order each key first appears in DT.
    ''' Example: (A,1,2,3),(B,4,5,6),(A,1,1,1) give (A,2,3,4) then (B,4,5,6).
    ''' </summary>
    <Extension()> _
    Public Function DatatableGroupBy_SumMultipleColumns(ByVal DT As DataTable,
                                         ByVal GroupByColumn_String As String,
                                         ByVal SumColumn1_Decimal As String,
                                         ByVal SumColumn2_Decimal As String,
                                         ByVal SumColumn3_Decimal As String) As DataTable

        Dim Final_DT As New DataTable()
        Final_DT.Columns.Add(GroupByColumn_String, GetType(String))
        Final_DT.Columns.Add(SumColumn1_Decimal, GetType(Decimal))
        Final_DT.Columns.Add(SumColumn2_Decimal, GetType(Decimal))
        Final_DT.Columns.Add(SumColumn3_Decimal, GetType(Decimal))


        Dim Results = From MyRow In DT.AsEnumerable() _
                            Group MyRow By GroupByColumn = MyRow.Field(Of String)(GroupByColumn_String) _
 Into ProductGroups = Group Select GroupedRow = GroupByColumn, _
 SumColumn1 = ProductGroups.Sum(Function(Row) Row.Field(Of Decimal?)(SumColumn1_Decimal)), _
 SumColumn2 = ProductGroups.Sum(Function(Row) Row.Field(Of Decimal?)(SumColumn2_Decimal)), _
  SumColumn3 = ProductGroups.Sum(Function(Row) Row.Field(Of Decimal?)(SumColumn3_Decimal))


        If Results IsNot Nothing Then
            For Each calc In Results
                ' Values go in the same order the columns were added: key first, then sums one,
                ' two and three.
                Final_DT.Rows.Add(calc.GroupedRow, calc.SumColumn1, calc.SumColumn2, calc.SumColumn3)
            Next
        End If

        Return Final_DT
    End Function
    ''' <summary>
    ''' Four-key variant: each distinct combination of four string values becomes one row with its
    ''' decimal sum, sorted on all four keys from left to right.
    ''' </summary>
    <Extension()> _
        Public Function DatatableGroupBy_Sum(ByVal DT As DataTable,
                                             ByVal GroupByColumn_String As String,
                                             ByVal GroupByColumn2_String As String,
                                             ByVal GroupByColumn3_String As String,
                                             ByVal GroupByColumn4_String As String,
                                             ByVal SumColumn_Decimal As String) As DataTable

        Dim Final_DT As New DataTable()
        Final_DT.Columns.Add(GroupByColumn_String, GetType(String))
        Final_DT.Columns.Add(GroupByColumn2_String, GetType(String))
        Final_DT.Columns.Add(GroupByColumn3_String, GetType(String))
        Final_DT.Columns.Add(GroupByColumn4_String, GetType(String))

        Final_DT.Columns.Add(SumColumn_Decimal, GetType(Decimal))

        Dim Results = From MyRow In DT.AsEnumerable() _
                             Group MyRow By GroupedRow = MyRow.Field(Of String)(GroupByColumn_String), _
                                            GroupByCol_2 = MyRow.Field(Of String)(GroupByColumn2_String), _
                                            GroupByCol_3 = MyRow.Field(Of String)(GroupByColumn3_String), _
                                            GroupByCol_4 = MyRow.Field(Of String)(GroupByColumn4_String) _
        Into ProductGroups = Group Select GroupedRow, _
        SumColumn = ProductGroups.Sum(Function(Row) Row.Field(Of Decimal?)(SumColumn_Decimal)), GroupByCol_2, GroupByCol_3, GroupByCol_4, ProductGroups

        If Results IsNot Nothing Then
            For Each calc In Results
                Final_DT.Rows.Add(calc.GroupedRow, calc.GroupByCol_2, calc.GroupByCol_3, calc.GroupByCol_4, calc.SumColumn)
            Next
        End If
        ' The order of names in the sort string sets precedence: the first key decides, and later
        ' keys only break ties.
        Dim view As New DataView(Final_DT, "", GroupByColumn_String & "," & GroupByColumn2_String & "," & GroupByColumn3_String & "," & GroupByColumn4_String, DataViewRowState.CurrentRows)
        Return view.ToTable()
    End Function
    ''' <summary>
    ''' Nine-key variant of the same grouping. The output has nine string columns followed by the
    ''' sum column, and each distinct nine-value combination becomes one row, sorted on the keys in
    ''' parameter order. All ten names must differ, or adding the output columns throws.
    ''' </summary>
    <Extension()> _
    Public Function DatatableGroupBy_Sum(ByVal DT As DataTable,
                                             ByVal GroupByColumn_String As String,
                                             ByVal GroupByColumn2_String As String,
                                             ByVal GroupByColumn3_String As String,
                                             ByVal GroupByColumn4_String As String,
                                             ByVal GroupByColumn5_String As String,
                                             ByVal GroupByColumn6_String As String,
                                             ByVal GroupByColumn7_String As String,
                                             ByVal GroupByColumn8_String As String,
                                             ByVal GroupByColumn9_String As String,
                                             ByVal SumColumn_Decimal As String) As DataTable

        Dim Final_DT As New DataTable()
        Final_DT.Columns.Add(GroupByColumn_String, GetType(String))
        Final_DT.Columns.Add(GroupByColumn2_String, GetType(String))
        Final_DT.Columns.Add(GroupByColumn3_String, GetType(String))
        Final_DT.Columns.Add(GroupByColumn4_String, GetType(String))
        Final_DT.Columns.Add(GroupByColumn5_String, GetType(String))
        Final_DT.Columns.Add(GroupByColumn6_String, GetType(String))
        Final_DT.Columns.Add(GroupByColumn7_String, GetType(String))
        Final_DT.Columns.Add(GroupByColumn8_String, GetType(String))
        Final_DT.Columns.Add(GroupByColumn9_String, GetType(String))

        Final_DT.Columns.Add(SumColumn_Decimal, GetType(Decimal))

        Dim Results = From MyRow In DT.AsEnumerable() _
                             Group MyRow By GroupedRow = MyRow.Field(Of String)(GroupByColumn_String), _
                                            GroupByCol_2 = MyRow.Field(Of String)(GroupByColumn2_String), _
                                            GroupByCol_3 = MyRow.Field(Of String)(GroupByColumn3_String), _
                                            GroupByCol_4 = MyRow.Field(Of String)(GroupByColumn4_String), _
                                            GroupByCol_5 = MyRow.Field(Of String)(GroupByColumn5_String), _
                                            GroupByCol_6 = MyRow.Field(Of String)(GroupByColumn6_String), _
                                            GroupByCol_7 = MyRow.Field(Of String)(GroupByColumn7_String), _
                                            GroupByCol_8 = MyRow.Field(Of String)(GroupByColumn8_String), _
                                            GroupByCol_9 = MyRow.Field(Of String)(GroupByColumn9_String) _
        Into ProductGroups = Group Select GroupedRow, _
        SumColumn = ProductGroups.Sum(Function(Row) Row.Field(Of Decimal?)(SumColumn_Decimal)), _
        GroupByCol_2, GroupByCol_3, GroupByCol_4, GroupByCol_5, _
        GroupByCol_6, GroupByCol_7, GroupByCol_8, GroupByCol_9, ProductGroups


        If Results IsNot Nothing Then
            For Each calc In Results
                ' Positions in this call must line up with the column order built above; moving a
                ' key here without moving its Columns.Add would put values under the wrong header.
                Final_DT.Rows.Add(calc.GroupedRow, calc.GroupByCol_2, calc.GroupByCol_3, calc.GroupByCol_4, calc.GroupByCol_5, calc.GroupByCol_6, calc.GroupByCol_7, calc.GroupByCol_8, calc.GroupByCol_9, calc.SumColumn)
            Next
        End If
        Dim view As New DataView(Final_DT, "", GroupByColumn_String & "," & GroupByColumn2_String & "," & GroupByColumn3_String & "," & GroupByColumn4_String _
                                 & "," & GroupByColumn5_String & "," & GroupByColumn6_String & "," & GroupByColumn7_String & "," & GroupByColumn8_String _
                                 & "," & GroupByColumn9_String, DataViewRowState.CurrentRows)
        Return view.ToTable()
    End Function
    ''' <summary>
    ''' Ten-key variant that behaves like the nine-key one, with one more string key column placed
    ''' ahead of the sum column, which stays last.
    ''' </summary>
    <Extension()> _
    Public Function DatatableGroupBy_Sum(ByVal DT As DataTable,
                                             ByVal GroupByColumn_String As String,
                                             ByVal GroupByColumn2_String As String,
                                             ByVal GroupByColumn3_String As String,
                                             ByVal GroupByColumn4_String As String,
                                             ByVal GroupByColumn5_String As String,
                                             ByVal GroupByColumn6_String As String,
                                             ByVal GroupByColumn7_String As String,
                                             ByVal GroupByColumn8_String As String,
                                             ByVal GroupByColumn9_String As String,
                                             ByVal GroupByColumn10_String As String,
                                             ByVal SumColumn_Decimal As String) As DataTable

        Dim Final_DT As New DataTable()
        Final_DT.Columns.Add(GroupByColumn_String, GetType(String))
        Final_DT.Columns.Add(GroupByColumn2_String, GetType(String))
        Final_DT.Columns.Add(GroupByColumn3_String, GetType(String))
        Final_DT.Columns.Add(GroupByColumn4_String, GetType(String))
        Final_DT.Columns.Add(GroupByColumn5_String, GetType(String))
        Final_DT.Columns.Add(GroupByColumn6_String, GetType(String))
        Final_DT.Columns.Add(GroupByColumn7_String, GetType(String))
        Final_DT.Columns.Add(GroupByColumn8_String, GetType(String))
        Final_DT.Columns.Add(GroupByColumn9_String, GetType(String))
        Final_DT.Columns.Add(GroupByColumn10_String, GetType(String))


        Final_DT.Columns.Add(SumColumn_Decimal, GetType(Decimal))

        Dim Results = From MyRow In DT.AsEnumerable() _
                             Group MyRow By GroupedRow = MyRow.Field(Of String)(GroupByColumn_String), _
                                            GroupByCol_2 = MyRow.Field(Of String)(GroupByColumn2_String), _
                                            GroupByCol_3 = MyRow.Field(Of String)(GroupByColumn3_String), _
                                            GroupByCol_4 = MyRow.Field(Of String)(GroupByColumn4_String), _
                                            GroupByCol_5 = MyRow.Field(Of String)(GroupByColumn5_String), _
                                            GroupByCol_6 = MyRow.Field(Of String)(GroupByColumn6_String), _
                                            GroupByCol_7 = MyRow.Field(Of String)(GroupByColumn7_String), _
                                            GroupByCol_8 = MyRow.Field(Of String)(GroupByColumn8_String), _
                                            GroupByCol_9 = MyRow.Field(Of String)(GroupByColumn9_String), _
                                            GroupByCol_10 = MyRow.Field(Of String)(GroupByColumn10_String) _
        Into ProductGroups = Group Select GroupedRow, _
        SumColumn = ProductGroups.Sum(Function(Row) Row.Field(Of Decimal?)(SumColumn_Decimal)), _
            GroupByCol_2, GroupByCol_3, GroupByCol_4, GroupByCol_5, _
        GroupByCol_6, GroupByCol_7, GroupByCol_8, GroupByCol_9, _
        GroupByCol_10, ProductGroups


        If Results IsNot Nothing Then
            For Each calc In Results
                Final_DT.Rows.Add(calc.GroupedRow, calc.GroupByCol_2, calc.GroupByCol_3, calc.GroupByCol_4, calc.GroupByCol_5, calc.GroupByCol_6, calc.GroupByCol_7, calc.GroupByCol_8, calc.GroupByCol_9, calc.GroupByCol_10, calc.SumColumn)
            Next
        End If
        ' The sort string lists all ten key names, comma separated, in parameter order.
        Dim view As New DataView(Final_DT, "", GroupByColumn_String & "," & GroupByColumn2_String & "," & GroupByColumn3_String & "," & GroupByColumn4_String _
                                 & "," & GroupByColumn5_String & "," & GroupByColumn6_String & "," & GroupByColumn7_String & "," & GroupByColumn8_String _
                                 & "," & GroupByColumn9_String & "," & GroupByColumn10_String, DataViewRowState.CurrentRows)
        Return view.ToTable()
    End Function

#End Region

#Region "LeftJoin"

    ' Left Join Function
    <Extension()> _
    Public Function LeftJoin(Left_DT As DataTable,
                             Right_DT As DataTable,
                             Left_Column As String,
                             Right_Column As String) As DataTable

        ' Left outer join on integer key columns: each left row appears once per matching right
        ' row, or once with DBNull in the right-hand columns when nothing matches. Output columns
        ' are the left schema followed by the right columns whose names do not already exist on
        ' the left, so a shared column keeps the left value. Example: left (Id,Name) rows
        ' (1,A),(2,B) and right (Id,Qty) rows (1,5),(1,7) give (1,A,5),(1,A,7),(2,B,DBNull).
        ' Field(Of Integer) means neither key column may hold DBNull.
        Try
            Logger.Log("Enter")

            ' Both checks run inside the Try, so a missing column also passes through
            ' Logger.LogException before reaching the caller.
            If Left_DT.Columns.Contains(Left_Column) = False Then Throw New Exception("Missing Column: " & Left_Column)
            If Right_DT.Columns.Contains(Right_Column) = False Then Throw New Exception("Missing Column: " & Right_Column)

            ' Clone copies the left columns and constraints but no rows, so Final_DT starts empty
            ' with the left schema first.
            Dim Final_DT As DataTable = Left_DT.Clone()
            ' New DataColumn objects are built because a column already in Right_DT cannot be
            ' added to another table. Only name, type, expression and mapping carry over, so
            ' settings such as AllowDBNull, MaxLength or DefaultValue are not copied.
            Dim Right_DT_Columns As List(Of DataColumn) = (From dc As DataColumn In Right_DT.Columns.OfType(Of DataColumn)() Select New DataColumn(dc.ColumnName, dc.DataType, dc.Expression, dc.ColumnMapping)).ToList()
            ' These left copies serve only as the list of names that right columns are checked
            ' against.
            Dim Left_DT_Columns As List(Of DataColumn) = (From dc As DataColumn In Left_DT.Columns.OfType(Of DataColumn)() Select New DataColumn(dc.ColumnName, dc.DataType, dc.Expression, dc.ColumnMapping)).ToList()

            ' The = between names follows Option Compare Text, so a right column is dropped when
            ' its name matches a left name ignoring case; for example, right "id" clashes with
            ' left "Id".
            Final_DT.Columns.AddRange((From dc As DataColumn In Right_DT_Columns Where Left_DT_Columns.Any(Function(x) x.ColumnName = dc.ColumnName) = False).ToArray())
            ' Group Join collects each left row's matching right rows, and DefaultIfEmpty turns an
            ' empty group into a single Nothing so the unmatched left row is kept. For a match,
            ' Where uses the index i to look up the right column at the same position. That keeps
            ' exactly the values whose columns were appended above, in the same order, so the
            ' joined array lines up with Final_DT.
            Dim Results As IEnumerable(Of Object()) = From a As DataRow In Left_DT.AsEnumerable() _
                                                     Group Join tempb As DataRow In Right_DT.AsEnumerable() On a.Field(Of Integer)(Left_Column) Equals tempb.Field(Of Integer)(Right_Column) _
                                                     Into Group _
                                                     From temp_b In Group.DefaultIfEmpty() _
                                                     Select a.ItemArray.Concat(If(temp_b Is Nothing, New Object() {}, temp_b.ItemArray.Where(Function(v, i) Left_DT_Columns.Any(Function(x) x.ColumnName = Right_DT.Columns(i).ColumnName) = False).ToArray())).ToArray()

            For Each Row As Object() In Results
                ' For an unmatched row, the array holds only the left values, and Rows.Add fills
                ' the remaining right-hand columns with their default, which is DBNull for these
                ' new columns.
                Final_DT.Rows.Add(Row)
            Next

            Return Final_DT

        Catch ex As Exception
            ' Any exception, including the missing-column ones, is handed to Logger.LogException,
            ' and the object it returns is what gets thrown.
            Throw Logger.LogException(ex, "")

        Finally
            ' Runs on success and on failure alike, so each Enter entry is paired with an Exit
            ' entry.
            Logger.Log("Exit")

        End Try
    End Function
    ''' <summary>
    ''' Same left outer join as LeftJoin, but the keys are read with Field(Of String), so the key
    ''' columns must hold strings and a DBNull is read as Nothing. Key matching uses default string
    ''' equality, which is case-sensitive; Option Compare Text does not reach a join's Equals.
    ''' Example: left (Code,Name) rows (K1,A),(K9,B) and right (Code,Price) row (K1,3) give
    ''' (K1,A,3),(K9,B,DBNull).
    ''' </summary>
    <Extension()> _
             Public Function LeftJoin_StringField(Left_DT As DataTable,
                             Right_DT As DataTable,
                             Left_Column As String,
                             Right_Column As String) As DataTable


        Try
            Logger.Log("Enter")

            If Left_DT.Columns.Contains(Left_Column) = False Then Throw New Exception("Missing Column: " & Left_Column)
            If Right_DT.Columns.Contains(Right_Column) = False Then Throw New Exception("Missing Column: " & Right_Column)

            Dim Final_DT As DataTable = Left_DT.Clone()
            Dim Right_DT_Columns As List(Of DataColumn) = (From dc As DataColumn In Right_DT.Columns.OfType(Of DataColumn)() Select New DataColumn(dc.ColumnName, dc.DataType, dc.Expression, dc.ColumnMapping)).ToList()
            Dim Left_DT_Columns As List(Of DataColumn) = (From dc As DataColumn In Left_DT.Columns.OfType(Of DataColumn)() Select New DataColumn(dc.ColumnName, dc.DataType, dc.Expression, dc.ColumnMapping)).ToList()

            ' As in LeftJoin, right columns whose name equals a left name ignoring case are
            ' skipped here, and their values are filtered out by position in the query below.
            Final_DT.Columns.AddRange((From dc As DataColumn In Right_DT_Columns Where Left_DT_Columns.Any(Function(x) x.ColumnName = dc.ColumnName) = False).ToArray())
            Dim Results As IEnumerable(Of Object()) = From a As DataRow In Left_DT.AsEnumerable() _
                                                     Group Join tempb As DataRow In Right_DT.AsEnumerable() On a.Field(Of String)(Left_Column) Equals tempb.Field(Of String)(Right_Column) _
                                                     Into Group _
                                                     From temp_b In Group.DefaultIfEmpty() _
                                                     Select a.ItemArray.Concat(If(temp_b Is Nothing, New Object() {}, temp_b.ItemArray.Where(Function(v, i) Left_DT_Columns.Any(Function(x) x.ColumnName = Right_DT.Columns(i).ColumnName) = False).ToArray())).ToArray()

            ' Each result array holds the left values first, and unmatched rows leave the appended
            ' columns at DBNull.
            For Each Row As Object() In Results
                Final_DT.Rows.Add(Row)
            Next

            Return Final_DT

        Catch ex As Exception
            Throw Logger.LogException(ex, "")

        Finally
            Logger.Log("Exit")

        End Try
    End Function


#End Region

#Region "JOIN"
    ''' <summary>
    ''' Inner join on string keys: only left rows with at least one matching right row appear, once
    ''' per match, with the same column layout as the left joins. Example: left (Code,Name) rows
    ''' (K1,A),(K9,B) and right (Code,Price) rows (K1,3),(K1,4) give (K1,A,3),(K1,A,4), and K9 is
    ''' dropped. An empty right table yields an empty result that still has the full combined
    ''' schema.
    ''' </summary>
    <Extension()> _
    Public Function Join_StringField(Left_DT As DataTable,
                                Right_DT As DataTable,
                                Left_Column As String,
                                Right_Column As String) As DataTable

        Try
            Logger.Log("Enter")

            If Left_DT.Columns.Contains(Left_Column) = False Then Throw New Exception("Missing Column: " & Left_Column)
            If Right_DT.Columns.Contains(Right_Column) = False Then Throw New Exception("Missing Column: " & Right_Column)

            Dim Final_DT As DataTable = Left_DT.Clone()
            Dim Right_DT_Columns As List(Of DataColumn) = (From dc As DataColumn In Right_DT.Columns.OfType(Of DataColumn)() Select New DataColumn(dc.ColumnName, dc.DataType, dc.Expression, dc.ColumnMapping)).ToList()
            Dim Left_DT_Columns As List(Of DataColumn) = (From dc As DataColumn In Left_DT.Columns.OfType(Of DataColumn)() Select New DataColumn(dc.ColumnName, dc.DataType, dc.Expression, dc.ColumnMapping)).ToList()

            Final_DT.Columns.AddRange((From dc As DataColumn In Right_DT_Columns Where Left_DT_Columns.Any(Function(x) x.ColumnName = dc.ColumnName) = False).ToArray())

            ' Without DefaultIfEmpty, every produced row has a right match, so each array has as
            ' many values as Final_DT has columns; the index i in Where picks the right column
            ' name by position so clashing values are dropped.
            Dim Results As IEnumerable(Of Object()) = From a As DataRow In Left_DT.AsEnumerable() Join tempb As DataRow In Right_DT.AsEnumerable() On a.Field(Of String)(Left_Column) Equals tempb.Field(Of String)(Right_Column) Select a.ItemArray.Concat(tempb.ItemArray.Where(Function(v, i) Left_DT_Columns.Any(Function(x) x.ColumnName = Right_DT.Columns(i).ColumnName) = False)).ToArray()

            For Each Row As Object() In Results
                Final_DT.Rows.Add(Row)
            Next
            Return Final_DT
        Catch ex As Exception
            Throw Logger.LogException(ex, "")
        Finally
            Logger.Log("Exit")
        End Try
    End Function
#End Region

#Region "DataRows GROUP BY | SUM"

    ''' <summary>
    ''' Groups an array of DataRows on two string columns and sums a decimal column, returning rows
    ''' of a new table. Each row is read by column name, so each row's table needs all three
    ''' columns. There is no sort: Select() with no arguments returns rows in insertion order, which
    ''' is the order each key pair first appears. Example: (A,X,1),(B,Y,2),(A,X,4) give
    ''' (A,X,5),(B,Y,2).
    ''' </summary>
    <Extension()> _
    Public Function DataRowsGroupBy_Sum(ByVal DataRows As DataRow(),
                                         ByVal GroupByColumn_String As String,
                                         ByVal GroupByColumn2_String As String,
                                         ByVal SumColumn_Decimal As String) As DataRow()

        Dim Final_DT As New DataTable()
        Final_DT.Columns.Add(GroupByColumn_String, GetType(String))
        Final_DT.Columns.Add(GroupByColumn2_String, GetType(String))
        Final_DT.Columns.Add(SumColumn_Decimal, GetType(Decimal))


        ' AsEnumerable exposes the array as IEnumerable(Of DataRow), so an empty array produces no
        ' groups and an empty result array.
        Dim Results = From MyRow In DataRows.AsEnumerable() _
                             Group MyRow By GroupedRow = MyRow.Field(Of String)(GroupByColumn_String), _
                                            GroupByCol_2 = MyRow.Field(Of String)(GroupByColumn2_String) _
        Into ProductGroups = Group Select GroupedRow, _
        SumColumn = ProductGroups.Sum(Function(Row) Row.Field(Of Decimal?)(SumColumn_Decimal)), GroupByCol_2, ProductGroups


        If Results IsNot Nothing Then
            For Each calc In Results
                Final_DT.Rows.Add(calc.GroupedRow, calc.GroupByCol_2, calc.SumColumn)
            Next
        End If

        ' The returned rows belong to Final_DT, so their Table property points at this new table
        ' rather than at any source table.
        Return Final_DT.Select()
    End Function

    ''' <summary>
    ''' Three-key version of the DataRow grouping: each distinct combination of three string values
    ''' becomes one output row with its decimal sum, in first-seen order, and DBNull sum values are
    ''' left out of the total.
    ''' </summary>
    <Extension()> _
   Public Function DataRowsGroupBy_Sum(ByVal DataRows As DataRow(),
                                        ByVal GroupByColumn_String As String,
                                        ByVal GroupByColumn2_String As String,
                                        ByVal GroupByColumn3_String As String,
                                        ByVal SumColumn_Decimal As String) As DataRow()

        Dim Final_DT As New DataTable()
        Final_DT.Columns.Add(GroupByColumn_String, GetType(String))
        Final_DT.Columns.Add(GroupByColumn2_String, GetType(String))
        Final_DT.Columns.Add(GroupByColumn3_String, GetType(String))
        Final_DT.Columns.Add(SumColumn_Decimal, GetType(Decimal))


        Dim Results = From MyRow In DataRows.AsEnumerable() _
                             Group MyRow By GroupedRow = MyRow.Field(Of String)(GroupByColumn_String), _
                                            GroupByCol_2 = MyRow.Field(Of String)(GroupByColumn2_String), _
                                            GroupByCol_3 = MyRow.Field(Of String)(GroupByColumn3_String) _
        Into ProductGroups = Group Select GroupedRow, _
        SumColumn = ProductGroups.Sum(Function(Row) Row.Field(Of Decimal?)(SumColumn_Decimal)), GroupByCol_2, GroupByCol_3, ProductGroups


        If Results IsNot Nothing Then
            For Each calc In Results
                Final_DT.Rows.Add(calc.GroupedRow, calc.GroupByCol_2, calc.GroupByCol_3, calc.SumColumn)
            Next
        End If

        Return Final_DT.Select()
    End Function

#End Region

End Module
End Namespace
