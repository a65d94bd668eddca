namespace Altaria.MIS.Tools.FanSelection.Application
{
    /// <summary>
    /// The duty and fan options of one selection run, as the entry screen sets them.
    /// </summary>
    public class FanSelectionInputs
    {
        public int QuantityHigh { get; set; }
        public int QuantityWide { get; set; }
        public double Cfm { get; set; }
        public double TotalStaticPressure { get; set; }
        public double OperatingTemp { get; set; }
        public double Altitude { get; set; }
        public string WheelMaterial { get; set; }
        public string FanType { get; set; }
        /// <summary>
        /// "Select" lists every size that fits the duty; a size rates that size alone.
        /// </summary>
        public string WheelModel { get; set; }
        public string FanSpeed { get; set; }
        public bool InletVanes { get; set; }
        public bool OutletSound { get; set; }
        public double WheelPercentageWidth { get; set; }
    }
}
