/*
 * Wraps one Exchange item, reached through the EWS Managed API, so it can be exported and later
 * re-created. Metadata is kept in a key/value attribute map that Initialize fills from the server.
 * Content is kept in a byte buffer that body loads lazily and caches: raw MIME for most items, and
 * for tasks a "Key:value" text header followed by the MIME between <MimeContent> markers. Create
 * first tries to store that buffer as MIME in a new item. If that fails, it parses the same text
 * line by line as a task or a contact. Each successful create or upload puts the new item's id
 * into itemref and calls Initialize, so the attributes then describe the stored copy.
 */
using System;
using System.Collections.Generic;
using System.Linq;
using System.Text;
using Microsoft.Exchange.WebServices.Data;
namespace MelraRen
{
    /// <summary>
    /// State is per item: one Exchange id, one service wrapper, one cached content buffer and one
    /// attribute map. Nothing here synchronises access, so an instance is meant to be used from one
    /// caller at a time.
    /// </summary>
    class CAlvaNoMessage: IAlvaNoEmail
    {
        /// <summary>
        /// Exchange id of the wrapped item. It is null for an instance built from the service
        /// alone, until Create or CreateEmailFromPropSTM assigns the id of a newly stored item.
        /// While it is null, the body getter and Initialize make no server calls.
        /// </summary>
        private ItemId itemref;
        private CServiceImperson serviceref;
        /// <summary>
        /// Cached content bytes. They are filled on the first read of body when itemref is set, or
        /// assigned directly through the setter. While this is non-null, the body getter returns it
        /// without going back to the server.
        /// </summary>
        private byte[] data;
        /// <summary>
        /// Key/value metadata such as name, class, subject, times and size, which the Attributes
        /// property serialises. Keys such as path are only read in this class; they have to come
        /// from SetAttribute or the Attributes setter.
        /// </summary>
        private CJsonSim attributes = new CJsonSim();
        /// <summary>
        /// Item class captured by the item constructor; the body getter uses it to choose the task
        /// text export. Create and CreateEmailFromPropSTM take a parameter with the same name,
        /// which hides this field inside those methods.
        /// </summary>
        private String objclass = null;
        /// <summary>
        /// Used when an item is to be created rather than read. itemref stays null, so content has
        /// to be supplied through the body setter before Create can store anything.
        /// </summary>
        public CAlvaNoMessage(CServiceImperson service)
        {
            serviceref = service;

            EuGarbageMgr.Collect();
        }

        /// <summary>
        /// Records the id and class of an item that already exists on the server, without binding
        /// it again. The attributes hold the EWS unique id as name and the class, so they are
        /// usable before Initialize runs.
        /// </summary>
        public CAlvaNoMessage(CServiceImperson service, Item item)
        {
            itemref = item.Id;
            serviceref = service;
            objclass = item.ItemClass;
            attributes["name"] = itemref.UniqueId;
            attributes["class"] = item.ItemClass;
            // An empty ItemClass from the server falls back to EuObjBuilder.ItemClass, which works
            // on the item object, so the class attribute is filled from the item itself.
            if (attributes["class"].Length == 0)
            {
                attributes["class"] = EuObjBuilder.ItemClass(item);
            }

            EuGarbageMgr.Collect();
        }

        /// <summary>
        /// Rebuilt from the parsed map each time the Attributes setter runs; the constructors leave
        /// it unset.
        /// </summary>
        public EuEWSID ID { get; set; }

        /// <summary>
        /// Reading gives the JSON text of the attribute map, with "{}" as the fallback when the map
        /// is null. Writing replaces the whole map, so keys set earlier through SetAttribute are
        /// lost, and a null value changes nothing.
        /// </summary>
        public string Attributes
        {
            get
            {
                if (attributes != null)
                {
                    return attributes.Dump();
                }

                return "{}";
            }

            set
            {
                if(value != null)
                {
                    attributes = new CJsonSim(value);
                    // ID is derived from the newly parsed map right after it replaces the old one,
                    // so the two stay consistent for this assignment.
                    ID = EuEWSID.FromAtrributes(attributes);
                }
            }
        }

        /// <summary>
        /// Passes straight through to the CJsonSim indexer. Initialize and Create rely on the same
        /// indexer for class, path and name.
        /// </summary>
        public string GetAttribute(string key)
        {
            return attributes[key];
        }

        public void SetAttribute(string key, string value)
        {
            attributes[key] = value;
        }

