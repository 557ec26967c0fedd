/*
 * Wraps a WCF duplex proxy so the outer service interface can call the remote XPressEntry API.
 * Each method passes its arguments unchanged to the base class's Channel and returns the reply,
 * and WCF copies back any ref values the service set. Most calls use the IXPressEntryAPI contract
 * directly, while the muster and health-check calls first cast the same channel to another
 * contract. The events keep their handler lists in backing delegate fields through explicit add
 * and remove accessors. Callbacks are dispatched with no synchronization context and with
 * ConcurrencyMode.Multiple, so calls and handlers may run on several threads at once.
 */
using System;
using System.Security.Cryptography.X509Certificates;
using System.ServiceModel;
using System.Security.Cryptography;
using static System.Threading.Thread;
using System.Threading;
using System.Collections.Concurrent;
using Ralvaria;
using Ralvaria.Models;
using static Ralvaria.Models.modXPEModelDataTypes;
using static System.Security.Cryptography.X509Certificates.X509Store;
using System.ServiceModel.Security;
using Ralvaria.Utilities;
using XPressEntry;

namespace XPressEntryAPIServiceInterface
{
        [CallbackBehavior(IncludeExceptionDetailInFaults = true, UseSynchronizationContext = false, ConcurrencyMode = ConcurrencyMode.Multiple)]
        public partial class cXPressEntryAPIServiceInterface : IXPressEntryAPI, IXPressEntryAPICallbacks, IXPressEntryEventsCallbacks, IRalvariaRFIDCallbacks, IDisposable
        {
                [CallbackBehavior(UseSynchronizationContext = false, ConcurrencyMode = ConcurrencyMode.Multiple)]
                private partial class XPressEntryAPIClient : DuplexClientBase<IXPressEntryAPI>, IXPressEntryAPI
                {
                        /// <summary>
                        /// Returns the occupants of the listed zones as the service builds them.
                        /// The list, filter and limit are passed on unchecked, so an empty or null
                        /// list and a zero or negative limit are handled by the service, not here.
                        /// </summary>
                        public System.Collections.Generic.List<Ralvaria.Models.UserLastZoneData> GetZoneOccupantsAsUserLastZoneData(System.Collections.Generic.List<int> lstZoneIDs, string sFilter, int iLimit, ref string sErr)
                        {
                                // Channel is the proxy that DuplexClientBase creates for its
                                // endpoint and callback context. Once that channel has faulted,
                                // this call and every other call in the class throw instead of
                                // returning, and sErr is not written.
                                return Channel.GetZoneOccupantsAsUserLastZoneData(lstZoneIDs, sFilter, iLimit, ref sErr);
                        }

                        /// <summary>
                        /// Takes no arguments and returns the service's string as is. A caller can
                        /// compare it with an earlier value to tell whether zone data changed.
                        /// </summary>
                        public string GetZoneLastChanged()
                        {
                                // The string is not parsed or checked here, so its format is
                                // whatever the service sends.
                                return Channel.GetZoneLastChanged();
                        }

                        /// <summary>
                        /// Filter type, filter IDs, text, cutoff time, limit and offset all go to
                        /// the service in this order. A caller paging through results can step the
                        /// offset by the limit, for example 0, 50, 100 with a limit of 50. No range
                        /// check is done on this side.
                        /// </summary>
                        public System.Collections.Generic.List<Ralvaria.Models.ActivityData> GetBadgeActivity(Ralvaria.Models.modXPEModelDataTypes.ApplicationDataTypes filterType, System.Collections.Generic.List<int> lstFilterIDS, string sFilterText, DateTime dMoreRecentThan, int iLimit, int iOffset, ref string sErr)
                        {
                                // Because sErr is a ref parameter, the text the service sets comes
                                // back in the caller's variable when the call returns.
                                return Channel.GetBadgeActivity(filterType, lstFilterIDS, sFilterText, dMoreRecentThan, iLimit, iOffset, ref sErr);
                        }

                        /// <summary>
                        /// Takes the same arguments as GetBadgeActivity but returns the rows as a
                        /// DataTable, for callers that bind or iterate tables rather than model
                        /// lists.
                        /// </summary>
                        public System.Data.DataTable GetBadgeActivityDataTable(Ralvaria.Models.modXPEModelDataTypes.ApplicationDataTypes filterType, System.Collections.Generic.List<int> lstFilterIDS, string sFilterText, DateTime dMoreRecentThan, int iLimit, int iOffset, ref string sErr)
                        {
                                // The DataTable crosses the channel as serialized data, so the
                                // caller gets a new local table. Changes made to it do not reach
                                // the service.
                                return Channel.GetBadgeActivityDataTable(filterType, lstFilterIDS, sFilterText, dMoreRecentThan, iLimit, iOffset, ref sErr);
                        }

