// Stands in for System.Messaging's message enums that System.ServiceModel's MSMQ integration types name in their
// fields: without them loading those types fails, and so does any scan of the loaded types (Web API's controller
// lookup in 026's event endpoint).
namespace System.Messaging
{
	public enum AcknowledgeTypes { None = 0 }
	public enum Acknowledgment { None = 0 }
	public enum MessageType { Normal = 2 }
	public enum MessagePriority { Normal = 3 }
	public enum MessageQueueErrorCode { IOTimeout = -1072824293 }

	// What a queue call throws when it fails, as a receive that times out.
	public class MessageQueueException : Exception
	{
		public MessageQueueException(MessageQueueErrorCode code) : base(code.ToString()) { MessageQueueErrorCode = code; }
		public MessageQueueErrorCode MessageQueueErrorCode { get; }
	}
}
