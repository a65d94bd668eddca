/*
 * Single-property row carrying only a horsepower value, with no Id.
 */
namespace Altaria.MIS.Tools.SelectionTools.FEI.Core.DbModels
{
    class MotorLookupPowerDbRecord
    {
        public double HpValue { get; set; }
    }
}