                        /// <summary>
                        /// Takes only an error reference and returns the temporary badges as a
                        /// DataTable built by the service.
                        /// </summary>
                        public System.Data.DataTable GetTempBadges(ref string sErr)
                        {
                                return Channel.GetTempBadges(ref sErr);
                        }

                        /// <summary>
                        /// The user and badge IDs are forwarded unchecked. The returned flag and
                        /// sErr, as set by the service, are the only signs of success or failure.
                        /// </summary>
                        public bool SetTempBadgeToUser(int iUserID, int iBadgeID, ref string sErr)
                        {
                                return Channel.SetTempBadgeToUser(iUserID, iBadgeID, ref sErr);
                        }

                        /// <summary>
                        /// Needs no input and returns the service's string unchanged, with nothing
                        /// cached on the client side.
                        /// </summary>
                        public string GetNextBadge()
                        {
                                return Channel.GetNextBadge();
                        }

                        /// <summary>
                        /// v is passed by reference in both directions. Whatever the service puts
                        /// into the visitor data replaces the caller's v object when the call
                        /// returns.
                        /// </summary>
                        public bool AddVisitorToUser(int iUserID, string sFirstName, string sLastName, int iBadgeID, ref Ralvaria.Models.VisitorData v, ref string sErr)
                        {
                                return Channel.AddVisitorToUser(iUserID, sFirstName, sLastName, iBadgeID, ref v, ref sErr);
                        }

                        /// <summary>
                        /// Only the visitor ID travels. The bool result and sErr carry the outcome
                        /// back.
                        /// </summary>
                        public bool DeleteVisitor(int iVisitorID, ref string sErr)
                        {
                                return Channel.DeleteVisitor(iVisitorID, ref sErr);
                        }

                        /// <summary>
                        /// Muster calls are routed through IXPressEntryMusterAPI rather than
                        /// IXPressEntryAPI.
                        /// </summary>
                        public System.Collections.Generic.List<Ralvaria.Models.MusterActivityData> GetMusterActivities(int iMusterSiteID, DateTime dtDate, int iLimit, ref string sErr)
                        {
                                // The explicit cast throws InvalidCastException at run time if the
                                // channel object does not also implement IXPressEntryMusterAPI.
                                // The compiler cannot catch that case.
                                return ((IXPressEntryMusterAPI)Channel).GetMusterActivities(iMusterSiteID, dtDate, iLimit, ref sErr);
                        }

                        /// <summary>
                        /// Uses the same cast as GetMusterActivities, so it succeeds or fails the
                        /// same way. Only the error reference goes to the service.
                        /// </summary>
                        public System.Collections.Generic.List<Ralvaria.Models.MusterData> GetMusters(ref string sErr)
                        {
                                // The cast is done again on each call. Nothing about the second
                                // contract is stored between calls.
                                return ((IXPressEntryMusterAPI)Channel).GetMusters(ref sErr);
                        }

                        /// <summary>
                        /// The Optional and DefaultParameterValue attributes record an empty-string
                        /// default for sQRDecoded in metadata. As a ref parameter, the caller's
                        /// variable still receives whatever the service writes into it.
                        /// </summary>
                        public string BuildReaderSetupData(int iReaderID, [System.Runtime.InteropServices.Optional, System.Runtime.InteropServices.DefaultParameterValue("")] ref string sQRDecoded)
                        {
                                // The return value and the updated sQRDecoded both come from the
                                // same round trip.
                                return Channel.BuildReaderSetupData(iReaderID, ref sQRDecoded);
                        }

                        /// <summary>
                        /// iReaderID is a ref parameter, so the caller reads the reader ID set by
                        /// the service from its own variable after the call. bCreateDoor is passed
                        /// through for the service to act on.
                        /// </summary>
                        public bool CreateReader(Ralvaria.Models.ReaderData rdr, bool bCreateDoor, ref int iReaderID, ref string sErr)
                        {
                                // rdr is serialized and sent, so changes the service makes to its
                                // copy do not show up in the caller's ReaderData.
                                return Channel.CreateReader(rdr, bCreateDoor, ref iReaderID, ref sErr);
                        }

