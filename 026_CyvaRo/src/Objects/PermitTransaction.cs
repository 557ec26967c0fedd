/*
 * Permit variant of Transaction, posted to processPermitTransaction. permitId and barcodeId join
 * the base JSON fields, and door and reader default to empty strings.
 */
namespace CyvaRo.Objects
{
    public class PermitTransaction: Transaction
    {
        public string permitId { get; set; }
        public string barcodeId { get; set; }

        // Permit transaction constructor
        public PermitTransaction(string type, long date, string door = "", string reader = "", string permitId = "", string barcodeId = "", string statusId = "") : base(type, date, door, reader, statusId)
        {
            this.permitId = permitId;
            this.barcodeId = barcodeId;
        }
    }
}
