Imports System.IO
Imports System.Windows.Forms
Imports Xunit

' The three jobs through Form1 as the program runs it, each in its own folder holding copies of the data files.
Public Class FormJobTests
    Implements IDisposable

    ''' <summary>
    ''' A fresh random folder per test class instance; xUnit builds a new instance for each test, so
    ''' every test gets its own copies and its edits never reach the next test.
    ''' </summary>
    Private ReadOnly folder As String = Path.Combine(Path.GetTempPath(), Path.GetRandomFileName())
    Private ReadOnly form As Form1

    Public Sub New()
        Directory.CreateDirectory(folder)
        For Each name As String In {"northwind1.xml", "northwind2.xml"}
            ' Copies come from the test output directory, leaving the originals there unchanged
            ' for later tests.
            File.Copy(Path.Combine(AppDomain.CurrentDomain.BaseDirectory, name), Path.Combine(folder, name))
        Next
        ' Set before Form1 is built so the form's relative file access lands in the copies, which
        ' SaveAndRead then reads back from this folder.
        Environment.CurrentDirectory = folder
        form = New Form1
        form.Show()
    End Sub

    Public Sub Dispose() Implements IDisposable.Dispose
        form.Dispose()
        ' Moves away from the folder first, since Windows will not delete a directory that is the
        ' process's current directory.
        Environment.CurrentDirectory = Path.GetTempPath()
        Directory.Delete(folder, True)
    End Sub

    Private ReadOnly Property Grid As DataTable
        Get
            ' Casts the grid's bound source on every call, so edits through this property change
            ' the form's own table.
            Return CType(form.DataGrid1.DataSource, DataTable)
        End Get
    End Property

    ' Presses btnWriteFile, closes the message box it opens, and reads northwind1.xml back.
    Private Function SaveAndRead() As DataTable
        ' PerformClick does not return until the message box closes; this WinForms timer ticks
        ' inside the box's modal loop, closes the first other open form, and stops, or the test
        ' would hang.
        Dim closer As New Timer With {.Interval = 200}
        AddHandler closer.Tick, Sub()
                                    For Each f As Form In Application.OpenForms
                                        If f IsNot form Then f.Close() : closer.Stop() : Exit For
                                    Next
                                End Sub
        closer.Start()
        form.btnWriteFile.PerformClick()
        closer.Dispose()
        Dim saved As New DataSet
        ' ReadSchema keeps the column types, so the decimal and integer comparisons below match by
        ' value.
        saved.ReadXml(Path.Combine(folder, "northwind1.xml"), XmlReadMode.ReadSchema)
        Return saved.Tables("受注明細")
    End Function

    <Fact>
    Public Sub LoadShowsJoinedLinesInOrderAndDropsUnknownProducts()
        Assert.Equal({"受注コード", "仕入先名", "商品コード", "商品名", "単価", "数量"}, Grid.Columns.Cast(Of DataColumn).Select(Function(c) c.ColumnName))
        Assert.Equal({1001, 1001, 1002, 1003}, Grid.Rows.Cast(Of DataRow).Select(Function(r) CInt(r("受注コード"))))
        Assert.Equal("川口食品", Grid.Rows(2)("仕入先名"))
        ' Product 9 has no match in the joined lines, so its order line is left out of the grid.
        Assert.Empty(Grid.Select("商品コード = 9"))
    End Sub

    <Fact>
    Public Sub SaveWritesEditedAndAddedLines()
        Grid.Rows(0)("単価") = 150D
        ' Only the key, price and quantity columns are given; the supplier and product names stay
        ' null.
        Grid.Rows.Add(1003, Nothing, 2, Nothing, 990D, 3)
        Dim saved As DataTable = SaveAndRead()
        Assert.Equal(150D, saved.Select("受注コード = 1001 AND 商品コード = 1")(0)("単価"))
        Assert.Equal(3, saved.Select("受注コード = 1003 AND 商品コード = 2")(0)("数量"))
        ' With the count of 4 after one delete, this count of 6 after one add implies the file
        ' holds 5 lines, one more than the grid shows.
        Assert.Equal(6, saved.Rows.Count)
    End Sub

    <Fact>
    Public Sub SaveRemovesDeletedLine()
        Grid.Select("受注コード = 1002")(0).Delete()
        Dim saved As DataTable = SaveAndRead()
        Assert.Empty(saved.Select("受注コード = 1002 AND 商品コード = 3"))
        Assert.Equal(4, saved.Rows.Count)
    End Sub
End Class
