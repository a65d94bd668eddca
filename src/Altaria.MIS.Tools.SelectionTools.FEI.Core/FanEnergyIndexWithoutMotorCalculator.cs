/*
 * Computes a fan energy index without motor data as the ratio of a reference electrical power,
 * built from flow, static pressure and air density, to an actual electrical power built from the
 * input brake horsepower, transmission type and a default motor efficiency curve. Calculate runs
 * each step once in order and copies the intermediate values onto an output built from the same
 * input. Unit-dependent constants come from the constructor, coefficient tables come from the
 * FanEnergyIndexDataService singleton, and any band lookup that matches no row or more than one
 * throws.
 */
using System;
using System.Linq;
using Altaria.MIS.Tools.SelectionTools.FEI.Contracts;
using Altaria.MIS.Tools.SelectionTools.FEI.Core.DbModels;

namespace Altaria.MIS.Tools.SelectionTools.FEI.Core
{
	internal class FanEnergyIndexWithoutMotorCalculator : FanEnergyIndexTool<FanEnergyIndexWithoutMotorInputs, FanEnergyIndexWithoutMotorOutput>
	{
		/// <summary>
		/// Chosen once from the unit flag and used by the basis power and transmission efficiency
		/// steps.
		/// </summary>
		private UnitConstants UnitValues { get; }

		public FanEnergyIndexWithoutMotorCalculator(FanEnergyIndexWithoutMotorInputs inputs) : base(inputs)
		{
			UnitValues = FanEnergyIndexConstants.GetUnitConstants(Input.IsInchPoundUnit);
		}

		/// <summary>
		/// At altitude 0 and temperature 70 this gives 2.036 * 14.69692 / (0.7543 * 529.7) ≈
		/// 0.07489; higher temperature lowers the result.
		/// </summary>
		private double CalculateDensity(double altitude, double operatingTemperature)
		{
			var a = 14.69692 - 0.0005316661 * altitude + 0.000000007489689 * Math.Pow(altitude, 2);

			return 2.036 * a / (0.7543 * (operatingTemperature + 459.7));
		}

		/// <summary>
		/// The basis pressure term is multiplied by density over standard density, so thinner air
		/// adds proportionally less pressure before dividing by the unit factor and basis
		/// efficiency.
		/// </summary>
		private double CalculateBasisShaftPower(double selectedFlow, double selectedPressure, double selectedDensity)
		{
			return (selectedFlow + UnitValues.BasisFlow)
				* (selectedPressure + UnitValues.BasisPressure * (selectedDensity / FanEnergyIndexConstants.StandardDensity))
				/ (UnitValues.Factor * FanEnergyIndexConstants.BasisPressureEfficiency);
		}

		/// <summary>
		/// Raising P / (P + K) to the power 0.05 keeps the result just under 0.96 for large powers;
		/// P equal to K gives about 0.927.
		/// </summary>
		private double CalculateTransmissionEfficiency(double basisPower)
		{
			return 0.96 * Math.Pow(basisPower / (basisPower + UnitValues.TransmissionEfficiencyConstant), 0.05);
		}

		private double CalculateMotorOutputPower(double basisPower, double transmissionEfficiency)
		{
			return basisPower / transmissionEfficiency;
		}

		private double CalculateMotorEfficiency(double motorOutputPower, double basisPower)
		{
			// Exactly one band must contain the motor output power, or Single throws, so the
			// table's bands may not overlap or leave gaps.
			ConstantsReferenceFanMotorEfficiency51DbRecord constants = FanEnergyIndexDataService.Instance.GetConstantsReferenceFanMotorEfficiency51().Single(x => x.MinMotorOutputPowerKw <= motorOutputPower && x.MaxMotorOutputPowerKw >= motorOutputPower);

			var coefficientA = constants.CoefficientA;
			var coefficientB = constants.CoefficientB;
			var coefficientC = constants.CoefficientC;
			var coefficientD = constants.CoefficientD;
			var coefficientE = constants.CoefficientE;

			// Log10 of a non-positive scaled power is non-finite, and the polynomial passes that
			// into every later value.
			return coefficientA * Math.Pow(Math.Log10(motorOutputPower * FanEnergyIndexConstants.MotorEfficiencyConstant), 4)
				+ coefficientB * Math.Pow(Math.Log10(motorOutputPower * FanEnergyIndexConstants.MotorEfficiencyConstant), 3)
				+ coefficientC * Math.Pow(Math.Log10(motorOutputPower * FanEnergyIndexConstants.MotorEfficiencyConstant), 2)
				+ coefficientD * Math.Pow(Math.Log10(motorOutputPower * FanEnergyIndexConstants.MotorEfficiencyConstant), 1)
				+ coefficientE;
		}

		/// <summary>
		/// Equivalent to motor output power divided by motor efficiency.
		/// </summary>
		private double CalculateFanElectricalPowerReference(double basisPower, double transmissionEfficiency, double motorEfficiency)
		{
			return basisPower * (1 / transmissionEfficiency) * (1 / motorEfficiency);
		}

