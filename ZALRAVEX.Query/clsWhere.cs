/*
 * Holds a query description as a DataSet of two tables, condition rows (tblWhere) and output
 * column rows (tblWhereSelect), plus settings for ordering, top count, distinct and mapping name.
 * Each condition row is appended with the next SortNo above the current maximum, so SortNo records
 * the order of fields, operators, connectives and brackets. All rows share the same WhereID
 * constant, so with the default key SortNo alone keeps rows distinct. Select rows go through
 * AddSelectRow, which fills in a missing alias. GetSimpleWhere produces a copy that keeps only the
 * field comparisons.
 */
using System;
using Microsoft.VisualBasic.CompilerServices;
using System.Data;

namespace ZALRAVEX.Query
{
	[System.Diagnostics.DebuggerNonUserCode()]
	[Serializable()]
	[System.CLSCompliant(true)]
	[System.ComponentModel.DesignerCategory("ZALRAVEX")]
	public class clsWhere : System.Data.DataSet
	{
		public const string VALUE_NULL = "[_Null]";
		public const string VALUE_SPECIAL = "[_Special]";
		
		/// <summary>
		/// Written into the WhereID column of every condition and select row, so all rows of one
		/// instance share one WhereID.
		/// </summary>
		private const string WHEREID = "000000";
		
		/// <summary>
		/// Deserialization constructor: the tables come from the serialized data, and
		/// subBuildDataTables is not called.
		/// </summary>
		public clsWhere(System.Runtime.Serialization.SerializationInfo info, System.Runtime.Serialization.StreamingContext context) : base(info, context)
		{
			this._TopNums = 0;
		}

		/// <summary>
		/// p_MakeKey decides whether tblWhere gets the (WhereID, SortNo) primary key;
		/// tblWhereSelect never gets a key.
		/// </summary>
		public clsWhere(bool p_MakeKey = true) : base()
		{
			this._TopNums = 0;
			this.v_MakeKey = p_MakeKey;
			this.subBuildDataTables(this.v_MakeKey);
		}
		
		private string _MappingName;
		/// <summary>
		/// Never returns null, because a null backing value is replaced by an empty string on read.
		/// </summary>
		public string MappingName
		{
			get
			{
				if (_MappingName == null)
					_MappingName = "";
				return _MappingName;
			}
			set
			{
				_MappingName = value;
			}
		}
		public DataTable tblWhere
		{
			get
			{
				return this.Tables[TB_WHERE];
			}
		}
		public DataTable tblWhereSelect
		{
			get
			{
				return this.Tables[TB_SELECT];
			}
		}
		private string _OrderBy;
		/// <summary>
		/// Same null-to-empty rule as MappingName; ClearAll sets the backing field to empty
		/// directly.
		/// </summary>
		public string OrderBy
		{
			get
			{
				if (_OrderBy == null )
					_OrderBy = "";
				return _OrderBy;
			}
			set
			{
				_OrderBy = value;
			}
		}
		/// <summary>
		/// Is 0 after construction, after deserialization and after ClearAll.
		/// </summary>
		public int TopNum
		{
			get
			{
				return this._TopNums;
			}
			set
			{
				this._TopNums = value;
			}
		}
		private int _TopNums;

		public bool UseDistinct
		{
			get
			{
				return this._UseDistinct;
			}
			set
			{
				this._UseDistinct = value;
			}
		}
		private bool _UseDistinct;
		
		private bool v_MakeKey;
		
		#region " Defines Name Constants "
		
		#region "Where Condition"
		public const string TB_WHERE = "tblWhere";
		public const string WHERE_WHEREID = "WhereID";
		public const string WHERE_TABLENAME = "TableName";
		public const string WHERE_FIELDNAME = "FieldName";
		public const string WHERE_FIELDTYPE = "FieldType";
		public const string WHERE_SORTNO = "SortNo";
		public const string WHERE_OPERA = "Opera";
		public const string WHERE_OPERANAME = "OperaName";
		public const string WHERE_VALUE1 = "Value1";
		public const string WHERE_VALUE2 = "Value2";
		#endregion
		
		#region "Select"
		public const string TB_SELECT = "tblWhereSelect";
		public const string SELECT_WHEREID = "WhereID";
		public const string SELECT_TABLENAME = "TableName";
		public const string SELECT_FIELDNAME = "FieldName";
		public const string SELECT_NEWFIELDNAME = "NewFieldName";
		public const string SELECT_FUNCTIONNAME = "FunctionName";
		public const string SELECT_USERDISTINCT  = "UseDistinct";
		#endregion
		