                        /// <summary>
                        /// sErr is a plain string parameter here, not ref, so nothing the service
                        /// does to it comes back to the caller. Only the returned DoorData does.
                        /// </summary>
                        public Ralvaria.Models.DoorData FindOrCreateDoor(string sName, string sErr)
                        {
                                // The door is looked up or created by name as the service decides.
                                // The client adds no trimming or case handling.
                                return Channel.FindOrCreateDoor(sName, sErr);
                        }

                        /// <summary>
                        /// The user, reader and reason go to the service unchanged. The outcome
                        /// comes back through the bool result and sErr.
                        /// </summary>
                        public bool ExitUser(int iUserID, int iReaderID, string sReason, ref string sErr)
                        {
                                return Channel.ExitUser(iUserID, iReaderID, sReason, ref sErr);
                        }

                        /// <summary>
                        /// dtTo comes before dtFrom in the parameter list, so positional callers
                        /// must pass the end time first. The -1 and false defaults are forwarded as
                        /// given, and the service decides what they mean.
                        /// </summary>
                        public System.Data.DataTable GetHealthCheckHistory(System.Collections.Generic.List<int> lstActFormID, ref string sErr, DateTime dtTo, DateTime dtFrom, int iUserID = -1, int iCompanyID = -1, int iReaderID = -1, bool bAccessGrantedOnly = false, bool bShowDeleted = false)
                        {
                                // Goes through IXPressEntryHealthCheck with an explicit cast, so a
                                // channel without that contract throws InvalidCastException here.
                                return ((IXPressEntryHealthCheck)Channel).GetHealthCheckHistory(lstActFormID, ref sErr, dtTo, dtFrom, iUserID, iCompanyID, iReaderID, bAccessGrantedOnly, bShowDeleted);
                        }

                        /// <summary>
                        /// Uses the same health-check cast as GetHealthCheckHistory. The flag is
                        /// passed through unchanged.
                        /// </summary>
                        public System.Data.DataTable GetActivityFormFields(bool bRetrieveDeletedAtForms, ref string sErr)
                        {
                                // The table is built on the service side. An empty table and an
                                // error in sErr are both outcomes the caller must check.
                                return ((IXPressEntryHealthCheck)Channel).GetActivityFormFields(bRetrieveDeletedAtForms, ref sErr);
                        }

                        /// <summary>
                        /// The explicit accessors store handlers in OnSyncStatusChangeEvent.
                        /// Whoever raises the event invokes that field, which is null while no
                        /// handler is attached.
                        /// </summary>
                        public event IXPressEntryAPI.OnSyncStatusChangeEventHandler OnSyncStatusChange
                        {
                                add
                                {
                                        // Delegate.Combine with a null field just returns value.
                                        // Adding the same handler twice puts it in the list twice,
                                        // so it runs twice per raise.
                                        OnSyncStatusChangeEvent = (XPressEntry.IXPressEntryAPI.OnSyncStatusChangeEventHandler)System.Delegate.Combine(OnSyncStatusChangeEvent, value);
                                }
                                remove
                                {
                                        // Delegate.Remove drops the last matching entry, so a
                                        // handler added twice needs two removes. Removing one that
                                        // was never added leaves the list unchanged.
                                        OnSyncStatusChangeEvent = (XPressEntry.IXPressEntryAPI.OnSyncStatusChangeEventHandler)System.Delegate.Remove(OnSyncStatusChangeEvent, value);
                                }
                        }

                        /// <summary>
                        /// Handlers are kept in OnAlertEventsEvent, using the same Combine and
                        /// Remove pattern as the other events.
                        /// </summary>
                        public event IXPressEntryAPI.OnAlertEventsEventHandler OnAlertEvents
                        {
                                add
                                {
                                        // The combined delegate replaces the field, so any earlier
                                        // copy of the field already taken by a raiser keeps the
                                        // old handler list.
                                        OnAlertEventsEvent = (XPressEntry.IXPressEntryAPI.OnAlertEventsEventHandler)System.Delegate.Combine(OnAlertEventsEvent, value);
                                }
                                remove
                                {
                                        OnAlertEventsEvent = (XPressEntry.IXPressEntryAPI.OnAlertEventsEventHandler)System.Delegate.Remove(OnAlertEventsEvent, value);
                                }
                        }

