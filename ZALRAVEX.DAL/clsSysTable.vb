' Provides data-dictionary helpers: it recognises system tables by their "zd" name prefix and
' builds dictionary rows straight from the columns of a DataTable held in a clsData. The generated
' field types depend on the shared Factory.Database setting at call time. So the same table can
' yield SQL Server, Oracle or OLE DB type codes.
Option Compare Text
Imports ZALRAVEX.DD

Friend Class clsSysTable

    Public Shared Function IsSysTable(ByVal p_TableName As String) As Boolean
        ' The comparison is case-insensitive under Option Compare Text, so "zdDDClassInfo" and
        ' "ZDLog" both count as system tables and "Orders" does not. The name needs at least two
        ' characters, or Substring throws.
        If p_TableName.Substring(0, 2) = "zd" Then
            Return True
        Else
            Return False
        End If
    End Function

    ''' <summary>
    ''' p_TableName must name a table in p_Data. For example, under MSSQL, columns ID (Int32,
    ''' primary key) and Name (String) give two rows: ID with FieldType SqlDbType.Int, IsPrimary 1
    ''' and SortNo "1", then Name with VarChar, 0 and "2".
    ''' </summary>
    Public Shared Function GetClassInfoDataByTableName(ByVal p_Data As clsData, ByVal p_TableName As String) As clsDDClassInfoData
        Dim v_DDClassInfoData As New clsDDClassInfoData(True)
        Dim v_DT As DataTable
        Dim v_Table As DataTable
        Dim v_DtRow As DataRow
        Dim i As Integer

        v_DT = v_DDClassInfoData.Tables("zdDDClassInfo")
        v_Table = p_Data.Tables(p_TableName)

        With v_Table
            For i = 0 To .Columns.Count - 1 Step 1
                v_DtRow = v_DT.NewRow
                v_DtRow.Item("ClassName") = p_Data.ClassName
                v_DtRow.Item("TableName") = p_TableName
                ' Every field gets the same length of 1000, because no column length is read from
                ' the DataTable.
                v_DtRow.Item("FieldLen") = 1000
                v_DtRow.Item("FieldName") = .Columns(i).ColumnName
                v_DtRow.Item("FieldType") = GetDBTypeEnum(.Columns(i).DataType.ToString)
                v_DtRow.Item("IsPrimary") = GetPrimary(.PrimaryKey, .Columns(i).ColumnName)
                ' SortNo follows the DataTable's column order and is one-based.
                v_DtRow.Item("SortNo") = (i + 1).ToString
                v_DT.Rows.Add(v_DtRow)
            Next i
        End With
        v_DDClassInfoData.QueryTableName = p_TableName
        Return v_DDClassInfoData
    End Function

    ''' <summary>
    ''' Returns the provider's enum value as an Integer, comparing type names case-insensitively. A
    ''' type not listed, such as System.Int64, gets the provider's VarChar code. If Factory.Database
    ''' matches no case, no Return runs and the result is the Integer default of 0.
    ''' </summary>
    Private Shared Function GetDBTypeEnum(ByVal p_VBType As String) As Integer
        Select Case Factory.Database
            Case Database.MSSQL, Database.MSSQL2005
                Select Case p_VBType
                    Case GetType(Short).ToString, GetType(Integer).ToString
                        Return SqlDbType.Int
                    Case GetType(Decimal).ToString, GetType(Double).ToString
                        Return SqlDbType.Decimal
                    Case GetType(Date).ToString
                        Return SqlDbType.DateTime
                    Case Else
                        Return SqlDbType.VarChar
                End Select
            Case Database.ORACLE
                Select Case p_VBType
                    Case GetType(Short).ToString, GetType(Integer).ToString
                        Return OracleClient.OracleType.Number
                    ' Oracle maps both Decimal and Double to OracleType.Double, while the Access
                    ' branch keeps them apart.
                    Case GetType(Decimal).ToString, GetType(Double).ToString
                        Return OracleClient.OracleType.Double
                    Case GetType(Date).ToString
                        Return OracleClient.OracleType.DateTime
                    Case Else
                        Return OracleClient.OracleType.VarChar
                End Select
            Case Database.ACCESS
                Select Case p_VBType
                    Case GetType(Short).ToString, GetType(Integer).ToString
                        Return OleDb.OleDbType.Integer
                    Case GetType(Decimal).ToString
                        Return OleDb.OleDbType.Decimal
                    Case GetType(Double).ToString
                        Return OleDb.OleDbType.Double
                    Case GetType(Date).ToString
                        Return OleDb.OleDbType.Date
                    Case Else
                        Return OleDb.OleDbType.VarChar
                End Select
        End Select
    End Function

    ''' <summary>
    ''' Returns 1 when p_FieldName is among the key columns and 0 otherwise, including when the
    ''' array is Nothing or empty. Names are compared case-insensitively under Option Compare Text.
    ''' </summary>
    Private Shared Function GetPrimary(ByVal p_PrimaryArr() As DataColumn, ByVal p_FieldName As String) As Integer
        Dim i As Integer

        If Not p_PrimaryArr Is Nothing Then
            With p_PrimaryArr
                For i = 0 To .Length - 1 Step 1
                    If p_PrimaryArr(i).ColumnName = p_FieldName Then
                        Return 1
                    End If
                Next i
            End With
        End If

        Return 0
    End Function

End Class