        /// <summary>
        /// Lazy content fetch. It runs only when an id is known and nothing is cached, so the first
        /// read costs one Item.Bind and later reads return the cached bytes until UnInitialize or
        /// the setter clears them.
        /// </summary>
        public byte[] body
        {
            get
            {
                if (itemref != null && data == null)
                {
                    // Tasks are exported as "Key:value" lines followed by their MIME. Create's
                    // task parser reads exactly these prefixes back, so a field added here needs a
                    // matching branch there.
                    if (objclass == "IPM.Task")
                    {
                        // IdOnly plus an explicit list of task properties. MimeContent is included
                        // because the end of the export is the item's MIME.
                        PropertySet propertiesTask = new PropertySet(BasePropertySet.IdOnly);
                        propertiesTask.Add(ItemSchema.Subject);
                        propertiesTask.Add(ItemSchema.Body);
                        propertiesTask.Add(TaskSchema.ActualWork);
                        propertiesTask.Add(TaskSchema.AssignedTime);
                        propertiesTask.Add(TaskSchema.BillingInformation);
                        propertiesTask.Add(TaskSchema.ChangeCount);
                        propertiesTask.Add(TaskSchema.Companies);
                        propertiesTask.Add(TaskSchema.CompleteDate);
                        propertiesTask.Add(TaskSchema.Contacts);
                        propertiesTask.Add(TaskSchema.DelegationState);
                        propertiesTask.Add(TaskSchema.Delegator);
                        propertiesTask.Add(TaskSchema.DueDate);
                        propertiesTask.Add(TaskSchema.IsComplete);
                        propertiesTask.Add(TaskSchema.IsRecurring);
                        propertiesTask.Add(TaskSchema.IsTeamTask);
                        propertiesTask.Add(TaskSchema.Mileage);
                        propertiesTask.Add(TaskSchema.Mode);
                        propertiesTask.Add(TaskSchema.Owner);
                        propertiesTask.Add(TaskSchema.PercentComplete);
                        propertiesTask.Add(TaskSchema.Recurrence);
                        propertiesTask.Add(TaskSchema.StartDate);
                        propertiesTask.Add(TaskSchema.Status);
                        propertiesTask.Add(TaskSchema.StatusDescription);
                        propertiesTask.Add(TaskSchema.TotalWork);
                        propertiesTask.Add(ItemSchema.MimeContent);
                        propertiesTask.Add(ItemSchema.ReminderDueBy);
                        propertiesTask.Add(ItemSchema.ReminderMinutesBeforeStart);
                        propertiesTask.Add(ItemSchema.Importance);
                        propertiesTask.Add(ItemSchema.Sensitivity);
                        // This Bind is not inside a try here, so a failure propagates out of the
                        // getter. GetContent catches it and returns null, while Create's outer
                        // catch logs it.
                        Item item = Item.Bind(serviceref.Service(), itemref, propertiesTask);
                        propertiesTask = null;
                        // If the bound item is not a Task, data stays null and body returns null.
                        // The next read then binds again.
                        Task task = item as Task;

                        if (task != null)
                        {
                            //Export Task object to disk
                            StringBuilder strMimeContent = new StringBuilder();
                            // Each field is written inside its own try, so a property that throws,
                            // for example because a sub-object is null, only logs and drops that
                            // one line instead of losing the whole export.
                            try
                            {
                                strMimeContent.Append(String.Format("Subject:{0}\r\n", task.Subject));
                            }
                            catch (Exception ex)
                            {
                                CAlvaNoLog.WriteLogFile(String.Format("body fail, error:{0}", ex.Message));
                            }
                            try
                            {
                                // Nullable fields are written only when they have a value. A
                                // missing line on restore simply leaves the new task's property at
                                // its default.
                                if (task.ActualWork.HasValue)
                                {
                                    strMimeContent.Append(String.Format("ActualWork:{0}\r\n", task.ActualWork));
                                }
                            }
                            catch (Exception ex)
                            {
                                CAlvaNoLog.WriteLogFile(String.Format("body fail, error:{0}", ex.Message));
                            }
                            try
                            {
                                strMimeContent.Append(String.Format("BillingInformation:{0}\r\n", task.BillingInformation));
                            }
                            catch (Exception ex)
                            {
                                CAlvaNoLog.WriteLogFile(String.Format("body fail, error:{0}", ex.Message));
                            }
                            try
                            {
                                if (task.CompleteDate.HasValue)
                                {
                                    strMimeContent.Append(String.Format("CompleteDate:{0}\r\n", task.CompleteDate.ToString()));
                                }
                            }
                            catch (Exception ex)
                            {
                                CAlvaNoLog.WriteLogFile(String.Format("body fail, error:{0}", ex.Message));
                            }
                            try
                            {
                                if (task.DueDate.HasValue)
                                {
                                    strMimeContent.Append(String.Format("DueDate:{0}\r\n", task.DueDate.ToString()));
                                }
                            }
                            catch (Exception ex)
                            {
                                CAlvaNoLog.WriteLogFile(String.Format("body fail, error:{0}", ex.Message));
                            }
                            try
                            {
                                strMimeContent.Append(String.Format("Mileage:{0}\r\n", task.Mileage));
                            }
                            catch (Exception ex)
                            {
                                CAlvaNoLog.WriteLogFile(String.Format("body fail, error:{0}", ex.Message));
                            }
                            try
                            {
                                strMimeContent.Append(String.Format("PercentComplete:{0}\r\n", task.PercentComplete.ToString()));
                            }
                            catch (Exception ex)
                            {
                                CAlvaNoLog.WriteLogFile(String.Format("body fail, error:{0}", ex.Message));
                            }
                            try
                            {
                                // If task.Recurrence is null, this access throws and is logged.
                                // The recurrence lines are then left out, and the restore builds
                                // no recurrence.
                                strMimeContent.Append(String.Format("Recurrence.StartDate:{0}\r\n", task.Recurrence.StartDate.ToString()));
                            }
                            catch (Exception ex)
                            {
                                CAlvaNoLog.WriteLogFile(String.Format("body fail, error:{0}", ex.Message));
                            }
                            try
                            {
                                if (task.Recurrence.EndDate.HasValue)
                                {
                                    strMimeContent.Append(String.Format("Recurrence.EndDate:{0}\r\n", task.Recurrence.EndDate.ToString()));
                                }
                            }
                            catch (Exception ex)
                            {
                                CAlvaNoLog.WriteLogFile(String.Format("body fail, error:{0}", ex.Message));
                            }
                            try
                            {
                                if (task.Recurrence.NumberOfOccurrences.HasValue)
                                {
                                    strMimeContent.Append(String.Format("Recurrence.NumberOfOccurrences:{0}\r\n", task.Recurrence.NumberOfOccurrences.ToString()));
                                }
                            }
                            catch (Exception ex)
                            {
                                CAlvaNoLog.WriteLogFile(String.Format("body fail, error:{0}", ex.Message));
                            }
                            try
                            {
                                if (task.StartDate.HasValue)
                                {
                                    strMimeContent.Append(String.Format("StartDate:{0}\r\n", task.StartDate.ToString()));
                                }
                            }
                            catch (Exception ex)
                            {
                                CAlvaNoLog.WriteLogFile(String.Format("body fail, error:{0}", ex.Message));
                            }
                            try
                            {
                                // Enums are written as their integer value. For example, a status
                                // held as 2 becomes "Status:2", and Create casts it straight back
                                // with (TaskStatus)Int32.Parse.
                                strMimeContent.Append(String.Format("Status:{0}\r\n", ((int)task.Status).ToString()));
                            }
                            catch (Exception ex)
                            {
                                CAlvaNoLog.WriteLogFile(String.Format("body fail, error:{0}", ex.Message));
                            }
                            try
                            {
                                if (task.TotalWork.HasValue)
                                {
                                    strMimeContent.Append(String.Format("TotalWork:{0}\r\n", task.TotalWork.ToString()));
                                }
                            }
                            catch (Exception ex)
                            {
                                CAlvaNoLog.WriteLogFile(String.Format("body fail, error:{0}", ex.Message));
                            }
                            try
                            {
                                // Dates use the default ToString here and DateTime.Parse in
                                // Create, and both follow the current culture. Export and restore
                                // therefore need matching culture settings for the values to
                                // round-trip.
                                strMimeContent.Append(String.Format("ReminderDueBy:{0}\r\n", task.ReminderDueBy.ToString()));
                            }
                            catch (Exception ex)
                            {
                                CAlvaNoLog.WriteLogFile(String.Format("body fail, error:{0}", ex.Message));
                            }
                            try
                            {
                                strMimeContent.Append(String.Format("Importance:{0}\r\n", ((int)task.Importance).ToString()));
                            }
                            catch (Exception ex)
                            {
                                CAlvaNoLog.WriteLogFile(String.Format("body fail, error:{0}", ex.Message));
                            }
                            try
                            {
                                strMimeContent.Append(String.Format("ReminderMinutesBeforeStart:{0}\r\n", task.ReminderMinutesBeforeStart.ToString()));
                            }
                            catch (Exception ex)
                            {
                                CAlvaNoLog.WriteLogFile(String.Format("body fail, error:{0}", ex.Message));
                            }
                            try
                            {
                                strMimeContent.Append(String.Format("Sensitivity:{0}\r\n", ((int)task.Sensitivity).ToString()));
                            }
                            catch (Exception ex)
                            {
                                CAlvaNoLog.WriteLogFile(String.Format("body fail, error:{0}", ex.Message));
                            }
                            try
                            {
                                // Companies goes out as a single line. Create puts everything
                                // after the prefix into a single-entry StringList.
                                if (task.Companies.Count > 0)
                                {
                                    strMimeContent.Append(String.Format("Companies:{0}\r\n", task.Companies.ToString()));
                                }
                            }
                            catch (Exception ex)
                            {
                                CAlvaNoLog.WriteLogFile(String.Format("body fail, error:{0}", ex.Message));
                            }

                            // Markers around the MIME. Create's parser skips both marker lines; at
                            // <MimeContent> it also resets its flag word, so only lines inside the
                            // MIME are handled as body or attachment data.
                            strMimeContent.Append("<MimeContent>\r\n");
                            // UTF-8 keeps non-ASCII characters in the MIME and in field values;
                            // Create reads the text back as UTF-8.
                            var encoding = new UTF8Encoding();
                            strMimeContent.Append(encoding.GetString(task.MimeContent.Content));
                            strMimeContent.Append("\r\n");
                            strMimeContent.Append("</MimeContent>");

                            // The result is the header lines, each ending in CRLF, then
                            // "<MimeContent>", the MIME text, a CRLF and "</MimeContent>" with no
                            // trailing CRLF, all encoded as UTF-8.
                            data = encoding.GetBytes(strMimeContent.ToString());
                            strMimeContent = null;
                            encoding = null;
                        }
                    }
                    else
                    {
                        // Non-task items request only MimeContent and cache its raw bytes
                        // unchanged. On failure the error is logged and data stays null, so body
                        // returns null.
                        try
                        {
                            PropertySet psPropSetStreamable = new PropertySet(BasePropertySet.IdOnly);
                            psPropSetStreamable.Add(ItemSchema.MimeContent);
                            Item itemStream = Item.Bind(serviceref.Service(), itemref, psPropSetStreamable);
                            data = itemStream.MimeContent.Content;
                            psPropSetStreamable = null;
                        }
                        catch (Exception ex)
                        {
                            CAlvaNoLog.WriteLogFile(String.Format("body fail, error:{0}", ex.Message));
                        }
                    }
                }

                return data;
            }

            // Both branches simply store the value. Assigning null makes the next read fetch from
            // the server again, but only when itemref is set.
            set
            {
                if (value != null)
                {
                    data = value;
                }
                else
                {
                    data = null;
                }
            }
        }