		#endregion
		
		
		/// <summary>
		/// Creates both tables. SortNo, Opera, Value1, Value2 and the WhereID of tblWhere have no
		/// default, so a row that leaves one unset keeps DBNull there, as AddSpecialRow does with
		/// Value2.
		/// </summary>
		private void subBuildDataTables(bool p_MakeKey)
		{
		#region "WHERE"
			System.Data.DataTable l_tblWhere = new System.Data.DataTable(TB_WHERE);
			l_tblWhere.Columns.Add(WHERE_WHEREID, typeof(string));
			l_tblWhere.Columns.Add(WHERE_TABLENAME, typeof(string));
			l_tblWhere.Columns.Add(WHERE_FIELDNAME, typeof(string));
			l_tblWhere.Columns.Add(WHERE_FIELDTYPE, typeof(string));
			l_tblWhere.Columns.Add(WHERE_SORTNO, typeof(int));
			l_tblWhere.Columns.Add(WHERE_OPERA, typeof(int));
			l_tblWhere.Columns.Add(WHERE_OPERANAME, typeof(string));
			l_tblWhere.Columns.Add(WHERE_VALUE1, typeof(string));
			l_tblWhere.Columns.Add(WHERE_VALUE2, typeof(string));
			
			
			l_tblWhere.Columns[WHERE_TABLENAME].DefaultValue = "";
			l_tblWhere.Columns[WHERE_FIELDNAME].DefaultValue = "";
			l_tblWhere.Columns[WHERE_OPERANAME].DefaultValue = "";
			l_tblWhere.Columns[WHERE_FIELDTYPE].DefaultValue = "";
			
			if (p_MakeKey)
			{
				l_tblWhere.PrimaryKey = new System.Data.DataColumn[] {l_tblWhere.Columns[WHERE_WHEREID],l_tblWhere.Columns[WHERE_SORTNO]};
			}
		   this.Tables.Add(l_tblWhere);
			#endregion
			
			#region "SELECT"
			System.Data.DataTable l_tblSelect = new System.Data.DataTable(TB_SELECT);
			l_tblSelect.Columns.Add(SELECT_WHEREID, typeof(string));
			l_tblSelect.Columns.Add(SELECT_NEWFIELDNAME, typeof(string));
			l_tblSelect.Columns.Add(SELECT_TABLENAME, typeof(string));
			l_tblSelect.Columns.Add(SELECT_FIELDNAME, typeof(string));
			
			l_tblSelect.Columns.Add(SELECT_FUNCTIONNAME, typeof(string));
			// Holds YesNo values as integers: 1 when distinct was requested, 0 otherwise.
			l_tblSelect.Columns.Add(SELECT_USERDISTINCT, typeof(int));
			
			l_tblSelect.Columns[SELECT_WHEREID].DefaultValue = "";
			l_tblSelect.Columns[SELECT_NEWFIELDNAME].DefaultValue = "";
			l_tblSelect.Columns[SELECT_FUNCTIONNAME].DefaultValue = "";
			l_tblSelect.Columns[SELECT_TABLENAME].DefaultValue = "";
			l_tblSelect.Columns[SELECT_FIELDNAME].DefaultValue = "";
			
		   this.Tables.Add(l_tblSelect);
			#endregion
		}
		
		
		/// <summary>
		/// Appends one select row. An empty or null alias falls back to p_FieldName as given,
		/// prefix included, so "T.Col" stays "T.Col". TableName is not set and keeps its empty
		/// default.
		/// </summary>
		private void AddSelectRow(string p_FunctionName, string p_FieldName, string p_NewFieldName, bool p_UseDistinct = false)
		{
			System.Data.DataTable l_tblSelect;
			System.Data.DataRow l_Row = null;
			
			l_tblSelect = this.Tables[TB_SELECT];
			
			if (string.IsNullOrEmpty(p_NewFieldName)){ p_NewFieldName = p_FieldName; }

			l_Row = l_tblSelect.NewRow();
			l_Row[SELECT_WHEREID] = WHEREID;
			l_Row[SELECT_NEWFIELDNAME] = p_NewFieldName;
			l_Row[SELECT_FIELDNAME] = p_FieldName;
			l_Row[SELECT_FUNCTIONNAME] = p_FunctionName;
			if (p_UseDistinct)
				l_Row[SELECT_USERDISTINCT] = YesNo.Yes;
			else
				l_Row[SELECT_USERDISTINCT] = YesNo.No;

			l_tblSelect.Rows.Add(l_Row);
			
			l_tblSelect = null;
			return;
		}
		
