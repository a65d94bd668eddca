using System;
using System.Linq;
using Altaria.MIS.Tools.SelectionTools.FEI.Contracts;
using Altaria.MIS.Tools.SelectionTools.FEI.Core.DbModels;

namespace Altaria.MIS.Tools.SelectionTools.FEI.Core
{
    /// <summary>
    /// Fan energy index with vfd (variable frequency drive) calculator.
    /// </summary>
    class FanEnergyIndexWithVfdCalculator : FanEnergyIndexTool<FanEnergyIndexWithVfdInputs, FanEnergyIndexWithVfdOutput>
    {
        /// <summary>
        /// Set once in the constructor from the unit system; supplies the basis flow, basis
        /// pressure, division factor and transmission constant used by the reference-fan formulas.
        /// </summary>
        private UnitConstants UnitValues { get; }

        /// <summary>
        /// Initializes a new instance of the <see cref="FanEnergyIndexWithVfdCalculator"/> class.
        /// </summary>
        /// <param name="inputs">The inputs.</param>
        public FanEnergyIndexWithVfdCalculator(FanEnergyIndexWithVfdInputs inputs) : base(inputs)
        {
            // Get units constants
            UnitValues = FanEnergyIndexConstants.GetUnitConstants(Input.IsInchPoundUnit);
        }

        /// <summary>
        /// Air density from altitude and temperature. The quadratic gives barometric pressure at
        /// the site; adding 459.7 turns degrees Fahrenheit into Rankine. At altitude 0 and 70 °F
        /// this gives about 0.0749, close to the 0.075 standard used in the basis power.
        /// </summary>
        private double CalculateDensity(double altitude, double operatingTemperature)
        {
            // A temperature at or below -459.7 makes the divisor zero or negative, so the density
            // comes out infinite or negative.
            double densityStandardAltitude =
                14.69692 - 5.316661e-4 * altitude + 7.489689e-9 * Math.Pow(altitude, 2);
            return (2.036 * densityStandardAltitude)
                      / (0.7543 * (operatingTemperature + 459.7));
        }

        /// <summary>
        /// Reference fan shaft power. The basis pressure is scaled by density over the 0.075
        /// standard, so at standard air it enters unchanged. The basis flow and basis pressure are
        /// added even when the selected flow or pressure is zero.
        /// </summary>
        private double CalculateBasisShaftPower(double selectedFlow, double selectedPressure, double selectedDensity)
        {
            // Reference shaft power
            return (selectedFlow + UnitValues.BasisFlow)
                        * (selectedPressure + UnitValues.BasisPressure * (selectedDensity / FanEnergyIndexConstants.StandardDensity))
                        / (UnitValues.Factor * FanEnergyIndexConstants.BasisPressureEfficiency);
        }

        /// <summary>
        /// Transmission efficiency rises toward 0.96 as the basis power grows. At a basis power of
        /// zero the ratio is zero, so the efficiency is zero and later divisions by it give
        /// infinity.
        /// </summary>
        private double CalculateTransmissionEfficiency(double basisPower)
        {
            // Transmission efficiency
            return 0.96 * Math.Pow(basisPower / (basisPower + UnitValues.TransmissionEfficiencyConstant), 0.05);
        }

        private double CalculateMotorOutputPower(double basisPower, double transmissionEfficiency)
        {
            // Motor output power
            return basisPower / transmissionEfficiency;
        }

