// Stand-in for the EWS managed API's items (called members only): mails, tasks, contacts and
// appointments kept in the Exchange stand-in's mailbox store. A bound item reads only the
// properties its property set loaded, as EWS does; MIME content is what the store gives (mail as
// stored, a rendering for tasks, a vCard for contacts) and is refused on saving a task or contact.
using System;
using System.Collections.Generic;
using System.Globalization;
using System.Linq;
using ExchangeStandIn;

namespace Microsoft.Exchange.WebServices.Data
{
    public enum BasePropertySet { IdOnly = 0, FirstClassProperties = 1 }
    public enum BodyType { HTML = 0, Text = 1 }
    public enum Importance { Low = 0, Normal = 1, High = 2 }
    public enum Sensitivity { Normal = 0, Personal = 1, Private = 2, Confidential = 3 }
    public enum TaskStatus { NotStarted = 0, InProgress = 1, Completed = 2, WaitingOnOthers = 3, Deferred = 4 }
    public enum MapiPropertyType { Integer = 14, IntegerArray = 15 }
    public enum EmailAddressKey { EmailAddress1 = 0, EmailAddress2 = 1, EmailAddress3 = 2 }
    public enum PhysicalAddressKey { Business = 0, Home = 1, Other = 2 }
    public enum ImAddressKey { ImAddress1 = 0, ImAddress2 = 1, ImAddress3 = 2 }
    public enum PhoneNumberKey
    {
        AssistantPhone = 0, BusinessFax = 1, BusinessPhone = 2, BusinessPhone2 = 3, Callback = 4, CarPhone = 5,
        CompanyMainPhone = 6, HomeFax = 7, HomePhone = 8, HomePhone2 = 9, Isdn = 10, MobilePhone = 11, OtherFax = 12,
        OtherTelephone = 13, Pager = 14, PrimaryPhone = 15, RadioPhone = 16, Telex = 17, TtyTddPhone = 18
    }

    public abstract class PropertyDefinitionBase
    {
        internal string name;
    }

    public class PropertyDefinition : PropertyDefinitionBase
    {
        internal PropertyDefinition(string name) { this.name = name; }
    }

    public class ExtendedPropertyDefinition : PropertyDefinitionBase
    {
        internal readonly MapiPropertyType mapiType;
        public ExtendedPropertyDefinition(int tag, MapiPropertyType mapiType) { name = "Mapi." + tag.ToString("X4"); this.mapiType = mapiType; }
    }

    public static class ItemSchema
    {
        public static readonly PropertyDefinition Subject = new PropertyDefinition("Subject"), Body = new PropertyDefinition("Body"),
            MimeContent = new PropertyDefinition("MimeContent"), IsDraft = new PropertyDefinition("IsDraft"),
            DateTimeReceived = new PropertyDefinition("DateTimeReceived"), DateTimeSent = new PropertyDefinition("DateTimeSent"),
            DisplayCc = new PropertyDefinition("DisplayCc"), DisplayTo = new PropertyDefinition("DisplayTo"), Size = new PropertyDefinition("Size"),
            ReminderDueBy = new PropertyDefinition("ReminderDueBy"), ReminderMinutesBeforeStart = new PropertyDefinition("ReminderMinutesBeforeStart"), Importance = new PropertyDefinition("Importance"),
            Sensitivity = new PropertyDefinition("Sensitivity");
    }

    public static class EmailMessageSchema
    {
        public static readonly PropertyDefinition IsRead = new PropertyDefinition("IsRead"), From = new PropertyDefinition("From"),
            ReceivedBy = new PropertyDefinition("ReceivedBy");
    }

