/*
 * Base request body for CYVELIN transactions; JsonConvert serializes these lower-camel properties
 * as the POST body's keys. The constructor sets channelId to a fixed value, maps door to
 * terminalId and reader to readerId, and stores date unchanged.
 */
namespace CyvaRo.Objects
{
    public abstract class Transaction
    {
        public string channelId { get; set; }
        public string transactionType { get; set; }
        public string terminalId { get; set; }
        public string readerId { get; set; }
        public long transactionDate { get; set; }
        public string statusId { get; set; }

        public Transaction(string type, long date, string door = "", string reader = "", string status = "")
        {
            this.channelId = "6";
            this.transactionType = type;
            this.terminalId = door;
            this.readerId = reader;
            this.transactionDate = date;
            this.statusId = status;

        }
    }
}
