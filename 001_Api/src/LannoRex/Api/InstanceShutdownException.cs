/*
 * An exception type for instance shutdown, offering the standard constructors for no message, a
 * message, an inner exception and serialization.
 */
using System;
using System.Runtime.Serialization;

namespace LannoRex.Api;

[Serializable]
public class InstanceShutdownException : System.Exception
{
	public InstanceShutdownException()
	{
	}

	public InstanceShutdownException(string message) : base(message)
	{
	}

	public InstanceShutdownException(string message, Exception ex) : base(message, ex)
	{
	}

	protected InstanceShutdownException(SerializationInfo info, StreamingContext context) : base(info, context)
	{
	}
}