    public static class TaskSchema
    {
        public static readonly PropertyDefinition ActualWork = new PropertyDefinition("ActualWork"), AssignedTime = new PropertyDefinition("AssignedTime"),
            BillingInformation = new PropertyDefinition("BillingInformation"), ChangeCount = new PropertyDefinition("ChangeCount"),
            Companies = new PropertyDefinition("Companies"), CompleteDate = new PropertyDefinition("CompleteDate"),
            Contacts = new PropertyDefinition("Contacts"), DelegationState = new PropertyDefinition("DelegationState"),
            Delegator = new PropertyDefinition("Delegator"), DueDate = new PropertyDefinition("DueDate"), IsComplete = new PropertyDefinition("IsComplete"),
            IsRecurring = new PropertyDefinition("IsRecurring"), IsTeamTask = new PropertyDefinition("IsTeamTask"), Mileage = new PropertyDefinition("Mileage"),
            Mode = new PropertyDefinition("Mode"), Owner = new PropertyDefinition("Owner"), PercentComplete = new PropertyDefinition("PercentComplete"),
            Recurrence = new PropertyDefinition("Recurrence"), StartDate = new PropertyDefinition("StartDate"), Status = new PropertyDefinition("Status"),
            StatusDescription = new PropertyDefinition("StatusDescription"), TotalWork = new PropertyDefinition("TotalWork");
    }

    public class PropertySet
    {
        readonly BasePropertySet basePropertySet;
        readonly HashSet<string> names = new HashSet<string>();
        internal readonly HashSet<string> excluded = new HashSet<string> { "MimeContent" };

        public PropertySet(BasePropertySet basePropertySet, params PropertyDefinitionBase[] additionalProperties)
        {
            this.basePropertySet = basePropertySet;
            foreach (PropertyDefinitionBase p in additionalProperties)
                Add(p);
        }

        public PropertySet(params PropertyDefinitionBase[] additionalProperties)
            : this(BasePropertySet.FirstClassProperties, additionalProperties) { }

        public void Add(PropertyDefinitionBase property) { names.Add(property.name); }

        internal bool Has(string name)
        {
            // Unlike EWS, FirstClassProperties here covers every property name not excluded,
            // extended properties included; EWS returns an extended property only when it is added
            // to the set.
            return names.Contains(name) || (basePropertySet == BasePropertySet.FirstClassProperties && !excluded.Contains(name));
        }
    }

    public class MimeContent
    {
        public byte[] Content { get; set; }
    }

    public class MessageBody
    {
        public MessageBody(BodyType bodyType, string text) { BodyType = bodyType; Text = text; }
        public BodyType BodyType { get; set; }
        public string Text { get; set; }
    }

    public class EmailAddress
    {
        public EmailAddress(string smtpAddress) { Address = smtpAddress; }
        public string Name { get; set; }
        public string Address { get; set; }
        internal string RoutingType;

        public override string ToString()
        {
            if (string.IsNullOrEmpty(Address))
                return "";
            string address = string.IsNullOrEmpty(RoutingType) ? Address : RoutingType + ":" + Address;
            return string.IsNullOrEmpty(Name) ? address : Name + " <" + address + ">";
        }
    }

    public class StringList : List<string>
    {
        public override string ToString() { return string.Join(",", this); }
    }

    public class PhysicalAddressEntry
    {
        public string Street { get; set; }
        public string City { get; set; }
        public string State { get; set; }
        public string PostalCode { get; set; }
        public string CountryOrRegion { get; set; }
    }

    public class Recurrence
    {
        public DateTime StartDate { get; set; }
        public DateTime? EndDate { get; set; }
        public int? NumberOfOccurrences { get; set; }

        public sealed class DailyPattern : Recurrence { }
    }

    public class AttachmentCollection
    {
        readonly Item owner;
        internal AttachmentCollection(Item owner) { this.owner = owner; }

        /// <summary>
        /// Returns nothing, unlike EWS, which returns the new FileAttachment; the file is kept as
        /// the item's Attachment.N.Name and Attachment.N.Data properties, N being the first free
        /// index from 0.
        /// </summary>
        public void AddFileAttachment(string name, byte[] content)
        {
            int i = 0;
            while (owner.stored["Attachment." + i + ".Name"] != null)
                i++;
            owner.stored["Attachment." + i + ".Name"] = name;
            owner.stored["Attachment." + i + ".Data"] = Convert.ToBase64String(content);
        }
    }

