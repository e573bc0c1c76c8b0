/*
 * Provides a read-only collection of update information and the completion arguments for an update
 * check, which carry a boolean result.
 */
using System;
using System.ComponentModel;

namespace LannoRex.Api;

public class AvailableUpdateCollection : System.Collections.ObjectModel.ReadOnlyCollection<UpdateInformation>
{
	internal AvailableUpdateCollection(UpdateInformation[] updates) : base(updates)
	{ }
}

public class CheckForUpdateCompletedEventArgs : AsyncCompletedEventArgs
{
	private bool result;

	internal CheckForUpdateCompletedEventArgs(Exception error, bool cancelled, object userState, bool result) : base(error, cancelled, userState) => this.result = result;

	public bool Result
	{
		get
		{
			// Rethrows a stored error or cancellation before the result can be read.
			RaiseExceptionIfNecessary();
			return result;
		}
	}
}
