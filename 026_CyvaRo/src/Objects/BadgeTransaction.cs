/*
 * Badge variant of Transaction that ProcessTransaction posts to processBadgeTransaction. Its
 * badgeId, badgeVersion and cardId become JSON keys beside the base fields, and badgeId and cardId
 * default to empty strings.
 */
namespace CyvaRo.Objects
{
    public class BadgeTransaction: Transaction
    {
        public string badgeId { get; set; }
        public string badgeVersion { get; set; }
        // Optional
        public string cardId { get; set; }

        // Normal badge transaction constructor
        public BadgeTransaction(string type, long date, string badgeVersion, string door, string reader, string badgeId = "", string cardId = "", string statusId = "") : base(type, date, door, reader, statusId)
        {
            this.badgeId = badgeId;
            this.badgeVersion = badgeVersion;
            this.cardId = cardId;
        }
    }
}
