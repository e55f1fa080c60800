/*
 * List item key with a parent value and selected and expanded flags.
 */
namespace Fendelor.Presentation
{
	public interface IDataListViewKey
	{
		object Value { get; set; }

		object ParentValue { get; set; }

		bool Selected { get; set; }

		bool Expanded { get; set; }
	}
}
