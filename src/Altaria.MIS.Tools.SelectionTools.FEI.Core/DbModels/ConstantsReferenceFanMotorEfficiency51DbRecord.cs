/*
 * One power band of reference motor efficiency coefficients; the calculator picks the single band
 * whose inclusive kW limits bracket the motor output power, then evaluates A–E as a quartic in
 * log10.
 */
namespace Altaria.MIS.Tools.SelectionTools.FEI.Core.DbModels
{
    class ConstantsReferenceFanMotorEfficiency51DbRecord
    {
        public int Id { get; set; }

        public double MinMotorOutputPowerKw { get; set; }

        public double MaxMotorOutputPowerKw { get; set; }
      
        public double MinMotorOutputPowerBhp { get; set; }

        public double MaxMotorOutputPowerBhp { get; set; }

        public double CoefficientA { get; set; }

        public double CoefficientB { get; set; }

        public double CoefficientC { get; set; }

        public double CoefficientD { get; set; }

        public double CoefficientE { get; set; }
    }
}