        /// <summary>
        /// Refreshes the attribute map from the server copy of itemref. It returns 0 when itemref
        /// is null (nothing is read) and when reading succeeds, even if single fields failed. It
        /// returns -1 only when the bind, or code outside the per-field tries, throws.
        /// </summary>
        public long Initialize()
        {
            try
            {
                if (itemref != null)
                {
                    // Metadata properties only, with no body or MIME, so this bind stays small
                    // compared with the content fetch.
                    PropertySet emailPropertySet = new PropertySet(ItemSchema.Subject, 
                        ItemSchema.IsDraft, ItemSchema.DateTimeReceived,
                        ItemSchema.DateTimeSent, ItemSchema.DisplayCc, ItemSchema.DisplayTo, ItemSchema.Size);

                    // The class test uses the value stored before binding, from the constructor,
                    // the Attributes setter or an earlier Initialize. The comparison is exact, so
                    // a class such as IPM.Note.SMIME does not get sender and read state.
                    if (attributes["class"] == "IPM.Note")
                    {
                        emailPropertySet.Add(EmailMessageSchema.IsRead);
                        emailPropertySet.Add(EmailMessageSchema.From);
                        emailPropertySet.Add(EmailMessageSchema.ReceivedBy);

                    }
                    Item email = Item.Bind(serviceref.Service(), itemref, emailPropertySet);
                    emailPropertySet = null;
                    // Every attribute is copied in its own try. A failure leaves that key at its
                    // previous value and is logged only when CAlvaNoLog.isTrace is set.
                    try
                    {
                        attributes["name"] = itemref.UniqueId;
                    }
                    catch(System.Exception ex)
                    {
                        if (CAlvaNoLog.isTrace)
                        {
                            CAlvaNoLog.WriteLogFile(String.Format("Initialize name, error:{0}", ex.Message));
                        }
                    }
                    
                    try
                    {
                        attributes["subject"] = email.Subject;
                    }
                    catch (System.Exception ex)
                    {
                        if (CAlvaNoLog.isTrace)
                        {
                            CAlvaNoLog.WriteLogFile(String.Format("Initialize subject, error:{0}", ex.Message));
                        }
                    }

                    try
                    {
                        // Times use a fixed custom pattern: four-digit year, month, day, then a
                        // 24-hour time to the second.
                        attributes["receivetime"] = email.DateTimeReceived.ToString("yyyy-MM-dd HH:mm:ss");
                    }
                    catch (System.Exception ex)
                    {
                        if (CAlvaNoLog.isTrace)
                        {
                            CAlvaNoLog.WriteLogFile(String.Format("Initialize receivetime, error:{0}", ex.Message));
                        }
                    }

                    try
                    {
                        attributes["submittime"] = email.DateTimeSent.ToString("yyyy-MM-dd HH:mm:ss");
                    }
                    catch (System.Exception ex)
                    {
                        if (CAlvaNoLog.isTrace)
                        {
                            CAlvaNoLog.WriteLogFile(String.Format("Initialize submittime, error:{0}", ex.Message));
                        }
                    }

                    try
                    {
                        attributes["cc"] = email.DisplayCc;
                    }
                    catch (System.Exception ex)
                    {
                        if (CAlvaNoLog.isTrace)
                        {
                            CAlvaNoLog.WriteLogFile(String.Format("Initialize cc, error:{0}", ex.Message));
                        }
                    }

                    try
                    {
                        attributes["to"] = email.DisplayTo.ToString();
                    }
                    catch (System.Exception ex)
                    {
                        if (CAlvaNoLog.isTrace)
                        {
                            CAlvaNoLog.WriteLogFile(String.Format("Initialize to, error:{0}", ex.Message));
                        }
                    }

                    if (attributes["class"] == "IPM.Note")
                    {
                        // The as-cast handles an IPM.Note class on an item the API did not bind as
                        // EmailMessage; in that case from and read are skipped without a log line.
                        EmailMessage messageTmp = email as EmailMessage;
                        if (messageTmp != null)
                        {
                            try
                            {
                                attributes["from"] = messageTmp.From.ToString();
                            }
                            catch (System.Exception ex)
                            {
                                if (CAlvaNoLog.isTrace)
                                {
                                    CAlvaNoLog.WriteLogFile(String.Format("Initialize from, error:{0}", ex.Message));
                                }
                            }
                            try
                            {
                                attributes["read"] = messageTmp.IsRead.ToString();
                            }
                            catch (System.Exception ex)
                            {
                                if (CAlvaNoLog.isTrace)
                                {
                                    CAlvaNoLog.WriteLogFile(String.Format("Initialize read, error:{0}", ex.Message));
                                }
                            }
                        }
                    }

                    try
                    {
                        attributes["draft"] = email.IsDraft.ToString();
                    }
                    catch (System.Exception ex)
                    {
                        if (CAlvaNoLog.isTrace)
                        {
                            CAlvaNoLog.WriteLogFile(String.Format("Initialize draft, error:{0}", ex.Message));
                        }
                    }

                    try
                    {
                        attributes["size"] = email.Size.ToString();
                    }
                    catch (System.Exception ex)
                    {
                        if (CAlvaNoLog.isTrace)
                        {
                            CAlvaNoLog.WriteLogFile(String.Format("Initialize size, error:{0}", ex.Message));
                        }
                    }

                    try
                    {
                        // The class is refreshed from the server and overwrites the value used
                        // above to pick the property set.
                        attributes["class"] = email.ItemClass;
                    }
                    catch (System.Exception ex)
                    {
                        if (CAlvaNoLog.isTrace)
                        {
                            CAlvaNoLog.WriteLogFile(String.Format("Initialize class, error:{0}", ex.Message));
                        }
                    }
                    // An empty class falls back to EuObjBuilder.ItemClass on the bound item, in
                    // the same way as the item constructor.
                    if (attributes["class"].Length == 0)
                    {
                        attributes["class"] = EuObjBuilder.ItemClass(email);
                    }
                   
                }
            }
            catch (System.Exception ex)
            {
                // Reached when the bind itself throws. The log line shows the class stored at that
                // moment.
                CAlvaNoLog.WriteLogFile(String.Format("get message{0} info fail, error:{1}", attributes["class"], ex.Message));
                return -1;
            }

            // A full collection is forced only on the success path; the -1 return above skips it.
            GC.Collect();
            return 0;
        }

