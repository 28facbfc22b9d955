' Builds SQL text for select, insert, update and delete statements from a data dictionary
' (zdDDClassInfo rows giving each field's name, type, table, link table and keys) and a clsWhere
' holding filter rows (tblWhere) and computed select rows (tblWhereSelect). FunMakeSelect runs the
' pipeline in a fixed order: FormatSQLWhere resolves the clsWhere rows against the dictionary,
' GetSelectFields keeps the dictionary fields present as columns of the receiving table, and
' FormatFieldsForSelect drops those replaced by computed rows. GetSelect, GetFrom, GetWhere,
' GetGroupBy and GetOrderBy then each produce one clause, and the results are concatenated.
' Insert, update and keyed delete use only the dictionary and emit parameter placeholders named
' after fields. Derived classes supply the database-specific parts: parameter prefixes, the
' timestamp column, a default type, join key conversion and the where text. Option Compare Text
' makes every = and <> between strings in this file case-insensitive.
Option Compare Text

Imports ZALRAVEX.DD
Imports ZALRAVEX.Query
Imports System.Text

Friend MustInherit Class clsDBMake
	''' <summary>
	''' Join keywords for the From clause; GetFrom uses only the left outer form, so query-table
	''' rows without a match in a link table are still returned.
	''' </summary>
	Friend Const SQL_LEFT_OUTER_JOIN As String = "Left Outer Join"
	Friend Const SQL_INNER_JOIN As String = "Inner Join"

	''' <summary>
	''' Field type GetFrom passes to GetValueByFieldType when a join key column has no row of its
	''' own in the dictionary.
	''' </summary>
	Friend Const FIELD_TYPE_NULLVALUE As Integer = -1
	''' <summary>
	''' Shared, so the names apply to every instance. FunMakeInsert leaves out both columns, while
	''' FunMakeUpdate leaves out only the creation column, so an update writes UpdateDT from a
	''' parameter but does not touch CreateDT.
	''' </summary>
	Private Shared _CreateDTFieldName As String = "CreateDT"
	Private Shared _UpdateDTFieldName As String = "UpdateDT"
	''' <summary>
	''' Set by derived classes. GetWhereByDD places the original prefix before key and timestamp
	''' names in Where clauses, and FunMakeInsert and FunMakeUpdate place _ParaPrefix before names
	''' in value and Set lists; with prefix P, field Id gives the placeholder PId.
	''' </summary>
	Private _ParaOriginalPrefix As String
	Private _ParaPrefix As String
	Protected Property ParaOriginalPrefix() As String
		Get
			Return _ParaOriginalPrefix
		End Get
		Set(ByVal value As String)
			_ParaOriginalPrefix = value
		End Set
	End Property
	Protected Property ParaPrefix() As String
		Get
			Return _ParaPrefix
		End Get
		Set(ByVal value As String)
			_ParaPrefix = value
		End Set
	End Property
	Public Shared Property CreateDTFieldName() As String
		Get
			Return _CreateDTFieldName
		End Get
		Set(ByVal value As String)
			_CreateDTFieldName = value
		End Set
	End Property
	Public Shared Property UpdateDTFieldName() As String
		Get
			Return _UpdateDTFieldName
		End Get
		Set(ByVal value As String)
			_UpdateDTFieldName = value
		End Set
	End Property
	''' <summary>
	''' Any space counts, so an expression such as "Sum(x) As Total" is treated as complete and
	''' GetSelect writes it without a table prefix.
	''' </summary>
	Protected Function IsIncludeAs(ByVal p_FieldName As String) As Boolean
		If p_FieldName.IndexOf(" ") >= 0 Then
			Return True
		End If
		Return False
	End Function
	''' <summary>
	''' The enum member names are compared with FunctionName under text comparison, so "sum" matches
	''' a member named Sum. An empty or unknown function name gives False.
	''' </summary>
	Protected Function IsAggregateFunction(ByVal p_Row As DataRow) As Boolean
		Dim l_FunctionName As String = p_Row.Item("FunctionName").ToString
		Dim l_Name As String
		Dim l_Function As Integer
		For Each l_Function In [Enum].GetValues(GetType(AggregateFunction))
			l_Name = CType(l_Function, AggregateFunction).ToString
			If l_Name = l_FunctionName Then Return True
		Next
		Return False
	End Function

	''' <summary>
	''' Prunes the select-field copy so that computed select rows replace dictionary fields instead
	''' of repeating them. A row whose alias (NewFieldName) equals a field is removed, and for an
	''' aggregate row the aggregated field is removed as well. For example, a row Sum over Amount
	''' with alias Total removes both Total and Amount, so neither appears plain in the select list
	''' or the Group By. Plain fields match on FieldName and linked fields on LinkDes.
	''' </summary>
	Protected Sub FormatFieldsForSelect(ByVal p_SelectFields As clsDDClassInfoData, ByVal p_Where As clsWhere)
		Dim tblDDClassInfo As DataTable = p_SelectFields.zdDDClassInfo
		' Read through the table's DefaultView, so any RowFilter or Sort already set on that view
		' limits or orders the rows processed here.
		Dim l_DV As DataView = p_Where.tblWhereSelect.DefaultView
		Dim i As Integer
		Dim j As Integer
		Dim l_FieldName As String
		For i = 0 To l_DV.Count - 1
			l_FieldName = l_DV(i).Item("NewFieldName").ToString
			' Rows added by GetSelectFields are not yet accepted, so Delete removes them at once;
			' counting j downwards keeps the remaining indexes valid while rows disappear.
			For j = tblDDClassInfo.Rows.Count - 1 To 0 Step -1
				If tblDDClassInfo.Rows(j).Item("LinkTableName").ToString = "" Then
					If l_FieldName = tblDDClassInfo.Rows(j).Item("FieldName").ToString Then
						tblDDClassInfo.Rows(j).Delete()
					End If
				Else
					If l_FieldName = tblDDClassInfo.Rows(j).Item("LinkDes").ToString Then
						tblDDClassInfo.Rows(j).Delete()
					End If
				End If
			Next
			If IsAggregateFunction(l_DV(i).Row) Then
				l_FieldName = l_DV(i).Item("FieldName").ToString
				For j = tblDDClassInfo.Rows.Count - 1 To 0 Step -1
					If tblDDClassInfo.Rows(j).Item("LinkTableName").ToString = "" Then
						If l_FieldName = tblDDClassInfo.Rows(j).Item("FieldName").ToString Then
							tblDDClassInfo.Rows(j).Delete()
						End If
					Else
						If l_FieldName = tblDDClassInfo.Rows(j).Item("LinkDes").ToString Then
							tblDDClassInfo.Rows(j).Delete()
						End If
					End If
				Next
			End If
		Next
		l_DV = Nothing
		' Commits deletions of rows that had already been accepted, so only the surviving fields
		' remain for GetSelect and GetGroupBy.
		tblDDClassInfo.AcceptChanges()
	End Sub

	''' <summary>
	''' The "[_Special]" prefix marks raw SQL text that must be inserted as written, without table
	''' qualification. The length test keeps Substring from throwing on shorter strings, and the
	''' prefix itself matches in any letter case.
	''' </summary>
	Protected Function IsNoFormatValue(ByVal p_Value As String) As Boolean
		Dim l_Prefix As String = "[_Special]"
		If p_Value.Length >= l_Prefix.Length Then
			If p_Value.Substring(0, l_Prefix.Length) = l_Prefix Then
				Return True
			End If
		End If
		Return False
	End Function
	''' <summary>
	''' Expects IsNoFormatValue to have returned True first; "[_Special]count(*)" gives "count(*)".
	''' </summary>
	Protected Function GetNoFormatValue(ByVal p_Value As String) As String
		Return p_Value.Substring("[_Special]".Length)
	End Function

	''' <summary>
	''' The three Like variants all give "like", so this mapping carries no wildcard placement. An
	''' operator not listed gives Nothing.
	''' </summary>
	Protected Function GetOperator(ByVal p_Operator As SQLOperator) As String
		Select Case p_Operator
			Case SQLOperator.Between
				Return "between"
			Case SQLOperator.In
				Return "in"
			Case SQLOperator.NotIn
				Return "not in"
			Case SQLOperator.LikeLeft
				Return "like"
			Case SQLOperator.LikeRight
				Return "like"
			Case SQLOperator.Like
				Return "like"
			Case SQLOperator.Equal
				Return "="
			Case SQLOperator.Over
				Return ">"
			Case SQLOperator.OverEqual
				Return ">="
			Case SQLOperator.Under
				Return "<"
			Case SQLOperator.UnderEqual
				Return "<="
			Case SQLOperator.NotEqual
				Return "<>"
			Case SQLOperator.And
				Return "and"
			Case SQLOperator.Or
				Return "or"
			Case SQLOperator.Not
				Return "not"
			Case SQLOperator.BracketLeft
				Return "("
			Case SQLOperator.BracketRight
				Return ")"
		End Select
		Return Nothing
	End Function
	''' <summary>
	''' Keeps the text before the first space: "Price desc" gives "Price", and "Sum(x) As T" gives
	''' "Sum(x)".
	''' </summary>
	Protected Function GetFieldNameForWhere(ByVal p_FieldName As String) As String
		Dim l_Index As Integer = p_FieldName.IndexOf(" ")
		If l_Index >= 0 Then
			p_FieldName = p_FieldName.Substring(0, l_Index)
		End If
		Return p_FieldName
	End Function
	''' <summary>
	''' Builds the expression for a computed select row. For TableName Orders, FieldName Amount,
	''' FunctionName Sum and UseDistinct 1, the result is "Sum(Distinct Orders.Amount)". A
	''' "[_Special]" field skips the table prefix but is still wrapped by the function, and
	''' UseDistinct is read only when a function is set.
	''' </summary>
	Protected Function GetFieldFullName(ByVal p_Row As DataRow) As String
		Dim l_FieldName As String = p_Row.Item("FieldName").ToString
		Dim l_Function As String
		If IsNoFormatValue(l_FieldName) Then
			l_FieldName = GetNoFormatValue(l_FieldName)
		Else
			Dim l_TableName As String = p_Row.Item("TableName").ToString
			If l_TableName <> "" Then
				l_FieldName = l_TableName + "." + l_FieldName
			End If
		End If
		l_Function = p_Row.Item("FunctionName").ToString
		If l_Function <> "" Then
			If CType(p_Row.Item("UseDistinct"), Integer) = 1 Then
				l_FieldName = l_Function & "(Distinct " & l_FieldName & ")"
			Else
				l_FieldName = l_Function & "(" & l_FieldName & ")"
			End If
		End If
		Return l_FieldName
	End Function
	''' <summary>
	''' Resolves a dictionary field name for Order By. A linked field resolves to the query
	''' table's key column that links it, not to its description column, so no join is needed.
	''' The first match wins, and an unknown name gives "".
	''' </summary>
	Protected Function GetFieldFullName(ByVal p_FieldName As String, ByVal p_FromData As clsDDClassInfoData) As String
		If IsNoFormatValue(p_FieldName) Then
			Return GetNoFormatValue(p_FieldName)
		Else
			Dim tblDDClassInfo As DataTable = p_FromData.zdDDClassInfo
			Dim i As Integer
			For i = 0 To tblDDClassInfo.Rows.Count - 1
				If p_FieldName = tblDDClassInfo.Rows(i).Item("FieldName").ToString Then
					If tblDDClassInfo.Rows(i).Item("LinkTableName").ToString = "" Then
						Return p_FromData.QueryTableName & "." & tblDDClassInfo.Rows(i).Item("FieldName").ToString
					Else
						' TableKey may hold several "|"-separated columns (GetFrom splits it);
						' here the whole value is appended after the table prefix.
						Return p_FromData.QueryTableName & "." & tblDDClassInfo.Rows(i).Item("TableKey").ToString
					End If
				End If
			Next
			tblDDClassInfo = Nothing
		End If
		Return ""
	End Function

	''' <summary>
	''' Completes each filter row from the first dictionary row with the same FieldName. It copies
	''' TableName and FieldType, and for a linked field points the row at the link table's
	''' description column. FieldType stays the key field's type even after that redirect. The rows
	''' of the caller's clsWhere are changed in place, and GetFrom, GetSelect and GetGroupBy rely on
	''' the TableName values written here.
	''' </summary>
	Protected Sub FormatSQLWhere(ByVal p_FromData As clsDDClassInfoData, ByVal p_Where As clsWhere)
		Dim i As Integer, j As Integer
		Dim l_FieldName As String
		Dim tblDDClassInfo As DataTable
		Dim tblWhere As DataTable
		If p_Where Is Nothing Then Exit Sub

		tblDDClassInfo = p_FromData.zdDDClassInfo
		tblWhere = p_Where.tblWhere
		For i = 0 To tblWhere.Rows.Count - 1
			l_FieldName = tblWhere.Rows(i).Item("FieldName").ToString.ToLower
			For j = 0 To tblDDClassInfo.Rows.Count - 1
				If tblDDClassInfo.Rows(j).Item("FieldName").ToString.ToLower = l_FieldName Then
					tblWhere.Rows(i).Item("TableName") = tblDDClassInfo.Rows(j).Item("TableName").ToString
					tblWhere.Rows(i).Item("FieldType") = tblDDClassInfo.Rows(j).Item("FieldType").ToString
					If tblDDClassInfo.Rows(j).Item("LinkTableName").ToString <> "" Then
						tblWhere.Rows(i).Item("TableName") = tblDDClassInfo.Rows(j).Item("LinkTableName").ToString
						tblWhere.Rows(i).Item("FieldName") = tblDDClassInfo.Rows(j).Item("LinkDes").ToString
					End If
					Exit For
				End If
			Next
			' A DBNull cell reads as "" through ToString, so this fills the type of rows whose
			' FieldName matched no dictionary field and rows with an empty dictionary type.
			If (tblWhere.Rows(i).Item("FieldType") Is Nothing) Or (tblWhere.Rows(i).Item("FieldType").ToString = "") Then
				tblWhere.Rows(i).Item("FieldType") = GetDefaultDBType()
			End If
		Next
		tblWhere = Nothing
		' Computed select rows get only TableName and the link redirect, not a FieldType;
		' GetFieldFullName and GetFrom read the table name.
		Dim tblWhereS As DataTable = p_Where.tblWhereSelect
		For i = 0 To tblWhereS.Rows.Count - 1
			l_FieldName = tblWhereS.Rows(i).Item("FieldName").ToString.ToLower
			For j = 0 To tblDDClassInfo.Rows.Count - 1
				If tblDDClassInfo.Rows(j).Item("FieldName").ToString.ToLower = l_FieldName Then
					tblWhereS.Rows(i).Item("TableName") = tblDDClassInfo.Rows(j).Item("TableName").ToString
					If tblDDClassInfo.Rows(j).Item("LinkTableName").ToString <> "" Then
						tblWhereS.Rows(i).Item("TableName") = tblDDClassInfo.Rows(j).Item("LinkTableName").ToString
						tblWhereS.Rows(i).Item("FieldName") = tblDDClassInfo.Rows(j).Item("LinkDes").ToString
					End If
					Exit For
				End If
			Next
		Next
		tblWhereS = Nothing
	End Sub

	''' <summary>
	''' Returns Nothing when the DataSet has no table named p_MappingName. Otherwise it builds a new
	''' dictionary holding, in dictionary order, the fields whose names match a column of that table
	''' (case-insensitive). Only six columns are copied, so the result lacks TableName, IsPrimary,
	''' SortNo and LinkCondition; only the dictionary given in p_FromData serves the key-based and
	''' join builders.
	''' </summary>
	Protected Function GetSelectFields(ByVal p_ReturnData As DataSet, ByVal p_MappingName As String, ByVal p_FromData As clsDDClassInfoData) As clsDDClassInfoData
		Dim i As Integer, j As Integer
		Dim l_Find As Integer = 0
		Dim l_FieldName As String
		Dim l_Select As New clsDDClassInfoData(True)
		For i = 0 To p_ReturnData.Tables.Count - 1
			If p_ReturnData.Tables(i).TableName = p_MappingName Then
				l_Find = 1
				Exit For
			End If
		Next
		If l_Find = 0 Then Return Nothing
		l_Select.QueryTableName = p_FromData.QueryTableName
		Dim tblReturn As DataTable = p_ReturnData.Tables(p_MappingName)
		Dim tblDDClassInfo As DataTable = p_FromData.zdDDClassInfo
		Dim l_Row As DataRow
		For i = 0 To tblDDClassInfo.Rows.Count - 1
			l_FieldName = tblDDClassInfo.Rows(i).Item("FieldName").ToString.ToLower
			For j = 0 To tblReturn.Columns.Count - 1
				If tblReturn.Columns(j).ColumnName.ToString.ToLower = l_FieldName Then
					l_Row = l_Select.zdDDClassInfo.NewRow
					l_Row.Item("FieldName") = tblDDClassInfo.Rows(i).Item("FieldName").ToString
					l_Row.Item("FieldType") = tblDDClassInfo.Rows(i).Item("FieldType").ToString
					l_Row.Item("LinkDes") = tblDDClassInfo.Rows(i).Item("LinkDes").ToString
					l_Row.Item("LinkTableKey") = tblDDClassInfo.Rows(i).Item("LinkTableKey").ToString
					l_Row.Item("LinkTableName") = tblDDClassInfo.Rows(i).Item("LinkTableName").ToString
					l_Row.Item("TableKey") = tblDDClassInfo.Rows(i).Item("TableKey").ToString
					l_Select.zdDDClassInfo.Rows.Add(l_Row)
				End If
			Next
		Next
		tblDDClassInfo = Nothing
		Return l_Select
	End Function
	''' <summary>
	''' Dictionary fields are qualified with the query table, and a field containing a space is
	''' taken as written. A linked field selects the link table's description column under the
	''' field's own name: CustID linked to Customer.CustName gives "Customer.CustName As CustID", so
	''' the receiving column holds the description. Computed rows follow with their aliases.
	''' </summary>
	Protected Function GetSelect(ByVal p_Where As clsWhere, ByVal p_SelectFields As clsDDClassInfoData) As String
		Dim sbSQL As New StringBuilder
		Dim l_FieldName As String
		Dim l_SelectField As String
		Dim i As Integer
		Dim tblDDClassInfo As DataTable = p_SelectFields.zdDDClassInfo
		For i = 0 To tblDDClassInfo.Rows.Count - 1
			l_FieldName = tblDDClassInfo.Rows(i).Item("FieldName").ToString
			If tblDDClassInfo.Rows(i).Item("LinkTableName").ToString = "" Then
				If IsIncludeAs(l_FieldName) Then
					l_SelectField = l_FieldName
				Else
					l_SelectField = p_SelectFields.QueryTableName & "." & l_FieldName
				End If
			Else
				l_SelectField = tblDDClassInfo.Rows(i).Item("LinkTableName").ToString & "." & tblDDClassInfo.Rows(i).Item("LinkDes").ToString
				If tblDDClassInfo.Rows(i).Item("LinkDes").ToString <> l_FieldName Then
					l_SelectField = l_SelectField & " As " & l_FieldName
				End If
			End If
			If i = 0 Then
				sbSQL.Append(" " & l_SelectField)
			Else
				sbSQL.Append(", " & l_SelectField)
			End If
		Next
		tblDDClassInfo = Nothing

		Dim tblWhereS As DataTable = p_Where.tblWhereSelect
		For i = 0 To tblWhereS.Rows.Count - 1
			l_SelectField = GetFieldFullName(tblWhereS.Rows(i))
			If Not tblWhereS.Rows(i).Item("NewFieldName").ToString = "" Then
				l_SelectField = l_SelectField & " As  " & tblWhereS.Rows(i).Item("NewFieldName").ToString
			End If
			' The dictionary part may be empty, so the separator depends on the text built so far,
			' not on i.
			If sbSQL.Length = 0 Then
				sbSQL.Append(" " & l_SelectField)
			Else
				sbSQL.Append(", " & l_SelectField)
			End If
		Next
		tblWhereS = Nothing
		Return sbSQL.ToString
	End Function
	''' <summary>
	''' Gathers candidate table names from linked select fields and from filter and computed rows
	''' whose table differs from the query table. It then walks the dictionary and emits a left
	''' outer join for each link table found among the candidates. A table named only in filter
	''' rows, with no dictionary link, gets no join.
	''' </summary>
	Protected Function GetFrom(ByVal p_FromData As clsDDClassInfoData, ByVal p_Where As clsWhere, _
		Optional ByVal p_SelectFields As clsDDClassInfoData = Nothing) As String
		Dim sb As New StringBuilder
		Dim l_TByDD() As String
		Dim i As Integer, j As Integer
		Dim j1 As Integer
		Dim l_LinkTableName As String
		Dim l_IsExists As Boolean
		Dim sbFrom As New StringBuilder
		Dim DV As DataView

		If Not (p_SelectFields Is Nothing) Then
			Dim l_Select As DataTable = p_SelectFields.zdDDClassInfo
			For i = 0 To l_Select.Rows.Count - 1
				If Not (l_Select.Rows(i).Item("LinkTableName").ToString = "") Then _
					sbFrom.Append("," & l_Select.Rows(i).Item("LinkTableName").ToString)
			Next
			l_Select = Nothing
		End If

		'构造Where的表列表
		If Not (p_Where Is Nothing) Then
			Dim tblWhere As DataTable = p_Where.tblWhere
			For i = 0 To tblWhere.Rows.Count - 1
				If Not (tblWhere.Rows(i).Item("TableName").ToString.ToLower = p_FromData.QueryTableName) Then _
					sbFrom.Append("," & tblWhere.Rows(i).Item("TableName").ToString)
			Next
			tblWhere = Nothing
			Dim tblWhereS As DataTable = p_Where.tblWhereSelect
			For i = 0 To tblWhereS.Rows.Count - 1
				If Not (tblWhereS.Rows(i).Item("TableName").ToString.ToLower = p_FromData.QueryTableName) Then _
					sbFrom.Append("," & tblWhereS.Rows(i).Item("TableName").ToString)
			Next
			tblWhereS = Nothing
		End If
		' sbFrom starts with a comma, so the first element is "" and never equals a non-empty link
		' table name.
		l_TByDD = sbFrom.ToString.Split(","c)

		sb.Append(" From " & p_FromData.QueryTableName)
		DV = New DataView(p_FromData.zdDDClassInfo)
		Dim l_DDTableInfo As DataTable = p_FromData.zdDDClassInfo
		For i = 0 To l_DDTableInfo.Rows.Count - 1
			' The lower-cased name is the one written into the join and its On conditions.
			l_LinkTableName = l_DDTableInfo.Rows(i).Item("LinkTableName").ToString.ToLower
			If Not (l_LinkTableName = "") Then
				l_IsExists = False
				For j = 0 To l_TByDD.Length - 1
					If l_TByDD(j).ToLower = l_LinkTableName Then
						l_IsExists = True
						' Blanking the match means each link table is joined once, on the keys of
						' the first dictionary row that names it.
						l_TByDD(j) = ""
					End If
				Next
				If l_IsExists Then
					' TableKey and LinkTableKey are "|"-separated lists paired by position. With
					' TableKey "A|B", LinkTableKey "X|Y" and link table t, the condition is
					' "Q.A=f(t.X) And Q.B=f(t.Y)", where f is GetValueByFieldType applied with
					' each key's type.
					Dim l_TableKey() As String = l_DDTableInfo.Rows(i).Item("TableKey").ToString.Split("|"c)
					Dim l_LinkTableKey() As String = l_DDTableInfo.Rows(i).Item("LinkTableKey").ToString.Split("|"c)
					Dim l_LinkCondition As String = l_DDTableInfo.Rows(i).Item("LinkCondition").ToString
					Dim l_FieldType As Integer

					sb.Append(" " & SQL_LEFT_OUTER_JOIN & " " & l_LinkTableName & " on")
					For j1 = 0 To l_TableKey.Length - 1
						' Finds the dictionary row of the key column so its type can steer how the
						' derived class writes the link column.
						DV.RowFilter = "FieldName='" & l_TableKey(j1) & "'"
						If DV.Count > 0 Then
							l_FieldType = CType(DV(0).Item("FieldType"), Integer)
						Else
							l_FieldType = FIELD_TYPE_NULLVALUE
						End If
						l_TableKey(j1) = p_FromData.QueryTableName + "." + l_TableKey(j1)
						l_LinkTableKey(j1) = l_LinkTableName + "." + l_LinkTableKey(j1)
						If j1 = 0 Then
							sb.Append(" " & l_TableKey(j1) & "=" & GetValueByFieldType(l_FieldType, l_LinkTableKey(j1)))
						Else
							sb.Append(" And " & l_TableKey(j1) & "=" & GetValueByFieldType(l_FieldType, l_LinkTableKey(j1)))
						End If
					Next
					' An extra join condition from the dictionary is appended as written.
					If Not (l_LinkCondition = "") Then
						sb.Append(" And " & l_LinkCondition)
					End If
				End If
			End If
		Next
		l_DDTableInfo = Nothing
		Return sb.ToString
	End Function
	''' <summary>
	''' Compares each primary-key field, in SortNo order, with a parameter of the same name behind
	''' ParaOriginalPrefix. With keys Id and Line, timestamp TS and prefix P, the result is " Where
	''' Id=PId AND Line=PLine AND TS=PTS". With no key field the result is "" and no timestamp is
	''' added, which leaves FunMakeDelete and FunMakeUpdate with no Where clause.
	''' </summary>
	Protected Function GetWhereByDD(ByVal p_FromData As clsDDClassInfoData, Optional ByVal p_UseTimeStamp As Boolean = False) As String
		Dim i As Integer
		Dim l_FieldName As String
		Dim sb As New StringBuilder
		Dim DV As New DataView(p_FromData.zdDDClassInfo)
		DV.RowFilter = "IsPrimary=" & YesNo.Yes
		DV.Sort = "SortNo"
		For i = 0 To DV.Count - 1
			l_FieldName = DV(i).Item("FieldName").ToString
			If i = 0 Then
				sb.Append(" Where " & l_FieldName & "=" & Me.ParaOriginalPrefix & l_FieldName)
			Else
				sb.Append(" AND " & l_FieldName & "=" & Me.ParaOriginalPrefix & l_FieldName)
			End If
		Next
		If sb.ToString <> "" And p_UseTimeStamp Then
			If p_UseTimeStamp Then
				Dim l_TScol As String = Me.GetTimeStampField(p_FromData)
				If l_TScol <> "" Then
					sb.Append(" AND " & l_TScol & "=" & Me.ParaOriginalPrefix & l_TScol)
				End If
			End If
		End If
		Return sb.ToString
	End Function
	''' <summary>
	''' Returns "" unless some computed row uses an aggregate function. Otherwise it groups by every
	''' remaining select field, using the same expressions as GetSelect but without aliases, and by
	''' every computed row without a function, then prefixes "Group By".
	''' </summary>
	Protected Function GetGroupBy(ByVal p_Where As clsWhere, ByVal p_SelectFields As clsDDClassInfoData) As String
		Dim sbSQL As New StringBuilder

		Dim i As Integer
		Dim l_FieldName As String
		Dim l_HasGB As Boolean

		Dim tblWhereS As DataTable = p_Where.tblWhereSelect
		For i = 0 To tblWhereS.Rows.Count - 1
			If IsAggregateFunction(tblWhereS.Rows(i)) Then
				l_HasGB = True
				Exit For
			End If
		Next
		tblWhereS = Nothing

		If l_HasGB Then
			'构造分组查询字段
			Dim tblDDClassInfo As DataTable = p_SelectFields.zdDDClassInfo
			For i = 0 To tblDDClassInfo.Rows.Count - 1
				If tblDDClassInfo.Rows(i).Item("LinkTableName").ToString = "" Then
					l_FieldName = p_SelectFields.QueryTableName & "." & tblDDClassInfo.Rows(i).Item("FieldName").ToString
				Else
					l_FieldName = tblDDClassInfo.Rows(i).Item("LinkTableName").ToString & "." & tblDDClassInfo.Rows(i).Item("LinkDes").ToString
				End If
				If i = 0 Then
					sbSQL.Append(" " & l_FieldName)
				Else
					sbSQL.Append(", " & l_FieldName)
				End If
			Next
			tblDDClassInfo = Nothing

			Dim tblWhere As DataTable = p_Where.tblWhereSelect
			For i = 0 To tblWhere.Rows.Count - 1
				If tblWhere.Rows(i).Item("FunctionName").ToString = "" Then
					If sbSQL.Length = 0 Then
						sbSQL.Append(" " & GetFieldFullName(tblWhere.Rows(i)))
					Else
						sbSQL.Append(", " & GetFieldFullName(tblWhere.Rows(i)))
					End If
				End If
			Next
			tblWhere = Nothing

			If Not (sbSQL.Length = 0) Then sbSQL.Insert(0, "Group By")
		End If
		Return sbSQL.ToString
	End Function
	''' <summary>
	''' Each comma-separated item is a field name optionally followed by a direction after a single
	''' space. "DESC" in any case, or the numeric value of OrderBy.DESC, gives DESC. Any other
	''' non-empty word gives ASC, and no word adds nothing. "Name desc, Qty" becomes " Order By
	''' Q.Name DESC,Q.Qty".
	''' </summary>
	Protected Function GetOrderBy(ByVal p_OrderBy As String, ByVal p_FromData As clsDDClassInfoData) As String
		Dim l_Order As OrderBy
		p_OrderBy = p_OrderBy.Trim
		If p_OrderBy = "" Then Return ""
		Dim tblDDClassInfo As DataTable = p_FromData.zdDDClassInfo
		Dim sb As New StringBuilder

		Dim l_OrderBys() As String = p_OrderBy.Split(","c)
		Dim i As Integer
		Dim l_FieldName() As String
		For i = 0 To l_OrderBys.Length - 1
			l_FieldName = l_OrderBys(i).Trim.Split(" "c)
			If l_FieldName.Length > 0 Then
				sb.Append(GetFieldFullName(l_FieldName(0), p_FromData))
				If l_FieldName.Length > 1 Then
					If l_FieldName(1).Trim <> "" Then
						If (l_FieldName(1) = OrderBy.DESC.ToString) Or (l_FieldName(1) = CInt(OrderBy.DESC).ToString) Then
							l_Order = OrderBy.DESC
						Else
							l_Order = OrderBy.ASC
						End If
						sb.Append(" " + l_Order.ToString)
					End If
				End If
				sb.Append(",")
			End If
		Next
		' Removes the comma appended after the last item.
		If sb.Length > 0 Then sb.Remove(sb.Length - 1, 1)
		If sb.Length > 0 Then Return " Order By " & sb.ToString Else Return ""
	End Function

	''' <summary>
	''' Resolves the filter rows against the dictionary when one is given, otherwise passes them to
	''' GetWhere unchanged. The result carries no Where keyword.
	''' </summary>
	Public Function FunMakeWhere(ByVal p_Where As clsWhere, ByVal p_FromData As clsDDClassInfoData) As String
		If Not (p_FromData Is Nothing) Then
			Me.FormatSQLWhere(p_FromData, p_Where)
		End If
		Return Me.GetWhere(p_Where)
	End Function
	Public Function FunMakeSelect(ByVal p_FromData As clsDDClassInfoData, ByVal p_Where As clsWhere, ByVal p_ReturnData As DataSet) As String
		Dim l_SQL As String = ""
		Dim l_Select As String = ""
		Dim l_From As String = ""
		Dim l_Where As String = ""
		Dim l_GroupBy As String = ""
		Dim l_OrderBy As String = ""
		Dim i As Integer = 0
		Dim l_Find As Boolean = False
		Dim l_SelectFields As clsDDClassInfoData
		Try
			If p_ReturnData Is Nothing Then
				Throw New System.Exception("错误：查询时必须实体化接收实体！")
			End If

			' Defaults the mapping name to the only table of the receiving DataSet, or to the
			' query table when there are several. The default is written into the caller's
			' clsWhere.
			If p_Where.MappingName = "" Then
				If p_ReturnData.Tables.Count = 1 Then p_Where.MappingName = p_ReturnData.Tables(0).TableName _
				Else p_Where.MappingName = p_FromData.QueryTableName
			End If

			For i = 0 To p_ReturnData.Tables.Count - 1
				If p_ReturnData.Tables(i).TableName = p_Where.MappingName Then
					l_Find = True
					Exit For
				End If
			Next
			If Not l_Find Then Throw New System.Exception("错误：查询时MappingName名必须是接收实体的一个表名！")

			' The order matters: table names must be resolved before GetSelect, GetFrom and
			' GetGroupBy read them, and fields must be pruned before the select and group lists
			' are built.
			Me.FormatSQLWhere(p_FromData, p_Where)
			l_SelectFields = Me.GetSelectFields(p_ReturnData, p_Where.MappingName, p_FromData)
			Me.FormatFieldsForSelect(l_SelectFields, p_Where)
			' Fails when no dictionary field matches a receiving column and there is no computed
			' select row, because the select list would be empty.
			If (l_SelectFields Is Nothing OrElse l_SelectFields.zdDDClassInfo.Rows.Count = 0) And p_Where.tblWhereSelect.Rows.Count = 0 Then
				Throw New System.Exception("错误：组合Select时出错，找不到一个有效的查询字段！")
			End If
			l_Select = Me.GetSelect(p_Where, l_SelectFields)
			l_From = Me.GetFrom(p_FromData, p_Where, l_SelectFields)
			l_Where = Me.GetWhere(p_Where)
			If Not (l_Where.ToString.Trim = "") Then l_Where = " where " & l_Where
			l_GroupBy = Me.GetGroupBy(p_Where, l_SelectFields)
			l_OrderBy = Me.GetOrderBy(p_Where.OrderBy, p_FromData)
			' Distinct is left out when there is a Group By.
			If p_Where.UseDistinct And l_GroupBy = "" Then
				l_SQL = "Select Distinct "
			Else
				l_SQL = "Select "
			End If
			' Row limit in "Top n" form, placed right after Select.
			If p_Where.TopNum > 0 Then
				l_SQL += " Top " + p_Where.TopNum.ToString
			End If
			l_SQL = l_SQL & " " & l_Select & " " & l_From & l_Where & " " & l_GroupBy & " " & l_OrderBy

		Catch ex As System.Exception
			l_SQL = ""
			Throw ex
		End Try
		Return l_SQL
	End Function
	''' <summary>
	''' Produces "Delete Q From Q ... where ...", so the joins needed by filters on linked fields
	''' stay usable. The joins come only from the filter rows' tables, since no select fields are
	''' passed.
	''' </summary>
	Public Function FunMakeDelete(ByVal p_FromData As clsDDClassInfoData, ByVal p_Where As clsWhere) As String
		Dim l_SQL As String = ""
		Dim l_From As String = ""
		Dim l_Where As String = ""
		Try
			Me.FormatSQLWhere(p_FromData, p_Where)
			l_From = Me.GetFrom(p_FromData, p_Where)
			l_Where = Me.GetWhere(p_Where)
			If Not (l_Where.ToString.Trim = "") Then l_Where = " where " & l_Where
			l_SQL = "Delete " & p_FromData.QueryTableName & " " & l_From & " " & l_Where
		Catch ex As System.Exception
			l_SQL = ""
			Throw ex
		End Try
		Return l_SQL
	End Function

	''' <summary>
	''' Deletes one row by its primary key, plus the timestamp when requested.
	''' </summary>
	Public Function FunMakeDelete(ByVal p_FromData As clsDDClassInfoData, Optional ByVal p_UseTimeStamp As Boolean = False) As String
		Dim l_SQL As String = ""
		Dim l_Where As String = ""
		l_Where = Me.GetWhereByDD(p_FromData, p_UseTimeStamp)
		l_SQL = "Delete " & p_FromData.QueryTableName & l_Where
		Return l_SQL
	End Function

	''' <summary>
	''' Inserts every non-linked, non-identity field except the timestamp, UpdateDT and CreateDT, in
	''' SortNo order. With identity Id and fields Name and Qty, the result is "Insert Into  Q(Name,
	''' Qty) Values(PName, PQty)".
	''' </summary>
	Public Function FunMakeInsert(ByVal p_FromData As clsDDClassInfoData) As String
		Dim l_SQL As String = ""
		Dim i As Integer, l_FieldName As String
		Dim sbFields As New StringBuilder
		Dim sbValues As New StringBuilder
		Dim DV As New DataView(p_FromData.zdDDClassInfo)
		DV.RowFilter = "LinkTableName=''" & " AND " & "IsIdentity=" & CInt(False).ToString & " AND " & _
		"FieldName<>'" & Me.GetTimeStampField(p_FromData) & "' AND " & _
		"FieldName<>'" & clsDBMake.UpdateDTFieldName & "' AND " & _
		"FieldName<>'" & clsDBMake.CreateDTFieldName & "'"
		DV.Sort = "SortNo"
		For i = 0 To DV.Count - 1
			l_FieldName = DV(i).Item("FieldName").ToString
			If i = 0 Then
				sbFields.Append(l_FieldName)
				sbValues.Append(Me.ParaPrefix + l_FieldName)
			Else
				sbFields.Append(", " & l_FieldName)
				sbValues.Append(", " & Me.ParaPrefix + l_FieldName)
			End If
		Next
		l_SQL = "Insert Into  " & p_FromData.QueryTableName & "(" & sbFields.ToString & ") Values(" & sbValues.ToString & ")"
		Return l_SQL
	End Function
	''' <summary>
	''' The Set list excludes linked, identity, timestamp and CreateDT fields but keeps primary keys
	''' and UpdateDT. Keys are set from ParaPrefix parameters while the Where clause matches them
	''' against ParaOriginalPrefix parameters, so an update can change a key value.
	''' </summary>
	Public Function FunMakeUpdate(ByVal p_FromData As clsDDClassInfoData, Optional ByVal p_UseTimeStamp As Boolean = False) As String
		Dim l_SQL As String = ""
		Dim i As Integer, l_FieldName As String
		Dim sb As New StringBuilder
		Dim DV As New DataView(p_FromData.zdDDClassInfo)
		Dim l_Where As String = ""
		DV.RowFilter = "LinkTableName=''" & " AND " & "IsIdentity=" & CInt(False).ToString & " AND " & _
		"FieldName<>'" & Me.GetTimeStampField(p_FromData) & "' AND " & _
		"FieldName<>'" & clsDBMake.CreateDTFieldName & "'"
		DV.Sort = "SortNo"
		For i = 0 To DV.Count - 1
			l_FieldName = DV(i).Item("FieldName").ToString
			If i = 0 Then
				sb.Append(l_FieldName & "=" + Me.ParaPrefix + l_FieldName)
			Else
				sb.Append(", " & l_FieldName & "=" & Me.ParaPrefix & l_FieldName)
			End If
		Next
		l_Where = Me.GetWhereByDD(p_FromData, p_UseTimeStamp)
		l_SQL = "Update " & p_FromData.QueryTableName & " Set " & sb.ToString & " " & l_Where
		Return l_SQL
	End Function

	''' <summary>
	''' Callers treat an empty result as no timestamp column.
	''' </summary>
	Protected MustOverride Function GetTimeStampField(ByVal p_From As clsDDClassInfoData) As String
	''' <summary>
	''' Type code given to filter rows whose type could not be taken from the dictionary.
	''' </summary>
	Protected MustOverride Function GetDefaultDBType() As Integer
	''' <summary>
	''' Receives the key column's type, or FIELD_TYPE_NULLVALUE, together with the qualified link
	''' column, and returns the right-hand side of one join equality.
	''' </summary>
	Protected MustOverride Function GetValueByFieldType(ByVal p_MainFieldType As Integer, ByVal p_LinkFieldName As String) As String
	''' <summary>
	''' Turns the resolved clsWhere into condition text; FunMakeSelect and FunMakeDelete add the
	''' Where keyword when the text is not blank.
	''' </summary>
	Protected MustOverride Function GetWhere(ByVal p_Where As clsWhere) As String

End Class
