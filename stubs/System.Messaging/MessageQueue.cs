// Stands in for MSMQ's System.Messaging: a queue is a folder under MSMQ_ROOT (default <temp>/msmq),
// ".\private$\name" becomes <root>/private$/name, one file per message, oldest first.
using System.Diagnostics;
using System.IO;
using System.Linq;
using System.Threading;
using System.Threading.Tasks;

namespace System.Messaging
{
	public delegate void PeekCompletedEventHandler(object sender, PeekCompletedEventArgs e);

	public class PeekCompletedEventArgs : EventArgs
	{
		internal PeekCompletedEventArgs(IAsyncResult result) { AsyncResult = result; }
		public IAsyncResult AsyncResult { get; }
	}

	public class MessageQueue : IDisposable
	{
		private readonly string _dir;
		private CancellationTokenSource _cts = new CancellationTokenSource();

		public MessageQueue(string path) { _dir = Folder(path); }

		public event PeekCompletedEventHandler PeekCompleted;
		public IMessageFormatter Formatter { get; set; } = new XmlMessageFormatter();
		public MessagePropertyFilter MessageReadPropertyFilter { get; } = new MessagePropertyFilter();
		public bool Transactional => File.Exists(Path.Combine(_dir, "transactional"));
		public bool CanRead => Directory.Exists(_dir);
		public bool CanWrite => Directory.Exists(_dir);

		internal static string Folder(string path)
		{
			var sRoot = Environment.GetEnvironmentVariable("MSMQ_ROOT");
			if (string.IsNullOrEmpty(sRoot)) sRoot = Path.Combine(Path.GetTempPath(), "msmq");
			var parts = path.ToLowerInvariant().Split('\\');
			return Path.Combine(new[] { sRoot }.Concat(parts.Skip(1)).ToArray());
		}

		public static bool Exists(string path) => Directory.Exists(Folder(path));
		public static MessageQueue Create(string path) => Create(path, false);
		public static MessageQueue Create(string path, bool transactional)
		{
			var sDir = Folder(path);
			Directory.CreateDirectory(sDir);
			if (transactional) File.WriteAllText(Path.Combine(sDir, "transactional"), "");
			return new MessageQueue(path);
		}
		public static void Delete(string path) => Directory.Delete(Folder(path), true);

		public void Send(Message msg) => Send(msg, null);
		public void Send(Message msg, MessageQueueTransaction transaction)
		{
			msg.Formatter.Write(msg, msg.Body);
			var sName = Path.Combine(_dir, DateTime.UtcNow.Ticks.ToString("D19") + "-" + Guid.NewGuid().ToString("N"));
			using (var w = new BinaryWriter(File.Create(sName + ".tmp")))
			{
				// Only AppSpecific and the body reach the file, so no other message property that
				// MSMQ would carry is there when the message is read.
				w.Write(msg.AppSpecific);
				w.Write(msg.Data);
			}
			if (transaction == null) File.Move(sName + ".tmp", sName + ".msg");
			else transaction.Add(() => File.Move(sName + ".tmp", sName + ".msg"), () => File.Delete(sName + ".tmp"));
		}

		internal string[] Files() => Directory.GetFiles(_dir, "*.msg").OrderBy(s => s, StringComparer.Ordinal).ToArray();

		internal Message Read(string sFile)
		{
			var data = File.ReadAllBytes(sFile);
			// With the filter's AppSpecific off, the message reports 0, whereas System.Messaging
			// throws when a property left out of the filter is read.
			return new Message
			{
				AppSpecific = MessageReadPropertyFilter.AppSpecific ? BitConverter.ToInt32(data, 0) : 0,
				Data = data.Skip(4).ToArray(),
				Formatter = Formatter
			};
		}

		// Claims the file by renaming it; the transaction deletes it on Commit or puts it back on Abort (a queue deleted
		// meanwhile has nothing to put back).
		internal Message Take(string sFile, MessageQueueTransaction transaction)
		{
			var sTaken = Path.ChangeExtension(sFile, ".rcv");
			try { File.Move(sFile, sTaken); }
			catch (IOException) { return null; }
			var msg = Read(sTaken);
			if (transaction == null) File.Delete(sTaken);
			else transaction.Add(() => File.Delete(sTaken), () => { if (File.Exists(sTaken)) File.Move(sTaken, sFile); });
			return msg;
		}

		internal Message Receive(TimeSpan timeout, MessageQueueTransaction transaction)
		{
			var dtEnd = timeout == TimeSpan.MaxValue ? DateTime.MaxValue : DateTime.UtcNow + timeout;
			do
			{
				foreach (var sFile in Files())
				{
					var msg = Take(sFile, transaction);
					if (msg != null) return msg;
				}
				Thread.Sleep(50);
			} while (DateTime.UtcNow < dtEnd);
			return null;
		}

		public Message Receive(MessageQueueTransaction transaction) => Receive(TimeSpan.MaxValue, transaction);

		public IAsyncResult BeginPeek()
		{
			var token = _cts.Token;
			// On a thread of its own: a peek waits as long as the queue stays empty and would hold a pool thread all that time.
			var task = Task.Factory.StartNew(() =>
			{
				while (true)
				{
					token.ThrowIfCancellationRequested();
					foreach (var sFile in Files())
					{
						try { return Read(sFile); }
						catch (IOException) { }
					}
					Thread.Sleep(50);
				}
			}, token, TaskCreationOptions.LongRunning, TaskScheduler.Default);
			task.ContinueWith(t => PeekCompleted?.Invoke(this, new PeekCompletedEventArgs(t)), TaskContinuationOptions.OnlyOnRanToCompletion);
			return task;
		}

		public Message EndPeek(IAsyncResult asyncResult) => ((Task<Message>)asyncResult).Result;

		// An Allow entry giving Everyone all rights opens the queue's folder to every user of the machine.
		public void SetPermissions(AccessControlList dacl)
		{
			// Only an Allow entry giving Everyone generic All rights has an effect, and only where
			// paths use '/'. Other entries, MessageQueueAccessControlEntry ones included, are
			// ignored, while System.Messaging applies every entry of the list.
			foreach (AccessControlEntry ace in dacl)
				if (ace.EntryType == AccessControlEntryType.Allow && ace.GenericAccessRights == GenericAccessRights.All && ace.Trustee.Name == "Everyone" && Path.DirectorySeparatorChar == '/')
					Process.Start("chmod", "-R a+rwX \"" + _dir + "\"").WaitForExit();
		}

		public MessageEnumerator GetMessageEnumerator2() => new MessageEnumerator(this);

		public void Close()
		{
			_cts.Cancel();
			_cts = new CancellationTokenSource();
		}

		public void Dispose() => Close();
	}
}
