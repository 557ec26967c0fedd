// Stands in for MSMQ's System.Messaging: the access list that MessageQueue.SetPermissions applies.
using System.Collections;

namespace System.Messaging
{
	public enum GenericAccessRights { All = 1 << 28 }
	public enum StandardAccessRights { All = 0x001F0000 }
	public enum AccessControlEntryType { Allow = 1 }

	public class Trustee
	{
		public Trustee(string name) { Name = name; }
		public string Name { get; }
	}

	public class AccessControlEntry
	{
		/// <summary>
		/// The standard rights argument is dropped and no StandardAccessRights property keeps it,
		/// unlike System.Messaging, whose entry exposes it.
		/// </summary>
		public AccessControlEntry(Trustee trustee, GenericAccessRights genericAccessRights, StandardAccessRights standardAccessRights, AccessControlEntryType entryType)
		{
			Trustee = trustee;
			GenericAccessRights = genericAccessRights;
			EntryType = entryType;
		}
		public Trustee Trustee { get; }
		public GenericAccessRights GenericAccessRights { get; }
		public AccessControlEntryType EntryType { get; }
	}

	[Flags]
	public enum MessageQueueAccessRights { WriteMessage = 4, GetQueueProperties = 32 }

	// An entry of queue-specific rights; it grants no generic or standard rights.
	public class MessageQueueAccessControlEntry : AccessControlEntry
	{
		public MessageQueueAccessControlEntry(Trustee trustee, MessageQueueAccessRights rights, AccessControlEntryType entryType)
			: base(trustee, 0, 0, entryType)
		{
			MessageQueueAccessRights = rights;
		}
		public MessageQueueAccessRights MessageQueueAccessRights { get; set; }
	}

	public class AccessControlList : CollectionBase
	{
		public int Add(AccessControlEntry entry) => List.Add(entry);
	}
}
