Option Compare Text
Imports Microsoft.VisualBasic
Imports System.Text
Imports ZALRAVEX.Query
Imports ZALRAVEX.DD
Imports System.Data.OracleClient
Imports System.Resources

''' <summary>
''' Turns the field rows of a clsDDClassInfoData (table "zdDDClassInfo") into Oracle SQL. GetWhere
''' builds a condition string from clsWhere rows. The FunMake functions build stored-procedure
''' OracleCommands named TABLE_PACKAGE.TABLE_ACT, with parameters bound to DataRow columns.
''' </summary>
Friend Class clsOracleMake
    Inherits clsDBMake
    ''' <summary>
    ''' This is the name of the Number parameter that update and delete commands add when timestamp
    ''' checking is requested. It is always given the value 1 there.
    ''' </summary>
    Private Const PARA_USE_STAMPTIME = "p_Use_TimeStamp"
    ''' <summary>
    ''' Value parameters are named ParaPrefix plus the field name, and key parameters are named
    ''' ParaOriginalPrefix plus the field name. For a field ID these are "pID" and "p_Orinigal_ID".
    ''' </summary>
    Public Sub New()
        ParaOriginalPrefix = "p_Orinigal_"
        ParaPrefix = "p"
    End Sub


#Region "数背库函数"
    Protected Overrides Function GetDefaultDBType() As Integer
        Return OracleType.VarChar
    End Function


    '是否数据字符串类型
    Protected Function IsDBStringType(ByVal p_DBtype As Integer) As Boolean
        ' Char, NChar, VarChar, NVarChar, Clob, NClob and LongVarChar count as strings.
        ' GetWhereValue quotes and escapes values only for these types; every other type goes
        ' through FormatNonStringWhereItem.
        Select Case p_DBtype
            Case OracleClient.OracleType.Char, OracleClient.OracleType.NChar, _
            OracleClient.OracleType.VarChar, OracleClient.OracleType.NVarChar, _
            OracleClient.OracleType.Clob, OracleClient.OracleType.NClob, OracleClient.OracleType.LongVarChar
                Return True
            Case Else
                Return False
        End Select

    End Function
#End Region

#Region "库包函数"
    ''' <summary>
    ''' For example, "orders" becomes "ORDERS_PACKAGE".
    ''' </summary>
    Public Function GetPackageName(ByVal p_TableName As String) As String
        Return p_TableName.ToUpper & "_PACKAGE"
    End Function
    ''' <summary>
    ''' For example, "orders" with Update gives "ORDERS_UPDATE". The FunMake functions join it to
    ''' the package name, giving "ORDERS_PACKAGE.ORDERS_UPDATE" as the CommandText.
    ''' </summary>
    Public Function GetPackageProcName(ByVal p_TableName As String, ByVal p_Act As TableAct) As String
        Select Case p_Act
            Case TableAct.Insert
                Return p_TableName.ToUpper & "_INSERT"
            Case TableAct.Update
                Return p_TableName.ToUpper & "_UPDATE"
            Case TableAct.Delete
                Return p_TableName.ToUpper & "_DELETE"
            Case Else
                Return p_TableName.ToUpper
        End Select
    End Function
#End Region

