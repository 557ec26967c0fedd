/*
 * Turns JSON objects returned by the remote REST API into the program's BaseData records: users,
 * pictures, last-zone occupancy, companies, badges, doors, readers, groups, group-zone and
 * group-reader links, group-user links and timezones. Each mapper appends its record to a list the
 * caller passes in. External ids are built by putting GetExternalIDPrefix() in front of the source
 * ObjectID, and references to other records are resolved by looking those ids up in the local
 * database through g_dbConn. Zones, readers, groups, timezones and users therefore have to be
 * stored before the records that point at them are mapped. Badge and group-user mapping first look
 * for the owning UserData in the same list and, if found, register a dependency instead of doing a
 * lookup. Some mappers also call the API through BeginSession and ApiGenerator.ObjectCollector.
 */
using Microsoft.AspNet.SignalR.Client;
using System;
using System.Collections;
using System.Collections.Generic;
using System.Data;
using System.Data.Common;
using System.Linq;
using System.Windows.Forms;
using Newtonsoft.Json;
using Newtonsoft.Json.Linq;
using RestSharp;
using Ralvaria.Forms;
using Ralvaria.Models;
using Ralvaria.Utilities;
using static Ralvaria.Utilities.Logging;
using CCURE9000RESTDataManager.Api;
using DataManagerBase;

namespace CCURE9000RESTDataManager
{
    public partial class CCURE9000RESTDataManager : DataManagerBase.cBaseDataManager
    {
        /// <summary>
        /// Extract data from user JObject and map to UserData under list of users.
        /// </summary>
        /// <param name="userJsonObject">JSON data</param>
        /// <param name="lstUsrs">List of standard data</param>
        /// <param name="lstVisitorCompanies">List of companies which are checked identified visitors</param>
        /// <param name="sErr">Error if any</param>
        private void MapUser(JObject userJsonObject, ref List<BaseData> lstUsrs, List<string> lstVisitorCompanies, ref string sErr)
        {
            // The record is created before the input check, but nothing is added to lstUsrs on
            // null or empty input, and sErr is left untouched.
            UserData usrData = new UserData();

            // Check if the JSON object is null or empty
            if (userJsonObject == null || string.IsNullOrEmpty(userJsonObject.ToString()))
            {
                return;
            }

            // The fields read here, down to CanHost, must all be present: a missing key gives a
            // null token, and its ToString call throws outside any try block, so the exception
            // reaches the caller.
            usrData.last_name = userJsonObject["LastName"].ToString();
            usrData.first_name = userJsonObject["FirstName"].ToString();
            usrData.mi = userJsonObject["MiddleName"].ToString();
            // For example, with prefix "P1_" and ObjectID 5012 the external_id is "P1_5012", the
            // same form the other mappers use to refer to this user.
            usrData.external_id = GetExternalIDPrefix() + userJsonObject["ObjectID"].ToString();
            usrData.external_data = userJsonObject["GUID"].ToString();
            // Active is the inverse of Disabled; bool.Parse accepts "True" or "False" in any case
            // and throws on any other text.
            usrData.active = !bool.Parse(userJsonObject["Disabled"].ToString());
            // The personnel type id is kept here and reused below for the company lookup and the
            // visitor check.
            usrData.external_data_2 = userJsonObject["PersonnelTypeID"].ToString(); 
            usrData.is_host = bool.Parse(userJsonObject["CanHost"].ToString());
            // The personnel type is treated as the company: it looks for a companies row whose
            // external_id is prefix plus type id, which is the form MapCompany builds from an
            // ObjectID.
            if (m_bPersonnelTypeForCompany)
                usrData.company_id = g_dbConn.GetIDFromField(GetExternalIDPrefix() + usrData.external_data_2, "companies", "external_id");
            // Visitor status has three cases. A non-empty list marks the user a visitor when it
            // contains the user's personnel type id. An empty list leaves is_visitor at its
            // default. A null list queries the API once for this user's personnel type.
            if (m_bMapVisitor)
            {
                if (lstVisitorCompanies != null)
                {
                    if (lstVisitorCompanies.Count > 0)
                        usrData.is_visitor = (lstVisitorCompanies.Contains(userJsonObject["PersonnelTypeID"].ToString()));
                }
                else
                {
                    if (BeginSession(ref sErr))
                    {
                        // The filter text is built from the type id, e.g. "ObjectID = 7" for
                        // PersonnelTypeID 7.
                        var typeJson = ApiGenerator.ObjectCollector("Personnel Type", null, ref sErr, false, "ObjectID = " + userJsonObject["PersonnelTypeID"]);

                        // Parse the result from the ObjectCollector and check if we expect the object here
                        if (typeJson != null && typeJson.Count == 1)
                        {
                            var typeJsonObject = (JObject)typeJson[0];

                            if (typeJsonObject != null)
                            {
                                usrData.is_visitor = bool.Parse(typeJsonObject["CanBeVisitor"].ToString());
                            }
                        }
                    }
                }
            }
            // htCF collects UDF values keyed by UDF number; key holds the custom field being
            // processed so the error message can name it.
            Hashtable htCF = new Hashtable();
            string key = "";
            try
            {
                // m_htCustomFields maps a JSON property name to a target spec. A spec containing
                // "(UDF" sends the value into htCF by number; any other spec is handed to
                // SetUserCustomField.
                if (m_htCustomFields != null && m_htCustomFields.Count > 0)
                {
                    foreach (string sKey in m_htCustomFields.Keys)
                    {
                        key = sKey;
                        string sParsed = (string)m_htCustomFields[sKey];
                        if (!string.IsNullOrEmpty(sKey) && !string.IsNullOrEmpty(sParsed))
                        {
                            if (sParsed.Contains("(UDF"))
                            {
                                string sUDF = cBaseDataManager.ParseUDFText(sParsed);
                                if (!string.IsNullOrEmpty(sUDF) && userJsonObject[sKey] != null)
                                {
                                    int iUDF = -1;
                                    // If sUDF is not numeric, TryParse sets iUDF to 0, so the
                                    // value is stored under key 0.
                                    int.TryParse(sUDF, out iUDF);
                                    // Empty values are skipped, so they never put an empty entry
                                    // into htCF.
                                    if (!string.IsNullOrEmpty(userJsonObject[sKey].ToString()))
                                        htCF[iUDF] = (userJsonObject[sKey]).ToString();
                                }
                            }
                            else
                            {
                                if (userJsonObject[sKey] != null && !string.IsNullOrEmpty(userJsonObject[sKey].ToString()))
                                {
                                    string s = userJsonObject[sKey].ToString();
                                    SetUserCustomField(usrData.GetType(), ref usrData, sParsed, s);
                                }
                            }
                        }
                    }
                }
            }
            catch (Exception ex)
            {
                // An exception stops the loop, so the remaining custom fields are skipped. The
                // user is still added below with whatever htCF already holds.
                RaiseLoggedEvent("Failed to set Custom field for user: " + usrData.id.ToString() + ". " + key + " with error: " + modGeneral.GetExceptionText(ex), LOG_TYPE.ERROR);
            }
            usrData.htCustomFields = htCF;
            lstUsrs.Add(usrData);
        }

