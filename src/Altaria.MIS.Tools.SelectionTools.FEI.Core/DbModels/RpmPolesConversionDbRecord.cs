/*
 * Rpm-to-poles row; the calculator matches NominalRpm exactly and uses Id as poles index.
 */
namespace Altaria.MIS.Tools.SelectionTools.FEI.Core.DbModels
{
    class RpmPolesConversionDbRecord
    {
        public int Id { get; set; }
        public int NumPoles { get; set; }
        public double NominalRpm { get; set; }

    }
}
