using System;
using Altaria.MIS.Tools.SelectionTools.FEI.Contracts;

namespace Altaria.MIS.Tools.SelectionTools.FEI.Core
{
    /// <summary>
    /// Calculates fan energy index based on the input type. <see cref="FanEnergyIndexCalculator{T}"/>
    /// </summary>
    /// <seealso cref="FanEnergyIndexTool{T, TO}" />
    public class FanEnergyIndexCalculator<T> : FanEnergyIndexTool<IFanEnergyIndexInputs0, T> where T : class, IFanEnergyIndexOutput<IFanEnergyIndexInputs0>
    {
        /// <summary>
        /// Main constructor.
        /// </summary>
        /// <param name="input">Inputs.</param>
        public FanEnergyIndexCalculator(IFanEnergyIndexInputs0 input) : base(input)
        {
        }

        /// <summary>
        /// Calculates the fan energy index of a given fan operating point based on the defined calulator inputs.
        /// </summary>
        public override T Calculate()
        {
            // Picks the concrete calculator from the runtime type of the input. The order of the
            // cases matters only if one input type derives from another, because the first
            // matching case wins.
            switch (Input)
            {
                case FanEnergyIndexWithMotorInputs motorInputs:
                    // The "as T" cast yields null rather than throwing when the nested
                    // calculator's output is not a T, so a caller can get null back from a
                    // mismatched T.
                    return new FanEnergyIndexWithMotorCalculator(motorInputs).Calculate() as T;
                case FanEnergyIndexWithoutMotorInputs motorInputs:
                    return new FanEnergyIndexWithoutMotorCalculator(motorInputs).Calculate() as T;
                case FanEnergyIndexWithVfdInputs motorInputs:
                    return new FanEnergyIndexWithVfdCalculator(motorInputs).Calculate() as T;
                default:
                    // Any input type not listed above, and also a null input, ends up here. A null
                    // never matches a type pattern.
                    throw new ArgumentOutOfRangeException(nameof(Input));
            }
        }
    }
}