        /// <summary>
        /// Extract data from picture JObject and map to PictureData under list of pictures.
        /// </summary>
        /// <param name="pictureJsonObject">JSON data</param>
        /// <param name="lstPictures">List of standard data</param>
        private void MapPictureToUser(JObject pictureJsonObject, ref List<BaseData> lstPictures)
        {
            // Nothing is added for null or empty input.
            PictureData picData = new PictureData();

            // Check if the JSON object is null or empty
            if (pictureJsonObject == null || string.IsNullOrEmpty(pictureJsonObject.ToString()))
            {
                return;
            }

            string sThumbnail = pictureJsonObject["Thumbnail"].ToString();
            string sParentID = pictureJsonObject["ParentID"].ToString();

            // The key comes from ParentID, the owning user's ObjectID, so a picture's external_id
            // matches its user's external_id; the picture's own ObjectID goes into external_data.
            picData.external_id = GetExternalIDPrefix() + sParentID;
            picData.external_data = pictureJsonObject["ObjectID"].ToString();
            // An empty thumbnail is sent as a deletion stamped with the current UTC time.
            // Otherwise the Base64 text is decoded, and invalid Base64 throws FormatException to
            // the caller.
            if (string.IsNullOrEmpty(sThumbnail))
            {
                picData.deleted_at = DateTime.UtcNow.ToString(ISO_8601_FORMAT);
            }
            else
            {
                picData.picture = Convert.FromBase64String(sThumbnail);
            }
            lstPictures.Add(picData);
        }

