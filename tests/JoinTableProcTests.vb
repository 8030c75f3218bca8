Imports Xunit

' The join, delete-log and write rules that the three jobs rest on.
Public Class JoinTableProcTests

    ' Adds a table whose column types are those of the first row's values.
    Private Shared Function AddTable(ds As DataSet, name As String, columns As String, ParamArray rows As Object()()) As DataTable
        ' Types come from the first row, so callers must pass at least one row and no nulls in it.
        Dim table As DataTable = ds.Tables.Add(name)
        Dim names() As String = columns.Split(","c)
        For ix As Integer = 0 To names.Length - 1
            table.Columns.Add(names(ix), rows(0)(ix).GetType())
        Next
        For Each row As Object() In rows
            table.Rows.Add(row)
        Next
        Return table
    End Function

    Private Shared Function Column(table As DataTable, name As String) As Object()
        Return table.Rows.Cast(Of DataRow).Select(Function(r) r(name)).ToArray()
    End Function

    <Fact>
    Public Sub KeyJoinInnerDropsUnmatchedOuterKeepsItAndRerunReplacesTable()
        Dim ds As New DataSet, work As New DataSet
        Dim left As DataTable = AddTable(ds, "L", "k,a", {1, "p"}, {2, "q"})
        Dim right As DataTable = AddTable(ds, "R", "k,name", {1, "one"})
        ' Each pair names a source table and a column, giving the joined table's columns in this
        ' order.
        Dim fields(,) As String = {{"L", "k"}, {"R", "name"}, {"L", "a"}}
        Dim inner As DataTable = JoinTable(fields, left, "INNER", right, "k", "", "", "", "", "", work, "J")
        Assert.Equal({1}, Column(inner, "k"))
        Assert.Equal({"one"}, Column(inner, "name"))
        Dim outer As DataTable = JoinTable(fields, left, "outer", right, "k", "", "", "", "", "", work, "J")
        Assert.Equal({"p", "q"}, Column(outer, "a"))
        ' Key 2 has no right match, so the outer join keeps it with DBNull for the right column.
        Assert.Equal({"one", DBNull.Value}, Column(outer, "name"))
        Assert.Same(outer, work.Tables("J"))
        ' Rerunning under the same name "J" takes the earlier result out of work and puts the new
        ' table in its place.
        Assert.Null(inner.DataSet)
    End Sub

    <Fact>
    Public Sub ViewJoinGivesOneRowPerMatchForDuplicateKeysOrRightCondition()
        Dim ds As New DataSet, work As New DataSet
        ' The apostrophe in "O'Neil" checks that key values are quoted correctly when used in
        ' filter text.
        Dim left As DataTable = AddTable(ds, "L", "k", {"O'Neil"}, {"Lee"})
        Dim right As DataTable = AddTable(ds, "R", "k,name", {"O'Neil", "a"}, {"O'Neil", "b"}, {"Smith", "c"})
        Dim fields(,) As String = {{"L", "k"}, {"R", "name"}}
        ' O'Neil matches two right rows, and the right-side sort "name DESC" orders them b, a.
        Assert.Equal({"b", "a"}, Column(JoinTable(fields, left, "OUTER", right, "k", "", "", "", "", "name DESC", work, "J"), "name"))
        Dim unique As DataTable = AddTable(ds, "U", "k,name", {"O'Neil", "a"}, {"Lee", "d"})
        fields(1, 0) = "U"
        ' The right condition filters out a, so only Lee's match d is left.
        Assert.Equal({"d"}, Column(JoinTable(fields, left, "OUTER", unique, "k", "", "", "", "name <> 'a'", "", work, "J"), "name"))
    End Sub

    <Fact>
    Public Sub SourceConditionAndSortPickAndOrderRows()
        Dim ds As New DataSet, work As New DataSet
        Dim left As DataTable = AddTable(ds, "L", "k", {3}, {1}, {2})
        Dim right As DataTable = AddTable(ds, "R", "k,name", {1, "x"}, {2, "y"}, {3, "z"})
        ' Left rows 3, 1, 2 under "k > 1" keep 3 and 2; sorting on k gives 2, 3, hence names y, z.
        Dim joined As DataTable = JoinTable({{"L", "k"}, {"R", "name"}}, left, "INNER", right, "k", "", "k > 1", "k", "", "", work, "J")
        Assert.Equal({"y", "z"}, Column(joined, "name"))
    End Sub

    <Fact>
    Public Sub SaveSkipsLoggedDeletesMissingFromBaseAndClearsTheLog()
        Dim work As New DataSet, org As New DataSet
        Dim grid As DataTable = AddTable(work, "G", "k1,k2,v", {1, 1, 10}, {3, 3, 30})
        Dim base As DataTable = AddTable(org, "B", "k1,k2,v", {1, 1, 10}, {2, 2, 20})
        ' The handler logs each deleted row into a "G_Delete" table in the grid's own DataSet.
        AddHandler grid.RowDeleting, AddressOf JoinTableRowDeleting
        grid.Rows(1).Delete()
        grid.Rows(0).Delete()
        Assert.Equal(2, work.Tables("G_Delete").Rows.Count)
        ' Row (3,3) is logged but absent from base, so it is skipped; (1,1) is removed, leaving
        ' key 2.
        JoinTableWrite(grid, base, {"k1", "k2"})
        Assert.Equal({2}, Column(base, "k1"))
        Assert.Equal(0, work.Tables("G_Delete").Rows.Count)
    End Sub

    <Fact>
    Public Sub WriteCopiesOnlySharedColumnsAndNeedsUniqueBaseKeys()
        Dim work As New DataSet, org As New DataSet
        Dim grid As DataTable = AddTable(work, "G", "name,k2,v,k1", {"n", 1, 11, 1}, {"m", 2, 22, 1})
        Dim base As DataTable = AddTable(org, "B", "k1,k2,v,memo", {1, 1, 10, "keep"})
        ' Columns are matched by name, not position, and "name" has no base column. Key (1,1)
        ' updates v from 10 to 11 and keeps memo; (1,2) is new, so it is added with memo DBNull.
        JoinTableWrite(grid, base, {"k1", "k2"})
        Assert.Equal({11, 22}, Column(base, "v"))
        Assert.Equal({"keep", DBNull.Value}, Column(base, "memo"))
        Dim doubled As DataTable = AddTable(New DataSet, "D", "k1,k2,v", {1, 1, 10}, {1, 1, 20})
        ' Two base rows share key (1,1); ThrowsAny accepts any ArgumentException subclass.
        Assert.ThrowsAny(Of ArgumentException)(Sub() JoinTableWrite(grid, doubled, {"k1", "k2"}))
    End Sub
End Class
