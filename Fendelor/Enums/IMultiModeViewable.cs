/*
 * Lets a view switch mode, typed by an enum-like value type.
 */
using System;

namespace Fendelor.Enums
{
	public interface IMultiModeViewable<EnumType> where EnumType : struct, IComparable, IFormattable, IConvertible
	{
		void SetMode(EnumType mode);
	}
}