        /// <summary>
        /// Returns null when there is nothing usable: an object with no values, or an empty
        /// AreaAccessTime or AreaID. Otherwise it returns the record, even if filling it failed
        /// partway.
        /// </summary>
        private UserLastZoneData MapUserLastZone(JObject lzJsonObject)
        {
            if (lzJsonObject == null || !lzJsonObject.HasValues)
            {
                return null;
            }

            UserLastZoneData ulzData = new UserLastZoneData();

            string sUserID = lzJsonObject["ObjectID"].ToString();
            string sAccessTime = lzJsonObject["AreaAccessTime"].ToString();
            string sAreaID = lzJsonObject["AreaID"].ToString();

            // Both the time and the area are needed to place a user in a zone.
            if (string.IsNullOrEmpty(sAccessTime) || string.IsNullOrEmpty(sAreaID))
            {
                return null;
            }

            try
            {
                ulzData.external_id = GetExternalIDPrefix() + sUserID;
                // The area is resolved to the local zone id through the zones table, keyed by
                // prefix plus AreaID.
                ulzData.current_zone_id = g_dbConn.GetIDFromField(GetExternalIDPrefix() + sAreaID, "zones", "external_id");

                // DateTime.Parse uses the current culture, so the time text must be in a format
                // that culture accepts.
                var dtAT = DateTime.Parse(sAccessTime);
                ulzData.current_zone_timestamp = dtAT;

                // Apparently need to force this otherwise times are off by TZ
                ulzData.current_zone_timestamp = DateTime.SpecifyKind((DateTime)ulzData.current_zone_timestamp, DateTimeKind.Unspecified);

                // Assume zone timestamp is last_seen too
                ulzData.last_seen_timestamp = ulzData.current_zone_timestamp;
            }
            catch (Exception ex)
            {
                // The exception is logged and the partly filled record is still returned.
                RaiseLoggedEvent("Error in mapping user occupancy: " + modGeneral.GetExceptionText(ex), LOG_TYPE.ERROR);
            }

            return ulzData;
        }

        /// <summary>
        /// Reads a change event: changedProps holds entries with _property and _newValue, and when
        /// a property repeats, the last value wins. This path sets only the zone and its timestamp;
        /// last_seen_timestamp is not filled and the Kind is whatever DateTime.Parse yields.
        /// </summary>
        private void MapUserLastZoneFromSWEvent(JArray changedProps, JObject dso, ref List<BaseData> lstULZ)
        {
            string sLastAccessTime = "";
            string sLastChangedZone = "";
            foreach (JObject jo in changedProps)
            {
                if (jo["_property"].ToString() == "AreaAccessTime")
                    sLastAccessTime = jo["_newValue"].ToString();
                if (jo["_property"].ToString() == "AreaID")
                    sLastChangedZone = jo["_newValue"].ToString();
            }

            // A record is made only when AreaID and AreaAccessTime both changed in the same event.
            if (!string.IsNullOrEmpty(sLastChangedZone) && !string.IsNullOrEmpty(sLastAccessTime))
            {
                UserLastZoneData ulzData = new UserLastZoneData();
                ulzData.external_id = GetExternalIDPrefix() + (string)dso["ObjectID"];
                ulzData.current_zone_timestamp = DateTime.Parse(sLastAccessTime);
                // The record is added only if the zone already exists locally with an id above 0;
                // otherwise the event is dropped.
                int zoneExists = g_dbConn.GetIDFromField(GetExternalIDPrefix() + sLastChangedZone, "zones", "external_id"); 
                if (zoneExists > 0)
                { 
                    ulzData.current_zone_id = zoneExists;
                    lstULZ.Add(ulzData);
                }
            }
        }

        private void MapCompany(JObject companyObject, ref List<BaseData> lstCompanies)
        {
            // Nothing is added for null or empty input.
            CompanyData compData = new CompanyData();

            if (companyObject == null || string.IsNullOrEmpty(companyObject.ToString()))
            {
                return;
            }

            compData.name = companyObject["Name"].ToString();
            // The CanBeVisitor flag is kept as text, e.g. "True", in external_data.
            compData.external_data = companyObject["CanBeVisitor"].ToString();
            // The null-conditional means a missing ObjectID yields the bare prefix instead of
            // throwing; a missing Name, however, throws.
            compData.external_id = GetExternalIDPrefix() + companyObject["ObjectID"]?.ToString();
            lstCompanies.Add(compData);
        }

