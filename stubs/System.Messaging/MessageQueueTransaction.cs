// Stands in for MSMQ's System.Messaging: a transaction holds back sends until Commit and returns
// received messages to their queue on Abort (or on Dispose when neither was called).
using System.Collections.Generic;

namespace System.Messaging
{
	public class MessageQueueTransaction : IDisposable
	{
		private readonly List<Action> _commit = new List<Action>(), _abort = new List<Action>();

		internal void Add(Action commit, Action abort)
		{
			_commit.Add(commit);
			_abort.Add(abort);
		}

		public void Begin()
		{
			_commit.Clear();
			_abort.Clear();
		}
		public void Commit() => Finish(_commit);
		public void Abort() => Finish(_abort);
		public void Dispose() => Abort();

		private void Finish(List<Action> actions)
		{
			foreach (var a in actions) a();
			_commit.Clear();
			_abort.Clear();
		}
	}
}
