/*
 * Settable row holding one VFD performance value for a horsepower rating, labelled by
 * TypeConstant.
 */
namespace Altaria.MIS.Tools.SelectionTools.FEI.Core.DbModels
{
    class ConstantsVfdPerformanceDbRecord
    {
        public int Id { get; set; }

        public double HpValue { get; set; }

        public double PerformanceValue { get; set; }

        public string TypeConstant { get; set; }
    }
}