        /// <summary>
        /// Extract data from badge JObject and map to BadgeData under list of standard data
        /// </summary>
        /// <param name="badgeJsonObject">JSON data</param>
        /// <param name="lstBadges">List of standard data</param>
        private void MapBadge(JObject badgeJsonObject, ref List<BaseData> lstBadges, DbConnection conn, DbTransaction trans, bool fromSE)
        {
            // bAncestorUsr records whether the owning user is in the same list, which decides
            // below between a dependency and a database lookup.
            BadgeData badData = new BadgeData();
            bool bAncestorUsr = false;
            // Check if the JSON object is null or empty
            if (badgeJsonObject == null || string.IsNullOrEmpty(badgeJsonObject.ToString()))
            {
                return;
            }
            // The facility code is set before the skip check, so a deletion record sent below
            // carries it.
            badData.external_id = GetExternalIDPrefix() + badgeJsonObject["ObjectID"].ToString();
            badData.facility_code = badgeJsonObject["FacilityCode"].ToString();

            // In the event a badge has a personnel id of 1000, thats the ADMIN card which we do not 
            // want to map
            if (badgeJsonObject["PersonnelID"].ToString() == "1000"
                || (bool.TryParse(badgeJsonObject["ParentIsDeleted"].ToString(), out bool p) && p))
            {
                // if parent is deleted, we need to send deleted badges to server.
                if (fromSE)
                {
                    // Only when the badge comes from an event (fromSE) is a deletion record with
                    // the current UTC time sent; otherwise such a badge is dropped.
                    badData.deleted_at = DateTime.UtcNow.ToString(ISO_8601_FORMAT);
                    lstBadges.Add(badData);
                }

                return;
            }

            // CHUIDFormatID must be an integer; int.Parse throws otherwise.
            int iType = int.Parse(badgeJsonObject["CHUIDFormatID"].ToString());
            int iDigits = -1;

            // The CHUID is used only when the option is on, the field is present and the format id
            // is not 1. All other badges use CardNumber.
            if (m_bUseCHUID && badgeJsonObject.ContainsKey("CHUID") && iType != 1)
            {
                string sJson = "";
                string sChuid = badgeJsonObject["CHUID"].ToString();

                // Don't attempt to reverse engineer the
                // CHUID to card number as its used for all other credentials.
                if (m_bTrimCHUID)
                {
                    // Leading zeros are stripped, e.g. "000012345" becomes "12345"; an all-zero
                    // CHUID becomes an empty string.
                    badData.badge_no = sChuid.TrimStart('0');
                }
                else
                {
                    try
                    {
                        // LoadCHUIDFormatsIntoHashtable fills m_htChuids, which maps a format id
                        // to the number of trailing digits that form the card number. It is called
                        // for every badge that reaches this branch.
                        LoadCHUIDFormatsIntoHashtable(ref sJson);
                        if ((m_htChuids != null) && m_htChuids.ContainsKey(iType))
                        {
                            iDigits = (int)m_htChuids[iType];
                            // Keeps the last iDigits characters: with "0000001234567890" (16
                            // characters) and 10 digits, Substring(6, 10) gives "1234567890". If
                            // iDigits exceeds the length, Substring throws and the catch below
                            // drops the badge.
                            string sCard = sChuid.Substring(sChuid.Length - iDigits, iDigits);
                            badData.badge_no = sCard;
                        }
                        else
                        {
                            // A format id with no known digit count falls back to stripping
                            // leading zeros.
                            badData.badge_no = sChuid.TrimStart('0');
                        }
                    }
                    catch (Exception ex)
                    {
                        RaiseLoggedEvent("Exception in parsing CHUID: " + modGeneral.GetExceptionText(ex), LOG_TYPE.ERROR);
                        // The badge is not added when CHUID parsing fails.
                        return;
                    }
                }
            }
            else
            {
                // A card number of "0" is treated as no card, and the badge is dropped.
                badData.badge_no = badgeJsonObject["CardNumber"].ToString();
                // Do not send if card no. is zero.
                if (badData.badge_no == "0")
                {
                    return;
                }
            }
            // Builds the property name of the extra UDF, e.g. m_sAdditionalUDF "12" gives
            // "UDF__12_".
            string sUDF = "UDF__" + m_sAdditionalUDF + "_";
            if (m_sAdditionalUDF != string.Empty && badgeJsonObject.ContainsKey(sUDF))
            {
                badData.badge_field_data_1 = badgeJsonObject[sUDF].ToString();
            }
            try
            {

                // Both dates are converted to UTC. If the expiration text fails to parse, the
                // activation date stays set and the expiration is left at its default; any parse
                // failure is ignored.
                badData.activation_date = DateTime.Parse(badgeJsonObject["ActivationDateTime"].ToString()).ToUniversalTime();
                badData.expiration_date = DateTime.Parse(badgeJsonObject["ExpirationDateTime"].ToString()).ToUniversalTime();
            }
            catch (Exception) { }

            badData.external_data = badgeJsonObject["ObjectID"].ToString();
            // The owner's PersonnelID is kept in external_data_2 and drives the user lookups
            // below.
            badData.external_data_2 = badgeJsonObject["PersonnelID"].ToString();
            bool bCardholderDisabled = false; //cardholder disabled
            // If the owner is a non-deleted UserData in the same list, the badge is registered as
            // a dependency of that user under the field name user_id, and the user's active flag
            // decides whether the cardholder is disabled.
            if (lstBadges.OfType<UserData>().Any())
            {
                UserData usr = lstBadges.OfType<UserData>().Where(x =>x.external_id == GetExternalIDPrefix() + badData.external_data_2 && string.IsNullOrEmpty(x.deleted_at)).FirstOrDefault();
                if (usr != null)
                {
                    bAncestorUsr = true;
                    if (!usr.active)
                        bCardholderDisabled = true;
                    usr.lstDependencies.Add(new BaseDataDependency("user_id", badData, ""));
                }
            }
            if (!bAncestorUsr)
                badData.user_id = g_dbConn.GetIDFromField(GetExternalIDPrefix() + badData.external_data_2, "users", "external_id", 1, false, conn, trans);
            badData.invalid = "";
            if (!bAncestorUsr)
            {
                try
                {
                    // Disabled status comes from UserDisabled when the badge JSON has it, else
                    // from the negated active column of the stored user. If either throws, the
                    // catch repeats the active lookup by external_id.
                    if (badgeJsonObject.ContainsKey("UserDisabled"))
                        bCardholderDisabled = System.Convert.ToBoolean(badgeJsonObject["UserDisabled"]);
                    else
                        bCardholderDisabled = !modGeneral.NullToBoolean(g_dbConn.GetFieldFromID(badData.user_id, "users", "active", ""));
                }
                catch
                {
                    bCardholderDisabled = !modGeneral.NullToBoolean(g_dbConn.GetFieldFromField(GetExternalIDPrefix() + badData.external_data_2, "users", "active", "", conn, trans, "external_id"));
                }
            }
            try
            {
                //user has been disabled
                if (bCardholderDisabled)
                    badData.invalid = "Disabled";
                else
                { 
                    // Value<bool?> throws on a non-boolean token; the catch then keeps whatever
                    // invalid value was already set.
                    if (badgeJsonObject["Lost"]?.Value<bool?>() == true)
                        badData.invalid = "Lost";
                    else if (badgeJsonObject["Stolen"]?.Value<bool?>() == true)
                        badData.invalid = "Stolen";
                    else if (badgeJsonObject["Disabled"]?.Value<bool?>() == true)
                        badData.invalid = "Disabled";
                }
            }
            catch (Exception)
            { }
            lstBadges.Add(badData);
        }