    public class Item
    {
        internal readonly ExchangeService service;
        internal StoreItem stored = new StoreItem();
        /// <summary>What a bound item loaded; null for a new item, whose properties are all readable.</summary>
        PropertySet loaded;
        MimeContent mime;

        public Item(ExchangeService service) { this.service = service; }

        internal virtual string DefaultFolder { get { return "drafts"; } }

        internal static Item FromStore(ExchangeService service, StoreItem s, PropertySet loaded)
        {
            string c = s.ItemClass ?? "";
            Item item = c.StartsWith("IPM.Task") ? new Task(service) : c.StartsWith("IPM.Contact") ? new Contact(service)
                : c.StartsWith("IPM.Appointment") ? new Appointment(service) : (Item)new EmailMessage(service);
            item.stored = s;
            item.loaded = loaded;
            return item;
        }

        public static Item Bind(ExchangeService service, ItemId id, PropertySet propertySet)
        {
            DirectoryUser user = service.Request("GetItem", id);
            StoreItem s = Mailboxes.Item(id.UniqueId);
            if (s == null)
                throw new ServiceResponseException("The specified object was not found in the store.");
            ExchangeService.CheckAccess(s.Folder, user);
            return FromStore(service, s, propertySet);
        }

        public ItemId Id { get { return stored.Id == null ? null : new ItemId(stored.Id); } }

        public string ItemClass
        {
            get { Check("ItemClass"); return stored.ItemClass; }
            set { stored.ItemClass = value; }
        }

        public string Subject { get { return Get("Subject"); } set { stored["Subject"] = value; } }
        public string DisplayCc { get { return Get("DisplayCc"); } }
        public string DisplayTo { get { return Get("DisplayTo"); } }
        public DateTime DateTimeReceived { get { return GetDate("DateTimeReceived") ?? default(DateTime); } }
        public DateTime DateTimeSent { get { return GetDate("DateTimeSent") ?? default(DateTime); } }
        public bool IsDraft { get { return (Flags("IsDraft") & 8) != 0; } }
        public int Size { get { return int.Parse(Get("Size") ?? "0"); } }
        public DateTime ReminderDueBy { get { return GetDate("ReminderDueBy") ?? default(DateTime); } set { SetDate("ReminderDueBy", value); } }
        public int ReminderMinutesBeforeStart { get { return int.Parse(Get("ReminderMinutesBeforeStart") ?? "15"); } set { stored["ReminderMinutesBeforeStart"] = value.ToString(); } }
        public Importance Importance { get { return (Importance)int.Parse(Get("Importance") ?? "1"); } set { stored["Importance"] = ((int)value).ToString(); } }
        public Sensitivity Sensitivity { get { return (Sensitivity)int.Parse(Get("Sensitivity") ?? "0"); } set { stored["Sensitivity"] = ((int)value).ToString(); } }
        public AttachmentCollection Attachments { get { return new AttachmentCollection(this); } }

        /// <summary>
        /// Write-only here, unlike EWS, where Body can also be read once loaded.
        /// </summary>
        public MessageBody Body
        {
            set { stored["Body"] = value == null ? null : value.Text; stored["Body.Type"] = value == null ? null : value.BodyType.ToString(); }
        }

        public MimeContent MimeContent
        {
            get
            {
                if (stored.Id == null)
                    return mime;
                Check("MimeContent");
                return new MimeContent { Content = ItemContent.Mime(stored) };
            }
            set { mime = value; }
        }

