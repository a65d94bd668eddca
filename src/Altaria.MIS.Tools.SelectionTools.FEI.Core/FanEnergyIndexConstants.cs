namespace Altaria.MIS.Tools.SelectionTools.FEI.Core
{
    /// <summary>
    /// Holds fixed values shared by both unit systems. GetUnitConstants supplies the values that
    /// depend on the chosen unit system.
    /// </summary>
    internal static class FanEnergyIndexConstants
    {
        /// <summary>
        /// The standard density for an air moving device.
        /// </summary>
        public const double StandardDensity = 0.075;

        /// <summary>
        /// The basis for calculating the amount of energy consumed by the fan impeller.
        /// </summary>
        public const double BasisPressureEfficiency = 0.6;

        /// <summary>
        /// A constant value used to calculate the motor efficiency.
        /// </summary>
        public const double MotorEfficiencyConstant = 0.7457;

        /// <summary>
        /// A constant value used to calculate the input power required.
        /// </summary>
        public const double DirectDriveEfficiency = 1.0;

        /// <summary>
        /// Returns a new instance on every call, so callers may change the result without affecting
        /// each other.
        /// </summary>
        public static UnitConstants GetUnitConstants(bool isInchPoundUnit)
        {
            var unitConstants = new UnitConstants();
            if (isInchPoundUnit)
            {
                unitConstants.BasisFlow = 250;
                unitConstants.BasisPressure = 0.4;
                unitConstants.Factor = 6343.3;
                unitConstants.MotorEfficiencyConstant = 0.746;
                // The V-belt and other transmission values swap between the two branches (1.64/2.2
                // here, 2.2/1.64 in the metric branch). Check any edit against both branches.
                unitConstants.VBeltDriveEfficiencyConstant = 1.64;
                unitConstants.OtherTransmissionConstant = 2.2;
                // This is the class-level 0.7457, not the 0.746 set just above. The two values are
                // close but not the same.
                unitConstants.EfficiencyConstant = MotorEfficiencyConstant;
                unitConstants.TransmissionEfficiencyConstant = 2.2;
                unitConstants.FanElectricalPowerConstant = MotorEfficiencyConstant;
            }
            else
            {
                // In the metric branch, BasisFlow and BasisPressure differ from the inch-pound
                // pair and Factor is 1000 instead of 6343.3. All three must change together when
                // one does.
                unitConstants.BasisFlow = 0.118;
                unitConstants.BasisPressure = 100;
                unitConstants.Factor = 1000;
                unitConstants.MotorEfficiencyConstant = 1;
                unitConstants.VBeltDriveEfficiencyConstant = 2.2;
                unitConstants.OtherTransmissionConstant = 1.64;
                unitConstants.EfficiencyConstant = 1;
                unitConstants.TransmissionEfficiencyConstant = 1.64;
                unitConstants.FanElectricalPowerConstant = 1.0;
            }
            return unitConstants;
        }
    }
}