        /// <summary>
        /// Extract data from door JObject and map to DoorData under list of standard data
        /// </summary>
        /// <param name="doorJsonObject">JSON data</param>
        /// <param name="lstDoors">List of standard data</param>
        private void MapDoor(JObject doorJsonObject, ref List<BaseData> lstDoors, DbConnection conn, DbTransaction trans)
        {
            // Nothing is added for null or empty input.
            DoorData doorData = new DoorData();

            // Check if the JSON object is null or empty
            if (doorJsonObject == null || string.IsNullOrEmpty(doorJsonObject.ToString()))
            {
                return;
            }

            doorData.external_data = doorJsonObject["ObjectID"].ToString();
            doorData.external_id = GetExternalIDPrefix() + doorData.external_data;
            doorData.name = doorJsonObject["Name"].ToString();
            string sErr = "";
            // The out arguments write straight into doorData, so zones already stored for this
            // door are reused. A null or non-numeric field fails TryParse and counts as no zone.
            bool bZoneExist = int.TryParse(g_dbConn.GetFieldFromField(doorData.external_id, "doors", "zone_1_id", null, conn, trans), out doorData.zone_1_id) && doorData.zone_1_id > 0;
            bool bZoneExist2 = int.TryParse(g_dbConn.GetFieldFromField(doorData.external_id, "doors", "zone_2_id", null, conn, trans), out doorData.zone_2_id) && doorData.zone_2_id > 0;
            // The API is queried only when neither zone id is above 0.
            if (!bZoneExist && !bZoneExist2)
                MapDoorZones(ref doorData, ref sErr, conn, trans);
            if (!string.IsNullOrEmpty(sErr))
                RaiseLoggedEvent("Error in mapping zones for door " + doorData.name + ": " + sErr, LOG_TYPE.ERROR);
            int iInreaderId = -1;
            int iOutreaderId = -1;
            // A non-numeric reader id leaves the field at its default. A numeric one is resolved
            // to the local reader id through the readers table.
            if (int.TryParse(doorJsonObject["InReaderID"].ToString(), out iInreaderId))
                doorData.external_entry_reader_id = g_dbConn.GetIDFromField(GetExternalIDPrefix() + iInreaderId.ToString(), "readers", "external_id", -1, false, conn, trans);
            if (int.TryParse(doorJsonObject["OutReaderID"].ToString(), out iOutreaderId))
                doorData.external_exit_reader_id = g_dbConn.GetIDFromField(GetExternalIDPrefix() + iOutreaderId.ToString(), "readers", "external_id", -1, false, conn, trans);
            // The door's GUID is kept in external_data_2.
            doorData.external_data_2 = doorJsonObject["GUID"].ToString();
            lstDoors.Add(doorData);
        }

