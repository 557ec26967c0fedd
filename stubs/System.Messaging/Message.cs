// Stands in for MSMQ's System.Messaging: a message, the property filter of reads, and the body formatters.
using System.IO;
using System.Linq;
using System.Runtime.Serialization.Formatters.Binary;
using System.Xml;
using System.Xml.Serialization;

namespace System.Messaging
{
	public class Message : IDisposable
	{
		private object _body;

		public Message() { }
		public Message(object body) { _body = body; }
		// Holds no handle of its own here.
		public void Dispose() { }

		internal byte[] Data;
		public IMessageFormatter Formatter { get; set; } = new XmlMessageFormatter();
		public int AppSpecific { get; set; }
		/// <summary>
		/// Stored only: every sent message lands in a file whatever this says, while MSMQ keeps
		/// non-recoverable messages in memory, where a restart loses them.
		/// </summary>
		public bool Recoverable { get; set; }

		public object Body
		{
			get { return _body ?? (Data == null ? null : _body = Formatter.Read(this)); }
			set { _body = value; }
		}
	}

	public class MessagePropertyFilter
	{
		public bool AppSpecific { get; set; }
	}

	public interface IMessageFormatter
	{
		object Read(Message message);
		void Write(Message message, object obj);
	}

	public class XmlMessageFormatter : IMessageFormatter
	{
		private readonly Type[] _types;

		public XmlMessageFormatter() : this(new Type[0]) { }
		public XmlMessageFormatter(Type[] targetTypes) { _types = targetTypes; }

		public object Read(Message message)
		{
			foreach (var t in _types)
			{
				var ser = new XmlSerializer(t);
				using (var r = XmlReader.Create(new MemoryStream(message.Data)))
					if (ser.CanDeserialize(r)) return ser.Deserialize(r);
			}
			throw new InvalidOperationException("Cannot deserialize the message passed as an argument. Cannot recognize the serialization format.");
		}

		public void Write(Message message, object obj)
		{
			var ms = new MemoryStream();
			new XmlSerializer(obj.GetType()).Serialize(ms, obj);
			message.Data = ms.ToArray();
		}
	}

	public class BinaryMessageFormatter : IMessageFormatter
	{
		public object Read(Message message) => new BinaryFormatter().Deserialize(new MemoryStream(message.Data));

		public void Write(Message message, object obj)
		{
			var ms = new MemoryStream();
			new BinaryFormatter().Serialize(ms, obj);
			message.Data = ms.ToArray();
		}
	}
}
