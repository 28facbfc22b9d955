' Builds empty, typed DataTables and a clsData container from data-dictionary rows in the
' zdDDClassInfo table. MakeDataSet groups a class's dictionary rows by table name and calls
' MakeTable once per group. It passes along the dictionary it loaded, so the default DAL is
' queried at most once per MakeDataSet call.
Option Compare Text
Imports ZALRAVEX.DD
Imports System.Data

Public Class clsMake
    Public Shared Function MakeTable(ByVal p_ClassName As String, ByVal p_TableName As String, _
                                    Optional ByVal p_DDClassInfo As clsDDClassInfoData = Nothing) As DataTable
        Dim v_Table As New DataTable
        Dim v_Column As DataColumn
        Dim v_DDClassInfo As clsDDClassInfoData
        Dim v_DefRV As DataView
        Dim v_VBType As String
        Dim i As Integer

        v_DDClassInfo = p_DDClassInfo
        ' When no dictionary is passed in, it is loaded through the DAL for Factory's current
        ' Database setting.
        If v_DDClassInfo Is Nothing Then
            v_DDClassInfo = Factory.GetDAL.LoadDDClassInfoData
        End If

        If p_TableName <> "" Then
            v_Table.TableName = p_TableName
        End If

        v_DefRV = New DataView(v_DDClassInfo.Tables("zdDDClassInfo"))
        ' Only rows matching both the class and the table name become columns. An empty
        ' p_TableName leaves the table unnamed and matches rows whose TableName is empty.
        v_DefRV.RowFilter = "ClassName='" & p_ClassName & "' and TableName='" & p_TableName & "'"
        With v_DefRV
            For i = 0 To .Count - 1 Step 1
                v_Column = New DataColumn
                v_Column.ColumnName = .Item(i).Item("FieldName").ToString
                v_VBType = .Item(i).Item("VBType").ToString
                ' Matching compares full type names and is case-insensitive under Option Compare
                ' Text. For example, "System.Int16" becomes an Int32 column and "System.Double"
                ' becomes a Decimal column; unknown or blank types become String.
                Select Case v_VBType
                    Case GetType(Long).ToString
                        v_Column.DataType = GetType(Long)
                    Case GetType(Short).ToString, GetType(Integer).ToString
                        v_Column.DataType = GetType(Integer)
                    Case GetType(Decimal).ToString, GetType(Double).ToString
                        v_Column.DataType = GetType(Decimal)
                    Case GetType(Date).ToString
                        v_Column.DataType = GetType(Date)
                    Case Else
                        v_Column.DataType = GetType(String)
                End Select
                ' A repeated FieldName makes Columns.Add throw on the duplicate column name.
                v_Table.Columns.Add(v_Column)
            Next i
        End With

        Return v_Table
    End Function

    Public Shared Function MakeDataSet(ByVal p_ClassName As String, _
                                       Optional ByVal p_DDClassInfo As clsDDClassInfoData = Nothing) As clsData
        Dim v_Data As New clsData
        Dim v_DDClassInfo As clsDDClassInfoData
        Dim v_TableName As String
        Dim v_DefRV As DataView
        Dim i As Integer

        Try
            v_DDClassInfo = p_DDClassInfo
            If v_DDClassInfo Is Nothing Then
                v_DDClassInfo = Factory.GetDAL.LoadDDClassInfoData
            End If
            v_DefRV = New DataView(v_DDClassInfo.Tables("zdDDClassInfo"))
            v_DefRV.RowFilter = "ClassName='" & p_ClassName & "'"
            ' Sorting places each table's rows next to each other, which the change test below
            ' relies on. Unsorted rows A, B, A would add A twice, and Tables.Add would throw on
            ' the duplicate name.
            v_DefRV.Sort = "TableName"
            v_Data.ClassName = p_ClassName

            ' Starting from "" means rows with an empty TableName never open a table. Rows A, A, B
            ' produce exactly two tables, A then B, each built by its own MakeTable call.
            v_TableName = ""
            With v_DefRV
                For i = 0 To .Count - 1 Step 1
                    If v_TableName <> .Item(i).Item("TableName").ToString Then
                        v_TableName = .Item(i).Item("TableName").ToString
                        v_Data.Tables.Add(MakeTable(p_ClassName, v_TableName, v_DDClassInfo))
                    End If
                Next i
            End With

        Catch e As Exception
            Throw e
        End Try

        Return v_Data
    End Function

End Class