        public void SetExtendedProperty(ExtendedPropertyDefinition extendedPropertyDefinition, object value)
        {
            // As in EWS, a property of an array type takes only an array.
            if (extendedPropertyDefinition.mapiType == MapiPropertyType.IntegerArray && !(value is Array))
                throw new ArgumentException(string.Format("Type {0} can't be used as an array of type {1}.", value.GetType(), typeof(int)));
            // Only the value's invariant string form is kept; the MAPI type is not stored with it.
            stored[extendedPropertyDefinition.name] = Convert.ToString(value, CultureInfo.InvariantCulture);
        }

        /// <summary>Creates the item in the default folder of its kind (Drafts for mail).</summary>
        public void Save()
        {
            if (stored.Id != null)
                throw new ServiceLocalException("This operation can't be performed because this service object already has an ID.");
            DirectoryUser user = service.Request("CreateItem", stored.ItemClass);
            if (mime != null && mime.Content != null)
            {
                if (!(this is EmailMessage))
                    throw new ServiceResponseException("MIME content is not supported for this item type.");
                stored.Content = mime.Content;
                ItemContent.ReadMime(stored);
            }
            string now = DateTime.UtcNow.ToString("o");
            stored.ItemClass = stored.ItemClass ?? "IPM.Note";
            // A contact without a subject takes the name made from its name fields.
            if (this is Contact && string.IsNullOrEmpty(stored["Subject"]))
                stored["Subject"] = ItemContent.FullName(stored);
            stored["DateTimeSent"] = stored["DateTimeSent"] ?? now;
            stored["DateTimeReceived"] = stored["DateTimeReceived"] ?? now;
            // MAPI message flags (PR_MESSAGE_FLAGS, 0x0E07): an item created without them is an
            // unsent (draft) and read one.
            stored["Flags"] = stored["Mapi.0E07"] ?? "9";
            // Size is the length of the item's MIME rendering, not a size the server computes as
            // in EWS.
            stored["Size"] = ItemContent.Mime(stored).Length.ToString();
            Mailboxes.Save(stored, Mailboxes.WellKnown(user, DefaultFolder));
            mime = null;
        }

        public Item Move(FolderId destinationFolderId)
        {
            DirectoryUser user = service.Request("MoveItem", destinationFolderId);
            StoreItem s = stored.Id == null ? null : Mailboxes.Item(stored.Id);
            if (s == null)
                throw new ServiceResponseException("The specified object was not found in the store.");
            ExchangeService.CheckAccess(s.Folder, user);
            Mailboxes.Move(s, service.Folder(destinationFolderId, user));
            // As in EWS, this item keeps its old id; the moved item returned holds only the new one.
            return FromStore(service, s, new PropertySet(BasePropertySet.IdOnly));
        }

        void Check(string name)
        {
            if (loaded != null && !loaded.Has(name))
                throw new ServiceObjectPropertyException("You must load or assign this property before you can read its value.");
        }

        internal string Get(string name)
        {
            Check(name);
            return stored[name];
        }

        internal int Flags(string name)
        {
            Check(name);
            return int.Parse(stored["Flags"] ?? "9");
        }

        internal DateTime? GetDate(string name)
        {
            return ParseDate(Get(name));
        }

        internal static DateTime? ParseDate(string v)
        {
            return v == null ? (DateTime?)null : DateTime.Parse(v, CultureInfo.InvariantCulture, DateTimeStyles.RoundtripKind);
        }

        internal void SetDate(string name, DateTime? value)
        {
            // The service's time zone plays no part here, unlike EWS: a local time is turned into
            // UTC and an unspecified one is taken as UTC already, so 09:00 unspecified is stored
            // as 09:00Z.
            DateTime? utc = value.HasValue ? (value.Value.Kind == DateTimeKind.Local ? value.Value.ToUniversalTime() : DateTime.SpecifyKind(value.Value, DateTimeKind.Utc)) : value;
            stored[name] = utc.HasValue ? utc.Value.ToString("o") : null;
        }
    }

