/*
 * xUnit tests that fill clsWhere and clsSQLOperator through their public methods and then read the
 * resulting DataTable rows back. They check what GetSimpleWhere copies, and how each
 * clsSQLOperator fill method filters and orders operators.
 */
using System.Collections.Generic;
using System.Data;
using System.Linq;
using Xunit;

namespace ZALRAVEX.Query.Tests
{
	public class QueryTests
	{
		private static List<int> Ids(clsSQLOperator p_Data)
		{
			// The ID column is typed int, so each cell unboxes straight to int.
			return p_Data.Tables[clsSQLOperator.SQLOPERATOR_TABLE].Rows.Cast<DataRow>()
				.Select(r => (int)r[clsSQLOperator.SQLOPERATOR_ID]).ToList();
		}

		[Fact]
		public void GetSimpleWhereKeepsOnlyTheConditionRows()
		{
			clsWhere l_Where = new clsWhere();
			l_Where.AddBracketLeft();
			l_Where.AddRow(SQLOperator.Equal, "Name", "a");
			l_Where.AddOr();
			l_Where.AddNot();
			l_Where.AddRow(SQLOperator.Between, "Age", "1", "9");
			l_Where.AddBracketRight();
			l_Where.AddAndRow(SQLOperator.Like, "Dept", "x");
			l_Where.OrderBy = "Name";

			clsWhere l_Simple = clsWhere.GetSimpleWhere(l_Where);

			var l_Rows = l_Simple.tblWhere.Rows.Cast<DataRow>().ToList();
			Assert.Equal(new[] { "Name", "Age", "Dept" }, l_Rows.Select(r => (string)r[clsWhere.WHERE_FIELDNAME]));
			// GetMaxSortNo starts at 1, so the rows run 2 (bracket), 3 (Name), 4 (Or), 5 (Not), 6
			// (Age), 7 (bracket), 8 (And), 9 (Dept); only 3, 6 and 9 survive the copy.
			Assert.Equal(new[] { 3, 6, 9 }, l_Rows.Select(r => (int)r[clsWhere.WHERE_SORTNO]));
			Assert.Equal("9", l_Rows[1][clsWhere.WHERE_VALUE2]);
			// OrderBy is not copied, and the getter turns the copy's null into "".
			Assert.Equal("", l_Simple.OrderBy);
			Assert.Null(clsWhere.GetSimpleWhere(null));
		}

		[Fact]
		public void CreateDataGivesTheComparisonsLessTheExceptList()
		{
			clsSQLOperator l_Data = new clsSQLOperator();
			l_Data.CreateData(new List<SQLOperator> { SQLOperator.In, SQLOperator.Equal });

			List<int> l_Ids = Ids(l_Data);
			// 17 operators less the 5 grouping and logical ones leaves 12; removing In and Equal
			// leaves 10.
			Assert.Equal(10, l_Ids.Count);
			Assert.DoesNotContain((int)SQLOperator.In, l_Ids);
			Assert.DoesNotContain((int)SQLOperator.Equal, l_Ids);
			Assert.All(l_Ids, id => Assert.True(id >= 11));
		}

		[Fact]
		public void CreateDataAllGivesEveryOperatorWithItsName()
		{
			clsSQLOperator l_Data = new clsSQLOperator();
			l_Data.CreateDataAll();

			Assert.Equal(17, Ids(l_Data).Count);
			// Rows.Find works only because the default constructor set the ID primary key.
			DataRow l_Row = l_Data.Tables[clsSQLOperator.SQLOPERATOR_TABLE].Rows.Find((int)SQLOperator.OverEqual);
			Assert.Equal(">=", l_Row[clsSQLOperator.SQLOPERATOR_NAME]);
			// A second fill repeats every ID, so the primary key rejects it.
			Assert.Throws<ConstraintException>(() => l_Data.CreateDataAll());
		}

		[Fact]
		public void CreateDataByListKeepsTheListOrderAndSkipsUnknownValues()
		{
			clsSQLOperator l_Data = new clsSQLOperator();
			// The cast value 99 has no entry in NameDictionary and is skipped, with no gap in
			// SortNo.
			l_Data.CreateDataByList(new List<SQLOperator> { SQLOperator.NotIn, (SQLOperator)99, SQLOperator.BracketLeft });

			Assert.Equal(new[] { (int)SQLOperator.NotIn, (int)SQLOperator.BracketLeft }, Ids(l_Data));
		}
	}
}