		/// <summary>
		/// Appends a connective or bracket row with no field and no values, and returns its SortNo.
		/// A non-empty message from funCheckRow stops the method before the row is added.
		/// </summary>
		private int AddSpecialRow(SQLOperator p_Operator)
		{
			string l_ErrorMsg;
			int l_SortNo;
			DataRow l_Row;
			DataTable l_tblWhere;
			l_ErrorMsg = "";
			l_SortNo = GetMaxSortNo() + 1;
			l_tblWhere = Tables[TB_WHERE];
			l_Row = l_tblWhere.NewRow();
			l_Row[WHERE_WHEREID] = WHEREID;
			l_Row[WHERE_SORTNO] = l_SortNo;
			l_Row[WHERE_TABLENAME] = "";
			l_Row[WHERE_FIELDNAME] = "";
			l_Row[WHERE_OPERA] = (int)p_Operator;
			l_Row[WHERE_VALUE1] = "";
			l_ErrorMsg = funCheckRow(l_Row);
			if (l_ErrorMsg != "") { throw new Exception(l_ErrorMsg); }
			l_tblWhere.Rows.Add(l_Row);
			return l_SortNo;
		}

		/// <summary>
		/// Returns the largest SortNo in tblWhere but never less than 1, so the first row added to
		/// an empty table gets 2. With rows 2, 3 and 5 it returns 5, and the next row gets 6. It
		/// scans every row on each call.
		/// </summary>
		private int GetMaxSortNo()
		{
			DataTable l_tblWhere;
			int i;
			int l_MaxNo;
			l_tblWhere = Tables[TB_WHERE];
			l_MaxNo = 1;
			if (l_tblWhere.Rows.Count > 0)
			{
				for (i = 0; i <= l_tblWhere.Rows.Count - 1; i++)
				{
					if (Conversions.ToInteger(l_tblWhere.Rows[i][WHERE_SORTNO]) > l_MaxNo)
						l_MaxNo = Conversions.ToInteger(l_tblWhere.Rows[i][WHERE_SORTNO]);
				}
			}
			l_tblWhere = null;
			return l_MaxNo;
		}
            #region "check Sub"

		/// <summary>
		/// 檢查資料
		/// </summary>
		/// <param name="p_Row">資料Row</param>
		private string funCheckRow(DataRow p_Row)
		{
			// An empty string means the row passes; callers throw an exception with any other text
			// as its message.
			return "";
		}
		#endregion
		#region "Public Function"
		/// <summary>
		/// DataSet.Clear empties both tables but keeps their columns and key, so the instance can
		/// be refilled, and SortNo numbering starts again at 2.
		/// </summary>
		public void ClearAll()
		{
			this.Clear();
			this._MappingName = null;
			this._OrderBy = "";
			this._TopNums = 0;
			this._UseDistinct = false;
		}
		
