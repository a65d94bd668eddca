namespace Altaria.MIS.Tools.SelectionTools.FEI.Core
{
    /// <summary>
    /// This is a plain holder with settable properties. A fresh instance has every value at zero
    /// until GetUnitConstants fills it.
    /// </summary>
    internal class UnitConstants
    {
        /// <summary>
        /// The basis flow used to calculate the fan energy index.
        /// </summary>
        public double BasisFlow { get; set; }

        /// <summary>
        /// The basis for calculating the amount of energy consumed by the fan impeller.
        /// </summary>
        public double BasisPressure { get; set; }

        /// <summary>
        /// The divisor pair depends on the unit system: 6343.3 for inch-pound and 1000 for metric.
        /// </summary>
        public double Factor { get; set; }
        
        /// <summary>
        /// A constant value used to determine the factor for transmission loss of a direct drive fan. 
        /// </summary>
        public double TransmissionEfficiencyConstant { get; set; }

        /// <summary>
        /// A constant value used to calculate the motor efficiency.
        /// </summary>
        public double MotorEfficiencyConstant { get; set; }

        /// <summary>
        /// A constant value used to calculate the input power required of a V-Belt drive fan system.
        /// </summary>
        public double VBeltDriveEfficiencyConstant { get; set; }

        /// <summary>
        /// A constant value used to determine the factor for transmission loss of a V-Belt drive fan.  
        /// </summary>
        public double OtherTransmissionConstant { get; set; }

        /// <summary>
        /// A constant value used to calculate the motor efficiency.
        /// </summary>
        public double EfficiencyConstant { get; set; }

        /// <summary>
        /// A constant value used to calculate the input power required.
        /// </summary>
        public double FanElectricalPowerConstant { get; set; }
    }
}
