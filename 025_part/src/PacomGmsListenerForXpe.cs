/*
 * Receives card access and cardholder data change events through an IListener implementation and
 * wraps each one in a small info object. Each object is binary-serialized to Base64 and then
 * either appended as one line to a text file or sent to a local private message queue. The
 * constructor reads the output choice, the file path and the queue name from an XML file beside
 * the assembly, and every handler shares these settings afterwards. UpdateGMSInfo, on an active
 * server only, and RefreshEventFilters rebuild the event filter collection.
 */
using System;
using System.Collections.Generic;
using System.Linq;
using System.IO;
using System.Messaging;
using Pacom.Gms.EventDispatching;
using System.Xml;
using System.Collections;
using System.Reflection;
using System.Diagnostics;
using System.Runtime.Serialization.Formatters.Binary;

using SolleFen;

public class PacomGmsListenerForXpe: IListener
{
    /// <summary>
    /// Stays false unless the XML sets it, so writing to the file is the default.
    /// </summary>
    private bool enableMSMQ;//flag will be received from  xml
    StreamWriter sw;
    /// <summary>
    /// Used when the XML gives no eventFilePath or an empty one.
    /// </summary>
    String pathDefaultString = "C:\\ProgramData\\Ralvaria\\XPressEntry\\Pacom\\EventText.txt";
    String pathString = "";
    /// <summary>
    /// Local private-queue prefix; the name from the XML, or DataManagerEvent, is appended to it.
    /// </summary>
    String m_sMessageQueueName = ".\\Private$\\";
    
    public PacomGmsListenerForXpe()
    {
        // The settings file is looked up next to the executing assembly, not in the working
        // directory.
        string sAssemblyPath = System.Reflection.Assembly.GetExecutingAssembly().Location;

        string folderPath = Path.GetDirectoryName(sAssemblyPath);
        Trace.WriteLine("--------path of assembly : " + folderPath);

        string fullPath = Path.Combine(folderPath, "XPEEventLocation.xml");
        Trace.WriteLine("--------filepath : " + fullPath);

        if (File.Exists(fullPath))
        {
            try
            {
                XmlDocument doc = new XmlDocument();
                doc.Load(fullPath);

                XmlElement root = doc.DocumentElement;
                // Tags may sit anywhere beneath the root, and only the first match of each is
                // read.
                XmlNodeList nodeList1 = root.GetElementsByTagName("enableMSMQ");
                XmlNodeList nodeList2 = root.GetElementsByTagName("eventFilePath");
                XmlNodeList nodeList3 = root.GetElementsByTagName("messageQueueName");

                if (nodeList1 != null && nodeList1.Count > 0)
                {
                    // Boolean.Parse accepts only "true" or "false" in any case; other text throws,
                    // and the catch below then skips reading the path and the queue name.
                    enableMSMQ = Boolean.Parse(nodeList1[0].InnerText);
                    Trace.WriteLine("enableMSMQ Value in XML File : " + enableMSMQ.ToString());
                }
                if (nodeList2 != null && nodeList2.Count > 0)
                {
                    pathString = nodeList2[0].InnerText;
                }
                if (nodeList3 != null && nodeList3.Count > 0)
                {
                    // For example, messageQueueName "Events" yields ".\Private$\Events".
                    m_sMessageQueueName = m_sMessageQueueName + nodeList3[0].InnerText;
                }
                else
                    m_sMessageQueueName = m_sMessageQueueName + @"DataManagerEvent";
                Trace.WriteLine("Message Queue Name in XML File : " + m_sMessageQueueName );

               

            }
            catch (Exception ex)
            {
                Trace.WriteLine("Exception in XML File : " + ex.Message);
            }
        }

        

        // Covers a missing file, a missing or empty tag, and a load failure.
        if (string.IsNullOrEmpty(pathString))
        {
            Trace.WriteLine("Default path selected for event file");
            pathString = pathDefaultString;
        }
        
        
        Trace.WriteLine("PathString " + pathString);
        
    }

    private void InsertIntoMessageQueue(string sSerialized)
    {
        // Whitespace-only strings are rejected as well as empty ones.
        if (!sSerialized.Trim().Equals(""))
        {
            Trace.WriteLine("Inserting objects to message queue... ");

            // The queue is created if needed and its permissions are set again on every send; both
            // objects are disposed after each message.
            using (MessageQueue myMq = cMessageQueueWrapper.CreateOrModifyMessageQueue(m_sMessageQueueName, true))
            using (Message MyMessage = new Message(sSerialized))
            {
                MyMessage.AppSpecific = 0;
                // The body is the Base64 string written with the binary formatter, so a reader
                // needs a matching formatter.
                MyMessage.Formatter = new BinaryMessageFormatter();

                myMq.Send(MyMessage);
            }
        }
        else
            Trace.WriteLine("Blank Object Cannot be added into the queue!");
    }