        /// <summary>
        /// Looks up the band by the motor output power that the polynomial is evaluated at. Single
        /// throws if no band, or more than one band, contains the power. Bands meeting at a shared
        /// edge match twice there.
        /// </summary>
        private double CalculateMotorEfficiency(double motorOutputPower, double basisPower)
        {
            // Get the coefficients of the reference motor
            ConstantsReferenceFanMotorEfficiency51DbRecord coefficients = FanEnergyIndexDataService.Instance.GetConstantsReferenceFanMotorEfficiency51().Single(x =>
                x.MinMotorOutputPowerKw <= motorOutputPower &&
                x.MaxMotorOutputPowerKw >= motorOutputPower);

            // Coefficient A
            double coefficientA = coefficients.CoefficientA;

            // Coefficient B
            double coefficientB = coefficients.CoefficientB;

            // Coefficient C
            double coefficientC = coefficients.CoefficientC;

            // Coefficient D
            double coefficientD = coefficients.CoefficientD;

            // Coefficient E
            double coefficientE = coefficients.CoefficientE;

            // Calculate the motor efficiency of the reference
            // A quartic in log10 of the power after the 0.7457 hp-to-kW factor. A power of zero or
            // less makes the log undefined (NaN or negative infinity), and so does the result.
            return coefficientA 
                        * Math.Pow(Math.Log10(motorOutputPower * FanEnergyIndexConstants.MotorEfficiencyConstant), 4) 
                        + coefficientB
                        * Math.Pow(Math.Log10(motorOutputPower * FanEnergyIndexConstants.MotorEfficiencyConstant), 3)
                        + coefficientC
                        * Math.Pow(Math.Log10(motorOutputPower * FanEnergyIndexConstants.MotorEfficiencyConstant), 2)
                        + coefficientD
                        * Math.Pow(Math.Log10(motorOutputPower * FanEnergyIndexConstants.MotorEfficiencyConstant), 1)
                        + coefficientE;
        }

        private double CalculateFanElectricalPowerReference(double basisPower, double transmissionEfficiency, double motorEfficiency)
        {
            // Fan electrical power reference
            return basisPower
                        * (1 / transmissionEfficiency)
                        * (1 / motorEfficiency);
        }

        /// <summary>
        /// Only the exact, case-sensitive text "Direct Drive" counts as lossless. Any other text
        /// uses the reference transmission efficiency. A null transmission type throws.
        /// </summary>
        private double CalculateFanTransmissionEfficiencyReference(string transmissionType, double transmissionEfficiency)
        {
            // Fan transmission efficiency reference
            return transmissionType.Equals("Direct Drive") ? FanEnergyIndexConstants.DirectDriveEfficiency : transmissionEfficiency;
        }

        private double CalculateDefaultMotorOutputPower(double shaftPower, double transmissionEfficiency)
        {
            return shaftPower / transmissionEfficiency;
        }

        /// <summary>
        /// Same band lookup as the reference motor, but run against the 6263 table and keyed on the
        /// default motor output power. Throws unless exactly one band matches.
        /// </summary>
        private ConstantsReferenceFanMotorEfficiency51DbRecord GetMotorCoefficients(double motorOutputPower)
        {
            // Motor coefficients
            return FanEnergyIndexDataService.Instance.GetConstantsReferenceFanMotorEfficiency6263().Single(x =>
                x.MinMotorOutputPowerKw <= motorOutputPower &&
                x.MaxMotorOutputPowerKw >= motorOutputPower);
        }

        private double CalculateMotorEfficiencyDefault(ConstantsReferenceFanMotorEfficiency51DbRecord coefficients, double motorOutputPowerDefault)
        {
            // Coefficient A
            double coefficientA = coefficients.CoefficientA;

            // Coefficient B
            double coefficientB = coefficients.CoefficientB;

            // Coefficient C
            double coefficientC = coefficients.CoefficientC;

            // Coefficient D
            double coefficientD = coefficients.CoefficientD;

            // Coefficient E
            double coefficientE = coefficients.CoefficientE;

            // Calculate the motor efficiency default
            return coefficientA
                        * Math.Pow(Math.Log10(motorOutputPowerDefault * FanEnergyIndexConstants.MotorEfficiencyConstant), 4)
                        + coefficientB
                        * Math.Pow(Math.Log10(motorOutputPowerDefault * FanEnergyIndexConstants.MotorEfficiencyConstant), 3)
                        + coefficientC
                        * Math.Pow(Math.Log10(motorOutputPowerDefault * FanEnergyIndexConstants.MotorEfficiencyConstant), 2)
                        + coefficientD
                        * Math.Pow(Math.Log10(motorOutputPowerDefault * FanEnergyIndexConstants.MotorEfficiencyConstant), 1)
                        + coefficientE;
        }

        private double CalculateFanElectricalPowerActual(double shaftPower, double transmissionEfficiencyReference, double motorEfficiencyDefault)
        {
            // Calculate the fan electrical power actual
            return shaftPower
                        * (1 / transmissionEfficiencyReference)
                        * (1 / motorEfficiencyDefault);
        }