		/// <summary>
		/// The comparison is ordinal and case-sensitive, so "direct drive" uses the computed
		/// efficiency; a null type throws.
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
		/// Bands come from a second table, and exactly one must contain the default motor output
		/// power.
		/// </summary>
		private ConstantsReferenceFanMotorEfficiency51DbRecord GetMotorCoefficients(double motorOutputPower)
		{
			return FanEnergyIndexDataService.Instance.GetConstantsReferenceFanMotorEfficiency6263().Single(x => x.MinMotorOutputPowerKw <= motorOutputPower && x.MaxMotorOutputPowerKw >= motorOutputPower);
		}

		private double CalculateMotorEfficiencyDefault(ConstantsReferenceFanMotorEfficiency51DbRecord coefficients, double motorOutputPowerDefault)
		{
			var coefficientA = coefficients.CoefficientA;

			var coefficientB = coefficients.CoefficientB;

			var coefficientC = coefficients.CoefficientC;

			var coefficientD = coefficients.CoefficientD;

			var coefficientE = coefficients.CoefficientE;

			// The same fourth-degree log polynomial as the reference curve, fed the default motor
			// output power.
			return coefficientA * Math.Pow(Math.Log10(motorOutputPowerDefault * FanEnergyIndexConstants.MotorEfficiencyConstant), 4)
				+ coefficientB * Math.Pow(Math.Log10(motorOutputPowerDefault * FanEnergyIndexConstants.MotorEfficiencyConstant), 3)
				+ coefficientC * Math.Pow(Math.Log10(motorOutputPowerDefault * FanEnergyIndexConstants.MotorEfficiencyConstant), 2)
				+ coefficientD * Math.Pow(Math.Log10(motorOutputPowerDefault * FanEnergyIndexConstants.MotorEfficiencyConstant), 1)
				+ coefficientE;
		}

		/// <summary>
		/// Brake horsepower from the input is the shaft power here, divided by both efficiencies.
		/// </summary>
		private double CalculateFanElectricalPowerActual(double shaftPower, double transmissionEfficiencyReference, double motorEfficiencyDefault)
		{
			return shaftPower * (1 / transmissionEfficiencyReference) * (1 / motorEfficiencyDefault);
		}

		/// <summary>
		/// A larger actual power gives a smaller index; an actual power of zero makes it infinite.
		/// </summary>
		private double CalculateFanElectricalIndex(double fanElectricalPowerReference, double fanElectricalPowerActual)
		{
			return fanElectricalPowerReference / fanElectricalPowerActual;
		}

		/// <summary>
		/// The reference chain depends only on flow, pressure and density, and the actual chain
		/// only on brake horsepower and transmission type, meeting at the final ratio.
		/// </summary>
		public override FanEnergyIndexWithoutMotorOutput Calculate()
		{
			FanEnergyIndexWithoutMotorOutput output = new(Input);

			double density = CalculateDensity(Input.Altitude, Input.OperatingTemperature);

			double basisShaftPower = CalculateBasisShaftPower(Input.Cfm, Input.TotalStaticPressure, density);

			double transmissionEfficiency = CalculateTransmissionEfficiency(basisShaftPower);

			double motorOutputPower = CalculateMotorOutputPower(basisShaftPower, transmissionEfficiency);

			double motorEfficiency = CalculateMotorEfficiency(motorOutputPower, basisShaftPower);

			double fanElectricalPowerReference = CalculateFanElectricalPowerReference(basisShaftPower, transmissionEfficiency, motorEfficiency);

			double fanTransmissionEfficiencyReference = CalculateFanTransmissionEfficiencyReference(Input.TransmissionType, transmissionEfficiency);

			// Uses the reference transmission efficiency, so a direct-drive fan divides by the
			// fixed constant instead of the computed belt value.
			double motorOutputPowerDefault = CalculateDefaultMotorOutputPower(Input.BHP, fanTransmissionEfficiencyReference);

			var constantsReferenceFanMotorEfficiency = GetMotorCoefficients(motorOutputPowerDefault);

			double motorEfficiencyDefault = CalculateMotorEfficiencyDefault(constantsReferenceFanMotorEfficiency, motorOutputPowerDefault);

			double fanElectricalPowerActual = CalculateFanElectricalPowerActual(Input.BHP, fanTransmissionEfficiencyReference, motorEfficiencyDefault);

			double fanElectricalIndex = CalculateFanElectricalIndex(fanElectricalPowerReference, fanElectricalPowerActual);

			output.BasisShaftPower = basisShaftPower;
			output.TransmissionEfficiency = transmissionEfficiency;
			output.MotorOutputPower = motorOutputPower;
			// Coefficients copied here are the default-motor ones from GetMotorCoefficients, not
			// those used for motorEfficiency.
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

			return output;
		}
	}
}
