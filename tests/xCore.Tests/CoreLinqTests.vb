Imports Xunit

' xLinq: DataTable group-by sums and joins.
Public Class CoreLinqTests

    Private Shared Function Sales() As DataTable
        Sales = New DataTable
        Sales.Columns.Add("Shop")
        Sales.Columns.Add("Kind")
        Sales.Columns.Add("Till", GetType(Integer))
        Sales.Columns.Add("Amount", GetType(Decimal))
        Sales.Columns.Add("Qty", GetType(Integer))
        Sales.Columns.Add("Tag")
        Sales.Rows.Add("b", "card", 1, 2.5D, 1, "t")
        Sales.Rows.Add("a", "cash", 1, 1D, 2, "t")
        Sales.Rows.Add("b", "card", 2, 3D, 3, "t")
        Sales.Rows.Add("a", "cash", 1, 4D, 4, "t")
        Sales.Rows.Add("a", "cash", 1, DBNull.Value, DBNull.Value, "t") ' empty amount and quantity cells
    End Function

    Private Shared Function Rows(T As IEnumerable(Of DataRow)) As String()
        Return T.Select(Function(r) String.Join("|", r.ItemArray.Select(Function(v) If(IsDBNull(v), "-", v.ToString)))).ToArray
    End Function

    Private Shared Function Table(Name1 As String, Type1 As Type, Name2 As String, ParamArray Values As Object()) As DataTable
        Table = New DataTable
        Table.Columns.Add(Name1, Type1)
        Table.Columns.Add(Name2)
        For i = 0 To Values.Length - 1 Step 2
            Table.Rows.Add(Values(i), Values(i + 1))
        Next
    End Function

    <Fact>
    Public Sub GroupBy_SumsPerGroupSortedByTheGroups()
        Assert.Equal({"a|5", "b|5.5"}, Rows(Sales.DatatableGroupBy_Sum("Shop", "Amount").AsEnumerable))
        Assert.Equal({"a|1|6", "b|1|1", "b|2|3"}, Rows(Sales.DatatableGroupBy_Sum("Shop", "Till", "Qty").AsEnumerable))
        Assert.Equal({"b|card|5.5", "a|cash|5"}, Rows(Sales.Select.DataRowsGroupBy_Sum("Shop", "Kind", "Amount")))
        Assert.Equal({"a|cash|t|5", "b|card|t|5.5"}, Rows(Sales.DatatableGroupBy_Sum("Shop", "Kind", "Tag", "Amount").AsEnumerable))
    End Sub

    <Fact>
    Public Sub LeftJoin_KeepsEveryLeftRow_JoinKeepsMatchesOnly()
        Dim People = Table("id", GetType(Integer), "name", 1, "Ann", 2, "Bob")
        Dim Cities = Table("cust_id", GetType(Integer), "city", 1, "Oslo")
        Assert.Equal({"1|Ann|1|Oslo", "2|Bob|-|-"}, Rows(People.LeftJoin(Cities, "id", "cust_id").AsEnumerable))

        Dim Codes = Table("code", GetType(String), "name", "A", "Ann", "B", "Bob")
        Dim Towns = Table("ref", GetType(String), "town", "B", "Rome")
        Assert.Equal({"A|Ann|-|-", "B|Bob|B|Rome"}, Rows(Codes.LeftJoin_StringField(Towns, "code", "ref").AsEnumerable))
        Assert.Equal({"B|Bob|B|Rome"}, Rows(Codes.Join_StringField(Towns, "code", "ref").AsEnumerable))
        ' a column named alike on both sides is kept once, from the left
        Dim Places = Table("id", GetType(Integer), "city", 1, "Oslo")
        Assert.Equal({"1|Ann|Oslo", "2|Bob|-"}, Rows(People.LeftJoin(Places, "id", "id").AsEnumerable))
        Dim Refs = Table("code", GetType(String), "town", "B", "Rome")
        Assert.Equal({"A|Ann|-", "B|Bob|Rome"}, Rows(Codes.LeftJoin_StringField(Refs, "code", "code").AsEnumerable))
        Assert.Equal({"B|Bob|Rome"}, Rows(Codes.Join_StringField(Refs, "code", "code").AsEnumerable))
        Assert.Equal("Missing Column: nope", Assert.Throws(Of Exception)(Function() People.LeftJoin(Cities, "nope", "cust_id")).Message)
    End Sub

End Class