                        /// <summary>
                        /// Backed by OnDataManagerLoggedEventEvent. The field name doubles the word
                        /// Event because the event name already ends with it.
                        /// </summary>
                        public event IXPressEntryAPI.OnDataManagerLoggedEventEventHandler OnDataManagerLoggedEvent
                        {
                                add
                                {
                                        OnDataManagerLoggedEventEvent = (XPressEntry.IXPressEntryAPI.OnDataManagerLoggedEventEventHandler)System.Delegate.Combine(OnDataManagerLoggedEventEvent, value);
                                }
                                remove
                                {
                                        // Delegate.Remove yields null when the last handler
                                        // leaves, so raisers must check for null before invoking.
                                        OnDataManagerLoggedEventEvent = (IXPressEntryAPI.OnDataManagerLoggedEventEventHandler)System.Delegate.Remove(OnDataManagerLoggedEventEvent, value);
                                }
                        }

                        /// <summary>
                        /// Handlers are stored in OnLetsEncryptLoggedEventEvent through the same
                        /// accessor pattern.
                        /// </summary>
                        public event IXPressEntryAPI.OnLetsEncryptLoggedEventEventHandler OnLetsEncryptLoggedEvent
                        {
                                add
                                {
                                        OnLetsEncryptLoggedEventEvent = (IXPressEntryAPI.OnLetsEncryptLoggedEventEventHandler)System.Delegate.Combine(OnLetsEncryptLoggedEventEvent, value);
                                }
                                remove
                                {
                                        OnLetsEncryptLoggedEventEvent = (IXPressEntryAPI.OnLetsEncryptLoggedEventEventHandler)System.Delegate.Remove(OnLetsEncryptLoggedEventEvent, value);
                                }
                        }

                        /// <summary>
                        /// Backed by OnZoneOccupanciesChangedEvent. Handlers may be called on a
                        /// thread-pool thread, because callbacks do not return to a synchronization
                        /// context.
                        /// </summary>
                        public event IXPressEntryAPI.OnZoneOccupanciesChangedEventHandler OnZoneOccupanciesChanged
                        {
                                add
                                {
                                        OnZoneOccupanciesChangedEvent = (XPressEntry.IXPressEntryAPI.OnZoneOccupanciesChangedEventHandler)System.Delegate.Combine(OnZoneOccupanciesChangedEvent, value);
                                }
                                remove
                                {
                                        OnZoneOccupanciesChangedEvent = (IXPressEntryAPI.OnZoneOccupanciesChangedEventHandler)System.Delegate.Remove(OnZoneOccupanciesChangedEvent, value);
                                }
                        }

                        /// <summary>
                        /// Handlers for user zone changes live in OnUserZoneChangedEvent.
                        /// ConcurrencyMode.Multiple lets several callbacks run at once, so handlers
                        /// must tolerate parallel calls.
                        /// </summary>
                        public event IXPressEntryAPI.OnUserZoneChangedEventHandler OnUserZoneChanged
                        {
                                add
                                {
                                        OnUserZoneChangedEvent = (XPressEntry.IXPressEntryAPI.OnUserZoneChangedEventHandler)System.Delegate.Combine(OnUserZoneChangedEvent, value);
                                }
                                remove
                                {
                                        OnUserZoneChangedEvent = (IXPressEntryAPI.OnUserZoneChangedEventHandler)System.Delegate.Remove(OnUserZoneChangedEvent, value);
                                }
                        }

                        /// <summary>
                        /// Backed by OnDataUpdatedFromDataManagerOrImportEvent, following the same
                        /// add and remove rules as the events above.
                        /// </summary>
                        public event IXPressEntryAPI.OnDataUpdatedFromDataManagerOrImportEventHandler OnDataUpdatedFromDataManagerOrImport
                        {
                                add
                                {
                                        OnDataUpdatedFromDataManagerOrImportEvent = (XPressEntry.IXPressEntryAPI.OnDataUpdatedFromDataManagerOrImportEventHandler)System.Delegate.Combine(OnDataUpdatedFromDataManagerOrImportEvent, value);
                                }
                                remove
                                {
                                        OnDataUpdatedFromDataManagerOrImportEvent = (IXPressEntryAPI.OnDataUpdatedFromDataManagerOrImportEventHandler)System.Delegate.Remove(OnDataUpdatedFromDataManagerOrImportEvent, value);
                                }
                        }

