using System;

namespace SolleFen
{
    /// <summary>
    /// Immutable record of one card read at a reader, with get-only properties set once in the
    /// constructor; marked serializable so it can be passed between components.
    /// </summary>
    [Serializable]
    public class CardAccessEventInfo
    {
        /// <summary>
        /// Numeric values are the wire codes carried in the TxnType byte; renumbering or reordering
        /// members changes how received events are read.
        /// </summary>
        public enum tCatdTxnTypes
        {     // Card Access Transaction Types
            VALID_TXN=0,    // A valid transaction
            DURESS=1,   // Valid txn with duress code entered
            INVTZ=2,    // Invalid Time zone
            INVAREA=3,  // Invalid Area
            BLOCKED=4,  // card blocked
            EXPIRED=5,  // card expired
            PASSBACK=6, // failed to meet anti-passback criteria
            PINERROR=7, // Error in PIN entry
            INVDAY=8,   // Invalid day of week/day type
            INVFC=9,    // Can be Invalid Facility Code or Credential ID
            NOCARDDB=10, // Card not found in DB
            DUALENTRY=11, // Failed dual entry
            INVISSUE=12,      // invalid issue level
            INVDEPT=13,       // invalid department
            ESCORT=14,    // Card escort log
            DELETED=15,   // card deleted
            ENROLL=16,    // Enroll card (Future)
            INOUT_ERR=17, // Location of access point not match with cardholder previous entry
            RDR_INTRLOCK=18, // Requested Access Point locked by an Interlock Station
            SVISOR_ERR=19, // Cardholder's supervisor entered wrongly or does not have supervisor rights in the system
            PIN_ENTRY=20,     // PIN toggle after normal card
            USE_EXPIRED=21,   // Card Usage Expired
            TA_ENTRY=22,      // Time Attendance in
            TA_EXIT=23,       // Time Attendance out
            //********************************************
            // TA related transactions have Q_TXN code 24
            // If the queued card event has TA status, the
            // event will be used for TA
            //********************************************
            Q_TXN=24,          // Not valid purpose, type reserved for queued txn, those valid ones ready to be generated
            INVALID_MODE=25,   // Unable to change mode for SAM
            CARDDB_FULL=26,    // cardholder data base full, cannot add new record
            EGRESS_BTN=27,     // Egress Button Access - cancel anti-passback, continue DSM
            INVALID_PIN=28,    // Invalid or empty PIN entry: Alert to the 386
            TEMPACCDELETED=29, // Temporary cards deleted by ttask in ASDK
            INVTEMPSCH=30,     // Temporary cards find incorrect schedule and deletion required
            GUARDTOURTXN=31,   // Guard Tour Transaction
            INVMODE_CHANGE=32, // invalid mode change attempt
            CARD_DB_90_FULL=33, // cards database 90% full,cannot add new record
            INVALID_SECURITY_LVL=34, // Security level check failed
            CARD_TYPE_BLOCKED=35, // Invalid card type
            INVALID_DUAL_ENTRY=36, // Invalid dual entry
            DL_STSUPDATE=37,   // DL Status Update
            CARD_PIN_UPDATE=38 // Access card with update PIN
        };
        /// <summary>
        /// cardID is not checked for null or empty, and TxnTime keeps whatever DateTimeKind the
        /// caller passes.
        /// </summary>
        public CardAccessEventInfo(string cardID, ushort SiteNo, byte ReaderNo, byte TxnType, DateTime TxnTime) 
        {
            this.SiteNo = SiteNo;
            this.CardID = cardID;
            this.ReaderNo = ReaderNo;
            // The byte is cast without a range check, so a byte outside 0..38 still yields a
            // TxnType that matches no named member rather than throwing.
            this.TxnType = (tCatdTxnTypes)TxnType;
            this.TxnTime = TxnTime;
        }

        public string CardID { get; }

        public ushort SiteNo { get; }

        public byte ReaderNo { get; }

        public tCatdTxnTypes TxnType { get;  }

        public DateTime TxnTime { get; }
    }

    [Serializable]
    public class CardHolderEventInfo
    {
        /// <summary>
        /// Values are powers of two, so they can be tested as bit flags, but ActionCode is stored
        /// as a raw byte and is never converted to this enum here.
        /// </summary>
        public enum tAction
        {
            eNEW=1, // Add a new card/record to the cardholder database
            eTEMPORARY=2, // Create a temporary card
            eREPLACED=4, // Mark card as lost/stolen and replace with a new card
            eMODIFIED=8, // Modify cardholder information
            eDELETED=16 // Delete a card/record from the cardholder database
        };
        /// <summary>
        /// With get-only properties this leaves CardID null, both IDs 0, ActionCode 0 and
        /// updatedTime DateTime.MinValue, and nothing can set them later.
        /// </summary>
        public CardHolderEventInfo()
        {
        }
        public CardHolderEventInfo(string CardID, ushort OperatorID, ushort ConsoleID, byte ActionCode, DateTime updatedTime)
        {
            this.CardID = CardID;
            this.OperatorID = OperatorID;
            this.ConsoleID = ConsoleID;
            // Stored as given: zero or a combined value such as 3 (eNEW | eTEMPORARY) is accepted
            // unchanged.
            this.ActionCode = ActionCode;
            this.updatedTime = updatedTime;
        }
        /// <summary>
        /// Acsess Card ID
        /// </summary>
        public string CardID { get; }
        public ushort OperatorID { get; }
        public ushort ConsoleID { get; }
        public byte ActionCode { get; }
        public DateTime updatedTime { get; }
    }
}