        /// <summary>
        /// Drops only the cached content. itemref and the attributes stay, so a later read of body
        /// fetches the content again.
        /// </summary>
        public void UnInitialize()
        {
            body = null;
        }

        /// <summary>
        /// Stores the current content as a new item in folder. The MIME path runs first. If it
        /// throws, or the moved item has no id, the method falls back to parsing the content as
        /// UTF-8 text for IPM.Task or IPM.Contact. It returns 0 after a save, move and Initialize
        /// succeed, and -1 when no path succeeds.
        /// </summary>
        public long Create(FolderId folder, string folderclass, string objclass)
        {
            try
            {
                // EuObjBuilder.NewItem supplies the item object for the given class and folder
                // class; the MIME decides what the saved item contains.
                Item item = EuObjBuilder.NewItem(objclass, folderclass, serviceref.Service());

                // now that we know what type of object to create,
                // create item with correct type
                item.MimeContent = new MimeContent();
                // Reading body here may itself bind the source item, when itemref is set and
                // nothing is cached yet.
                item.MimeContent.Content = body;

                // Property tag 0x0E07 is set to the integer 1 before the first save, so the value
                // is part of the saved item.
                ExtendedPropertyDefinition PR_MESSAGE_FLAGS = new ExtendedPropertyDefinition(0X0E07,
          MapiPropertyType.Integer);
                item.SetExtendedProperty(PR_MESSAGE_FLAGS, 0X1);

                // The item is saved first and then moved into the target folder. The moved item's
                // id is the one used to re-read attributes.
                item.Save();
                item = item.Move(folder);

                PR_MESSAGE_FLAGS = null;

                // A null id after the move lets execution fall through to the text-based restore
                // below, instead of returning.
                if (item.Id != null)
                {
                    itemref = item.Id;
                    Initialize();
                    item = null;
                    return 0;
                }
                else
                {
                    item = null;
                }
            }
            catch (System.Exception ex)
            {
                // The log line uses the path and name attributes. This catch does not return, so
                // the text-based restore still runs after a MIME failure.
                CAlvaNoLog.WriteLogFile(String.Format("create message fail, error:{0} :{1} :{2}", ex.Message, objclass, attributes["path"] + "\\" + attributes["name"]));
            }

            //编码 开始
            var encoding = new UTF8Encoding();
            // With no content there is nothing to parse, so the method returns -1 before
            // splitting.
            if (body == null)
            {
                return -1;
            }
            string strLines = encoding.GetString(body);
            // Splits on exactly CRLF, the line ending the task export writes.
            // StringSplitOptions.None keeps empty lines, which the parsers below use as
            // separators.
            string[] lineAry = strLines.Split(new string[] { "\r\n" }, StringSplitOptions.None);
            // Only the first line is logged, for example the "Subject:" line of a task export.
            CAlvaNoLog.WriteLogFile(String.Format("msg to string:{0} :{1} :{2}", lineAry[0], objclass, attributes["path"] + "\\" + attributes["name"]));
            encoding = null;
            // Task restore. It rebuilds the task field by field from the "Key:value" lines, and
            // tracks with a small state machine an HTML body and base64 attachments found in the
            // embedded MIME.
            if (objclass == "IPM.Task")
            {
                try
                {
                    CAlvaNoLog.WriteLogFile("restore task......................."); 
                    Task tasknew = new Task(serviceref.Service());
                    StringBuilder strHtmlBody = null;
                    List<EuAttachmentRecord> listAttach = new List<EuAttachmentRecord>();
                    // Flag word: 1 after <MimeContent>, 2 after </MimeContent>, 4 at <html>, 8 at
                    // </html>, and 16 while inside an attachment part. Only bit 16 is tested
                    // below, and a blank line clears it.
                    int iFlag = 0;
                    // Created on the first Recurrence.* line and filled by the following ones.
                    // Only a daily pattern is built here, whatever the exported recurrence was.
                    Recurrence.DailyPattern pattern = null;
                    for (int i = 0; i < lineAry.Length; ++i)
                    {
                        // Lines are trimmed before matching, so indentation and trailing spaces do
                        // not block a prefix match. Every prefix test below ignores case.
                        string strLine = lineAry[i].Trim();
                        // Each line has its own try. A value that fails to parse is logged
                        // together with its text, and the loop moves on to the next line.
                        try
                        {
                            // A blank line ends an attachment's data; clearing bit 16 stops
                            // appending lines to the last attachment record.
                            if (strLine.Length == 0)
                            {
                                iFlag &= ~16;
                                continue;
                            }

                            // Checked before the accumulation test, so the closing tag is appended
                            // and the collected HTML becomes the task body in one step.
                            if (String.Compare(strLine, 0, "</html>", 0, 7, true) == 0)
                            {
                                CAlvaNoLog.WriteLogFile(String.Format("create message body end :{0}", strLine));

                                if (null != strHtmlBody)
                                {
                                    strHtmlBody.Append("\r\n");
                                    strHtmlBody.Append(strLine);
                                    tasknew.Body = new MessageBody(BodyType.HTML, strHtmlBody.ToString());
                                    strHtmlBody = null;
                                }
                                iFlag |= 8;
                                continue;
                            }

                            // While an HTML body is open, every line goes into it. Lines inside
                            // the HTML that look like fields are therefore not parsed as task
                            // fields.
                            if (null != strHtmlBody)
                            {
                                strHtmlBody.Append("\r\n");
                                strHtmlBody.Append(strLine);
                                continue;
                            }

                            // Header fields come before <MimeContent> in the export, so they are
                            // parsed before any HTML or attachment state is opened.
                            if (String.Compare(strLine, 0, "Subject:", 0, 8, true) == 0)
                            {
                                tasknew.Subject = strLine.Substring(8).Trim();
                                continue;
                            }
                            // An opening <html> line starts collecting. The HTML comes from the
                            // embedded MIME, after the header lines have already been parsed.
                            if (String.Compare(strLine, 0, "<html>", 0, 6, true) == 0)
                            {
                                CAlvaNoLog.WriteLogFile(String.Format("create message body begin :{0}", strLine));
                                strHtmlBody = new StringBuilder();
                                strHtmlBody.Append(strLine);
                                iFlag |= 4;
                                continue;
                            }

                            // Each prefix is compared over its own length, and the value is the
                            // rest of the line after that many characters. For example,
                            // "ActualWork: 30" gives Substring(11) = " 30", which is trimmed and
                            // parsed to 30.
                            if (String.Compare(strLine, 0, "ActualWork:", 0, 11, true) == 0)
                            {
                                tasknew.ActualWork = Int32.Parse(strLine.Substring(11).Trim());
                                continue;
                            }
                            if (String.Compare(strLine, 0, "BillingInformation:", 0, 19, true) == 0)
                            {
                                tasknew.BillingInformation = strLine.Substring(19).Trim();
                                continue;
                            }
                            if (String.Compare(strLine, 0, "CompleteDate:", 0, 12, true) == 0)
                            {
                                tasknew.CompleteDate = DateTime.Parse(strLine.Substring(13).Trim());
                                continue;
                            }
                            if (String.Compare(strLine, 0, "DueDate:", 0, 8, true) == 0)
                            {
                                tasknew.DueDate = DateTime.Parse(strLine.Substring(8).Trim());
                                continue;
                            }
                            if (String.Compare(strLine, 0, "Mileage:", 0, 8, true) == 0)
                            {
                                tasknew.Mileage = strLine.Substring(8).Trim();
                                continue;
                            }
                            if (String.Compare(strLine, 0, "PercentComplete:", 0, 16, true) == 0)
                            {
                                tasknew.PercentComplete = double.Parse(strLine.Substring(16).Trim());
                                continue;
                            }
                            // Recurrence lines only fill the pattern. It is attached to the task
                            // after the loop, once every recurrence line has been read.
                            if (String.Compare(strLine, 0, "Recurrence.StartDate:", 0, 21, true) == 0)
                            {
                                if (null == pattern)
                                {
                                    pattern = new Recurrence.DailyPattern();
                                }
                                pattern.StartDate = DateTime.Parse(strLine.Substring(21).Trim());
                                continue;
                            }
                            if (String.Compare(strLine, 0, "Recurrence.EndDate:", 0, 19, true) == 0)
                            {
                                if (null == pattern)
                                {
                                    pattern = new Recurrence.DailyPattern();
                                }
                                pattern.EndDate = DateTime.Parse(strLine.Substring(19).Trim());
                                continue;
                            }
                            if (String.Compare(strLine, 0, "Recurrence.NumberOfOccurrences:", 0, 31, true) == 0)
                            {
                                if (null == pattern)
                                {
                                    pattern = new Recurrence.DailyPattern();
                                }
                                // This value is parsed without a Trim; Int32.Parse accepts
                                // surrounding spaces, so "Recurrence.NumberOfOccurrences: 5" still
                                // gives 5.
                                pattern.NumberOfOccurrences = Int32.Parse(strLine.Substring(31));
                                continue;
                            }

                            if (String.Compare(strLine, 0, "StartDate:", 0, 10, true) == 0)
                            {
                                tasknew.StartDate = DateTime.Parse(strLine.Substring(10).Trim());
                                continue;
                            }
                            if (String.Compare(strLine, 0, "Status:", 0, 7, true) == 0)
                            {
                                // The integer written by the export is cast straight back to the
                                // enum; for example, "Status:2" gives (TaskStatus)2.
                                tasknew.Status = (TaskStatus)Int32.Parse(strLine.Substring(7).Trim());
                                continue;
                            }
                            if (String.Compare(strLine, 0, "TotalWork:", 0, 10, true) == 0)
                            {
                                tasknew.TotalWork = Int32.Parse(strLine.Substring(10).Trim());
                                continue;
                            }

                            if (String.Compare(strLine, 0, "ReminderDueBy:", 0, 14, true) == 0)
                            {
                                tasknew.ReminderDueBy = DateTime.Parse(strLine.Substring(14).Trim());
                                continue;
                            }
                            if (String.Compare(strLine, 0, "Importance:", 0, 11, true) == 0)
                            {
                                tasknew.Importance = (Importance)Int32.Parse(strLine.Substring(11).Trim());
                                continue;
                            }

                            if (String.Compare(strLine, 0, "ReminderMinutesBeforeStart:", 0, 27, true) == 0)
                            {
                                tasknew.ReminderMinutesBeforeStart = Int32.Parse(strLine.Substring(27).Trim());
                                continue;
                            }
                            if (String.Compare(strLine, 0, "Sensitivity:", 0, 12, true) == 0)
                            {
                                tasknew.Sensitivity = (Sensitivity)Int32.Parse(strLine.Substring(12).Trim());
                                continue;
                            }
                            // The whole rest of the line becomes one entry of a new StringList,
                            // which replaces any earlier Companies value.
                            if (String.Compare(strLine, 0, "Companies:", 0, 10, true) == 0)
                            {
                                StringList companies = new StringList();
                                companies.Add(strLine.Substring(10).Trim());
                                tasknew.Companies = companies;
                                CAlvaNoLog.WriteLogFile(String.Format("tasknew.Companies:{0}", tasknew.Companies.ToString()));
                                continue;
                            }

                            // Resets the flag word to 1, so any open attachment state is dropped;
                            // the marker line itself is skipped.
                            if (String.Compare(strLine, 0, "<MimeContent>", 0, 13, true) == 0)
                            {
                                iFlag = 1;
                                continue;
                            }

                            if (String.Compare(strLine, 0, "</MimeContent>", 0, 14, true) == 0)
                            {
                                iFlag |= 2;
                                continue;
                            }

                            // Attachment part header. The header line and every following
                            // non-empty line are joined with ';' and split into parameters, so a
                            // filename or size on a continuation line is found as well.
                            if (String.Compare(strLine, 0, "Content-Disposition: attachment;", 0, 12, true) == 0)
                            {
                                iFlag |= 16;
                                EuAttachmentRecord attach = new EuAttachmentRecord();
                                listAttach.Add(attach);

                                String strParam = strLine;
                                int j = i + 1;
                                // Stops at the first line whose untrimmed length is 0, or at the
                                // end of the text; j ends on that blank line.
                                for (; (j < lineAry.Length) && (lineAry[j].Length != 0); j++)
                                {
                                    strParam += ";";
                                    strParam += lineAry[j].Trim();
                                }

                                // For example, "Content-Disposition: attachment;" followed by the
                                // line filename="a.txt"; size=10 gives the parameters
                                // filename="a.txt" and size=10. These yield the name a.txt and the
                                // size 10.
                                foreach (String strAttParam in strParam.Split(";".ToCharArray(), StringSplitOptions.RemoveEmptyEntries))
                                {
                                    string strTrim = strAttParam.Trim();
                                	CAlvaNoLog.WriteLogFile(String.Format("Parse attach info , attatch ment:{0}", strTrim));
                                    if (String.Compare(strTrim, 0, "filename=", 0, 9, true) == 0)
                                    {
                                        attach.name = strTrim.Substring(9).Trim().Trim("\"".ToCharArray());
                                        // A name of the form =?charset?enc?text?= is split on '?'
                                        // into ["=", charset, enc, text, "="]. The text part is
                                        // base64-decoded and read with the named charset.
                                        if (String.Compare("=?", 0, attach.name, 0, 2, true) == 0 &&
                                            String.Compare("?=", 0, attach.name.Substring(attach.name.Length - 2), 0, 2, true) == 0)
                                        {
                                            string[] wordparts = attach.name.Split("?".ToCharArray());
                                            attach.name = System.Text.Encoding.GetEncoding(wordparts[1]).GetString(Convert.FromBase64String(wordparts[3]));
                                        }
                                        continue;
                                    }
                                    if (String.Compare(strTrim, 0, "size=", 0, 5, true) == 0)
                                    {
                                        attach.size = int.Parse(strTrim.Substring(5).Trim());
                                        continue;
                                    }
                                    if (String.Compare(strTrim, 0, "Content-Transfer-Encoding:", 0, 26, true) == 0)
                                    {
                                        attach.code = strTrim.Substring(26).Trim();
                                        continue;
                                    }
                                }
                                // Setting i to j makes the loop's ++i step past the blank line.
                                // Bit 16 stays set, so the data lines that follow are collected
                                // until the next blank line.
                                i = j;
                                continue;
                            }
                            // Any other line while bit 16 is set is base64 data for the most
                            // recent attachment, and is kept with its CRLF.
                            if ((16 == (16 & iFlag)) && (listAttach.Count != 0))
                            {
                                listAttach[listAttach.Count - 1].codedata += strLine + "\r\n";
                            }

                        }
                        catch (System.Exception ex)
                        {
                            CAlvaNoLog.WriteLogFile(String.Format("Parse task info , error:{0} :{1} :{2}", ex.Message, objclass, strLine));
                        }

                    }
                    // Recurrence is attached only when at least one Recurrence.* line was parsed.
                    if (null != pattern)
                    {
                        tasknew.Recurrence = pattern;
                    }

                    foreach (EuAttachmentRecord attach in listAttach)
                    {
                        // Only base64 parts with collected data become file attachments; parts
                        // with another transfer encoding are dropped. Convert.FromBase64String
                        // skips the CR/LF kept between lines.
                        if ((String.Compare(attach.code, "base64", true) == 0) && attach.codedata.Length > 0)
                        {
                            attach.data = Convert.FromBase64String(attach.codedata);

                            tasknew.Attachments.AddFileAttachment(attach.name, attach.data);
                        }
                    }

                    listAttach = null;

                    // The task is saved and then moved, as in the MIME path. The moved task's id
                    // replaces itemref so that Initialize reads the restored copy.
                    tasknew.Save();
                    tasknew = (Task)tasknew.Move(folder);
                    // A null id leaves execution to the contact check. That check cannot match a
                    // task class, so the method ends in -1.
                    if (tasknew.Id != null)
                    {
                        itemref = tasknew.Id;
                        Initialize();
                        tasknew = null;
                        return 0;
                    }
                    else
                    {
                        tasknew = null;
                    }
                }
                catch (System.Exception ex)
                {
                    // Any throw outside the per-line tries, for example from Save, Move or an
                    // attachment decode, is logged here, and the method then returns -1.
                    CAlvaNoLog.WriteLogFile(String.Format("create message fail, error:{0} :{1} :{2}", ex.Message, objclass, attributes["path"] + "\\" + attributes["name"]));
                }

            }
            //联系人
            if (objclass == "IPM.Contact")
            {
                try
                {
                    // Contact restore reads vCard-style property lines from the same text. Lines
                    // that match no prefix, including any MIME headers, are ignored.
                    Contact contactnew = new Contact(serviceref.Service());
                    // Each EMAIL;TYPE=INTERNET line goes to the current key, and the key is then
                    // incremented. The first address lands in EmailAddress1 and the next in the
                    // following enum member.
                    EmailAddressKey emailkey = EmailAddressKey.EmailAddress1;
                    for (int i = 0; i < lineAry.Length; ++i)
                    {
                        try
                        {
                            String strLine = lineAry[i].Trim();
                            // N: needs at least five ';'-separated parts, mapped in order to
                            // Surname, GivenName, MiddleName, Profession and Generation. For
                            // example, "N:Doe;Jane;Q;Dr.;Jr." fills all five; with fewer parts the
                            // line is skipped.
                            if (String.Compare(strLine, 0, "N:", 0, 2, true) == 0)
                            {

                                string[] parts = strLine.Substring(2).Split(";".ToCharArray());
                                if (parts.Length < 5)
                                {
                                    continue;
                                }
                                contactnew.Surname = parts[0].Trim();
                                contactnew.GivenName = parts[1].Trim();
                                contactnew.MiddleName = parts[2].Trim();
                                contactnew.Profession = parts[3].Trim();
                                contactnew.Generation = parts[4].Trim();
                                continue;
                            }
                            // Only the first part becomes the company name; for example,
                            // "ORG:Alpha;Sales" gives Alpha.
                            if (String.Compare(strLine, 0, "ORG:", 0, 4, true) == 0)
                            {
                                string[] parts = strLine.Substring(4).Split(";".ToCharArray());
                                if (parts.Length < 1)
                                {
                                    continue;
                                }
                                contactnew.CompanyName = parts[0].Trim();
                            }
                            if (String.Compare(strLine, 0, "EMAIL;TYPE=INTERNET:", 0, 20, true) == 0)
                            {
                                contactnew.EmailAddresses[emailkey] = new EmailAddress(strLine.Substring(20).Trim());
                                emailkey++;
                                continue;
                            }
                            // ADR needs seven parts. Parts 0 and 1 are skipped, and parts 2 to 6
                            // become street, city, state, postal code and country. For example,
                            // ";;street;city;state;code;country" fills all five.
                            if (String.Compare(strLine, 0, "ADR;TYPE=WORK:", 0, 14, true) == 0)
                            {
                                string[] parts = strLine.Substring(14).Split(";".ToCharArray());

                                if (parts.Length < 7)
                                {
                                    continue;
                                }
                                PhysicalAddressEntry workaddress = new PhysicalAddressEntry();
                                workaddress.Street = parts[2].Trim();
                                workaddress.City = parts[3].Trim();
                                workaddress.State = parts[4].Trim();
                                workaddress.PostalCode = parts[5].Trim();
                                workaddress.CountryOrRegion = parts[6].Trim();
                                contactnew.PhysicalAddresses[PhysicalAddressKey.Business] = workaddress;
                                continue;
                            }
                            if (String.Compare(strLine, 0, "ADR;TYPE=HOME:", 0, 14, true) == 0)
                            {
                                string[] parts = strLine.Substring(14).Split(";".ToCharArray());

                                if (parts.Length < 7)
                                {
                                    continue;
                                }
                                PhysicalAddressEntry homeaddress = new PhysicalAddressEntry();
                                homeaddress.Street = parts[2].Trim();
                                homeaddress.City = parts[3].Trim();
                                homeaddress.State = parts[4].Trim();
                                homeaddress.PostalCode = parts[5].Trim();
                                homeaddress.CountryOrRegion = parts[6].Trim();
                                contactnew.PhysicalAddresses[PhysicalAddressKey.Home] = homeaddress;
                                continue;
                            }
                            if (String.Compare(strLine, 0, "ADR;TYPE=POSTAL:", 0, 16, true) == 0)
                            {
                                string[] parts = strLine.Substring(16).Split(";".ToCharArray());

                                if (parts.Length < 7)
                                {
                                    continue;
                                }
                                PhysicalAddressEntry otheraddress = new PhysicalAddressEntry();
                                otheraddress.Street = parts[2].Trim();
                                otheraddress.City = parts[3].Trim();
                                otheraddress.State = parts[4].Trim();
                                otheraddress.PostalCode = parts[5].Trim();
                                otheraddress.CountryOrRegion = parts[6].Trim();
                                contactnew.PhysicalAddresses[PhysicalAddressKey.Other] = otheraddress;
                                continue;
                            }
                            // The first work number goes to BusinessPhone and any later one to
                            // BusinessPhone2. With three such lines, the third overwrites the
                            // second.
                            if (String.Compare(strLine, 0, "TEL;TYPE=WORK:", 0, 14, true) == 0)
                            {
                                if (!contactnew.PhoneNumbers.Contains(PhoneNumberKey.BusinessPhone))
                                {
                                    contactnew.PhoneNumbers[PhoneNumberKey.BusinessPhone] = strLine.Substring(14).Trim();
                                }
                                else
                                {
                                    contactnew.PhoneNumbers[PhoneNumberKey.BusinessPhone2] = strLine.Substring(14).Trim();
                                }
                                continue;
                            }
                            // Same two-slot scheme for home numbers: HomePhone first, then
                            // HomePhone2.
                            if (String.Compare(strLine, 0, "TEL;TYPE=HOME:", 0, 14, true) == 0)
                            {
                                if (!contactnew.PhoneNumbers.Contains(PhoneNumberKey.HomePhone))
                                {
                                    contactnew.PhoneNumbers[PhoneNumberKey.HomePhone] = strLine.Substring(14).Trim();
                                }
                                else
                                {
                                    contactnew.PhoneNumbers[PhoneNumberKey.HomePhone2] = strLine.Substring(14).Trim();
                                }
                                continue;
                            }
                            // The remaining TEL and X-MS-TEL types each map to one fixed phone
                            // key, so a repeated type overwrites the earlier value.
                            if (String.Compare(strLine, 0, "TEL;TYPE=FAX:", 0, 13, true) == 0)
                            {
                                contactnew.PhoneNumbers[PhoneNumberKey.OtherFax] = strLine.Substring(13).Trim();
                                continue;
                            }
                            if (String.Compare(strLine, 0, "TEL;TYPE=CELL:", 0, 14, true) == 0)
                            {
                                contactnew.PhoneNumbers[PhoneNumberKey.MobilePhone] = strLine.Substring(14).Trim();
                                continue;
                            }
                            if (String.Compare(strLine, 0, "TEL;TYPE=PAGER:", 0, 15, true) == 0)
                            {
                                contactnew.PhoneNumbers[PhoneNumberKey.Pager] = strLine.Substring(15).Trim();
                                continue;
                            }
                            if (String.Compare(strLine, 0, "TEL;TYPE=CAR:", 0, 13, true) == 0)
                            {
                                contactnew.PhoneNumbers[PhoneNumberKey.CarPhone] = strLine.Substring(13).Trim();
                                continue;
                            }
                            if (String.Compare(strLine, 0, "TEL;TYPE=VOICE:", 0, 15, true) == 0)
                            {
                                contactnew.PhoneNumbers[PhoneNumberKey.OtherTelephone] = strLine.Substring(15).Trim();
                                continue;
                            }
                            if (String.Compare(strLine, 0, "TEL;TYPE=HOME,FAX:", 0, 18, true) == 0)
                            {
                                contactnew.PhoneNumbers[PhoneNumberKey.HomeFax] = strLine.Substring(18).Trim();
                                continue;
                            }
                            if (String.Compare(strLine, 0, "X-MS-TEL;TYPE=ASSISTANT:", 0, 24, true) == 0)
                            {
                                contactnew.PhoneNumbers[PhoneNumberKey.AssistantPhone] = strLine.Substring(24).Trim();
                                continue;
                            }
                            if (String.Compare(strLine, 0, "X-MS-TEL;TYPE=TTYTDD:", 0, 21, true) == 0)
                            {
                                contactnew.PhoneNumbers[PhoneNumberKey.TtyTddPhone] = strLine.Substring(21).Trim();
                                continue;
                            }
                            if (String.Compare(strLine, 0, "X-MS-TEL;TYPE=CALLBACK:", 0, 23, true) == 0)
                            {
                                contactnew.PhoneNumbers[PhoneNumberKey.Callback] = strLine.Substring(23).Trim();
                                continue;
                            }
                            if (String.Compare(strLine, 0, "TEL;TYPE=WORK,FAX:", 0, 18, true) == 0)
                            {
                                contactnew.PhoneNumbers[PhoneNumberKey.BusinessFax] = strLine.Substring(18).Trim();
                                continue;
                            }
                            if (String.Compare(strLine, 0, "X-MS-TEL;TYPE=RADIO:", 0, 19, true) == 0)
                            {
                                contactnew.PhoneNumbers[PhoneNumberKey.RadioPhone] = strLine.Substring(20).Trim();
                                continue;
                            }
                            if (String.Compare(strLine, 0, "X-MS-TEL;TYPE=COMPANY:", 0, 21, true) == 0)
                            {
                                contactnew.PhoneNumbers[PhoneNumberKey.CompanyMainPhone] = strLine.Substring(22).Trim();
                                continue;
                            }
                            if (String.Compare(strLine, 0, "X-MS-SPOUSE;TYPE=N:", 0, 19, true) == 0)
                            {
                                contactnew.SpouseName = strLine.Substring(19).Trim();
                                continue;
                            }
                            if (String.Compare(strLine, 0, "X-MS-MANAGER;TYPE=N:", 0, 20, true) == 0)
                            {
                                contactnew.Manager = strLine.Substring(20).Trim();
                                continue;
                            }
                            if (String.Compare(strLine, 0, "EMAIL;TYPE=TLX:", 0, 15, true) == 0)
                            {
                                contactnew.PhoneNumbers[PhoneNumberKey.Telex] = strLine.Substring(15).Trim();
                                continue;
                            }
                            if (String.Compare(strLine, 0, "NICKNAME:", 0, 9, true) == 0)
                            {
                                contactnew.NickName = strLine.Substring(9).Trim();
                                continue;
                            }

                            if (String.Compare(strLine, 0, "TITLE:", 0, 6, true) == 0)
                            {
                                contactnew.JobTitle = strLine.Substring(6).Trim();
                                continue;
                            }
                            if (String.Compare(strLine, 0, "X-MS-IMADDRESS:", 0, 15, true) == 0)
                            {
                                contactnew.ImAddresses[ImAddressKey.ImAddress1] = strLine.Substring(15).Trim();
                                continue;
                            }
                            if (String.Compare(strLine, 0, "X-MS-INTERESTS:", 0, 20, true) == 0)
                            {
                                continue;
                            }

                            // The HOME and WORK URL lines both write BusinessHomePage, so
                            // whichever comes later in the text is kept.
                            if (String.Compare(strLine, 0, "URL;TYPE=HOME:", 0, 14, true) == 0)
                            {
                                contactnew.BusinessHomePage = strLine.Substring(14).Trim();
                                continue;
                            }
                            if (String.Compare(strLine, 0, "URL;TYPE=WORK:", 0, 14, true) == 0)
                            {
                                contactnew.BusinessHomePage = strLine.Substring(14).Trim();
                                continue;
                            }
                            // Dates go through DateTime.Parse in the current culture. A value it
                            // cannot read is logged by the per-line catch, and the property stays
                            // unset.
                            if (String.Compare(strLine, 0, "BDAY;VALUE=DATE:", 0, 16, true) == 0)
                            {
                                contactnew.Birthday = DateTime.Parse(strLine.Substring(16).Trim());
                                continue;
                            }
                            if (String.Compare(strLine, 0, "NOTE:", 0, 5, true) == 0)
                            {
                                //Ignore the Note
                                continue;
                            }
                            if (String.Compare(strLine, 0, "X-MS-ANNIVERSARY;VALUE=DATE:", 0, 28, true) == 0)
                            {
                                contactnew.WeddingAnniversary = DateTime.Parse(strLine.Substring(28).Trim());
                            }
                        }
                        catch (System.Exception ex)
                        {
                            // Per-line failures are logged with the name attribute, and parsing
                            // continues with the next line.
                            CAlvaNoLog.WriteLogFile(String.Format("Parse contact info , error:{0} :{1} :{2}", ex.Message, objclass, attributes["name"]));
                        }

                    }
                    // Save then Move, as in the other paths. The moved contact's id becomes
                    // itemref, and Initialize refreshes the attributes from it.
                    contactnew.Save();
                    contactnew = (Contact)contactnew.Move(folder);
                    if (contactnew.Id != null)
                    {
                        itemref = contactnew.Id;
                        Initialize();
                        contactnew = null;
                        return 0;
                    }
                    else
                    {
                        contactnew = null;
                    }
                }
                catch (System.Exception ex)
                {
                    CAlvaNoLog.WriteLogFile(String.Format("create message fail, error:{0} :{1} :{2}", ex.Message, objclass, attributes["path"] + "\\" + attributes["name"]));
                }
            }

            // Reached when the class is neither task nor contact, or when the chosen path failed.
            return -1;
        }

        /// <summary>
        /// Returns the content through the body getter, which may bind the item on first use. A
        /// task bind that throws ends up in this catch, so the caller gets null and the log holds
        /// the field class.
        /// </summary>
        public byte[] GetContent()
        {
            try
            {
                return body;
            }
            catch (System.Exception ex)
            {
                CAlvaNoLog.WriteLogFile(String.Format("GetContent, error:{0} :{1}", ex.Message, objclass));
            }

            return null;
        }

        /// <summary>
        /// Stores the raw content through CEuUploadHlp.UploadNew into folder. With a non-null id it
        /// refreshes the attributes and returns 0 whatever Initialize reports; otherwise it returns
        /// -1. itemref takes the upload result even when that result is null.
        /// </summary>
        public long CreateEmailFromPropSTM(FolderId folder, string objclass, byte[] content)
        {
            itemref = CEuUploadHlp.UploadNew(
                        serviceref.Service(),
                        folder,
                        content);
            if (itemref != null)
            {
                Initialize();
                return 0;
            }
            return -1;
        }
    }
}
