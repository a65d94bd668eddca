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
        /// Set once by the constructor, or by the serializer on read; the result always refers to
        /// the inputs it was computed from.
        /// </summary>
        [DataMember]
        public T Input { get; private set; }

        /// <summary>
        /// Status is derived on every read, so a result is Failed exactly when at least one error
        /// has been added; warnings alone never change it. Status, HasErrors and HasWarnings are
        /// serialized, but their setters ignore the value read.
        /// </summary>
        [DataMember]
        public FanEnergyIndexResultStatus Status { get => ErrorsList.Any() ? FanEnergyIndexResultStatus.Failed : FanEnergyIndexResultStatus.Completed; private set { } }

        /// <summary>
        /// Kept private so callers can only add through AddError, which keeps the list free of
        /// duplicates.
        /// </summary>
        [DataMember]
        private List<string> ErrorsList { get; set; } = new List<string>();

        [DataMember]
        private List<string> WarningsList { get; set; } = new List<string>();

        /// <summary>
        /// Read-only views of the serialized lists; a read-only collection can't be read back.
        /// </summary>
        public IReadOnlyCollection<string> Errors => ErrorsList.AsReadOnly();

        public IReadOnlyCollection<string> Warnings => WarningsList.AsReadOnly();

        [DataMember]
        public bool HasErrors { get => ErrorsList.Any(); private set { } }

        [DataMember]
        public bool HasWarnings { get => WarningsList.Any(); private set { } }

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
