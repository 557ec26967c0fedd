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

		// When the cursor is at the end of the queue, or another reader took its message, waits up to timeout for the
		// next and throws IOTimeout when none comes.
		public Message RemoveCurrent(TimeSpan timeout, MessageQueueTransaction transaction)
		{
			var msg = (_current == null ? null : _queue.Take(_current, transaction)) ?? _queue.Receive(timeout, transaction)
				?? throw new MessageQueueException(MessageQueueErrorCode.IOTimeout);
			_current = null;
			return msg;
		}

		public void Dispose() => Reset();
	}
}
