// Stand-in for the entitlement web service client (ESQuery), a server that cannot be had here. The reply is built from
// the records file named by the environment variable IXVEVO_ES_RECORDS (sample: records.txt beside this file), one unit
// a line: "<serial> <product> <warranty start> <warranty end> [<contract end>]", dates yyyy-MM-dd (the contract ends
// with the warranty when it is left out). A unit the file does not hold gets the reply of an unknown unit (a warning,
// no dates); without the file the service cannot be reached and Reply is null.
using System;
using System.IO;
using System.Linq;
using System.Xml.Linq;

namespace IXVEVO.SupportFramework.Utilities
{
    public class ESQuery
    {
        public string Reply { get; private set; }

        public ESQuery(string serial, string product, string location, string user, string password)
        {
            string records = System.Environment.GetEnvironmentVariable("IXVEVO_ES_RECORDS");
            if (!File.Exists(records))
                return;
            string[] unit = File.ReadAllLines(records).Select(l => l.Split(new[] { ' ', '\t' }, StringSplitOptions.RemoveEmptyEntries))
                .FirstOrDefault(f => f.Length >= 4 && f[0] == serial && f[1] == product);
            XElement reply = unit == null
                ? new XElement("EsReply", new XElement("EsHeader", new XElement("Warnings", new XElement("Warning",
                    new XElement("ErrorID", "214"), new XElement("ErrorLevel", "Error"), new XElement("ErrorText", "Unit not found: " + serial)))))
                : new XElement("EsReply", new XElement("CombinedUnitEntitlement",
                    new XElement("OverallWarrantyStartDate", unit[2]),
                    new XElement("OverallWarrantyEndDate", unit[3]),
                    new XElement("OverallContractEndDate", unit.Length > 4 ? unit[4] : unit[3])));
            Reply = reply.ToString();
        }
    }
}
