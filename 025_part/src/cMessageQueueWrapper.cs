/*
 * Opens a message queue by path, creating the queue first when it does not exist. When asked, it
 * replaces the queue's permissions so that every user may write messages and read queue
 * properties.
 */
using System.Linq;
using System.Messaging;

public class cMessageQueueWrapper
{
    public static MessageQueue CreateOrModifyMessageQueue(string sQueueName, bool bAllPermissions)
    {
        if (!MessageQueue.Exists(sQueueName))
        {
             MessageQueue.Create(sQueueName);
        }

        MessageQueue objMQ = new MessageQueue(sQueueName);
        if (bAllPermissions)
        {
            AccessControlList lst = new AccessControlList();
            AccessControlEntry ace = new MessageQueueAccessControlEntry(new Trustee("Everyone"), MessageQueueAccessRights.WriteMessage | MessageQueueAccessRights.GetQueueProperties, AccessControlEntryType.Allow);
            lst.Add(ace);
            objMQ.SetPermissions(lst);


        }
        return objMQ;
    }
}