		/// <summary>
		/// AddAnd through AddBracketRight each append one structural row through AddSpecialRow. The
		/// caller decides their order, because these methods do not check bracket balance or where
		/// connectives are placed.
		/// </summary>
		public void AddAnd()
		{
			try
			{
				AddSpecialRow(SQLOperator.And);
			}
			catch (Exception ex)
			{
				throw ex;
			}
		}
		public void AddOr()
		{
			try
			{
				AddSpecialRow(SQLOperator.Or);
			}
			catch (Exception ex)
			{
				throw ex;
			}
		}
		public void AddNot()
		{
			try
			{
				AddSpecialRow(SQLOperator.Not);
			}
			catch (Exception ex)
			{
				throw ex;
			}
		}
		public void AddBracketLeft()
		{
			try
			{
				AddSpecialRow(SQLOperator.BracketLeft);
			}
			catch (Exception ex)
			{
				throw ex;
			}
		}
		public void AddBracketRight()
		{
			try
			{
				AddSpecialRow(SQLOperator.BracketRight);
			}
			catch (Exception ex)
			{
				throw ex;
			}
		}
		/// <summary>
		/// Appends one condition row after all existing rows and returns its SortNo. TableName,
		/// FieldType and OperaName keep their empty defaults, and the operator is stored as its
		/// number, for example 17 for Equal.
		/// </summary>
		public int AddRow(SQLOperator p_Operator, string p_FieldName, string p_Value1, string p_Value2 = "")
		{
			try
			{
				string l_ErrorMsg = "";
				int l_SortNo = GetMaxSortNo() + 1;
				DataTable l_tblWhere = Tables[TB_WHERE];
				DataRow l_Row = l_tblWhere.NewRow();
				l_Row[WHERE_WHEREID] = WHEREID;
				l_Row[WHERE_SORTNO] = l_SortNo;
				l_Row[WHERE_FIELDNAME] = p_FieldName;
				l_Row[WHERE_OPERA] = (int)p_Operator;
				l_Row[WHERE_VALUE1] = p_Value1;
				l_Row[WHERE_VALUE2] = p_Value2;
				l_ErrorMsg = this.funCheckRow(l_Row);
				if (l_ErrorMsg != "") { throw new Exception(l_ErrorMsg); }
				l_tblWhere.Rows.Add(l_Row);
				
				return l_SortNo;
			}
			catch (Exception ex)
			{
				throw ex;
			}
		}
		/// <summary>
		/// Appends an And row and then the condition at two consecutive SortNos, and returns the
		/// condition's SortNo; on an empty table the And gets 2 and the condition gets 3.
		/// </summary>
		public int AddAndRow(SQLOperator p_Operator, string p_FieldName, string p_Value1, string p_Value2 = "")
		{
			try
			{
				string l_ErrorMsg = "";
				DataTable l_tblWhere = Tables[TB_WHERE];
				int l_SortNo;
				DataRow l_Row;
				
				//AND
				l_SortNo = GetMaxSortNo() + 1;
				l_Row = l_tblWhere.NewRow();
				l_Row[WHERE_WHEREID] = WHEREID;
				l_Row[WHERE_SORTNO] = l_SortNo;
				l_Row[WHERE_TABLENAME] = "";
				l_Row[WHERE_FIELDNAME] = "";
				l_Row[WHERE_OPERA] = (int)SQLOperator.And;
				l_Row[WHERE_VALUE1] = "";
				l_ErrorMsg = funCheckRow(l_Row);
				if (l_ErrorMsg != "") { throw new Exception(l_ErrorMsg); }
				l_tblWhere.Rows.Add(l_Row);

				//add_row
				l_SortNo = GetMaxSortNo() + 1;
				l_Row = l_tblWhere.NewRow();
				l_Row[WHERE_WHEREID] = WHEREID;
				l_Row[WHERE_SORTNO] = l_SortNo;
				l_Row[WHERE_FIELDNAME] = p_FieldName;
				l_Row[WHERE_OPERA] = (int)p_Operator;
				l_Row[WHERE_VALUE1] = p_Value1;
				l_Row[WHERE_VALUE2] = p_Value2;
				// If this check fails, the And row added above stays in the table.
				l_ErrorMsg = this.funCheckRow(l_Row);
				if (l_ErrorMsg != "") { throw new Exception(l_ErrorMsg); }
				l_tblWhere.Rows.Add(l_Row);
				
				return l_SortNo;
			}
			catch (Exception ex)
			{
				throw ex;
			}
		}


		/// <summary>
		/// 增加Select列
		/// </summary>
		/// <param name="p_FieldName">欄位名稱，如果前面有Table名稱那會自動切掉，只取欄位名稱</param>
		/// <param name="p_NewFieldName">重新命名Select欄位名稱，如果沒給〞〟那會使用p_FieldName的名稱</param>
		public void AddSelectSpecialField(string p_FieldName, string p_NewFieldName = "")
		{
			// An alias is derived only when none is given: the text after the first dot, if that
			// dot is not the first character. "Orders.Amount" gives "Amount" and "a.b.c" gives
			// "b.c"; a name without a dot is used whole. FieldName still stores the full
			// p_FieldName, which must not be null here.
			if (string.IsNullOrEmpty(p_NewFieldName))
			{
				if (p_FieldName.IndexOf(".") > 0)
					p_NewFieldName = p_FieldName.Substring(p_FieldName.IndexOf(".") + 1);
				else
					p_NewFieldName = p_FieldName;
			}

			AddSelectRow("", p_FieldName, p_NewFieldName);
		}

