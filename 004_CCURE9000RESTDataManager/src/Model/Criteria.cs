/*
 * Defines the JSON request bodies for object queries, journal searches and login. Because each
 * class carries DataContract, Json.NET serializes only members marked DataMember, under the names
 * given there. EmitDefaultValue false drops members holding the default for their type, such as
 * null, or 0 for a plain int.
 */
using System;
using System.Collections.Generic;
using System.Runtime.Serialization; // Required for DataContractAttribute and DataMemberAttribute.
namespace CCURE9000RESTDataManager.Model
{
    [DataContract]
    public class Criteria
    {
        /// <summary>
        /// Every argument is optional, so a bare Criteria serializes to an empty JSON object;
        /// ApiGenerator fills the properties after construction.
        /// </summary>
        public Criteria(string Type = null, string whereClause = null, List<string> displayProperties = null, int? pageSize = null, int? pageNumber = null, bool? loadCollection = null, bool? Count = null)
        {
            this.Type = Type;
            WhereClause = whereClause;
            DisplayProperties = displayProperties;
            LoadCollection = loadCollection;
            PageSize = pageSize;
            PageNumber = pageNumber;
            this.Count = Count;
        }

        [DataMember(Name = "TypeFullName", EmitDefaultValue = false)]
        public string Type { get; set; }
        [DataMember(Name = "WhereClause", EmitDefaultValue = false)]
        public string WhereClause { get; set; }
        [DataMember(Name = "DisplayProperties", EmitDefaultValue = false)]
        public List<string> DisplayProperties { get; set; }
        [DataMember(Name = "LoadCollection", EmitDefaultValue = false)]
        public bool? LoadCollection { get; set; }
        [DataMember(Name = "PageSize", EmitDefaultValue = false)]
        public int? PageSize { get; set; }
        [DataMember(Name = "PageNumber", EmitDefaultValue = false)]
        public int? PageNumber { get; set; }
        /// <summary>
        /// Sent as CountOnly. GetObjectsCount requires it to be true and then parses the reply as a
        /// single integer.
        /// </summary>
        [DataMember(Name = "CountOnly", EmitDefaultValue = false)]
        public bool? Count { get; set; }
    }

    [DataContract]
    public class JournalCriteria
    {
        [DataMember(Name = "startDateTime", EmitDefaultValue = false)]
        public string StartDateTime { get; set; }
        [DataMember(Name = "endDateTime", EmitDefaultValue = false)]
        public string EndDateTime { get; set; }
        [DataMember(Name = "objectType", EmitDefaultValue = false)]
        public string ObjType { get; set; }
        [DataMember(Name = "objectGuid", EmitDefaultValue = false)]
        public string GUID { get; set; }
        [DataMember(Name = "sortOrder", EmitDefaultValue = false)]
        public string SortBy { get; set; }
        /// <summary>
        /// These are plain ints, so a PageSize, PageNumber or PartitionID of 0 is left out of the
        /// JSON entirely rather than sent as 0.
        /// </summary>
        [DataMember(Name = "pageSize", EmitDefaultValue = false)]
        public int PageSize { get; set; }
        [DataMember(Name = "pageNumber", EmitDefaultValue = false)]
        public int PageNumber { get; set; }
        [DataMember(Name = "messageTypes", EmitDefaultValue = false)]
        public List<string> MsgTypes { get; set; }
        [DataMember(Name = "partitionId", EmitDefaultValue = false)]
        public int PartitionID { get; set; }
    }

    [DataContract]
    public class Login
    {
        /// <summary>
        /// Serialized by AuthenticateLogin as the login body. The keys are the literal names in the
        /// DataMember attributes below, and a null field is left out.
        /// </summary>
        public Login(string userName, string password, string clientName, string clientID, string clientVersion)
        {
            UserName = userName;
            Password = password;
            ClientName = clientName;
            ClientID = clientID;
            ClientVersion = clientVersion;
        }

        [DataMember(Name = "<UserName>k__BackingField", EmitDefaultValue = false)]
        public string UserName { get; set; }
        [DataMember(Name = "<Password>k__BackingField", EmitDefaultValue = false)]
        public string Password { get; set; }
        [DataMember(Name = "<ClientName>k__BackingField", EmitDefaultValue = false)]
        public string ClientName { get; set; }
        [DataMember(Name = "<ClientID>k__BackingField", EmitDefaultValue = false)]
        public string ClientID { get; set; }
        [DataMember(Name = "<ClientVersion>k__BackingField", EmitDefaultValue = false)]
        public string ClientVersion { get; set; }
    }
}
