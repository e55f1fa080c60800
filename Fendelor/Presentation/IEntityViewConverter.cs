/*
 * Converts a collection of T items into a collection of U.
 */
using System.Collections.ObjectModel;

namespace Fendelor.Presentation
{
	public interface IEntityViewConverter<T, U>
	{
		Collection<U> ConvertData(Collection<T> InputCollection);
	}
}