    public class EmailMessage : Item
    {
        public EmailMessage(ExchangeService service) : base(service) { ItemClass = "IPM.Note"; }
        public bool IsRead { get { return (Flags("IsRead") & 1) != 0; } }

        public EmailAddress From
        {
            get
            {
                Get("From");
                string address = stored["From.Address"];
                return address == null ? null : new EmailAddress(address) { Name = stored["From.Name"], RoutingType = "SMTP" };
            }
        }
    }

    public class Appointment : Item
    {
        public Appointment(ExchangeService service) : base(service) { ItemClass = "IPM.Appointment"; }
        internal override string DefaultFolder { get { return "calendar"; } }
    }

    public class Task : Item
    {
        public Task(ExchangeService service) : base(service) { ItemClass = "IPM.Task"; }
        internal override string DefaultFolder { get { return "tasks"; } }

        public int? ActualWork { get { return Int("ActualWork"); } set { stored["ActualWork"] = value.ToString(); } }
        public int? TotalWork { get { return Int("TotalWork"); } set { stored["TotalWork"] = value.ToString(); } }
        public string BillingInformation { get { return Get("BillingInformation"); } set { stored["BillingInformation"] = value; } }
        public string Mileage { get { return Get("Mileage"); } set { stored["Mileage"] = value; } }
        public DateTime? CompleteDate { get { return GetDate("CompleteDate"); } set { SetDate("CompleteDate", value); } }
        public DateTime? DueDate { get { return GetDate("DueDate"); } set { SetDate("DueDate", value); } }
        public DateTime? StartDate { get { return GetDate("StartDate"); } set { SetDate("StartDate", value); } }
        public double PercentComplete
        {
            get { return double.Parse(Get("PercentComplete") ?? "0", CultureInfo.InvariantCulture); }
            set { stored["PercentComplete"] = value.ToString(CultureInfo.InvariantCulture); }
        }
        public TaskStatus Status { get { return (TaskStatus)int.Parse(Get("Status") ?? "0"); } set { stored["Status"] = ((int)value).ToString(); } }

        public StringList Companies
        {
            get { StringList l = new StringList(); string v = Get("Companies"); if (v != null) l.AddRange(v.Split('\n')); return l; }
            set { stored["Companies"] = value == null || value.Count == 0 ? null : string.Join("\n", value); }
        }

        public Recurrence Recurrence
        {
            get
            {
                Get("Recurrence");
                if (stored["Recurrence.StartDate"] == null)
                    return null;
                // Always a daily pattern holding only start, end and count, unlike EWS, which
                // gives back the pattern type that was saved together with its interval.
                return new Recurrence.DailyPattern
                {
                    StartDate = ParseDate(stored["Recurrence.StartDate"]).Value,
                    EndDate = ParseDate(stored["Recurrence.EndDate"]),
                    NumberOfOccurrences = stored["Recurrence.NumberOfOccurrences"] == null ? (int?)null : int.Parse(stored["Recurrence.NumberOfOccurrences"])
                };
            }
            set
            {
                SetDate("Recurrence.StartDate", value == null ? (DateTime?)null : value.StartDate);
                SetDate("Recurrence.EndDate", value == null ? null : value.EndDate);
                stored["Recurrence.NumberOfOccurrences"] = value == null || !value.NumberOfOccurrences.HasValue ? null : value.NumberOfOccurrences.ToString();
            }
        }

        int? Int(string name)
        {
            string v = Get(name);
            return string.IsNullOrEmpty(v) ? (int?)null : int.Parse(v);
        }
    }

    public class Contact : Item
    {
        public Contact(ExchangeService service) : base(service) { ItemClass = "IPM.Contact"; }
        internal override string DefaultFolder { get { return "contacts"; } }