        /// <summary>
        /// Looks up the door's area link with LinkType 1, e.g. "DoorID = 42 AND LinkType = 1", and
        /// assigns AreaID to zone 2 and AdjacentAreaID to zone 1.
        /// </summary>
        private void MapDoorZones(ref DoorData d, ref string sErr, DbConnection conn, DbTransaction trans)
        {
            // call door zone links to get area associated with door and interior and exterior
            string sAreaLinks = "DoorID = " + d.external_data + " AND LinkType = 1";
            // A failed session or an empty result returns without touching the zones; BeginSession
            // is given sErr, which MapDoor logs when it is not empty.
            if (!BeginSession(ref sErr)) return;
            var collection = ApiGenerator.ObjectCollector("SoftwareHouse.NextGen.Common.SecurityObjects.DoorAreaLink", 1, ref sErr, false, sAreaLinks);
            if (collection == null || collection.Count == 0)
            {
                return;
            }
            // Only the first link returned is used.
            var dzLink = (JObject)collection[0];

            d.zone_2_id = g_dbConn.GetIDFromField(GetExternalIDPrefix() + dzLink["AreaID"].ToString(), "zones", "external_id", -1, false, conn, trans);
            d.zone_1_id = g_dbConn.GetIDFromField(GetExternalIDPrefix() + dzLink["AdjacentAreaID"].ToString(), "zones", "external_id", -1, false, conn, trans);
        }

        /// <summary>
        /// Builds the entry and exit reader records for one clearance-door row from the reader ids
        /// stored on the local door row. int.Parse throws if the door has no stored reader id, so
        /// doors must be mapped first.
        /// </summary>
        private void MapReaderFromDoor(JObject door, ref GroupReaderData gr, ref GroupReaderData gr2, string doorID, string groupID, string scheduleID, DbConnection conn, DbTransaction trans)
        {
            // inbound
            gr.reader_id = int.Parse(g_dbConn.GetFieldFromField(doorID, "doors", "external_entry_reader_id", null, conn, trans));
            // Group and timezone are resolved once and shared by both records, which differ only
            // by reader id.
            gr.group_id = g_dbConn.GetIDFromField(groupID, "groups", "external_id", -1, false, conn, trans);
            gr.timezone_id = g_dbConn.GetIDFromField(scheduleID, "timezones", "external_id", -1, false, conn, trans);
            // groupID already carries the prefix, so with prefix "P1_", clearance 9, reader 15 and
            // timezone 3 the key is "P1_P1_9:15:3".
            gr.external_id = GetExternalIDPrefix() + groupID + ":" + gr.reader_id + ":" + gr.timezone_id;

            // outbound
            gr2.reader_id = int.Parse(g_dbConn.GetFieldFromField(doorID, "doors", "external_exit_reader_id", null, conn, trans));
            gr2.group_id = gr.group_id;
            gr2.timezone_id = gr.timezone_id;
            gr2.external_id = GetExternalIDPrefix() + groupID + ":" + gr2.reader_id + ":" + gr2.timezone_id;
        }

