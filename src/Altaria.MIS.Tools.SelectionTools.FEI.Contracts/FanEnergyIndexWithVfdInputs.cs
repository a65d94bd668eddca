/*
 * Inputs for the Vfd calculation and the T of FanEnergyIndexWithVfdOutput. Has the same members as
 * FanEnergyIndexWithMotorInputs, plus VfdQuantity and VfdPower.
 */
using System.Runtime.Serialization;

namespace Altaria.MIS.Tools.SelectionTools.FEI.Contracts
{
    [DataContract]
    public class FanEnergyIndexWithVfdInputs : IFanEnergyIndexInputs0
    {
        [DataMember]
        public double BHP { get; set; }

        /// <summary>
        /// Starts as true, and TransmissionType as "Direct Drive", only when built with new.
        /// </summary>
        [DataMember]
        public bool IsInchPoundUnit { get; set; } = true;

        [DataMember]
        public double Cfm { get; set; }

        [DataMember]
        public double TotalStaticPressure { get; set; }

        [DataMember]
        public string TransmissionType { get; set; } = "Direct Drive";

        [DataMember]
        public double QuantityMotors { get; set; }

        [DataMember]
        public double MotorPower { get; set; }

        /// <summary>
        /// An integer count, whereas QuantityMotors is a double.
        /// </summary>
        [DataMember]
        public int VfdQuantity { get; set; }

        [DataMember]
        public double VfdPower { get; set; }

        [DataMember]
        public double NominalRpm { get; set; }

        [DataMember]
        public double Altitude { get; set; }

        [DataMember]
        public double OperatingTemperature { get; set; }
    }
}
