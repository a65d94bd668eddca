/*
 * Result of the Vfd calculation and the widest of the three results. It repeats every member of
 * FanEnergyIndexWithMotorOutput and adds the Vfd values from VfdCoefficientD through
 * FanEnergyPowerVfd. The constructor passes the inputs to FanEnergyIndexResult, which keeps them
 * as Input and reports Failed once any error is added. The values here are plain settable
 * properties that stay 0 until assigned.
 */
using System.Runtime.Serialization;

namespace Altaria.MIS.Tools.SelectionTools.FEI.Contracts
{
    [DataContract]
    public class FanEnergyIndexWithVfdOutput : FanEnergyIndexResult<FanEnergyIndexWithVfdInputs>
    {
        /// <summary>
        /// The only constructor. A new result is tied to its inputs and has no errors or warnings,
        /// so Status reads Completed until AddError is called.
        /// </summary>
        public FanEnergyIndexWithVfdOutput(FanEnergyIndexWithVfdInputs inputs) : base(inputs) { }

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

        /// <summary>
        /// The six Vfd coefficients are separate properties, declared in the order D, E, F, I, H,
        /// G. Serialization matches data members by name, so reordering them changes nothing, but
        /// renaming one changes the contract.
        /// </summary>
        [DataMember]
        public double VfdCoefficientD { get; set; }

        [DataMember]
        public double VfdCoefficientE { get; set; }

        [DataMember]
        public double VfdCoefficientF { get; set; }

        [DataMember]
        public double VfdCoefficientI { get; set; }

        [DataMember]
        public double VfdCoefficientH { get; set; }

        [DataMember]
        public double VfdCoefficientG { get; set; }

        [DataMember]
        public double MotorVfdEfficiency { get; set; }

        [DataMember]
        public double MotorVfd { get; set; }

        [DataMember]
        public double VfdLoadRadio { get; set; }

        [DataMember]
        public double VfdEfficiency { get; set; }

        [DataMember]
        public double VfdAndMotorEfficiency { get; set; }

        [DataMember]
        public double FanEnergyPowerVfd { get; set; }

        /// <summary>
        /// Declared last in all three results. FanEnergyIndexResult has no such value, so each
        /// result carries its own.
        /// </summary>
        [DataMember]
        public double FanElectricalIndex { get; set; }
    }
}
