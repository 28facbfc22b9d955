' Builds SQL text and OleDb commands for an Access-style database from a data dictionary held in a
' clsDDClassInfoData, whose zdDDClassInfo table gives each field's name, OleDbType code, length,
' sort order and key, identity and link flags. GetWhere turns the rows of a clsWhere into a
' condition string, passing each value through GetWhereValue, which checks, quotes and wraps it
' using the type helpers. The three command builders walk the dictionary rows in SortNo order.
' They add OleDb parameters in the order their placeholders appear in the text, because OleDb
' binds parameters by position. Option Compare Text makes string comparisons here
' case-insensitive, including the [_Null] marker check and column-name matches.
Option Compare Text
Imports System.Data.OleDb
Imports System.Globalization
Imports ZALRAVEX.Query
Imports ZALRAVEX.DD

Friend Class clsAccessMake
    Inherits clsDBMake

    ''' <summary>
    ''' Sets the placeholder prefixes the command builders use: ParaPrefix marks current values, and
    ''' ParaOriginalPrefix marks original values in key and timestamp conditions, so one field can
    ''' have both a new-value and an old-value placeholder without a name clash.
    ''' </summary>
    Public Sub New()
        ParaOriginalPrefix = "@Orinigal_"
        ParaPrefix = "@"
    End Sub

    ''' <summary>
    ''' Character and date codes count as string types, so GetWhereValue quotes their values and
    ''' doubles embedded apostrophes; DBTimeStamp is not listed, so it goes down the unquoted path.
    ''' </summary>
    Protected Function IsDBStringType(ByVal p_DBtype As Integer) As Boolean
        Select Case CType(p_DBtype, OleDbType)
            Case OleDbType.Char, OleDbType.VarChar, _
                    OleDbType.Date, OleDbType.DBDate, OleDbType.DBTime, OleDbType.LongVarChar, _
                    OleDbType.LongVarWChar, OleDbType.VarWChar, OleDbType.WChar
                Return True
            Case Else
                Return False
        End Select
    End Function

    Protected Overrides Function GetDefaultDBType() As Integer
        Return OleDbType.VarChar
    End Function
    ''' <summary>
    ''' Returns the name of the first dictionary field whose type code is DBTimeStamp, or an empty
    ''' string when there is none; the command builders skip the timestamp condition on an empty
    ''' result, and their field filters then compare against an empty name, which matches no named
    ''' field.
    ''' </summary>
    Protected Overrides Function GetTimeStampField(ByVal p_From As DD.clsDDClassInfoData) As String
        Dim strTimeStamp As String = ""
        With p_From.Tables("zdDDClassInfo")
            Dim intTimeStamp As Integer
            For intTimeStamp = 0 To .Rows.Count - 1
                If CInt(.Rows(intTimeStamp).Item("FieldType")) = OleDbType.DBTimeStamp Then
                    Return .Rows(intTimeStamp).Item("FieldName").ToString
                End If
            Next
        End With
        Return strTimeStamp
    End Function
    ''' <summary>
    ''' Returns the parameter size as text: Binary gives 0, and so does any length that IsNumeric
    ''' rejects, including a blank one, so the callers' conversion to Integer gets a number.
    ''' </summary>
    Protected Function GetFieldLen(ByVal p_Type As OleDbType, ByVal p_Len As String) As String
        Select Case p_Type
            Case OleDbType.Binary
                Return "0"
            Case Else
                If IsNumeric(p_Len) Then
                    Return p_Len
                Else
                    Return "0"
                End If
        End Select
    End Function
    ''' <summary>
    ''' Rewrites a date comparison in place. A value with no space is treated as a date only: the
    ''' field becomes format(field,'yyyy-MM-dd') and the value becomes a quoted yyyy-MM-dd string,
    ''' so the time part of stored values does not affect the match. A value containing a space
    ''' keeps its time and is passed as CDate('…') with apostrophes doubled. A date-only value that
    ''' cannot convert to Date throws InvalidCastException.
    ''' </summary>
    Protected Sub FormatFieldAndValueByDatetimeValue(ByRef p_FieldName As String, ByRef p_Value As String)
        p_Value = p_Value.Trim
        If p_Value.IndexOf(" ") < 0 Then
            p_FieldName = String.Format("format({0},'yyyy-MM-dd')  ", p_FieldName)
            p_Value = "'" & Format(CType(p_Value, Date), "yyyy-MM-dd") & "'"
        Else
            p_Value = "CDate('" & p_Value.Replace("'", "''") & "')"
        End If
    End Sub
    ''' <summary>
    ''' Lists the codes whose where-values must parse as numbers; Filetime counts as numeric here.
    ''' </summary>
    Private Function IsNumericDBType(ByVal p_Type As OleDbType) As Boolean
        Select Case p_Type
            Case OleDbType.Integer, OleDbType.SmallInt, OleDbType.TinyInt, OleDbType.BigInt, OleDbType.Filetime, _
                    OleDbType.Decimal, OleDbType.Numeric, OleDbType.Currency, OleDbType.VarNumeric, _
                    OleDbType.Single, OleDbType.Double, OleDbType.UnsignedTinyInt, OleDbType.UnsignedSmallInt, _
                    OleDbType.UnsignedInt, OleDbType.UnsignedBigInt
                Return True
            Case Else
                Return False
        End Select
    End Function
    ''' <summary>
    ''' Checks each comma-separated item of a non-string where-value before it goes into SQL text.
    ''' Blank items are skipped. Numeric types need an invariant-culture Decimal in Float style
    ''' (sign, decimal point and exponent allowed, no group separators). Boolean accepts True/False
    ''' or any such number. For example 1, 2.5 passes for Integer, while 1,abc throws
    ''' ArgumentException. Other codes, such as Guid or Binary, are not checked.
    ''' </summary>
    Private Sub CheckWhereValue(ByVal p_Type As OleDbType, ByVal p_Value As String)
        Dim decValue As Decimal
        Dim blnValue As Boolean
        For Each strItem As String In p_Value.Split(","c)
            strItem = strItem.Trim
            If strItem = "" Then Continue For
            If IsNumericDBType(p_Type) Then
                If Not Decimal.TryParse(strItem, NumberStyles.Float, CultureInfo.InvariantCulture, decValue) Then
                    Throw New ArgumentException("Invalid numeric value in where condition: " & strItem)
                End If
            ElseIf p_Type = OleDbType.Boolean Then
                If Not Boolean.TryParse(strItem, blnValue) AndAlso _
                        Not Decimal.TryParse(strItem, NumberStyles.Float, CultureInfo.InvariantCulture, decValue) Then
                    Throw New ArgumentException("Invalid boolean value in where condition: " & strItem)
                End If
            End If
        Next
    End Sub
    ''' <summary>
    ''' Wraps a literal in the Access conversion function for its type: Integer 5 becomes CInt(5)
    ''' and a quoted VarChar 'x' becomes CStr('x'). TinyInt maps to CInt, BigInt and Filetime to
    ''' CLng, and every fractional type, Currency included, to CDbl. Binary, Guid, DBTimeStamp and
    ''' unlisted codes pass through unchanged.
    ''' </summary>
    Protected Overrides Function GetValueByFieldType(ByVal p_FieldType As Integer, ByVal p_Value As String) As String
        Select Case CType(p_FieldType, OleDbType)
            Case OleDbType.Char, OleDbType.VarChar, OleDbType.LongVarChar, _
                    OleDbType.LongVarWChar, OleDbType.VarWChar, OleDbType.WChar
                Return "CStr(" & p_Value & ")"
            Case OleDbType.Integer, OleDbType.SmallInt
                Return "CInt(" & p_Value & ")"
            Case OleDbType.TinyInt
                Return "CInt(" & p_Value & ")"
            Case OleDbType.BigInt, OleDbType.Filetime
                Return "CLng(" & p_Value & ")"
            Case OleDbType.Binary, OleDbType.VarBinary
                Return p_Value
            Case OleDbType.Boolean
                Return "CBool(" & p_Value & ")"
            Case OleDbType.Date, OleDbType.DBDate, OleDbType.DBTime
                Return "CDate(" & p_Value & ")"
            Case OleDbType.Decimal, OleDbType.Numeric, OleDbType.Currency, OleDbType.VarNumeric
                Return "CDbl(" & p_Value & ")"
            Case OleDbType.Single
                Return "CDbl(" & p_Value & ")"
            Case OleDbType.Double
                Return "CDbl(" & p_Value & ")"
            Case OleDbType.Guid
                Return p_Value
            Case OleDbType.DBTimeStamp
                Return p_Value
            Case Else
                Return p_Value
        End Select
    End Function

    ''' <summary>
    ''' Produces the SQL text for one where-value. A value that IsNoFormatValue recognises is
    ''' returned from GetNoFormatValue and skips the processing below. Otherwise string types are
    ''' quoted according to the operator, and other types are checked by CheckWhereValue and left
    ''' unquoted.
    ''' </summary>
    Protected Function GetWhereValue(ByVal p_Operator As Query.SQLOperator, ByVal p_Type As OleDb.OleDbType, ByVal p_Value As String) As String
        If IsNoFormatValue(p_Value) Then
            Return GetNoFormatValue(p_Value)
        Else
            ' These characters are dropped before quoting or checking, e.g. a--b becomes ab and
            ' 1;2 becomes 12.
            p_Value = p_Value.Replace(";", "")
            p_Value = p_Value.Replace("--", "")
            If IsDBStringType(p_Type) Then
                ' Apostrophes are doubled before the list split below, so a'b,c under In becomes
                ' ('a''b','c').
                p_Value = p_Value.Replace("'", "''")
                Select Case p_Operator
                    Case SQLOperator.In, SQLOperator.NotIn
                        p_Value = "('" & p_Value.Replace(",", "','") & "')"
                    ' The Like variants put % wildcards inside the quotes: ab gives '%ab%',
                    ' LikeLeft gives 'ab%' and LikeRight gives '%ab'.
                    Case SQLOperator.Like
                        p_Value = "'%" & p_Value & "%'"
                    Case SQLOperator.LikeLeft
                        p_Value = "'" & p_Value & "%'"
                    Case SQLOperator.LikeRight
                        p_Value = "'%" & p_Value & "'"
                    Case Else
                        ' Other operators quote the value and then wrap it for its type, e.g. a
                        ' VarChar x becomes CStr('x') and a Date value becomes CDate('…').
                        p_Value = "'" & p_Value & "'"
                        p_Value = Me.GetValueByFieldType(p_Type, p_Value)
                End Select
            Else
                Me.CheckWhereValue(p_Type, p_Value)
                Select Case p_Operator
                    Case SQLOperator.In, SQLOperator.NotIn
                        ' In and NotIn lists are only put in parentheses, e.g. 1,2 becomes (1,2),
                        ' so their items get no conversion function.
                        p_Value = "(" & p_Value & ")"
                    Case Else
                        p_Value = Me.GetValueByFieldType(p_Type, p_Value)
                End Select
            End If
            Return p_Value
        End If
    End Function
    ''' <summary>
    ''' Builds the condition text from the tblWhere rows of p_Where in SortNo order, or returns an
    ''' empty string when p_Where is Nothing. Connector and bracket rows emit only their operator
    ''' text from GetOperator. Field rows emit prefix, field name, operator and converted value.
    ''' Every piece is led by a space, and no WHERE keyword is written.
    ''' </summary>
    Protected Overrides Function GetWhere(ByVal p_Where As clsWhere) As String
        If p_Where Is Nothing Then Return ""
        Dim strWhere As New System.Text.StringBuilder
        Dim intWhere As Integer
        Dim strFieldName As String
        Dim oleType As OleDb.OleDbType
        Dim sqlOpera As SQLOperator
        Dim strOrg As String
        Dim strPrefix As String
        Dim strValue1 As String
        Dim strValue2 As String

        With New DataView(p_Where.Tables("tblWhere"))
            .Sort = "SortNo"
            For intWhere = 0 To .Count - 1
                sqlOpera = CType(.Item(intWhere).Item("Opera"), SQLOperator)
                strOrg = Me.GetOperator(sqlOpera)
                Select Case sqlOpera
                    Case SQLOperator.And, SQLOperator.Or, _
                    SQLOperator.Not, SQLOperator.BracketLeft, SQLOperator.BracketRight
                        ' An And or Or in the first row is dropped so the text does not open with
                        ' a connector; only the first row is checked, so a connector that follows
                        ' a leading bracket is kept.
                        If intWhere = 0 And (sqlOpera = SQLOperator.And Or sqlOpera = SQLOperator.Or) Then
                        Else
                            strWhere.Append(" " & strOrg)
                        End If
                    Case Else
                        ' TableName supplies a table. prefix, which is cleared whenever
                        ' IsIncludeAs accepts the field text.
                        strPrefix = .Item(intWhere).Item("TableName").ToString
                        If strPrefix <> "" Then strPrefix = strPrefix & "."
                        If Me.IsIncludeAs(.Item(intWhere).Item("FieldName").ToString) Then
                            strPrefix = ""
                        End If
                        strFieldName = Me.GetFieldNameForWhere(.Item(intWhere).Item("FieldName").ToString)
                        oleType = CType(.Item(intWhere).Item("FieldType"), OleDbType)
                        strValue1 = .Item(intWhere).Item("Value1").ToString
                        strValue2 = .Item(intWhere).Item("Value2").ToString
                        ' The marker [_Null] in Value1 yields IS NOT NULL for NotEqual and IS NULL for
                        ' any other operator.
                        If strValue1 = "[_Null]" Then
                            strWhere.Append(" " & strPrefix & strFieldName & If(sqlOpera = SQLOperator.NotEqual, " IS NOT NULL ", " IS NULL "))
                        Else
                            ' Both values are converted here, although only Between reads Value2.
                            strValue1 = Me.GetWhereValue(sqlOpera, oleType, strValue1)
                            strValue2 = Me.GetWhereValue(sqlOpera, oleType, strValue2)
                            Select Case sqlOpera
                                Case SQLOperator.Equal, SQLOperator.NotEqual, _
                                            SQLOperator.Over, SQLOperator.OverEqual, _
                                            SQLOperator.Under, SQLOperator.UnderEqual
                                    ' Date, DBDate and DBTime comparisons bypass the converted
                                    ' value and reformat the raw Value1 through
                                    ' FormatFieldAndValueByDatetimeValue, so a date-only value
                                    ' matches by day; Between and the other operators on these
                                    ' types keep the CDate form from GetWhereValue.
                                    If oleType = OleDbType.Date Or oleType = OleDbType.DBDate Or oleType = OleDbType.DBTime Then
                                        Dim strTmpField As String = strPrefix & strFieldName
                                        Dim strTmpValue As String = .Item(intWhere).Item("Value1").ToString
                                        Me.FormatFieldAndValueByDatetimeValue(strTmpField, strTmpValue)
                                        strWhere.Append(" " & strTmpField & " " & strOrg & " " & strTmpValue)
                                    Else
                                        strWhere.Append(" " & strPrefix & strFieldName & " " & strOrg & " " & strValue1)
                                    End If
                                Case SQLOperator.Between
                                    ' Between is written in parentheses with both converted
                                    ' bounds, e.g. CInt(1) and CInt(5) for Integer values 1 and 5.
                                    strWhere.Append(" (" & strPrefix & strFieldName & " " & strOrg & " " & strValue1 & " And " & strValue2 & ")")
                                Case Else
                                    strWhere.Append(" " & strPrefix & strFieldName & " " & strOrg & " " & strValue1)
                            End Select
                        End If
                End Select
            Next
        End With
        Return strWhere.ToString
    End Function

