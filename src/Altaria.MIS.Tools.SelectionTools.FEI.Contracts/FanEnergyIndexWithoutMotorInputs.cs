/*
 * Inputs for the without-motor calculation and the T of FanEnergyIndexWithoutMotorOutput. Holds
 * the seven shared members of IFanEnergyIndexInputs0 plus WheelType and WheelSize.
 */
using System.Runtime.Serialization;

namespace Altaria.MIS.Tools.SelectionTools.FEI.Contracts
{
    [DataContract]
    public class FanEnergyIndexWithoutMotorInputs : IFanEnergyIndexInputs0
    {
        [DataMember]
        public double BHP { get; set; }

        [DataMember]
        public bool IsInchPoundUnit { get; set; } = true;

        /// <summary>
        /// Has no initializer, so it is null until set, unlike TransmissionType.
        /// </summary>
        [DataMember]
        public string WheelType { get; set; }

        [DataMember]
        public int WheelSize { get; set; }

        [DataMember]
        public double Cfm { get; set; }

        [DataMember]
        public double TotalStaticPressure { get; set; }

        [DataMember]
        public string TransmissionType { get; set; } = "Direct Drive";

        [DataMember]
        public double Altitude { get; set; }

        [DataMember]
        public double OperatingTemperature { get; set; }
    }
}
