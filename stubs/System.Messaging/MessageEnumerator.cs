// Stands in for MSMQ's System.Messaging: a cursor over the message files of a queue, oldest first.
using System.Linq;

namespace System.Messaging
{
	public class MessageEnumerator : IDisposable
	{
		private readonly MessageQueue _queue;
		private string _current, _last;

		internal MessageEnumerator(MessageQueue queue) { _queue = queue; }

		public bool MoveNext()
		{
			_current = _queue.Files().FirstOrDefault(s => _last == null || string.CompareOrdinal(s, _last) > 0);
			if (_current != null) _last = _current;
			return _current != null;
		}

		public void Reset() => _current = _last = null;

		// Null when the cursor is on no message; when another reader took it, waits up to timeout for the next.
		public Message RemoveCurrent(TimeSpan timeout, MessageQueueTransaction transaction)
		{
			if (_current == null) return null;
			var msg = _queue.Take(_current, transaction) ?? _queue.Receive(timeout, transaction);
			_current = null;
			return msg;
		}

		public void Dispose() => Reset();
	}
}
