Option Compare Text
Imports System.Data
Imports System.Data.SqlClient
Imports System.Text
Imports ZALRAVEX.Query
Imports System.Data.OleDb
Imports ZALRAVEX.DD
''' <summary>
''' Builds SQL Server WHERE text, DELETE, UPDATE and INSERT commands from a field-definition table
''' ("zdDDClassInfo") and a clsWhere condition table. Because of Option Compare Text, the = and
''' &lt;&gt; string comparisons in this class ignore case.
''' </summary>
Class clsMsSqlMake
    Inherits clsDBMake
    Sub New()
        ' Original-value parameters (key and timestamp checks in DELETE and UPDATE) get
        ' ParaOriginalPrefix, while current-value parameters (SET and VALUES) get ParaPrefix. So a
        ' key field ID yields both @ID and @Orinigal_ID, and the two never collide.
        ParaOriginalPrefix = "@Orinigal_"
        ParaPrefix = "@"
    End Sub
#Region "过程公共方法"
    ''' <summary>
    ''' Decides whether a where value is quoted as a literal. DateTime and SmallDateTime are counted
    ''' as strings here, so a date such as 2023/01/05 is emitted as '2023/01/05' rather than bare.
    ''' </summary>
    Protected Function IsDBStringType(ByVal p_DBtype As Integer) As Boolean
        Select Case p_DBtype
            Case SqlDbType.Char, SqlDbType.NChar, SqlDbType.DateTime, SqlDbType.NText, SqlDbType.NVarChar, SqlDbType.SmallDateTime, SqlDbType.Text, SqlDbType.VarChar
                Return True
            Case Else
                Return False
        End Select
    End Function
    ''' <summary>
    ''' Field types not otherwise known fall back to VarChar.
    ''' </summary>
    Protected Overrides Function GetDefaultDBType() As Integer
        Return SqlDbType.VarChar
    End Function
    ''' <summary>
    ''' Scans the field definitions in row order and returns the name of the first field whose
    ''' FieldType is Timestamp. If there is none, it returns an empty string, and callers treat that
    ''' as "no timestamp".
    ''' </summary>
    Protected Overrides Function GetTimeStampField(ByVal p_From As DD.clsDDClassInfoData) As String
        Dim l_NameOfTimestamp As String = ""
        With p_From.Tables("zdDDClassInfo")
            Dim i As Integer
            For i = 0 To .Rows.Count - 1
                If CInt(.Rows(i).Item("FieldType")) = SqlDbType.Timestamp Then
                    Return .Rows(i).Item("FieldName").ToString
                End If
            Next
        End With
        Return l_NameOfTimestamp
    End Function
    ''' <summary>
    ''' Gives the size passed to each SqlParameter, which callers convert with CInt. A blank or
    ''' non-numeric FieldLen becomes "0" instead of making that conversion fail; for example, "" and
    ''' "abc" both give "0".
    ''' </summary>
    Protected Function GetFieldLen(ByVal p_Type As SqlDbType, ByVal p_Len As String) As String
        Select Case p_Type
            Case System.Data.SqlDbType.Image
                Return "0" 'image类型长度不用指定，赋值0  否则转换参数时长度出错 如字符串类型长度的RanData转出是0 
            Case Else
                If IsNumeric(p_Len) Then
                    Return p_Len
                Else
                    Return "0"
                End If
        End Select
    End Function
