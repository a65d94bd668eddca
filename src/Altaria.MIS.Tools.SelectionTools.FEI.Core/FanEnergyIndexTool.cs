using System.Runtime.Serialization;
using Altaria.MIS.Tools.SelectionTools.FEI.Contracts;

namespace Altaria.MIS.Tools.SelectionTools.FEI.Core
{
    /// <summary>
    /// Calculates fan energy index and fan energy index tier. <see cref="FanEnergyIndexTool{T, TO}"/>
    /// </summary>
    /// <seealso cref="FanEnergyIndexTool{T, TO}" />
    [DataContract]
    public abstract class FanEnergyIndexTool<T,TO> where T: IFanEnergyIndexInputs0 where TO: IFanEnergyIndexOutput<T>
    {
        /// <summary>
        /// Gets the input.
        /// </summary>
        protected T Input { get; }

        /// <summary>
        /// Main constructor.
        /// </summary>
        /// <param name="input">Inputs.</param>
        protected FanEnergyIndexTool(T input)
        {
            // The input is stored as given with no null check. A null input only fails later, for
            // example in the type switch in FanEnergyIndexCalculator.
            Input = input;
        }

        /// <summary>
        /// Calculates the fan energy index of a given fan operating point based on the defined calulator inputs.
        /// </summary>
        public abstract TO Calculate();
    }
}
