/*
 * Builds a DataSet holding one operator lookup table, with one row per operator giving its ID,
 * display text and a running sort number. The constructor creates the table schema with ID as the
 * primary key, and one of the three fill methods then adds rows, taking each display text from the
 * shared NameDictionary map. CreateDataAll lists every mapped operator, CreateData lists only the
 * comparison operators minus an exclusion list, and CreateDataByList follows an order given by the
 * caller.
 */
using System.Collections.Generic;

namespace ZALRAVEX.Query
{
	[System.Diagnostics.DebuggerNonUserCode()]
	[System.CLSCompliant(true)]
	public class clsSQLOperator : System.Data.DataSet
	{
		
		/// <summary>
		/// Deserialization constructor: the table comes from the serialized data, so
		/// createDataTables is not run here and v_MakeKey stays false.
		/// </summary>
		public clsSQLOperator(System.Runtime.Serialization.SerializationInfo info, System.Runtime.Serialization.StreamingContext context) : base(info, context)
		{
		}
		
		public clsSQLOperator() : base()
		{
			// Always builds the schema with the ID primary key, so a second row for the same
			// operator is rejected by every fill method.
			this.v_MakeKey = true;
			createDataTables(this.v_MakeKey);
		}
		
		private bool v_MakeKey;
		
		#region " Defines Name Constants "
		
		public const string SQLOPERATOR_TABLE = "tblSQLOperator";
		public const string SQLOPERATOR_ID = "ID";
		public const string SQLOPERATOR_NAME = "Name";
		public const string SQLOPERATOR_SORTNO = "SortNo";
		public const string SQLOPERATOR_ISSINGLE = "IsSingle";
		
		#endregion
		
		/// <summary>
		/// Adds tblSQLOperator with four columns; new rows default to SortNo 0 and IsSingle false,
		/// and none of the fill methods set IsSingle.
		/// </summary>
		private void createDataTables(bool p_MakeKey)
		{
			System.Data.DataTable l_tblSQLOperator = new System.Data.DataTable(SQLOPERATOR_TABLE);
			l_tblSQLOperator.Columns.Add(SQLOPERATOR_ID, typeof(int));
			l_tblSQLOperator.Columns.Add(SQLOPERATOR_NAME, typeof(string));
			l_tblSQLOperator.Columns.Add(SQLOPERATOR_SORTNO, typeof(int));
			l_tblSQLOperator.Columns.Add(SQLOPERATOR_ISSINGLE, typeof(bool));
			
			l_tblSQLOperator.Columns[SQLOPERATOR_ISSINGLE].DefaultValue = false;
			l_tblSQLOperator.Columns[SQLOPERATOR_SORTNO].DefaultValue = 0;
			
			if (v_MakeKey)
			{
				l_tblSQLOperator.PrimaryKey = new System.Data.DataColumn[] {l_tblSQLOperator.Columns[SQLOPERATOR_ID]};
			}
			this.Tables.Add(l_tblSQLOperator);
		}

        #region " 字典維護 "
        /// <summary>
        /// Lazily filled on first access and shared by all instances; the first-access check is not
        /// locked, but the dictionary is published only once it is filled.
        /// </summary>
        private static Dictionary<SQLOperator, string> _NameDictionary;