        private double CalculateFanElectricalIndex(double fanElectricalPowerReference, double fanElectricalPowerActual)
        {
            // Calculate the fan electrical index
            return fanElectricalPowerReference / fanElectricalPowerActual;
        }

        /// <summary>
        /// Single throws unless the lookup returns exactly one row for the given motor power.
        /// </summary>
        private double GetMotorLookupPower(double motorPower)
        {
            // Get the motor lookup power
            return FanEnergyIndexDataService.Instance.GetMotorLookupPower(motorPower).Single().HpValue;
        }

        /// <summary>
        /// The nominal rpm must match a row exactly, because doubles are compared with Equals. The
        /// row Id is returned as the pole index used by the nominal-efficiency lookup.
        /// </summary>
        private int GetMotorPoles(double nominalRpm, out int polesIndex)
        {
            // Get rpm poles conversion list
            RpmPolesConversionDbRecord[] rpmPolesConversionList = FanEnergyIndexDataService.Instance.GetRpmPolesConversion();

            // Filter nominal rpm
            RpmPolesConversionDbRecord rpmPolesConversion =
                rpmPolesConversionList.Single(i => i.NominalRpm.Equals(nominalRpm));

            // Pole selected
            polesIndex = rpmPolesConversion.Id;
            return rpmPolesConversion.NumPoles;
        }

        /// <summary>
        /// Rows for one hp value are sorted by Id and picked at poleIndex*2-2. For example, pole
        /// index 1 picks the first row and pole index 2 picks the third, so only every other row is
        /// ever read. Too few rows throws IndexOutOfRange.
        /// </summary>
        private double CalculateMotorNominalEfficiency(double hpValue, int poleIndex)
        {
            // Calculate nominal motor efficiency
            const int poleIndexStartValue = 1;
            const int doubleValue = 2;
            int motorNominalEfficiencyIndex = poleIndex * doubleValue - poleIndexStartValue;
            var motorNominalEfficiencyList = FanEnergyIndexDataService.Instance.GetConstantsMotorNominalEfficiency();
            var motorNominalEfficiency = motorNominalEfficiencyList
                .Where(i => i.HpValue.Equals(hpValue))
                .OrderBy(i => i.Id)
                .ToArray();

            return motorNominalEfficiency[motorNominalEfficiencyIndex - poleIndexStartValue].Poles;
        }

        private double GetMotorCoefficientsPerformance(double hpValue, int numPoles,
            out double motorCoefficientA,
            out double motorCoefficientB)
        {
            // Calculate motor coefficients performance
            var constantsMotorPerformanceList = FanEnergyIndexDataService.Instance.GetConstantsMotorPerformance();
            // Exactly one "a" row and one "b" row must exist for this hp and pole count, or Single
            // throws. The third coefficient is derived so that A·1/(B+1) + C·1² = 1, which makes
            // the relative efficiency 1 at full load.
            ConstantsMotorPerformanceDbRecord motorCoefficientDatabaseA = constantsMotorPerformanceList.Single(i =>
                i.TypePole != null && i.NumPoles.Equals(numPoles) &&
                i.HpValue.Equals(hpValue) &&
                i.TypePole.Equals("a"));
            ConstantsMotorPerformanceDbRecord motorCoefficientDatabaseB = constantsMotorPerformanceList.Single(i =>
                i.TypePole != null && i.NumPoles.Equals(numPoles) &&
                i.HpValue.Equals(hpValue) &&
                i.TypePole.Equals("b"));
            motorCoefficientA = motorCoefficientDatabaseA.Poles;
            motorCoefficientB = motorCoefficientDatabaseB.Poles;
            return 1 - (motorCoefficientA / (motorCoefficientB + 1));
        }

        private double CalculateMotorOutputPowerHm(double shaftPower, double directDriveEfficiency)
        {
            // Calculate motor output power
            return shaftPower / directDriveEfficiency;
        }

        private double CalculateMotorLoadRatio(double motorOutputPowerHm, double motorPower)
        {
            // Calculate motor load ratio
            return motorOutputPowerHm / motorPower;
        }