        /// <summary>
        /// Extract data from reader JObject and map to ReaderData under list of standard data
        /// </summary>
        /// <param name="readerJsonObject">JSON data</param>
        /// <param name="lstReaders">List of standard data</param>
        private void MapReader(JObject readerJsonObject, ref List<BaseData> lstReaders)
        {
            // Readers with an empty ParentID are skipped; a missing ParentID key throws instead.
            ReaderData readerData = new ReaderData();

            // Check if the JSON object is null or empty
            if (readerJsonObject == null || string.IsNullOrEmpty(readerJsonObject.ToString())
                || string.IsNullOrEmpty(readerJsonObject["ParentID"].ToString()))
            {
                return;
            }

            readerData.external_id = GetExternalIDPrefix() + readerJsonObject["ObjectID"].ToString();
            readerData.name = readerJsonObject["Name"].ToString();
            lstReaders.Add(readerData);
        }

        /// <summary>
        /// Extract data from clearance JObject and map to GroupData under list of standard data
        /// </summary>
        /// <param name="clearance">JSON data</param>
        /// <param name="lstGroups">List of standard data</param>
        private void MapGroup(JObject clearance, ref List<BaseData> lstGroups)
        {
            // A clearance becomes a group keyed by prefix plus ObjectID; a missing ObjectID yields
            // the bare prefix.
            GroupData groupData = new GroupData();

            // Check if the JSON object is null or empty
            if (clearance == null || string.IsNullOrEmpty(clearance.ToString()))
            {
                return;
            }

            groupData.external_id = GetExternalIDPrefix() + clearance["ObjectID"]?.ToString();
            groupData.name = clearance["Name"].ToString();
            lstGroups.Add(groupData);
        }

        /// <summary>
        /// One clearance-door row yields two group-zone records, one for each side of the door,
        /// sharing group and timezone.
        /// </summary>
        private void MapGroupZone(JObject clearanceDoor, ref List<BaseData> groupZones, DbConnection conn, DbTransaction trans)
        {
            GroupZoneData gz = new GroupZoneData();
            GroupZoneData gz2 = new GroupZoneData();

            // Check if the JSON object is null or empty
            if (clearanceDoor == null || string.IsNullOrEmpty(clearanceDoor.ToString()))
            {
                return;
            }

            string doorID = GetExternalIDPrefix() + clearanceDoor["DoorID"].ToString();
            string groupID = GetExternalIDPrefix() + clearanceDoor["ClearanceID"].ToString();
            string scheduleID = GetExternalIDPrefix() + clearanceDoor["ScheduleID"].ToString();

            if (!string.IsNullOrEmpty(doorID))
            {
                //zone 1
                gz.zone_id = int.Parse(g_dbConn.GetFieldFromField(doorID, "doors", "zone_1_id", null, conn, trans));
                gz.group_id = g_dbConn.GetIDFromField(groupID, "groups", "external_id", -1, false, conn, trans);
                gz.timezone_id = g_dbConn.GetIDFromField(scheduleID, "timezones", "external_id", -1, false, conn, trans);
                // Unlike the group-reader key, no extra prefix is added: with prefix "P1_",
                // clearance 9, zone 20 and timezone 3 the key is "P1_9:20:3".
                gz.external_id = groupID + ":" + gz.zone_id + ":" + gz.timezone_id;

                // zone 2
                gz2.zone_id = int.Parse(g_dbConn.GetFieldFromField(doorID, "doors", "zone_2_id", null, conn, trans));
                gz2.group_id = gz.group_id;
                gz2.timezone_id = gz.timezone_id;
                gz2.external_id = groupID + ":" + gz2.zone_id + ":" + gz2.timezone_id;

                groupZones.Add(gz);
                groupZones.Add(gz2);
            }
        }

