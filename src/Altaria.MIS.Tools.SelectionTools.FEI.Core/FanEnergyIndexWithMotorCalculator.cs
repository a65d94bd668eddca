/*
 * Computes a fan energy index for a fan with a known motor by dividing a reference electrical
 * power, built from flow, static pressure and air density, by the electrical power the selected
 * motor would draw at the input brake horsepower. Calculate runs the private steps once in a fixed
 * order, each feeding later ones, and reads its coefficient tables through the
 * FanEnergyIndexDataService singleton. Unit-dependent constants are chosen once in the constructor
 * and shared by the basis power and transmission steps. Each table lookup uses Single, so a
 * missing or duplicated row throws and Calculate returns no output.
 */
using System;
using System.Linq;
using Altaria.MIS.Tools.SelectionTools.FEI.Contracts;
using Altaria.MIS.Tools.SelectionTools.FEI.Core.DbModels;

namespace Altaria.MIS.Tools.SelectionTools.FEI.Core
{
	internal class FanEnergyIndexWithMotorCalculator : FanEnergyIndexTool<FanEnergyIndexWithMotorInputs, FanEnergyIndexWithMotorOutput>
	{
		/// <summary>
		/// Set once from the input's unit flag; CalculateBasisShaftPower and
		/// CalculateTransmissionEfficiency read their flow, pressure, factor and transmission
		/// constants from it.
		/// </summary>
		private UnitConstants UnitValues { get; }

		public FanEnergyIndexWithMotorCalculator(FanEnergyIndexWithMotorInputs inputs) : base(inputs)
		{
			// Input is already set here because the base constructor runs before this body.
			UnitValues = FanEnergyIndexConstants.GetUnitConstants(Input.IsInchPoundUnit);
		}

		/// <summary>
		/// A quadratic in altitude is divided by the temperature shifted by 459.7; for example
		/// altitude 0 and temperature 70 give 2.036 * 14.69692 / (0.7543 * 529.7) ≈ 0.07489.
		/// </summary>
		private double CalculateDensity(double altitude, double operatingTemperature)
		{
			var a = 14.69692 - 0.0005316661 * altitude + 0.000000007489689 * Math.Pow(altitude, 2);

			return 2.036 * a / (0.7543 * (operatingTemperature + 459.7));
		}

		/// <summary>
		/// The basis pressure is scaled by density over standard density before it is added, so at
		/// standard density the full BasisPressure is added and at half that density only half is
		/// added.
		/// </summary>
		private double CalculateBasisShaftPower(double selectedFlow, double selectedPressure, double selectedDensity)
		{
			return (selectedFlow + UnitValues.BasisFlow)
				* (selectedPressure + UnitValues.BasisPressure * (selectedDensity / FanEnergyIndexConstants.StandardDensity))
				/ (UnitValues.Factor * FanEnergyIndexConstants.BasisPressureEfficiency);
		}

		/// <summary>
		/// The ratio P / (P + K) stays below 1, so the result rises toward 0.96 as basis power
		/// grows; when P equals the unit constant K it is 0.96 * 0.5^0.05 ≈ 0.927.
		/// </summary>
		private double CalculateTransmissionEfficiency(double basisPower)
		{
			return 0.96 * Math.Pow(basisPower / (basisPower + UnitValues.TransmissionEfficiencyConstant), 0.05);
		}

		/// <summary>
		/// Dividing by an efficiency below 1 makes motor output power larger than basis shaft
		/// power.
		/// </summary>
		private double CalculateMotorOutputPower(double basisPower, double transmissionEfficiency)
		{
			return basisPower / transmissionEfficiency;
		}