        private double CalculateMotorNoVfdEfficiency(
            double motorNominalEfficiency, 
            double motorCoefficientA, 
            double motorCoefficientB,
            double motorCoefficientC,
            double motorLoadRatio)
        {
            // Calculate motor no vfd efficiency
            return motorNominalEfficiency *
                (motorCoefficientA * motorLoadRatio / (motorCoefficientB + motorLoadRatio) +
                 motorCoefficientC * Math.Pow(motorLoadRatio, 2));
        }

        private double CalculateMotorFanEnergyPowerNoVfd(double shaftPower, double directDriveEfficiency, double motorNoVfdEfficiency)
        {
            // Calculate motor fan energy power no vfd
            return shaftPower
                * (1 / directDriveEfficiency)
                * (1 / motorNoVfdEfficiency);
        }

        /// <summary>
        /// Lookup keyed on the VFD power passed in. Each of the "d", "e" and "f" rows must occur
        /// once for that hp value, or Single throws.
        /// </summary>
        private void GetVfdPerformanceCoefficients(double hpValue, out double coefficientD, out double coefficientE, out double coefficientF)
        {
            // Get vfd performance coefficients
            var constantsVfdPerformanceList = FanEnergyIndexDataService.Instance.GetConstantsVfdPerformance();
            var vfdCoefficients = constantsVfdPerformanceList.Where(i => i.HpValue.Equals(hpValue)).ToArray();
            coefficientD = vfdCoefficients.Single(i => i.TypeConstant == "d").PerformanceValue;

            coefficientE = vfdCoefficients.Single(i => i.TypeConstant != null && i.HpValue.Equals(hpValue) && i.TypeConstant.Equals("e")).PerformanceValue;

            coefficientF = vfdCoefficients.Single(i => i.TypeConstant != null && i.HpValue.Equals(hpValue) && i.TypeConstant.Equals("f")).PerformanceValue;
        }
        private double GetMotorVfdCoefficients(double motorLookupPower, 
            int numPoles,
            out double coefficientH, 
            out double coefficientG)
        {
            // Get motor vfd coefficients
            var constantsPolyphaseInductionList = FanEnergyIndexDataService.Instance.GetConstantsPolyphaseInduction();
            coefficientH = constantsPolyphaseInductionList.Where(i =>
                i.HpValue.Equals(motorLookupPower) && i.NumPoles.Equals(numPoles)).Single(i => i.TypePole == "h").Poles;

            coefficientG = constantsPolyphaseInductionList.Where(i =>
                i.HpValue.Equals(motorLookupPower) && i.NumPoles.Equals(numPoles)).Single(i => i.TypePole == "g").Poles;

            return 1 - (coefficientG / (coefficientH + 1));
        }

        private double CalculateMotorVfdEfficiency(double motorNominalEfficiency, 
            double motorVfdCoefficientG, 
            double motorVfdCoefficientH, 
            double motorLoadRatio,
            double motorVfdCoefficientI)
        {
            // Calculate motor vfd efficiency
            return motorNominalEfficiency *
                (motorVfdCoefficientG * motorLoadRatio / (motorVfdCoefficientH + motorLoadRatio) +
                 motorVfdCoefficientI * Math.Pow(motorLoadRatio, 2));
        }

        /// <summary>
        /// Rounds up. For example, 5 motors on 2 drives gives 3 motors per drive. A drive quantity
        /// of zero gives infinity.
        /// </summary>
        private double CalculateMotorsVfd(double motorQuantity, double vfdQuantity)
        {
            // Calculate motorsVfd
            return Math.Ceiling(motorQuantity / vfdQuantity);
        }

        private double CalculateVfdEfficiency(double coefficientD, double vfdLoadRatio, double coefficientE, double coefficientF)
        {
            // Calculate vfd efficiency
            return coefficientD * vfdLoadRatio / (coefficientE + vfdLoadRatio) +
                coefficientF * vfdLoadRatio;
        }

        /// <summary>
        /// The drive load counts every motor it carries and divides the motor output by motor
        /// efficiency to get the motor input power.
        /// </summary>
        private double CalculateVfdLoadRatio(double motorsVfd, double motorOutputPower, double motorVfdEfficiency, double vfdPower)
        {
            // Calculate vfd load ratio
            return motorsVfd * motorOutputPower / (motorVfdEfficiency * vfdPower);
        }