                        /// <summary>
                        /// Handlers for messages to clients are stored in OnMessageToClientsEvent.
                        /// </summary>
                        public event IXPressEntryAPI.OnMessageToClientsEventHandler OnMessageToClients
                        {
                                add
                                {
                                        OnMessageToClientsEvent = (XPressEntry.IXPressEntryAPI.OnMessageToClientsEventHandler)System.Delegate.Combine(OnMessageToClientsEvent, value);
                                }
                                remove
                                {
                                        OnMessageToClientsEvent = (IXPressEntryAPI.OnMessageToClientsEventHandler)System.Delegate.Remove(OnMessageToClientsEvent, value);
                                }
                        }

                        /// <summary>
                        /// Backed by OnReaderChangedEvent. Adding and removing handlers replaces
                        /// the whole delegate each time rather than changing the list in place.
                        /// </summary>
                        public event IXPressEntryAPI.OnReaderChangedEventHandler OnReaderChanged
                        {
                                add
                                {
                                        OnReaderChangedEvent = (XPressEntry.IXPressEntryAPI.OnReaderChangedEventHandler)System.Delegate.Combine(OnReaderChangedEvent, value);
                                }
                                remove
                                {
                                        OnReaderChangedEvent = (IXPressEntryAPI.OnReaderChangedEventHandler)System.Delegate.Remove(OnReaderChangedEvent, value);
                                }
                        }

                        /// <summary>
                        /// Handlers for reader setup are kept in OnReaderSetupOccurredEvent.
                        /// </summary>
                        public event IXPressEntryAPI.OnReaderSetupOccurredEventHandler OnReaderSetupOccurred
                        {
                                add
                                {
                                        OnReaderSetupOccurredEvent = (XPressEntry.IXPressEntryAPI.OnReaderSetupOccurredEventHandler)System.Delegate.Combine(OnReaderSetupOccurredEvent, value);
                                }
                                remove
                                {
                                        OnReaderSetupOccurredEvent = (IXPressEntryAPI.OnReaderSetupOccurredEventHandler)System.Delegate.Remove(OnReaderSetupOccurredEvent, value);
                                }
                        }

                        /// <summary>
                        /// Backed by OnHandheldSetupNumberDevicesChangedEvent, with the same
                        /// duplicate and removal behavior as the other events.
                        /// </summary>
                        public event IXPressEntryAPI.OnHandheldSetupNumberDevicesChangedEventHandler OnHandheldSetupNumberDevicesChanged
                        {
                                add
                                {
                                        OnHandheldSetupNumberDevicesChangedEvent = (XPressEntry.IXPressEntryAPI.OnHandheldSetupNumberDevicesChangedEventHandler)System.Delegate.Combine(OnHandheldSetupNumberDevicesChangedEvent, value);
                                }
                                remove
                                {
                                        OnHandheldSetupNumberDevicesChangedEvent = (IXPressEntryAPI.OnHandheldSetupNumberDevicesChangedEventHandler)System.Delegate.Remove(OnHandheldSetupNumberDevicesChangedEvent, value);
                                }
                        }

                        /// <summary>
                        /// Handlers for reader door changes are stored in OnReaderDoorChangedEvent.
                        /// </summary>
                        public event IXPressEntryAPI.OnReaderDoorChangedEventHandler OnReaderDoorChanged
                        {
                                add
                                {
                                        OnReaderDoorChangedEvent = (XPressEntry.IXPressEntryAPI.OnReaderDoorChangedEventHandler)System.Delegate.Combine(OnReaderDoorChangedEvent, value);
                                }
                                remove
                                {
                                        OnReaderDoorChangedEvent = (IXPressEntryAPI.OnReaderDoorChangedEventHandler)System.Delegate.Remove(OnReaderDoorChangedEvent, value);
                                }
                        }

                        /// <summary>
                        /// Backed by OnReaderStreamConnectedEvent. This is the last of the events
                        /// that keep their handlers in a field of this proxy.
                        /// </summary>
                        public event IXPressEntryAPI.OnReaderStreamConnectedEventHandler OnReaderStreamConnected
                        {
                                add
                                {
                                        OnReaderStreamConnectedEvent = (XPressEntry.IXPressEntryAPI.OnReaderStreamConnectedEventHandler)System.Delegate.Combine(OnReaderStreamConnectedEvent, value);
                                }
                                remove
                                {
                                        // After removal the field holds the remaining handlers, or
                                        // null if none are left.
                                        OnReaderStreamConnectedEvent = (IXPressEntryAPI.OnReaderStreamConnectedEventHandler)System.Delegate.Remove(OnReaderStreamConnectedEvent, value);
                                }
                        }
                }
        }
}