		private double CalculateMotorEfficiency(double motorOutputPower, double basisPower)
		{
			// Single throws if no band covers the power or if two bands overlap at it, so the
			// table's bands must tile the range with no gaps or shared edges. The band is chosen
			// by the motor output power that the polynomial is evaluated at.
			ConstantsReferenceFanMotorEfficiency51DbRecord constants = FanEnergyIndexDataService.Instance.GetConstantsReferenceFanMotorEfficiency51().Single(x => x.MinMotorOutputPowerKw <= motorOutputPower && x.MaxMotorOutputPowerKw >= motorOutputPower);

			var coefficientA = constants.CoefficientA;
			var coefficientB = constants.CoefficientB;
			var coefficientC = constants.CoefficientC;
			var coefficientD = constants.CoefficientD;
			var coefficientE = constants.CoefficientE;

			// A fourth-degree polynomial in log10 of the scaled power; a scaled power of zero or
			// below makes Log10 non-finite, and the result then carries that through.
			return coefficientA * Math.Pow(Math.Log10(motorOutputPower * FanEnergyIndexConstants.MotorEfficiencyConstant), 4)
				+ coefficientB * Math.Pow(Math.Log10(motorOutputPower * FanEnergyIndexConstants.MotorEfficiencyConstant), 3)
				+ coefficientC * Math.Pow(Math.Log10(motorOutputPower * FanEnergyIndexConstants.MotorEfficiencyConstant), 2)
				+ coefficientD * Math.Pow(Math.Log10(motorOutputPower * FanEnergyIndexConstants.MotorEfficiencyConstant), 1)
				+ coefficientE;
		}

		/// <summary>
		/// Equal to motorOutputPower / motorEfficiency, since motor output power is basis power
		/// over transmission efficiency.
		/// </summary>
		private double CalculateFanElectricalPowerReference(double basisPower, double transmissionEfficiency, double motorEfficiency)
		{
			return basisPower * (1 / transmissionEfficiency) * (1 / motorEfficiency);
		}

		/// <summary>
		/// Only the exact, case-sensitive string "Direct Drive" selects the fixed direct-drive
		/// efficiency; any other value falls back to the computed belt efficiency, and a null
		/// transmission type throws.
		/// </summary>
		private double CalculateFanTransmissionEfficiencyReference(string transmissionType, double transmissionEfficiency)
		{
			return transmissionType.Equals("Direct Drive") ? FanEnergyIndexConstants.DirectDriveEfficiency : transmissionEfficiency;
		}

		private double CalculateDefaultMotorOutputPower(double shaftPower, double transmissionEfficiency)
		{
			return shaftPower / transmissionEfficiency;
		}

		/// <summary>
		/// Uses a different band table from CalculateMotorEfficiency but the same record type, and
		/// the same one-matching-band rule applies.
		/// </summary>
		private ConstantsReferenceFanMotorEfficiency51DbRecord GetMotorCoefficients(double motorOutputPower)
		{
			return FanEnergyIndexDataService.Instance.GetConstantsReferenceFanMotorEfficiency6263().Single(x => x.MinMotorOutputPowerKw <= motorOutputPower && x.MaxMotorOutputPowerKw >= motorOutputPower);
		}

		/// <summary>
		/// Same polynomial as CalculateMotorEfficiency, evaluated at the default motor output power
		/// with coefficients chosen by the caller.
		/// </summary>
		private double CalculateMotorEfficiencyDefault(ConstantsReferenceFanMotorEfficiency51DbRecord coefficients, double motorOutputPowerDefault)
		{
			var coefficientA = coefficients.CoefficientA;

			var coefficientB = coefficients.CoefficientB;

			var coefficientC = coefficients.CoefficientC;

			var coefficientD = coefficients.CoefficientD;

			var coefficientE = coefficients.CoefficientE;

			return coefficientA * Math.Pow(Math.Log10(motorOutputPowerDefault * FanEnergyIndexConstants.MotorEfficiencyConstant), 4)
				+ coefficientB * Math.Pow(Math.Log10(motorOutputPowerDefault * FanEnergyIndexConstants.MotorEfficiencyConstant), 3)
				+ coefficientC * Math.Pow(Math.Log10(motorOutputPowerDefault * FanEnergyIndexConstants.MotorEfficiencyConstant), 2)
				+ coefficientD * Math.Pow(Math.Log10(motorOutputPowerDefault * FanEnergyIndexConstants.MotorEfficiencyConstant), 1)
				+ coefficientE;
		}