#End Region
#Region "过程非公共方法"
    ''' <summary>
    ''' The link field name is returned unchanged, whatever the main field type.
    ''' </summary>
    Protected Overrides Function GetValueByFieldType(ByVal p_MainFieldType As Integer, ByVal p_LinkFieldName As String) As String
        Return p_LinkFieldName
    End Function
    ''' <summary>
    ''' Both arguments are ByRef and are rewritten in place. A value with no space is treated as a
    ''' bare date. Both the field and the value are then converted with style 111 (yyyy/mm/dd), so
    ''' the time of day is ignored. For example, 2023-01-05 matches any time on that day. A value
    ''' containing a space keeps a full date-time comparison and is only quoted.
    ''' </summary>
    Protected Sub FormatFieldAndValueByDatetimeValue(ByRef p_FieldName As String, ByRef p_Value As String)
        p_Value = p_Value.Trim
        If (p_Value.IndexOf(" ") < 0) Then
            p_FieldName = String.Format("convert(varchar,cast({0} as datetime),111)", p_FieldName)
            p_Value = String.Format("convert(varchar,cast({0} as datetime),111)", "'" & p_Value & "'")
        Else
            p_Value = "'" & p_Value & "'"
        End If
    End Sub
#End Region
#Region "SQL生成函数"
    ''' <summary>
    ''' Turns one raw condition value into SQL literal text for the given operator and type. Values
    ''' that IsNoFormatValue accepts bypass all processing and are returned through
    ''' GetNoFormatValue.
    ''' </summary>
    Protected Function GetWhereValue(ByVal p_Operator As SQLOperator, ByVal p_Type As SqlDbType, ByVal p_Value As String) As String
        If IsNoFormatValue(p_Value) Then
            Return GetNoFormatValue(p_Value)
        End If
        ' Semicolons and double dashes are removed from every formatted value before quoting. This
        ' means a value that legitimately contains them is altered.
        p_Value = p_Value.Replace(";", "")
        p_Value = p_Value.Replace("--", "")
        If IsDBStringType(p_Type) Then
            ' Single quotes are doubled so that O'Neil becomes 'O''Neil' inside the literal.
            p_Value = p_Value.Replace("'", "''")
            Select Case p_Operator
                Case SQLOperator.In, SQLOperator.NotIn
                    ' A comma list is split into quoted items, so a,b becomes ('a','b'). Spaces
                    ' are kept, so "a, b" gives ('a',' b').
                    p_Value = "('" & p_Value.Replace(",", "','") & "')"
                Case SQLOperator.Like '记录列表查询
                    p_Value = "'%" & p_Value & "%'"
                Case SQLOperator.LikeLeft
                    p_Value = "'" & p_Value & "%'"
                Case SQLOperator.LikeRight
                    p_Value = "'%" & p_Value & "'"
                Case Else
                    p_Value = "'" & p_Value & "'"
            End Select
        Else
            Select Case p_Operator
                Case SQLOperator.In, SQLOperator.NotIn
                    ' Each item is formatted on its own, so the list 1,x becomes (1,'x').
                    Dim l_Items As String() = p_Value.Split(","c)
                    Dim k As Integer
                    For k = 0 To l_Items.Length - 1
                        l_Items(k) = FormatNonStringValue(l_Items(k))
                    Next
                    p_Value = "(" & String.Join(",", l_Items) & ")"
                Case Else
                    p_Value = FormatNonStringValue(p_Value)
            End Select
        End If
        Return p_Value
    End Function

    ''' <summary>
    ''' Empty or whitespace values, and values that parse as invariant-culture numbers (such as 12,
    ''' -3.5 or 1e3), are returned unquoted. Anything else, such as a GUID, is quoted with its
    ''' single quotes doubled.
    ''' </summary>
    Private Function FormatNonStringValue(ByVal p_Value As String) As String
        Dim l_Number As Double
        If String.IsNullOrWhiteSpace(p_Value) OrElse Double.TryParse(p_Value, System.Globalization.NumberStyles.Float, System.Globalization.CultureInfo.InvariantCulture, l_Number) Then
            Return p_Value
        End If
        Return "'" & p_Value.Replace("'", "''") & "'"
    End Function

    ''' <summary>
    ''' Walks the condition rows in SortNo order and appends each one to a single string with a
    ''' leading space. Logic and bracket rows add only their operator. Field rows add "table.field
    ''' operator value". A Nothing condition gives an empty string.
    ''' </summary>
    Protected Overrides Function GetWhere(ByVal p_Where As ZALRAVEX.Query.clsWhere) As String
        If p_Where Is Nothing Then Return ""
        Dim l_ResultsSql As New System.Text.StringBuilder
        Dim l_DataView As New Data.DataView(p_Where.Tables("tblWhere"))
        l_DataView.Sort = "SortNo"
        Dim l_FieldName As String
        Dim l_FieldType As SqlDbType
        Dim l_Opera As String
        Dim l_Operator As SQLOperator
        Dim l_TableName As String
        Dim i As Integer
        For i = 0 To l_DataView.Count - 1
            l_Operator = CInt(l_DataView(i).Item("Opera"))
            l_Opera = GetOperator(l_Operator)
            Select Case l_Operator
                Case SQLOperator.And, SQLOperator.Or, SQLOperator.Not, SQLOperator.BracketLeft, SQLOperator.BracketRight
                    ' An And or Or in the first row is dropped, so the result never starts with a
                    ' dangling connective. A leading Not or bracket is still written.
                    If i = 0 And (l_Operator = SQLOperator.And Or l_Operator = SQLOperator.Or) Then
                    Else
                        l_ResultsSql.Append(" " & l_Opera)
                    End If
                Case Else
                    l_TableName = l_DataView(i).Item("TableName").ToString
                    If l_TableName <> "" Then
                        l_TableName += "."
                    End If
                    ' When IsIncludeAs reports true for the field name, the table prefix is
                    ' cleared and the field text is used as it stands.
                    If IsIncludeAs(l_DataView(i).Item("FieldName").ToString) Then
                        l_TableName = ""
                    End If
                    l_FieldName = GetFieldNameForWhere(l_DataView(i).Item("FieldName").ToString) '添加where条件时字段Desc
                    l_FieldType = CInt(l_DataView(i).Item("FieldType"))
                    Dim l_ValueA As String = l_DataView(i).Item("Value1").ToString
                    Dim l_ValueB As String = l_DataView(i).Item("Value2").ToString
                    ' The marker [_Null] (matched without regard to case) produces IS NULL, or IS
                    ' NOT NULL under NotEqual. The row then skips value formatting, and any other
                    ' operator on this row is ignored.
                    If l_ValueA = "[_Null]" Then
                        l_ResultsSql.Append(" " & l_TableName & l_FieldName & If(l_Operator = SQLOperator.NotEqual, " IS NOT NULL ", " IS NULL "))
                        Continue For
                    End If
                    l_ValueA = Me.GetWhereValue(l_Operator, l_FieldType, l_ValueA)
                    ' Value2 is formatted for every row, but only Between uses it. For example,
                    ' Between with 1 and 5 on an int field gives (T.F BETWEEN 1 And 5), assuming
                    ' that GetOperator returns BETWEEN.
                    l_ValueB = Me.GetWhereValue(l_Operator, l_FieldType, l_ValueB)

                    Select Case l_Operator
                        Case SQLOperator.Between
                            l_ResultsSql.Append(" (" & l_TableName & l_FieldName & " " & l_Opera & " " & l_ValueA & " And " & l_ValueB & ")")
                        Case SQLOperator.UnderEqual, SQLOperator.OverEqual, SQLOperator.NotEqual, SQLOperator.Equal, SQLOperator.Over, SQLOperator.Under
                            ' Only SqlDbType.DateTime takes this branch. It uses the raw Value1
                            ' with quotes doubled, not l_ValueA, because
                            ' FormatFieldAndValueByDatetimeValue adds its own quotes and
                            ' conversion. SmallDateTime fields go through the plain branch below.
                            If l_FieldType = SqlDbType.DateTime Then
                                Dim l_field As String = l_TableName & l_FieldName
                                Dim l_value As String = l_DataView(i).Item("Value1").ToString.Replace("'", "''")
                                Me.FormatFieldAndValueByDatetimeValue(l_field, l_value)

                                l_ResultsSql.Append(" " & l_field & " " & l_Opera & " " & l_value)
                            Else
                                l_ResultsSql.Append(" " & l_TableName & l_FieldName & " " & l_Opera & " " & l_ValueA)
                            End If
                        Case Else
                            l_ResultsSql.Append(" " & l_TableName & l_FieldName & " " & l_Opera & " " & l_ValueA)
                    End Select
            End Select
        Next
        Return l_ResultsSql.ToString
    End Function

#End Region
#Region "生成DT实体数据库语句公共函数"
    ''生成删除语句,需要加上实体标识和时间戳信息
    Public Function FunMakeDeleteCommand(ByVal p_FromData As ZALRAVEX.DD.clsDDClassInfoData, Optional ByVal p_UseTimeStamp As Boolean = False) As SqlClient.SqlCommand
        Dim l_Sql As String = ""
        Dim l_FieldName As String
        Dim l_FieldLen As String
        Dim l_FieldType As SqlDbType
        Dim l_FieldTypeInt As Integer
        Dim l_OriginalFieldName As String
        Dim l_Where As New System.Text.StringBuilder
        Dim NameOfTimestamp As String
        l_FieldName = ""
        l_OriginalFieldName = ""
        Dim l_Command As New SqlClient.SqlCommand
        ' Only primary-key fields, taken in SortNo order, form the WHERE clause. With keys ID and
        ' Code, the result is "Delete T Where ID=@Orinigal_ID AND Code=@Orinigal_Code".
        Dim l_DataView As New DataView(p_FromData.Tables("zdDDClassInfo"))
        l_DataView.RowFilter = "IsPrimary=" & YesNo.Yes
        l_DataView.Sort = "SortNo"
        Dim i As Integer
        For i = 0 To l_DataView.Count - 1
            l_FieldName = l_DataView(i).Item("FieldName").ToString
            l_OriginalFieldName = ParaOriginalPrefix & l_FieldName
            l_FieldTypeInt = CInt(l_DataView(i).Item("FieldType"))
            l_FieldLen = l_DataView(i).Item("FieldLen").ToString
            l_FieldType = CType(l_FieldTypeInt, SqlDbType)
            l_FieldLen = GetFieldLen(l_FieldType, l_FieldLen)
            l_Command.Parameters.Add(New SqlParameter(l_OriginalFieldName, l_FieldType, CInt(l_FieldLen), ParameterDirection.Input, False, CType(0, Byte), CType(0, Byte), l_FieldName, DataRowVersion.Original, Nothing))
            If i = 0 Then
                l_Where.Append(" Where " & l_FieldName & "=" & l_OriginalFieldName)
            Else
                l_Where.Append(" AND " & l_FieldName & "=" & l_OriginalFieldName)
            End If
        Next
        ' The timestamp check is added only when a timestamp field exists and at least one key has
        ' been found, so it never creates a WHERE clause by itself.
        If p_UseTimeStamp Then
            NameOfTimestamp = Me.GetTimeStampField(p_FromData)
            If NameOfTimestamp <> "" AndAlso l_Where.Length > 0 Then
                l_Command.Parameters.Add(New SqlParameter(ParaOriginalPrefix & NameOfTimestamp, SqlDbType.Timestamp, 50, ParameterDirection.Input, False, CType(0, Byte), CType(0, Byte), NameOfTimestamp, DataRowVersion.Original, Nothing))
                l_Where.Append(" AND " & NameOfTimestamp & "=" & ParaOriginalPrefix & NameOfTimestamp)
            End If
        End If
        ' Without any key field, a DELETE would hit the whole table, so an exception is thrown
        ' instead.
        If l_Where.Length = 0 Then
            Throw New Exception("删除数据出错：" & p_FromData.QueryTableName & "没有主关键字，无法进行实体删除操作")
        End If
        l_Sql = "Delete " & p_FromData.QueryTableName & l_Where.ToString
        l_Command.CommandText = l_Sql
        Return l_Command
    End Function
    ''生成更新语句,需要加上实体标识和时间戳信息
    Public Function FunMakeUpdateCommand(ByVal p_Data As DataSet, ByVal p_FromData As ZALRAVEX.DD.clsDDClassInfoData, Optional ByVal p_UseTimeStamp As Boolean = False) As SqlClient.SqlCommand
        Dim l_Sql As String = ""
        Dim l_FieldName As String
        Dim bExistField As Boolean
        Dim l_FieldLen As String
        Dim l_FieldType As SqlDbType
        Dim l_FieldTypeInt As Integer
        Dim l_ValueName As String
        Dim l_Where As New System.Text.StringBuilder
        Dim l_FieldsValue As New System.Text.StringBuilder
        Dim l_OriginalFieldName As String
        Dim NameOfTimestamp As String
        l_FieldName = ""
        l_ValueName = ""

        Dim l_Command As New SqlClient.SqlCommand
        Dim l_DataView As New DataView(p_FromData.Tables("zdDDClassInfo"))
        ' Linked fields (non-empty LinkTableName), identity columns, the timestamp field and the
        ' creation-date field are never updated. If there is no timestamp field, the filter
        ' becomes FieldName<>'' and excludes nothing extra.
        l_DataView.RowFilter = "LinkTableName='' AND IsIdentity=" & YesNo.No & " AND FieldName<>'" & Me.GetTimeStampField(p_FromData) & "' AND FieldName<>'" & clsDBMake.CreateDTFieldName & "'"
        l_DataView.Sort = "SortNo"
        Dim i As Integer
        Dim j As Integer
        For i = 0 To l_DataView.Count - 1
            l_FieldName = l_DataView(i).Item("FieldName").ToString
            bExistField = False
            ' The column lookup uses the VB = operator, so under Option Compare Text a column
            ' named userid matches the field UserID.
            For j = 0 To p_Data.Tables(p_FromData.QueryTableName).Columns.Count - 1
                If p_Data.Tables(p_FromData.QueryTableName).Columns(j).ColumnName = l_FieldName Then
                    bExistField = True
                    Exit For
                End If
            Next
            If bExistField Then
                l_ValueName = ParaPrefix & l_FieldName
                l_FieldTypeInt = CInt(l_DataView(i).Item("FieldType"))
                l_FieldType = CType(l_FieldTypeInt, SqlDbType)
                l_FieldLen = l_DataView(i).Item("FieldLen").ToString
                l_FieldLen = GetFieldLen(l_FieldType, l_FieldLen)
                ' This overload binds the parameter to the Current version of the source column,
                ' so the SET list uses the edited values.
                l_Command.Parameters.Add(New SqlParameter(l_ValueName, l_FieldType, CInt(l_FieldLen), l_FieldName))
                If l_FieldsValue.Length = 0 Then
                    l_FieldsValue.Append(l_FieldName & "=" & l_ValueName)
                Else
                    l_FieldsValue.Append(", " & l_FieldName & "=" & l_ValueName)
                End If
            End If
        Next
        ' A fresh view is needed because RowFilter now selects key fields, which may also appear
        ' in the SET list above. In that case they get both @Field (new value) and @Orinigal_Field
        ' (old value).
        l_DataView = New DataView(p_FromData.Tables("zdDDClassInfo"))
        l_DataView.RowFilter = "IsPrimary=" & YesNo.Yes
        l_DataView.Sort = "SortNo"
        For i = 0 To l_DataView.Count - 1
            l_FieldName = l_DataView(i).Item("FieldName").ToString
            l_OriginalFieldName = ParaOriginalPrefix & l_FieldName
            l_FieldTypeInt = CInt(l_DataView(i).Item("FieldType"))
            l_FieldLen = l_DataView(i).Item("FieldLen").ToString
            l_FieldType = CType(l_FieldTypeInt, SqlDbType)
            l_FieldLen = GetFieldLen(l_FieldType, l_FieldLen)
            l_Command.Parameters.Add(New SqlParameter(l_OriginalFieldName, l_FieldType, CInt(l_FieldLen), ParameterDirection.Input, False, CType(0, Byte), CType(0, Byte), l_FieldName, DataRowVersion.Original, Nothing))
            If i = 0 Then
                l_Where.Append(" Where " & l_FieldName & "=" & l_OriginalFieldName)
            Else
                l_Where.Append(" AND " & l_FieldName & "=" & l_OriginalFieldName)
            End If
        Next
        If p_UseTimeStamp Then
            NameOfTimestamp = Me.GetTimeStampField(p_FromData)
            If NameOfTimestamp <> "" AndAlso l_Where.Length > 0 Then
                l_Command.Parameters.Add(New SqlParameter(ParaOriginalPrefix & NameOfTimestamp, SqlDbType.Timestamp, 50, ParameterDirection.Input, False, CType(0, Byte), CType(0, Byte), NameOfTimestamp, DataRowVersion.Original, Nothing))
                l_Where.Append(" AND " & NameOfTimestamp & "=" & ParaOriginalPrefix & NameOfTimestamp)
            End If
        End If
        ' The key check happens only after the SET list is built, so a table without keys still
        ' throws here, as in the DELETE command.
        If l_Where.Length = 0 Then
            Throw New Exception("更新数据出错：" & p_FromData.QueryTableName & "没有主关键字，无法进行实体更新操作")
        End If
        l_Sql = "Update " & p_FromData.QueryTableName & " Set " & l_FieldsValue.ToString & " " & l_Where.ToString
        l_Command.CommandText = l_Sql
        Return l_Command
    End Function
    ''生成插入语句,需要加上实体标识信息
    Public Function FunMakeInsertCommand(ByVal p_Data As DataSet, ByVal p_FromData As ZALRAVEX.DD.clsDDClassInfoData) As SqlClient.SqlCommand
        Dim l_Sql As String = ""
        Dim l_FieldName As String = ""
        Dim bExistField As Boolean
        Dim l_FieldLen As String
        Dim l_FieldType As SqlDbType
        Dim l_FieldTypeInt As String
        Dim l_ValueName As String = ""
        Dim l_FieldsName As New StringBuilder
        Dim l_FieldsValue As New StringBuilder
        Dim l_Command As New SqlClient.SqlCommand
        Dim l_DataView As New DataView(p_FromData.Tables("zdDDClassInfo"))
        ' Unlike UPDATE, the update-date field is also left out. Identity and timestamp columns
        ' are excluded because SQL Server generates their values.
        l_DataView.RowFilter = "LinkTableName='' AND IsIdentity=" & YesNo.No & " AND FieldName<>'" & Me.GetTimeStampField(p_FromData) & "' AND FieldName<>'" & clsDBMake.UpdateDTFieldName & "' AND FieldName<>'" & clsDBMake.CreateDTFieldName & "'"
        l_DataView.Sort = "SortNo"
        Dim i As Integer
        Dim j As Integer
        For i = 0 To l_DataView.Count - 1
            l_FieldName = l_DataView(i).Item("FieldName").ToString
            bExistField = False
            For j = 0 To p_Data.Tables(p_FromData.QueryTableName).Columns.Count - 1
                If p_Data.Tables(p_FromData.QueryTableName).Columns(j).ColumnName = l_FieldName Then
                    bExistField = True
                    Exit For
                End If
            Next
            If bExistField Then
                l_ValueName = ParaPrefix & l_FieldName

                l_FieldTypeInt = l_DataView(i).Item("FieldType").ToString
                l_FieldType = CType(CInt(l_FieldTypeInt), SqlDbType)
                l_FieldLen = l_DataView(i).Item("FieldLen").ToString
                l_FieldLen = GetFieldLen(l_FieldType, l_FieldLen)
                l_Command.Parameters.Add(New SqlParameter(l_ValueName, l_FieldType, CInt(l_FieldLen), l_FieldName))

                ' The name and value lists grow together, so column order and parameter order
                ' always match, following SortNo.
                If l_FieldsName.Length = 0 Then
                    l_FieldsName.Append(l_FieldName)
                    l_FieldsValue.Append(l_ValueName)
                Else
                    l_FieldsName.Append(", " & l_FieldName)
                    l_FieldsValue.Append(", " & l_ValueName)
                End If
            End If
        Next
        ' When no fields qualify, the lists stay empty and the text becomes "Insert Into  T()
        ' Values()".
        l_Sql = "Insert Into  " & p_FromData.QueryTableName & "(" & l_FieldsName.ToString & ") Values(" & l_FieldsValue.ToString & ")"
        l_Command.CommandText = l_Sql
        Return l_Command
    End Function
#End Region

End Class
