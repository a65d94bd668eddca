/*
 * Inputs for the with-motor calculation and the T of FanEnergyIndexWithMotorOutput. Holds the
 * seven members shared through IFanEnergyIndexInputs0, plus QuantityMotors, MotorPower and
 * NominalRpm.
 */
using System.Runtime.Serialization;

namespace Altaria.MIS.Tools.SelectionTools.FEI.Contracts
{
    [DataContract]
    public class FanEnergyIndexWithMotorInputs : IFanEnergyIndexInputs0
    {
        [DataMember]
        public double BHP { get; set; }

        /// <summary>
        /// Starts as true, and TransmissionType as "Direct Drive", only when the object is built
        /// with new.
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

        [DataMember]
        public double NominalRpm { get; set; }

        [DataMember]
        public double Altitude { get; set; }

        [DataMember]
        public double OperatingTemperature { get; set; }
    }
}