		/// <summary>
		/// Uses the input brake horsepower as shaft power together with the reference transmission
		/// efficiency and default motor efficiency.
		/// </summary>
		private double CalculateFanElectricalPowerActual(double shaftPower, double transmissionEfficiencyReference, double motorEfficiencyDefault)
		{
			return shaftPower * (1 / transmissionEfficiencyReference) * (1 / motorEfficiencyDefault);
		}

		private double CalculateFanElectricalIndex(double fanElectricalPowerReference, double fanElectricalPowerActual)
		{
			return fanElectricalPowerReference / fanElectricalPowerActual;
		}

		/// <summary>
		/// The data service narrows rows by motor power, and Single requires exactly one to remain.
		/// </summary>
		private double GetMotorLookupPower(double motorPower)
		{
			return FanEnergyIndexDataService.Instance.GetMotorLookupPower(motorPower).Single().HpValue;
		}

		/// <summary>
		/// Rpm is matched by exact double equality, so a value such as 1750.0001 finds no row and
		/// throws; the row's Id is returned separately as the index used by
		/// CalculateMotorNominalEfficiency.
		/// </summary>
		private int GetMotorPoles(double nominalRpm, out int polesIndex)
		{
			var rpmPolesConversion = FanEnergyIndexDataService.Instance.GetRpmPolesConversion();

			var conversion = rpmPolesConversion.Single(i => i.NominalRpm.Equals(nominalRpm));

			polesIndex = conversion.Id;

			return conversion.NumPoles;
		}

		private double CalculateMotorNominalEfficiency(double hpValue, int poleIndex)
		{
			// Together with index - 1 below, this picks position poleIndex * 2 - 2 in the
			// Id-ordered rows for this horsepower: pole index 1 takes row 0 and pole index 2 takes
			// row 2; too few rows throws IndexOutOfRangeException.
			var index = poleIndex * 2 - 1;

			return FanEnergyIndexDataService.Instance.GetConstantsMotorNominalEfficiency().Where(i => i.HpValue.Equals(hpValue))
			.OrderBy(i => i.Id).ToArray()[index - 1].Poles;
		}

		private double GetMotorCoefficientsPerformance(double hpValue, int numPoles, out double motorCoefficientA, out double motorCoefficientB)
		{
			var motorPerformance = FanEnergyIndexDataService.Instance.GetConstantsMotorPerformance();

			var motorPerformanceA = motorPerformance.Single(i => i.TypePole is not null && i.NumPoles.Equals(numPoles) && i.HpValue.Equals(hpValue) && i.TypePole.Equals("a"));
			var motorPerformanceB = motorPerformance.Single(i => i.TypePole is not null && i.NumPoles.Equals(numPoles) && i.HpValue.Equals(hpValue) && i.TypePole.Equals("b"));

			motorCoefficientA = motorPerformanceA.Poles;
			motorCoefficientB = motorPerformanceB.Poles;

			// C is chosen so that at load ratio 1 the factor in CalculateMotorNoVfdEfficiency is A
			// / (B + 1) + C = 1, giving nominal efficiency; for example A = 0.2 and B = 1 give C =
			// 0.9.
			return 1 - (motorCoefficientA / (motorCoefficientB + 1));
		}

		/// <summary>
		/// Uses the fixed direct-drive efficiency rather than the transmission chosen from the
		/// input.
		/// </summary>
		private double CalculateMotorOutputPowerHm(double shaftPower, double directDriveEfficiency)
		{
			return shaftPower / directDriveEfficiency;
		}

		/// <summary>
		/// A motor power of zero makes the ratio infinite or NaN, and every later motor value
		/// inherits it.
		/// </summary>
		private double CalculateMotorLoadRatio(double motorOutputPowerHm, double motorPower)
		{
			return motorOutputPowerHm / motorPower;
		}

		private double CalculateMotorNoVfdEfficiency(double motorNominalEfficiency, double motorCoefficientA, double motorCoefficientB, double motorCoefficientC, double motorLoadRatio)
		{
			// At load ratio 1 the bracket equals 1 because of how C is derived, and away from that
			// point it scales the nominal efficiency up or down.
			return motorNominalEfficiency * ((motorCoefficientA * motorLoadRatio / (motorCoefficientB + motorLoadRatio)) + motorCoefficientC * Math.Pow(motorLoadRatio, 2));
		}

