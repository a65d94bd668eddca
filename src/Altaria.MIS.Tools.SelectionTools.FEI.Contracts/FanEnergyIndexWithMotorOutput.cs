/*
 * Result of the with-motor calculation. The constructor hands the inputs to FanEnergyIndexResult,
 * which keeps them as Input and derives Status from the errors added. Every value below is a plain
 * settable property that stays 0 until the calculating code assigns it, and nothing here links one
 * value to another. It repeats every member of FanEnergyIndexWithoutMotorOutput and adds the motor
 * values from MotorLookupPower to MotorFanEnergyPowerNoVfd. FanEnergyIndexWithVfdOutput repeats
 * all of these in turn, so read Status before relying on any value.
 */
using System.Runtime.Serialization;

namespace Altaria.MIS.Tools.SelectionTools.FEI.Contracts
{
    [DataContract]
    public class FanEnergyIndexWithMotorOutput : FanEnergyIndexResult<FanEnergyIndexWithMotorInputs>
    {
        /// <summary>
        /// The only constructor, so code that builds a result must pass the inputs it was computed
        /// from.
        /// </summary>
        public FanEnergyIndexWithMotorOutput(FanEnergyIndexWithMotorInputs inputs) : base(inputs) { }

        [DataMember]
        public double BasisShaftPower { get; set; }

        [DataMember]
        public double TransmissionEfficiency { get; set; }

        [DataMember]
        public double MotorOutputPower { get; set; }

        [DataMember]
        public double MotorEfficiency { get; set; }

        [DataMember]
        public double FanElectricalPowerReference { get; set; }

        [DataMember]
        public double FanTransmissionEfficiencyReference { get; set; }

        [DataMember]
        public double MotorOutputPowerDefault { get; set; }

        [DataMember]
        public double CoefficientA { get; set; }

        [DataMember]
        public double CoefficientB { get; set; }

        [DataMember]
        public double CoefficientC { get; set; }

        [DataMember]
        public double CoefficientD { get; set; }

        [DataMember]
        public double CoefficientE { get; set; }

        [DataMember]
        public double CoefficientF { get; set; }

        [DataMember]
        public double MotorEfficiencyDefault { get; set; }

        [DataMember]
        public double FanElectricalPowerActual { get; set; }

        [DataMember]
        public double MotorLookupPower { get; set; }

        /// <summary>
        /// The only int among these values; all the others are doubles.
        /// </summary>
        [DataMember]
        public int PolesIndex { get; set; }

        [DataMember]
        public double MotorPoles { get; set; }

        [DataMember]
        public double MotorNominalEfficiency { get; set; }

        [DataMember]
        public double MotorCoefficientA { get; set; }

        [DataMember]
        public double MotorCoefficientB { get; set; }

        [DataMember]
        public double MotorCoefficientC { get; set; }

        [DataMember]
        public double DirectDriveEfficiency { get; set; }

        [DataMember]
        public double MotorOutputPowerHm { get; set; }

        [DataMember]
        public double MotorLoadRatio { get; set; }

        [DataMember]
        public double MotorNoVfdEfficiency { get; set; }

        [DataMember]
        public double MotorFanEnergyPowerNoVfd { get; set; }

        [DataMember]
        public double FanElectricalIndex { get; set; }
    }
}