        private double CalculateVfdAndMotorEfficiency(double motorVfdEfficiency, double vfdEfficiency)
        {
            // Calculate vfd and motor efficiency
            return motorVfdEfficiency * vfdEfficiency;
        }

        private double CalculateFanEnergyPowerVfd(double shaftPower, double driveEfficiency, double vfdAndMotorEfficiency)
        {
            // Calculate fan energy power vfd
            return shaftPower
                * (1 / driveEfficiency)
                * (1 / vfdAndMotorEfficiency);
        }

        /// <summary>
        /// Calculate fan energy index with vfd.
        /// </summary>
        /// <returns>The output inputs.</returns>
        public override FanEnergyIndexWithVfdOutput Calculate()
        {
            // Init output
            var output = new FanEnergyIndexWithVfdOutput(Input);

            // Call method to calculate density
            double density = CalculateDensity(Input.Altitude, Input.OperatingTemperature);

            // Call method to calculate basis shaft power
            double basisPower = CalculateBasisShaftPower(Input.Cfm, Input.TotalStaticPressure, density);

                // Call method to calculate transmission efficiency
            double transmissionEfficiency = CalculateTransmissionEfficiency(basisPower);

            // Call method to calculate motor output power
            double motorOutputPower = CalculateMotorOutputPower(basisPower, transmissionEfficiency);
            
            // Call method to calculate motor efficiency
            double motorEfficiency = CalculateMotorEfficiency(motorOutputPower, basisPower);

            // Call method to calculate fan electrical power reference
            double fanElectricalPowerReference = CalculateFanElectricalPowerReference(basisPower, transmissionEfficiency, motorEfficiency);

            // Call method to calculate fan transmission efficiency reference
            double fanTransmissionEfficiencyReference = CalculateFanTransmissionEfficiencyReference(Input.TransmissionType, transmissionEfficiency);

            // Call method to calculate motor output power default
            double motorOutputPowerDefault = CalculateDefaultMotorOutputPower(Input.BHP, fanTransmissionEfficiencyReference);

            // Call method to get motor coefficients
            var coefficients = GetMotorCoefficients(motorOutputPowerDefault);

            // Call method to get motor efficiency default
            var motorEfficiencyDefault = CalculateMotorEfficiencyDefault(coefficients, motorOutputPowerDefault);

            // Call method to get the fan electrical power actual
            double fanElectricalPowerActual = CalculateFanElectricalPowerActual(Input.BHP, fanTransmissionEfficiencyReference, motorEfficiencyDefault);

            // Call method to get motor lookup power
            var motorLookupPower = GetMotorLookupPower(Input.MotorPower);

            // Call method to get motor poles
            int polesIndex;
            // polesIndex is a row Id, not a pole count; the nominal-efficiency lookup depends on
            // that.
            int motorPoles = GetMotorPoles(Input.NominalRpm, out polesIndex);

            // Call method to calculate motor nominal efficiency
            double motorNominalEfficiency = CalculateMotorNominalEfficiency(motorLookupPower, polesIndex);

            // Call method to calculate motor coefficients
            double motorCoefficientC = GetMotorCoefficientsPerformance(motorLookupPower, motorPoles, out var motorCoefficientA, out var motorCoefficientB);

            // Direct drive efficiency
            double directDriveEfficiency = FanEnergyIndexConstants.DirectDriveEfficiency;

            // Call method to get motor output power Hm
            double motorOutputPowerHm = CalculateMotorOutputPowerHm(Input.BHP, directDriveEfficiency);

            // Call method to get motor load ratio
            double motorLoadRatio = CalculateMotorLoadRatio(motorOutputPowerHm, Input.MotorPower);

            // Call method to get motor no vfd efficiency
            double motorNoVfdEfficiency = CalculateMotorNoVfdEfficiency(motorNominalEfficiency, motorCoefficientA, motorCoefficientB, motorCoefficientC, motorLoadRatio);

            // Call method to get motor fan energy power no vfd
            double motorFanEnergyPowerNoVfd = CalculateMotorFanEnergyPowerNoVfd(Input.BHP, directDriveEfficiency, motorNoVfdEfficiency);

            // Call method to get vfd performance coefficients
            GetVfdPerformanceCoefficients(Input.VfdPower, out var vfdCoefficientD, out var vfdCoefficientE, out var vfdCoefficientF);

            // Call method to get motor vfd coefficients
            
            var motorVfdCoefficientI = GetMotorVfdCoefficients(motorLookupPower, motorPoles, 
                
                out var vfdCoefficientH, out var vfdCoefficientG);

            // Call method to calculate motor vfd efficiency
            double motorVfdEfficiency = CalculateMotorVfdEfficiency(motorNominalEfficiency, vfdCoefficientG, vfdCoefficientH, motorLoadRatio, motorVfdCoefficientI);

            // Call method to get motorsVfd
            double motorsVfd = CalculateMotorsVfd(Input.QuantityMotors, Input.VfdQuantity);

            // Call method to get vfd load ratio
            double vfdLoadRatio = CalculateVfdLoadRatio(motorsVfd, motorOutputPowerHm, motorVfdEfficiency, Input.VfdPower);

            // Call method to get vfd efficiency
            double vfdEfficiency = CalculateVfdEfficiency(vfdCoefficientD, vfdLoadRatio, vfdCoefficientE, vfdCoefficientF);

            // Call method to get vfd and motor efficiency
            double vfdAndMotorEfficiency = CalculateVfdAndMotorEfficiency(motorVfdEfficiency, vfdEfficiency);

            // Call method to get fan energy power vfd
            double fanEnergyPowerVfd = CalculateFanEnergyPowerVfd(Input.BHP, directDriveEfficiency, vfdAndMotorEfficiency);
            
            // Call method to get the fan electrical index
            double fanElectricalIndex = CalculateFanElectricalIndex(fanElectricalPowerReference, fanEnergyPowerVfd);

            // Setting values
            output.BasisShaftPower = basisPower;
            output.TransmissionEfficiency = transmissionEfficiency;
            output.MotorOutputPower = motorOutputPower;
            output.CoefficientA = coefficients.CoefficientA;
            output.CoefficientB = coefficients.CoefficientB;
            output.CoefficientC = coefficients.CoefficientC;
            output.CoefficientD = coefficients.CoefficientD;
            output.CoefficientE = coefficients.CoefficientE;
            // CoefficientF takes the value of CoefficientE, since the reference coefficient record
            // has no F field.
            output.CoefficientF = coefficients.CoefficientE;
            output.MotorEfficiency = motorEfficiency;
            output.FanElectricalPowerReference = fanElectricalPowerReference;
            output.FanTransmissionEfficiencyReference = fanTransmissionEfficiencyReference;
            output.MotorOutputPowerDefault = motorOutputPowerDefault;
            output.MotorEfficiencyDefault = motorEfficiencyDefault;
            output.FanElectricalPowerActual = fanElectricalPowerActual;
            output.FanElectricalIndex = fanElectricalIndex;
            output.MotorLookupPower = motorLookupPower;
            output.PolesIndex = polesIndex;
            output.MotorPoles = motorPoles;
            output.MotorNominalEfficiency = motorNominalEfficiency;
            output.MotorCoefficientA = motorCoefficientA;
            output.MotorCoefficientB = motorCoefficientB;
            output.MotorCoefficientC = motorCoefficientC;
            output.DirectDriveEfficiency = directDriveEfficiency;
            output.MotorOutputPowerHm = motorOutputPowerHm;
            output.MotorLoadRatio = motorLoadRatio;
            output.MotorNoVfdEfficiency = motorNoVfdEfficiency;
            output.MotorFanEnergyPowerNoVfd = motorFanEnergyPowerNoVfd;
            output.VfdCoefficientD = vfdCoefficientD;
            output.VfdCoefficientE = vfdCoefficientE;
            output.VfdCoefficientF = vfdCoefficientF;
            output.VfdCoefficientI = motorVfdCoefficientI;
            output.VfdCoefficientH = vfdCoefficientH;
            output.VfdCoefficientG = vfdCoefficientG;
            output.MotorVfdEfficiency = motorVfdEfficiency;
            output.MotorVfd = motorsVfd;
            output.VfdLoadRadio = vfdLoadRatio;
            output.VfdEfficiency = vfdEfficiency;
            output.VfdAndMotorEfficiency = vfdAndMotorEfficiency;
            output.FanEnergyPowerVfd = fanEnergyPowerVfd;
            return output;
        }
    }
}
