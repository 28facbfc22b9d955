/*
 * Enumerations for query building: aggregate function names, sort direction, operators whose
 * numeric values are stored in condition rows, and an internal yes/no flag stored as 1 or 0.
 */
namespace ZALRAVEX.Query
{
	[System.CLSCompliant(true)]
	public enum AggregateFunction
	{
		AVG,
		COUNT,
		MAX,
		MIN,
		SUM
	}
	[System.CLSCompliant(true)]
	public enum OrderBy
	{
		ASC,
		DESC
	}
	[System.CLSCompliant(true)]
	public enum SQLOperator
	{
		/// <summary>
		/// Values 0 to 4 are connectives and brackets, and 11 to 22 are field comparisons;
		/// CreateData and GetSimpleWhere drop the first group.
		/// </summary>
		And = 0,
		Or = 1,
		Not = 2,
		BracketLeft = 3,
		BracketRight = 4,
		Between = 11,
		In = 12,
		NotIn = 13,
		Like = 14,
		LikeLeft = 15,
		LikeRight = 16,
		Equal = 17,
		Over = 18,
		OverEqual = 19,
		Under = 20,
		UnderEqual = 21,
		NotEqual = 22
	}
	[System.CLSCompliant(true)]
	internal enum YesNo
	{
		Yes = 1,
		No = 0
	}
}
