' Two XML files are loaded with their schemas, and order-detail rows are joined to product rows on
' product code. That result is then joined to supplier rows on supplier code, and the second join
' is shown in the grid. Rows deleted in the grid are copied aside by the RowDeleting handler.
' Saving writes the joined rows back into the order-detail table by product code plus order code,
' then rewrites the first file. Load must run before saving, because the save button uses the
' tables it builds.
Imports System
Imports System.Drawing
Imports System.Data
Imports System.Data.SqlTypes
Imports System.Windows.Forms

Public Class Form1

    Public Sub New()
        MyBase.New()

        'この呼び出しは Windows フォーム デザイナで必要です。
        InitializeComponent()

    End Sub

    ''' <summary>
    ''' Holds the order-detail data; it is read from and written back to northwind1.xml.
    ''' </summary>
    Private DataSet1 As DataSet = New DataSet
    ''' <summary>
    ''' Work DataSet that owns both joined tables and, once a row is deleted, the
    ''' "DataTableDetail2_Delete" table.
    ''' </summary>
    Private DataSetJoinTable As DataSet = New DataSet()
    Private DataTableDetail As DataTable
    Private DataTableDetail2 As DataTable

#Region "外部データの読み込み"
    '**************************************************************************
    '外部データの読み込み(Form_Load)
    '**************************************************************************
    Private Sub Form1_Load(ByVal sender As System.Object, ByVal e As System.EventArgs) Handles MyBase.Load
        ' Products and suppliers are only read from here and are never saved.
        Dim DataSet2 As DataSet = New DataSet
        ''xmlから読み込み
        DataSet1.ReadXml("northwind1.xml", XmlReadMode.ReadSchema)
        DataSet2.ReadXml("northwind2.xml", XmlReadMode.ReadSchema)

        ' Each row pairs a source table name with a column name, and the table name decides which
        ' side of the join supplies the value.
        Dim fieldList2(5, 1) As String
        fieldList2(0, 0) = "受注明細" : fieldList2(0, 1) = "受注コード"
        fieldList2(1, 0) = "商品" : fieldList2(1, 1) = "仕入先コード"
        fieldList2(2, 0) = "商品" : fieldList2(2, 1) = "商品コード"
        fieldList2(3, 0) = "商品" : fieldList2(3, 1) = "商品名"
        fieldList2(4, 0) = "受注明細" : fieldList2(4, 1) = "単価"
        fieldList2(5, 0) = "受注明細" : fieldList2(5, 1) = "数量"

        ' With INNER, detail rows whose product code has no product are dropped, and the output is
        ' sorted by order code.
        DataTableDetail = JoinTable(fieldList2, DataSet1.Tables("受注明細"), "INNER", _
                                     DataSet2.Tables("商品"), "商品コード", "", "", "受注コード", "", "", DataSetJoinTable, "DataTableDetail")

        Dim fieldList3(5, 1) As String
        fieldList3(0, 0) = "DataTableDetail" : fieldList3(0, 1) = "受注コード"
        fieldList3(1, 0) = "仕入先" : fieldList3(1, 1) = "仕入先名"
        fieldList3(2, 0) = "DataTableDetail" : fieldList3(2, 1) = "商品コード"
        fieldList3(3, 0) = "DataTableDetail" : fieldList3(3, 1) = "商品名"
        fieldList3(4, 0) = "DataTableDetail" : fieldList3(4, 1) = "単価"
        fieldList3(5, 0) = "DataTableDetail" : fieldList3(5, 1) = "数量"
        ' The left table here is the first join's result, which lives in DataSetJoinTable, so
        ' JoinTable looks up its column types there by name.
        DataTableDetail2 = JoinTable(fieldList3, DataTableDetail, "INNER", _
                                DataSet2.Tables("仕入先"), "仕入先コード", "", "", "受注コード", "", "", DataSetJoinTable, "DataTableDetail2")
        DataGrid1.DataSource = DataTableDetail2


        ''''''行削除用イベント
        AddHandler DataTableDetail2.RowDeleting, AddressOf DataTableDetail2_RowDeleting

    End Sub
#End Region

    Private Sub DataTableDetail2_RowDeleting(ByVal sender As Object, ByVal e As System.Data.DataRowChangeEventArgs)

        JoinTableRowDeleting(sender, e)


    End Sub

    Private Sub btnWriteFile_Click(ByVal sender As System.Object, ByVal e As System.EventArgs) Handles btnWriteFile.Click
        Dim keyField(1) As String
        keyField(0) = "商品コード" : keyField(1) = "受注コード"
        ' The pair of key columns becomes the primary key of 受注明細 for matching joined rows back to
        ' it.
        JoinTableWrite(DataTableDetail2, DataSet1.Tables("受注明細"), keyField)
        ' WriteSchema keeps the column types, so the next load with ReadSchema restores them.
        DataSet1.WriteXml("northwind1.xml", XmlWriteMode.WriteSchema)
        MsgBox("ファイルに保存しました")
    End Sub

End Class