		private double CalculateMotorFanEnergyPowerNoVfd(double shaftPower, double directDriveEfficiency, double motorNoVfdEfficiency)
		{
			return shaftPower * (1 / directDriveEfficiency) * (1 / motorNoVfdEfficiency);
		}

		/// <summary>
		/// Each step reads only the input and earlier results, so reordering calls that feed one
		/// another changes the outputs.
		/// </summary>
		public override FanEnergyIndexWithMotorOutput Calculate()
		{
			FanEnergyIndexWithMotorOutput output = new(Input);

			double density = CalculateDensity(Input.Altitude, Input.OperatingTemperature);

			double basisShaftPower = CalculateBasisShaftPower(Input.Cfm, Input.TotalStaticPressure, density);

			double transmissionEfficiency = CalculateTransmissionEfficiency(basisShaftPower);

			double motorOutputPower = CalculateMotorOutputPower(basisShaftPower, transmissionEfficiency);

			double motorEfficiency = CalculateMotorEfficiency(motorOutputPower, basisShaftPower);

			double fanElectricalPowerReference = CalculateFanElectricalPowerReference(basisShaftPower, transmissionEfficiency, motorEfficiency);

			double fanTransmissionEfficiencyReference = CalculateFanTransmissionEfficiencyReference(Input.TransmissionType, transmissionEfficiency);

			double motorOutputPowerDefault = CalculateDefaultMotorOutputPower(Input.BHP, fanTransmissionEfficiencyReference);

			var constantsReferenceFanMotorEfficiency = GetMotorCoefficients(motorOutputPowerDefault);

			double motorEfficiencyDefault = CalculateMotorEfficiencyDefault(constantsReferenceFanMotorEfficiency, motorOutputPowerDefault);

			double fanElectricalPowerActual = CalculateFanElectricalPowerActual(Input.BHP, fanTransmissionEfficiencyReference, motorEfficiencyDefault);

			double motorLookupPower = GetMotorLookupPower(Input.MotorPower);

			var motorPoles = GetMotorPoles(Input.NominalRpm, out int polesIndex);

			double motorNominalEfficiency = CalculateMotorNominalEfficiency(motorLookupPower, polesIndex);

			double motorCoefficientC = GetMotorCoefficientsPerformance(motorLookupPower, motorPoles, out double motorCoefficientA, out double motorCoefficientB);

			double directDriveEfficiency = FanEnergyIndexConstants.DirectDriveEfficiency;

			double motorOutputPowerHm = CalculateMotorOutputPowerHm(Input.BHP, directDriveEfficiency);

			double motorLoadRatio = CalculateMotorLoadRatio(motorOutputPowerHm, Input.MotorPower);

			double motorNoVfdEfficiency = CalculateMotorNoVfdEfficiency(motorNominalEfficiency, motorCoefficientA, motorCoefficientB, motorCoefficientC, motorLoadRatio);

			double motorFanEnergyPowerNoVfd = CalculateMotorFanEnergyPowerNoVfd(Input.BHP, directDriveEfficiency, motorNoVfdEfficiency);

			// The index divides by the no-VFD motor power, while fanElectricalPowerActual is only
			// reported on the output.
			double fanElectricalIndex = CalculateFanElectricalIndex(fanElectricalPowerReference, motorFanEnergyPowerNoVfd);

			output.BasisShaftPower = basisShaftPower;
			output.TransmissionEfficiency = transmissionEfficiency;
			output.MotorOutputPower = motorOutputPower;
			// These coefficients come from the default-motor table lookup, not from the band used
			// for motorEfficiency.
			output.CoefficientA = constantsReferenceFanMotorEfficiency.CoefficientA;
			output.CoefficientB = constantsReferenceFanMotorEfficiency.CoefficientB;
			output.CoefficientC = constantsReferenceFanMotorEfficiency.CoefficientC;
			output.CoefficientD = constantsReferenceFanMotorEfficiency.CoefficientD;
			output.CoefficientE = constantsReferenceFanMotorEfficiency.CoefficientE;
			output.CoefficientF = constantsReferenceFanMotorEfficiency.CoefficientE;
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

			return output;
		}
	}
}
