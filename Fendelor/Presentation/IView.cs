/*
 * Base view contract: a user Guid and alerts from a message or an exception.
 */
using System;

namespace Fendelor.Presentation
{
	public interface IView
	{
		Guid UserId { get; set; }

		void Alert(string message);

		void Alert(Exception exception);
	}
}
