using System.Collections.Generic;
using System.Linq;
using System.Runtime.Serialization;

namespace Altaria.MIS.Tools.SelectionTools.FEI.Contracts
{
    /// <summary>
    /// Base for the three result shapes; holds the inputs it was built from plus deduplicated error
    /// and warning lists, with status derived from the errors.
    /// </summary>
    [DataContract]
    public abstract class FanEnergyIndexResult<T> : IFanEnergyIndexOutput<T> where T : IFanEnergyIndexInputs0
    {
        /// <summary>
        /// Get-only, set once by the constructor; the result always refers to the inputs it was
        /// computed from.
        /// </summary>
        [DataMember]
        public T Input { get; }

        /// <summary>
        /// Status is derived on every read, so a result is Failed exactly when at least one error
        /// has been added; warnings alone never change it.
        /// </summary>
        [DataMember]
        public FanEnergyIndexResultStatus Status => ErrorsList.Any() ? FanEnergyIndexResultStatus.Failed : FanEnergyIndexResultStatus.Completed;

        /// <summary>
        /// Kept private so callers can only add through AddError, which keeps the list free of
        /// duplicates.
        /// </summary>
        [DataMember]
        private List<string> ErrorsList { get; } = new List<string>();

        [DataMember]
        private List<string> WarningsList { get; } = new List<string>();

        [DataMember]
        public IReadOnlyCollection<string> Errors => ErrorsList.AsReadOnly();

        [DataMember]
        public IReadOnlyCollection<string> Warnings => WarningsList.AsReadOnly();

        [DataMember]
        public bool HasErrors => ErrorsList.Any();

        [DataMember]
        public bool HasWarnings => WarningsList.Any();

        protected FanEnergyIndexResult(T input)
        {
            Input = input;
        }

        /// <summary>
        /// Adding the same message twice is a no-op, so repeated checks in a loop report each
        /// problem once; comparison is exact and case-sensitive.
        /// </summary>
        public void AddError(string message)
        {
            if (!ErrorsList.Contains(message))
            {
                ErrorsList.Add(message);
            }
        }

        /// <summary>
        /// Same duplicate rule as AddError; warnings never affect Status.
        /// </summary>
        public void AddWarning(string message)
        {
            if (!WarningsList.Contains(message))
            {
                WarningsList.Add(message);
            }
        }
    }
}
