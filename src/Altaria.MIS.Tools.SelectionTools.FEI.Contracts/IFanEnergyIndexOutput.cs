/*
 * Exposes a result's inputs; T is covariant because it is only returned.
 */
namespace Altaria.MIS.Tools.SelectionTools.FEI.Contracts
{
    public interface IFanEnergyIndexOutput<out T> where T : IFanEnergyIndexInputs0
    {
        T Input { get; }
    }
}
