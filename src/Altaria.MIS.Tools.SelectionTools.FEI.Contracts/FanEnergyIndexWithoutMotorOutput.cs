/*
 * Result of the without-motor calculation. It holds the fifteen values common to all three results
 * plus FanElectricalIndex, with no motor or Vfd values. FanEnergyIndexResult keeps the inputs as
 * Input and turns any added error into a Failed Status. The values themselves are plain properties
 * that stay 0 until the calculating code sets them.
 */
using System.Runtime.Serialization;

namespace Altaria.MIS.Tools.SelectionTools.FEI.Contracts
{
    [DataContract]
    public class FanEnergyIndexWithoutMotorOutput : FanEnergyIndexResult<FanEnergyIndexWithoutMotorInputs>
    {
        /// <summary>
        /// The base keeps these inputs behind a private setter, so they can't be swapped after
        /// construction.
        /// </summary>
        public FanEnergyIndexWithoutMotorOutput(FanEnergyIndexWithoutMotorInputs inputs) : base(inputs) { }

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
        public double FanElectricalIndex { get; set; }
    }
}
