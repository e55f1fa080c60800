/*
 * Carries a presenter error as event data: a message for the user, and also the exception when one
 * caused it.
 */
using System;

namespace Fendelor.Presentation
{
	/// <summary>
	/// Summary description for PresenterErrorEventArgs.
	/// </summary>
	public class PresenterErrorEventArgs : EventArgs
	{
		public string UserMessage
		{
			get;
			set;
		}

		public Exception PresenterException
		{
			get;
			set;
		}

		public PresenterErrorEventArgs(string message)
		{
			UserMessage = message;
		}

		/// <summary>
		/// UserMessage is taken from the exception's own message.
		/// </summary>
		public PresenterErrorEventArgs(Exception exception)
		{
			PresenterException = exception;
			UserMessage = exception.Message;
		}
	}
}