#Region "数据功能函数"
    ''' <summary>
    ''' Scans the field rows in table order and returns the name of the first field whose FieldType
    ''' equals OracleType.Timestamp, or "" when none does. An empty result makes update and delete
    ''' skip the timestamp parameters. It also turns the "FieldName&lt;&gt;''" clause in the insert
    ''' and update filters into one that excludes no named field.
    ''' </summary>
    Protected Overrides Function GetTimeStampField(ByVal p_From As ZALRAVEX.DD.clsDDClassInfoData) As String
        Dim l_Ret As String = ""
        Dim l_Table As DataTable = p_From.Tables("zdDDClassInfo")
        Dim l_Row As Integer
        For l_Row = 0 To l_Table.Rows.Count - 1
            If CType(l_Table.Rows(l_Row)("FieldType"), Integer) = OracleClient.OracleType.Timestamp Then
                Return l_Table.Rows(l_Row)("FieldName").ToString
            End If
        Next l_Row
        l_Table = Nothing
        Return l_Ret
    End Function
    ''' <summary>
    ''' Non-numeric lengths, including an empty FieldLen, become "0". This lets callers convert the
    ''' result with CType(..., Integer) without failing: "" gives "0", and "50" gives "50".
    ''' </summary>
    Protected Function GetFieldLen(ByVal p_Type As OracleClient.OracleType, ByVal p_Len As String) As String
        If IsNumeric(p_Len) Then
            Return p_Len
        Else
            Return "0"
        End If
    End Function

    ''' <summary>
    ''' For Oracle the linked field name is returned as is, whatever the main field type.
    ''' </summary>
    Protected Overrides Function GetValueByFieldType(ByVal p_MainFieldType As Integer, ByVal p_LinkFieldName As String) As String
        Return p_LinkFieldName
    End Function
    ''' <summary>
    ''' A value with no space is treated as a day only. The field is wrapped in
    ''' to_Char(field,'yyyy-MM-dd') and the value is rewritten in the same text layout, so the
    ''' comparison ignores the time part. CType to Date throws if the text is not a date. A value
    ''' containing a space goes to To_Date and must follow the 'yyyy-MM-dd hh24:mi:ss' layout.
    ''' </summary>
    Protected Sub FormatFieldAndValueByDatetimeValue(ByRef p_FieldName As String, ByRef p_Value As String)
        p_Value = p_Value.Trim
        If p_Value.IndexOf(" ") < 0 Then

            p_FieldName = String.Format("to_Char({0},'yyyy-MM-dd')", p_FieldName)
            p_Value = "'" & Format(CType(p_Value, Date), "yyyy-MM-dd") & "'"

        Else
            p_Value = "To_Date('" & p_Value.Replace("'", "''") & "','yyyy-MM-dd hh24:mi:ss')"
        End If
    End Sub
    ''' <summary>
    ''' Values recognised by IsNoFormatValue are passed through GetNoFormatValue untouched. Any
    ''' other value first loses every ";" and "--". For string types, quotes are then doubled and
    ''' the value wrapped by operator. In with "a,b" gives ('a','b'), Like with "ab" gives '%ab%',
    ''' LikeLeft gives 'ab%' and LikeRight gives '%ab'.
    ''' </summary>
    Protected Function GetWhereValue(ByVal p_Operator As SQLOperator, ByVal p_Type As OracleClient.OracleType, ByVal p_Value As String) As String
        If IsNoFormatValue(p_Value) Then Return GetNoFormatValue(p_Value)
        p_Value = p_Value.Replace(";", "")
        p_Value = p_Value.Replace("--", "")

        If IsDBStringType(p_Type) Then
            p_Value = p_Value.Replace("'", "''")
            Select Case p_Operator
                Case SQLOperator.In, SQLOperator.NotIn
                    p_Value = "('" & p_Value.Replace(",", "','") & "')"
                Case SQLOperator.Like
                    p_Value = "'%" & p_Value & "%'"
                Case SQLOperator.LikeLeft
                    p_Value = "'" & p_Value & "%'"
                Case SQLOperator.LikeRight
                    p_Value = "'%" & p_Value & "'"
                Case Else
                    p_Value = "'" & p_Value & "'"
            End Select
        Else
            ' Each comma-separated item is formatted on its own. "1, 2,x" splits into "1", " 2"
            ' and "x", which become 1, 2 and 'x', giving "(1,2,'x')".
            Select Case p_Operator
                Case SQLOperator.In, SQLOperator.NotIn
                    Dim l_Items() As String = p_Value.Split(","c)
                    Dim l_Pos As Integer
                    For l_Pos = 0 To l_Items.Length - 1
                        l_Items(l_Pos) = FormatNonStringWhereItem(l_Items(l_Pos))
                    Next
                    p_Value = "(" & String.Join(",", l_Items) & ")"
                Case Else
                    p_Value = FormatNonStringWhereItem(p_Value)
            End Select
        End If
        Return p_Value
    End Function
    ''' <summary>
    ''' A blank item is returned unchanged. Parsing uses the invariant culture with Float style,
    ''' which allows surrounding spaces and an exponent but no thousands separator. So " 1.5"
    ''' becomes 1.5, while "1,5" is emitted quoted as '1,5'.
    ''' </summary>
    Private Function FormatNonStringWhereItem(ByVal p_Item As String) As String
        If p_Item.Trim = "" Then Return p_Item
        Dim l_Number As Decimal
        If Decimal.TryParse(p_Item, System.Globalization.NumberStyles.Float, System.Globalization.CultureInfo.InvariantCulture, l_Number) Then
            Return p_Item.Trim
        End If
        Return "'" & p_Item.Replace("'", "''") & "'"
    End Function
    ''' <summary>
    ''' Rows of tblWhere are read in SortNo order. Each row is either a connector (And, Or, Not, a
    ''' bracket), emitted as its operator text, or a condition on one field. Nothing returns "". The
    ''' result begins with a space and carries no WHERE keyword.
    ''' </summary>
    Protected Overrides Function GetWhere(ByVal p_Where As clsWhere) As String
        If p_Where Is Nothing Then Return ""
        Dim l_sql As New StringBuilder
        Dim l_Data As New DataView(p_Where.Tables("tblWhere"))
        l_Data.Sort = "SortNo"
        Dim l_Index As Integer
        Dim l_Opera As SQLOperator
        For l_Index = 0 To l_Data.Count - 1
            '取得操作符
            l_Opera = CType(l_Data(l_Index)("Opera"), SQLOperator)
            Dim l_sqlOpera As String = GetOperator(l_Opera)


            Select Case l_Opera
                Case SQLOperator.And, SQLOperator.Or, SQLOperator.Not, _
                SQLOperator.BracketLeft, SQLOperator.BracketRight
                    '操作符(,(,),)不含数据
                    If l_Index = 0 And (l_Opera = SQLOperator.And Or l_Opera = SQLOperator.Or) Then
                        '不进行任何处理
                    Else
                        l_sql.Append(" " & l_sqlOpera)
                    End If
                Case Else
                    ' A non-empty TableName gets a "." so the field is qualified as table.field.
                    ' The prefix is dropped when IsIncludeAs reports an alias in the field text.
                    Dim l_TableName As String = l_Data(l_Index)("TableName").ToString
                    If l_TableName <> "" Then l_TableName &= "."
                    If IsIncludeAs(l_Data(l_Index)("FieldName").ToString) Then l_TableName = ""
                    Dim l_SQLField As String = GetFieldNameForWhere(l_Data(l_Index)("FieldName").ToString)
                    Dim l_SQLFieldType As OracleClient.OracleType = CType(l_Data(l_Index)("FieldType"), OracleClient.OracleType)

                    Dim l_Value1 As String = l_Data(l_Index)("Value1").ToString
                    Dim l_Value2 As String = l_Data(l_Index)("Value2").ToString
                    ' The "[_Null]" marker becomes IS NOT NULL for NotEqual and IS NULL for every
                    ' other operator. No value formatting is done in that case.
                    If l_Value1 = "[_Null]" Then
                        l_sql.Append(" " & l_TableName & l_SQLField & If(l_Opera = SQLOperator.NotEqual, " IS NOT NULL ", " IS NULL "))
                    Else
                        ' Both values are formatted for every operator, although only Between uses
                        ' Value2.
                        l_Value1 = GetWhereValue(l_Opera, l_SQLFieldType, l_Value1)
                        l_Value2 = GetWhereValue(l_Opera, l_SQLFieldType, l_Value2)

                        Select Case l_Opera
                            Case SQLOperator.Between
                                ' The output is " (table.field op v1 And v2)", with brackets so
                                ' the range binds as one term next to And/Or connectors.
                                l_sql.Append(" (" & l_TableName & l_SQLField & " " & l_sqlOpera & " " & l_Value1 & " And " & l_Value2 & ")")
                            Case SQLOperator.Equal, SQLOperator.NotEqual, SQLOperator.Over, SQLOperator.OverEqual, SQLOperator.Under, SQLOperator.UnderEqual
                                ' Date comparisons re-read the raw Value1 instead of using the
                                ' formatted l_Value1, because FormatFieldAndValueByDatetimeValue
                                ' needs the unquoted text. Between and the Like operators on dates
                                ' still use GetWhereValue output.
                                If l_SQLFieldType = OracleClient.OracleType.DateTime Then
                                    Dim l_Name As String = l_TableName & l_SQLField
                                    Dim l_Value As String = l_Data(l_Index)("Value1").ToString
                                    FormatFieldAndValueByDatetimeValue(l_Name, l_Value)
                                    l_sql.Append(" " & l_Name & " " & l_sqlOpera & " " & l_Value)
                                Else
                                    l_sql.Append(" " & l_TableName & l_SQLField & " " & l_sqlOpera & " " & l_Value1)
                                End If

                            Case Else
                                l_sql.Append(" " & l_TableName & l_SQLField & " " & l_sqlOpera & " " & l_Value1)
                        End Select
                    End If
            End Select

        Next
        l_Data = Nothing
        Return l_sql.ToString
    End Function
    ''' <summary>
    ''' One Input parameter is added per primary-key field (IsPrimary=1) in SortNo order. Each is
    ''' named ParaOriginalPrefix plus the field and bound to that column with
    ''' DataRowVersion.Original. When the command serves as a DataAdapter DeleteCommand, the key
    ''' values therefore come from the row as it was loaded.
    ''' </summary>
    Public Function FunMakeDeleteCommand(ByVal p_FromData As clsDDClassInfoData, _
    Optional ByVal p_UseTimeStamp As Boolean = False) As System.Data.OracleClient.OracleCommand
        Dim l_Data As DataView
        Dim l_Row As Integer

        Dim l_FieldName As String = ""
        Dim l_FieldLenStr As String
        Dim l_FieldType As Integer
        Dim l_ParaName As String = ""
        Dim l_ret As New System.Data.OracleClient.OracleCommand
        l_Data = New DataView(p_FromData.Tables("zdDDClassInfo"))
        l_Data.RowFilter = "IsPrimary=" & YesNo.Yes
        l_Data.Sort = "SortNo"
        With l_Data
            ' With p_UseTimeStamp set, a table without keys is allowed. The command then carries
            ' only the timestamp parameters, or none if GetTimeStampField returns "".
            If .Count = 0 AndAlso Not p_UseTimeStamp Then Throw New Exception("删除数据出错：" & p_FromData.QueryTableName & "没有主关键字，无法进行实体删除操作")
            For l_Row = 0 To .Count - 1
                l_FieldName = .Item(l_Row)("FieldName").ToString
                l_ParaName = ParaOriginalPrefix & l_FieldName
                l_FieldType = CType(.Item(l_Row)("FieldType"), Integer)
                l_FieldLenStr = .Item(l_Row)("FieldLen").ToString
                Dim l_OType As OracleClient.OracleType = CType(l_FieldType, OracleClient.OracleType)
                l_FieldLenStr = GetFieldLen(l_OType, l_FieldLenStr)
                l_ret.Parameters.Add(New System.Data.OracleClient.OracleParameter(l_ParaName, l_OType, CType(l_FieldLenStr, Integer), ParameterDirection.Input, False, 0, 0, l_FieldName, DataRowVersion.Original, Nothing))
            Next
        End With
        l_Data = Nothing
        ' Adds p_Use_TimeStamp = 1 followed by ParaPrefix plus the timestamp field. The latter is
        ' bound to the row's Original version, so it carries the stamp value the row was loaded
        ' with.
        If p_UseTimeStamp Then
            Dim l_TimeStampField As String = GetTimeStampField(p_FromData)
            If l_TimeStampField <> "" Then
                Dim l_UseTimeStampPara As New System.Data.OracleClient.OracleParameter(PARA_USE_STAMPTIME, _
                System.Data.OracleClient.OracleType.Number)
                If p_UseTimeStamp Then
                    l_UseTimeStampPara.Value = 1
                Else
                    l_UseTimeStampPara.Value = 0
                End If
                l_ret.Parameters.Add(l_UseTimeStampPara)
                l_ret.Parameters.Add(New System.Data.OracleClient.OracleParameter(Me.ParaPrefix & l_TimeStampField, OracleClient.OracleType.Timestamp, 0, ParameterDirection.Input, False, 0, 0, l_TimeStampField, DataRowVersion.Original, Nothing))
            End If
        End If
        ' No Connection or Transaction is set here, so the caller must attach them before
        ' executing.
        l_ret.CommandType = CommandType.StoredProcedure
        l_ret.CommandText = GetPackageName(p_FromData.QueryTableName) & "." & GetPackageProcName(p_FromData.QueryTableName, TableAct.Delete)
        Return l_ret
    End Function
    ''' <summary>
    ''' Two parameter groups are built. First come value parameters (ParaPrefix plus field, Current
    ''' version) for fields with no LinkTableName, not identity, not the timestamp field and not
    ''' CreateDTFieldName. Then come key parameters (ParaOriginalPrefix plus field, Original
    ''' version), so a row whose key was edited is still addressed by its old key. With key ID and
    ''' field Name, this gives pID, pName and p_Orinigal_ID.
    ''' </summary>
    Public Function FunMakeUpdateCommand(ByVal p_FromData As clsDDClassInfoData, _
    Optional ByVal p_UseTimeStamp As Boolean = False) As System.Data.OracleClient.OracleCommand
        Dim l_Data As DataView
        Dim l_Row As Integer

        Dim l_FieldName As String = ""
        Dim l_FieldLenStr As String
        Dim l_FieldType As Integer
        Dim l_ParaName As String = ""
        Dim l_ret As New System.Data.OracleClient.OracleCommand
        l_Data = New DataView(p_FromData.Tables("zdDDClassInfo"))

        l_Data.RowFilter = "IsNull(LinkTableName,'')='' AND IsIdentity=" _
        & YesNo.No & " AND " _
        & "FieldName<>'" & Me.GetTimeStampField(p_FromData) & "' AND " _
        & "FieldName<>'" & CreateDTFieldName & "'"
        l_Data.Sort = "SortNo"
        With l_Data
            For l_Row = 0 To .Count - 1
                l_FieldName = .Item(l_Row)("FieldName").ToString
                l_ParaName = ParaPrefix & l_FieldName
                l_FieldType = CType(.Item(l_Row)("FieldType"), Integer)
                l_FieldLenStr = .Item(l_Row)("FieldLen").ToString

                Dim l_OType As OracleClient.OracleType = CType(l_FieldType, OracleClient.OracleType)
                l_FieldLenStr = GetFieldLen(l_OType, l_FieldLenStr)
                ' This constructor overload takes name, type, size and source column, and leaves
                ' SourceVersion at its Current default.
                l_ret.Parameters.Add(New System.Data.OracleClient.OracleParameter(l_ParaName, l_OType, _
                CType(l_FieldLenStr, Integer), l_FieldName))
            Next
        End With
        l_Data = Nothing


        l_Data = New DataView(p_FromData.Tables("zdDDClassInfo"))
        l_Data.RowFilter = "IsPrimary=" & YesNo.Yes

        l_Data.Sort = "SortNo"

        With l_Data
            ' The check runs after the value parameters are built, so a table without keys and
            ' without p_UseTimeStamp throws only here.
            If .Count = 0 AndAlso Not p_UseTimeStamp Then Throw New Exception("更新数据出错：" & p_FromData.QueryTableName & "没有主关键字，无法进行实体更新操作")
            For l_Row = 0 To .Count - 1
                l_FieldName = .Item(l_Row)("FieldName").ToString
                l_ParaName = ParaOriginalPrefix & l_FieldName
                l_FieldType = CType(.Item(l_Row)("FieldType"), Integer)
                l_FieldLenStr = .Item(l_Row)("FieldLen").ToString
                Dim l_OType As OracleClient.OracleType = CType(l_FieldType, OracleClient.OracleType)
                l_FieldLenStr = GetFieldLen(l_OType, l_FieldLenStr)
                l_ret.Parameters.Add(New System.Data.OracleClient.OracleParameter(l_ParaName, l_OType, _
                CType(l_FieldLenStr, Integer), ParameterDirection.Input, False, 0, 0, l_FieldName, DataRowVersion.Original, Nothing))
            Next
        End With
        l_Data = Nothing
        If p_UseTimeStamp Then
            Dim l_TimeStampField As String = GetTimeStampField(p_FromData)
            If l_TimeStampField <> "" Then
                Dim l_UseTimeStampPara As New System.Data.OracleClient.OracleParameter(PARA_USE_STAMPTIME, _
                System.Data.OracleClient.OracleType.Number)
                If p_UseTimeStamp Then
                    l_UseTimeStampPara.Value = 1
                Else
                    l_UseTimeStampPara.Value = 0
                End If
                l_ret.Parameters.Add(l_UseTimeStampPara)
                l_ret.Parameters.Add(New System.Data.OracleClient.OracleParameter(Me.ParaPrefix & l_TimeStampField, OracleClient.OracleType.Timestamp, 0, ParameterDirection.Input, False, 0, 0, l_TimeStampField, DataRowVersion.Original, Nothing))
            End If
        End If
        l_ret.CommandType = CommandType.StoredProcedure
        l_ret.CommandText = GetPackageName(p_FromData.QueryTableName) & "." & GetPackageProcName(p_FromData.QueryTableName, TableAct.Update)
        Return l_ret
    End Function
    ''' <summary>
    ''' Uses the same field filter as update but also excludes UpdateDTFieldName. No key,
    ''' Original-version or timestamp parameters are added. FieldType is read as text and converted
    ''' to OracleType, so it must hold the numeric enum value or CType throws.
    ''' </summary>
    Public Function FunMakeInsertCommand(ByVal p_FromData As clsDDClassInfoData) As System.Data.OracleClient.OracleCommand
        Dim l_Data As DataView
        Dim l_Row As Integer

        Dim l_FieldName As String = ""
        Dim l_FieldLenStr As String
        Dim l_FieldType As String
        Dim l_ParaName As String = ""
        Dim l_ret As New System.Data.OracleClient.OracleCommand
        l_Data = New DataView(p_FromData.Tables("zdDDClassInfo"))
        l_Data.RowFilter = "IsNull(LinkTableName,'')='' AND IsIdentity=" & YesNo.No _
        & " AND " _
        & "FieldName<>'" & Me.GetTimeStampField(p_FromData) & "' AND " _
        & "FieldName<>'" & UpdateDTFieldName & "' AND " _
        & "FieldName<>'" & CreateDTFieldName & "'"
        l_Data.Sort = "SortNo"
        With l_Data
            For l_Row = 0 To .Count - 1
                l_FieldName = .Item(l_Row)("FieldName").ToString
                l_ParaName = ParaPrefix & l_FieldName
                Dim l_OType As OracleClient.OracleType
                l_FieldType = .Item(l_Row)("FieldType").ToString
                l_FieldLenStr = .Item(l_Row)("FieldLen").ToString
                l_OType = CType(l_FieldType, OracleClient.OracleType)
                l_FieldLenStr = GetFieldLen(l_OType, l_FieldLenStr)
                l_ret.Parameters.Add(New System.Data.OracleClient.OracleParameter(l_ParaName, l_OType, _
                CType(l_FieldLenStr, Integer), l_FieldName))
            Next
        End With
        l_Data = Nothing
        l_ret.CommandType = CommandType.StoredProcedure
        l_ret.CommandText = GetPackageName(p_FromData.QueryTableName) & "." & GetPackageProcName(p_FromData.QueryTableName, TableAct.Insert)
        Return l_ret
    End Function

#End Region

End Class
