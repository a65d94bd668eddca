using System;
using System.Runtime.Serialization;

namespace Altaria.MIS.Tools.FanSelection.DesktopApp.Modules.Shared
{
    /// <summary>
    /// Job and unit header bound into the first page of the report.
    /// </summary>
    [DataContract]
    public class UnitHeaderData
    {
        [DataMember]
        public string? UnitTag { get; set; }
        [DataMember]
        public string? AllUnitTag { get; set; }
        [DataMember]
        public string? UnitTagQuantity { get; set; }

        /// <summary>
        /// Turns a comma-separated tag list into one tag per line; e.g. "AHU-1,AHU-2" becomes
        /// "AHU-1\nAHU-2". Spaces after commas are kept. Its setter ignores the serialized value.
        /// </summary>
        [DataMember]
        public string? UnitList { get => AllUnitTag?.Replace( @",", "\n" ); private set { } }

        [DataMember]
        public string? JobName { get; set; }
        [DataMember]
        public string? JobNumber { get; set; }
        [DataMember]
        public int Revision { get; set; }
        [DataMember]
        public string? Notes { get; set; }

        [DataMember]
        public DateTime Date { get; set; }
    }
}
