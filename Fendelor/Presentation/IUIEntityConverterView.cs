/*
 * View holding a settable collection of entities of ConvertedType.
 */
using System.Collections.ObjectModel;

namespace Fendelor.Presentation
{
	public interface IUIEntityConverterView<ConvertedType>
	{
		Collection<ConvertedType> ConvertedEntities { get; set; }
	}
}
