/*
 * Checks FanEnergyIndexCalculator for bare-fan, reference-motor and VFD inputs: each index stays
 * in a plausible range and falls with more brake horsepower or with a VFD, a nominal speed outside
 * the motor table throws, outputs survive a DataContractSerializer round trip, and unknown inputs
 * or a mismatched output type are refused. The type argument names the output the calculator is
 * asked to produce.
 */
using System;
using Altaria.MIS.Tools.SelectionTools.FEI.Contracts;
using Altaria.MIS.Tools.SelectionTools.FEI.Core;
using Altaria.MIS.Tools.SelectionTools.FEI.Core.Common;
using Xunit;

namespace Altaria.MIS.Tools.FanSelection.Tests
{
    /// <summary>
    /// FanEnergyIndexCalculator on Data/DB/fan_energy_index.db, for 10,000 CFM a fan at 2 in. wg,
    /// sea level and 70 F.
    /// </summary>
    public class FanEnergyIndexTests
    {
        /// <summary>
        /// Only BHP varies between bare-fan cases, so any change in the index comes from power
        /// alone.
        /// </summary>
        private static FanEnergyIndexWithoutMotorInputs BareFan(double bhp) => new()
        {
            Cfm = 10000, TotalStaticPressure = 2, BHP = bhp, Altitude = 0, OperatingTemperature = 70
        };

        /// <summary>
        /// 8 BHP on a 10 hp motor; only the nominal speed changes between calls.
        /// </summary>
        private static FanEnergyIndexWithMotorInputs WithMotor(double nominalRpm) => new()
        {
            Cfm = 10000, TotalStaticPressure = 2, BHP = 8, Altitude = 0, OperatingTemperature = 70,
            MotorPower = 10, NominalRpm = nominalRpm, QuantityMotors = 1
        };

        [Fact]
        public void ABareFanIndexIsAboutOneAndFallsAsPowerRises()
        {
            // At 8 BHP the index must lie near 1; at 10 BHP, more power for the same air and
            // pressure, it must be lower.
            var index = new FanEnergyIndexCalculator<FanEnergyIndexWithoutMotorOutput>(BareFan(8)).Calculate().FanElectricalIndex;

            Assert.InRange(index, 0.7, 1.3);
            Assert.True(new FanEnergyIndexCalculator<FanEnergyIndexWithoutMotorOutput>(BareFan(10)).Calculate().FanElectricalIndex < index);
        }

        [Fact]
        public void AReferenceMotorNeedsANominalSpeedOfTheTable()
        {
            var output = new FanEnergyIndexCalculator<FanEnergyIndexWithMotorOutput>(WithMotor(1800)).Calculate();

            Assert.InRange(output.FanElectricalIndex, 0.5, 1.3);
            // 1800 rpm maps to a 4-pole motor, while 1750 is not in the table and makes Calculate
            // throw InvalidOperationException.
            Assert.Equal(4, output.MotorPoles);
            Assert.Throws<InvalidOperationException>(() => new FanEnergyIndexCalculator<FanEnergyIndexWithMotorOutput>(WithMotor(1750)).Calculate());
        }

        [Fact]
        public void AVfdLowersTheIndexOfTheSameFanAndMotor()
        {
            var withMotor = new FanEnergyIndexCalculator<FanEnergyIndexWithMotorOutput>(WithMotor(1800)).Calculate().FanElectricalIndex;
            var inputs = new FanEnergyIndexWithVfdInputs
            {
                Cfm = 10000, TotalStaticPressure = 2, BHP = 8, Altitude = 0, OperatingTemperature = 70,
                MotorPower = 10, NominalRpm = 1800, QuantityMotors = 1, VfdPower = 10, VfdQuantity = 1
            };

            var withVfd = new FanEnergyIndexCalculator<FanEnergyIndexWithVfdOutput>(inputs).Calculate().FanElectricalIndex;

            // The VFD index must be at least 0.001 below the motor-only index for the same fan and
            // motor, and not under 0.5.
            Assert.InRange(withVfd, 0.5, withMotor - 0.001);
        }

        [Fact]
        public void AResultAndAValueGoThroughTheDataContractSerializerAndBack()
        {
            var output = new FanEnergyIndexCalculator<FanEnergyIndexWithoutMotorOutput>(BareFan(8)).Calculate();
            // The added error must come back after the round trip together with a Failed status,
            // the index and the input's BHP.
            output.AddError("No reference motor");

            var read = ReportDataTests.RoundTrip(output);

            Assert.Equal(output.FanElectricalIndex, read.FanElectricalIndex);
            Assert.Equal(8, read.Input.BHP);
            Assert.Equal(new[] { "No reference motor" }, read.Errors);
            Assert.Equal(FanEnergyIndexResultStatus.Failed, read.Status);
            // A ValueResult must still report IsValid after serializing.
            Assert.True(ReportDataTests.RoundTrip(ValueResult.Valid(1.5)).IsValid);
        }

        [Fact]
        public void AnInputNoCalculatorTakesThrowsAndAMismatchedOutputIsNull()
        {
            // An inputs type the calculator has no case for throws ArgumentOutOfRangeException,
            // while bare-fan inputs asked for a with-motor output give null instead of throwing.
            Assert.Throws<ArgumentOutOfRangeException>(() => new FanEnergyIndexCalculator<FanEnergyIndexWithoutMotorOutput>(new OtherInputs()).Calculate());
            Assert.Null(new FanEnergyIndexCalculator<FanEnergyIndexWithMotorOutput>(BareFan(8)).Calculate());
        }

        /// <summary>
        /// Implements only the base inputs interface, so the calculator is expected to refuse it.
        /// </summary>
        private class OtherInputs : IFanEnergyIndexInputs0
        {
            public double BHP { get; set; }
            public bool IsInchPoundUnit { get; set; }
            public double Cfm { get; set; }
            public double TotalStaticPressure { get; set; }
            public string TransmissionType { get; set; }
            public double Altitude { get; set; }
            public double OperatingTemperature { get; set; }
        }
    }
}