        /// <summary>
        /// Adds the entry-reader record and then the exit-reader record for one clearance-door row,
        /// built by MapReaderFromDoor.
        /// </summary>
        private void MapGroupReader(JObject clearanceDoor, ref List<BaseData> groupReaders, DbConnection conn, DbTransaction trans)
        {
            GroupReaderData gr = new GroupReaderData();
            GroupReaderData gr2 = new GroupReaderData();

            // Check if the JSON object is null or empty
            if (clearanceDoor == null || string.IsNullOrEmpty(clearanceDoor.ToString()))
            {
                return;
            }
            string doorID = GetExternalIDPrefix() + clearanceDoor["DoorID"].ToString();
            string groupID = GetExternalIDPrefix() + clearanceDoor["ClearanceID"].ToString();
            string scheduleID = GetExternalIDPrefix() + clearanceDoor["ScheduleID"].ToString();

            if (!string.IsNullOrEmpty(doorID))
            {
                // Map both directions
                MapReaderFromDoor(clearanceDoor, ref gr, ref gr2, doorID, groupID, scheduleID, conn, trans);
                groupReaders.Add(gr);
                groupReaders.Add(gr2);
            }
        }

        /// <summary>
        /// Extract data from Group User JObject and map to GroupUserData under list of users.
        /// </summary>
        /// <param name="groupJsonObject">JSON data</param>
        /// <param name="lstGroupsUsers">List of standard data</param>
        private void MapGroupUser(JObject groupJsonObject, ref List<BaseData> lstGroupsUsers, DbConnection conn, DbTransaction trans)
        {
            // Links a personnel record to a clearance. The user is resolved as in MapBadge,
            // through a dependency or a lookup; the group is always looked up.
            GroupUserData groupData = new GroupUserData();
            bool bAncestorUsr = false;

            // Check if the JSON object is null or empty
            if (groupJsonObject == null || string.IsNullOrEmpty(groupJsonObject.ToString()))
            {
                return;
            }

            groupData.external_id = GetExternalIDPrefix() + groupJsonObject["ObjectID"].ToString();
            groupData.external_data = groupJsonObject["PersonnelID"].ToString();
            groupData.external_data_2 = groupJsonObject["ClearanceID"].ToString();
            if (lstGroupsUsers.OfType<UserData>().Any())
            {
                UserData usr = lstGroupsUsers.OfType<UserData>().Where(x => x.external_id == GetExternalIDPrefix() + groupData.external_data && string.IsNullOrEmpty(x.deleted_at)).FirstOrDefault();
                if (usr != null)
                {
                    bAncestorUsr = true;
                    // The dependency is registered under user_id, so this record is tied to the
                    // UserData found in the same list instead of to a looked-up id.
                    usr.lstDependencies.Add(new BaseDataDependency("user_id", groupData, ""));
                }
            }
            if (!bAncestorUsr)
                groupData.user_id = g_dbConn.GetIDFromField(GetExternalIDPrefix() + groupData.external_data, "users", "external_id", 1, false, conn, trans); ;
            // The group must already be stored locally under prefix plus ClearanceID.
            groupData.group_id = g_dbConn.GetIDFromField(GetExternalIDPrefix() + groupData.external_data_2, "groups", "external_id", 1, false, conn, trans);
            lstGroupsUsers.Add(groupData);
        }

        /// <summary>
        /// Extract data from timezoneJsonObject JObject and map to TimezoneData under list of standard data
        /// </summary>
        /// <param name="timezoneJsonObject">JSON data</param>
        /// <param name="lstTimeZones">List of standard data</param>
        private void MapTimezone(JObject timezoneJsonObject, ref List<BaseData> lstTimeZones)
        {
            // Only the empty-text case is checked here, so a null argument throws
            // NullReferenceException.
            TimezoneData tzData = new TimezoneData();

            // Check if the JSON object is null or empty
            if (string.IsNullOrEmpty(timezoneJsonObject.ToString()))
            {
                return;
            }

            // The schedule's ObjectID forms the external_id that the group-zone and group-reader
            // mappers use as scheduleID.
            tzData.external_id = GetExternalIDPrefix() + timezoneJsonObject["ObjectID"].ToString();
            tzData.name = timezoneJsonObject["Name"].ToString();
            lstTimeZones.Add(tzData);
        }
    }
}
