/*
 * An exception type for download failures, with the standard constructors for no message, a
 * message, an inner exception and serialization.
 */
using System;
using System.Runtime.Serialization;

namespace LannoRex.Api;

[Serializable]
public class DownloadException : System.Exception
{
	public DownloadException()
	{ }

	public DownloadException(string message) : base(message)
	{ }

	public DownloadException(string message, Exception inner) : base(message, inner)
	{ }

	protected DownloadException(SerializationInfo info, StreamingContext context) : base(info, context)
	{ }
}
