/*
 * Two sort directions; Ascending is the default zero value.
 */
namespace Fendelor.Enums
{
	public enum SortOrder
	{
		Ascending,
		Descending
	}
}