		/// <summary>
		/// Uses the same alias rule as AddSelectSpecialField, and stores p_FunctionName as given in
		/// the FunctionName column.
		/// </summary>
		public void AddSelectFunctionField(string p_FunctionName, string p_FieldName, string p_NewFieldName = "")
		{
			if (string.IsNullOrEmpty(p_NewFieldName))
			{
				if (p_FieldName.IndexOf(".") > 0)
					p_NewFieldName = p_FieldName.Substring(p_FieldName.IndexOf(".") + 1);
				else
					p_NewFieldName = p_FieldName;
			}

			AddSelectRow(p_FunctionName, p_FieldName, p_NewFieldName);

		}
		/// <summary>
		/// 增加Select列
		/// </summary>
		/// <param name="p_FieldName">欄位名稱</param>
		/// <param name="p_NewFieldName">重新命名Select欄位名稱，如果沒給〞〟那會使用p_FieldName的名稱</param>
		public void AddSelectField(string p_FieldName, string p_NewFieldName = "")
		{
			try
			{
				// Unlike the two methods above, an empty alias here becomes the full field name
				// with its prefix.
				AddSelectRow("", p_FieldName, p_NewFieldName);
			}
			catch (Exception ex)
			{
				throw ex;
			}
		}
		/// <summary>
		/// 增加Select列
		/// </summary>
		/// <param name="p_FieldName">欄位名稱</param>
		/// <param name="p_NewFieldName">重新命名Select欄位名稱，如果沒給〞〟那會使用p_FieldName的名稱</param>
		/// <param name="p_FunctionName">經過Sql的Function轉換這欄</param>
		/// <param name="p_UseDistinct">是否要作distinct欄位出現</param>
		public void AddSelectAggregateField(AggregateFunction p_FunctionName, string p_FieldName, string p_NewFieldName, bool p_UseDistinct = false)
		{
			try
			{
				// The function column gets the enum member name, so AggregateFunction.SUM gives
				// "SUM"; an empty alias falls back to the full field name inside AddSelectRow.
				AddSelectRow(p_FunctionName.ToString(), p_FieldName, p_NewFieldName, p_UseDistinct);
			}
			catch (Exception ex)
			{
				throw ex;
			}
		}
		#endregion
		
		
		
          #region "複製Where物件"
		/// <summary>
		/// 複製一份Where條件（不含And、Or、Not及括號）。用來做Count時，不會給予OrderBy,Select條件
		/// </summary>
		/// <param name="p_Where">傳入clsWhere</param>
		/// <returns>複製好的clsWhere</returns>
		public static clsWhere GetSimpleWhere(clsWhere p_Where)
		{
			// A null source gives null, not an empty copy.
			if (p_Where == null) { return p_Where; }
			
			// The copy gets the keyed table but none of the source's select rows, OrderBy, TopNum,
			// UseDistinct or MappingName.
			clsWhere l_objReWhere = new clsWhere(true);
			
			DataTable tblWhere = l_objReWhere.Tables[TB_WHERE];
			DataTable tblTmp = p_Where.Tables[TB_WHERE];
			for (int i = 0; i <= tblTmp.Rows.Count - 1; i++)
			{
				// An exception for any one row, such as an Opera value that cannot convert to an
				// integer or a clash on the key, skips only that row.
				try
				{
					SQLOperator l_OperatorID = (SQLOperator)Conversions.ToInteger(tblTmp.Rows[i][WHERE_OPERA]);
					switch (l_OperatorID)
					{
						case SQLOperator.BracketLeft:
						case SQLOperator.BracketRight:
						case SQLOperator.And:
						case SQLOperator.Or:
						case SQLOperator.Not:
							break;
						default:
							{
								DataRow l_tmpRow = tblWhere.NewRow();
								l_tmpRow[WHERE_FIELDNAME] = tblTmp.Rows[i][WHERE_FIELDNAME];
								l_tmpRow[WHERE_FIELDTYPE] = tblTmp.Rows[i][WHERE_FIELDTYPE];
								l_tmpRow[WHERE_OPERA] = tblTmp.Rows[i][WHERE_OPERA];
								l_tmpRow[WHERE_OPERANAME] = tblTmp.Rows[i][WHERE_OPERANAME];
								// SortNo is kept from the source, so gaps remain where rows were
								// dropped: source rows 2, 3 and 4, with 3 an And, become 2 and 4.
								l_tmpRow[WHERE_SORTNO] = tblTmp.Rows[i][WHERE_SORTNO];
								l_tmpRow[WHERE_TABLENAME] = tblTmp.Rows[i][WHERE_TABLENAME];
								l_tmpRow[WHERE_VALUE1] = tblTmp.Rows[i][WHERE_VALUE1];
								l_tmpRow[WHERE_VALUE2] = tblTmp.Rows[i][WHERE_VALUE2];
								l_tmpRow[WHERE_WHEREID] = tblTmp.Rows[i][WHERE_WHEREID];
								tblWhere.Rows.Add(l_tmpRow);
								break;
							}
					}
				}
				catch (Exception)
				{
				}
			}
			tblTmp = null;
			// Marks all copied rows as unchanged, so the copy reports no pending changes.
			l_objReWhere.AcceptChanges();
			return l_objReWhere;
		}
		#endregion
	}
}
