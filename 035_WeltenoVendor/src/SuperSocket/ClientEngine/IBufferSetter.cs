using System;

namespace SuperSocket.ClientEngine;

/// <summary>
/// An abstract interface defines that the implementation class can accept buffer and use it.
/// </summary>
public interface IBufferSetter
{
	/// <summary>
	/// Sets the buffer.
	/// </summary>
	void SetBuffer(ArraySegment<byte> bufferSegment);
}