        public static Dictionary<SQLOperator, string> NameDictionary
        {
            get
            {
                if (_NameDictionary == null)
                {
                    // The keys cover all 17 SQLOperator members, so ContainsKey fails only for
                    // values outside the enum.
                    Dictionary<SQLOperator, string> l_NameDictionary = new Dictionary<SQLOperator, string>();
                    l_NameDictionary.Add(SQLOperator.Equal, "=");
                    l_NameDictionary.Add(SQLOperator.NotEqual, "<>");
                    l_NameDictionary.Add(SQLOperator.Over, ">");
                    l_NameDictionary.Add(SQLOperator.OverEqual, ">=");
                    l_NameDictionary.Add(SQLOperator.Under, "<");
                    l_NameDictionary.Add(SQLOperator.UnderEqual, "<=");
                    l_NameDictionary.Add(SQLOperator.Between, "介于");
                    l_NameDictionary.Add(SQLOperator.Like, "包含");
                    l_NameDictionary.Add(SQLOperator.LikeLeft, "左包含");
                    l_NameDictionary.Add(SQLOperator.LikeRight, "右包含");
                    l_NameDictionary.Add(SQLOperator.In, "存在于");
                    l_NameDictionary.Add(SQLOperator.NotIn, "不存在于");
                    l_NameDictionary.Add(SQLOperator.And, "并且");
                    l_NameDictionary.Add(SQLOperator.Or, "或者");
                    l_NameDictionary.Add(SQLOperator.BracketLeft, "(");
                    l_NameDictionary.Add(SQLOperator.BracketRight, ")");
                    l_NameDictionary.Add(SQLOperator.Not, "不");
                    _NameDictionary = l_NameDictionary;
                }

                return _NameDictionary;
            }
        }
        #endregion

        #region " 產生資料 "
        /// <summary>
        /// Adds one row per mapped operator in the dictionary's enumeration order, numbering SortNo
        /// from 0, so the 17 entries get 0 to 16. The ID column holds the operator's numeric value,
        /// for example 17 for Equal. Calling this twice on one instance, or after another fill
        /// method, repeats an ID and the primary key throws.
        /// </summary>
        public void CreateDataAll()
        {
            int l_SortNo = 0;
            
            foreach (var l_OperatorID in NameDictionary.Keys)
            {
                System.Data.DataRow l_NewRow = Tables[SQLOPERATOR_TABLE].NewRow();
                l_NewRow[SQLOPERATOR_ID] = l_OperatorID;
                l_NewRow[SQLOPERATOR_NAME] = NameDictionary[l_OperatorID];
                l_NewRow[SQLOPERATOR_SORTNO] = l_SortNo++;
                
                Tables[SQLOPERATOR_TABLE].Rows.Add(l_NewRow);
            }
        }

        /// <summary>
        /// Adds only the 12 comparison operators, skipping connectives, brackets and anything in
        /// p_ExceptList, which must not be null. SortNo grows only for added rows, so the numbers
        /// have no gaps: excluding Equal gives 0 to 10 for the remaining 11 comparisons.
        /// </summary>
        public void CreateData(List<SQLOperator> p_ExceptList)
        {
            int l_SortNo = 0;

            foreach (var l_OperatorID in NameDictionary.Keys)
            {
                if (p_ExceptList.Contains(l_OperatorID) == false)
                {
                    // These five operators join or group conditions and are not tests on a field,
                    // so they never appear in this list.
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
                                System.Data.DataRow l_NewRow = Tables[SQLOPERATOR_TABLE].NewRow();
                                l_NewRow[SQLOPERATOR_ID] = l_OperatorID;
                                l_NewRow[SQLOPERATOR_NAME] = NameDictionary[l_OperatorID];
                                l_NewRow[SQLOPERATOR_SORTNO] = l_SortNo++;

                                Tables[SQLOPERATOR_TABLE].Rows.Add(l_NewRow);
                                break;
                            }
                    }
                }
            }
        }

        /// <summary>
        /// Adds rows in the order of p_List, so the caller decides SortNo; values with no
        /// dictionary entry are skipped without using up a number. An operator repeated in p_List
        /// adds a second row with the same ID, which the primary key rejects with an exception.
        /// </summary>
        public void CreateDataByList(List<SQLOperator> p_List)
        {
            int l_SortNo = 0;

            foreach (var l_OperatorID in p_List)
            {
                if (NameDictionary.ContainsKey(l_OperatorID))
                {
                    System.Data.DataRow l_NewRow = Tables[SQLOPERATOR_TABLE].NewRow();
                    l_NewRow[SQLOPERATOR_ID] = l_OperatorID;
                    l_NewRow[SQLOPERATOR_NAME] = NameDictionary[l_OperatorID];
                    l_NewRow[SQLOPERATOR_SORTNO] = l_SortNo++;

                    Tables[SQLOPERATOR_TABLE].Rows.Add(l_NewRow);
                }
            }
        }
        #endregion
    }
}
