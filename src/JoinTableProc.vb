' JoinTable builds a new table in a work DataSet, with one output row for each matching pair of a
' left-view row and a lookup-table row. JoinTableRowDeleting copies rows being deleted from such a
' table into a sibling "<name>_Delete" table in the same DataSet. JoinTableWrite pushes the joined
' rows back into a base table by composite key, then removes base rows listed in that delete table
' and empties it. The delete table links the last two, so the handler must be attached before
' deletions happen.
Imports System

Module JoinTableProc
    ''' <summary>
    ''' _rkeyField defaults to _keyField, and _cond/_sort apply to the left table while
    ''' _rcond/_rsort apply to the join table; the result replaces any table named _new_table in
    ''' _WorkDataSet.
    ''' </summary>
    Public Function JoinTable( _
     ByRef _fieldList(,) As String, _
     ByRef _orgtable As DataTable, _
     ByVal _joinStyle As String, _
     ByRef _joinTable As DataTable, _
     ByVal _keyField As String, _
     ByVal _rkeyField As String, _
     ByVal _cond As String, _
     ByVal _sort As String, _
     ByVal _rcond As String, _
     ByVal _rsort As String, _
     ByVal _WorkDataSet As System.Data.DataSet, _
     ByVal _new_table As String _
     ) As DataTable
        If _rkeyField = "" Then
            _rkeyField = _keyField
        End If
        Dim rowJoin As DataRow
        Dim dtv1 As DataView
        Dim ix, ix2, input_cnt, field_chk, r_count As Integer
        Dim pkey(0) As DataColumn
        Dim dtv0 As DataView    '列選択/ソート用

        ' DefaultView is used when there is no left condition or sort, so rows come in that view's
        ' own order.
        If Trim(_cond) <> "" Or Trim(_sort) <> "" Then
            dtv0 = New DataView( _
                _orgtable _
                , _cond _
                , _sort _
                , DataViewRowState.CurrentRows)
        Else
            dtv0 = _orgtable.DefaultView
        End If

        input_cnt = dtv0.Count

        Dim dt1 As DataTable
        ' Tables.Add throws on a duplicate name, so an earlier result is removed first; exiting
        ' right after Remove avoids continuing the changed enumeration.
        For Each dt1 In _WorkDataSet.Tables
            If dt1.TableName = _new_table Then
                _WorkDataSet.Tables.Remove(_new_table)
                Exit For
            End If
        Next
        Dim new_table As DataTable = _WorkDataSet.Tables.Add(_new_table)
        ' The output uses bare column names, so names in _fieldList must be unique, and each
        ' source table must belong to a DataSet that can find it by name.
        For ix = 0 To UBound(_fieldList)
            If _joinTable.TableName = _fieldList(ix, 0) Then
                new_table.Columns.Add(_fieldList(ix, 1), _joinTable.DataSet.Tables(_fieldList(ix, 0)).Columns(_fieldList(ix, 1)).DataType)
            Else
                new_table.Columns.Add(_fieldList(ix, 1), dtv0.Table.DataSet.Tables(_fieldList(ix, 0)).Columns(_fieldList(ix, 1)).DataType)
            End If
        Next

        ' Making the key the join table's primary key lets Rows.Find do the lookups. If the values
        ' are duplicate or null the assignment throws, and field_chk = 1 switches to a filtered
        ' DataView for each left row. The key stays set on _joinTable afterwards.
        pkey(0) = _joinTable.Columns(_rkeyField)
        field_chk = 0
        Try
            _joinTable.PrimaryKey = pkey
        Catch
            field_chk = 1
        End Try

        '結合テーブル側に絞込み条件がある場合はビューを作る
        If Trim(_rcond) <> "" Then
            ' Find cannot apply an extra condition, so a right-side condition forces the view
            ' path.
            field_chk = 1
        End If

        For ix = 0 To input_cnt - 1
            Dim columnChk As Integer = 0
            Dim r_ix As Integer = 0
            If field_chk = 0 Then
                rowJoin = _joinTable.Rows.Find(dtv0(ix)(_keyField))
            Else
                ' The key becomes a quoted literal with its quotes doubled, so O'Neil gives
                ' 'O''Neil'. "" & turns DBNull into an empty string.
                Dim r_cond As String = _rkeyField & " = '" & Replace("" & dtv0(ix)(_keyField), "'", "''") & "'"
                If Trim(_rcond) <> "" Then
                    r_cond = r_cond & " AND " & _rcond
                End If
                dtv1 = New DataView( _
                    _joinTable _
                    , r_cond _
                    , _rsort _
                    , DataViewRowState.CurrentRows)
                r_count = dtv1.Count
            End If
            ' And binds tighter than Or. In Find mode the body runs once per left row; in view
            ' mode it runs once per matching row, so three matches give three output rows and zero
            ' give none, even for OUTER.
            While r_ix = 0 And field_chk = 0 Or r_ix < r_count And field_chk = 1
                Dim newRow As DataRow
                newRow = new_table.NewRow
                For ix2 = 0 To UBound(_fieldList)
                    ' A field whose table name matches neither side is left DBNull.
                    If _fieldList(ix2, 0) = dtv0.Table.TableName Then
                        newRow(_fieldList(ix2, 1)) = dtv0(ix)(_fieldList(ix2, 1))
                    ElseIf _fieldList(ix2, 0) = _joinTable.TableName Then
                        If field_chk = 0 Then
                            If rowJoin Is Nothing Then
                                ' Any style other than "OUTER" (case-insensitive) drops an
                                ' unmatched row, while OUTER keeps it with the join-table columns
                                ' DBNull.
                                If UCase(_joinStyle) <> "OUTER" Then
                                    columnChk = 1
                                End If
                            Else
                                newRow(_fieldList(ix2, 1)) = rowJoin(_fieldList(ix2, 1))
                            End If
                        Else
                            newRow(_fieldList(ix2, 1)) = dtv1(r_ix)(_fieldList(ix2, 1))
                        End If
                    End If
                Next
                If columnChk = 0 Then
                    _WorkDataSet.Tables(_new_table).Rows.Add(newRow)
                End If
                r_ix = r_ix + 1
            End While
        Next
        JoinTable = _WorkDataSet.Tables(_new_table)
    End Function

    ''' <summary>
    ''' sender is used late-bound as a DataTable inside a DataSet, and the "_Delete" table is
    ''' created on first use with the same column names and types.
    ''' </summary>
    Public Sub JoinTableRowDeleting( _
      ByVal sender As Object, ByVal e As System.Data.DataRowChangeEventArgs _
   )
        Dim ix As Integer
        Dim new_table_name As String = sender.TableName & "_Delete"
        Dim _WorkDataSet As DataSet = sender.DataSet   '内容は DataSet
        Dim dt_delete_exist As Boolean = False
        Dim dt1 As DataTable
        For Each dt1 In _WorkDataSet.Tables
            If dt1.TableName = new_table_name Then
                dt_delete_exist = True
                Exit For
            End If
        Next
        Dim new_table As DataTable
        Dim new_row As DataRow
        If dt_delete_exist = False Then
            new_table = _WorkDataSet.Tables.Add(new_table_name)
            For ix = 0 To sender.Columns.Count - 1
                new_table.Columns.Add(sender.Columns(ix).ColumnName, sender.Columns(ix).DataType)
            Next
        End If
        ' Each deletion appends one copy, and copies build up until JoinTableWrite clears them.
        new_row = _WorkDataSet.Tables(new_table_name).NewRow()
        For ix = 0 To _WorkDataSet.Tables(new_table_name).Columns.Count - 1
            new_row(_WorkDataSet.Tables(new_table_name).Columns(ix).ColumnName) = e.Row(_WorkDataSet.Tables(new_table_name).Columns(ix).ColumnName)
        Next
        _WorkDataSet.Tables(new_table_name).Rows.Add(new_row)
    End Sub

    Public Sub JoinTableWrite( _
      ByRef _table As DataTable, _
      ByRef _orgtable As DataTable, _
      ByVal _keyField() As String _
   )
        Dim ix, ix2, ix3 As Integer
        Dim pkey(UBound(_keyField)) As DataColumn
        For ix = 0 To UBound(_keyField)
            pkey(ix) = _orgtable.Columns(_keyField(ix))
        Next
        ' Find then takes key values in _keyField order; the assignment throws if existing base
        ' rows repeat a key.
        _orgtable.PrimaryKey = pkey   'キー設定
        Dim pKeys(UBound(_keyField)) As Object
        Dim rowOrg As DataRow

        '結合テーブルにリストされた順に、ベーステーブルを操作。
        For ix = 0 To _table.Rows.Count - 1
            For ix2 = 0 To UBound(_keyField)
                pKeys(ix2) = _table.Rows(ix)(_keyField(ix2))
            Next

            '結合テーブルにあってテーブルにない行の場合追加
            rowOrg = _orgtable.Rows.Find(pKeys)
            ' For a joined row with no base row, a new row is added using only the columns whose
            ' names exist in the base table.
            If rowOrg Is Nothing Then
                Dim NewRow As DataRow
                NewRow = _orgtable.NewRow()
                For ix2 = 0 To _table.Columns.Count - 1
                    For ix3 = 0 To _orgtable.Columns.Count - 1
                        If _orgtable.Columns(ix3).ColumnName = _table.Columns(ix2).ColumnName Then
                            NewRow(ix3) = _table.Rows(ix)(ix2)
                        End If
                    Next
                Next
                _orgtable.Rows.Add(NewRow)
            Else
                ' For a joined row that has a base row, every column with the same name is
                ' overwritten, key columns included with their unchanged values.
                For ix2 = 0 To _table.Columns.Count - 1
                    For ix3 = 0 To _orgtable.Columns.Count - 1
                        If _orgtable.Columns(ix3).ColumnName = _table.Columns(ix2).ColumnName Then
                            rowOrg(ix3) = _table.Rows(ix)(ix2)
                            Exit For
                        End If
                    Next
                Next
            End If
        Next

        Dim dt As DataTable
        Dim dt_delete_exist As Boolean = False
        Dim delete_table_name As String
        delete_table_name = _table.TableName & "_Delete"

        '行削除が有った場合対応する行を削除し行削除テーブルをクリアー
        For Each dt In _table.DataSet.Tables
            If dt.TableName = delete_table_name Then
                dt_delete_exist = True
                Exit For
            End If
        Next
        ' Deletions are applied only after the add and update pass, using the same key order.
        If dt_delete_exist Then
            If _table.DataSet.Tables(delete_table_name).Rows.Count > 0 Then
                For ix = 0 To _table.DataSet.Tables(delete_table_name).Rows.Count - 1
                    For ix2 = 0 To UBound(_keyField)
                        pKeys(ix2) = _table.DataSet.Tables(delete_table_name).Rows(ix)(_keyField(ix2))
                    Next
                    rowOrg = _orgtable.Rows.Find(pKeys)
                    If Not rowOrg Is Nothing Then
                        ' Rows.Remove takes the row out at once, so the following WriteXml no
                        ' longer contains it; keys already absent are skipped.
                        _orgtable.Rows.Remove(rowOrg)
                    End If
                Next
                ' Clearing keeps the next save from repeating these removals.
                _table.DataSet.Tables(delete_table_name).Clear()
            End If
        End If

    End Sub
End Module