        public string Surname { get { return Get("Surname"); } set { stored["Surname"] = value; } }
        public string GivenName { get { return Get("GivenName"); } set { stored["GivenName"] = value; } }
        public string MiddleName { get { return Get("MiddleName"); } set { stored["MiddleName"] = value; } }
        public string Profession { get { return Get("Profession"); } set { stored["Profession"] = value; } }
        public string Generation { get { return Get("Generation"); } set { stored["Generation"] = value; } }
        public string CompanyName { get { return Get("CompanyName"); } set { stored["CompanyName"] = value; } }
        public string SpouseName { get { return Get("SpouseName"); } set { stored["SpouseName"] = value; } }
        public string Manager { get { return Get("Manager"); } set { stored["Manager"] = value; } }
        public string NickName { get { return Get("NickName"); } set { stored["NickName"] = value; } }
        public string JobTitle { get { return Get("JobTitle"); } set { stored["JobTitle"] = value; } }
        public string BusinessHomePage { get { return Get("BusinessHomePage"); } set { stored["BusinessHomePage"] = value; } }
        public DateTime? Birthday { get { return GetDate("Birthday"); } set { SetDate("Birthday", value); } }
        public DateTime? WeddingAnniversary { get { return GetDate("WeddingAnniversary"); } set { SetDate("WeddingAnniversary", value); } }
        public EmailAddressDictionary EmailAddresses { get { return new EmailAddressDictionary(this); } }
        public PhysicalAddressDictionary PhysicalAddresses { get { return new PhysicalAddressDictionary(this); } }
        public PhoneNumberDictionary PhoneNumbers { get { return new PhoneNumberDictionary(this); } }
        public ImAddressDictionary ImAddresses { get { return new ImAddressDictionary(this); } }
    }

    /// <summary>A contact's keyed entries, kept as the contact's properties "Prefix.Key".</summary>
    public abstract class ContactDictionary<TKey>
    {
        readonly Item contact;
        readonly string prefix;
        internal ContactDictionary(Item contact, string prefix) { this.contact = contact; this.prefix = prefix; }

        internal string Name(TKey key)
        {
            if (!Enum.IsDefined(typeof(TKey), key))
                throw new ArgumentOutOfRangeException("key");
            return prefix + "." + key;
        }

        internal string this[TKey key, string part]
        {
            get { return contact.Get(Name(key) + part); }
            set { contact.stored[Name(key) + part] = value; }
        }

        public bool Contains(TKey key) { return contact.Get(Name(key)) != null; }
    }

    public class EmailAddressDictionary : ContactDictionary<EmailAddressKey>
    {
        internal EmailAddressDictionary(Item c) : base(c, "Email") { }
        /// <summary>
        /// Setter only; the EWS dictionaries can also be read by key and offer TryGetValue.
        /// </summary>
        public EmailAddress this[EmailAddressKey key]
        {
            set { this[key, ""] = value == null ? null : value.Address; }
        }
    }

    public class PhoneNumberDictionary : ContactDictionary<PhoneNumberKey>
    {
        internal PhoneNumberDictionary(Item c) : base(c, "Phone") { }
        public string this[PhoneNumberKey key] { set { this[key, ""] = value; } }
    }

    public class ImAddressDictionary : ContactDictionary<ImAddressKey>
    {
        internal ImAddressDictionary(Item c) : base(c, "Im") { }
        public string this[ImAddressKey key] { set { this[key, ""] = value; } }
    }

    public class PhysicalAddressDictionary : ContactDictionary<PhysicalAddressKey>
    {
        internal PhysicalAddressDictionary(Item c) : base(c, "Address") { }
        public PhysicalAddressEntry this[PhysicalAddressKey key]
        {
            set
            {
                this[key, ".Street"] = value == null ? null : value.Street;
                this[key, ".City"] = value == null ? null : value.City;
                this[key, ".State"] = value == null ? null : value.State;
                this[key, ".PostalCode"] = value == null ? null : value.PostalCode;
                this[key, ".CountryOrRegion"] = value == null ? null : value.CountryOrRegion;
            }
        }
    }
}