    private void GenerateFilter()
    {
        m_eventFilter = new EventFiltersCollection();

        m_eventFilter.CardholderDataChangeFilter = new GMS_CARDHOLDER_DATA_CHANGE_EVENT_FilterData();
        // 0xFF sets the low eight bits of the action mask.
        m_eventFilter.CardholderDataChangeFilter.ActionsBitmask = 0xFF;

        m_eventFilter.CardAccessEventFilter = new GMS_CARDACCESS_EVENT_FilterData();
       

        // All 64 bits of the transaction-type mask are set.
        m_eventFilter.CardAccessEventFilter.TxnTypes = new MyInt64(ulong.MaxValue);
    }
    public override void UpdateGMSInfo(GMSEnvironmentInfo gmsInfo)
    {
        
        Trace.WriteLine(string.Format("GMSEnvironmentInfo. m_GMSNetworkPath={0}, m_GMSRootFolder={1}, m_bActiveServer={2}",
            gmsInfo.m_GMSNetworkPath, gmsInfo.m_GMSRootFolder, gmsInfo.m_bActiveServer));        

        // On a server that is not active, the existing filter is left unchanged.
        if (gmsInfo.m_bActiveServer == true)
        {
            GenerateFilter();
        }
    }
    public override void RefreshEventFilters()
    {
        GenerateFilter();
    }
    public override void OnGmsEvent(GMS_ALMMSG eventInfo)
    {
        String sTimeAndZone = string.Empty;

        // For FunctionCode 255 no RTU time is computed, and the trace ends with an empty time.
        if (eventInfo.FunctionCode != 255)
        {
            sTimeAndZone = eventInfo.CalculateRtuDateTime().ToString("yyyy-MM-dd HH:mm:ss");
        }

        Trace.WriteLine("OnGmsEvent : " + eventInfo.ToString() +" "+ sTimeAndZone);
    }

    public override void OnCardholderDataChangeEvent(GMS_CARDHOLDER_DATA_CHANGE_EVENT eventInfo)
    {
        try
        {
            Trace.WriteLine("OnCardholderDataChangeEvent !!! : " + eventInfo.ToString());

             // The timestamp is the local time of receipt, whereas card access events carry
             // TxnTime from the event itself.
             CardHolderEventInfo MyCardHolderEventObject = new CardHolderEventInfo(eventInfo.CardID.ToString(), eventInfo.OperatorID, eventInfo.ConsoleID, eventInfo.ActionCode, DateTime.Now);

            AddEventToFileOrQueue(MyCardHolderEventObject);
        }
        catch (Exception e)
        {
            Trace.WriteLine("Exception : " + e.Message);
        }      
    }

    public override void OnCardAccessEvent(GMS_CARDACCESS_EVENT eventInfo)
    {
        try
        {
            Trace.WriteLine("OnCardAccessEvent : " + eventInfo.ToString());
            CardAccessEventInfo MyCardAccessEventInfoObject = new CardAccessEventInfo(eventInfo.CardID.ToString(), eventInfo.SiteNo, eventInfo.ReaderNo, eventInfo.TxnType, eventInfo.TxnTime);
            AddEventToFileOrQueue(MyCardAccessEventInfoObject);
            
        }
        catch (Exception e)
        {
            Trace.WriteLine("Exception : " + e.Message);
        }
    }

    public override void OnOperatorActionedEvent(OperatorActionedEventInfo eventInfo)
    {
    }

    public override void OnOperatorInActionedEvent(OperatorInactionedEventInfo eventInfo)
    {
    }

    public override void OnPointCallEvent(PointCallEventInfo eventInfo)
    {
    }

    private string Serialize(object info)
    {
        MemoryStream ms = new MemoryStream();
        BinaryFormatter bin = new BinaryFormatter();

        // Simple style records types by assembly name only, without version, culture or key.
        bin.AssemblyFormat = System.Runtime.Serialization.Formatters.FormatterAssemblyStyle.Simple;
        bin.Serialize(ms, info);

        // Base64 text contains no line breaks, so each event occupies exactly one line in the
        // file.
        return Convert.ToBase64String(ms.ToArray());
    }

    private void AddEventToFileOrQueue(object eventInfo)
    {
        String str = Serialize(eventInfo);

        if (enableMSMQ == false)
        {            
            // Append mode creates the file when it is absent, but not its folder.
            Stream stream = new FileStream(pathString,FileMode.Append,FileAccess.Write);
            sw = new StreamWriter(stream);
            sw.WriteLine(str);
            sw.Close();
        }
        else
            InsertIntoMessageQueue(str);
    }
}