#Region "Make Command"
    Function FunMakeDeleteCommand(ByVal p_FromData As DD.clsDDClassInfoData, _
                        Optional ByVal p_UseTimeStamp As Boolean = False) As System.Data.OleDb.OleDbCommand
        Dim strModule As String = ""
        Dim strWhere As New System.Text.StringBuilder
        Dim strFieldName As String = ""
        Dim strOriFieldName As String = ""
        Dim strFieldLen As String
        Dim oleType As System.Data.OleDb.OleDbType
        Dim intType As Integer
        Dim oleCom As New OleDbCommand
        Dim dvPKFields As New DataView(p_FromData.Tables("zdDDClassInfo"))
        dvPKFields.RowFilter = "IsPrimary=" & YesNo.Yes
        dvPKFields.Sort = "SortNo"
        With dvPKFields
            Dim intCount As Integer
            For intCount = 0 To .Count - 1
                strFieldName = .Item(intCount).Item("FieldName").ToString
                strOriFieldName = Me.ParaOriginalPrefix & strFieldName
                intType = CType(.Item(intCount).Item("FieldType"), Integer)
                strFieldLen = .Item(intCount).Item("FieldLen").ToString
                oleType = CType(intType, Data.OleDb.OleDbType)
                ' GetFieldLen turns a blank or non-numeric FieldLen into 0 before the Integer
                ' conversion in the parameter constructor.
                strFieldLen = GetFieldLen(oleType, strFieldLen)
                With oleCom.Parameters
                    .Add(New Data.OleDb.OleDbParameter(strOriFieldName, oleType, CType(strFieldLen, Integer), Data.ParameterDirection.Input, False, 0, 0, strFieldName, DataRowVersion.Original, Nothing))
                End With
                If intCount = 0 Then
                    strWhere.Append(" Where " & strFieldName & "=" & strOriFieldName)
                Else
                    strWhere.Append(" AND " & strFieldName & "=" & strOriFieldName)
                End If
            Next
        End With
        ' With p_UseTimeStamp the original timestamp is added as one more condition, so the delete
        ' matches no row if the stored timestamp has changed since the row was read; it is left
        ' out when there is no DBTimeStamp field or no key condition was written.
        If p_UseTimeStamp Then
            Dim strTimeStampPrimary As String = GetTimeStampField(p_FromData)
            If strTimeStampPrimary <> "" AndAlso strWhere.Length > 0 Then
                oleCom.Parameters.Add(New Data.OleDb.OleDbParameter(Me.ParaOriginalPrefix & strTimeStampPrimary, Data.OleDb.OleDbType.DBTimeStamp, 50, Data.ParameterDirection.Input, False, 0, 0, strTimeStampPrimary, DataRowVersion.Original, Nothing))
                strWhere.Append(" AND " & strTimeStampPrimary & "=" & Me.ParaOriginalPrefix & strTimeStampPrimary)
            End If
        End If
        ' Thrown when the condition text is empty, which happens when there is no primary key; the
        ' timestamp term only follows key terms.
        If strWhere.Length = 0 Then Throw New Exception("删除数据出错：" & p_FromData.QueryTableName & "没有主关键字，无法进行实体删除操作")
        strModule = "Delete From " & p_FromData.QueryTableName & strWhere.ToString
        oleCom.CommandText = strModule
        Return oleCom
    End Function
    ''' <summary>
    ''' Builds a parameterised UPDATE that sets each writable field from the row's current value and
    ''' finds the row by its original key values, plus the original timestamp when p_UseTimeStamp is
    ''' set. A field is writable when it has no LinkTableName, is not an identity, is neither the
    ''' timestamp nor the creation-time field, and exists as a column of p_Data's QueryTableName
    ''' table. SET parameters are added before WHERE parameters, matching their order in the text.
    ''' </summary>
    Function FunMakeUpdateCommand(ByVal p_Data As DataSet, ByVal p_FromData As DD.clsDDClassInfoData, _
        Optional ByVal p_UseTimeStamp As Boolean = False) As OleDb.OleDbCommand
        Dim strModule As String = "" '保存模板
        Dim strWhere As New System.Text.StringBuilder
        Dim strFieldName As String = ""
        Dim strFieldValue As String = ""
        Dim strFieldLen As String
        Dim intType As Integer
        Dim oleType As System.Data.OleDb.OleDbType
        Dim strUpdate As New System.Text.StringBuilder '更新字段赋值语句
        Dim intCount As Integer '记录序号
        Dim oleCom As New OleDbCommand
        Dim blnCheck As Boolean
        Dim dvFields As New DataView(p_FromData.Tables("zdDDClassInfo"))
        ' Unlike the insert filter, this one keeps the update-time field, so it is written on
        ' update while the creation time is left as it is.
        dvFields.RowFilter = "LinkTableName='' AND IsIdentity=" & YesNo.No & " AND FieldName<>'" & GetTimeStampField(p_FromData) & "'" & " AND FieldName<>'" & clsDBMake.CreateDTFieldName & "'"
        dvFields.Sort = "SortNo"
        With dvFields
            For intCount = 0 To .Count - 1
                strFieldName = .Item(intCount).Item("FieldName").ToString
                blnCheck = False
                ' Only dictionary fields that exist as columns of the supplied table get a SET
                ' term; the name match is case-insensitive under Option Compare Text.
                With p_Data.Tables(p_FromData.QueryTableName)
                    Dim intFC As Integer
                    For intFC = 0 To .Columns.Count - 1
                        If .Columns(intFC).ColumnName = strFieldName Then
                            blnCheck = True : Exit For
                        End If
                    Next
                End With
                If blnCheck Then
                    strFieldValue = Me.ParaPrefix & strFieldName
                    intType = CType(.Item(intCount).Item("FieldType"), Integer)
                    oleType = CType(intType, System.Data.OleDb.OleDbType)
                    strFieldLen = .Item(intCount).Item("FieldLen").ToString
                    strFieldLen = Me.GetFieldLen(oleType, strFieldLen)
                    ' This constructor leaves the source version at its default, Current, so the
                    ' SET values are the edited ones.
                    oleCom.Parameters.Add(New System.Data.OleDb.OleDbParameter(strFieldValue, oleType, CType(strFieldLen, Integer), strFieldName))
                    If strUpdate.Length = 0 Then
                        strUpdate.Append(strFieldName & "=" & strFieldValue)
                    Else
                        strUpdate.Append(", " & strFieldName & "=" & strFieldValue)
                    End If
                End If
            Next
        End With
        ' The key condition follows the same Original-version scheme as FunMakeDeleteCommand, so a
        ' key field that is also in the SET list appears once as @field with the new value and
        ' once as @Orinigal_field with the old one.
        Dim dvPKFields As New DataView(p_FromData.Tables("zdDDClassInfo")) '必须以主键条件进行更新
        dvPKFields.RowFilter = "IsPrimary=" & YesNo.Yes
        dvPKFields.Sort = "SortNo"
        With dvPKFields
            For intCount = 0 To .Count - 1
                strFieldName = .Item(intCount).Item("FieldName").ToString
                strFieldValue = Me.ParaOriginalPrefix & strFieldName
                intType = CType(.Item(intCount).Item("FieldType"), Integer)
                strFieldLen = .Item(intCount).Item("FieldLen").ToString
                oleType = CType(intType, System.Data.OleDb.OleDbType)
                strFieldLen = Me.GetFieldLen(oleType, strFieldLen)
                oleCom.Parameters.Add(New System.Data.OleDb.OleDbParameter(strFieldValue, oleType, CType(strFieldLen, Integer), Data.ParameterDirection.Input, False, 0, 0, strFieldName, Data.DataRowVersion.Original, Nothing))
                If intCount = 0 Then
                    strWhere.Append(" Where " & strFieldName & "=" & strFieldValue)
                Else
                    strWhere.Append(" AND " & strFieldName & "=" & strFieldValue)
                End If
            Next
        End With
        If p_UseTimeStamp Then
            Dim strTimeStampPrimary As String = GetTimeStampField(p_FromData)
            If strTimeStampPrimary <> "" AndAlso strWhere.Length > 0 Then
                oleCom.Parameters.Add(New Data.OleDb.OleDbParameter(Me.ParaOriginalPrefix & strTimeStampPrimary, Data.OleDb.OleDbType.DBTimeStamp, 50, Data.ParameterDirection.Input, False, 0, 0, strTimeStampPrimary, DataRowVersion.Original, Nothing))
                strWhere.Append(" AND " & strTimeStampPrimary & "=" & Me.ParaOriginalPrefix & strTimeStampPrimary)
            End If
        End If
        ' An update with no key condition is refused with an exception instead of being built with
        ' no condition, which would change every row.
        If strWhere.Length = 0 Then Throw New Exception("更新数据出错：" & p_FromData.QueryTableName & "没有主关键字，无法进行实体更新操作")
        strModule = "Update " & p_FromData.QueryTableName & " Set " & strUpdate.ToString & " " & strWhere.ToString
        oleCom.CommandText = strModule
        Return oleCom
    End Function


    ''' <summary>
    ''' Builds a parameterised INSERT over the writable fields, using the same column-match rule as
    ''' the update but also leaving out the update-time field; identity, linked and timestamp fields
    ''' are never inserted. Parameters read current values, and no key condition is involved.
    ''' </summary>
    Function FunMakeInsertCommand(ByVal p_Data As DataSet, _
                    ByVal p_FromData As DD.clsDDClassInfoData _
                    ) As OleDb.OleDbCommand
        Dim strModule As String = "" '保存模板
        Dim strFieldName As String = ""
        Dim strFieldValue As String = ""
        Dim strFieldLen As String
        Dim strType As String
        Dim oleType As System.Data.OleDb.OleDbType
        Dim strInsertFields As New System.Text.StringBuilder '新增对应参数
        Dim strInsertValue As New System.Text.StringBuilder '新增所需参数
        Dim intCount As Integer
        Dim oleCom As New OleDbCommand
        Dim blnCheck As Boolean '是否检查字段能在DataSet里匹配上
        Dim dvFields As New DataView(p_FromData.Tables("zdDDClassInfo"))
        dvFields.RowFilter = "LinkTableName='' AND IsIdentity=" & YesNo.No & " AND FieldName<>'" & GetTimeStampField(p_FromData) & "'" & " AND FieldName<>'" & clsDBMake.UpdateDTFieldName & "'" & " AND FieldName<>'" & clsDBMake.CreateDTFieldName & "'"
        dvFields.Sort = "SortNo"
        With dvFields
            For intCount = 0 To .Count - 1
                strFieldName = .Item(intCount).Item("FieldName").ToString
                blnCheck = False
                With p_Data.Tables(p_FromData.QueryTableName)
                    Dim intFC As Integer
                    For intFC = 0 To .Columns.Count - 1
                        If .Columns(intFC).ColumnName = strFieldName Then
                            blnCheck = True : Exit For
                        End If
                    Next
                End With
                If blnCheck Then
                    strFieldValue = Me.ParaPrefix & strFieldName
                    strType = .Item(intCount).Item("FieldType").ToString
                    ' The type code is read as text and converted to OleDbType here.
                    oleType = CType(strType, Data.OleDb.OleDbType)
                    strFieldLen = .Item(intCount).Item("FieldLen").ToString
                    strFieldLen = GetFieldLen(oleType, strFieldLen)
                    oleCom.Parameters.Add(New Data.OleDb.OleDbParameter(strFieldValue, oleType, CType(strFieldLen, Integer), strFieldName))
                    If strInsertFields.Length = 0 Then
                        strInsertFields.Append(strFieldName)
                        strInsertValue.Append(strFieldValue)
                    Else
                        strInsertFields.Append(", " & strFieldName)
                        strInsertValue.Append(", " & strFieldValue)
                    End If
                End If
            Next
        End With
        ' For fields A and B the text is Insert Into  T(A, B) Values(@A, @B), with the parameters
        ' added in the same order.
        strModule = "Insert Into  " & p_FromData.QueryTableName & "(" & strInsertFields.ToString & ") " & "Values(" & strInsertValue.ToString & ")"
        oleCom.CommandText = strModule
        Return oleCom
    End Function
#End Region


End Class
