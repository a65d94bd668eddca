/*
 * Outcome a result reports: Failed once any error is added. No member equals zero.
 */
using System.Runtime.Serialization;

namespace Altaria.MIS.Tools.SelectionTools.FEI.Contracts
{
    [DataContract]
    public enum FanEnergyIndexResultStatus
    {
        [EnumMember]
        Completed = 1,
        [EnumMember]
        Failed = 2
    }
}
